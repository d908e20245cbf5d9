Imports System.Runtime.InteropServices
Imports System.IO
Imports System.IO.Ports
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Web

Partial Public Class fmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Sends one request to the LINE ticket service and returns a four-character result code, with
    ''' a message for the operator in psReturnMSG. Each branch builds a JSON body signed with an MD5
    ''' hash, posts it through Line_Post, and reads the reply through Line_Parse into lvUdtTkINFO.
    ''' The branch is chosen by the form field msMsgType; the psMsgType parameter is not read. The
    ''' function returns "XXXX" when the type is not handled or when an error is raised before a
    ''' code is set.
    ''' </summary>
    Private Function Call_LINE(ByVal psMsgType As String, ByVal psMsgIn As String, ByRef psReturnMSG As String) As String

        On Error GoTo ErrorHandle

        Dim lvUdtTkINFO As UDT_LineTKInfo

        lvUdtTkINFO = New UDT_LineTKInfo

        ' This preset stays in CodeID when the reply has no CodeId key, so that reply cannot pass
        ' the CodeID = "0" test in REDEEM or CLEARTM.
        lvUdtTkINFO.CodeID = "XXXX"

        ' Each setting comes from the ini file through getIni. An empty value is replaced by the
        ' defaults that follow, so every field used in the hash is filled.
        Dim vStoreNO As String = getIni("StoreNo")
        Dim PosNO As String = getIni("PosNo")
        Dim str1 As String = getIni("String1")
        Dim str2 As String = getIni("String2")
        Dim str3 As String = getIni("String3")
        Dim tid As String = getIni("TID")
        Dim mid As String = getIni("MID")
        Dim sTerminalid As String
        Dim sMid As String
        Dim sOrderno As String
        Dim sFunctionFlag As String
        Dim sBarCode As String
        Dim sEncTerminalid As String
        Dim sHash As String
        Dim sSettleDT As String
        Dim sSignDate As String

        If vStoreNO = "" Then vStoreNO = "000001"
        If PosNO = "" Then PosNO = "01"
        If str1 = "" Then str1 = "YOUR_HASH_KEY1"
        If str2 = "" Then str2 = "YOUR_HASH_KEY2"
        If str3 = "" Then str3 = "SP"
        ' The terminal id falls back to PosNo. The merchant id falls back to a fixed prefix
        ' followed by the store number.
        If tid = "" Then
            sTerminalid = PosNO
        Else
            sTerminalid = tid
        End If
        If mid = "" Then
            sMid = "YOUR_MERCHANT_PREFIX" + vStoreNO
        Else
            sMid = mid

        End If
        ' The sign date is today's date. Only CLEARTM uses it, after reformatting it to
        ' yyyy-MM-dd.
        sSignDate = FormatFS(Now, "yyyy/MM/dd")


        sBarCode = psMsgIn
        ' The order number is str3, then the terminal id, then a twelve-digit yyMMddHHmmss stamp.
        ' With the defaults "SP" and "01" this gives 16 characters. Two calls within the same
        ' second on one terminal get the same number.
        sOrderno = str3 & sTerminalid & Format(Now, "yyMMddHHmmss")

        Dim sOutData As String
        Dim sOutParamList As String

        sOutParamList = ""
        sOutData = ""
        sEncTerminalid = ""
        Call_LINE = "XXXX"

        ' The branch depends on the form-level msMsgType, so the caller must set that field before
        ' calling.
        Select Case msMsgType
            Case "TKINFO"
                sFunctionFlag = "0"
                ' The hash covers key1, order number, merchant id, terminal id, function flag,
                ' barcode and key2, joined in that order. Changing the order or the case changes
                ' the EdcHash value that is sent.
                sHash = CalcMD5(str1 + sOrderno + sMid + sTerminalid + sFunctionFlag + sBarCode + str2)
                Console.WriteLine("EdcHash:" & sHash)
                sHash = UCase(sHash)
                Console.WriteLine("EdcHash:" & sHash)

                ' The JSON object is built by string concatenation in the order EdcHash, Orderno,
                ' Mid, Tid, FunctionFlag, BarCode.
                sOutParamList = QuotStr("EdcHash", False) + ":" + QuotStr(sHash, False)
                sOutParamList = sOutParamList + "," + QuotStr("Orderno", False) + ":" + QuotStr(sOrderno, False)
                sOutParamList = sOutParamList + "," + QuotStr("Mid", False) + ":" + QuotStr(sMid, False)
                sOutParamList = sOutParamList + "," + QuotStr("Tid", False) + ":" + QuotStr(sTerminalid, False)
                sOutParamList = sOutParamList + "," + QuotStr("FunctionFlag", False) + ":" + QuotStr(sFunctionFlag, False)
                sOutParamList = sOutParamList + "," + QuotStr("BarCode", False) + ":" + QuotStr(sBarCode, False)
                sOutData = "{" + sOutParamList + "}"
                WriteLog(sOutData)

                Dim sResult As String
                ' The query and REDEEM both post to TicketCheck. Only FunctionFlag tells them
                ' apart: "0" here, "1" for REDEEM.
                sResult = Line_Post("/Line_POS/TicketCheck", sOutData)
                WriteLog(sResult)

                ' Line_Parse fills lvUdtTkINFO by reference. Its return value is ignored, and the
                ' result comes from Status.
                Line_Parse(sResult, lvUdtTkINFO)

                psReturnMSG = lvUdtTkINFO.Status
                ' Status "2" maps to code "2" and Status "3" to code "3". Status "0" or "1" means
                ' unused and gives "0000". Any other status, including an empty one when the reply
                ' has no Status key, gives "9999" with the reply's CodeDescription as the message.
                Select Case lvUdtTkINFO.Status
                    Case "2"
                        psReturnMSG = "已使用"
                        lvUdtTkINFO.CodeID = "2"
                    Case "3"
                        psReturnMSG = "已作廢"
                        lvUdtTkINFO.CodeID = "3"
                    Case "0", "1"
                        psReturnMSG = "未使用"
                        lvUdtTkINFO.CodeID = "0000"
                    Case Else
                        psReturnMSG = lvUdtTkINFO.CodeDscp
                        lvUdtTkINFO.CodeID = "9999"
                End Select

                Call_LINE = lvUdtTkINFO.CodeID
            Case "REDEEM"
                ' This branch matches the query except that FunctionFlag is "1". The hash
                ' therefore differs even for the same barcode and order number.
                sFunctionFlag = "1"
                sHash = CalcMD5(str1 + sOrderno + sMid + sTerminalid + sFunctionFlag + sBarCode + str2)
                Console.WriteLine("EdcHash:" & sHash)
                sHash = UCase(sHash)
                Console.WriteLine("EdcHash:" & sHash)

                sOutParamList = QuotStr("EdcHash", False) + ":" + QuotStr(sHash, False)
                sOutParamList = sOutParamList + "," + QuotStr("Orderno", False) + ":" + QuotStr(sOrderno, False)
                sOutParamList = sOutParamList + "," + QuotStr("Mid", False) + ":" + QuotStr(sMid, False)
                sOutParamList = sOutParamList + "," + QuotStr("Tid", False) + ":" + QuotStr(sTerminalid, False)
                sOutParamList = sOutParamList + "," + QuotStr("FunctionFlag", False) + ":" + QuotStr(sFunctionFlag, False)
                sOutParamList = sOutParamList + "," + QuotStr("BarCode", False) + ":" + QuotStr(sBarCode, False)
                sOutData = "{" + sOutParamList + "}"
                WriteLog(sOutData)

                Dim sResult As String
                sResult = Line_Post("/Line_POS/TicketCheck", sOutData)
                WriteLog(sResult)

                Line_Parse(sResult, lvUdtTkINFO)
                ' Line_Parse turns CodeId "success" into "0", so only that value or a literal "0"
                ' counts as success. Any other code goes through FixLenRight with width 4 before
                ' it is returned.
                If lvUdtTkINFO.CodeID <> "0" Then
                    psReturnMSG = lvUdtTkINFO.CodeDscp
                    Call_LINE = FixLenRight(lvUdtTkINFO.CodeID, 4)
                    Exit Function
                Else
                    ' On success the message is "ProductID,Price,ProductName". Line_Parse has
                    ' already copied ProductID into Price when ValFS of ProductID is above zero.
                    psReturnMSG = lvUdtTkINFO.ProductID + "," + lvUdtTkINFO.Price + "," + lvUdtTkINFO.ProductName
                End If

                Call_LINE = "0000"
            Case "CLEARTM"
                ' The settlement date is today, as yyyy-MM-dd. In the hash it takes the place of
                ' the function flag and the barcode.
                sSettleDT = FormatFS(sSignDate, "yyyy-MM-dd")
                sHash = CalcMD5(str1 + sOrderno + sMid + sTerminalid + sSettleDT + str2)
                Console.WriteLine("EdcHash:" & sHash)
                sHash = UCase(sHash)
                Console.WriteLine("EdcHash:" & sHash)

                sOutParamList = QuotStr("EdcHash", False) + ":" + QuotStr(sHash, False)
                sOutParamList = sOutParamList + "," + QuotStr("Orderno", False) + ":" + QuotStr(sOrderno, False)
                sOutParamList = sOutParamList + "," + QuotStr("Mid", False) + ":" + QuotStr(sMid, False)
                sOutParamList = sOutParamList + "," + QuotStr("Tid", False) + ":" + QuotStr(sTerminalid, False)
                sOutParamList = sOutParamList + "," + QuotStr("SettleDT", False) + ":" + QuotStr(sSettleDT, False)
                sOutData = "{" + sOutParamList + "}"
                WriteLog(sOutData)

                Dim sResult As String
                sResult = Line_Post("/Line_POS/Settlement", sOutData)
                WriteLog(sResult)

                ' The "Y" flag makes Line_Parse extract the settlement list. On success
                ' psReturnMSG receives that flattened list instead of a description.
                lvUdtTkINFO.SettlementList = "Y"
                Line_Parse(sResult, lvUdtTkINFO)
                If lvUdtTkINFO.CodeID <> "0" Then
                    psReturnMSG = lvUdtTkINFO.CodeDscp
                    Call_LINE = FixLenRight(lvUdtTkINFO.CodeID, 4)
                    Exit Function
                Else
                    psReturnMSG = lvUdtTkINFO.SettlementList
                End If
                Call_LINE = "0000"
            ' An unhandled type only sets the message, so the return value stays "XXXX".
            Case Else
                psReturnMSG = "本功能還未支援:" & msMsgType
        End Select

