' Stands in for the FITS ticket web service (FITS channel, [PARAM] WebURL): can a ticket be
' cancelled, cancel it, can a range be sold; form posts answered "code,message" after a BOM.
Public Class Fits
    Implements IHttpStub

    Private Shared ReadOnly mLock As New Object
    ' "tkno|tktype" -> state (S sold, U unsold, C cancelled), sale date yyyyMMdd, store
    Private Shared mTickets As New Dictionary(Of String, String())

    Shared Sub New()
        For Each lsLine As String In Seed.Lines("FITS")
            Dim f() As String = lsLine.Split(","c)
            mTickets(f(0) & "|" & f(1)) = {f(2), f(3), f(4)}
        Next
    End Sub

    Public ReadOnly Property Prefix As String Implements IHttpStub.Prefix
        Get
            Return "/fitsws/"
        End Get
    End Property

    Public Function Handle(pReq As StubRequest, ByRef piStatus As Integer, ByRef psContentType As String) As String Implements IHttpStub.Handle
        psContentType = "text/plain; charset=utf-8"
        Dim f As New Dictionary(Of String, String)
        For Each lsPair As String In pReq.Body.Split("&"c)
            If lsPair.Contains("=") Then f(lsPair.Split("="c)(0)) = lsPair.Split("="c)(1)
        Next
        ' The service's page is saved as UTF-8 with a byte-order mark (EF BB BF) before the answer.
        Return ChrW(&HFEFF) & Answer(pReq.Path, f)
    End Function

    Private Shared Function Answer(psPage As String, f As Dictionary(Of String, String)) As String
        SyncLock mLock
            If psPage = "checksaletk.php" Then
                Dim liFrom As Long = CLng(f("tknob")), liTo As Long = CLng(f("tknoe"))
                If liTo < liFrom Then Return "0009,票號區間錯誤"
                For liNo As Long = liFrom To liTo
                    Dim lsKey As String = liNo & "|" & f("tktype")
                    If Not mTickets.ContainsKey(lsKey) Then Return "0001,查無此票" & liNo
                    If mTickets(lsKey)(0) <> "U" Then Return "0003,票號" & liNo & "已售出"
                    If mTickets(lsKey)(2) <> f("storeid") Then Return "0004,票號" & liNo & "非本店票券"
                Next
                Return "0000,可銷售" & (liTo - liFrom + 1) & "張"
            End If
            Dim lsKey2 As String = f("tkno") & "|" & f("tktype")
            If Not mTickets.ContainsKey(lsKey2) Then Return "0001,查無此票"
            Dim t() As String = mTickets(lsKey2)
            If t(0) = "C" Then Return "0002,票券已作廢"
            If t(0) = "U" Then Return "0005,票券未售出"
            If psPage = "checkcanceltk.php" Then Return "0000,可作廢"
            If t(1) <> f("tkdate") OrElse t(2) <> f("storeid") Then Return "0006,銷售日期或門市不符"
            t(0) = "C"
            Return "0000,作廢成功"
        End SyncLock
    End Function
End Class
