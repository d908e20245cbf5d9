' Stands in for the SPGY payment host (Call_SPGY, [SPGY] HostIP and Port, TCP 18105).
' Request "SPGY" & type (as long as it is) & "00" & text; types PAYMENT (order,amount,pay code),
' REFUND (order,amount), QUERY (order). Reply: "SPGY" & type cut or padded to 10 characters,
' status, message.
Public Class SpgyTerminal
    Implements ITcpStub

    Public ReadOnly Property Port As Integer Implements ITcpStub.Port
        Get
            Return 18105
        End Get
    End Property

    Public Function Answer(psRequest As String) As String Implements ITcpStub.Answer
        Dim lsType As String = {"PAYMENT", "REFUND", "QUERY"}.FirstOrDefault(Function(t) Mid(psRequest, 5).StartsWith(t & "00"))
        If lsType Is Nothing Then Return Left(psRequest.PadRight(10), 10) & "0099不支援的交易"
        Return Left(("SPGY" & lsType).PadRight(10), 10) &
            PayLedger.Book("SPGY", lsType, "PAYMENT:PAY REFUND QUERY", Mid(psRequest, 7 + lsType.Length).Split(","c))
    End Function
End Class
