' Stands in for the TRDL lottery service that Call_TRDL posts each lottery number to, at
' [PARAM] TKWebURL itself. It answers a two-character check status, which is all the code reads.
Imports System.Security.Cryptography
Imports System.Web

Public Class TrdlLottery
    Implements IHttpStub

    ''' <summary>Without a slash: the service is the URL itself, the paths below it belong to others.</summary>
    Public ReadOnly Property Prefix As String Implements IHttpStub.Prefix
        Get
            Return "/tkweb"
        End Get
    End Property

    ''' <summary>11 entered; 01 no lottery number; 02 no order total; 03 token wrong.</summary>
    Public Function Handle(pReq As StubRequest, ByRef piStatus As Integer, ByRef psContentType As String) As String Implements IHttpStub.Handle
        psContentType = "text/plain"
        If pReq.Path <> "" Then
            piStatus = 404
            Return "no such service"
        End If
        Dim lForm = HttpUtility.ParseQueryString(pReq.Body)
        Dim lsNo As String = If(lForm("no_number"), ""), lsTotal As String = If(lForm("order_total"), "")
        If lsNo = "" Then Return "01"
        If Not IsNumeric(lsTotal) Then Return "02"
        Dim lsToken As String
        Using lMD5 As MD5 = MD5.Create
            lsToken = String.Concat(lMD5.ComputeHash(Encoding.ASCII.GetBytes(lsNo & "YOUR_TOKEN_PREFIX" & lsTotal & "YOUR_TOKEN_SUFFIX")).Select(Function(b) b.ToString("x2")))
        End Using
        If lsToken <> lForm("token_check") Then Return "03"
        Return "11"
    End Function
End Class
