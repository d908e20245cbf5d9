' Connects a point-of-sale message interface to a remote membership points web API that takes JSON
' over HTTPS. GetWebParam loads the endpoint and merchant credentials from the ini file into
' shared fields, and every instance reads those fields. ProcessMessage takes a transaction type
' and a comma-separated input, signs the request with an MD5 key and passes the JSON to
' SendMessage, which posts it and returns the raw reply. The reply is deserialized into one of the
' nested response classes. The outcome comes back as a four-character status code, and the details
' are left in ReturnMessage for the caller to read.
Imports System.Web
Imports System.Security.Cryptography
Imports Newtonsoft.Json
Imports Newtonsoft.Json.JsonConvert
Imports System.Text.RegularExpressions

Public Class MBCD
    Implements IWebService

    ''' <summary>
    ''' Ini section name that GetWebParam reads all of its settings from.
    ''' </summary>
    Const TKAPID As String = "MBCD"
    ''' <summary>
    ''' Shared configuration is filled once by GetWebParam and is the same for every instance; an
    ''' empty value here lets ProcessMessage take that value from the incoming message instead.
    ''' </summary>
    Private Shared mBranchID As String = "" ' 店號
    Private Shared mVendorID As String = "" ' 商家代碼
    Private Shared mShopID As String = "" ' 店號
    Private Shared mSecretKey As String = "" ' 加密KEY
    Private Shared mUrl As String = "" ' URL
    Private Shared mUseGateway As String = ""
    Private Shared mGatewayIP As String = ""
    Private Shared mGatewayPort As String = ""
    ''' <summary>
    ''' Per-instance result text, overwritten by each ProcessMessage call and read back through
    ''' ReturnMessage afterwards.
    ''' </summary>
    Private _returnMessage As String = ""
    Private _logFile As String = ""
    Private _errFile As String = ""

    ''' <summary>
    ''' Must run before ProcessMessage, because SendMessage builds every request address from the
    ''' Url set here.
    ''' </summary>
    Public Shared Sub GetWebParam()
        mUrl = getIni(TKAPID, "WebUrl")
        ' Ensures a trailing slash so that endpoint paths such as api/checkPoints can be appended
        ' directly.
        If RightFS(mUrl, 1) <> "/" Then mUrl &= "/"
        mUseGateway = getIni(TKAPID, "UseGateway")
        mGatewayPort = getIni(TKAPID, "GatewayPortNo")
        mGatewayIP = getIni(TKAPID, "GatewayIP")
        mBranchID = getIni(TKAPID, "BranchID") ' 店號
        mShopID = getIni(TKAPID, "ShopID") ' 店號
        mVendorID = getIni(TKAPID, "VendorID") ' 商家代碼
        mSecretKey = getIni(TKAPID, "SecretKey") ' 加密KEY
        ' Gateway address and port fall back to the general PARAM section when the MBCD section
        ' leaves them blank.
        If mGatewayIP = "" Then mGatewayIP = getIni("PARAM", "GatewayIP")
        If mGatewayPort = "" Then mGatewayPort = getIni("PARAM", "Port")
    End Sub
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
    ''' Any ini text that StringToBool cannot read as true is reported as False.
    ''' </summary>
    Public Shared ReadOnly Property UseGateway As Boolean
        Get
            Return StringToBool(mUseGateway, False)
        End Get
    End Property
    Public Shared ReadOnly Property Url As String
        Get
            Return mUrl
        End Get
    End Property
    Public Shared ReadOnly Property ShopID As String
        Get
            Return mShopID
        End Get
    End Property
    Public Shared ReadOnly Property BranchID As String
        Get
            Return mBranchID
        End Get
    End Property
    Public Shared ReadOnly Property VendorID As String
        Get
            Return mVendorID
        End Get
    End Property
    Public Shared ReadOnly Property SecretKey As String
        Get
            Return mSecretKey
        End Get
    End Property
    ''' <summary>
    ''' After a "0000" result this holds comma-joined data; after an error code it holds the
    ''' server's or this class's message text.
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
    ''' Uses the program-wide log and error file paths.
    ''' </summary>
    Public Sub New()
        _logFile = gLOGFile
        _errFile = gERRFile
    End Sub
    ''' <summary>
    ''' Field 0 of MsgIn is always the member input; the credentials, when not configured, are taken
    ''' by counting back from the end. For example, an ADDPOINT message of 9 fields takes branch,
    ''' shop, vendor and key from indexes 4 to 7, and index 8 is never read.
    ''' </summary>
    Public Function ProcessMessage(MsgType As String, MsgIn As String) As String Implements IWebService.ProcessMessage
        Dim aryMsgIn() As String = Split(MsgIn, ",")
        Dim bid As String = mBranchID
        If bid = "" Then bid = aryMsgIn(aryMsgIn.Length - 5)
        Dim sid As String = mShopID
        If sid = "" Then sid = aryMsgIn(aryMsgIn.Length - 4)
        Dim vid As String = mVendorID
        If vid = "" Then vid = aryMsgIn(aryMsgIn.Length - 3)
        Dim sKey As String = mSecretKey
        If sKey = "" Then sKey = aryMsgIn(aryMsgIn.Length - 2)
        WriteLog("branchID:" & bid, _logFile)
        WriteLog("shopID:" & sid, _logFile)
        WriteLog("vendorID:" & vid, _logFile)
        Dim MsgSend As String = ""
        Dim CheckCode As String = ""
        Dim apiKey As String = ""
        Dim ResponseMsg As String = ""
        Dim ApiPath As String = ""
        Dim memberinput As String = ""
        Dim TimeStamp As String
        Dim isvoided As String
        Dim amount As String
        Dim receiptid As String
        ' The timestamp comes from the local clock shifted back eight hours, and the same value
        ' goes into both the signature and the JSON body.
        TimeStamp = GetUnixTime(Now.AddHours(-8))
        memberinput = aryMsgIn(0)
        ' The server can only match the key if it builds this same string, so changing the field
        ' order or the "|" separator makes the key differ.
        CheckCode = sKey & "|" & sid & "|" & bid & "|" & memberinput & "|" & TimeStamp
        apiKey = CalcMD5(CheckCode).ToUpper
        WriteLog("apiKey = " & apiKey, _logFile)

        ' Matching ignores case and surrounding spaces in MsgType, but the names themselves must
        ' match exactly, including "REEDEMGF".
        Select Case Trim(MsgType.ToUpper)
            Case "QUERYVIP"
                ApiPath = "api/checkPoints"
                ' The timestamp is inserted without QuotDStr, so it is sent as a bare JSON number.
                MsgSend = "{" & QuotDStr("apikey") & ":" & QuotDStr(apiKey) & "," _
                                & QuotDStr("vendorid") & ":" & QuotDStr(vid) & "," _
                                & QuotDStr("shopid") & ":" & QuotDStr(sid) & "," _
                                & QuotDStr("branchid") & ":" & QuotDStr(bid) & "," _
                                & QuotDStr("memberinput") & ":" & QuotDStr(memberinput) & "," _
                                & QuotDStr("timestamp") & ":" & TimeStamp & "," _
                                & QuotDStr("lang") & ":" & QuotDStr("zht") & "}"
                ResponseMsg = SendMessage(ApiPath, MsgSend)
                ' An empty reply comes from SendMessage when no response could be read at all.
                If ResponseMsg = "" Then
                    _returnMessage = "伺服器沒有回傳資料"
                    ProcessMessage = "9002" : Exit Function
                End If
                Dim Response As QueryVIP_Respone_Data = DeserializeObject(Of QueryVIP_Respone_Data)(ResponseMsg)
                ' Because result defaults to 0 in the response class, a reply that has no result
                ' field is treated as a failure.
                If Response.result <> 1 Then
                    _returnMessage = Response.message
                    ProcessMessage = "9000" : Exit Function
                End If
                ' Success output order is memberid, phone, name, pts, membergrade,
                ' memberdiscountcode, and the caller splits it on commas.
                _returnMessage = Response.memberid
                _returnMessage &= "," & Response.phone
                _returnMessage &= "," & Response.name
                _returnMessage &= "," & Response.pts
                _returnMessage &= "," & Response.membergrade
                _returnMessage &= "," & Response.memberdiscountcode
                ProcessMessage = "0000" : Exit Function

            Case "ADDPOINT"
                ApiPath = "api/updatePoints"
                ' ADDPOINT expects fields 1 to 3 to be the void flag, the amount and the receipt
                ' ID. The flag and the amount go into the JSON unquoted, so they must already be
                ' valid JSON literals.
                isvoided = aryMsgIn(1)
                amount = aryMsgIn(2)
                receiptid = aryMsgIn(3)
                ' A generated receipt ID is the branch ID followed by 12 digits: two-digit year,
                ' month, day, hour, minute and second.
                If receiptid = "" Then receiptid = bid & Format(Now, "yyMMddHHmmss")
                MsgSend = "{" & QuotDStr("apikey") & ":" & QuotDStr(apiKey) & "," _
                                & QuotDStr("vendorid") & ":" & QuotDStr(vid) & "," _
                                & QuotDStr("shopid") & ":" & QuotDStr(sid) & "," _
                                & QuotDStr("branchid") & ":" & QuotDStr(bid) & "," _
                                & QuotDStr("memberinput") & ":" & QuotDStr(memberinput) & "," _
                                & QuotDStr("timestamp") & ":" & TimeStamp & "," _
                                & QuotDStr("isvoided") & ":" & isvoided & "," _
                                & QuotDStr("amount") & ":" & amount & "," _
                                & QuotDStr("receiptid") & ":" & QuotDStr(receiptid) & "}"
                ResponseMsg = SendMessage(ApiPath, MsgSend)
                If ResponseMsg = "" Then
                    _returnMessage = "伺服器沒有回傳資料"
                    ProcessMessage = "9002" : Exit Function
                End If
                Dim Response As AddPoint_Respone_Data = DeserializeObject(Of AddPoint_Respone_Data)(ResponseMsg)
                If Response.result <> 1 Then
                    _returnMessage = Response.message
                    ProcessMessage = "9000" : Exit Function
                End If
                ' The receipt ID is returned first so that the caller learns the generated one
                ' when it sent none.
                _returnMessage = receiptid
                _returnMessage &= "," & Response.actionpts
                ProcessMessage = "0000" : Exit Function

            Case "REEDEMGF" ' 兌換禮物
                ApiPath = "api/redeem"
                ' REEDEMGF has no amount, so the receipt ID sits at field 2 instead of field 3.
                isvoided = aryMsgIn(1)
                receiptid = aryMsgIn(2)
                If receiptid = "" Then receiptid = bid & Format(Now, "yyMMddHHmmss")
                MsgSend = "{" & QuotDStr("apikey") & ":" & QuotDStr(apiKey) & "," _
                                & QuotDStr("vendorid") & ":" & QuotDStr(vid) & "," _
                                & QuotDStr("shopid") & ":" & QuotDStr(sid) & "," _
                                & QuotDStr("branchid") & ":" & QuotDStr(bid) & "," _
                                & QuotDStr("memberinput") & ":" & QuotDStr(memberinput) & "," _
                                & QuotDStr("timestamp") & ":" & TimeStamp & "," _
                                & QuotDStr("isvoided") & ":" & isvoided & "," _
                                & QuotDStr("receiptid") & ":" & QuotDStr(receiptid) & "}"
                ResponseMsg = SendMessage(ApiPath, MsgSend)
                If ResponseMsg = "" Then
                    _returnMessage = "伺服器沒有回傳資料"
                    ProcessMessage = "9002" : Exit Function
                End If
                Dim Response As RedeemGift_Respone_Data = DeserializeObject(Of RedeemGift_Respone_Data)(ResponseMsg)
                If Response.result <> 1 Then
                    _returnMessage = Response.message
                    ProcessMessage = "9000" : Exit Function
                End If
                _returnMessage = receiptid
                _returnMessage &= "," & Response.giftcode
                ProcessMessage = "0000" : Exit Function

            ' Unknown types return "009X" without calling the server.
            Case Else
                _returnMessage = "不支援的交易"
                ProcessMessage = "009X" : Exit Function

        End Select
    End Function
    ''' <summary>
    ''' A certificate is accepted only when the platform reports no policy errors at all.
    ''' </summary>
    Private Function ValidateServerCertificate(ByVal sender As Object, ByVal certification As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function
    Private Function SendMessage(EndPoint As String, Message As String) As String
        Dim Response As String = ""
        Dim Url As String = MBCD.Url & EndPoint
        WriteLog("送出的網址:" & vbCrLf & Url, _logFile)
        WriteLog("送出的訊息:" & vbCrLf & Message, _logFile)

        Dim byteData As Byte() = System.Text.Encoding.UTF8.GetBytes(Message)

        ' Both settings apply to the whole process through ServicePointManager, so they also
        ' affect other web requests made after this call.
        Net.ServicePointManager.ServerCertificateValidationCallback = New System.Net.Security.RemoteCertificateValidationCallback(AddressOf ValidateServerCertificate)
        Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12

        Dim req As System.Net.WebRequest
        req = System.Net.WebRequest.Create(Url)
        req.Method = "POST"
        req.ContentType = "application/json;charset=UTF-8"

        ' 往 request 寫入資料
        Try
            ' A failure while writing the body is only logged, and execution still goes on to
            ' request the response.
            req.ContentLength = byteData.Length
            Dim rs As System.IO.Stream = req.GetRequestStream()
            rs.Write(byteData, 0, byteData.Length)
            rs.Close()
        Catch ex As Exception
            WriteErr(ex, "MBCD_Post.RequestWrite", _errFile)
        End Try

        ' 讀取 request 的 response
        Dim resultStream As System.IO.Stream = Nothing

        Try
            resultStream = req.GetResponse.GetResponseStream
        Catch webEx As Net.WebException
            If webEx.Response Is Nothing Then
                WriteErr(webEx, "MBCD_Post.ResponseRead", _errFile)
                Return ""
            End If
            resultStream = webEx.Response.GetResponseStream
        Catch ex As Exception
            WriteErr(ex, "MBCD_Post.ResponseRead", _errFile)
            Return ""
        End Try

        Dim sr As New System.IO.StreamReader(resultStream, System.Text.Encoding.UTF8)
        Response = sr.ReadToEnd()
        sr.Close()
        resultStream.Close()
        WriteLog("收到的訊息:" & vbCrLf & Regex.Unescape(Response), _logFile)
        Return Response
    End Function

    ''' <summary>
    ''' The constructor defaults stand for any field that the JSON reply leaves out.
    ''' </summary>
    Public Class QueryVIP_Respone_Data
        Public Sub New()
            result = 0
            message = ""
            memberid = ""
            name = ""
            pts = 0
            phone = ""
            membergrade = ""
            memberdiscountcode = ""
        End Sub
        Public Property result As Integer
        Public Property message As String
        Public Property memberid As String
        Public Property name As String
        Public Property pts As Integer
        Public Property phone As String
        Public Property membergrade As String
        Public Property memberdiscountcode As String
    End Class
    Public Class AddPoint_Respone_Data
        Public Sub New()
            result = 0
            message = ""
            pts = 0
            actionpts = 0
        End Sub
        Public Property result As Integer
        Public Property message As String
        Public Property pts As Integer
        Public Property actionpts As Integer
    End Class
    Public Class RedeemGift_Respone_Data
        Public Sub New()
            result = 0
            message = ""
            pts = 0
            giftcode = ""
        End Sub
        Public Property result As Integer
        Public Property message As String
        Public Property pts As Integer
        Public Property giftcode As String
    End Class
End Class
