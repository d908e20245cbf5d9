' Stands in for the 91App POS member service (Call_APP91): members, points, coupons and orders.
' It is a small HTTP server on its own port (TCP 18091) because App91_Post always sends
' "Host: api.91app.com", which the shared listener on 18080 refuses.
Public Class AP91
    Implements ITcpStub
    ' The values shipped in DRALETO.ini [91App].
    Private Const ApiKey As String = "ap91-api-key-01", StoreID As String = "ST091", PosID As String = "POS01"

    Private Shared ReadOnly mLock As New Object
    ' OuterMemberCode|LastName|Gender|CellPhone|MemberTier|MemberTierLevel|CurrentLevelTradeSum|TotalTradeSum|points
    Private Shared ReadOnly mMembers As List(Of String()) = Seed.Lines("AP91_MEMBER").Select(Function(s) s.Split("|"c)).ToList
    ' CouponCode|OuterMemberCode|used (Y/N)
    Private Shared ReadOnly mCoupons As List(Of String()) = Seed.Lines("AP91_COUPON").Select(Function(s) (s & "|N").Split("|"c)).ToList
    ' Point actions by ActionId: member, points still returnable. Orders by store and order code.
    Private Shared ReadOnly mActions As New Dictionary(Of String, String())
    Private Shared ReadOnly mOrders As New HashSet(Of String)

    Public ReadOnly Property Port As Integer Implements ITcpStub.Port
        Get
            Return 18091
        End Get
    End Property

    Public Function Answer(psRequest As String) As String Implements ITcpStub.Answer
        Dim liSplit As Integer = psRequest.IndexOf(vbCrLf & vbCrLf)
        Dim lsHead() As String = psRequest.Substring(0, liSplit).Split({vbCrLf}, StringSplitOptions.None)
        Dim lHeaders As New Specialized.NameValueCollection
        For Each lsLine As String In lsHead.Skip(1)
            lHeaders(lsLine.Substring(0, lsLine.IndexOf(":"c)).Trim) = lsLine.Substring(lsLine.IndexOf(":"c) + 1).Trim
        Next
        Dim lsPath As String = lsHead(0).Split(" "c)(1)
        Dim liStatus As Integer = 200
        Dim lsBody As String
        If lHeaders("x-api-key") <> ApiKey OrElse lHeaders("x-pos-content-location-code") <> StoreID OrElse
           lHeaders("x-pos-content-machine-code") <> PosID Then
            liStatus = 401
            lsBody = Fail("Unauthorized", "金鑰或門市錯誤")
        Else
            SyncLock mLock
                lsBody = Serve(lsPath.Substring(lsPath.LastIndexOf("/"c) + 1), JToken.Parse(psRequest.Substring(liSplit + 4)), liStatus)
            End SyncLock
        End If
        Return "HTTP/1.1 " & liStatus & " X" & vbCrLf & "Content-Type: application/json; charset=utf-8" & vbCrLf &
            "Content-Length: " & Encoding.UTF8.GetByteCount(lsBody) & vbCrLf & "Connection: close" & vbCrLf & vbCrLf & lsBody
    End Function

    Private Function Serve(psEnd As String, p As JToken, ByRef piStatus As Integer) As String
        Dim lsCode As String = CStr(p("OuterMemberCode"))
        Dim lM As String() = mMembers.FirstOrDefault(Function(m) m(0) = lsCode OrElse (lsCode = "" AndAlso "+886" & m(3).Substring(1) = CStr(p("CellPhone"))))
        piStatus = 400
        If lM Is Nothing Then Return Fail("MemberNotFound", "查無會員")
        Select Case psEnd
            Case "GetMemberInfo"
                piStatus = 200
                Return New JObject From {{"OuterMemberCode", lM(0)}, {"LastName", lM(1)}, {"Gender", lM(2)}, {"CellPhone", "+886" & lM(3).Substring(1)},
                    {"OmniPadBarcode", "B" & lM(0)}, {"MemberTier", lM(4)}, {"MemberTierLevel", CInt(lM(5))}, {"CurrentLevelTradeSum", CInt(lM(6))},
                    {"TotalTradeSum", CInt(lM(7))}}.ToString
            Case "GetMemberPoint"
                piStatus = 200
                Return New JObject From {{"TotalBalancePoint", CInt(lM(8))}}.ToString
            Case "CreateOrderPOSAction", "ReturnOrderPOSAction"
                Dim lbReturn As Boolean = psEnd.StartsWith("Return")
                Dim lOrder As JToken = p(If(lbReturn, "ReturnOrderCode", "OrderCode"))
                If CStr(lOrder("OuterCode2")) <> StoreID Then Return Fail("InvalidStore", "門市代碼錯誤")
                Dim lsAction As String = If(lbReturn, "RT-", "PT-") & StoreID & "-" & CStr(lOrder("OuterCode1"))
                If mActions.ContainsKey(lsAction) Then
                    piStatus = 409
                    Return Fail("Duplicate", "Data already created")
                End If
                Dim liPoint As Integer = CInt(p(If(lbReturn, "ReturnPoint", "Point")))
                If lbReturn Then
                    Dim lOrig As String() = Nothing
                    If Not mActions.TryGetValue(CStr(p("RelativeActionId")), lOrig) OrElse lOrig(0) <> lM(0) Then Return Fail("ActionNotFound", "查無原累點")
                    If liPoint > CInt(lOrig(1)) Then Return Fail("ReturnPointTooLarge", "退點大於原累點")
                    lOrig(1) = CStr(CInt(lOrig(1)) - liPoint)
                    liPoint = -liPoint
                End If
                lM(8) = CStr(CInt(lM(8)) + liPoint)
                mActions(lsAction) = {lM(0), CStr(Math.Max(liPoint, 0))}
                piStatus = 200
                Return New JObject From {{"ActionId", lsAction}}.ToString
            Case "GetMemberOwnCoupon"
                piStatus = 200
                Return New JArray(mCoupons.Where(Function(c) c(1) = lM(0) AndAlso c(2) = "N").Select(Function(c) New JObject From {{"CouponCode", c(0)}})).ToString
            Case "RedeemCoupons", "ReturnCoupons"
                Dim lbRedeem As Boolean = psEnd = "RedeemCoupons"
                Dim lsCoupon As String = CStr(p(If(lbRedeem, "CouponCodes", "ReturnCouponCodes"))(0))
                Dim lC As String() = mCoupons.FirstOrDefault(Function(c) c(0) = lsCoupon AndAlso c(1) = lM(0))
                If lC Is Nothing Then Return Fail("CouponNotFound", "查無票券")
                If lC(2) = If(lbRedeem, "Y", "N") Then Return Fail("CouponState", If(lbRedeem, "票券已使用", "票券未使用"))
                lC(2) = If(lbRedeem, "Y", "N")
                piStatus = 200
                Return New JObject From {{"ActionId", If(lbRedeem, "RD-", "RC-") & lsCoupon}}.ToString
            Case "CreatePOSOrder"
                Dim lsOrder As String = StoreID & "-" & CStr(p("OrderCode1"))
                If mOrders.Contains(lsOrder) Then
                    piStatus = 409
                    Return Fail("Duplicate", "Data already created")
                End If
                Dim lSlaves As JArray = CType(p("OrderSlaves"), JArray)
                If CInt(p("OrderSlaveCount")) <> lSlaves.Count Then Return Fail("InvalidSlaveCount", "明細筆數不符")
                If lSlaves.Sum(Function(s) CDec(s("TotalPayment"))) <> CDec(p("TotalPayment")) Then Return Fail("InvalidPayment", "明細金額合計不符")
                If lSlaves.Any(Function(s) CStr(s("OriginalOrderCode1")) <> "" AndAlso Not mOrders.Contains(StoreID & "-" & CStr(s("OriginalOrderCode1")))) Then Return Fail("OrderNotFound", "查無原訂單")
                mOrders.Add(lsOrder)
                lM(6) = CStr(CInt(lM(6)) + CInt(p("TotalPayment")))
                lM(7) = CStr(CInt(lM(7)) + CInt(p("TotalPayment")))
                piStatus = 200
                Return New JObject From {{"OrderCode", lsOrder}}.ToString
        End Select
        piStatus = 404
        Return Fail("NotFound", "查無此服務")
    End Function

    Private Shared Function Fail(psCode As String, psMessage As String) As String
        Return New JObject From {{"ErrorCode", psCode}, {"ErrorMessage", psMessage}}.ToString
    End Function
End Class
