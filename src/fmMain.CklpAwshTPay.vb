' Sends payment, refund and query requests to three external services and returns each outcome as
' a four-character code, with a readable result passed back through a ByRef argument. Call_CKLP
' builds a signed form body, posts it through CKLP_Post and reads the JSON reply with CKLP_Parse
' into a UDT_CKLP record. Call_AWSH posts an XML message through AWSH_Post, and Call_TPay either
' frames a message for a configured gateway or hands it to a TPAY object. Most routines send
' errors to ErrorSave and leave through ExitProc, so the caller gets the "XXXX" default or
' whatever was already set. A timer shows the clock and ends the program on its tenth tick.
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json

Partial Public Class fmMain
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' psMsgIn is comma-separated: the amount comes first, then the QR code for PAYMENT or the
    ''' transaction id for REFUND, and for PAYMENT an optional third field. A result of "0000" means
    ''' success, and psReturnMSG then holds "txnid,channel,status" for a payment or the refund
    ''' transaction id for a refund.
    ''' </summary>
    Private Function Call_CKLP(psMsgType As String _
          , psMsgIn As String _
          , ByRef psReturnMSG As String) As String
        On Error GoTo ErrHand
        Dim ls_ErrorCode As String = "XXXX"

        Dim luData As UDT_CKLP = Nothing
        ' The trimmed, upper-cased type picks both the branch below and the fields CKLP_Parse
        ' fills, so "payment " is treated as "PAYMENT".
        luData.MsgType = psMsgType.Trim.ToUpper

        Dim ls_StoreID As String = getIni("CKLP", "StoreID")
        Dim ls_StoreNo As String = getIni("CKLP", "StoreNo")
        Dim ls_Secret As String = getIni("CKLP", "Secret")
        Dim ls_WebURL As String = getIni("CKLP", "WEBURL")

        ' Makes sure exactly one slash comes before the appended endpoint, so a base of "api"
        ' becomes "api/scanPay".
        If RightFS(ls_WebURL, 1) <> "/" Then ls_WebURL = ls_WebURL & "/"

        ' The order number is the store number followed by a 12-digit timestamp, so two payments
        ' from one store within the same second get the same number.
        luData.TranNo = ls_StoreNo & Format(Now, "yyMMddHHmmss")
        Dim lsData() As String = Split(psMsgIn, ",")
        ' Splitting an empty string gives a single empty element, so the amount becomes "" here; a
        ' missing second field fails on lsData(1) and returns "XXXX" through ErrHand.
        luData.Amt = lsData(0)

        Dim ls_Send As String = ""
        Dim ls_Token As String = ""

        Select Case luData.MsgType
            Case "PAYMENT"
                Dim ls_SourceLine As String = ""

                luData.QRCode = lsData(1)
                ' The third field is optional, and only a value that upper-cases to exactly "Y"
                ' adds the channel parameter below.
                If UBound(lsData) > 1 Then ls_SourceLine = UCase(lsData(2))

                ' The token is the upper-case SHA256 hex of store id, order number, amount, "TWD"
                ' and the secret, joined by commas, and these are the same values sent in the
                ' body, so any change to one must be made to both.
                ls_Token = ls_StoreID & "," & luData.TranNo & "," & luData.Amt & ",TWD," & ls_Secret
                ls_Token = basCrypt.SHA256(ls_Token).ToUpper

                ls_WebURL = ls_WebURL & "scanPay"
                WriteLog("URL=" & ls_WebURL)

                ls_Send = "store_id=" & ls_StoreID & "&" _
                & "order_no=" & luData.TranNo & "&"

                If ls_SourceLine = "Y" Then ls_Send = ls_Send & "channel=linepay&"

                ls_Send = ls_Send _
                  & "qrcode=" & luData.QRCode & "&" _
                  & "amount=" & luData.Amt & "&currency=TWD&" _
                  & "token=" & ls_Token

            Case "REFUND"
                luData.TxnID = lsData(1)

                ' The refund token covers only the transaction id, the amount and the secret.
                ls_Token = luData.TxnID & "," & luData.Amt & "," & ls_Secret
                ls_Token = basCrypt.SHA256(ls_Token).ToUpper

                ls_WebURL = ls_WebURL & "order/refund"
                WriteLog("URL= " & ls_WebURL)

                ls_Send = "transaction_id=" & luData.TxnID & "&" _
                  & "amount=" & luData.Amt & "&token=" & ls_Token

            ' Unsupported types skip the request entirely and return "XXXX".
            Case Else
                psReturnMSG = "本功能還未支援:" & msMsgType
                GoTo ExitProc
        End Select

        WriteLog("Send=" & ls_Send)
        Dim ls_Return As String = CKLP_Post(ls_WebURL, ls_Send)
        WriteLog("Return=" & ls_Return)

        ' CKLP_Parse fills luData by reference; its return value is ignored and success is decided
        ' only by ReturnCode.
        CKLP_Parse(ls_Return, luData)
        ' ReturnCode was fitted to four characters in CKLP_Parse, so it can be compared with
        ' "0000" here; on failure the service's own code and message are returned instead.
        If luData.ReturnCode <> "0000" Then
            psReturnMSG = luData.ReturnMsg
            ls_ErrorCode = luData.ReturnCode
        Else
            Select Case luData.MsgType
                Case "PAYMENT"
                    psReturnMSG = luData.TxnID & "," & luData.Channel & "," & luData.Status
                Case "REFUND"
                    psReturnMSG = luData.RefundTxnID
            End Select
            ls_ErrorCode = luData.ReturnCode
        End If

