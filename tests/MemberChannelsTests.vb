''' <summary>
''' Web channels HIQ2, S123, AP91, UGUO, TCCM and MILK, each run from IN.txt to Out.txt against its
''' stand-in; records come from stubs/seed.txt and change as the jobs book against them.
''' </summary>
Public Class Hiq2Tests
    <Fact>
    Public Sub MemberCouponsAreListedPagedAndRedeemed()
        Dim lsDir As String = Job.Folder()
        Assert.Equal("HIQ2VIPQUERY0000C01,查詢成功,0912000001,HC0001,HM0001,1990/01/01,王小明,銀卡,金卡,5000,會員點數,300,1200,VIP|生日月",
                     Job.Run("HIQ2", "VIPQUERY", "M,0912000001", lsDir))
        ' The third field is the page. Page 0 holds two coupons after the 2, and page 2 holds the
        ' remaining one with - in that place.
        Assert.Equal("HIQ2COUPONQY0000C01,成功,2,飲料九折|product_discount_ratio|1|2099/12/31|100|50|HQ-CP01|指定飲料@0.9@P100," &
                     "蛋糕折50|product_discount_amount|2|2099/12/31|200||HQ-CP02|蛋糕類@50@CAT-CAKE", Job.Run("HIQ2", "COUPONQY", "C,HC0001,0", lsDir))
        ' A title with quotes comes back as the service sent it.
        Assert.Equal("HIQ2COUPONQY0000C01,成功,-,""壽星""生日禮|gift|1|2099/12/31|||HQ-CP03|@@", Job.Run("HIQ2", "COUPONQY", "C,HC0001,2", lsDir))
        ' One coupon has the list's layout, its number included.
        Assert.Equal("HIQ2COUPSGQY0000C01,成功,-,蛋糕折50|product_discount_amount|2|2099/12/31|200||HQ-CP02|蛋糕類@50@CAT-CAKE",
                     Job.Run("HIQ2", "COUPSGQY", "C,HC0001,HQ-CP02,2", lsDir))
        ' Redeeming HQ-CP02 uses it up, so the next lookup fails. The status becomes 0 followed by
        ' the service's code E21, and the text repeats the code before the message.
        Assert.Equal("HIQ2COUPREDM0000C01,成功,TX-01,MMTX-01", Job.Run("HIQ2", "COUPREDM", "C,HC0001,HQ-CP02,1,TX-01,sale,ORD-01", lsDir))
        Assert.Equal("HIQ2COUPSGQY0E21E21,優惠券可用次數不足", Job.Run("HIQ2", "COUPSGQY", "C,HC0001,HQ-CP02,2", lsDir))
    End Sub

    <Fact>
    Public Sub SalesAndPointsChangeTheMembersPoints()
        Dim lsDir As String = Job.Folder()
        ' Line items are @ separated and each item's fields | separated.
        Assert.Equal("HIQ2UPLOADTX0000C01,成功,TX-21,MMTX-21", Job.Run("HIQ2", "UPLOADTX", "M,0912000002,TX-21,sale,AB00000021,1234,350,350,350,銷售,備註," &
                     "咖啡|P100|DRINK|100|90|2@蛋糕|C200|CAKE|200|170|1,ST001,SRC-POS-01", lsDir))
        ' UPLOADCA names the sale TX-21 it belongs to. Each reply gives back the POS transaction
        ' id and the service's MMTX id.
        Assert.Equal("HIQ2UPLOADCA0000C01,成功,TX-22,MMTX-22", Job.Run("HIQ2", "UPLOADCA", "M,0912000002,TX-22,card,TX-21,350", lsDir))
        Assert.Equal("HIQ2POINTADD0000C01,成功,PTX-23,MMTX-23", Job.Run("HIQ2", "POINTADD", "M,0912000002,PTX-23,PT01,20,2099/12/31,TX-23,加點", lsDir))
        Assert.Equal("HIQ2POINTRED0000C01,成功,PTX-24,MMTX-24", Job.Run("HIQ2", "POINTRED", "M,0912000002,PTX-24,PT01,TX-24,redeem,point,70,折抵", lsDir))
        ' 50 seeded, 3 for the 350 sale, 20 added, 70 redeemed.
        ' At the top level the service sends "next_level": null.
        Assert.Equal("HIQ2VIPQUERY0000C01,查詢成功,0912000002,HC0002,HM0002,1985/05/05,陳大華,金卡,-,-,會員點數,3,-,-",
                     Job.Run("HIQ2", "VIPQUERY", "C,HC0002", lsDir))
    End Sub

    <Fact>
    Public Sub SentCouponsAreVoidedAndBatchRedeemed()
        Dim lsDir As String = Job.Folder()
        ' COUPSEND issues two coupons, TX-31-1 and TX-31-2, and TX-31-2 is voided next. In the
        ' batch reply the redeemed coupons come first as code@id@transaction joined with |. The
        ' voided one follows in the next field with an empty id.
        Assert.Equal("HIQ2COUPSEND0000C01,成功,TX-31,501,MMTX-31,TX-31-1|TX-31-2,HC0003,0912000003,HM0003",
                     Job.Run("HIQ2", "COUPSEND", "C,HC0003,TX-31,501,250", lsDir))
        Assert.Equal("HIQ2COUPVOID0000C01,成功,TX-32,MMTX-32,TX-31-2", Job.Run("HIQ2", "COUPVOID", "C,HC0003,TX-32,TX-31-2", lsDir))
        Assert.Equal("HIQ2COUPMULT0000C01,成功,HQ-CP05@MMTX-33-1@TX-33|TX-31-1@MMTX-33-2@TX-33,TX-31-2@@TX-33,0912000003,HM0003,HC0003,0912000003,-",
                     Job.Run("HIQ2", "COUPMULT", "TX-33,batch,ORD-33,cardno,HC0003,HQ-CP05|TX-31-1|TX-31-2", lsDir))
    End Sub

    <Fact>
    Public Sub UnknownTypeIsRefusedWithoutSending()
        ' An unknown type gives status 0001 and a fixed message.
        Assert.Equal("HIQ2NOSUCH  0001不支援此交易", Job.Run("HIQ2", "NOSUCH", "M,0912000001"))
    End Sub
