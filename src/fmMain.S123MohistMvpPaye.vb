Option Explicit On
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Net
Imports System.IO
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Security.AccessControl
Imports System.Security.Cryptography
Imports System.Security
Imports System.Text
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Web.HttpUtility
Imports System.Windows.Forms.Application
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters
Imports Newtonsoft.Json.Linq
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.Net.Sockets
Partial Public Class fmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Deserializes a reply whose status sits under "response" and turns errorCode into a
    ''' four-character code. Only when that code is "0000" does it copy result fields into puData,
    ''' choosing them by puData.TxnType, so the caller must set TxnType first. It returns the code;
    ''' after a parse error the handler logs and returns whatever ReturnCode holds by then.
    ''' </summary>
    Private Function Font_Parse(ByVal psMsg As String, ByRef puData As UDT_Font) As String
        On Error GoTo ErrHand
        Dim sResult As String = ""

        Dim O As JObject = JsonConvert.DeserializeObject(Of JObject)(psMsg)
        puData.ReturnCode = O("response")("errorCode")
        ' Short codes are padded numerically, so "5" goes through ValFS to 5 and becomes "0005".
        ' Longer codes keep their first four characters, so "00001" becomes "0000".
        If puData.ReturnCode.Length < 4 Then
            puData.ReturnCode = Format(ValFS(puData.ReturnCode), "0000")
        Else
            puData.ReturnCode = LeftFS(puData.ReturnCode, 4)
        End If
        puData.ReturnMsg = O("response")("msg")
        Dim bSuccess As Boolean = O("response")("success")
        ' Any code other than "0000" skips all result parsing, so the result fields in puData keep
        ' the values they had before the call.
        If puData.ReturnCode <> "0000" Then
            GoTo Exit_Sub
        End If

        Select Case puData.TxnType
            Case "stlogin"
                Dim lsDat As String = O("result")("accessToken")
                If lsDat <> "" Then
                    ' The token is saved with today's date in yyyyMMdd form in the "Font" settings
                    ' section. An empty token leaves both saved values unchanged.
                    putIni("Font", "AccessToken", lsDat)
                    putIni("Font", "TokenDate", Format(Now, "yyyyMMdd"))
                End If
            Case "redeemtk"
                puData.RedeemCode = O("result")("redeemCode")
                puData.SpecLegacyId = O("result")("specLegacyId")
                puData.RedeemSucessCount = O("result")("redeemSucessCount")
                puData.ProductId = O("result")("productId")
            Case "querypo"
                ' Only the first element of availableRedeemDataList is read and further entries
                ' are ignored. An empty list makes lsAry(0) throw, which jumps to ErrHand.
                Dim lsDat As String = O("result")("availableRedeemDataList").ToString
                Dim lsAry As JArray = JsonConvert.DeserializeObject(Of JArray)(lsDat)
                puData.RedeemMode = lsAry(0)("redeemMode")
                puData.ProductId = lsAry(0)("productId")
                puData.ProductSpecId = lsAry(0)("productSpecId")
                puData.BookingOrderId = lsAry(0)("bookingOrderId")
                puData.ProductOrderId = lsAry(0)("productOrderId")
                puData.AvailableQuantity = lsAry(0)("availableQuantity")
                puData.ExpiredDate = lsAry(0)("expiredDate")
                puData.ProductName = lsAry(0)("productName")
                puData.ProductSpecName = lsAry(0)("productSpecName")
                puData.SpecLegacyId = lsAry(0)("specLegacyId")
                puData.ProductNumber = lsAry(0)("productNumber")
            Case "report"
                Dim lsDat As String = O("result")("productOrderList").ToString
                Dim lsAry As JArray = JsonConvert.DeserializeObject(Of JArray)(lsDat)
                ' Each order in productOrderList overwrites the same puData fields, so afterwards
                ' puData holds the last order. Every order is also passed to WriteText as one
                ' comma-separated line for TKReport.txt under App.Path.
                For i = 0 To lsAry.Count - 1
                    puData.ProductId = lsAry(i)("productId")
                    puData.ProductOrderId = lsAry(i)("productOrderNo")
                    puData.ProductName = lsAry(i)("productName")
                    puData.ProductSpecName = lsAry(i)("productSpecName")
                    puData.SpecLegacyId = lsAry(i)("specLegacyId")
                    puData.ProductNumber = lsAry(i)("productNumber")
                    puData.UseDate = lsAry(i)("useDate")
                    puData.DeviceID = lsAry(i)("deviceId")
                    Dim sAns As String = puData.ProductId + "," + puData.ProductOrderId + "," + puData.ProductName + "," + puData.ProductSpecName + "," + puData.SpecLegacyId + "," + puData.ProductNumber + "," + puData.UseDate + "," + puData.DeviceID
                    WriteText(sAns, App.Path + "\TKReport.txt", Nothing)
                Next
        End Select

