' Reads a settings file and a fixed-width request line from IN.txt, hands the request to one
' handler chosen by a four-character code, and writes a fixed-width reply line to Out.txt before
' ending the process. InitForm drives the whole run. It fills shared fields (msTKAPID, msMsgType,
' msMsgText and the other ms settings) that the handlers are called with. EDEN_Post and JKOS_Post
' send a message over TCP to a host and port taken from their own ini sections. They return the
' reply minus its first ten characters, or a text starting with "99XX" when connecting or sending
' fails.
Imports System.Text
Imports System.Net.Sockets
Imports System.Xml
Imports System.IO
Imports System.IO.File
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

Partial Public Class fmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs once as the program's whole job and finishes by ending the application, so no code
    ''' after a call to it runs. Every exit path, including errors, passes through the cleanup
    ''' labels so the cursor is reset and the end is logged.
    ''' </summary>
    Private Sub InitForm()

        ' Any run-time error jumps to ErrorHandle, which shows the error and resumes at
        ' ExitHandle, so the reply file is not written when the error happens before it.
        On Error GoTo ErrorHandle

        Dim ToolTip1 As New ToolTip()
        Dim docXmlResult As XmlDocument
        Dim XMLNodes As XmlNodeList
        Dim XMLNode As XmlNode

        Dim PostWebURL As String
        Dim pstrXMLResponse As String

        ' The tooltip on lblProgID shows App.UpdateDate.
        ToolTip1.SetToolTip(Me.lblProgID, App.UpdateDate)

        ' The wait cursor set here is put back to the default in the cleanup block, which every
        ' path reaches.
        Me.Cursor = Cursors.WaitCursor

        WriteLog("Start")

        Dim sIniFile As String
        sIniFile = "DRALETO.ini"

        ' FileExists comes from the System.IO.File import and is given a bare file name, so the
        ' file is looked up relative to the current working directory. InitGlobal, by contrast,
        ' also receives App.Path.
        If FileExists(sIniFile) = False Then
            txtMsg.AppendText(_T("沒有找到設定檔" & sIniFile, ""))
            txtMsg.AppendText(vbCrLf)
            WriteLog(_T("沒有找到設定檔" & sIniFile, ""))
            ' A missing settings file skips all processing, so no Out.txt is written for this run.
            GoTo ExitHandle
        End If

        ' InitGlobal is given the ini file name and application path before any getIni call below.
        InitGlobal(sIniFile, App.Path)

        WriteLog("InitGlobal")

        ' The code read here from the PARAM section is the default that the first four columns of
        ' IN.txt can override. Only msTKAPID is used again in this file.
        msTKAPID = getIni("PARAM", "TKAPID")
        msTKWebURL = getIni("PARAM", "TKWebURL")
        msTKCustID = getIni("PARAM", "TKCustID")
        msTKBNo = getIni("PARAM", "TKBNo")
        msTKUserID = getIni("PARAM", "TKUserID")
        msTKUserPWD = getIni("PARAM", "TKUserPWD")
        msHttpTimeOut = getIni("PARAM", "HttpTimeOut")

        WriteLog("Get ini")

        WriteLog(My.Application.Version)

        Dim sIn As String
        Dim sOut As String
        Dim sOutMsg As String

        Dim fsOut As StreamWriter
        Dim fsIN As StreamReader

        Dim sTKAPID As String

        Dim sMsg As String

        ' In TEST mode IN.txt is never opened, and processing goes straight to the test call.
        If msTKAPID = "TEST" Then
            GoTo ProcessHandle
        End If

        ' A missing IN.txt is reported but processing still continues. The ini code is used, and
        ' msMsgType and msMsgText keep whatever values the shared fields already hold.
        If System.IO.File.Exists("IN.txt") = False Then
            sMsg = _T("沒有找到資料檔", "") & "IN.txt"
            WriteLog(sMsg)
            txtMsg.AppendText(sMsg)
            txtMsg.AppendText(vbCrLf)
            GoTo ProcessHandle
        End If

        ' Reads with Encoding.Default, the same encoding the reply is written with below. Only the
        ' first line is used.
        fsIN = New StreamReader("IN.txt", System.Text.Encoding.Default)
        sIn = fsIN.ReadLine()

        ' An empty file gives Nothing. Parsing is skipped and the reader is still closed at
        ' LoadFile. The log line then reads just "IN:" because concatenating Nothing adds no text.
        If sIn Is Nothing Then
            GoTo LoadFile
        End If

        txtMsg.AppendText("[" & sIn & "]")
        txtMsg.AppendText(vbCrLf)

        ' The layout is fixed-width. Columns 1-4 hold the code, 5-12 the message type, and 17
        ' onward the message text. Columns 13-16 are not read; they match the status slot of the
        ' reply layout. For example, "ECPTSALE    0000payload" gives code "ECPT", type "SALE"
        ' after trimming, and text "payload".
        sTKAPID = Trim(Mid(sIn, 1, 4))

        ' A blank code column keeps the ini value, so IN.txt only overrides the handler when it
        ' names one.
        If sTKAPID <> "" Then
            msTKAPID = sTKAPID
        End If

        msMsgType = Trim(Mid(sIn, 5, 8))
        ' The text is not trimmed, so spacing inside it reaches the handler unchanged. If the line
        ' is 16 characters or shorter, Mid returns an empty string.
        msMsgText = Mid(sIn, 17)

        txtMsg.AppendText("MsgType:" & msMsgType)
        txtMsg.AppendText(vbCrLf)
        txtMsg.AppendText("MsgTtext:" & msMsgText)
        txtMsg.AppendText(vbCrLf)

LoadFile:

        fsIN.Close()

        WriteLog("IN:" & sIn)

ProcessHandle:

        ' "XXXX" stays as the reply status when the TEST branch or the unknown-code branch runs,
        ' because neither assigns OutStatus.
        Dim OutStatus As String
        OutStatus = "XXXX"
        ' sOutMsg starts empty. Each handler call below receives it as the third argument, and its
        ' value after the call is shown and written to the reply.
        sOutMsg = ""

        txtMsg.AppendText("TKAPID: " & msTKAPID)
        txtMsg.AppendText(vbCrLf)

        ' Exactly one branch runs per execution. Each named branch calls its own handler with the
        ' parsed type and text, takes the handler's return value as the four-character status, and
        ' echoes the status and message on screen.
        Select Case msTKAPID
            Case "TEST"
                Call_Test()
                ' sIn is reused here as log text. The Pause(30) call follows so the test run
                ' lingers before the process ends.
                sIn = "Wait for 30 seconds..."
                WriteLog(sIn)
                Pause(30)
            Case "ECPT"
                OutStatus = Call_Encrypt(msMsgType, msMsgText, sOutMsg)
                txtMsg.AppendText("回應碼  : " & OutStatus)
                txtMsg.AppendText(vbCrLf)
                txtMsg.AppendText("回應訊息: " & sOutMsg)
                txtMsg.AppendText(vbCrLf)
            Case "TCCM"
                OutStatus = Call_TurnClound(msMsgType, msMsgText, sOutMsg)
                txtMsg.AppendText("回應碼  : " & OutStatus)
                txtMsg.AppendText(vbCrLf)
                txtMsg.AppendText("回應訊息: " & sOutMsg)
                txtMsg.AppendText(vbCrLf)
            Case "MILK"
                OutStatus = Call_MILK(msMsgType, msMsgText, sOutMsg)
                txtMsg.AppendText("回應碼  : " & OutStatus)
                txtMsg.AppendText(vbCrLf)
                txtMsg.AppendText("回應訊息: " & sOutMsg)
                txtMsg.AppendText(vbCrLf)
            Case "UGUO"
                OutStatus = Call_UGUO(msMsgType, msMsgText, sOutMsg)
                txtMsg.AppendText("回應碼  : " & OutStatus)
                txtMsg.AppendText(vbCrLf)
                txtMsg.AppendText("回應訊息: " & sOutMsg)
                txtMsg.AppendText(vbCrLf)
            Case "JHMS"
                OutStatus = Call_JHMS(msMsgType, msMsgText, sOutMsg)
                txtMsg.AppendText("回應碼  : " & OutStatus)
                txtMsg.AppendText(vbCrLf)
                txtMsg.AppendText("回應訊息: " & sOutMsg)
                txtMsg.AppendText(vbCrLf)
            Case "UPAY"
                OutStatus = Call_UPAY(msMsgType, msMsgText, sOutMsg)
                txtMsg.AppendText("回應碼  : " & OutStatus)
                txtMsg.AppendText(vbCrLf)
                txtMsg.AppendText("回應訊息: " & sOutMsg)
                txtMsg.AppendText(vbCrLf)
            Case "TAOD"
                OutStatus = Call_TAOD(msMsgType, msMsgText, sOutMsg)
                txtMsg.AppendText("回應碼  : " & OutStatus)
                txtMsg.AppendText(vbCrLf)
                txtMsg.AppendText("回應訊息: " & sOutMsg)
                txtMsg.AppendText(vbCrLf)
            Case "PAYE"
                OutStatus = Call_PAYE(msMsgType, msMsgText, sOutMsg)
                txtMsg.AppendText("回應碼  : " & OutStatus)
                txtMsg.AppendText(vbCrLf)
                txtMsg.AppendText("回應訊息: " & sOutMsg)
                txtMsg.AppendText(vbCrLf)
            Case "PAY5"
                OutStatus = Call_PAY5(msMsgType, msMsgText, sOutMsg)
                txtMsg.AppendText("回應碼  : " & OutStatus)
                txtMsg.AppendText(vbCrLf)
                txtMsg.AppendText("回應訊息: " & sOutMsg)
                txtMsg.AppendText(vbCrLf)
            Case "NIDI"
                OutStatus = Call_Nidin(msMsgType, msMsgText, sOutMsg)
                txtMsg.AppendText("回應碼  : " & OutStatus)
                txtMsg.AppendText(vbCrLf)
                txtMsg.AppendText("回應訊息: " & sOutMsg)
                txtMsg.AppendText(vbCrLf)
            Case "TPAY"
                OutStatus = Call_TPay(msMsgType, msMsgText, sOutMsg)
                txtMsg.AppendText("回應碼  : " & OutStatus)
                txtMsg.AppendText(vbCrLf)
                txtMsg.AppendText("回應訊息: " & sOutMsg)
                txtMsg.AppendText(vbCrLf)
            Case "SCAN"
                OutStatus = Call_SCAN(msMsgType, msMsgText, sOutMsg)
                txtMsg.AppendText("回應碼  : " & OutStatus)
                txtMsg.AppendText(vbCrLf)
                txtMsg.AppendText("回應訊息: " & sOutMsg)
                txtMsg.AppendText(vbCrLf)
            Case "CKLP"
                OutStatus = Call_CKLP(msMsgType, msMsgText, sOutMsg)
                txtMsg.AppendText("回應碼  : " & OutStatus)
                txtMsg.AppendText(vbCrLf)
                txtMsg.AppendText("回應訊息: " & sOutMsg)
                txtMsg.AppendText(vbCrLf)
            Case "SPGY"
                OutStatus = Call_SPGY(msMsgType, msMsgText, sOutMsg)
                txtMsg.AppendText("回應碼  : " & OutStatus)
                txtMsg.AppendText(vbCrLf)
                txtMsg.AppendText("回應訊息: " & sOutMsg)
                txtMsg.AppendText(vbCrLf)
            Case "MPAY"
                OutStatus = Call_MPay(msMsgType, msMsgText, sOutMsg)
                txtMsg.AppendText("回應碼  : " & OutStatus)
                txtMsg.AppendText(vbCrLf)
                txtMsg.AppendText("回應訊息: " & sOutMsg)
                txtMsg.AppendText(vbCrLf)
            Case "HIQT"
                OutStatus = Call_HIQT(msMsgType, msMsgText, sOutMsg)
                txtMsg.AppendText("回應碼  : " & OutStatus)
                txtMsg.AppendText(vbCrLf)
                txtMsg.AppendText("回應訊息: " & sOutMsg)
                txtMsg.AppendText(vbCrLf)
            Case "HIQ2"
                OutStatus = Call_HIQ2(msMsgType, msMsgText, sOutMsg)
                txtMsg.AppendText("回應碼  : " & OutStatus)
                txtMsg.AppendText(vbCrLf)
                txtMsg.AppendText("回應訊息: " & sOutMsg)
                txtMsg.AppendText(vbCrLf)
            Case "SPPT"
                OutStatus = Call_SPPT(msMsgType, msMsgText, sOutMsg)
                txtMsg.AppendText("回應碼  : " & OutStatus)
                txtMsg.AppendText(vbCrLf)
                txtMsg.AppendText("回應訊息: " & sOutMsg)
                txtMsg.AppendText(vbCrLf)
            Case "SPPH"
                OutStatus = Call_SPPH(msMsgType, msMsgText, sOutMsg)
                txtMsg.AppendText("回應碼  : " & OutStatus)
                txtMsg.AppendText(vbCrLf)
                txtMsg.AppendText("回應訊息: " & sOutMsg)
                txtMsg.AppendText(vbCrLf)
            Case "SPPC"
                OutStatus = Call_SPPC(msMsgType, msMsgText, sOutMsg)
                txtMsg.AppendText("回應碼  : " & OutStatus)
                txtMsg.AppendText(vbCrLf)
                txtMsg.AppendText("回應訊息: " & sOutMsg)
                txtMsg.AppendText(vbCrLf)
            Case "MBCD"
                OutStatus = Call_MBCD(msMsgType, msMsgText, sOutMsg)
                txtMsg.AppendText("回應碼  : " & OutStatus)
                txtMsg.AppendText(vbCrLf)
                txtMsg.AppendText("回應訊息: " & sOutMsg)
                txtMsg.AppendText(vbCrLf)
            Case "VSCY"
                OutStatus = Call_VSCY(msMsgType, msMsgText, sOutMsg)
                txtMsg.AppendText("回應碼  : " & OutStatus)
                txtMsg.AppendText(vbCrLf)
                txtMsg.AppendText("回應訊息: " & sOutMsg)
                txtMsg.AppendText(vbCrLf)
            Case "FONT"
                OutStatus = Call_Font(msMsgType, msMsgText, sOutMsg)
                txtMsg.AppendText("回應碼  : " & OutStatus)
                txtMsg.AppendText(vbCrLf)
                txtMsg.AppendText("回應訊息: " & sOutMsg)
                txtMsg.AppendText(vbCrLf)
            Case "S123"
                OutStatus = Call_S123(msMsgType, msMsgText, sOutMsg)
                txtMsg.AppendText("回應碼  : " & OutStatus)
                txtMsg.AppendText(vbCrLf)
                txtMsg.AppendText("回應訊息: " & sOutMsg)
                txtMsg.AppendText(vbCrLf)
            Case "LPAY"
                OutStatus = Call_LPAY(msMsgType, msMsgText, sOutMsg)
                txtMsg.AppendText("回應碼  : " & OutStatus)
                txtMsg.AppendText(vbCrLf)
                txtMsg.AppendText("回應訊息: " & sOutMsg)
                txtMsg.AppendText(vbCrLf)
            Case "PAY6"
                OutStatus = Call_PAY6(msMsgType, msMsgText, sOutMsg)
                txtMsg.AppendText("回應碼  : " & OutStatus)
                txtMsg.AppendText(vbCrLf)
                txtMsg.AppendText("回應訊息: " & sOutMsg)
                txtMsg.AppendText(vbCrLf)
            Case "EDEN"
                OutStatus = Call_EDEN(msMsgType, msMsgText, sOutMsg)
                txtMsg.AppendText("回應碼  : " & OutStatus)
                txtMsg.AppendText(vbCrLf)
                txtMsg.AppendText("回應訊息: " & sOutMsg)
                txtMsg.AppendText(vbCrLf)
            Case "JKOS"
                OutStatus = Call_JKOS(msMsgType, msMsgText, sOutMsg)
                txtMsg.AppendText("回應碼  : " & OutStatus)
                txtMsg.AppendText(vbCrLf)
                txtMsg.AppendText("回應訊息: " & sOutMsg)
                txtMsg.AppendText(vbCrLf)
            Case "INLN"
                OutStatus = Call_InLine(msMsgType, msMsgText, sOutMsg)
                txtMsg.AppendText("回應碼  : " & OutStatus)
                txtMsg.AppendText(vbCrLf)
                txtMsg.AppendText("回應訊息: " & sOutMsg)
                txtMsg.AppendText(vbCrLf)
            Case "LNTK"
                OutStatus = Call_LNTK(msMsgType, msMsgText, sOutMsg)
                txtMsg.AppendText("回應碼  : " & OutStatus)
                txtMsg.AppendText(vbCrLf)
                txtMsg.AppendText("回應訊息: " & sOutMsg)
                txtMsg.AppendText(vbCrLf)
            Case "TF_M"
                OutStatus = Call_TagFans(msMsgType, msMsgText, sOutMsg)
                txtMsg.AppendText("回應碼  : " & OutStatus)
                txtMsg.AppendText(vbCrLf)
                txtMsg.AppendText("回應訊息: " & sOutMsg)
                txtMsg.AppendText(vbCrLf)
            Case "OCBS"
                OutStatus = Call_OCARD(msMsgType, msMsgText, sOutMsg)
                txtMsg.AppendText("回應碼  : " & OutStatus)
                txtMsg.AppendText(vbCrLf)
                txtMsg.AppendText("回應訊息: " & sOutMsg)
                txtMsg.AppendText(vbCrLf)
            Case "12CM"
                OutStatus = Call_12CM(msMsgType, msMsgText, sOutMsg)
                txtMsg.AppendText("回應碼  : " & OutStatus)
                txtMsg.AppendText(vbCrLf)
                txtMsg.AppendText("回應訊息: " & sOutMsg)
                txtMsg.AppendText(vbCrLf)
            Case "FITS"
                OutStatus = Call_FitsService(msMsgType, msMsgText, sOutMsg)
                txtMsg.AppendText("回應碼  : " & OutStatus)
                txtMsg.AppendText(vbCrLf)
                txtMsg.AppendText("回應訊息: " & sOutMsg)
                txtMsg.AppendText(vbCrLf)
            Case "MOHT"
                OutStatus = Call_Mohist(msMsgType, msMsgText, sOutMsg)
                txtMsg.AppendText("回應碼  : " & OutStatus)
                txtMsg.AppendText(vbCrLf)
                txtMsg.AppendText("回應訊息: " & sOutMsg)
                txtMsg.AppendText(vbCrLf)
            Case "MVPM"
                OutStatus = Call_MohistMVP(msMsgType, msMsgText, sOutMsg)
                txtMsg.AppendText("回應碼  : " & OutStatus)
                txtMsg.AppendText(vbCrLf)
                txtMsg.AppendText("回應訊息: " & sOutMsg)
                txtMsg.AppendText(vbCrLf)
            Case "GOTK"
                OutStatus = Call_GOTK(msMsgType, msMsgText, sOutMsg)
                txtMsg.AppendText("回應碼  : " & OutStatus)
                txtMsg.AppendText(vbCrLf)
                txtMsg.AppendText("回應訊息: " & sOutMsg)
                txtMsg.AppendText(vbCrLf)
            Case "LINE"
                OutStatus = Call_LINE(msMsgType, msMsgText, sOutMsg)
                txtMsg.AppendText("回應碼  : " & OutStatus)
                txtMsg.AppendText(vbCrLf)
            Case "TRDL"
                OutStatus = Call_TRDL(msMsgType, msMsgText, sOutMsg)
                txtMsg.AppendText("回應碼  : " & OutStatus)
                txtMsg.AppendText(vbCrLf)
                txtMsg.AppendText("回應訊息: " & sOutMsg)
            Case "AWSH"
                OutStatus = Call_AWSH(msMsgType, msMsgText, sOutMsg)
                txtMsg.AppendText("回應碼  : " & OutStatus)
                txtMsg.AppendText(vbCrLf)
                txtMsg.AppendText("回應訊息: " & sOutMsg)
                txtMsg.AppendText(vbCrLf)
            Case "AP91"
                OutStatus = Call_APP91(msMsgType, msMsgText, sOutMsg)
                txtMsg.AppendText("回應碼  : " & OutStatus)
                txtMsg.AppendText(vbCrLf)
                txtMsg.AppendText("回應訊息: " & sOutMsg)
                txtMsg.AppendText(vbCrLf)
            Case "DOFU"
                OutStatus = Call_DoFu(msMsgType, msMsgText, sOutMsg)
                txtMsg.AppendText("回應碼  : " & OutStatus)
                txtMsg.AppendText(vbCrLf)
                txtMsg.AppendText("回應訊息: " & sOutMsg)
                txtMsg.AppendText(vbCrLf)
            Case "JSTC"
                OutStatus = Call_JSTC(msMsgType, msMsgText, sOutMsg)
                txtMsg.AppendText("回應碼  : " & OutStatus)
                txtMsg.AppendText(vbCrLf)
                txtMsg.AppendText("回應訊息: " & sOutMsg)
                txtMsg.AppendText(vbCrLf)
            Case "ORG1"
                OutStatus = Call_ORG1(msMsgType, msMsgText, sOutMsg)
                txtMsg.AppendText("回應碼  : " & OutStatus)
                txtMsg.AppendText(vbCrLf)
                txtMsg.AppendText("回應訊息: " & sOutMsg)
                txtMsg.AppendText(vbCrLf)
            ' An unrecognised code still produces a reply. The status is "XXXX" and the message is
            ' the error text naming the code.
            Case Else
                txtMsg.AppendText(_T("TKAPID設定錯誤", "") & ":" & msTKAPID)
                txtMsg.AppendText(vbCrLf)
                sOutMsg = _T("TKAPID設定錯誤", "") & ":" & msTKAPID
        End Select

        txtMsg.AppendText("============================================================")
        txtMsg.AppendText(vbCrLf)

        ' The old reply file is removed first. The writer below is also opened with append set to
        ' False, so Out.txt holds only this run's line.
        If System.IO.File.Exists("Out.txt") = True Then
            System.IO.File.Delete("Out.txt")
        End If

        ' The reply mirrors the request layout: code in 4 columns, type in 8, status in 4, then
        ' the message. With code "ECPT", type "SALE" and status "0000", FixLenLeft is asked for
        ' widths 4, 8 and 4, and sOutMsg follows directly after them.
        sOut = FixLenLeft(msTKAPID, 4) & FixLenLeft(msMsgType, 8) & FixLenLeft(OutStatus, 4) & sOutMsg

        ' Uses Encoding.Default to match how IN.txt was read, so any non-ASCII message text
        ' round-trips in the same code page.
        fsOut = New StreamWriter("Out.txt", False, System.Text.Encoding.Default)
        fsOut.WriteLine(sOut)

        fsOut.Close()
        WriteLog(sOut)

' Both an early exit and a resumed error land here and fall through into the shared cleanup.
ExitHandle:

EndHandle:

        ' Errors are ignored from here on, so a failure while resetting the cursor or logging
        ' cannot jump back to ErrorHandle and loop.
        On Error Resume Next

        Me.Cursor = Cursors.Default
        ' After this log line the End statement terminates the application. The Exit Sub below it
        ' is reached only if End does not stop the process.
        WriteLog("程式結束")

        End

        Exit Sub

ErrorHandle:

        ' The error description is shown in a message box, which waits for the user to dismiss it
        ' before the cleanup runs.
        MsgBox(Err.Description)
        ' The error is recorded under the method name "InitForm" with an empty second argument.
        ErrorSave("InitForm", "")

        ' Resume clears the error state and continues at ExitHandle, which runs the cleanup and
        ' ends the program.
        Resume ExitHandle

    End Sub

    ''' <summary>
    ''' Sends one message to the host named in the EDEN ini section and returns the reply text. A
    ''' failure is signalled in-band with a "99XX" prefix rather than an exception, so callers must
    ''' check the returned text.
    ''' </summary>
    Private Function EDEN_Post(ByVal psSendMsg As String) As String
        Dim vRet As String

        Dim Client As New TcpClient
        Dim Stream As NetworkStream

        Dim sPort As String
        Dim sIP As String
        Dim sRecv As String
        Dim bRet As Boolean
        sPort = getIni("EDEN", "Port")
        sIP = getIni("EDEN", "HostIP")
        sRecv = ""

        ' SockConnect receives the client, host, port, receive buffer and the value 60. A False
        ' result means the message is never sent.
        bRet = SockConnect(Client, sIP, sPort, sRecv, 60)

        If bRet = False Then
            ' The client is closed before returning on a failed connect, so no socket stays open.
            Client.Close()
            vRet = "99XX" & _T("無法連線到雲服務", "")
            Return vRet
        End If

        ' The network stream is taken from the connected client and used only for the single
        ' send-and-receive below.
        Stream = Client.GetStream

        ' The last two arguments, "N" and 62, are passed unchanged to SockSendRecv. The client is
        ' closed straight after, whether or not the exchange succeeded.
        bRet = SockSendRecv(Stream, psSendMsg, sRecv, "N", 62)
        Client.Close()

        If bRet = False Then
            vRet = "99XX" & _T("Send Error", "")
            Return vRet
        End If

        ' The first ten characters of the reply are dropped. For example, "0000000123ABCD" returns
        ' "ABCD". A reply of ten characters or fewer returns an empty string.
        vRet = Mid(sRecv, 11)
        Return vRet

    End Function

    ''' <summary>
    ''' Follows the same connect, send, close and trim steps as EDEN_Post. It reads its host and
    ''' port from the JKOS ini section and passes 92 instead of 62 to SockSendRecv.
    ''' </summary>
    Private Function JKOS_Post(ByVal psSendMsg As String) As String
        Dim vRet As String

        Dim Client As New TcpClient
        Dim Stream As NetworkStream

        Dim sPort As String
        Dim sIP As String
        Dim sRecv As String
        Dim bRet As Boolean
        sPort = getIni("JKOS", "Port")
        sIP = getIni("JKOS", "HostIP")
        sRecv = ""

        bRet = SockConnect(Client, sIP, sPort, sRecv, 60)

        If bRet = False Then
            Client.Close()
            vRet = "99XX" & _T("無法連線到雲服務", "")
            Return vRet
        End If

        Stream = Client.GetStream

        bRet = SockSendRecv(Stream, psSendMsg, sRecv, "N", 92)
        Client.Close()

        ' A failed exchange is reported with the same "99XX" prefix as a failed connect, so both
        ' failures look alike to the caller except for the text after the prefix.
        If bRet = False Then
            vRet = "99XX" & _T("Send Error", "")
            Return vRet
        End If

        ' As in EDEN_Post, only the reply from character 11 onward is returned, with no check that
        ' the reply is that long.
        vRet = Mid(sRecv, 11)

        Return vRet

    End Function

End Class
