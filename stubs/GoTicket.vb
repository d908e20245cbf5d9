' Stands in for the GOTK ticket issuer that Call_GOTK reaches at [PARAM] TKWebURL + "/Site/Time"
' and "/Partner/Tickets/GetInfo" or "/Partner/Tickets/Redeem" (form posts).
Imports System.Security.Cryptography
Imports System.Web
Imports Newtonsoft.Json

''' <summary>"/Site/Time": the service's clock, which the program signs its token with.</summary>
Public Class GoTicketTime
    Implements IHttpStub

    Public ReadOnly Property Prefix As String Implements IHttpStub.Prefix
        Get
            Return "/tkweb/site/"
        End Get
    End Property

    Public Function Handle(pReq As StubRequest, ByRef piStatus As Integer, ByRef psContentType As String) As String Implements IHttpStub.Handle
        psContentType = "text/plain"
        If pReq.Path.ToLower = "time" Then Return CStr(DateTimeOffset.UtcNow.ToUnixTimeSeconds)
        piStatus = 404
        Return "no such service"
    End Function
End Class

''' <summary>"/Partner/Tickets/GetInfo" and "/Partner/Tickets/Redeem".</summary>
Public Class GoTicket
    Implements IHttpStub

    Private Shared ReadOnly mLock As New Object
    Private Shared mPartners As Dictionary(Of String, String())  ' customer_id: id, business no, userid, userpw
    Private Shared mTickets As Dictionary(Of String, String())   ' ticket_no: no, status, price

    Public ReadOnly Property Prefix As String Implements IHttpStub.Prefix
        Get
            Return "/tkweb/partner/"
        End Get
    End Property

    Public Function Handle(pReq As StubRequest, ByRef piStatus As Integer, ByRef psContentType As String) As String Implements IHttpStub.Handle
        SyncLock mLock
            If mTickets Is Nothing Then
                mPartners = Seed.Table("GOTK_PARTNERS")
                mTickets = Seed.Table("GOTK_TICKETS")
            End If
            Dim lsPath As String = pReq.Path.ToLower
            If lsPath <> "tickets/getinfo" AndAlso lsPath <> "tickets/redeem" Then
                piStatus = 404
                Return "no such service"
            End If
            Dim lForm = HttpUtility.ParseQueryString(pReq.Body)
            Dim lsTime As String = lForm("time")
            If Not mPartners.ContainsKey(If(lForm("customer_id"), "")) Then Return Reply("1001", "unknown customer")
            Dim lP As String() = mPartners(lForm("customer_id"))
            If MD5Hex(lsTime & lP(1) & lP(0)) <> lForm("token") Then Return Reply("1002", "token error")
            Dim llTime As Long
            If Not Long.TryParse(lsTime, llTime) OrElse Math.Abs(DateTimeOffset.UtcNow.ToUnixTimeSeconds - llTime) > 300 Then Return Reply("1003", "time expired")
            If Not mTickets.ContainsKey(If(lForm("ticket_no"), "")) Then Return Reply("1004", "no such ticket")
            Dim lT As String() = mTickets(lForm("ticket_no"))
            Dim lOk As JObject = New JObject From {{"errorCode", "0000"}, {"errorMsg", "Success"}}
            If lsPath.EndsWith("redeem") Then
                If lForm("userid") <> lP(2) OrElse lForm("userpw") <> lP(3) Then Return Reply("1005", "user or password error")
                If lT(1) <> "0" Then Return Reply("1006", "ticket not usable")
                lT(1) = "1"
                lOk("auth_code") = "A" & lT(0)
            End If
            lOk("status") = lT(1)
            lOk("price") = lT(2)
            Return lOk.ToString(Formatting.None)
        End SyncLock
    End Function

    Private Shared Function Reply(psCode As String, psText As String) As String
        Return New JObject From {{"errorCode", psCode}, {"errorMsg", psText}}.ToString(Formatting.None)
    End Function

    Private Shared Function MD5Hex(psText As String) As String
        Using lMD5 As MD5 = MD5.Create
            Return String.Concat(lMD5.ComputeHash(Encoding.ASCII.GetBytes(psText)).Select(Function(b) b.ToString("x2")))
        End Using
    End Function
End Class