Exit_Sub:
        On Error Resume Next
        ' The normal path falls through to this label too, so the success and error exits both
        ' return ReturnCode through the function name.
        Font_Parse = puData.ReturnCode
        Exit Function
ErrHand:
        ErrorSave("Font_Parse", "")
        Resume Exit_Sub
    End Function
    ''' <summary>
    ''' Dispatches on the lower-cased, trimmed psMsgType; psMsgIn is a comma-separated list whose
    ''' positions depend on the type. "vipquery" makes two GET calls and returns member details in
    ''' psReturnMSG. "senddata" and "voidtxn" each build a JSON body and then share the single POST
    ''' and parse after the Select. The result is a four-character code from S123_Parse, or "9999"
    ''' for an unsupported type.
    ''' </summary>
    Private Function Call_S123(ByVal psMsgType As String, ByVal psMsgIn As String, ByRef psReturnMSG As String) As String
        On Error GoTo ErrHand
        Dim uData As UDT_S123 = Nothing
        uData.TxnType = psMsgType.ToLower.Trim
        ' Fields are read by position, so an input with too few fields for its type throws at the
        ' index. That routes to ErrHand, and the function returns Call_S123 as assigned so far.
        Dim laData() As String = Split(psMsgIn, ",")
        Dim sReq As String = ""
        Dim sEndPoint As String = ""
        Dim sAns As String = ""
        Dim sCode As String = ""
        Select Case uData.TxnType
            Case "vipquery"
                ' vipquery expects "keyword,keywordType", and the type is sent as keyword_type on
                ' the member lookup.
                Dim sMember As String = laData(0)
                uData.MemberIdType = laData(1)
                sEndPoint = "member/query"
                sReq = "keyword=" + sMember + "&keyword_type=" + uData.MemberIdType
                sAns = S123_Get(sEndPoint, sReq)
                sCode = S123_Parse(sAns, uData)
                If sCode <> "0000" Then
                    psReturnMSG = uData.ReturnMsg
                    Call_S123 = uData.ReturnCode
                    GoTo Exit_Sub
                End If
                ' Setting MemberIdType to "P" before the second call makes S123_Parse read
                ' "profit" instead of the members array. The member fields filled by the first
                ' call stay in uData.
                uData.MemberIdType = "P"
                sEndPoint = "profit/query"
                sReq = "card_id=" + uData.CardNumber
                sAns = S123_Get(sEndPoint, sReq)
                WriteLog("收到的資料:" & sAns)
                sCode = S123_Parse(sAns, uData)
                If sCode <> "0000" Then
                    psReturnMSG = uData.ReturnMsg
                    Call_S123 = uData.ReturnCode
                    GoTo Exit_Sub
                End If
                ' On success psReturnMSG is "memberId,cardNumber,mobile,name,profit".
                psReturnMSG = uData.MemberId + "," + uData.CardNumber + "," + uData.Mobile + "," + uData.Name + "," + uData.Profit
                Call_S123 = uData.ReturnCode
                GoTo Exit_Sub
            Case "senddata"
                ' senddata expects "cardNo,paidAmt,bonusDiscAmt,orderNo,termId,pointsDiscount".
                Dim sMsgType As String = "200"
                Dim sCardNo As String = laData(0)
                Dim sProcCode As String = "708070"
                Dim sPaidAmt As String = laData(1)
                Dim sBonuDiscAmt As String = laData(2)
                Dim sOrderNo As String = laData(3)
                Dim sLocalTime As String = Format(Now, "HHmmss")
                Dim sLocalDate As String = Format(Now, "yyyyMMdd")
                ' The retrieval reference is the yyMMdd part of today's date followed by the last
                ' six characters of the order number. For example, order "A0012345678" contributes
                ' "345678", giving a twelve-character reference.
                Dim sRetRefNo As String = RightFS(sLocalDate, 6) + RightFS(sOrderNo, 6)
                Dim sTermID As String = laData(4)
                Dim sMerchantID As String = getIni("S123", "Merchant")
                Dim lsPayInfo As String = "[]"
                Dim sSystem As String = getIni("S123", "System")
                Dim lsPdInfo As String = "[]"
                Dim sPostStatus As String = "N"
                Dim lsPtsDisAmt As String = laData(5)
                Dim liPtsDisAmt As Integer = 0
                ' A points value of zero or less sends redeem_rewards_points "0" and
                ' points_discounted "N". A positive value such as "150" sends "150" and "D".
                If ValFS(lsPtsDisAmt) <= 0 Then
                    lsPtsDisAmt = "N"
                Else
                    liPtsDisAmt = ValFS(lsPtsDisAmt)
                    lsPtsDisAmt = "D"
                End If
                ' Payment and product details are read verbatim from fixed files and spliced into
                ' the body without quoting, so their content must already be JSON arrays. When a
                ' file is missing, the value stays "[]".
                Dim lsFile As String = "C:\DRALETO\S123Pay.txt"
                If FileExists(lsFile) Then
                    Dim srFile As New StreamReader(lsFile, System.Text.Encoding.Default)
                    lsPayInfo = srFile.ReadToEnd
                    If lsPayInfo <> "" Then
                        lsPayInfo = lsPayInfo
                    End If
                    srFile.Close()
                End If
                lsFile = "C:\DRALETO\S123Product.txt"
                If FileExists(lsFile) Then
                    Dim srFile As New StreamReader(lsFile, System.Text.Encoding.Default)
                    lsPdInfo = srFile.ReadToEnd
                    If lsPdInfo <> "" Then
                        lsPdInfo = lsPdInfo
                    End If
                    srFile.Close()
                End If

                sEndPoint = "order/sell"
                ' The body is built by string concatenation. QuotDStr wraps each key and each
                ' scalar value, while payment_amount and product_info go in as raw JSON.
                sReq = "{" + QuotDStr("message_type") + ":" + QuotDStr(sMsgType) + "," + QuotDStr("member_card_no") + ":" + QuotDStr(sCardNo) + "," +
                    QuotDStr("processing_code") + ":" + QuotDStr(sProcCode) + "," +
                    QuotDStr("transaction_amount") + ":" + QuotDStr(sPaidAmt) + "," +
                    QuotDStr("bonus_points_discount_amount") + ":" + QuotDStr(sBonuDiscAmt) + "," +
                    QuotDStr("order_no") + ":" + QuotDStr(sOrderNo) + "," +
                    QuotDStr("local_time") + ":" + QuotDStr(sLocalTime) + "," +
                    QuotDStr("local_date") + ":" + QuotDStr(sLocalDate) + "," +
                    QuotDStr("retrieval_reference_number") + ":" + QuotDStr(sRetRefNo) + "," +
                    QuotDStr("terminal_id") + ":" + QuotDStr(sTermID) + "," +
                    QuotDStr("system") + ":" + QuotDStr(sSystem) + "," +
                    QuotDStr("payment_amount") + ":" + lsPayInfo + "," +
                    QuotDStr("redeem_rewards_points") + ":" + QuotDStr(CStr(liPtsDisAmt)) + "," +
                    QuotDStr("product_info") + ":" + lsPdInfo + "," +
                    QuotDStr("post_status") + ":" + QuotDStr(sPostStatus) + "," +
                    QuotDStr("points_discounted") + ":" + QuotDStr(lsPtsDisAmt) + "," +
                    QuotDStr("receiver") + ":" + "[{" + QuotDStr("address") + ":" + QuotDStr("八德路") + "}]}"
            ' voidtxn expects "cardNo,paidAmt,orderNo,txnDate,termId,deviceCode,pointsDiscount".
            ' Only the card number and amount sit in the same positions as for senddata.
            Case "voidtxn"
                Dim sOrderNo As String = laData(2)
                Dim sTxnDate As String = laData(3)
                Dim sMsgType As String = "200"
                Dim sCardNo As String = laData(0)
                Dim sProcCode As String = "727080"
                Dim sPaidAmt As String = laData(1)
                Dim sLocalTime As String = Format(Now, "HHmmss")
                Dim sLocalDate As String = Format(Now, "yyyyMMdd")
                ' Five order characters plus a trailing "9" keep the reference at twelve
                ' characters. It differs from a same-day sale reference unless the order number
                ' ends in 9.
                Dim sRetRefNo As String = RightFS(sLocalDate, 6) + RightFS(sOrderNo, 5) + "9"
                Dim sTermID As String = laData(4)
                Dim sMerchantID As String = getIni("S123", "Merchant")
                Dim lsPayInfo As String = "[]"
                Dim sSystem As String = getIni("S123", "System")
                Dim sDevCode As String = laData(5)
                ' The original transaction date is parsed with CVDate, so laData(3) must be a date
                ' string the current culture can read. sTranSerNo uses the same formula as the
                ' sale's retrieval reference, so it matches the reference a senddata call made for
                ' this order on that date.
                Dim sTranDate As String = Format(CVDate(sTxnDate), "yyyyMMdd")
                Dim sTranSerNo As String = RightFS(sTranDate, 6) + RightFS(sOrderNo, 6)
                Dim lsPtsDisAmt As String = laData(6)

                ' A refund reads only the payment file; no product info is sent.
                Dim lsFile As String = "C:\DRALETO\S123Pay.txt"
                If FileExists(lsFile) Then
                    Dim srFile As New StreamReader(lsFile, System.Text.Encoding.Default)
                    lsPayInfo = srFile.ReadToEnd
                    If lsPayInfo <> "" Then
                        lsPayInfo = lsPayInfo
                    End If
                    srFile.Close()
                End If
                sEndPoint = "order/refund"
                sReq = "{" + QuotDStr("message_type") + ":" + QuotDStr(sMsgType) + "," +
                    QuotDStr("card_number") + ":" + QuotDStr(sCardNo) + "," +
                    QuotDStr("processing_code") + ":" + QuotDStr(sProcCode) + "," +
                    QuotDStr("transaction_amount") + ":" + QuotDStr(sPaidAmt) + "," +
                    QuotDStr("local_time") + ":" + QuotDStr(sLocalTime) + "," +
                    QuotDStr("local_date") + ":" + QuotDStr(sLocalDate) + "," +
                    QuotDStr("retrieval_reference_number") + ":" + QuotDStr(sRetRefNo) + "," +
                    QuotDStr("terminal_id") + ":" + QuotDStr(sTermID) + "," +
                    QuotDStr("merchant_id") + ":" + QuotDStr(sMerchantID) + "," +
                    QuotDStr("payment_amount") + ":" + lsPayInfo + "," +
                    QuotDStr("system") + ":" + QuotDStr(sSystem) + "," +
                    QuotDStr("device_code") + ":" + QuotDStr(sDevCode) + "," +
                    QuotDStr("transaction_serial_number") + ":" + QuotDStr(sTranSerNo) + "," +
                    QuotDStr("transaction_date") + ":" + QuotDStr(sTranDate) + "," +
                    QuotDStr("points_discounted") + ":" + QuotDStr(lsPtsDisAmt) + "}"

            Case Else
                psReturnMSG = "不支援的交易:" + psMsgType
                Return "9999"
        End Select
        ' Only senddata and voidtxn reach this point, because vipquery and unsupported types
        ' return earlier. Any code other than "0000" replaces psReturnMSG with the code plus an
        ' error note, and a successful senddata gets a success note. A successful voidtxn leaves
        ' psReturnMSG as it was passed in.
        sAns = S123_Post(sEndPoint, sReq)
        WriteLog("收到的資料:" & sAns)
        sCode = S123_Parse(sAns, uData)
        If sCode <> "0000" Then
            psReturnMSG = sCode + ":系統錯誤"
        ElseIf uData.TxnType = "senddata" Then
            psReturnMSG = "執行成功"
        End If

        Return sCode

Exit_Sub:
        On Error Resume Next
        ' This exit is reached from the vipquery branches and, through Resume, from ErrHand.
        Return Call_S123
ErrHand:
        ErrorSave("Call_S123", "")
        Resume Exit_Sub
    End Function
    ''' <summary>
    ''' Builds the URL from the base, the StoreID setting, the endpoint and psSendMsg as the query
    ''' string, sends the Access_Token setting as a bearer token, and returns the raw body. Only a
    ''' 200 status has its body read, so another 2xx status gives back lsResData unchanged. Error
    ''' statuses make GetResponse throw into ErrHand, which returns sReturnCode as initialized.
    ''' </summary>
    Private Function S123_Get(ByVal psEndPoint As String, psSendMsg As String) As String
        On Error GoTo ErrHand
        Dim sReturnCode As String = ""
        Dim lsRec As String = ""

        Dim lsUrl As String = getIni("S123", "WebUrl")

        ' An empty WebUrl setting falls back to the built-in base. A configured base gets a
        ' trailing slash if it lacks one, so "host/v1" and "host/v1/" both yield
        ' "host/v1/store/endpoint".
        If lsUrl = "" Then
            lsUrl = "https://api.shop123.com.tw/v1/"
        Else
            If RightFS(lsUrl, 1) <> "/" Then
                lsUrl = lsUrl + "/"
            End If
        End If

        Dim lsStoreID As String = getIni("S123", "StoreID")
        lsUrl = lsUrl + lsStoreID + "/" + psEndPoint + "?" + psSendMsg
        Dim lsAccessToken As String = getIni("S123", "Access_Token")
        WriteLog("送出的網址:" & vbCrLf & lsUrl)

        ' The protocol is set process-wide on ServicePointManager, so it applies to every later
        ' connection in the process, not just this one.
        Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        Dim lsResData As String = ""
        Dim lsMsgIn As String = ""
        Dim oUri As New Uri(lsUrl)
        Dim loResponse As HttpWebResponse
        Dim oRequest1 As HttpWebRequest = TryCast(WebRequest.Create(lsUrl), HttpWebRequest)
        oRequest1.KeepAlive = True
        ' The GET waits at most 30000 ms; S123_Post sets no Timeout and uses the library default.
        oRequest1.Timeout = 30000
        oRequest1.Headers.Add("Authorization", "Bearer " + lsAccessToken)
        oRequest1.Method = "GET"

        loResponse = TryCast(oRequest1.GetResponse(), HttpWebResponse)
        If loResponse.StatusCode = HttpStatusCode.OK Then
            Dim stream As Stream
            stream = loResponse.GetResponseStream()
            Dim sr As New StreamReader(stream)
            lsResData = sr.ReadToEnd()
            sr.Close()
            stream.Close()
        End If

        loResponse.Close()
        oRequest1.Abort()

        lsMsgIn = lsResData
        WriteLog("收到的訊息:" & vbCrLf & lsMsgIn)
        lsRec = lsMsgIn
        ' The URL-decoded copy is only logged; the raw text is what is returned.
        WriteLog("訊息UrlDecode:" & vbCrLf & System.Web.HttpUtility.UrlDecode(lsMsgIn, Encoding.UTF8))
        Return lsRec

Exit_Sub:
        On Error Resume Next
        Return sReturnCode
ErrHand:
        ErrorSave("S123_Get", "")
        Resume Exit_Sub
    End Function
    ''' <summary>
    ''' Works like S123_Get, but sends psSendMsg as a UTF-8 request body to the endpoint URL with no
    ''' query string. It reads only a 200 reply, and error statuses go to ErrHand the same way.
    ''' </summary>
    Private Function S123_Post(ByVal psEndPoint As String, psSendMsg As String) As String
        On Error GoTo ErrHand
        Dim sReturnCode As String = ""
        Dim lsRec As String = ""

        Dim lsUrl As String = getIni("S123", "WebUrl")

        If lsUrl = "" Then
            lsUrl = "https://api.shop123.com.tw/v1/"
        Else
            If RightFS(lsUrl, 1) <> "/" Then
                lsUrl = lsUrl + "/"
            End If
        End If

        Dim lsStoreID As String = getIni("S123", "StoreID")
        lsUrl = lsUrl + lsStoreID + "/" + psEndPoint
        Dim lsAccessToken As String = getIni("S123", "Access_Token")
        WriteLog("送出的網址:" & vbCrLf & lsUrl)

        Dim lsReqTmp As String = psSendMsg
        Dim lsRequest As Byte() = System.Text.Encoding.UTF8.GetBytes(lsReqTmp)
        WriteLog("送出的資料:" & vbCrLf & lsReqTmp)

        Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        Dim lsResData As String = ""
        Dim lsMsgIn As String = ""
        Dim oUri As New Uri(lsUrl)
        Dim loResponse As HttpWebResponse
        Dim oRequest2 As HttpWebRequest = TryCast(WebRequest.Create(lsUrl), HttpWebRequest)
        oRequest2.KeepAlive = True
        oRequest2.Headers.Add("Authorization", "Bearer " + lsAccessToken)
        oRequest2.Method = "POST"

        ' The body is written and the stream closed before GetResponse, so the request is complete
        ' when the reply is requested.
        Dim oStream As Stream = oRequest2.GetRequestStream()
        oStream.Write(lsRequest, 0, lsRequest.Length)
        oStream.Flush()
        oStream.Close()

        loResponse = TryCast(oRequest2.GetResponse(), HttpWebResponse)
        If loResponse.StatusCode = HttpStatusCode.OK Then
            Dim stream As Stream
            stream = loResponse.GetResponseStream()
            Dim sr As New StreamReader(stream)
            lsResData = sr.ReadToEnd()
            sr.Close()
            stream.Close()
        End If

        loResponse.Close()
        oRequest2.Abort()

        lsMsgIn = lsResData
        WriteLog("收到的訊息:" & vbCrLf & lsMsgIn)
        lsRec = lsMsgIn
        Return lsRec

Exit_Sub:
        On Error Resume Next
        Return sReturnCode
ErrHand:
        ErrorSave("S123_Post", "")
        Resume Exit_Sub
    End Function
    ''' <summary>
    ''' Reads the top-level "code" and "message". Short codes are left-padded with zeros ("5"
    ''' becomes "0005"), and longer codes keep their last four characters ("10001" becomes "0001").
    ''' Font_Parse, by contrast, keeps the first four. Only a "0000" reply goes on to field
    ''' extraction.
    ''' </summary>
    Private Function S123_Parse(ByVal psMsg As String, ByRef pData As UDT_S123) As String
        On Error GoTo ErrHand
        Dim sResult As String = ""

        Dim O As JObject = JsonConvert.DeserializeObject(Of JObject)(psMsg)
        pData.ReturnCode = O("code")
        pData.ReturnMsg = O("message")
        If pData.ReturnCode.Length < 4 Then
            pData.ReturnCode = New String("0"c, 4 - pData.ReturnCode.Length) + pData.ReturnCode
        Else
            pData.ReturnCode = RightFS(pData.ReturnCode, 4)
        End If

        If pData.ReturnCode <> "0000" Then
            sResult = pData.ReturnCode
            GoTo Exit_Sub
        End If

        ' Only vipquery replies have fields extracted; other types use just the code and message.
        ' MemberIdType "P" selects profit, otherwise the first entry of "members" is taken. An
        ' empty array throws into ErrHand before sResult gets the code, so the caller does not see
        ' "0000" and treats the call as failed.
        If pData.TxnType = "vipquery" Then
            If pData.MemberIdType = "P" Then
                pData.Profit = O("profit")
            Else
                Dim lsAry As JArray = O("members")
                pData.Name = lsAry(0)("name")
                pData.CardNumber = lsAry(0)("card_number")
                pData.Mobile = lsAry(0)("mobile")
                pData.MemberId = lsAry(0)("member_id")
            End If
        End If

        sResult = pData.ReturnCode
Exit_Sub:
        On Error Resume Next
        Return sResult
ErrHand:
        ErrorSave("S123_Parse", "")
        Resume Exit_Sub
    End Function
    ''' <summary>
    ''' Queries a ticket code and, if it is usable, posts a second "Used" request to the same URL to
    ''' redeem it. psMsgIn is "ticketCode[,user]", and psMsgType is not read. It returns the second
    ''' reply's code or the code of a failed query; after an error it returns "XXXX".
    ''' </summary>
    Private Function Call_MohistMVP(ByVal psMsgType As String, ByVal psMsgIn As String, ByRef psReturnMSG As String) As String
        On Error GoTo ErrHand
        Dim RetX As String = "XXXX"
        Dim sCommand As String = ""
        Dim lsMsg As String = ""
        Dim lsAns As String = ""
        Dim sPltFormID As String = getIni("MVPTK", "PlatFormID")
        Dim sIdentity As String = getIni("MVPTK", "Identity")
        Dim sUrl As String = getIni("MVPTK", "WEBURL")
        Dim laData() As String = Split(psMsgIn, ",")
        ' Empty settings fall back to built-in values for the platform ID, the identity and the
        ' URL.
        If sPltFormID = "" Then
            sPltFormID = "YOUR_PLATFORM_ID"
        End If
        If sIdentity = "" Then
            sIdentity = "AAA@@staff01"
        End If
        If sUrl = "" Then
            sUrl = "http://www.mohist.com.tw/DS_config/SupMarket/QueryTicket.php"
        End If

        ' The identity must contain "@@". If it does not, the second input field is appended after
        ' "@@", or "User" when there is no such field. For example, identity "SHOP" with input
        ' "T123,clerk1" gives "SHOP@@clerk1".
        If InStr(sIdentity, "@@") = 0 Then
            If UBound(laData) >= 1 Then
                sIdentity = sIdentity + "@@" + laData(1)
            Else
                sIdentity = sIdentity + "@@User"
            End If
        End If

        sCommand = DQuotStr("PlatFormID") + ":" + DQuotStr(sPltFormID)
        sCommand = sCommand + "," + DQuotStr("Module") + ":" + DQuotStr("Query")
        sCommand = sCommand + "," + DQuotStr("Identity") + ":" + DQuotStr(sIdentity)
        sCommand = sCommand + "," + DQuotStr("TickCode") + ":" + DQuotStr(laData(0))

        lsMsg = "{" + sCommand + "}"

        WriteLog("**********")
        WriteLog("SendMsg =" & lsMsg)
        lsAns = MohistMVP_Post(sUrl, lsMsg)
        WriteLog("ReturnMsg =" & lsAns)

        ' Both replies are parsed into the same uData. The second parse overwrites the code and
        ' message, and it overwrites the ticket fields only when that reply carries TickInfo.
        Dim uData As UDT_MohistMVP = Nothing

        MohistMVP_Parse(lsAns, uData)
        Dim dLastValidDate As Date
        ' A "0002" reply with an end date is treated as "0000" while today is no later than seven
        ' days after ProdSpecialE. A ticket ending on day D is therefore still redeemed through
        ' D+7. A date CVDate cannot parse throws into ErrHand, and the function returns "XXXX".
        If uData.ReturnCode = "0002" And Not String.IsNullOrEmpty(uData.ProdSpecialE) Then
            dLastValidDate = CVDate(uData.ProdSpecialE)
            dLastValidDate = dLastValidDate.AddDays(7)
            If Date.Today <= dLastValidDate Then
                uData.ReturnCode = "0000"
            End If
        End If
        ' Only "0000" (including the grace case above) and "0003" go on to redemption; any other
        ' code returns the query's message.
        If uData.ReturnCode <> "0000" And uData.ReturnCode <> "0003" Then
            psReturnMSG = uData.ReturnMsg
            Return uData.ReturnCode
        End If

        sCommand = DQuotStr("PlatFormID") + ":" + DQuotStr(sPltFormID)
        sCommand = sCommand + "," + DQuotStr("Module") + ":" + DQuotStr("Used")
        sCommand = sCommand + "," + DQuotStr("Identity") + ":" + DQuotStr(sIdentity)
        sCommand = sCommand + "," + DQuotStr("TickCode") + ":" + DQuotStr(laData(0))

        lsMsg = "{" + sCommand + "}"

        WriteLog("SendMsg =" & lsMsg)
        lsAns = MohistMVP_Post(sUrl, lsMsg)
        WriteLog("ReturnMsg =" & lsAns)
        MohistMVP_Parse(lsAns, uData)

        ' After the Used call, "0000", "0002" and "0003" return "prodName,price". These values
        ' come from the query reply when the second reply has no TickInfo.
        Select Case uData.ReturnCode
            Case "0000", "0002", "0003"
                psReturnMSG = uData.ProdName + "," + uData.Price
                Return uData.ReturnCode
            Case Else
                psReturnMSG = uData.ReturnMsg
                Return uData.ReturnCode
        End Select

