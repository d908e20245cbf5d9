' Web channels SCAN, OCBS, TF_M, MOHT, MVPM, FITS, INLN and AWSH: whole jobs from IN.txt to
' Out.txt against the stand-ins in stubs/ (records from stubs/seed.txt).

''' <summary>Scratch folders with the detail files the program reads from "C:\DRALETO\".</summary>
Friend Module ScanGroupFiles
    ' Under MONO_IOMAP=all the program finds "C:\DRALETO\<name>" by that literal name but opens
    ' C:/DRALETO/<name>, so the file is put in both places (the literal one by cp, past the mapping).
    Public Function WithFile(psName As String, psText As String, ParamArray psIni() As String) As String
        ' Job.Folder builds the scratch folder from the ini overrides. The subfolder literally
        ' named "C:" makes the relative path C:/DRALETO/<name> exist under it, which is the mapped
        ' path the program opens.
        Dim lsDir As String = Job.Folder(psIni)
        Directory.CreateDirectory(Path.Combine(lsDir, "C:", "DRALETO"))
        File.WriteAllText(Path.Combine(lsDir, "C:", "DRALETO", psName), psText)
        ' cp runs in the scratch folder, so both paths are relative to it. The target is quoted so
        ' that "C:\DRALETO\<name>", backslashes and all, reaches cp as one file name. Without a
        ' shell, nothing else rewrites the backslashes.
        Using lCp As Process = Process.Start(New ProcessStartInfo("cp", "C:/DRALETO/" & psName & " ""C:\DRALETO\" & psName & """") With {.WorkingDirectory = lsDir, .UseShellExecute = False})
            ' Waiting makes sure the literal copy exists before the caller starts the job that
            ' reads it.
            lCp.WaitForExit()
        End Using
        ' Callers pass this folder to Job.Run so the job runs where both copies of the file sit.
        Return lsDir
    End Function
End Module

''' <summary>
''' For SCAN the text is the service address and path, followed by a comma list of product codes.
''' </summary>
Public Class ScanTests
    <Fact>
    Public Sub ScanDataGivesOneLinePerCode()
        ' Two codes give two code,name,price records in the message, joined by "/" in the order
        ' asked.
        Assert.Equal("SCANSCANDATA00004710001,綠茶,25/4710003,吐司,38", Job.Run("SCAN", "SCANDATA", "127.0.0.1:18080/scan/4710001,4710003"))
    End Sub

    <Fact>
    Public Sub UnknownCodeGives99XXAndUnknownType9999()
        ' An unknown code leaves status 99XX with no message. The type is padded to 8 characters
        ' ("SCANXXX "), and a type the channel does not handle gives 9999.
        Assert.Equal("SCANSCANDATA99XX", Job.Run("SCAN", "SCANDATA", "127.0.0.1:18080/scan/4719999"))
        Assert.Equal("SCANSCANXXX 9999", Job.Run("SCAN", "SCANXXX", "127.0.0.1:18080/scan/4710001"))
    End Sub
End Class

