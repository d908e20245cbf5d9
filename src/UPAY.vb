' Sends POS payment and refund requests to the UPAY web service and turns each reply into a status
' code plus a comma-separated message. GetWebParam loads the endpoint, credentials and gateway
' settings from the ini into shared fields, which every instance then reads. ProcessMessage splits
' the caller's comma-separated input, builds a JSON body by string concatenation, signs it with
' HMAC-SHA256 and hands it to SendMessage, which posts it and returns the raw reply text. The
' reply is deserialized into the nested response classes, and the outcome is left in ReturnMessage
' for the caller to read after the call.
Imports Newtonsoft.Json
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports System.Net
Imports System.Net.Security
Imports System.Text
Imports System.Text.RegularExpressions
Public Class UPAY
    Implements IWebService
    Private Const TKAPID As String = "UPAY"
    ''' <summary>
    ''' Settings are Shared, so one process holds one configuration, and an assignment made through
    ''' any instance is seen by every other instance.
    ''' </summary>
    Private Shared mToken As String = ""
    Private Shared mUrl As String = ""
    Private Shared mUseGateway As String = ""
    Private Shared mGatewayIP As String = ""
    Private Shared mGatewayPort As String = ""
    Private Shared mSecretKey As String = ""
    Private Shared mSellerMemberUid As String = ""
    Private Shared mContractNo As String = ""
    ''' <summary>
    ''' Per-instance result text, overwritten by each ProcessMessage call and read through
    ''' ReturnMessage.
    ''' </summary>
    Private _returnMessage As String = ""
    Private _logFile As String = ""
    Private _errFile As String = ""
    ''' <summary>
    ''' Must run before ProcessMessage, because SendMessage builds its address from mUrl and that
    ''' field stays empty until this loads it.
    ''' </summary>
    Public Shared Sub GetWebParam()
        mToken = getIni(TKAPID, "Token")
        mUrl = getIni(TKAPID, "WebUrl")
        If RightFS(mUrl, 1) <> "/" Then mUrl = mUrl + "/"
        mUseGateway = getIni(TKAPID, "UseGateway")
        mGatewayPort = getIni(TKAPID, "GatewayPortNo")
        mGatewayIP = getIni(TKAPID, "GatewayIP")
        mSecretKey = getIni(TKAPID, "SecretKey")
        mSellerMemberUid = getIni(TKAPID, "SellerMemberUid")
        mContractNo = getIni(TKAPID, "ContractNo")
        ' When the UPAY section leaves the gateway address or port blank, the shared PARAM section
        ' supplies it.
        If mGatewayIP = "" Then mGatewayIP = getIni("PARAM", "GatewayIP")
        If mGatewayPort = "" Then mGatewayPort = getIni("PARAM", "Port")
    End Sub
    Public Shared ReadOnly Property Param(Key As String) As String
        Get
            ' The key match ignores case, and an unknown key returns an empty string rather than
            ' throwing.
            Select Case Key.ToLower
                Case "token" : Return mToken
                Case "url" : Return mUrl
                Case "gatewayport" : Return mGatewayPort
                Case "usegateway" : Return mUseGateway
                Case "gatewayip" : Return mGatewayIP
                Case "sellermemberuid" : Return mSellerMemberUid
                Case "contractno" : Return mContractNo
                Case "secretkey" : Return mSecretKey
                Case Else : Return ""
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
    Public Shared ReadOnly Property UseGateway As Boolean
        Get
            ' Only "Y" or "y" counts as true; a blank or any other value means false.
            If mUseGateway.ToUpper = "Y" Then Return True Else Return False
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
    ''' <summary>
    ''' The setter writes the shared field, so a key assigned here replaces the ini value for all
    ''' instances until GetWebParam runs again.
    ''' </summary>
    Public Property SecretKey As String
        Get
            Return mSecretKey
        End Get
        Set(value As String)
            mSecretKey = value
        End Set
    End Property

    Public Property ContractNo As String
        Get
            Return mContractNo
        End Get
        Set(value As String)
            mContractNo = value
        End Set
    End Property

    Public Property SellerMemberUid As String
        Get
            Return mSellerMemberUid
        End Get
        Set(value As String)
            mSellerMemberUid = value
        End Set
    End Property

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
    ''' Accepts the server certificate only when .NET reports no chain, name or availability errors.
    ''' </summary>
    Private Function ValidateServerCertificate(ByVal sender As Object, ByVal certification As X509Certificate, ByVal chain As X509Chain, ByVal sslPolicyErrors As SslPolicyErrors) As Boolean
        Return sslPolicyErrors = SslPolicyErrors.None
    End Function
    Public Function ProcessMessage(MsgType As String, MsgIn As String) As String Implements IWebService.ProcessMessage
        ' For each field ProcessMessage falls back to, a configured value takes priority and the
        ' input field is used only when the setting is blank. Example: with a blank
        ' SellerMemberUid and 10 fields, Data(6) is the UID, Data(7) the contract number and
        ' Data(8) the secret key. With fewer than four fields, the fallback index is negative and
        ' the array access throws.
        Dim Data() As String = Split(MsgIn, ",")
        Dim UID As String = SellerMemberUid
        If UID = "" Then UID = Data(Data.Length - 4)
        Dim sContractNo As String = ContractNo
        If sContractNo = "" Then sContractNo = Data(Data.Length - 3)
        Dim sSecretKey As String = SecretKey
        If sSecretKey = "" Then sSecretKey = Data(Data.Length - 2)
        Dim sendData As String = ""
        Dim hashData As String = ""
        Dim responseData As String = ""
        Dim cmdCode As String = ""
        Select Case Trim(MsgType.ToUpper)
            Case "ORDERPAY"
                Dim BranchCode As String = ""
                If Data.Length > 4 Then BranchCode = Data(4)
                Dim PosOrderNo As String = ""
                If Data.Length > 5 Then PosOrderNo = Data(5)


                ' The input layout for a payment is Data(0) merchant order number, Data(1) amount,
                ' Data(2) amount excluded from rebates, Data(3) payment barcode, and optionally
                ' Data(4) and Data(5).
                cmdCode = "createPOSOrder"
                sendData = "{"
                ' The timestamp is written unquoted, so it goes out as a 14-digit JSON number such
                ' as 20240101093000.
                sendData += QuotDStr("requestDateTime") + ":" + Format(Now, "yyyyMMddHHmmss") + ","
                sendData += QuotDStr("order") + ": {"
                sendData += QuotDStr("merchantOrderNo") + ":" + QuotDStr(Data(0)) + ","
                sendData += QuotDStr("contractNo") + ":" + QuotDStr(sContractNo) + ","
                sendData += QuotDStr("currency") + ":" + QuotDStr("TWD") + ","
                sendData += QuotDStr("orderDesc") + ":" + QuotDStr("") + ","
                sendData += QuotDStr("orderTitle") + ":" + QuotDStr("") + ","
                sendData += QuotDStr("tradeType") + ":" + QuotDStr("IMMEDIATE") + ","
                ' The amounts are inserted as written, without quotes, so the input must already
                ' hold valid JSON numbers, for example "100" or "99.5". Any quote or comma inside
                ' a quoted input field would also break the JSON.
                sendData += QuotDStr("orderAmount") + ":" + Data(1) + ","
                sendData += QuotDStr("eventCode") + ":" + QuotDStr("") + ","
                sendData += QuotDStr("rebateNotApplicableAmount") + ":" + Data(2) + ","
                sendData += QuotDStr("rebateNotApplicableReason") + ":" + QuotDStr("") + ","
                sendData += QuotDStr("discountNotApplicableAmount") + ":0,"
                sendData += QuotDStr("discountNotApplicableReason") + ":" + QuotDStr("") + ","
                sendData += QuotDStr("paymentBarCode") + ":" + QuotDStr(Data(3)) + ","
                sendData += QuotDStr("branchCode") + ":" + QuotDStr(BranchCode) + ","
                sendData += QuotDStr("branchName") + ":" + QuotDStr(PosOrderNo) + ","

                sendData += QuotDStr("posSN") + ":" + QuotDStr("") + ","
                sendData += QuotDStr("posTxNo") + ":" + QuotDStr("") + "},"
                sendData += QuotDStr("orderItems") + ":[],"
                sendData += QuotDStr("rewardPointsList") + ":[]"
                sendData += "}"
                ' The signature is computed over this exact string, and SendMessage sends the same
                ' string as UTF-8. Any change to the body after this line would make the server's
                ' HMAC check fail.
                hashData = basCrypt.HMAC_SHA256_Hex(sendData, sSecretKey)
                responseData = SendMessage(cmdCode, sendData, hashData, UID)
                ' An empty reply means SendMessage could not get a response at all, which is
                ' reported as 9002.
                If responseData = "" Then
                    _returnMessage = "伺服器沒有回傳資料"
                    Return "9002"
                End If
                Dim resData As UPAY_OrderPay_ResponseData = JsonConvert.DeserializeObject(Of UPAY_OrderPay_ResponseData)(responseData)
                If resData.ReturnCode <> "00000" Then
                    _returnMessage = resData.ReturnMsg
                    ' On a provider error, the caller gets the provider's code cut to four
                    ' characters by RightFS, with the provider's message in ReturnMessage.
                    Return RightFS(resData.ReturnCode, 4)
                End If
                ' On success, ReturnMessage is the code, message, order number, status and the
                ' four carrier fields, always eight comma-separated positions.
                _returnMessage = resData.ReturnCode
                _returnMessage += "," + resData.ReturnMsg
                _returnMessage += "," + resData.Data.OrderNo
                _returnMessage += "," + resData.Data.OrderStatus
                ' Each carrier field is guarded separately, so a reply with no EinvoiceCarrier
                ' object still leaves an empty slot and the positions stay fixed for the caller.
                Try
                    _returnMessage += "," + resData.Data.EinvoiceCarrier.EinvoiceCarrierType
                Catch ex As Exception
                    _returnMessage += ","

                End Try
                Try
                    _returnMessage += "," + resData.Data.EinvoiceCarrier.EinvoiceCarrierNo
                Catch ex As Exception
                    _returnMessage += ","

                End Try
                Try
                    _returnMessage += "," + resData.Data.EinvoiceCarrier.DntFlag
                Catch ex As Exception
                    _returnMessage += ","
                End Try
                Try
                    _returnMessage += "," + resData.Data.EinvoiceCarrier.DntNo
                Catch ex As Exception
                    _returnMessage += ","
                End Try
                Return "0000"
            ' The input layout for a refund is Data(0) order number, Data(1) refund amount,
            ' Data(2) amount excluded from rebates, and optionally Data(3) and Data(4), which fill
            ' branchCode and branchName.
            Case "ORREFUND"
                Dim BranchCode As String = ""
                If Data.Length > 3 Then BranchCode = Data(3)
                Dim PosOrderNo As String = ""
                If Data.Length > 4 Then PosOrderNo = Data(4)

                cmdCode = "refundPOSOrder"
                sendData = "{"
                sendData += QuotDStr("requestDateTime") + ":" + Format(Now, "yyyyMMddHHmmss") + ","
                sendData += QuotDStr("contractNo") + ":" + QuotDStr(sContractNo) + ","
                sendData += QuotDStr("orderNo") + ":" + QuotDStr(Data(0)) + ","
                sendData += QuotDStr("refundAmount") + ":" + Data(1) + ","
                sendData += QuotDStr("rebateNotApplicableAmount") + ":" + Data(2) + ","
                sendData += QuotDStr("refundReason") + ":" + QuotDStr("") + ","
                sendData += QuotDStr("branchCode") + ":" + QuotDStr(BranchCode) + ","
                sendData += QuotDStr("branchName") + ":" + QuotDStr(PosOrderNo) + ","

                sendData += QuotDStr("posSN") + ":" + QuotDStr("") + ","
                sendData += QuotDStr("posTxNo") + ":" + QuotDStr("") + "}"
                hashData = basCrypt.HMAC_SHA256_Hex(sendData, sSecretKey)
                responseData = SendMessage(cmdCode, sendData, hashData, UID)
                If responseData = "" Then
                    _returnMessage = "伺服器沒有回傳資料"
                    Return "9002"
                End If
                Dim resData As UPAY_Refund_ResponseData = JsonConvert.DeserializeObject(Of UPAY_Refund_ResponseData)(responseData)
                If resData.ReturnCode <> "00000" Then
                    _returnMessage = resData.ReturnMsg
                    Return RightFS(resData.ReturnCode, 4)
                End If
                ' On success, ReturnMessage holds six comma-separated fields: code, message, order
                ' number, order status, refund payment number and refund status.
                _returnMessage = resData.ReturnCode
                _returnMessage += "," + resData.ReturnMsg
                _returnMessage += "," + resData.Data.OrderNo
                _returnMessage += "," + resData.Data.OrderStatus
                _returnMessage += "," + resData.Data.RefundPaymentNo
                _returnMessage += "," + resData.Data.RefundPaymentStatus

                Return "0000"
            Case Else
                _returnMessage = "不支援的交易"
                Return "9003"
        End Select
    End Function
    ''' <summary>
    ''' Returns the raw response text, or an empty string when no response body could be obtained.
    ''' The caller turns the empty string into 9002.
    ''' </summary>
    Private Function SendMessage(EndPoint As String, Message As String, CheckCode As String, UID As String) As String
        Dim result As String = ""
        Dim sUrl As String = Url + EndPoint
        WriteLog("送出的網址:" + vbCrLf + sUrl, _logFile)
        WriteLog("送出的訊息:" + vbCrLf + Message, _logFile)
        ' The Authorization value has the form "HmacSHA256 <uid>;1;<hex hmac>". It is built the
        ' same way here and in the header below.
        WriteLog("Authorization:" + vbCrLf + "HmacSHA256 " + UID + ";1;" + CheckCode, _logFile)
        Dim byteMessage() As Byte = System.Text.Encoding.UTF8.GetBytes(Message)
        ' Both settings are process-wide on ServicePointManager, so they also apply to every other
        ' HTTP connection made in the application after this call.
        ServicePointManager.ServerCertificateValidationCallback = New  _
                        RemoteCertificateValidationCallback(AddressOf ValidateServerCertificate)
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        Dim Req As WebRequest = WebRequest.Create(sUrl)
        Req.Method = "POST"
        Req.ContentType = "application/json;charset=UTF-8"
        Req.Headers.Add("Authorization", "HmacSHA256 " + UID + ";1;" + CheckCode)
        Dim stream As Stream = Nothing
        Try
            Req.ContentLength = byteMessage.Length
            stream = Req.GetRequestStream()
            stream.Write(byteMessage, 0, byteMessage.Length)
            stream.Close()
        Catch ex As Exception
            WriteErr(ex, "UPAY_Post.RequestWrite", _errFile)
            If stream IsNot Nothing Then stream.Close()
        End Try
        Dim Res As WebResponse = Nothing
        Dim resstream As Stream = Nothing
        Try
            Res = Req.GetResponse()
            resstream = Res.GetResponseStream()
        Catch ex As System.Net.WebException
            If ex.Response Is Nothing Then
                WriteErr(ex, "UPAY_Post.ResponseRead", _errFile)
                Return ""
            End If
            resstream = ex.Response.GetResponseStream()
        Catch ex As Exception
            WriteErr(ex, "UPAY_Post.ResponseRead", _errFile)
            Return ""
        End Try
        Dim rdr As StreamReader = New StreamReader(resstream, encoding:=System.Text.Encoding.UTF8)
        result = rdr.ReadToEnd()
        rdr.Close()
        resstream.Close()
        WriteLog("收到的訊息:" + vbCrLf + System.Text.RegularExpressions.Regex.Unescape(result), _logFile)
        Return result
    End Function
    ''' <summary>
    ''' Newtonsoft matches JSON keys to these property names without regard to case. Keys missing
    ''' from the reply leave the defaults in place, and a missing data object leaves Data as
    ''' Nothing.
    ''' </summary>
    Public Class UPAY_OrderPay_ResponseData
        Property ReturnCode As String = ""
        Property ReturnMsg As String = ""
        Property Data As UPAY_OrderPay_Response
    End Class
    Public Class UPAY_OrderPay_Response
        Property SellerMemberUid As String = ""
        Property MerchantOrderNo As String = ""
        Property OrderNo As String = ""
        Property PaymentNo As String = ""
        Property OrderStatus As String = ""
        Property PaymentMethod As String = ""
        Property Currency As String = ""
        Property OrderAmount As Decimal = 0
        Property PaymentAmount As Decimal = 0
        Property EventCode As String = ""
        Property RebateNotApplicableAmount As Decimal = 0
        Property IsDuplicatedPaymentRequest As Boolean = False
        Property MerchantMemberUID As String = ""
        Property MaskCreditCardNo As String = ""
        Property CobrandedCode As String = ""
        ''' <summary>
        ''' This stays Nothing when the reply has no carrier object, which is the case the Try
        ''' blocks in ProcessMessage absorb.
        ''' </summary>
        Property EinvoiceCarrier As UPay_InvoiceCarrier
    End Class
    Public Class UPay_InvoiceCarrier
        Property EinvoiceCarrierType As String = ""
        Property EinvoiceCarrierNo As String = ""
        Property DntFlag As String = ""
        Property DntNo As String = ""
    End Class
    Public Class UPAY_Refund_ResponseData
        Property ReturnCode As String = ""
        Property ReturnMsg As String = ""
        Property Data As UPAY_Refund_Response
    End Class
    ''' <summary>
    ''' Only OrderNo, OrderStatus, RefundPaymentNo and RefundPaymentStatus are copied into
    ''' ReturnMessage; the other fields are deserialized but not read here.
    ''' </summary>
    Public Class UPAY_Refund_Response
        Property RefundPaymentNo As String = ""
        Property SellerMemberUid As String = ""
        Property MerchantOrderNo As String = ""
        Property OrderNo As String = ""
        Property OrderStatus As String = ""
        Property RefundPaymentStatus As String = ""
        Property RefundDateTime As String = ""
    End Class
End Class
