' Stands in for the UGUO member, coupon and stamp service (Call_UGUO). Every body is
' {"EncodeData":"<Base64>"}: the JSON cut in blocks, each RSA-encrypted (PKCS#1 v1.5) with the
' public key the program ships as POSPublicKey.xml; this stand-in holds the private key.
Imports System.Security.Cryptography

Public Class UGUO
    Implements IHttpStub
    ' The private half of src/POSPublicKey.xml.
    Private Const PrivateKey As String = "<RSAKeyValue><Modulus>jKTiXduWVgGtRaN7bFBDpTDzs3BBsbH7uIkSgRxt+5e09jUtPHcCwLzZuD57q7AkhG3uap2I7oWIpK+rq6c6FMN7+UgEcuyGr6OYXsVVi0Zh/BOSuReoP8p2IC5DR2oJg3FDcjT303vrwx6bbxpKXzDikSRI6Z53h9HEgctJK6c=</Modulus><Exponent>AQAB</Exponent><P>lq9cIap7oFffIbNLN0y4YUVBMELDZd76LqfFmGx/RJLhOFuqVNHv7hjmvuLz2oZ+3E2WE192D6XCAtCAeW8lhw==</P><Q>7vD/Xk7GZjPfxILouSBKDpaUkTr6abBABpVaQYgZBC/qrsPXN2DQyaYnOab0dUX/zQ9zSPAilxTLepXGq+lQ4Q==</Q><DP>Ud5u6R+uUXzMj4vRZvc5CihNdcIgVb3jIewncFwqfYBr+2naToFNoYhH/hhisyz1yg4hZt8rzu6ZTVwpIVEhCw==</DP><DQ>qr+brdgbXVO6l6J5Djot0ej3eCUuZ7Jkvo+iNOw9/EkFqygWNuO/sCpFI6TUUq3YE8DzwG6iOVbJ5er8U0Ni4Q==</DQ><InverseQ>MuECQueqG2r6tvn7+r65Zj+c0SQY0IZ5oVnX/zdwtgyYXfYXR7g+nJwN8gvOnI/AxIE78KV45CVgIY7hVdz/UA==</InverseQ><D>DZfKAQQ+DWXwFzDrttYzE34dr5QD5WasS3OEBFJ5Fr3c0YbmLlfaPkKCUFpJnZhSjzIIvukm2NazFCeeUeLBrCZoWWGCI2G21RmYqUcWilMheAaq3HZlZLK9ZZjAWhC/QvHo81N8aInpQEDDpOFhNRgkAbGEGR04eIE68jQjhYE=</D></RSAKeyValue>"
    ' The values shipped in DRALETO.ini [UGUO].
    Private Const Account As String = "UGPOS01", Key As String = "uguo-key-01", PosID As String = "UGPOS-001"

    Private Shared ReadOnly mLock As New Object
    ' MemberID|Phone|QRCode|Name
    Private Shared ReadOnly mMembers As List(Of String()) = Seed.Lines("UGUO_MEMBER").Select(Function(s) s.Split("|"c)).ToList
    ' Coupons and stamp cards: QRCode|ID|MemberID|name|quantity left|cash per unit; "C" or "S" in front.
    Private Shared ReadOnly mItems As List(Of String()) = Seed.Lines("UGUO_COUPON").Select(Function(s) ("C|" & s).Split("|"c)).
        Concat(Seed.Lines("UGUO_STAMP").Select(Function(s) ("S|" & s).Split("|"c))).ToList
    Private Shared ReadOnly mTokens As New HashSet(Of String)
    ' TraSerialNo -> Order_No, item ID, quantity (stamps added are positive, redeemed negative).
    Private Shared ReadOnly mTrans As New Dictionary(Of String, String())

    Public ReadOnly Property Prefix As String Implements IHttpStub.Prefix
        Get
            Return "/uguo/"
        End Get
    End Property

    Public Function Handle(pReq As StubRequest, ByRef piStatus As Integer, ByRef psContentType As String) As String Implements IHttpStub.Handle
        Dim lsApi As String = pReq.Path.Substring(pReq.Path.IndexOf("/"c) + 1)
        If lsApi = "" Then Return Answer("404", "查無此服務")
        Dim p As JObject
        Try
            p = JObject.Parse(Decrypt(CStr(JObject.Parse(pReq.Body)("EncodeData"))))
        Catch ex As Exception
            Return Answer("900", "EncodeData無法解密")
        End Try
        SyncLock mLock
            If lsApi = "GetToken" Then
                If CStr(p("POSAccount")) <> Account OrElse CStr(p("Key")) <> Key Then Return Answer("101", "帳號或金鑰錯誤")
                Dim lsToken As String = "UGTK" & Guid.NewGuid.ToString("N").Substring(0, 12)
                mTokens.Add(lsToken)
                Return Answer("0", "", {"EncodeToken", lsToken})
            End If
            If CStr(p("KEY")) <> Key OrElse CStr(p("POS_ID")) <> PosID Then Return Answer("101", "帳號或金鑰錯誤")
            If Not mTokens.Contains(CStr(p("Token"))) Then Return Answer("102", "Token無效")
            Dim lM As String() = mMembers.FirstOrDefault(Function(m) m(0) = CStr(p("MemberID")) OrElse m(1) = CStr(p("Phone")) OrElse m(2) = CStr(p("QRCode")))
            Select Case lsApi
                Case "POSGetMemberInfo"
                    If lM Is Nothing Then Return Answer("201", "查無會員")
                    Dim lO As JObject = JObject.Parse(Answer("0", "", {"Name", lM(3)}, {"Phone", lM(1)}, {"MemberID", lM(0)}))
                    lO("StampReps") = Reps(lM(0), "S", "Stamp_ID", "StampName")
                    lO("CouponReps") = Reps(lM(0), "C", "Coupon_ID", "CouponName")
                    Return lO.ToString
                Case "POSTraRewardQR", "POSTraRewardPhone"
                    If lM Is Nothing Then Return Answer("201", "查無會員")
                    Dim lCard As String() = mItems.FirstOrDefault(Function(i) i(0) = "S" AndAlso i(3) = lM(0))
                    If lCard Is Nothing Then Return Answer("202", "會員無集點卡")
                    Return Book("RW", CStr(p("Order_No")), lCard, CInt(Int(Val(CStr(p("Cash"))) / 100)))
                Case "POSRedeemCouponQR", "POSRedeemStampQR"
                    Dim lsKind As String = If(lsApi.Contains("Coupon"), "C", "S")
                    Dim lItem As String() = mItems.FirstOrDefault(Function(i) i(0) = lsKind AndAlso i(1) = CStr(p("QRCode")) AndAlso CInt(i(5)) > 0)
                    If lItem Is Nothing Then Return Answer("301", If(lsKind = "C", "查無可用票券", "查無可用印花"))
                    Dim lO As JObject = JObject.Parse(Answer("0", ""))
                    lO(If(lsKind = "C", "CouponReps", "StampReps")) = New JArray(New JObject From {{If(lsKind = "C", "Coupon_ID", "Stamp_ID"), lItem(2)}})
                    Return lO.ToString
                Case "POSRedeemCoupon", "POSRedeemPoint"
                    If lM Is Nothing Then Return Answer("201", "查無會員")
                    Dim lbCoupon As Boolean = lsApi = "POSRedeemCoupon"
                    Dim lsId As String = CStr(If(lbCoupon, p("RedeemCouponData")(0)("Coupon_ID"), p("Stamp_ID")))
                    Dim liQty As Integer = CInt(Val(CStr(If(lbCoupon, p("RedeemCouponData")(0)("RedeemQuantity"), p("RedeemQuantity")))))
                    Dim lItem As String() = mItems.FirstOrDefault(Function(i) i(2) = lsId AndAlso i(3) = lM(0))
                    If lItem Is Nothing Then Return Answer("303", "票券不屬於此會員")
                    If liQty <= 0 OrElse liQty > CInt(lItem(5)) Then Return Answer("302", "數量不足")
                    Dim lO As JObject = JObject.Parse(Book(If(lbCoupon, "RC", "RP"), CStr(p("Order_No")), lItem, -liQty))
                    If lO("TraSerialNo") Is Nothing Then Return lO.ToString
                    Dim lResult As New JObject From {{"TraSerialNo", lO("TraSerialNo")}, {"RemainingQuantity", lItem(5)}}
                    Dim lsCash As String = CStr(liQty * CInt(lItem(6)))
                    If lbCoupon Then lResult("Cash") = lsCash Else lO("Cash") = lsCash
                    lO(If(lbCoupon, "RedeemInfoResults", "RedeemPointInfoResults")) = New JArray(lResult)
                    Return lO.ToString
                Case "POSTraReversalCoupon", "POSTraReversal"
                    Dim lT As String() = Nothing
                    If Not mTrans.TryGetValue(CStr(p("TraSerialNo")), lT) OrElse lT(0) <> CStr(p("Order_No")) OrElse
                        (lsApi = "POSTraReversalCoupon") <> CStr(p("TraSerialNo")).StartsWith("RC") Then Return Answer("501", "查無交易")
                    Dim lItem As String() = mItems.First(Function(i) i(2) = lT(1))
                    lItem(5) = CStr(CInt(lItem(5)) - CInt(lT(2)))
                    mTrans.Remove(CStr(p("TraSerialNo")))
                    Return Answer("0", "")
            End Select
        End SyncLock
        Return Answer("404", "查無此服務")
    End Function

    ''' <summary>Adds piQty to the item and keeps the transaction for a reversal.</summary>
    Private Shared Function Book(psKind As String, psOrder As String, pItem As String(), piQty As Integer) As String
        Dim lsSerial As String = psKind & psOrder
        If mTrans.ContainsKey(lsSerial) Then Return Answer("401", "訂單重複")
        pItem(5) = CStr(CInt(pItem(5)) + piQty)
        mTrans(lsSerial) = {psOrder, pItem(2), CStr(piQty)}
        Return Answer("0", "", {"TraSerialNo", lsSerial})
    End Function

    Private Shared Function Reps(psMember As String, psKind As String, psId As String, psName As String) As JArray
        Return New JArray(mItems.Where(Function(i) i(0) = psKind AndAlso i(3) = psMember AndAlso CInt(i(5)) > 0).
            Select(Function(i) New JObject From {{psId, i(2)}, {psName, i(4)}, {"Quantity", CInt(i(5))}}))
    End Function

    Private Shared Function Decrypt(psData As String) As String
        Using lRsa As New RSACryptoServiceProvider
            lRsa.FromXmlString(PrivateKey)
            Dim lbAll() As Byte = Convert.FromBase64String(psData)
            Dim liBlock As Integer = lRsa.KeySize \ 8
            Dim lOut As New MemoryStream
            For i As Integer = 0 To lbAll.Length - 1 Step liBlock
                Dim lbPlain() As Byte = lRsa.Decrypt(lbAll.Skip(i).Take(liBlock).ToArray, False)
                lOut.Write(lbPlain, 0, lbPlain.Length)
            Next
            Return Encoding.UTF8.GetString(lOut.ToArray)
        End Using
    End Function

    Private Shared Function Answer(psCode As String, psMsg As String, ParamArray pFields()() As String) As String
        Dim lO As New JObject From {{"ErrorCode", psCode}, {"ErrorMsg", psMsg}}
        For Each lF As String() In pFields
            lO(lF(0)) = lF(1)
        Next
        Return lO.ToString
    End Function
End Class
