' Sends coupon status queries, redemptions and refunds to a REST service as JSON over HTTPS, and
' turns each reply into a short status code plus a ReturnMessage string. GetWebParam loads the
' shared settings first, and ProcessMessage reads those shared fields for every call.
' ProcessMessage splits the comma-separated input, picks the endpoint and HTTP verb from the
' message type, and passes the request to one of three SendData helpers. Each helper returns the
' raw response body, or "" when no response arrives. ProcessMessage then deserializes that body
' into the nested response classes.
Imports System.Net.Security
Imports System.Text
Imports System.Web
Imports System.Net
Imports System.IO
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports System.Security.Cryptography.X509Certificates


Public Class SPPC
    Implements IWebService
    ''' <summary>
    ''' Settings key used for every getIni lookup in GetWebParam.
    ''' </summary>
    Const TKAPID = "SPPC"
    ''' <summary>
    ''' Log and error file targets, set once by the constructor and passed to WriteLog/WriteErr by
    ''' the POST and DELETE helpers.
    ''' </summary>
    Private _logFile As String = ""
    Private _errFile As String = ""

    ''' <summary>
    ''' Set by each ProcessMessage call and read back through ReturnMessage, so it only describes
    ''' the most recent call on this instance.
    ''' </summary>
    Private _returnMessage As String = ""
    ''' <summary>
    ''' WebService參數
    ''' </summary>
    Private Shared mApiKey As String = ""
    ''' <summary>
    ''' Shared across all instances and empty until GetWebParam runs, so every instance sees the
    ''' same endpoint and credentials.
    ''' </summary>
    Private Shared mUrl As String = ""
    Private Shared mUseGateway As String = ""
    Private Shared mGatewayIP As String = ""
    Private Shared mGatewayPort As String = ""
    Private Shared mMerchantCode As String = ""

    ''' <summary>
    ''' Must run before ProcessMessage; otherwise the URL is empty and requests go to a bare
    ''' relative endpoint.
    ''' </summary>
    Public Shared Sub GetWebParam()
        mApiKey = getIni(TKAPID, "APIKey")
        mMerchantCode = getIni(TKAPID, "MerchantCode")

        mUrl = getIni(TKAPID, "WebUrl")
        If RightFS(mUrl, 1) <> "/" Then
            mUrl += "/"
        End If
        mUseGateway = getIni(TKAPID, "UseGateway")
        mGatewayPort = getIni(TKAPID, "GatewayPortNo")
        mGatewayIP = getIni(TKAPID, "GatewayIP")

        ' Gateway IP and port fall back to the "PARAM" settings only when this service's own
        ' entries are empty.
        If mGatewayIP = "" Then
            mGatewayIP = getIni("PARAM", "GatewayIP")
        End If
        If mGatewayPort = "" Then
            mGatewayPort = getIni("PARAM", "Port")
        End If
    End Sub

    ''' <summary>
    ''' Key matching ignores case ("ApiKey" and "APIKEY" both work), and any unknown key yields ""
    ''' rather than an error.
    ''' </summary>
    Public Shared ReadOnly Property Param(ByVal Key As String) As String
        Get
            Select Case Key.ToLower
                Case "apikey"
                    Return mApiKey
                Case "merchantcode"
                    Return mMerchantCode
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

    Public Shared ReadOnly Property Url() As String
        Get
            Return mUrl
        End Get
    End Property
    Public Shared ReadOnly Property ApiKey() As String
        Get
            Return mApiKey
        End Get
    End Property
    Public Shared ReadOnly Property MerchantCode() As String
        Get
            Return mMerchantCode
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
    ''' True only for "Y" or "y"; any other value, including "", gives False.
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
    ''' Accepts the server certificate only when SslPolicyErrors reports no problems.
    ''' </summary>
    Private Function ValidateServerCertificate(ByVal sender As Object, ByVal certification As X509Certificate, ByVal chain As X509Chain, ByVal sslPolicyErrors As SslPolicyErrors) As Boolean
        Return sslPolicyErrors = SslPolicyErrors.None
    End Function


    ''' <summary>
    ''' Returns "0000" on success, "0099" when the service reports a non-"Success" status, "9002"
    ''' when no body comes back, and "XXXX" for an unknown type; the detail goes into ReturnMessage.
    ''' </summary>
    Public Function ProcessMessage(MsgType As String, MsgIn As String) As String Implements IWebService.ProcessMessage
        Dim sAry() As String = Split(MsgIn, ",")

        Dim sEndPoint As String = ""
        Dim sSendMsg As String = ""
        Dim vMerchantCode As String = mMerchantCode
        Dim vApiKey As String = mApiKey
        ' Configured values take priority. Otherwise the merchant code and API key come from the
        ' third-to-last and second-to-last input fields: "C1,100,0,0,M01,K9,X" has 7 fields,
        ' giving sAry(4)="M01" and sAry(5)="K9". This fallback needs at least three fields.
        If vMerchantCode = "" Then
            vMerchantCode = sAry(sAry.Length - 3)
        End If
        If vApiKey = "" Then
            vApiKey = sAry(sAry.Length - 2)
        End If

        Dim sRes As String = ""
        _returnMessage = ""
        ' Leading and trailing spaces and letter case are ignored, so " querycou" selects
        ' QUERYCOU.
        Select Case Trim(MsgType.ToUpper)
            Case "QUERYCOU"
                sEndPoint = "v1/coupon/status"
                ' Values are appended to the query string exactly as given; SendData_Get adds the
                ' "?" and the base URL.
                sSendMsg = "merchantCode=" & vMerchantCode & "&couponCode=" & sAry(0)
                sRes = SendData_Get(sEndPoint, sSendMsg, vApiKey)

                If sRes = "" Then
                    _returnMessage = "伺服器沒有回傳資料"
                    Return "9002"
                End If
                ' Success yields "couponStatus,Status,Message", e.g. "1,Success,ok"; couponStatus
                ' is an Integer, so it reads 0 when the reply carries no value.
                Dim oData As SPPC_QueryCoupon_ResponseData = JsonConvert.DeserializeObject(Of SPPC_QueryCoupon_ResponseData)(sRes)
                If oData.Status <> "Success" Then
                    _returnMessage = oData.Status & "," & oData.Message
                    Return "0099"
                Else
                    _returnMessage = oData.Data.couponStatus & "," & oData.Status & "," & oData.Message
                    Return "0000"
                End If

            ' Redemption expects couponCode, amount, amountOff and percentOff in fields 0 to 3.
            Case "REDEMCOU"
                sEndPoint = "v1/coupon"
                ' The JSON is built by hand and every value is quoted, so amounts are sent as JSON
                ' strings such as "100", not numbers.
                sSendMsg = "{" & QuotDStr("merchantCode") & ":" & QuotDStr(vMerchantCode)
                sSendMsg = sSendMsg & "," & QuotDStr("couponCode") & ":" & QuotDStr(sAry(0))
                sSendMsg = sSendMsg & "," & QuotDStr("amount") & ":" & QuotDStr(sAry(1))
                sSendMsg = sSendMsg & "," & QuotDStr("amountOff") & ":" & QuotDStr(sAry(2))
                sSendMsg = sSendMsg & "," & QuotDStr("percentOff") & ":" & QuotDStr(sAry(3))
                sSendMsg = sSendMsg & "}"
                sRes = SendData_Post(sEndPoint, sSendMsg, vApiKey)

                If sRes = "" Then
                    _returnMessage = "伺服器沒有回傳資料"
                    Return "9002"
                End If
                Dim oData As SPPC_RedeemCoupon_ResponseData = JsonConvert.DeserializeObject(Of SPPC_RedeemCoupon_ResponseData)(sRes)
                If oData.Status <> "Success" Then
                    _returnMessage = oData.Message
                    Return "0099"
                Else
                    ' If Data is missing, reading txID throws and the message starts empty, giving
                    ' ",Success,<message>" instead of "<txID>,Success,<message>".
                    Try
                        _returnMessage = oData.Data.txID
                    Catch ex As Exception
                        _returnMessage = ""
                    End Try

                    _returnMessage &= "," & oData.Status
                    _returnMessage &= "," & oData.Message
                    Return "0000"
                End If

            ' Refunds by coupon code: it sends DELETE to the same endpoint as redemption, with
            ' only merchantCode and couponCode in the body.
            Case "REFUNCOU"
                sEndPoint = "v1/coupon"
                sSendMsg = "{" & QuotDStr("merchantCode") & ":" & QuotDStr(vMerchantCode)
                sSendMsg = sSendMsg & "," & QuotDStr("couponCode") & ":" & QuotDStr(sAry(0))
                sSendMsg = sSendMsg & "}"

                sRes = SendData_Delete(sEndPoint, sSendMsg, vApiKey)

                If sRes = "" Then
                    _returnMessage = "伺服器沒有回傳資料"
                    Return "9002"
                End If
                ' The refund reply is parsed with the query response shape, so couponStatus feeds
                ' ReturnMessage here too.
                Dim oData As SPPC_QueryCoupon_ResponseData = JsonConvert.DeserializeObject(Of SPPC_QueryCoupon_ResponseData)(sRes)
                If oData.Status <> "Success" Then
                    _returnMessage = oData.Status & "," & oData.Message
                    Return "0099"
                Else
                    _returnMessage = oData.Data.couponStatus & "," & oData.Status & "," & oData.Message
                    Return "0000"
                End If
            ' Refunds by transaction: field 1 (for example a txID from a redemption) goes into the
            ' path, e.g. "v1/coupon/tx/TX9", and field 0 is not read.
            Case "TREFUCOU"
                sEndPoint = "v1/coupon/tx/" & sAry(1)
                sSendMsg = "{" & QuotDStr("merchantCode") & ":" & QuotDStr(vMerchantCode)
                sSendMsg = sSendMsg & "}"

                sRes = SendData_Delete(sEndPoint, sSendMsg, vApiKey)

                If sRes = "" Then
                    _returnMessage = "伺服器沒有回傳資料"
                    Return "9002"
                End If
                Dim oData As SPPC_QueryCoupon_ResponseData = JsonConvert.DeserializeObject(Of SPPC_QueryCoupon_ResponseData)(sRes)
                If oData.Status <> "Success" Then
                    _returnMessage = oData.Status & "," & oData.Message
                    Return "0099"
                Else
                    _returnMessage = oData.Data.couponStatus & "," & oData.Status & "," & oData.Message
                    Return "0000"
                End If

            ' Unrecognised types make no request and clear ReturnMessage.
            Case Else
                _returnMessage = ""
                Return "XXXX"
        End Select
    End Function

    Public ReadOnly Property ReturnMessage() As String Implements IWebService.ReturnMessage
        Get
            Return _returnMessage
        End Get
    End Property

    ''' <summary>
    ''' Returns the raw UTF-8 body, including the body of an HTTP error response, so the caller can
    ''' still read Status and Message from it; it returns "" only when no response exists.
    ''' </summary>
    Private Function SendData_Post(EndPoint As String, SendMsg As String, ApiKey As String) As String
        Dim sRes As String = ""
        Dim sURL As String = mUrl & EndPoint

        WriteLog("送出的網址:" & vbCrLf & sURL, _logFile)
        WriteLog("送出的訊息:" & vbCrLf & SendMsg, _logFile)

        Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(SendMsg)

        ' Both assignments change ServicePointManager for the whole process, so they also apply to
        ' any other HttpWebRequest in the application, and TLS 1.2 replaces any protocols enabled
        ' before.
        ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateServerCertificate
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        Dim request As HttpWebRequest = WebRequest.Create(sURL)
        request.Method = "POST"
        request.ContentType = "application/json"
        request.Headers.Add("x-api-key", ApiKey)

        Dim dataStream As Stream
        Try
            ' ContentLength has to be set before GetRequestStream. If writing fails, the error is
            ' logged and the method still goes on to request a response.
            request.ContentLength = byteArray.Length
            dataStream = request.GetRequestStream()
            dataStream.Write(byteArray, 0, byteArray.Length)
            dataStream.Close()
        Catch ex As Exception
            WriteErr(ex, "MILK_Post.RequestWrite", _errFile)
            WriteLog("ERROR : " & ex.Message)
            If dataStream IsNot Nothing Then dataStream.Close()
        End Try

        dataStream = Nothing

        Try
            dataStream = request.GetResponse.GetResponseStream()
        Catch webExcept As WebException
            ' A WebException that carries a response (such as a 4xx or 5xx status) is read like a
            ' normal reply. One without a response, such as a timeout or a name lookup failure,
            ' returns "", which the caller maps to "9002".
            If webExcept.Response Is Nothing Then Return "" Else dataStream = webExcept.Response.GetResponseStream
        Catch ex As Exception
            WriteErr(ex, "MILK_Post.ResponseRead", _errFile)
            Return ""
        End Try

        Dim reader As New StreamReader(dataStream, System.Text.Encoding.UTF8)
        sRes = reader.ReadToEnd
        reader.Close()
        dataStream.Close()

        WriteLog("收到的訊息:" & vbCrLf & HttpUtility.UrlDecode(System.Text.RegularExpressions.Regex.Unescape(sRes)), _logFile)

        Return sRes
    End Function


    ''' <summary>
    ''' Unlike POST and DELETE, this helper writes its log and error entries without the instance
    ''' file names.
    ''' </summary>
    Private Function SendData_Get(EndPoint As String, SendMsg As String, ApiKey As String) As String
        Dim sRes As String = ""
        Dim sURL As String = mUrl & EndPoint
        ' SendMsg must already be a query string, e.g. "merchantCode=M01&couponCode=C1".
        sURL = sURL & "?" & SendMsg
        WriteLog("送出的網址:" & vbCrLf & sURL)
        ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateServerCertificate
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        Dim request As WebRequest = WebRequest.Create(sURL)
        request.Method = "GET"
        request.Headers.Add("x-api-key", ApiKey)
        WriteLog("API KEY = ********")
        request.ContentType = "application/json"
        ' 30000 ms equals a 30-second limit, which applies only to GET; POST and DELETE keep the
        ' default HttpWebRequest timeout.
        request.Timeout = 30000
        Dim dataStream As Stream = Nothing

        Try
            dataStream = request.GetResponse.GetResponseStream()
        Catch webExcept As WebException
            If webExcept.Response Is Nothing Then Return "" Else dataStream = webExcept.Response.GetResponseStream
        Catch ex As Exception
            WriteErr(ex, "SPPC_Post.ResponseRead")
            Return ""
        End Try

        Dim reader As New StreamReader(dataStream, System.Text.Encoding.UTF8)
        sRes = reader.ReadToEnd
        reader.Close()
        dataStream.Close()

        WriteLog("收到的訊息:" & vbCrLf & HttpUtility.UrlDecode(System.Text.RegularExpressions.Regex.Unescape(sRes)))

        Return sRes
    End Function

    ''' <summary>
    ''' Works like SendData_Post but uses the DELETE verb, so refund requests carry a JSON body.
    ''' </summary>
    Private Function SendData_Delete(EndPoint As String, SendMsg As String, ApiKey As String) As String
        Dim sRes As String = ""
        Dim sURL As String = mUrl & EndPoint

        WriteLog("送出的網址:" & vbCrLf & sURL, _logFile)
        WriteLog("送出的訊息:" & vbCrLf & SendMsg, _logFile)

        Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(SendMsg)

        ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateServerCertificate
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        Dim request As HttpWebRequest = WebRequest.Create(sURL)
        request.Method = "DELETE"
        request.ContentType = "application/json"
        request.Headers.Add("x-api-key", ApiKey)
        Dim dataStream As Stream
        Try
            request.ContentLength = byteArray.Length
            dataStream = request.GetRequestStream()
            dataStream.Write(byteArray, 0, byteArray.Length)
            dataStream.Close()
        Catch ex As Exception
            WriteErr(ex, "MILK_Post.RequestWrite", _errFile)
            WriteLog("ERROR : " & ex.Message)
            If dataStream IsNot Nothing Then dataStream.Close()
        End Try

        dataStream = Nothing

        Try
            dataStream = request.GetResponse.GetResponseStream()
        Catch webExcept As WebException
            If webExcept.Response Is Nothing Then Return "" Else dataStream = webExcept.Response.GetResponseStream
        Catch ex As Exception
            WriteErr(ex, "MILK_Post.ResponseRead", _errFile)
            Return ""
        End Try

        Dim reader As New StreamReader(dataStream, System.Text.Encoding.UTF8)
        sRes = reader.ReadToEnd
        reader.Close()
        dataStream.Close()

        WriteLog("收到的訊息:" & vbCrLf & HttpUtility.UrlDecode(System.Text.RegularExpressions.Regex.Unescape(sRes)), _logFile)

        Return sRes
    End Function

    ''' <summary>
    ''' Json.NET maps reply fields onto these properties and falls back to case-insensitive name
    ''' matching; Data is Nothing when the reply has no data object.
    ''' </summary>
    Public Class SPPC_QueryCoupon_ResponseData
        Public Property Status() As String = ""
        Public Property Message() As String = ""
        Public Property Path() As String = ""
        Public Property StatusCode() As String = ""
        Public Property Data() As SPPC_CouponStatus
    End Class

    ''' <summary>
    ''' Holds the integer coupon state that query and refund replies report.
    ''' </summary>
    Public Class SPPC_CouponStatus
        Public Property couponStatus() As Integer = 0
    End Class

    Public Class SPPC_TxnID_Data
        Public Property txID() As String = ""
    End Class


    ''' <summary>
    ''' Redemption reply: Data carries the transaction ID that ProcessMessage places at the front of
    ''' ReturnMessage.
    ''' </summary>
    Public Class SPPC_RedeemCoupon_ResponseData
        Public Property Status() As String = ""
        Public Property Message() As String = ""

        Public Property Data() As SPPC_TxnID_Data

        Public Property Path() As String = ""
        Public Property StatusCode() As String = ""
    End Class


End Class
