' Stands in for the PAY6 payment host (Call_PAY6, [PAY6] HostIP and Port, TCP 18104).
' Request "PAY6" & type (8) & "0000" & text & ",store,terminal,merchant,key"; the merchant and
' its key must match a [PAY6] line of seed.txt. Types PAY (order,amount,pay code), REFUND
' (order,amount), QUERY (order). Reply: the request's first 12 characters, status, message.
Public Class Pay6Terminal
    Implements ITcpStub

    Private Shared ReadOnly mKeys As List(Of String) = Seed.Lines("PAY6")

    Public ReadOnly Property Port As Integer Implements ITcpStub.Port
        Get
            Return 18104
        End Get
    End Property

    Public Function Answer(psRequest As String) As String Implements ITcpStub.Answer
        Dim lsHead As String = psRequest.PadRight(12).Substring(0, 12)
        Dim lsFields() As String = Mid(psRequest, 17).Split(","c)
        Dim n As Integer = lsFields.Length
        If n < 5 OrElse Not mKeys.Contains(lsFields(n - 2) & "," & lsFields(n - 1)) Then Return lsHead & "0009商店代號或金鑰錯誤"
        Return lsHead & PayLedger.Book("PAY6", Mid(psRequest, 5, 8).Trim, "PAY REFUND QUERY", lsFields.Take(n - 4).ToArray,
                                       lsFields(n - 4) & "-" & lsFields(n - 3))
    End Function
End Class
