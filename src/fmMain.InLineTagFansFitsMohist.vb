' Bridges POS requests to four external HTTP services. Each Call_ function reads its settings with
' getIni, splits the comma-separated psMsgIn into positional fields and builds a request body by
' string concatenation. It then sends that body through a service-specific post or get helper and
' turns the reply into a return code string, with a message passed back through psReturnMSG. They
' share the form field msTKWebURL, which each call overwrites with its own base URL. A runtime
' error anywhere jumps to a handler that logs through ErrorSave and leaves the function value as
' whatever was assigned before the error.
Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System.Text
Imports System.Net
Imports System.IO
Imports System.Web
Imports Newtonsoft
Imports Newtonsoft.Json

Partial Public Class fmMain
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Sends a table change or a checkout to an ordering service. For "chgtable" psMsgIn is
    ''' "oldTable,newTable"; otherwise it is "table,orderId,taxId,amount". Returns "0000" when
    ''' Inline_Post reports success, "9999" when it does not, and "9900" when the items file is
    ''' missing. If a runtime error such as too few fields reaches the handler, it returns Nothing.
    ''' psReturnMSG is set only on the missing-file path.
    ''' </summary>
    Private Function Call_InLine(ByVal psMsgType As String, ByVal psMsgIn As String, ByRef psReturnMSG As String) As String
        On Error GoTo ErrorHandler
        Dim sParameters As String = ""

        ' Fields are positional; a missing one makes lsData(n) raise, which jumps to ErrorHandler.
        Dim lsData() As String = Split(psMsgIn, ",")
        Dim sCompanyID, sBranchID, sEndPoint As String

        msTKWebURL = getIni("InLine", "WEBURL")
        WriteLog("web url = " & msTKWebURL)
        ' Guarantees one separator before the company ID, so a base ending in "api" becomes
        ' "api/".
        If RightFS(msTKWebURL, 1) <> "/" Then msTKWebURL &= "/"        'set end / 
        sCompanyID = getIni("InLine", "CompanyID")
        sBranchID = getIni("InLine", "BranchID")
        ' Lower-casing makes the match case-insensitive, and every type other than "chgtable" is
        ' handled as a checkout.
        Select Case psMsgType.ToLower
            Case "chgtable"
                Dim sTableID As String = lsData(0)
                Dim sNewTableID As String = lsData(1)
                ' Example: base "x/", company "C1", branch "B2" and psMsgIn "T01,T05" give
                ' endpoint "x/C1/B2/T01/tables" and body {"tables": [{"name":"T05"}]}.
                sEndPoint = msTKWebURL + sCompanyID + "/" + sBranchID + "/" + sTableID + "/tables"
                WriteLog("endpoint= " & sEndPoint)

                sParameters = "{"
                sParameters &= DQuotStr("tables") & ": [{"
                sParameters &= DQuotStr("name") & ":" & DQuotStr(sNewTableID)
                sParameters &= "}]"
                sParameters &= "}"
                sParameters = sParameters.Replace(vbCrLf, "")
                WriteLog(sParameters)
            Case Else
                Dim sTableID As String = lsData(0)
                Dim sOrderID As String = lsData(1)
                Dim sTaxID As String = lsData(2)
                Dim sAmount As String = lsData(3)

                ' The items file is read whole and spliced unchanged inside the "items" array, so
                ' it must already hold JSON objects separated by commas.
                Dim sFilename As String = "C:\DRALETO\CheckD.txt"
                If Not FileExists(sFilename) Then
                    psReturnMSG = sFilename & "不存在"
                    Return "9900"
                End If
                Dim objr As New StreamReader(sFilename, Encoding.Default)
                Dim sFileData As String = objr.ReadToEnd
                objr.Close()


                sEndPoint = msTKWebURL + sCompanyID + "/" + sBranchID + "/" + sTableID + "/checkout"
                WriteLog("endpoint= " & sEndPoint)

                sParameters = "{"
                sParameters &= DQuotStr("order") & ": {"
                sParameters &= DQuotStr("id") & ":" & DQuotStr(sOrderID) & ","
                sParameters &= DQuotStr("taxId") & ":" & DQuotStr(sTaxID) & ","
                ' The amount is written without quotes, so the field must already be a JSON
                ' number; "500" gives "amount":500.
                sParameters &= DQuotStr("amount") & ":" & sAmount & ","
                sParameters &= DQuotStr("discount") & ":false,"
                sParameters &= DQuotStr("items") & ": ["
                sParameters &= sFileData
                sParameters &= "]"
                sParameters &= "},"
                sParameters &= DQuotStr("patronLeft") & ":true "
                sParameters &= "}"
                ' Removing CR/LF pairs flattens line breaks that came in with the items file.
                sParameters = sParameters.Replace(vbCrLf, "")
                WriteLog(sParameters)
        End Select

        ' Only the Boolean from Inline_Post decides the code; the reply body is not examined here.
        If Inline_Post(sEndPoint, sParameters) Then
            WriteLog("交易成功")
            Return "0000"
        Else
            WriteLog("交易失敗")
            Return "9999"
        End If

ExitHandler:
        On Error Resume Next
        Exit Function
ErrorHandler:
        ErrorSave("Call_InLine", "")
        GoTo ExitHandler
        Resume Next
    End Function
    ''' <summary>
    ''' Talks to a points and coupon service whose base URL falls back to a built-in host when the
    ''' WEBURL setting is empty. Supported types, matched case-insensitively, are qrypoint,
    ''' rdmpoint, senddata, redeem and custdata; any other returns "9901". "9900" means either an
    ''' empty reply or a missing items file.
    ''' </summary>
    Private Function Call_TagFans(ByVal psMsgType As String, ByVal psMsgIn As String, ByRef psReturnMSG As String) As String
        'v1.0.0 串接 TagFans 
        '2017-06-18 
        '一.要適應測試主機與正式主機的設定
        '   BK3 \ TagFans \WEBURL
        On Error GoTo ERR_HANDLE
        Dim sParameters As String = ""
        Dim sResponse As String = ""
        Dim lsData() As String = Split(psMsgIn, ",")
        msTKWebURL = getIni("TagFans", "WEBURL")
        If msTKWebURL = "" Then msTKWebURL = "http://dxc.tagfans.com/debugMighty"          '2017-10-5
        Dim sACCESS_TOKEN As String = getIni("TagFans", "ACCESS_TOKEN")
        Dim sGID As String = getIni("TagFans", "GID")
        Dim sNoteID As String = getIni("TagFans", "noteid")
        Dim sSTID As String = getIni("TagFans", "stid")
        Dim sUID As String = getIni("TagFans", "uid")
        Dim sDescription As String = getIni("TagFans", "description")
        Dim sSTName As String = getIni("TagFans", "stname")
        Dim sEndPoint As String = "sendDB"      '2017-04-11 default set for sendDB
        ' senddata and custdata post to this bare base URL; redeem replaces it with sub-paths
        ' below.
        sEndPoint = msTKWebURL & ""

        '一. Login 取得UID與Token
        Dim uTF As New UDT_OCARD
        ' Redeem needs a login first. The key and secret are posted to "/auth", and the redeem
        ' parser fills uTF, whose UID and Token the redeem request below reuses.
        If psMsgType.ToLower = "redeem" Then
            uTF.MsgType = "auth"
            msTKUserID = getIni("TagFans", "TKUserID")
            msTKUserPWD = getIni("TagFans", "TKUserPWD")
            sEndPoint = msTKWebURL & "/auth"     '2017-10-6

            sParameters = "{"
            sParameters &= DQuotStr("key") & ":" & DQuotStr(msTKUserID) & ","
            sParameters &= DQuotStr("secret") & ":" & DQuotStr(msTKUserPWD) & "}"
            ' The body is logged with the secret replaced by asterisks.
            WriteLog(Replace(sParameters, msTKUserPWD, "***"))

            sResponse = TagFans_Post(sEndPoint, sParameters)
            WriteLog(sResponse)
            TagFans_Redeem_Parse(sResponse, uTF)
            ' An empty auth reply stops the redeem with "0099" before any redeem request is sent.
            If sResponse = "" Then
                psReturnMSG = "未收到票券系統核銷結果,請至OCARD票券查詢"
                Return "0099"
            End If

            ' The token is also kept in the application's registry settings through SaveSetting.
            SaveSetting("BK3", "TagFans", "TOKEN", uTF.Token)
        End If

        Select Case psMsgType.ToLower
            Case "qrypoint"     '查詢點數
                ' GET call with the query string built inline; lsData(0) is the phone number, and
                ' the access token rides in the query string.
                sParameters = "fun=getWallet&summaryOnly=true&___accessToken=" & sACCESS_TOKEN & "&$gid=" & sGID & "&$phone=" & lsData(0)
                WriteLog(Replace(sParameters, sACCESS_TOKEN, "***"))
                sResponse = TagFans_Get(sParameters)
                WriteLog("回傳值:" & sResponse)

                psReturnMSG = ""
                If sResponse = "" Then
                    psReturnMSG = "拿不到伺服器回傳的訊息"
                    Return "9900"
                End If

                ' Any reply containing the substring "error" counts as a failure: a
                ' member-not-found text inside it gives "0001", anything else "0999".
                If InStr(sResponse, "error") > 0 Then       'error
                    If InStr(sResponse, "member not exist") > 0 Then
                        psReturnMSG = "會員資料不存在"
                        Return "0001"
                    Else
                        psReturnMSG = "伺服器發生錯誤"
                        Return "0999"
                    End If
                Else                                        'correct
                    ' On success the JSON reply is deserialized and returned as
                    ' "point,amountPoint".
                    Dim uTFR As TagFans_Point_Respose = Newtonsoft.Json.JsonConvert.DeserializeObject(Of TagFans_Point_Respose)(sResponse)
                    psReturnMSG = uTFR.Point & "," & uTFR.Amount_Point
                    Return "0000"
                End If

            Case "rdmpoint"     '點數兌換
                ' psMsgIn is "phone,orderId,points,amount".
                sParameters = "fun=setWallet&orderId=" & lsData(1) & "&___accessToken=" & sACCESS_TOKEN & "&$gid=" & sGID & "&$phone=" & lsData(0) & "&points=" & lsData(2) & "&amount=" & lsData(3)
                WriteLog(Replace(sParameters, sACCESS_TOKEN, "***"))
                sResponse = TagFans_Get(sParameters)
                WriteLog("回傳值:" & sResponse)

                psReturnMSG = ""
                If sResponse = "" Then
                    psReturnMSG = "拿不到伺服器回傳的訊息"
                    Return "9900"
                End If

                If InStr(sResponse, "error") > 0 Then       'error
                    If InStr(sResponse, "member not exist") > 0 Then
                        psReturnMSG = "會員資料不存在"
                        Return "0001"
                    ElseIf InStr(sResponse, "no ID") <> 0 Then
                        psReturnMSG = "電話錯誤"
                        Return "0002"
                    Else
                        psReturnMSG = "伺服器發生錯誤"
                        Return "0999"
                    End If
                Else                                        'correct
                    ' Success returns "id,point,count" from the deserialized reply.
                    Dim uTFR As TagFans_Redeem_Respose = Newtonsoft.Json.JsonConvert.DeserializeObject(Of TagFans_Redeem_Respose)(sResponse)
                    psReturnMSG = uTFR.ID & "," & uTFR.Point & "," & uTFR.Count
                    Return "0000"
                End If

            Case "senddata"        '上傳資料
                ' psMsgIn is "orderTime,orderNumber,reserveTime,phone"; both times must be
                ' accepted by CVDate, or the handler is reached.
                Dim sOrderTime As String = lsData(0)
                Dim sOrderNumber As String = lsData(1)
                Dim sReserveTime As String = lsData(2)
                Dim sPhone As String = lsData(3)    '用戶電話

                '  上傳資料規格 
                Dim sFilename As String = "C:\DRALETO\CheckD.txt"
                If Not FileExists(sFilename) Then
                    psReturnMSG = sFilename & "不存在"
                    Return "9900"
                End If
                Dim objr As New StreamReader(sFilename, Encoding.Default)
                Dim sFileData As String = objr.ReadToEnd
                objr.Close()
                ' Line breaks are stripped from the file before it is spliced into the "items"
                ' array, which must receive comma-separated JSON objects.
                sFileData = Replace(sFileData, vbCrLf, "")

                ' Timestamps are sent as milliseconds since the Unix epoch. Eight hours are
                ' subtracted from each local reading first, so a reading taken in a zone eight
                ' hours ahead of UTC becomes UTC. For example, a local 08:00:01 on the epoch day
                ' gives 1000.
                Dim uNrmTime As New DateTime(1970, 1, 1, 0, 0, 0)
                Dim dCurTime As DateTime = Now.AddHours(-8)
                Dim dNmt As DateTime = CVDate(sOrderTime).AddHours(-8)
                Dim dNrt As DateTime = CVDate(sReserveTime).AddHours(-8)
                sParameters = "{"       'root
                sParameters &= DQuotStr("description") & ":" & DQuotStr(sDescription) & ","
                ' uid, noteId and stid are inserted without quotes, so their ini values must be
                ' JSON numbers.
                sParameters &= DQuotStr("uid") & ":" & sUID & ","
                sParameters &= DQuotStr("message") & ":" & DQuotStr("") & ","
                sParameters &= DQuotStr("time") & ":" & dCurTime.Subtract(uNrmTime).TotalMilliseconds.ToString(0) & ","
                sParameters &= DQuotStr("Phone") & ":" & DQuotStr(sPhone) & ","
                sParameters &= DQuotStr("noteId") & ":" & sNoteID & ","             '2017-03-06 add
                sParameters &= DQuotStr("stid") & ":" & sSTID & ","                 '2017-03-06 add
                sParameters &= DQuotStr("STName") & ":" & DQuotStr(sSTName) & ","   '2017-03-06 add
                sParameters &= DQuotStr("content") & ":{"
                sParameters &= DQuotStr("mtime") & ":" & dNmt.Subtract(uNrmTime).TotalMilliseconds.ToString(0) & ","
                sParameters &= DQuotStr("reserve_time") & ":" & dNrt.Subtract(uNrmTime).TotalMilliseconds.ToString(0) & ","
                sParameters &= DQuotStr("parameters") & ":{"
                sParameters &= DQuotStr("context") & ":{"
                sParameters &= DQuotStr("items") & ":["
                sParameters &= sFileData
                sParameters &= "]"
                sParameters &= "}"
                sParameters &= "}"
                sParameters &= "},"
                sParameters &= DQuotStr("orderNumber") & ":" & DQuotStr(sOrderNumber) & ","
                ' Here the access token travels inside the JSON body rather than in a query
                ' string.
                sParameters &= DQuotStr("___accessToken") & ":" & DQuotStr(sACCESS_TOKEN) & ","
                sParameters &= DQuotStr("gid") & ":" & DQuotStr(sGID)
                sParameters &= "}"
                WriteLog(Replace(sParameters, sACCESS_TOKEN, "***"))
                sResponse = TagFans_Post(sEndPoint, sParameters)
                WriteLog("回傳值:" & sResponse)

                psReturnMSG = ""
                If sResponse = "" Then
                    psReturnMSG = "拿不到伺服器回傳的訊息"
                    Return "9900"
                End If

                ' Success is detected by the key "id" in the reply. Both a missing member and any
                ' other reply return "0001".
                If InStr(sResponse, """id""") > 0 Then       'correct
                    If InStr(sResponse, "member not exist") > 0 Then
                        psReturnMSG = "會員資料不存在"
                        Return "0001"
                    Else
                        Return "0000"
                    End If
                Else                                        'error
                    psReturnMSG = "伺服器發生錯誤"
                    Return "0001"
                End If

                'v1.0.0.3
            Case "redeem"
                ' uTF already holds the UID and token from the auth step above.
                uTF.MsgType = "redeem"
                lsData = Split(psMsgIn, ",")

                sEndPoint = "redeem"
                sEndPoint = msTKWebURL & "/" & sEndPoint

                sParameters = "{"
                sParameters &= DQuotStr("uid") & ":" & DQuotStr(uTF.UID) & ","
                sParameters &= DQuotStr("token") & ":" & DQuotStr(uTF.Token) & ","
                sParameters &= DQuotStr("code") & ":" & DQuotStr(lsData(0)) & ","
                ' psMsgIn is "code,count"; count is unquoted and must be numeric.
                sParameters &= DQuotStr("count") & ":" & lsData(1) & ","
                sParameters &= DQuotStr("stid") & ":" & sSTID
                sParameters &= "}"
                WriteLog(sParameters)
                sResponse = TagFans_Post(sEndPoint, sParameters)
                WriteLog(sResponse)
                If sResponse = "" Then
                    psReturnMSG = "拿不到伺服器回傳的訊息"
                    Return "9900"
                End If

                ' The parser sets uTF.ReturnCode, which is returned as is. The message joins POS
                ' code, transaction points, total points, mobile and id with commas.
                TagFans_Redeem_Parse(sResponse, uTF)
                uTF.ReturnMsg = uTF.POS_Code & "," & uTF.TxnPoint & "," & uTF.TotalPoint & "," & uTF.Mobile & "," & uTF.id
                psReturnMSG = uTF.ReturnMsg
                Return uTF.ReturnCode

            Case "custdata"      '顧客資料上傳

                sParameters = "{"       'root
                sParameters &= DQuotStr("description") & ":" & DQuotStr(sDescription) & ","
                ' The whole psMsgIn is sent as the phone number, without splitting.
                sParameters &= DQuotStr("Phone") & ":" & DQuotStr(psMsgIn) & ","
                sParameters &= DQuotStr("___accessToken") & ":" & DQuotStr(sACCESS_TOKEN) & ","
                sParameters &= DQuotStr("gid") & ":" & DQuotStr(sGID)
                sParameters &= "}"
                WriteLog(Replace(sParameters, sACCESS_TOKEN, "***"))
                sResponse = TagFans_Post(sEndPoint, sParameters)
                WriteLog("回傳值:" & sResponse)

                If sResponse = "" Then
                    psReturnMSG = "拿不到伺服器回傳的訊息"
                    Return "9900"
                End If

                If InStr(sResponse, "member not exist") > 0 Then
                    psReturnMSG = "會員資料不存在"
                    Return "0001"
                Else
                    ' Any reply without the member-not-found text returns "0000" with whatever the
                    ' generic parser extracts.
                    psReturnMSG = TagFans_Parse(sResponse)
                    Return "0000"
                End If

            Case Else
                psReturnMSG = "不支援的功能:" & psMsgType
                Return "9901"

        End Select
ERR_EXIT:
        On Error Resume Next
        Exit Function
ERR_HANDLE:
        ErrorSave("Call_TagFans", "")
        GoTo ERR_EXIT
Resume Next
    End Function
    ''' <summary>
    ''' Validates, cancels or checks sale ranges of tickets through form-encoded posts to PHP
    ''' endpoints under a base URL; a built-in LAN default is used when the WebURL setting is empty.
    ''' Message types are trimmed and upper-cased before matching. The reply's first two comma
    ''' fields become the code and message, and the message is shown in a message box before
    ''' returning. An unknown type sends nothing and shows psReturnMSG as the caller passed it.
    ''' </summary>
    Private Function Call_FitsService(ByVal psMsgType As String, ByVal psMsgIn As String, ByRef psReturnMSG As String) As String
        On Error GoTo ErrorHandler
        Dim uFS As New UDT_FitsService
        Dim sFuncName As String = ""
        Dim sParameters As String = ""
        Dim sPostData As String = ""
        Dim lsData() As String
        msTKWebURL = getIni("WebURL")
        If msTKWebURL = "" Then msTKWebURL = "http://192.168.1.212:3580/fitsws"
        If RightFS(msTKWebURL, 1) <> "/" Then msTKWebURL &= "/"        'set end / 

        Select Case psMsgType.Trim.ToUpper
            Case "CHECKTK"
                '913802,3,20020705   'ReturnCode,ReturnMsg
                '0000,驗票成功  
                lsData = Split(psMsgIn, ",")
                sFuncName = "checkcanceltk.php"
                sFuncName = msTKWebURL & sFuncName
                ' CHECKTK takes "ticketNo,type", so "913802,3" gives "tkno=913802&tktype=3".
                sParameters = "tkno=" & lsData(0) & "&tktype=" & lsData(1)
                WriteLog(sParameters)
                sPostData = Fits_Post(sFuncName, sParameters)
                WriteLog(sPostData)
                FitService_Parse(sPostData, uFS)
                psReturnMSG = uFS.ReturnMsg

            Case "CANCELTK"
                lsData = Split(psMsgIn, ",")
                sFuncName = "canceltk.php"
                sFuncName = msTKWebURL & sFuncName
                ' CANCELTK takes "ticketNo,type,date,storeId".
                sParameters = "tkno=" & lsData(0) & "&tktype=" & lsData(1) & "&tkdate=" & lsData(2) & "&storeid=" & lsData(3)
                WriteLog(sParameters)
                sPostData = Fits_Post(sFuncName, sParameters)
                WriteLog(sPostData)
                FitService_Parse(sPostData, uFS)
                psReturnMSG = uFS.ReturnMsg

            Case "CHECKSAL"
                lsData = Split(psMsgIn, ",")
                sFuncName = "checksaletk.php"
                sFuncName = msTKWebURL & sFuncName
                ' CHECKSAL takes "firstNo,lastNo,type,storeId", the ends of a ticket number range.
                sParameters = "tknob=" & lsData(0) & "&tknoe=" & lsData(1) & "&tktype=" & lsData(2) & "&storeid=" & lsData(3)
                WriteLog(sParameters)
                sPostData = Fits_Post(sFuncName, sParameters)
                WriteLog(sPostData)
                FitService_Parse(sPostData, uFS)
                psReturnMSG = uFS.ReturnMsg

        End Select
        ' MsgBox is modal, so the return code reaches the caller only after the operator closes
        ' the box.
        MsgBox(psReturnMSG)
        Return uFS.ReturnCode

