' Stands in for the JKOS payment host (Call_JKOS, [JKOS] HostIP and Port, TCP 18102).
' Request "JKOS" & type (6) & "00" & text; types PAYAMT (order,amount,pay code), REFUND
' (order,amount), CANCEL (order). Reply: the request's first 10 characters, status, message.
Public Class JkosTerminal
    Implements ITcpStub

    Public ReadOnly Property Port As Integer Implements ITcpStub.Port
        Get
            Return 18102
        End Get
    End Property

    Public Function Answer(psRequest As String) As String Implements ITcpStub.Answer
        Return psRequest.PadRight(10).Substring(0, 10) &
            PayLedger.Book("JKOS", Mid(psRequest, 5, 6).Trim, "PAYAMT:PAY REFUND CANCEL", Mid(psRequest, 13).Split(","c))
    End Function
End Class
