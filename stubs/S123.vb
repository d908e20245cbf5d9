' Stands in for the S123 shop membership service (Call_S123): member and points queries, sales
' that earn and redeem points, and refunds. Requests carry "Authorization: Bearer <[S123] Access_Token>".
Public Class S123
    Implements IHttpStub
    ' The values shipped in DRALETO.ini [S123].
    Private Const StoreID As String = "SHOP01", Token As String = "s123-access-token-01", Merchant As String = "MER001", SystemName As String = "POS"

    Private Class Order
        Public Card, Amount As String, Earned, Redeemed As Integer, Refunded As Boolean
    End Class
    Private Shared ReadOnly mLock As New Object
    ' member_id|card_number|mobile|name|points, from seed [S123_MEMBER]; points change with sales.
    Private Shared ReadOnly mMembers As List(Of String()) = Seed.Lines("S123_MEMBER").Select(Function(s) s.Split("|"c)).ToList
    ' Sales by transaction serial number: yyMMdd of the sale and the order number's last 6 characters.
    Private Shared ReadOnly mOrders As New Dictionary(Of String, Order)

    Public ReadOnly Property Prefix As String Implements IHttpStub.Prefix
        Get
            Return "/s123/"
        End Get
    End Property

    Public Function Handle(pReq As StubRequest, ByRef piStatus As Integer, ByRef psContentType As String) As String Implements IHttpStub.Handle
        If pReq.Headers("Authorization") <> "Bearer " & Token Then Return Answer(401, "存取權杖無效")
        If Not pReq.Path.StartsWith("v1/" & StoreID & "/") Then Return Answer(404, "查無商店")
        Dim lsEnd As String = pReq.Path.Substring(("v1/" & StoreID & "/").Length)
        SyncLock mLock
            Select Case pReq.Method & " " & lsEnd
                Case "GET member/query"
                    Dim liCol As Integer = Array.IndexOf({"member", "card", "mobile"}, pReq.Query("keyword_type"))
                    If liCol < 0 Then Return Answer(422, "keyword_type錯誤")
                    Dim lM As String() = mMembers.FirstOrDefault(Function(m) m(liCol) = pReq.Query("keyword"))
                    If lM Is Nothing Then Return Answer(404, "查無會員")
                    Dim lO As JObject = JObject.Parse(Answer(0, "success"))
                    lO("members") = New JArray(New JObject From {{"member_id", lM(0)}, {"card_number", lM(1)}, {"mobile", lM(2)}, {"name", lM(3)}})
                    Return lO.ToString
                Case "GET profit/query"
                    Dim lM As String() = mMembers.FirstOrDefault(Function(m) m(1) = pReq.Query("card_id"))
                    If lM Is Nothing Then Return Answer(404, "查無會員卡")
                    Dim lO As JObject = JObject.Parse(Answer(0, "success"))
                    lO("profit") = lM(4)
                    Return lO.ToString
                Case "POST order/sell"
                    Dim p As JObject = JObject.Parse(pReq.Body)
                    If CStr(p("system")) <> SystemName Then Return Answer(403, "system錯誤")
                    If CStr(p("processing_code")) <> "708070" Then Return Answer(422, "processing_code錯誤")
                    Dim lM As String() = mMembers.FirstOrDefault(Function(m) m(1) = CStr(p("member_card_no")))
                    If lM Is Nothing Then Return Answer(404, "查無會員卡")
                    Dim lsSerial As String = Right(CStr(p("local_date")), 6) & Right(CStr(p("order_no")), 6)
                    If mOrders.ContainsKey(lsSerial) Then Return Answer(409, "訂單重複")
                    Dim lOrder As New Order With {.Card = lM(1), .Amount = CStr(p("transaction_amount")),
                        .Redeemed = If(CStr(p("points_discounted")) = "D", CInt(p("redeem_rewards_points")), 0),
                        .Earned = CInt(Int(Val(CStr(p("transaction_amount"))) / 100))}
                    If lOrder.Redeemed > CInt(lM(4)) Then Return Answer(402, "點數不足")
                    lM(4) = CStr(CInt(lM(4)) - lOrder.Redeemed + lOrder.Earned)
                    mOrders(lsSerial) = lOrder
                    Return Answer(0, "success")
                Case "POST order/refund"
                    Dim p As JObject = JObject.Parse(pReq.Body)
                    If CStr(p("merchant_id")) <> Merchant OrElse CStr(p("system")) <> SystemName Then Return Answer(403, "merchant_id或system錯誤")
                    If CStr(p("processing_code")) <> "727080" Then Return Answer(422, "processing_code錯誤")
                    Dim lOrder As Order = Nothing
                    If Not mOrders.TryGetValue(CStr(p("transaction_serial_number")), lOrder) OrElse lOrder.Card <> CStr(p("card_number")) Then Return Answer(404, "查無原交易")
                    If lOrder.Refunded Then Return Answer(409, "已退貨")
                    If lOrder.Amount <> CStr(p("transaction_amount")) Then Return Answer(422, "退貨金額不符")
                    Dim lM As String() = mMembers.First(Function(m) m(1) = lOrder.Card)
                    lM(4) = CStr(CInt(lM(4)) + lOrder.Redeemed - lOrder.Earned)
                    lOrder.Refunded = True
                    Return Answer(0, "success")
            End Select
        End SyncLock
        Return Answer(404, "查無此服務")
    End Function

    Private Shared Function Answer(piCode As Integer, psMessage As String) As String
        Return New JObject From {{"code", piCode}, {"message", psMessage}}.ToString
    End Function
End Class
