' Not an outside service: the book of orders that the payment-terminal stand-ins (JkosTerminal,
' LpayTerminal, Pay6Terminal, SpgyTerminal, PayeTerminal, Pay5Terminal) keep, each under its
' own channel name. The answer is the terminal's status (4) and message, without its header.
Public Module PayLedger
    Private Class Order
        Public Paid, Refunded As Long, Cancelled As Boolean, Device As String
    End Class
    Private ReadOnly mOrders As New Dictionary(Of String, Order)

    ''' <summary>
    ''' psTypes maps the terminal's types to the book's: "PAYAMT:PAY REFUND" means PAYAMT is PAY and
    ''' REFUND is REFUND. PAY (order, amount), REFUND (order, amount), CANCEL (order), QUERY
    ''' (order), REFUNDS (order: what was refunded); pFields are the request's comma fields.
    ''' </summary>
    Public Function Book(psChannel As String, psType As String, psTypes As String, pFields() As String, Optional psDevice As String = "") As String
        Dim lsMap As String = psTypes.Split(" "c).FirstOrDefault(Function(t) t.Split(":"c)(0) = psType)
        If lsMap Is Nothing Then Return "0099不支援的交易:" & psType
        Dim lsOp As String = lsMap.Split(":"c).Last
        Dim lsOrder As String = pFields(0).Trim
        Dim llAmt As Long
        Dim lbAmt As Boolean = pFields.Length > 1 AndAlso Long.TryParse(pFields(1).Trim, llAmt) AndAlso llAmt > 0
        If lsOrder = "" Then Return "0001訂單編號空白"
        SyncLock mOrders
            Dim lOrder As Order = Nothing
            Dim lbKnown As Boolean = mOrders.TryGetValue(psChannel & "|" & lsOrder, lOrder)
            If lsOp = "PAY" Then
                If Not lbAmt Then Return "0002金額錯誤:" & If(pFields.Length > 1, pFields(1), "")
                If lbKnown Then Return "0003訂單已付款:" & lsOrder
                mOrders(psChannel & "|" & lsOrder) = New Order With {.Paid = llAmt, .Device = psDevice}
                Return "0000" & lsOrder & "," & llAmt & ",已付款"
            End If
            If Not lbKnown Then Return "0004查無訂單:" & lsOrder
            Dim llRest As Long = lOrder.Paid - lOrder.Refunded
            Select Case lsOp
                Case "REFUND"
                    If lOrder.Cancelled Then Return "0005訂單已取消:" & lsOrder
                    If Not lbAmt Then Return "0002金額錯誤:" & If(pFields.Length > 1, pFields(1), "")
                    If llAmt > llRest Then Return "0006可退金額不足:" & llRest
                    lOrder.Refunded += llAmt
                    Return "0000" & lsOrder & "," & llAmt & "," & (llRest - llAmt)
                Case "CANCEL"
                    If lOrder.Cancelled Then Return "0005訂單已取消:" & lsOrder
                    lOrder.Cancelled = True
                    Return "0000" & lsOrder & "," & llRest
                Case "REFUNDS"
                    If lOrder.Refunded = 0 Then Return "0007查無退款:" & lsOrder
                    Return "0000" & lsOrder & "," & lOrder.Refunded & "," & llRest
                Case Else
                    Return "0000" & lsOrder & "," & lOrder.Paid & "," & lOrder.Refunded & "," &
                        If(lOrder.Cancelled, "已取消", If(lOrder.Refunded > 0, "已退款", "已付款")) &
                        If(lOrder.Device = "", "", "," & lOrder.Device)
            End Select
        End SyncLock
    End Function
End Module
