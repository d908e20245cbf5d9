' Stands in for the Mohist supermarket ticket service (MVPM channel, [MVPTK] WEBURL): ticket query
' and use, JSON posts answered with ReturnCode, ReturnMsg and TickInfo.
Imports Newtonsoft.Json

Public Class MohistMvp
    Implements IHttpStub

    Private Shared ReadOnly mLock As New Object
    Private Shared mPlatforms As New List(Of String)
    ' TickCode -> ProdName, TickUnitAmt, TickStatus (1 unused, 2 used), ProdSpecialS, ProdSpecialE, used by
    Private Shared mTickets As New Dictionary(Of String, String())

    Shared Sub New()
        ' Ticket lines give the validity as days from today, so the records keep their meaning.
        For Each lsLine As String In Seed.Lines("MVPM")
            Dim f() As String = lsLine.Split(","c)
            If f(0) = "PLATFORM" Then
                mPlatforms.Add(f(1))
            Else
                mTickets(f(1)) = {f(2), f(3), "1", Format(Today.AddDays(CInt(f(4))), "yyyy/MM/dd"), Format(Today.AddDays(CInt(f(5))), "yyyy/MM/dd"), ""}
            End If
        Next
    End Sub

    Public ReadOnly Property Prefix As String Implements IHttpStub.Prefix
        Get
            Return "/mvpm/"
        End Get
    End Property

    Public Function Handle(pReq As StubRequest, ByRef piStatus As Integer, ByRef psContentType As String) As String Implements IHttpStub.Handle
        Dim b As JObject = JObject.Parse(pReq.Body)
        Dim o As New JObject From {{"ReturnCode", "0000"}, {"ReturnMsg", "OK"}, {"TickInfo", ""}}
        SyncLock mLock
            Dim lsCode As String = CStr(b("TickCode"))
            If Not mPlatforms.Contains(CStr(b("PlatFormID"))) Then
                o("ReturnCode") = "0008" : o("ReturnMsg") = "平台代號錯誤"
            ElseIf Not CStr(b("Identity")).Contains("@@") Then
                o("ReturnCode") = "0009" : o("ReturnMsg") = "身分格式錯誤"
            ElseIf Not mTickets.ContainsKey(lsCode) Then
                o("ReturnCode") = "0001" : o("ReturnMsg") = "查無此票券"
            Else
                Dim t() As String = mTickets(lsCode)
                If t(2) = "2" Then
                    o("ReturnCode") = "0004" : o("ReturnMsg") = "票券已使用(" & t(5) & ")"
                Else
                    ' 0002: past its last day; the caller decides whether it still takes it.
                    If Today > CDate(t(4)) Then o("ReturnCode") = "0002" : o("ReturnMsg") = "票券已過期"
                    If CStr(b("Module")) = "Used" Then t(2) = "2" : t(5) = CStr(b("Identity"))
                End If
                o("TickInfo") = New JObject From {{"ProdName", t(0)}, {"TickUnitAmt", t(1)}, {"TickStatus", t(2)}, {"ProdSpecialS", t(3)}, {"ProdSpecialE", t(4)}}
            End If
        End SyncLock
        Return o.ToString(Formatting.None)
    End Function
End Class