Public Class OcbsTests
    <Fact>
    Public Sub MemberLevelsAndProfile()
        Dim lsDir As String = Job.Folder("PARAM.OCARD_TOKEN=Y")  ' signs in on every run
        ' The level list comes back as id|name pairs joined by commas. Id 2 is the level that
        ' UPDVIPLV sets below.
        Assert.Equal("OCBSVIPLEVEL00001|普卡,2|金卡", Job.Run("OCBS", "VIPLEVEL", "", lsDir))
        Assert.Equal("OCBSVIPQUERY0000王小明,120,0,,普卡,,,0912345678", Job.Run("OCBS", "VIPQUERY", "0912345678", lsDir))
        Assert.Equal("OCBSUPDVIPLV0000", Job.Run("OCBS", "UPDVIPLV", "0912345678,2", lsDir))
        ' After UPDVIPLV the level field reads 金卡. The second part of the query text, 2 here and 4
        ' next, changes which of the later fields are filled.
        Assert.Equal("OCBSVIPQUERY0000王小明,120,12,,金卡,,5,0912345678", Job.Run("OCBS", "VIPQUERY", "0912345678,2", lsDir))
        Assert.Equal("OCBSVIPQUERY0000王小明,120,12,/ABC1234,金卡,500,,0912345678", Job.Run("OCBS", "VIPQUERY", "0912345678,4", lsDir))
        ' With empty text, USERDATA replies the same phone number the queries above used.
        Assert.Equal("OCBSUSERDATA00000912345678", Job.Run("OCBS", "USERDATA", "", lsDir))
        ' An unknown phone makes the service refuse with 0404, which becomes both the status and
        ' the number after 作業錯誤_代碼:.
        Assert.Equal("OCBSUPDVIPLV0404作業錯誤_代碼:0404", Job.Run("OCBS", "UPDVIPLV", "0900000000,2", lsDir))
    End Sub

    ' The detail file holds the sale's items; givePoint checks they add up to the spend, and
    ' SENDDL sends them again as a batch.
    <Fact>
    Public Sub PointsCashAndVoidThenDetailBatch()
        ' The items add up to the spend: 2×300 + 1×400 = 1000, the amount GETPOINT sends for S001.
        Dim lsDir As String = WithFile("OCardD.txt", "{""trans_serial"":""S001"",""sku"":""A1"",""qty"":2,""price"":300},{""trans_serial"":""S001"",""sku"":""B2"",""qty"":1,""price"":400}")
        ' The second reply field is the running balance, traced through this test: 130 here, 135
        ' after MIXTRANS, 85 after CASHDIST, 75 after VOIDTXN, 76 after S004.
        Assert.Equal("OCBSGETPOINT000010,130,1000", Job.Run("OCBS", "GETPOINT", "S001,0933555777,1000", lsDir))
        Assert.Equal("OCBSMIXTRANS00000,135,500", Job.Run("OCBS", "MIXTRANS", "S002,0933555777,500", lsDir))
        ' The reply's -50 takes 50 points, so the balance moves from 135 to 85.
        Assert.Equal("OCBSCASHDIST0000-50,85,5", Job.Run("OCBS", "CASHDIST", "S003,0933555777,5", lsDir))
        ' Voiding S001 takes back its 10 points (85 − 10 = 75), and the reply ends with the
        ' member's phone.
        Assert.Equal("OCBSVOIDTXN 0000-10,75,0933555777", Job.Run("OCBS", "VOIDTXN", "S001", lsDir))
        ' With status 0000 and no message, the batch of the same two items was accepted.
        Assert.Equal("OCBSSENDDL  0000", Job.Run("OCBS", "SENDDL", "", lsDir))
        ' An item whose sku holds "&" reaches the service whole, in givePoint and in the batch.
        lsDir = WithFile("OCardD.txt", "{""trans_serial"":""S004"",""sku"":""B&B"",""qty"":1,""price"":100}")
        ' One point on a spend of 100, and the balance carries on from 75 to 76 in a new folder.
        ' The balance therefore lives in the service, not in the folder.
        Assert.Equal("OCBSGETPOINT00001,76,100", Job.Run("OCBS", "GETPOINT", "S004,0933555777,100", lsDir))
        Assert.Equal("OCBSSENDDL  0000", Job.Run("OCBS", "SENDDL", "", lsDir))
    End Sub

    <Fact>
    Public Sub SendDetailReportsTheServiceRefusalAndAMissingFile()
        ' The service knows no sale S999, so the batch is refused.
        Dim lsDir As String = WithFile("OCardD.txt", "{""trans_serial"":""S999"",""sku"":""A1"",""qty"":1,""price"":10}")
        Assert.Equal("OCBSSENDDL  0404作業錯誤_代碼:0404", Job.Run("OCBS", "SENDDL", "", lsDir))
        ' A plain folder has no detail file. The job then reports 9900 with the literal path and
        ' 不存在.
        Assert.Equal("OCBSSENDDL  9900C:\DRALETO\OCardD.txt不存在", Job.Run("OCBS", "SENDDL", ""))
    End Sub

    <Fact>
    Public Sub RedeemUntilNoneLeftThenRecover()
        Dim lsDir As String = Job.Folder()
        ' Redeeming 2 uses all that the voucher GC1001 has left, so the next REDEEM, even for 1,
        ' is refused.
        Assert.Equal("OCBSREDEEM  0000P01,-100,1900,0922333444,M333444", Job.Run("OCBS", "REDEEM", "GC1001,2", lsDir))
        ' The refusal carries the service's code 0495 and its text, with the count left (0).
        Assert.Equal("OCBSREDEEM  0495這張禮物券無法使用:剩餘0張", Job.Run("OCBS", "REDEEM", "GC1001,1", lsDir))
        ' XXREDEEM reverses the redemption: 100 comes back and 1900 becomes 2000.
        Assert.Equal("OCBSXXREDEEM0000P01,100,2000", Job.Run("OCBS", "XXREDEEM", "GC1001", lsDir))
    End Sub

    <Fact>
    Public Sub WrongSecretReturnsTheSignInRefusal()
        ' The wrong password in the ini makes the sign-in fail. Its code 0401 becomes the status
        ' before any level query is made.
        Assert.Equal("OCBSVIPLEVEL0401作業錯誤_代碼:0401", Job.Run("OCBS", "VIPLEVEL", "", Job.Folder("PARAM.OCARD_TOKEN=Y", "PARAM.TKUserPWD=wrong")))
    End Sub
