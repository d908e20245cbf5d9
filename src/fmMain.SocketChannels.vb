' Sends requests from fmMain to several payment, ticket and membership services and turns each
' reply into a four-character return code plus a message. Each Call_ routine builds a text frame
' (msTKAPID, an eight-character type field, then the caller's comma-separated payload), logs it
' and passes it to a matching _Post routine. The routine then splits the reply into code and
' message for the caller through psReturnMSG. Call_OCARD differs: it posts form data to web
' endpoints under the TKWEBURL setting, using a token cached in the BK3/OCARD settings that an
' AUTH call refreshes. Call_EDEN needs a prior TKSIGN call to store a work key.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Imports System.Security.Cryptography
Imports System.Web
Imports Newtonsoft.Json
Imports System.Net.Sockets
Imports System.Web.HttpUtility

Partial Public Class fmMain
    Inherits Form


    ''' <summary>
    ''' Host and port come from the LPAY ini section, falling back to the global HostIP and Port
    ''' keys when either is empty. Failures return a text that still parses as code plus message: a
    ''' connect failure gives code "99XX" and a send/receive failure gives "982X", each followed by
    ''' the translated message text.
    ''' </summary>
    Private Function LPAY_Post(ByVal psSendMsg As String) As String
        Dim SocksObj As New Sockets.TcpClient    'SOCKET物件
        Dim NetStrm As Sockets.NetworkStream     'Send與Recv使用
        Dim lsRecvMsg As String
        Dim lsPort As String = bmBase.getIni("LPAY", "Port")
        Dim lsHostIP As String = bmBase.getIni("LPAY", "HostIP")
        If lsPort = "" Then lsPort = bmBase.getIni("Port")
        If lsHostIP = "" Then lsHostIP = bmBase.getIni("HostIP")
        lsRecvMsg = ""
        If bmBase.SockConnect(SocksObj, lsHostIP, lsPort, lsRecvMsg, 30) = False Then
            SocksObj.Close()
            Return "99" & "XX" & bmBase._T("無法連線到雲服務", "")
        End If
        NetStrm = SocksObj.GetStream
        ' The "N" and 92 arguments are passed to bmBase.SockSendRecv exactly as they are in
        ' PAY6_Post and SPGY_Post.
        If bmBase.SockSendRecv(NetStrm, psSendMsg, lsRecvMsg, "N", 92) = False Then
            SocksObj.Close()
            Return "98" & "2X" & bmBase._T("Send Error", "")
        End If
        ' The first 10 characters of the reply are dropped, so the caller's LeftFS(…, 4) reads the
        ' return code starting at character 11 of the raw reply.
        Return Mid(lsRecvMsg, 11) 'Recv.Data
    End Function

    ''' <summary>
    ''' Same flow as LPAY_Post but reads the PAY6 ini section. Both failure paths return code
    ''' "99XX", and on success the first 12 characters of the reply are dropped rather than 10.
    ''' </summary>
    Private Function PAY6_Post(ByVal psSendMsg As String) As String
        Dim SocksObj As New Sockets.TcpClient    'SOCKET物件
        Dim NetStrm As Sockets.NetworkStream     'Send與Recv使用
        Dim lsRecvMsg As String
        Dim lsPort As String = bmBase.getIni("PAY6", "Port")
        Dim lsHostIP As String = bmBase.getIni("PAY6", "HostIP")
        If lsPort = "" Then lsPort = bmBase.getIni("Port")
        If lsHostIP = "" Then lsHostIP = bmBase.getIni("HostIP")
        lsRecvMsg = ""
        If bmBase.SockConnect(SocksObj, lsHostIP, lsPort, lsRecvMsg, 30) = False Then
            SocksObj.Close()
            Return "99" & "XX" & bmBase._T("無法連線到雲服務", "")
        End If
        NetStrm = SocksObj.GetStream
        If bmBase.SockSendRecv(NetStrm, psSendMsg, lsRecvMsg, "N", 92) = False Then
            SocksObj.Close()
            Return "99" & "XX" & bmBase._T("Send Error", "")
        End If
        Return Mid(lsRecvMsg, 13) 'Recv.Data
    End Function

    ''' <summary>
    ''' Builds an EDEN frame for TKSIGN, REDEEM, CANCEL or QUERY. Every type except TKSIGN needs the
    ''' WorkKey that a successful TKSIGN stores in the EDEN ini section. Without it the routine
    ''' returns "9ERR" and an instruction message, and nothing is sent.
    ''' </summary>
    Private Function Call_EDEN(ByVal psMsgType As String, ByVal psMsgIn As String, ByRef psReturnMSG As String) As String
        ' On any runtime error, ErrorHandle records it with ErrorSave and Resume Next continues at
        ' the statement after the one that failed. A failure therefore does not stop the routine.
        On Error GoTo ErrorHandle
        Dim lsSendText As String = ""
        Dim lsReturnText As String = ""
        Dim lsWorkKey As String = getIni("EDEN", "WorkKey")
        Dim lsSignDate As String = getIni("EDEN", "SignDate")
        Select Case psMsgType.Trim.ToUpper
            Case "TKSIGN"
                lsSendText = msTKAPID & "TKSIGN00" & psMsgIn
            Case "REDEEM"
                If lsWorkKey = "" Then
                    psReturnMSG = "請先做SIGN交易,才能使用宜睿票券功能"
                    Return "9" & "ERR"
                End If
                ' The work key is appended as the last comma-separated field after the caller's
                ' payload.
                lsSendText = msTKAPID & "REDEEM00" & psMsgIn & "," & lsWorkKey
            Case "CANCEL"
                If lsWorkKey = "" Then
                    psReturnMSG = "請先做SIGN交易,才能使用宜睿票券功能"
                    Return "9" & "ERR"
                End If
                lsSendText = msTKAPID & "CANCEL00" & psMsgIn & "," & lsWorkKey
            Case "QUERY"
                If lsWorkKey = "" Then
                    psReturnMSG = "請先做SIGN交易,才能使用宜睿票券功能"
                    Return "9" & "ERR"
                End If
                ' "QUERY " carries a trailing space so the type field stays six characters before
                ' "00", matching the width of TKSIGN, REDEEM and CANCEL.
                lsSendText = msTKAPID & "QUERY 00" & psMsgIn & "," & lsWorkKey
        End Select
        Call bmBase.WriteLog(lsSendText)
        lsReturnText = EDEN_Post(lsSendText)
        Call bmBase.WriteLog(lsReturnText)

        ' A reply such as "0000ABC" gives return code "0000" and message "ABC". A post failure
        ' text "99XX…" gives code "99XX" and the error text.
        Dim lsReturnCode As String = bmBase.LeftFS(lsReturnText, 4)
        psReturnMSG = Mid(lsReturnText, 5)

        ' Only TKSIGN changes stored state. On success the reply message becomes the WorkKey and
        ' today's date is saved as SignDate. On any other code the key is cleared, so REDEEM,
        ' CANCEL and QUERY refuse to run until a new sign succeeds.
        If psMsgType.Trim.ToUpper = "TKSIGN" Then
            If lsReturnCode = "0000" Then
                Call bmBase.putIni("EDEN", "WorkKey", psReturnMSG)
                Call bmBase.putIni("EDEN", "SignDate", bmBase.FormatFS(Now, "yyyyMMdd"))
            Else
                Call bmBase.putIni("EDEN", "WorkKey", "")
            End If
        End If

        Return lsReturnCode
ErrorHandle:
        Call bmBase.ErrorSave("Call_EDEN", "")
        Resume Next
    End Function
    ''' <summary>
    ''' Passes the caller's type through unchanged, upper-cased and trimmed, with "00" after it,
    ''' instead of mapping it the way Call_EDEN and Call_JKOS do.
    ''' </summary>
    Private Function Call_SPGY(ByVal psMsgType As String, ByVal psMsgIn As String, ByRef psReturnMSG As String) As String
        On Error GoTo ErrorHandle
        Dim lsSendText As String = ""
        Dim lsReturnText As String = ""
        lsSendText = msTKAPID & psMsgType.Trim.ToUpper & "00" & psMsgIn
        Call bmBase.WriteLog(lsSendText)
        lsReturnText = SPGY_Post(lsSendText)
        Call bmBase.WriteLog(lsReturnText)
        Dim lsReturnCode As String = bmBase.LeftFS(lsReturnText, 4)
        psReturnMSG = Mid(lsReturnText, 5)
        Return lsReturnCode
ErrorHandle:
        Call bmBase.ErrorSave("Call_SPGY", "")
        Resume Next
    End Function
    ''' <summary>
    ''' Reads only the SPGY ini section with no global fallback, passes 60 rather than 30 to
    ''' SockConnect, and returns code "99XX" on either failure. On success it drops the first 10
    ''' reply characters.
    ''' </summary>
    Private Function SPGY_Post(ByVal psSendMsg As String) As String
        Dim SocksObj As New Sockets.TcpClient    'SOCKET物件
        Dim NetStrm As Sockets.NetworkStream     'Send與Recv使用
        Dim lsRecvMsg As String
        Dim lsPort As String = bmBase.getIni("SPGY", "Port")
        Dim lsHostIP As String = bmBase.getIni("SPGY", "HostIP")
        lsRecvMsg = ""
        If bmBase.SockConnect(SocksObj, lsHostIP, lsPort, lsRecvMsg, 60) = False Then
            SocksObj.Close()
            Return "99" & "XX" & bmBase._T("無法連線到雲服務", "")
        End If
        NetStrm = SocksObj.GetStream
        If bmBase.SockSendRecv(NetStrm, psSendMsg, lsRecvMsg, "N", 92) = False Then
            SocksObj.Close()
            Return "99" & "XX" & bmBase._T("Send Error", "")
        End If
        Return Mid(lsRecvMsg, 11) 'Recv.Data
    End Function

    Private Function Call_JKOS(ByVal psMsgType As String, ByVal psMsgIn As String, ByRef psReturnMSG As String) As String
        On Error GoTo ErrorHandle
        Dim lsSendText As String = ""
        Dim lsReturnText As String = ""
        ' PAYMENT is sent as PAYAMT. REFUND and CANCEL are sent under their own names.
        Select Case psMsgType.Trim.ToUpper
            Case "PAYMENT"
                lsSendText = msTKAPID & "PAYAMT00" & psMsgIn
            Case "REFUND"
                lsSendText = msTKAPID & "REFUND00" & psMsgIn
            Case "CANCEL"
                lsSendText = msTKAPID & "CANCEL00" & psMsgIn
        End Select
        Call bmBase.WriteLog(lsSendText)
        lsReturnText = JKOS_Post(lsSendText)
        Call bmBase.WriteLog(lsReturnText)
        Dim lsReturnCode As String = bmBase.LeftFS(lsReturnText, 4)
        psReturnMSG = Mid(lsReturnText, 5)
        Return lsReturnCode