' Any runtime error is logged through ErrorSave, then the function exits with whatever return
' value was set last.
ExitHere:
        On Error Resume Next
        Exit Function
ErrorHandle:
        Call ErrorSave("Call_LINE", "")
        GoTo ExitHere
        Resume Next
    End Function

    ''' <summary>
    ''' Sends ticket numbers to a draw service one at a time and collects each two-character check
    ''' code. psMsgIn is comma-separated. Element 0 is skipped, the last element is the order total,
    ''' and the elements between are ticket numbers. For example, "X,T1,T2,500" posts T1 and T2 with
    ''' total 500 and could return "11,11" with code "0000". Once the loop finishes, a summary line
    ''' goes to a daily IN_ file.
    ''' </summary>
    Private Function Call_TRDL(ByVal psMsgType As String, ByVal psMsgIn As String, ByRef psReturnMSG As String) As String

        On Error GoTo ErrorHandle

        Dim lvUdtTkINFO As UDT_TKINFO

        lvUdtTkINFO = New UDT_TKINFO
        Call_TRDL = "XXXX"

        Select Case msMsgType
            Case "TKINFO"
                ' This fallback is stored in the form field msTKWebURL, so Line_Post and GOTK_Post
                ' also use it on later calls.
                If msTKWebURL = "" Then
                    msTKWebURL = "http://lottery.example/posApi.php"
                End If

                Dim sTicketNo() As String = Split(psMsgIn, ",")
                ' With no comma in psMsgIn there is one element. The loop from 1 to -1 then runs
                ' zero times and ErrorCode stays "xxxx".
                Dim lvOrderTotal As String = sTicketNo(UBound(sTicketNo))
                Dim lvToken As String
                Dim lvData As String = ""
                Dim lvTKNO As String
                Dim sInParamList As String


                lvUdtTkINFO.ErrorCode = "xxxx"
                psReturnMSG = ""
                For iI As Integer = 1 To UBound(sTicketNo) - 1
                    lvTKNO = sTicketNo(iI)

                    ' The token is the MD5 of the ticket number, a fixed prefix, the order total
                    ' and a fixed suffix, in that order.
                    lvToken = CalcMD5(lvTKNO & "YOUR_TOKEN_PREFIX" & lvOrderTotal & "YOUR_TOKEN_SUFFIX")
                    ' The body is form-encoded, and every value is URL-encoded.
                    sInParamList = "no_number=" & HttpUtility.UrlEncode(lvTKNO) & "&order_total=" & HttpUtility.UrlEncode(lvOrderTotal) + "&token_check=" & HttpUtility.UrlEncode(lvToken)
                    lvData = TRDL_Post(msTKWebURL, sInParamList)
                    ' An empty reply stops the loop with "9999" and skips the IN_ file write.
                    ' TRDL_Post also returns an empty result after an error. Codes from earlier
                    ' tickets stay in psReturnMSG.
                    If lvData = "" Then
                        lvUdtTkINFO.ErrorCode = "9999"
                        GoTo ExitTKINFO
                    Else
                        '同 String.Right()
                        lvData = RightFS(lvData, 2)
                        ' A comma is added before every code except the first, so codes appear in
                        ' ticket order, e.g. "11,03".
                        If psReturnMSG <> "" Then
                            psReturnMSG = psReturnMSG & ","
                        End If
                        ' Every case appends the two-character code to psReturnMSG. Only ErrorMsg
                        ' differs between cases.
                        Select Case lvData
                            Case "11"
                                psReturnMSG = psReturnMSG + lvData
                            Case "01"
                                lvUdtTkINFO.ErrorMsg = "有缺少回傳參數之[抽獎亂碼序號]"
                                psReturnMSG = psReturnMSG + lvData
                            Case "02"
                                lvUdtTkINFO.ErrorMsg = "有缺少回傳參數之[發票金額]"
                                psReturnMSG = psReturnMSG + lvData
                            Case "03"
                                lvUdtTkINFO.ErrorMsg = "加密亂碼有問題"
                                psReturnMSG = psReturnMSG + lvData
                            Case Else
                                lvUdtTkINFO.ErrorMsg = "其它未知的問題"
                                psReturnMSG = psReturnMSG + lvData
                        End Select
                        ' After the first non-empty reply this test always passes, so ErrorCode
                        ' becomes "0000" whatever codes were returned.
                        If psReturnMSG.Trim <> "" Then
                            lvUdtTkINFO.ErrorCode = "0000"
                        End If
                    End If
                    ' Each ticket and its two-character code are logged through WriteLog.
                    WriteLog(lvTKNO + "=" + lvData)
                Next

                ' The summary is written to IN_MMdd.txt under App.Path. The file for the same MMdd
                ' thirty days earlier is deleted first. Only that one day's file is removed, so
                ' files from days the program did not run stay on disk.
                Dim lvMsg As String = "TRDL" & psMsgType & "  " & lvUdtTkINFO.ErrorCode & psMsgIn
                Dim lvFN As String = App.Path & "\" & "IN_" & FormatFS(Now, "MMdd") & ".txt"
                Dim lvOldFN As String = App.Path & "\" & "IN_" & FormatFS(DateAdd(DateInterval.Day, -30, Now), "MMdd") & ".txt"
                If FileExists(lvOldFN) Then
                    File.Delete(lvOldFN)
                End If
                WriteText(lvMsg, lvFN, Nothing)
ExitTKINFO:
                ' ExitTKINFO is the jump target for an empty reply. It returns "9999" from there,
                ' or "0000"/"xxxx" after the loop.
                Call_TRDL = lvUdtTkINFO.ErrorCode
            Case Else
                psReturnMSG = "本功能還未支援:" & msMsgType
        End Select

ExitHere:
        On Error Resume Next
        Exit Function
ErrorHandle:
        Call ErrorSave("Call_TRDL", "")
        GoTo ExitHere
        Resume Next
    End Function

    ''' <summary>
    ''' Queries or redeems a ticket on the GOTK service and maps the reply to a four-character code.
    ''' Each request is signed with the MD5 of the server time from /Site/Time followed by msTKBNo
    ''' and msTKCustID. The ticket number comes from the form field msMsgText, not from psMsgIn.
    ''' Replies are read by GOTK_Parse into lvUdtTkINFO.
    ''' </summary>
    Private Function Call_GOTK(ByVal psMsgType As String, ByVal psMsgIn As String, ByRef psReturnMSG As String) As String

        On Error GoTo ErrorHandle

        Dim lvUdtTkINFO As UDT_TKINFO

        ' These presets stay in place when the reply lacks the matching keys. With no errorCode
        ' key, "XXXX" is returned as the code.
        lvUdtTkINFO.ErrorCode = "XXXX"
        lvUdtTkINFO.ErrorMsg = ""
        lvUdtTkINFO.Status = ""
        lvUdtTkINFO.Price = ""
        lvUdtTkINFO.AuthCode = ""

        Dim lvTxn As String = ""
        Call_GOTK = "XXXX"

        Select Case msMsgType
            Case "TKINFO"
                ' check ntp
                Dim lvMsg As String
                Dim lvToken As String
                Dim sInData As String
                Dim sOutData As String

                ' The same server time goes into both the token and the time field, so the two
                ' must come from this one call.
                lvMsg = GOTK_Post("/Site/Time", "")
                lvToken = CalcMD5(lvMsg & msTKBNo & msTKCustID)
                sInData = "token=" & HttpUtility.UrlEncode(lvToken) & "&customer_id=" & HttpUtility.UrlEncode(msTKCustID) & "&time=" & HttpUtility.UrlEncode(lvMsg) & "&ticket_no=" & HttpUtility.UrlEncode(msMsgText)
                sOutData = GOTK_Post("/Partner/Tickets/GetInfo", sInData)
                GOTK_Parse(sOutData, lvUdtTkINFO)
                ' Status "0" gives "0000", and "1", "2", "3" give "0091", "0092", "0093". Any
                ' other status gives "0099". A non-"0000" errorCode is returned unchanged.
                If lvUdtTkINFO.ErrorCode = "0000" Then
                    Select Case lvUdtTkINFO.Status
                        Case "0"
                            psReturnMSG = "連線查詢OK, 票券可使用. 票號:" & msMsgText
                            Return "0000"
                        Case "1"
                            psReturnMSG = "連線查詢本票券已使用. 票號:" & msMsgText
                            Return "0091"
                        Case "2"
                            psReturnMSG = "連線查詢本票券已作廢. 票號:" & msMsgText
                            Return "0092"
                        Case "3"
                            psReturnMSG = "連線查詢本票券已信託逾期. 票號:" & msMsgText
                            Return "0093"
                        Case Else
                            psReturnMSG = "連線查詢本票券有問題, 狀態為:" & lvUdtTkINFO.Status & ". 票號:" & msMsgText
                            Return "0099"
                    End Select
                Else
                    psReturnMSG = "連線作業失敗,請聯絡發行商客服查詢. 票號:" & msMsgText
                    Return lvUdtTkINFO.ErrorCode
                End If
                Return lvUdtTkINFO.ErrorCode
            Case "REDEEM"
                Dim lvPrice As String
                Dim lvMsg As String
                Dim lvToken As String
                Dim sInData As String
                Dim sOutData As String

                lvMsg = GOTK_Post("/Site/Time", "")
                lvToken = CalcMD5(lvMsg & msTKBNo & msTKCustID)
                sInData = "token=" & HttpUtility.UrlEncode(lvToken) & "&customer_id=" & HttpUtility.UrlEncode(msTKCustID) & "&time=" & HttpUtility.UrlEncode(lvMsg) & "&ticket_no=" & HttpUtility.UrlEncode(msMsgText)
                sOutData = GOTK_Post("/Partner/Tickets/GetInfo", sInData)
                GOTK_Parse(sOutData, lvUdtTkINFO)
                ' Redemption first repeats the query. Only Status "0" falls through to the redeem
                ' call; every other status returns here.
                If lvUdtTkINFO.ErrorCode = "0000" Then
                    Select Case lvUdtTkINFO.Status
                        Case "0"
                        Case "1"
                            psReturnMSG = "連線查詢本票券已使用. 票號:" & msMsgText
                            Return "0091"
                        Case "2"
                            psReturnMSG = "連線查詢本票券已作廢. 票號:" & msMsgText
                            Return "0092"
                        Case "3"
                            psReturnMSG = "連線查詢本票券已信託逾期. 票號:" & msMsgText
                            Return "0093"
                        Case Else
                            psReturnMSG = "連線查詢本票券有問題, 狀態為:" & lvUdtTkINFO.Status & ". 票號:" & msMsgText
                            Return "0099"
                    End Select
                Else
                    psReturnMSG = "連線作業失敗,請聯絡發行商客服查詢. 票號:" & msMsgText
                    Return lvUdtTkINFO.ErrorCode
                End If

                ' The price is saved before the redeem reply is parsed into the same structure. It
                ' is then restored, so the message shows the price from the query.
                lvPrice = lvUdtTkINFO.Price
                lvMsg = GOTK_Post("/Site/Time", "")
                lvToken = CalcMD5(lvMsg & msTKBNo & msTKCustID)
                ' A fresh server time and token are fetched. The redeem body also carries the user
                ' id and password fields.
                sInData = "token=" & HttpUtility.UrlEncode(lvToken) & "&customer_id=" & HttpUtility.UrlEncode(msTKCustID) & "&userid=" & HttpUtility.UrlEncode(msTKUserID) & "&userpw=" & HttpUtility.UrlEncode(msTKUserPWD) & "&time=" & HttpUtility.UrlEncode(lvMsg) & "&ticket_no=" & HttpUtility.UrlEncode(msMsgText)
                sOutData = GOTK_Post("/Partner/Tickets/Redeem", sInData)
                GOTK_Parse(sOutData, lvUdtTkINFO)
                lvUdtTkINFO.Price = lvPrice
                If lvUdtTkINFO.ErrorCode = "0000" Then
                    ' After redeeming, Status "1" means success.
                    If lvUdtTkINFO.Status = "1" Then
                        psReturnMSG = "連線兌換成功. 金額:" & lvUdtTkINFO.Price & ", 票號:" & msMsgText
                        Return "0000"
                    Else
                        psReturnMSG = "連線兌換失敗, 請聯絡發行商客服查詢. 票號:" & msMsgText
                        Return "0091"
                    End If
                Else
                    psReturnMSG = "連線作業失敗,請聯絡發行商客服查詢. 票號:" & msMsgText
                    Return lvUdtTkINFO.ErrorCode
                End If
            ' Writes a token computed from a fixed time and number to txtMsg so it can be compared
            ' by eye. This assigns msTKBNo, and that new value is used by every later GOTK token.
            Case "GOTEST"
                Dim lvMsg As String
                Dim lvToken As String
                lvMsg = "1443497223"
                msTKBNo = "12345678"
                txtMsg.AppendText("Msg: " & lvMsg & msTKBNo & msTKCustID)
                txtMsg.AppendText(vbCrLf)
                lvToken = CalcMD5(lvMsg & msTKBNo & msTKCustID)
                txtMsg.AppendText("sToken: " & lvToken)
                txtMsg.AppendText(vbCrLf)

                txtMsg.AppendText("sToken=>EXPECTED_TOKEN")
                txtMsg.AppendText(vbCrLf)

                If lvMsg <> "" Then
                    psReturnMSG = lvMsg
                End If

                txtMsg.AppendText("sIn=" & lvTxn)
                txtMsg.AppendText(vbCrLf)
                GOTK_Parse(lvTxn, lvUdtTkINFO)
                txtMsg.AppendText("ErrorCode=" & lvUdtTkINFO.ErrorCode)
                txtMsg.AppendText(vbCrLf)
                txtMsg.AppendText("ErrorMsg=" & lvUdtTkINFO.ErrorMsg)
                txtMsg.AppendText(vbCrLf)
                txtMsg.AppendText("Price=" & lvUdtTkINFO.Price)
                txtMsg.AppendText(vbCrLf)
                txtMsg.AppendText("AuthCode=" & lvUdtTkINFO.AuthCode)
                txtMsg.AppendText(vbCrLf)
            ' Fetches the server time, shows it in txtMsg and returns it in psReturnMSG when it is
            ' not empty.
            Case "STTIME"
                Dim lvMsg As String
                Dim lvToken As String
                ' check ntp
                lvMsg = GOTK_Post("/Site/Time", "")
                txtMsg.AppendText("/Site/time: " & lvMsg)
                txtMsg.AppendText(vbCrLf)
                lvToken = CalcMD5(lvMsg & msTKBNo & msTKCustID)

                If lvMsg <> "" Then
                    psReturnMSG = lvMsg
                End If
            Case Else
                psReturnMSG = "本功能還未支援:" & msMsgType
        End Select

ExitHere:
        On Error Resume Next
        Exit Function
ErrorHandle:
        Call ErrorSave("Call_GOTK", "")
        GoTo ExitHere
        Resume Next
    End Function

    ''' <summary>
    ''' Reads a flat JSON reply by removing braces, splitting on commas, stripping quotes and
    ''' splitting each pair on colons. Keys are matched case-sensitively, and unknown keys are
    ''' ignored. A value is cut at its first colon or comma. A pair without a colon raises an error,
    ''' which is logged, and the fields set before it are kept.
    ''' </summary>
    Private Sub GOTK_Parse(ByVal psMsg As String, ByRef puTKINFO As UDT_TKINFO)

        On Error GoTo ErrorHandle

        Dim sRowData() As String
        Dim sKeyData() As String
        Dim sData As String = psMsg
        Dim sRowDatum As String

        sData = Replace(psMsg, "{", "")
        sData = Replace(sData, "}", "")
        sRowData = Split(sData, ",")
        ' {"errorCode":"0000","errorMsg":"Success","status":"1","price":"1000","auth_code":"案件已完成"}
        For Each sRowDatum In sRowData
            sData = Replace(sRowDatum, """", "")
            sKeyData = Split(sData, ":")
            If sKeyData(0) = "errorCode" Then
                puTKINFO.ErrorCode = sKeyData(1)
            ElseIf sKeyData(0) = "errorMsg" Then
                puTKINFO.ErrorMsg = sKeyData(1)
            ElseIf sKeyData(0) = "status" Then
                puTKINFO.Status = sKeyData(1)
            ElseIf sKeyData(0) = "price" Then
                puTKINFO.Price = sKeyData(1)
            ElseIf sKeyData(0) = "auth_code" Then
                puTKINFO.AuthCode = sKeyData(1)
            End If
        Next

ExitHere:
        On Error Resume Next
        Exit Sub
ErrorHandle:
        Call ErrorSave("GOTK_Parse", "")
        GoTo ExitHere
        Resume Next
    End Sub

    ''' <summary>
    ''' Posts a UTF-8 JSON body to msTKWebURL plus the endpoint. It reads the reply in the system
    ''' default encoding and URL-decodes it. On error the function exits without setting its result,
    ''' so it returns Nothing, which VB string comparison treats as equal to "".
    ''' </summary>
    Private Function Line_Post(ByVal psEndPoint As String, ByVal psSendMsg As String) As String

        On Error GoTo ErrorHandle

        Dim sRet As String = ""

        ' This setting is process-wide, so it also applies to GOTK_Post and TRDL_Post requests
        ' made afterwards.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        Dim tRequest As WebRequest = WebRequest.Create(msTKWebURL & psEndPoint)
        tRequest.Method = "POST"
        Dim byteArray As Byte() = System.Text.ASCIIEncoding.UTF8.GetBytes(psSendMsg)
        tRequest.ContentType = "application/json"
        tRequest.ContentLength = byteArray.Length
        Dim dataStream As Stream = tRequest.GetRequestStream()

        dataStream.Write(byteArray, 0, byteArray.Length)
        dataStream.Close()
        Dim tResponse As WebResponse = tRequest.GetResponse()
        Console.WriteLine((DirectCast(tResponse, HttpWebResponse)).StatusDescription)
        dataStream = tResponse.GetResponseStream()
        ' The same default encoding is used for both reading and URL-decoding, so non-ASCII text
        ' depends on the machine's code page.
        Dim tReader As StreamReader = New StreamReader(dataStream, System.Text.Encoding.Default)
        sRet = tReader.ReadToEnd()
        tReader.Close()
        tResponse.Close()
        sRet = HttpUtility.UrlDecode(sRet, System.Text.Encoding.Default)

        Return sRet