End Class

Public Class TagFansTests
    <Fact>
    Public Sub WalletOrderCustomerAndRedeem()
        ' The detail file holds two items, A1 ×1 and B2 ×3. senddata sends them with the order.
        Dim lsDir As String = WithFile("CheckD.txt", "{""sku"":""A1"",""qty"":1},{""sku"":""B2"",""qty"":3}")
        Assert.Equal("TF_Mqrypoint0000300,30", Job.Run("TF_M", "qrypoint", "0911000111", lsDir))
        ' Redeeming 50 points on ORD1 (amount 500) takes the balance from 300 to 250, which
        ' custdata then shows.
        Assert.Equal("TF_Mrdmpoint0000WORD1,250,1", Job.Run("TF_M", "rdmpoint", "0911000111,ORD1,50,500", lsDir))
        Assert.Equal("TF_Mcustdata0000陳大文,250", Job.Run("TF_M", "custdata", "0911000111", lsDir))
        ' The stand-in refuses a reservation time earlier than the order time.
        Assert.Equal("TF_Msenddata0000", Job.Run("TF_M", "senddata", "2024-07-05 12:00:00,ORD1,2024-07-05 18:30:00,0911000111", lsDir))
        ' A fresh folder whose ini sets an expired token gets the service's error 0001 and its
        ' text.
        Assert.Equal("TF_Msenddata0001伺服器發生錯誤", Job.Run("TF_M", "senddata", "2024-07-05 12:00:00,ORD2,2024-07-05 18:30:00,0911000111",
                     WithFile("CheckD.txt", "{""sku"":""A1"",""qty"":1}", "TagFans.ACCESS_TOKEN=expired")))
        ' Redeeming 2 of TF2001 takes 40 more points: 250 − 40 = 210.
        Assert.Equal("TF_Mredeem  0000C01,-40,210,0911000111,0911000111", Job.Run("TF_M", "redeem", "TF2001,2", lsDir))
    End Sub

    <Fact>
    Public Sub UnknownMemberAndMissingPhone()
        Assert.Equal("TF_Mqrypoint0001會員資料不存在", Job.Run("TF_M", "qrypoint", "0900000000"))
        ' An empty first field, where the phone goes, gives status 0002.
        Assert.Equal("TF_Mrdmpoint0002電話錯誤", Job.Run("TF_M", "rdmpoint", ",ORD2,10,100"))
    End Sub
