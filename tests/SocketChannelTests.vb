Imports System.Text.RegularExpressions

''' <summary>EDEN tickets: sign-in, then redeem, query and cancel with the WorkKey it stored.</summary>
Public Class EdenTests
    <Fact>
    Public Sub SignRedeemQueryCancel()
        Dim lsDir As String = Job.Folder()
        ' The sign-in answers WK followed by 16 hex digits and stores it in lsDir. That is why
        ' every later run here shares the folder.
        Assert.Matches("^EDENTKSIGN  0000WK[0-9A-F]{16}$", Job.Run("EDEN", "TKSIGN", "S001,POS01", lsDir))
        Assert.Equal("EDENREDEEM  0000E1001,電影票,300", Job.Run("EDEN", "REDEEM", "E1001", lsDir))
        ' A second redeem gives 0003, naming the ticket and S001, the store given at sign-in.
        Assert.Equal("EDENREDEEM  0003票券已使用:E1001,S001", Job.Run("EDEN", "REDEEM", "E1001", lsDir))
        ' The query shows the ticket as used at S001.
        Assert.Equal("EDENQUERY   0000E1001,電影票,300,已使用:S001", Job.Run("EDEN", "QUERY", "E1001", lsDir))
        Assert.Equal("EDENCANCEL  0000E1001,電影票,300", Job.Run("EDEN", "CANCEL", "E1001", lsDir))
        ' An unknown ticket gives 0002 with the number asked.
        Assert.Equal("EDENREDEEM  0002查無此票券:E9999", Job.Run("EDEN", "REDEEM", "E9999", lsDir))
    End Sub

    <Fact>
    Public Sub RedeemBeforeSignGives9ERR()
        ' A fresh folder holds no WorkKey, so the job stops with 9ERR and asks for SIGN first.
        Assert.Equal("EDENREDEEM  9ERR請先做SIGN交易,才能使用宜睿票券功能", Job.Run("EDEN", "REDEEM", "E1002"))
    End Sub
End Class

Public Class JkosTests
    <Fact>
    Public Sub PaymentRefundCancel()
        Dim lsDir As String = Job.Folder()
        Assert.Equal("JKOSPAYMENT 0000J001,500,已付款", Job.Run("JKOS", "PAYMENT", "J001,500,PC123", lsDir))
        ' Refunding 200 of 500 leaves 300, the amount the cancel reply shows.
        Assert.Equal("JKOSREFUND  0000J001,200,300", Job.Run("JKOS", "REFUND", "J001,200", lsDir))
        Assert.Equal("JKOSCANCEL  0000J001,300", Job.Run("JKOS", "CANCEL", "J001", lsDir))
    End Sub

    <Fact>
    Public Sub HostNotListeningGives99XX()
        ' Nothing listens on port 18199, so the connection fails and gives 99XX with the
        ' cloud-service text.
        Assert.Equal("JKOSPAYMENT 99XX無法連線到雲服務", Job.Run("JKOS", "PAYMENT", "J002,500,PC123", Job.Folder("JKOS.Port=18199")))
    End Sub
End Class

''' <summary>LPAY appends [LPAY] DeviceID to every request.</summary>
Public Class LpayTests
    <Fact>
    Public Sub PaymentRefundQuery()
        Dim lsDir As String = Job.Folder()
        Assert.Equal("LPAYPAYMENT 0000L001,800,已付款", Job.Run("LPAY", "PAYMENT", "L001,800,PC9", lsDir))
        ' Refunding the full 800 leaves 0.
        Assert.Equal("LPAYREFUND  0000L001,800,0", Job.Run("LPAY", "REFUND", "L001,800", lsDir))
        ' The query ends with the device id appended to the request, POS01.
        Assert.Equal("LPAYQRYTXN  0000L001,800,800,已退款,POS01", Job.Run("LPAY", "QRYTXN", "L001", lsDir))
    End Sub
End Class