ErrorHandle:
        Call bmBase.ErrorSave("Call_JKOS", "")
        Resume Next
    End Function


    ''' <summary>
    ''' The device ID is taken from the LPAY section, then from the global DeviceID key, and finally
    ''' defaults to "POS". It is appended as the last field, so a PAYMENT with neither key set ends
    ''' in ",POS". QRYTXN asks for a transaction query.
    ''' </summary>
    Private Function Call_LPAY(ByVal psMsgType As String, ByVal psMsgIn As String, ByRef psReturnMSG As String) As String
        On Error GoTo ErrorHandle
        Dim UDT_LPAY As New UDT_LPAY
        Dim lsSendText As String = "", lsReturnText As String
        Dim lsDeviceID As String
        lsReturnText = ""
        lsDeviceID = bmBase.getIni("LPAY", "DeviceID")
        If lsDeviceID = "" Then lsDeviceID = bmBase.getIni("DeviceID")
        If lsDeviceID = "" Then lsDeviceID = "POS"
        Select Case psMsgType.Trim.ToUpper
            Case "PAYMENT"
                lsSendText = msTKAPID & "PAYAMT00" & psMsgIn & "," & lsDeviceID
            Case "REFUND"
                lsSendText = msTKAPID & "REFUND00" & psMsgIn & "," & lsDeviceID
            Case "QRYTXN"
                lsSendText = msTKAPID & "QRYTXN00" & psMsgIn & "," & lsDeviceID
        End Select
        Call bmBase.WriteLog(lsSendText)
        lsReturnText = LPAY_Post(lsSendText)
        Call bmBase.WriteLog(lsReturnText)

        ' The return code is kept in the UDT_LPAY object and also becomes the function result
        ' through Call_LPAY. Exit Function stops control before ErrorHandle.
        With UDT_LPAY
            .ReturnCode = bmBase.LeftFS(lsReturnText, 4)
            psReturnMSG = Mid(lsReturnText, 5)
            Call_LPAY = .ReturnCode
        End With
        Exit Function

ErrorHandle:
        Call bmBase.ErrorSave("Call_LPAY", "")
        Resume Next
    End Function

    ''' <summary>
    ''' The type field is built with bmBase.FixLenLeft(psMsgType, 8) followed by "0000". The payload
    ''' is extended with store number, terminal ID, merchant ID and KEY from the PAY6 ini section,
    ''' in that order.
    ''' </summary>
    Private Function Call_PAY6(ByVal psMsgType As String, ByVal psMsgIn As String, ByRef psReturnMSG As String) As String
        On Error GoTo ErrorHandle
        Dim UDT_LPAY As New UDT_LPAY
        Dim lsSendText As String = "", lsReturnText As String
        Dim lsTerminalID As String
        Dim lsMerchantID As String
        Dim lsKEY As String
        Dim lsPAY6StoreNo As String

        lsTerminalID = bmBase.getIni("PAY6", "TerminalID")
        lsMerchantID = bmBase.getIni("PAY6", "MerchantID")
        lsPAY6StoreNo = bmBase.getIni("PAY6", "StoreNo")
        lsKEY = bmBase.getIni("PAY6", "KEY")
        lsSendText = msTKAPID & bmBase.FixLenLeft(psMsgType, 8) & "0000" & psMsgIn & "," & _
                                lsPAY6StoreNo & "," & lsTerminalID & "," & lsMerchantID & "," & lsKEY
        ' Every occurrence of the KEY value is replaced by "****" in the logged copy only. The
        ' frame actually sent still contains the key.
        Call bmBase.WriteLog(Replace(lsSendText, lsKEY, "****"))
        lsReturnText = PAY6_Post(lsSendText)
        Call bmBase.WriteLog(lsReturnText)
        With UDT_LPAY
            .ReturnCode = bmBase.LeftFS(lsReturnText, 4)
            psReturnMSG = Mid(lsReturnText, 5)
            Call_PAY6 = .ReturnCode
        End With
        Exit Function

