' Talks to a remote store API for vouchers and turns payment return codes into readable messages.
' Call_Font is the entry point. It reads credentials and a device ID from the ini and fetches an
' access token at most once per calendar day. It then builds a JSON body for the requested
' transaction by string concatenation, sends it through Font_Post and passes the reply to
' Font_Parse, which fills a UDT_Font. MaskPassword hides the configured password before bodies are
' logged. TPAY_ErrorParse stands apart: it writes a message for a UDT_TPay return code into the
' same structure.
Imports System.Text
Imports System.IO
Imports System.Net

Partial Public Class fmMain
    Inherits Form

#Region "國旅卡"
    ''' <summary>
    ''' Takes the structure ByRef so the caller's own value gets the message. A code of "0000"
    ''' clears ReturnMsg, and every listed code maps to a fixed text.
    ''' </summary>
    Private Sub TPAY_ErrorParse(ByRef puData As UDT_TPay)
        On Error Resume Next
        Select Case puData.ReturnCode
            Case "0000"
                puData.ReturnMsg = ""
            Case "0012"
                puData.ReturnMsg = "系統忙線中。"
            Case "0013"
                puData.ReturnMsg = "交易逾時。"
            Case "0018"
                puData.ReturnMsg = "驗證碼錯誤。"
            Case "0021"
                puData.ReturnMsg = "系統暫停服務。"
            Case "0022"
                puData.ReturnMsg = "使用者未依指定時間內送出交易。"
            Case "0023"
                puData.ReturnMsg = "退款(貨)金額超出原購物金額。"
            Case "0024"
                puData.ReturnMsg = "發卡行拒絕交易。"
            Case "0025"
                puData.ReturnMsg = "驗證參數未進行初始化設定"
            Case "0026"
                puData.ReturnMsg = "驗證參數效期超出設定"
            Case "0027"
                puData.ReturnMsg = "原交易授權失敗。"
            Case "0081"
                puData.ReturnMsg = "無相對應的原始交易資料。"
            Case "0082"
                puData.ReturnMsg = "此交易無法重覆授權。"
            Case "0083"
                puData.ReturnMsg = "此訂單交易已取消。"
            Case "0098"
                puData.ReturnMsg = "交易狀態未明。"
            Case "0207"
                puData.ReturnMsg = "收信單位今日不營業。"
            Case "0304"
                puData.ReturnMsg = "亂碼化設備故障。"
            Case "0601"
                puData.ReturnMsg = "逾時交易取消。"
            Case "0602"
                puData.ReturnMsg = "逾時交易取消。"
            Case "0701"
                puData.ReturnMsg = "財金本項跨行業務暫停或停止營業。"
            Case "0702"
                puData.ReturnMsg = "財金主機未在跨行作業運作狀態。"
            Case "0703"
                puData.ReturnMsg = "財金跨行業務系統錯誤。"
            Case "1002"
                puData.ReturnMsg = "跨行交易序號重覆或繳費單位交易序號重覆"
            Case "1004"
                puData.ReturnMsg = "訊息內之跨行交易序號或繳費單位交易序號錯誤。"
            Case "2999"
                puData.ReturnMsg = "其他類檢核錯誤。"
            Case "4201"
                puData.ReturnMsg = "轉帳金額超過限額。"
            Case "4202"
                puData.ReturnMsg = "轉帳累計金額超過限額。"
            Case "4203"
                puData.ReturnMsg = "交易金額錯誤。"
            Case "4204"
                puData.ReturnMsg = "金額超過繳納限額。"
            Case "4401"
                puData.ReturnMsg = "帳號失效。"
            Case "4405"
                puData.ReturnMsg = "帳號尚未生效。"
            Case "4406"
                puData.ReturnMsg = "帳號已掛失。"
            Case "4501"
                puData.ReturnMsg = "申請帳戶為問題帳戶。"
            Case "4505"
                puData.ReturnMsg = "餘額不足。"
            Case "4507"
                puData.ReturnMsg = "轉入帳戶或特店錯誤。"
            Case "4508"
                puData.ReturnMsg = "非約定轉入帳號。"
            Case "4515"
                puData.ReturnMsg = "帳戶/卡片為第一次進行電子支付交易，應進行身分確認。"
            Case "4516"
                puData.ReturnMsg = "身分確認未成功，拒絕交易。"
            Case "4701"
                puData.ReturnMsg = "無此交易。"
            Case "9103"
                puData.ReturnMsg = "信用卡授權失敗。"
            Case "9997"
                puData.ReturnMsg = "系統服務到達上限。請稍後再試"
            Case "0099"
                puData.ReturnMsg = "不明原因異常。"
            Case "0801"
                puData.ReturnMsg = "檔案故障。"
            Case "4809"
                puData.ReturnMsg = "帳單重複繳納。"
            ' Any code not listed still gets a message, with the raw code appended after the
            ' generic text. For example, "1234" becomes the generic text followed by 1234.
            Case Else
                puData.ReturnMsg = "作業錯誤,代碼:" & puData.ReturnCode
        End Select