''' <summary>PAY6 appends store, terminal, merchant and KEY; its reply header is 12 characters.</summary>
Public Class Pay6Tests
    <Fact>
    Public Sub PayRefundQuery()
        Dim lsDir As String = Job.Folder()
        Assert.Equal("PAY6PAY     0000P6001,1200,已付款", Job.Run("PAY6", "PAY", "P6001,1200,QR1", lsDir))
        ' Refunding 200 of 1200 leaves 1000.
        Assert.Equal("PAY6REFUND  0000P6001,200,1000", Job.Run("PAY6", "REFUND", "P6001,200", lsDir))
        ' The query ends with store and terminal joined by "-".
        Assert.Equal("PAY6QUERY   0000P6001,1200,200,已退款,S001-T01", Job.Run("PAY6", "QUERY", "P6001", lsDir))
    End Sub
End Class

''' <summary>SPGY sends the type unpadded (PAYMENT is 7 characters) and still cuts 10 from the reply.</summary>
Public Class SpgyTests
    <Fact>
    Public Sub PaymentRefundQuery()
        Dim lsDir As String = Job.Folder()
        Assert.Equal("SPGYPAYMENT 0000G001,650,已付款", Job.Run("SPGY", "PAYMENT", "G001,650,PC1", lsDir))
        ' Refunding 50 of 650 leaves 600. The query reports 50 as refunded.
        Assert.Equal("SPGYREFUND  0000G001,50,600", Job.Run("SPGY", "REFUND", "G001,50", lsDir))
        Assert.Equal("SPGYQUERY   0000G001,650,50,已退款", Job.Run("SPGY", "QUERY", "G001", lsDir))
    End Sub
End Class

Public Class PayeTests
    <Fact>
    Public Sub RedeemRefundQueryQueryR()
        Dim lsDir As String = Job.Folder()
        Assert.Equal("PAYEREDEEM  0000E001,900,已付款", Job.Run("PAYE", "REDEEM", "E001,900,BC1", lsDir))
        Assert.Equal("PAYEREFUND  0000E001,100,800", Job.Run("PAYE", "REFUND", "E001,100", lsDir))
        Assert.Equal("PAYEQUERY   0000E001,900,100,已退款", Job.Run("PAYE", "QUERY", "E001", lsDir))
        ' QUERYR gives the refunded amount and what is left: 100 and 800.
        Assert.Equal("PAYEQUERYR  0000E001,100,800", Job.Run("PAYE", "QUERYR", "E001", lsDir))
    End Sub
End Class

''' <summary>PAY5 sends the IN.txt layout and reads the reply in the Out.txt layout.</summary>
Public Class Pay5Tests
    <Fact>
    Public Sub PayRefundQuery()
        Dim lsDir As String = Job.Folder()
        Assert.Equal("PAY5PAY     0000P5001,450,已付款", Job.Run("PAY5", "PAY", "P5001,450,QR5", lsDir))
        ' Refunding all 450 leaves 0.
        Assert.Equal("PAY5REFUND  0000P5001,450,0", Job.Run("PAY5", "REFUND", "P5001,450", lsDir))
        Assert.Equal("PAY5QUERY   0000P5001,450,450,已退款", Job.Run("PAY5", "QUERY", "P5001", lsDir))
    End Sub

    ' Mended: the failure text went into the status, which Out.txt cuts to 4 characters.
    <Fact>
    Public Sub HostNotListeningKeepsTheText()
        ' With no listener on 18199, status 9XXX still leaves the failure text in the message.
        Assert.Equal("PAY5PAY     9XXX無法連線到雲服務", Job.Run("PAY5", "PAY", "P5002,450,QR5", Job.Folder("PAY5.Port=18199")))
    End Sub
End Class

''' <summary>SendDataToGetway (SPPH with UseGateway=Y) and JHMS, which always uses the gateway.</summary>
Public Class GatewayRouteTests
    <Fact>
    Public Sub SpphThroughTheGateway()
        ' These three keys send the SPPH job through the gateway on 18110.
        Dim lsDir As String = Job.Folder("SPPH.UseGateway=Y", "SPPH.GatewayIP=127.0.0.1", "SPPH.GatewayPortNo=18110")
        ' The gateway echoes the three fields sent.
        Assert.Equal("SPPHRDCOUPON0000CPN77,S001,POS01", Job.Run("SPPH", "RDCOUPON", "CPN77,S001,POS01", lsDir))
    End Sub

    <Fact>
    Public Sub Jhms()
        ' JHMS uses the gateway without any ini key, and the reply echoes the phone and store.
        Assert.Equal("JHMSVIPQUERY00000912345678,S001", Job.Run("JHMS", "VIPQUERY", "0912345678,S001"))
    End Sub
End Class
