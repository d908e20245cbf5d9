''' <summary>
''' Full member-info reply with status, message and member body; QueryVIP parses it only after the
''' short form has shown code "000".
''' </summary>
Friend Class TC_QueryVIP_Response
    Public Sub New()
        code = ""
        message = ""
    End Sub

    ''' <summary>
    ''' Not set in the constructor, so it is Nothing if the reply has no body.
    ''' </summary>
    Private _body As TC_QueryVIP_Body
    Property body As TC_QueryVIP_Body
        Get
            Return _body
        End Get
        Set(value As TC_QueryVIP_Body)
            _body = value
        End Set
    End Property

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