End Class

Public Class S123Tests
    <Fact>
    Public Sub SaleEarnsAndRedeemsPointsAndItsRefundRestoresThem()
        Dim lsDir As String = Job.Folder()
        Assert.Equal("S123VIPQUERY0000SM001,SC0001,0933000001,林美玲,500", Job.Run("S123", "VIPQUERY", "SC0001,card", lsDir))
        ' The stand-in refuses a sale whose "system" is not [S123] System.
        Assert.Equal("S123SENDDATA0000執行成功", Job.Run("S123", "SENDDATA", "SC0001,1250,100,ORD0001,T01,100", lsDir))
        Assert.Equal("S123VIPQUERY0000SM001,SC0001,0933000001,林美玲,412", Job.Run("S123", "VIPQUERY", "0933000001,mobile", lsDir))
        ' The refund text carries today's date as yyyyMMdd.
        Dim lsRefund As String = "SC0001,1250,ORD0001," & Format(Now, "yyyyMMdd") & ",T01,DEV1,D"
        Assert.Equal("S123VOIDTXN 0000", Job.Run("S123", "VOIDTXN", lsRefund, lsDir))
        Assert.Equal("S123VIPQUERY0000SM001,SC0001,0933000001,林美玲,500", Job.Run("S123", "VIPQUERY", "SM001,member", lsDir))
        ' A mobile in the +886 form keeps its "+".
        Assert.Equal("S123VIPQUERY0000SM002,SC0002,+886933000002,陳志豪,0", Job.Run("S123", "VIPQUERY", "SC0002,card", lsDir))
        ' A second refund is refused with status 0409, and the text repeats the code before the
        ' message.
        Assert.Equal("S123VOIDTXN 04090409:系統錯誤", Job.Run("S123", "VOIDTXN", lsRefund, lsDir))
    End Sub

    <Fact>
    Public Sub UnknownTypeIsRefusedWithoutSending()
        ' An unknown type gives 9999 and a message that names the type.
        Assert.Equal("S123REDEEM  9999不支援的交易:REDEEM", Job.Run("S123", "REDEEM", "SC0001"))
    End Sub
End Class

