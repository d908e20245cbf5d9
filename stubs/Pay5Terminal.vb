' Stands in for the PAY5 payment host (Call_PAY5, [PAY5] HostIP and Port, TCP 18107).
' Request in the IN.txt layout: "PAY5" & type (8) & "0000" & text; types PAY (order,amount,pay
' code), REFUND (order,amount), QUERY (order). Reply in the Out.txt layout: the request's first
' 12 characters, status, message.
Public Class Pay5Terminal
    Implements ITcpStub

    Public ReadOnly Property Port As Integer Implements ITcpStub.Port
        Get
            Return 18107
        End Get
    End Property

    Public Function Answer(psRequest As String) As String Implements ITcpStub.Answer
        Return psRequest.PadRight(12).Substring(0, 12) &
            PayLedger.Book("PAY5", Mid(psRequest, 5, 8).Trim, "PAY REFUND QUERY", Mid(psRequest, 17).Split(","c))
    End Function
End Class
