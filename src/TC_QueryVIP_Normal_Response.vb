''' <summary>
''' Minimal view of a reply, holding only code and message, so QueryVIP can check for "000" before
''' parsing the full member body.
''' </summary>
Friend Class TC_QueryVIP_Normal_Response
    Public Sub New()
        code = ""
        message = ""
    End Sub

    Private _code As String
    Property code As String
        Get
            Return _code
        End Get
        Set(value As String)
            _code = value
        End Set
    End Property

    Private _message As String
    Property message As String
        Get
            Return _message
        End Get
        Set(value As String)
            _message = value
        End Set
    End Property
End Class
