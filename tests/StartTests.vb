Imports System.Security.Cryptography
Imports System.Web

''' <summary>The jobs that need no outside service: the start, ECPT and TEST.</summary>
Public Class StartTests
    <Fact>
    Public Sub BlankCodeTakesTKAPIDFromTheIni()
        ' With a blank code, TKAPID=ECPT from the ini picks the channel, and URL_ENCD turns the
        ' space into %20.
        Assert.Equal("ECPTURL_ENCD0000a%20b", Job.Run("", "URL_ENCD", "a b", Job.Folder("PARAM.TKAPID=ECPT")))
    End Sub

    <Fact>
    Public Sub WithoutTheIniNoReplyIsWritten()
        Dim lsDir As String = Job.Folder()
        ' With DRALETO.ini removed from the folder, the job writes no reply, so Run returns an
        ' empty string.
        File.Delete(Path.Combine(lsDir, "DRALETO.ini"))
        Assert.Equal("", Job.Run("ECPT", "URL_ENCD", "a b", lsDir))
    End Sub

    <Fact>
    Public Sub EcptComputesEachType()
        ' The text before the comma is the data and the text after it is the key. The reply is the
        ' Base64 HMAC-MD5, URL-encoded.
        Dim lsMac As String = Convert.ToBase64String(New HMACMD5(Encoding.UTF8.GetBytes("key1")).ComputeHash(Encoding.UTF8.GetBytes("data?x=1")))
        Assert.Equal("ECPTHMAC_MD50000" & HttpUtility.UrlEncode(lsMac), Job.Run("ECPT", "HMAC_MD5", "data?x=1,key1"))
        Dim lsSign As String = HttpUtility.UrlEncode(Convert.ToBase64String(New HMACMD5(Encoding.UTF8.GetBytes("K")).ComputeHash(Encoding.UTF8.GetBytes("a=1&b=2"))))
        ' TRD_QRCD signs the query string a=1&b=2 with key K the same way and appends the result
        ' as k= to a fixed address.
        Assert.Equal("ECPTTRD_QRCD0000https://service.12cm.com.tw/cp/ellarex?a=1&b=2&k=" & lsSign, Job.Run("ECPT", "TRD_QRCD", "a=1&b=2,K"))
        ' Aes.Create defaults to CBC with PKCS7 padding. With the same key and IV, the expected
        ' cipher text is built here.
        Using lAes As Aes = Aes.Create
            lAes.Key = Encoding.UTF8.GetBytes("DraletoAesKey16c")
            lAes.IV = Encoding.UTF8.GetBytes("DraletoAesIV16ch")
            Dim lbPlain() As Byte = Encoding.UTF8.GetBytes("卡號123")
            Dim lsCipher As String = Convert.ToBase64String(lAes.CreateEncryptor.TransformFinalBlock(lbPlain, 0, lbPlain.Length))
            Assert.Equal("ECPTAES_CBC 0000" & HttpUtility.UrlEncode(lsCipher), Job.Run("ECPT", "AES_CBC", "卡號123"))
        End Using
        ' A type with no scheme gives 9999 and 不支援此種加密規格.
        Assert.Equal("ECPTSHA1    9999不支援此種加密規格", Job.Run("ECPT", "SHA1", "x"))
    End Sub

    <Fact>
    Public Sub TestRunsAndRepliesXXXXAfterItsPause()
        Dim lWatch As Stopwatch = Stopwatch.StartNew
        Assert.Equal("TEST        XXXX", Job.Run("", "", "", Job.Folder("PARAM.TKAPID=TEST")))
        ' TEST gives its XXXX reply only after at least 30 seconds.
        Assert.True(lWatch.Elapsed.TotalSeconds >= 30)
    End Sub
End Class
