' Lets a POS talk to a remote member service over HTTPS with JSON, for member lookup, uploading
' and cancelling a transaction, and using or refunding a gift. GetWebParam loads shared connection
' settings from the TAOD ini section, taking the gateway values from PARAM when TAOD leaves them
' blank. For each message type, ProcessMessage splits the comma-separated input and builds a check
' string, which DataHash turns into a check code. It then writes the JSON body by hand, posts it
' through SendMessage and reads the reply into one of the private response classes. The caller
' gets a four-character result code and reads the payload or error text from ReturnMessage
' afterwards.
Imports System.Net
Imports System.IO
Imports System.Text
Imports System.Web.HttpUtility
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json

Public Class TAOD
    Implements IWebService

    ''' <summary>
    ''' Ini section name that GetWebParam reads every TAOD setting from.
    ''' </summary>
    Private Const TKAPID As String = "TAOD"
    ''' <summary>
    ''' Shared settings filled only by GetWebParam, so every instance sees the same values and they
    ''' stay empty until it has run.
    ''' </summary>
    Private Shared mPOSID As String = ""
    Private Shared mStoreID As String = ""
    Private Shared mApiSecret As String = ""
    Private Shared mUrl As String = ""
    Private Shared mUseGateway As String = ""
    Private Shared mGatewayIP As String = ""
    Private Shared mGatewayPort As String = ""

    ''' <summary>
    ''' Set by ProcessMessage on each call: the payload on success, the server or local error text
    ''' on failure. Read it only after ProcessMessage returns.
    ''' </summary>
    Private _returnMessage As String = ""
    Private _logFile As String = ""
    Private _errFile As String = ""
    ''' <summary>
    ''' Must run before ProcessMessage if the configured URL and ids are to be used. Calling it
    ''' again reloads all values.
    ''' </summary>
    Public Shared Sub GetWebParam()
        mUrl = getIni(TKAPID, "WebUrl")
        ' Ensures a trailing slash so SendMessage can append an endpoint such as
        ' "member/getByTelephone" directly.
        If RightFS(mUrl, 1) <> "/" Then mUrl = mUrl + "/"
        mUseGateway = getIni(TKAPID, "UseGateway")
        mGatewayPort = getIni(TKAPID, "GatewayPortNo")
        mGatewayIP = getIni(TKAPID, "GatewayIP")
        mStoreID = getIni(TKAPID, "StoreID")
        mPOSID = getIni(TKAPID, "POSID")
        mApiSecret = getIni(TKAPID, "ApiSecret")
        ' Gateway IP and port fall back to the PARAM section only when the TAOD section leaves
        ' them blank.
        If mGatewayIP = "" Then mGatewayIP = getIni("PARAM", "GatewayIP")
        If mGatewayPort = "" Then mGatewayPort = getIni("PARAM", "Port")
    End Sub
    ''' <summary>
    ''' Case-insensitive lookup of the shared settings by key, for example "StoreID" or "storeid".
    ''' Any other key yields an empty string rather than an error.
    ''' </summary>
    Public Shared ReadOnly Property Param(Key As String) As String
        Get
            Select Case Key.ToLower
                Case "storeid"
                    Return mStoreID
                Case "posid"
                    Return mPOSID
                Case "apisecret"
                    Return mApiSecret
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
#Region "Propertites"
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
    ''' A missing or unparseable UseGateway value becomes False, the default given to StringToBool.
    ''' </summary>
    Public Shared ReadOnly Property UseGateway() As Boolean
        Get
            Return StringToBool(mUseGateway, False)
        End Get
    End Property
    Public Shared ReadOnly Property Url() As String
        Get
            Return mUrl
        End Get
    End Property
    Public Shared ReadOnly Property StoreID() As String
        Get
            Return mStoreID
        End Get
    End Property
    Public Shared ReadOnly Property POSID() As String
        Get
            Return mPOSID
        End Get
    End Property
    Public Shared ReadOnly Property ApiSecret() As String
        Get
            Return mApiSecret
        End Get
    End Property
    ''' <summary>
    ''' Holds the result of the last ProcessMessage call on this instance, so callers sharing an
    ''' instance see each other's results.
    ''' </summary>
    Public ReadOnly Property ReturnMessage() As String Implements IWebService.ReturnMessage
        Get
            Return _returnMessage
        End Get
    End Property
#End Region
#Region "自行定義類別"
    ''' <summary>
    ''' The response classes below are filled by Json.NET, which matches JSON property names to
    ''' these properties. A property missing from the reply keeps its initializer, and an
    ''' object-typed property stays Nothing.
    ''' </summary>
    Private Class STD_ResponseData
        Public Property Code As ReturnStatus                '代碼
    End Class
    Private Class VIP_ResponseData
        Public Property Code As ReturnStatus                '代碼
        Public Property Profiles As List(Of VIP_Profile)    'user profile
    End Class
    ''' <summary>
    ''' Status is compared with 200 to tell success from failure. Msg becomes ReturnMessage when the
    ''' status is not 200.
    ''' </summary>
    Private Class ReturnStatus
        Public Property Status As Integer = 0
        Public Property Msg As String = ""
    End Class
    ''' <summary>
    ''' Only some of these fields reach ProcessMessage's VIPQUERY output; the others are filled by
    ''' deserialization only.
    ''' </summary>
    Private Class VIP_Profile
        Public Property User_ID As String = ""
        Public Property Telephone As String = ""
        Public Property Token As VIP_Token
        Public Property Name As String = ""
        Public Property Birthday As String = ""
        Public Property Gender As String = ""
        Public Property Join_datetime As String = ""
        Public Property User_Note As String = ""
        Public Property Tag As List(Of VIP_Tag)
        Public Property VIP As VIP_Level
        Public Property Point As VIP_Point
        Public Property Gift As List(Of VIP_Gift)
        Public Property Transaction As VIP_Transaction
    End Class
    Private Class VIP_Token
        Public Property Value As String = ""        'user token
    End Class
    Private Class VIP_Tag
        Public Property Tag_Name As String = ""
        Public Property Tag_Sorting As Integer
        Public Property Is_Name_Hide As Boolean
    End Class
    Private Class VIP_Level
        Public Property level As Integer
        Public Property name As String = ""
    End Class
    Private Class VIP_Point
        Public Property value As Integer = 0
        Public Property Expiring_Point As VIP_Expiring_Point
    End Class
    Private Class VIP_Expiring_Point
        Public Property Expiring_Value As Integer = 0
        Public Property Expiring_Datetime As String = ""
    End Class
    Private Class VIP_Gift
        Public Property user_gift_id As String = ""
        Public Property gift_name As String = ""
        Public Property gift_deadline As String = ""
        Public Property gift_info As String = ""
        Public Property get_gift_reason As Integer = 0
        Public Property gift_pos_sn As String = ""
    End Class
    Private Class VIP_Transaction
        Public Property times As Integer = 0
        Public Property amount As Integer = 0
        Public Property transaction_after As String = ""
        Public Property history_duration As String = ""
        Public Property last_datetime As String = ""
    End Class
    Private Class Trans_ReponseData
        Public Property Code As ReturnStatus                    '代碼
        Public Property Transaction_ID As String = ""
        Public Property Transaction_Code As String = ""
    End Class
    Private Class Gift_ReponseData
        Public Property Code As ReturnStatus                '代碼
        ''' <summary>
        ''' Every entry is returned, comma-joined, as the USEGIFT payload.
        ''' </summary>
        Public Property gift_pos_sn As List(Of String)      '我也不知道這是啥
    End Class
#End Region
#Region "建構函數"
    ''' <summary>
    ''' Log and error file paths are fixed per instance and passed to every WriteLog and WriteErr
    ''' call.
    ''' </summary>
    Public Sub New(LogFile As String, ErrFile As String)
        _logFile = LogFile
        _errFile = ErrFile
    End Sub
    ''' <summary>
    ''' Uses the program-wide log and error files.
    ''' </summary>
    Public Sub New()
        _logFile = gLOGFile
        _errFile = gERRFile
    End Sub
