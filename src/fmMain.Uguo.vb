' Talks to a remote loyalty service for a POS: Call_UGUO is the entry point. It reads the account,
' key and POS id from the ini file and gets a token through GetToken_UGUO, which caches it in
' Token.txt once per day. It then builds a JSON body for the requested transaction type from a
' comma-separated parameter string. Redeem types first call GetTKNo to turn a scanned QR code into
' a coupon or stamp ID. UGUO_Post encrypts and posts the body, UGUO_Parse fills a UDT_UGUO from
' the reply, and Call_UGUO flattens that into a four-character code plus a comma-joined message.
' App91_Parse separately fills a UDT_91App from a reply already held in its ReturnMsg, and every
' routine traps errors with On Error and logs them through bmBase.ErrorSave.
Imports System.IO
Imports Newtonsoft.Json
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json.Linq



Partial Public Class fmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Parses the JSON already stored in pData.ReturnMsg, choosing its shape by TxnType: "querytk"
    ''' expects a top-level array, and every other type expects an object. ReturnMsg is overwritten
    ''' only on failure, so on success it still holds the raw reply.
    ''' </summary>
    Private Sub App91_Parse(ByRef pData As UDT_91App)
        ' Bad JSON or a missing array key lands in sParse_Err, which logs and exits, leaving pData
        ' with whatever fields were assigned before the fault.
        On Error GoTo sParse_Err

        If pData.TxnType = "querytk" Then       '起訖序號查詢
            Dim vResultJson As JArray = JsonConvert.DeserializeObject(Of JArray)(pData.ReturnMsg)

            ' TKList becomes the CouponCode values joined by commas in array order, e.g. codes A1
            ' and B2 give "A1,B2"; an empty array leaves it "".
            pData.TKList = ""
            For k As Integer = 0 To vResultJson.Count - 1
                If pData.TKList <> "" Then pData.TKList &= ","
                pData.TKList &= vResultJson(k)("CouponCode").ToString
            Next
        Else
            Dim vResultJson As JObject = JsonConvert.DeserializeObject(Of JObject)(pData.ReturnMsg)
            ' Only the presence of the ErrorCode key is tested, not its value; when present,
            ' ReturnCode is forced to "9999" and ErrorMessage replaces the raw reply.
            If (vResultJson("ErrorCode") IsNot Nothing) Then
                pData.ReturnCode = "9999"
                pData.ReturnMsg = vResultJson("ErrorMessage")
            Else
                Select Case pData.TxnType
                    Case "vipquery"
                        pData.OuterMemberCode = vResultJson("OuterMemberCode")
                        pData.FullName = vResultJson("LastName")
                        pData.OmniPadBarcode = vResultJson("OmniPadBarcode")
                        pData.MemberTier = vResultJson("MemberTier")
                        pData.MemberTierLevel = vResultJson("MemberTierLevel")
                        pData.CurrentLevelTradeSum = vResultJson("CurrentLevelTradeSum")
                        pData.TotalTradeSum = vResultJson("TotalTradeSum")
                        pData.CellPhone = vResultJson("CellPhone")
                        ' Every "+886" in the number is replaced by "0", e.g. "+886912" becomes
                        ' "0912".
                        pData.CellPhone = Replace(pData.CellPhone, "+886", "0")
                        ' Only the exact string "Female" gets 小姐 appended to the last name; any
                        ' other value, including a missing Gender, gets 先生.
                        Dim sGender As String = CType(vResultJson("Gender"), String)
                        If sGender = "Female" Then
                            pData.FullName &= "小姐"
                        Else
                            pData.FullName &= "先生"
                        End If
                    Case "getpoint" '餘額查詢
                        pData.TotalBalancePoint = vResultJson("TotalBalancePoint")
                    ' These four types share one result, the reply's ActionId, stored in ActionID.
                    Case "check", "voidtxn", "redeemtk", "voidtk"
                        pData.ActionID = vResultJson("ActionId")
                    ' The upload reply has no ActionId, so its OrderCode is kept in the same
                    ' ActionID field.
                    Case "uploadtx" '非nw資料上傳
                        pData.ActionID = vResultJson("OrderCode")
                End Select
            End If
        End If

' Common exit for both the normal and the error path; Resume Next keeps cleanup from raising
' again.
sExit:
        On Error Resume Next
        Exit Sub

sParse_Err:
        bmBase.ErrorSave("App91_Parse", "")
        GoTo sExit
        Resume Next
    End Sub
    ''' <summary>
    ''' Returns a token, reusing the one in Token.txt beside the application when the ini value
    ''' TOKEN_Date equals today's date in yyyy-MM-dd form and the file exists. The return value is
    ''' overloaded: on failure it holds an error code instead, and psErrMsg is non-empty, so callers
    ''' must test psErrMsg to tell a token from an error.
    ''' </summary>
    Private Function GetToken_UGUO(ByVal psAccount As String, ByVal psKey As String, ByRef psErrMsg As String) As String
        On Error GoTo sGet_Err

        GetToken_UGUO = ""
        Dim sTokenFileName As String = App.Path & "\Token.txt"
        Dim sToken_Date As String
        Dim bGetNewToken As Boolean

        psErrMsg = ""
        Dim sToken As String = ""

        '先看看檔案裡的Token是不是今天產生的，不是的話要重產，呼叫API後寫回檔案
        sToken_Date = bmBase.getIni("UGUO", "TOKEN_Date")
        ' A blank stored date, or any date other than today's, forces a new request, so a token is
        ' normally fetched once per calendar day.
        bGetNewToken = False
        If sToken_Date = "" Then
            bGetNewToken = True
        ElseIf Format(Now(), "yyyy-MM-dd") <> sToken_Date Then
            bGetNewToken = True
        End If
        If Not bGetNewToken And bmBase.FileExists(sTokenFileName) Then
            ' The whole file content is taken as the token with no trimming, so the file must hold
            ' nothing else.
            Using oReader As New StreamReader(sTokenFileName, System.Text.Encoding.Default)
                sToken = oReader.ReadToEnd
            End Using
            GetToken_UGUO = sToken
        Else
            Dim sMsgIn As String
            Dim sMsgOut As String
            Dim sResultCode As String

            ' The GetToken body carries only the account and key; no token exists yet.
            sMsgIn = "{" & bmBase.QuotDStr("POSAccount") & ":" & bmBase.QuotDStr(psAccount) & "," & bmBase.QuotDStr("Key") & ":" & bmBase.QuotDStr(psKey) & "}"
            sMsgOut = UGUO_Post("GetToken", sMsgIn)

            Dim jResult As JObject = JsonConvert.DeserializeObject(Of JObject)(sMsgOut)
            sResultCode = jResult("ErrorCode")
            ' ErrorCode is compared with "0" before any padding; when UGUO_Post could not connect,
            ' its fallback reply carries "9999" and lands here too.
            If sResultCode <> "0" Then
                psErrMsg = jResult("ErrorMsg")
                bmBase.WriteLog("Tokens取得錯誤:" & psErrMsg)
                ' The failed code goes through FixLenRightWith0 with width 4, and psErrMsg is set,
                ' which is what tells Call_UGUO this is not a token.
                GetToken_UGUO = bmBase.FixLenRightWith0(sResultCode, 4)
            Else
                sToken = jResult("EncodeToken")
                '寫回檔案
                If bmBase.FileExists(sTokenFileName) Then File.Delete(sTokenFileName)
                Using oWriter As New StreamWriter(sTokenFileName, False)
                    oWriter.Write(sToken)
                    oWriter.Flush()
                End Using
                ' The date is saved only after the file is written, so a failure while writing
                ' leaves an old date and the next call fetches again.
                bmBase.putIni("UGUO", "TOKEN_Date", Format(Now(), "yyyy-MM-dd"))
                GetToken_UGUO = sToken
            End If
        End If
sExit:
        On Error Resume Next
        Exit Function

' An exception yields "9999" with Err.Description in psErrMsg, so the caller's psErrMsg test still
' catches it.
sGet_Err:
        psErrMsg = Err.Description
        GetToken_UGUO = "9999"
        bmBase.ErrorSave("GetToken_UGUO", "")
        GoTo sExit
        Resume Next
    End Function
    ''' <summary>
    ''' Resolves a scanned QR code into a stamp ID when psType is "POINT", or a coupon ID for any
    ''' other type, by calling the matching redeem-QR endpoint. On success it returns "0000" with
    ''' the ID of only the first CouponReps or StampReps element in psReturnMsg; on a service error
    ''' it returns the width-4 ErrorCode with ErrorMsg in psReturnMsg.
    ''' </summary>
    Private Function GetTKNo(ByVal psQRCode As String, psType As String, ByVal psPOSID As String, ByVal psToken As String, ByVal psKey As String, ByRef psReturnMsg As String) As String
        On Error GoTo sGet_Err

        psReturnMsg = ""
        Dim sMessgeIn As String
        Dim sMessgeOut As String
        Dim sApiName As String

        sApiName = "POSRedeemCouponQR"
        ' Any psType other than "POINT", such as the "TK" Call_UGUO passes, uses the coupon
        ' endpoint.
        If psType = "POINT" Then sApiName = "POSRedeemStampQR"

        sMessgeIn = "{" & bmBase.QuotDStr("QRCode") & ":" & bmBase.QuotDStr(psQRCode) & "," _
            & bmBase.QuotDStr("POS_ID") & ":" & bmBase.QuotDStr(psPOSID) & "," _
            & bmBase.QuotDStr("Token") & ":" & bmBase.QuotDStr(psToken) & "," _
            & bmBase.QuotDStr("KEY") & ":" & bmBase.QuotDStr(psKey) & "}"

        sMessgeOut = UGUO_Post(sApiName, sMessgeIn)

        Dim jResult As JObject = JsonConvert.DeserializeObject(Of JObject)(sMessgeOut)
        Dim sStatus As String = jResult("ErrorCode")
        If sStatus <> "0" Then  '失敗的話
            psReturnMsg = jResult("ErrorMsg")
            If psType = "POINT" Then
                bmBase.WriteLog("印花序號取得錯誤:" & psReturnMsg)
            Else
                bmBase.WriteLog("電子券序號取得錯誤:" & psReturnMsg)
            End If

            GetTKNo = bmBase.FixLenRightWith0(sStatus, 4)
        Else
            If psType = "POINT" Then
                psReturnMsg = jResult("StampReps")(0)("Stamp_ID")
            Else
                psReturnMsg = jResult("CouponReps")(0)("Coupon_ID")
            End If

            GetTKNo = "0000"
        End If
sExit:
        On Error Resume Next
        Exit Function
' An exception leaves the return value unassigned, which Call_UGUO treats as a failure because it
' is not "0000".
sGet_Err:
        bmBase.ErrorSave("GetTKNo", "")
        GoTo sExit
        Resume Next
    End Function
    ''' <summary>
    ''' psMsgIn is a comma-separated list of positional fields whose meaning depends on psMsgType,
    ''' which is matched case-insensitively. The result is a four-character code, "0000" on success,
    ''' and psReturnMSG holds either the error text or the comma-joined result fields. "XXXX"
    ''' remains if an exception occurs before any other code is set.
    ''' </summary>
    Private Function Call_UGUO(ByVal psMsgType As String, ByVal psMsgIn As String, ByRef psReturnMSG As String) As String
        On Error GoTo sCall_Err

        Call_UGUO = "XXXX"
        Dim sAcount As String = bmBase.getIni("UGUO", "Account")
        Dim sKey As String = bmBase.getIni("UGUO", "KEY")
        Dim sPOSID As String = bmBase.getIni("UGUO", "POSID")
        Dim sToken As String
        Dim sApiName As String = ""
        Dim sMsgOut As String = ""
        Dim sMessgeIn As String = ""

        Dim aryPara() As String
        Dim uUGUO As UDT_UGUO
        Dim sQRCode As String
        Dim sQRType As String
        Dim sCashNum As String


        Dim sEventID As String

        Dim sErrMsg As String = ""
        psReturnMSG = ""

        ' Split on commas means no field may itself contain a comma; too few fields for the chosen
        ' type raises an index error, handled by sCall_Err with the result left at "XXXX".
        aryPara = Split(psMsgIn, ",")
        sToken = GetToken_UGUO(sAcount, sKey, sErrMsg)

        ' On a token failure sToken holds the error code, which is passed back unchanged with the
        ' error text.
        If sErrMsg <> "" Then
            psReturnMSG = sErrMsg
            Call_UGUO = sToken
            GoTo sExit
        End If

        ' A fresh UDT_UGUO per call; lowercasing TxnType lets "VIPQuery" match "vipquery" here and
        ' in UGUO_Parse.
        uUGUO = New UDT_UGUO
        uUGUO.TxnType = psMsgType.ToLower
        Select Case uUGUO.TxnType
            Case "vipquery"
                sApiName = "POSGetMemberInfo"
                Dim sQRCode1 As String = aryPara(1)  'account

                ' Field 0 is the ActionType: "1" sends field 1 under the Phone key, and anything
                ' else sends it as QRCode, e.g. "1,X" gives ActionType "1" and Phone "X".
                Dim sType As String = aryPara(0)      'type 判斷是qrcode或是手機
                Dim sKeyName As String = "QRCode"
                If sType = "1" Then
                    sKeyName = "Phone"
                End If


                ' Storing the queried value as MemberID keeps a value in the result when the reply
                ' omits MemberID, because UGUO_Parse overwrites it only when present.
                If uUGUO.MemberID = "" Then
                    uUGUO.MemberID = sQRCode1       '手機和QRCode共用此欄位存放資料
                End If

                sMessgeIn = "{" & bmBase.QuotDStr("ActionType") & ":" & bmBase.QuotDStr(sType) & "," _
                    & bmBase.QuotDStr(sKeyName) & ":" & bmBase.QuotDStr(sQRCode1) & "," _
                    & bmBase.QuotDStr("POS_ID") & ":" & bmBase.QuotDStr(sPOSID) & "," _
                    & bmBase.QuotDStr("Token") & ":" & bmBase.QuotDStr(sToken) & "," _
                    & bmBase.QuotDStr("KEY") & ":" & bmBase.QuotDStr(sKey) & "}"
            Case "getpoint"
                sApiName = "POSTraRewardQR"

                ' Fields are 0 type, 1 member value, 2 order number and 3 cash, e.g. "3,M1,O1,100"
                ' posts to POSTraRewardQR with ActionType "3", MemberID "M1", Order_No "O1" and
                ' Cash "100".
                sQRCode = aryPara(1)    '會員號
                sQRType = aryPara(0)    'QRCode or Phone
                sCashNum = aryPara(3)   '消費金額
                sEventID = aryPara(2)   '單號

                If sQRType = "1" Then
                    sApiName = "POSTraRewardPhone"
                End If

                sMessgeIn = "{"
                sMessgeIn &= bmBase.QuotDStr("Order_No") & ":" & bmBase.QuotDStr(sEventID) & ","
                ' Type "1" uses the phone endpoint with a Phone key and no ActionType; type "3"
                ' sends MemberID, any other type sends QRCode, and both include ActionType.
                If sQRType = "1" Then
                    sMessgeIn &= bmBase.QuotDStr("Phone") & ":" & bmBase.QuotDStr(sQRCode) & ","
                Else    'QRCode or MemberID
                    Dim sKeyName As String = "QRCode"
                    If sQRType = "3" Then sKeyName = "MemberID"
                    sMessgeIn &= bmBase.QuotDStr("ActionType") & ":" & bmBase.QuotDStr(sQRType) & ","
                    sMessgeIn &= bmBase.QuotDStr(sKeyName) & ":" & bmBase.QuotDStr(sQRCode) & ","
                End If

                sMessgeIn &= bmBase.QuotDStr("Cash") & ":" & bmBase.QuotDStr(sCashNum) & ","
                sMessgeIn &= bmBase.QuotDStr("POS_ID") & ":" & bmBase.QuotDStr(sPOSID) & ","
                sMessgeIn &= bmBase.QuotDStr("Token") & ":" & bmBase.QuotDStr(sToken) & ","
                sMessgeIn &= bmBase.QuotDStr("KEY") & ":" & bmBase.QuotDStr(sKey) & "}"
            Case "redeemtk"
                sApiName = "POSRedeemCoupon"
                ' Fields are 0 source type, 1 member value, 2 order number, 3 quantity and 4 the
                ' coupon QR code to resolve.
                Dim sQRCode1 As String = aryPara(1)     '卡號
                Dim sTypeCode As String = aryPara(0)
                Dim sEventID1 As String = aryPara(2)
                Dim sQRCode3 As String = aryPara(4)
                Dim sQuantity As String = aryPara(3)
                Dim sKeyName As String = "QRCode"
                If sTypeCode = "1" Then
                    sKeyName = "Phone"
                End If
                If sTypeCode = "3" Then
                    sKeyName = "MemberID"
                End If

                ' GetTKNo writes the coupon ID into uUGUO.CoponID through ByRef, so on "0000" that
                ' field is ready to be embedded in the body below.
                uUGUO.ReturnCode = GetTKNo(sQRCode3, "TK", sPOSID, sToken, sKey, uUGUO.CoponID)
                Select Case uUGUO.ReturnCode
                    Case "0000"
                        '成功則再抓TK
                    Case Else
                        ' On failure GetTKNo leaves the service's message where the ID would go.
                        psReturnMSG = uUGUO.CoponID
                        Call_UGUO = uUGUO.ReturnCode
                        GoTo sExit
                End Select

                sMessgeIn = "{" & bmBase.QuotDStr("Order_No") & ":" & bmBase.QuotDStr(sEventID1) & ","
                sMessgeIn &= bmBase.QuotDStr("SourceType") & ":" & bmBase.QuotDStr(sTypeCode) & ","
                sMessgeIn &= bmBase.QuotDStr(sKeyName) & ":" & bmBase.QuotDStr(sQRCode1) & ","
                ' RedeemCouponData is an array with a single entry, so one call redeems one coupon
                ' ID.
                sMessgeIn &= bmBase.QuotDStr("RedeemCouponData") & ":["
                sMessgeIn &= "{"
                sMessgeIn &= bmBase.QuotDStr("Coupon_ID") & ":" & bmBase.QuotDStr(uUGUO.CoponID) & ","
                sMessgeIn &= bmBase.QuotDStr("RedeemQuantity") & ":" & bmBase.QuotDStr(sQuantity)
                sMessgeIn &= "}"
                sMessgeIn &= "],"
                sMessgeIn &= bmBase.QuotDStr("POS_ID") & ":" & bmBase.QuotDStr(sPOSID) & ","
                sMessgeIn &= bmBase.QuotDStr("Token") & ":" & bmBase.QuotDStr(sToken) & ","
                sMessgeIn &= bmBase.QuotDStr("KEY") & ":" & bmBase.QuotDStr(sKey) & "}"
            Case "refoudtk"
                sApiName = "POSTraReversalCoupon"
                ' Fields are 0 order number and 1 the TraSerialNo returned by an earlier reward or
                ' redeem; neither UGUO_Parse nor the result step has a branch for this type, so on
                ' success psReturnMSG stays "".
                sEventID = aryPara(0)       '單號
                Dim sEventID1 As String = aryPara(1)
                sMessgeIn = "{" & bmBase.QuotDStr("Order_No") & ":" & bmBase.QuotDStr(sEventID) & ","
                sMessgeIn &= bmBase.QuotDStr("TraSerialNo") & ":" & bmBase.QuotDStr(sEventID1) & ","
                sMessgeIn &= bmBase.QuotDStr("POS_ID") & ":" & bmBase.QuotDStr(sPOSID) & ","
                sMessgeIn &= bmBase.QuotDStr("Token") & ":" & bmBase.QuotDStr(sToken) & ","
                sMessgeIn &= bmBase.QuotDStr("KEY") & ":" & bmBase.QuotDStr(sKey) & "}"
            Case "redeempt"
                sApiName = "POSRedeemPoint"
                ' Same field layout as "redeemtk", but field 4 is resolved as a stamp through
                ' GetTKNo with "POINT", and the body is flat instead of an array.
                Dim sQRCode1 As String = aryPara(1)     '卡號
                Dim sTypeCode As String = aryPara(0)
                Dim sEventID1 As String = aryPara(2)
                Dim sQRCode3 As String = aryPara(4)
                Dim sQuantity As String = aryPara(3)
                Dim sKeyName As String = "QRCode"
                If sTypeCode = "1" Then
                    sKeyName = "Phone"
                End If
                If sTypeCode = "3" Then
                    sKeyName = "MemberID"
                End If

                uUGUO.ReturnCode = GetTKNo(sQRCode3, "POINT", sPOSID, sToken, sKey, uUGUO.CoponID)
                Select Case uUGUO.ReturnCode
                    Case "0000"
                        '成功則再抓TK
                    Case Else
                        ' On failure GetTKNo leaves the service's message where the ID would go.
                        psReturnMSG = uUGUO.CoponID
                        Call_UGUO = uUGUO.ReturnCode
                        GoTo sExit
                End Select

                sMessgeIn = "{" & bmBase.QuotDStr("Order_No") & ":" & bmBase.QuotDStr(sEventID1) & ","
                sMessgeIn &= bmBase.QuotDStr("SourceType") & ":" & bmBase.QuotDStr(sTypeCode) & ","
                sMessgeIn &= bmBase.QuotDStr(sKeyName) & ":" & bmBase.QuotDStr(sQRCode1) & ","
                sMessgeIn &= bmBase.QuotDStr("RewardKind") & ":" & bmBase.QuotDStr("2") & ","
                sMessgeIn &= bmBase.QuotDStr("Stamp_ID") & ":" & bmBase.QuotDStr(uUGUO.CoponID) & ","
                sMessgeIn &= bmBase.QuotDStr("RedeemQuantity") & ":" & bmBase.QuotDStr(sQuantity) & ","
                sMessgeIn &= bmBase.QuotDStr("POS_ID") & ":" & bmBase.QuotDStr(sPOSID) & ","
                sMessgeIn &= bmBase.QuotDStr("Token") & ":" & bmBase.QuotDStr(sToken) & ","
                sMessgeIn &= bmBase.QuotDStr("KEY") & ":" & bmBase.QuotDStr(sKey) & "}"
            Case "refoudtx"
                sApiName = "POSTraReversal"
                ' Same fields and empty success message as "refoudtk", posted to the transaction
                ' reversal endpoint.
                sEventID = aryPara(0)       '單號
                Dim sEventID1 As String = aryPara(1)
                sMessgeIn = "{" & bmBase.QuotDStr("Order_No") & ":" & bmBase.QuotDStr(sEventID) & ","
                sMessgeIn &= bmBase.QuotDStr("TraSerialNo") & ":" & bmBase.QuotDStr(sEventID1) & ","
                sMessgeIn &= bmBase.QuotDStr("POS_ID") & ":" & bmBase.QuotDStr(sPOSID) & ","
                sMessgeIn &= bmBase.QuotDStr("Token") & ":" & bmBase.QuotDStr(sToken) & ","
                sMessgeIn &= bmBase.QuotDStr("KEY") & ":" & bmBase.QuotDStr(sKey) & "}"
            Case Else
                '先不理他
        End Select

        sMsgOut = UGUO_Post(sApiName, sMessgeIn)

        ' UGUO_Parse pads ReturnCode to width 4, so a "0" from the service compares equal to
        ' "0000" below.
        UGUO_Parse(sMsgOut, uUGUO)

        If uUGUO.ReturnCode <> "0000" Then
            psReturnMSG = uUGUO.ReturnMsg
            Call_UGUO = uUGUO.ReturnCode
        Else
            Select Case uUGUO.TxnType
                Case "vipquery"
                    ' Result layout is MemberID,Name,Phone,CouponList,StampList; the two lists use
                    ' # and @ inside, so they stay intact under this comma split.
                    psReturnMSG = uUGUO.MemberID & ","
                    psReturnMSG &= uUGUO.Member & ","
                    psReturnMSG &= uUGUO.Phone & ","
                    psReturnMSG &= uUGUO.CouponList & ","
                    psReturnMSG &= uUGUO.StampList
                Case "getpoint"
                    psReturnMSG = uUGUO.TraSerialNo
                Case "redeemtk", "redeempt"
                    ' Both redeem types return TraSerialNo, the coupon or stamp ID, the remaining
                    ' quantity and the discount amount, comma-joined.
                    psReturnMSG = uUGUO.TraSerialNo & "," & uUGUO.CoponID & "," & uUGUO.RemainingQuantity & "," & uUGUO.DiscountAmt
                Case Else
                    '先不理他
            End Select
            Call_UGUO = uUGUO.ReturnCode
        End If

sExit:
        On Error Resume Next
        Exit Function


sCall_Err:
        bmBase.ErrorSave("Call_UGUO", "")
        GoTo sExit
        Resume Next
    End Function
    ''' <summary>
    ''' Posts psSendMsg to the endpoint psEndPoint and returns the raw reply text. The base URL
    ''' comes from the ini value WebUrl, with a "/" added when missing, e.g. a base ending in "api"
    ''' plus "GetToken" gives ".../api/GetToken"; a blank value uses the built-in default.
    ''' </summary>
    Private Function UGUO_Post(ByVal psEndPoint As String, ByVal psSendMsg As String) As String
        On Error GoTo sCall_Err
        UGUO_Post = ""
        Dim sReceiveMsg As String = ""
        Dim sWebAPI As String

        Dim sPostMsg As String

        sWebAPI = bmBase.getIni("UGUO", "WebUrl")
        If sWebAPI = "" Then
            sWebAPI = "https://tposservice.yovvip.com/api/"
        Else
            If bmBase.RightFS(sWebAPI, 1) <> "/" Then sWebAPI &= "/"
        End If
        sWebAPI &= psEndPoint
        bmBase.WriteLog("送出的網址:" & vbCrLf & sWebAPI)
        ' Values of Token, KEY, Key and EncodeToken are masked before logging, e.g. "Token":"abc"
        ' is logged as "Token":"***"; the logged body is the plain JSON before encryption.
        bmBase.WriteLog("送出的資料:" & vbCrLf & Regex.Replace(psSendMsg, """(Token|KEY|Key|EncodeToken)""\s*:\s*""[^""]*""", """$1"":""***"""))

        ' The whole JSON body is encrypted by basCrypt.RSA_EncryptPKCS1 and sent as the single
        ' EncodeData field; the reply is read as plain JSON and not decrypted here.
        sPostMsg = basCrypt.RSA_EncryptPKCS1(psSendMsg)
        Dim sPostMsg2 As String = "{" & bmBase.QuotDStr("EncodeData") & ":" & bmBase.QuotDStr(sPostMsg) & "}"

        Dim bys As Byte() = Encoding.UTF8.GetBytes(sPostMsg2)

        ' TLS 1.2 is set process-wide before each request.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        '建立Web resuest 設定其屬性但不發送
        Dim wReq As WebRequest = WebRequest.Create(sWebAPI)
        wReq.Method = "POST"                                '設定為POST
        wReq.ContentType = "application/json;charset=utf-8" 'POST 屬性
        bmBase.WriteLog("Content-Type:" & vbCrLf & "application/json;charset=utf-8")
        ' ContentLength is the UTF-8 byte count, which differs from the string length when the
        ' body has non-ASCII text.
        wReq.ContentLength = bys.Length '必要

        '以下開始傳送物件至Web server
        Dim stream1 As Stream = wReq.GetRequestStream 'Get or Open Request Stream
        stream1.Write(bys, 0, bys.Length)   '寫入data
        stream1.Close()                     '記得關閉接口

        ' GetResponse throws a WebException on an HTTP error status, which goes to sCall_Err and
        ' its fallback reply.
        Dim wResp As WebResponse = wReq.GetResponse

        Dim stream As Stream = wResp.GetResponseStream

        Dim reader As StreamReader = New StreamReader(stream, Encoding.UTF8)
        sReceiveMsg = reader.ReadToEnd
        reader.Close()
        wResp.Close()
        bmBase.WriteLog("收到的訊息:" & vbCrLf & Regex.Replace(sReceiveMsg, """(Token|KEY|Key|EncodeToken)""\s*:\s*""[^""]*""", """$1"":""***"""))

        UGUO_Post = sReceiveMsg