Public Class Ap91Tests
    <Fact>
    Public Sub PointsOrderAndReturnShowInTheMember()
        Dim lsDir As String = Job.Folder()
        ' A tier name with quotes comes back as the service sent it.
        Assert.Equal("AP91VIPQUERY0000AM001,劉小姐,80,3500,12000,2,""金卡""會員,0966000001", Job.Run("AP91", "VIPQUERY", ",0966000001", lsDir))
        ' Receipt ids join a prefix, ST091 and the order: PT- for the points, RT- with a trailing
        ' R for their void.
        Assert.Equal("AP91CHECK   0000PT-ST091-ORD-100", Job.Run("AP91", "CHECK", ",AM001,ORD-100,25", lsDir))
        ' The same order again: the service answers "Data already created".
        Assert.Equal("AP91CHECK   0087累點作業錯誤", Job.Run("AP91", "CHECK", ",AM001,ORD-100,25", lsDir))
        Assert.Equal("AP91VOIDTXN 0000RT-ST091-ORD-100R", Job.Run("AP91", "VOIDTXN", ",AM001,ORD-100,10,PT-ST091-ORD-100", lsDir))
        ' Two items, | separated, each with @ separated fields ending in an empty one.
        Assert.Equal("AP91UPLOADTX0000ST091-ORD-200", Job.Run("AP91", "UPLOADTX", ",AM001,ORD-200,350,2," &
                     "1@一般@咖啡@SKU1@x@180@200@100@2@20@0@0@0@|2@一般@蛋糕@SKU2@x@170@170@170@1@0@0@0@0@", lsDir))
        Assert.Equal("AP91VIPQUERY0000AM001,劉小姐,95,3850,12350,2,""金卡""會員,0966000001", Job.Run("AP91", "VIPQUERY", "EMP9,AM001", lsDir))
    End Sub

    <Fact>
    Public Sub CouponsAreListedRedeemedAndReturned()
        Dim lsDir As String = Job.Folder()
        ' Redeeming AC-1001 drops it from the list, and voiding it brings it back; replies put RD-
        ' or RC- before the coupon.
        Assert.Equal("AP91QUERYTK 0000AC-1001,AC-1002", Job.Run("AP91", "QUERYTK", ",AM001", lsDir))
        Assert.Equal("AP91REDEEMTK0000RD-AC-1001", Job.Run("AP91", "REDEEMTK", ",AM001,AC-1001", lsDir))
        Assert.Equal("AP91QUERYTK 0000AC-1002", Job.Run("AP91", "QUERYTK", ",AM001", lsDir))
        Assert.Equal("AP91VOIDTK  0000RC-AC-1001", Job.Run("AP91", "VOIDTK", ",AM001,AC-1001", lsDir))
        Assert.Equal("AP91QUERYTK 0000AC-1001,AC-1002", Job.Run("AP91", "QUERYTK", ",AM001", lsDir))
    End Sub
End Class

