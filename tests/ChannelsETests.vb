Imports System.Text.RegularExpressions

''' <summary>LNTK: voucher redeem and its reverse, signed with the [LNTK] SecretKey.</summary>
Public Class LNTKTests
    <Fact>
    Public Sub RedeemRefusesASecondRedeemUntilReversed()
        Dim lsDir = Job.Folder()
        Assert.Equal("LNTKTKREDEEM0000P-COFFEE", Job.Run("LNTK", "TKREDEEM", "20240115,TX1001,V10001,100,", lsDir))
        Assert.Equal("LNTKTKREDEEM0099voucher V10001 already redeemed", Job.Run("LNTK", "TKREDEEM", "20240115,TX1002,V10001,100,", lsDir))
        Assert.Equal("LNTKTKREDEEM0099no redeem TX1002 for voucher V10001", Job.Run("LNTK", "TKREDEEM", "20240115,TX1003,V10001,100,TX1002", lsDir))
        Assert.Equal("LNTKTKREDEEM0000P-COFFEE", Job.Run("LNTK", "TKREDEEM", "20240115,TX1004,V10001,100,TX1001", lsDir))
        ' A cash voucher's reply has no info: redeemed, with no product code.
        Assert.Equal("LNTKTKREDEEM0000", Job.Run("LNTK", "TKREDEEM", "20240115,TX1005,V10003,200,", lsDir))
    End Sub

    ' The POS may leave off the empty fifth field; the code then still redeems (no reverse).
    <Fact>
    Public Sub TextWithoutTheFifthFieldRedeems()
        Assert.Equal("LNTKTKREDEEM0000P-CAKE", Job.Run("LNTK", "TKREDEEM", "20240115,TX2001,V10002,150"))
        ' The reply that names TX2001 carries the same product code as the plain redeem before it.
        Assert.Equal("LNTKTKREDEEM0000P-CAKE", Job.Run("LNTK", "TKREDEEM", "20240115,TX2002,V10002,150,TX2001"))
    End Sub
End Class

''' <summary>ORG1: member profile, points, orders, the QR code, and the gateway route.</summary>
Public Class ORG1Tests
    ''' <summary>
    ''' Profile fields shared by the expected QUERYVIP lines; the points, two flags and level are
    ''' appended per step.
    ''' </summary>
    Private Const Profile As String = "M1001,Amy Lin,2,1990-05-01,Taipei,0912000111,amy@example.tw,C7001,2030-12,"

    <Fact>
    Public Sub RedeemedPointsShowInTheProfileUntilRefunded()
        ' Points go 500, then 380 after the 120 redeem, then back to 500 on refund; a second
        ' refund of ORD-1 gets the service's 409. Each reply is 0000 followed by the service's own
        ' status, such as 200 or 404.
        Dim lsDir = Job.Folder()
        ' The member is found by field 3 here, by card number and issuer in fields 1 and 2 below,
        ' and by id in field 0.
        Assert.Equal("ORG1QUERYVIP0000200," & Profile & "500,False,True,Gold", Job.Run("ORG1", "QUERYVIP", ",,,0912000111", lsDir))
        Assert.Equal("ORG1REDPOINT0000200,R-ORD-1,380", Job.Run("ORG1", "REDPOINT", ",-120,lunch,0912000111,,,ORD-1,POS,P01,EX-1", lsDir))
        Assert.Equal("ORG1QUERYVIP0000200," & Profile & "380,False,True,Gold", Job.Run("ORG1", "QUERYVIP", ",C7001,VISA,", lsDir))
        Assert.Equal("ORG1REFPOINT0000200,M1001,NO-1,ORD-1,500,refunded 120 points", Job.Run("ORG1", "REFPOINT", "ORD-1,NO-1,POS,P01,return", lsDir))
        Assert.Equal("ORG1REFPOINT0000409,order ORD-1 already refunded", Job.Run("ORG1", "REFPOINT", "ORD-1,NO-1,POS,P01,return", lsDir))
        Assert.Equal("ORG1QUERYVIP0000404,member not found", Job.Run("ORG1", "QUERYVIP", "M9999,,,", lsDir))
        ' A "+" in a reply value stays as it came (the profile's email, the refund's order number).
        Assert.Equal("ORG1QUERYVIP0000200,M1002,Bo Chen,1,1985-02-03,Kaohsiung,0912000222,bo+news@example.tw,C7002,2031-06,300,True,False,Silver",
                     Job.Run("ORG1", "QUERYVIP", "M1002,,,", lsDir))
        Assert.Equal("ORG1REDPOINT0000200,R-ORD-4,280", Job.Run("ORG1", "REDPOINT", "M1002,20,gift,,,,ORD-4,POS,P01,EX-4", lsDir))
        Assert.Equal("ORG1REFPOINT0000200,M1002,NO+4,ORD-4,300,refunded 20 points", Job.Run("ORG1", "REFPOINT", "ORD-4,NO+4,POS,P01,", lsDir))
    End Sub

    ' The server wants a deduction as a negative number; the code negates a positive one.
    <Fact>
    Public Sub PositiveRedeemPointsAreDeducted()
        Dim lsDir = Job.Folder()
        ' 30 given as a positive number leaves 470, that is 500 - 30, just as -120 above left 380.
        Assert.Equal("ORG1REDPOINT0000200,R-ORD-2,470", Job.Run("ORG1", "REDPOINT", "M1001,30,coffee,,,,ORD-2,POS,P01,EX-2", lsDir))
        Assert.Equal("ORG1REFPOINT0000200,M1001,NO-2,ORD-2,500,refunded 30 points", Job.Run("ORG1", "REFPOINT", "ORD-2,NO-2,POS,P01,", lsDir))
    End Sub

    <Fact>
    Public Sub OrderWithTwoItemsIsCreatedThenCancelled()
        Dim lsDir = Job.Folder()
        ' Items are split on | and each item's fields on @; the @ separated totals field comes
        ' just before the item list.
        Dim lsItems As String = "SKU1@2@Tea@100@100@0@0@5@false@11@line_item|SKU2@1@Cake@200@180@20@0@9@true@12@line_item"
        Assert.Equal("ORG1ORDERCRE0000200,WP-ORD-3,2 items total 280 paid",
                     Job.Run("ORG1", "ORDERCRE", ",0912000111,,,amy@example.tw,cash,paid,2024-01-15 10:00:00,pickup,ORD-3,300@280@20@0@14," & lsItems, lsDir))
        ' The cancel moves the order from paid to cancelled; an order id the service does not know
        ' gets its 404.
        Assert.Equal("ORG1ORDEROFF0000200,WP-ORD-3,paid to cancelled", Job.Run("ORG1", "ORDEROFF", "WP-ORD-3,cancelled,2024-01-15 11:00:00", lsDir))
        Assert.Equal("ORG1ORDEROFF0000404,order WP-ORD-9 not found", Job.Run("ORG1", "ORDEROFF", "WP-ORD-9,cancelled,2024-01-15 11:00:00", lsDir))
    End Sub

    ' With UseGateway=Y every type but QRCODESC goes to the gateway; QRCODESC is decoded here.
    <Fact>
    Public Sub GatewayCarriesAllButTheQRCode()
        Dim lsDir = Job.Folder("ORG1.UseGateway=Y", "ORG1.GatewayIP=127.0.0.1", "ORG1.GatewayPortNo=18110")
        ' The reply is 0000 followed by the text exactly as sent.
        Assert.Equal("ORG1QUERYVIP0000M1001,,,", Job.Run("ORG1", "QUERYVIP", "M1001,,,", lsDir))
        Dim lsJson As String = "{""id"":""M1001"",""name"":""Amy Lin"",""gender"":2,""birthday"":""1990-05-01"",""address"":""Taipei"",""mobile"":""0912000111""," &
            """email"":""amy@example.tw"",""points"":500,""level"":""Gold"",""cards"":[{""provider"":""VISA"",""merchant"":""Bank A"",""number"":""C7001"",""cardEndDate"":""2030-12""}," &
            "{""provider"":""JCB"",""merchant"":""Bank B"",""number"":""C7002"",""cardEndDate"":""2031-06""}]}"
        ' The QR payload is the JSON, percent-escaped, then its UTF-8 bytes in Base64; the program
        ' has to undo both layers itself, since QRCODESC stays off the gateway.
        Dim lsQR As String = Convert.ToBase64String(Encoding.UTF8.GetBytes(Uri.EscapeDataString(lsJson)))
        ' Cards are joined with | and each card's fields with @; points and level come after the
        ' email.
        Assert.Equal("ORG1QRCODESC0000M1001,Amy Lin,2,1990-05-01,Taipei,0912000111,amy@example.tw,500,Gold,VISA@Bank A@C7001@2030-12|JCB@Bank B@C7002@2031-06",
                     Job.Run("ORG1", "QRCODESC", lsQR, lsDir))
    End Sub
End Class

''' <summary>12CM: member points (WebUrl), vouchers (TKWebUrl) and shopping credit (ESWebUrl).</summary>
Public Class CM12Tests
    <Fact>
    Public Sub PointsAddedDeductedAndVoided()
        Dim lsDir = Job.Folder()
        Assert.Equal("12CMQUERYVIP0000Ben Wu,Gold,120,3000,1", Job.Run("12CM", "QUERYVIP", "0911222333", lsDir))
        ' With no Token setting the token comes from the tail fields; only field 0 is the phone.
        Assert.Equal("12CMQUERYVIP0000Ben Wu,Gold,120,3000,1", Job.Run("12CM", "QUERYVIP", "0911222333,MpsToken0425,_Filler_", Job.Folder("12CM.Token=")))
        Assert.Equal("12CMQUERYVIP0000Ann Wu,VIP+,10,0,1", Job.Run("12CM", "QUERYVIP", "0911555666", lsDir))
        ' Nothing answers on port 1, so no reply arrives and the program reports 9002 itself.
        Assert.Equal("12CMQUERYVIP9002伺服器沒有回傳資料", Job.Run("12CM", "QUERYVIP", "0911222333", Job.Folder("12CM.WebUrl=http://127.0.0.1:1/")))
        Dim lsAdd As String = Job.Run("12CM", "ADDPOINT", "0911222333,170,lunch,Tea@35@2|Cake@50@2", lsDir)
        ' The text is the points earned and the transaction id; field 1 of it becomes VOIDTXN's
        ' input below.
        Assert.Matches("^12CMADDPOINT000017,A\d+$", lsAdd)
        Assert.Equal("12CMDEDUCTPT0000deducted 37 points successfully, 100 left", Job.Run("12CM", "DEDUCTPT", "0911222333,37", lsDir))
        Assert.Equal("12CMDEDUCTPT0099not enough points: 100", Job.Run("12CM", "DEDUCTPT", "0911222333,500", lsDir))
        Dim lsId As String = lsAdd.Split(","c)(1)
        ' VOIDTXN has seven characters, so padding to eight leaves a space before 0000; voiding
        ' the same id again gets 0099.
        Assert.Equal("12CMVOIDTXN 0000amount " & lsId & " voided, 17 points taken back", Job.Run("12CM", "VOIDTXN", lsId, lsDir))
        Assert.Equal("12CMVOIDTXN 0099amount " & lsId & " not found", Job.Run("12CM", "VOIDTXN", lsId, lsDir))
        ' VOIDTXN sends no store id, so an empty StoreID setting leaves its bearer alone.
        Dim lsId2 As String = Job.Run("12CM", "ADDPOINT", "0911222333,100,tea,Tea@50@2", lsDir).Split(","c)(1)
        Assert.Equal("12CMVOIDTXN 0000amount " & lsId2 & " voided, 10 points taken back", Job.Run("12CM", "VOIDTXN", lsId2, Job.Folder("12CM.StoreID=")))
        Assert.Equal("12CMQUERYVIP0000Ben Wu,Gold,83,3000,1", Job.Run("12CM", "QUERYVIP", "0911222333", lsDir))
        Assert.Equal("12CMQUERYVIP0099member 0900000000 not found", Job.Run("12CM", "QUERYVIP", "0900000000", lsDir))
    End Sub

    ' REFUNDTK sends "phone_number" (the key had a trailing space, src/RD_12CM.vb:381).
    <Fact>
    Public Sub VoucherBatchRedeemedThenPartlyReversed()
        Dim lsDir = Job.Folder()
        ' Batch BT-77 resolves to BU-0077. Redeeming BU-0077 lists two vouchers, each as four @
        ' separated parts; the third part is the type and the fourth the count, e.g. VH-502 is
        ' type 2 with 3 redeemed.
        Assert.Equal("12CMQUERYTK 0000BU-0077", Job.Run("12CM", "QUERYTK", "BT-77", lsDir))
        Assert.Equal("12CMREDEEMTK0000T01@VH-501@1@1,T02@VH-502@2@3", Job.Run("12CM", "REDEEMTK", "BU-0077", lsDir))
        Assert.Equal("12CMREDEEMTK0099batch BU-0077 already redeemed", Job.Run("12CM", "REDEEMTK", "BU-0077", lsDir))
        ' The fields are phone, type, voucher and count. Reversing 1 of VH-502's 3 leaves 2, so
        ' asking to reverse 3 next is refused with 0099.
        Assert.Equal("12CMREFUNDTK0000reversed 1 of VH-502, 2 still redeemed", Job.Run("12CM", "REFUNDTK", "0911222333,2,VH-502,1", lsDir))
        Assert.Equal("12CMREFUNDTK0099voucher VH-502 has 2 of type 2 redeemed", Job.Run("12CM", "REFUNDTK", "0911222333,2,VH-502,3", lsDir))
        Assert.Equal("12CMQUERYTK 0099batch BT-99 not found", Job.Run("12CM", "QUERYTK", "BT-99", lsDir))
    End Sub

    ' SENDTK sends "phone_numbers" (the key had a trailing space, src/RD_12CM.vb:443); the
    ' credit shows in the member's total amount.
    <Fact>
    Public Sub SentCreditShowsInTheMember()
        ' Each send raises the total shown by QUERYVIP by 200: 700 after the first send, 900 after
        ' the second.
        Dim lsDir = Job.Folder()
        ' SENDTK has six characters, so two spaces pad it to eight before the status.
        Assert.Equal("12CMSENDTK  0000", Job.Run("12CM", "SENDTK", "0911999888,taipei-main", lsDir))
        Assert.Equal("12CMQUERYVIP0000Eva Kuo,Silver,40,700,1", Job.Run("12CM", "QUERYVIP", "0911999888", lsDir))
        ' A branch name the service does not know, in the second field, gets 0099.
        Assert.Equal("12CMSENDTK  0099branch taichung not found", Job.Run("12CM", "SENDTK", "0911999888,taichung", lsDir))
        ' SENDTK sends no POS id, so an empty POSID setting leaves its bearer alone.
        Assert.Equal("12CMSENDTK  0000", Job.Run("12CM", "SENDTK", "0911999888,taipei-main", Job.Folder("12CM.POSID=")))
        Assert.Equal("12CMQUERYVIP0000Eva Kuo,Silver,40,900,1", Job.Run("12CM", "QUERYVIP", "0911999888", lsDir))
    End Sub
End Class

''' <summary>TAOD: member query, transactions and gifts, each with the check code.</summary>
Public Class TAODTests
    ''' <summary>
    ''' Builds the expected VIPQUERY line for the seeded member, taking the age, months of
    ''' membership and days to expiry from Now so the test holds on any day. DateDiff with yyyy and
    ''' M counts calendar boundaries crossed, not whole years or months.
    ''' </summary>
    Private Shared Function Member(piTimes As Integer, piAmount As Integer, piPoints As Integer, psLast As String) As String
        Return "TAODVIPQUERY0000VTK-1001,1001,Cathy Chen,2,0922333444,1988-03-15," & DateDiff("yyyy", #3/15/1988#, Now) &
            ",2020-01-10 10:00:00," & DateDiff("M", #1/10/2020 10:00:00 AM#, Now) & "," & psLast & "," & piTimes & "," & piAmount & ",Gold," & piPoints &
            ",50," & DateDiff("d", Now, #12/31/2030 11:59:59 PM#) & ",1,Star"
    End Function

    <Fact>
    Public Sub TransactionAddsToTheMemberUntilCancelled()
        Dim lsDir = Job.Folder()
        ' The seeded member has no visits, nothing spent, 300 points and an empty last-transaction
        ' time.
        Assert.Equal(Member(0, 0, 300, ""), Job.Run("TAOD", "VIPQUERY", "0922333444", lsDir))
        Dim lsUp As String = Job.Run("TAOD", "UPLOADTX", "VTK-1001,1001,1500,000123", lsDir)
        Assert.Matches("^TAODUPLOADTX0000TX\d+,3000123$", lsUp)
        Dim lsLast As String = Job.Run("TAOD", "VIPQUERY", "0922333444", lsDir)
        ' The last-transaction time sits just before the visit count 1, and the lookahead picks it
        ' out of the reply.
        Dim lsWhen As String = Regex.Match(lsLast, "\d{4}-\d\d-\d\d \d\d:\d\d:\d\d(?=,1,)").Value
        Assert.StartsWith(Now.ToString("yyyy-MM-dd"), lsWhen)
        ' The upload of 1500 gives 1 visit, 1500 spent and 315 points, that is 15 more than the
        ' 300 seeded.
        Assert.Equal(Member(1, 1500, 315, lsWhen), lsLast)
        ' Out.txt starts with code, padded type and status (4 + 8 + 4 = 16 characters), so Mid
        ' from 17 gives the upload's text: the transaction id and its second field. CANCELTX takes
        ' both after the token and id.
        Dim lsTxn As String = Mid(lsUp, 17)
        Assert.Equal("TAODCANCELTX0000", Job.Run("TAOD", "CANCELTX", "VTK-1001,1001," & lsTxn, lsDir))
        ' Cancelling again finds nothing; the message names only the part before the comma.
        Assert.Equal("TAODCANCELTX0404transaction " & lsTxn.Split(","c)(0) & " not found", Job.Run("TAOD", "CANCELTX", "VTK-1001,1001," & lsTxn, lsDir))
        Assert.Equal("TAODVIPQUERY0404member not found", Job.Run("TAOD", "VIPQUERY", "0900000000", lsDir))
    End Sub

    <Fact>
    Public Sub GiftUsedOnceUntilVoided()
        Dim lsDir = Job.Folder()
        ' The fields are token, id and gift. USEGIFT answers with the gift's coupons, and a token
        ' that does not match the id gets 404.
        Assert.Equal("TAODUSEGIFT 0000CP-1,CP-2", Job.Run("TAOD", "USEGIFT", "VTK-1001,1001,G-9001", lsDir))
        Assert.Equal("TAODUSEGIFT 0409gift G-9001 already used", Job.Run("TAOD", "USEGIFT", "VTK-1001,1001,G-9001", lsDir))
        Assert.Equal("TAODVOIDGIFT0000", Job.Run("TAOD", "VOIDGIFT", "VTK-1001,1001,G-9001", lsDir))
        Assert.Equal("TAODVOIDGIFT0409gift G-9001 not used", Job.Run("TAOD", "VOIDGIFT", "VTK-1001,1001,G-9001", lsDir))
        Assert.Equal("TAODUSEGIFT 0404token does not belong to user", Job.Run("TAOD", "USEGIFT", "VTK-9999,1001,G-9001", lsDir))
    End Sub
End Class

''' <summary>MBCD (class MobileCard): points and gifts, signed with an MD5 apikey.</summary>
Public Class MBCDTests
    <Fact>
    Public Sub PointsAddedUsedAndVoided()
        ' Points trace: 200, plus 12 for 1250, minus 30, gives 182, too few for 500. Voiding R-100
        ' takes the 12 back, leaving 170. The member is found by card id or by mobile alike.
        Dim lsDir = Job.Folder()
        Assert.Equal("MBCDQUERYVIP0000MC001,0933444555,Dora Ho,200,Silver,D05", Job.Run("MBCD", "QUERYVIP", "0933444555", lsDir))
        ' The second field picks add (0) or void (1); the reply echoes the receipt and the signed
        ' points.
        Assert.Equal("MBCDADDPOINT0000R-100,12", Job.Run("MBCD", "ADDPOINT", "MC001,0,1250,R-100", lsDir))
        Assert.Equal("MBCDUSEPOINT0000R-101,-30", Job.Run("MBCD", "USEPOINT", "0933444555,0,30,R-101", lsDir))
        Assert.Equal("MBCDUSEPOINT0099not enough points: 182", Job.Run("MBCD", "USEPOINT", "MC001,0,500,R-102", lsDir))
        Assert.Equal("MBCDADDPOINT0000R-100,-12", Job.Run("MBCD", "ADDPOINT", "MC001,1,1250,R-100", lsDir))
        Assert.Equal("MBCDQUERYVIP0000MC001,0933444555,Dora Ho,170,Silver,D05", Job.Run("MBCD", "QUERYVIP", "MC001", lsDir))
        Assert.Equal("MBCDQUERYVIP0099member MC999 not found", Job.Run("MBCD", "QUERYVIP", "MC999", lsDir))
    End Sub

    <Fact>
    Public Sub GiftRedeemedOnceUntilVoided()
        Dim lsDir = Job.Folder()
        ' Once the gift is redeemed, a new receipt finds no gift. Mode 1 on R-200 answers with the
        ' same receipt and gift.
        Assert.Equal("MBCDREEDEMGF0000R-200,GF-100", Job.Run("MBCD", "REEDEMGF", "MC001,0,R-200", lsDir))
        Assert.Equal("MBCDREEDEMGF0099no gift to redeem", Job.Run("MBCD", "REEDEMGF", "MC001,0,R-201", lsDir))
        Assert.Equal("MBCDREEDEMGF0000R-200,GF-100", Job.Run("MBCD", "REEDEMGF", "MC001,1,R-200", lsDir))
    End Sub

    ' With no receipt id the code makes one from BranchID and the time.
    <Fact>
    Public Sub EmptyReceiptIdIsMadeFromTheBranch()
        Dim lsDir = Job.Folder()
        Dim lsOut As String = Job.Run("MBCD", "ADDPOINT", "MC001,0,300,", lsDir)
        ' After the 16-character head comes the made receipt, BR01 and 12 digits, then 3 points
        ' for 300.
        Assert.Matches("^MBCDADDPOINT0000BR01\d{12},3$", lsOut)
        ' Substring(16, 16) skips the head and takes the 4 + 12 receipt characters, so the void
        ' can name that receipt.
        Dim lsReceipt As String = lsOut.Substring(16, 16)
        Assert.Equal("MBCDADDPOINT0000" & lsReceipt & ",-3", Job.Run("MBCD", "ADDPOINT", "MC001,1,300," & lsReceipt, lsDir))
    End Sub
End Class
