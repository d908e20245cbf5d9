' Stands in for the LPAY payment host (Call_LPAY, [LPAY] HostIP and Port, TCP 18103).
' Request "LPAY" & type (6) & "00" & text & "," & device; types PAYAMT (order,amount,pay code),
' REFUND (order,amount), QRYTXN (order). Reply: the request's first 10 characters, status, message.
Public Class LpayTerminal
    Implements ITcpStub

    Public ReadOnly Property Port As Integer Implements ITcpStub.Port
        Get
            Return 18103
        End Get
    End Property

    Public Function Answer(psRequest As String) As String Implements ITcpStub.Answer
        Dim lsHead As String = psRequest.PadRight(10).Substring(0, 10)
        Dim lsFields As List(Of String) = Mid(psRequest, 13).Split(","c).ToList
        If lsFields.Count < 2 OrElse lsFields.Last = "" Then Return lsHead & "0008缺少裝置代號"
        Dim lsDevice As String = lsFields.Last
        lsFields.RemoveAt(lsFields.Count - 1)
        Return lsHead & PayLedger.Book("LPAY", Mid(psRequest, 5, 6).Trim, "PAYAMT:PAY REFUND QRYTXN:QUERY", lsFields.ToArray, lsDevice)
    End Function
End Class
