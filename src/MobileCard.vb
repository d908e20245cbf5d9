' Relays member lookups, point changes and gift redemptions to a remote web API as JSON POST
' requests. The constructor loads the URL and shop, branch, vendor and secret settings.
' ProcessMessage then splits a comma-separated input and builds a keyed JSON body for one of four
' message types. SendData posts that body and returns the raw reply text, which is deserialized
' into one of the nested response classes. The caller gets a status code as the return value and
' the detail text in ReturnMessage, so ReturnMessage must be read after the call.
Imports System.IO
Imports System.Net
Imports Newtonsoft.Json

Public Class MobileCard
    Implements IWebService
    ''' <summary>
    ''' Section name passed to getIni for every setting of this service, so all of this class's
    ''' settings sit under one section.
    ''' </summary>
    Private Const TKAPID As String = "MBCD"

    Private _Url As String = ""
    Private _UseGateway As String = ""
    Private _GatewayIP As String = ""
    Private _GatewayPort As String = ""
    Private _ShopID As String = ""
    Private _BranchID As String = ""
    Private _VendorID As String = ""
    Private _SecretKey As String = ""
    Private _returnMessage As String = ""

    Private _logFile As String = ""
    Private _errFile As String = ""

    Sub New(LogFile As String, ErrFile As String)
        _logFile = LogFile
        _errFile = ErrFile

        _Url = getIni(TKAPID, "WebUrl")
        If RightFS(_Url, 1) <> "/" Then _Url &= "/"
        _UseGateway = getIni(TKAPID, "UseGateway")
        _GatewayPort = getIni(TKAPID, "GatewayPort")
        _GatewayIP = getIni(TKAPID, "GatewayIP")
        _ShopID = getIni(TKAPID, "ShopID")
        _BranchID = getIni(TKAPID, "BranchID")
        _VendorID = getIni(TKAPID, "VendorID")
        _SecretKey = getIni(TKAPID, "SecretKey")

        ' An empty service-specific gateway IP or port falls back to the shared PARAM section; a
        ' non-empty value there is never overridden.
        If _GatewayIP = "" Then _GatewayIP = getIni("PARAM", "GatewayIP")
        If _GatewayPort = "" Then _GatewayPort = getIni("PARAM", "Port")
    End Sub

    ''' <summary>
    ''' Holds the detail text of the most recent ProcessMessage call: either comma-joined result
    ''' fields, the server's message, or a local error text. Each call overwrites it.
    ''' </summary>
    Public ReadOnly Property ReturnMessage As String Implements IWebService.ReturnMessage
        Get
            Return _returnMessage
        End Get
    End Property

    Private Function ValidateServerCertificate(ByVal sender As Object, ByVal certification As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        ' Accepts a server certificate only when the platform reported no SSL policy errors.
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function

    ''' <summary>
    ''' Posts SendMsg as UTF-8 JSON to the base URL plus EndPoint and returns the response body. It
    ''' returns an empty string when no response can be read, and ProcessMessage treats that as code
    ''' 9002.
    ''' </summary>
    Private Function SendData(EndPoint As String, SendMsg As String) As String
        Dim res As String = ""

        Dim sendUrl As String = _Url & EndPoint
        WriteLog("送出的網址:" & vbCrLf & sendUrl, _logFile)
        WriteLog("送出的訊息:" & vbCrLf & SendMsg, _logFile)

        Dim SendBuff = System.Text.Encoding.UTF8.GetBytes(SendMsg)
        ' ServicePointManager is process-wide, so assigning this callback affects every WebRequest
        ' in the process, not just this one.
        System.Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateServerCertificate
        Dim objHttp As WebRequest = WebRequest.Create(sendUrl)
        objHttp.Method = "POST"
        objHttp.ContentType = "application/json"
        Try
            ' A failure while writing the body is logged and not returned. Whether the call yields
            ' text is decided by the response read below.
            objHttp.ContentLength = SendBuff.Length
            Dim newStream As Stream = objHttp.GetRequestStream()
            newStream.Write(SendBuff, 0, SendBuff.Length)
            newStream.Close()
        Catch ex As Exception
            WriteErr(ex, "MobileCard_Post.RequestWrite", _errFile)
            WriteLog("ERROR : " & ex.Message)
        End Try
        Dim ReciveMsg As Stream = Nothing
        Try
            ReciveMsg = objHttp.GetResponse.GetResponseStream()
        Catch ex As System.Net.WebException
            If ex.Response Is Nothing Then
                WriteErr(ex, "MobileCard_Post.ResponseRead", _errFile)
                Return ""
            End If
            ReciveMsg = ex.Response.GetResponseStream()
        Catch ex As Exception
            WriteErr(ex, "MobileCard_Post.ResponseRead", _errFile)
            Return ""
        End Try
        Dim sr As StreamReader = New StreamReader(ReciveMsg, System.Text.Encoding.UTF8)
        res = sr.ReadToEnd()
        sr.Close()
        ReciveMsg.Close()
        WriteLog("收到的訊息:" & vbCrLf & res, _logFile)

        Return res
    End Function

    ''' <summary>
    ''' Returns "0000" on success, "9002" when the server sent nothing, "0099" when the reply's
    ''' result is not 1 (the server message goes to ReturnMessage), and "XXXX" for an unknown
    ''' MsgType. MsgIn must hold as many comma fields as its type reads, or the array index throws.
    ''' </summary>
    Public Function ProcessMessage(MsgType As String, MsgIn As String) As String Implements IWebService.ProcessMessage


        Dim inParam() As String = Split(MsgIn, ",")

        'inParam
        '0 -> 會員ID
        'QUERYVIP
        'ADDPOINT
        '0 -> 會員ID
        '1 -> 是否取消(0:否,1:是)
        '2 -> 加點數(和USEPOINT共用)
        '3 -> 收據單號
        'USEPOINT
        '0 -> 會員ID
        '1 -> 是否取消(0:否,1:是)
        '2 -> 扣點數(和ADDPOINT共用)
        '3 -> 收據單號
        'REEDEMGF
        '0 -> 會員ID
        '1 -> 是否取消(0:否,1:是)
        '2 -> 收據單號

        Dim EndPoint As String = ""
        Dim send As String = ""
        Dim timeStamp As String = CStr(DateTimeToUnixTimestamp(New DateTime(), False))
        ' The key is computed once before the switch from secret, shop, branch, member and the
        ' timestamp, joined with "|". The same timestamp value is also sent in the body.
        Dim apiKey As String = MD5(_SecretKey & "|" & _ShopID & "|" & _BranchID & "|" & inParam(0) & "|" & timeStamp)
        Dim recive As String = ""


        ' The comparison ignores case, so "queryvip" and "QUERYVIP" both select the lookup.
        Select Case MsgType.ToUpper()
            Case "QUERYVIP"
                EndPoint = "api/checkPoints"
                send = "{" & QuotDStr("apikey") & ":" & QuotDStr(apiKey)
                send &= "," & QuotDStr("vendorid") & ":" & QuotDStr(_VendorID)
                send &= "," & QuotDStr("shopid") & ":" & QuotDStr(_ShopID)
                send &= "," & QuotDStr("branchid") & ":" & QuotDStr(_BranchID)
                send &= "," & QuotDStr("memberinput") & ":" & QuotDStr(inParam(0))
                ' The timestamp, and in the later cases isvoided, amount and point, are appended
                ' without QuotDStr, so they go into the JSON as bare values exactly as given.
                send &= "," & QuotDStr("timestamp") & ":" & timeStamp
                send &= "," & QuotDStr("lang") & ":" & QuotDStr("zht")
                send &= "}"

                recive = SendData(EndPoint, send)
                If recive = "" Then
                    _returnMessage = "伺服器沒有回傳資料"
                    Return "9002"
                End If
                Dim resRecive As QureryVIP_Response = JsonConvert.DeserializeObject(Of QureryVIP_Response)(recive)

                ' Any result that ValFS does not turn into 1 counts as a failure, including an
                ' empty result left by a reply that lacks the field.
                If ValFS(resRecive.result) <> 1 Then
                    _returnMessage = resRecive.message
                    Return "0099"
                End If

                ' A success gives six comma fields in a fixed order: memberid, phone, name, pts,
                ' membergrade, memberdiscountcode. A caller splitting on commas relies on this
                ' order.
                _returnMessage = resRecive.memberid & "," & resRecive.phone & "," & resRecive.name & "," & resRecive.pts & "," & resRecive.membergrade & "," & resRecive.memberdiscountcode
                Return "0000"
            Case "ADDPOINT"
                EndPoint = "api/updatePoints"
                ' For input "M1,0,50,R9" this yields member M1, isvoided 0, amount 50 and receipt
                ' R9.
                Dim RecN As String = inParam(3)
                ' An empty receipt number is replaced by the branch ID followed by twelve
                ' date-time digits. Branch "A1" therefore gives a 14-character ID.
                If RecN = "" Then RecN = _BranchID & Format(Now, "yyMMddHHmmss")

                send = "{" & QuotDStr("apikey") & ":" & QuotDStr(apiKey)
                send &= "," & QuotDStr("vendorid") & ":" & QuotDStr(_VendorID)
                send &= "," & QuotDStr("shopid") & ":" & QuotDStr(_ShopID)
                send &= "," & QuotDStr("branchid") & ":" & QuotDStr(_BranchID)
                send &= "," & QuotDStr("memberinput") & ":" & QuotDStr(inParam(0))
                send &= "," & QuotDStr("isvoided") & ":" & inParam(1)
                send &= "," & QuotDStr("amount") & ":" & inParam(2)
                send &= "," & QuotDStr("timestamp") & ":" & timeStamp
                send &= "," & QuotDStr("receiptid") & ":" & QuotDStr(RecN)
                send &= "}"

                recive = SendData(EndPoint, send)
                If recive = "" Then
                    _returnMessage = "伺服器沒有回傳資料"
                    Return "9002"
                End If

                Dim resRecive As Point_Response = JsonConvert.DeserializeObject(Of Point_Response)(recive)

                If ValFS(resRecive.result) <> 1 Then
                    _returnMessage = resRecive.message
                    Return "0099"
                End If

                ' The receipt actually sent, which may be the generated one, is returned ahead of
                ' the server's actionpts, so the caller learns the ID that was used.
                _returnMessage = RecN & "," & resRecive.actionpts
                Return "0000"
            ' USEPOINT posts to the same endpoint as ADDPOINT with the same input layout. It
            ' differs only in sending the number under "point" instead of "amount".
            Case "USEPOINT"
                EndPoint = "api/updatePoints"
                Dim RecN As String = inParam(3)
                If RecN = "" Then RecN = _BranchID & Format(Now, "yyMMddHHmmss")

                send = "{" & QuotDStr("apikey") & ":" & QuotDStr(apiKey)
                send &= "," & QuotDStr("vendorid") & ":" & QuotDStr(_VendorID)
                send &= "," & QuotDStr("shopid") & ":" & QuotDStr(_ShopID)
                send &= "," & QuotDStr("branchid") & ":" & QuotDStr(_BranchID)
                send &= "," & QuotDStr("memberinput") & ":" & QuotDStr(inParam(0))
                send &= "," & QuotDStr("isvoided") & ":" & inParam(1)
                send &= "," & QuotDStr("point") & ":" & inParam(2)
                send &= "," & QuotDStr("timestamp") & ":" & timeStamp
                send &= "," & QuotDStr("receiptid") & ":" & QuotDStr(RecN)
                send &= "}"

                recive = SendData(EndPoint, send)
                If recive = "" Then
                    _returnMessage = "伺服器沒有回傳資料"
                    Return "9002"
                End If

                Dim resRecive As Point_Response = JsonConvert.DeserializeObject(Of Point_Response)(recive)

                If ValFS(resRecive.result) <> 1 Then
                    _returnMessage = resRecive.message
                    Return "0099"
                End If

                _returnMessage = RecN & "," & resRecive.actionpts
                Return "0000"
            Case "REEDEMGF"
                EndPoint = "api/redeem"
                ' Redemption has no points field, so the receipt number sits at index 2 here
                ' rather than index 3.
                Dim RecN As String = inParam(2)
                If RecN = "" Then RecN = _BranchID & Format(Now, "yyMMddHHmmss")

                send = "{" & QuotDStr("apikey") & ":" & QuotDStr(apiKey)
                send &= "," & QuotDStr("vendorid") & ":" & QuotDStr(_VendorID)
                send &= "," & QuotDStr("shopid") & ":" & QuotDStr(_ShopID)
                send &= "," & QuotDStr("branchid") & ":" & QuotDStr(_BranchID)
                send &= "," & QuotDStr("memberinput") & ":" & QuotDStr(inParam(0))
                send &= "," & QuotDStr("isvoided") & ":" & inParam(1)
                send &= "," & QuotDStr("timestamp") & ":" & timeStamp
                send &= "," & QuotDStr("receiptid") & ":" & QuotDStr(RecN)
                send &= "}"

                recive = SendData(EndPoint, send)
                If recive = "" Then
                    _returnMessage = "伺服器沒有回傳資料"
                    Return "9002"
                End If

                Dim resRecive As Gift_Response = JsonConvert.DeserializeObject(Of Gift_Response)(recive)

                If ValFS(resRecive.result) <> 1 Then
                    _returnMessage = resRecive.message
                    Return "0099"
                End If

                ' A success returns the receipt and the server's gift code as two comma fields.
                _returnMessage = RecN & "," & resRecive.giftcode
                Return "0000"
            Case Else
                ' ReturnMessage is cleared so that text from a previous call cannot be mistaken
                ' for this call's result.
                _returnMessage = ""
                Return "XXXX"
        End Select
    End Function

    ''' <summary>
    ''' Deserialization target for the lookup reply. Every string field defaults to "", so a field
    ''' missing from the JSON reads as empty rather than Nothing.
    ''' </summary>
    Private Class QureryVIP_Response
        Public Property result As String = ""
        Public Property message As String = ""
        Public Property memberid As String = ""
        Public Property name As String = ""
        Public Property pts As String = ""
        Public Property prepaidpts As String = ""
        Public Property phone As String = ""
        Public Property membergrade As String = ""
        Public Property membergradeindex As String = ""
        Public Property addressdistrict As String = ""
        Public Property address As String = ""
        Public Property email As String = ""
        Public Property expirydate As String = ""
        Public Property isExternalMemberId As String = ""
        ''' <summary>
        ''' This list has no default, so it stays Nothing when the reply omits giftdata.
        ''' </summary>
        Public Property giftdata As List(Of Gift_Data)
        Public Property memberdiscountcode As String = ""
    End Class

    Private Class Gift_Data
        Public Property giftid As String = ""
        Public Property name As String = ""
        Public Property pts As String = ""
        Public Property giftcode As String = ""
    End Class

    ''' <summary>
    ''' Shared reply shape for both point operations. Only result, message and actionpts are read by
    ''' ProcessMessage.
    ''' </summary>
    Private Class Point_Response
        Public Property result As String = ""
        Public Property memberid As String = ""
        Public Property membername As String = ""
        Public Property phone As String = ""
        Public Property membergrade As String = ""
        Public Property membergradeindex As String = ""
        Public Property actionpts As String = ""
        Public Property pts As String = ""
        Public Property totaladdpointcountLabel As String = ""
        Public Property totaladdpointcount As String = ""
        Public Property exceedAddPtsLimit As String = ""
        Public Property message As String = ""
    End Class

    ''' <summary>
    ''' Reply shape for redemption. Only result, message and giftcode are read by ProcessMessage.
    ''' </summary>
    Private Class Gift_Response
        Public Property result As String = ""
        Public Property memberid As String = ""
        Public Property name As String = ""
        Public Property phone As String = ""
        Public Property pts As String = ""
        Public Property quantity As String = ""
        Public Property giftname As String = ""
        Public Property giftid As String = ""
        Public Property giftcode As String = ""
        Public Property actionpts As String = ""
        Public Property createddate As String = ""
        Public Property message As String = ""
    End Class
End Class
