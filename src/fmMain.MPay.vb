Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Web

Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class fmMain
    Inherits Form

#Region "CallAPI-MPay molist, molist先出貨"

    ''' <summary>
    ''' Runs ticket queries, ticket-backed payments and refunds against a remote payment gateway
    ''' over HTTP. Call_HIQT and Call_MPay fill a UDT_MPay from comma-separated input and INI
    ''' settings. MPay_Encrypt wraps it in an AES-encrypted, SHA-256-tagged JSON envelope, which
    ''' MPay_Post sends as a form post, and MPay_Decrypt and MPay_Parse unpack the reply back into
    ''' the same structure. The structure is passed ByRef, so parsed fields such as BoxStatus,
    ''' ReturnStatus and ticket details flow back to the callers, which turn them into a
    ''' four-character status and a comma-separated psReturnMSG. The steps must run in the order
    ''' encrypt, post, decrypt, parse, because each one consumes the previous step's string. Each
    ''' function traps errors, logs them through ErrorSave and returns what it had assigned so far,
    ''' usually an empty string.
    ''' </summary>
    Private Function Call_HIQT(psMsgType As String, psMsgIn As String, ByRef psReturnMSG As String) As String
        On Error GoTo ErrorHandler
        '傳回供MsgUDT+加密-GetSendMsg_NBES函式判斷
        Call_HIQT = ""

        ' For QUERYTK, psMsgIn is "UserPayNo,Amount,UseType". With fewer than three fields,
        ' saData(2) raises, and the handler returns "" with psReturnMSG left as it was.
        Dim saData() As String = Split(psMsgIn, ",")
        ' Starts with every field at its default, so anything not set below goes to the gateway as
        ' empty text.
        Dim uMPay As UDT_MPay = Nothing

        ' POSID is resolved in order: INI, then the BK3/SYS application setting, then the fixed
        ' "WS01". The order prefix is the last two characters of the POSID, for example "ST1234"
        ' gives "34", or "01" when nothing is configured.
        Dim lsPOSID As String = getIni("MPAY", "POSID")
        Dim lsSuppID As String = getIni("MPAY", "SuppID")
        Dim lsOrderIDHead As String = ""
        If lsPOSID = "" Then
            lsPOSID = GetSetting("BK3", "SYS", "POSID", "")
        Else
            lsOrderIDHead = lsPOSID
        End If
        If lsPOSID = "" Then
            lsPOSID = "WS01"
            lsOrderIDHead = "01"
        Else
            lsOrderIDHead = RightFS(lsPOSID, 2)
        End If
        If lsSuppID = "" Then
            lsSuppID = "AAA"
        End If
        Dim lsClientID As String = getIni("MPAY", "ClientID")
        'ClientID => #字號(廠商代號)@@#店號(機台代號)
        uMPay.ClientID = lsSuppID & "@@" & lsPOSID
        uMPay.MultiClient = getIni("MPAY", "UBNO")      'MPay多幣別帳號
        If uMPay.MultiClient = "" Then uMPay.MultiClient = "99999999"

        '#機台代號(店號末2碼)+yyMMddHHmmss
        uMPay.OrderNo = lsOrderIDHead & FormatFS(Now, "yyMMddHHmmss")
        uMPay.ReCheckID = ""
        ' Upper-cased because MPay_Encrypt, MPay_Post and MPay_Parse all select on exact
        ' upper-case type names.
        uMPay.TxnType = psMsgType.Trim.ToUpper
        WriteLog("Call_HIQT..." & psMsgType)

        Dim lsUseType As String = ""

        Select Case uMPay.TxnType
            Case "QUERYTK"
                uMPay.isOrderTxn = True
                uMPay.UserPayNo = saData(0)
                uMPay.OrderTime = FormatFS(Now, "yyyy/MM/dd HH:mm:ss")
                uMPay.Amt = saData(1)
                ' The use type is kept in a local as well, because the result mapping below
                ' branches on it after MPay_Parse has rewritten parts of the structure.
                lsUseType = saData(2)
                uMPay.UseType = saData(2)
                If uMPay.UseType = "S" Then
                    uMPay.ProductName = "票券銷售"
                Else
                    uMPay.ProductName = "票券抵扣"
                End If
                uMPay.PayType = "MOHISTB"   'HIST Transaction Type
                uMPay.ProdClassNo = ""      'for Auto payment item list.
        End Select

        '取得送出字串 
        Dim lsSendMsg As String = MPay_Encrypt(uMPay)
        WriteLog("SendMsg = " & lsSendMsg)

        Dim lsRMsg As String = MPay_Post(lsSendMsg, uMPay.TxnType)
        WriteLog("RMsg = " & lsRMsg)

        WriteLog("Call_MPAY, 收到回應.")

        Dim lsRCode As String = ""
        Dim lsRMsg2 As String = ""
        'lsRMsg: SecureData解密後內部資料
        lsRMsg = MPay_Decrypt(lsRMsg, lsRCode, lsRMsg2)
        WriteLog("Call_MPAY, 回應解析OK: " & lsRMsg)

        '處理回應內容
        Dim lsReturnStatus As String
        ' MPay_Parse fills BoxStatus, ReturnStatus, TickStatus and the ticket fields into uMPay.
        ' It returns the four-character ReturnStatus, and for sale tickets it has already promoted
        ' 0003 to 0000.
        lsReturnStatus = MPay_Parse(lsRMsg, uMPay)

        '當ReturnStatus=E025, 則表示票券可抵扣的金額為0，不可使用該票券
        'E001  交易重複(指使用者在期限前使用相同識別編號欲發起多筆交易)

        '先處理回傳的BoxStatus==0001, 表示收到非ErrorCode的BoxStatus(例:0001)
        If uMPay.BoxStatus = "0001" Then
            Select Case uMPay.ReturnStatus
                Case "0001"
                    '「網路臨時異常導致Timeout發生，無法收到支付機構交易回覆」要提示員工:「確認是否已扣款，防止消費者重複刷卡」
                    lsReturnStatus = "090X"
            End Select
        End If
        'Decode error == E024表示傳回的PayInfo票券序號及資訊(票券序號, 金額, 有效日, EAN編號, 品項)
        'Decode error == E025表示傳回的PayInfo有效品項為0
        If lsUseType = "S" Then
            If uMPay.BoxStatus <> "0000" Or uMPay.ReturnStatus <> "0000" Then
                lsReturnStatus = uMPay.ReturnStatus
                psReturnMSG = uMPay.TickStatus
            End If
        Else
            If uMPay.ReturnStatus = "0000" Then
                lsReturnStatus = "9901"
                psReturnMSG = "票券未核銷"
            ElseIf uMPay.ReturnStatus = "E024" Then
                lsReturnStatus = "0000"
            Else
                If uMPay.ReturnStatus = "0000" Then
                    lsReturnStatus = "9902"
                Else
                    lsReturnStatus = uMPay.ReturnStatus
                End If
                psReturnMSG = uMPay.TickStatus
            End If
        End If

        ' On success the caller receives "ProductName,TickUnitAmt,TickNo,TickOrigNo,TickOrigInv",
        ' taken from the ticket blocks that MPay_Parse read.
        If lsReturnStatus = "0000" Then
            psReturnMSG = uMPay.ProductName & "," & uMPay.TickUnitAmt & "," & uMPay.TickNo & "," & uMPay.TickOrigNo & "," & uMPay.TickOrigInv
        End If
        Call_HIQT = lsReturnStatus
