''' <summary>
''' Holds a success flag, message and code, defaulting to false and empty strings.
''' </summary>
Public Class TC_UploadTxn_Response
    Public Property isSuccess As Boolean = False
    Public Property message As String = ""

    Public Property code As String = ""
End Class