ExitProc:
        On Error Resume Next
        Return ls_ErrorCode

ErrHand:
        ErrorSave("Call_CKLP", "")
        Resume ExitProc
        Resume Next
    End Function

    ''' <summary>
    ''' Posts a UTF-8 form body and returns the UTF-8 response after URL-decoding it; on error it
    ''' returns the function's own unassigned value, which is Nothing.
    ''' </summary>
    Private Function CKLP_Post(psEndPoint As String _
          , psSendMsg As String) As String
        On Error GoTo ErrHand
        Dim ls_Result As String = ""

        ' This setting applies to the whole process, so it also covers the later requests made by
        ' AWSH_Post and TPAY_Post.
        System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12

        Dim loWeb As Net.WebRequest
        loWeb = Net.WebRequest.Create(psEndPoint)
        loWeb.Method = "POST"

        Dim lsData As String = psSendMsg

        Dim bdata As Byte() = System.Text.Encoding.UTF8.GetBytes(lsData)

        loWeb.ContentType = "application/x-www-form-urlencoded;charset=UTF-8"
        ' The length is the UTF-8 byte count, not the character count, so a Chinese character adds
        ' three bytes.
        loWeb.ContentLength = bdata.Length

        Dim loWriteStream As IO.Stream = loWeb.GetRequestStream
        loWriteStream.Write(bdata, 0, bdata.Length)
        loWriteStream.Close()

        Dim loResStream As IO.Stream
        Dim loReader As IO.StreamReader
        Dim lsResponse As String

        Dim loResp As Net.WebResponse = loWeb.GetResponse
        Console.WriteLine(CType(loResp, Net.HttpWebResponse).StatusDescription)

        loResStream = loResp.GetResponseStream
        loReader = New IO.StreamReader(loResStream, System.Text.Encoding.UTF8)
        lsResponse = loReader.ReadToEnd
        loReader.Close()
        loResp.Close()

        ls_Result = lsResponse
        ' Decoding runs on the whole JSON text, so every "+" in the reply becomes a space and any
        ' %xx sequence becomes its character.
        ls_Result = System.Web.HttpUtility.UrlDecode(ls_Result, System.Text.Encoding.UTF8)
        Return ls_Result

ExitProc:
        On Error Resume Next
        Return CKLP_Post