Exit_Sub:
        On Error Resume Next
        Return RetX
ErrHand:
        ErrorSave("Call_MohistMVP", "")
        Resume Exit_Sub
    End Function
    ''' <summary>
    ''' Posts psSendMsg as UTF-8 JSON to the full URL in psEndPoint, bypassing any proxy, and reads
    ''' the whole reply as UTF-8. Error statuses make GetResponse throw into ErrHand, which returns
    ''' the function value as assigned by then.
    ''' </summary>
    Private Function MohistMVP_Post(ByVal psEndPoint As String, psSendMsg As String) As String
        On Error GoTo ErrHand
        Dim lsResult As String = ""
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        Dim loWebRequest As WebRequest = WebRequest.Create(psEndPoint)
        loWebRequest.Method = "POST"

        Dim lbPostBuffer() As Byte = System.Text.Encoding.UTF8.GetBytes(psSendMsg)
        loWebRequest.ContentType = "application/json"

        loWebRequest.Proxy = Nothing

        ' ContentLength has to be set before GetRequestStream is called, and it must equal the
        ' number of bytes written.
        loWebRequest.ContentLength = lbPostBuffer.Length
        Dim loPostStream As System.IO.Stream

        loPostStream = loWebRequest.GetRequestStream()
        loPostStream.Write(lbPostBuffer, 0, lbPostBuffer.Length)
        loPostStream.Close()

        Dim loWebResponse As System.Net.WebResponse
        loWebResponse = loWebRequest.GetResponse()
        ' The status description is only written to the console.
        Console.WriteLine(CType(loWebResponse, System.Net.HttpWebResponse).StatusDescription)

        Dim loResponseStream As System.IO.Stream = loWebResponse.GetResponseStream()
        Dim loResponseReader As StreamReader = New StreamReader(loResponseStream, System.Text.Encoding.UTF8)

        lsResult = loResponseReader.ReadToEnd
        loResponseReader.Close()
        loWebResponse.Close()
        Return lsResult
Exit_Sub:
        On Error Resume Next
        Return MohistMVP_Post
ErrHand:
        ErrorSave("MohistMVP_Post", "")
        Resume Exit_Sub
    End Function
    ''' <summary>
    ''' psMsg is taken ByRef but never changed. The return value is the reply's ReturnCode, and
    ''' callers read the fields set in pData.
    ''' </summary>
    Private Function MohistMVP_Parse(ByRef psMsg As String, ByRef pData As UDT_MohistMVP) As String
        On Error GoTo ErrHand
        Dim sResult As String = ""

        Dim O As JObject = JsonConvert.DeserializeObject(Of JObject)(psMsg)
        pData.ReturnCode = O("ReturnCode")
        pData.ReturnMsg = O("ReturnMsg")
        ' If a reply has no TickInfo, ToString on the missing token throws and the handler returns
        ' sResult before it is assigned. ReturnCode and ReturnMsg are already set in pData by
        ' then, and those are what Call_MohistMVP reads.
        If O("TickInfo").ToString <> "" Then
            pData.ProdName = O("TickInfo")("ProdName")
            pData.Price = O("TickInfo")("TickUnitAmt")
            pData.Status = O("TickInfo")("TickStatus")
            pData.ProdSpecialS = O("TickInfo")("ProdSpecialS")
            pData.ProdSpecialE = O("TickInfo")("ProdSpecialE")
        End If
        sResult = pData.ReturnCode
Exit_Sub:
        On Error Resume Next
        Return sResult
ErrHand:
        ErrorSave("MohistMVP_Parse", "")
        Resume Exit_Sub
    End Function
    ''' <summary>
    ''' Builds a fixed-layout text message made of msTKAPID, a six-character function field, "00",
    ''' then psMsgIn. The known types map to fixed six-character words, with "QUERY" padded by a
    ''' space; other types are sized to six characters by FixLenLeft. The reply's first four
    ''' characters are the code and the rest goes to psReturnMSG, so "0000OK" gives code "0000" and
    ''' message "OK".
    ''' </summary>
    Private Function Call_PAYE(ByVal psMsgType As String, ByVal psMsgIn As String, ByRef psReturnMSG As String) As String
        On Error GoTo ErrHand
        Dim lsMsg As String = ""
        Dim lsAns As String = ""
        Dim sCode As String
        Select Case psMsgType.Trim.ToUpper
            Case "REDEEM"
                lsMsg = msTKAPID + "REDEEM00" + psMsgIn
            Case "REFUND"
                lsMsg = msTKAPID + "REFUND00" + psMsgIn
            Case "QUERY"
                lsMsg = msTKAPID + "QUERY 00" + psMsgIn
            Case "QUERYR"
                lsMsg = msTKAPID + "QUERYR00" + psMsgIn
            Case Else
                lsMsg = msTKAPID + FixLenLeft(psMsgType, 6) + "00" + psMsgIn
        End Select

        WriteLog(lsMsg)
        lsAns = PAYE_Post(lsMsg)
        WriteLog(lsAns)
        sCode = LeftFS(lsAns, 4)
        ' Mid is 1-based, so position 5 starts right after the four-character code.
        psReturnMSG = Mid(lsAns, 5)
        Return sCode

