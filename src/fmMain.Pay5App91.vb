' Sends POS requests to three outside services and reduces each reply to a four-character result
' code plus a message handed back through a ByRef string. Call_PAY5 and Call_DORROLIA build a
' fixed-position text message and exchange it over a TCP socket whose host and port come from the
' ini file. They then cut the code and message out of the reply by character position. Call_APP91
' splits a comma-separated argument string and builds a JSON body for the requested transaction
' type. It passes a uDT_91App record to App91_Post, which does the HTTP POST and sets ReturnCode
' and ReturnMsg, and only after a "0000" from App91_Post is App91_Parse called on the same record.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Web
Imports Newtonsoft.Json
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports VB = Microsoft.VisualBasic

Partial Public Class fmMain
    Inherits System.Windows.Forms.Form

#Region "付款工具"

    ''' <summary>
    ''' The request is msTKAPID, then the message type padded by FixLenLeft to 8 characters, then
    ''' the literal "0000", then the caller's payload. From the reply, characters 13 to 16 become
    ''' the return value and everything from 17 on becomes psReturnMSG.
    ''' </summary>
    Private Function Call_PAY5(ByVal psMsgType As String, ByVal psMsgIn As String, ByRef psReturnMSG As String) As String
        On Error GoTo ErrHandler

        Dim lsTxData As String = ""
        Dim lsSendMsg As String = ""
        Dim lsReturnMsg As String = ""
        lsSendMsg = msTKAPID & FixLenLeft(psMsgType, 8) & "0000" & psMsgIn
        WriteLog(lsSendMsg)

        Dim oClient As New TcpClient
        Dim oStream As NetworkStream
        Dim lsPort As String = getIni("PAY5", "Port")
        Dim lsIP As String = getIni("PAY5", "HostIP")
        ' Connect and send failures return code "9XXX"/"99XX" with the text in psReturnMSG.
        If SockConnect(oClient, lsIP, lsPort, lsTxData, 60) = False Then
            psReturnMSG = _T("無法連線到雲服務", "")
            oClient.Close()
            Return "9XXX"
        End If
        oStream = oClient.GetStream()

        ' Each failure branch closes the client itself, because Return leaves the function without
        ' passing through ErrExit.
        If SockSendRecv(oStream, lsSendMsg, lsReturnMsg, "N", 92) = False Then
            psReturnMSG = _T("Send Error", "")
            oClient.Close()
            Return "99XX"
        End If
        WriteLog("Get : " & lsReturnMsg)

        ' Example: a reply made of 12 header characters followed by "0000Done" yields the return
        ' value "0000" and psReturnMSG "Done".
        psReturnMSG = Mid(lsReturnMsg, 17)
        Call_PAY5 = Mid(lsReturnMsg, 13, 4)

' Normal completion and ErrHandler both end here, so the client is closed on every path that does
' not return early. On Error Resume Next keeps a failing Close from re-entering the handler. If an
' error was trapped before the result was assigned, the function returns Nothing.
ErrExit:
        On Error Resume Next
        If oClient IsNot Nothing Then oClient.Close()

        Exit Function
' ErrHandler logs through ErrorSave and jumps back to ErrExit, which closes the socket.
ErrHandler:  'VB6.0 寫法
        Call ErrorSave("Call_PAY5", "")
        GoTo ErrExit
        Resume Next
    End Function

#End Region

#Region "DORROLIA"

    ''' <summary>
    ''' The message type is trimmed, upper-cased and its first two characters are dropped, so "
    ''' xyquery " is sent as "QUERY", followed by "00" and the payload. The socket work is left to
    ''' DORROLIA_Post.
    ''' </summary>
    Private Function Call_DORROLIA(ByVal psMsgType As String, ByVal psMsgIn As String, ByRef psReturnMSG As String) As String
        On Error GoTo ErrHandler

        Dim lsSendMsg As String = ""
        Dim lsTxData As String = ""
        lsSendMsg = msTKAPID & Mid(psMsgType.Trim.ToUpper, 3) & "00" & psMsgIn
        WriteLog(lsSendMsg)
        lsTxData = DORROLIA_Post(lsSendMsg)
        WriteLog(lsTxData)

        ' DORROLIA_Post returns "99XX" plus text on socket failure, so that case arrives here as
        ' code "99XX" with the text in psReturnMSG.
        Call_DORROLIA = LeftFS(lsTxData, 4)
        ' DORROLIA_Post has already removed 10 characters, so the code is characters 11 to 14 of
        ' the raw reply and the message starts at character 15.
        psReturnMSG = Mid(lsTxData, 5)

