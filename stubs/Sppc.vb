' Stands in for the SPPC coupon service (v1/coupon, v1/coupon/status, v1/coupon/tx/{id}), called
' by class SPPC. Checks x-api-key and merchantCode against [SPPC] APIKey and MerchantCode of the
' shipped DRALETO.ini; coupons seeded under [SPPC] (couponStatus 1 usable, 2 redeemed).
Public Class SppcService
    Implements IHttpStub

    Private Const ApiKey As String = "ak-5d8e21f0b7c4"   ' [SPPC] APIKey in src/DRALETO.ini
    Private Const Merchant As String = "MC0042"          ' [SPPC] MerchantCode

    Private Shared mStatus As New Dictionary(Of String, Integer)
    Private Shared mTx As New Dictionary(Of String, String)   ' open txID -> coupon code
    Private Shared mSeq As Integer = 0

    Public Sub New()
        For Each lsLine As String In Seed.Lines("SPPC")   ' coupon code,couponStatus
            Dim f() As String = lsLine.Split(","c)
            mStatus(f(0)) = CInt(f(1))
        Next
    End Sub

    Public ReadOnly Property Prefix As String Implements IHttpStub.Prefix
        Get
            Return "/sppc/"
        End Get
    End Property

    Private Shared Function Reply(ByRef piStatus As Integer, piHttp As Integer, psStatus As String, psMsg As String, Optional pData As JObject = Nothing) As String
        piStatus = piHttp
        Dim lReply As New JObject From {{"Status", psStatus}, {"Message", psMsg}, {"StatusCode", piHttp.ToString}}
        If pData IsNot Nothing Then lReply("Data") = pData
        Return lReply.ToString(Newtonsoft.Json.Formatting.None)
    End Function

    Public Function Handle(pReq As StubRequest, ByRef piStatus As Integer, ByRef psContentType As String) As String Implements IHttpStub.Handle
        If pReq.Headers("x-api-key") <> ApiKey Then Return Reply(piStatus, 401, "Unauthorized", "Invalid API key")
        Dim lBody As JObject = If(pReq.Body = "", New JObject, JObject.Parse(pReq.Body))
        Dim lsMerchant As String = If(pReq.Method = "GET", pReq.Query("merchantCode"), lBody.Value(Of String)("merchantCode"))
        Dim lsCode As String = If(pReq.Method = "GET", pReq.Query("couponCode"), lBody.Value(Of String)("couponCode"))
        If lsMerchant <> Merchant Then Return Reply(piStatus, 403, "Forbidden", "Unknown merchant")
        SyncLock mStatus
            If pReq.Method = "DELETE" AndAlso pReq.Path.StartsWith("v1/coupon/tx/") Then
                Dim lsTx As String = pReq.Path.Substring("v1/coupon/tx/".Length)
                If Not mTx.TryGetValue(lsTx, lsCode) Then Return Reply(piStatus, 404, "NotFound", "Transaction not found")
                mTx.Remove(lsTx)
                mStatus(lsCode) = 1
                Return Reply(piStatus, 200, "Success", "Refunded", New JObject From {{"couponStatus", 1}})
            End If
            If lsCode Is Nothing OrElse Not mStatus.ContainsKey(lsCode) Then Return Reply(piStatus, 404, "NotFound", "Coupon not found")
            Select Case pReq.Method & " " & pReq.Path
                Case "GET v1/coupon/status"
                    Return Reply(piStatus, 200, "Success", "OK", New JObject From {{"couponStatus", mStatus(lsCode)}})
                Case "POST v1/coupon"
                    If mStatus(lsCode) <> 1 Then Return Reply(piStatus, 409, "Conflict", "Coupon not available")
                    mStatus(lsCode) = 2
                    mSeq += 1
                    Dim lsTx As String = "TX" & mSeq.ToString("00000")
                    mTx(lsTx) = lsCode
                    Return Reply(piStatus, 200, "Success", "Redeemed", New JObject From {{"txID", lsTx}})
                Case "DELETE v1/coupon"
                    If mStatus(lsCode) <> 2 Then Return Reply(piStatus, 409, "Conflict", "Coupon not redeemed")
                    For Each lsTx As String In mTx.Where(Function(t) t.Value = lsCode).Select(Function(t) t.Key).ToList
                        mTx.Remove(lsTx)
                    Next
                    mStatus(lsCode) = 1
                    Return Reply(piStatus, 200, "Success", "Refunded", New JObject From {{"couponStatus", 1}})
            End Select
        End SyncLock
        Return Reply(piStatus, 404, "NotFound", "No such API")
    End Function
End Class
