''' <summary>
''' An ApplicationException whose message is the Reason string passed to its constructor.
''' </summary>
Class CommException
    Inherits ApplicationException
    Public Sub New(ByVal Reason As String)
        MyBase.New(Reason)
    End Sub
End Class
