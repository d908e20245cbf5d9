Option Explicit On
Option Strict Off

Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class fmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Passed by Call_SCAN to CallScanHttp, which reads it as milliseconds. Any value whose ValFS
    ''' result is not above zero falls back to 3000 ms.
    ''' </summary>
    Private msHttpTimeOut As String
    Private msTKAPID As String
    ''' <summary>
    ''' FenreNoLINETest overwrites this field and then joins it with the request path, so the value
    ''' persists on the form after that test runs.
    ''' </summary>
    Private msTKWebURL As String
    Private msTKCustID As String
    Private msTKBNo As String
    Private msTKUserID As String
    Private msTKUserPWD As String
    Private msINdata As String
    Private msMsgType As String
    Private msMsgText As String
    Private msProgEnd As String = ""

    Public Sub New()
        InitializeComponent()
    End Sub

    'Form 覆寫 Dispose 以清除元件清單。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes sure the base form is disposed even if releasing the designer
        ' components throws.
        Try
            ' The designer components are released only on an explicit Dispose (disposing = True),
            ' not when the call comes from finalization.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    '為 Windows Form 設計工具的必要項
    Private components As System.ComponentModel.IContainer

    '注意: 以下為 Windows Form 設計工具所需的程序
    '可以使用 Windows Form 設計工具進行修改。
    '請不要使用程式碼編輯器進行修改。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.pnlTop = New System.Windows.Forms.Panel()
        Me.lblDate = New System.Windows.Forms.Label()
        Me.lblProgID = New System.Windows.Forms.Label()
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.pnlBottom = New System.Windows.Forms.Panel()
        Me.lblMsg = New System.Windows.Forms.Label()
        Me.lblMode = New System.Windows.Forms.Label()
        Me.cmdExit = New System.Windows.Forms.Button()
        Me.pnlMain = New System.Windows.Forms.Panel()
        Me.tabMain = New System.Windows.Forms.TabControl()
        Me.pag1 = New System.Windows.Forms.TabPage()
        Me.txtMsg = New System.Windows.Forms.TextBox()
        Me.pag2 = New System.Windows.Forms.TabPage()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.pnlTop.SuspendLayout()
        Me.pnlBottom.SuspendLayout()
        Me.pnlMain.SuspendLayout()
        Me.tabMain.SuspendLayout()
        Me.pag1.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlTop
        '
        Me.pnlTop.BackColor = System.Drawing.Color.FromArgb(CType(CType(239, Byte), Integer), CType(CType(246, Byte), Integer), CType(CType(253, Byte), Integer))
        Me.pnlTop.Controls.Add(Me.lblDate)
        Me.pnlTop.Controls.Add(Me.lblProgID)
        Me.pnlTop.Controls.Add(Me.lblTitle)
        Me.pnlTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTop.Location = New System.Drawing.Point(0, 0)
        Me.pnlTop.Margin = New System.Windows.Forms.Padding(4)
        Me.pnlTop.Name = "pnlTop"
        Me.pnlTop.Size = New System.Drawing.Size(792, 40)
        Me.pnlTop.TabIndex = 3
        '
        'lblDate
        '
        Me.lblDate.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.lblDate.Font = New System.Drawing.Font("Times New Roman", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDate.Location = New System.Drawing.Point(643, 6)
        Me.lblDate.Name = "lblDate"
        Me.lblDate.Size = New System.Drawing.Size(146, 26)
        Me.lblDate.TabIndex = 2
        Me.lblDate.Text = "2014-09-11"
        Me.lblDate.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblProgID
        '
        Me.lblProgID.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.lblProgID.Font = New System.Drawing.Font("Times New Roman", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblProgID.Location = New System.Drawing.Point(12, 9)
        Me.lblProgID.Name = "lblProgID"
        Me.lblProgID.Size = New System.Drawing.Size(110, 26)
        Me.lblProgID.TabIndex = 1
        Me.lblProgID.Text = "PayGOTK"
        Me.lblProgID.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblTitle
        '
        Me.lblTitle.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblTitle.Font = New System.Drawing.Font("新細明體", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.lblTitle.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblTitle.Location = New System.Drawing.Point(250, 1)
        Me.lblTitle.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(300, 35)
        Me.lblTitle.TabIndex = 0
        Me.lblTitle.Text = "票券處理作業"
        Me.lblTitle.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pnlBottom
        '
        Me.pnlBottom.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.pnlBottom.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlBottom.Controls.Add(Me.lblMsg)
        Me.pnlBottom.Controls.Add(Me.lblMode)
        Me.pnlBottom.Controls.Add(Me.cmdExit)
        Me.pnlBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlBottom.Location = New System.Drawing.Point(0, 479)
        Me.pnlBottom.Margin = New System.Windows.Forms.Padding(4)
        Me.pnlBottom.Name = "pnlBottom"
        Me.pnlBottom.Size = New System.Drawing.Size(792, 41)
        Me.pnlBottom.TabIndex = 4
        '
        'lblMsg
        '
        Me.lblMsg.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.lblMsg.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblMsg.Font = New System.Drawing.Font("新細明體", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.lblMsg.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblMsg.Location = New System.Drawing.Point(200, 3)
        Me.lblMsg.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblMsg.Name = "lblMsg"
        Me.lblMsg.Size = New System.Drawing.Size(400, 35)
        Me.lblMsg.TabIndex = 12
        Me.lblMsg.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblMode
        '
        Me.lblMode.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.lblMode.Font = New System.Drawing.Font("新細明體", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMode.Location = New System.Drawing.Point(9, 9)
        Me.lblMode.Name = "lblMode"
        Me.lblMode.Size = New System.Drawing.Size(146, 26)
        Me.lblMode.TabIndex = 11
        Me.lblMode.Text = "lblMode"
        Me.lblMode.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'cmdExit
        '
        Me.cmdExit.Font = New System.Drawing.Font("新細明體", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cmdExit.Location = New System.Drawing.Point(680, 1)
        Me.cmdExit.Name = "cmdExit"
        Me.cmdExit.Size = New System.Drawing.Size(108, 35)
        Me.cmdExit.TabIndex = 10
        Me.cmdExit.Text = "結束"
        Me.cmdExit.UseVisualStyleBackColor = True
        '
        'pnlMain
        '
        Me.pnlMain.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.pnlMain.Controls.Add(Me.tabMain)
        Me.pnlMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlMain.Location = New System.Drawing.Point(0, 40)
        Me.pnlMain.Margin = New System.Windows.Forms.Padding(4)
        Me.pnlMain.Name = "pnlMain"
        Me.pnlMain.Size = New System.Drawing.Size(792, 439)
        Me.pnlMain.TabIndex = 5
        '
        'tabMain
        '
        Me.tabMain.Controls.Add(Me.pag1)
        Me.tabMain.Controls.Add(Me.pag2)
        Me.tabMain.Font = New System.Drawing.Font("Courier New", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tabMain.Location = New System.Drawing.Point(9, 7)
        Me.tabMain.Name = "tabMain"
        Me.tabMain.Padding = New System.Drawing.Point(9, 9)
        Me.tabMain.SelectedIndex = 0
        Me.tabMain.Size = New System.Drawing.Size(780, 425)
        Me.tabMain.TabIndex = 0
        '
        'pag1
        '
        Me.pag1.Controls.Add(Me.txtMsg)
        Me.pag1.Location = New System.Drawing.Point(4, 42)
        Me.pag1.Name = "pag1"
        Me.pag1.Padding = New System.Windows.Forms.Padding(3)
        Me.pag1.Size = New System.Drawing.Size(772, 379)
        Me.pag1.TabIndex = 0
        Me.pag1.Text = "訊息"
        Me.pag1.UseVisualStyleBackColor = True
        '
        'txtMsg
        '
        Me.txtMsg.Font = New System.Drawing.Font("Courier New", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtMsg.Location = New System.Drawing.Point(3, 12)
        Me.txtMsg.Multiline = True
        Me.txtMsg.Name = "txtMsg"
        Me.txtMsg.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtMsg.Size = New System.Drawing.Size(763, 357)
        Me.txtMsg.TabIndex = 0
        '
        'pag2
        '
        Me.pag2.Location = New System.Drawing.Point(4, 42)
        Me.pag2.Name = "pag2"
        Me.pag2.Padding = New System.Windows.Forms.Padding(3)
        Me.pag2.Size = New System.Drawing.Size(772, 379)
        Me.pag2.TabIndex = 1
        Me.pag2.Text = "設定"
        Me.pag2.UseVisualStyleBackColor = True
        '
        'fmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(792, 520)
        Me.Controls.Add(Me.pnlMain)
        Me.Controls.Add(Me.pnlBottom)
        Me.Controls.Add(Me.pnlTop)
        Me.Name = "fmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "fmMain"
        Me.pnlTop.ResumeLayout(False)
        Me.pnlBottom.ResumeLayout(False)
        Me.pnlMain.ResumeLayout(False)
        Me.tabMain.ResumeLayout(False)
        Me.pag1.ResumeLayout(False)
        Me.pag1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    ''' <summary>
    ''' These fields are assigned in InitializeComponent. WithEvents lets handlers attach to them
    ''' through Handles clauses.
    ''' </summary>
    Friend WithEvents pnlTop As System.Windows.Forms.Panel
    Friend WithEvents lblDate As System.Windows.Forms.Label
    Friend WithEvents lblProgID As System.Windows.Forms.Label
    Friend WithEvents lblTitle As System.Windows.Forms.Label
    Friend WithEvents pnlBottom As System.Windows.Forms.Panel
    Friend WithEvents lblMsg As System.Windows.Forms.Label
    Friend WithEvents lblMode As System.Windows.Forms.Label
    Friend WithEvents cmdExit As System.Windows.Forms.Button
    Friend WithEvents pnlMain As System.Windows.Forms.Panel
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents tabMain As System.Windows.Forms.TabControl
    Friend WithEvents pag1 As System.Windows.Forms.TabPage
    Friend WithEvents txtMsg As System.Windows.Forms.TextBox
    Friend WithEvents pag2 As System.Windows.Forms.TabPage

    ''' <summary>
    ''' Feeds fixed sample inputs through SHA256, FISC_DES_ECB and FISC_DES_CBC and logs each result
    ''' with its length, so the output can be checked by hand against expected replies.
    ''' </summary>
    Private Sub Call_Test()

        'Call SCAN Code API Test
        '主機回覆碼:00(成功)
        '主機序號:00011111
        '提貨序號:00112233445566

        On Error GoTo ErrorHandler

        Dim sDATA_IN, sData_Out, sHashText As String
        sDATA_IN = "94320170314031410943000000000001080000000011223344556600010001"
        sHashText = "<HASH_KEY>"
        ' The key text is appended after the data before hashing, so the order of concatenation is
        ' part of the result.
        sData_Out = SHA256(sDATA_IN & sHashText)
        WriteLog("SHA256(" & sData_Out.Length & "):" & sData_Out)

        'Call SCAN Code Get Hash Bill.No API Test
        sHashText = "<HASH_KEY>" 'Test用,請使用自己的
        sDATA_IN = "3131333030352318" 'Test用
        ' Unlike the SHA256 call, the key is passed as the first argument and the data as the
        ' second.
        sData_Out = FISC_DES_ECB(sHashText, sDATA_IN)
        WriteLog("FISC_DES_ECB(" & sData_Out.Length & "):" & sData_Out)

        'Call SCAN Code Get TermCode API Test
        Dim sSecretNumStr As String
        sSecretNumStr = "FOCASAPI" 'Test用,FOCASAPI為預設參數
        sDATA_IN = "715304008PC6802620001201709126802620119214400800"
        'Test用
        '以下資料為回傳的資訊(隨手指一指打指令就出現了~)
        '請使用POS主機回傳的值
        'PC68002620001201709126802620119214400800
        sData_Out = FISC_DES_CBC(sHashText, sSecretNumStr, sDATA_IN)
        Dim sTermCode As String
        ' RightFS takes the term code from the CBC output with a length of 8. Both lengths are
        ' logged so that a short output is easy to spot.
        sTermCode = RightFS(sData_Out, 8)
        WriteLog("FISC_DES_CBC(" & sData_Out.Length & "):" & sData_Out)
        WriteLog("TermCode(" & sTermCode.Length & "):" & sTermCode)


ExitPoint:
        On Error Resume Next
        Exit Sub
ErrorHandler:
        ErrorProc("Call_Test")
        ' Resume Next continues with the statement after the one that failed. A failing step is
        ' reported through ErrorProc, and the later steps still run.
        Resume Next
    End Sub

    ''' <summary>
    ''' Sends a GET and returns the body only when the status is 200. Any exception ends in
    ''' ErrorHandler and returns "". HttpWebRequest raises WebException for timeouts and 4xx/5xx
    ''' replies, so callers see the same "" for every failure.
    ''' </summary>
    Public Function CallScanHttp(ByVal URL As String, ByVal sTimeOut As String) As String
        On Error GoTo ErrorHandler

        Dim sResult, strData, sEndPoint As String
        Dim nTimeOut As Integer
        Dim request As HttpWebRequest
        Dim response As HttpWebResponse

        sResult = ""
        strData = ""

        ' For example, "5000" gives a 5000 ms timeout, while "0" or "" gives the 3000 ms default.
        If ValFS(sTimeOut) > 0 Then 'to Milliseconds
            nTimeOut = Convert.ToInt32(ValFS(sTimeOut))
        Else
            nTimeOut = 3000     'default 3000 ms
        End If

        request = Net.WebRequest.Create(URL)
        ' Setting the proxy to Nothing sends the request directly, ignoring any system proxy
        ' settings.
        request.Proxy = Nothing '不透過proxy
        request.Accept = "*/*"
        ' It is pretty important if you want to receive JSON, not XML
        request.Timeout = nTimeOut
        request.Method = "GET"
        ' GetResponse throws on 4xx/5xx status codes, so those codes never reach the StatusCode
        ' check. That check only filters out 2xx codes other than 200.
        response = request.GetResponse
        If response.StatusCode = HttpStatusCode.OK Then
            Dim reader As New StreamReader(response.GetResponseStream)
            strData = reader.ReadToEnd
        End If
        response.Close()
        sResult = strData

ExitPoint:
        On Error Resume Next
        Return sResult

ErrorHandler:
        ErrorSave("CallHttp", "")
        Resume ExitPoint
    End Function

    ''' <summary>
    ''' Returns a status code and sets psReturnMSG only on success: "9999" for an unknown type,
    ''' "99XX" for an empty reply, "0000" for success. If an exception occurs, Exit Function returns
    ''' Nothing and not a code.
    ''' </summary>
    Private Function Call_SCAN(ByVal psMsgType As String, ByVal psMsgIn As String, ByRef psReturnMSG As String) As String
        'Msgtype:SCANDATA

        On Error GoTo ErrorHandler

        Dim sEndPoint, sReturn As String
        Dim sResult, strData, sMerchantTicketID, sCouponID As String
        Dim asMsgIN() As String

        sResult = ""
        strData = ""
        sMerchantTicketID = ""
        sCouponID = ""

        sEndPoint = ""
        sReturn = ""

        ' The type is matched after Trim and ToUpper, so " scandata " is accepted.
        Select Case psMsgType.Trim.ToUpper
            Case "SCANDATA"
                sEndPoint = "http://" + psMsgIn
                WriteLog(sEndPoint)

                sReturn = CallScanHttp(sEndPoint, msHttpTimeOut)
                WriteLog(sReturn)
            Case Else
                sResult = "9999" '9999 未定義的交易類別
                Return sResult
        End Select

        'Fault
        If sReturn = "" Then
            ' CallScanHttp returns "" both on failure and for an empty 200 body, so the two cases
            ' cannot be told apart here.
            sResult = "99XX" '99XX WebAPI IO Exception Fault 
            Return sResult
        End If

        ' CRLF must be replaced before a lone LF. In the reverse order, each CRLF would leave a
        ' stray CR before the "/". For example, "a" CRLF "b" LF "c" becomes "a/b/c".
        sReturn = sReturn.Replace(vbCrLf, "/")
        sReturn = sReturn.Replace(vbLf, "/")
        sResult = "0000"
        psReturnMSG = sReturn
        Return sResult

ExitPoint:
        On Error Resume Next
        Exit Function

ErrorHandler:
        ErrorSave("Call_SCAN", "")
        Resume ExitPoint
    End Function

    ''' <summary>
    ''' Accepts a server certificate only when there are no policy errors. The post methods install
    ''' it through ServicePointManager, which applies to every later HTTPS request in the process.
    ''' </summary>
    Public Function ValidateServerCertificate(ByVal sender As Object, ByVal certification As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function

    Private Function CalcMD5(ByVal SourceText As String) As String
        ' Encoding.ASCII turns each non-ASCII character into "?" before hashing, so two inputs
        ' that differ only in such characters hash the same.
        Dim ByteSourceText() As Byte = System.Text.Encoding.ASCII.GetBytes(SourceText)
        Dim Md5 As System.Security.Cryptography.MD5CryptoServiceProvider = New System.Security.Cryptography.MD5CryptoServiceProvider()
        Dim ByteHash() As Byte = Md5.ComputeHash(ByteSourceText)
        Dim Result As String = ""
        ' Each of the 16 hash bytes becomes two lowercase hex digits, giving 32 characters. For
        ' example, byte 10 becomes "0a".
        For i As Integer = 0 To ByteHash.Length - 1
            Result += ByteHash(i).ToString("x2")
        Next
        Return Result
    End Function

    ''' <summary>
    ''' Builds an MD5 hash over the fields in a fixed order, wraps the upper-cased hash and the
    ''' fields in a hand-built JSON object, and POSTs it. It then decodes the reply and passes it to
    ''' Line_Parse. Reordering the concatenation changes the hash.
    ''' </summary>
    Private Sub FenreNoLINETest()
        On Error GoTo ErrorHandler

        Dim eModefiedHex, eOrderno, eMid, eTid, eFunctionFlag, eBarCode As String

        Dim Keyword As String = "<KEYWORD>"
        Dim modefiedHexPW As String = "<HEX_PASSWORD>"
        eMid = "533898510000001"
        eTid = "00000101"
        eFunctionFlag = "0"
        eBarCode = "595042309836646"

        ' "SP" plus the 8-character Tid plus the 12-digit stamp gives a 22-character order number.
        eOrderno = "SP" & eTid & "160609230501"

        eModefiedHex = CalcMD5(Keyword & eOrderno & eMid & eTid & eFunctionFlag & eBarCode & modefiedHexPW)
        Console.WriteLine("EdcHash:" & eModefiedHex)

        ' The lowercase form is printed first. The uppercase form is the one placed in the JSON.
        eModefiedHex = UCase(eModefiedHex)
        Console.WriteLine("EdcHash:" & eModefiedHex)

        '字串方式
        Dim newJson As String
        ' The object is assembled by joining strings, with QuotStr around each key and value,
        ' giving one flat object with six members.
        newJson = QuotStr("EdcHash", False) & ":" & QuotStr(eModefiedHex, False)
        newJson = newJson & "," & QuotStr("Orderno", False) & ":" & QuotStr(eOrderno, False)
        newJson = newJson & "," & QuotStr("Mid", False) & ":" & QuotStr(eMid, False)
        newJson = newJson & "," & QuotStr("Tid", False) & ":" & QuotStr(eTid, False)
        newJson = newJson & "," & QuotStr("FunctionFlag", False) & ":" & QuotStr(eFunctionFlag, False)
        newJson = newJson & "," & QuotStr("BarCode", False) & ":" & QuotStr(eBarCode, False)
        newJson = "{" & newJson & "}"
        Console.WriteLine(newJson)

        Dim newJsonRtn As String = ""

        msTKWebURL = "http://ticketgw-test.example:8080"
        Dim msTKURI As String = "/LINE_POS/TicketCheck"

        ' Create a new request to the mentioned URL.
        ServicePointManager.ServerCertificateValidationCallback = New Net.Security.RemoteCertificateValidationCallback(AddressOf ValidateServerCertificate)

        Dim request As WebRequest = WebRequest.Create(msTKWebURL & msTKURI)
        request.Method = "POST"
        Dim bJson As Byte() = System.Text.Encoding.UTF8.GetBytes(newJson)
        request.ContentType = "application/json"
        request.ContentLength = bJson.Length
        Dim reqst As Stream = request.GetRequestStream()
        reqst.Write(bJson, 0, bJson.Length)
        reqst.Close()

        ' Get the response.
        Dim response As WebResponse = request.GetResponse()
        ' Display the status.
        Console.WriteLine(CType(response, HttpWebResponse).StatusDescription)

        ' Get the stream containing content returned by the server.
        Dim dataStream As Stream = response.GetResponseStream()
        ' Open the stream using a StreamReader for easy access.
        Dim reader As New StreamReader(dataStream, System.Text.Encoding.Default)
        ' Read the content.
        newJsonRtn = reader.ReadToEnd
        ' UrlDecode turns "+" into a space and %XX sequences into bytes, which are read with the
        ' system default code page.
        newJsonRtn = System.Web.HttpUtility.UrlDecode(newJsonRtn, System.Text.Encoding.Default)
        ' Display the content.
        Console.WriteLine("Return=>" & newJsonRtn)
        ' Clean up the streams.
        reader.Close()
        dataStream.Close()
        response.Close()

        Dim jBarCode As New UDT_LineTKInfo
        ' Line_Parse receives the decoded reply, and the CodeID and CodeDscp it leaves in jBarCode
        ' are printed.
        Line_Parse(newJsonRtn, jBarCode)
        Console.WriteLine("CodeId=>" & jBarCode.CodeID)
        Console.WriteLine("CodeDscp=>" & jBarCode.CodeDscp)


ExitPoint:
        On Error Resume Next
        Exit Sub

ErrorHandler:
        ErrorSave("FenreNoLINETest", "")
        Resume ExitPoint
    End Sub

    ''' <summary>
    ''' POSTs an optional form-encoded body and returns the reply converted from UTF-8 to the system
    ''' default code page. If an exception occurs, Exit Function returns Nothing.
    ''' </summary>
    Private Function Fits_Post(ByVal psEndPoint As String, ByVal psSendMsg As String) As String
        '以下為VB Web Server Post範例
        On Error GoTo ErrorHandler

        Dim sResult As String
        sResult = ""

        ' Create a new request to the mentioned URL.
        ServicePointManager.ServerCertificateValidationCallback = New Net.Security.RemoteCertificateValidationCallback(AddressOf ValidateServerCertificate)

        Dim request As WebRequest = WebRequest.Create(psEndPoint)
        ' Set the Method property of the request to POST.
        request.Method = "POST"
        ' When psSendMsg is empty, no body, ContentType or ContentLength is set, and a body-less
        ' POST is sent.
        If psSendMsg <> "" Then
            ' Create POST data and convert it to a byte array.
            Dim bPostData As Byte() = System.Text.Encoding.UTF8.GetBytes(psSendMsg)
            ' Set the ContentType property of the WebRequest.
            request.ContentType = "application/x-www-form-urlencoded"
            ' Set the ContentLength property of the WebRequest.
            request.ContentLength = bPostData.Length
            ' Get the request stream.
            Dim reqst As Stream = request.GetRequestStream()
            ' Write the data to the request stream.
            reqst.Write(bPostData, 0, bPostData.Length)
            ' Close the Stream object.
            reqst.Close()
        End If

        ' Get the response.
        Dim response As WebResponse = request.GetResponse()
        ' Display the status.
        Console.WriteLine(CType(response, HttpWebResponse).StatusDescription)

        ' Get the stream containing content returned by the server.
        Dim dataStream As Stream = response.GetResponseStream()
        ' Open the stream using a StreamReader for easy access.
        Dim reader As New StreamReader(dataStream, System.Text.Encoding.UTF8)
        ' Read the content.
        Dim tempString As String = reader.ReadToEnd
        '由于使用UTF-8编码的文件，记事本（notepad）保存后会变成含有BOM头（即 0xEF,0xBB,0xBF 三个字节）。所以开头会有？符号.
        '在Unicode中目的是唯一性，ef bb bf  这段就是具有唯一性的一段代码，由于它极其不自然，几乎不可能在有意义的文本中出现，所以在文本开头加上这段代码，可以通过读取文件中的每一字节，判定是否有ef bb bf  ，来识别读入的文本是Unicode还是ANSI字符集。~~只能这样了.
        ' Clean up the streams.
        reader.Close()
        dataStream.Close()
        response.Close()
        'The UTF-8 reader has already skipped a Utf8 BOM Header x‘EFBBBF’=x‘（EF BB BF）’, so no byte of the reply is cut
        Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(tempString)
        ' Characters that the default code page cannot hold come back as "?" after this
        ' conversion.
        Dim bytesout As Byte() = System.Text.Encoding.Convert(System.Text.Encoding.UTF8, System.Text.Encoding.Default, bytes)
        sResult = System.Text.Encoding.Default.GetString(bytesout)
        Return sResult

ExitPoint:
        On Error Resume Next
        Exit Function

ErrorHandler:
        ErrorSave("Fits_Post", "")
        Resume ExitPoint
    End Function

    ''' <summary>
    ''' PUTs JSON with an x-api-key header read from the "InLine" section by getIni. The reply is
    ''' only logged. The function returns True only when the whole round trip completes without an
    ''' exception.
    ''' </summary>
    Private Function Inline_Post(ByVal psEndPoint As String, ByVal psSendMsg As String) As Boolean
        '以下為VB Web Server Post範例
        On Error GoTo ErrorHandler

        Dim bResult As Boolean
        Dim sReturn, sAPIKey As String

        bResult = False
        sReturn = ""
        sAPIKey = getIni("InLine", "API_KEY")

        ' Create a new request to the mentioned URL.
        ServicePointManager.ServerCertificateValidationCallback = New Net.Security.RemoteCertificateValidationCallback(AddressOf ValidateServerCertificate)
        ' This assignment is process-wide and replaces the previous protocol set, so later
        ' connections from any code offer only TLS 1.2.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        Dim request As WebRequest = WebRequest.Create(psEndPoint)
        request.Method = "PUT"
        Dim bJson As Byte() = Encoding.UTF8.GetBytes(psSendMsg)
        request.ContentType = "application/json"
        request.Headers.Add("x-api-key", sAPIKey)
        ' Only whether the key is empty is logged; its value is masked.
        WriteLog("api key = " & If(sAPIKey = "", "(empty)", "****"))
        request.ContentLength = bJson.Length
        Dim reqst As Stream = request.GetRequestStream()
        WriteLog("Open Stream")
        reqst.Write(bJson, 0, bJson.Length)
        reqst.Close()
        WriteLog("Send Data End")

        ' Get the response.
        Dim response As WebResponse = request.GetResponse()
        ' Display the status.
        Console.WriteLine(CType(response, HttpWebResponse).StatusDescription)

        ' Get the stream containing content returned by the server.
        Dim dataStream As Stream = response.GetResponseStream()
        ' Open the stream using a StreamReader for easy access.
        Dim reader As New StreamReader(dataStream, System.Text.Encoding.UTF8)
        ' Read the content.
        sReturn = reader.ReadToEnd
        reader.Close()
        response.Close()
        ' The reply is URL-decoded as UTF-8 after reading, so "+" becomes a space.
        sReturn = System.Web.HttpUtility.UrlDecode(sReturn, System.Text.Encoding.UTF8)

        ' Display the content.
        WriteLog("sReturn = " & sReturn)

        ' This line is reached for any reply that does not throw. The reply's content is not
        ' examined.
        bResult = True

ExitPoint:
        On Error Resume Next
        Return bResult

ErrorHandler:
        ErrorSave("Inline_Post", "")
        ' bResult is still False here, so every error path returns False.
        Resume ExitPoint
    End Function

End Class
