' Stands in for the SPPT loyalty service (get_member.php ... post_point_never.php), called by
' class SPPT. Checks the form's token against [SPPT] Token of the shipped DRALETO.ini and keeps
' the members, tickets, Q cards and orders seeded under [SPPT_MEMBER] and [SPPT_TICKET].
Public Class SpptService
    Implements IHttpStub

    Private Const Token As String = "sppt-7f31c9d2"   ' [SPPT] Token in src/DRALETO.ini

    Private Class Member
        Public Id As String, Name As String, Phone As String, Points As Integer, Tier As String
        Public QCard As String = "", QRemains As String = ""
    End Class
    Private Class Ticket
        Public RecId As Integer, MemberId As String, TicketId As Integer, Title As String, Introd As String
        Public Discount As Integer, Expiry As String, Used As Boolean
    End Class
    Private Class Order
        Public MemberId As String, Earned As Integer, Used As Integer, Ticket As Ticket
    End Class

    Private Shared mMembers As New List(Of Member)
    Private Shared mTickets As New List(Of Ticket)
    Private Shared mOrders As New Dictionary(Of String, Order)

    Public Sub New()
        For Each lsLine As String In Seed.Lines("SPPT_MEMBER")   ' id,name,phone,points,tier
            Dim f() As String = lsLine.Split(","c)
            mMembers.Add(New Member With {.Id = f(0), .Name = f(1), .Phone = f(2), .Points = CInt(f(3)), .Tier = f(4)})
        Next
        For Each lsLine As String In Seed.Lines("SPPT_TICKET")   ' record id,member id,ticket id,title,introd,discount,expiry
            Dim f() As String = lsLine.Split(","c)
            mTickets.Add(New Ticket With {.RecId = CInt(f(0)), .MemberId = f(1), .TicketId = CInt(f(2)), .Title = f(3),
                                          .Introd = f(4), .Discount = CInt(f(5)), .Expiry = f(6)})
        Next
    End Sub

    Public ReadOnly Property Prefix As String Implements IHttpStub.Prefix
        Get
            Return "/sppt/"
        End Get
    End Property

    Private Shared Function Reply(pbOk As Boolean, psMsg As String, Optional pData As JToken = Nothing) As String
        Dim lReply As New JObject From {{"state", If(pbOk, 1, 0)}, {"message", psMsg}}
        If pData IsNot Nothing Then lReply("data") = pData
        Return lReply.ToString(Newtonsoft.Json.Formatting.None)
    End Function

    Private Shared Function PointData(pMember As Member) As JObject
        Return New JObject From {{"id", CInt(pMember.Id)}, {"points", pMember.Points}}
    End Function

    Public Function Handle(pReq As StubRequest, ByRef piStatus As Integer, ByRef psContentType As String) As String Implements IHttpStub.Handle
        ' A URL-encoded form: split on "&" and the first "=", then decode each value.
        Dim f As New Dictionary(Of String, String)
        For Each lsPair As String In pReq.Body.Split("&"c)
            Dim liEq As Integer = lsPair.IndexOf("="c)
            If liEq > 0 Then f(lsPair.Substring(0, liEq)) = WebUtility.UrlDecode(lsPair.Substring(liEq + 1))
        Next
        Dim Arg = Function(k As String) If(f.ContainsKey(k), f(k), "")
        If Arg("token") <> Token Then Return Reply(False, "token錯誤")
        SyncLock mMembers
            Dim lById As Member = mMembers.FirstOrDefault(Function(m) m.Id = Arg("id"))
            Dim lByPhone As Member = mMembers.FirstOrDefault(Function(m) m.Phone = Arg("phone"))
            Select Case pReq.Path
                Case "get_member.php"
                    If lByPhone Is Nothing Then Return Reply(False, "查無會員")
                    Dim lTickets As New JArray(mTickets.Where(Function(t) t.MemberId = lByPhone.Id AndAlso Not t.Used).Select(
                        Function(t) New JObject From {{"id", t.RecId.ToString}, {"ticket_id", t.TicketId.ToString}, {"title", t.Title},
                                                      {"introd", t.Introd}, {"discount", t.Discount}, {"expiry_date", t.Expiry}}))
                    Return Reply(True, "OK", New JObject From {{"id", lByPhone.Id}, {"name", lByPhone.Name}, {"phone", lByPhone.Phone},
                                                               {"points", lByPhone.Points.ToString}, {"tier", lByPhone.Tier}, {"tickets", lTickets}})
                Case "validate_point.php"
                    If lById Is Nothing Then Return Reply(False, "查無會員")
                    If Val(Arg("point")) > lById.Points Then Return Reply(False, "點數不足")
                    Return Reply(True, "點數可用", PointData(lById))
                Case "validate_ticket.php"
                    Dim t As Ticket = mTickets.FirstOrDefault(Function(x) x.MemberId = Arg("id") AndAlso x.TicketId.ToString = Arg("ticket_id") AndAlso Not x.Used)
                    If t Is Nothing Then Return Reply(False, "優惠券無效")
                    Return Reply(True, "優惠券可用", New JObject From {{"ticket_id", t.TicketId}, {"title", t.Title}, {"introd", t.Introd},
                                                                  {"discount", t.Discount}, {"expiry_date", t.Expiry}, {"id", t.RecId}})
                Case "post_order.php"
                    If lById Is Nothing Then Return Reply(False, "查無會員")
                    If mOrders.ContainsKey(Arg("order_number")) Then Return Reply(False, "訂單編號重複")
                    Dim ldSum As Decimal = JArray.Parse(Arg("subtotal_item")).Sum(Function(i) i.Value(Of Decimal)("price") * i.Value(Of Decimal)("count"))
                    If ldSum <> Val(Arg("total")) Then Return Reply(False, "訂單金額與明細不符")
                    Dim lOrder As New Order With {.MemberId = lById.Id, .Used = CInt(Val(Arg("order_points"))), .Earned = CInt(Int(Val(Arg("total_forpoint")) / 100))}
                    If lOrder.Used > lById.Points Then Return Reply(False, "點數不足")
                    If Arg("ticket_id") <> "" Then
                        lOrder.Ticket = mTickets.FirstOrDefault(Function(x) x.MemberId = lById.Id AndAlso x.TicketId.ToString = Arg("ticket_id") AndAlso Not x.Used)
                        If lOrder.Ticket Is Nothing Then Return Reply(False, "優惠券無效")
                        lOrder.Ticket.Used = True
                    End If
                    lById.Points += lOrder.Earned - lOrder.Used
                    mOrders(Arg("order_number")) = lOrder
                    Return Reply(True, "訂單成立 獲得" & lOrder.Earned & "點 剩餘" & lById.Points & "點")
                Case "post_return.php"
                    Dim lOrder As Order = Nothing
                    If Not mOrders.TryGetValue(Arg("order_number"), lOrder) Then Return Reply(False, "查無訂單")
                    mOrders.Remove(Arg("order_number"))
                    Dim lMember As Member = mMembers.First(Function(m) m.Id = lOrder.MemberId)
                    lMember.Points += lOrder.Used - lOrder.Earned
                    If lOrder.Ticket IsNot Nothing Then lOrder.Ticket.Used = False
                    Return Reply(True, "退貨完成 剩餘" & lMember.Points & "點")
                Case "post_qcard.php"
                    If lByPhone Is Nothing Then Return Reply(False, "查無會員")
                    If mMembers.Any(Function(m) m.QCard = Arg("q_number")) Then Return Reply(False, "Q卡已被綁定")
                    lByPhone.QCard = Arg("q_number")
                    Return Reply(True, "Q卡" & lByPhone.QCard & "綁定成功")
                Case "cancel_qcard.php"
                    If lById Is Nothing OrElse lById.QCard = "" Then Return Reply(False, "未綁定Q卡")
                    Dim lsCard As String = lById.QCard
                    lById.QCard = ""
                    If Arg("reset") = "1" Then lById.QRemains = ""
                    Return Reply(True, "Q卡" & lsCard & "解除綁定", PointData(lById))
                Case "post_point_never.php"
                    If lById Is Nothing Then Return Reply(False, "查無會員")
                    Dim liPoint As Integer = CInt(Val(Arg("point")))
                    If liPoint <= 0 OrElse liPoint > lById.Points Then Return Reply(False, "點數不足")
                    lById.Points -= liPoint
                    Return Reply(True, "扣點" & liPoint & "(" & Arg("remarks") & ") 剩餘" & lById.Points & "點", New JArray(PointData(lById)))
                Case "post_qremain.php", "post_qpoint.php"
                    ' The Q card updates name the member by phone and card.
                    If lByPhone Is Nothing OrElse lByPhone.QCard = "" OrElse lByPhone.QCard <> Arg("q_number") Then Return Reply(False, "Q卡不符")
                    If pReq.Path = "post_qremain.php" Then
                        lByPhone.QRemains = Arg("q_remains")
                        Return Reply(True, "Q卡餘額" & lByPhone.QRemains, New JArray(PointData(lByPhone)))
                    End If
                    lByPhone.Points += CInt(Val(Arg("q_points")))
                    Return Reply(True, "加點" & Arg("q_points") & " 剩餘" & lByPhone.Points & "點", New JArray(PointData(lByPhone)))
            End Select
        End SyncLock
        piStatus = 404
        Return Reply(False, "no such API")
    End Function
End Class