End Class

Public Class MohistTests
    <Fact>
    Public Sub MemberCheckAndPoints()
        Assert.Equal("MOHTCHECK   0000會員A0001", Job.Run("MOHT", "CHECK", "A0001"))
        Assert.Equal("MOHTQUERY   0000會員剩餘點數:350", Job.Run("MOHT", "QUERY", "A0001"))
        Assert.Equal("MOHTQUERY   0001查無此會員", Job.Run("MOHT", "QUERY", "A0404"))
    End Sub

    <Fact>
    Public Sub VoucherInfoRedeemUnuseAndRefund()
        ' The used and voided answers end with the date of the change, so the expected text is
        ' built from today's date in yyyy-MM-dd.
        Dim lsToday As String = Format(Now, "yyyy-MM-dd")
        Assert.Equal("MOHTTKINFO  0000本票券未使用", Job.Run("MOHT", "TKINFO", "Q1001,clerk"))
        Assert.Equal("MOHTREDEEM  0000P100,T1001,Q1001,300", Job.Run("MOHT", "REDEEM", "Q1001,clerk"))
        ' After REDEEM, the same ticket reads as used (status 0001) with today's date.
        Assert.Equal("MOHTTKINFO  0001本票券已使用" & lsToday, Job.Run("MOHT", "TKINFO", "Q1001,clerk"))
        ' UNUSEDTK puts Q1001 back: the reply repeats the redemption's ids, with N and 180.
        Assert.Equal("MOHTUNUSEDTK0000P100,T1001,Q1001,N,180", Job.Run("MOHT", "UNUSEDTK", "Q1001,clerk"))
        Assert.Equal("MOHTREDEEM  0000P200,T1002,Q1002,-1", Job.Run("MOHT", "REDEEM", "Q1002,clerk"))
        ' REFUNDTK on the redeemed Q1002 gives Y and 320, and TKINFO then reads it as voided
        ' today.
        Assert.Equal("MOHTREFUNDTK0000P200,T1002,Q1002,Y,320", Job.Run("MOHT", "REFUNDTK", "Q1002,clerk"))
        Assert.Equal("MOHTTKINFO  0001本票券已作廢" & lsToday, Job.Run("MOHT", "TKINFO", "Q1002,clerk"))
        ' An expired ticket answers with status 0001 and its end date.
        Assert.Equal("MOHTTKINFO  0001本票券已逾期2020-01-31", Job.Run("MOHT", "TKINFO", "Q1003,clerk"))
    End Sub
End Class

Public Class MohistMvpTests
    ' MV002 ended 3 days ago, inside the 7 days the program still takes; MV003 ended 30 days ago.
    <Fact>
    Public Sub QueryThenRedeemWithTheSevenDayGrace()
        ' A "+" in the product name stays.
        Assert.Equal("MVPMREDEEM  0000咖啡+蛋糕券,80", Job.Run("MVPM", "REDEEM", "MV001,clerk"))
        ' A second redeem of MV001 gives 0004, naming who used it.
        Assert.Equal("MVPMREDEEM  0004票券已使用(AAA@@clerk)", Job.Run("MVPM", "REDEEM", "MV001,clerk"))
        ' MV002 is past its end but inside the grace period. It still gives its name and price,
        ' under status 0002.
        Assert.Equal("MVPMREDEEM  0002麵包券,60", Job.Run("MVPM", "REDEEM", "MV002,clerk"))
        ' MV003 is past the grace period, so only the expiry text comes back.
        Assert.Equal("MVPMREDEEM  0002票券已過期", Job.Run("MVPM", "REDEEM", "MV003,clerk"))
    End Sub
End Class

