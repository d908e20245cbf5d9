Imports System
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.Web

Partial Public Class fmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Posts psSendMsg as a UTF-8 JSON body to the configured base URL plus psEndPoint and returns
    ''' the raw reply text. pbServerSide switches to the server-side URL and App-ID keys and adds a
    ''' device-uuid header.
    ''' </summary>
    Private Function HIQ2_Post(psEndPoint As String, psSendMsg As String, pbServerSide As Boolean) As String
        On Error GoTo ERROR_Handler
        ' Any error jumps to the handler, which records it and exits, so a failure returns this
        ' empty string.
        HIQ2_Post = ""
        Dim lsRecvMsg As String = ""

        Dim lsAppID As String = getIni("HIQ2", "AppID")
        Dim lsWebUrl As String = getIni("HIQ2", "WebUrl")
        ' The server-side keys replace both values, so a server-side call never uses the plain
        ' WebUrl or AppID.
        If pbServerSide Then
            lsWebUrl = getIni("HIQ2", "WebUrl_S")
            lsAppID = getIni("HIQ2", "AppID_S")
        End If

        ' An empty WebUrl falls back to the built-in default, which already ends in "/". Any other
        ' base gets a trailing slash, so "x/api" plus endpoint "pay" gives "x/api/pay".
        If lsWebUrl = "" Then
            lsWebUrl = "https://hiq-pos-uat.hiq-member.com/api/"
        ElseIf RightFS(lsWebUrl, 1) <> "/" Then
            lsWebUrl = lsWebUrl & "/"
        End If
        lsWebUrl = lsWebUrl & psEndPoint

        WriteLog("送出的網址:" & vbCrLf & lsWebUrl)
        WriteLog("App-ID:" & vbCrLf & lsAppID)
        WriteLog("送出的訊息:" & vbCrLf & psSendMsg)

        Dim lsSendBuffer() As Byte = System.Text.Encoding.UTF8.GetBytes(psSendMsg)

        ' This setting is process-wide, so every later request in the application also uses TLS
        ' 1.2.
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12

        Dim lsRequest As WebRequest = WebRequest.Create(lsWebUrl)
        lsRequest.Method = "POST"
            lsRequest.ContentType = "application/json"
        lsRequest.Headers.Add("app-id", lsAppID)

        Dim lsSendStream As Stream
        Dim lsResponse As WebResponse
        Dim lsRecvStream As Stream
        Dim lsRecvReader As StreamReader

        ' Headers must be added before GetRequestStream, because the request cannot change once
        ' its stream is open.
        If pbServerSide Then
            Dim lsUUID As String = getIni("HIQ2", "UUID")
            lsRequest.Headers.Add("device-uuid", lsUUID)
        End If

        ' UTF-8 byte count, not character count; set before opening the request stream.
        lsRequest.ContentLength = lsSendBuffer.Length
        lsSendStream = lsRequest.GetRequestStream()
        lsSendStream.Write(lsSendBuffer, 0, lsSendBuffer.Length)
        lsSendStream.Close()

        ' GetResponse raises a WebException on a non-success HTTP status. The handler then runs,
        ' so the caller gets "" and not the server's error body.
        lsResponse = lsRequest.GetResponse()
        lsRecvStream = lsResponse.GetResponseStream()
        lsRecvReader = New StreamReader(lsRecvStream, System.Text.Encoding.UTF8)

        lsRecvMsg = lsRecvReader.ReadToEnd()
        lsRecvReader.Close()
        lsResponse.Close()

        ' Only the log line is unescaped. The returned string keeps the reply exactly as received.
        WriteLog("收到的訊息:" & vbCrLf & System.Text.RegularExpressions.Regex.Unescape(lsRecvMsg))

        HIQ2_Post = lsRecvMsg
ExitProc:
        On Error Resume Next
        Exit Function
ERROR_Handler:
        ErrorSave("HIQ2_Post", "")
        GoTo ExitProc
        Resume Next
    End Function

End Class