ExitPoint:
        On Error GoTo 0
        Exit Function
ErrorHandler:
        ' Logged under the Call_MPay label, so error entries from both entry points share one
        ' name.
        ErrorSave("Call_MPay", "")
        Resume ExitPoint
    End Function
    ''' <summary>
    ''' Handles PAYAMT, REFUND and REDEEM. PAYAMT input is "UserPayNo,Amount,UseType" and REFUND
    ''' input is "PayType,Amount,ReCheckID,OrderNo,UserPayNo". It returns a four-character status
    ''' and puts the details, or the error text, in psReturnMSG.
    ''' </summary>
    Private Function Call_MPay(psMsgType As String, psMsgIn As String, ByRef psReturnMSG As String) As String
        On Error GoTo ErrorHandler
        '傳回供MsgUDT+加密-GetSendMsg_NBES函式判斷
        Call_MPay = ""

        Dim saData() As String = Split(psMsgIn, ",")
        Dim uMPay As UDT_MPay = Nothing
        ' isOrderTxn decides whether MPay_Parse reads TickProdDetail and TickInfoDetail for
        ' PAYAMT. Only the ticket branch below turns it on.
        uMPay.isOrderTxn = False

        Dim lsPOSID As String = getIni("MPAY", "POSID")
        Dim lsSuppID As String = getIni("MPAY", "SuppID")
        Dim lsOrderIDHead As String = ""
        If lsPOSID = "" Then
            lsPOSID = GetSetting("BK3", "SYS", "POSID", "")
        Else
            lsOrderIDHead = lsPOSID
        End If
        If lsPOSID = "" Then
            lsPOSID = "WS01"
            lsOrderIDHead = "01"
        Else
            lsOrderIDHead = RightFS(lsPOSID, 2)
        End If
        If lsSuppID = "" Then
            lsSuppID = "AAA"
        End If
        Dim lsClientID As String = getIni("MPAY", "ClientID")
        'ClientID => #字號(廠商代號)@@#店號(機台代號)
        uMPay.ClientID = lsSuppID & "@@" & lsPOSID
        uMPay.MultiClient = getIni("MPAY", "UBNO")      'MPay多幣別帳號
        If uMPay.MultiClient = "" Then uMPay.MultiClient = "99999999"

        '#機台代號(店號末2碼)+yyMMddHHmmss
        uMPay.OrderNo = lsOrderIDHead & FormatFS(Now, "yyMMddHHmmss")
        uMPay.ReCheckID = ""
        uMPay.TxnType = psMsgType.Trim.ToUpper
        WriteLog("Call_MPAY..." & psMsgType)

        Dim lsUseType As String = ""

        Select Case uMPay.TxnType
            ' Passes the same Mohist.tmp path that the PAYAMT recheck path below writes with
            ' ToFile.
            Case "REDEEM"
                'for unit test.
                Dim lsReCheckFile As String = App.Path & "\Mohist.tmp"
                uMPay.GetString(lsReCheckFile)
            Case "PAYAMT"
                uMPay.isOrderTxn = True
                uMPay.UserPayNo = saData(0)
                uMPay.OrderTime = FormatFS(Now, "yyyy/MM/dd HH:mm:ss")
                uMPay.Amt = saData(1)
                lsUseType = saData(2)
                ' Auto payment takes ClientID from the INI template, with the literal text "POSID"
                ' replaced. For example, "AAA@@POSID" with POSID "WS01" gives "AAA@@WS01".
                ' isOrderTxn stays False, so no ticket detail is parsed.
                If lsUseType = "A" Then
                    uMPay.ProductName = "Payment"
                    uMPay.PayType = "Auto"
                    uMPay.ClientID = Replace(lsClientID, "POSID", lsPOSID)
                    uMPay.isOrderTxn = False
                    Exit Select
                Else
                    uMPay.ProductName = "票券抵扣"
                    uMPay.PayType = "MOHIST"   'HIST Transaction Type
                    uMPay.ProdClassNo = ""      'for Auto payment item list.
                End If
            ' A refund reuses the original order's OrderNo and UserPayNo in place of the generated
            ' ones. Here ClientID is the bare POSID, not SuppID@@POSID.
            Case "REFUND"
                uMPay.PayType = saData(0)
                uMPay.Amt = saData(1)
                uMPay.ReCheckID = saData(2)
                uMPay.OrderNo = saData(3)
                uMPay.UserPayNo = saData(4)
                uMPay.OrderTime = FormatFS(Now, "yyyy/MM/dd HH:mm:ss")
                uMPay.ClientID = lsPOSID
        End Select

        '取得送出字串 
        Dim lsSendMsg As String = MPay_Encrypt(uMPay)

        Dim lsRMsg As String = MPay_Post(lsSendMsg, uMPay.TxnType)

        WriteLog("Call_MPAY, 收到回應.")

        Dim lsRCode As String = ""
        Dim lsRMsg2 As String = ""
        'lsRMsg: SecureData解密後內部資料
        lsRMsg = MPay_Decrypt(lsRMsg, lsRCode, lsRMsg2)
        WriteLog("Call_MPAY, 回應解析OK: " & lsRMsg)

        '處理回應內容
        Dim lsReturnStatus As String
        lsReturnStatus = MPay_Parse(lsRMsg, uMPay)
        ' The gateway's description is the default message. The timeout and resend paths below
        ' replace it.
        Dim lsRetMsg As String = uMPay.ReturnDesc

        '檢查該票券是否在使用日期優惠期間, 不是則顯示訊息要求出示有效票券
        If lsUseType = "MVP" And uMPay.TickDisPeriodEnd <> "" Then
            If uMPay.TickDisPeriodEnd < FormatFS(Now, "yyyy/MM/dd") Then
                psReturnMSG = "使用日期不在優惠期間(" & uMPay.TickDisPeriodEnd & ")內"
                Return "E011"
            End If
        End If

        ' Cleared so that a resend below is parsed without ticket detail. TK_Tax, TK_Cost and
        ' TK_Amt therefore keep their values from the first reply.
        uMPay.isOrderTxn = False
        '當ReturnStatus=E009(該票券可抵扣的金額為0，(券已抵完)不可使用該票券), E011(該票券已失效), 則回應"票券警示"
        'E001  交易重複(指使用者在期限前使用相同識別編號欲發起多筆交易)
        '先處理回傳的BoxStatus==0001, 表示收到非ErrorCode的BoxStatus(例:0001)
        If psMsgType.Trim.ToUpper = "PAYAMT" Then
            ' The follow-up handling applies only to a PAYAMT whose gateway status is 0001.
            If uMPay.BoxStatus = "0001" Then
                Select Case uMPay.ReturnStatus
                    Case "0001"
                        '"網路臨時異常導致Timeout發生，無法收到支付機構交易回覆"要提示員工:"確認是否已扣款，防止消費者重複刷卡"
                        lsRetMsg = "網路臨時異常導致Timeout發生，無法收到支付機構交易回覆"

                        '因Timeout無法確認交易結果
                        lsReturnStatus = "090X"
                    Case Else
                        ' For UseType "M" with return 0002, 0003 or 0000, the structure is saved
                        ' and "RECHECK,ReturnStatus,ReturnDesc,ProdClassNo,UserPayNo" is returned
                        ' with status 0000. The caller completes delivery later instead of taking
                        ' the payment result now.
                        If (uMPay.ReturnStatus = "0002" Or uMPay.ReturnStatus = "0003" Or uMPay.ReturnStatus = "0000") AndAlso lsUseType = "M" Then
                            'MoHist ReCheck. 
                            uMPay.ToFile(App.Path & "\Mohist.tmp")
                            psReturnMSG = "RECHECK," & uMPay.ReturnStatus & "," & uMPay.ReturnDesc & _
                                "," & uMPay.ProdClassNo & "," & uMPay.UserPayNo
                            '呼叫NT時,要集中補出貨到店內發票機
                            Call_MPay = "0000"
                            Exit Function
                        End If
                        WriteLog("***************************")

                        '用途:自動撥款
                        If lsUseType = "A" Then
                            ' MPay_Parse overwrote PayType with the value from the reply, so auto
                            ' payment sets it back to "Auto" before resending.
                            uMPay.PayType = "Auto"
                        End If

                        ' The second request reuses the same OrderNo, together with the ReCheckID
                        ' and ProdClassNo that the first reply filled in, and its result replaces
                        ' the first one.
                        lsSendMsg = MPay_Encrypt(uMPay)
                        WriteLog("SendMsg = " & lsSendMsg)
                        lsRMsg = MPay_Post(lsSendMsg, uMPay.TxnType)
                        lsRMsg = MPay_Decrypt(lsRMsg, lsRCode, lsRMsg2)
                        WriteLog("ReturnData = " & lsRMsg)
                        lsReturnStatus = MPay_Parse(lsRMsg, uMPay)
                        lsRetMsg = uMPay.ReturnDesc
                        WriteLog("***************************")
                End Select
            End If
        End If

        ' A failure at either the gateway or the transaction level returns that status with the
        ' description text. Success formatting is skipped.
        If uMPay.BoxStatus <> "0000" Or lsReturnStatus <> "0000" Then
            psReturnMSG = lsRetMsg
            Call_MPay = lsReturnStatus
            Exit Function
        End If

        Select Case uMPay.TxnType
            Case "PAYAMT"
                ' The nine PAYAMT success fields are in a fixed order that the caller splits on
                ' commas. TK_Amt is already the negated offset.
                psReturnMSG = uMPay.PayType & "," & uMPay.Amt & "," & uMPay.ReCheckID & "," & uMPay.OrderNo & "," & uMPay.UserPayNo & _
                    "," & uMPay.ProdClassNo & "," & uMPay.TK_Amt & "," & uMPay.TK_Cost & "," & uMPay.TK_Tax
            Case "REFUND"
                ' Refund amounts are reported as negative, for example Amt "150" becomes "-150",
                ' followed by the gateway's RefundId.
                psReturnMSG = uMPay.PayType & "," & CStr(ValFS(uMPay.Amt) * -1) & "," & uMPay.RefundID
        End Select
        Call_MPay = lsReturnStatus
ExitPoint:
        On Error GoTo 0
        Exit Function
ErrorHandler:
        ErrorSave("Call_MPay", "")
        Resume ExitPoint
    End Function

    ''' <summary>
    ''' Reverses the MPay_Encrypt envelope. It URL-decodes the reply, reads SecureData,
    ''' CheckMacValue, Code and Msg from the outer JSON, and AES-decrypts SecureData as UTF-8 with
    ''' the INI Key and IV. Code and Msg go out through the ByRef parameters. Any parse or decrypt
    ''' failure returns "".
    ''' </summary>
    Private Function MPay_Decrypt(psReturnData As String, ByRef psRCode As String, ByRef psRMsg As String) As String

        On Error GoTo ErrorHandler

        Dim lsR As String = ""
        Dim lsKey As String = getIni("MPAY", "Key")  '虛擬寶台AES加密KEY
        Dim lsIV As String = getIni("MPAY", "IV")   '虛擬寶台AES加密向量


        MPay_Decrypt = ""

        Dim lsSecureData As String
        Dim lsCheckMacValue As String
        Dim lo_item As JObject

        Dim lsData As String

        ' Every "hxData=" occurrence is removed, and a reply without that form prefix is decoded
        ' unchanged.
        lsData = Replace(psReturnData, "hxData=", "")
        lsData = HttpUtility.UrlDecode(lsData)

        WriteLog("UrlDecode = " & lsData)

        'SecureData解密
        lo_item = JsonConvert.DeserializeObject(Of JObject)(lsData)

        lsSecureData = CStr(lo_item("SecureData"))
        lsCheckMacValue = CStr(lo_item("CheckMacValue"))

        psRCode = CStr(lo_item("Code"))
        psRMsg = CStr(lo_item("Msg"))

        lsR = Decrypt_AES_Base64(lsSecureData, lsKey, lsIV, System.Text.Encoding.UTF8)

        MPay_Decrypt = lsR

ExitPoint:
        On Error GoTo 0
        Exit Function
ErrorHandler:
        ErrorSave("MPay_Decrypt", "")
        Resume ExitPoint

    End Function

    ''' <summary>
    ''' Builds the inner JSON by string concatenation in a fixed key order. Amount is written
    ''' unquoted, so Amt must be numeric text. Only PAYAMT, QUERYTK and REFUND produce a body, and
    ''' any other type encrypts an empty string.
    ''' </summary>
    Private Function MPay_Encrypt(ByRef puData As UDT_MPay) As String

        On Error GoTo ErrorHandler

        Dim lsR As String = ""
        Dim lsKey As String = getIni("MPAY", "Key")  '虛擬寶台AES加密KEY
        Dim lsIV As String = getIni("MPAY", "IV")   '虛擬寶台AES加密向量

        MPay_Encrypt = ""

        Dim lsSendData As String = ""
        Select Case puData.TxnType
            Case "PAYAMT", "QUERYTK"
                lsSendData &= "{" & QuotDStr("PayType") & ":" & QuotDStr(puData.PayType)
                lsSendData &= "," & QuotDStr("ReCheckId") & ":" & QuotDStr(puData.ReCheckID)
                lsSendData &= "," & QuotDStr("OrderNo") & ":" & QuotDStr(puData.OrderNo)
                lsSendData &= "," & QuotDStr("Amount") & ":" & puData.Amt
                ' ClientId is left out here when empty, but the REFUND branch always sends it.
                If puData.ClientID <> "" Then
                    lsSendData &= "," & QuotDStr("ClientId") & ":" & QuotDStr(puData.ClientID)
                End If
                lsSendData &= "," & QuotDStr("ProductName") & ":" & QuotDStr(puData.ProductName)
                lsSendData &= "," & QuotDStr("ReDirectUrl") & ":" & QuotDStr("")
                lsSendData &= "," & QuotDStr("ErpInfo") & ":" & QuotDStr("")
                lsSendData &= "," & QuotDStr("Version") & ":" & QuotDStr("1.1")
                lsSendData &= "," & QuotDStr("UserPayNo") & ":" & QuotDStr(puData.UserPayNo)
                lsSendData &= "," & QuotDStr("OrderTime") & ":" & QuotDStr(puData.OrderTime)
                lsSendData &= "," & QuotDStr("QuickRefundNo") & ":" & QuotDStr("")
                lsSendData &= "," & QuotDStr("MultiClient") & ":" & QuotDStr(puData.MultiClient)
                lsSendData &= "," & QuotDStr("Capture") & ":" & QuotDStr("")
                lsSendData &= "," & QuotDStr("MemberId") & ":" & QuotDStr("")
                lsSendData &= "," & QuotDStr("ReCheckType") & ":" & QuotDStr("")
                lsSendData &= "," & QuotDStr("PointLimit") & ":" & QuotDStr("")
                lsSendData &= "," & QuotDStr("ProdClassNo") & ":" & QuotDStr(puData.ProdClassNo)
                lsSendData &= "}"

            Case "REFUND"
                lsSendData &= "{" & QuotDStr("PayType") & ":" & QuotDStr(puData.PayType)
                lsSendData &= "," & QuotDStr("ReCheckId") & ":" & QuotDStr(puData.ReCheckID)
                lsSendData &= "," & QuotDStr("OrderNo") & ":" & QuotDStr(puData.OrderNo)
                lsSendData &= "," & QuotDStr("UserPayNo") & ":" & QuotDStr(puData.UserPayNo) 'String	是	無	不能為空白 必須與原交易UserPayNo相同
                lsSendData &= "," & QuotDStr("OrderTime") & ":" & QuotDStr(puData.OrderTime)
                lsSendData &= "," & QuotDStr("Amount") & ":" & puData.Amt
                lsSendData &= "," & QuotDStr("ClientId") & ":" & QuotDStr(puData.ClientID)
                lsSendData &= "," & QuotDStr("ReDirectUrl") & ":" & QuotDStr("")    'String	否	無	Mopay端欲通知商戶端交易結果之網址 以HTTP/HTTPS起始
                lsSendData &= "," & QuotDStr("ErpInfo") & ":" & QuotDStr("")  'Json String	否	無	特殊用途 ，暫無使用
                lsSendData &= "," & QuotDStr("Version") & ":" & QuotDStr("1.1")  'String	否	無	請參照 1.1
                lsSendData &= "," & QuotDStr("MultiClient") & ":" & QuotDStr(puData.MultiClient)  'String	否	無	多通路帳號
                lsSendData &= "," & QuotDStr("Capture") & ":" & QuotDStr("") 'String	否	無
                lsSendData &= "}"
        End Select

        WriteLog("SendData = " & lsSendData)

        Dim lsSecureData As String
        Dim lsCheckMacValue As String
        Dim lsJSONSendData As String


        '将数据包加密

        lsSecureData = Encrypt_AES_Base64(lsSendData, lsKey, lsIV)

        ' The MAC is the lower-case SHA-256 of the Base64 ciphertext, not of the plain JSON.
        lsCheckMacValue = SHA256(lsSecureData).ToLower()   '转小写

        ' The outer envelope carries protocol version 3.8 and reuses MultiClient as Config. The
        ' inner JSON declares version 1.1.
        lsJSONSendData = "{" & QuotDStr("Version") & ":" & QuotDStr("3.8")
        lsJSONSendData &= "," & QuotDStr("SysTime") & ":" & QuotDStr(FormatFS(Now, "yyyy/MM/dd HH:mm:ss"))
        lsJSONSendData &= "," & QuotDStr("SecureData") & ":" & QuotDStr(lsSecureData)
        lsJSONSendData &= "," & QuotDStr("CheckMacValue") & ":" & QuotDStr(lsCheckMacValue)
        lsJSONSendData &= "," & QuotDStr("Config") & ":" & QuotDStr(puData.MultiClient)
        lsJSONSendData &= "}"

        Dim EncodedJDoc As String
        ' The whole envelope is URL-encoded and sent as the single form field hxData. MPay_Decrypt
        ' expects the reply in the same shape.
        EncodedJDoc = HttpUtility.UrlEncode(lsJSONSendData)

        EncodedJDoc = "hxData=" & EncodedJDoc

        MPay_Encrypt = EncodedJDoc
