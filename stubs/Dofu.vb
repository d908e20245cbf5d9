' Stands in for the DOFU service that Call_DoFu posts {"p1","p2","p3"} to and that answers a
' link. It reads the body as JSON (the program labels it form-urlencoded). Accounts (p1) are
' seeded under [DOFU]; each accepted request gets a link of its own.
Public Class DofuService
    Implements IHttpStub

    Private Shared mAccounts As New HashSet(Of String)
    Private Shared mSeq As Integer = 0

    Public Sub New()
        For Each lsLine As String In Seed.Lines("DOFU")   ' one account per line
            mAccounts.Add(lsLine)
        Next
    End Sub

    Public ReadOnly Property Prefix As String Implements IHttpStub.Prefix
        Get
            Return "/dofu/"
        End Get
    End Property

    Public Function Handle(pReq As StubRequest, ByRef piStatus As Integer, ByRef psContentType As String) As String Implements IHttpStub.Handle
        Dim lBody As JObject = JObject.Parse(pReq.Body)
        Dim ldDate As Date
        Dim lReply As JObject
        If Not mAccounts.Contains(lBody.Value(Of String)("p1")) Then
            lReply = New JObject From {{"result", False}, {"error", "查無此帳號"}}
        ElseIf Not Date.TryParseExact(lBody.Value(Of String)("p2"), "yyyy-MM-dd", Nothing, Globalization.DateTimeStyles.None, ldDate) Then
            lReply = New JObject From {{"result", False}, {"error", "日期格式錯誤"}}
        Else
            Dim liSeq As Integer = Threading.Interlocked.Increment(mSeq)
            lReply = New JObject From {{"result", True}, {"URL", "http://127.0.0.1:18080/dofu/r/" & lBody.Value(Of String)("p1") & "/" &
                                        ldDate.ToString("yyyyMMdd") & "/" & lBody.Value(Of String)("p3") & "/" & liSeq}}
        End If
        Return lReply.ToString(Newtonsoft.Json.Formatting.None)
    End Function
End Class
