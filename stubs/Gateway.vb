' Stands in for the POS gateway server, which calls the outside services for the POS
' (SendDataToGetway, [CHAN] GatewayIP and GatewayPortNo). It is not rebuilt: it answers in the
' Out.txt layout, channel (4), type (8), status (4), message, computed from the fields it got.
Public Class Gateway
    Implements ITcpStub

    Public ReadOnly Property Port As Integer Implements ITcpStub.Port
        Get
            Return 18110
        End Get
    End Property

    ''' <summary>
    ''' The request is channel (4), type (8), "0000", then the comma list that ends with
    ''' "_Filler_". The reply's message is the fields before "_Filler_" in the order received.
    ''' </summary>
    Public Function Answer(psRequest As String) As String Implements ITcpStub.Answer
        Dim lsHead As String = psRequest.PadRight(16).Substring(0, 12)
        Dim lsFields As List(Of String) = psRequest.PadRight(16).Substring(16).Split(","c).ToList
        If lsFields.Last <> "_Filler_" Then Return lsHead & "0098" & "格式錯誤:缺少_Filler_"
        lsFields.RemoveAt(lsFields.Count - 1)
        Return lsHead & "0000" & String.Join(",", lsFields)
    End Function
End Class
