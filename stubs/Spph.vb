' Stands in for the SPPH partner coupon service (check-coupon), called by class SPPH. It has no
' credentials. A coupon code seeded under [SPPH] redeems once; the reply is compact JSON.
Public Class SpphService
    Implements IHttpStub

    Private Class Coupon
        Public CouponId As Integer, UserId As Integer, Name As String, RedeemId As Integer
    End Class
    Private Shared mCoupons As New Dictionary(Of String, Coupon)
    Private Shared mSeq As Integer = 500

    Public Sub New()
        For Each lsLine As String In Seed.Lines("SPPH")   ' code,coupon id,user id,name
            Dim f() As String = lsLine.Split(","c)
            mCoupons(f(0)) = New Coupon With {.CouponId = CInt(f(1)), .UserId = CInt(f(2)), .Name = f(3)}
        Next
    End Sub

    Public ReadOnly Property Prefix As String Implements IHttpStub.Prefix
        Get
            Return "/spph/"
        End Get
    End Property

    Public Function Handle(pReq As StubRequest, ByRef piStatus As Integer, ByRef psContentType As String) As String Implements IHttpStub.Handle
        Dim lReply As New JObject
        Dim c As Coupon = Nothing
        If pReq.Path <> "check-coupon" Then
            piStatus = 404
            Return "{""result"":false,""message"":""Not Found""}"
        End If
        If JObject.Parse(pReq.Body).Value(Of String)("code") = "" Then
            piStatus = 422
            Return New JObject From {{"message", "請輸入優惠券代碼"}}.ToString(Newtonsoft.Json.Formatting.None)
        End If
        SyncLock mCoupons
            If Not mCoupons.TryGetValue(JObject.Parse(pReq.Body).Value(Of String)("code"), c) Then
                lReply = New JObject From {{"result", False}, {"message", "查無此優惠券"}}
            ElseIf c.RedeemId <> 0 Then
                lReply = New JObject From {{"result", False}, {"message", "優惠券已使用"}}
            Else
                mSeq += 1
                c.RedeemId = mSeq
                lReply = New JObject From {{"result", True}, {"message", "兌換成功"}, {"data", New JObject From {
                    {"id", c.RedeemId}, {"coupon_id", c.CouponId},
                    {"coupon", New JObject From {{"id", c.CouponId}, {"user_id", c.UserId}, {"name", c.Name}}}}}}
            End If
        End SyncLock
        Return lReply.ToString(Newtonsoft.Json.Formatting.None)
    End Function
End Class
