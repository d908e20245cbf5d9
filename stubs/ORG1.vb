' Stands in for the ORG1 member and order service ([ORG1] WebUrl): member profile, point
' redeem and refund, order create and update, all with a Bearer token.
Public Class Org1Stub
    Implements IHttpStub

    Private Const BearerToken As String = "Org1Bearer0425"   ' shipped [ORG1] BearerToken
    Private Shared mLock As New Object
    Private Shared mMembers As List(Of JObject)
    ''' <summary>redeem order_id -> redeem record (id, member_id, points, refunded).</summary>
    Private Shared mRedeems As New Dictionary(Of String, JObject)
    Private Shared mOrders As New Dictionary(Of String, JObject)

    Public ReadOnly Property Prefix As String Implements IHttpStub.Prefix
        Get
            Return "/org1/"
        End Get
    End Property

    Public Function Handle(pReq As StubRequest, ByRef piStatus As Integer, ByRef psContentType As String) As String Implements IHttpStub.Handle
        SyncLock mLock
            If mMembers Is Nothing Then
                mMembers = New List(Of JObject)
                For Each lsLine In Seed.Lines("ORG1_MEMBERS")
                    Dim a = lsLine.Split(","c)
                    mMembers.Add(New JObject From {{"id", a(0)}, {"name", a(1)}, {"gender", a(2)}, {"birthday", a(3)}, {"address", a(4)},
                        {"mobile", a(5)}, {"email", a(6)}, {"cardNumber", a(7)}, {"card_provider", a(8)}, {"cardEndDate", a(9)},
                        {"points", CInt(a(10))}, {"level", a(11)}, {"subscribeEmail", CBool(a(12))}, {"subscribeSms", CBool(a(13))}})
                Next
            End If
            If pReq.Headers("Authorization") <> "Bearer " & BearerToken Then piStatus = 401 : Return Fail("401", "unauthorized")
            Dim lBody As JObject = If(pReq.Method = "POST", JObject.Parse(pReq.Body), Nothing)
            Select Case pReq.Path
                Case "api/shop/member/profile"
                    Dim lMember = Find(pReq.Query("id"), pReq.Query("mobile"), pReq.Query("card_number"), pReq.Query("card_provider"))
                    If lMember Is Nothing Then piStatus = 404 : Return Fail("404", "member not found")
                    Dim lData As JObject = CType(lMember.DeepClone, JObject)
                    lData.Remove("card_provider")
                    Return Reply(lData, "")
                Case "api/shop/point/redeem"
                    Dim lMember = Find(CStr(lBody("member_id")), CStr(lBody("mobile")), CStr(lBody("card_number")), CStr(lBody("card_provider")))
                    If lMember Is Nothing Then piStatus = 404 : Return Fail("404", "member not found")
                    Dim liPoints As Integer = CInt(lBody("points"))
                    If liPoints >= 0 Then piStatus = 422 : Return Fail("422", "points must be negative")
                    If CInt(lMember("points")) + liPoints < 0 Then piStatus = 422 : Return Fail("422", "not enough points")
                    Dim lsOrder As String = CStr(lBody("order_id"))
                    If mRedeems.ContainsKey(lsOrder) Then piStatus = 409 : Return Fail("409", "order " & lsOrder & " already redeemed")
                    lMember("points") = CInt(lMember("points")) + liPoints
                    mRedeems(lsOrder) = New JObject From {{"id", "R-" & lsOrder}, {"member_id", lMember("id")}, {"points", liPoints}, {"refunded", False}}
                    Return Reply(New JObject From {{"id", "R-" & lsOrder}, {"balance", lMember("points")}}, "")
                Case "api/shop/point/refund"
                    Dim lsOrder As String = CStr(lBody("order_id"))
                    If Not mRedeems.ContainsKey(lsOrder) Then piStatus = 404 : Return Fail("404", "no redeem for order " & lsOrder)
                    Dim lRedeem = mRedeems(lsOrder)
                    If CBool(lRedeem("refunded")) Then piStatus = 409 : Return Fail("409", "order " & lsOrder & " already refunded")
                    lRedeem("refunded") = True
                    Dim lMember = Find(CStr(lRedeem("member_id")), "", "", "")
                    lMember("points") = CInt(lMember("points")) - CInt(lRedeem("points"))
                    Return Reply(New JObject From {{"member_id", lMember("id")}, {"order_no", lBody("order_no")}, {"order_id", lsOrder},
                                                   {"balance", lMember("points")}}, "refunded " & -CInt(lRedeem("points")) & " points")
                Case "api/shop/order/create"
                    Dim lMember = Find(CStr(lBody("member_id")), CStr(lBody("mobile")), CStr(lBody("card_number")), CStr(lBody("card_provider")))
                    If lMember Is Nothing Then piStatus = 404 : Return Fail("404", "member not found")
                    Dim ldSum As Decimal = lBody("items").Sum(Function(i) CDec(i("subtotal_price")))
                    If ldSum <> CDec(lBody("totals")("subtotal_price")) Then piStatus = 422 : Return Fail("422", "items total " & ldSum & " differs from subtotal")
                    Dim lsId As String = "WP-" & CStr(lBody("order_id"))
                    If mOrders.ContainsKey(lsId) Then piStatus = 409 : Return Fail("409", "order " & lsId & " exists")
                    mOrders(lsId) = New JObject From {{"status", lBody("status")}}
                    Return Reply(New JObject From {{"id", lsId}}, lBody("items").Count & " items total " & CStr(lBody("totals")("total_price")) & " " & CStr(lBody("status")))
                Case "api/shop/order/update"
                    Dim lsId As String = CStr(lBody("id"))
                    If Not mOrders.ContainsKey(lsId) Then piStatus = 404 : Return Fail("404", "order " & lsId & " not found")
                    Dim lsWas As String = CStr(mOrders(lsId)("status"))
                    mOrders(lsId)("status") = lBody("status")
                    Return Reply(New JObject From {{"id", lsId}}, lsWas & " to " & CStr(lBody("status")))
            End Select
            piStatus = 404
            Return Fail("404", "unknown path")
        End SyncLock
    End Function

    ''' <summary>Member by id, else mobile, else card number with provider; Nothing when none fits.</summary>
    Private Shared Function Find(psId As String, psMobile As String, psCard As String, psProvider As String) As JObject
        Return mMembers.FirstOrDefault(Function(m) (psId <> "" AndAlso CStr(m("id")) = psId) OrElse (psMobile <> "" AndAlso CStr(m("mobile")) = psMobile) OrElse
                                           (psCard <> "" AndAlso CStr(m("cardNumber")) = psCard AndAlso CStr(m("card_provider")) = psProvider))
    End Function

    Private Shared Function Reply(pData As JObject, psMessage As String) As String
        Return New JObject From {{"code", "200"}, {"message", psMessage}, {"data", pData}}.ToString(Newtonsoft.Json.Formatting.None)
    End Function

    Private Shared Function Fail(psCode As String, psMessage As String) As String
        Return New JObject From {{"code", psCode}, {"message", psMessage}}.ToString(Newtonsoft.Json.Formatting.None)
    End Function
End Class
