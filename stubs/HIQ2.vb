' Stands in for the HIQ2 membership service (Call_HIQ2): members, coupons, points and sales.
' Every body is {"sign":"<Base64 JSON>.<Base64 HMAC-SHA256>"}, signed with [HIQ2] SignKey, or
' SignKey_S on the server-side paths (coupon_send, coupon_void), which also carry device-uuid.
Imports System.Security.Cryptography
Imports Newtonsoft.Json

Public Class HIQ2
    Implements IHttpStub
    ' The values shipped in DRALETO.ini [HIQ2].
    Private Const SignKey As String = "hiq2-pos-sign-key-2024", SignKeyS As String = "hiq2-srv-sign-key-2024"
    Private Const AppID As String = "HIQ2-POS-APP", AppIDS As String = "HIQ2-SRV-APP", DeviceUUID As String = "HIQ2-DEV-0001"
    Private Const Brand As String = "BR01", Store As String = "ST001", Source As String = "SRC-POS-01"
    ' The one point type this service keeps, and how many coupons one list page holds.
    Private Const PointCode As String = "PT01", PointTitle As String = "會員點數", PageSize As Integer = 2

    Private Class Member
        Public Mobile, CardNo, No, Name, Birthday, Level, NextLevel As String, Spent, Need, Points As Integer, Tags As String()
    End Class
    Private Class Coupon
        Public No, Card, Title, Kind, EndDate, MinAmt, MaxAmt, Detail, Value, Code As String, Times As Integer
    End Class

    Private Shared ReadOnly mLock As New Object
    Private Shared ReadOnly mMembers As New List(Of Member)
    Private Shared ReadOnly mCoupons As New List(Of Coupon)
    ' Campaign id -> title|face value, for coupon_send.
    Private Shared ReadOnly mCampaigns As New Dictionary(Of String, String())
    ' Transaction ids already booked, per endpoint; and uploaded sales for card authorizations.
    Private Shared ReadOnly mDone As New HashSet(Of String)

    Shared Sub New()
        ' mobile|cardno|member_no|name|birthday|level|next level or -|spent|requirement|points|tags(/)
        For Each lsLine As String In Seed.Lines("HIQ2_MEMBER")
            Dim f() As String = lsLine.Split("|"c)
            mMembers.Add(New Member With {.Mobile = f(0), .CardNo = f(1), .No = f(2), .Name = f(3), .Birthday = f(4), .Level = f(5),
                         .NextLevel = f(6), .Spent = CInt(f(7)), .Need = CInt(f(8)), .Points = CInt(f(9)),
                         .Tags = f(10).Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)})
        Next
        ' coupon_no|cardno|title|type|times|end|min|max|detail title|ratio or discount|item or category code
        For Each lsLine As String In Seed.Lines("HIQ2_COUPON")
            Dim f() As String = lsLine.Split("|"c)
            mCoupons.Add(New Coupon With {.No = f(0), .Card = f(1), .Title = f(2), .Kind = f(3), .Times = CInt(f(4)), .EndDate = f(5),
                         .MinAmt = f(6), .MaxAmt = f(7), .Detail = f(8), .Value = f(9), .Code = f(10)})
        Next
        ' coupon_id|title|face value
        For Each lsLine As String In Seed.Lines("HIQ2_CAMPAIGN")
            Dim f() As String = lsLine.Split("|"c)
            mCampaigns(f(0)) = {f(1), f(2)}
        Next
    End Sub

    Public ReadOnly Property Prefix As String Implements IHttpStub.Prefix
        Get
            Return "/hiq2/"
        End Get
    End Property

    Public Function Handle(pReq As StubRequest, ByRef piStatus As Integer, ByRef psContentType As String) As String Implements IHttpStub.Handle
        Dim lbServer As Boolean = pReq.Path.StartsWith("srv/")
        Dim lsEnd As String = pReq.Path.Substring(pReq.Path.IndexOf("/"c) + 1)
        If lbServer <> (lsEnd = "coupon/coupon_send" OrElse lsEnd = "coupon/coupon_void") Then Return Reply("E92", "路徑錯誤")
        If pReq.Headers("app-id") <> If(lbServer, AppIDS, AppID) Then Return Reply("E91", "app-id錯誤")
        If lbServer AndAlso pReq.Headers("device-uuid") <> DeviceUUID Then Return Reply("E91", "device-uuid錯誤")
        Dim lsSign As String = CStr(JObject.Parse(pReq.Body)("sign"))
        Dim lsParts() As String = lsSign.Split("."c)
        Using lHmac As New HMACSHA256(Encoding.UTF8.GetBytes(If(lbServer, SignKeyS, SignKey)))
            If lsParts.Length <> 2 OrElse Convert.ToBase64String(lHmac.ComputeHash(Encoding.ASCII.GetBytes(lsParts(0)))) <> lsParts(1) Then Return Reply("E90", "簽章錯誤")
        End Using
        Dim lBody As JObject = JObject.Parse(Encoding.UTF8.GetString(Convert.FromBase64String(lsParts(0))))
        If lBody("timestamp") Is Nothing Then Return Reply("E93", "缺少timestamp")
        Dim p As JObject = CType(lBody("request_parameter"), JObject)
        SyncLock mLock
            Return Serve(lsEnd, p)
        End SyncLock
    End Function

    Private Function Serve(psEnd As String, p As JObject) As String
        Dim lsTid As String = CStr(p("transaction_id"))
        ' A booking is known by its point transaction id on the point paths, else its transaction id.
        Dim lsKey As String = psEnd & "|" & If(CStr(p("point_transaction_id")), lsTid)
        If lsTid IsNot Nothing AndAlso mDone.Contains(lsKey) Then Return Reply("E40", "交易序號重複")
        If If(CStr(p("brand_code")), Brand) <> Brand OrElse If(CStr(p("store_code")), Store) <> Store OrElse If(CStr(p("source_uuid")), Source) <> Source Then
            Return Reply("E92", "品牌或門市錯誤")
        End If
        Dim lMember As Member = Nothing
        If p("member_identity") IsNot Nothing Then
            Dim lsType As String = CStr(p("member_identity")("type")), lsId As String = CStr(p("member_identity")("identity"))
            lMember = mMembers.FirstOrDefault(Function(m) (lsType = "mobile" AndAlso m.Mobile = lsId) OrElse (lsType = "cardno" AndAlso m.CardNo = lsId))
            If lMember Is Nothing Then Return Reply("E10", "查無會員")
        End If
        Dim lsMmrm As String = "MM" & If(lsTid, CStr(p("point_transaction_id")))
        Select Case psEnd
            Case "member/search"
                ' A member at the top level gets "next_level": null.
                Dim lLevel As New JObject From {{"current_level", New JObject From {{"level_title", lMember.Level}}}, {"next_level", Nothing}}
                If lMember.NextLevel <> "-" Then
                    lLevel("next_level") = New JObject From {{"level_title", lMember.NextLevel}, {"progress", New JArray(New JObject From {
                        {"amount", lMember.Spent.ToString("N0")}, {"requirement", lMember.Need.ToString("N0")}})}}
                End If
                Return Reply("C01", "查詢成功", New JObject From {
                    {"member_information", New JObject From {{"mobile", lMember.Mobile}, {"member_no", lMember.No}, {"cardno", lMember.CardNo},
                        {"birthday", lMember.Birthday}, {"member_data", New JArray(New JObject From {{"key", "name"}, {"value", lMember.Name}})},
                        {"tags", New JArray(lMember.Tags)}}},
                    {"level_information", lLevel},
                    {"point_information", New JObject From {{"current_point", New JArray(New JObject From {{"point_title", PointTitle}, {"amount", lMember.Points.ToString("N0")}})}}}})
            Case "coupon/coupon_list"
                Dim lValid As List(Of Coupon) = mCoupons.Where(Function(c) c.Card = lMember.CardNo AndAlso c.Times > 0).ToList
                Dim liFrom As Integer = CInt(Val(CStr(p("offset"))))
                Dim lReply As JObject = Reply(New JObject From {{"coupon_information", New JArray(lValid.Skip(liFrom).Take(PageSize).Select(AddressOf CouponJson))}})
                If liFrom + PageSize < lValid.Count Then lReply("next") = CStr(liFrom + PageSize)
                Return lReply.ToString(Formatting.None)
            Case "coupon/search"
                Dim lCoupon As Coupon = FindCoupon(lMember, CStr(p("coupon_no")))
                If lCoupon Is Nothing Then Return Reply("E20", "查無優惠券")
                If lCoupon.Times < CInt(p("quantity")) Then Return Reply("E21", "優惠券可用次數不足")
                Return Reply(New JObject From {{"coupon_information", CouponJson(lCoupon)}}).ToString(Formatting.None)
            Case "coupon/redeem"
                Dim lCoupon As Coupon = FindCoupon(lMember, CStr(p("coupon_no")))
                If lCoupon Is Nothing Then Return Reply("E20", "查無優惠券")
                If lCoupon.Times < CInt(p("quantity")) Then Return Reply("E21", "優惠券可用次數不足")
                lCoupon.Times -= CInt(p("quantity"))
                mDone.Add(lsKey)
                Return TxReply("coupon_transaction_information", lsTid, lsMmrm)
            Case "transaction/upload"
                If p("source_transaction_id") IsNot Nothing Then
                    ' A card authorization belongs to a sale uploaded before.
                    If Not mDone.Contains(psEnd & "|" & CStr(p("source_transaction_id"))) Then Return Reply("E41", "查無原交易")
                Else
                    Dim ldSum As Decimal = p("products").Sum(Function(x) CDec(x("unit_sale_price")) * CDec(x("quantity")))
                    If ldSum <> CDec(p("invoice_amount")) Then Return Reply("E50", "發票金額與商品合計不符")
                    lMember.Points += CInt(Int(CDec(p("point_apply_amount")) / 100))
                    lMember.Spent += CInt(p("level_apply_amount"))
                End If
                mDone.Add(lsKey)
                Return TxReply("transaction_information", lsTid, lsMmrm)
            Case "point/redeem", "point/add"
                If CStr(p("point_code")) <> PointCode Then Return Reply("E31", "查無點數類別")
                Dim liQty As Integer = CInt(If(p("quantity"), p("point_quantity")))
                If psEnd = "point/redeem" Then liQty = -liQty
                If lMember.Points + liQty < 0 Then Return Reply("E30", "點數不足")
                lMember.Points += liQty
                mDone.Add(lsKey)
                Return TxReply("point_transaction_information", CStr(p("point_transaction_id")), lsMmrm)
            Case "coupon/coupon_send"
                Dim lsId As String = CStr(p("coupon_id"))
                If Not mCampaigns.ContainsKey(lsId) Then Return Reply("E22", "查無此禮券活動")
                Dim lNos As New JArray
                For i As Integer = 1 To CInt(Int(CDec(p("amount")) / CDec(mCampaigns(lsId)(1))))
                    Dim lsNo As String = lsTid & "-" & i
                    mCoupons.Add(New Coupon With {.No = lsNo, .Card = lMember.CardNo, .Title = mCampaigns(lsId)(0), .Kind = "cash", .Times = 1, .EndDate = "2099/12/31",
                                 .MinAmt = "", .MaxAmt = "", .Detail = "", .Value = "", .Code = ""})
                    lNos.Add(lsNo)
                Next
                If lNos.Count = 0 Then Return Reply("E23", "金額不足一張禮券")
                mDone.Add(lsKey)
                Return Reply(New JObject From {
                    {"coupon_transaction_information", New JObject From {{"transaction_id", lsTid}, {"coupon_id", CInt(lsId)}, {"mmrm_tid", lsMmrm}, {"coupon_no", lNos}}},
                    {"member_identity_detail_information", New JObject From {{"cardno", lMember.CardNo}, {"mobile", lMember.Mobile}, {"memberno", lMember.No}}}}).ToString(Formatting.None)
            Case "coupon/coupon_void"
                Dim lsNo As String = CStr(p("coupon_no")(0))
                Dim lCoupon As Coupon = mCoupons.FirstOrDefault(Function(c) c.No = lsNo AndAlso c.Times > 0)
                If lCoupon Is Nothing Then Return Reply("E20", "查無優惠券")
                lCoupon.Times = 0
                mDone.Add(lsKey)
                Return Reply(New JObject From {{"coupon_transaction_information", New JObject From {
                    {"transaction_id", lsTid}, {"mmrm_tid", lsMmrm}, {"coupon_no", New JArray(lsNo)}}}}).ToString(Formatting.None)
            Case "coupon/batch_redeem"
                Dim lOk As New JArray, lBad As New JArray
                Dim i As Integer = 0
                For Each lItem As JToken In p("coupons")
                    i += 1
                    Dim lCoupon As Coupon = FindCoupon(lMember, CStr(lItem("coupon_no")))
                    Dim lbOk As Boolean = lCoupon IsNot Nothing AndAlso lCoupon.Times >= CInt(lItem("quantity"))
                    If lbOk Then lCoupon.Times -= CInt(lItem("quantity"))
                    If lbOk Then lOk.Add(New JObject From {{"coupon_no", lItem("coupon_no")}, {"mmrm_tid", lsMmrm & "-" & i}, {"transaction_id", lsTid}})
                    If Not lbOk Then lBad.Add(New JObject From {{"coupon_no", lItem("coupon_no")}, {"mmrm_tid", ""}, {"transaction_id", lsTid}})
                Next
                mDone.Add(lsKey)
                Return Reply(New JObject From {
                    {"member_information", New JObject From {{"mobile", lMember.Mobile}, {"member_no", lMember.No}, {"cardno", lMember.CardNo}, {"account", lMember.Mobile}}},
                    {"coupon_transactions", New JObject From {{"success", lOk}, {"failure", lBad}}}}).ToString(Formatting.None)
        End Select
        Return Reply("E99", "不支援的服務")
    End Function

    Private Shared Function FindCoupon(pMember As Member, psNo As String) As Coupon
        Return mCoupons.FirstOrDefault(Function(c) c.No = psNo AndAlso c.Card = pMember.CardNo AndAlso c.Times > 0)
    End Function

    Private Shared Function CouponJson(c As Coupon) As JObject
        Dim lO As New JObject From {{"title", c.Title}, {"type", c.Kind}, {"redeemable_times", c.Times}, {"redeem_end_datetime", c.EndDate}}
        If c.MinAmt <> "" Then lO("restricted_min_amount") = c.MinAmt
        If c.MaxAmt <> "" Then lO("restricted_max_discount_amount") = c.MaxAmt
        lO("coupon_no") = c.No
        If c.Kind = "product_discount_ratio" Then
            lO("product_discount_info") = New JArray(New JObject From {{"title", c.Detail}, {"ratio", c.Value}, {"product_item", New JArray(New JObject From {{"code", c.Code}})}})
        ElseIf c.Kind = "product_discount_amount" Then
            lO("product_voucher_info") = New JArray(New JObject From {{"title", c.Detail}, {"discount", c.Value}, {"product_category", New JArray(New JObject From {{"code", c.Code}})}})
        End If
        Return lO
    End Function

    Private Shared Function TxReply(psBlock As String, psTid As String, psMmrm As String) As String
        Return Reply(New JObject From {{psBlock, New JObject From {{"transaction_id", psTid}, {"mmrm_tid", psMmrm}}}}).ToString(Formatting.None)
    End Function

    ''' <summary>A success reply, "C01", with its results.</summary>
    Private Shared Function Reply(pResults As JObject) As JObject
        Return New JObject From {{"rcrm", New JObject From {{"RC", "C01"}, {"RM", "成功"}}}, {"results", pResults}}
    End Function

    Private Shared Function Reply(psRC As String, psRM As String, Optional pResults As JObject = Nothing) As String
        Dim lO As New JObject From {{"rcrm", New JObject From {{"RC", psRC}, {"RM", psRM}}}}
        If pResults IsNot Nothing Then lO("results") = pResults
        Return lO.ToString(Formatting.None)
    End Function
End Class