ExitPoint:
        On Error GoTo 0
        Exit Function
ErrorHandler:
        ErrorSave("MPay_Encrypt", "")
        Resume ExitPoint

    End Function

    ''' <summary>
    ''' Posts the form body synchronously and returns the raw reply text. The endpoint depends on
    ''' the type: Order.ashx for PAYAMT and QUERYTK, Refund.ashx for REFUND, and the bare base URL
    ''' for any other type. An HTTP error status makes GetResponse raise a WebException, so the
    ''' function returns "".
    ''' </summary>
    Private Function MPay_Post(psSendMsg As String, psTxnType As String) As String

        On Error GoTo ErrorHandler

        Dim lsR As String = ""
        Dim lsWebUrl As String = getIni("MPAY", "WebUrl")    '虛擬寶台主機網址
        ' Without a configured WebUrl a built-in default host is used, and a missing trailing
        ' slash is added so the endpoint name joins cleanly.
        If lsWebUrl = "" Then
            lsWebUrl = "http://203.0.113.10:36083/API/"
        End If
        If RightFS(lsWebUrl, 1) <> "/" Then
            lsWebUrl = lsWebUrl & "/"
        End If

        Select Case psTxnType
            Case "PAYAMT", "QUERYTK"
                lsWebUrl = lsWebUrl & "Order.ashx"
            Case "REFUND"
                lsWebUrl = lsWebUrl & "Refund.ashx"

        End Select

        ' Create a request using a URL that can receive a post.
        WriteLog("WebUrl = " & lsWebUrl)

        Dim request As WebRequest = WebRequest.Create(lsWebUrl)
        ' Set the Method property of the request to POST.
        request.Method = "POST"
        ' Create POST data and convert it to a byte array.
        Dim byteArray As Byte() = Encoding.UTF8.GetBytes(psSendMsg)
        ' Set the ContentType property of the WebRequest.
        request.ContentType = "application/x-www-form-urlencoded;charset=UTF-8"
        ' Set the ContentLength property of the WebRequest.
        request.ContentLength = byteArray.Length
        ' Get the request stream.
        Dim dataStream As Stream = request.GetRequestStream()
        ' Write the data to the request stream.
        dataStream.Write(byteArray, 0, byteArray.Length)
        ' Close the Stream object.
        dataStream.Close()
        ' Get the response.
        Dim response As WebResponse = request.GetResponse()
        ' Display the status.
        Console.WriteLine(CType(response, HttpWebResponse).StatusDescription)
        ' Get the stream containing content returned by the server.
        Dim dataStream2 As Stream = response.GetResponseStream()
        ' Open the stream using a StreamReader for easy access.
        Dim reader As New StreamReader(dataStream2, Encoding.UTF8)
        ' Read the content.
        MPay_Post = reader.ReadToEnd()
        reader.Close()
        response.Close()


