''' <summary>Web channels UPAY, SPPT, SPPH, SPPC, DOFU, JSTC and VSCY, each job through DRALETO.exe.</summary>
Public Class UpayTests
    <Fact>
    Public Sub PaysThenRefundsInPartsButNotMoreThanWasPaid()
        ' Each reply is the four-letter channel, then the type padded to eight characters, then a
        ' four-digit result code, then the payload. Here 300 is paid, and the later refunds are
        ' checked against that amount.
        Assert.Equal("UPAYORDERPAY000000000,交易成功,UO000001,PAID,3J0002,/ABC1234,N,",
                     Job.Run("UPAY", "ORDERPAY", "M26121501,300,0,UP0001122334455667,B01,POS9"))
        ' Refunding 100 of the 300 leaves 200 refundable, so the order turns PARTIAL_REFUNDED.
        Assert.Equal("UPAYORREFUND000000000,退款成功,UO000001,PARTIAL_REFUNDED,UR000002,SUCCESS", Job.Run("UPAY", "ORREFUND", "UO000001,100,0"))
        ' 250 is more than the remaining 200, so it is refused with 0002 and the order is left as
        ' it was.
        Assert.Equal("UPAYORREFUND0002退款金額超過可退金額", Job.Run("UPAY", "ORREFUND", "UO000001,250,0"))
        ' Refunding exactly the remaining 200 is accepted and marks the order REFUNDED.
        Assert.Equal("UPAYORREFUND000000000,退款成功,UO000001,REFUNDED,UR000003,SUCCESS", Job.Run("UPAY", "ORREFUND", "UO000001,200,0,B01"))
        ' Reusing the merchant order number is refused with 0003, even after a full refund.
        Assert.Equal("UPAYORDERPAY0003訂單編號""M26121501""重複", Job.Run("UPAY", "ORDERPAY", "M26121501,300,0,UP0001122334455667"))
    End Sub

    <Fact>
    Public Sub ThroughTheGatewaySendsSellerContractAndKeyAfterTheFields()
        ' The folder's settings switch on the gateway path for this run only. The other tests run
        ' without them.
        Dim lsDir As String = Job.Folder("UPAY.UseGateway=Y", "UPAY.GatewayIP=127.0.0.1", "UPAY.GatewayPortNo=18110")
        ' The expected reply carries the request fields back, followed by seller, contract and
        ' key. The key is compared as a fixed string.
        Assert.Equal("UPAYORDERPAY0000M26121502,100,0,UP0009988776655443,U00017,CT2026001,3f9a6c1e82d4b7055e1a9c3d7b2f4e6081a3c5e7f90b2d4f6a8c0e1b3d5f7092",
                     Job.Run("UPAY", "ORDERPAY", "M26121502,100,0,UP0009988776655443", lsDir))
    End Sub

    <Fact>
    Public Sub UnknownTypeIs9003AndAShortWalletIsRefused()
        ' The misspelt type is padded to eight characters and refused with 9003 without keeping
        ' the order. That is why the same order number is not a duplicate on the next line.
        Assert.Equal("UPAYORDERPA 9003不支援的交易", Job.Run("UPAY", "ORDERPA", "M26121503,100,0,UP0009988776655443"))
        ' With a known type, the same order reaches the balance check and fails with 0002.
        Assert.Equal("UPAYORDERPAY0002餘額不足", Job.Run("UPAY", "ORDERPAY", "M26121503,100,0,UP0009988776655443"))
    End Sub
End Class

Public Class SpptTests
    <Fact>
    Public Sub MemberTicketOrderAndReturn()
        ' Member 1001 starts with 120 points and two coupons, 10 and 11. Each coupon is a set of
        ' |-separated fields after its index.
        Assert.Equal("SPPTQUERYVIP00001,OK,1001|王小明|0912345678|120|金卡,1|10|滿千折百|消費滿1000折100|100|2026-12-31,2|11|飲品九折|飲品九折優惠|10|2027-03-31",
                     Job.Run("SPPT", "QUERYVIP", "0912345678"))
        Assert.Equal("SPPTQUERYPOT00001,點數可用,120", Job.Run("SPPT", "QUERYPOT", "1001,100"))
        Assert.Equal("SPPTQUERYTIK00001,優惠券可用,10,滿千折百,消費滿1000折100,100,2026-12-31,1", Job.Run("SPPT", "QUERYTIK", "1001,10"))
        ' Using 20 points and coupon 10 on a 300 sale earns 3 points, so 120 − 20 + 3 leaves 103.
        ' Items are @-separated fields joined by |.
        Assert.Equal("SPPTSENDITEM00001,訂單成立 獲得3點 剩餘103點",
                     Job.Run("SPPT", "SENDITEM", "1001,SO0001,20261215103000,300,300,20,10,外帶,AB12345678,A01@拿鐵@120@2@|B02@貝果@60@1@3"))
        ' Coupon 10 has left the member's list after the order, while the points show 103.
        Assert.Equal("SPPTQUERYVIP00001,OK,1001|王小明|0912345678|103|金卡,2|11|飲品九折|飲品九折優惠|10|2027-03-31",
                     Job.Run("SPPT", "QUERYVIP", "0912345678"))
        ' Returning the order undoes both sides, 103 + 20 − 3 = 120, and a second return finds no
        ' order.
        Assert.Equal("SPPTDELEITEM00001,退貨完成 剩餘120點", Job.Run("SPPT", "DELEITEM", "SO0001"))
        Assert.Equal("SPPTDELEITEM0099查無訂單", Job.Run("SPPT", "DELEITEM", "SO0001"))
        ' A 90 sale with no points or coupon earns 0. The note's & and the item's quote and & must
        ' pass through without breaking the fields.
        Assert.Equal("SPPTSENDITEM00001,訂單成立 獲得0點 剩餘120點",
                     Job.Run("SPPT", "SENDITEM", "1001,SO0002,20261215110000,90,90,0,,少冰&去糖,AB12345679,C01@12""披薩&可樂@90@1@"))
    End Sub

    <Fact>
    Public Sub QCardBindRemainsPointsAndUnbind()
        Assert.Equal("SPPTQCARDSET00001,Q卡Q778899綁定成功", Job.Run("SPPT", "QCARDSET", "0922333444,Q778899"))
        Assert.Equal("SPPTQREMAINA00001,Q卡餘額350", Job.Run("SPPT", "QREMAINA", "0922333444,Q778899,350"))
        ' Adding 15 gives 55, so the bound member started at 40. Later lines address that same
        ' member as 1002.
        Assert.Equal("SPPTQPOINTAD00001,加點15 剩餘55點", Job.Run("SPPT", "QPOINTAD", "0922333444,Q778899,15"))
        ' Deductions take 55 to 25, 24 and 23. The reason is echoed in parentheses even when it
        ' holds quotes, + or &.
        Assert.Equal("SPPTDELPOINT00001,扣點30(過期) 剩餘25點", Job.Run("SPPT", "DELPOINT", "1002,30,過期"))
        Assert.Equal("SPPTDELPOINT00001,扣點1(客訴""補償"") 剩餘24點", Job.Run("SPPT", "DELPOINT", "1002,1,客訴""補償"""))
        Assert.Equal("SPPTDELPOINT00001,扣點1(生日+週年&補登) 剩餘23點", Job.Run("SPPT", "DELPOINT", "1002,1,生日+週年&補登"))
        Assert.Equal("SPPTQCARDOFF00001,Q卡Q778899解除綁定", Job.Run("SPPT", "QCARDOFF", "1002,1"))
        ' Once unbound, the card no longer matches the phone, and point adding is refused with
        ' 0099.
        Assert.Equal("SPPTQPOINTAD0099Q卡不符", Job.Run("SPPT", "QPOINTAD", "0922333444,Q778899,15"))
    End Sub

    <Fact>
    Public Sub UnknownMemberIs0099AndUnknownTypeIs9003()
        ' An unknown phone gives 0099 and an unknown type gives 9003.
        Assert.Equal("SPPTQUERYVIP0099查無會員", Job.Run("SPPT", "QUERYVIP", "0900000000"))
        Assert.Equal("SPPTQUERYMEM9003不支援的交易", Job.Run("SPPT", "QUERYMEM", "0912345678"))
    End Sub
End Class

Public Class SpphTests
    <Fact>
    Public Sub CouponRedeemsOnceAndUnknownTypeIs9003()
        ' The first redemption succeeds and marks the code used, so the second one gets 0099.
        Assert.Equal("SPPHRDCOUPON0000true,501,7,3,兌換成功", Job.Run("SPPH", "RDCOUPON", "CP8A21"))
        Assert.Equal("SPPHRDCOUPON0099優惠券已使用", Job.Run("SPPH", "RDCOUPON", "CP8A21"))
        Assert.Equal("SPPHCOUPON  9003不支援的交易", Job.Run("SPPH", "COUPON", "CP8A22"))
        ' An empty code gets its own 0099 message.
        Assert.Equal("SPPHRDCOUPON0099請輸入優惠券代碼", Job.Run("SPPH", "RDCOUPON", ""))
        ' A blank WebUrl yields no reply and 9002, yet the log under the folder's Log directory
        ' still names the check-coupon service. Index 0 needs at least one log file to exist.
        Dim lsDir As String = Job.Folder("SPPH.WebUrl=")
        Assert.Equal("SPPHRDCOUPON9002伺服器沒有回傳資料", Job.Run("SPPH", "RDCOUPON", "CP8A22", lsDir))
        Assert.Contains("https://www.coupon-service.example/api/partner/check-coupon", File.ReadAllText(Directory.GetFiles(Path.Combine(lsDir, "Log"), "*.log")(0)))
    End Sub
End Class

Public Class SppcTests
    <Fact>
    Public Sub QueryRedeemAndBothRefunds()
        Assert.Equal("SPPCQUERYCOU00001,Success,OK", Job.Run("SPPC", "QUERYCOU", "SC-1001"))
        ' Redemption returns transaction TX00001, which TREFUCOU later needs together with the
        ' coupon code.
        Assert.Equal("SPPCREDEMCOU0000TX00001,Success,Redeemed", Job.Run("SPPC", "REDEMCOU", "SC-1001,500,50,0"))
        Assert.Equal("SPPCQUERYCOU00002,Success,OK", Job.Run("SPPC", "QUERYCOU", "SC-1001"))
        Assert.Equal("SPPCTREFUCOU00001,Success,Refunded", Job.Run("SPPC", "TREFUCOU", "SC-1001,TX00001"))
        ' After the refund, the coupon redeems again, this time with the fourth field set instead
        ' of the third. REFUNCOU then refunds by coupon code alone.
        Assert.Equal("SPPCREDEMCOU0000TX00002,Success,Redeemed", Job.Run("SPPC", "REDEMCOU", "SC-1001,500,0,10"))
        Assert.Equal("SPPCREFUNCOU00001,Success,Refunded", Job.Run("SPPC", "REFUNCOU", "SC-1001"))
    End Sub

    <Fact>
    Public Sub RedeemedCouponIs0099AndUnknownTypeIsXXXX()
        Assert.Equal("SPPCREDEMCOU0099Coupon not available", Job.Run("SPPC", "REDEMCOU", "SC-1002,500,50,0"))
        ' Unlike the other channels, SPPC answers an unknown type with XXXX and no message.
        Assert.Equal("SPPCCOUPON  XXXX", Job.Run("SPPC", "COUPON", "SC-1002"))
    End Sub

    <Fact>
    Public Sub UnreachableServiceIs9002()
        ' Pointing WebUrl at port 1 leaves no reply, which gives 9002.
        Assert.Equal("SPPCQUERYCOU9002伺服器沒有回傳資料", Job.Run("SPPC", "QUERYCOU", "SC-1001", Job.Folder("SPPC.WebUrl=http://127.0.0.1:1/")))
    End Sub
End Class

Public Class DofuTests
    <Fact>
    Public Sub KnownAccountGetsItsLinkUnknownIs0099()
        ' The date 2026/12/20 appears as 20261220 in the returned link, after the account and
        ' before K9.
        Assert.Equal("DOFUGETURL  0000http://127.0.0.1:18080/dofu/r/D20451/20261220/K9/1", Job.Run("DOFU", "GETURL", "D20451,2026/12/20,K9"))
        Assert.Equal("DOFUGETURL  0099查無此帳號", Job.Run("DOFU", "GETURL", "X999,2026/12/20,K9"))
    End Sub

    <Fact>
    Public Sub NoReplyOrOneThatIsNotJsonIs0099()
        ' DOFU reports a missing reply and a non-JSON one alike, as 0099 with the same message
        ' rather than 9002.
        Assert.Equal("DOFUGETURL  0099伺服器未回傳有效資料", Job.Run("DOFU", "GETURL", "D20451,2026/12/20,K9", Job.Folder("DOFU.WebUrl=http://127.0.0.1:1/")))
        Assert.Equal("DOFUGETURL  0099伺服器未回傳有效資料", Job.Run("DOFU", "GETURL", "D20451,2026/12/20,K9", Job.Folder("DOFU.WebUrl=http://127.0.0.1:18080/nowhere")))
    End Sub
End Class

Public Class JstcTests
    ' The stand-in refuses an API_TIME more than ten minutes from now, so this also holds the
    ' +08:00 time right.
    <Fact>
    Public Sub UploadsASaleWithSeveralPayments()
        ' 300 + 150 + 50 equals the 500 sale, so all three payments are accepted.
        Assert.Equal("JSTCUPLOAD  0000上傳成功 付款3筆 合計500", Job.Run("JSTC", "UPLOAD", "2026/12/14,R001,500,CASH@300|CARD@150|GIFT@50"))
    End Sub

    <Fact>
    Public Sub PaymentsShortOfTheSaleAre0099AndAPaymentWithoutAmountIs9999()
        ' 300 + 100 = 400 falls short of 500 and is refused with 0099, naming both totals.
        Assert.Equal("JSTCUPLOAD  0099付款金額400與業績500不符", Job.Run("JSTC", "UPLOAD", "2026/12/13,R001,500,CASH@300|CARD@100"))
        ' CARD has no @amount, and this case ends with 9999 and an empty message.
        Assert.Equal("JSTCUPLOAD  9999", Job.Run("JSTC", "UPLOAD", "2026/12/12,R001,500,CASH@300|CARD"))
    End Sub
End Class

Public Class VscyTests
    <Fact>
    Public Sub EachItemGivesItsBestCandidate()
        ' Empty input still yields one candidate per item, comma-separated.
        Assert.Equal("VSCYRECOGNIZ0000A01,B07,C03", Job.Run("VSCY", "RECOGNIZ", ""))
    End Sub
End Class