ErrorHandle:
        Call bmBase.ErrorSave("Call_PAY6", "")
        Resume Next
    End Function

    ''' <summary>
    ''' Returns the OCARD result code and fills psReturnMSG with either a comma-joined result or the
    ''' service's error text. Each request is form data posted to msTKWebURL plus an endpoint name,
    ''' always carrying the cached uid and token.
    ''' </summary>
    Private Function Call_OCARD(ByVal psMsgType As String, ByVal psMsgIn As String, ByRef psReturnMSG As String) As String
        On Error GoTo ErrorHandle

        Dim lsSendText As String, lsResultText As String = ""
        Dim UDT_OCARD As New UDT_OCARD
        Dim lsReturnText As String
        Dim lsTokenTime As String = ""
        Dim lsMsgData As String = ""
        Dim lsOK As String = getIni("OCARD_TOKEN")
        lsOK = UCase(lsOK)
        Dim lbOK As Boolean = False
        ' OCARD_TOKEN=Y sets lbOK before the cache check. AUTH then runs on every call even when a
        ' same-day token exists, because GoTo CheckAuth only skips the lbOK = True line.
        If lsOK = "Y" Then lbOK = True
        msTKWebURL = bmBase.getIni("TKWEBURL")
        If msTKWebURL = "" Then
            msTKWebURL = "http://192.168.1.212:3580/fitsws"
        End If
        ' A base URL ending in "fitsws" becomes "fitsws/", so appending an endpoint such as "auth"
        ' gives "fitsws/auth" rather than "fitswsauth".
        If bmBase.RightFS(msTKWebURL, 1) <> "/" Then
            msTKWebURL &= "/"
        End If

        'Token時間
        lsTokenTime = GetSetting("BK3", "OCARD", "OPDATE", "")
        ' Token and UID are read from the BK3/OCARD settings store on every call, and the AUTH
        ' branch below rewrites them.
        UDT_OCARD.Token = GetSetting("BK3", "OCARD", "TOKEN", "")
        UDT_OCARD.UID = GetSetting("BK3", "OCARD", "UID", "")
        UDT_OCARD.Mobile = ""
        If lsTokenTime <> "" Then
            ' The cached token is reused only when the date stored in OPDATE equals today and a
            ' token exists. The date is written after AUTH with Now.Date.ToString, which follows the
            ' current culture, so bmBase.CVDate must read that same format back. If the stored
            ' value is missing or from another day, control falls through to lbOK = True and a new
            ' AUTH is forced.
            If bmBase.CVDate(lsTokenTime) = Now.Date Then
                If UDT_OCARD.Token <> "" Then
                    GoTo CheckAuth
                End If
            End If
        End If
        ' Reached when no date is stored, the date is not today or the token is empty. An AUTH is
        ' then forced.
        lbOK = True
CheckAuth:
        If lbOK Then
            UDT_OCARD.MsgType = "AUTH"
            lsSendText = "auth"
            lsSendText = msTKWebURL & lsSendText
            lsMsgData = "key=" & msTKUserID & "&secret=" & msTKUserPWD
            ' The secret is masked in the log, while lsMsgData carries it in clear to OCARD_Post.
            WriteLog("key=" & msTKUserID & "&secret=****")
            lsResultText = OCARD_Post(lsSendText, lsMsgData)
            ' An empty AUTH reply stops the call with "0099" before any business request is made.
            If lsResultText = "" Then
                lsReturnText = "未收到票券系統核銷結果,請至OCARD票券查詢"
                psReturnMSG = lsReturnText
                Return "0099"
            End If
            Call bmBase.WriteLog(lsResultText)
            lsReturnText = OCARD_Parse(lsResultText, UDT_OCARD)
            ' OCARD_Parse is given UDT_OCARD, and this check reads the ReturnCode it leaves there.
            ' On a failed AUTH nothing is saved, so the old cached values stay in place.
            If UDT_OCARD.ReturnCode <> "0000" Then
                psReturnMSG = UDT_OCARD.ReturnMsg
                Return UDT_OCARD.ReturnCode
            End If
            ' The token and UID are saved with today's date, so later calls on the same day can
            ' skip AUTH unless OCARD_TOKEN forces it.
            SaveSetting("BK3", "OCARD", "OPDATE", Now.Date.ToString)
            SaveSetting("BK3", "OCARD", "TOKEN", UDT_OCARD.Token)
            SaveSetting("BK3", "OCARD", "UID", UDT_OCARD.UID)
        End If
        ' Replaces the "AUTH" type set during sign-in, so the object now reflects the business
        ' request.
        UDT_OCARD.MsgType = psMsgType.Trim.ToUpper

        Select Case psMsgType.Trim.ToUpper
            Case "UPDVIPLV"
                Dim lsArray() As String
                ' psMsgIn is "cell,vip_id". The two fields become the cell and vip_id form values,
                ' and success returns an empty message.
                lsArray = Split(psMsgIn, ",")
                lsSendText = "changeVip"
                lsSendText = msTKWebURL & lsSendText
                lsMsgData = "uid=" & UDT_OCARD.UID & "&token=" & UDT_OCARD.Token
                lsMsgData = lsMsgData & "&cell=" & lsArray(0)
                lsMsgData = lsMsgData & "&vip_id=" & lsArray(1)
                Call bmBase.WriteLog(lsMsgData)
                lsResultText = OCARD_Post(lsSendText, lsMsgData)
                Call bmBase.WriteLog(lsResultText)
                lsReturnText = OCARD_Parse(lsResultText, UDT_OCARD)
                If UDT_OCARD.ReturnCode = "0000" Then
                    psReturnMSG = ""
                Else
                    psReturnMSG = UDT_OCARD.ReturnMsg
                End If
            Case "VIPLEVEL"
                lsSendText = "getBasicData"
                lsSendText = msTKWebURL & lsSendText
                lsMsgData = "uid=" & UDT_OCARD.UID & "&token=" & UDT_OCARD.Token
                lsMsgData = lsMsgData & "&field=vip"
                Call bmBase.WriteLog(lsMsgData)
                lsResultText = OCARD_Post(lsSendText, lsMsgData)
                Call bmBase.WriteLog(lsResultText)
                lsReturnText = OCARD_Parse(lsResultText, UDT_OCARD)
                If UDT_OCARD.ReturnCode = "0000" Then
                    psReturnMSG = UDT_OCARD.VIPLevelString
                Else
                    psReturnMSG = UDT_OCARD.ReturnMsg
                End If
            ' psMsgIn is "cell" or "cell,querytype". QueryType defaults to "1" when only the cell
            ' is given. Types 2, 3 and 4 choose wider field lists, and anything else asks only for
            ' points. For example, "…,3" requests cash_discount and carrier.
            Case "VIPQUERY"
                Dim lsArray() As String
                lsArray = Split(psMsgIn, ",")
                lsSendText = "getProfile"
                lsSendText = msTKWebURL & lsSendText
                lsMsgData = "uid=" & UDT_OCARD.UID & "&token=" & UDT_OCARD.Token
                lsMsgData = lsMsgData & "&cell=" & lsArray(0)
                UDT_OCARD.QueryType = "1"
                If UBound(lsArray) > 0 Then UDT_OCARD.QueryType = lsArray(1)
                Select Case UDT_OCARD.QueryType
                    Case "2"
                        lsMsgData = lsMsgData & "&field=vip,cash_discount"
                    Case "3"
                        lsMsgData = lsMsgData & "&field=cash_discount,carrier"
                    Case "4"
                        lsMsgData = lsMsgData & "&field=cash_discount,carrier,deposit"
                    Case Else
                        lsMsgData = lsMsgData & "&field=point"
                End Select

                Call bmBase.WriteLog(lsMsgData)
                lsResultText = OCARD_Post(lsSendText, lsMsgData)
                Call bmBase.WriteLog(lsResultText)
                lsReturnText = OCARD_Parse(lsResultText, UDT_OCARD)
                If UDT_OCARD.ReturnCode = "0000" Then
                    ' Each "+886" in the mobile becomes "0", so an international-form number is
                    ' returned in local form.
                    Dim lsTempMobile As String = Replace(UDT_OCARD.Mobile, "+886", "0")
                    ' The result fields keep a fixed order: user, total points, cash discount,
                    ' carrier, VIP name, deposit, VIP discount and mobile. Callers split it by
                    ' position.
                    psReturnMSG = UDT_OCARD.User & "," & UDT_OCARD.TotalPoint & "," & UDT_OCARD.CashDiscount & "," & UDT_OCARD.Carrier & "," & UDT_OCARD.VIPName & "," & UDT_OCARD.Deposit & "," & UDT_OCARD.VIP_Discount & "," & lsTempMobile
                Else
                    psReturnMSG = UDT_OCARD.ReturnMsg
                End If
            ' psMsgIn is split but none of its fields are used. fromPad=1 is sent instead of a
            ' cell, and success returns only the mobile.
            Case "USERDATA"
                Dim lsArray() As String
                lsArray = Split(psMsgIn, ",")
                lsSendText = "getProfile"
                lsSendText = msTKWebURL & lsSendText
                lsMsgData = "uid=" & UDT_OCARD.UID & "&token=" & UDT_OCARD.Token
                lsMsgData = lsMsgData & "&fromPad=1"
                lsMsgData = lsMsgData & "&field=point"
                Call bmBase.WriteLog(lsMsgData)
                lsResultText = OCARD_Post(lsSendText, lsMsgData)
                Call bmBase.WriteLog(lsResultText)
                lsReturnText = OCARD_Parse(lsResultText, UDT_OCARD)
                If UDT_OCARD.ReturnCode = "0000" Then
                    psReturnMSG = UDT_OCARD.Mobile
                Else
                    psReturnMSG = UDT_OCARD.ReturnMsg
                End If
            ' psMsgIn is "serial,cell,spend", with point_spend fixed at 0. On success the message
            ' is "txnpoint,totalpoint,spend", where spend is echoed from the caller's input rather
            ' than from the reply.
            Case "MIXTRANS"
                Dim lsArray() As String
                lsArray = Split(psMsgIn, ",")
                lsSendText = "mixTrans"
                lsSendText = msTKWebURL & lsSendText
                lsMsgData = "uid=" & UDT_OCARD.UID & "&token=" & UDT_OCARD.Token
                lsMsgData = lsMsgData & "&trans_serial=" & lsArray(0)
                lsMsgData = lsMsgData & "&cell=" & lsArray(1)
                lsMsgData = lsMsgData & "&spend=" & lsArray(2)
                lsMsgData = lsMsgData & "&point_spend=0"
                Call bmBase.WriteLog(lsMsgData)
                lsResultText = OCARD_Post(lsSendText, lsMsgData)
                Call bmBase.WriteLog(lsResultText)
                lsReturnText = OCARD_Parse(lsResultText, UDT_OCARD)
                If UDT_OCARD.ReturnCode = "0000" Then
                    UDT_OCARD.ReturnMsg = UDT_OCARD.TxnPoint & "," & UDT_OCARD.TotalPoint & "," & lsArray(2)
                End If
                psReturnMSG = UDT_OCARD.ReturnMsg
            Case "GETPOINT"
                Dim lsArray() As String
                Dim lsTransDetail As String = ""
                ' With SendDetail=Y, the detail file's text is read if it exists and sent
                ' URL-encoded as transDetail. When the setting is off or the file is absent, that
                ' field is left out.
                Dim lsOK2 As String = UCase(getIni("SendDetail"))
                If lsOK2 = "Y" Then
                    Dim lsFileName As String = "C:\DRALETO\OCardD.txt"
                    Dim PointDetail As StreamReader
                    If FileExists(lsFileName) Then
                        PointDetail = New StreamReader(lsFileName, Encoding.Default)
                        lsTransDetail = PointDetail.ReadToEnd
                        PointDetail.Close()
                    End If
                End If
                lsArray = Split(psMsgIn, ",")
                lsSendText = "givePoint"
                lsSendText = msTKWebURL & lsSendText
                lsMsgData = "uid=" & UDT_OCARD.UID & "&token=" & UDT_OCARD.Token
                ' psMsgIn is "serial,cell,spend" with an optional fourth is_deposit field.
                ' allowResend=1 is always sent. Success returns "txnpoint,totalpoint,txnamt".
                lsMsgData = lsMsgData & "&trans_serial=" & lsArray(0)
                lsMsgData = lsMsgData & "&cell=" & lsArray(1)
                lsMsgData = lsMsgData & "&spend=" & lsArray(2)
                lsMsgData = lsMsgData & "&allowResend=1"
                If lsArray.Length > 3 Then
                    lsMsgData = lsMsgData & "&is_deposit=" & lsArray(3)
                End If
                If lsTransDetail <> "" Then
                    lsMsgData = lsMsgData & "&transDetail=" & HttpUtility.UrlEncode(lsTransDetail)
                End If
                Call bmBase.WriteLog("送出的資料:" & lsMsgData)
                lsResultText = OCARD_Post(lsSendText, lsMsgData)
                Call bmBase.WriteLog("收到的資料:" & lsResultText)
                lsReturnText = OCARD_Parse(lsResultText, UDT_OCARD)
                If UDT_OCARD.ReturnCode = "0000" Then
                    UDT_OCARD.ReturnMsg = UDT_OCARD.TxnPoint & "," & UDT_OCARD.TotalPoint & "," & UDT_OCARD.TxnAmt
                End If
                psReturnMSG = UDT_OCARD.ReturnMsg
            Case "SENDDL"
                Dim lsFileName As String = "C:\DRALETO\OCardD.txt"
                Dim PointDetail As StreamReader
                Dim lsTransDetail As String
                ' SENDDL needs the detail file. When it is absent, the routine returns "9900" with
                ' the file name in the message and sends nothing.
                If Not FileExists(lsFileName) Then
                    psReturnMSG = lsFileName & "不存在"
                    Return "9900"
                End If
                PointDetail = New StreamReader(lsFileName, Encoding.Default)
                lsTransDetail = PointDetail.ReadToEnd
                PointDetail.Close()
                lsSendText = "batchTransDetail"
                lsSendText = msTKWebURL & lsSendText
                lsMsgData = "uid=" & UDT_OCARD.UID & "&token=" & UDT_OCARD.Token
                ' The file text is wrapped in square brackets before URL encoding, so its contents
                ' are sent as the body of one bracketed list.
                lsMsgData = lsMsgData & "&data=" & HttpUtility.UrlEncode("[" & lsTransDetail & "]")
                Call bmBase.WriteLog(lsMsgData)
                lsResultText = OCARD_Post(lsSendText, lsMsgData)
                Call bmBase.WriteLog("回傳值:" & lsResultText)
                lsReturnText = OCARD_Parse(lsResultText, UDT_OCARD)
                psReturnMSG = If(UDT_OCARD.ReturnCode = "0000", "", UDT_OCARD.ReturnMsg)

            ' psMsgIn is "code,count". Success returns "poscode,txnpoint,totalpoint,mobile,id".
            Case "REDEEM"
                Dim lsArray() As String
                lsArray = Split(psMsgIn, ",")
                lsSendText = "redeem"
                lsSendText = msTKWebURL & lsSendText
                lsMsgData = "uid=" & UDT_OCARD.UID & "&token=" & UDT_OCARD.Token
                lsMsgData = lsMsgData & "&code=" & lsArray(0)
                lsMsgData = lsMsgData & "&count=" & lsArray(1)
                Call bmBase.WriteLog(lsMsgData)
                lsResultText = OCARD_Post(lsSendText, lsMsgData)
                Call bmBase.WriteLog(lsResultText)
                lsReturnText = OCARD_Parse(lsResultText, UDT_OCARD)
                If UDT_OCARD.ReturnCode = "0000" Then
                    UDT_OCARD.ReturnMsg = UDT_OCARD.POS_Code & "," & UDT_OCARD.TxnPoint & "," & UDT_OCARD.TotalPoint & "," & UDT_OCARD.Mobile & "," & UDT_OCARD.id
                End If
                psReturnMSG = UDT_OCARD.ReturnMsg
            ' psMsgIn is "serial,cell,amount" with an optional fourth is_deposit field. Success
            ' returns "txnpoint,totalpoint,cashdiscount".
            Case "CASHDIST"
                Dim lsArray() As String
                lsArray = Split(psMsgIn, ",")
                lsSendText = "cashDiscount"
                lsSendText = msTKWebURL & lsSendText
                lsMsgData = "uid=" & UDT_OCARD.UID & "&token=" & UDT_OCARD.Token
                lsMsgData = lsMsgData & "&trans_serial=" & lsArray(0)
                lsMsgData = lsMsgData & "&cell=" & lsArray(1)
                lsMsgData = lsMsgData & "&amount=" & lsArray(2)
                If lsArray.Length > 3 Then
                    lsMsgData = lsMsgData & "&is_deposit=" & lsArray(3)
                End If
                Call bmBase.WriteLog(lsMsgData)
                lsResultText = OCARD_Post(lsSendText, lsMsgData)
                Call bmBase.WriteLog(lsResultText)
                lsReturnText = OCARD_Parse(lsResultText, UDT_OCARD)
                If UDT_OCARD.ReturnCode = "0000" Then
                    UDT_OCARD.ReturnMsg = UDT_OCARD.TxnPoint & "," & UDT_OCARD.TotalPoint & "," & UDT_OCARD.CashDiscount
                End If
                psReturnMSG = UDT_OCARD.ReturnMsg
            ' Only the first field, the code, is sent. Success returns
            ' "poscode,txnpoint,totalpoint".
            Case "XXREDEEM"       ''還原票券
                Dim lsArray() As String
                lsArray = Split(psMsgIn, ",")
                lsSendText = "recoverRedeem"
                lsSendText = msTKWebURL & lsSendText
                lsMsgData = "uid=" & UDT_OCARD.UID & "&token=" & UDT_OCARD.Token
                lsMsgData = lsMsgData & "&code=" & lsArray(0)
                Call bmBase.WriteLog(lsMsgData)
                lsResultText = OCARD_Post(lsSendText, lsMsgData)
                Call bmBase.WriteLog(lsResultText)
                lsReturnText = OCARD_Parse(lsResultText, UDT_OCARD)
                If UDT_OCARD.ReturnCode = "0000" Then
                    UDT_OCARD.ReturnMsg = UDT_OCARD.POS_Code & "," & UDT_OCARD.TxnPoint & "," & UDT_OCARD.TotalPoint
                End If
                psReturnMSG = UDT_OCARD.ReturnMsg
            ' The whole psMsgIn is used as the transaction serial without splitting. Success
            ' returns "txnpoint,totalpoint,mobile".
            Case "VOIDTXN"
                lsSendText = "recoverTrans"
                lsSendText = msTKWebURL & lsSendText
                lsMsgData = "uid=" & UDT_OCARD.UID & "&token=" & UDT_OCARD.Token
                lsMsgData = lsMsgData & "&trans_serial=" & psMsgIn
                Call bmBase.WriteLog(lsMsgData)
                lsResultText = OCARD_Post(lsSendText, lsMsgData)
                Call bmBase.WriteLog(lsResultText)
                lsReturnText = OCARD_Parse(lsResultText, UDT_OCARD)
                If UDT_OCARD.ReturnCode = "0000" Then
                    UDT_OCARD.ReturnMsg = UDT_OCARD.TxnPoint & "," & UDT_OCARD.TotalPoint & "," & UDT_OCARD.Mobile
                End If
                psReturnMSG = UDT_OCARD.ReturnMsg
        End Select
        ' An empty lsResultText overrides any code with "X900". This also covers an unrecognised
        ' type when the cached token was used, because then no request ran and lsResultText is
        ' still empty.
        If lsResultText = "" Then
            UDT_OCARD.ReturnCode = "X900"
            psReturnMSG = "遠端主機未回傳資料"
        End If
        Return UDT_OCARD.ReturnCode

' As in the other Call_ routines, the error is recorded and Resume Next continues with the
' following statement. A failing array index in a branch therefore still reaches the return code
' check.
ErrorHandle:
        bmBase.ErrorSave("Call_OCARD", "")
        Resume Next

    End Function

End Class
