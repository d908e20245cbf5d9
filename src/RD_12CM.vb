' Bridges point-of-sale requests to a remote membership, points and voucher web API over HTTPS
' with bearer tokens. GetWebParam reads the settings once into Shared fields, and Shared
' properties expose them, so every instance uses the same URLs and tokens. ProcessMessage splits a
' comma-separated input and picks the endpoint by message type. It builds a query string or
' hand-assembled JSON and sends it through SendData_Get, SendData_Post or SendData_Delete. Each
' sender reports whether the HTTP call succeeded and hands back the raw body; ProcessMessage
' deserializes that body into the nested response classes, returns a status code and leaves the
' detail text in ReturnMessage.
Imports System.Web
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.Security.Cryptography
Imports Newtonsoft.Json

Public Class RD_12CM
    Implements IWebService
    ''' <summary>
    ''' Section name used for every getIni lookup in GetWebParam.
    ''' </summary>
    Private Const TKAPID As String = "12CM"
    Dim _logFile As String = ""
    Dim _errFile As String = ""
    ''' <summary>
    ''' Detail text from the last ProcessMessage call, read back through ReturnMessage; most
    ''' branches overwrite it, so read it before the next call.
    ''' </summary>
    Dim _returnMessage As String = ""
    ''' <summary>
    ''' Being Shared, these hold one copy for the whole process and are filled by GetWebParam; until
    ''' it runs, tokens and IDs are blank and ProcessMessage falls back to the trailing fields of
    ''' MsgIn.
    ''' </summary>
    Private Shared mToken As String = ""
    Private Shared mTKToken As String = ""
    Private Shared mUrl As String = ""
    Private Shared mTKUrl As String = ""
    Private Shared mES_Url As String = ""
    Private Shared mES_Secret As String = ""
    Private Shared mUseGateway As String = ""
    Private Shared mGatewayIP As String = ""
    Private Shared mGatewayPort As String = ""
    Private Shared mStoreID As String = ""
    Private Shared mPOSID As String = ""
    ''' <summary>
    ''' Loads all settings from the 12CM section and must be called before ProcessMessage; calling
    ''' it again replaces the values for every instance at once.
    ''' </summary>
    Public Shared Sub GetWebParam()
        mToken = getIni(TKAPID, "Token")
        mTKToken = getIni(TKAPID, "TKToken")
        mUrl = getIni(TKAPID, "WebUrl")
        ' A trailing slash is added when missing, so ProcessMessage can append paths such as
        ' api/pos/member directly.
        If RightFS(mUrl, 1) <> "/" Then mUrl += "/"
        mTKUrl = getIni(TKAPID, "TKWebUrl")
        If RightFS(mTKUrl, 1) <> "/" Then mTKUrl += "/"
        mES_Url = getIni(TKAPID, "ESWebUrl")
        If RightFS(mES_Url, 1) <> "/" Then mES_Url += "/"
        mES_Secret = getIni(TKAPID, "SecretES")
        mPOSID = getIni(TKAPID, "POSID")
        mStoreID = getIni(TKAPID, "StoreID")
        mUseGateway = getIni(TKAPID, "UseGateway")
        mGatewayPort = getIni(TKAPID, "GatewayPortNo")
        mGatewayIP = getIni(TKAPID, "GatewayIP")
        ' Gateway address and port fall back to the PARAM section when the 12CM section leaves
        ' them blank.
        If mGatewayIP = "" Then
            mGatewayIP = getIni("PARAM", "GatewayIP")
        End If
        If mGatewayPort = "" Then
            mGatewayPort = getIni("PARAM", "Port")
        End If
    End Sub
    ''' <summary>
    ''' Key matching ignores case; the ES URL and secret have no key here, and any unknown key
    ''' yields an empty string.
    ''' </summary>
    Public Shared ReadOnly Property Param(Key As String) As String
        Get
            Select Case Key.ToLower
                Case "token"
                    Param = mToken
                Case "tktoken"
                    Param = mTKToken
                Case "url"
                    Param = mUrl
                Case "tkurl"
                    Param = mTKUrl
                Case "gatewayport"
                    Param = mGatewayPort
                Case "usegateway"
                    Param = mUseGateway
                Case "gatewayip"
                    Param = mGatewayIP
                Case "posid"
                    Param = mPOSID
                Case "storeid"
                    Param = mStoreID
                Case Else
                    Param = ""
            End Select
        End Get
    End Property
    Public Shared ReadOnly Property Url() As String
        Get
            Url = mUrl
        End Get
    End Property
    Public Shared ReadOnly Property ES_Url() As String
        Get
            ES_Url = mES_Url
        End Get
    End Property
    Public Shared ReadOnly Property ES_Secret() As String
        Get
            ES_Secret = mES_Secret
        End Get
    End Property
    Public Shared ReadOnly Property TKUrl() As String
        Get
            TKUrl = mTKUrl
        End Get
    End Property
    Public Shared ReadOnly Property Token() As String
        Get
            Token = mToken
        End Get
    End Property
    Public Shared ReadOnly Property TKToken() As String
        Get
            TKToken = mTKToken
        End Get
    End Property
    Public Shared ReadOnly Property POSID() As String
        Get
            POSID = mPOSID
        End Get
    End Property

    Public Shared ReadOnly Property StoreID() As String
        Get
            StoreID = mStoreID
        End Get
    End Property
    Public Shared ReadOnly Property GatewayIP() As String
        Get
            GatewayIP = mGatewayIP
        End Get
    End Property
    Public Shared ReadOnly Property GatewayPort() As String
        Get
            GatewayPort = mGatewayPort
        End Get
    End Property
    ''' <summary>
    ''' Only "Y" in either letter case enables the gateway; a blank or any other value gives False.
    ''' </summary>
    Public Shared ReadOnly Property UseGateway() As Boolean
        Get
            If mUseGateway.ToUpper = "Y" Then
                UseGateway = True
            Else
                UseGateway = False
            End If
        End Get
    End Property
    Sub New(LogFile As String, ErrFile As String)
        _logFile = LogFile
        _errFile = ErrFile
    End Sub
    ''' <summary>
    ''' Each SendData method installs this as the process-wide ServicePointManager callback before
    ''' sending.
    ''' </summary>
    Private Function ValidateServerCertificate(ByVal sender As Object, ByVal certification As X509Certificate, ByVal chain As X509Chain,
                                             ByVal sslPolicyErrors As SslPolicyErrors) As Boolean
        ' This returns True only when there are no SSL policy errors, so the
        ' server certificate must still validate.
        Return sslPolicyErrors = SslPolicyErrors.None
    End Function
    ''' <summary>
    ''' MsgIn is comma-separated with request data first, and its tail carries fallbacks counted
    ''' from the end: Length-2 is the token, Length-3 the store ID and Length-4 the POS ID, each
    ''' used when the matching setting is blank. The result is "0000" on success, "0099" with the
    ''' server's message, "9002" ("9001" for SENDTK) on an empty reply, or "XXXX" for an unknown
    ''' type.
    ''' </summary>
    Public Function ProcessMessage(MsgType As String, MsgIn As String) As String Implements IWebService.ProcessMessage
        ' Because the input is split on commas, no field can hold a comma itself; for example
        ' "0912345678,,tok,x" gives four fields, and the token fallback Length-2 picks index 2,
        ' "tok".
        Dim aryMsgIn = Split(MsgIn, ",")
        Dim msgSend As String = ""
        Dim msgRet As String = ""
        Dim webURL As String = ""
        ' The type is trimmed and upper-cased, so " queryvip" and "QueryVIP" select the same
        ' branch.
        Select Case Trim(MsgType.ToUpper)
            Case "QUERYVIP" '呼叫介面, 查詢手機號碼是否有註冊會員
                ' Field 0 is the phone; the trailing fields stay out of the URL.
                msgSend = "phone=" & HttpUtility.UrlEncode(aryMsgIn(0)) '號碼,LINE ID
                ' Inside SendData_Get this becomes Url & "api/pos/member?phone=..." with the
                ' encoded number.
                webURL = Url & "api/pos/member"
                Dim sendToken As String = Token
                If sendToken = "" Then
                    sendToken = aryMsgIn(aryMsgIn.Length - 2)
                End If
                Dim IsOk As Boolean = SendData_Get(webURL, sendToken, msgSend, msgRet)
                ' An empty msgRet means no body came back, which includes a connection failure
                ' with no response, because the senders then leave ReturnMsg as it was.
                If msgRet = "" Then
                    _returnMessage = "伺服器沒有回傳資料"
                    Return "9002"
                End If
                ' IsOk is False when the server answered with an HTTP error status, and that body
                ' is read as an error object for its message.
                If IsOk = False Then
                    Dim objText As RD_12CM_Error_Message
                    objText = JsonConvert.DeserializeObject(Of RD_12CM_Error_Message)(msgRet)
                    _returnMessage = objText.message
                    Return "0099"
                Else
                    Dim objText As RD_12CM_VIP_Respone, Result As String
                    objText = JsonConvert.DeserializeObject(Of RD_12CM_VIP_Respone)(msgRet)
                    ' ReturnMessage becomes
                    ' "user_name,member_card_name,points,total_amount,status", with the two
                    ' numeric fields passed through ValFS first.
                    Result = objText.data.member_infos.user_name
                    Result &= "," & objText.data.member_infos.member_card_name
                    Result &= "," & ValFS(objText.data.member_infos.mps_card_points) '總點數
                    Result &= "," & ValFS(objText.data.member_infos.total_amount) '已累加購物金
                    Result &= "," & objText.data.member_infos.status
                    _returnMessage = Result
                End If
                Return "0000"
            Case "ADDPOINT" '新增點數
                webURL = Url & "api/pos/mps-card-send-point"
                Dim sendToken As String = Token
                If sendToken = "" Then
                    sendToken = aryMsgIn(aryMsgIn.Length - 2)
                End If
                Dim sendStoreID = StoreID
                If sendStoreID = "" Then
                    sendStoreID = aryMsgIn(aryMsgIn.Length - 3)
                End If
                ' The JSON is built by concatenation: text fields go through QuotDStr, while
                ' amount, unit_price and quantity are inserted raw, so the caller must supply them
                ' as valid JSON number text.
                msgSend = "{" & QuotDStr("data") & ":[{"
                msgSend &= QuotDStr("store_open_id") & ":" & QuotDStr(sendStoreID)
                msgSend &= "," & QuotDStr("phone_number") & ":" & QuotDStr(aryMsgIn(0)) '電話
                msgSend &= "," & QuotDStr("amount") & ":" & aryMsgIn(1) '交易金額
                msgSend &= "," & QuotDStr("note") & ":" & QuotDStr(aryMsgIn(2)) '備註
                msgSend &= "," & QuotDStr("details") & ":["
                ' Field 3 lists products separated by "|", each as name@unit_price@quantity; for
                ' example "Tea@35@2|Cake@60@1" yields two detail objects. Every item needs all
                ' three parts, and names cannot contain "@" or "|".
                Dim aryDetail = Split(aryMsgIn(3), "|")
                For cc = 0 To aryDetail.Length - 1
                    Dim strDetail = aryDetail(cc)
                    ' The separator goes between objects, never before the first one.
                    If cc > 0 Then msgSend &= ","
                    Dim aryProduct = Split(strDetail, "@")
                    msgSend &= "{" & QuotDStr("product_name") & ":" & QuotDStr(aryProduct(0))
                    msgSend &= "," & QuotDStr("unit_price") & ":" & aryProduct(1)
                    msgSend &= "," & QuotDStr("quantity") & ":" & aryProduct(2)
                    msgSend &= "}"
                Next
                msgSend &= "]"
                msgSend &= "}]}"
                Dim IsOk As Boolean = SendData_Post(webURL, sendToken, msgSend, msgRet)
                If msgRet = "" Then
                    _returnMessage = "伺服器沒有回傳資料"
                    Return "9002"
                End If
                ' An HTTP success whose body lacks the case-sensitive text "successfully" is
                ' reported as "0000" with ReturnMessage "0", without reading any point data.
                If IsOk And msgRet.Contains("successfully") = False Then
                    _returnMessage = "0"
                    Return "0000"
                End If
                If IsOk = False Then
                    Dim objText As RD_12CM_Error_Message
                    objText = JsonConvert.DeserializeObject(Of RD_12CM_Error_Message)(msgRet)
                    _returnMessage = objText.message
                    Return "0099"
                End If
                ' Otherwise the body is read as point data, and ReturnMessage becomes
                ' "point,amount_id".
                Dim objT As RD_12CM_Point_Response
                objT = JsonConvert.DeserializeObject(Of RD_12CM_Point_Response)(msgRet)
                _returnMessage = objT.data.point & "," & objT.data.amount_id
                Return "0000"
            Case "DEDUCTPT"
                '扣除點數
                webURL = Url & "api/pos/mps-card-deduct-point"
                Dim sendToken2 As String = Token
                If sendToken2 = "" Then
                    sendToken2 = aryMsgIn(aryMsgIn.Length - 2)
                End If
                Dim sendStoreID = StoreID
                If sendStoreID = "" Then
                    sendStoreID = aryMsgIn(aryMsgIn.Length - 3)
                End If
                msgSend = "{" & QuotDStr("data") & ":[{"
                msgSend &= QuotDStr("store_open_id") & ":" & QuotDStr(sendStoreID)
                msgSend &= "," & QuotDStr("phone_number") & ":" & QuotDStr(aryMsgIn(0)) '電話
                ' point is inserted unquoted, like the ADDPOINT amount.
                msgSend &= "," & QuotDStr("point") & ":" & aryMsgIn(1) '交易點數
                msgSend &= "}]}"
                Dim IsOk As Boolean = SendData_Post(webURL, sendToken2, msgSend, msgRet)
                If msgRet = "" Then
                    _returnMessage = "伺服器沒有回傳資料"
                    Return "9002"
                End If
                ' The body is parsed before the checks, so its message can be returned on the
                ' failure path and the success path alike.
                Dim objT As RD_12CM_Error_Message = JsonConvert.DeserializeObject(Of RD_12CM_Error_Message)(msgRet)
                ' Here the match ignores case, and a reply without "successfully" turns an HTTP
                ' success into "0099".
                If IsOk And msgRet.ToLower.Contains("successfully") = False Then
                    IsOk = False
                End If
                If IsOk = False Then
                    _returnMessage = objT.message
                    Return "0099"
                End If
                _returnMessage = objT.message
                Return "0000"
            Case "QUERYTK" '查詢購物金批號
                ' The voucher branches use the TK URL and TK token rather than Url and Token.
                ' QUERYTK sends field 0 as batch_token and returns batch_uuid, the key that
                ' REDEEMTK sends from its own field 0.
                webURL = TKUrl & "pos_gateway/api/query-redeem-batch"
                Dim sendToken2 As String = TKToken
                If sendToken2 = "" Then
                    sendToken2 = aryMsgIn(aryMsgIn.Length - 2)
                End If
                Dim sendStoreID = StoreID
                If sendStoreID = "" Then
                    sendStoreID = aryMsgIn(aryMsgIn.Length - 3)
                End If
                Dim sendPOSID = POSID
                If sendPOSID = "" Then
                    sendPOSID = aryMsgIn(aryMsgIn.Length - 4)
                End If
                msgSend = "{" & QuotDStr("batch_token") & ":" & QuotDStr(aryMsgIn(0))
                msgSend &= "," & QuotDStr("store_open_id") & ":" & QuotDStr(sendStoreID)
                msgSend &= "," & QuotDStr("pos_mac_uid") & ":" & QuotDStr(sendPOSID)
                msgSend &= "}"
                Dim IsOk As Boolean = SendData_Post(webURL, sendToken2, msgSend, msgRet)
                If msgRet = "" Then
                    _returnMessage = "伺服器沒有回傳資料"
                    Return "9002"
                End If
                Dim objText As RD_12CM_TKQuery_Response = JsonConvert.DeserializeObject(Of RD_12CM_TKQuery_Response)(msgRet)
                ' The outcome comes from data.success in the body rather than from IsOk, which
                ' relies on every reply, error ones included, carrying a data object.
                If objText.data.success = False Then
                    _returnMessage = objText.data.message
                    Return "0099"
                End If
                _returnMessage = objText.data.batch_uuid
                Return "0000"
            Case "REDEEMTK" '抵用
                webURL = TKUrl & "pos_gateway/api/execute-redeem-batch"
                Dim sendToken2 As String = TKToken
                If sendToken2 = "" Then
                    sendToken2 = aryMsgIn(aryMsgIn.Length - 2)
                End If
                Dim sendStoreID = StoreID
                If sendStoreID = "" Then
                    sendStoreID = aryMsgIn(aryMsgIn.Length - 3)
                End If
                Dim sendPOSID = POSID
                If sendPOSID = "" Then
                    sendPOSID = aryMsgIn(aryMsgIn.Length - 4)
                End If
                msgSend = "{" & QuotDStr("batch_uuid") & ":" & QuotDStr(aryMsgIn(0))
                msgSend &= "," & QuotDStr("store_open_id") & ":" & QuotDStr(sendStoreID)
                msgSend &= "," & QuotDStr("pos_mac_uid") & ":" & QuotDStr(sendPOSID)
                msgSend &= "}"
                Dim IsOk As Boolean = SendData_Post(webURL, sendToken2, msgSend, msgRet)
                If msgRet = "" Then
                    _returnMessage = "伺服器沒有回傳資料"
                    Return "9002"
                End If
                Dim objText As RD_12CM_TKRedeem_Response = JsonConvert.DeserializeObject(Of RD_12CM_TKRedeem_Response)(msgRet)
                If objText.data.success = False Then
                    _returnMessage = objText.data.message
                    Return "0099"
                End If
                _returnMessage = ""
                ' Each detail becomes term_id@voucher_hash_id@redeem_type@quantity, and entries
                ' are comma-joined; two vouchers give something like "T1@h1@1@2,T2@h2@2@1".
                For Each objDet In objText.data.details
                    If _returnMessage <> "" Then _returnMessage &= ","
                    _returnMessage &= objDet.term_id
                    _returnMessage &= "@" & objDet.voucher_hash_id
                    _returnMessage &= "@" & objDet.redeem_type
                    _returnMessage &= "@" & ValFS(objDet.redeem_quantity)
                Next
                Return "0000"
            Case "REFUNDTK" 'Part 1
                '退貨用的 Part 1
                webURL = TKUrl & "pos_gateway/api/reverse-redeem"
                Dim sendToken2 As String = TKToken
                If sendToken2 = "" Then
                    sendToken2 = aryMsgIn(aryMsgIn.Length - 2)
                End If
                Dim sendStoreID = StoreID
                If sendStoreID = "" Then
                    sendStoreID = aryMsgIn(aryMsgIn.Length - 3)
                End If
                Dim sendPOSID = POSID
                If sendPOSID = "" Then
                    sendPOSID = aryMsgIn(aryMsgIn.Length - 4)
                End If
                ' Fields 0 to 3 are phone, type, voucher hash and deduct count; type and
                ' deduct_count are inserted unquoted.
                msgSend = "{" & QuotDStr("phone_number") & ":" & QuotDStr(aryMsgIn(0))
                msgSend &= "," & QuotDStr("type") & ":" & aryMsgIn(1)
                msgSend &= "," & QuotDStr("voucher_hash_id") & ":" & QuotDStr(aryMsgIn(2))
                msgSend &= "," & QuotDStr("deduct_count") & ":" & aryMsgIn(3)
                msgSend &= "," & QuotDStr("store_open_id") & ":" & QuotDStr(sendStoreID)
                msgSend &= "," & QuotDStr("pos_mac_uid") & ":" & QuotDStr(sendPOSID)
                msgSend &= "}"
                Dim IsOk As Boolean = SendData_Post(webURL, sendToken2, msgSend, msgRet)
                If msgRet = "" Then
                    _returnMessage = "伺服器沒有回傳資料"
                    Return "9002"
                End If
                Dim objText As RD_12CM_TKRefund_Response = JsonConvert.DeserializeObject(Of RD_12CM_TKRefund_Response)(msgRet)
                If objText.data.success = False Then
                    _returnMessage = objText.data.message
                    Return "0099"
                End If
                _returnMessage = objText.data.message
                Return "0000"
            Case "VOIDTXN" '回退交易
                ' Field 0 is appended as the last path segment without encoding, so it must be
                ' URL-safe as given.
                webURL = Url & "api/web/amounts/" & aryMsgIn(0)
                Dim sendToken As String = Token
                If sendToken = "" Then
                    sendToken = aryMsgIn(aryMsgIn.Length - 2)
                End If
                ' The reply lands in msgSend through the ByRef parameter, and the outcome is
                ' decided from that body alone: success false in it leads to "0099".
                SendData_Delete(webURL, sendToken, msgSend)
                If msgSend = "" Then
                    _returnMessage = "伺服器沒有回傳資料"
                    Return "9002"
                End If
                ' This reply is parsed at top level, with success and message not wrapped in data.
                Dim objT As RD_12CM_TKRefund_Data = JsonConvert.DeserializeObject(Of RD_12CM_TKRefund_Data)(msgSend)
                If objT.success = False Then
                    _returnMessage = objT.message
                    Return "0099"
                End If
                _returnMessage = objT.message
                Return "0000"
            Case "SENDTK" '發送購物金 用 MPS
                ' The store-name segment from field 1 is added after ES_Url, and ES_Secret serves
                ' as the bearer token.
                webURL = ES_Url
                If RightFS(webURL, 1) <> "/" Then webURL &= "/"
                webURL &= aryMsgIn(1) '分店名稱
                Dim sendToken As String = ES_Secret
                If sendToken = "" Then
                    sendToken = aryMsgIn(aryMsgIn.Length - 2)
                End If
                Dim sendStoreID = StoreID
                If sendStoreID = "" Then
                    sendStoreID = aryMsgIn(aryMsgIn.Length - 3)
                End If
                ' phone_numbers is a one-element array holding field 0.
                msgSend = "{" & QuotDStr("phone_numbers") & ":" & "[" & QuotDStr(aryMsgIn(0)) & "]"
                msgSend &= "," & QuotDStr("store_open_id") & ":" & QuotDStr(sendStoreID)
                msgSend &= "}"
                Dim IsOk As Boolean = SendData_Post(webURL, sendToken, msgSend, msgRet)
                ' An empty reply gives "9001" here, not "9002". An HTTP error gives "0099" with the
                ' server's message; any other body returns "0000".
                If msgRet = "" Then
                    _returnMessage = "伺服器沒有回傳資料"
                    Return "9001"
                End If
                If IsOk = False Then
                    _returnMessage = JsonConvert.DeserializeObject(Of RD_12CM_Error_Message)(msgRet).message
                    Return "0099"
                End If
                ' Success sets no detail, so ReturnMessage keeps whatever an earlier call left in
                ' it.
                Return "0000"
            ' Unknown types clear ReturnMessage and fall through to "XXXX".
            Case Else
                _returnMessage = ""
        End Select
        Return "XXXX"
    End Function
    Public ReadOnly Property ReturnMessage() As String Implements IWebService.ReturnMessage
        Get
            ReturnMessage = _returnMessage
        End Get
    End Property
    ''' <summary>
    ''' Posts SendMsg as UTF-8 JSON with a bearer token. A normal reply returns True with the body
    ''' in ReturnMsg. On an HTTP error status the WebException still carries a response, so its body
    ''' is read and False is returned. With no response at all, ReturnMsg is left as passed and
    ''' False is returned.
    ''' </summary>
    Private Function SendData_Post(WebUrl As String, Token As String, SendMsg As String, ByRef ReturnMsg As String) As Boolean
        Dim responseJson As String = ""
        Dim bytes As Byte() = {}
        WriteLog("送出的網址:" & vbCrLf & WebUrl)
        WriteLog("送出的訊息:" & vbCrLf & SendMsg)
        bytes = System.Text.Encoding.UTF8.GetBytes(SendMsg)
        '按照官方給的,加入這1行
        System.Net.ServicePointManager.ServerCertificateValidationCallback = New RemoteCertificateValidationCallback(AddressOf ValidateServerCertificate)
        System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        Dim req As WebRequest = WebRequest.Create(WebUrl)
        req.Method = "POST"
        req.ContentType = "application/json"
        req.Headers.Add("Authorization", "Bearer " & Token)
        Try
            ' A failure while writing the body is only logged; the code still goes on to ask for a
            ' response.
            req.ContentLength = bytes.Length
            Dim os As Stream = req.GetRequestStream()
            os.Write(bytes, 0, bytes.Length)
            os.Close()
        Catch ex As Exception
            WriteErr(ex, "RD_12CM.SendData_Post.RequestWrite")
        End Try
        Dim IsOK As Boolean = False
        Dim ServerStream As Stream = Nothing
        Try
            ServerStream = req.GetResponse().GetResponseStream()
            IsOK = True
        Catch wex As WebException
            If wex.Response Is Nothing Then
                WriteErr(wex, "RD_12CM.SendData_Post.ResponseRead")
                Return False
            End If
            ServerStream = wex.Response.GetResponseStream()
        Catch ex As Exception
            WriteErr(ex, "RD_12CM.SendData_Post.ResponseRead")
            Return False
        End Try
        Dim sr As New StreamReader(ServerStream, System.Text.Encoding.UTF8)
        responseJson = sr.ReadToEnd()
        sr.Close()
        ServerStream.Close()
        ' The logged copy is unescaped and URL-decoded for reading, while ReturnMsg receives the
        ' raw body.
        WriteLog("收到的訊息:" & vbCrLf & HttpUtility.UrlDecode(Regex.Unescape(responseJson)))
        ReturnMsg = responseJson
        Return IsOK
    End Function
    ''' <summary>
    ''' Follows the same flow as SendData_Post but writes no body, so only the URL and the
    ''' Authorization header reach the server.
    ''' </summary>
    Private Function SendData_Delete(WebUrl As String, Token As String, ByRef ReturnMsg As String) As Boolean
        Dim responseJson As String = ""
        WriteLog("送出的網址:" & vbCrLf & WebUrl)
        '按照官方給的,加入這1行
        System.Net.ServicePointManager.ServerCertificateValidationCallback = New RemoteCertificateValidationCallback(AddressOf ValidateServerCertificate)
        System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        Dim req As WebRequest = WebRequest.Create(WebUrl)
        req.Method = "DELETE"
        req.ContentType = "application/json"
        req.Headers.Add("Authorization", "Bearer " & Token)
        Dim IsOK As Boolean = False
        Dim ServerStream As Stream = Nothing
        Try
            ServerStream = req.GetResponse().GetResponseStream()
            IsOK = True
        Catch wex As WebException
            If wex.Response Is Nothing Then
                WriteErr(wex, "RD_12CM.SendData_Delete.ResponseRead")
                Return False
            End If
            ServerStream = wex.Response.GetResponseStream()
        Catch ex As Exception
            WriteErr(ex, "RD_12CM.SendData_Delete.ResponseRead")
            Return False
        End Try
        Dim sr As New StreamReader(ServerStream, System.Text.Encoding.UTF8)
        responseJson = sr.ReadToEnd()
        sr.Close()
        ServerStream.Close()
        WriteLog("收到的訊息:" & vbCrLf & HttpUtility.UrlDecode(Regex.Unescape(responseJson)))
        ReturnMsg = responseJson
        Return IsOK
    End Function
    ''' <summary>
    ''' SendMsg must already be an encoded query string, because it is appended after "?". Unlike
    ''' the POST and DELETE senders, this one sets a 30-second timeout.
    ''' </summary>
    Private Function SendData_Get(WebUrl As String, Token As String, SendMsg As String, ByRef ReturnMsg As String) As Boolean
        Dim responseJson As String = ""
        Dim sendUrl = WebUrl & "?" & SendMsg
        WriteLog("送出的網址:" & vbCrLf & sendUrl)
        '按照官方給的,加入這1行
        System.Net.ServicePointManager.ServerCertificateValidationCallback = New RemoteCertificateValidationCallback(AddressOf ValidateServerCertificate)
        System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        Dim uriAPI = New System.Uri(sendUrl)
        Dim req As WebRequest = WebRequest.Create(sendUrl)
        CType(req, HttpWebRequest).KeepAlive = True
        CType(req, HttpWebRequest).Timeout = 30000 '30秒
        Dim reqGet As HttpWebRequest = CType(req, HttpWebRequest)
        CType(req, HttpWebRequest).Headers.Add("Authorization", "Bearer " & Token & "")
        reqGet.Method = "GET"
        Dim IsOK As Boolean = False
        Dim ServerStream As Stream = Nothing
        Try
            ' Status handling matches SendData_Post: True for a normal reply, False with the body
            ' for an HTTP error, and False with ReturnMsg untouched when no response arrives.
            ServerStream = req.GetResponse().GetResponseStream()
            IsOK = True
        Catch wex As WebException
            If wex.Response Is Nothing Then
                WriteErr(wex, "TD_12CM.SendData_Get.ResponseRead")
                Return False
            End If
            ServerStream = wex.Response.GetResponseStream()
        Catch ex As Exception
            WriteErr(ex, "TD_12CM.SendData_Get.ResponseRead")
            Return False
        End Try
        Dim sr As New StreamReader(ServerStream, System.Text.Encoding.UTF8)
        responseJson = sr.ReadToEnd()
        sr.Close()
        ServerStream.Close()
        WriteLog("收到的訊息:" & vbCrLf & HttpUtility.UrlDecode(Regex.Unescape(responseJson)))
        ReturnMsg = responseJson
        Return IsOK
    End Function

    ''' <summary>
    ''' Shapes for Json.NET deserialization: members are matched to JSON keys by name, and a key
    ''' absent from the reply leaves the declared default, such as an empty string.
    ''' </summary>
    Public Class RD_12CM_VIP_Respone
        Public Property data As RD_12CM_VIP_Data
    End Class
    Public Class RD_12CM_VIP_Data
        Public Property member_infos As RD_12CM_Member_Info
    End Class
    ''' <summary>
    ''' line_id and period_amount are deserialized but not placed in the QUERYVIP result.
    ''' </summary>
    Public Class RD_12CM_Member_Info
        Public Property user_name As String = ""
        Public Property line_id As String = ""
        Public Property total_amount As String = ""
        Public Property period_amount As String = ""
        Public Property status As String = ""
        Public Property mps_card_points As String = ""
        Public Property member_card_name As String = ""
    End Class

    Public Class RD_12CM_Error_Response
        Public Property data As RD_12CM_Error_Message
    End Class
    ''' <summary>
    ''' Several branches read failure bodies into this type and take only message.
    ''' </summary>
    Public Class RD_12CM_Error_Message
        Public Property message As String = ""
    End Class

    Public Class RD_12CM_Point_Response
        Public Property data As RD_12CM_Point_Data
    End Class
    ''' <summary>
    ''' ADDPOINT reports point and amount_id from here.
    ''' </summary>
    Public Class RD_12CM_Point_Data
        Public Property message As String = ""
        Public Property point As String = ""
        Public Property amount As String = ""
        Public Property amount_id As String = ""
    End Class

    Public Class RD_12CM_TKQuery_Response
        Public Property data As RD_12CM_Batcn_Data
    End Class
    ''' <summary>
    ''' success decides the QUERYTK outcome, and batch_uuid is its result.
    ''' </summary>
    Public Class RD_12CM_Batcn_Data
        Public Property success As Boolean
        Public Property batch_uuid As String
        Public Property message As String
    End Class

    Public Class RD_12CM_TKRedeem_Response
        Public Property data As RD_12CM_TKRedeem_Data
    End Class
    Public Class RD_12CM_TKRedeem_Data
        Public Property success As Boolean
        Public Property message As String
        Public Property details As List(Of RD_12CM_TKRedeem_Detail)
    End Class
    ''' <summary>
    ''' Only term_id, voucher_hash_id, redeem_type and redeem_quantity go into the REDEEMTK result.
    ''' </summary>
    Public Class RD_12CM_TKRedeem_Detail
        Public Property redeem_type As String = ""
        Public Property redeem_quantity As String = ""
        Public Property voucher_hash_id As String = ""
        Public Property name As String = ""
        Public Property term_id As String = ""
        Public Property coupon_type As String = ""
        Public Property type_name As String = ""
    End Class

    Public Class RD_12CM_TKRefund_Response
        Public Property data As RD_12CM_TKRefund_Data
    End Class
    ''' <summary>
    ''' Serves both inside data for REFUNDTK and as the whole body for VOIDTXN.
    ''' </summary>
    Public Class RD_12CM_TKRefund_Data
        Public Property success As Boolean
        Public Property message As String
    End Class
End Class