' DORROLIA_Post has no handler of its own, so its exceptions are trapped here. The return value
' stays Nothing and psReturnMSG is unchanged when the error comes before they are assigned.
ErrExit:
        On Error Resume Next

        Exit Function
ErrHandler:  'VB6.0 寫法
        Call ErrorSave("Call_PAYE", "")
        GoTo ErrExit
        Resume Next
    End Function

    ''' <summary>
    ''' Opens a new connection for each call, sends once and closes. It returns the reply without
    ''' its first 10 characters: 10 header characters followed by "0000Done" gives "0000Done". A
    ''' connect or send failure returns "99XX" plus text in the same layout, so the caller splits
    ''' both cases the same way.
    ''' </summary>
    Private Function DORROLIA_Post(ByVal psSendMsg As String) As String
        Dim oClient As New TcpClient
        Dim lsPort As String = getIni("DORROLIA", "Port")
        Dim lsIP As String = getIni("DORROLIA", "HostIP")
        Dim lsRcvData As String = ""
        If SockConnect(oClient, lsIP, lsPort, lsRcvData, 60) = False Then
            oClient.Close()
            Return "99XX" & _T("無法連線到雲服務", "")
        End If
        Dim oStream As NetworkStream = oClient.GetStream()

        If SockSendRecv(oStream, psSendMsg, lsRcvData, "N", 92) = False Then
            oClient.Close()
            Return "99XX" & _T("Send Error", "")
        End If
        oClient.Close()
        DORROLIA_Post = Mid(lsRcvData, 11)
    End Function

#End Region

