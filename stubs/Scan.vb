' Stands in for the barcode lookup web service of the SCAN channel (the URL comes from IN.txt):
' GET /scan/<code>[,<code>...] answers one "code,name,price" line per code, CRLF between lines.
Public Class Scan
    Implements IHttpStub

    Private Shared mItems As New Dictionary(Of String, String)     ' code -> name,price

    Shared Sub New()
        For Each lsLine As String In Seed.Lines("SCAN")
            mItems(lsLine.Split(","c)(0)) = lsLine.Substring(lsLine.IndexOf(","c) + 1)
        Next
    End Sub

    Public ReadOnly Property Prefix As String Implements IHttpStub.Prefix
        Get
            Return "/scan/"
        End Get
    End Property

    ''' <summary>An unknown code answers 404, as the service does.</summary>
    Public Function Handle(pReq As StubRequest, ByRef piStatus As Integer, ByRef psContentType As String) As String Implements IHttpStub.Handle
        psContentType = "text/plain; charset=utf-8"
        Dim lLines As New List(Of String)
        For Each lsCode As String In pReq.Path.Split(","c)
            If Not mItems.ContainsKey(lsCode) Then piStatus = 404 : Return "unknown code " & lsCode
            lLines.Add(lsCode & "," & mItems(lsCode))
        Next
        Return String.Join(vbCrLf, lLines)
    End Function
End Class
