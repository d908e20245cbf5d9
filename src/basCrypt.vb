Imports System.Security.Cryptography
Imports System.Text
Imports System.IO


Friend Module basCrypt

    ''' <summary>
    ''' EncryptAES logs a failure and returns Nothing; the If swaps that for an empty array, so a
    ''' failed encryption gives an empty string here instead of an exception.
    ''' </summary>
    Public Function Encrypt_AES_Base64(ByVal psText As String, ByVal psKey As String, psIV As String) As String
        Encrypt_AES_Base64 = Convert.ToBase64String(If(EncryptAES(psText, psKey, psIV), New Byte() {}))
    End Function

    Public Function Encrypt_AES_Hex(ByVal psText As String, ByVal psKey As String, psIV As String) As String
        Dim BUF() As Byte
        BUF = If(EncryptAES(psText, psKey, psIV), New Byte() {})

        Dim sRet As String = ""
        Dim i As Integer
        For i = 0 To BUF.Length - 1
            Dim s As String = Hex(BUF(i))
            ' Hex drops leading zeros, so byte 10 comes back as "A" and is padded to "0A"; every
            ' byte must take exactly two digits for Decrypt_AES_Hex to read the string back in
            ' pairs.
            If s.Length = 1 Then s = "0" & s
            sRet = sRet & s
        Next
        Encrypt_AES_Hex = sRet
    End Function

    ''' <summary>
    ''' Key and IV are the raw UTF-8 bytes of the given strings, not hex or a derived key, so the IV
    ''' must be 16 bytes and the key 16, 24 or 32 bytes; any other length throws on assignment and
    ''' ends in the Catch.
    ''' </summary>
    Public Function EncryptAES(ByVal psText As String, ByVal psKey As String, psIV As String) As Byte()
        Try
            Dim objAES As New AesCryptoServiceProvider()

            objAES.KeySize = 128
            objAES.Padding = PaddingMode.PKCS7
            objAES.Mode = CipherMode.CBC

            objAES.Key = Encoding.UTF8.GetBytes(psKey)
            objAES.IV = Encoding.UTF8.GetBytes(psIV)

            Dim objCryptoTransform As ICryptoTransform = objAES.CreateEncryptor()
            Dim psText_B() As Byte = Encoding.UTF8.GetBytes(psText)
            ' PKCS7 always adds between 1 and 16 bytes, so the output is the next multiple of 16
            ' above the input length: 5 bytes give 16, and 16 bytes give 32.
            Dim AES_B() As Byte = objCryptoTransform.TransformFinalBlock(psText_B, 0, psText_B.Length)
            objAES.Clear()
            objAES.Dispose()

            Return AES_B
        Catch ex As Exception
            WriteLog("EncryptError:" & ex.Message)
            Return Nothing
        End Try
    End Function

    Private Function EncryptAES2(ByVal psText As String, ByVal psKey As String, psIV As String) As Byte()
        Try
            Dim objAES As New AesCryptoServiceProvider()

            objAES.Padding = PaddingMode.PKCS7
            objAES.Mode = CipherMode.CBC

            objAES.Key = Encoding.UTF8.GetBytes(psKey)
            objAES.IV = Encoding.UTF8.GetBytes(psIV)

            Dim objCryptoTransform As ICryptoTransform = objAES.CreateEncryptor()
            Dim psText_B() As Byte = Encoding.UTF8.GetBytes(psText)
            Dim AES_B() As Byte = objCryptoTransform.TransformFinalBlock(psText_B, 0, psText_B.Length)
            objAES.Clear()
            objAES.Dispose()

            Return AES_B
        Catch ex As Exception
            WriteLog("EncryptError:" & ex.Message)
            Return Nothing
        End Try
    End Function
    '將輸入拆成byte array，依照指定的KEY初始向量來解密至byte array
    Private Function DecryptAES(ByVal pInput() As Byte, _
                                ByVal psKey As String, psIV As String) As Byte()
        ' There is no Try here: a bad key length, input that is not a multiple of 16 bytes, or
        ' wrong padding after a wrong key throws a CryptographicException straight to the caller.
        Dim objAES As New Security.Cryptography.AesCryptoServiceProvider()
        objAES.Padding = PaddingMode.PKCS7
        objAES.Mode = CipherMode.CBC
        ' Key and IV bytes come from the system default code page, while EncryptAES uses UTF-8, so
        ' decrypting its output needs key and IV strings that both encodings map to the same
        ' bytes, such as plain ASCII.
        objAES.Key = Text.Encoding.Default.GetBytes(psKey)
        objAES.IV = Text.Encoding.Default.GetBytes(psIV)

        Dim objCryptoTransform As _
            Security.Cryptography.ICryptoTransform = _
            objAES.CreateDecryptor
        Dim AES_B() As Byte = objCryptoTransform.TransformFinalBlock(pInput, 0, pInput.Length)
        objAES.Clear()
        objAES.Dispose()
        Return AES_B
    End Function
    '解密一段文數字內容，與上方函式相同的運作方式，只是一端是字串，一端是文數字
    Public Function Decrypt_AES_Base64(ByVal Content As String, ByVal Key As String, ByVal IV As String, Optional ByVal Encoding As System.Text.Encoding = Nothing) As String
        ' Encoding only decides how the decrypted bytes become text and defaults to UTF-8; the
        ' Base64 decode and the decryption both throw to the caller on malformed input.
        If Encoding Is Nothing Then Encoding = Text.Encoding.UTF8
        Dim bytes As Byte() = DecryptAES(System.Convert.FromBase64String(Content), Key, IV)
        Return Encoding.GetString(bytes)
    End Function

    Public Function Decrypt_AES_Hex(ByVal psText As String, ByVal psKey As String, ByVal psIV As String) As String

        ' Upper bound of the buffer, two hex digits per byte: "0A1B" (length 4) gives Int(2) - 1 =
        ' 1, so BUF holds two bytes; an odd trailing digit is ignored, and an empty string gives
        ' bound -1 and an empty buffer.
        Dim BUF_Len As Integer = CInt(Int(psText.Length / 2) - 1)
        Dim BUF(BUF_Len) As Byte
        Dim i As Integer
        For i = 0 To BUF_Len
            ' Mid is 1-based, so pair i starts at character 1 + 2i; Convert.ToInt32 with base 16
            ' accepts upper or lower case digits.
            Dim s As String = Mid(psText, 1 + i * 2, 2)
            BUF(i) = CByte(Convert.ToInt32(s, 16))
        Next
        Dim Ret() As Byte = DecryptAES(BUF, psKey, psIV)
        Return System.Text.Encoding.UTF8.GetString(Ret)
    End Function
    ''' <summary>
    ''' SHA根據輸入的資料，計算出雜湊值
    ''' </summary>
    ''' <param name="str">輸入的資料</param>
    ''' <returns>回傳的雜湊值</returns>
    ''' <remarks></remarks>
    Public Function SHA256(ByVal str As String) As String
        ' Any error jumps to PROC_ERR, which records it through ErrorSave and leaves through
        ' PROC_EXIT; since ss is set only after the hash is built, a failure returns an empty
        ' string.
        On Error GoTo PROC_ERR
        Dim crypto As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create()
        Dim hash() As Byte
        Dim sb As New System.Text.StringBuilder()

        Dim ss As String = ""
        Dim i As Integer
        hash = crypto.ComputeHash(System.Text.Encoding.UTF8.GetBytes(str))
        For i = 0 To hash.Length - 1
            ' X2 writes each byte as two uppercase hex digits, so the 32-byte digest becomes a
            ' 64-character string.
            sb.Append(hash(i).ToString("X2"))
        Next
        ss = sb.ToString()
PROC_EXIT:
        On Error Resume Next
        SHA256 = ss
        Exit Function

PROC_ERR:
        ErrorSave("SHA256", "")
        GoTo PROC_EXIT
        Resume Next
    End Function
#Region "HMAC"
    Public Function HMAC_MD5(ByVal Source As String, ByVal SecretKey As String) As String
        ' Source becomes bytes in the default code page and is then re-encoded to UTF-8, so
        ' characters that code page cannot hold are replaced before hashing; the key, by contrast,
        ' is plain UTF-8 text.
        Dim ab1 As Byte() = System.Text.Encoding.Default.GetBytes(Source)
        Dim ab2 As Byte()
        Dim abKey As Byte()
        ab2 = System.Text.Encoding.Convert(System.Text.Encoding.Default, System.Text.Encoding.UTF8, ab1)
        abKey = System.Text.Encoding.UTF8.GetBytes(SecretKey)
        Dim hmac As New Security.Cryptography.HMACMD5(abKey)
        hmac.Initialize()
        Dim result1() As Byte = hmac.ComputeHash(ab2)
        Return (Convert.ToBase64String(result1))
    End Function

    Public Function HMAC_SHA256_Hex(ByVal Source As String, ByVal SecretKey As String) As String
        Dim ab1 As Byte() = System.Text.Encoding.Default.GetBytes(Source)
        Dim ab2 As Byte()
        Dim abKey As Byte()
        ab2 = System.Text.Encoding.Convert(System.Text.Encoding.Default, System.Text.Encoding.UTF8, ab1)
        Dim iC As Integer = 0
        Dim s As String = SecretKey
        ReDim abKey(s.Length / 2)
        For iC = 0 To s.Length - 1 Step 2
            ' SecretKey is read as hex, two digits per key byte at index iC / 2: "0A1B" puts 10
            ' and 27 at positions 0 and 1.
            abKey(iC / 2) = Convert.ToByte(s.Substring(iC, 2), 16)
        Next
        Dim hmac As New Security.Cryptography.HMACSHA256(abKey)
        hmac.Initialize()
        Dim result1() As Byte = hmac.ComputeHash(ab2)
        ' BitConverter joins bytes as "AB-CD-..."; dropping the dashes and lowering the case gives
        ' 64 lowercase hex characters for the 32-byte MAC.
        Return BitConverter.ToString(result1).Replace("-", "").ToLower()
    End Function
    Public Function HMAC_SHA256_64Base(ByVal Source As String, ByVal SecretKey As String, ByVal UrlEnCodeType As UrlEnCodeEnum) As String
        ' Only Uri_EscapeString changes Source; every other UrlEnCodeEnum value, including
        ' Net_UrlEnCode and Web_UrlEnCode, signs the text as given.
        Select Case UrlEnCodeType
            Case UrlEnCodeEnum.Uri_EscapeString
                ' EscapeUriString percent-encodes spaces and non-ASCII characters but leaves
                ' reserved ones such as & and = alone, so "a b&c" becomes "a%20b&c"; the signature
                ' covers this escaped form.
                Source = Uri.EscapeUriString(Source)
        End Select
        Dim ab1 As Byte() = System.Text.Encoding.Default.GetBytes(Source)
        Dim ab2 As Byte()
        Dim abKey As Byte()
        ab2 = System.Text.Encoding.Convert(System.Text.Encoding.Default, System.Text.Encoding.UTF8, ab1)
        ' The key goes through the same default-code-page-to-UTF-8 conversion as Source, and the
        ' 32-byte MAC is returned as 44 Base64 characters.
        abKey = System.Text.Encoding.Convert(System.Text.Encoding.Default, System.Text.Encoding.UTF8, System.Text.Encoding.Default.GetBytes(SecretKey))
        Dim hmac As New Security.Cryptography.HMACSHA256(abKey)
        hmac.Initialize()
        Dim result1() As Byte = hmac.ComputeHash(ab2)
        Return (Convert.ToBase64String(result1))
    End Function

#End Region

    ''' <summary>
    ''' Same error handling and uppercase hex output as SHA256; the 64-byte digest gives 128
    ''' characters.
    ''' </summary>
    Public Function SHA512(ByVal str As String) As String
        On Error GoTo PROC_ERR
        Dim crypto As System.Security.Cryptography.SHA512 = System.Security.Cryptography.SHA512.Create()
        Dim hash() As Byte
        Dim sb As New System.Text.StringBuilder()

        Dim ss As String = ""
        Dim i As Integer
        hash = crypto.ComputeHash(System.Text.Encoding.UTF8.GetBytes(str))
        For i = 0 To hash.Length - 1
            sb.Append(hash(i).ToString("X2"))
        Next
        ss = sb.ToString()
PROC_EXIT:
        On Error Resume Next
        SHA512 = ss
        Exit Function

PROC_ERR:
        ErrorSave("SHA512", "")
        GoTo PROC_EXIT
        Resume Next
    End Function
    '**********************************************************************
    '常用DES加密方式 Desc:DES_CBC_PKCS7
    '傳入參數:psDesKey      24 BYTE PCI秘證金鑰而來的DES金鑰
    '         psIV          IV=00000000
    '         SourceStr     原來的字串
    '傳回參數:DESBase64Str  DES轉成BASE64的字串
    '**********************************************************************
    Public Function DES_CBC_PKCS7(ByVal psDesKey As String, _
                                         ByVal psIV As String, ByVal SourceStr As String) As String
        On Error GoTo PROC_ERR

        Dim DESBase64Str As String = ""

        Dim des As New DESCryptoServiceProvider

        Dim KeyNoMacSourceByte() As Byte = Encoding.UTF8.GetBytes(SourceStr)

        ' Key and IV are hex strings; DES needs exactly 8 bytes for each, i.e. 16 hex digits, and
        ' any other length raises an error that PROC_ERR turns into an empty result.
        des.Key = HexToBytes(psDesKey)
        des.IV = HexToBytes(psIV)
        des.Mode = CipherMode.CBC
        des.Padding = PaddingMode.PKCS7

        Dim EncryptrData As Byte()
        Dim encryptor As ICryptoTransform = des.CreateEncryptor

        ' With 8-byte DES blocks PKCS7 adds 1 to 8 bytes: a 10-byte text encrypts to 16 bytes,
        ' returned as 24 Base64 characters.
        EncryptrData = encryptor.TransformFinalBlock(KeyNoMacSourceByte, 0, KeyNoMacSourceByte.Length)

        DESBase64Str = System.Convert.ToBase64String(EncryptrData)

PROC_EXIT:
        On Error Resume Next
        DES_CBC_PKCS7 = DESBase64Str
        Exit Function

PROC_ERR:
        ErrorSave("DES_CBC_PKCS7", "")
        GoTo PROC_EXIT
        Resume Next
    End Function
    '**********************************************************************
    'Desc: DES_CBC_Zero加密作法 使用於DES密碼CBC模式 ZERO填補
    'Parm: KeyStr    PCI秘證金鑰而來的DES金鑰
    '      SourceStr 原來的字串
    'Retn:desHexStr DES轉成HEX的字串
    '***********************************************************************
    Public Function FISC_DES_CBC(ByVal psDesKey As String, _
                                     ByVal psIV As String, ByVal SourceStr As String) As String
        On Error GoTo PROC_ERR
        ' Encrypts with Triple DES, so the hex key must decode to 16 or 24 bytes; the IV is the
        ' UTF-8 text of psIV rather than hex and must come to exactly 8 bytes.
        Dim tdes As New TripleDESCryptoServiceProvider
        Dim KeyNoMacByte() As Byte
        Dim KeyNoMacSourceByte() As Byte
        Dim EncryptrData As Byte()
        Dim desHexStr As String = ""
        KeyNoMacSourceByte = Encoding.UTF8.GetBytes(SourceStr)
        KeyNoMacByte = HexToBytes(psDesKey)

        tdes.Key = KeyNoMacByte
        tdes.Mode = CipherMode.CBC
        tdes.IV = Text.Encoding.UTF8.GetBytes(psIV)
        ' Zero padding fills the last block with zero bytes and adds nothing when the length is
        ' already a multiple of 8: 5 bytes and 8 bytes both give 8 output bytes (16 hex digits).
        tdes.Padding = PaddingMode.Zeros

        Dim encryptor As ICryptoTransform = tdes.CreateEncryptor

        EncryptrData = encryptor.TransformFinalBlock(KeyNoMacSourceByte, 0, KeyNoMacSourceByte.Length)

        desHexStr = BytesToHex(EncryptrData)

PROC_EXIT:
        On Error Resume Next
        FISC_DES_CBC = desHexStr
        Exit Function

PROC_ERR:
        ErrorSave("FISC_DES_CBC", "")
        GoTo PROC_EXIT
        Resume Next
    End Function

    '**********************************************************************
    'Desc: DES_ECB_ZERO加密作法 使用於DES密碼ECB模式 ZERO填補
    'Parm: KeyStr    PCI秘證金鑰而來的DES金鑰
    '      SourceStr 原來的字串
    'Retn:desHexStr DES轉成HEX的字串
    '
    '***********************************************************************
    Public Function FISC_DES_ECB(ByVal psDesKey As String, ByVal SourceStr As String) As String
        On Error GoTo PROC_ERR
        Dim tdes As New TripleDESCryptoServiceProvider
        Dim KeyNoMacByte() As Byte
        Dim KeyNoMacSourceByte() As Byte
        Dim EncryptrData As Byte()
        Dim desHexStr As String = ""
        ' Here SourceStr is hex data, not text, and ECB takes no IV: each 8-byte block is
        ' encrypted on its own, so equal input blocks yield equal output blocks.
        KeyNoMacSourceByte = HexToBytes(SourceStr)
        KeyNoMacByte = HexToBytes(psDesKey)

        tdes.Key = KeyNoMacByte
        tdes.Mode = CipherMode.ECB
        tdes.Padding = PaddingMode.Zeros

        Dim encryptor As ICryptoTransform = tdes.CreateEncryptor

        EncryptrData = encryptor.TransformFinalBlock(KeyNoMacSourceByte, 0, KeyNoMacSourceByte.Length)

        desHexStr = BytesToHex(EncryptrData)
PROC_EXIT:
        On Error Resume Next
        FISC_DES_ECB = desHexStr
        Exit Function

PROC_ERR:
        ErrorSave("FISC_DES_ECB", "")
        GoTo PROC_EXIT
        Resume Next
    End Function
    Public Function BytesToHex(ByVal baIN() As Byte) As String
        On Error GoTo PROC_ERR

        Dim sRet As String = ""
        Dim b As Byte

        For Each b In baIN
            sRet = sRet & b.ToString("X2")
        Next

PROC_EXIT:
        On Error Resume Next
        BytesToHex = sRet
        Exit Function

PROC_ERR:
        ErrorSave("BytesToHex", "")
        GoTo PROC_EXIT
        Resume Next
    End Function
    Public Function HexToBytes(ByVal psKeyHex As String) As Byte()
        On Error GoTo PROC_ERR

        ' Upper bound is half the length minus one: "0A1B" gives 1, a two-byte array.
        Dim kByte((psKeyHex.Length) / 2 - 1) As Byte
        Dim i As Integer = 0

        'convert keyHex From HexCode To Byte
        For j As Integer = 1 To psKeyHex.Length Step 2
            ' j walks the 1-based odd positions, so Mid takes the pairs "0A" then "1B", giving 10
            ' and 27.
            kByte(i) = Convert.ToByte(Mid(psKeyHex, j, 2), 16)
            i = i + 1
        Next
PROC_EXIT:
        HexToBytes = kByte
        Exit Function

' On a bad pair ErrorSave records it and the array is still returned, holding the bytes parsed
' before the failure and zeros after it.
PROC_ERR:
        ErrorSave("HexToBytes", "")
        GoTo PROC_EXIT
        Resume Next
    End Function

    '這函式需要憑證的password 所以我把公鑰放在本機 能讀取它
    Private Function GetPublicKeyRSA() As String
        ' The RSA public key is an XML key string in POSPublicKey.xml beside the executable; a
        ' missing file gives an empty string, which makes FromXmlString in RSA_EncryptPKCS1 fail
        ' so that function returns empty.
        Dim FileName As String = App.Path & "\" & "POSPublicKey.xml"
        If FileExists(FileName) = False Then Return ""

        Dim Ret As String = ""
        Using SR As New StreamReader(FileName, Text.Encoding.Default)
            Ret = SR.ReadToEnd()
        End Using

        Return Ret
    End Function

    Public Function RSA_EncryptPKCS1(ByVal original As String) As String
        On Error GoTo PROC_ERR
        RSA_EncryptPKCS1 = ""
        Dim MAX_ENCRYPT_BLOCK As Integer

        Dim input As Byte() = Encoding.UTF8.GetBytes(original)

        Dim crypt As New RSACryptoServiceProvider
        '將字串給non-Private RSA Key (PublicKey)
        crypt.FromXmlString(GetPublicKeyRSA())

        ' Runs after the key is loaded, so a missing key file fails before this check; an empty
        ' input returns the empty string set above.
        If input Is Nothing OrElse input.Length <= 0 Then Exit Function
        '獲取加密塊大小(設定block大小) key長度/8 - 11
        MAX_ENCRYPT_BLOCK = crypt.KeySize / 8 - 11
        '新建加密緩存
        Dim buffer(MAX_ENCRYPT_BLOCK - 1) As Byte
        Dim encryptOutput As String = "" '加密後輸出
        Using inStream = New System.IO.MemoryStream(input)
            Using encrtyptStream = New System.IO.MemoryStream()
                While (True)
                    ' Each chunk of up to MAX_ENCRYPT_BLOCK bytes is encrypted separately to
                    ' KeySize / 8 bytes: 600 bytes with a 2048-bit key become chunks of 245, 245
                    ' and 110, then 768 bytes or 1024 Base64 characters, so the receiver must
                    ' split the decoded result into 256-byte pieces.
                    Dim len As Integer = inStream.Read(buffer, 0, MAX_ENCRYPT_BLOCK)
                    If len <= 0 Then Exit While
                    Dim block(len - 1) As Byte
                    Array.Copy(buffer, 0, block, 0, len)
                    Dim encryptBit As Byte() = crypt.Encrypt(block, False)  ' False = PKCS#1 v1.5 填補
                    encrtyptStream.Write(encryptBit, 0, encryptBit.Length)
                End While
                encryptOutput = Convert.ToBase64String(encrtyptStream.ToArray()) '將加密後的作base64
            End Using
        End Using
        RSA_EncryptPKCS1 = encryptOutput
        Exit Function
' Any error, including an unreadable key, is recorded through ErrorSave and the function returns
' the empty string assigned at its start.
PROC_ERR:
        Call ErrorSave("RSA_EncryptOAEP", "")
        Exit Function
        Resume Next
    End Function

    ''' <summary>
    ''' Uses the same AES-CBC-PKCS7 scheme and key and IV rules as EncryptAES, through a
    ''' CryptoStream; only the exact, case-sensitive Format "Base64" gives Base64, any other value
    ''' gives uppercase hex, and failures return an empty string without logging.
    ''' </summary>
    Public Function AES_Encrypt(ByVal Content As String, ByVal Key As String, ByVal IV As String, Optional ByVal Format As String = "Base64") As String
        Try
            Dim RMCrypto As New RijndaelManaged()
            RMCrypto.KeySize = 128
            RMCrypto.Key = Encoding.UTF8.GetBytes(Key) 'key - 密鑰、keyValue 密鑰值
            RMCrypto.IV = Encoding.UTF8.GetBytes(IV)
            RMCrypto.Mode = System.Security.Cryptography.CipherMode.CBC
            RMCrypto.Padding = System.Security.Cryptography.PaddingMode.PKCS7
            Dim str As String = ""
            Dim ct As ICryptoTransform = RMCrypto.CreateEncryptor()
            Dim byt As Byte() = Encoding.UTF8.GetBytes(Content)

            Dim ms As New MemoryStream
            Dim cs As New CryptoStream(ms, ct, CryptoStreamMode.Write)
            cs.Write(byt, 0, byt.Length)
            ' FlushFinalBlock writes the last padded block; without it ms would lack the final 16
            ' bytes.
            cs.FlushFinalBlock()

            If Format = "Base64" Then
                str = Convert.ToBase64String(ms.ToArray, 0, ms.ToArray.Length)
            Else
                Dim ret As New StringBuilder
                For Each b As Byte In ms.ToArray()
                    ret.AppendFormat("{0:X2}", b)
                Next
                str = ret.ToString()
            End If
            ms.Close()
            Return str
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Format must match the one used to encrypt; any value other than "Base64" means Content is
    ''' read as hex pairs.
    ''' </summary>
    Public Function AES_Decrypt(ByVal Content As String, ByVal Key As String, ByVal IV As String, Optional ByVal Format As String = "Base64") As String
        Try
            Dim RMCrypto As ICryptoTransform
            Dim RijndaelM As New RijndaelManaged()
            RijndaelM.KeySize = 128
            RijndaelM.Key = Encoding.UTF8.GetBytes(Key)
            RijndaelM.IV = Encoding.UTF8.GetBytes(IV)
            RijndaelM.Mode = System.Security.Cryptography.CipherMode.CBC
            RijndaelM.Padding = System.Security.Cryptography.PaddingMode.PKCS7
            RMCrypto = RijndaelM.CreateDecryptor()
            Dim str As String
            Dim ms As New MemoryStream()
            Dim cs As New CryptoStream(ms, RMCrypto, CryptoStreamMode.Write)
            If Format = "Base64" Then
                Dim inputByteArray() As Byte = Convert.FromBase64String(Content)
                cs.Write(inputByteArray, 0, inputByteArray.Length)
                cs.FlushFinalBlock()
                str = System.Text.Encoding.GetEncoding("utf-8").GetString(ms.ToArray())
                ms.Close()
            Else
                Dim ConvertArr((Content.Length / 2) - 1) As Byte
                For kk As Integer = 0 To (Content.Length / 2) - 1
                    ConvertArr(kk) = Convert.ToInt32(Content.Substring(kk * 2, 2), 16)
                Next
                cs.Write(ConvertArr, 0, ConvertArr.Length)
                cs.FlushFinalBlock()
                str = System.Text.Encoding.GetEncoding("utf-8").GetString(ms.ToArray())
                ms.Close()
            End If

            Return str
        Catch ex As Exception
            ' A bad key, malformed input or wrong padding all return an empty string, the same
            ' result as decrypting an encrypted empty text.
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' MD5根據輸入的資料，計算出雜湊值
    ''' </summary>
    ''' <param name="SourceText">輸入的資料</param>
    ''' <returns>回傳的雜湊值</returns>
    ''' <remarks></remarks>
    Public Function MD5(ByVal SourceText As String) As String
        Dim ByteSourceText As Byte() = System.Text.Encoding.UTF8.GetBytes(SourceText)
        Dim md5Provider As New MD5CryptoServiceProvider()
        Dim ByteHash As Byte() = md5Provider.ComputeHash(ByteSourceText)
        Dim ResultString As String = ""
        For i As Integer = 0 To ByteHash.Length - 1
            ' x2 gives lowercase hex, unlike the uppercase SHA256 and SHA512, so the 16-byte
            ' digest becomes 32 lowercase characters.
            ResultString &= ByteHash(i).ToString("x2")
        Next
        Return ResultString
    End Function

    ''' <summary>
    ''' Chooses how HMAC_SHA256_64Base escapes its input; in this module only Uri_EscapeString
    ''' changes anything.
    ''' </summary>
    Public Enum UrlEnCodeEnum
        Net_UrlEnCode
        Web_UrlEnCode
        Uri_EscapeString
        Uri_EscapeData
        None
    End Enum
End Module
