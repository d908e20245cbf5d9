' Stands in for the LINE voucher pay-shop service (channel LNTK, [LNTK] WebUrl): redeem and
' reverse-redeem of vouchers, each request signed with HMAC-SHA256 of the secret key.
Imports System.Security.Cryptography

Public Class LineTKStub
    Implements IHttpStub

    ' Shipped ini values: [LNTK] SecretKey, Channel, StoreID.
    Private Const SecretKey As String = "LntkSecret0425", ChannelID As String = "1650000425", ShopCode As String = "SHOP01"
    Private Shared mLock As New Object
    ''' <summary>voucher number -> product code, face value, transaction id that redeemed it ("" = unused).</summary>
    Private Shared mVouchers As Dictionary(Of String, String())

    Public ReadOnly Property Prefix As String Implements IHttpStub.Prefix
        Get
            Return "/lntk/"
        End Get
    End Property

    Public Function Handle(pReq As StubRequest, ByRef piStatus As Integer, ByRef psContentType As String) As String Implements IHttpStub.Handle
        SyncLock mLock
            If mVouchers Is Nothing Then
                mVouchers = New Dictionary(Of String, String())
                For Each lsLine In Seed.Lines("LNTK_VOUCHERS")
                    Dim a = lsLine.Split(","c)
                    mVouchers(a(0)) = {a(1), a(2), ""}
                Next
            End If
            Dim lsNonce As String = pReq.Headers("X-LINE-Nonce")
            Dim lsSign As String
            Using lHmac As New HMACSHA256(Encoding.UTF8.GetBytes(SecretKey))
                lsSign = Convert.ToBase64String(lHmac.ComputeHash(Encoding.UTF8.GetBytes(SecretKey & "/" & pReq.Path & pReq.Body & lsNonce)))
            End Using
            If pReq.Headers("X-LINE-Authorization") <> lsSign OrElse pReq.Headers("X-LINE-ChannelId") <> ChannelID OrElse
                pReq.Headers("X-LINE-ShopCode") <> ShopCode Then
                piStatus = 401
                Return Fail("1001", "authorization failed")
            End If
            Dim lBody As JObject = JObject.Parse(pReq.Body)
            Dim lsTxn As String = CStr(lBody("requestTransactionId"))
            Dim lVoucher As JToken = lBody("voucherList")(0)
            Dim lsNumber As String = CStr(lVoucher("voucherNumber"))
            If Not mVouchers.ContainsKey(lsNumber) Then piStatus = 404 : Return Fail("1101", "voucher " & lsNumber & " not found")
            Dim lRec() As String = mVouchers(lsNumber)
            Select Case pReq.Path
                Case "v1/payshop/vouchers/redeem"
                    If lRec(2) <> "" Then piStatus = 400 : Return Fail("1102", "voucher " & lsNumber & " already redeemed")
                    If CDec(lVoucher("redeemAmount")) > CDec(lRec(1)) Then piStatus = 400 : Return Fail("1103", "redeem amount over face value " & lRec(1))
                    lRec(2) = lsTxn
                Case "v1/payshop/vouchers/reverse-redeem"
                    If lRec(2) = "" OrElse lRec(2) <> CStr(lBody("originalRequestTransactionId")) Then
                        piStatus = 400
                        Return Fail("1104", "no redeem " & CStr(lBody("originalRequestTransactionId")) & " for voucher " & lsNumber)
                    End If
                    lRec(2) = ""
                Case Else
                    piStatus = 404
                    Return Fail("1000", "unknown path")
            End Select
            ' A cash voucher has no product, and its reply no info.
            Return New JObject From {{"returnCode", "0000"}, {"returnMessage", "OK"},
                {"info", If(lRec(0) = "", Nothing, New JObject From {{"voucherList", New JArray(New JObject From {{"voucherNumber", lsNumber}, {"productCode", lRec(0)}})}})}}.ToString(Newtonsoft.Json.Formatting.None)
        End SyncLock
    End Function

    Private Shared Function Fail(psCode As String, psMessage As String) As String
        Return New JObject From {{"returnCode", psCode}, {"returnMessage", psMessage}}.ToString(Newtonsoft.Json.Formatting.None)
    End Function
End Class