#Region "91APP"

    Private Function Call_APP91(ByVal psMsgType As String, ByVal psMsgIn As String, ByRef psReturnMSG As String) As String
        On Error GoTo ErrHandler
        ' The result is assigned only at the exit points of each Case. An unknown transaction
        ' type, or any error trapped by ErrHandler, therefore returns "XXXX".
        Call_APP91 = "XXXX"

        Dim lsStoreID As String = getIni("91App", "StoreID")
        Dim uData As New uDT_91App
        uData.ReturnMsg = ""
        uData.ReturnCode = ""
        uData.TxnType = psMsgType.ToLower
        ' Field 0 is the user ID and the remaining fields depend on the type. Fields cannot
        ' contain commas, and too few fields raise an index error that ends in "XXXX".
        Dim lsPara() As String = VB.Split(psMsgIn, ",")
        Dim lsPosUser As String = getIni("91App", "UserID")
        uData.UserID = lsPara(0)
        ' An empty user ID falls back to the ini UserID. App91_Post sends this value as the
        ' employee-code header and uploadtx also puts it in the body.
        If uData.UserID = "" Then uData.UserID = lsPosUser
        Select Case uData.TxnType
            Case "vipquery"
                uData.EndPoint = "GetMemberInfo"
                Dim lsBarcode As String = lsPara(1)
                Dim lsOuterMemberCode As String = ""
                ' A 10-character value starting with "09" is turned into an international phone
                ' number, for example "0912345678" becomes "+886912345678". Any other value is
                ' sent as the outer member code with an empty phone.
                If LeftFS(lsBarcode, 2) = "09" And Len(lsBarcode) = 10 Then
                    lsBarcode = "+886" & Mid(lsBarcode, 2)
                Else
                    lsOuterMemberCode = lsBarcode
                    lsBarcode = ""
                End If
                uData.SendMsg = "{" & DQuotStr("OuterMemberCode") & ":" & DQuotStr(lsOuterMemberCode) & "," &
                                    DQuotStr("CellPhone") & ":" & DQuotStr(lsBarcode) & "}"
                App91_Post(uData)
                ' Every post failure here is reported with the same not-a-member text, whatever
                ' App91_Post's code was.
                If uData.ReturnCode <> "0000" Then
                    psReturnMSG = "此號碼未加入會員"
                    Call_APP91 = uData.ReturnCode
                    Exit Function
                End If
                Call App91_Parse(uData)
                If uData.ReturnCode <> "0000" Then
                    psReturnMSG = uData.ReturnMsg
                    Call_APP91 = uData.ReturnCode
                    Exit Function
                End If
                ' The point query reuses uData and sends uData.OuterMemberCode as it stands after
                ' the first App91_Parse, so it also runs when the lookup was by phone.
                uData.TxnType = "getpoint"
                uData.EndPoint = "GetMemberPoint"
                uData.SendMsg = "{" & QuotDStr("OuterMemberCode") & ":" & DQuotStr(uData.OuterMemberCode) & "}"
                App91_Post(uData)
                ' A failed point post does not exit early. The member fields are still assembled
                ' below, but the non-"0000" code from App91_Post is returned with them.
                If uData.ReturnCode = "0000" Then
                    Call App91_Parse(uData)
                    If uData.ReturnCode <> "0000" Then
                        psReturnMSG = uData.ReturnMsg
                        Call_APP91 = uData.ReturnCode
                        Exit Function
                    End If
                End If
                ' Eight comma-joined fields in a fixed order, so callers must read them by
                ' position.
                psReturnMSG = uData.OuterMemberCode & "," & uData.FullName & "," & uData.TotalBalancePoint & "," & uData.CurrentLevelTradeSum _
                                & "," & uData.TotalTradeSum & "," & uData.MemberTierLevel & "," & uData.MemberTier & "," & uData.CellPhone
                Call_APP91 = uData.ReturnCode
            Case "check"
                uData.TxnType = "check"
                uData.EndPoint = "CreateOrderPOSAction"
                ' Field 1 is the member code, field 2 the order code and field 3 the points. The
                ' points are inserted without quotes, so they must already be a valid JSON number.
                uData.SendMsg = "{" & QuotDStr("OuterMemberCode") & ":" & DQuotStr(lsPara(1)) & ","
                uData.SendMsg &= QuotDStr("OrderCode") & ":{"
                uData.SendMsg &= QuotDStr("OuterCode1") & ": " & QuotDStr(lsPara(2)) & " ,"
                uData.SendMsg &= QuotDStr("OuterCode2") & ": " & QuotDStr(lsStoreID) & " ,"
                uData.SendMsg &= QuotDStr("OuterCode3") & ": null ,"
                uData.SendMsg &= QuotDStr("OuterCode4") & ": null ,"
                uData.SendMsg &= QuotDStr("OuterCode5") & ": null "
                uData.SendMsg &= "},"
                uData.SendMsg &= QuotDStr("Point") & ": " & lsPara(3) & " ,"
                uData.SendMsg &= QuotDStr("CouponCodes") & ": null"
                uData.SendMsg &= "}"
                App91_Post(uData)
                If uData.ReturnCode <> "0000" Then
                    psReturnMSG = "累點作業錯誤"
                    Call_APP91 = uData.ReturnCode
                    Exit Function
                End If
                Call App91_Parse(uData)
                If uData.ReturnCode <> "0000" Then
                    psReturnMSG = uData.ReturnMsg
                    Call_APP91 = uData.ReturnCode
                    Exit Function
                End If
                ' On success the action ID is the only data returned to the caller.
                psReturnMSG = uData.ActionID
                Call_APP91 = uData.ReturnCode
            Case "voidtxn"
                uData.TxnType = "voidtxn"
                uData.EndPoint = "ReturnOrderPOSAction"
                uData.SendMsg = "{" & QuotDStr("OuterMemberCode") & ":" & DQuotStr(lsPara(1)) & ","
                ' voidtxn needs five fields, with field 4 as the related action ID. Field 3
                ' (ReturnPoint) is also inserted unquoted.
                uData.SendMsg &= QuotDStr("RelativeActionId") & ":" & DQuotStr(lsPara(4)) & ","
                uData.SendMsg &= QuotDStr("ReturnOrderCode") & ":{"
                ' The return order code is the original code with "R" appended, for example "A001"
                ' becomes "A001R".
                uData.SendMsg &= QuotDStr("OuterCode1") & ": " & QuotDStr(lsPara(2) & "R") & " ,"
                uData.SendMsg &= QuotDStr("OuterCode2") & ": " & QuotDStr(lsStoreID) & " ,"
                uData.SendMsg &= QuotDStr("OuterCode3") & ": null ,"
                uData.SendMsg &= QuotDStr("OuterCode4") & ": null ,"
                uData.SendMsg &= QuotDStr("OuterCode5") & ": null "
                uData.SendMsg &= "},"
                uData.SendMsg &= QuotDStr("ReturnPoint") & ": " & lsPara(3)
                uData.SendMsg &= "}"
                App91_Post(uData)
                If uData.ReturnCode <> "0000" Then
                    psReturnMSG = "交易沖正發生錯誤"
                    Call_APP91 = uData.ReturnCode
                    Exit Function
                End If
                Call App91_Parse(uData)
                If uData.ReturnCode <> "0000" Then
                    psReturnMSG = uData.ReturnMsg
                    Call_APP91 = uData.ReturnCode
                    Exit Function
                End If
                psReturnMSG = uData.ActionID
                Call_APP91 = uData.ReturnCode
            Case "querytk"
                uData.TxnType = "querytk"
                uData.EndPoint = "GetMemberOwnCoupon"
                uData.SendMsg = "{" & QuotDStr("OuterMemberCode") & ":" & DQuotStr(lsPara(1)) & "}"
                App91_Post(uData)
                ' Unlike the other cases, a post failure here passes on uData.ReturnMsg. After a
                ' failure this still holds the preset connection-problem text from App91_Post.
                If uData.ReturnCode <> "0000" Then
                    psReturnMSG = uData.ReturnMsg
                    Call_APP91 = uData.ReturnCode
                    Exit Function
                End If
                Call App91_Parse(uData)
                If uData.ReturnCode <> "0000" Then
                    psReturnMSG = uData.ReturnMsg
                    Call_APP91 = uData.ReturnCode
                    Exit Function
                End If
                psReturnMSG = uData.TKList
                Call_APP91 = uData.ReturnCode
            Case "voidtk"
                uData.TxnType = "voidtk"
                uData.EndPoint = "ReturnCoupons"
                uData.SendMsg = "{" & QuotDStr("OuterMemberCode") & ":" & DQuotStr(lsPara(1)) & ","
                ' Exactly one coupon code, from field 2, is sent as a one-element array.
                uData.SendMsg &= QuotDStr("ReturnCouponCodes") & ":[" & QuotDStr(lsPara(2)) & "]"
                uData.SendMsg &= "}"
                App91_Post(uData)
                If uData.ReturnCode <> "0000" Then
                    psReturnMSG = "票券沖正錯誤"
                    Call_APP91 = uData.ReturnCode
                    Exit Function
                End If
                Call App91_Parse(uData)
                If uData.ReturnCode <> "0000" Then
                    psReturnMSG = uData.ReturnMsg
                    Call_APP91 = uData.ReturnCode
                    Exit Function
                End If
                psReturnMSG = uData.ActionID
                Call_APP91 = uData.ReturnCode
            Case "redeemtk"
                uData.TxnType = "redeemtk"
                uData.EndPoint = "RedeemCoupons"
                uData.SendMsg = "{" & QuotDStr("OuterMemberCode") & ":" & DQuotStr(lsPara(1)) & ","
                ' Like voidtk, redeemtk sends a single coupon code from field 2 in an array.
                uData.SendMsg &= QuotDStr("CouponCodes") & ":[" & QuotDStr(lsPara(2)) & "]"
                uData.SendMsg &= "}"
                App91_Post(uData)
                If uData.ReturnCode <> "0000" Then
                    psReturnMSG = "票券核銷錯誤"
                    Call_APP91 = uData.ReturnCode
                    Exit Function
                End If
                Call App91_Parse(uData)
                If uData.ReturnCode <> "0000" Then
                    psReturnMSG = uData.ReturnMsg
                    Call_APP91 = uData.ReturnCode
                    Exit Function
                End If
                psReturnMSG = uData.ActionID
                Call_APP91 = uData.ReturnCode
            Case "uploadtx"
                uData.TxnType = "uploadtx"
                uData.EndPoint = "CreatePOSOrder"
                uData.SendMsg = "{" & QuotDStr("OuterMemberCode") & ":" & DQuotStr(lsPara(1)) & ","
                uData.SendMsg &= QuotDStr("OrderCode1") & ":" & DQuotStr(lsPara(2)) & ","
                uData.SendMsg &= QuotDStr("OrderCode2") & ":" & DQuotStr(lsStoreID) & ","
                uData.SendMsg &= QuotDStr("OrderCode3") & ":" & DQuotStr("") & ","
                uData.SendMsg &= QuotDStr("OrderCode4") & ":" & DQuotStr("") & ","
                uData.SendMsg &= QuotDStr("OrderCode5") & ":" & DQuotStr("") & ","
                uData.SendMsg &= QuotDStr("TotalPayment") & ":" & DQuotStr(lsPara(3)) & ","
                uData.SendMsg &= QuotDStr("OuterLocationCode") & ":" & DQuotStr(lsStoreID) & ","
                uData.SendMsg &= QuotDStr("OuterEmployeeCode") & ":" & DQuotStr(uData.UserID) & ","
                uData.SendMsg &= QuotDStr("OrderSlaveCount") & ":" & DQuotStr(lsPara(4)) & ","
                uData.SendMsg &= QuotDStr("OrderSlaves") & ":["
                ' Field 5 holds the order lines separated by "|". Each line holds "@"-separated
                ' values and needs at least 14 of them (indexes 0 to 13). Index 4 is never sent.
                Dim lsItems() As String = VB.Split(lsPara(5), "|")
                Dim lsFields() As String
                For i As Integer = 0 To lsItems.Length - 1
                    lsFields = VB.Split(lsItems(i), "@")
                    ' A comma goes before every line except the first, which keeps the JSON array
                    ' well formed.
                    If i <> 0 Then uData.SendMsg &= ","
                    uData.SendMsg &= "{"
                    uData.SendMsg &= QuotDStr("OrderSlaveCode1") & ":" & DQuotStr(lsFields(0)) & ","
                    uData.SendMsg &= QuotDStr("TypeMemo") & ":" & DQuotStr(lsFields(1)) & ","
                    uData.SendMsg &= QuotDStr("ProductName") & ":" & DQuotStr(lsFields(2)) & ","
                    uData.SendMsg &= QuotDStr("SaleProductSKUOuterCode") & ":" & DQuotStr(lsFields(3)) & ","
                    ' The finish time is the local clock read as each line is built, not a value
                    ' from the caller.
                    uData.SendMsg &= QuotDStr("TradesOrderFinishDateTime") & ":" & DQuotStr(Format(Now, "yyyy-MM-dd HH:mm:ss")) & ","
                    uData.SendMsg &= QuotDStr("TotalPayment") & ":" & DQuotStr(lsFields(5)) & ","
                    uData.SendMsg &= QuotDStr("TotalPrice") & ":" & DQuotStr(lsFields(6)) & ","
                    uData.SendMsg &= QuotDStr("Price") & ":" & DQuotStr(lsFields(7)) & ","
                    uData.SendMsg &= QuotDStr("Qty") & ":" & DQuotStr(lsFields(8)) & ","
                    uData.SendMsg &= QuotDStr("TotalDiscount") & ":" & DQuotStr(lsFields(9)) & ","
                    uData.SendMsg &= QuotDStr("SumOfPromotionDiscount") & ":" & DQuotStr(lsFields(10)) & ","
                    uData.SendMsg &= QuotDStr("ECouponDiscount") & ":" & DQuotStr(lsFields(11)) & ","
                    uData.SendMsg &= QuotDStr("MemberTierDiscount") & ":" & DQuotStr(lsFields(12)) & ","
                    ' A non-empty index 13 names the original order. Only then is the store ID
                    ' paired with it; otherwise both fields are sent as empty strings.
                    If lsFields(13) <> "" Then
                        uData.SendMsg &= QuotDStr("OriginalOrderCode1") & ":" & DQuotStr(lsFields(13)) & ","
                        uData.SendMsg &= QuotDStr("OriginalOrderCode2") & ":" & DQuotStr(lsStoreID) & "}"
                    Else
                        uData.SendMsg &= QuotDStr("OriginalOrderCode1") & ":" & DQuotStr("") & ","
                        uData.SendMsg &= QuotDStr("OriginalOrderCode2") & ":" & DQuotStr("") & "}"
                    End If
                Next
                uData.SendMsg &= "]"
                uData.SendMsg &= "}"
                App91_Post(uData)
                If uData.ReturnCode <> "0000" Then
                    psReturnMSG = "上傳交易錯誤"
                    Call_APP91 = uData.ReturnCode
                    Exit Function
                End If
                Call App91_Parse(uData)
                If uData.ReturnCode <> "0000" Then
                    psReturnMSG = uData.ReturnMsg
                    Call_APP91 = uData.ReturnCode
                    Exit Function
                End If
                psReturnMSG = uData.ActionID
                Call_APP91 = uData.ReturnCode
            Case Else
        End Select
