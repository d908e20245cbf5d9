' Stands in for the Mohist member and gift-voucher service (MOHT channel, [PARAM] EndPoint): member
' check and points, voucher query, use, unuse and refund, JSON posts answered with flat JSON.
Imports Newtonsoft.Json

Public Class Mohist
    Implements IHttpStub

    Private Shared ReadOnly mLock As New Object
    Private Shared mMembers As New Dictionary(Of String, Integer)        ' account -> points
    ' qr_no -> ProdNo, TickNo, ProdName, ProdAmt, ProdCost, SpecialYN, SpecialDateE, TickStatus, UsedDate, CancelDate
    Private Shared mTickets As New Dictionary(Of String, String())

    Shared Sub New()
        For Each lsLine As String In Seed.Lines("MOHT")
            Dim f() As String = lsLine.Split(","c)
            If f(0) = "MEMBER" Then mMembers(f(1)) = CInt(f(2)) Else mTickets(f(1)) = {f(2), f(3), f(4), f(5), f(6), f(7), f(8), "1", "", ""}
        Next
    End Sub

    Public ReadOnly Property Prefix As String Implements IHttpStub.Prefix
        Get
            Return "/mohist/"
        End Get
    End Property

    Private Shared Function Reply(psCode As String, psMsg As String, Optional pMore As JObject = Nothing) As String
        Dim o As New JObject From {{"ReturnCode", psCode}, {"ReturnMsg", psMsg}}
        If pMore IsNot Nothing Then o.Merge(pMore)
        Return o.ToString(Formatting.None)
    End Function

    Public Function Handle(pReq As StubRequest, ByRef piStatus As Integer, ByRef psContentType As String) As String Implements IHttpStub.Handle
        Dim lBody As JToken = JToken.Parse(pReq.Body)
        SyncLock mLock
            If lBody.Type = JTokenType.Object Then
                Dim lsAccount As String = CStr(lBody("memberAccount"))
                If Not mMembers.ContainsKey(lsAccount) Then Return Reply("0001", "查無此會員")
                If CStr(lBody("module")) = "Query" Then Return Reply("0000", "OK", New JObject From {{"ReturnData", New JObject From {{"Point", mMembers(lsAccount)}}}})
                Return Reply("0000", "會員" & lsAccount)
            End If
            Dim b As JObject = lBody(0)
            Dim lsQR As String = CStr(b("qr_no"))
            If CStr(b("RunName")) = "" Then Return Reply("0009", "缺少操作人員")
            If Not mTickets.ContainsKey(lsQR) Then Return Reply("0001", "查無此票券")
            Dim t() As String = mTickets(lsQR)
            Dim lsToday As String = Format(Now, "yyyy-MM-dd")
            Select Case CStr(b("module"))
                Case "Used"
                    If t(7) = "2" Then Return Reply("0002", "票券已使用" & t(8))
                    If t(7) = "3" Then Return Reply("0003", "票券已作廢" & t(9))
                    If t(6) < lsToday Then Return Reply("0004", "票券已逾期" & t(6))
                    t(7) = "2"
                    t(8) = lsToday
                Case "Unused"
                    If t(7) <> "2" Then Return Reply("0005", "票券未使用")
                    t(7) = "1"
                    t(8) = ""
                Case "Refund"
                    If t(7) = "3" Then Return Reply("0003", "票券已作廢" & t(9))
                    t(7) = "3"
                    t(9) = lsToday
            End Select
            ' To a query SpecialYN tells whether the voucher is still in its period (N: past its last
            ' day); to the other modules it is the voucher's fixed-time-slot flag.
            Return Reply("0000", "OK", New JObject From {{"QR_No", lsQR}, {"ProdNo", t(0)}, {"TickNo", t(1)}, {"ProdName", t(2)}, {"ProdAmt", t(3)},
                {"ProdCost", t(4)}, {"SpecialYN", If(CStr(b("module")) <> "Query", t(5), If(t(6) < lsToday, "N", "Y"))}, {"SpecialDateE", t(6)}, {"TickStatus", t(7)}, {"UsedDate", t(8)}, {"CancelDate", t(9)}})
        End SyncLock
    End Function
End Class