ExitHere:
        On Error Resume Next
        Exit Function
ErrorHandle:
        Call ErrorSave("Line_Post", "")
        GoTo ExitHere
        Resume Next
    End Function

    ''' <summary>
    ''' Posts a form-encoded UTF-8 body to msTKWebURL plus the endpoint and returns the raw reply
    ''' read as UTF-8. An empty psSendMsg sends a POST with no body.
    ''' </summary>
    Private Function GOTK_Post(ByVal psEndPoint As String, ByVal psSendMsg As String) As String

        On Error GoTo ErrorHandle

        Dim sRet As String = ""

        Dim tRequest As WebRequest = WebRequest.Create(msTKWebURL & psEndPoint)
        tRequest.Method = "POST"
        ' Mono sends no length for a POST without a body (/Site/Time), which servers refuse (411).
        tRequest.ContentLength = 0
        If psSendMsg <> "" Then
            Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(psSendMsg)
            tRequest.ContentType = "application/x-www-form-urlencoded"
            tRequest.ContentLength = byteArray.Length
            Dim dataStream As Stream = tRequest.GetRequestStream()
            dataStream.Write(byteArray, 0, byteArray.Length)
            dataStream.Close()
        End If
        Dim tResponse As WebResponse = tRequest.GetResponse()
        Console.WriteLine((DirectCast(tResponse, HttpWebResponse)).StatusDescription)
        Dim dataStream1 As Stream = tResponse.GetResponseStream()
        Dim tReader As StreamReader = New StreamReader(dataStream1, System.Text.Encoding.UTF8)
        Dim sResponseFromServer As String = tReader.ReadToEnd()
        tReader.Close()
        dataStream1.Close()
        tResponse.Close()
        sRet = sResponseFromServer

        GOTK_Post = sRet

