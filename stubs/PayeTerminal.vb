' Stands in for the PAYE payment host (Call_PAYE, [PAYE] HostIP and Port, TCP 18106).
' Request "PAYE" & type (6) & "00" & text; types REDEEM (order,amount,pay code), REFUND
' (order,amount), QUERY (order), QUERYR (order: its refunds). Reply: the request's first 10
' characters, status, message.
Public Class PayeTerminal
    Implements ITcpStub

    Public ReadOnly Property Port As Integer Implements ITcpStub.Port
        Get
            Return 18106
        End Get
    End Property

    Public Function Answer(psRequest As String) As String Implements ITcpStub.Answer
        Return psRequest.PadRight(10).Substring(0, 10) &
            PayLedger.Book("PAYE", Mid(psRequest, 5, 6).Trim, "REDEEM:PAY REFUND QUERY QUERYR:REFUNDS", Mid(psRequest, 13).Split(","c))
    End Function
End Class
