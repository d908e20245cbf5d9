Imports System.Text.RegularExpressions

''' <summary>LINE tickets: query, redeem, settlement, against the LINE ticket stand-in.</summary>
Public Class LineTests
    ''' <summary>LINE, TRDL and GOTK share this key with OCBS; each test names its own base.</summary>
    Public Const TkWeb As String = "PARAM.TKWebURL=http://127.0.0.1:18080/tkweb"

    <Fact>
    Public Sub QueryRedeemAndSettleListTheRedeemedTickets()
        ' The ini points the ticket base at the local service on 18080.
        Dim lsDir As String = Job.Folder(TkWeb)
        Assert.Equal("LINETKINFO  0000未使用", Job.Run("LINE", "TKINFO", "LT1001", lsDir))
        Assert.Equal("LINEREDEEM  0000LP-A,60,美式咖啡", Job.Run("LINE", "REDEEM", "LT1001", lsDir))
        Assert.Equal("LINEREDEEM  0000LP-B,90,起司蛋糕", Job.Run("LINE", "REDEEM", "LT1002", lsDir))
        ' Once redeemed, TKINFO gives status "2   " with 已使用.
        Assert.Equal("LINETKINFO  2   已使用", Job.Run("LINE", "TKINFO", "LT1001", lsDir))
        ' A repeat redeem gives status "  11" with 已被兌換.
        Assert.Equal("LINEREDEEM    11已被兌換", Job.Run("LINE", "REDEEM", "LT1001", lsDir))
        ' CLEARTM lists each redeemed ticket as code|name|count|price, joined by ";", in the order
        ' redeemed.
        Assert.Equal("LINECLEARTM 0000LP-A|美式咖啡|1|60;LP-B|起司蛋糕|1|90", Job.Run("LINE", "CLEARTM", "", lsDir))
    End Sub
End Class

''' <summary>TRDL lottery numbers, each posted on its own, codes listed in order.</summary>
Public Class TrdlTests
    <Fact>
    Public Sub EachLotteryNumberGetsItsCodeAndAnEmptyOneIsRefused()
        ' The first and last fields bracket three lottery numbers, the third of them empty. The
        ' reply lists one code per number in order, and the empty number gets 01.
        Assert.Equal("TRDLTKINFO  000011,11,01", Job.Run("TRDL", "TKINFO", "INV01,L0001,L0002,,560", Job.Folder(LineTests.TkWeb)))
    End Sub
End Class

''' <summary>GOTK tickets: the time is fetched, the token signed with it, then query or redeem.</summary>
Public Class GotkTests
    <Fact>
    Public Sub QueryRedeemAndSecondRedeemOfTheSameTicket()
        Dim lsDir As String = Job.Folder(LineTests.TkWeb)
        Assert.Equal("GOTKTKINFO  0000連線查詢OK, 票券可使用. 票號:GT5001", Job.Run("GOTK", "TKINFO", "GT5001", lsDir))
        Assert.Equal("GOTKREDEEM  0000連線兌換成功. 金額:500, 票號:GT5001", Job.Run("GOTK", "REDEEM", "GT5001", lsDir))
        ' A second redeem finds the ticket used and gives 0091.
        Assert.Equal("GOTKREDEEM  0091連線查詢本票券已使用. 票號:GT5001", Job.Run("GOTK", "REDEEM", "GT5001", lsDir))
        Assert.Equal("GOTKTKINFO  1004連線作業失敗,請聯絡發行商客服查詢. 票號:GT9999", Job.Run("GOTK", "TKINFO", "GT9999", lsDir))
        ' STTIME replies XXXX followed by a 10-digit time value.
        Assert.Matches("^GOTKSTTIME  XXXX\d{10}$", Job.Run("GOTK", "STTIME", "", lsDir))
    End Sub
End Class

