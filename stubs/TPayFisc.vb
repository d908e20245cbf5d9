' Stands in for the FISC Taiwan Pay QR service (XML over HTTP) that class TPAY posts to at
' [TPAY] WebUrl + QRauth, refund2543, orderinquery or echoTest.
Imports System.Security.Cryptography
Imports System.Web
Imports System.Xml.Linq

Public Class TPayFisc
    Implements IHttpStub

    Private Shared ReadOnly mLock As New Object
    Private Shared mMerchants As Dictionary(Of String, String())  ' merchantId: id, terminal, bank, verify parameter
    Private Shared mBuyers As Dictionary(Of String, String())     ' buyerID: id, card, balance
    ' orderNumber: order, amt (12 digits), buyer, card, srrn, systemDateTime, localDate, localTime, trace, refunded cents, refund srrn
    Private Shared ReadOnly mPays As New Dictionary(Of String, String())
    Private Shared miSrrn As Long

    Public ReadOnly Property Prefix As String Implements IHttpStub.Prefix
        Get
            Return "/tpay/"
        End Get
    End Property

    Public Function Handle(pReq As StubRequest, ByRef piStatus As Integer, ByRef psContentType As String) As String Implements IHttpStub.Handle
        psContentType = "application/xml; charset=utf-8"
        SyncLock mLock
            If mMerchants Is Nothing Then
                mMerchants = Seed.Table("TPAY_MERCHANTS")
                mBuyers = Seed.Table("TPAY_BUYERS")
            End If
            Dim lsEp As String = pReq.Path.ToLower.Replace("fiscii/", "").Replace("pos-pay", "qrauth")
            ' Form mode (Focas=N) sends k=v pairs unencoded but for buyerID, and gets the XML inside JSON.
            Dim lbForm As Boolean = Not pReq.Body.StartsWith("<")
            Dim lF As Dictionary(Of String, String) = If(lbForm,
                pReq.Body.Split("&"c).Select(Function(kv) kv.Split({"="c}, 2)).ToDictionary(Function(a) a(0), Function(a) a.Last),
                XDocument.Parse(pReq.Body).Root.Elements.ToDictionary(Function(e) e.Name.LocalName, Function(e) e.Value))
            Dim lsXml As String = Answer(lF, lsEp, piStatus)
            If Not lbForm OrElse piStatus <> 200 Then Return lsXml
            psContentType = "application/json; charset=utf-8"
            Dim lbOk As Boolean = lsXml.Contains("<responseCode>0000<"), liAmt As Integer = CInt(Val(Fld(lF, "amt")) / 100)
            Return New JObject From {{"result", lbOk}, {"message", If(lbOk, "ok", "refused")}, {"data", New JObject From {
                {"twpay_result", lsXml}, {"original_amt", liAmt}, {"discount_amt", 0}, {"final_amt", liAmt}}}}.ToString(Newtonsoft.Json.Formatting.None)
        End SyncLock
    End Function

    Private Shared Function Answer(pF As Dictionary(Of String, String), psEp As String, ByRef piStatus As Integer) As String
        Dim lsRoot As String = "FiscII" & psEp & "Res"
        Dim lM As String() = Nothing
        If Not mMerchants.TryGetValue(Fld(pF, "merchantId"), lM) OrElse lM(1) <> Fld(pF, "terminalId") OrElse lM(2) <> Fld(pF, "acqBank") Then Return Res(lsRoot, "4507")
        ' verifyCode: the values of every other field in name order, then the verify parameter.
        Dim lsMac As String = String.Concat(pF.Where(Function(p) p.Key <> "verifyCode").OrderBy(Function(p) p.Key, StringComparer.Ordinal).Select(Function(p) p.Value)) & lM(3)
        If Not Sha(lsMac).Equals(Fld(pF, "verifyCode"), StringComparison.OrdinalIgnoreCase) Then Return Res(lsRoot, "0018")
        Dim lsNow As String = Now.ToString("yyyyMMddHHmmss")
        Select Case psEp
            Case "echotest"
                Return Res(lsRoot, "0000", "traceNumber", pF("traceNumber"), "localDate", pF("localDate"), "localTime", pF("localTime"))
            Case "qrauth"
                Dim lsTag As String = CStr(JObject.Parse(Fld(pF, "otherInfo"))("tag05"))
                Dim lsPlain As String = pF("traceNumber") & lM(0) & pF("localDate") & lM(1) & pF("localTime") & lM(2) & "00"
                If Not Right(Des(lM(3), lsPlain), 8).Equals(lsTag, StringComparison.OrdinalIgnoreCase) Then Return Res(lsRoot, "0018")
                Dim lB As String() = Nothing
                If Not mBuyers.TryGetValue(HttpUtility.UrlDecode(Fld(pF, "buyerID")), lB) Then Return Res(lsRoot, "4401")
                If mPays.ContainsKey(pF("orderNumber")) Then Return Res(lsRoot, "0082")
                Dim ldAmt As Decimal = CDec(pF("amt")) / 100
                If CDec(lB(2)) < ldAmt Then Return Res(lsRoot, "4505")
                lB(2) = CStr(CDec(lB(2)) - ldAmt)
                miSrrn += 1
                Dim lP As String() = {pF("orderNumber"), pF("amt"), lB(0), lB(1), miSrrn.ToString("D12"), lsNow, pF("localDate"), pF("localTime"), pF("traceNumber"), "0", ""}
                mPays(lP(0)) = lP
                Return Res(lsRoot, "0000", "cardNumber", lP(3), "orderNumber", lP(0), "srrn", lP(4), "systemDateTime", lsNow,
                           "localDate", lP(6), "localTime", lP(7), "traceNumber", lP(8))
            Case "refund2543"
                Dim lOrg As JObject = JObject.Parse(Fld(pF, "orgTxnData"))
                Dim lP As String() = mPays.Values.FirstOrDefault(Function(p) p(4) = CStr(lOrg("tag08")) AndAlso p(5) = CStr(lOrg("tag04")) AndAlso p(3) = Fld(pF, "cardNumber"))
                If lP Is Nothing Then Return Res(lsRoot, "0081")
                Dim llAmt As Long = CLng(pF("amt"))
                If CLng(lP(9)) + llAmt > CLng(lP(1)) Then Return Res(lsRoot, "0023")
                lP(9) = CStr(CLng(lP(9)) + llAmt)
                mBuyers(lP(2))(2) = CStr(CDec(mBuyers(lP(2))(2)) + llAmt / 100D)
                miSrrn += 1
                lP(10) = miSrrn.ToString("D12")
                Return Res(lsRoot, "0000", "cardNumber", lP(3), "orderNumber", pF("orderNumber"), "srrn", lP(10), "systemDateTime", lsNow,
                           "localDate", pF("localDate"), "localTime", pF("localTime"), "traceNumber", pF("traceNumber"))
            Case "orderinquery"
                Dim lP As String() = Nothing
                If Not mPays.TryGetValue(Fld(pF, "orderNumber"), lP) Then Return Res(lsRoot, "0081")
                Dim lOrg As New JObject From {{"tag04", lP(5)}, {"tag05", lP(8)}, {"tag06", lP(7)}, {"tag07", lP(6)}, {"tag08", lP(4)}}
                If lP(10) <> "" Then lOrg("tag10") = "8"
                Return Res(lsRoot, "0000", "cardNumber", lP(3), "orderNumber", lP(0), "srrn", If(lP(10) <> "", lP(10), lP(4)), "systemDateTime", lP(5),
                           "localDate", pF("localDate"), "localTime", pF("localTime"), "traceNumber", pF("traceNumber"),
                           "orgTxnData", lOrg.ToString(Newtonsoft.Json.Formatting.None))
        End Select
        piStatus = 404
        Return "no such service"
    End Function

    Private Shared Function Fld(pF As Dictionary(Of String, String), psName As String) As String
        Dim lsValue As String = Nothing
        Return If(pF.TryGetValue(psName, lsValue), lsValue, "")
    End Function

    ''' <summary>The XML reply: responseCode, then the given name, value pairs.</summary>
    Private Shared Function Res(psRoot As String, psCode As String, ParamArray psPairs() As String) As String
        Dim lRoot As New XElement(psRoot, New XElement("responseCode", psCode))
        For i As Integer = 0 To psPairs.Length - 2 Step 2
            lRoot.Add(New XElement(psPairs(i), psPairs(i + 1)))
        Next
        Return "<?xml version=""1.0"" encoding=""UTF-8""?>" & lRoot.ToString(SaveOptions.DisableFormatting)
    End Function

    Private Shared Function Sha(psText As String) As String
        Using lSha As SHA256 = SHA256.Create
            Return String.Concat(lSha.ComputeHash(Encoding.UTF8.GetBytes(psText)).Select(Function(b) b.ToString("X2")))
        End Using
    End Function

    ''' <summary>3DES-CBC, zero padding, key from hex, IV "FOCASAPI"; upper-case hex.</summary>
    Private Shared Function Des(psHexKey As String, psText As String) As String
        Using lDes As TripleDES = TripleDES.Create
            lDes.Key = Enumerable.Range(0, psHexKey.Length \ 2).Select(Function(i) Convert.ToByte(psHexKey.Substring(i * 2, 2), 16)).ToArray
            lDes.IV = Encoding.ASCII.GetBytes("FOCASAPI")
            lDes.Mode = CipherMode.CBC
            lDes.Padding = PaddingMode.Zeros
            Dim lbText As Byte() = Encoding.UTF8.GetBytes(psText)
            Return String.Concat(lDes.CreateEncryptor.TransformFinalBlock(lbText, 0, lbText.Length).Select(Function(b) b.ToString("X2")))
        End Using
    End Function
End Class
