' Routes requests from the form to several member and payment channels, and returns a short result
' code while the reply text goes back through a ByRef string. Each Call_ function reads a message
' type and comma-separated fields. Several either call their channel class directly or, when that
' class's loaded settings say to use a gateway, wrap the fields in a fixed frame and send it over
' TCP through SendDataToGetway; the first four characters of the reply become the code.
' MILK_GetToken, MILK_Get, MILK_Post and Dofu_Post share one HTTP pattern: they send the body,
' read the reply even when the status is an error, log it and return the raw text. Settings come
' from getIni sections.
Imports System.IO
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Text.RegularExpressions
Imports System.Web

Partial Public Class fmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Upper-cases psMsgType, so matching ignores case, then dispatches to one Nidin call. It
    ''' returns that object's ErrorCode ("0000" on success) or "0001" for an unknown type. It
    ''' returns "" when ErrorSave logs a runtime error such as a missing field.
    ''' </summary>
    Private Function Call_Nidin(psMsgType As String, psMsgIn As String, ByRef psReturnMSG As String) As String
        On Error GoTo ErrorPath
        Call_Nidin = ""
        Dim Nd As New Nidin("")
        ' Fields are used by position, so each type needs enough of them. For example, GETPOINT
        ' reads up to lsMd(4), and an input with four fields raises an index error, which jumps to
        ' ErrorPath.
        Dim lsMd() As String = Split(psMsgIn, ",")
        psMsgType = psMsgType.ToUpper
        Dim vip As Nidin_Shopper = Nothing
        Select Case psMsgType
            Case "VIPQUERY"
                Dim qvipData As Nidin_ShopperResponse
                ' VIPQUERY passes the whole input unsplit rather than a field.
                qvipData = Nd.QueryVIP(psMsgIn)
                If qvipData IsNot Nothing Then
                    If qvipData.shopper IsNot Nothing Then
                        vip = qvipData.shopper
                    End If
                End If
            Case "GETPOINT"
                '新增點數
                Nd.AddPoint(lsMd(1), lsMd(0), lsMd(4), NidinDeliveryTypeEnum.InternalUse, CDec(lsMd(2)), CInt(lsMd(3)))
            Case "VOIDPT"
                '作廢新增的點數
                Nd.VoidPoint(lsMd(0), "")
            Case "USEPOINT"
                '兌換點數
                Nd.ExchangePoint(lsMd(0), CDec(lsMd(2)), CInt(lsMd(3)), CInt(lsMd(1)))
            Case "CANCELPT"
                '作廢兌換點數
                Nd.VoidExchangePoint(CInt(lsMd(0)), "")
            Case "ACCEPTOR"
                '接單
                Nd.AcceptOrder(Convert.ToInt32(ValFS(lsMd(0))), lsMd(1), lsMd(2), LeftFS(lsMd(1), 4))
            Case "REJECTOR"
                '拒單
                Nd.RejectOrder(Convert.ToInt32(ValFS(lsMd(0))), lsMd(1))
            Case "CANCELOR"
                '取消訂單
                Nd.CancelOrder(Convert.ToInt32(ValFS(lsMd(0))), lsMd(1))
            Case Else
                psReturnMSG = "不支援此交易"
                Call_Nidin = "0001"
                GoTo ExitPath
        End Select
        ' Checks the ErrorCode left by whichever call ran above. ACCEPTOR, REJECTOR and CANCELOR
        ' have no case in the success block, so psReturnMSG keeps the value the caller passed in.
        If Nd.ErrorCode <> "0000" Then
            psReturnMSG = Nd.ErrorMessage
            Call_Nidin = Nd.ErrorCode
        Else
            Select Case psMsgType
                Case "VIPQUERY"
                    ' Success reply for VIPQUERY is "User_No,shopper_name,point amount".
                    psReturnMSG = vip.User_No & ","
                    psReturnMSG &= vip.shopper_name & ","
                    psReturnMSG &= vip.Point.User_Point_Amount
                Case "GETPOINT"
                    psReturnMSG = Nd.Response.Order_ID
                Case "VOIDPT"
                    psReturnMSG = "執行成功"
                Case "USEPOINT"
                    ' Success reply for USEPOINT is four comma-joined fields: apply id, discount
                    ' rate, used points and discount amount.
                    psReturnMSG = Nd.Response.Point_Apply_ID & ","
                    psReturnMSG &= Nd.Response.Discount_Rate & ","
                    psReturnMSG &= Nd.Response.Used_Point & ","
                    psReturnMSG &= Nd.Response.Discount_Amt
                Case "CANCELPT"
                    psReturnMSG = "執行成功"
            End Select
            Call_Nidin = Nd.ErrorCode
        End If
' Shared exit point; the error path also returns here, so the result stays at whatever was set
' before the error (initially "").
ExitPath:
        On Error Resume Next
        Exit Function
ErrorPath:
        ErrorSave("Call_Nidin", "")
        GoTo ExitPath
        Resume Next
    End Function

    ''' <summary>
    ''' Loads the MILK web settings, then either frames the input for the gateway or lets a MILK
    ''' instance process it. In both cases it returns a 4-character code and puts the remaining text
    ''' in psReturnMSG.
    ''' </summary>
    Private Function Call_MILK(psMsgType As String, psMsgIn As String, ByRef psReturnMSG As String) As String
        On Error GoTo ErrorPath
        Call_MILK = ""
        ' Must run before UseGateway and the gateway address are read, because those values come
        ' from this load.
        Call MILK.GetWebParam()
        Dim lsErrorCode As String = "XXXX"
        If MILK.UseGateway Then
            ' The filler field is appended before the address check, so it is present only on the
            ' gateway path.
            psMsgIn = psMsgIn & ",_Filler_"
            If MILK.GatewayIP = "" Or MILK.GatewayPort = "" Then
                psReturnMSG = "參數設定錯誤"
                Return "0099"
            Else
                ' Frame layout is channel tag "MILK", then the type through FixLenLeft to 8
                ' characters, then "0000", then the fields.
                Dim lsSendMsg As String = "MILK" & FixLenLeft(psMsgType, 8) & "0000" & psMsgIn
                '直接呼叫到GATEWAY
                psReturnMSG = SendDataToGetway(MILK.GatewayIP, MILK.GatewayPort, lsSendMsg)
                ' The reply is split as code and message. For example, "0000OK" gives code "0000"
                ' and message "OK", and a failed connection gives code "99XX" with the error text
                ' as the message.
                lsErrorCode = LeftFS(psReturnMSG, 4)
                psReturnMSG = Mid(psReturnMSG, 5)
            End If
        Else
            Dim ML As New MILK(gLOGFile, gERRFile)
            lsErrorCode = ML.ProcessMessage(psMsgType, psMsgIn)
            psReturnMSG = ML.ReturnMessage
        End If
        Call_MILK = lsErrorCode
