' Bridges a caller's comma-separated transaction messages to a member and order web API over
' HTTPS, and turns the JSON replies back into comma-separated strings. GetWebParam must run first:
' it loads the shared base URL, bearer token and gateway settings that every instance and every
' request read. ProcessMessage dispatches on the message type, builds either a query string or a
' JSON body by hand, and sends it through S123_Get or S123_Post. It deserializes the reply into
' one of the nested reply classes and leaves the flattened result in ReturnMessage. Its return
' value is a status code: "0000" when a reply was parsed, "9002" for an empty reply, "9003" for an
' unknown type.
Imports System.Net
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports Newtonsoft
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Text
Imports System.Web
Imports System.IO
Imports System.Text.RegularExpressions

Public Class ORG1
    Implements IWebService

    ''' <summary>
    ''' Section name in the settings file for this service's own keys; the gateway keys fall back to
    ''' the "PARAM" section.
    ''' </summary>
    Const TKAPID As String = "ORG1"
    ''' <summary>
    ''' Shared settings, filled only by GetWebParam and read by every instance; until it runs they
    ''' are empty, so the request URLs would hold only the endpoint path.
    ''' </summary>
    Private Shared mUrl As String = ""
    Private Shared mBearerToken As String = ""
    Private Shared mUseGateway As String = ""
    Private Shared mGatewayPort As String = ""
    Private Shared mGatewayIP As String = ""

    ''' <summary>
    ''' Reloads all shared settings from the settings file; call again after the file changes,
    ''' because nothing else refreshes them.
    ''' </summary>
    Public Shared Sub GetWebParam()
        mBearerToken = getIni(TKAPID, "BearerToken")
        mUrl = getIni(TKAPID, "WebUrl")
        If RightFS(mUrl, 1) <> "/" Then
            mUrl = mUrl + "/"
        End If
        mUseGateway = getIni(TKAPID, "UseGateway")
        mGatewayPort = getIni(TKAPID, "GatewayPortNo")
        mGatewayIP = getIni(TKAPID, "GatewayIP")
        ' An empty gateway IP or port in this service's section falls back to the general PARAM
        ' section's GatewayIP and Port values.
        If mGatewayIP = "" Then
            mGatewayIP = getIni("PARAM", "GatewayIP")
        End If
        If mGatewayPort = "" Then
            mGatewayPort = getIni("PARAM", "Port")
        End If
    End Sub

    ''' <summary>
    ''' Case-insensitive lookup of the shared settings by name, so "Token", "TOKEN" and "token" all
    ''' return the bearer token; any unknown key yields an empty string rather than an error.
    ''' </summary>
    Public Shared ReadOnly Property Param(Key As String) As String
        Get
            Select Case Key.ToLower
                Case "token"
                    Return mBearerToken
                Case "url"
                    Return mUrl
                Case "gatewayport"
                    Return mGatewayPort
                Case "usegateway"
                    Return mUseGateway
                Case "gatewayip"
                    Return mGatewayIP
                Case Else
                    Return ""
            End Select
        End Get
    End Property

    Public Shared ReadOnly Property GatewayIP As String
        Get
            Return mGatewayIP
        End Get
    End Property

    Public Shared ReadOnly Property GatewayPort As String
        Get
            Return mGatewayPort
        End Get
    End Property

    ''' <summary>
    ''' True only when the setting is "Y" or "y"; any other value, including an empty one, counts as
    ''' off.
    ''' </summary>
    Public Shared ReadOnly Property UseGateway As Boolean
        Get
            If mUseGateway.ToUpper = "Y" Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public Shared ReadOnly Property Url As String
        Get
            Return mUrl
        End Get
    End Property

    Public Shared ReadOnly Property Token As String
        Get
            Return mBearerToken
        End Get
    End Property

    ''' <summary>
    ''' Result text of the last ProcessMessage call on this instance; each branch overwrites it, so
    ''' read it before the next call.
    ''' </summary>
    Private _returnMessage As String = ""
    Public ReadOnly Property ReturnMessage As String Implements IWebService.ReturnMessage
        Get
            Return _returnMessage
        End Get
    End Property

    Private _logFile As String = ""
    Private _errFile As String = ""

    ''' <summary>
    ''' The two paths are passed to WriteLog and WriteErr by the HTTP helpers, so each instance can
    ''' log to its own files.
    ''' </summary>
    Sub New(LogFile As String, ErrFile As String)
        _logFile = LogFile
        _errFile = ErrFile
    End Sub
    ''' <summary>
    ''' Certificate callback used by both HTTP helpers: a server certificate is accepted only when
    ''' the TLS layer reports no policy errors of any kind.
    ''' </summary>
    Private Function ValidateServerCertificate(ByVal sender As Object, ByVal certification As X509Certificate, _
                                         ByVal chain As X509Chain, ByVal sslPolicyErrors As SslPolicyErrors) As Boolean
        Return sslPolicyErrors = SslPolicyErrors.None
    End Function

    ''' <summary>
    ''' MsgIn is split on commas into positional fields, so no single field may contain a comma, or
    ''' every later field shifts by one; a message with fewer fields than a branch reads raises an
    ''' index error that goes to ErrorProc.
    ''' </summary>
    Public Function ProcessMessage(MsgType As String, MsgIn As String) As String Implements IWebService.ProcessMessage
        On Error GoTo ErrorProc
        Dim sAry() As String = Split(MsgIn, ",")
        Dim endPont As String = ""
        Dim parameters As String = ""
        Dim response As String = ""
        ' The type match ignores case and surrounding spaces, so " queryvip" selects the QUERYVIP
        ' branch.
        Select Case Trim(MsgType.ToUpper)
            ' QR branch: no network call. MsgIn is the whole payload, Base64 of URL-encoded UTF-8
            ' JSON, decoded in that order before deserializing.
            Case "QRCODESC"
                Dim barray As Byte() = Convert.FromBase64String(MsgIn)
                Dim urlEncodedJson As String = Text.Encoding.UTF8.GetString(barray)
                Dim jsonText As String = HttpUtility.UrlDecode(urlEncodedJson, System.Text.Encoding.UTF8)

                WriteLog("解碼後內容 :" + jsonText)
                Dim jsonData As ORG1_VIP_QRCodeData = JsonConvert.DeserializeObject(Of ORG1_VIP_QRCodeData)(jsonText)
                ' Output order is id, name, gender, birthday, address, mobile, email, points,
                ' level, then the card list; numeric gender and points are joined with & so they
                ' turn into text.
                _returnMessage = jsonData.id
                _returnMessage += "," + jsonData.name
                _returnMessage += "," & jsonData.gender
                _returnMessage += "," + jsonData.birthday
                _returnMessage += "," + jsonData.address
                _returnMessage += "," + jsonData.mobile
                _returnMessage += "," + jsonData.email
                _returnMessage += "," & jsonData.points
                _returnMessage += "," + jsonData.level

                ' The comma before the card list is always added, so a member with no cards gives
                ' a message ending in a comma.
                _returnMessage += ","
                If jsonData.cards IsNot Nothing Then
                    ' Each card becomes provider@merchant@number@cardEndDate and cards are joined
                    ' by "|"; two cards give "...,level,P1@M1@N1@E1|P2@M2@N2@E2".
                    For ii As Integer = 0 To jsonData.cards.Count - 1
                        If ii <> 0 Then
                            _returnMessage += "|"
                        End If
                        Dim cd As ORG1_CardData = jsonData.cards(ii)
                        _returnMessage += cd.provider
                        _returnMessage += "@" + cd.merchant
                        _returnMessage += "@" + cd.number
                        _returnMessage += "@" + cd.cardEndDate
                    Next
                End If
                Return "0000"
            Case "QUERYVIP"
                endPont = "api/shop/member/profile"
                Dim cid As String = sAry(0)
                Dim member_mobile As String = sAry(3)
                ' Lookup precedence: the fourth field, sent as mobile, wins. The member id in
                ' the first field comes next. Card number and provider (second and third
                ' fields) are used only when both are empty. Values are URL-encoded.
                If member_mobile <> "" Then
                    parameters = "mobile=" + HttpUtility.UrlEncode(member_mobile)
                Else
                    If cid <> "" Then
                        parameters = "id=" + HttpUtility.UrlEncode(cid)
                    Else
                        parameters = "card_number=" + HttpUtility.UrlEncode(sAry(1)) + "&" + "card_provider=" + HttpUtility.UrlEncode(sAry(2))
                    End If
                End If
                ' An empty reply means the helper logged a transport failure, or the server sent
                ' an empty body.
                response = S123_Get(endPont, parameters)
                If response = "" Then
                    _returnMessage = "伺服器沒有回傳資料"
                    Return "9002"
                End If
                Dim data As QRG1_QueryVIP_Request = JsonConvert.DeserializeObject(Of QRG1_QueryVIP_Request)(response)

                ' Only code "200" yields the full profile; any other code gives "code,message" so
                ' the caller can show the server's reason. Either way the method returns "0000",
                ' because the call itself completed.
                If data.code = "200" Then
                    _returnMessage = data.code
                    _returnMessage += "," + data.data.id
                    _returnMessage += "," + data.data.name
                    _returnMessage += "," + data.data.gender
                    _returnMessage += "," + data.data.birthday
                    _returnMessage += "," + data.data.address
                    _returnMessage += "," + data.data.mobile
                    _returnMessage += "," + data.data.email
                    _returnMessage += "," + data.data.cardNumber
                    _returnMessage += "," + data.data.cardEndDate
                    ' Points and the two subscription flags are joined with &, so the flags appear
                    ' as "True" or "False".
                    _returnMessage += "," & data.data.points
                    _returnMessage += "," & data.data.subscribeEmail
                    _returnMessage += "," & data.data.subscribeSms
                    _returnMessage += "," + data.data.level
                Else
                    _returnMessage = data.code + "," + data.message
                End If
                Return "0000"
            ' Redeem fields: member id, points, note, mobile, card number, card provider, order
            ' id, provider, provider id, external order number; all ten positions must be present.
            Case "REDPOINT"
                endPont = "api/shop/point/redeem"
                Dim points As Integer = ValFS(sAry(1))
                ' The API expects a deduction, so a positive amount is negated: "50" is sent as
                ' -50, while 0 or an amount already negative is sent unchanged.
                If points > 0 Then points = points * -1
                Dim cid As String = sAry(0)
                Dim note As String = sAry(2)
                Dim member_mobile As String = sAry(3)
                Dim card_number As String = sAry(4)
                Dim card_provider As String = sAry(5)
                Dim order_id As String = sAry(6)
                Dim provider As String = sAry(7)
                Dim ext_id As String = sAry(8)
                Dim ext_order_no As String = sAry(9)

                ' The JSON body is assembled by string concatenation; string values go through
                ' QuotDStr while points is written bare as a number.
                parameters = "{"
                ' Unlike QUERYVIP, the member id wins here, then mobile, and card number with
                ' provider only when both are empty.
                If cid <> "" Then
                    parameters += QuotDStr("member_id") + ":" + QuotDStr(cid)
                Else
                    If member_mobile <> "" Then
                        parameters += QuotDStr("mobile") + ":" + QuotDStr(member_mobile)
                    Else
                        parameters += QuotDStr("card_number") + ":" + QuotDStr(card_number)
                        parameters += "," + QuotDStr("card_provider") + ":" + QuotDStr(card_provider)
                    End If
                End If

                parameters += "," + QuotDStr("points") + ":" & points
                parameters += "," + QuotDStr("note") + ":" + QuotDStr(note)
                parameters += "," + QuotDStr("order_id") + ":" + QuotDStr(order_id)
                parameters += "," + QuotDStr("provider") + ":" + QuotDStr(provider)
                parameters += "," + QuotDStr("provider_id") + ":" + QuotDStr(ext_id)

                ' The external order number is nested inside a "data" object, so the body closes
                ' with "}}", one brace for "data" and one for the whole body.
                parameters += "," + QuotDStr("data") + ":{"
                parameters += QuotDStr("external_order_no") + ":" + QuotDStr(ext_order_no)
                parameters += "}}"

                response = S123_Post(endPont, parameters)
                If response = "" Then
                    _returnMessage = "伺服器沒有回傳資料"
                    Return "9002"
                End If
                Dim data As QRG1_RedeemPoint_Request = JsonConvert.DeserializeObject(Of QRG1_RedeemPoint_Request)(response)
                If data.code = "200" Then
                    _returnMessage = data.code
                    _returnMessage += "," + data.data.id
                    _returnMessage += "," & data.data.balance
                Else
                    ' A failure reply without a message gets a fixed fallback text so the result
                    ' never ends in a bare comma.
                    If data.message Is Nothing OrElse data.message = "" Then data.message = "資料錯誤"
                    _returnMessage = data.code + "," + data.message
                End If
                Return "0000"

            ' Refund fields in order: order id, order number, provider, provider id, note; every
            ' value is sent as a JSON string.
            Case "REFPOINT"
                endPont = "api/shop/point/refund"
                parameters = "{"
                parameters += QuotDStr("order_id") + ":" + QuotDStr(sAry(0))
                parameters += "," + QuotDStr("order_no") + ":" + QuotDStr(sAry(1))
                parameters += "," + QuotDStr("provider") + ":" + QuotDStr(sAry(2))
                parameters += "," + QuotDStr("provider_id") + ":" + QuotDStr(sAry(3))
                parameters += "," + QuotDStr("note") + ":" + QuotDStr(sAry(4))
                parameters += "}"
                response = S123_Post(endPont, parameters)
                If response = "" Then
                    _returnMessage = "伺服器沒有回傳資料"
                    Return "9002"
                End If
                Dim data As QRG1_RefundPoint_Request = JsonConvert.DeserializeObject(Of QRG1_RefundPoint_Request)(response)
                ' A successful refund reports member id, order number, order id, the new balance
                ' and the server message, in that order.
                If data.code = "200" Then
                    _returnMessage = data.code
                    _returnMessage += "," + data.data.member_id
                    _returnMessage += "," + data.data.order_no
                    _returnMessage += "," + data.data.order_id
                    _returnMessage += "," & data.data.balance
                    _returnMessage += "," + data.message
                Else
                    _returnMessage = data.code + "," + data.message
                End If
                Return "0000"


            ' Order fields: member id, mobile, card number, card provider, shipping email, payment
            ' method, status, status time, shipping method, order id, totals at position 10, items
            ' at position 11.
            Case "ORDERCRE"
                endPont = "api/shop/order/create"
                Dim cid As String = sAry(0)
                Dim member_mobile As String = sAry(1)
                Dim card_number As String = sAry(2)
                Dim card_provider As String = sAry(3)

                parameters = "{"
                ' Same member-identification precedence as REDPOINT: id, then mobile, then card
                ' number with provider.
                If cid <> "" Then
                    parameters += QuotDStr("member_id") + ":" + QuotDStr(cid)
                Else
                    If member_mobile <> "" Then
                        parameters += QuotDStr("mobile") + ":" + QuotDStr(member_mobile)
                    Else
                        parameters += QuotDStr("card_number") + ":" + QuotDStr(card_number)
                        parameters += "," + QuotDStr("card_provider") + ":" + QuotDStr(card_provider)
                    End If
                End If

                parameters += "," + QuotDStr("shipping_email") + ":" + QuotDStr(sAry(4))
                parameters += "," + QuotDStr("payment_method") + ":" + QuotDStr(sAry(5))
                parameters += "," + QuotDStr("status") + ":" + QuotDStr(sAry(6))
                parameters += "," + QuotDStr("status_at") + ":" + QuotDStr(sAry(7))
                parameters += "," + QuotDStr("shipping_method") + ":" + QuotDStr(sAry(8))
                parameters += "," + QuotDStr("order_id") + ":" + QuotDStr(sAry(9))
                ' Payment and shipping data are always sent as empty arrays.
                parameters += "," + QuotDStr("payment_data") + ":[]"
                parameters += "," + QuotDStr("shipping_data") + ":[]"
                ' Items are separated by "|" and each item's eleven fields by "@"; totals are five
                ' "@"-separated numbers in the order subtotal, total, discount, shipping fee, tax
                ' fee.
                Dim items() As String = Split(sAry(11), "|")
                Dim totals() As String = Split(sAry(10), "@")
                parameters += "," + QuotDStr("items") + ":" + "["
                ' Items after the first are preceded by a comma so the array stays valid JSON; an
                ' empty items field still yields one item, whose missing sub-fields raise an index
                ' error.
                For jj As Integer = 0 To items.Length - 1
                    If jj > 0 Then
                        parameters += ","
                    End If
                    ' Item fields are sku, quantity, name, subtotal, total, discount, shipping
                    ' fee, tax fee, requires_shipping, item id and item type. Only sku, name, id
                    ' and type are quoted; the rest are inserted raw, so
                    ' "A1@2@Tea@100@90@10@0@5@true@77@line_item" produces "quantity":2 and
                    ' "requires_shipping":true, and these raw fields must already be valid JSON
                    ' numbers or literals.
                    Dim it() As String = Split(items(jj), "@")
                    parameters += "{" + QuotDStr("sku") + ":" + QuotDStr(it(0))
                    parameters += "," + QuotDStr("quantity") + ":" + it(1)
                    parameters += "," + QuotDStr("wp_order_item_name") + ":" + QuotDStr(it(2))
                    parameters += "," + QuotDStr("subtotal_price") + ":" + it(3)
                    parameters += "," + QuotDStr("total_price") + ":" + it(4)
                    parameters += "," + QuotDStr("total_discount") + ":" + it(5)
                    parameters += "," + QuotDStr("shipping_fee") + ":" + it(6)
                    parameters += "," + QuotDStr("tax_fee") + ":" + it(7)
                    parameters += "," + QuotDStr("requires_shipping") + ":" + it(8)
                    parameters += "," + QuotDStr("wp_order_item_id") + ":" + QuotDStr(it(9))
                    parameters += "," + QuotDStr("wp_order_item_type") + ":" + QuotDStr(it(10))
                    parameters += "}"
                Next
                parameters += "]"

                parameters += "," + QuotDStr("totals") + ":"
                ' Totals values are inserted raw like the item numbers, so each must be a valid
                ' JSON number.
                parameters += "{" + QuotDStr("subtotal_price") + ":" + totals(0)
                parameters += "," + QuotDStr("total_price") + ":" + totals(1)
                parameters += "," + QuotDStr("total_discount") + ":" + totals(2)
                parameters += "," + QuotDStr("shipping_fee") + ":" + totals(3)
                parameters += "," + QuotDStr("tax_fee") + ":" + totals(4)
                parameters += "}"

                parameters += "}"
                response = S123_Post(endPont, parameters)
                If response = "" Then
                    _returnMessage = "伺服器沒有回傳資料"
                    Return "9002"
                End If
                Dim data As QRG1_CreateOrder_Request = JsonConvert.DeserializeObject(Of QRG1_CreateOrder_Request)(response)
                If data.code = "200" Then
                    _returnMessage = data.code
                    _returnMessage += "," + data.data.id
                    _returnMessage += "," + data.message
                Else
                    _returnMessage = data.code + "," + data.message
                End If
                Return "0000"

            ' Status update for an existing order: fields are order id, new status and status
            ' time.
            Case "ORDEROFF"
                endPont = "api/shop/order/update"
                parameters = "{"
                parameters += QuotDStr("id") + ":" + QuotDStr(sAry(0))
                parameters += "," + QuotDStr("status") + ":" + QuotDStr(sAry(1))
                parameters += "," + QuotDStr("status_at") + ":" + QuotDStr(sAry(2))
                parameters += "}"
                response = S123_Post(endPont, parameters)
                If response = "" Then
                    _returnMessage = "伺服器沒有回傳資料"
                    Return "9002"
                End If
                ' The update reply has the same shape as the create reply, so it is read with the
                ' create-order class and formatted the same way.
                Dim data As QRG1_CreateOrder_Request = JsonConvert.DeserializeObject(Of QRG1_CreateOrder_Request)(response)
                If data.code = "200" Then
                    _returnMessage = data.code
                    _returnMessage += "," + data.data.id
                    _returnMessage += "," + data.message
                Else
                    _returnMessage = data.code + "," + data.message
                End If
                Return "0000"

            ' Unknown message types make no network call.
            Case Else
                _returnMessage = "不支援的交易"
                Return "9003"
        End Select

' On the error path control arrives here after ErrorProc, and the function exits without a return
' value, so the caller gets no status code.
OnExit:
        On Error Resume Next


        Exit Function
ErrorProc:
        ' Any runtime error in the branches shows a message box, records the error through
        ' ErrorSave under this method's name, and then leaves through OnExit.
        MsgBox(Err.Description)
        ErrorSave("ORG1.ProcessMessage", "")
        GoTo OnExit
        Resume Next

    End Function

    ''' <summary>
    ''' Sends psSendMsg as a UTF-8 JSON body with the bearer token and returns the raw reply text,
    ''' or an empty string when no reply body could be obtained.
    ''' </summary>
    Private Function S123_Post(psEndPoint As String, psSendMsg As String) As String
        Dim msgOut As String
        Dim msgRecv As String = ""

        msgOut = ""
        Dim fullUrl As String = Url
        fullUrl += psEndPoint
        WriteLog("送出的網址:" + vbCrLf + fullUrl, _logFile)
        WriteLog("送出的訊息:" + vbCrLf + psSendMsg, _logFile)
        ' The token is logged only as a mask, so log files do not hold the credential.
        WriteLog("Token:" + vbCrLf + "****", _logFile)

        Dim requestByte As Byte()
        requestByte = System.Text.Encoding.UTF8.GetBytes(psSendMsg)

        ' Both settings are process-wide in ServicePointManager, so setting them here also affects
        ' every other request the process makes through it.
        ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateServerCertificate
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        Dim Req As WebRequest = WebRequest.Create(fullUrl)
        With Req
            .Method = "POST"        'POST GET
            .ContentType = "application/json"
            .Headers.Add("Authorization", "Bearer " + Token)
        End With

        Try
            ' A failure while writing the body is only logged; execution still tries to read a
            ' response.
            Req.ContentLength = requestByte.Length
            Dim sos As IO.Stream = Req.GetRequestStream
            sos.Write(requestByte, 0, requestByte.Length)
            sos.Close()
        Catch ex As Exception
            WriteErr(ex, "MILK_Post.RequestWrite")
        End Try

        Dim rst As IO.Stream = Nothing
        Try
            rst = Req.GetResponse.GetResponseStream
        Catch ex As System.Net.WebException
            If ex.Response Is Nothing Then
                WriteErr(ex, "MILK_Post.ResponseRead")
                Return ""
            End If
            rst = ex.Response.GetResponseStream
        Catch ex As Exception
            WriteErr(ex, "MILK_Post.ResponseRead")
            Return ""
        End Try
        Dim sr As New IO.StreamReader(rst, System.Text.Encoding.UTF8)
        msgRecv = sr.ReadToEnd
        sr.Close()
        rst.Close()

        ' Only the logged copy is unescaped and URL-decoded for readability; the caller gets the
        ' reply exactly as received.
        WriteLog("收到的訊息:" + vbCrLf + HttpUtility.UrlDecode(Regex.Unescape(msgRecv)), _logFile)

        Return msgRecv
    End Function

    ''' <summary>
    ''' psSendMsg must already be a URL-encoded query string; it is appended after "?" to the
    ''' endpoint, so "mobile=0912" gives "&lt;base&gt;api/shop/member/profile?mobile=0912".
    ''' </summary>
    Private Function S123_Get(psEndPoint As String, psSendMsg As String) As String
        Dim msgRecv As String = ""

        Dim fullUrl As String = Url
        fullUrl += psEndPoint + "?" + psSendMsg
        WriteLog("送出的網址:" + vbCrLf + fullUrl, _logFile)
        ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateServerCertificate
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        Dim requestUri As Uri = New Uri(fullUrl)
        Dim Req As WebRequest = WebRequest.Create(fullUrl)
        With TryCast(Req, HttpWebRequest)
            .KeepAlive = True
            ' The timeout is in milliseconds, so a request gives up after 30 seconds and the
            ' resulting error is logged, returning an empty string.
            .Timeout = 30000
            .Headers.Add("Authorization", "Bearer " + Token)
            WriteLog("Authorization:" + vbCrLf + "Bearer ****", _logFile)
        End With
        Dim httpReq As HttpWebRequest
        httpReq = TryCast(Req, HttpWebRequest)
        httpReq.Method = "GET"

        Dim rst As IO.Stream = Nothing
        Try
            ' Error handling matches S123_Post: a WebException with a reply body is read as the
            ' reply, and any other failure returns an empty string.
            rst = Req.GetResponse.GetResponseStream
        Catch ex As System.Net.WebException
            If ex.Response Is Nothing Then
                WriteErr(ex, "MILK_Post.ResponseRead")
                Return ""
            End If
            rst = ex.Response.GetResponseStream
        Catch ex As Exception
            WriteErr(ex, "MILK_Post.ResponseRead")
            Return ""
        End Try
        Dim sr As New IO.StreamReader(rst, System.Text.Encoding.UTF8)
        msgRecv = sr.ReadToEnd
        sr.Close()
        rst.Close()

        WriteLog("收到的訊息:" + vbCrLf + HttpUtility.UrlDecode(Regex.Unescape(msgRecv)), _logFile)

        Return msgRecv
    End Function
#Region "Object"
    ''' <summary>
    ''' Reply to the profile query: code is the server status, where "200" means success, and data
    ''' holds the member profile.
    ''' </summary>
    Public Class QRG1_QueryVIP_Request
        Public Property code As String = ""
        Public Property data As QRG1_VIPData
        Public Property message As String = ""
    End Class
    ''' <summary>
    ''' Member profile; points is an integer and the two subscription flags are booleans, all turned
    ''' into text when the result is built.
    ''' </summary>
    Public Class QRG1_VIPData
        Public Property id As String = ""
        Public Property name As String = ""
        Public Property gender As String = ""
        Public Property birthday As String = ""
        Public Property address As String = ""
        Public Property mobile As String = ""
        Public Property email As String = ""
        Public Property cardNumber As String = ""
        Public Property cardEndDate As String = ""
        Public Property points As Integer = 0
        Public Property level As String = ""
        Public Property subscribeEmail As Boolean = False
        Public Property subscribeSms As Boolean = False
    End Class

    ''' <summary>
    ''' Reply to a point redemption; data holds the transaction id and the remaining balance.
    ''' </summary>
    Public Class QRG1_RedeemPoint_Request
        Public Property code As String = ""
        Public Property data As QRG1_RedeemData
        Public Property message As String = ""
    End Class
    Public Class QRG1_RedeemData
        Public Property id As String = ""
        Public Property balance As Integer = 0
    End Class

    ''' <summary>
    ''' Reply to a point refund; data is filled from QRG1_RefundData.
    ''' </summary>
    Public Class QRG1_RefundPoint_Request
        Public Property code As String = ""
        Public Property data As QRG1_RefundData
        Public Property message As String = ""
    End Class

    ''' <summary>
    ''' Reply payload for order create and order update; only the order id is read.
    ''' </summary>
    Public Class QRG1_CreateOrderData
        Public Property id As String = ""
    End Class
    Public Class QRG1_CreateOrder_Request
        Public Property code As String = ""
        Public Property data As QRG1_CreateOrderData
        Public Property message As String = ""
    End Class


    ''' <summary>
    ''' Refund result: member id, both order references and the balance after the refund.
    ''' </summary>
    Public Class QRG1_RefundData
        Public Property member_id As String = ""
        Public Property order_no As String = ""
        Public Property order_id As String = ""
        Public Property balance As Integer = 0
    End Class


    ''' <summary>
    ''' Payload carried in the Base64 QR text; gender and points are integers here, unlike the
    ''' string gender of the queried profile, and cards may be absent, which leaves the list as
    ''' Nothing.
    ''' </summary>
    Public Class ORG1_VIP_QRCodeData
        Public Property id As String = ""
        Public Property name As String = ""
        Public Property gender As Integer = 0
        Public Property birthday As String = ""
        Public Property address As String = ""
        Public Property mobile As String = ""
        Public Property email As String = ""
        Public Property cards As List(Of ORG1_CardData)
        Public Property points As Integer
        Public Property level As String = ""
        Public Property subscribeEmail As Boolean = False
        Public Property subscribeSms As Boolean = False
    End Class

    ''' <summary>
    ''' One card inside the QR payload, flattened to four "@"-joined fields in the QR result.
    ''' </summary>
    Public Class ORG1_CardData
        Public Property provider As String = ""
        Public Property merchant As String = ""
        Public Property number As String = ""
        Public Property cardEndDate As String = ""
    End Class

#End Region

End Class