''' <summary>CKLP wallet payments and refunds.</summary>
Public Class CklpTests
    <Fact>
    Public Sub PayThenRefundUntilNothingIsLeft()
        Dim lsPaid As String = Job.Run("CKLP", "PAYMENT", "100,JK0001")
        Assert.Matches("^CKLPPAYMENT 0000CT\d{5},jkopay,PAID$", lsPaid)
        ' The 16-character header is cut off, and the next 7 characters are CT plus 5 digits, the
        ' transaction to refund.
        Dim lsTxn As String = lsPaid.Substring(16, 7)
        Assert.Matches("^CKLPREFUND  0000RT\d{5}$", Job.Run("CKLP", "REFUND", "60," & lsTxn))
        ' A second refund of 60 would total 120 against 100 paid, so it is refused with 3002.
        Assert.Equal("CKLPREFUND  3002refund exceeds paid amount", Job.Run("CKLP", "REFUND", "60," & lsTxn))
        ' A third field of y pays through linepay rather than jkopay.
        Assert.Matches("^CKLPPAYMENT 0000CT\d{5},linepay,PAID$", Job.Run("CKLP", "PAYMENT", "100,LP0002,y"))
    End Sub
End Class

''' <summary>TPAY (Taiwan Pay) through class TPAY, and once through the POS gateway.</summary>
Public Class TpayTests
    <Fact>
    Public Sub PayQueryRefundAndEcho()
        ' The order id is TP01 followed by the same 14-digit time sent in the text.
        Dim lsWhen As String = Now.ToString("yyyyMMddHHmmss"), lsOrder As String = "TP01" & lsWhen
        ' Group 1 captures the 12-digit reference and group 2 the 14-digit time; QUERY and REFUND
        ' send both back.
        Dim lPay As Match = Regex.Match(Job.Run("TPAY", "PAYMENT", "100," & lsWhen & ",TW+QR/0001"),
            "^TPAYPAYMENT 0000100," & lsOrder & ",4907\*{8}1234,(\d{12}),(\d{14}),0000,false,0,0,0,$")
        Assert.True(lPay.Success)
        Dim lsSrrn As String = lPay.Groups(1).Value, lsTime As String = lPay.Groups(2).Value
        Assert.Equal("TPAYQUERY   0000100," & lsOrder & ",4907********1234," & lsSrrn & "," & lsTime & ",false,", Job.Run("TPAY", "QUERY", "100," & lsWhen))
        Assert.Matches("^TPAYREFUND  000060," & lsOrder & "," & lsSrrn & ",TP01\d{14},\d{12},4907\*{8}1234,false,0000,$",
                       Job.Run("TPAY", "REFUND", "60," & lsOrder & ",4907********1234," & lsSrrn & "," & lsTime))
        ' A further 50 would make 110 refunded against 100, so the service refuses with 0023.
        Assert.Equal("TPAYREFUND  0023退款(貨)金額超出原購物金額。", Job.Run("TPAY", "REFUND", "50," & lsOrder & ",4907********1234," & lsSrrn & "," & lsTime))
        ' After the refund, QUERY shows the refund's order and reference.
        Assert.Matches("^TPAYQUERY   0000100," & lsOrder & "," & lsSrrn & "," & lsOrder & ",\d{12},4907\*{8}1234,false,$", Job.Run("TPAY", "QUERY", "100," & lsWhen))
        Assert.Matches("^TPAYECHO    0000<\?xml .*><responseCode>0000</responseCode><traceNumber>\d{6}</traceNumber>", Job.Run("TPAY", "ECHO", ""))
        ' Nothing answers on port 1, so both status and message read X900.
        Assert.Equal("TPAYPAYMENT X900X900", Job.Run("TPAY", "PAYMENT", "100," & lsWhen & ",TW+QR/0001", Job.Folder("TPAY.WebUrl=http://127.0.0.1:1/")))
    End Sub

    <Fact>
    Public Sub FormModeReadsTheXmlInsideTheJsonAndAddsItsAmounts()
        ' Focas=N sends the request as a form. The reply then adds True and the amounts 100, 0,
        ' 100 and ok.
        Dim lsWhen As String = Now.AddDays(-1).ToString("yyyyMMddHHmmss")
        Assert.Matches("^TPAYPAYMENT 0000100,TP01" & lsWhen & ",4907\*{8}1234,\d{12},\d{14},0000,True,100,0,100,ok$",
                       Job.Run("TPAY", "PAYMENT", "100," & lsWhen & ",TW+QR/0001", Job.Folder("TPAY.Focas=N")))
    End Sub

    <Fact>
    Public Sub ThroughTheGatewayTheSettingsFollowTheFields()
        Dim lsDir As String = Job.Folder("TPAY.UseGateway=Y", "TPAY.GatewayIP=127.0.0.1", "TPAY.GatewayPort=18110")
        ' Through the gateway, the reply echoes the sent fields followed by the terminal, merchant
        ' and key settings.
        Assert.Equal("TPAYPAYMENT 0000100,20261215120000,TW+QR/0001,956,T0000001,956000000012345,0123456789ABCDEFFEDCBA9876543210,TP01,1122334455667788",
                     Job.Run("TPAY", "PAYMENT", "100,20261215120000,TW+QR/0001", lsDir))
    End Sub
End Class