ExitHandler:
        On Error Resume Next
        Exit Function
ErrorHandler:
        ErrorSave("Call_FitsService", "")
        GoTo ExitHandler
        Resume Next
    End Function
    ''' <summary>
    ''' Strips all braces, splits on commas and takes trimmed field 0 as the code and field 1 as the
    ''' message, so "{0000, OK}" gives "0000" and "OK". A comma inside the message cuts it short. A
    ''' reply with no comma sets ReturnCode and then raises on lsData(1); the handler logs it and
    ''' ReturnMsg keeps its earlier value.
    ''' </summary>
    Private Sub FitService_Parse(psMsg As String, ByRef puData As UDT_FitsService)
        '913802,3,20020705   'ReturnCode,ReturnMsg
        '0000,驗票成功
        On Error GoTo ErrorHandler
        Dim sMsg As String = Replace(psMsg, "{", "")
        sMsg = Replace(sMsg, "}", "")
        Dim lsData() As String = Split(sMsg, ",")

        For Each sData In lsData
            puData.ReturnCode = lsData(0).Trim
            puData.ReturnMsg = lsData(1).Trim
        Next
ExitHandler:
        On Error Resume Next
        Exit Sub
ErrorHandler:
        ErrorSave("GOTK_Parse", "")
        GoTo ExitHandler
        Resume Next
    End Sub
    ''' <summary>
    ''' Runs member and ticket operations against one JSON endpoint. CHECK and QUERY send a single
    ''' object keyed by the ERP store number. The ticket types send a one-element array carrying the
    ''' store serial number, a module name and the current local time. The parser fills uMH, and
    ''' each branch turns its fields into the code and message. The value starts as "XXXX", which is
    ''' what an unsupported type or an error before any Return yields.
    ''' </summary>
    Private Function Call_Mohist(ByVal psMsgType As String, ByVal psMsgIn As String, ByRef psReturnMSG As String) As String
        On Error GoTo ErrorHandler
        Dim uMH As New UDT_Mohist
        uMH.ERPNo = getIni("StoreNo")
        ' Blank settings fall back to placeholder store number and serial.
        If uMH.ERPNo = "" Then uMH.ERPNo = "0000000000"
        uMH.Store_SerNum = getIni("SerNum")
        If uMH.Store_SerNum = "" Then uMH.Store_SerNum = "AAA"
        Dim sData As String = ""
        Dim sParameters As String = ""
        Dim sPostData As String = ""
        Dim sEndPoint As String = ""
        sEndPoint = getIni("EndPoint")
        ' Every module goes to this same endpoint; only the "module" field in the body tells them
        ' apart.
        If sEndPoint = "" Then sEndPoint = "https://www.mohist.com.tw/member_system/GVH/AccountCheck.php"
        Call_Mohist = "XXXX"
        Select Case UCase(psMsgType)
            Case "CHECK"         '查詢會員
                uMH.VIPNo = psMsgIn
                sData = DQuotStr("erpNo") & ":" & DQuotStr(uMH.ERPNo)
                sData &= "," & DQuotStr("module") & ":" & DQuotStr("Check")
                sData &= "," & DQuotStr("memberAccount") & ":" & DQuotStr(uMH.VIPNo)
                sParameters = "{" & sData & "}"
                WriteLog(sParameters)
                sPostData = Mohist_Post(sEndPoint, sParameters)
                WriteLog(sPostData)
                Mohist_Parse(sPostData, uMH)
                psReturnMSG = uMH.ReturnMsg
                Return uMH.ReturnCode

            Case "QUERY"         '查詢點數
                uMH.VIPNo = psMsgIn
                sData = DQuotStr("erpNo") & ":" & DQuotStr(uMH.ERPNo)
                sData &= "," & DQuotStr("module") & ":" & DQuotStr("Query")
                sData &= "," & DQuotStr("memberAccount") & ":" & DQuotStr(uMH.VIPNo)
                sParameters = "{" & sData & "}"
                WriteLog(sParameters)
                sPostData = Mohist_Post(sEndPoint, sParameters)
                WriteLog(sPostData)
                Mohist_Parse(sPostData, uMH)
                If uMH.ReturnCode = "0000" Then
                    ' The remaining points are reported only on "0000"; otherwise the parser's
                    ' message is passed through.
                    psReturnMSG = "會員剩餘點數:" & ValFS(uMH.Point)
                Else
                    psReturnMSG = uMH.ReturnMsg
                End If
                Return uMH.ReturnCode

            Case "REDEEM", "TKINFO"              '核銷
                ' psMsgIn is "ticketNo,runName". A non-empty RunName setting overrides the given
                ' run name, for REDEEM and TKINFO only. TKINFO asks with module "Query", while
                ' REDEEM sends "Used".
                Dim sRunName As String = getIni("RunName")
                Dim lsData() As String = Split(psMsgIn, ",")
                uMH.TKNo = lsData(0)
                uMH.RunName = lsData(1)
                If sRunName <> "" Then uMH.RunName = sRunName
                Dim sModule As String = "Used"
                If UCase(psMsgType) = "TKINFO" Then
                    sModule = "Query"
                End If

                sData = DQuotStr("store_sernum") & ":" & DQuotStr(uMH.Store_SerNum)
                sData &= "," & DQuotStr("qr_no") & ":" & DQuotStr(uMH.TKNo)
                sData &= "," & DQuotStr("module") & ":" & DQuotStr(sModule)
                sData &= "," & DQuotStr("RunDate") & ":" & DQuotStr(Format(Now, "yyyy-MM-dd HH:mm:ss"))
                sData &= "," & DQuotStr("RunName") & ":" & DQuotStr(uMH.RunName)
                ' Ticket bodies are wrapped in a one-element array, unlike the single object used
                ' for CHECK and QUERY.
                sParameters = "[{" & sData & "}]"
                WriteLog(sParameters)
                sPostData = Mohist_Post(sEndPoint, sParameters)
                WriteLog(sPostData)
                Mohist_Parse(sPostData, uMH)
                If uMH.ReturnCode = "0000" Then
                    If psMsgType.ToUpper = "TKINFO" Then
                        ' TKINFO starts from a non-success code, so only an unused ticket whose
                        ' SpecialYN is not "N" reports "0000". Used, voided, expired and unknown
                        ' statuses return "0001" with a status message.
                        uMH.ReturnCode = "0001"         '將ReturnCode設成非0000
                        Select Case uMH.TKStatus            'TKStatus:1-未使用 2-已使用 3-已作廢
                            Case "1"
                                If uMH.SpecialYN = "N" Then
                                    uMH.ReturnMsg = "本票券已逾期" & uMH.SpecialDateE
                                Else
                                    uMH.ReturnMsg = "本票券未使用"
                                    uMH.ReturnCode = "0000"
                                End If
                            Case "2"
                                uMH.ReturnMsg = "本票券已使用" & uMH.UsedDate
                            Case "3"
                                uMH.ReturnMsg = "本票券已作廢" & uMH.CancelDate
                            Case Else
                                uMH.ReturnMsg = "本票券狀態不明(" & uMH.TKStatus & ")"
                        End Select
                        psReturnMSG = uMH.ReturnMsg
                    Else
                        If uMH.SpecialYN = "Y" Then       'SpecialYN Y:有指定時段 N:沒有指定時段
                            ' With SpecialYN "Y" the amount becomes -1, so the caller receives
                            ' "prodNo,tkNo,qrNo,-1".
                            uMH.Amt = -1
                        End If
                        psReturnMSG = uMH.ProdNo & "," & uMH.TKNo & "," & uMH.QRNo & "," & uMH.Amt
                    End If
                Else
                    psReturnMSG = uMH.ReturnMsg
                End If
                Return uMH.ReturnCode

            Case "UNUSEDTK"              '無資料核銷
                ' UNUSEDTK and REFUNDTK differ only in module name. Both take RunName from psMsgIn
                ' without the ini override and return "prodNo,tkNo,qrNo,specialYN,cost" on
                ' success.
                Dim lsData() As String = Split(psMsgIn, ",")
                uMH.TKNo = lsData(0)
                uMH.RunName = lsData(1)
                sData = DQuotStr("store_sernum") & ":" & DQuotStr(uMH.Store_SerNum)
                sData &= "," & DQuotStr("qr_no") & ":" & DQuotStr(uMH.TKNo)
                sData &= "," & DQuotStr("module") & ":" & DQuotStr("Unused")
                sData &= "," & DQuotStr("RunDate") & ":" & DQuotStr(Format(Now, "yyyy-MM-dd HH:mm:ss"))
                sData &= "," & DQuotStr("RunName") & ":" & DQuotStr(uMH.RunName)
                sParameters = "[{" & sData & "}]"
                WriteLog(sParameters)
                sPostData = Mohist_Post(sEndPoint, sParameters)
                WriteLog(sPostData)
                Mohist_Parse(sPostData, uMH)
                If uMH.ReturnCode = "0000" Then
                    psReturnMSG = uMH.ProdNo & "," & uMH.TKNo & "," & uMH.QRNo & "," & uMH.SpecialYN & "," & uMH.Cost
                Else
                    psReturnMSG = uMH.ReturnMsg
                End If
                Return uMH.ReturnCode

            Case "REFUNDTK"              '銷單
                Dim lsData() As String = Split(psMsgIn, ",")
                uMH.TKNo = lsData(0)
                uMH.RunName = lsData(1)
                sData = DQuotStr("store_sernum") & ":" & DQuotStr(uMH.Store_SerNum)
                sData &= "," & DQuotStr("qr_no") & ":" & DQuotStr(uMH.TKNo)
                sData &= "," & DQuotStr("module") & ":" & DQuotStr("Refund")
                sData &= "," & DQuotStr("RunDate") & ":" & DQuotStr(Format(Now, "yyyy-MM-dd HH:mm:ss"))
                sData &= "," & DQuotStr("RunName") & ":" & DQuotStr(uMH.RunName)
                sParameters = "[{" & sData & "}]"
                WriteLog(sParameters)
                sPostData = Mohist_Post(sEndPoint, sParameters)
                WriteLog(sPostData)
                Mohist_Parse(sPostData, uMH)
                If uMH.ReturnCode = "0000" Then
                    psReturnMSG = uMH.ProdNo & "," & uMH.TKNo & "," & uMH.QRNo & "," & uMH.SpecialYN & "," & uMH.Cost
                Else
                    psReturnMSG = uMH.ReturnMsg
                End If
                Return uMH.ReturnCode

            Case Else
                ' No request is sent, and the function value stays "XXXX".
                psReturnMSG = "本功能還未支援:" & msMsgType
        End Select

ExitHandler:
        On Error Resume Next
        Exit Function
ErrorHandler:
        ErrorSave("Call_Mohist", "")
        GoTo ExitHandler
        Resume Next
    End Function

End Class
