' Redeems a coupon code against an external HTTPS JSON service. GetWebParam loads shared settings
' from the ini file into static fields, and it should run before any request so that the base URL
' is set. ProcessMessage maps a message type to an endpoint and builds the JSON body, then passes
' it to SendMessage, which POSTs it and returns the raw response text. ParseMessage flattens that
' text into a UDT_SPPH. The outcome is a status code, with the detail left in ReturnMessage.
Imports Newtonsoft.Json
Imports System.Web
Imports System.Web.HttpUtility
Public Class SPPH
    Implements IWebService
    ''' <summary>
    ''' Ini section name under which this service's settings are read.
    ''' </summary>
    Const TKAPID As String = "SPPH"
    ''' <summary>
    ''' Mirrors the service's JSON response: a result flag, a message, and nested data carrying the
    ''' coupon.
    ''' </summary>
    Public Class SPPH_RedeemCoupon_ResponseData
        Public Sub New()
            result = False
            message = ""
        End Sub
        Public Property result As Boolean
        Public Property message As String
        Public Property data As SPPH_RedeemCoupon_Data
    End Class

    Public Class SPPH_RedeemCoupon_Data
        Public Sub New()
            id = 0
            coupon_id = 0
        End Sub
        Public Property id As Integer
        Public Property coupon_id As Integer
        Public Property coupon As SPPH_RedeemCoupon_Coupon
    End Class

    Public Class SPPH_RedeemCoupon_Coupon
        Public Sub New()
            id = 0
            user_id = 0
            name = ""
        End Sub
        Public Property id As Integer
        Public Property user_id As Integer
        Public Property name As String
    End Class

    ''' <summary>
    ''' Flattened response values, all kept as strings; any field that ParseMessage does not find
    ''' stays Nothing.
    ''' </summary>
    Public Structure UDT_SPPH

        Public result As String
        Public id As String
        Public coupon_id As String
        Public user_id As String
        Public message As String
    End Structure

    ''' <summary>
    ''' Shared by every instance and filled only by GetWebParam.
    ''' </summary>
    Private Shared mUrl As String = ""
    Private Shared mUseGateway As String = ""
    Private Shared mGatewayIP As String = ""
    Private Shared mGatewayPort As String = ""
    Public Shared Sub GetWebParam()
        mUrl = bmBase.getIni(TKAPID, "WebUrl")
        ' Adds a trailing slash so an endpoint name can be appended directly, e.g. "base" becomes
        ' "base/" and then "base/check-coupon".
        If mUrl <> "" AndAlso bmBase.RightFS(mUrl, 1) <> "/" Then mUrl = mUrl & "/"

        If mUrl = "" Then
            bmBase.WriteLog("沒有抓到URL:" & bmBase.gINIFile)
        End If
        mUseGateway = bmBase.getIni(TKAPID, "UseGateway")
        mGatewayPort = bmBase.getIni(TKAPID, "GatewayPortNo")
        mGatewayIP = bmBase.getIni(TKAPID, "GatewayIP")
        ' Gateway IP and port fall back to the general PARAM section when this section leaves them
        ' empty.
        If mGatewayIP = "" Then mGatewayIP = bmBase.getIni("PARAM", "GatewayIP")
        If mGatewayPort = "" Then mGatewayPort = bmBase.getIni("PARAM", "Port")
    End Sub
    Public Shared ReadOnly Property Param(ByVal Key As String) As String
        Get
            ' The key match ignores case, and any unknown key yields an empty string.
            Select Case Key.ToLower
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
    Public Shared ReadOnly Property UseGateway As Boolean
        Get
            ' Only "Y" or "y" counts as true, so an empty or missing setting means false.
            If mUseGateway.ToUpper = "Y" Then Return True Else Return False
        End Get
    End Property
    ''' <summary>
    ''' 取得剛抓到的URL
    ''' </summary>
    Public Shared ReadOnly Property Url As String
        Get
            Return mUrl
        End Get
    End Property
    ''' <summary>
    ''' Per-instance state, overwritten by each ProcessMessage call.
    ''' </summary>
    Private _returnMessage As String = ""
    Private _logFile As String = ""
    Private _errFile As String = ""
    Public ReadOnly Property ReturnMessage As String Implements IWebService.ReturnMessage
        Get
            Return _returnMessage
        End Get
    End Property

    Sub New(ByVal LogFile As String, ByVal ErrFile As String)
        _logFile = LogFile
        _errFile = ErrFile
    End Sub

    ''' <summary>
    ''' Returns "0000" on success, "0099" when the service rejects the code, "9002" when no response
    ''' text came back, and "9003" for an unsupported type. Only the first comma-separated field of
    ''' MsgIn is used.
    ''' </summary>
    Public Function ProcessMessage(MsgType As String, MsgIn As String) As String Implements IWebService.ProcessMessage
        Dim psData() As String = Split(MsgIn, ",")
        Dim psObj As String = ""
        Dim psEndPoint As String = ""
        Dim psRet As String = ""
        Select Case Trim(MsgType.ToUpper)
            Case "RDCOUPON"
                '------------------------------------
                psEndPoint = "check-coupon"
                ' Builds a one-member JSON object keyed "code" from the first input field, e.g.
                ' input "ABC123,x" sends "ABC123".
                psObj = "{" & bmBase.QuotDStr("code") & ":" & bmBase.QuotDStr(psData(0)) & "}"
                '------------------------------------
                psRet = SendMessage(psEndPoint, psObj)
                If psRet = "" Then
                    _returnMessage = "伺服器沒有回傳資料"
                    Return "9002"
                End If
                Dim Item As New UDT_SPPH
                ParseMessage(psRet, Item)
                ' A missing result is treated the same as "false", and the service's message is
                ' passed back.
                If Item.result Is Nothing OrElse Item.result.ToLower = "false" Then
                    _returnMessage = Item.message
                    Return "0099"
                End If
                ' On success ReturnMessage becomes result,id,coupon_id,user_id,message, e.g.
                ' "true,5,12,7,ok". Any missing field leaves an empty slot.
                _returnMessage = Item.result
                _returnMessage &= "," & Item.id
                _returnMessage &= "," & Item.coupon_id
                _returnMessage &= "," & Item.user_id
                _returnMessage &= "," & Item.message

                Return "0000"

            Case Else

                _returnMessage = "不支援的交易"
                Return "9003"
        End Select

    End Function
    ''' <summary>
    ''' Returns the response body, or "" when no response could be obtained. An HTTP error that
    ''' still carries a body returns that body, so the caller parses error replies too.
    ''' </summary>
    Private Function SendMessage(ByVal EndPoint As String, ByVal Message As String) As String
        Dim psMsg As String = ""
        ' Without a configured URL, a built-in base address is stored in the shared field and used
        ' from then on.
        If mUrl = "" Then
            bmBase.WriteLog("SPPH url is null ", _logFile)
            mUrl = "https://www.coupon-service.example/api/partner/"
        End If
        bmBase.WriteLog("mURL url = " & mUrl, _logFile)
        Dim psURL As String = mUrl & EndPoint
        bmBase.WriteLog("送出的網址:" & vbCrLf & psURL, _logFile)
        bmBase.WriteLog("送出的訊息:" & vbCrLf & Message, _logFile)
        Dim bytesToSend() As Byte = System.Text.Encoding.UTF8.GetBytes(Message)
        Dim CallRequest As Net.WebRequest

        ' Both settings are process-wide on ServicePointManager, so they affect every later web
        ' request in the process, not only this one.
        Net.ServicePointManager.ServerCertificateValidationCallback _
            = AddressOf ValidateServerCertificate
        Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12

        CallRequest = Net.WebRequest.Create(psURL)
        CallRequest.Method = "POST"
        CallRequest.ContentType = "application/json"
        Dim requestStream As System.IO.Stream = Nothing
        Try
            ' A failure while writing the body is logged and not rethrown, and the response is
            ' still requested afterwards.
            CallRequest.ContentLength = bytesToSend.Length

            requestStream = CallRequest.GetRequestStream()
            requestStream.Write(bytesToSend, 0, bytesToSend.Length)
            requestStream.Close()
        Catch eErr As Exception
            bmBase.WriteErr(eErr, "SPPH_Post.RequestWrite", _errFile)
            If requestStream IsNot Nothing Then requestStream.Close()
        End Try

        Dim Resp As System.IO.Stream = Nothing

        Try

            Resp = CallRequest.GetResponse().GetResponseStream()
        Catch wex As System.Net.WebException
            ' With no response object, for example on a connection failure, there is nothing to
            ' read.
            If wex.Response Is Nothing Then
                bmBase.WriteErr(wex, "SPPH_Post.ResponseRead")
                Return ""
            End If
            Resp = wex.Response.GetResponseStream
        Catch eErr As Exception
            bmBase.WriteErr(eErr, "SPPH_Post.ResponseRead")
            Return ""
        End Try

        Dim rd As System.IO.StreamReader
        rd = New System.IO.StreamReader(Resp, System.Text.Encoding.UTF8)
        psMsg = rd.ReadToEnd()
        rd.Close()
        Resp.Close()
        psMsg = System.Text.RegularExpressions.Regex.Unescape(psMsg)
        bmBase.WriteLog("收到的訊息:" & vbCrLf & psMsg, _logFile)

        Return psMsg
    End Function
    ''' <summary>
    ''' Strips quotes and brackets, splits on commas, then matches each piece by prefix. For
    ''' example, {"result":true,"data":{"id":5,"coupon_id":12,...}} becomes
    ''' "result:true,data:id:5,coupon_id:12,...". The id is captured only when it is the first key
    ''' inside data. When a prefix appears more than once, the last match wins, and a message
    ''' containing a comma keeps only the text before it.
    ''' </summary>
    Private Function ParseMessage(ByVal psMsg As String, ByRef Item As UDT_SPPH) As String
        ' Any error is recorded through ErrorSave, and Item keeps whatever fields were already
        ' set.
        On Error GoTo ErrorHandler

        psMsg = Replace(psMsg, """", "")
        psMsg = Replace(psMsg, "{", "")
        psMsg = Replace(psMsg, "}", "")
        psMsg = Replace(psMsg, "[", "")
        psMsg = Replace(psMsg, "]", "")

        Dim psData() As String = Split(psMsg, ",")
        For Each stmp As String In psData
            If bmBase.LeftFS(stmp, "result:".Length) = "result:" Then
                Item.result = Mid(stmp, "result:".Length + 1)
            End If
            If bmBase.LeftFS(stmp, "data:id:".Length) = "data:id:" Then
                Item.id = Mid(stmp, "data:id:".Length + 1)
            End If
            If bmBase.LeftFS(stmp, "coupon_id:".Length) = "coupon_id:" Then
                Item.coupon_id = Mid(stmp, "coupon_id:".Length + 1)
            End If

            If bmBase.LeftFS(stmp, "user_id:".Length) = "user_id:" Then
                Item.user_id = Mid(stmp, "user_id:".Length + 1)
            End If

            If bmBase.LeftFS(stmp, "message:".Length) = "message:" Then
                Item.message = Mid(stmp, "message:".Length + 1)
            End If

        Next

ExitProc:
        Exit Function
ErrorHandler:

        bmBase.ErrorSave("Line_Parse", "")
        Resume ExitProc
    End Function

    Private Function ValidateServerCertificate(ByVal sender As Object, ByVal certification _
      As System.Security.Cryptography.X509Certificates.X509Certificate, _
        ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, _
        ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        ' Accepts a server certificate only when no SSL policy error was reported.
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function
End Class