''' <summary>
''' A FITS job shows a message box, and the run does not finish until someone closes it. Each run is
''' therefore given PressEnter.
''' </summary>
Public Class FitsTests
    ''' <summary>Closes the program's message box as a user would: Enter in the box.</summary>
    Private Shared Sub PressEnter(pProc As Process)
        ' xdotool waits up to 60 seconds for a visible window titled exactly DRALETO and takes the
        ' first match. After half a second it focuses that window and sends Return.
        Dim lsCmd As String = "w=$(timeout 60 xdotool search --sync --onlyvisible --name '^DRALETO$' | head -1); sleep 0.5; xdotool windowfocus --sync $w key Return"
        ' The script goes to sh -c as one quoted argument so the pipe, $( ) and ; work.
        Using lSh As Process = Process.Start(New ProcessStartInfo("sh", "-c """ & lsCmd & """") With {.UseShellExecute = False})
            lSh.WaitForExit()
        End Using
    End Sub

    Private Shared Function Fits(psType As String, psText As String) As String
        ' Nothing is passed as the folder; PressEnter goes as the callback for the message box.
        Return Job.Run("FITS", psType, psText, Nothing, AddressOf PressEnter)
    End Function

    <Fact>
    Public Sub CheckCancelAndSaleRange()
        Assert.Equal("FITSCHECKTK 0000可作廢", Fits("CHECKTK", "913801,3"))
        Assert.Equal("FITSCANCELTK0000作廢成功", Fits("CANCELTK", "913801,3,20240705,S01"))
        ' After CANCELTK, the same ticket and count check as already voided (0002).
        Assert.Equal("FITSCHECKTK 0002票券已作廢", Fits("CHECKTK", "913801,3"))
        ' The range 920001–920003 holds exactly the 3 tickets asked for.
        Assert.Equal("FITSCHECKSAL0000可銷售3張", Fits("CHECKSAL", "920001,920003,3,S01"))
        ' A range that takes in a sold number gives 0003 and names that ticket.
        Assert.Equal("FITSCHECKSAL0003票號920004已售出", Fits("CHECKSAL", "920003,920004,3,S01"))
    End Sub
End Class

Public Class InLineTests
    <Fact>
    Public Sub MoveTableThenCheckOut()
        ' The items add up to the checkout amount: 50×2 + 50×1 = 150.
        Dim lsDir As String = WithFile("CheckD.txt", "{""name"":""Tea"",""price"":50,""quantity"":2},{""name"":""Cake"",""price"":50,""quantity"":1}")
        ' The table moves from T1 to T2, and the checkout is then made at T2.
        Assert.Equal("INLNchgtable0000", Job.Run("INLN", "chgtable", "T1,T2", lsDir))
        Assert.Equal("INLNcheckout0000", Job.Run("INLN", "checkout", "T2,ORD9,12345678,150", lsDir))
        ' Repeating the same checkout gives 9999.
        Assert.Equal("INLNcheckout9999", Job.Run("INLN", "checkout", "T2,ORD9,12345678,150", lsDir))
        ' A folder with no detail file gives 9900 with the literal path.
        Assert.Equal("INLNcheckout9900C:\DRALETO\CheckD.txt不存在", Job.Run("INLN", "checkout", "T3,ORD8,12345678,80"))
    End Sub
End Class

Public Class AwshTests
    <Fact>
    Public Sub QueryPostsToTheIniAddressAndLogsTheReply()
        Dim lsDir As String = Job.Folder()
        ' The job replies only XXXX, so the service's answer is checked in the log.
        Assert.Equal("AWSHQUERY   XXXX", Job.Run("AWSH", "QUERY", "", lsDir))
        ' The first .log file under the folder's Log subfolder holds the reply text.
        Dim lsLog As String = File.ReadAllText(Directory.GetFiles(Path.Combine(lsDir, "Log"), "*.log")(0))
        Assert.Contains("<rsp_cod>0000</rsp_cod><hotel_nam>Harbour Hotel</hotel_nam>", lsLog)
    End Sub
End Class