ErrExit:
        On Error Resume Next
        Exit Function
ErrHandler:
        Call ErrorSave("Call_APP91", "")
        GoTo ErrExit
        Resume Next
    End Function

    Private Sub App91_Post(ByRef puData As uDT_91App)
        ' Failure values are preset so that any return before the response is read leaves "E000"
        ' and the connection-problem text.
        puData.ReturnCode = "E000"
        puData.ReturnMsg = "連結過程中出現問題"
        Dim lsRet As String = ""
        Dim lsUrl As String = getIni("91App", "WebUrl")
        ' With an empty WebUrl a built-in base is used. Otherwise a missing trailing slash is
        ' added, so a base ending in "v1" becomes "v1/GetMemberPoint" for that endpoint.
        If lsUrl = "" Then
            lsUrl = "https://api.91app.com/pos/v1/"
        ElseIf RightFS(lsUrl, 1) <> "/" Then
            lsUrl &= "/"
        End If
        lsUrl &= puData.EndPoint
        Dim lsKey As String = getIni("91App", "ApiKey")
        Dim lsStoreID As String = getIni("91App", "StoreID")
        Dim lsPosID As String = getIni("91App", "POSID")
        WriteLog("送出的網址:" & vbCrLf & lsUrl)
        Dim postData As Byte() = Encoding.UTF8.GetBytes(puData.SendMsg)
        WriteLog("送出的資料:" & vbCrLf & puData.SendMsg)
        Dim request As HttpWebRequest = HttpWebRequest.Create(lsUrl)
        request.Method = "POST"
        request.ContentType = "application/json;charset=utf-8"
        WriteLog("Content-Type:" & vbCrLf & "application/json;charset=utf-8")
        request.Headers.Add("x-api-key", lsKey)
        ' Only a masked placeholder is logged for the API key.
        WriteLog("x-api-key:" & vbCrLf & "********")
        request.Headers.Add("x-pos-content-machine-code", lsPosID)
        WriteLog("x-pos-content-machine-code:" & vbCrLf & lsPosID)
        request.Headers.Add("x-pos-content-location-code", lsStoreID)
        WriteLog("x-pos-content-location-code:" & vbCrLf & lsStoreID)
        request.Headers.Add("x-pos-content-employee-code", puData.UserID)
        WriteLog("x-pos-content-employee-code:" & vbCrLf & puData.UserID)
        request.Accept = "*/*"
        request.Host = "api.91app.com"
        ' The length must be the UTF-8 byte count, not the string length, because Chinese
        ' characters take three bytes each.
        request.ContentLength = postData.Length ' 這會影響 Post 的 data
        ' Writing the request body is outside the Try, so a failure here propagates to
        ' Call_APP91's handler and ends as "XXXX".
        Dim stream As Stream = request.GetRequestStream()
        stream.Write(postData, 0, postData.Length)
        stream.Close()
        Dim response_stream As Stream = Nothing
        Try
            ' GetResponse throws WebException for HTTP error statuses, so "0000" is set only when
            ' the server answered with a success status.
            response_stream = request.GetResponse().GetResponseStream()
            puData.ReturnCode = "0000"
        Catch ex As WebException
            ' A WebException without a response means nothing came back at all. The preset "E000"
            ' values stay and the method returns at once.
            If ex.Response Is Nothing Then
                WriteErr(ex, "APP91_Post.ResponseRead")
                Return
            End If
            ' The error body is still read so that it can be classified below.
            response_stream = ex.Response.GetResponseStream()
        Catch ex As Exception
            WriteErr(ex, "APP91_Post.ResponseRead")
            lsRet = ""
        End Try
        Dim response_streamreader As StreamReader = New StreamReader(response_stream, Encoding.UTF8)
        lsRet = response_streamreader.ReadToEnd()
        response_streamreader.Close()
        response_stream.Close()
        ' On success the raw body goes to ReturnMsg for App91_Parse. On failure the body is only
        ' searched: "Data already created" maps to "0087" and anything else to "0081", while
        ' ReturnMsg keeps the preset text.
        If puData.ReturnCode = "0000" Then
            puData.ReturnMsg = lsRet
        Else
            If lsRet.Contains("Data already created") Then
                puData.ReturnCode = "0087"
            Else
                puData.ReturnCode = "0081" '解析失敗
            End If
        End If
        WriteLog("收到的訊息:" & vbCrLf & System.Text.RegularExpressions.Regex.Unescape(lsRet))

    End Sub


#End Region


End Class
