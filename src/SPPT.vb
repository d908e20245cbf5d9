Imports System.Net
Imports System.Text
Imports System.IO
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json

''' <summary>
''' Settings are Shared, so they are common to every instance and loaded once per process. Each
''' instance keeps its own log paths and its own last result text.
''' </summary>
Public Class SPPT
    Implements IWebService
    ''' <summary>
    ''' INI section name that GetWebParam reads the service settings from.
    ''' </summary>
    Private Const TKAPID As String = "SPPT"
    Private Shared mToken As String = ""
    Private Shared mUrl As String = ""
    Private Shared mUseGateway As String = ""
    Private Shared mGatewayIP As String = ""
    Private Shared mGatewayPort As String = ""
    ''' <summary>
    ''' Result text of the most recent ProcessMessage call on this instance, exposed through
    ''' ReturnMessage.
    ''' </summary>
    Private _returnMessage As String = ""
    Private _logFile As String = ""
    Private _errFile As String = ""
    Public Shared Sub GetWebParam()
        mToken = getIni(TKAPID, "Token")
        mUrl = getIni(TKAPID, "WebUrl")

        If mUrl <> "" AndAlso RightFS(mUrl, 1) <> "/" Then
            mUrl = mUrl & "/"
        End If
        If mUrl = "" Then WriteLog("沒有抓到URL:" & gINIFile)
        mUseGateway = getIni(TKAPID, "UseGateway")
        mGatewayPort = getIni(TKAPID, "GatewayPortNo")
        mGatewayIP = getIni(TKAPID, "GatewayIP")
        If mGatewayIP = "" Then
            mGatewayIP = getIni("PARAM", "GatewayIP")
        End If
        If mGatewayPort = "" Then
            mGatewayPort = getIni("PARAM", "Port")
        End If
    End Sub
    ''' <summary>
    ''' Key matching is case-insensitive because the key is lower-cased first. Any unrecognised key
    ''' returns an empty string rather than raising an error.
    ''' </summary>
    Public Shared ReadOnly Property Param(ByVal Key As String) As String
        Get
            Select Case Key.ToLower
                Case "token"
                    Param = mToken
                    Exit Property
                Case "url"
                    Param = mUrl
                    Exit Property
                Case "gatewayport"
                    Param = mGatewayPort
                    Exit Property
                Case "usegateway"
                    Param = mUseGateway
                    Exit Property
                Case "gatewayip"
                    Param = mGatewayIP
                    Exit Property
            End Select
            Param = ""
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
    ''' Only the stored text "Y", in either case, counts as true; a blank or any other value gives
    ''' False.
    ''' </summary>
    Public Shared ReadOnly Property UseGateway As Boolean
        Get
            UseGateway = False
            If mUseGateway.ToUpper = "Y" Then UseGateway = True
        End Get
    End Property
    Public Shared ReadOnly Property Url As String
        Get
            Return mUrl
        End Get
    End Property
    Public Shared ReadOnly Property Token As String
        Get
            Return mToken
        End Get
    End Property
    Public ReadOnly Property ReturnMessage As String Implements IWebService.ReturnMessage
        Get
            Return _returnMessage
        End Get
    End Property
    ''' <summary>
    ''' The two paths are passed to every WriteLog and WriteErr call this instance makes, so
    ''' separate instances can log to separate files.
    ''' </summary>
    Public Sub New(ByVal LogFile As String, ByVal ErrFile As String)
        _logFile = LogFile
        _errFile = ErrFile
    End Sub
    ''' <summary>
    ''' Status codes: "0000" means success, with ReturnMessage starting "1,&lt;server message&gt;";
    ''' "0099" means the server reported failure and ReturnMessage holds its message; "9002" means
    ''' the reply was empty; "9003" means an unknown MsgType. Each transaction reads its own fixed
    ''' comma positions from MsgIn, so fields must not contain commas.
    ''' </summary>
    Public Function ProcessMessage(ByVal MsgType As String, ByVal MsgIn As String) As String Implements IWebService.ProcessMessage
        Dim MsgAry As String() = Split(MsgIn, ",")
        Dim SvrMsg As String = ""
        Dim EndPoint As String = ""
        Dim RspMsg As String = ""
        Dim RtnToken As String = mToken
        ' With no configured token, the token is taken from the second-to-last comma field. For
        ' example, "0912,TK1,x" gives "TK1". The message must then carry at least two fields.
        If RtnToken = "" Then RtnToken = MsgAry(MsgAry.Length - 2)
        ' MsgType is matched after trimming and upper-casing, so " queryvip" selects the same
        ' branch as "QUERYVIP".
        Select Case Trim(MsgType.ToUpper)
            Case "QUERYVIP"
                EndPoint = "get_member.php"
                ' Every value is URL-encoded before being joined with "&", so spaces, "&" or "="
                ' inside a field cannot break the form body.
                SvrMsg = "token=" & WebUtility.UrlEncode(RtnToken) & "&"
                SvrMsg = SvrMsg & "phone=" & WebUtility.UrlEncode(MsgAry(0))
                RspMsg = SendMessage(EndPoint, SvrMsg)
                If RspMsg = "" Then
                    _returnMessage = "伺服器沒有回傳資料"
                    ProcessMessage = "9002"
                    Exit Function
                End If

                ' The reply is first read as a loose JObject so that "state" can be tested as
                ' text. This branch treats a state whose text is "0" as failure before the typed
                ' deserialization below.
                Dim srd As Newtonsoft.Json.Linq.JObject = JsonConvert.DeserializeObject(Of Newtonsoft.Json.Linq.JObject)(RspMsg)
                If srd("state").ToString = "0" Then
                    _returnMessage = srd("message").ToString()
                    ProcessMessage = "0099"
                    Exit Function
                End If
                ' Newtonsoft matches JSON property names to these properties without regard to
                ' case by default, so "message" fills Message.
                Dim SRspD As SPPT_QueryVIP_ResponseData = JsonConvert.DeserializeObject(Of SPPT_QueryVIP_ResponseData)(RspMsg)
                ' Builds "1,<msg>,id|name|phone|points|tier," followed by tickets separated by
                ' commas. Each ticket is written as id|ticket_id|title|introd|discount|expiry.
                ' With two tickets the result ends "...|tier,T1|...|exp1,T2|...|exp2". With no
                ' ticket list it ends with the trailing comma.
                _returnMessage = "1," & SRspD.Message & ","
                _returnMessage &= SRspD.Data.ID & "|"
                _returnMessage &= SRspD.Data.Name & "|"
                _returnMessage &= SRspD.Data.Phone & "|"
                _returnMessage &= SRspD.Data.Points & "|"
                _returnMessage &= SRspD.Data.Tier & ","
                '우대권
                If (SRspD.Data.tickets Is Nothing) = False Then
                    For i As Integer = 0 To SRspD.Data.tickets.Count - 1
                        ' A comma goes before every ticket except the first, because the member
                        ' block already ends in one.
                        If i > 0 Then
                            _returnMessage &= ","
                        End If
                        _returnMessage &= SRspD.Data.tickets(i).ID & "|"
                        _returnMessage &= SRspD.Data.tickets(i).Ticket_ID & "|"
                        _returnMessage &= SRspD.Data.tickets(i).Title & "|"
                        _returnMessage &= SRspD.Data.tickets(i).Introd & "|"
                        _returnMessage &= SRspD.Data.tickets(i).Discount & "|"
                        _returnMessage &= SRspD.Data.tickets(i).Expiry_Date
                    Next
                End If
                ProcessMessage = "0000"
                Exit Function
            ' Sends member id and point amount; on success the result is "1,<msg>,<points>".
            Case "QUERYPOT"
                EndPoint = "validate_point.php"
                SvrMsg = "token=" & WebUtility.UrlEncode(RtnToken) & "&"
                SvrMsg = SvrMsg & "id=" & WebUtility.UrlEncode(MsgAry(0)) & "&"
                SvrMsg = SvrMsg & "point=" & WebUtility.UrlEncode(MsgAry(1))
                RspMsg = SendMessage(EndPoint, SvrMsg)
                If RspMsg = "" Then
                    _returnMessage = "伺服器沒有回傳資料"
                    ProcessMessage = "9002"
                    Exit Function
                End If
                Dim SRspD As SPPT_QueryPoint_ResponseData = JsonConvert.DeserializeObject(Of SPPT_QueryPoint_ResponseData)(RspMsg)
                If SRspD.State = False Then
                    _returnMessage = SRspD.Message
                    ProcessMessage = "0099"
                    Exit Function
                End If
                ' Points come from Data, so a successful reply must include a data object or this
                ' line fails on Nothing.
                _returnMessage = "1," & SRspD.Message & ","
                _returnMessage &= SRspD.Data.Points
                ProcessMessage = "0000"
                Exit Function
            ' The result fields are comma-separated here, unlike the pipe-separated tickets in
            ' QUERYVIP. The order is ticket id, title, introd, discount, expiry date, then ID
            ' last.
            Case "QUERYTIK"
                EndPoint = "validate_ticket.php"
                SvrMsg = "token=" & WebUtility.UrlEncode(RtnToken) & "&"
                SvrMsg = SvrMsg & "id=" & WebUtility.UrlEncode(MsgAry(0)) & "&"
                SvrMsg = SvrMsg & "ticket_id=" & WebUtility.UrlEncode(MsgAry(1))
                RspMsg = SendMessage(EndPoint, SvrMsg)
                If RspMsg = "" Then
                    _returnMessage = "伺服器沒有回傳資料"
                    ProcessMessage = "9002"
                    Exit Function
                End If
                Dim SRspD As SPPT_QueryTicket_ResponseData = JsonConvert.DeserializeObject(Of SPPT_QueryTicket_ResponseData)(RspMsg)
                If SRspD.State = False Then
                    _returnMessage = SRspD.Message
                    ProcessMessage = "0099"
                    Exit Function
                End If
                _returnMessage = "1," & SRspD.Message & ","
                _returnMessage &= SRspD.Data.Ticket_ID & ","
                _returnMessage &= SRspD.Data.Title & ","
                _returnMessage &= SRspD.Data.Introd & ","
                _returnMessage &= SRspD.Data.Discount & ","
                _returnMessage &= SRspD.Data.Expiry_Date & ","
                _returnMessage &= SRspD.Data.ID
                ProcessMessage = "0000"
                Exit Function
            ' Order upload. MsgAry positions 0–9 are member id, order number, timestamp, total,
            ' total for points, order points, ticket id, remarks, invoice number and the item
            ' list.
            Case "SENDITEM"
                EndPoint = "post_order.php"
                Dim itemlist As String = "["
                ' Items are separated by "|", and each item's fields by "@" in the order
                ' id@name@price@count@type_id. Every item needs all five parts or the attr index
                ' fails.
                Dim items As String() = Split(MsgAry(9), "|")
                For Each it As String In items
                    Dim attr() As String = Split(it, "@")
                    If itemlist <> "[" Then
                        itemlist &= ","
                    End If
                    itemlist = itemlist & "{" 'item start
                    ' Id and name pass through JsonConvert.ToString, which quotes and escapes
                    ' them. Price and count are inserted raw, so they must already be valid JSON
                    ' numbers. For example, "A1@Tea@35@2@" yields
                    ' {"id":"A1","name":"Tea","price":35,"count":2,"type_id":...}.
                    itemlist = itemlist & QuotDStr("id") & ":" & JsonConvert.ToString(attr(0)) & ","
                    itemlist = itemlist & QuotDStr("name") & ":" & JsonConvert.ToString(attr(1)) & ","
                    itemlist = itemlist & QuotDStr("price") & ":" & attr(2) & ","
                    itemlist = itemlist & QuotDStr("count") & ":" & attr(3) & "," 'End Item

                    ' A non-empty type id is written unquoted, as a number; an empty one is
                    ' written through QuotDStr("").
                    If attr(4) <> "" Then
                        itemlist = itemlist & QuotDStr("type_id") & ":" & attr(4)
                    Else
                        itemlist = itemlist & QuotDStr("type_id") & ":" & QuotDStr("")
                    End If
                    itemlist = itemlist & "}" 'End Order

                Next
                itemlist = itemlist & "]" 'End OrderList
                ' The timestamp must be in the fixed 14-digit form yyyyMMddHHmmss. Fixed slices
                ' turn it into "yyyy-MM-dd HH:mm:ss" without parsing, so a shorter value produces
                ' a malformed date rather than an error.
                Dim date_str As String = LeftFS(MsgAry(2), 4) & "-" & Mid(MsgAry(2), 5, 2) & "-" & Mid(MsgAry(2), 7, 2) & " " & Mid(MsgAry(2), 9, 2) & ":" & Mid(MsgAry(2), 11, 2) & ":" & Mid(MsgAry(2), 13, 2)

                SvrMsg = "token=" & WebUtility.UrlEncode(RtnToken) & "&"
                SvrMsg = SvrMsg & "id=" & WebUtility.UrlEncode(MsgAry(0)) & "&"
                SvrMsg = SvrMsg & "order_number=" & WebUtility.UrlEncode(MsgAry(1)) & "&"
                ' The JSON array is sent as a single form field, URL-encoded like the others.
                SvrMsg = SvrMsg & "subtotal_item=" & WebUtility.UrlEncode(itemlist) & "&"
                SvrMsg = SvrMsg & "created_at=" & WebUtility.UrlEncode(date_str) & "&"
                SvrMsg = SvrMsg & "total=" & WebUtility.UrlEncode(MsgAry(3)) & "&"
                SvrMsg = SvrMsg & "total_forpoint=" & WebUtility.UrlEncode(MsgAry(4)) & "&"
                SvrMsg = SvrMsg & "order_points=" & WebUtility.UrlEncode(MsgAry(5)) & "&"
                SvrMsg = SvrMsg & "ticket_id=" & WebUtility.UrlEncode(MsgAry(6)) & "&"
                SvrMsg = SvrMsg & "order_remarks=" & WebUtility.UrlEncode(MsgAry(7)) & "&"
                SvrMsg = SvrMsg & "invoice_number=" & WebUtility.UrlEncode(MsgAry(8))

                RspMsg = SendMessage(EndPoint, SvrMsg)
                If RspMsg = "" Then
                    _returnMessage = "伺服器沒有回傳資料"
                    ProcessMessage = "9002"
                    Exit Function
                End If
                If RspMsg = "" Then
                    _returnMessage = "伺服器沒有回傳資料"
                    ProcessMessage = "9002"
                    Exit Function
                End If
                Dim SRspD As SPPT_STD_ResponseData = JsonConvert.DeserializeObject(Of SPPT_STD_ResponseData)(RspMsg)
                If SRspD.State = False Then
                    _returnMessage = SRspD.Message
                    ProcessMessage = "0099"
                    Exit Function
                End If
                _returnMessage = "1," & SRspD.Message
                ProcessMessage = "0000"
                Exit Function
            ' Only the order number is sent. Success text is "1,<msg>" with no data fields.
            Case "DELEITEM"
                EndPoint = "post_return.php"
                SvrMsg = "token=" & WebUtility.UrlEncode(RtnToken) & "&"
                SvrMsg = SvrMsg & "order_number=" & WebUtility.UrlEncode(MsgAry(0)) & "&"
                RspMsg = SendMessage(EndPoint, SvrMsg)
                If RspMsg = "" Then
                    _returnMessage = "伺服器沒有回傳資料"
                    ProcessMessage = "9002"
                    Exit Function
                End If
                If RspMsg = "" Then
                    _returnMessage = "伺服器沒有回傳資料"
                    ProcessMessage = "9002"
                    Exit Function
                End If
                Dim SRspD As SPPT_STD_ResponseData = JsonConvert.DeserializeObject(Of SPPT_STD_ResponseData)(RspMsg)
                If SRspD.State = False Then
                    _returnMessage = SRspD.Message
                    ProcessMessage = "0099"
                    Exit Function
                End If
                _returnMessage = "1," & SRspD.Message
                ProcessMessage = "0000"
                Exit Function
            ' Links a phone number to a q_number; only State and Message of the reply are used.
            Case "QCARDSET"
                EndPoint = "post_qcard.php"
                SvrMsg = "token=" & WebUtility.UrlEncode(RtnToken) & "&"
                SvrMsg = SvrMsg & "phone=" & WebUtility.UrlEncode(MsgAry(0)) & "&"
                SvrMsg = SvrMsg & "q_number=" & WebUtility.UrlEncode(MsgAry(1)) & "&"
                RspMsg = SendMessage(EndPoint, SvrMsg)
                If RspMsg = "" Then
                    _returnMessage = "伺服器沒有回傳資料"
                    ProcessMessage = "9002"
                    Exit Function
                End If
                Dim SRspD As SPPT_STD_ResponseData = JsonConvert.DeserializeObject(Of SPPT_STD_ResponseData)(RspMsg)
                If SRspD.State = False Then
                    _returnMessage = SRspD.Message
                    ProcessMessage = "0099"
                    Exit Function
                End If
                _returnMessage = "1," & SRspD.Message
                ProcessMessage = "0000"
                Exit Function
            ' Sends id and reset; the Data of the reply is deserialized but not included in the
            ' result.
            Case "QCARDOFF"
                EndPoint = "cancel_qcard.php"
                SvrMsg = "token=" & WebUtility.UrlEncode(RtnToken) & "&"
                SvrMsg = SvrMsg & "id=" & WebUtility.UrlEncode(MsgAry(0)) & "&"
                SvrMsg = SvrMsg & "reset=" & WebUtility.UrlEncode(MsgAry(1))
                RspMsg = SendMessage(EndPoint, SvrMsg)
                If RspMsg = "" Then
                    _returnMessage = "伺服器沒有回傳資料"
                    ProcessMessage = "9002"
                    Exit Function
                End If
                Dim SRspD As SPPT_QueryPoint_ResponseData = JsonConvert.DeserializeObject(Of SPPT_QueryPoint_ResponseData)(RspMsg)
                If SRspD.State = False Then
                    _returnMessage = SRspD.Message
                    ProcessMessage = "0099"
                    Exit Function
                End If
                _returnMessage = "1," & SRspD.Message
                ProcessMessage = "0000"
                Exit Function
            ' These three branches share the same list-based reply type and report only the server
            ' message on success.
            Case "QREMAINA"
                EndPoint = "post_qremain.php"
                SvrMsg = "token=" & WebUtility.UrlEncode(RtnToken) & "&"
                SvrMsg = SvrMsg & "phone=" & WebUtility.UrlEncode(MsgAry(0)) & "&"
                SvrMsg = SvrMsg & "q_number=" & WebUtility.UrlEncode(MsgAry(1)) & "&"
                SvrMsg = SvrMsg & "q_remains=" & WebUtility.UrlEncode(MsgAry(2))
                RspMsg = SendMessage(EndPoint, SvrMsg)
                If RspMsg = "" Then
                    _returnMessage = "伺服器沒有回傳資料"
                    ProcessMessage = "9002"
                    Exit Function
                End If
                Dim SRspD As SPPT_Remain_ResponseData = JsonConvert.DeserializeObject(Of SPPT_Remain_ResponseData)(RspMsg)
                If SRspD.State = False Then
                    _returnMessage = SRspD.Message
                    ProcessMessage = "0099"
                    Exit Function
                End If
                _returnMessage = "1," & SRspD.Message
                ProcessMessage = "0000"
                Exit Function
            ' Same form as QREMAINA but sends q_points instead of q_remains.
            Case "QPOINTAD"
                EndPoint = "post_qpoint.php"
                SvrMsg = "token=" & WebUtility.UrlEncode(RtnToken) & "&"
                SvrMsg = SvrMsg & "phone=" & WebUtility.UrlEncode(MsgAry(0)) & "&"
                SvrMsg = SvrMsg & "q_number=" & WebUtility.UrlEncode(MsgAry(1)) & "&"
                SvrMsg = SvrMsg & "q_points=" & WebUtility.UrlEncode(MsgAry(2))
                RspMsg = SendMessage(EndPoint, SvrMsg)
                If RspMsg = "" Then
                    _returnMessage = "伺服器沒有回傳資料"
                    ProcessMessage = "9002"
                    Exit Function
                End If
                Dim SRspD As SPPT_Remain_ResponseData = JsonConvert.DeserializeObject(Of SPPT_Remain_ResponseData)(RspMsg)
                If SRspD.State = False Then
                    _returnMessage = SRspD.Message
                    ProcessMessage = "0099"
                    Exit Function
                End If
                _returnMessage = "1," & SRspD.Message
                ProcessMessage = "0000"
                Exit Function
            ' Sends id, point amount and remarks to the endpoint named in EndPoint.
            Case "DELPOINT"
                EndPoint = "post_point_never.php"
                SvrMsg = "token=" & WebUtility.UrlEncode(RtnToken) & "&"
                SvrMsg = SvrMsg & "id=" & WebUtility.UrlEncode(MsgAry(0)) & "&"
                SvrMsg = SvrMsg & "point=" & WebUtility.UrlEncode(MsgAry(1)) & "&"
                SvrMsg = SvrMsg & "remarks=" & WebUtility.UrlEncode(MsgAry(2))
                RspMsg = SendMessage(EndPoint, SvrMsg)
                If RspMsg = "" Then
                    _returnMessage = "伺服器沒有回傳資料"
                    ProcessMessage = "9002"
                    Exit Function
                End If
                Dim SRspD As SPPT_Remain_ResponseData = JsonConvert.DeserializeObject(Of SPPT_Remain_ResponseData)(RspMsg)
                If SRspD.State = False Then
                    _returnMessage = SRspD.Message
                    ProcessMessage = "0099"
                    Exit Function
                End If
                _returnMessage = "1," & SRspD.Message
                ProcessMessage = "0000"
                Exit Function
            ' Unknown types make no network call.
            Case Else
                    _returnMessage = "不支援的交易"
                    ProcessMessage = "9003"
                    Exit Function
        End Select

    End Function
    ''' <summary>
    ''' Returns the raw response body, or "" when no response could be obtained; callers map "" to
    ''' "9002". If no URL was configured, a built-in default is written into the shared mUrl, so
    ''' later calls from every instance reuse it.
    ''' </summary>
    Private Function SendMessage(ByVal EndPoint As String, ByVal Message As String) As String
        Dim ResponseFromServer As String = ""
        WriteLog("mURL url = " & mUrl, _logFile)
        If mUrl = "" Then
            WriteLog("SPPT url is null ", _logFile)
            mUrl = "https://api.loyalty.example/api/"
        Else
            WriteLog("mUrl is not empty ", _logFile)
        End If
        WriteLog("mURL url = " & mUrl, _logFile)
        Dim SvrUrl As String = mUrl & EndPoint
        WriteLog("送出的網址:" & vbCrLf & SvrUrl, _logFile)
        ' The token value is masked before logging. For example, "token=abc&id=1" is logged as
        ' "token=***&id=1".
        WriteLog("送出的訊息:" & vbCrLf & Regex.Replace(Message, "token=[^&]*", "token=***"), _logFile)
        ' The body is encoded as UTF-8, and ContentLength is set from the byte count rather than
        ' the character count, since these differ for non-ASCII text.
        Dim byteArray() As Byte = Encoding.UTF8.GetBytes(Message)
        ' Both settings are process-wide ServicePointManager properties and affect every other
        ' HTTP call in the application. The callback accepts a certificate only when no SSL policy
        ' errors are reported.
        ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateServerCertificate
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        Dim request As WebRequest = WebRequest.Create(SvrUrl)
        request.Method = "POST"

        request.ContentType = "application/x-www-form-urlencoded"
        Dim dataStream As Stream = Nothing
        Try
            ' A failure while writing the body is logged but not returned, so the code still goes
            ' on to request a response.
            request.ContentLength = byteArray.Length
            dataStream = request.GetRequestStream()
            dataStream.Write(byteArray, 0, byteArray.Length)
            dataStream.Close()
        Catch ex As Exception
            WriteErr(ex, "SPPT_Post.RequestWrite", _errFile)
            If dataStream IsNot Nothing Then dataStream.Close()
        End Try
        Dim responseStream As Stream = Nothing

        Try
            responseStream = request.GetResponse().GetResponseStream()
        Catch ex As WebException
            If ex.Response Is Nothing Then
                WriteErr(ex, "SPPT_Post.ResponseRead", _errFile)
                Return ""
            End If
            responseStream = ex.Response.GetResponseStream()
        Catch ex As Exception
            WriteErr(ex, "SPPT_Post.ResponseRead", _errFile)
            Return ""
        End Try

        ' The reply is decoded as UTF-8 regardless of any charset the server declares.
        Dim sr As New StreamReader(responseStream, Encoding.UTF8)
        ResponseFromServer = sr.ReadToEnd()
        sr.Close()
        responseStream.Close()
        WriteLog("收到的訊息:" & vbCrLf & System.Text.RegularExpressions.Regex.Unescape(ResponseFromServer), _logFile)

        SendMessage = ResponseFromServer

    End Function
    ''' <summary>
    ''' Returns True only when the sslPolicyErrors value equals None.
    ''' </summary>
    Private Function ValidateServerCertificate(ByVal sender As Object,
                                             ByVal certification As System.Security.Cryptography.X509Certificates.X509Certificate,
                                             ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain,
                                             ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function
    ''' <summary>
    ''' Minimal reply shape used where only success and message matter. Defaults of False and ""
    ''' apply when the JSON omits a field.
    ''' </summary>
    Public Class SPPT_STD_ResponseData
        Public Property State As Boolean = False
        Public Property Message As String = ""
    End Class

    ''' <summary>
    ''' Single-object data reply; QUERYPOT reads Points from it.
    ''' </summary>
    Public Class SPPT_QueryPoint_ResponseData
        Public Property State As Boolean = False
        Public Property Message As String = ""
        Public Property Data As SPPT_Point_Data
    End Class
    ''' <summary>
    ''' Here data is a JSON array. A single object in that field would fail to deserialize into the
    ''' List.
    ''' </summary>
    Public Class SPPT_Remain_ResponseData
        Public Property State As Boolean = False
        Public Property Message As String = ""
        Public Property Data As List(Of SPPT_Point_Data)
    End Class
    ''' <summary>
    ''' Both values are Integer, so a non-numeric JSON value makes deserialization throw.
    ''' </summary>
    Public Class SPPT_Point_Data
        Public Property ID As Integer = 0
        Public Property Points As Integer = 0
    End Class
    Public Class SPPT_QueryVIP_ResponseData
        Public Property State As Boolean = False
        Public Property Message As String = ""
        Public Property Data As SPPT_MemberData
    End Class
    ''' <summary>
    ''' Points is held as text here, unlike SPPT_Point_Data, so any JSON value is copied into the
    ''' VIP result as is. The tickets list stays Nothing when the reply omits it, which the VIP
    ''' branch checks.
    ''' </summary>
    Public Class SPPT_MemberData
        Public Property ID As String = ""
        Public Property Name As String = ""
        Public Property Phone As String = ""
        Public Property Points As String = ""
        Public Property Tier As String = ""
        Public Property tickets As List(Of SPPT_TicketData)
    End Class
    ''' <summary>
    ''' Discount is an Integer, while the ID fields are strings; a fractional discount in the JSON
    ''' would fail deserialization.
    ''' </summary>
    Public Class SPPT_TicketData
        Public Property ID As String = ""
        Public Property Ticket_ID As String = ""
        Public Property Title As String = ""
        Public Property Introd As String = ""
        Public Property Discount As Integer = 0
        Public Property Expiry_Date As String = ""
    End Class
    ''' <summary>
    ''' Reply to a ticket check, with a single ticket object under Data.
    ''' </summary>
    Public Class SPPT_QueryTicket_ResponseData
        Public Property State As Boolean = False
        Public Property Message As String = ""
        Public Property Data As SPPT_QueryTicket_Data
    End Class
    ''' <summary>
    ''' Unlike SPPT_TicketData, Ticket_ID and ID are Integers here, so the server must send numeric
    ''' values for this reply.
    ''' </summary>
    Public Class SPPT_QueryTicket_Data
        Public Property Ticket_ID As Integer = 0
        Public Property Title As String = ""
        Public Property Introd As String = ""
        Public Property Discount As Integer = 0
        Public Property Expiry_Date As String = ""
        Public Property ID As Integer = 0

    End Class
End Class