ExitPath:
        On Error Resume Next
        Exit Function
ErrorPath:
        ErrorSave("Call_MILK", "")
        GoTo ExitPath
        Resume Next
    End Function

    ''' <summary>
    ''' Posts a client-credentials form to TokenURL in [MILK]. It returns True only when the HTTP
    ''' call succeeds, and in that case Token is set from the reply's access_token. On any failure
    ''' it returns False and leaves Token unchanged.
    ''' </summary>
    Private Function MILK_GetToken(ByRef Token As String) As Boolean
        Dim lsResponse As String = ""
        Dim lsURL As String = getIni("MILK", "TokenURL")
        Dim lsClient_ID As String = getIni("MILK", "Client_ID")
        Dim lsClient_Secret As String = getIni("MILK", "Client_Secret")
        Dim lsMessage As String = "client_id=" & lsClient_ID & "&client_secret=" & lsClient_Secret & "&scope=points:members points:stores points:orders points:campaign-budgets tickets:members tickets:orders tickets:products&grant_type=client_credentials"
        ' The secret is replaced with asterisks only in the logged copy; the sent bytes keep the
        ' real value.
        WriteLog("送出的訊息:" & vbCrLf & Replace(lsMessage, "client_secret=" & lsClient_Secret, "client_secret=****"))
        Dim arBytes() As Byte = Encoding.UTF8.GetBytes(lsMessage)

        '強制使用TLS1.2
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        Dim Req As WebRequest = WebRequest.Create(lsURL)
        Req.Method = "POST"
        Req.ContentType = "application/x-www-form-urlencoded"
        '送出資料
        Try
            Req.ContentLength = arBytes.Length
            Dim po As Stream = Req.GetRequestStream()
            po.Write(arBytes, 0, arBytes.Length)
            po.Close()
        Catch ex As Exception
            WriteErr(ex, "MILK_GetToken.RequestWrite")
            Return False
        End Try
        Dim MyResponseStream As Stream = Nothing, lbHttpOK As Boolean = False
        '收回資料
        Try
            ' GetResponse throws a WebException for non-success statuses; only a completed success
            ' reaches lbHttpOK = True.
            MyResponseStream = Req.GetResponse().GetResponseStream()
            lbHttpOK = True
        Catch ex As WebException
            If ex.Response Is Nothing Then
                WriteErr(ex, "MILK_GetToken.ResponseRead")
                Return False
            End If
            ' A WebException still carries the error body, so it is read and logged.
            ' lbHttpOK stays False, so Token is not touched.
            MyResponseStream = ex.Response.GetResponseStream()
        Catch ex As Exception
            WriteErr(ex, "MILK_GetToken.ResponseRead")
            Return False
        End Try
        Dim myStreamReader As New StreamReader(MyResponseStream, Encoding.UTF8)
        lsResponse = myStreamReader.ReadToEnd()
        myStreamReader.Close()
        MyResponseStream.Close()
        WriteLog("收到的訊息:" & vbCrLf & Regex.Unescape(lsResponse))
        If lbHttpOK Then
            Dim joToken As JObject = JsonConvert.DeserializeObject(Of JObject)(lsResponse)
            ' If the reply has no access_token, Item yields Nothing and Token becomes Nothing
            ' while the function still returns True.
            Token = CType(joToken.Item("access_token"), String)
        End If
        Return lbHttpOK
    End Function

    ''' <summary>
    ''' Sends a GET with a bearer token to WebUrl plus EndPoint and returns the body. Error-status
    ''' bodies are returned as well, and the result is "" when there is no response at all or when
    ''' the body is the literal "null".
    ''' </summary>
    Private Function MILK_Get(EndPoint As String, Access_Token As String) As String
        Dim lsResponse As String = ""
        Dim lsUrl As String = getIni("MILK", "WebUrl")
        ' Ensures exactly one slash joins base and endpoint: base "api" plus "members" becomes
        ' "api/members", and "api/" is left as is.
        If RightFS(lsUrl, 1) <> "/" Then lsUrl &= "/"
        lsUrl &= EndPoint
        WriteLog("送出的網址:" & vbCrLf & lsUrl)

        '強制使用TLS1.2
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        Dim Req As WebRequest = WebRequest.Create(lsUrl)
        Req.ContentType = "aapplication/json"
        Req.Headers.Add("Authorization", "Bearer " & Access_Token)
        Req.Method = "GET"

        Dim MyResponseStream As Stream = Nothing
        '收回資料
        Try
            MyResponseStream = Req.GetResponse().GetResponseStream()
        Catch ex As WebException
            If ex.Response Is Nothing Then
                WriteErr(ex, "MILK_Get.ResponseRead")
                Return ""
            End If
            MyResponseStream = ex.Response.GetResponseStream()
        Catch ex As Exception
            WriteErr(ex, "MILK_Get.ResponseRead")
            Return ""
        End Try

        Dim myStreamReader As New StreamReader(MyResponseStream, Encoding.UTF8)
        lsResponse = myStreamReader.ReadToEnd()
        myStreamReader.Close()
        MyResponseStream.Close()
        If lsResponse = "null" Then
            lsResponse = ""
        End If
        WriteLog("收到的訊息:" & vbCrLf & Regex.Unescape(lsResponse))
        Return lsResponse
    End Function

    ''' <summary>
    ''' Posts JSON to the order base or the general base, chosen by the first character of EndPoint,
    ''' and returns the reply body. Error-status bodies are returned too, and the result is "" when
    ''' no response arrives.
    ''' </summary>
    Private Function MILK_Post(EndPoint As String, Message As String, Access_Token As String, Optional Seed As String = "") As String
        Dim lsResponse As String = ""
        ' A leading "@" selects the order route. "@orders" drops the "@", uses Order_Url as the
        ' base and sends the Seed and "QC key:token" headers; any other endpoint uses WebUrl and a
        ' Bearer header.
        Dim lsPrefix As String = LeftFS(EndPoint, 1)
        Dim lsOrder_AccessKey As String = getIni("MILK", "Order_AccessKey")
        Dim lsUrl As String
        If lsPrefix = "@" Then
            lsPrefix = "Order"
            EndPoint = Mid(EndPoint, 2)
        Else
            lsPrefix = ""
        End If
        lsUrl = getIni("MILK", "WebUrl")
        If lsPrefix = "Order" Then
            lsUrl = getIni("MILK", "Order_Url")
        End If
        If RightFS(lsUrl, 1) <> "/" Then lsUrl &= "/"
        lsUrl &= EndPoint
        WriteLog("送出的網址:" & vbCrLf & lsUrl)
        WriteLog("送出的訊息:" & vbCrLf & Message)
        Dim arBytes() As Byte = Encoding.UTF8.GetBytes(Message)

        '強制使用TLS1.2
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        Dim Req As WebRequest = WebRequest.Create(lsUrl)
        Req.Method = "POST"
        Req.ContentType = "application/json"
        If lsPrefix = "Order" Then
            Req.Headers.Add("Seed", Seed)
            Req.Headers.Add("Authorization", "QC " & lsOrder_AccessKey & ":" & Access_Token)
            WriteLog("Headers-Seed:" & vbCrLf & Seed)
            ' Only the access key is logged; the token part is masked.
            WriteLog("Headers-Authorization:" & vbCrLf & "QC " & lsOrder_AccessKey & ":****")
        Else
            Req.Headers.Add("Authorization", "Bearer " & Access_Token)
        End If

        '送出資料
        Try
            Req.ContentLength = arBytes.Length
            Dim po As Stream = Req.GetRequestStream()
            po.Write(arBytes, 0, arBytes.Length)
            po.Close()
        Catch ex As Exception
            WriteErr(ex, "MILK_Post.RequestWrite")
        End Try

        Dim MyResponseStream As Stream = Nothing
        '收回資料
        Try
            MyResponseStream = Req.GetResponse().GetResponseStream()
        Catch ex As WebException
            If ex.Response Is Nothing Then
                WriteErr(ex, "MILK_Post.ResponseRead")
                Return ""
            End If
            MyResponseStream = ex.Response.GetResponseStream()
        Catch ex As Exception
            WriteErr(ex, "MILK_Post.ResponseRead")
            Return ""
        End Try
        Dim myStreamReader As New StreamReader(MyResponseStream, Encoding.UTF8)
        lsResponse = myStreamReader.ReadToEnd()
        myStreamReader.Close()
        MyResponseStream.Close()
        WriteLog("收到的訊息:" & vbCrLf & Regex.Unescape(lsResponse))
        Return lsResponse
    End Function


    ''' <summary>
    ''' Unlike Call_Nidin, the type is not upper-cased, so matching is case-sensitive. An unmatched
    ''' type returns the preset "0001" and the preset text.
    ''' </summary>
    Private Function Call_TurnClound(psMsgType As String, psMsgIn As String, ByRef psReturnMSG As String) As String
        On Error GoTo ErrorPath
        Call_TurnClound = ""
        Dim TC As New TurnClound()
        Dim lsReturn As String = "不支援此交易"
        Dim lsRc2 As String = "0001"
        Select Case psMsgType
            Case "VIPQUERY"
                lsRc2 = TC.QueryVIP(psMsgIn, lsReturn)
            Case "SENDTXN"
                lsRc2 = TC.SendTxn(psMsgIn, lsReturn)
            Case "RETURNTX"
                lsRc2 = TC.ReturnTxn(psMsgIn, lsReturn)
        End Select
        psReturnMSG = lsReturn
        Call_TurnClound = lsRc2
ExitPath:
        On Error Resume Next
        Exit Function
ErrorPath:
        ErrorSave("Call_TurnClound", "")
        GoTo ExitPath
        Resume Next
    End Function

    ''' <summary>
    ''' Sends the message through the gateway in the [JHMS] section and returns its 4-character code.
    ''' </summary>
    Private Function Call_JHMS(psMsgType As String, psMsgIn As String, ByRef psReturnMSG As String) As String
        Dim lsGatewayIP As String = getIni("JHMS", "GatewayIP")
        Dim lsGatewayPort As String = getIni("JHMS", "GatewayPortNo")
        If lsGatewayIP = "" Or lsGatewayPort = "" Then
            psReturnMSG = "參數設定錯誤"
            Return "0099"
        End If
        ' Uses the same frame as the other gateway channels, with "JHMS" as the tag, and appends
        ' the filler directly. If either setting is empty, nothing is sent.
        psReturnMSG = SendDataToGetway(lsGatewayIP, lsGatewayPort, "JHMS" & FixLenLeft(psMsgType, 8) & "0000" & psMsgIn & ",_Filler_")
        ' First four characters are the code and the rest is the message, as in the other gateway
        ' callers.
        Call_JHMS = LeftFS(psReturnMSG, 4)
        psReturnMSG = Mid(psReturnMSG, 5)
    End Function

    ''' <summary>
    ''' Opens a TCP connection, sends one message, reads one reply and closes the connection. On
    ''' failure it returns "99XX" followed by translated text, which callers read as code "99XX".
    ''' </summary>
    Private Function SendDataToGetway(IP As String, Port As String, Message As String, Optional TimeOut As Integer = 40) As String

        Dim myTcpClient As New System.Net.Sockets.TcpClient()
        Dim MyNetStream As System.Net.Sockets.NetworkStream
        Dim lsError As String = ""

        '先連線
        If SockConnect(myTcpClient, IP, Port, lsError, TimeOut) = False Then
            ' The client is closed on every exit path, so no socket stays open after a failed
            ' connect or send.
            myTcpClient.Close()
            Return "99XX" & _T("無法連線到雲服務", "")
        End If

        MyNetStream = myTcpClient.GetStream()

        ' lsError receives the reply on success, which is why it, not a separate variable, is
        ' returned below.
        If SockSendRecv(MyNetStream, Message, lsError, "N", 92) = False Then
            myTcpClient.Close()
            Return "99XX" & _T("Send Error", "")
        End If
        myTcpClient.Close()

        '回傳、格式沒有位移
        lsError = Mid(lsError, 13)

        Return lsError
    End Function

    ''' <summary>
    ''' Same flow as Call_MILK, but the gateway frame also carries three UPAY settings before the
    ''' filler, in a fixed order. Without the gateway, DRALETO.UPAY processes the message.
    ''' </summary>
    Private Function Call_UPAY(psMsgType As String, psMsgIn As String, ByRef psReturnMSG As String) As String
        Call UPAY.GetWebParam()
        Dim lsErrorCode As String = "XXXX"
        If UPAY.UseGateway Then
            ' Order matters: SellerMemberUid, ContractNo and SecretKey are appended as extra
            ' trailing fields after the caller's fields.
            psMsgIn = psMsgIn & "," & UPAY.Param("SellerMemberUid")
            psMsgIn = psMsgIn & "," & UPAY.Param("ContractNo")
            psMsgIn = psMsgIn & "," & UPAY.Param("SecretKey")
            psMsgIn = psMsgIn & ",_Filler_"
            If UPAY.GatewayIP = "" Or UPAY.GatewayPort = "" Then
                psReturnMSG = "參數設定錯誤"
                Return "0099"
            Else
                Dim lsSendMsg As String = "UPAY" & FixLenLeft(psMsgType, 8) & "0000" & psMsgIn
                '直接呼叫到GATEWAY
                psReturnMSG = SendDataToGetway(UPAY.GatewayIP, UPAY.GatewayPort, lsSendMsg)
                lsErrorCode = LeftFS(psReturnMSG, 4)
                psReturnMSG = Mid(psReturnMSG, 5)
            End If
        Else
            Dim UP As New DRALETO.UPAY(gLOGFile, gERRFile)
            lsErrorCode = UP.ProcessMessage(psMsgType, psMsgIn)
            psReturnMSG = UP.ReturnMessage
        End If
        Return lsErrorCode
    End Function

    ''' <summary>
    ''' Same gateway-or-direct flow as the other channels; in gateway mode the SPPT token is
    ''' appended as one extra field before the filler.
    ''' </summary>
    Private Function Call_SPPT(psMsgType As String, psMsgIn As String, ByRef psReturnMSG As String) As String
        Call SPPT.GetWebParam()
        Dim lsErrorCode As String = "XXXX"
        If SPPT.UseGateway Then
            psMsgIn = psMsgIn & "," & SPPT.Token
            psMsgIn = psMsgIn & ",_Filler_"
            If SPPT.GatewayIP = "" Or SPPT.GatewayPort = "" Then
                psReturnMSG = "參數設定錯誤"
                Return "0099"
            Else
                Dim lsSendMsg As String = "SPPT" & FixLenLeft(psMsgType, 8) & "0000" & psMsgIn
                '直接呼叫到GATEWAY
                psReturnMSG = SendDataToGetway(SPPT.GatewayIP, SPPT.GatewayPort, lsSendMsg)
                lsErrorCode = LeftFS(psReturnMSG, 4)
                psReturnMSG = Mid(psReturnMSG, 5)
            End If
        Else
            Dim C As New DRALETO.SPPT(gLOGFile, gERRFile)
            lsErrorCode = C.ProcessMessage(psMsgType, psMsgIn)
            psReturnMSG = C.ReturnMessage
        End If
        Return lsErrorCode
    End Function

    ''' <summary>
    ''' Same gateway-or-direct flow; SPPH adds no extra fields, only the filler.
    ''' </summary>
    Private Function Call_SPPH(psMsgType As String, psMsgIn As String, ByRef psReturnMSG As String) As String
        Call SPPH.GetWebParam()
        Dim lsErrorCode As String = "XXXX"
        If SPPH.UseGateway Then
            psMsgIn = psMsgIn & ",_Filler_"
            If SPPH.GatewayIP = "" Or SPPH.GatewayPort = "" Then
                psReturnMSG = "參數設定錯誤"
                Return "0099"
            Else
                Dim lsSendMsg As String = "SPPH" & FixLenLeft(psMsgType, 8) & "0000" & psMsgIn
                '直接呼叫到GATEWAY
                psReturnMSG = SendDataToGetway(SPPH.GatewayIP, SPPH.GatewayPort, lsSendMsg)
                lsErrorCode = LeftFS(psReturnMSG, 4)
                psReturnMSG = Mid(psReturnMSG, 5)
            End If
        Else
            Dim C As New DRALETO.SPPH(gLOGFile, gERRFile)
            lsErrorCode = C.ProcessMessage(psMsgType, psMsgIn)
            psReturnMSG = C.ReturnMessage
        End If
        Return lsErrorCode
    End Function

    ''' <summary>
    ''' Same gateway-or-direct flow; MerchantCode and then ApiKey are appended as two extra fields
    ''' before the filler.
    ''' </summary>
    Private Function Call_SPPC(psMsgType As String, psMsgIn As String, ByRef psReturnMSG As String) As String
        Call SPPC.GetWebParam()
        Dim lsErrorCode As String = "XXXX"
        If SPPC.UseGateway Then
            psMsgIn = psMsgIn & "," & SPPC.MerchantCode
            psMsgIn = psMsgIn & "," & SPPC.ApiKey
            psMsgIn = psMsgIn & ",_Filler_"
            If SPPC.GatewayIP = "" Or SPPC.GatewayPort = "" Then
                psReturnMSG = "參數設定錯誤"
                Return "0099"
            Else
                Dim lsSendMsg As String = "SPPC" & FixLenLeft(psMsgType, 8) & "0000" & psMsgIn
                '直接呼叫到GATEWAY
                psReturnMSG = SendDataToGetway(SPPC.GatewayIP, SPPC.GatewayPort, lsSendMsg)
                lsErrorCode = LeftFS(psReturnMSG, 4)
                psReturnMSG = Mid(psReturnMSG, 5)
            End If
        Else
            Dim C As New DRALETO.SPPC(gLOGFile, gERRFile)
            lsErrorCode = C.ProcessMessage(psMsgType, psMsgIn)
            psReturnMSG = C.ReturnMessage
        End If
        Return lsErrorCode
    End Function

    ''' <summary>
    ''' Signs, escapes or encrypts psMsgIn by subtype. Returns "0000", or "9999" for an unknown
    ''' subtype or a failed encryption.
    ''' </summary>
    Private Function Call_Encrypt(psMsgType As String, psMsgIn As String, ByRef psReturnMSG As String) As String
        Dim lsRC As String
        Dim SubTXID As String = psMsgType.ToUpper
        Select Case SubTXID
            Case "HMAC_MD5"
                ' Expects "data,key". With fewer than two fields the index error is not handled
                ' here and reaches the caller.
                Dim lsMd() As String = Split(psMsgIn, ",")
                psReturnMSG = HMAC_MD5(lsMd(0), lsMd(1))
                psReturnMSG = HttpUtility.UrlEncode(psReturnMSG)
                lsRC = "0000"
            Case "URL_ENCD"
                ' EscapeUriString percent-encodes spaces and non-ASCII text but leaves characters
                ' such as & and = as they are.
                psReturnMSG = Uri.EscapeUriString(psMsgIn)
                lsRC = "0000"
            Case "TRD_QRCD"
                Dim lsMd() As String = Split(psMsgIn, ",")
                Dim SignName As String = lsMd(0)
                Dim lsAPIKEY As String = lsMd(1)
                Dim lsSign As String = HMAC_MD5(SignName, lsAPIKEY)
                lsSign = HttpUtility.UrlEncode(lsSign)
                WriteLog("驗證碼:" & lsSign)
                Dim lsContent As String = "https://service.12cm.com.tw/cp/ellarex?" & SignName
                ' Only the base URL with SignName is escaped. The signature was already
                ' UrlEncoded, so it is appended afterwards to avoid encoding it twice.
                lsContent = Uri.EscapeUriString(lsContent) & "&k=" & lsSign
                WriteLog("QRCode的內容:" & lsContent)
                psReturnMSG = lsContent
                lsRC = "0000"
            Case "AES_CBC"
                Dim lsKey As String = getIni("AES", "KEY")
                Dim lsIV As String = getIni("AES", "IV")
                ' A "64" prefix marks the key and IV settings as Base64. The prefix is removed
                ' from the data, and the key and IV are decoded to UTF-8 text; for example,
                ' "64hello" encrypts "hello". Without the prefix, all three are used as given.
                Dim lsDataType As String = LeftFS(psMsgIn, 2)
                WriteLog("KEY:****")
                WriteLog("IV:" & lsIV)
                If lsDataType = "64" Then
                    psMsgIn = Mid(psMsgIn, 3)
                    lsKey = Encoding.UTF8.GetString(Convert.FromBase64String(lsKey))
                    lsIV = Encoding.UTF8.GetString(Convert.FromBase64String(lsIV))
                End If
                WriteLog("要加密的字串:" & psMsgIn)
                WriteLog("加密的KEY:****")
                WriteLog("加密的IV:" & lsIV)
                psReturnMSG = Encrypt_AES_Base64(psMsgIn, lsKey, lsIV)
                WriteLog("加密的結果:" & psReturnMSG)
                ' UrlEncode keeps an empty result empty, so the failure check below still sees it.
                psReturnMSG = HttpUtility.UrlEncode(psReturnMSG)
                WriteLog("urlencode的結果:" & psReturnMSG)
                lsRC = "0000"
                ' EncryptAES gives nothing for a key or IV of the wrong length.
                If psReturnMSG = "" Then
                    psReturnMSG = "加密失敗"
                    lsRC = "9999"
                End If
            Case Else
                psReturnMSG = "不支援此種加密規格"
                lsRC = "9999"
        End Select
        Return lsRC
    End Function

    ''' <summary>
    ''' Sends three fields as a small JSON object and returns "0000" with the reply's URL when
    ''' result is true. It returns "0099" with a message for a missing, non-JSON or failed reply.
    ''' </summary>
    Private Function Call_DoFu(psMsgType As String, psMsgIn As String, ByRef psReturnMSG As String) As String
        Dim lsRc As String
        Dim lsMd() As String = Split(psMsgIn, ",")

        Dim lsRetrunStr As String = ""
        Dim lsMessage As String = ""
        ' Any text CVDate accepts in field 1 is normalised to yyyy-MM-dd. Unparseable text throws,
        ' and with no handler here the error reaches the caller.
        Dim ServiceDate As String = Format(CVDate(lsMd(1)), "yyyy-MM-dd")
        ' The JSON is built by hand with QuotDStr quoting each key and value: p1 is field 0, p2 is
        ' the date and p3 is field 2.
        lsMessage = "{"
        lsMessage &= QuotDStr("p1") & ":" & QuotDStr(lsMd(0)) & ","
        lsMessage &= QuotDStr("p2") & ":" & QuotDStr(ServiceDate) & ","
        lsMessage &= QuotDStr("p3") & ":" & QuotDStr(lsMd(2)) & "}"

        lsRetrunStr = Dofu_Post(lsMessage)
        Dim Result As Dofu_Respons = Nothing
        Try
            Result = JsonConvert.DeserializeObject(Of Dofu_Respons)(lsRetrunStr)
        Catch ex As Exception
            WriteErr(ex, "Call_DoFu")
        End Try

        ' No reply, or one that is not JSON, leaves Result as Nothing.
        If Result Is Nothing Then
            psReturnMSG = "伺服器未回傳有效資料"
            lsRc = "0099"
        ElseIf Result.result = True Then
            psReturnMSG = Result.URL
            lsRc = "0000"
        Else
            ' A reply with result false is parsed again as a generic object to read its "error"
            ' member; a missing member gives Nothing as the message.
            Dim joToken As JObject = JsonConvert.DeserializeObject(Of JObject)(lsRetrunStr)
            psReturnMSG = CType(joToken.Item("error"), String)
            lsRc = "0099"
        End If

        Return lsRc
    End Function

    ''' <summary>
    ''' Posts to the [DOFU] WebUrl with a trailing slash added and no endpoint, and returns the
    ''' body. Error-status bodies are returned too, and the result is "" when no response arrives.
    ''' It does not set SecurityProtocol itself, so it uses whatever process-wide value is in
    ''' effect.
    ''' </summary>
    Private Function Dofu_Post(Message As String) As String
        Dim lsResponse As String = ""
        Dim lsURL As String = getIni("DOFU", "WebUrl")
        If RightFS(lsURL, 1) <> "/" Then lsURL &= "/"
        WriteLog("送出的網址:" & vbCrLf & lsURL)
        WriteLog("送出的訊息:" & vbCrLf & Message)
        Dim arBytes() As Byte = Encoding.UTF8.GetBytes(Message)

        Dim Req As WebRequest = WebRequest.Create(lsURL)
        Req.Method = "POST"
        Req.ContentType = "application/x-www-form-urlencoded; charset=utf-8"
        '送出資料
        Try
            Req.ContentLength = arBytes.Length
            Dim po As Stream = Req.GetRequestStream()
            po.Write(arBytes, 0, arBytes.Length)
            po.Close()
        Catch ex As Exception
            ' A failed write is only logged; execution still goes on to request a response.
            WriteErr(ex, "DOFU_Post.RequestWrite")
        End Try
        Dim MyResponseStream As Stream = Nothing
        '收回資料
        Try
            MyResponseStream = Req.GetResponse().GetResponseStream()
        Catch ex As WebException
            If ex.Response Is Nothing Then
                WriteErr(ex, "DOFU_Post.ResponseRead")
                Return ""
            End If
            MyResponseStream = ex.Response.GetResponseStream()
        Catch ex As Exception
            WriteErr(ex, "DOFU_Post.ResponseRead")
            Return ""
        End Try
        Dim myStreamReader As New StreamReader(MyResponseStream, Encoding.UTF8)
        lsResponse = myStreamReader.ReadToEnd()
        myStreamReader.Close()
        MyResponseStream.Close()
        WriteLog("收到的訊息:" & vbCrLf & Regex.Unescape(lsResponse))
        Return lsResponse
    End Function

End Class
