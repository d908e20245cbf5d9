' Redeems, or reverse-redeems, one voucher through a remote HTTPS JSON service and reports a short
' result code to the caller. GetWebParam loads shared settings from an ini section, and it must
' run first or the base URL and credentials stay empty. ProcessMessage copies those settings into
' instance fields, lets trailing input fields override them, builds the JSON body and calls
' SendData_Post. SendData_Post signs the body with an HMAC-SHA256 key, posts it with custom
' headers and hands back the raw reply, which is deserialized into the nested ResponseData,
' TxnInfo and Voucher classes.
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.IO
Imports System.Text
Imports Newtonsoft.Json

Public Class LineTK
    Implements IWebService

    ''' <summary>
    ''' Ini section name that GetWebParam reads every service setting from.
    ''' </summary>
    Private Const TKAPID As String = "LNTK"

    ''' <summary>
    ''' Log and error file paths come from the constructor; every WriteLog and WriteErr call in the
    ''' class uses them.
    ''' </summary>
    Private _logFile As String = ""
    Private _errFile As String = ""
    ''' <summary>
    ''' Detail text from the last ProcessMessage call, such as the server's error message or the
    ''' redeemed product code.
    ''' </summary>
    Private _returnMessage As String = ""

    'Get from ini files
    Private Shared mUrl As String = ""
    ''' <summary>
    ''' Raw flag text; only the UseGateway property interprets it.
    ''' </summary>
    Private Shared mUseGateway As String = ""
    Private Shared mChannelID As String = ""
    Private Shared mSecretKey As String = ""
    Private Shared mGatewayIP As String = ""
    Private Shared mGatewayPort As String = ""
    Private Shared mStoreID As String = ""
    Private Shared mPOSID As String = ""

    ''' <summary>
    ''' Per-call copies of the shared settings, so an override in one message does not change the
    ''' values used by later calls.
    ''' </summary>
    Private _posID As String = ""
    Private _storeID As String = ""
    Private _channelID As String = ""
    Private _secretKey As String = ""

    Public Shared Sub GetWebParam()
        mUrl = getIni(TKAPID, "WebUrl")
        If RightFS(mUrl, 1) <> "/" Then mUrl = mUrl & "/"
        mSecretKey = getIni(TKAPID, "SecretKey")
        mChannelID = getIni(TKAPID, "Channel")
        mStoreID = getIni(TKAPID, "StoreID")
        mPOSID = getIni(TKAPID, "POSID")
        mUseGateway = getIni(TKAPID, "UseGateway")
        mGatewayPort = getIni(TKAPID, "GatewayPortNo")
        mGatewayIP = getIni(TKAPID, "GatewayIP")
        If mGatewayIP = "" Then mGatewayIP = getIni("PARAM", "GatewayIP")
        If mGatewayPort = "" Then mGatewayPort = getIni("PARAM", "Port")
    End Sub

    Public Shared ReadOnly Property ChannelID() As String
        Get
            Return mChannelID
        End Get
    End Property


    Public Shared ReadOnly Property SecretKey() As String
        Get
            Return mSecretKey
        End Get
    End Property
    Public Shared ReadOnly Property POSID() As String
        Get
            Return mPOSID
        End Get
    End Property

    Public Shared ReadOnly Property StoreID() As String
        Get
            Return mStoreID
        End Get
    End Property

    Public Shared ReadOnly Property GatewayIP() As String
        Get
            Return mGatewayIP
        End Get
    End Property

    Public Shared ReadOnly Property GatewayPort() As String
        Get
            Return mGatewayPort
        End Get
    End Property

    ''' <summary>
    ''' The flag is upper-cased first, so "y" and "Y" both give True; empty or any other text gives
    ''' False.
    ''' </summary>
    Public Shared ReadOnly Property UseGateway() As Boolean
        Get
            If mUseGateway.ToUpper = "Y" Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property


    Public Sub New(LogFile As String, ErrFile As String)
        _logFile = LogFile
        _errFile = ErrFile
    End Sub

    ''' <summary>
    ''' Accepts a server certificate only when no SSL policy error is reported; SendData_Post
    ''' installs it as the process-wide callback.
    ''' </summary>
    Private Function ValidateServerCertificate(ByVal sender As Object, ByVal certification As X509Certificate, ByVal chain As X509Chain, ByVal sslPolicyErrors As SslPolicyErrors) As Boolean
        Return sslPolicyErrors = SslPolicyErrors.None
    End Function

    Public ReadOnly Property ReturnMessage() As String Implements IWebService.ReturnMessage
        Get
            Return _returnMessage
        End Get
    End Property

    ''' <summary>
    ''' MsgIn is comma-separated. Field 0 is the business day, 1 the request transaction id, 2 the
    ''' voucher number, 3 the redeem amount and 4 an optional original transaction id. The last five
    ''' fields are POS id, store id, channel id, secret key and timestamp. Returns "0000" on
    ''' success, "0099" when the server rejects the request, "9002" on an empty reply and "XXXX" for
    ''' an unknown type.
    ''' </summary>
    Public Function ProcessMessage(MsgType As String, MsgIn As String) As String Implements IWebService.ProcessMessage
        Dim xText() As String = Split(MsgIn, ",")

        _posID = mPOSID
        _storeID = mStoreID
        _channelID = mChannelID
        _secretKey = mSecretKey
        'MarkChange 20211110,收銀機因資料回指示交易模組帶不完整會Crash
        If App.EXEName <> "DRALETO" Then
            If FieldAt(xText, xText.Length - 5) <> "" Then
                _posID = FieldAt(xText, xText.Length - 5)
            End If
            If FieldAt(xText, xText.Length - 4) <> "" Then
                _storeID = FieldAt(xText, xText.Length - 4)
            End If
            If FieldAt(xText, xText.Length - 3) <> "" Then
                _channelID = FieldAt(xText, xText.Length - 3)
            End If
            If FieldAt(xText, xText.Length - 2) <> "" Then
                _secretKey = FieldAt(xText, xText.Length - 2)
            End If
            'xText(xText.Length - 1) timestamp
        End If

        Dim strSend As String = ""
        Dim strReturn As String = ""

        ' Trimmed and upper-cased, so "tkredeem " still matches.
        Select Case Trim(MsgType.ToUpper)
            Case "TKREDEEM"

                Dim loadUri As String = ""
                ' A non-empty original transaction id selects the reverse-redeem endpoint and adds
                ' originalRequestTransactionId to the body.
                If FieldAt(xText, 4) <> "" Then '需傳原始交易編號檢查兌換
                    loadUri &= "v1/payshop/vouchers/reverse-redeem"
                Else
                    loadUri &= "v1/payshop/vouchers/redeem"
                End If

                ' The JSON is built by concatenation. Business day and redeem amount go in without
                ' QuotDStr, so the caller must pass them as valid JSON number text or the body
                ' will not parse.
                strSend = "{" & QuotDStr("businessDay") & ":" & FieldAt(xText, 0)
                If FieldAt(xText, 4) <> "" Then '需傳原始交易編號檢查兌換
                    strSend &= "," & QuotDStr("originalRequestTransactionId") & ":" & QuotDStr(FieldAt(xText, 4))
                End If

                strSend &= "," & QuotDStr("requestTransactionId") & ":" & QuotDStr(FieldAt(xText, 1))
                strSend &= "," & QuotDStr("voucherList") & ":["               '開頭

                strSend &= "{" & QuotDStr("voucherNumber") & ":" & QuotDStr(FieldAt(xText, 2))
                strSend &= "," & QuotDStr("redeemAmount") & ":" & FieldAt(xText, 3)
                strSend &= "}"

                strSend &= "]"                                                '結束
                strSend &= "}"                                                '結束

                ' The Boolean result is ignored; the outcome is judged only from strReturn, so an
                ' HTTP error reply that carries a body is still parsed here.
                SendData_Post(loadUri, strSend, strReturn)

                ' Empty when no response could be read at all or the server sent an empty body.
                If strReturn = "" Then
                    _returnMessage = "伺服器沒有回傳資料"
                    ProcessMessage = "9002"
                Else
                    Dim resp As ResponseData = JsonConvert.DeserializeObject(Of ResponseData)(strReturn)
                    ' Any code other than "0000" counts as a rejection, and the server's own
                    ' message is passed through ReturnMessage.
                    If resp.ReturnCode <> "0000" Then
                        _returnMessage = resp.ReturnMessage
                        ProcessMessage = "0099"
                    Else
                        ' Only one voucher is sent, so the first entry of VoucherList is the
                        ' redeemed one; a reply without info or vouchers gives no product code.
                        _returnMessage = If(resp.Info?.VoucherList?.FirstOrDefault()?.ProductCode, "")
                        ProcessMessage = "0000"
                    End If
                End If
            ' Unknown message types clear ReturnMessage so stale text from an earlier call is not
            ' reported.
            Case Else
                _returnMessage = ""
                ProcessMessage = "XXXX"
        End Select
    End Function

    ''' <summary>
    ''' Bounds-checked indexer: a null array, a negative index or one past the end gives "" instead
    ''' of throwing. For three fields, FieldAt(x, 4) is "", so no reverse-redeem is chosen.
    ''' </summary>
    Private Shared Function FieldAt(fields() As String, index As Integer) As String
        If fields Is Nothing OrElse index < 0 OrElse index >= fields.Length Then Return ""
        Return fields(index)
    End Function

    ''' <summary>
    ''' Returns True only when GetResponse succeeds. For an HTTP error reply it returns False but
    ''' still sets ReturnMsg to the error body. When no response exists it returns False and leaves
    ''' ReturnMsg unchanged.
    ''' </summary>
    Private Function SendData_Post(WebUrl As String, SendMsg As String, ByRef ReturnMsg As String) As Boolean        'AppendInclude 20180713,特店服務必須要多帶單位代號
        Dim xReturn As String = ""

        'Step 1 Generate authorization key

        Dim requestTime As String = DateTimeToUnixTimestamp(Date.MinValue, True).ToString
        ' The signed text is the secret key, "/", the relative path, the body and the timestamp.
        ' It is built before WebUrl is prefixed with the base URL, so the signature covers only
        ' the relative path. The same timestamp is sent as the nonce header.
        Dim authStr = _secretKey & "/" & WebUrl & SendMsg & requestTime
        Dim authKey As String = HMAC_SHA256_64Base(authStr, _secretKey, basCrypt.UrlEnCodeEnum.None)

        '送出的訊息
        WebUrl = mUrl & WebUrl
        WriteLog("送出的網址:" & vbCrLf & WebUrl, _logFile)
        ' Mid drops the secret-key prefix from the logged text by starting one character after its
        ' length.
        WriteLog("加密前驗證碼:" & vbCrLf & Mid(authStr, Len(_secretKey) + 1), _logFile)
        WriteLog("送出的訊息:" & vbCrLf & SendMsg, _logFile)

        ' ContentLength uses the UTF-8 byte count rather than the character count, so non-ASCII
        ' text is measured correctly.
        Dim byteArray() As Byte = Encoding.UTF8.GetBytes(SendMsg)

        ' Both settings are process-wide on ServicePointManager, so they also apply to other
        ' WebRequest calls in the process; only TLS 1.2 is offered.
        ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateServerCertificate
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        Dim request As WebRequest = WebRequest.Create(WebUrl)
        request.Method = "POST"
        request.ContentType = "application/json"
        request.Headers.Add("X-LINE-ChannelId", _channelID)
        WriteLog("X-LINE-ChannelId:" & _channelID, _logFile)
        request.Headers.Add("X-LINE-ShopCode", _storeID)
        WriteLog("X-LINE-ShopCode:" & _storeID, _logFile)
        ' The terminal header is added only when a POS id exists; channel, shop, authorization and
        ' nonce headers are always sent, even when empty.
        If _posID <> "" Then
            request.Headers.Add("X-LINE-TerminalCode", _posID)
            WriteLog("X-LINE-TerminalCode:" & _posID, _logFile)
        End If
        request.Headers.Add("X-LINE-Authorization", authKey)
        WriteLog("X-LINE-Authorization:" & authKey, _logFile)
        request.Headers.Add("X-LINE-Nonce", requestTime)
        WriteLog("X-LINE-Nonce:" & requestTime, _logFile)

        ' A write failure is logged and not rethrown, and execution continues to the response
        ' step.
        Try
            request.ContentLength = byteArray.Length
            Dim dataStream As Stream = request.GetRequestStream()
            dataStream.Write(byteArray, 0, byteArray.Length)
            dataStream.Close()
        Catch ex As Exception
            WriteErr(ex, "LineTK.SendData_Post.RequestWrite", _errFile)
        End Try

        Dim IsOK As Boolean = False
        Dim respStream As Stream = Nothing
        Try
            respStream = request.GetResponse().GetResponseStream()
            IsOK = True
        Catch exWeb As WebException
            If exWeb.Response Is Nothing Then
                WriteErr(exWeb, "LineTK.SendData_Post.ResponseRead", _errFile)
                Return False
            End If
            respStream = exWeb.Response.GetResponseStream()
        Catch ex As Exception
            WriteErr(ex, "LineTK.SendData_Post.ResponseRead", _errFile)
            Return False
        End Try

        ' The reply is decoded as UTF-8 regardless of the response's declared charset.
        Dim receiveStream = New StreamReader(respStream, Encoding.UTF8)
        xReturn = receiveStream.ReadToEnd
        receiveStream.Close()
        respStream.Close()

        WriteLog("收到的訊息:" & vbCrLf & xReturn, _logFile)
        ReturnMsg = xReturn
        Return IsOK

    End Function

    ''' <summary>
    ''' Deserialization target for the reply. Json.NET matches JSON property names
    ''' case-insensitively by default, so camel-case keys fill these properties.
    ''' </summary>
    Public Class ResponseData
        Private _ReturnCode As String = ""
        Private _ReturnMessage As String = ""
        ''' <summary>
        ''' Nothing when the reply has no info object, which is why ProcessMessage uses
        ''' null-conditional access.
        ''' </summary>
        Private _Info As TxnInfo

        Public Property ReturnCode() As String
            Get
                Return _ReturnCode
            End Get
            Set(Value As String)
                _ReturnCode = Value
            End Set
        End Property
        Public Property ReturnMessage() As String
            Get
                Return _ReturnMessage
            End Get
            Set(Value As String)
                _ReturnMessage = Value
            End Set
        End Property
        Public Property Info() As TxnInfo
            Get
                Return _Info
            End Get
            Set(Value As TxnInfo)
                _Info = Value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Transaction details from the reply; dates and amounts are kept as strings, which Json.NET
    ''' fills from JSON numbers or text.
    ''' </summary>
    Public Class TxnInfo
        Private _RequestTransactionId As String = ""
        Private _OriginalRequestTransactionId As String = ""
        Private _TransactionDate As String = ""
        Private _TransactionAmount As String = ""
        ''' <summary>
        ''' Nothing when the reply omits the list, and an empty list when it is present but empty;
        ''' FirstOrDefault covers both in ProcessMessage.
        ''' </summary>
        Private _VoucherList As List(Of Voucher)

        Public Property RequestTransactionId() As String
            Get
                Return _RequestTransactionId
            End Get
            Set(Value As String)
                _RequestTransactionId = Value
            End Set
        End Property

        Public Property OriginalRequestTransactionId() As String
            Get
                Return _OriginalRequestTransactionId
            End Get
            Set(Value As String)
                _OriginalRequestTransactionId = Value
            End Set
        End Property

        Public Property TransactionDate() As String
            Get
                Return _TransactionDate
            End Get
            Set(Value As String)
                _TransactionDate = Value
            End Set
        End Property

        Public Property TransactionAmount() As String
            Get
                Return _TransactionAmount
            End Get
            Set(Value As String)
                _TransactionAmount = Value
            End Set
        End Property

        Public Property VoucherList() As List(Of Voucher)
            Get
                Return _VoucherList
            End Get
            Set(Value As List(Of Voucher))
                _VoucherList = Value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' One voucher entry of the reply; ProcessMessage reads only ProductCode, from the first entry.
    ''' </summary>
    Public Class Voucher
        Private _VoucherType As String = ""
        Private _VoucherNumber As String = ""
        Private _VoucherStatus As String = ""
        Private _ProductName As String = ""
        Private _ProductCode As String = ""
        Private _ProductPrice As String = ""
        Private _Balance As String = ""
        Private _Quantity As String = ""
        Private _RedeemAmount As String = ""

        Public Property VoucherType() As String
            Get
                Return _VoucherType
            End Get
            Set(Value As String)
                _VoucherType = Value
            End Set
        End Property

        Public Property VoucherNumber() As String
            Get
                Return _VoucherNumber
            End Get
            Set(Value As String)
                _VoucherNumber = Value
            End Set
        End Property

        Public Property VoucherStatus() As String
            Get
                Return _VoucherStatus
            End Get
            Set(Value As String)
                _VoucherStatus = Value
            End Set
        End Property

        Public Property ProductName() As String
            Get
                Return _ProductName
            End Get
            Set(Value As String)
                _ProductName = Value
            End Set
        End Property

        Public Property ProductCode() As String
            Get
                Return _ProductCode
            End Get
            Set(Value As String)
                _ProductCode = Value
            End Set
        End Property

        Public Property ProductPrice() As String
            Get
                Return _ProductPrice
            End Get
            Set(Value As String)
                _ProductPrice = Value
            End Set
        End Property

        Public Property Balance() As String
            Get
                Return _Balance
            End Get
            Set(Value As String)
                _Balance = Value
            End Set
        End Property

        Public Property Quantity() As String
            Get
                Return _Quantity
            End Get
            Set(Value As String)
                _Quantity = Value
            End Set
        End Property

        Public Property RedeemAmount() As String
            Get
                Return _RedeemAmount
            End Get
            Set(Value As String)
                _RedeemAmount = Value
            End Set
        End Property

    End Class


End Class
