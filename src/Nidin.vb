Imports System.IO
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Client for the Nidin ordering and points service, used by channel NIDI (Call_Nidin).
''' Ini [NIDIN]: WebUrl (base URL, "/" is appended when missing), Token (Bearer token; the
''' constructor's argument overrides it when not empty).
'''
''' Every request is POST {WebUrl}{path}, Content-Type application/json (UTF-8), header
''' "Authorization: Bearer {Token}" when a token is set. Every reply must be one JSON object
''' carrying "Code" ("0000" or absent means success) and "Message", plus the fields below.
'''   QueryVIP           shopper/query        {Query_Text}
'''                      -> {Code, Message, shopper:{User_No, shopper_name, Point:{Nidin_PointRule
'''                         fields: Point_ID, Point_Name, Point_Code, User_Point_Amount, ...}}}
'''   AddPoint           point/add            {User_No, POS_Order_No, Invoice_No, Delivery_Type (int,
'''                      NidinDeliveryTypeEnum), Order_Amount (number), Point (int)}
'''                      -> {Code, Message, Order_ID}
'''   VoidPoint          point/void           {Order_ID, Remark}  -> {Code, Message}
'''   ExchangePoint      point/exchange       {User_No, Order_Amount (number), Apply_Unit (int),
'''                      Point_Discount_ID (int)}
'''                      -> {Code, Message, Point_Apply_ID (int), Discount_Rate, Used_Point (int),
'''                         Discount_Amt}
'''   VoidExchangePoint  point/exchange/void  {Point_Apply_ID (int), Remark}  -> {Code, Message}
'''   AcceptOrder        order/accept         {Order_ID (int), POS_Order_No, Invoice_No, Meal_No}
'''   RejectOrder        order/reject         {Order_ID (int), Reason}
'''   CancelOrder        order/cancel         {Order_ID (int), Reason}   (these three -> {Code, Message})
'''
''' ErrorCode after every call: "0000" success; the service's Code (digits padded to 4, so "12"
''' becomes "0012") when it refuses; "0" plus the HTTP status (e.g. "0404") for an HTTP error
''' whose body carries no error code; "9002" no reply or an unreadable reply; "0099" WebUrl not
''' set or no shopper in a successful QueryVIP reply; "9999" unexpected error. ErrorMessage holds
''' the service's Message or the local text. No method throws.
''' </summary>
Public Class Nidin
    Private Const TKAPID As String = "NIDIN"
    Private Const OK_CODE As String = "0000"
    Private Shared mUrl As String = ""
    Private Shared mToken As String = ""
    Private _token As String = ""
    Private _logFile As String = ""
    Private _errFile As String = ""
    Private _errorCode As String = ""
    Private _errorMessage As String = ""
    Private _response As New Nidin_Reply

    Public Shared Sub GetWebParam()
        mUrl = getIni(TKAPID, "WebUrl")
        If mUrl <> "" AndAlso RightFS(mUrl, 1) <> "/" Then mUrl = mUrl & "/"
        If mUrl = "" Then WriteLog("沒有抓到URL:" & gINIFile)
        mToken = getIni(TKAPID, "Token")
    End Sub

    ''' <summary>Token: Bearer token to use; "" means ini [NIDIN] Token.</summary>
    Public Sub New(ByVal Token As String)
        _logFile = gLOGFile
        _errFile = gERRFile
        GetWebParam()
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

    Public Function QueryVIP(ByVal Query_Text As String) As Nidin_ShopperResponse
        Try
            Dim body As New JObject From {{"Query_Text", Trim(Query_Text)}}
            Dim lsReply As String = ""
            If Not Post("shopper/query", body, lsReply) Then Return Nothing
            Dim res As Nidin_ShopperResponse = JsonConvert.DeserializeObject(Of Nidin_ShopperResponse)(lsReply)
            If res Is Nothing OrElse res.shopper Is Nothing Then
                SetError("0099", "查無會員資料")
                Return Nothing
            End If
            If res.shopper.Point Is Nothing Then res.shopper.Point = New Nidin_PointRule
            If res.shopper.User_No Is Nothing Then res.shopper.User_No = ""
            If res.shopper.shopper_name Is Nothing Then res.shopper.shopper_name = ""
            Return res
        Catch ex As Exception
            Fail(ex, "QueryVIP")
            Return Nothing
        End Try
    End Function

    Public Function AddPoint(ByVal POS_Order_No As String, ByVal User_No As String, ByVal Invoice_No As String,
                             ByVal Delivery_Type As NidinDeliveryTypeEnum, ByVal Order_Amount As Decimal,
                             ByVal Point As Integer) As Boolean
        Return Run("AddPoint", "point/add", New JObject From {
            {"User_No", User_No}, {"POS_Order_No", POS_Order_No}, {"Invoice_No", Invoice_No},
            {"Delivery_Type", CInt(Delivery_Type)}, {"Order_Amount", Order_Amount}, {"Point", Point}})
    End Function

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
        If mUrl = "" Then
            SetError("0099", "參數設定錯誤")
            Return False
        End If
        Dim lsHttpErr As String = ""
        Reply = SendMessage(mUrl & Path, Body.ToString(Formatting.None), lsHttpErr)
        If Reply = "" Then
            SetError(If(lsHttpErr <> "", lsHttpErr, "9002"), "沒有收到伺服器回傳的資料")
            Return False
        End If
        Dim res As Nidin_Reply = Nothing
        Try
            res = JsonConvert.DeserializeObject(Of Nidin_Reply)(Reply)
        Catch ex As Exception
            WriteErr(ex, "Nidin.Post", _errFile)
        End Try
        If res Is Nothing Then
            If lsHttpErr <> "" Then
                SetError(lsHttpErr, "伺服器回傳錯誤")
            Else
                SetError("9002", "無法解析伺服器回傳的訊息")
            End If
            Return False
        End If
        Dim lsCode As String = If(res.Code, "").Trim
        If lsCode <> "" AndAlso lsCode.Length < 4 AndAlso IsNumeric(lsCode) Then lsCode = lsCode.PadLeft(4, "0"c)
        Dim lsMsg As String = If(res.Message, "")
        If lsCode <> "" AndAlso lsCode <> OK_CODE Then
            SetError(lsCode, If(lsMsg <> "", lsMsg, "伺服器回傳錯誤"))
            Return False
        End If
        If lsHttpErr <> "" Then
            SetError(lsHttpErr, If(lsMsg <> "", lsMsg, "伺服器回傳錯誤"))
            Return False
        End If
        _response = res
        SetError(OK_CODE, lsMsg)
        Return True
    End Function

    ''' <summary>
    ''' Posts Message as JSON. ErrCode is "" for a 2xx reply, "0" plus the HTTP status for an
    ''' error reply (its body is still returned), "9002" when nothing came back (returns "").
    ''' </summary>
    Private Function SendMessage(ByVal EndPoint As String, ByVal Message As String, ByRef ErrCode As String) As String
        ErrCode = "9002"
        WriteLog("送出的網址:" & vbCrLf & EndPoint, _logFile)
        WriteLog("送出的訊息:" & vbCrLf & Message, _logFile)
        Dim messageData As Byte() = Encoding.UTF8.GetBytes(Message)
        ServicePointManager.SecurityProtocol = ServicePointManager.SecurityProtocol Or SecurityProtocolType.Tls12
        Dim request As HttpWebRequest = Nothing
        Try
            request = TryCast(WebRequest.Create(EndPoint), HttpWebRequest)
        Catch ex As Exception
            WriteErr(ex, "Nidin.SendMessage", _errFile)
        End Try
        If request Is Nothing Then Return ""
        request.Method = "POST"
        request.Timeout = 60000
        request.ContentType = "application/json; charset=utf-8"
        request.Accept = "application/json"
        If _token <> "" Then
            request.Headers.Add("Authorization", "Bearer " & _token)
            WriteLog("Authorization:Bearer ***", _logFile)
        End If
        Try
            request.ContentLength = messageData.Length
            Using requestStream As Stream = request.GetRequestStream()
                requestStream.Write(messageData, 0, messageData.Length)
            End Using
        Catch ex As Exception
            WriteErr(ex, "Nidin.RequestWrite", _errFile)
            Return ""
        End Try
        Dim response As WebResponse = Nothing
        Try
            response = request.GetResponse()
            ErrCode = ""
        Catch ex As WebException
            If ex.Response Is Nothing Then
                WriteErr(ex, "Nidin.ResponseRead", _errFile)
                Return ""
            End If
            response = ex.Response
            Dim httpRes As HttpWebResponse = TryCast(ex.Response, HttpWebResponse)
            ErrCode = If(httpRes IsNot Nothing, Format(CInt(httpRes.StatusCode), "0000"), "9002")
            WriteLog("HTTP錯誤:" & ex.Message, _logFile)
        Catch ex As Exception
            WriteErr(ex, "Nidin.ResponseRead", _errFile)
            Return ""
        End Try
        Dim readData As String = ""
        Try
            Using reader As New StreamReader(response.GetResponseStream(), Encoding.UTF8)
                readData = reader.ReadToEnd()
            End Using
            response.Close()
        Catch ex As Exception
            WriteErr(ex, "Nidin.ResponseRead", _errFile)
            Return ""
        End Try
        WriteLog("收到的訊息:" & vbCrLf & readData, _logFile)
        Return readData
    End Function

    Private Sub SetError(ByVal Code As String, ByVal Message As String)
        _errorCode = Code
        _errorMessage = Message
    End Sub

    Private Sub Fail(ByVal ex As Exception, ByVal Where As String)
        WriteErr(ex, "Nidin." & Where, _errFile)
        _response = New Nidin_Reply
        SetError("9999", ex.Message)
    End Sub

    ''' <summary>Reply envelope and the data fields AddPoint and ExchangePoint return.</summary>
    Public Class Nidin_Reply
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
    Public Property Code As String = ""
    Public Property Message As String = ""
    Public Property shopper As Nidin_Shopper
End Class

Public Class Nidin_Shopper
    Public Property User_No As String = ""
    Public Property shopper_name As String = ""
    Public Property Point As New Nidin_PointRule
End Class
