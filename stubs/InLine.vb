' Stands in for the inline table-ordering service (INLN channel, [InLine] WEBURL): move a party to
' another table, and check a table's order out; JSON PUTs with the x-api-key header.
Imports Newtonsoft.Json

Public Class InLine
    Implements IHttpStub

    Private Shared ReadOnly mLock As New Object
    Private Shared mKey As String = ""
    ' "company/branch/table" -> open order total, or "" for a free table
    Private Shared mTables As New Dictionary(Of String, String)

    Shared Sub New()
        For Each lsLine As String In Seed.Lines("INLN")
            Dim f() As String = lsLine.Split(","c)
            If f(0) = "KEY" Then mKey = f(1) Else mTables(f(0)) = f(1)
        Next
    End Sub

    Public ReadOnly Property Prefix As String Implements IHttpStub.Prefix
        Get
            Return "/inline/v1/"
        End Get
    End Property

    Public Function Handle(pReq As StubRequest, ByRef piStatus As Integer, ByRef psContentType As String) As String Implements IHttpStub.Handle
        If pReq.Headers("x-api-key") <> mKey Then piStatus = 401 : Return "{""error"":""bad api key""}"
        Dim p() As String = pReq.Path.Split("/"c)
        Dim lsTable As String = p(0) & "/" & p(1) & "/" & p(2)
        Dim b As JObject = JObject.Parse(pReq.Body)
        SyncLock mLock
            If Not mTables.ContainsKey(lsTable) Then piStatus = 404 : Return "{""error"":""no such table""}"
            If mTables(lsTable) = "" Then piStatus = 409 : Return "{""error"":""table is free""}"
            If p(3) = "tables" Then
                Dim lsNew As String = p(0) & "/" & p(1) & "/" & CStr(b("tables")(0)("name"))
                If Not mTables.ContainsKey(lsNew) Then piStatus = 404 : Return "{""error"":""no such table""}"
                If mTables(lsNew) <> "" Then piStatus = 409 : Return "{""error"":""table is taken""}"
                mTables(lsNew) = mTables(lsTable)
                mTables(lsTable) = ""
                Return New JObject From {{"table", CStr(b("tables")(0)("name"))}, {"total", mTables(lsNew)}}.ToString(Formatting.None)
            End If
            ' Checkout: the order's amount must be the table's open total and the items' sum.
            Dim lOrder As JObject = b("order")
            Dim liItems As Decimal = lOrder("items").Sum(Function(i) CDec(i("price")) * CDec(i("quantity")))
            If CDec(lOrder("amount")) <> CDec(mTables(lsTable)) OrElse liItems <> CDec(lOrder("amount")) Then
                piStatus = 422 : Return "{""error"":""amount " & CStr(lOrder("amount")) & " is not " & mTables(lsTable) & """}"
            End If
            If CBool(b("patronLeft")) Then mTables(lsTable) = ""
            Return New JObject From {{"orderId", lOrder("id")}, {"items", lOrder("items").Count}, {"amount", lOrder("amount")}}.ToString(Formatting.None)
        End SyncLock
    End Function
End Class
