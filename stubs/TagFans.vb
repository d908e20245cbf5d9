' Stands in for the TagFans member service (TF_M channel, [TagFans] WEBURL and Point_Url): the
' point wallet (GET), order and customer uploads, sign-in and gift-code redeem (JSON posts).
Imports Newtonsoft.Json

Public Class TagFans
    Implements IHttpStub

    Private Class Member
        Public Phone, Name As String, Point As Integer, Orders As New List(Of String)
    End Class

    Private Shared ReadOnly mLock As New Object
    Private Shared mSet As New Dictionary(Of String, String)      ' ACCESS_TOKEN, GID, KEY, SECRET
    Private Shared mMembers As New Dictionary(Of String, Member)
    Private Shared mCodes As New Dictionary(Of String, String())  ' code -> pos_code, points, phone, left
    Private Shared mTokens As New Dictionary(Of String, String)   ' token -> uid
    Private Shared mOrders As New Dictionary(Of String, JObject)

    Shared Sub New()
        For Each lsLine As String In Seed.Lines("TF_M")
            Dim f() As String = lsLine.Split(","c)
            Select Case f(0)
                Case "MEMBER" : mMembers(f(1)) = New Member With {.Phone = f(1), .Name = f(2), .Point = CInt(f(3))}
                Case "CODE" : mCodes(f(1)) = {f(2), f(3), f(4), f(5)}
                Case Else : mSet(f(0)) = f(1)
            End Select
        Next
    End Sub

    Public ReadOnly Property Prefix As String Implements IHttpStub.Prefix
        Get
            Return "/tagfans/"
        End Get
    End Property

    Private Shared Function Err(psText As String) As String
        Return New JObject From {{"error", psText}}.ToString(Formatting.None)
    End Function

    Public Function Handle(pReq As StubRequest, ByRef piStatus As Integer, ByRef psContentType As String) As String Implements IHttpStub.Handle
        SyncLock mLock
            If pReq.Method = "GET" Then
                Dim q = pReq.Query
                If q("___accessToken") <> mSet("ACCESS_TOKEN") OrElse q("$gid") <> mSet("GID") Then Return Err("invalid token")
                If q("$phone") = "" Then Return Err("no ID")
                If Not mMembers.ContainsKey(q("$phone")) Then Return Err("member not exist")
                Dim m As Member = mMembers(q("$phone"))
                Select Case q("fun")
                    Case "getWallet"
                        ' Amount_Point: what the points are worth in money, 10 points to 1.
                        Return New JObject From {{"Point", m.Point}, {"Amount_Point", m.Point \ 10}}.ToString(Formatting.None)
                    Case "setWallet"
                        ' Spends points on an order; the same order again answers without spending twice.
                        If Not m.Orders.Contains(q("orderId")) Then
                            If CInt(q("points")) > m.Point Then Return Err("point not enough")
                            m.Point -= CInt(q("points"))
                            m.Orders.Add(q("orderId"))
                        End If
                        Return New JObject From {{"ID", "W" & q("orderId")}, {"Point", m.Point}, {"Count", m.Orders.Count}}.ToString(Formatting.None)
                End Select
                Return Err("unknown fun")
            End If
            Dim b As JObject = JObject.Parse(pReq.Body)
            Select Case pReq.Path
                Case "api/auth"
                    If CStr(b("key")) <> mSet("KEY") OrElse CStr(b("secret")) <> mSet("SECRET") Then Return "{""code"":401}"
                    Dim lsToken As String = Guid.NewGuid.ToString("N")
                    mTokens(lsToken) = "U" & CStr(b("key"))
                    Return New JObject From {{"code", 500}, {"data", New JObject From {{"uid", mTokens(lsToken)}, {"token", lsToken}}}}.ToString(Formatting.None)
                Case "api/redeem"
                    If Not mTokens.ContainsKey(CStr(b("token"))) OrElse mTokens(CStr(b("token"))) <> CStr(b("uid")) Then Return "{""code"":305}"
                    If Not mCodes.ContainsKey(CStr(b("code"))) Then Return "{""code"":495}"
                    Dim c() As String = mCodes(CStr(b("code")))
                    Dim liCount As Integer = CInt(b("count"))
                    If liCount > CInt(c(3)) Then Return "{""code"":496}"
                    Dim m As Member = mMembers(c(2))
                    c(3) = CStr(CInt(c(3)) - liCount)
                    m.Point -= CInt(c(1)) * liCount
                    Return New JObject From {{"code", 500}, {"data", New JObject From {{"pos_code", c(0)}, {"point_diff", -CInt(c(1)) * liCount},
                                                                                       {"remain_point", m.Point}, {"cell", m.Phone}}}}.ToString(Formatting.None)
                Case "api"
                    If CStr(b("___accessToken")) <> mSet("ACCESS_TOKEN") OrElse CStr(b("gid")) <> mSet("GID") Then Return Err("invalid token")
                    Dim lsPhone As String = CStr(b("Phone"))
                    If b("content") Is Nothing Then
                        If Not mMembers.ContainsKey(lsPhone) Then Return Err("member not exist")
                        Return New JObject From {{"name", mMembers(lsPhone).Name}, {"credit", mMembers(lsPhone).Point}}.ToString(Formatting.None)
                    End If
                    ' An order upload: the answer carries the order's record id.
                    If Not mMembers.ContainsKey(lsPhone) Then Return New JObject From {{"id", Nothing}, {"error", "member not exist"}}.ToString(Formatting.None)
                    If CLng(b("content")("reserve_time")) < CLng(b("content")("mtime")) Then Return Err("reserve_time before mtime")
                    mOrders(CStr(b("orderNumber"))) = b
                    Return New JObject From {{"id", "R" & mOrders.Count}, {"items", b("content")("parameters")("context")("items").Count}}.ToString(Formatting.None)
            End Select
            Return Err("unknown path " & pReq.Path)
        End SyncLock
    End Function
End Class
