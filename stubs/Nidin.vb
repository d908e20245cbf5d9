' Stands in for the Nidin ordering and points service (class Nidin, channel NIDI): shoppers with
' point balances, points added and exchanged, and the orders the store accepts, rejects or cancels.
' Every request is POST /nidin/{path} with JSON and "Authorization: Bearer {token}"; every reply
' carries Code, "0000" on success, and a refusal its Message. Records come from seed.txt [NIDIN_*].
Public Class NidinStub
    Implements IHttpStub

    Private Class Shopper
        Public No, Name, Mobile As String
        Public Points As Integer
    End Class
    ''' <summary>A point/add (Shopper, Points) or a point/exchange (Shopper, Points used).</summary>
    Private Class PointTxn
        Public Shopper As Shopper
        Public Points As Integer
        Public Voided As Boolean
    End Class

    Private Shared ReadOnly mLock As New Object
    Private Shared mToken As String
    Private Shared mRule() As String
    Private Shared mShoppers As New List(Of Shopper)
    Private Shared mAdds As New Dictionary(Of String, PointTxn)
    Private Shared mApplies As New Dictionary(Of Integer, PointTxn)
    ''' <summary>Order_ID to status: 10 placed, 11 accepted, 12 cancelled by the store (NidinOrderStatusEnum).</summary>
    Private Shared mOrders As New Dictionary(Of Integer, Integer)
    Private Shared mNextId As Integer = 1

    Shared Sub New()
        mToken = Seed.Lines("NIDIN_TOKEN")(0)
        ' Point_Discount_ID,Unit_Point_Amount,Unit_Discount_Money,Max_Apply_Unit
        mRule = Seed.Lines("NIDIN_RULE")(0).Split(","c)
        For Each lsLine As String In Seed.Lines("NIDIN_SHOPPER")
            Dim f() As String = lsLine.Split(","c)
            mShoppers.Add(New Shopper With {.No = f(0), .Name = f(1), .Mobile = f(2), .Points = CInt(f(3))})
        Next
        For Each lsLine As String In Seed.Lines("NIDIN_ORDER")
            Dim f() As String = lsLine.Split(","c)
            mOrders(CInt(f(0))) = CInt(f(1))
        Next
    End Sub

    Public ReadOnly Property Prefix As String Implements IHttpStub.Prefix
        Get
            Return "/nidin/"
        End Get
    End Property

    Public Function Handle(pReq As StubRequest, ByRef piStatus As Integer, ByRef psContentType As String) As String Implements IHttpStub.Handle
        If pReq.Headers("Authorization") <> "Bearer " & mToken Then
            piStatus = 401
            Return New JObject From {{"Message", "Unauthorized"}}.ToString(Newtonsoft.Json.Formatting.None)
        End If
        Dim q As JObject = JObject.Parse(pReq.Body)
        SyncLock mLock
            Select Case pReq.Path.ToLower
                Case "shopper/query"
                    Dim s As Shopper = FindShopper(q("Query_Text"))
                    If s Is Nothing Then Return Refuse("0101", "查無會員")
                    Return Ok(New JObject From {{"shopper", New JObject From {
                        {"User_No", s.No}, {"shopper_name", s.Name}, {"Point", New JObject From {{"User_Point_Amount", s.Points}}}}}})
                Case "point/add"
                    Dim s As Shopper = FindShopper(q("User_No"))
                    If s Is Nothing Then Return Refuse("0101", "查無會員")
                    If CInt(q("Point")) <= 0 OrElse CDec(q("Order_Amount")) < 0 Then Return Refuse("0104", "點數或金額錯誤")
                    s.Points += CInt(q("Point"))
                    Dim lsId As String = CStr(mNextId) : mNextId += 1
                    mAdds(lsId) = New PointTxn With {.Shopper = s, .Points = CInt(q("Point"))}
                    Return Ok(New JObject From {{"Order_ID", lsId}})
                Case "point/void"
                    Dim t As PointTxn = Nothing
                    If Not mAdds.TryGetValue(CStr(q("Order_ID")), t) Then Return Refuse("0201", "查無此筆點數紀錄")
                    If t.Voided Then Return Refuse("0202", "此筆已作廢")
                    If t.Shopper.Points < t.Points Then Return Refuse("0102", "點數不足")
                    t.Voided = True
                    t.Shopper.Points -= t.Points
                    Return Ok(New JObject)
                Case "point/exchange"
                    Dim s As Shopper = FindShopper(q("User_No"))
                    If s Is Nothing Then Return Refuse("0101", "查無會員")
                    Dim liUnit As Integer = CInt(q("Apply_Unit")), ldAmt As Decimal = CDec(q("Order_Amount"))
                    Dim liDisc As Integer = liUnit * CInt(mRule(2)), liUsed As Integer = liUnit * CInt(mRule(1))
                    If CInt(q("Point_Discount_ID")) <> CInt(mRule(0)) Then Return Refuse("0103", "查無折抵規則")
                    If liUnit < 1 OrElse liUnit > CInt(mRule(3)) OrElse liDisc > ldAmt Then Return Refuse("0104", "兌換單位或金額錯誤")
                    If liUsed > s.Points Then Return Refuse("0102", "點數不足")
                    s.Points -= liUsed
                    Dim liId As Integer = mNextId : mNextId += 1
                    mApplies(liId) = New PointTxn With {.Shopper = s, .Points = liUsed}
                    Return Ok(New JObject From {{"Point_Apply_ID", liId}, {"Discount_Rate", Math.Round(liDisc / ldAmt, 4)},
                                                {"Used_Point", liUsed}, {"Discount_Amt", liDisc}})
                Case "point/exchange/void"
                    Dim t As PointTxn = Nothing
                    If Not mApplies.TryGetValue(CInt(q("Point_Apply_ID")), t) Then Return Refuse("0201", "查無此筆兌換紀錄")
                    If t.Voided Then Return Refuse("0202", "此筆已作廢")
                    t.Voided = True
                    t.Shopper.Points += t.Points
                    Return Ok(New JObject)
                Case "order/accept", "order/reject", "order/cancel"
                    Dim liId As Integer = CInt(q("Order_ID")), liStatus As Integer
                    If Not mOrders.TryGetValue(liId, liStatus) Then Return Refuse("0201", "查無訂單")
                    ' Accept and reject take a placed order; cancel also takes an accepted one.
                    Dim lbCan As Boolean = liStatus = 10 OrElse (liStatus = 11 AndAlso pReq.Path.ToLower = "order/cancel")
                    If Not lbCan Then Return Refuse("0202", "訂單狀態不符")
                    mOrders(liId) = If(pReq.Path.ToLower = "order/accept", 11, 12)
                    Return Ok(New JObject)
            End Select
        End SyncLock
        piStatus = 404
        Return New JObject From {{"Message", "no such path"}}.ToString(Newtonsoft.Json.Formatting.None)
    End Function

    ''' <summary>The shopper whose number or mobile is the given text.</summary>
    Private Shared Function FindShopper(pText As JToken) As Shopper
        Dim lsText As String = If(CStr(pText), "").Trim
        Return mShoppers.FirstOrDefault(Function(s) lsText <> "" AndAlso (s.No = lsText OrElse s.Mobile = lsText))
    End Function

    Private Shared Function Ok(pReply As JObject) As String
        pReply.AddFirst(New JProperty("Code", "0000"))
        Return pReply.ToString(Newtonsoft.Json.Formatting.None)
    End Function

    Private Shared Function Refuse(psCode As String, psMessage As String) As String
        Return New JObject From {{"Code", psCode}, {"Message", psMessage}}.ToString(Newtonsoft.Json.Formatting.None)
    End Function
End Class
