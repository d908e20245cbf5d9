Imports System.IO
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Client for the Nidin ordering and points service, used by channel NIDI (Call_Nidin): JSON posts
''' to ini [NIDIN] WebUrl with the Bearer token [NIDIN] Token.
''' </summary>
Public Class Nidin
    ''' <summary>
    ''' Ini section name for every setting this class reads, used by GetWebParam for both WebUrl and
    ''' Token.
    ''' </summary>
    Private Const TKAPID As String = "NIDIN"
    ''' <summary>
    ''' Post treats only this exact reply code as success, so a reply code of "0" or "00" counts as
    ''' a failure.
    ''' </summary>
    Private Const OK_CODE As String = "0000"
    ''' <summary>
    ''' Shared by all instances and reloaded by every constructor, so creating a new instance
    ''' rereads the ini for every instance.
    ''' </summary>
    Private Shared mUrl As String = ""
    Private Shared mToken As String = ""
    ''' <summary>
    ''' Fixed when the instance is created; SendMessage sends it as a Bearer header only when it is
    ''' not empty.
    ''' </summary>
    Private _token As String = ""
    Private _logFile As String = ""
    Private _errFile As String = ""
    Private _errorCode As String = ""
    Private _errorMessage As String = ""
    ''' <summary>
    ''' Never Nothing: Post replaces it with a blank reply at the start of each call, and Fail does
    ''' the same, so a failed call never leaves the previous reply visible.
    ''' </summary>
    Private _response As New Nidin_Reply

    Public Shared Sub GetWebParam()
        mUrl = getIni(TKAPID, "WebUrl")
        If mUrl <> "" AndAlso RightFS(mUrl, 1) <> "/" Then mUrl = mUrl & "/"
        If mUrl = "" Then WriteLog("沒有抓到URL:" & gINIFile)
        mToken = getIni(TKAPID, "Token")
    End Sub

    ''' <summary>Token: Bearer token to use; "" means ini [NIDIN] Token.</summary>
    Public Sub New(ByVal Token As String)
        ' The log and error file paths are copied here, so this instance keeps writing to the
        ' files that were current when it was created.
        _logFile = gLOGFile
        _errFile = gERRFile
        GetWebParam()
        ' An empty Token argument falls back to the ini Token read just above.
        _token = If(Token <> "", Token, mToken)
    End Sub

    Public ReadOnly Property ErrorCode As String
        Get
            Return _errorCode
        End Get
    End Property
    Public ReadOnly Property ErrorMessage As String
        Get
            Return _errorMessage
        End Get
    End Property
    ''' <summary>Reply of the last call; a blank one (never Nothing) when the call failed.</summary>
    Public ReadOnly Property Response As Nidin_Reply
        Get
            Return _response
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing on any failure and leaves the reason in ErrorCode and ErrorMessage. The same
    ''' raw reply is parsed twice: Post parses it as the envelope, and the lines below parse it as
    ''' the shopper reply, so it must carry both Code and shopper.
    ''' </summary>
    Public Function QueryVIP(ByVal Query_Text As String) As Nidin_ShopperResponse
        Try
            Dim body As New JObject From {{"Query_Text", Trim(Query_Text)}}
            Dim lsReply As String = ""
            If Not Post("shopper/query", body, lsReply) Then Return Nothing
            Dim res As Nidin_ShopperResponse = JsonConvert.DeserializeObject(Of Nidin_ShopperResponse)(lsReply)
            ' A "0000" reply without a shopper object is turned into "0099", but Response still
            ' holds the successful envelope.
            If res Is Nothing OrElse res.shopper Is Nothing Then
                SetError("0099", "查無會員資料")
                Return Nothing
            End If
            Return res
        Catch ex As Exception
            Fail(ex, "QueryVIP")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Delivery_Type is sent as its integer value. On success, Response carries the fields the
    ''' service returns, such as Order_ID.
    ''' </summary>
    Public Function AddPoint(ByVal POS_Order_No As String, ByVal User_No As String, ByVal Invoice_No As String,
                             ByVal Delivery_Type As NidinDeliveryTypeEnum, ByVal Order_Amount As Decimal,
                             ByVal Point As Integer) As Boolean
        Return Run("AddPoint", "point/add", New JObject From {
            {"User_No", User_No}, {"POS_Order_No", POS_Order_No}, {"Invoice_No", Invoice_No},
            {"Delivery_Type", CInt(Delivery_Type)}, {"Order_Amount", Order_Amount}, {"Point", Point}})
    End Function

    ''' <summary>
    ''' Order_ID is a string here, while the order calls below take it as an integer.
    ''' </summary>
    Public Function VoidPoint(ByVal Order_ID As String, ByVal Remark As String) As Boolean
        Return Run("VoidPoint", "point/void", New JObject From {{"Order_ID", Order_ID}, {"Remark", Remark}})
    End Function

    Public Function ExchangePoint(ByVal User_No As String, ByVal Order_Amount As Decimal, ByVal Apply_Unit As Integer,
                                  ByVal Point_Discount_ID As Integer) As Boolean
        Return Run("ExchangePoint", "point/exchange", New JObject From {
            {"User_No", User_No}, {"Order_Amount", Order_Amount}, {"Apply_Unit", Apply_Unit},
            {"Point_Discount_ID", Point_Discount_ID}})
    End Function

    Public Function VoidExchangePoint(ByVal Point_Apply_ID As Integer, ByVal Remark As String) As Boolean
        Return Run("VoidExchangePoint", "point/exchange/void",
                   New JObject From {{"Point_Apply_ID", Point_Apply_ID}, {"Remark", Remark}})
    End Function

    Public Function AcceptOrder(ByVal Order_ID As Integer, ByVal POS_Order_No As String, ByVal Invoice_No As String,
                                ByVal Meal_No As String) As Boolean
        Return Run("AcceptOrder", "order/accept", New JObject From {
            {"Order_ID", Order_ID}, {"POS_Order_No", POS_Order_No}, {"Invoice_No", Invoice_No}, {"Meal_No", Meal_No}})
    End Function

    Public Function RejectOrder(ByVal Order_ID As Integer, ByVal Reason As String) As Boolean
        Return Run("RejectOrder", "order/reject", New JObject From {{"Order_ID", Order_ID}, {"Reason", Reason}})
    End Function

    Public Function CancelOrder(ByVal Order_ID As Integer, ByVal Reason As String) As Boolean
        Return Run("CancelOrder", "order/cancel", New JObject From {{"Order_ID", Order_ID}, {"Reason", Reason}})
    End Function

    ''' <summary>
    ''' Post's ByRef Reply gets a literal, so the raw reply text is thrown away and callers read the
    ''' parsed Response instead. Any exception becomes code "9999" through Fail.
    ''' </summary>
    Private Function Run(ByVal Where As String, ByVal Path As String, ByVal Body As JObject) As Boolean
        Try
            Return Post(Path, Body, "")
        Catch ex As Exception
            Fail(ex, Where)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends one request and checks the reply envelope. On success Response holds the reply,
    ''' ErrorCode is "0000" and Reply the raw JSON; otherwise ErrorCode/ErrorMessage are set.
    ''' </summary>
    Private Function Post(ByVal Path As String, ByVal Body As JObject, ByRef Reply As String) As Boolean
        _response = New Nidin_Reply
        SetError("", "")
        Reply = ""
        ' Without a URL, no request is made.
        If mUrl = "" Then
            SetError("0099", "參數設定錯誤")
            Return False
        End If
        ' The body is sent compact, with no indentation.
        Reply = SendMessage(mUrl & Path, Body.ToString(Formatting.None))
        ' SendMessage returns "" for every transport failure, including an HTTP error status,
        ' because GetResponse throws on such a status; all of these end as "9002".
        If Reply = "" Then
            SetError("9002", "沒有收到伺服器回傳的資料")
            Return False
        End If
        Dim res As Nidin_Reply = Nothing
        Try
            ' A parse exception is only logged, so the Nothing check below handles it along with a
            ' reply of JSON null.
            res = JsonConvert.DeserializeObject(Of Nidin_Reply)(Reply)
        Catch ex As Exception
            WriteErr(ex, "Nidin.Post", _errFile)
        End Try
        If res Is Nothing Then
            SetError("9002", "無法解析伺服器回傳的訊息")
            Return False
        End If
        ' A reply with no Code keeps the "" default and fails this check. The service's own code
        ' and message are then passed through unchanged.
        If res.Code <> OK_CODE Then
            SetError(res.Code, res.Message)
            Return False
        End If
        _response = res
        ' On success, ErrorMessage still carries the service message.
        SetError(OK_CODE, res.Message)
        Return True
    End Function

    ''' <summary>Posts Message as JSON and returns the reply, or "" when none came back.</summary>
    Private Function SendMessage(ByVal EndPoint As String, ByVal Message As String) As String
        Try
            WriteLog("送出的網址:" & vbCrLf & EndPoint, _logFile)
            WriteLog("送出的訊息:" & vbCrLf & Message, _logFile)
            Dim messageData As Byte() = Encoding.UTF8.GetBytes(Message)
            ' Or adds TLS 1.2 and keeps the protocols already enabled; the setting applies to the
            ' whole process.
            ServicePointManager.SecurityProtocol = ServicePointManager.SecurityProtocol Or SecurityProtocolType.Tls12
            Dim request As WebRequest = WebRequest.Create(EndPoint)
            request.Method = "POST"
            request.ContentType = "application/json; charset=utf-8"
            If _token <> "" Then request.Headers.Add("Authorization", "Bearer " & _token)
            request.ContentLength = messageData.Length
            Using requestStream As Stream = request.GetRequestStream()
                requestStream.Write(messageData, 0, messageData.Length)
            End Using
            Dim readData As String
            ' The reply is always decoded as UTF-8, whatever charset the server declares.
            Using response As WebResponse = request.GetResponse(), reader As New StreamReader(response.GetResponseStream(), Encoding.UTF8)
                readData = reader.ReadToEnd()
            End Using
            WriteLog("收到的訊息:" & vbCrLf & readData, _logFile)
            Return readData
        Catch ex As Exception
            ' The exception is logged here; Post sees only the empty string.
            WriteErr(ex, "Nidin.SendMessage", _errFile)
            Return ""
        End Try
    End Function

    Private Sub SetError(ByVal Code As String, ByVal Message As String)
        _errorCode = Code
        _errorMessage = Message
    End Sub

    ''' <summary>
    ''' Used by the catch blocks of Run and QueryVIP: it logs the error with the member name, blanks
    ''' Response and reports "9999" with the exception text.
    ''' </summary>
    Private Sub Fail(ByVal ex As Exception, ByVal Where As String)
        WriteErr(ex, "Nidin." & Where, _errFile)
        _response = New Nidin_Reply
        SetError("9999", ex.Message)
    End Sub

    ''' <summary>Reply envelope and the data fields AddPoint and ExchangePoint return.</summary>
    Public Class Nidin_Reply
        ''' <summary>
        ''' The defaults mean a field missing from the reply reads as "" or 0, not Nothing.
        ''' </summary>
        Public Property Code As String = ""
        Public Property Message As String = ""
        Public Property Order_ID As String = ""
        Public Property Point_Apply_ID As Integer = 0
        Public Property Discount_Rate As Decimal = 0
        Public Property Used_Point As Integer = 0
        Public Property Discount_Amt As Decimal = 0
    End Class
End Class

''' <summary>Reply of shopper/query.</summary>
Public Class Nidin_ShopperResponse
    ''' <summary>
    ''' Nothing when the reply has no shopper key; QueryVIP treats that as no member found.
    ''' </summary>
    Public Property shopper As Nidin_Shopper
End Class

Public Class Nidin_Shopper
    Public Property User_No As String = ""
    Public Property shopper_name As String = ""
    ''' <summary>
    ''' Starts as a new instance, so it is not Nothing when the reply leaves it out.
    ''' </summary>
    Public Property Point As New Nidin_PointRule
End Class