sExit:
        On Error Resume Next
        Exit Function


sCall_Err:
        ' A failed request answers like a refusal of the service, so every caller reports it.
        UGUO_Post = "{""ErrorCode"":""9999"",""ErrorMsg"":""無法連線到服務""}"
        bmBase.ErrorSave("UGUO_Post", "")
        GoTo sExit
        Resume Next
    End Function

    ''' <summary>
    ''' Reads ErrorCode and ErrorMsg, pads the code to width 4 and stops there unless it is "0000";
    ''' only then are the fields for the transaction type filled in.
    ''' </summary>
    Private Sub UGUO_Parse(ByVal pMessage As String, ByRef pData As UDT_UGUO)
        On Error GoTo sParse_Err

        Dim jResult As JObject = JsonConvert.DeserializeObject(Of JObject)(pMessage)
        pData.ReturnCode = jResult("ErrorCode")
        pData.ReturnMsg = jResult("ErrorMsg")
        pData.ReturnCode = bmBase.FixLenRightWith0(pData.ReturnCode, 4)
        If pData.ReturnCode <> "0000" Then Exit Sub

        Select Case pData.TxnType
            Case "vipquery"
                pData.Member = jResult("Name")
                pData.Phone = jResult("Phone")
                If jResult("MemberID") IsNot Nothing Then
                    '因為回傳的資料有時候有，有時候沒有
                    pData.MemberID = jResult("MemberID")
                End If
                Dim item As JObject
                ' Each list entry is ID@Name@Quantity and entries are joined by #, e.g. two stamps
                ' give "S1@A@2#S2@B@1". A missing StampReps or CouponReps array raises an error,
                ' leaving later fields unset while ReturnCode is already "0000".
                pData.StampList = ""
                For Each item In jResult("StampReps")
                    If pData.StampList <> "" Then pData.StampList &= "#"
                    pData.StampList &= item("Stamp_ID").ToString
                    pData.StampList &= "@" & item("StampName").ToString
                    pData.StampList &= "@" & item("Quantity").ToString
                Next
                pData.CouponList = ""
                For Each item In jResult("CouponReps")
                    If pData.CouponList <> "" Then pData.CouponList &= "#"
                    pData.CouponList &= item("Coupon_ID").ToString
                    pData.CouponList &= "@" & item("CouponName").ToString
                    pData.CouponList &= "@" & item("Quantity").ToString
                Next

            Case "getpoint"
                pData.TraSerialNo = jResult("TraSerialNo")
            Case "redeemtk"
                ' Only the first RedeemInfoResults entry is read; a missing or empty Cash is
                ' stored as "0".
                Dim jRedeemInfo As JArray = jResult("RedeemInfoResults")
                pData.TraSerialNo = jRedeemInfo(0)("TraSerialNo")
                pData.RemainingQuantity = jRedeemInfo(0)("RemainingQuantity")
                If String.IsNullOrEmpty(jRedeemInfo(0)("Cash")) = True Then
                    pData.DiscountAmt = "0"
                Else
                    pData.DiscountAmt = jRedeemInfo(0)("Cash")
                End If
            Case "redeempt"
                ' For stamps the result array is RedeemPointInfoResults, and Cash is read from the
                ' reply's top level with no default.
                Dim jRedeemInfo As JArray = jResult("RedeemPointInfoResults")
                pData.TraSerialNo = jRedeemInfo(0)("TraSerialNo")
                pData.RemainingQuantity = jRedeemInfo(0)("RemainingQuantity")
                pData.DiscountAmt = jResult("Cash")

            Case Else
                '先不理他
        End Select

sExit:
        On Error Resume Next
        Exit Sub

sParse_Err:
        bmBase.ErrorSave("UGUO_Parse", "")
        GoTo sExit
        Resume Next
    End Sub
End Class