#End Region
#Region "對外介面"
    ''' <summary>
    ''' Returns "0000" on success, "9002" when the server gave no data, "XXXX" for an unknown
    ''' MsgType, or the server status padded to four characters. The detail is left in
    ''' ReturnMessage.
    ''' </summary>
    Public Function ProcessMessage(MsgType As String, MsgIn As String) As String Implements IWebService.ProcessMessage
        '-----------------------------------------------------
        '功能說明:處理訊息
        '輸入參數:
        '    MsgType  :訊息類別
        '    MsgIn    :輸入訊息
        '傳回參數:
        '輸出訊息
        '-----------------------------------------------------
        Dim SourceList() As String = Split(MsgIn, ",")
        ' Configured values win. A value is taken from the message only when the ini leaves it
        ' empty. POS id, store id and secret sit fourth, third and second from the end of MsgIn,
        ' so with five fields they are indexes 1, 2 and 3.
        Dim sPOSID As String = mPOSID
        If sPOSID = "" Then sPOSID = SourceList(SourceList.Length - 4)
        Dim sStoreID As String = mStoreID
        If sStoreID = "" Then sStoreID = SourceList(SourceList.Length - 3)
        Dim sApiSecret As String = mApiSecret
        If sApiSecret = "" Then sApiSecret = SourceList(SourceList.Length - 2)
        WriteLog("posid:" & sPOSID, _logFile)
        WriteLog("sid:" & sStoreID, _logFile)
        ' The secret is never logged: only "***", or nothing when it is empty.
        WriteLog("apiSecret:" & If(sApiSecret = "", "", "***"), _logFile)
        Dim SendData As String = ""
        Dim CheckCode As String = ""
        Dim CheckData As String = ""
        Dim ReceiveData As String = ""
        Dim EndPoint As String = ""
        ' The type is trimmed and upper-cased, so " vipquery" matches "VIPQUERY".
        Select Case Trim(MsgType.ToUpper)
            Case "VIPQUERY"
                Dim telephone As String = SourceList(0)
                EndPoint = "member/getByTelephone"
                ' In every branch the check string lists its parameters in ascending name order
                ' with apiSecret appended last. The hash covers this exact text, so changing order
                ' or spelling changes the check code.
                CheckData = "posid=" & sPOSID & "&sid=" & sStoreID & "&telephone=" & telephone       '組合要計算檢核碼的內容(不含Tag)
                CheckData = CheckData & "&apiSecret=" & sApiSecret
                CheckCode = DataHash(CheckData)
                WriteLog("檢核碼參數:" + Replace(CheckData, sApiSecret, "***"), _logFile)
                WriteLog("檢核碼:" + CheckCode, _logFile)
                ' The JSON is concatenated by hand. posid, sid and, in the later branches, user_id
                ' and transaction_amount are written without quotes, while the other values are
                ' quoted with QuotDStr.
                SendData = "{"
                SendData = SendData & QuotDStr("posid") & ":" & sPOSID & ","
                SendData = SendData & QuotDStr("sid") & ":" & sStoreID & ","
                SendData = SendData & QuotDStr("checkCode") & ":" & QuotDStr(CheckCode) & ","
                SendData = SendData & QuotDStr("telephone") & ":" & QuotDStr(telephone)
                SendData = SendData & "}"
                ReceiveData = SendMessage(EndPoint, SendData)
                ' SendMessage returns an empty string when no response stream could be obtained.
                If ReceiveData = "" Then
                    _returnMessage = "伺服器沒有回傳資料"
                    Return "9002"
                End If
                ' The server's escapes have already been undone by SendMessage before this parse.
                Dim results As VIP_ResponseData = JsonConvert.DeserializeObject(Of VIP_ResponseData)(ReceiveData)
                ' Any status other than 200 is returned as a code: "0" is prefixed and RightFS
                ' keeps four characters, so 404 becomes "0404", the same shape as "0000".
                If results.Code.Status <> "200" Then
                    _returnMessage = results.Code.Msg
                    Return RightFS("0" & results.Code.Status, 4)
                End If
                ' Only the first profile is used. The output is one comma-separated line in a
                ' fixed field order, and later fields are found by position.
                _returnMessage = results.Profiles(0).Token.Value
                _returnMessage = _returnMessage & "," & results.Profiles(0).User_ID
                _returnMessage = _returnMessage & "," & results.Profiles(0).Name
                _returnMessage = _returnMessage & "," & results.Profiles(0).Gender
                _returnMessage = _returnMessage & "," & results.Profiles(0).Telephone
                ' A null birthday still adds two empty fields, birthday and age, so every later
                ' field keeps its position.
                If results.Profiles(0).Birthday IsNot Nothing Then  'VIP的birthday可能是null
                    _returnMessage = _returnMessage & "," & results.Profiles(0).Birthday
                    If IsDate(results.Profiles(0).Birthday) Then
                        ' DateDiff with "yyyy" counts calendar-year boundaries crossed, not full
                        ' years lived. A birthday late in one year against a Now early in the next
                        ' already counts as 1.
                        _returnMessage = _returnMessage & "," & DateDiff("yyyy", CVDate(results.Profiles(0).Birthday), Now)
                    Else
                        _returnMessage = _returnMessage & ","
                    End If
                Else
                    _returnMessage = _returnMessage & ","
                    _returnMessage = _returnMessage & ","
                End If
                ' Join datetime is followed by the months since joining, counted by DateDiff "M".
                ' An unparseable date gives 0 instead of an empty field.
                _returnMessage = _returnMessage & "," & results.Profiles(0).Join_datetime
                If IsDate(results.Profiles(0).Join_datetime) Then
                    _returnMessage = _returnMessage & "," & DateDiff("M", CVDate(results.Profiles(0).Join_datetime), Now)
                Else
                    _returnMessage = _returnMessage & ",0"
                End If
                ' A null last transaction time becomes an empty field so the count and amount that
                ' follow stay in place.
                If results.Profiles(0).Transaction.last_datetime IsNot Nothing Then 'VIP的last_datetime可能是null
                    _returnMessage = _returnMessage & "," & results.Profiles(0).Transaction.last_datetime
                Else
                    _returnMessage = _returnMessage & ","
                End If
                _returnMessage = _returnMessage & "," & results.Profiles(0).Transaction.times
                _returnMessage = _returnMessage & "," & results.Profiles(0).Transaction.amount
                _returnMessage = _returnMessage & "," & results.Profiles(0).VIP.name
                _returnMessage = _returnMessage & "," & results.Profiles(0).Point.value
                _returnMessage = _returnMessage & "," & results.Profiles(0).Point.Expiring_Point.Expiring_Value
                Dim expdate As String = results.Profiles(0).Point.Expiring_Point.Expiring_Datetime
                ' Days from now until the points expire. The value is negative when the expiry
                ' date has already passed.
                _returnMessage = _returnMessage & "," & DateDiff("d", Now, CVDate(expdate))
                _returnMessage = _returnMessage & "," & results.Profiles(0).Gift.Count
                Dim TagName As String = ""
                ' When several tags have Is_Name_Hide set, the last one in the list wins. With
                ' none set, the field is empty but still present.
                For Each tag As VIP_Tag In results.Profiles(0).Tag
                    If tag.Is_Name_Hide = True Then '顯示姓名
                        TagName = tag.Tag_Name
                    End If
                Next
                _returnMessage = _returnMessage & "," & TagName
                Return "0000"
            Case "UPLOADTX"
                EndPoint = "transaction/addNewTransaction"
                Dim VIPToken As String = SourceList(0)
                Dim VIPID As String = SourceList(1)
                Dim Amount As String = SourceList(2)
                ' The POS id is prefixed to the POS's own serial, and the combined value is both
                ' hashed and sent as pos_transaction_sn.
                Dim Txsn As String = sPOSID & SourceList(3)
                CheckData = "pos_transaction_sn=" & Txsn       '組合要計算檢核碼的內容
                CheckData = CheckData & "&posid=" & sPOSID
                CheckData = CheckData & "&sid=" & sStoreID
                CheckData = CheckData & "&token=" & VIPToken
                CheckData = CheckData & "&transaction_amount=" & Amount
                ' Method is fixed at 0 in both the check string and the body, so the two stay
                ' equal.
                CheckData = CheckData & "&transaction_method=0"
                CheckData = CheckData & "&user_id=" & VIPID
                CheckData = CheckData & "&apiSecret=" & sApiSecret
                CheckCode = DataHash(CheckData)
                WriteLog("檢核碼參數:" + Replace(CheckData, sApiSecret, "***"), _logFile)
                WriteLog("檢核碼:" + CheckCode, _logFile)
                SendData = "{"
                SendData = SendData & QuotDStr("posid") & ":" & sPOSID & ","
                SendData = SendData & QuotDStr("sid") & ":" & sStoreID & ","
                SendData = SendData & QuotDStr("checkCode") & ":" & QuotDStr(CheckCode) & ","
                SendData = SendData & QuotDStr("pos_transaction_sn") & ":" & QuotDStr(Txsn) & ","
                SendData = SendData & QuotDStr("transaction_amount") & ":" & Amount & ","
                SendData = SendData & QuotDStr("transaction_method") & ":0,"
                SendData = SendData & QuotDStr("token") & ":" & QuotDStr(VIPToken) & ","
                SendData = SendData & QuotDStr("user_id") & ":" & VIPID
                SendData = SendData & "}"
                ReceiveData = SendMessage(EndPoint, SendData)
                If ReceiveData = "" Then
                    _returnMessage = "伺服器沒有回傳資料"
                    Return "9002"
                End If
                Dim results As Trans_ReponseData = JsonConvert.DeserializeObject(Of Trans_ReponseData)(ReceiveData)
                If results.Code.Status <> "200" Then
                    _returnMessage = results.Code.Msg
                    Return RightFS("0" & results.Code.Status, 4)
                End If
                ' The platform's transaction id and the returned transaction code are returned
                ' together. CANCELTX needs them back as its third and fourth input fields.
                _returnMessage = results.Transaction_ID & "," & results.Transaction_Code '2019/4/2 回傳平台的交易識別碼+pos的交易序號
                Return "0000"
            Case "CANCELTX"
                EndPoint = "transaction/cancelTransaction"
                Dim VIPToken As String = SourceList(0)
                Dim VIPID As String = SourceList(1)
                Dim TxnID As String = SourceList(2)
                ' Input order for CANCELTX is token, user id, transaction id, then transaction
                ' code, matching the UPLOADTX payload order.
                Dim Txnsn As String = SourceList(3)
                CheckData = "posid=" & sPOSID
                CheckData = CheckData & "&sid=" & sStoreID
                CheckData = CheckData & "&token=" & VIPToken
                CheckData = CheckData & "&transaction_code=" & Txnsn
                CheckData = CheckData & "&transaction_id=" & TxnID
                CheckData = CheckData & "&user_id=" & VIPID
                CheckData = CheckData & "&apiSecret=" & sApiSecret
                CheckCode = DataHash(CheckData)
                WriteLog("檢核碼參數:" + Replace(CheckData, sApiSecret, "***"), _logFile)
                WriteLog("檢核碼:" + CheckCode, _logFile)
                SendData = "{"
                SendData = SendData & QuotDStr("posid") & ":" & sPOSID & ","
                SendData = SendData & QuotDStr("sid") & ":" & sStoreID & ","
                SendData = SendData & QuotDStr("checkCode") & ":" & QuotDStr(CheckCode) & ","
                SendData = SendData & QuotDStr("token") & ":" & QuotDStr(VIPToken) & ","
                SendData = SendData & QuotDStr("transaction_code") & ":" & QuotDStr(Txnsn) & ","
                SendData = SendData & QuotDStr("transaction_id") & ":" & QuotDStr(TxnID) & ","
                SendData = SendData & QuotDStr("user_id") & ":" & VIPID
                SendData = SendData & "}"
                ReceiveData = SendMessage(EndPoint, SendData)
                If ReceiveData = "" Then
                    _returnMessage = "伺服器沒有回傳資料"
                    Return "9002"
                End If
                ' Cancel and gift refund only report status, so the reply is read as
                ' STD_ResponseData and ReturnMessage is left unchanged on success.
                Dim results As STD_ResponseData = JsonConvert.DeserializeObject(Of STD_ResponseData)(ReceiveData)
                If results.Code.Status <> "200" Then
                    _returnMessage = results.Code.Msg
                    Return RightFS("0" & results.Code.Status, 4)
                End If
                Return "0000"
            Case "USEGIFT"
                EndPoint = "posgift/useGift"
                Dim VIPToken As String = SourceList(0)
                Dim VIPID As String = SourceList(1)
                Dim Serial As String = SourceList(2)
                CheckData = "posid=" & sPOSID
                CheckData = CheckData & "&sid=" & sStoreID
                CheckData = CheckData & "&token=" & VIPToken
                CheckData = CheckData & "&user_gift_id=" & Serial
                CheckData = CheckData & "&user_id=" & VIPID
                CheckData = CheckData & "&apiSecret=" & sApiSecret
                CheckCode = DataHash(CheckData)
                WriteLog("檢核碼參數:" + Replace(CheckData, sApiSecret, "***"), _logFile)
                WriteLog("檢核碼:" + CheckCode, _logFile)
                SendData = "{"
                SendData = SendData & QuotDStr("posid") & ":" & sPOSID & ","
                SendData = SendData & QuotDStr("sid") & ":" & sStoreID & ","
                SendData = SendData & QuotDStr("checkCode") & ":" & QuotDStr(CheckCode) & ","
                SendData = SendData & QuotDStr("user_gift_id") & ":" & QuotDStr(Serial) & ","
                SendData = SendData & QuotDStr("token") & ":" & QuotDStr(VIPToken) & ","
                SendData = SendData & QuotDStr("user_id") & ":" & VIPID
                SendData = SendData & "}"
                ReceiveData = SendMessage(EndPoint, SendData)
                If ReceiveData = "" Then
                    _returnMessage = "伺服器沒有回傳資料"
                    Return "9002"
                End If
                Dim results As Gift_ReponseData = JsonConvert.DeserializeObject(Of Gift_ReponseData)(ReceiveData)
                If results.Code.Status <> "200" Then
                    _returnMessage = results.Code.Msg
                    Return RightFS("0" & results.Code.Status, 4)
                End If
                '2019/4/1 改為回傳多筆coupon id
                _returnMessage = ""
                ' Serials are joined with commas and no trailing comma. An empty list leaves
                ' ReturnMessage as an empty string.
                For i As Integer = 0 To results.gift_pos_sn.Count - 1
                    If _returnMessage <> "" Then
                        _returnMessage = _returnMessage & ","
                    End If
                    _returnMessage = _returnMessage & results.gift_pos_sn(i)
                Next
                Return "0000"
            Case "VOIDGIFT"
                ' Same input layout and check-string shape as USEGIFT; only the endpoint and the
                ' response type differ.
                EndPoint = "posgift/refundGift"
                Dim VIPToken As String = SourceList(0)
                Dim VIPID As String = SourceList(1)
                Dim Serial As String = SourceList(2)
                CheckData = "posid=" & sPOSID
                CheckData = CheckData & "&sid=" & sStoreID
                CheckData = CheckData & "&token=" & VIPToken
                CheckData = CheckData & "&user_gift_id=" & Serial
                CheckData = CheckData & "&user_id=" & VIPID
                CheckData = CheckData & "&apiSecret=" & sApiSecret
                CheckCode = DataHash(CheckData)
                WriteLog("檢核碼參數:" + Replace(CheckData, sApiSecret, "***"), _logFile)
                WriteLog("檢核碼:" + CheckCode, _logFile)
                SendData = "{"
                SendData = SendData & QuotDStr("posid") & ":" & sPOSID & ","
                SendData = SendData & QuotDStr("sid") & ":" & sStoreID & ","
                SendData = SendData & QuotDStr("checkCode") & ":" & QuotDStr(CheckCode) & ","
                SendData = SendData & QuotDStr("user_gift_id") & ":" & QuotDStr(Serial) & ","
                SendData = SendData & QuotDStr("token") & ":" & QuotDStr(VIPToken) & ","
                SendData = SendData & QuotDStr("user_id") & ":" & VIPID
                SendData = SendData & "}"
                ReceiveData = SendMessage(EndPoint, SendData)
                If ReceiveData = "" Then
                    _returnMessage = "伺服器沒有回傳資料"
                    Return "9002"
                End If
                Dim results As STD_ResponseData = JsonConvert.DeserializeObject(Of STD_ResponseData)(ReceiveData)
                If results.Code.Status <> "200" Then
                    _returnMessage = results.Code.Msg
                    Return RightFS("0" & results.Code.Status, 4)
                End If
                Return "0000"
            ' An unknown type does not touch ReturnMessage, so it still holds the previous call's
            ' text.
            Case Else
                Return "XXXX"
        End Select
    End Function
#End Region
    ''' <summary>
    ''' Accepts a server certificate only when the platform reported no policy errors.
    ''' </summary>
    Private Function ValidateServerCertificate(sender As Object, certification As System.Security.Cryptography.X509Certificates.X509Certificate, chain As System.Security.Cryptography.X509Certificates.X509Chain, sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function
    Private Function SendMessage(EndPoint As String, Message As String) As String
        '-----------------------------------------------------
        '功能:送出post訊息
        '輸入參數:
        '    EndPoint :遠端端點
        '    Message  :訊息內容
        '傳回參數:
        '-----------------------------------------------------
        Dim ResultMsg As String = ""
        ' Url already ends with a slash, so the endpoint is appended as is.
        Dim RemoteUrl As String = Url & EndPoint
        WriteLog("送出的網址:" & vbCrLf & RemoteUrl, _logFile)
        WriteLog("送出的訊息:" & vbCrLf & Message, _logFile)
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(Message)
        '2016/6/23 Added for Win7
        ServicePointManager.ServerCertificateValidationCallback = New System.Net.Security.RemoteCertificateValidationCallback(AddressOf ValidateServerCertificate)
        ' This callback and the protocol are process-wide ServicePointManager settings, so they
        ' also apply to other requests the program makes afterwards.
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
        '--------------------------------------
        Dim Request As WebRequest = WebRequest.Create(RemoteUrl)
        Request.Method = "POST"
        Request.ContentType = "application/json;charset=UTF-8"
        ' A failure while writing the body is only logged. Execution still continues to
        ' GetResponse below.
        Try
            Request.ContentLength = bytes.Length
            Dim RequestStream As Stream = Request.GetRequestStream()
            RequestStream.Write(bytes, 0, bytes.Length)
            RequestStream.Close()
        Catch ex As Exception
            WriteErr(ex, "TAOD_Post.RequestWrite", _errFile)
        End Try
        Dim ResponseStream As Stream = Nothing
        ' An HTTP error status raises a WebException that still carries the response. Its body is
        ' read like a normal reply so the server's JSON status and message reach ProcessMessage.
        Try
            ResponseStream = Request.GetResponse().GetResponseStream()
        Catch wex As WebException
            ' No response at all, such as a connection failure, gives an empty string, which
            ' ProcessMessage turns into "9002".
            If wex.Response Is Nothing Then
                WriteErr(wex, "TAOD_Post.ResponseRead", _errFile)
                Return ""
            End If
            ResponseStream = wex.Response.GetResponseStream()
        Catch ex As Exception
            WriteErr(ex, "TAOD_Post.ResponseRead", _errFile)
            Return ""
        End Try
        Dim ResponseReader As StreamReader = New StreamReader(ResponseStream, Encoding.UTF8)
        ResultMsg = ResponseReader.ReadToEnd()
        ResponseReader.Close() : ResponseStream.Close()
        ResultMsg = Regex.Unescape(ResultMsg)
        WriteLog("收到的訊息:" & vbCrLf & ResultMsg, _logFile)
        Return ResultMsg
    End Function
    ''' <summary>
    ''' The check code is built by lower-casing the whole string, HTML-encoding it, URL-encoding the
    ''' result, then hashing it with SHA256. Both encodings must stay in this order, or the check
    ''' code changes.
    ''' </summary>
    Private Function DataHash(Input As String) As String
        Dim TempStr As String = HtmlEncode(Input.ToLower)
        TempStr = UrlEncode(TempStr)
        ' After lower-casing and URL encoding, "apiSecret=" appears as "apisecret%3d", which is 12
        ' characters long.
        Dim SecretPos As Integer = InStr(TempStr, "apisecret%3d")
        If SecretPos > 0 Then
            ' InStr is 1-based, so Left with SecretPos + 11 keeps text through "%3d" and cuts
            ' everything after it. For example, a match at 50 keeps 61 characters, and the secret
            ' value is replaced by "***".
            WriteLog("HtmlEncode:" & vbCrLf & Left(TempStr, SecretPos + 11) & "***", _logFile)
        Else
            WriteLog("HtmlEncode:" & vbCrLf & TempStr, _logFile)
        End If
        ' The hash covers the whole encoded string, including the secret.
        Return SHA256(TempStr)
    End Function
End Class