ExitPoint:
        On Error GoTo 0
        Exit Function
ErrorHandler:
        ErrorSave("MPay_Post", "")
        Resume ExitPoint

    End Function

    ''' <summary>
    ''' Copies the decrypted reply into puData, normalises both status codes to exactly four
    ''' characters, then reads type-specific fields. It returns the final ReturnStatus.
    ''' </summary>
    Private Function MPay_Parse(psMsg As String, ByRef puData As UDT_MPay) As String

        On Error GoTo ErrorHandler

        Dim lsR As String = ""

        MPay_Parse = ""

        Dim lo_item As JObject
        lo_item = JsonConvert.DeserializeObject(Of JObject)(psMsg)

        puData.BoxStatus = CStr(lo_item("BoxStatus"))
        puData.BoxDesc = CStr(lo_item("BoxDesc"))
        puData.ReturnStatus = CStr(lo_item("ReturnStatus"))
        puData.ReturnDesc = CStr(lo_item("ReturnDesc"))
        puData.PayInfo = CStr(lo_item("PayInfo"))

        ' Short codes are left-padded with zeros and long ones are cut. For example, "3" becomes
        ' "0003", "E0241" becomes "E024", and an empty status becomes "0000".
        Select Case Len(puData.ReturnStatus)
            Case Is < 4
                puData.ReturnStatus = New String("0"c, 4 - Len(puData.ReturnStatus)) & puData.ReturnStatus
            Case Is > 4
                puData.ReturnStatus = LeftFS(puData.ReturnStatus, 4)
        End Select
        Select Case Len(puData.BoxStatus)
            Case Is < 4
                puData.BoxStatus = New String("0"c, 4 - Len(puData.BoxStatus)) & puData.BoxStatus
            Case Is > 4
                puData.BoxStatus = LeftFS(puData.BoxStatus, 4)
        End Select

        WriteLog("PayInfo=" & puData.PayInfo)

        Dim lo_item2 As JObject

        Select Case puData.TxnType
            Case "QUERYTK"
                ' A sale-ticket 0003 is treated as 0000 before the checks below, so its
                ' TickInfoDetail block is read.
                If puData.UseType = "S" And puData.ReturnStatus = "0003" Then
                    puData.ReturnStatus = "0000"
                End If
                '取出:TickInfo
                lo_item2 = JsonConvert.DeserializeObject(Of JObject)(CStr(lo_item("PayInfo")))
                lo_item2 = JsonConvert.DeserializeObject(Of JObject)(lo_item2("TickInfo").ToString)
                puData.TickStatus = CStr(lo_item2("TickStatus"))
                ' A redemption with E024 takes amount, number and name from TickInfo. The original
                ' number and invoice come from the top-level TickInfoDetail.
                If puData.UseType = "U" And puData.ReturnStatus = "E024" Then

                    puData.TickUnitAmt = CStr(lo_item2("TickUnitAmt"))
                    puData.TickNo = CStr(lo_item2("TickNo"))
                    puData.ProductName = CStr(lo_item2("ProdName"))

                    lo_item2 = JsonConvert.DeserializeObject(Of JObject)(CStr(lo_item("TickInfoDetail")))
                    puData.TickOrigNo = CStr(lo_item2("TickOrigNo"))
                    puData.TickOrigInv = CStr(lo_item2("TickOrigInv"))
                End If

                If puData.UseType = "S" And puData.ReturnStatus = "0000" Then
                    '取出:TickInfoDetail
                    lo_item2 = JsonConvert.DeserializeObject(Of JObject)(CStr(lo_item("TickInfoDetail")))
                    puData.TickUnitAmt = CStr(lo_item2("TickUnitAmt"))
                    puData.TickNo = CStr(lo_item2("TickNo"))
                    puData.TickOrigNo = CStr(lo_item2("TickOrigNo"))
                    puData.TickOrigInv = CStr(lo_item2("TickOrigInv"))
                    puData.ProductName = CStr(lo_item2("TickProdName"))
                End If

            Case "PAYAMT"
                puData.ReCheckID = CStr(lo_item("ReCheckId"))
                puData.TotalAmt = CStr(lo_item("TotalAmt"))
                puData.RealAmt = CStr(lo_item("RealAmt"))
                puData.DisAmt = CStr(lo_item("DisAmt"))
                puData.Remark = CStr(lo_item("ReMark"))
                'PayType的預設為:ReCheck、Refund、PayAmt(確認支付方式 將主要用在查詢)
                puData.PayType = CStr(lo_item("PayType"))
                puData.ProdClassNo = CStr(lo_item("ProdClassNo"))

                ' Only a ticket PAYAMT carries TickProdDetail. For example, a TickProdOffset of
                ' "12.5" is stored as TK_Amt "-12.5".
                If puData.isOrderTxn Then
                    '取出: 該筆資料內的TickProdDetail稅金, 成本, 優惠金額.  a>0時 表示消費者少付的金額, 顯示差額
                    lo_item2 = JsonConvert.DeserializeObject(Of JObject)(CStr(lo_item("TickProdDetail")))
                    puData.TK_Tax = CStr(lo_item2("TickProdTax"))
                    puData.TK_Cost = CStr(lo_item2("TickProdCost"))    'float xx.x
                    puData.TK_Amt = CStr(ValFS(CStr(lo_item2("TickProdOffset"))) * -1)   'float xx.xx
                    lo_item2 = JsonConvert.DeserializeObject(Of JObject)(CStr(lo_item("TickInfoDetail")))
                    puData.TickDisPeriodEnd = CStr(lo_item2("TickDisPeriodEnd")) 'String	3 可使用期限 民國年
                    If puData.TickDisPeriodEnd <> "" Then
                        ' The stated end date is pushed out by seven days and reformatted as
                        ' yyyy/MM/dd. Call_MPay compares this string with today's date.
                        Dim ldDate As Date = CVDate(puData.TickDisPeriodEnd).AddDays(7)
                        puData.TickDisPeriodEnd = FormatFS(ldDate, "yyyy/MM/dd")
                    End If
                End If

            Case "REFUND"
                ' RefundId is passed back to the caller in the REFUND success message.
                puData.RefundID = CStr(lo_item("RefundId"))
        End Select


        'Return State : 0000:授权成功
        'E007:与Alipay支付接口交互错误
        'E009:可抵扣金额不足，不可使用该票券
        'E011:该票券已失效
        'E150:查询信用卡令牌与安全校验码匹配失败

        MPay_Parse = puData.ReturnStatus

ExitPoint:
        On Error GoTo 0
        Exit Function
ErrorHandler:
        ErrorSave("MPay_Parse", "")
        Resume ExitPoint

    End Function
#End Region

End Class