Public Class UguoTests
    <Fact>
    Public Sub StampsAndCouponsAreEarnedRedeemedAndReversed()
        Dim lsDir As String = Job.Folder()
        ' Coupons are # separated with @ fields; the stamp card follows after a comma.
        Assert.Equal("UGUOVIPQUERY0000UM001,張雅婷,0955000001,UC01@滿百折30@2#UC02@免費飲品@1,US01@集點卡@5", Job.Run("UGUO", "VIPQUERY", "1,0955000001", lsDir))
        Assert.Equal("UGUOGETPOINT0000RWORD-1", Job.Run("UGUO", "GETPOINT", "3,UM001,ORD-1,350", lsDir))
        ' Each redeem starts in a fresh folder: token, QR lookup and redeem in one run.
        Assert.Equal("UGUOREDEEMTK0000RCORD-2,UC01,1,30", Job.Run("UGUO", "REDEEMTK", "1,0955000001,ORD-2,1,UQR-C01"))
        Assert.Equal("UGUOREDEEMPT0000RPORD-3,US01,4,40", Job.Run("UGUO", "REDEEMPT", "3,UM001,ORD-3,4,UQR-S01"))
        Assert.Equal("UGUOVIPQUERY0000UM001,張雅婷,0955000001,UC01@滿百折30@1#UC02@免費飲品@1,US01@集點卡@4", Job.Run("UGUO", "VIPQUERY", "2,UQR-M001", lsDir))
        ' Each reverse names the order and the receipt the earlier reply gave, RC for the coupon
        ' and RP for the stamps.
        Assert.Equal("UGUOREFOUDTK0000", Job.Run("UGUO", "REFOUDTK", "ORD-2,RCORD-2", lsDir))
        Assert.Equal("UGUOREFOUDTX0000", Job.Run("UGUO", "REFOUDTX", "ORD-3,RPORD-3", lsDir))
        Assert.Equal("UGUOVIPQUERY0000UM001,張雅婷,0955000001,UC01@滿百折30@2#UC02@免費飲品@1,US01@集點卡@8", Job.Run("UGUO", "VIPQUERY", "1,0955000001", lsDir))
    End Sub

    <Fact>
    Public Sub UnknownCouponQRGivesTheServicesRefusal()
        ' The service's own refusal code and message pass through as status and text.
        Assert.Equal("UGUOREDEEMTK0301查無可用票券", Job.Run("UGUO", "REDEEMTK", "1,0955000001,ORD-9,1,UQR-NONE"))
    End Sub

    <Fact>
    Public Sub FailedTokenRequestIsReported()
        ' The token request to this URL fails, reported as 9999 with a fixed message.
        Assert.Equal("UGUOVIPQUERY9999無法連線到服務", Job.Run("UGUO", "VIPQUERY", "1,0955000001", Job.Folder("UGUO.WebUrl=http://127.0.0.1:18080/nowhere/api")))
    End Sub
End Class

Public Class TccmTests
    <Fact>
    Public Sub SaleSpendsAndEarnsBonusAndItsReturnRestoresIt()
        Dim lsDir As String = Job.Folder()
        Assert.Equal("TCCMVIPQUERY0000蔡宜君,0988000001,TC0001,150,RULE-01", Job.Run("TCCM", "VIPQUERY", "0988000001", lsDir))
        Assert.Equal("TCCMSENDTXN 0000交易成功:商品3件/折抵50點/累積5點/餘額105點",
                     Job.Run("TCCM", "SENDTXN", "A01-001,500,P01,TC0001,AB12345678,2024/05/01 10:00:00,10,RULE-01@50,I1@Tea@2|I2@Cake@1", lsDir))
        Assert.Equal("TCCMVIPQUERY0000蔡宜君,0988000001,TC0001,105,RULE-01", Job.Run("TCCM", "VIPQUERY", "TC0001", lsDir))
        ' The return repeats the sale's first field, POS, card, the AB field and time, with no
        ' amount or items.
        Dim lsReturn As String = "A01-001,P01,TC0001,AB12345678,2024/05/01 10:00:00"
        Assert.Equal("TCCMRETURNTX0000退貨成功:扣回5點/退還50點/餘額150點", Job.Run("TCCM", "RETURNTX", lsReturn, lsDir))
        Assert.Equal("TCCMRETURNTX0302交易已退貨", Job.Run("TCCM", "RETURNTX", lsReturn, lsDir))
    End Sub

    <Fact>
    Public Sub TypeIsMatchedExactly()
        ' Type matching is case-sensitive, so lower-case vipquery gives 0001.
        Assert.Equal("TCCMvipquery0001不支援此交易", Job.Run("TCCM", "vipquery", "0988000001"))
    End Sub

    <Fact>
    Public Sub MemberWithQuotesInTheNameOrWithoutCardIsFound()
        Assert.Equal("TCCMVIPQUERY0000Amy ""小美"" Lin,0988000002,TC0002,80,RULE-01", Job.Run("TCCM", "VIPQUERY", "0988000002"))
        ' A member with no card shows an empty card field and a bonus of 0.
        Assert.Equal("TCCMVIPQUERY0000周建國,0988000003,,0,RULE-01", Job.Run("TCCM", "VIPQUERY", "0988000003"))
    End Sub

    <Fact>
    Public Sub ReplyThatIsNotJsonIs0092()
        ' This channel's ini section is TC_CRM, not TCCM. A URL whose reply is not JSON gives 0092
        ' on each of the three types.
        Dim lsDir As String = Job.Folder("TC_CRM.WebUrl=http://127.0.0.1:18080/nowhere/api")
        Assert.Equal("TCCMVIPQUERY0092無法解析回應的資料", Job.Run("TCCM", "VIPQUERY", "0988000001", lsDir))
        Assert.Equal("TCCMSENDTXN 0092無法解析回應的資料", Job.Run("TCCM", "SENDTXN", "A01-002,500,P01,TC0001,AB12345679,2024/05/01 10:00:00,10,,I1@Tea@2", lsDir))
        Assert.Equal("TCCMRETURNTX0092無法解析回應的資料", Job.Run("TCCM", "RETURNTX", "A01-002,P01,TC0001,AB12345679,2024/05/01 10:00:00", lsDir))
    End Sub
