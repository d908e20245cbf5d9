' Routes member-card and ticket requests from the main form to several channel handlers. Each
' handler takes a message type and a comma-separated payload, and returns a result code with the
' message passed back through the ByRef psReturnMSG. Call_JSTC builds a hashed JSON sales record
' and posts it through JSTC_Post. Call_ORG1, Call_12CM, Call_TAOD and Call_LNTK first load their
' channel's web parameters, then either wrap the payload in a gateway frame for SendDataToGetway
' or hand it to a new channel object's ProcessMessage, while Call_VSCY and Call_MBCD always use
' the channel object. UDT_MPay saves and restores a comma-separated record, and the remaining
' classes are plain property holders for channel responses.
#Region "Others"
Imports System.IO
Imports System.IO.Ports
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Web.HttpUtility

'系統相關的語法
Imports System
Imports System.Net
Imports System.Security.Cryptography.X509Certificates
Imports System.Security
#End Region

Partial Public Class fmMain
    Inherits Form

#Region "Call_JSTC"
    ''' <summary>
    ''' psMsgIn fields are: 0 the sales date (parsed by bmBase.CVDate for ORDER_M and also sent
    ''' unchanged as SALES_DATE), 1 the receiver id, 2 the amount and 3 the payment list. The result
    ''' is "0000" when the reply's RC is "1" and "0099" for any other RC. It is "9999" when an error
    ''' is raised before the reply is read, and in that case psReturnMSG is left as it was passed.
    ''' </summary>
    Private Function Call_JSTC(psMsgType As String, psMsgIn As String, ByRef psReturnMSG As String) As String
        On Error GoTo ErrorHandle

        Dim sReturn As String
        Dim sRC As String = "9999"
        Dim sJSON As String = ""

        sReturn = sRC

        '分割訊息
        Dim sParm() As String = Split(psMsgIn, ",")
        psMsgType = psMsgType.ToUpper
        Dim sUserID = bmBase.getIni("JSTC", "USER_ID")
        Dim sShopID = bmBase.getIni("JSTC", "SHOP_ID")
        Dim sStoreID = bmBase.getIni("JSTC", "STORE_ID")
        Dim sPosID = bmBase.getIni("JSTC", "POS_ID")

        '營業日期
        Dim sDataDate = sParm(0)
        ' ORDER_M is the parsed date as eight digits yyyyMMdd followed by "01", so it is always
        ' ten characters long.
        Dim sOrderM = Format(bmBase.CVDate(sDataDate), "yyyyMMdd") & "01"

        '產生加密用明碼
        Dim sAPITime, sOrg, sHash, sDetail_P As String
        Dim arrPayment() As String
        Dim obj As JObject
        Dim dAPITime As DateTime = DateAndTime.Now
        ' Converting to UTC and adding 8 hours gives the same instant at a fixed +08:00 offset
        ' whatever the machine's time zone, which is why the suffix on the next line is
        ' hard-coded.
        dAPITime = dAPITime.ToUniversalTime.AddHours(8)
        sAPITime = dAPITime.ToString("yyyy-MM-dd\THH\:mm\:ss\.fff") + "+08:00"

        ' sOrg is built without braces so the same text can be hashed first and extended
        ' afterwards. The field names, order and quoting here are the exact hash input, so
        ' reordering, renaming or adding a header field changes HASH_KEY.
        sOrg = bmBase.QuotDStr("USER_ID") + ":" + bmBase.QuotDStr(sUserID)
        sOrg = sOrg & "," & bmBase.QuotDStr("TRANS_FROM") + ":" + bmBase.QuotDStr("Gener")
        sOrg = sOrg & "," & bmBase.QuotDStr("SHOP_ID") + ":" + bmBase.QuotDStr(sShopID)
        ' DATA_DATE comes from the machine clock at send time in yyyy/MM/dd, whereas SALES_DATE
        ' below is the caller's sParm(0) text passed through unchanged.
        sOrg = sOrg & "," & bmBase.QuotDStr("DATA_DATE") + ":" + bmBase.QuotDStr(Format(Now(), "yyyy/MM/dd"))
        sOrg = sOrg & "," & bmBase.QuotDStr("API_TIME") + ":" + bmBase.QuotDStr(sAPITime)
        sOrg = sOrg & "," & bmBase.QuotDStr("ORDER_M") + ":" + bmBase.QuotDStr(sOrderM)
        sOrg = sOrg & "," & bmBase.QuotDStr("STORE_ID") + ":" + bmBase.QuotDStr(sStoreID)
        sOrg = sOrg & "," & bmBase.QuotDStr("RECEIVER_ID") + ":" + bmBase.QuotDStr(sParm(1))
        sOrg = sOrg & "," & bmBase.QuotDStr("SALES_DATE") + ":" + bmBase.QuotDStr(sDataDate)
        sOrg = sOrg & "," & bmBase.QuotDStr("POS_ID") + ":" + bmBase.QuotDStr(sPosID)

        bmBase.WriteLog("加密前 : {" & sOrg & "}")
        ' The hash is taken over the header object text including both braces, and the result is
        ' lower-cased before it is logged and sent.
        sHash = basCrypt.SHA256("{" & sOrg & "}").ToLower
        bmBase.WriteLog("加密後 : " & sHash)

        '轉成Json字串
        sOrg = "{" & sOrg
        sOrg = sOrg & "," & bmBase.QuotDStr("HASH_KEY") + ":" + bmBase.QuotDStr(sHash)
        '業績1
        sOrg = sOrg & "," & bmBase.QuotDStr("TC_Sales_Makeup_D") + ":[{"
        ' There is exactly one sales detail line, with CO_LNK 0, goods id "01", an empty barcode,
        ' quantity 1 and the fixed goods name 業績補登.
        sOrg = sOrg & bmBase.QuotDStr("CO_LNK") + ":0,"
        sOrg = sOrg & bmBase.QuotDStr("GOODS_ID") + ":" + bmBase.QuotDStr("01") + ","
        sOrg = sOrg & bmBase.QuotDStr("BARCODE_NO") + ":" + bmBase.QuotDStr("") + ","
        sOrg = sOrg & bmBase.QuotDStr("GOODS_NAME") + ":" + bmBase.QuotDStr("業績補登") + ","
        sOrg = sOrg & bmBase.QuotDStr("QTY") + ":1,"
        ' sParm(2) is inserted without quotes as a JSON number for UNIT_PRICE, SELL_AMT and
        ' SALE_AMT. It must therefore be numeric text such as 500 or 500.5; anything else makes
        ' the posted body invalid JSON.
        sOrg = sOrg & bmBase.QuotDStr("UNIT_PRICE") + ":" + sParm(2) + ","
        sOrg = sOrg & bmBase.QuotDStr("SELL_AMT") + ":" + sParm(2) + ","
        sOrg = sOrg & bmBase.QuotDStr("SALE_AMT") + ":" + sParm(2) + ","
        sOrg = sOrg & bmBase.QuotDStr("TAX_FLAG") + ":1}]"

        '付款方式
        sOrg = sOrg & "," & bmBase.QuotDStr("TC_Sales_Makeup_P") + ":["
        ' sParm(3) holds payments as TENDER@AMOUNT entries joined by "|".
        sDetail_P = sParm(3)    'TENDER@AMOUNT()
        arrPayment = Split(sDetail_P, "|")
        ' For example, "A@300|B@200" yields {CO_LNK:0,TENDER:"A",AMOUNT:300} and then
        ' {CO_LNK:1,TENDER:"B",AMOUNT:200}; the iCount > 0 check puts the comma between objects
        ' only. An entry without "@" leaves arrJSTC(1) out of range, which jumps to ErrorHandle
        ' and returns "9999".
        For iCount As Integer = 0 To arrPayment.Length - 1
            Dim arrJSTC = Split(arrPayment(iCount), "@")
            If iCount > 0 Then
                sOrg = sOrg & ","
            End If
            sOrg = sOrg & "{"
            sOrg = sOrg & bmBase.QuotDStr("CO_LNK") + ":" & iCount & ","
            sOrg = sOrg & bmBase.QuotDStr("TENDER") + ":" + bmBase.QuotDStr(arrJSTC(0)) + ","
            ' AMOUNT is written unquoted, with the same numeric-text requirement as the amount in
            ' sParm(2).
            sOrg = sOrg & bmBase.QuotDStr("AMOUNT") + ":" & arrJSTC(1)
            sOrg = sOrg & "}"
        Next

        sOrg = sOrg & "]}"

        '發Post
        sJSON = JSTC_Post(sOrg)
        ' The reply must be a JSON object containing an rcrm object with RC and RM. A reply that
        ' does not parse as an object, or that lacks rcrm, raises an error here and ends in
        ' "9999".
        obj = JsonConvert.DeserializeObject(Of JObject)(sJSON)
        sRC = obj.Item("rcrm").Item("RC")
        psReturnMSG = obj.Item("rcrm").Item("RM")

        '傳值
        If sRC = "1" Then
            ' Only an RC of exactly "1" maps to "0000". Any other value, including a missing RC,
            ' becomes "0099", and psReturnMSG still carries RM.
            sRC = "0000"
        Else
            sRC = "0099"
        End If
        sReturn = sRC

' Both the normal path and the error path end here, and On Error Resume Next stops the Return from
' raising into the handler again.
ErrorExit:
        On Error Resume Next
        Return sReturn

ErrorHandle:
        ' The error is logged through ErrorSave, and control then returns whatever sReturn holds
        ' at that point.
        bmBase.ErrorSave("Call_JSTC", "")
        GoTo ErrorExit

        Resume Next
        Return sReturn
    End Function

    ''' <summary>
    ''' Posts Message as UTF-8 JSON to the WEBURL value from the JSTC section of bmBase.gINIFile and
    ''' returns the response body text. It returns "" when getting the response fails with anything
    ''' other than a WebException.
    ''' </summary>
    Private Function JSTC_Post(Message As String) As String
        Dim sREC As String = ""
        Dim sWeb As String = bmBase.getIni(bmBase.gINIFile, "JSTC", "WEBURL")
        bmBase.WriteLog("WebUrl:" + sWeb)
        ' A missing trailing slash is added, so a configured "host/api" becomes "host/api/".
        If bmBase.RightFS(sWeb, 1) <> "/" Then
            sWeb = sWeb + "/"
        End If
        bmBase.WriteLog("送出的網址:" & vbNewLine & sWeb)
        bmBase.WriteLog("送出的訊息:" & vbNewLine & Message)

        Dim data As Byte() = System.Text.Encoding.UTF8.GetBytes(Message)
        Dim requestWrite As System.IO.Stream
        Dim responseRead As System.IO.Stream

        'http與https的Header不同
        System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
        ' Setting ServicePointManager.SecurityProtocol applies to the whole process, so every
        ' later WebRequest in the application is limited to TLS 1.2 as well.
        Dim request As System.Net.WebRequest = System.Net.WebRequest.Create(sWeb)


        request.Method = "POST"
        request.ContentType = "application/json"

        '寫入資料流
        Try
            ' ContentLength counts UTF-8 bytes, not characters; for example, 業績補登 is 4 characters
            ' but 12 bytes.
            request.ContentLength = data.Length
            requestWrite = request.GetRequestStream()
            requestWrite.Write(data, 0, data.Length)
            requestWrite.Close()
        Catch ex As Exception
            ' A failure while writing the body is logged and not rethrown, so execution still goes
            ' on to request the response.
            bmBase.WriteErr(ex, "JSTC_Post.RequestWrite")
            If requestWrite IsNot Nothing Then requestWrite.Close()
        End Try

        '讀取資料流
        responseRead = Nothing
        Try
            ' GetResponse raises a WebException for HTTP error statuses. Reading weberr.Response
            ' below lets the server's error body reach Call_JSTC, which can then still read rcrm
            ' from it.
            responseRead = request.GetResponse.GetResponseStream()
        Catch weberr As WebException
            responseRead = weberr.Response.GetResponseStream
        Catch ex As Exception
            ' Any other failure is logged and returns "", and Call_JSTC then fails to parse it and
            ' returns "9999".
            bmBase.WriteErr(ex, "JSTC_Post.ResponseRead")
            Return ""
        End Try
        ' The body is always decoded as UTF-8, whatever charset the response declares.
        Dim reader As StreamReader = New StreamReader(responseRead, Encoding.UTF8)

        '將資料須出
        sREC = reader.ReadToEnd

        reader.Close()
        responseRead.Close()

        bmBase.WriteLog("收到的訊息:" & vbNewLine & sREC)

        Return sREC
    End Function
#End Region

#Region "Call_ORG1"
    Private Function Call_ORG1(psMsgType As String, psMsgIn As String, ByRef psReturnMSG As String) As String
        ' GetWebParam is called first because the UseGateway and gateway settings are read right
        ' after it.
        ORG1.GetWebParam()

        Dim sRetCode As String = "XXXX"

        If ORG1.UseGateway Then
            ' When the gateway is on, only QRCODESC (compared in upper case) still goes to a local
            ' ORG1 object; every other type is framed for the gateway.
            If psMsgType.ToUpper = "QRCODESC" Then

                Dim oBase As New ORG1(bmBase.gLOGFile, bmBase.gERRFile)
                sRetCode = oBase.ProcessMessage(psMsgType, psMsgIn)
                psReturnMSG = oBase.ReturnMessage

            Else
                ' ",_Filler_" always becomes the last field of the payload. Since psMsgIn is
                ' ByVal, this changes only the local copy.
                psMsgIn = psMsgIn + ",_Filler_"
                Dim sText As String
                ' An empty gateway IP or port stops the call with "0099" and a parameter-error
                ' message before anything is sent.
                If ORG1.GatewayIP = "" Or ORG1.GatewayPort = "" Then
                    psReturnMSG = "參數設定錯誤"
                    Return "0099"
                End If

                ' The frame is a four-character channel tag, then psMsgType passed through
                ' bmBase.FixLenLeft with length 8, then "0000", then the payload.
                sText = "ORG1" + bmBase.FixLenLeft(psMsgType, 8) + "0000" + psMsgIn

                psReturnMSG = SendDataToGetway(ORG1.GatewayIP, ORG1.GatewayPort, sText, 40)
                ' The reply is split so that its first four characters are the return code and the
                ' rest is the message; for example, "0000done" gives "0000" and "done".
                sRetCode = bmBase.LeftFS(psReturnMSG, 4)
                psReturnMSG = Mid(psReturnMSG, 5)
            End If
        Else
            ' Without the gateway, the request is handled by a new ORG1 object created with the
            ' log and error file paths, and its ReturnMessage becomes psReturnMSG.
            Dim oBase As New ORG1(bmBase.gLOGFile, bmBase.gERRFile)
            sRetCode = oBase.ProcessMessage(psMsgType, psMsgIn)
            psReturnMSG = oBase.ReturnMessage
        End If

        Return sRetCode
    End Function
#End Region

#Region "Call_12CM"
    Private Function Call_12CM(psMsgType As String, psMsgIn As String, ByRef psReturnMSG As String) As String
        ' This loads parameters before UseGateway, Token, StoreID, POSID, TKToken, ES_Secret and
        ' the gateway address are read below.
        RD_12CM.GetWebParam()

        Dim sRetCode As String = "XXXX"

        If RD_12CM.UseGateway Then
            Select Case psMsgType.ToUpper
                Case "QUERYVIP"
                    psMsgIn = psMsgIn + "," & RD_12CM.Token
                Case "ADDPOINT"
                    psMsgIn = psMsgIn + "," & RD_12CM.StoreID
                    psMsgIn = psMsgIn + "," & RD_12CM.Token
                Case "DEDUCTPT"
                    psMsgIn = psMsgIn + "," & RD_12CM.StoreID
                    psMsgIn = psMsgIn + "," & RD_12CM.Token
                Case "REDEEMTK"
                    psMsgIn = psMsgIn + "," & RD_12CM.POSID
                    psMsgIn = psMsgIn + "," & RD_12CM.StoreID
                    psMsgIn = psMsgIn + "," & RD_12CM.TKToken
                Case "REFUNDTK"
                    psMsgIn = psMsgIn + "," & RD_12CM.POSID
                    psMsgIn = psMsgIn + "," & RD_12CM.StoreID
                    psMsgIn = psMsgIn + "," & RD_12CM.TKToken
                Case "QUERYTK"
                    psMsgIn = psMsgIn + "," & RD_12CM.POSID
                    psMsgIn = psMsgIn + "," & RD_12CM.StoreID
                    psMsgIn = psMsgIn + "," & RD_12CM.TKToken
                Case "SENDTK"
                    psMsgIn = psMsgIn + "," & RD_12CM.POSID
                    psMsgIn = psMsgIn + "," & RD_12CM.StoreID
                    psMsgIn = psMsgIn + "," & RD_12CM.ES_Secret
            End Select

            psMsgIn = psMsgIn + ",_Filler_"
            Dim sText As String
            If RD_12CM.GatewayIP = "" Or RD_12CM.GatewayPort = "" Then
                psReturnMSG = "參數設定錯誤"
                Return "0099"
            End If

            sText = "12CM" + bmBase.FixLenLeft(psMsgType, 8) + "0000" + psMsgIn

            psReturnMSG = SendDataToGetway(RD_12CM.GatewayIP, RD_12CM.GatewayPort, sText, 40)
            sRetCode = bmBase.LeftFS(psReturnMSG, 4)
            psReturnMSG = Mid(psReturnMSG, 5)
        Else
            Dim oBase As New RD_12CM(bmBase.gLOGFile, bmBase.gERRFile)
            sRetCode = oBase.ProcessMessage(psMsgType, psMsgIn)
            psReturnMSG = oBase.ReturnMessage
        End If

        Return sRetCode
    End Function
#End Region

#Region "Call_TAOD"
    Private Function Call_TAOD(psMsgType As String, psMsgIn As String, ByRef psReturnMSG As String) As String
        ' TAOD parameters are loaded before UseGateway and the values appended below are read.
        TAOD.GetWebParam()

        Dim sRetCode As String = "XXXX"

        If TAOD.UseGateway Then
            ' Every TAOD message type gets the same three trailing fields, POSID, StoreID and
            ' ApiSecret, followed by the filler.
            psMsgIn = psMsgIn + "," & TAOD.POSID
            psMsgIn = psMsgIn + "," & TAOD.StoreID
            psMsgIn = psMsgIn + "," & TAOD.ApiSecret

            psMsgIn = psMsgIn + ",_Filler_"
            Dim sText As String
            If TAOD.GatewayIP = "" Or TAOD.GatewayPort = "" Then
                psReturnMSG = "參數設定錯誤"
                Return "0099"
            End If

            sText = "TAOD" + bmBase.FixLenLeft(psMsgType, 8) + "0000" + psMsgIn

            psReturnMSG = SendDataToGetway(TAOD.GatewayIP, TAOD.GatewayPort, sText, 40)
            sRetCode = bmBase.LeftFS(psReturnMSG, 4)
            psReturnMSG = Mid(psReturnMSG, 5)
        Else
            ' Unlike the other channel objects, TAOD is created without the log and error file
            ' paths.
            Dim oBase As New TAOD
            sRetCode = oBase.ProcessMessage(psMsgType, psMsgIn)
            psReturnMSG = oBase.ReturnMessage
        End If

        Return sRetCode
    End Function
#End Region

#Region "Call_VSCY"
    Private Function Call_VSCY(psMsgType As String, psMsgIn As String, ByRef psReturnMSG As String) As String
        ' VSCY has no parameter load and no gateway path, so every call goes straight to
        ' ProcessMessage.
        Dim oBase As New VSCY

        Dim sRetCode As String

        sRetCode = oBase.ProcessMessage(psMsgType, psMsgIn)
        psReturnMSG = oBase.ReturnMessage

        Return sRetCode

    End Function
#End Region

#Region "Call_MBCD"
    Private Function Call_MBCD(psMsgType As String, psMsgIn As String, ByRef psReturnMSG As String) As String
        ' MobileCard is always used directly with the log and error file paths, with no gateway
        ' option.
        Dim oBase As New MobileCard(bmBase.gLOGFile, bmBase.gERRFile)

        Dim sRetCode As String

        sRetCode = oBase.ProcessMessage(psMsgType, psMsgIn)
        psReturnMSG = oBase.ReturnMessage

        Return sRetCode

    End Function
#End Region

#Region "Call_LNTK"
    Private Function Call_LNTK(psMsgType As String, psMsgIn As String, ByRef psReturnMSG As String) As String
        ' LineTK parameters are loaded before UseGateway and the four appended values are read.
        LineTK.GetWebParam()

        Dim sRetCode As String = "XXXX"

        If LineTK.UseGateway Then
            ' Gateway payloads end with POSID, StoreID, ChannelID and SecretKey, in that order,
            ' and then the filler.
            psMsgIn = psMsgIn + "," & LineTK.POSID
            psMsgIn = psMsgIn + "," & LineTK.StoreID
            psMsgIn = psMsgIn + "," & LineTK.ChannelID
            psMsgIn = psMsgIn + "," & LineTK.SecretKey

            psMsgIn = psMsgIn + ",_Filler_"
            Dim sText As String
            If LineTK.GatewayIP = "" Or LineTK.GatewayPort = "" Then
                psReturnMSG = "參數設定錯誤"
                Return "0099"
            End If

            sText = "LNTK" + bmBase.FixLenLeft(psMsgType, 8) + "0000" + psMsgIn

            psReturnMSG = SendDataToGetway(LineTK.GatewayIP, LineTK.GatewayPort, sText, 40)
            sRetCode = bmBase.LeftFS(psReturnMSG, 4)
            psReturnMSG = Mid(psReturnMSG, 5)
        Else

            Dim oBase As New LineTK(bmBase.gLOGFile, bmBase.gERRFile)
            sRetCode = oBase.ProcessMessage(psMsgType, psMsgIn)
            psReturnMSG = oBase.ReturnMessage

        End If

        Return sRetCode

    End Function
#End Region

#Region "Structure UDT"

    ''' <summary>
    ''' UDT_MPay is a Structure, so ToFile and GetString act on the instance they are called on.
    ''' Calling GetString on a copy, such as a value read from a property or a collection, does not
    ''' update the original.
    ''' </summary>
    Public Structure UDT_MPay
        Dim TxnType As String
        Dim OrderNo As String
        Dim PayType As String
        Dim ReCheckID As String
        Dim Amt As String
        Dim ClientID As String
        Dim ProductName As String
        Dim UserPayNo As String
        Dim BoxStatus As String
        Dim BoxDesc As String
        Dim ReturnStatus As String
        Dim ReturnDesc As String
        Dim PayInfo As String
        Dim ErpInfo As String
        Dim OrderTime As String
        Dim TotalAmt As String
        Dim DisAmt As String
        Dim RealAmt As String
        Dim Remark As String
        Dim RefundID As String
        Dim MultiClient As String
        Dim ReturnCode As String
        Dim ReturnMsg As String
        Dim ProdClassNo As String

        Dim isOrderTxn As Boolean
        Dim TK_Tax As String
        Dim TK_Cost As String
        Dim TK_Amt As String
        Dim TickDisPeriodEnd As String
        Dim TickStatus As String
        Dim TickUnitAmt As String
        Dim TickNo As String
        Dim TickOrigNo As String
        Dim TickOrigInv As String

        Dim UseType As String

        ''' <summary>
        ''' The file is deleted, then rewritten as 23 comma-joined fields in a fixed order. PayInfo,
        ''' isOrderTxn, UseType and the TK_ and Tick fields are not written, so they do not survive
        ''' a save and load. A field that contains a comma shifts every later field when the file is
        ''' read back.
        ''' </summary>
        Public Sub ToFile(psFile As String)
            If bmBase.FileExists(psFile) Then
                File.Delete(psFile)
            End If
            bmBase.WriteText(Me.TxnType + "," + Me.OrderNo + "," + Me.PayType + "," + Me.ReCheckID + "," + Me.Amt _
                                 + "," + Me.ClientID + "," + Me.ProductName + "," + Me.UserPayNo + "," + Me.BoxStatus _
                                 + "," + Me.BoxDesc + "," + Me.ReturnStatus + "," + Me.ReturnDesc + "," + Me.ErpInfo _
                                 + "," + Me.OrderTime + "," + Me.TotalAmt + "," + Me.DisAmt + "," + Me.RealAmt _
                                 + "," + Me.Remark + "," + Me.RefundID + "," + Me.MultiClient + "," + Me.ReturnCode _
                                 + "," + Me.ReturnMsg + "," + Me.ProdClassNo, psFile, Nothing)

        End Sub

        ''' <summary>
        ''' Fields are read back in the same order that ToFile writes them, using Encoding.Default.
        ''' A missing file leaves every field unchanged, and a file that splits into fewer than 23
        ''' parts raises an index error.
        ''' </summary>
        Public Sub GetString(psFile As String)

            Dim sTmp As String

            If bmBase.FileExists(psFile) Then

                '讀取資料流
                Dim reader As StreamReader = New StreamReader(psFile, Encoding.Default)
                sTmp = reader.ReadToEnd
                reader.Close()

                '分割字串
                Dim arr() As String = Split(sTmp, ",")

                'Put資料到UDT
                Me.TxnType = arr(0)
                Me.OrderNo = arr(1)
                Me.PayType = arr(2)
                Me.ReCheckID = arr(3)
                Me.Amt = arr(4)
                Me.ClientID = arr(5)
                Me.ProductName = arr(6)
                Me.UserPayNo = arr(7)
                Me.BoxStatus = arr(8)
                Me.BoxDesc = arr(9)
                Me.ReturnStatus = arr(10)
                Me.ReturnDesc = arr(11)
                Me.ErpInfo = arr(12)
                Me.OrderTime = arr(13)
                Me.TotalAmt = arr(14)
                Me.DisAmt = arr(15)
                Me.RealAmt = arr(16)
                Me.Remark = arr(17)
                Me.RefundID = arr(18)
                Me.MultiClient = arr(19)
                Me.ReturnCode = arr(20)
                Me.ReturnMsg = arr(21)
                Me.ProdClassNo = arr(22)

            End If

        End Sub
    End Structure

    Private Class TagFans_Point_Respose
        ''' <summary>
        ''' Both points start at 0, so an instance that never has its properties set reads zero
        ''' points.
        ''' </summary>
        Private _Point As Integer = 0
        Private _Amount_Point As Integer = 0

        Public Property Point As Integer
            Get
                Return _Point
            End Get
            Set(ByVal value As Integer)
                _Point = value
            End Set
        End Property

        Public Property Amount_Point As Integer
            Get
                Return _Amount_Point
            End Get
            Set(ByVal value As Integer)
                _Amount_Point = value
            End Set
        End Property
    End Class

    Private Class TagFans_Redeem_Respose
        ''' <summary>
        ''' ID starts as "" and both counts start at 0 until they are set.
        ''' </summary>
        Private _ID As String = ""
        Private _Point As Integer = 0
        Private _Count As Integer = 0

        Public Property ID As String
            Get
                Return _ID
            End Get
            Set(ByVal value As String)
                _ID = value
            End Set
        End Property

        Public Property Point As Integer
            Get
                Return _Point
            End Get
            Set(ByVal value As Integer)
                _Point = value
            End Set
        End Property

        Public Property Count As Integer
            Get
                Return _Count
            End Get
            Set(ByVal value As Integer)
                _Count = value
            End Set
        End Property

    End Class

    '「12CM」的資料結構beg

    '8.3	QueryVIP
    Public Class MILK_QueryVIP_ResponseData
        ''' <summary>
        ''' The strings default to "" and the integers to 0, so properties that are never set read
        ''' those values rather than Nothing.
        ''' </summary>
        Private _ssoUserId As String = ""
        Private _entityId As Integer = 0
        Private _entityType As String = ""
        Private _secretBit As Integer = 0
        Private _userId As String = ""

        Public Property ssoUserId As String
            Get
                Return _ssoUserId
            End Get
            Set(ByVal value As String)
                _ssoUserId = value
            End Set
        End Property

        Public Property entityId As Integer
            Get
                Return _entityId
            End Get
            Set(ByVal value As Integer)
                _entityId = value
            End Set
        End Property

        Public Property entityType As String
            Get
                Return _entityType
            End Get
            Set(ByVal value As String)
                _entityType = value
            End Set
        End Property

        Public Property secretBit As Integer
            Get
                Return _secretBit
            End Get
            Set(ByVal value As Integer)
                _secretBit = value
            End Set
        End Property

        Public Property userId As String
            Get
                Return _userId
            End Get
            Set(ByVal value As String)
                _userId = value
            End Set
        End Property

    End Class

    '       Ticket數量折抵點數互兌
    Public Class MILK_Ticket_Redeem_ResponseData
        ''' <summary>
        ''' This holds one ticket redeem result. The strings default to "", and Points, Quantity,
        ''' TransactionTs and receiverEntityId default to 0.
        ''' </summary>
        Private _ReceiverEntityName As String = ""
        Private _TransactionID As String = ""
        Private _TransactionStatus As String = ""
        Private _TransactionTs As Integer = 0
        Private _MerchantOrderID As String = ""
        Private _TransactionType As String = ""
        Private _Points As Integer = 0
        Private _ssoUserId As String = ""
        Private _receiverEntityId As Integer = 0
        Private _merchantSaleOrderId As String = ""
        Private _Quantity As Integer = 0

        Public Property ReceiverEntityName As String
            Get
                Return _ReceiverEntityName
            End Get
            Set(ByVal value As String)
                _ReceiverEntityName = value
            End Set
        End Property

        Public Property TransactionID As String
            Get
                Return _TransactionID
            End Get
            Set(ByVal value As String)
                _TransactionID = value
            End Set
        End Property

        Public Property TransactionStatus As String
            Get
                Return _TransactionStatus
            End Get
            Set(ByVal value As String)
                _TransactionStatus = value
            End Set
        End Property

        Public Property TransactionTs As Integer
            Get
                Return _TransactionTs
            End Get
            Set(ByVal value As Integer)
                _TransactionTs = value
            End Set
        End Property

        Public Property MerchantOrderID As String
            Get
                Return _MerchantOrderID
            End Get
            Set(ByVal value As String)
                _MerchantOrderID = value
            End Set
        End Property

        Public Property TransactionType As String
            Get
                Return _TransactionType
            End Get
            Set(ByVal value As String)
                _TransactionType = value
            End Set
        End Property

        Public Property Points As Integer
            Get
                Return _Points
            End Get
            Set(ByVal value As Integer)
                _Points = value
            End Set
        End Property

        Public Property ssoUserId As String
            Get
                Return _ssoUserId
            End Get
            Set(ByVal value As String)
                _ssoUserId = value
            End Set
        End Property

        Public Property receiverEntityId As Integer
            Get
                Return _receiverEntityId
            End Get
            Set(ByVal value As Integer)
                _receiverEntityId = value
            End Set
        End Property

        Public Property merchantSaleOrderId As String
            Get
                Return _merchantSaleOrderId
            End Get
            Set(ByVal value As String)
                _merchantSaleOrderId = value
            End Set
        End Property

        Public Property Quantity As Integer
            Get
                Return _Quantity
            End Get
            Set(ByVal value As Integer)
                _Quantity = value
            End Set
        End Property

    End Class

    '          Query Point List
    Public Class MILK_PointData
        ''' <summary>
        ''' This holds one point entry. PointBalance defaults to 0 and the text fields to "".
        ''' </summary>
        Private _MerchantId As String = ""
        Private _PointCode As String = ""
        Private _PointName As String = ""
        Private _PointBalance As Integer = 0
        Private _redeemType As String = ""

        Public Property MerchantId As String
            Get
                Return _MerchantId
            End Get
            Set(ByVal value As String)
                _MerchantId = value
            End Set
        End Property

        Public Property PointCode As String
            Get
                Return _PointCode
            End Get
            Set(ByVal value As String)
                _PointCode = value
            End Set
        End Property

        Public Property PointName As String
            Get
                Return _PointName
            End Get
            Set(ByVal value As String)
                _PointName = value
            End Set
        End Property

        Public Property PointBalance As Integer
            Get
                Return _PointBalance
            End Get
            Set(ByVal value As Integer)
                _PointBalance = value
            End Set
        End Property

        Public Property redeemType As String
            Get
                Return _redeemType
            End Get
            Set(ByVal value As String)
                _redeemType = value
            End Set
        End Property

    End Class

    '  Query Point's Period (DEDUCTPT)
    Partial Public Class MILK_PointPeriod
    End Class
#End Region

End Class