ErrHand:
        ErrorSave("CKLP_Post", "")
        Resume ExitProc
        Resume Next
    End Function

    ''' <summary>
    ''' A reply without a "data" object makes the inner lookup fail on Nothing, which jumps to
    ''' ErrHand and leaves only the return code and message filled.
    ''' </summary>
    Private Function CKLP_Parse(psMsg As String _
          , ByRef puData As UDT_CKLP) As String
        On Error GoTo ErrHand
        Dim LoResp As JObject = JsonConvert.DeserializeObject(Of JObject)(psMsg)
        puData.ReturnCode = LoResp("return_code")
        ' Fitted to four characters so that Call_CKLP can compare it with "0000".
        puData.ReturnCode = FixLenRightWith0(puData.ReturnCode, 4)
        puData.ReturnMsg = LoResp("return_message")

        Select Case puData.MsgType
            Case "PAYMENT"
                puData.TxnID = LoResp("data")("transaction_id")
                puData.Channel = LoResp("data")("channel_name")
                puData.Status = LoResp("data")("order_status")
            Case "REFUND"
                puData.RefundTxnID = LoResp("data")("refund_transaction_id")
        End Select
        Return puData.ReturnCode

ExitProc:
        On Error Resume Next
        Return CKLP_Parse

ErrHand:
        ErrorSave("CKLP_Parse", "")
        Resume ExitProc
        Resume Next
    End Function

    ''' <summary>
    ''' Counts timer ticks so that Timer1_Tick can end the program after a fixed number of them.
    ''' </summary>
    Dim miTickCount As Integer
    Private Sub fmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        InitForm()
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        Dim ls_Time As String = Format(Now, "HH:mm:ss")
        lblMode.Text = ls_Time

        miTickCount = miTickCount + 1
        ' The tenth tick pushes the count past 9, and End then stops the whole process at once
        ' without the normal form closing.
        If miTickCount > 9 Then End
    End Sub

    Private Sub cmdExit_Click(sender As Object, e As EventArgs) Handles cmdExit.Click
        End
    End Sub

    ''' <summary>
    ''' For QUERY it builds an XML message, posts it as the form field messageProcessor and only
    ''' logs the reply; the result stays "XXXX" because the reply is never parsed into luTKInfo.
    ''' </summary>
    Private Function Call_AWSH(psMsgType As String _
          , psMsgIn As String _
          , ByRef psReturnMSG As String) As String
        On Error GoTo ErrHand
        Dim luTKInfo As UDT_TKINFO
        luTKInfo.ErrorCode = "XXXX"
        luTKInfo.ErrorMsg = ""
        luTKInfo.Status = ""
        luTKInfo.Price = ""
        luTKInfo.AuthCode = ""

        Dim ls_ErrorCode As String = "XXXX"
        Dim ls_Result As String
        Dim ls_Send As String

        Select Case msMsgType
            Case "QUERY"
                ' The Chr codes build the XML declaration, written with angle brackets, quotes and
                ' question marks, in front of the aws_wrs element.
                ls_Send = "messageProcessor=" & Chr(60) & "?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "UTF-8" & Chr(34) & " standalone=" & Chr(34) & "no" & Chr(34) & Chr(63) & Chr(62)
                ls_Send = ls_Send & " <aws_wrs>"
                ls_Send = ls_Send & "<msg_typ>0500</msg_typ> <process_cod>004090</process_cod>"
                ls_Send = ls_Send & "<stan>0000</stan>"
                ls_Send = ls_Send & "<timestamp>2017-06-19 17:50:00</timestamp>"
                ls_Send = ls_Send & "<db_usr>web_user</db_usr>"
                ls_Send = ls_Send & "<hotel_cod>01</hotel_cod>"
                ls_Send = ls_Send & "<batch_nos>0</batch_nos>"
                ls_Send = ls_Send & "<mac></mac>"
                ls_Send = ls_Send & "<username>sample_user</username>"
                ls_Send = ls_Send & "<password>PASSWORD_PLACEHOLDER</password>"
                ls_Send = ls_Send & "<machine_nam>TEST</machine_nam>"
                ls_Send = ls_Send & "<ip_address>203.0.113.10</ip_address>"
                ls_Send = ls_Send & "</aws_wrs>"

                Dim ls_EndPoint As String = getIni("AWSH", "WebURL")
                ' An empty WebURL setting falls back to a fixed endpoint.
                If ls_EndPoint = "" Then ls_EndPoint = "http://203.0.113.10/aws4wrs/MessageService"
                ls_Result = AWSH_Post(ls_EndPoint, ls_Send)
                WriteLog("GOTK_GetInfo:" & ls_Result)

                ' Returns from inside the Select, so psReturnMSG is left untouched on this path.
                Return luTKInfo.ErrorCode
            Case Else
                psReturnMSG = "本功能還未支援:" & msMsgType
        End Select


ExitProc:
        On Error Resume Next
        Return ls_ErrorCode

ErrHand:
        ErrorSave("Call_AWSH", "")
        Resume ExitProc
        Resume Next
    End Function

    ''' <summary>
    ''' Works like CKLP_Post but without setting the TLS protocol, without a charset in the content
    ''' type and without URL-decoding; it echoes the body to the console.
    ''' </summary>
    Private Function AWSH_Post(psEndPoint As String _
        , psSendMsg As String) As String
        On Error GoTo ErrHand
        Dim ls_Result As String = ""

        Dim loWeb As Net.WebRequest
        loWeb = Net.WebRequest.Create(psEndPoint)
        loWeb.Method = "POST"

        Dim lsData As String = psSendMsg

        Dim bdata As Byte() = System.Text.Encoding.UTF8.GetBytes(lsData)

        loWeb.ContentType = "application/x-www-form-urlencoded"
        loWeb.ContentLength = bdata.Length

        Dim loWriteStream As IO.Stream = loWeb.GetRequestStream
        loWriteStream.Write(bdata, 0, bdata.Length)
        loWriteStream.Close()

        Dim loResStream As IO.Stream
        Dim loReader As IO.StreamReader
        Dim lsResponse As String

        Dim loResp As Net.WebResponse = loWeb.GetResponse
        Console.WriteLine(CType(loResp, Net.HttpWebResponse).StatusDescription)

        loResStream = loResp.GetResponseStream
        loReader = New IO.StreamReader(loResStream, System.Text.Encoding.UTF8)
        lsResponse = loReader.ReadToEnd
        Console.WriteLine(lsResponse)

        loReader.Close()
        loResStream.Close()
        loResp.Close()

        ls_Result = lsResponse
        Return ls_Result

ExitProc:
        On Error Resume Next
        Return AWSH_Post

ErrHand:
        ErrorSave("AWSH_Post", "")
        Resume ExitProc
        Resume Next
    End Function

    ''' <summary>
    ''' With a gateway, the configured fields are appended to psMsgIn and a framed message is sent;
    ''' otherwise TPAY.ProcessMessage does the work and its ReturnMessage becomes psReturnMSG.
    ''' </summary>
    Private Function Call_TPay(psMsgType As String _
             , psMsgIn As String _
             , ByRef psReturnMSG As String) As String
        On Error GoTo ErrHand
        Dim ls_ErrorCode As String = "XXXX"

        Dim lo_TPAY As New TPAY(gLOGFile, gERRFile)
        Dim ls_Result As String = "XXXX"
        If lo_TPAY.UseGateway = True Then
            '將最後移除的參數放回去送走
            psMsgIn = psMsgIn & "," & lo_TPAY.AcqBank
            psMsgIn = psMsgIn & "," & lo_TPAY.TerminalID
            psMsgIn = psMsgIn & "," & lo_TPAY.MerchantID
            psMsgIn = psMsgIn & "," & lo_TPAY.VerifyParam
            psMsgIn = psMsgIn & "," & lo_TPAY.StoreNo
            psMsgIn = psMsgIn & "," & lo_TPAY.DesKey
            ' Values are appended in a fixed order, so the receiving side reads them by position
            ' after the caller's own fields.
            psMsgIn = psMsgIn & ",_Filler_"

            ' Returns "0099" before anything is sent if either the gateway IP or the port setting
            ' is empty.
            If lo_TPAY.GatewayIP = "" Or lo_TPAY.GatewayPort = "" Then
                psReturnMSG = "參數設定錯誤"
                Return "0099"
            End If

            ' The frame is "TPAY", then the type fitted by FixLenLeft to width 8, then "0000",
            ' then the comma-separated data.
            Dim ls_SendMsg = "TPAY" & FixLenLeft(psMsgType, 8) & "0000" & psMsgIn
            psReturnMSG = SendDataToGetway(lo_TPAY.GatewayIP, lo_TPAY.GatewayPort, ls_SendMsg, 40)

            ' The first four characters of the reply are the code and the rest is the message, so
            ' "0000OK" yields "0000" and "OK".
            ls_Result = LeftFS(psReturnMSG, 4)
            psReturnMSG = Mid(psReturnMSG, 5)
        Else
            ls_Result = lo_TPAY.ProcessMessage(psMsgType, psMsgIn)
            psReturnMSG = lo_TPAY.ReturnMessage
        End If
        ls_ErrorCode = ls_Result

ExitProc:
        On Error Resume Next
        Return ls_ErrorCode

ErrHand:
        ErrorSave("Call_TPay", "")
        Resume ExitProc
        Resume Next
    End Function

    ''' <summary>
    ''' The base URL comes from the WebUrl setting, with a slash added if needed, or when that is
    ''' empty from a default picked by CheckIDE; psEndPoint is then appended to it.
    ''' </summary>
    Private Function TPAY_Post(psEndPoint As String _
              , psSendMsg As String) As String
        On Error GoTo ErrHand
        Dim ls_Result As String = ""

        Dim ls_WebUrl As String = getIni("TPAY", "WebUrl")
        If ls_WebUrl = "" Then

            If CheckIDE() Then
                ' 從TDD Debug
                ls_WebUrl = "https://www.focas-test.fisc.com.tw/FOCAS_WS/API20/V1/FISCII/"
            Else
                ' 從APP執行
                ls_WebUrl = "https://www.focas.fisc.com.tw/FOCAS_WS/API20/V1/FISCII/"
            End If
        Else
            If RightFS(ls_WebUrl, 1) <> "/" Then ls_WebUrl = ls_WebUrl & "/"
        End If

        ls_WebUrl = ls_WebUrl & psEndPoint

        Dim lsMsg As String = "送出的訊息:" & vbCrLf & psSendMsg & vbCrLf
        WriteLog(lsMsg)

        System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12

        Dim loResStream As IO.Stream = Nothing
        Dim bData As Byte() = System.Text.Encoding.UTF8.GetBytes(psSendMsg)

        Dim loHttpWeb As Net.HttpWebRequest = TryCast(Net.WebRequest.Create(ls_WebUrl), Net.HttpWebRequest)
        loHttpWeb.Method = "POST"
        ' Waits up to 60 seconds for the response.
        loHttpWeb.Timeout = 60000
        loHttpWeb.ContentType = "application/xml"    ' 設定內容類型
        loHttpWeb.ContentLength = bData.Length       ' 設定內容長度
        loHttpWeb.UserAgent = "Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.1; SV1; .NET CLR 1.1.4322; .NET CLR 2.0.50727)"

        ' 寫出傳送資料
        loResStream = loHttpWeb.GetRequestStream
        loResStream.Write(bData, 0, bData.Length)
        loResStream.Flush()
        loResStream.Close()

        '讀取傳回資料
        Dim loResp As Net.HttpWebResponse = TryCast(loHttpWeb.GetResponse(), Net.HttpWebResponse)
        Dim loResponse As IO.Stream = loResp.GetResponseStream
        Dim loReader As IO.StreamReader = New IO.StreamReader(loResponse, System.Text.Encoding.UTF8)
        Dim lsResponse As String = loReader.ReadToEnd

        lsMsg = "收到的訊息:" & vbCrLf & lsResponse
        WriteLog(lsMsg)

        ' On any error ls_Result keeps its "" default, because ExitProc returns ls_Result rather
        ' than the function name.
        ls_Result = System.Web.HttpUtility.UrlDecode(lsResponse, System.Text.Encoding.UTF8)

ExitProc:
        On Error Resume Next
        Return ls_Result

ErrHand:
        ErrorSave("TPAY_Post", "")
        Resume ExitProc
        Resume Next
    End Function

    ''' <summary>
    ''' On Error Resume Next covers the whole body, so a missing element or bad XML skips just that
    ''' assignment and parsing continues, leaving the earlier field values in place.
    ''' </summary>
    Private Function TPAY_Parse(psMessage As String _
          , ByRef puData As UDT_TPay) As String
        On Error Resume Next
        Dim xmlDoc As New Xml.XmlDocument
        ' With no resolver, the document loads without fetching any external DTDs or entities it
        ' refers to.
        xmlDoc.XmlResolver = Nothing
        xmlDoc.LoadXml(psMessage)

        Dim xmlObjects As Xml.XmlElement
        xmlObjects = xmlDoc.DocumentElement

        puData.ReturnCode = xmlObjects("responseCode").InnerText
        ' Any code other than "0000" goes to TPAY_ErrorParse, and none of the card or trace fields
        ' are read.
        If puData.ReturnCode <> "0000" Then
            TPAY_ErrorParse(puData)
            Return puData.ReturnCode
        End If

        puData.CardNumber = xmlObjects("cardNumber").InnerText
        puData.OrderNumber = xmlObjects("orderNumber").InnerText
        puData.SRRN = xmlObjects("srrn").InnerText
        puData.SystemDateTime = xmlObjects("systemDateTime").InnerText
        puData.LocalDate = xmlObjects("localDate").InnerText
        puData.LocalTime = xmlObjects("localTime").InnerText
        puData.TraceNumber = xmlObjects("traceNumber").InnerText

        ' 2017.01.31新增查詢後處理
        puData.OrgTxnData = xmlObjects("orgTxnData").InnerText
        ' The caller must set TxnType before the call; only QUERY reads the original transaction,
        ' which is a JSON object held inside orgTxnData.
        If puData.TxnType = "QUERY" Then
            If puData.OrgTxnData <> "" Then
                Dim LoResp As JObject = JsonConvert.DeserializeObject(Of JObject)(puData.OrgTxnData)
                Dim ls_tag10 As String = LoResp("tag10")
                ' Any other tag10 value overwrites the date, time, trace and srrn fields with tags
                ' 04 to 08 of the original transaction.
                If ls_tag10 = "8" Then
                    ' 退貨
                    puData.ReturnFlag = "Y"
                    puData.OrgSRRN = LoResp("tag08")
                    puData.OrgOrderNo = puData.OrderNumber
                Else
                    puData.ReturnFlag = ""
                    puData.SystemDateTime = LoResp("tag04")
                    puData.TraceNumber = LoResp("tag05")
                    puData.LocalTime = LoResp("tag06")
                    puData.LocalDate = LoResp("tag07")
                    puData.SRRN = LoResp("tag08")

                End If
            Else
                ' A query with empty orgTxnData is reported as X902 even though responseCode was
                ' "0000".
                puData.ReturnCode = "X902"
                puData.ReturnMsg = "沒有原始交易資料"
            End If
        End If

        Return puData.ReturnCode

ExitProc:
        On Error Resume Next
        Return CStr(puData.ReturnCode)

ErrHand:
        ErrorSave("TPAY_Parse", "")
        Resume ExitProc
        Resume Next
    End Function


End Class