''' <summary>FONT store API: device, daily sign-in, query, redeem, report.</summary>
Public Class FontTests
    <Fact>
    Public Sub RegisterQueryRedeemAndReport()
        Dim lsDir As String = Job.Folder(), lsToday As String = Now.ToString("yyyy-MM-dd")
        ' regdevid registers the device WS01 that the report lines end with.
        Assert.Equal("FONTregdevid0000device WS01 registered", Job.Run("FONT", "regdevid", "", lsDir))
        Assert.Equal("FONTquerypo 0000FQ100,2", Job.Run("FONT", "querypo", "FQ100", lsDir))
        ' A fresh folder: sign-in, query and redeem in one run.
        Assert.Equal("FONTredeemtk0000SL71", Job.Run("FONT", "redeemtk", "FQ100"))
        ' FQ200's one redeem uses its only quantity, so the next one gives 2002.
        Assert.Equal("FONTredeemtk0000SL81", Job.Run("FONT", "redeemtk", "FQ200", lsDir))
        Assert.Equal("FONTredeemtk2002no quantity left to redeem", Job.Run("FONT", "redeemtk", "FQ200", lsDir))
        ' The report for today from 0 counts the 2 redemptions. TKReport.txt gets one line per
        ' redemption, dated today.
        Assert.Equal("FONTreport  0000total 2 from 0", Job.Run("FONT", "report", lsToday & ",0", lsDir))
        ' A "+" in the product name stays.
        Assert.Equal({"P7,PO501,SkyPass,Adult,SL71,PN71," & lsToday & ",WS01", "P8,PO502,Boat+Tour,Child,SL81,PN81," & lsToday & ",WS01"},
                     File.ReadAllLines(lsDir & "\TKReport.txt"))
    End Sub
End Class

''' <summary>HIQT ticket query through the MPay platform, AES both ways.</summary>
Public Class HiqtTests
    <Fact>
    Public Sub SaleAndUseQueries()
        ' The third field picks the query: S for sale, U for use.
        Assert.Equal("HIQTQUERYTK 0000餐券,100,TK003,OR003,AB12345681", Job.Run("HIQT", "QUERYTK", "MT003,100,S"))
        Assert.Equal("HIQTQUERYTK 0000禮券,200,TK004,OR004,AB12345680", Job.Run("HIQT", "QUERYTK", "MT004,200,U"))
        ' A ticket not yet used gives 9901 under U; under S, a sold one gives E011.
        Assert.Equal("HIQTQUERYTK 9901票券未核銷", Job.Run("HIQT", "QUERYTK", "MT003,100,U"))
        Assert.Equal("HIQTQUERYTK E011已售出", Job.Run("HIQT", "QUERYTK", "MT004,200,S"))
    End Sub
End Class

''' <summary>MPAY ticket deduction, re-check and refund, and auto payment.</summary>
Public Class MpayTests
    <Fact>
    Public Sub PayRefundAndShipFirstThenRedeem()
        Dim lsDir As String = Job.Folder()
        ' Group 1 is the RC id and group 2 the 01-prefixed 14-digit number; REFUND sends both
        ' back.
        Dim lPay As Match = Regex.Match(Job.Run("MPAY", "PAYAMT", "MT001,100,M", lsDir), "^MPAYPAYAMT  0000MOHIST,100,(RC\d{4}),(01\d{12}),MT001,PC1,-100,40.0,5$")
        Assert.True(lPay.Success)
        ' The second payment of MT001 finds the ticket used up and gives E009.
        Assert.Equal("MPAYPAYAMT  E009ticket used up", Job.Run("MPAY", "PAYAMT", "MT001,100,M", lsDir))
        Assert.Matches("^MPAYREFUND  0000MOHIST,-100,RF\d{4}$", Job.Run("MPAY", "REFUND", "MOHIST,100," & lPay.Groups(1).Value & "," & lPay.Groups(2).Value & ",MT001", lsDir))
        ' MT002 answers with RECHECK and is not paid yet. REDEEM with empty text then completes it
        ' in the same folder.
        Assert.Equal("MPAYPAYAMT  0000RECHECK,0002,ship first then confirm,PC2,MT002", Job.Run("MPAY", "PAYAMT", "MT002,200,M", lsDir))
        Assert.Matches("^MPAYREDEEM  0000MOHIST,200,RC\d{4},01\d{12},MT002,PC2,,,$", Job.Run("MPAY", "REDEEM", "", lsDir))
        ' MVP mode refuses a use date outside the offer period with E011.
        Assert.Equal("MPAYPAYAMT  E011使用日期不在優惠期間(2020/02/07)內", Job.Run("MPAY", "PAYAMT", "MT005,100,MVP", lsDir))
    End Sub

    <Fact>
    Public Sub AutoPaymentIsConfirmedAndAFailedConfirmationKeepsItsText()
        Assert.Matches("^MPAYPAYAMT  0000Auto,200,RC\d{4},01\d{12},MW001,,,,$", Job.Run("MPAY", "PAYAMT", "MW001,200,A"))
        ' A failed auto payment keeps the service's text after E009.
        Assert.Equal("MPAYPAYAMT  E009balance not enough", Job.Run("MPAY", "PAYAMT", "MW002,100,A"))
    End Sub
End Class