End Class

Public Class MilkTests
    <Fact>
    Public Sub CouponRedeemedForAnOrderShowsInTheOrderAndPointsInTheMember()
        ' Points go from 120 to 123 once the order is sent: it earns 3 and carries the coupon
        ' redeem.
        Dim lsDir As String = Job.Folder()
        Dim lsMember As String = "mk-uuid-0001,黃志明,MK0001,Y,ming@example.com,886,0977000001,male,1988-08-08,106,台灣,台北市大安區,復興南路1號,,,,,"
        Assert.Equal("MILKSEARCHDD0000200,OK," & lsMember & "120,120," & Now.Year & "-12-31", Job.Run("MILK", "SEARCHDD", "cell_phone,0977000001,886", lsDir))
        ' The redeem reports the coupon with today's date. A second use of MKC-001 for the same
        ' order is refused with 0422.
        Assert.Equal("MILKCOUPUSED0000200,OK,MKC-001,咖啡九折,discount," & Format(Now, "yyyy-MM-dd") & ",0.9,0,9折",
                     Job.Run("MILK", "COUPUSED", "0977000001,MKC-001,MS01,MORD-1", lsDir))
        Assert.Equal("MILKCOUPUSED0422優惠券已使用", Job.Run("MILK", "COUPUSED", "0977000001,MKC-001,MS01,MORD-1", lsDir))
        ' Order items are : separated, with @ separated fields.
        Assert.Equal("MILKORDERSED0000200,OK,MO-MORD-1,MORD-1,350,123,3,base-earn,消費累點,earn,3,MKC-001,咖啡九折,redeem,1",
                     Job.Run("MILK", "ORDERSED", "0977000001,MORD-1,MS01,315,350,A1@Tea@35@2@D@T:B2@Cake@140@2@F@C", lsDir))
        ' The member is found again by membership number, with an empty country field.
        Assert.Equal("MILKSEARCHDD0000200,OK," & lsMember & "123,123," & Now.Year & "-12-31", Job.Run("MILK", "SEARCHDD", "membership_number,MK0001,", lsDir))
    End Sub

    <Fact>
    Public Sub ThroughTheGatewayTheRequestGoesOutAsReceived()
        Dim lsDir As String = Job.Folder("MILK.UseGateway=Y", "MILK.GatewayIP=127.0.0.1", "MILK.GatewayPortNo=18110")
        ' Through the gateway the reply's text is the request text unchanged.
        Assert.Equal("MILKSEARCHDD0000cell_phone,0977000001,886", Job.Run("MILK", "SEARCHDD", "cell_phone,0977000001,886", lsDir))
    End Sub

    <Fact>
    Public Sub UnknownTypeIsRefusedAfterTheToken()
        ' An unknown type gives 9999 and a message naming the type.
        Assert.Equal("MILKVIPQUERY9999不支援的交易:VIPQUERY", Job.Run("MILK", "VIPQUERY", "0977000001"))
    End Sub

    <Fact>
    Public Sub RefusedOrUnreadableTokenReplyIs9000()
        ' A wrong client secret and an unreachable token URL both give 9000.
        Assert.Equal("MILKSEARCHDD9000取得Token發生錯誤", Job.Run("MILK", "SEARCHDD", "cell_phone,0977000001,886", Job.Folder("MILK.Client_Secret=milk-secret-02")))
        Assert.Equal("MILKSEARCHDD9000取得Token發生錯誤", Job.Run("MILK", "SEARCHDD", "cell_phone,0977000001,886", Job.Folder("MILK.TokenUrl=http://127.0.0.1:18080/nowhere")))
    End Sub
End Class
