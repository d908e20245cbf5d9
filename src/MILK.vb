' Exchanges member lookups, coupon redemptions and store orders with a remote membership web
' service. GetWebParam loads shared settings once from an INI section. Each instance's
' ProcessMessage then gets or reuses a bearer token, builds a JSON request from comma-separated
' input and encrypts it with the shared key and IV. It posts the request, then decrypts and
' flattens the reply. The token, URLs, credentials and key material are Shared, so a token
' refreshed by one instance is used by every instance. GetWebParam must run before GetToken or
' ProcessMessage, because every shared field starts empty. The nested classes are the Json.NET
' shapes of the replies, and their ToString overrides produce the comma-joined text left in
' ReturnMessage.
Imports System.Text
Imports System.Security.Cryptography
Imports System.Net
Imports System.IO
Imports Newtonsoft.Json

Public Class MILK
    Implements IWebService
    ''' <summary>
    ''' Names the INI section that GetWebParam reads and that GetToken writes the token and its date
    ''' back into.
    ''' </summary>
    Private Const TKAPID As String = "MILK"
    ''' <summary>
    ''' Shared settings filled by GetWebParam; GetToken also replaces mToken and mTokenDate and
    ''' persists them, so all instances share one token.
    ''' </summary>
    Private Shared mToken As String = ""
    Private Shared mUrl As String = ""
    Private Shared mUseGateway As String = ""
    Private Shared mGatewayIP As String = ""
    Private Shared mGatewayPort As String = ""
    Private Shared mTokenURL As String = ""
    Private Shared mClient_ID As String = ""
    Private Shared mClient_Secret As String = ""
    Private Shared mTokenDate As String = ""
    Private Shared mHashKey As String = ""
    Private Shared mHashIV As String = ""
    ''' <summary>
    ''' Per-instance state: the result text of the last ProcessMessage call, and the log and error
    ''' file paths given to the constructor.
    ''' </summary>
    Private _returnMessage As String = ""
    Private _logFile As String = ""
    Private _errFile As String = ""
    ''' <summary>
    ''' Loads every shared setting from the MILK INI section and must be called before any token or
    ''' message call, since the fields start as empty strings.
    ''' </summary>
    Public Shared Sub GetWebParam()
        mUrl = getIni(TKAPID, "WebUrl")
        If mUrl = "" Then WriteLog("沒有抓到URL:" & gINIFile)
        ' The trailing slash lets endpoint paths be appended directly, so a WebUrl ending in "api"
        ' joined with "v1/orders/store" becomes "api/v1/orders/store".
        If RightFS(mUrl, 1) <> "/" Then mUrl = mUrl & "/"
        mTokenURL = getIni(TKAPID, "TokenUrl")
        If RightFS(mTokenURL, 1) <> "/" Then mTokenURL = mTokenURL & "/"
        mUseGateway = getIni(TKAPID, "UseGateway")
        mGatewayPort = getIni(TKAPID, "GatewayPortNo")
        mGatewayIP = getIni(TKAPID, "GatewayIP")
        ' Gateway IP and port fall back to the general PARAM section when the MILK section leaves
        ' them blank.
        If mGatewayIP = "" Then mGatewayIP = getIni("PARAM", "GatewayIP")
        If mGatewayPort = "" Then mGatewayPort = getIni("PARAM", "Port")
        mClient_ID = getIni(TKAPID, "Client_ID")
        mClient_Secret = getIni(TKAPID, "Client_Secret")
        ' The token and its date are read back from the INI file so a token obtained earlier the
        ' same day is reused after a restart.
        mTokenDate = getIni(TKAPID, "Token_Date")
        mToken = getIni(TKAPID, "Token")
        mHashKey = getIni(TKAPID, "Hash_Key")
        mHashIV = getIni(TKAPID, "Hash_IV")
    End Sub

    ''' <summary>
    ''' Looks up a shared setting by key, ignoring case, so "Token" and "token" both return mToken;
    ''' any key not matched returns "".
    ''' </summary>
    Public Shared ReadOnly Property Param(Key As String) As String
        Get
            Select Case Key.ToLower
                Case "token"
                    Return mToken
                Case "url"
                    Return mUrl
                Case "gatewayport"
                    Return mGatewayPort
                Case "usegateway"
                    Return mUseGateway
                Case "gatewayip"
                    Return mGatewayIP
                Case "client_id"
                    Return mClient_ID
                Case "client_secret"
                    Return mClient_Secret
                Case "token_date"
                    Return mTokenDate
                Case "hash_key"
                    Return mHashKey
                Case "hash_iv"
                    Return mHashIV
            End Select
            Return ""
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
    ''' True only when the UseGateway setting is "Y" in either case; any other value, including
    ''' blank, gives False.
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
    Public Shared ReadOnly Property Url() As String
        Get
            Return mUrl
        End Get
    End Property
    Public Shared ReadOnly Property Client_ID() As String
        Get
            Return mClient_ID
        End Get
    End Property
    Public Shared ReadOnly Property Client_Secret() As String
        Get
            Return mClient_Secret
        End Get
    End Property
    Public Shared ReadOnly Property Hash_key() As String
        Get
            Return mHashKey
        End Get
    End Property
    Public Shared ReadOnly Property Hash_IV() As String
        Get
            Return mHashIV
        End Get
    End Property
    Public Shared ReadOnly Property Token_Date() As String
        Get
            Return mTokenDate
        End Get
    End Property

    ''' <summary>
    ''' Holds the text from the last ProcessMessage call: either an error message, or
    ''' "code,message," followed by the reply object's ToString on success.
    ''' </summary>
    Public ReadOnly Property ReturnMessage As String Implements IWebService.ReturnMessage
        Get
            Return _returnMessage
        End Get
    End Property
    Public Sub New(LogFile As String, ErrFile As String)
        _logFile = LogFile
        _errFile = ErrFile
    End Sub
    ''' <summary>
    ''' Reuses the cached token when its stored date equals today's "yyyy-MM-dd" date. Otherwise it
    ''' posts a client-credentials request to TokenUrl plus "oauth/token" and, on success, updates
    ''' the shared token and persists it. Failure text goes to the ByRef ReturnMessage parameter,
    ''' not to the instance property.
    ''' </summary>
    Public Function GetToken(ByRef ReturnMessage As String) As Boolean
        Dim mToday As String = Format(Now, "yyyy-MM-dd")
        ' Reuse is decided by calendar date alone; expires_in from the reply is never read, so a
        ' token obtained just before midnight is refreshed on the first call after it.
        If mToday = mTokenDate Then Return True
        Dim mEndPoint As String = mTokenURL & "oauth/token"
        Dim mMessage As String = "{" & QuotDStr("grant_type") & ":" & QuotDStr("client_credentials")
        mMessage = mMessage & "," & QuotDStr("client_id") & ":" & QuotDStr(mClient_ID)
        mMessage = mMessage & "," & QuotDStr("client_secret") & ":" & QuotDStr(mClient_Secret)
        mMessage = mMessage & "}"
        Dim mErrCode As String = ""
        ' Bearer is False here because no token exists yet; SendMessage then omits the
        ' Authorization header and masks the body, which carries the client secret, in the log.
        Dim mRet As String = SendMessage(mEndPoint, mMessage, mErrCode, False)
        If mRet = "" Then
            ReturnMessage = "取得Token:伺服器未回傳資料"
            Return False
        Else
            Dim tokenResponse As MILK_Token_ResponseData = Nothing
            Try
                tokenResponse = JsonConvert.DeserializeObject(Of MILK_Token_ResponseData)(mRet)
            Catch ex As Exception
                WriteErr(ex, "MILK.GetToken", _errFile)
            End Try
            ' A reply that does not parse, carries a message or brings no access token is a
            ' failure.
            If tokenResponse Is Nothing OrElse tokenResponse.message <> "" OrElse String.IsNullOrEmpty(tokenResponse.access_token) Then
                ReturnMessage = "取得Token發生錯誤"
                Return False
            Else
                ' The token and today's date are saved both in memory and in the INI file, so
                ' later calls that day and later process starts skip the request.
                mToken = tokenResponse.access_token
                mTokenDate = mToday
                putIni(TKAPID, "Token", mToken)
                putIni(TKAPID, "Token_Date", mTokenDate)
                Return True
            End If
        End If
    End Function
    ''' <summary>
    ''' Returns a status string: "9000" when no token could be obtained, "9999" for an unknown
    ''' MsgType, "9002" when the reply is empty or unparseable, "0" plus the server code when the
    ''' server reports failure, and "0000" on success. ReturnMessage carries the detail in each
    ''' case.
    ''' </summary>
    Public Function ProcessMessage(MsgType As String, MsgIn As String) As String Implements IWebService.ProcessMessage
        Dim mReturnMessage As String = ""
        If Not GetToken(mReturnMessage) Then
            _returnMessage = mReturnMessage
            Return "9000"
        End If
        Dim mEP As String = ""
        ' MsgIn is positional comma-separated input; searchdd reads three values, coupused four
        ' and ordersed six, in the order of the JSON fields built below.
        Dim mParams() As String = Split(MsgIn, ",")
        Dim mMessage As String = ""
        ' MsgType is compared in lower case, so "SEARCHDD" and "searchdd" select the same request.
        Select Case MsgType.ToLower
            Case "searchdd"
                '2.4	查詢會員資料
                mEP = "v1/members/search"
                mMessage = "{" & QuotDStr("account_type") & ":" & QuotDStr(mParams(0))
                mMessage = mMessage & "," & QuotDStr("account_value") & ":" & QuotDStr(mParams(1))
                mMessage = mMessage & "," & QuotDStr("country_code") & ":" & QuotDStr(mParams(2))
                mMessage = mMessage & "}"
            Case "coupused"
                mEP = "v1/members/coupons/redeem"
                mMessage = "{" & QuotDStr("cell_phone") & ":" & QuotDStr(mParams(0))
                mMessage = mMessage & "," & QuotDStr("code") & ":" & QuotDStr(mParams(1))
                mMessage = mMessage & "," & QuotDStr("store_code") & ":" & QuotDStr(mParams(2))
                mMessage = mMessage & "," & QuotDStr("merchant_order_number") & ":" & QuotDStr(mParams(3))
                mMessage = mMessage & "}"
            Case "ordersed"
                mEP = "v1/orders/store"
                mMessage = "{" & QuotDStr("cell_phone") & ":" & QuotDStr(mParams(0))
                mMessage = mMessage & "," & QuotDStr("merchant_order_number") & ":" & QuotDStr(mParams(1))
                mMessage = mMessage & "," & QuotDStr("store_code") & ":" & QuotDStr(mParams(2))
                mMessage = mMessage & "," & QuotDStr("net_amount_total") & ":" & QuotDStr(mParams(3))
                mMessage = mMessage & "," & QuotDStr("amount_total") & ":" & QuotDStr(mParams(4))
                mMessage = mMessage & "," & QuotDStr("items") & ":["
                ' The sixth parameter lists items separated by ":", each with six "@"-separated
                ' parts. For example, "A1@Tea@30@2@D@T:B2@Cake@50@1@F@C" produces two item objects
                ' with sku A1 and B2.
                Dim mParam As String() = Split(mParams(5), ":")
                For i As Integer = 0 To mParam.Length - 1
                    If i <> 0 Then mMessage &= ","
                    Dim mDet As String() = Split(mParam(i), "@")
                    mMessage &= "{" & QuotDStr("sku") & ":" & QuotDStr(mDet(0))
                    mMessage &= "," & QuotDStr("name") & ":" & QuotDStr(mDet(1))
                    ' Price and qty are inserted without quoting so they go out as JSON numbers,
                    ' while the other item fields are passed through QuotDStr.
                    mMessage &= "," & QuotDStr("price") & ":" & mDet(2)
                    mMessage &= "," & QuotDStr("qty") & ":" & mDet(3)
                    mMessage &= "," & QuotDStr("category1") & ":" & QuotDStr(mDet(4))
                    mMessage &= "," & QuotDStr("category2") & ":" & QuotDStr(mDet(5))
                    mMessage &= "}"
                Next
                mMessage &= "]}"
            ' Unknown types are rejected before any network call, but only after GetToken has
            ' already run.
            Case Else
                _returnMessage = "不支援的交易:" & MsgType
                Return "9999"
        End Select
        '"status": true,
        '"code": "",
        '"message": "",
        '"errs": "",
        '"data":
        '    {}
        Dim mEncJSON As String = AES_Encrypt(mMessage, mHashKey, mHashIV, "Base64")
        ' The plain JSON built above goes through AES_Encrypt with the shared key and IV in Base64
        ' form. The result is then sent as the single "data" field of an outer JSON object.
        mMessage = "{" & QuotDStr("data") & ":" & QuotDStr(mEncJSON) & "}"
        ' mUrl already ends with "/" from GetWebParam, so the relative endpoint path joins
        ' directly.
        mEP = mUrl & mEP

        Dim mErrCode As String = ""
        Dim mRet As String = SendMessage(mEP, mMessage, mErrCode, True)

        ' SendMessage returns "" when no response stream could be obtained at all, including when
        ' a WebException arrives without a response.
        If mRet = "" Then
            _returnMessage = "沒有收到伺服器回傳的資料"
            Return "9002"
        End If

        Dim mAPIRes As MILK_ResponseData = Nothing
        Try
            mAPIRes = JsonConvert.DeserializeObject(Of MILK_ResponseData)(mRet)
        Catch ex As Exception
            _returnMessage = "無法解析伺服器回傳的訊息"
            WriteErr(ex, "MILK_Post.ProcessMessage", _errFile)
            Return "9002"
        End Try
        ' The outer envelope is plain JSON. When status is false or missing (its default is
        ' False), the server's message is kept, and for example code "123" is returned as "0123".
        If Not mAPIRes.status Then
            _returnMessage = mAPIRes.message
            Return "0" & mAPIRes.code
        End If
        ' Only the envelope's data field is encrypted; it is decrypted with the same key and IV
        ' used for the request before being parsed into the per-type shape.
        mRet = AES_Decrypt(mAPIRes.data, mHashKey, mHashIV, "Base64")
        WriteLog("解密的資料:" & mRet, _logFile)
        ' The second dispatch mirrors the first, pairing each request type with its reply class so
        ' ReturnMessage becomes "code,message," plus that class's comma-joined fields.
        Select Case MsgType.ToLower
            Case "searchdd"
                Dim memberData As MILK_Member_Data = JsonConvert.DeserializeObject(Of MILK_Member_Data)(mRet)
                _returnMessage = mAPIRes.code & "," & mAPIRes.message & "," & memberData.ToString
                Return "0000"
            Case "coupused"
                Dim redeemdata As MILK_Ticket_Redeem_ResponseData = JsonConvert.DeserializeObject(Of MILK_Ticket_Redeem_ResponseData)(mRet)
                _returnMessage = mAPIRes.code & "," & mAPIRes.message & "," & redeemdata.ToString
                Return "0000"
            Case "ordersed"
                Dim ordersenddata As MILK_OrderSend_Data = JsonConvert.DeserializeObject(Of MILK_OrderSend_Data)(mRet)
                _returnMessage = mAPIRes.code & "," & mAPIRes.message & "," & ordersenddata.ToString
                Return "0000"
            Case Else
                _returnMessage = ""
                Return "XXXX"
        End Select

    End Function
    ''' <summary>
    ''' Posts Message as UTF-8 JSON to EndPoint and returns the response body as text. An HTTP error
    ''' response's body is still returned so the caller can parse the server's error envelope. Only
    ''' a missing response or another exception yields "".
    ''' </summary>
    Private Function SendMessage(ByVal EndPoint As String, ByVal Message As String, ByRef ErrCode As String, Optional Bearer As Boolean = True) As String
        Const ERR_CODE As String = "ERR"
        Dim readData As String = ""
        ' ErrCode starts as "ERR" and is cleared only when GetResponse succeeds, so an
        ' error-status reply returns its body while ErrCode stays "ERR".
        ErrCode = ERR_CODE
        Dim mApiURL As String = EndPoint
        WriteLog("送出的網址:" & vbCrLf & mApiURL, _logFile)
        ' Token requests have their body replaced in the log by a placeholder because it contains
        ' the client credentials.
        WriteLog("送出的訊息:" & vbCrLf & If(Bearer, Message, "(token request)"), _logFile)
        Dim messageData As Byte() = System.Text.Encoding.UTF8.GetBytes(Message)
        ' Both settings are process-wide on ServicePointManager, so they are reassigned on every
        ' call and affect all other requests the process makes.
        System.Net.ServicePointManager.ServerCertificateValidationCallback = New System.Net.Security.RemoteCertificateValidationCallback(AddressOf ValidateServerCertificate)
        ' 啟用TLS 1.2
        System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        Dim request As System.Net.HttpWebRequest = (TryCast(WebRequest.Create(mApiURL), System.Net.HttpWebRequest))
        request.Method = "POST"
        ' The timeout is in milliseconds, giving sixty seconds for the request.
        request.Timeout = 60000
        request.ContentType = "application/json"
        request.ContentLength = messageData.Length
        ' Authenticated calls send the shared token as a Bearer header and log it masked; the
        ' token request instead sends a fixed UserAgent string.
        If Bearer Then
            request.Headers.Add("Authorization", "Bearer " & mToken & "")
            WriteLog("Authorization:Bearer ***", _logFile)
        Else
            request.UserAgent = "Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.1; SV1; .NET CLR 1.1.4322; .NET CLR 2.0.50727)"
        End If


        Try
            request.ContentLength = messageData.Length
            Dim requestStream As System.IO.Stream = request.GetRequestStream()
            requestStream.Write(messageData, 0, messageData.Length)
            requestStream.Close()
        Catch ex As Exception
            WriteErr(ex, "MILK_Post.RequestWrite", _errFile)
            WriteLog("ERROR : " & ex.Message)
        End Try

        Dim responseStream As System.IO.Stream = Nothing
        Try
            ' Reaching this line means a success status, so ErrCode is cleared to signal that the
            ' reply is not an error response.
            responseStream = request.GetResponse().GetResponseStream()
            ErrCode = ""
        Catch ex As System.Net.WebException
            If ex.Response Is Nothing Then
                WriteErr(ex, "MILK_Post.ResponseRead", _errFile)
                Return ""
            End If
            ' HttpWebRequest raises WebException for error statuses; reading ex.Response keeps the
            ' server's JSON error body available to the caller.
            responseStream = ex.Response.GetResponseStream()

        Catch ex As Exception
            WriteErr(ex, "MILK_Post.ResponseRead", _errFile)
            Return ""
        End Try
        Dim responseReader As System.IO.StreamReader = New System.IO.StreamReader(responseStream, System.Text.Encoding.UTF8)
        readData = responseReader.ReadToEnd()
        responseReader.Close()
        responseStream.Close()
        WriteLog("收到的訊息:" & vbCrLf & If(Bearer, readData, "(token response)"), _logFile)
        Return readData

    End Function

    ''' <summary>
    ''' Accepts the server certificate only when the TLS policy check reports no errors of any kind.
    ''' </summary>
    Private Function ValidateServerCertificate(ByVal sender As Object, ByVal certification As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function


#Region "MESSAGE"
    '2.2	購買類商品

    Public Class MILK_Token_ResponseData
        ''' <summary>
        ''' Token reply shape; GetToken treats a non-empty message or an empty access_token as
        ''' failure. A null message also compares equal to "" under VB string rules.
        ''' </summary>
        Public Property error_description As String = ""
        Public Property message As String = ""
        Public Property token_type As String = ""
        Public Property expires_in As String = ""
        Public Property access_token As String = ""
    End Class
    ''' <summary>
    ''' Outer reply envelope. status decides success, and code and message are copied into the
    ''' result. data holds the Base64 encrypted payload that ProcessMessage decrypts.
    ''' </summary>
    Public Class MILK_ResponseData
        Public Property status As Boolean = False
        Public Property code As String = ""
        Public Property message As String = ""
        Public Property errs As String = ""
        Public Property data As String = ""
    End Class
    ''' <summary>
    ''' Decrypted reply to an order submission, carrying order totals, the resulting point balance
    ''' and the point and coupon detail lists.
    ''' </summary>
    Public Class MILK_OrderSend_Data
        Public Property order_number As String = ""
        Public Property merchant_order_number As String = ""
        Public Property amount_total As String = "0"
        Public Property post_point_balance As String = "0"
        Public Property point_total As String = "0"
        Public Property order_point_details As List(Of MILK_OrderSend_Point)
        Public Property order_coupon_details As List(Of MILK_OrderSend_Coupon)
        Public Overrides Function ToString() As String
            ' The text always has thirteen comma-separated fields: five order values, four from
            ' the first point detail and three or four from the first coupon detail. Empty
            ' placeholders keep the count fixed when a list is missing or empty. Details beyond
            ' the first are not included.
            Dim mRet As String = order_number & "," & merchant_order_number & "," & amount_total & "," & post_point_balance & "," & point_total & ","
            If order_point_details IsNot Nothing AndAlso order_point_details.Count > 0 Then
                mRet &= order_point_details(0).promotion_uuid & "," & order_point_details(0).catalog_name & "," & order_point_details(0).transaction_type & "," & order_point_details(0).point & ","
            Else
                mRet &= ",,,,"
            End If
            If order_coupon_details IsNot Nothing AndAlso order_coupon_details.Count > 0 Then
                mRet &= order_coupon_details(0).promotion_uuid & "," & order_coupon_details(0).catalog_name & "," & order_coupon_details(0).transaction_type & "," & order_coupon_details(0).qty
            Else
                mRet &= ",,,"
            End If
            Return mRet
        End Function
    End Class
    ''' <summary>
    ''' One point movement from an order reply; only the first entry appears in the order's
    ''' ToString.
    ''' </summary>
    Public Class MILK_OrderSend_Point
        Public Property promotion_uuid As String = ""
        Public Property catalog_name As String = ""
        Public Property transaction_type As String = ""
        Public Property point As String = "0"
    End Class
    ''' <summary>
    ''' One coupon movement from an order reply; only the first entry appears in the order's
    ''' ToString.
    ''' </summary>
    Public Class MILK_OrderSend_Coupon
        Public Property promotion_uuid As String = ""
        Public Property catalog_name As String = ""
        Public Property transaction_type As String = ""
        Public Property qty As String = "0"
    End Class
    ''' <summary>
    ''' Decrypted member-search reply. ToString joins all twenty properties with commas in
    ''' declaration order, with the integer balances rendered as text.
    ''' </summary>
    Public Class MILK_Member_Data
        Public Property uuid As String = ""
        Public Property full_name As String = ""
        Public Property membership_number As String = ""
        Public Property cell_phone_verified As String = ""
        Public Property email As String = ""
        Public Property country_code As String = ""
        Public Property cell_phone As String = ""
        Public Property gender As String = ""
        Public Property birthday As String = ""
        Public Property zip As String = ""
        Public Property country As String = ""
        Public Property district As String = ""
        Public Property address As String = ""
        Public Property document_type As String = ""
        Public Property document_number As String = ""
        Public Property issue_date As String = ""
        Public Property issue_place As String = ""
        Public Property point_balance As Integer = 0
        Public Property next_expiry_point As Integer = 0
        Public Property next_expiry_date As String = ""
        Public Overrides Function ToString() As String
            Return uuid & "," & full_name & "," &
                membership_number & "," &
                cell_phone_verified & "," &
                email & "," &
                country_code & "," &
                cell_phone & "," &
                gender & "," &
                birthday & "," &
                zip & "," &
                country & "," &
                district & "," &
                address & "," &
                document_type & "," &
                document_number & "," &
                issue_date & "," &
                issue_place & "," &
                point_balance & "," &
                next_expiry_point & "," &
                next_expiry_date
        End Function
    End Class
    ''' <summary>
    ''' Decrypted coupon-redemption reply; ToString joins its seven fields with commas in
    ''' declaration order.
    ''' </summary>
    Public Class MILK_Ticket_Redeem_ResponseData
        Public Property code As String
        Public Property name As String
        Public Property coupon_type As String
        Public Property redeemed_at As String
        Public Property discount_rate As String
        Public Property trust_amount As String
        Public Property discount_string As String
        Public Overrides Function ToString() As String
            Return code & "," & name & "," & coupon_type & "," & redeemed_at & "," & discount_rate & "," & trust_amount & "," & discount_string
        End Function
    End Class

    '2.2	取用點數
    Public Class MILK_PointData
        ''' <summary>
        ''' Point balance shape; PointPeriods breaks PointBalance down by period, each with its own
        ''' start and end stamps.
        ''' </summary>
        Public Property MerchantId As String = ""
        Public Property PointCode As String = ""
        Public Property PointName As String = ""
        Public Property PointBalance As Integer = 0
        Public Property PointPeriods As List(Of MILK_PointPeriod)
    End Class
    Public Class MILK_PointPeriod
        Public Property StartTs As String = ""
        Public Property EndTs As String = ""
        Public Property PeriodId As String = ""
        Public Property PointBalance As Integer = 0
        Public Property PointName As String = ""
        Public Property PointIssuanceId As Integer = 0
    End Class
    '2.3	點數交易
    Public Class MILK_PointTxn_ResponseData
        ''' <summary>
        ''' Point transaction shape, holding the points moved, transaction identifiers and status,
        ''' and the merchant order id.
        ''' </summary>
        Public Property Points As Integer = 0
        Public Property ReceiverEntityName As String = ""
        Public Property TransactionId As String = ""
        Public Property TransactionStatus As String = ""
        Public Property TransactionType As String = ""
        Public Property MerchantOrderId As String = ""
    End Class

#End Region
End Class