Exit_Sub:
        On Error Resume Next
        Return Call_PAYE
ErrHand:
        ErrorSave("Call_PAYE", "")
        Resume Exit_Sub
    End Function
    ''' <summary>
    ''' Connects over TCP to the HostIP and Port in the "PAYE" settings, exchanges one message
    ''' through SockSendRecv, and returns the reply from character 11 on, dropping the first ten. A
    ''' failed connect or exchange returns "99XX" plus a text, so the four-character split in
    ''' Call_PAYE yields code "99XX". The function has no error handler, so exceptions propagate to
    ''' Call_PAYE's ErrHand and skip the Close call.
    ''' </summary>
    Private Function PAYE_Post(ByVal psSendMsg As String) As String
        Dim Sock1 As New System.Net.Sockets.TcpClient
        Dim sPort As String = getIni("PAYE", "Port")
        Dim sIP As String = getIni("PAYE", "HostIP")
        Dim sRcvDat As String = ""
        Dim oStream As NetworkStream
        If Not SockConnect(Sock1, sIP, sPort, sRcvDat, 60) Then
            PAYE_Post = "99XX" + _T("無法連線到雲服務", "")
        Else
            oStream = Sock1.GetStream()
            If Not SockSendRecv(oStream, psSendMsg, sRcvDat, "N", 92) Then
                PAYE_Post = "99XX" + _T("Send Error", "")
            Else
                PAYE_Post = Mid(sRcvDat, 11)
            End If
        End If
        ' The socket is closed after success or a reported failure alike.
        Sock1.Close()
    End Function
End Class