ExitHere:
        On Error Resume Next
        Exit Function
ErrorHandle:
        Call ErrorSave("GOTK_Post", "")
        GoTo ExitHere
        Resume Next
    End Function

    ''' <summary>
    ''' Uses the same flat splitting as GOTK_Parse but keeps only check_status, as ErrorCode, and
    ''' maps it to ErrorMsg. When the reply has no check_status, the previous ErrorCode is kept and
    ''' mapped as it stands.
    ''' </summary>
    Private Sub TRDL_Parse(ByVal psMsg As String, ByRef puTKINFO As UDT_TKINFO)

        On Error GoTo ErrorHandle

        Dim sRowData() As String
        Dim sKeyData() As String
        Dim sData As String = psMsg
        Dim sRowDatum As String

        sData = Replace(psMsg, "{", "")
        sData = Replace(sData, "}", "")
        sRowData = Split(sData, ",")
        ' {"check_result":"ok","check_status":"11"}
        For Each sRowDatum In sRowData
            sData = Replace(sRowDatum, """", "")
            sKeyData = Split(sData, ":")
            If sKeyData(0) = "check_status" Then
                puTKINFO.ErrorCode = sKeyData(1)
            End If
        Next
        Select Case puTKINFO.ErrorCode
            Case "11"
                puTKINFO.ErrorMsg = ""
            Case "01"
                puTKINFO.ErrorMsg = "有缺少回傳參數之[抽獎亂碼序號]"
            Case "02"
                puTKINFO.ErrorMsg = "有缺少回傳參數之([發票金額])"
            Case "03"
                puTKINFO.ErrorMsg = "加密亂碼有問題"
            Case Else
                puTKINFO.ErrorMsg = "上傳抽獎序號出了其它問題"
        End Select

ExitHere:
        On Error Resume Next
        Exit Sub
ErrorHandle:
        Call ErrorSave("TRD_Parse", "")
        GoTo ExitHere
        Resume Next
    End Sub

    ''' <summary>
    ''' Unlike Line_Post and GOTK_Post, psEndPoint here is the complete URL and is not appended to
    ''' msTKWebURL. With an empty body no ContentLength is set.
    ''' </summary>
    Private Function TRDL_Post(ByVal psEndPoint As String, ByVal psSendMsg As String) As String

        On Error GoTo ErrorHandle

        Dim sRet As String = ""

        Dim tRequest As WebRequest = WebRequest.Create(psEndPoint)
        tRequest.Method = "POST"
        If psSendMsg <> "" Then
            Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(psSendMsg)
            tRequest.ContentType = "application/x-www-form-urlencoded"
            tRequest.ContentLength = byteArray.Length
            Dim dataStream As Stream = tRequest.GetRequestStream()
            dataStream.Write(byteArray, 0, byteArray.Length)
            dataStream.Close()
        End If
        Dim tResponse As WebResponse = tRequest.GetResponse()
        Console.WriteLine((DirectCast(tResponse, HttpWebResponse)).StatusDescription)
        Dim dataStream1 As Stream = tResponse.GetResponseStream()
        Dim tReader As StreamReader = New StreamReader(dataStream1, System.Text.Encoding.UTF8)
        Dim sResponseFromServer As String = tReader.ReadToEnd()
        tReader.Close()
        dataStream1.Close()
        tResponse.Close()
        sRet = sResponseFromServer

        TRDL_Post = sRet

ExitHere:
        On Error Resume Next
        Exit Function
ErrorHandle:
        Call ErrorSave("TRDL_Post", "")
        GoTo ExitHere
        Resume Next
    End Function

End Class