EndSub:
        On Error Resume Next
        Exit Sub
ErrHandle:
        ErrorSave("TPAY_ErrorParse", "")
        Resume Next
    End Sub
#End Region

#Region "新好康TK"
    ''' <summary>
    ''' Returns "0000" on success, otherwise the code from Font_Parse or "9999" for an unknown type.
    ''' psReturnMSG carries either the error text or the success payload. psMsgIn is a
    ''' comma-separated parameter list whose meaning depends on psMsgType.
    ''' </summary>
    Private Function Call_Font(psMsgType As String, psMsgIn As String, ByRef psReturnMSG As String) As String
        On Error GoTo ErrHandle
        Call_Font = ""
        Dim lsAccountCode As String = getIni("Font", "AccountCode")
        Dim lsUsername As String = getIni("Font", "UserName")
        Dim lsPassword As String = getIni("Font", "Password")
        Dim lsDeviceId As String = getIni("Font", "DeviceID")
        ' The device ID falls back from the ini to the registry POS ID and then to the literal
        ' "WS01".
        If lsDeviceId = "" Then lsDeviceId = GetSetting("BK3", "SYS", "POSID")
        If lsDeviceId = "" Then lsDeviceId = "WS01"
        ' Split returns one empty element for an empty input, so lasPara(0) always exists.
        ' lasPara(1) exists only when the input has a comma.
        Dim lasPara() As String = Split(psMsgIn, ",")
        psMsgType = Trim(psMsgType)
        Dim lsPostData As String = ""
        Dim lsEndPoint As String = ""

        ' Builds the shared "basic" block once. Every request below appends it after its "request"
        ' object.
        Dim lsBasic As String = ""
        lsBasic = QuotDStr("basic") & ":{"
        lsBasic &= QuotDStr("appVersion") & ":" & QuotDStr(My.Application.Version) & ","
        lsBasic &= QuotDStr("appName") & ":" & QuotDStr("STORE") & ","
        lsBasic &= QuotDStr("lang") & ":" & QuotDStr("zh_TW") & ","
        lsBasic &= QuotDStr("deviceId") & ":" & QuotDStr(lsDeviceId)
        lsBasic &= "}"

        Dim lsAccessToken As String = getIni("Font", "AccessToken")
        Dim lsTokenDate As String = getIni("Font", "TokenDate")
        Dim lsReturnMsg As String = ""
        Dim lsReturnCode As String = ""
        Dim luData As New UDT_Font
        luData.TxnType = psMsgType.ToLower
        ' A token is reused only while TokenDate equals today's date in yyyyMMdd form, so the
        ' first call on a new day logs in again. Device registration skips the login because its
        ' own body carries the username and password.
        If lsAccessToken = "" OrElse lsTokenDate <> Format(Now(), "yyyyMMdd") Then
            If luData.TxnType <> "regdevid" Then
                lsEndPoint = "storeLogin"
                lsPostData = "{"
                lsPostData &= QuotDStr("request") & ":{"
                lsPostData &= QuotDStr("accountCode") & ":" & QuotDStr(lsAccountCode) & ","
                lsPostData &= QuotDStr("username") & ":" & QuotDStr(lsUsername) & ","
                lsPostData &= QuotDStr("password") & ":" & QuotDStr(lsPassword)
                lsPostData &= "},"
                lsPostData &= lsBasic
                lsPostData &= "}"
                ' The type is switched to "stlogin" for this one parse, so Font_Parse handles the
                ' reply as a login. It is restored afterwards so the Select below sees the
                ' caller's type.
                luData.TxnType = "stlogin"
                WriteLog("SendMessage = " & MaskPassword(lsPostData))
                lsReturnMsg = Font_Post(lsEndPoint, lsPostData)
                WriteLog("ReturnMsg = " & lsReturnMsg)
                lsReturnCode = Font_Parse(lsReturnMsg, luData)
                If lsReturnCode <> "0000" Then
                    psReturnMSG = "存取憑證取得失敗:" & luData.ReturnMsg
                    Call_Font = lsReturnCode
                    GoTo EndSub
                End If
                ' The token is read again from the ini, not from luData. The new token therefore
                ' reaches the next request only if Font_Parse's login handling has written it
                ' there.
                lsAccessToken = getIni("Font", "AccessToken")
                luData.TxnType = psMsgType.ToLower
            End If
        End If
        Select Case luData.TxnType
            Case "regdevid"
                ' An explicit ID in the first parameter overrides the configured one for this
                ' request. lsBasic was built earlier, so its deviceId still holds the configured
                ' value.
                If lasPara(0) <> "" Then
                    lsDeviceId = lasPara(0)
                End If
                lsEndPoint = "storeDeviceRegister"
                lsPostData = "{"
                lsPostData &= QuotDStr("request") & ":{"
                lsPostData &= QuotDStr("accountCode") & ":" & QuotDStr(lsAccountCode) & ","
                lsPostData &= QuotDStr("username") & ":" & QuotDStr(lsUsername) & ","
                lsPostData &= QuotDStr("password") & ":" & QuotDStr(lsPassword) & ","
                lsPostData &= QuotDStr("deviceId") & ":" & QuotDStr(lsDeviceId)
                lsPostData &= "},"
                lsPostData &= lsBasic
                lsPostData &= "}"
            Case "querypo"
                ' The list file is removed before each query, so nothing from an earlier code
                ' remains in it.
                If FileExists(App.Path & "\TKList.txt") Then
                    File.Delete(App.Path & "\TKList.txt")
                End If
                luData.RedeemCode = lasPara(0)
                lsEndPoint = "storeProductOrderQueryV2"
                lsPostData = "{"
                lsPostData &= QuotDStr("request") & ":{"
                lsPostData &= QuotDStr("accountCode") & ":" & QuotDStr(lsAccountCode) & ","
                lsPostData &= QuotDStr("redeemType") & ":" & QuotDStr("QRCODE") & ","
                lsPostData &= QuotDStr("redeemCode") & ":" & QuotDStr(luData.RedeemCode) & ","
                lsPostData &= QuotDStr("accessToken") & ":" & QuotDStr(lsAccessToken)
                lsPostData &= "},"
                lsPostData &= lsBasic
                lsPostData &= "}"
            Case "redeemtk"
                ' Redemption takes two round trips. A query is sent first with the type set to
                ' "querypo", so Font_Parse fills the product, spec, order and expiry fields that
                ' the redeem body needs.
                luData.TxnType = "querypo"
                luData.RedeemCode = lasPara(0)
                lsEndPoint = "storeProductOrderQueryV2"
                lsPostData = "{"
                lsPostData &= QuotDStr("request") & ":{"
                lsPostData &= QuotDStr("accountCode") & ":" & QuotDStr(lsAccountCode) & ","
                lsPostData &= QuotDStr("redeemType") & ":" & QuotDStr("QRCODE") & ","
                lsPostData &= QuotDStr("redeemCode") & ":" & QuotDStr(luData.RedeemCode) & ","
                lsPostData &= QuotDStr("accessToken") & ":" & QuotDStr(lsAccessToken)
                lsPostData &= "},"
                lsPostData &= lsBasic
                lsPostData &= "}"
                WriteLog("SendMessage = " & lsPostData)
                lsReturnMsg = Font_Post(lsEndPoint, lsPostData)
                WriteLog("ReturnMsg = " & lsReturnMsg)
                lsReturnCode = Font_Parse(lsReturnMsg, luData)
                If lsReturnCode <> "0000" Then
                    psReturnMSG = luData.ReturnMsg
                    Call_Font = lsReturnCode
                    GoTo EndSub
                End If

                ' The type is switched back here so the final parse and the result Select treat
                ' the second reply as a redemption.
                luData.TxnType = "redeemtk"
                lsEndPoint = "storeProductOrderRedeemV2"
                lsPostData = "{"
                lsPostData &= QuotDStr("request") & ":{"
                lsPostData &= QuotDStr("accessToken") & ":" & QuotDStr(lsAccessToken) & ","
                lsPostData &= QuotDStr("accountCode") & ":" & QuotDStr(lsAccountCode) & ","
                lsPostData &= QuotDStr("redeemType") & ":" & QuotDStr("QRCODE") & ","
                lsPostData &= QuotDStr("redeemCode") & ":" & QuotDStr(luData.RedeemCode) & ","
                lsPostData &= QuotDStr("redeemMode") & ":" & QuotDStr(luData.RedeemMode) & ","
                lsPostData &= QuotDStr("productId") & ":" & QuotDStr(luData.ProductId) & ","
                lsPostData &= QuotDStr("productSpecId") & ":" & QuotDStr(luData.ProductSpecId) & ","
                lsPostData &= QuotDStr("bookingOrderId") & ":" & QuotDStr(luData.BookingOrderId) & ","
                lsPostData &= QuotDStr("productOrderId") & ":" & QuotDStr(luData.ProductOrderId) & ","
                lsPostData &= QuotDStr("expiredDate") & ":" & QuotDStr(luData.ExpiredDate) & ","
                ' Each call redeems exactly one unit, whatever quantity the query reported.
                lsPostData &= QuotDStr("redeemQuantity") & ":" & QuotDStr("1")
                lsPostData &= "},"
                lsPostData &= lsBasic
                lsPostData &= "}"
            Case "report"
                ' The report file is deleted only when the offset is 0. A call with a nonzero
                ' offset leaves the file from earlier pages in place.
                If ValFS(lasPara(1)) = 0 Then
                    If FileExists(App.Path & "\TKReport.txt") Then
                        File.Delete(App.Path & "\TKReport.txt")
                    End If
                End If
                lsEndPoint = "storeProductOrderReport"
                lsPostData = "{"
                lsPostData &= QuotDStr("request") & ":{"
                lsPostData &= QuotDStr("accessToken") & ":" & QuotDStr(lsAccessToken) & ","
                lsPostData &= QuotDStr("accountCode") & ":" & QuotDStr(lsAccountCode) & ","
                ' The input must be "queryDate,offset". With only one field, lasPara(1) throws,
                ' control goes to ErrHandle, and the function returns "" without setting
                ' psReturnMSG.
                lsPostData &= QuotDStr("queryDate") & ":" & QuotDStr(lasPara(0)) & ","
                lsPostData &= QuotDStr("offset") & ":" & QuotDStr(lasPara(1))
                lsPostData &= "},"
                lsPostData &= lsBasic
                lsPostData &= "}"
            Case Else
                psReturnMSG = "不支援的交易:" & psMsgType
                ' An unsupported type returns before anything is posted. A daily login may still
                ' have run above.
                Return "9999"
        End Select
        WriteLog("SendMessage = " & MaskPassword(lsPostData))
        lsReturnMsg = Font_Post(lsEndPoint, lsPostData)
        WriteLog("ReturnMsg = " & lsReturnMsg)
        lsReturnCode = Font_Parse(lsReturnMsg, luData)
        If lsReturnCode <> "0000" Then
            psReturnMSG = luData.ReturnMsg
            Call_Font = lsReturnCode
            GoTo EndSub
        Else
            ' The success payload depends on the type. For example, querypo with code ABC123 and
            ' two units left yields "ABC123,2", while redeemtk yields SpecLegacyId.
            Select Case luData.TxnType
                Case "regdevid", "report"
                    psReturnMSG = luData.ReturnMsg
                Case "redeemtk"
                    psReturnMSG = luData.SpecLegacyId
                Case "querypo"
                    psReturnMSG = luData.RedeemCode & "," & luData.AvailableQuantity
            End Select
            Call_Font = lsReturnCode
        End If
EndSub:
        On Error Resume Next
        Exit Function
' The error is logged and the function exits with the "" it was initialised to, so callers must
' treat "" as a failure distinct from any return code.
ErrHandle:
        ErrorSave("Call_Font", "")
        GoTo EndSub
        Resume Next
        Exit Function
    End Function

    ''' <summary>
    ''' Posts JSON to the store API and returns the body. Any error returns "",
    ''' including error HTTP statuses, because GetResponse throws on them.
    ''' </summary>
    Private Function Font_Post(psEndPoint As String, psSendMsg As String) As String
        On Error GoTo ErrHandle
        Font_Post = ""
        Dim lsApiUrl As String = ""
        Dim lsResultData As String = ""
        lsApiUrl = getIni("Font", "WebUrl")
        ' With no WebUrl in the ini, CheckIDE chooses between the two built-in base addresses. A
        ' configured URL gets a trailing "/" added so the path below joins cleanly.
        If lsApiUrl = "" Then
            If CheckIDE() Then
                lsApiUrl = "https://test-platform.welcometw.com/"
            Else
                lsApiUrl = "https://platform.welcometw.com/"
            End If
        Else
            If RightFS(lsApiUrl, 1) <> "/" Then
                lsApiUrl = lsApiUrl & "/"
            End If
        End If
        ' The final URL is the base, then the fixed API path, then the endpoint name, for example
        ' storeLogin.
        lsApiUrl = lsApiUrl & "api/fontrip/1/store/" & psEndPoint
        WriteLog("送出的訊息:" & vbCrLf & MaskPassword(psSendMsg) & vbCrLf)

        Dim lsKey As String = getIni("Font", "key")
        Dim lsSecret As String = getIni("Font", "secret")

        ' This is a process-wide static setting, so it also forces TLS 1.2 on every later
        ' connection the application opens.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        Dim Obj_Stream As Stream = Nothing
        ' The body is encoded to UTF-8 bytes first so that ContentLength counts bytes, not
        ' characters. Each Chinese character in the body counts as three bytes.
        Dim Byte_Post() As Byte = Encoding.UTF8.GetBytes(psSendMsg) '要發送參數的byte陣列

        '開始連線並設定連線參數
        Dim Obj_Request As HttpWebRequest = TryCast(WebRequest.Create(lsApiUrl), HttpWebRequest)
        Obj_Request.Method = "POST"
        Obj_Request.Timeout = 60000 '連線時間-1分鐘
        Obj_Request.ContentType = "application/json"
        Obj_Request.ContentLength = Byte_Post.Length
        Obj_Request.UserAgent = "Fontrip-Store-API-2018"
        Obj_Request.Headers.Add("key", lsKey)
        Obj_Request.Headers.Add("secret", lsSecret)
        '開始發送資料
        Obj_Stream = Obj_Request.GetRequestStream()
        Obj_Stream.Write(Byte_Post, 0, Byte_Post.Length)
        Obj_Stream.Flush()
        Obj_Stream.Close()
        Dim Obj_HttpWeb As HttpWebResponse = TryCast(Obj_Request.GetResponse(), HttpWebResponse)
        Dim Obj_ResponseStream As Stream = Obj_HttpWeb.GetResponseStream()
        Dim Obj_StreamReader As StreamReader = New StreamReader(Obj_ResponseStream, Encoding.UTF8)
        '取回資料
        lsResultData = Obj_StreamReader.ReadToEnd()
        Obj_StreamReader.Close()
        Obj_HttpWeb.Close()
        WriteLog("收到的訊息:" & vbCrLf & lsResultData)
        Return lsResultData
EndSub:
        On Error Resume Next
        Exit Function
ErrHandle:
        ErrorSave("Font_Post", "")
        GoTo EndSub
        Resume Next
        Exit Function
    End Function

    ''' <summary>
    ''' Used only to make log lines safe to keep. It returns the text unchanged when no password is
    ''' configured.
    ''' </summary>
    Private Function MaskPassword(psMsg As String) As String
        Dim lsPassword As String = getIni("Font", "Password")
        If lsPassword = "" Then Return psMsg
        ' It matches the password in quoted form, the same way QuotDStr embeds it in the bodies.
        ' The password field is replaced while an unquoted occurrence elsewhere is left alone.
        Return Replace(psMsg, QuotDStr(lsPassword), QuotDStr("******"))
    End Function

#End Region

End Class
