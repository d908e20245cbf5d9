' Stands in for the CKLP mobile payment service that Call_CKLP posts to at [CKLP] WEBURL +
' "scanPay" (charge a wallet's QR code) and "order/refund".
Imports System.Security.Cryptography
Imports System.Web
Imports Newtonsoft.Json

Public Class CklpPay
    Implements IHttpStub

    Private Shared ReadOnly mLock As New Object
    Private Shared mStores As Dictionary(Of String, String())   ' store_id: id, secret
    Private Shared mWallets As Dictionary(Of String, String())  ' qrcode: code, channel, balance
    Private Shared ReadOnly mOrders As New Dictionary(Of String, String())  ' transaction_id: id, store, qrcode, amount not yet refunded
    Private Shared miSeq As Integer

    Public ReadOnly Property Prefix As String Implements IHttpStub.Prefix
        Get
            Return "/cklp/"
        End Get
    End Property

    Public Function Handle(pReq As StubRequest, ByRef piStatus As Integer, ByRef psContentType As String) As String Implements IHttpStub.Handle
        SyncLock mLock
            If mStores Is Nothing Then
                mStores = Seed.Table("CKLP_STORES")
                mWallets = Seed.Table("CKLP_WALLETS")
            End If
            Dim lForm = HttpUtility.ParseQueryString(pReq.Body)
            Dim lsAmt As String = If(lForm("amount"), ""), ldAmt As Decimal
            If Not Decimal.TryParse(lsAmt, ldAmt) OrElse ldAmt <= 0 Then Return Reply("1003", "invalid amount")
            Select Case pReq.Path.ToLower
                Case "scanpay"
                    If Not mStores.ContainsKey(If(lForm("store_id"), "")) Then Return Reply("1001", "unknown store")
                    Dim lS As String() = mStores(lForm("store_id"))
                    If Not Sha(lS(0) & "," & lForm("order_no") & "," & lsAmt & "," & lForm("currency") & "," & lS(1)).Equals(lForm("token"), StringComparison.OrdinalIgnoreCase) Then Return Reply("1002", "token error")
                    If Not mWallets.ContainsKey(If(lForm("qrcode"), "")) Then Return Reply("2001", "invalid qrcode")
                    Dim lW As String() = mWallets(lForm("qrcode"))
                    If lForm("channel") IsNot Nothing AndAlso lForm("channel") <> lW(1) Then Return Reply("2002", "qrcode is not " & lForm("channel"))
                    If CDec(lW(2)) < ldAmt Then Return Reply("2003", "insufficient balance")
                    lW(2) = CStr(CDec(lW(2)) - ldAmt)
                    miSeq += 1
                    Dim lsTxn As String = "CT" & miSeq.ToString("00000")
                    mOrders(lsTxn) = {lsTxn, lS(0), lW(0), CStr(ldAmt)}
                    Return Reply("0000", "OK", New JObject From {{"transaction_id", lsTxn}, {"channel_name", lW(1)}, {"order_status", "PAID"}})
                Case "order/refund"
                    Dim lsTxn As String = If(lForm("transaction_id"), "")
                    If Not mOrders.ContainsKey(lsTxn) Then Return Reply("3001", "transaction not found")
                    Dim lO As String() = mOrders(lsTxn)
                    If Not Sha(lsTxn & "," & lsAmt & "," & mStores(lO(1))(1)).Equals(lForm("token"), StringComparison.OrdinalIgnoreCase) Then Return Reply("1002", "token error")
                    If CDec(lO(3)) < ldAmt Then Return Reply("3002", "refund exceeds paid amount")
                    lO(3) = CStr(CDec(lO(3)) - ldAmt)
                    mWallets(lO(2))(2) = CStr(CDec(mWallets(lO(2))(2)) + ldAmt)
                    miSeq += 1
                    Return Reply("0000", "OK", New JObject From {{"refund_transaction_id", "RT" & miSeq.ToString("00000")}})
            End Select
            piStatus = 404
            Return "no such service"
        End SyncLock
    End Function

    Private Shared Function Reply(psCode As String, psText As String, Optional pData As JObject = Nothing) As String
        Dim lR As New JObject From {{"return_code", psCode}, {"return_message", psText}}
        If pData IsNot Nothing Then lR("data") = pData
        Return lR.ToString(Formatting.None)
    End Function

    Private Shared Function Sha(psText As String) As String
        Using lSha As SHA256 = SHA256.Create
            Return String.Concat(lSha.ComputeHash(Encoding.UTF8.GetBytes(psText)).Select(Function(b) b.ToString("X2")))
        End Using
    End Function
End Class
