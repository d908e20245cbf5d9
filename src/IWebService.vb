' Implementers return a result code and expose related text through ReturnMessage.
Imports Newtonsoft.Json
Public Interface IWebService
    Function ProcessMessage(MsgType As String, MsgIn As String) As String
    ReadOnly Property ReturnMessage As String
End Interface
