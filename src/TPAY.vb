' Sends payment, refund, order-query and echo requests for the TPAY ini settings as HTTPS POSTs
' and turns each reply into a comma-separated result. The constructor loads the settings.
' ProcessMessage splits the caller's comma-separated input, applies any per-call overrides, builds
' a SHA256 verify code and an XML or form body chosen by the Focas flag, and hands the body to
' TPAY_Post. When Focas is "N" the reply is JSON holding an XML string, which ParseByJson unwraps;
' TPAY_Parse then reads the XML into a UDT_TPay and calls TPAY_ErrorParse for error text. The
' result code is returned, and the text is left for ReturnMessage, so ReturnMessage is read after
' ProcessMessage.
Option Strict Off
Option Explicit On

Imports System.Xml
Imports System.Security.Cryptography.X509Certificates
Imports System.Net
Imports System.Net.Security
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' The merchant settings are loaded from the ini file by the constructor. The public setters change
''' only the in-memory copy, and ProcessMessage falls back to these fields for any setting the
''' caller's message leaves empty.
''' </summary>
Friend Class TPAY
    Implements IWebService

    ''' <summary>
    ''' Name of the ini section that the constructor and TPAY_Post read their settings from; it is
    ''' the first argument of each getIni call that uses it.
    ''' </summary>
    Private Const TKAPID As String = "TPAY"
    ''' <summary>
    ''' The constructor keeps this with a trailing slash. Only the Url and Param properties expose
    ''' it, because TPAY_Post rereads WebUrl itself.
    ''' </summary>
    Private _Url As String = ""
    Private _UseGateway As String = ""
    Private _GatewayIP As String = ""
    Private _GatewayPort As String = ""
    Private _AcqBank As String = ""
    Private _TerminalID As String = ""
    Private _MerchantID As String = ""
    Private _VerifyParam As String = ""
    Private _StoreNo As String = ""
    Private _DesKey As String = ""
    Private _Focas As String = ""

    ''' <summary>
    ''' Passed as the IV argument of FISC_DES_CBC when PAYMENT builds its check value. Changing it
    ''' changes DesCheckCode, and with it OtherInfo and the PAYMENT verify code.
    ''' </summary>
    Private Const IV As String = "FOCASAPI"

    ''' <summary>
    ''' The key is lowered first, so "TerminalID" and "terminalid" both match. Each of the ten names
    ''' listed returns its field; every other key, including "focas", returns an empty string.
    ''' </summary>
    Default Public ReadOnly Property Param(ByVal Key As String) As String
        Get
            Select Case Key.ToLower
                Case "acqbank" : Return _AcqBank
                Case "url" : Return _Url
                Case "gatewayport" : Return _GatewayPort
                Case "usegateway" : Return _UseGateway
                Case "gatewayip" : Return _GatewayIP
                Case "terminalid" : Return _TerminalID
                Case "merchantid" : Return _MerchantID
                Case "verifyparam" : Return _VerifyParam
                Case "storeno" : Return _StoreNo
                Case "deskey" : Return _DesKey
                Case Else : Return ""
            End Select
        End Get
    End Property

    Public ReadOnly Property GatewayIP() As String
        Get
            Return _GatewayIP
        End Get
    End Property

    Public ReadOnly Property GatewayPort() As String
        Get
            Return _GatewayPort
        End Get
    End Property

    ''' <summary>
    ''' True only when the ini UseGateway value is "Y" in either case; an empty or any other value
    ''' gives False.
    ''' </summary>
    Public ReadOnly Property UseGateway() As Boolean
        Get
            If _UseGateway.ToUpper = "Y" Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property Url() As String
        Get
            Return _Url
        End Get
    End Property

    Public Property AcqBank() As String
        Get
            Return _AcqBank
        End Get
        Set(ByVal Value As String)
            _AcqBank = Value
        End Set
    End Property

    Public Property TerminalID() As String
        Get
            Return _TerminalID
        End Get
        Set(ByVal Value As String)
            _TerminalID = Value
        End Set
    End Property

    Public Property MerchantID() As String
        Get
            Return _MerchantID
        End Get
        Set(ByVal Value As String)
            _MerchantID = Value
        End Set
    End Property

    Public Property VerifyParam() As String
        Get
            Return _VerifyParam
        End Get
        Set(ByVal Value As String)
            _VerifyParam = Value
        End Set
    End Property

    Public Property StoreNo() As String
        Get
            Return _StoreNo
        End Get
        Set(ByVal Value As String)
            _StoreNo = Value
        End Set
    End Property

    Public Property DesKey() As String
        Get
            Return _DesKey
        End Get
        Set(ByVal Value As String)
            _DesKey = Value
        End Set
    End Property

    ''' <summary>
    ''' Any stored value other than exactly "N" reads as True, including an empty one. Setting False
    ''' stores "N" and setting True stores "". ProcessMessage, TPAY_Post and TPAY_Parse all compare
    ''' against "N" to choose between XML handling and form/JSON handling.
    ''' </summary>
    Public Property Focas() As Boolean
        Get
            Return _Focas <> "N"
        End Get
        Set(ByVal Value As Boolean)
            _Focas = If(Value, "", "N")
        End Set
    End Property

    ''' <summary>
    ''' Holds the outcome text of the last ProcessMessage call. It is "X900" when no reply arrived
    ''' and the error text when the return code is not "0000". On success it is the comma-separated
    ''' result fields, or for ECHO the reply itself.
    ''' </summary>
    Public ReadOnly Property ReturnMessage() As String Implements IWebService.ReturnMessage
        Get
            Return _returnMessage
        End Get
    End Property

    ''' <summary>
    ''' Written only by ProcessMessage, which also uses it as a working variable. It first holds the
    ''' raw reply, then, when Focas is "N", the unwrapped XML, before the final text replaces it.
    ''' </summary>
    Private _returnMessage As String = ""
    ''' <summary>
    ''' Log target handed to WriteLog for the request, address and reply traces. Some PAYMENT trace
    ''' lines call WriteLog without it.
    ''' </summary>
    Private _logFile As String = ""
    Private _errFile As String = ""

    ''' <summary>
    ''' Carries one call's request inputs and parsed reply between ProcessMessage and the parse
    ''' routines. ProcessMessage resets its local copy to Nothing, so any field TPAY_Parse cannot
    ''' fill stays Nothing.
    ''' </summary>
    Public Structure UDT_TPay
        Public TxnType As String
        Public ReturnCode As String
        Public ReturnMsg As String
        Public MTI As String
        Public CardNumber As String
        Public ProcessingCode As String
        Public Amt As String
        Public SystemDateTime As String
        Public TraceNumber As String
        Public LocalTime As String
        Public LocalDate As String
        Public CountryCode As String
        Public PosEntryMode As String
        Public PosConditionCode As String
        Public AcqBank As String
        Public SRRN As String
        Public TerminalID As String
        Public MerchantID As String
        Public OrderNumber As String
        Public OtherInfo As String
        Public TxnCurrencyCode As String
        Public VerifyCode As String
        Public BuyerID As String
        Public OrgTxnData As String
        Public CheckCode As String
        Public OrgSystemDateTime As String
        Public OrgLocalDateTime As String
        Public OrgTxnNumber As String
        Public OrgSRRN As String
        Public OrgOrderNo As String
        Public ReturnFlag As String
        Public ResponseCode As String
    End Structure

    ''' <summary>
    ''' Reads every setting from the TPAY ini section, so later ini edits reach ProcessMessage only
    ''' through a new instance; WebUrl is the exception, since TPAY_Post rereads it. Gateway IP and
    ''' port fall back to the PARAM section when the TPAY values are empty.
    ''' </summary>
    Public Sub New(ByVal LogFile As String, ByVal ErrFile As String)
        _logFile = LogFile
        _errFile = ErrFile

        _Url = getIni(TKAPID, "WebUrl")
        ' The trailing slash lets an endpoint name be appended directly; a WebUrl that already
        ' ends in "/" is left as it is.
        If RightFS(_Url, 1) <> "/" Then
            _Url += "/"
        End If
        _UseGateway = getIni(TKAPID, "UseGateway")
        _GatewayPort = getIni(TKAPID, "GatewayPort")
        _GatewayIP = getIni(TKAPID, "GatewayIP")

        _AcqBank = getIni(TKAPID, "AcqBank")
        _TerminalID = getIni(TKAPID, "TerminalID")
        _MerchantID = getIni(TKAPID, "MerchantID")
        _VerifyParam = getIni(TKAPID, "VerifyParam")
        _StoreNo = getIni(TKAPID, "StoreNo")
        _DesKey = getIni(TKAPID, "DesKey")

        ' The fallback applies only when the TPAY value is empty. The PARAM key for the port is
        ' named Port, not GatewayPort.
        If _GatewayIP = "" Then
            _GatewayIP = getIni("PARAM", "GatewayIP")
        End If
        If _GatewayPort = "" Then
            _GatewayPort = getIni("PARAM", "Port")
        End If
        ' Because the value is upper-cased here, an ini value of "n" also selects form/JSON mode,
        ' since every check compares with upper-case "N".
        _Focas = UCase(getIni(TKAPID, "Focas"))
    End Sub

    ''' <summary>
    ''' Returns True only when sslPolicyErrors is None. A name mismatch, an untrusted chain or a
    ''' missing certificate therefore rejects the connection, and TPAY_Post fails into its error
    ''' handler.
    ''' </summary>
    Private Function ValidateServerCertificate(ByVal sender As Object, ByVal certification As X509Certificate, ByVal chain As X509Chain, ByVal sslPolicyErrors As SslPolicyErrors) As Boolean
        Return sslPolicyErrors = SslPolicyErrors.None
    End Function

    ''' <summary>
    ''' MsgType is PAYMENT, REFUND, QUERY or ECHO in any case. MsgIn is comma-separated with the
    ''' amount in arr(0). Returns the response code from TPAY_Parse, "X900" when no reply comes,
    ''' or "XXXX" when any step raises. The cashier-facing result or error text is left in
    ''' ReturnMessage.
    ''' </summary>
    Public Function ProcessMessage(ByVal [MsgType] As String, ByVal MsgIn As String) As String Implements IWebService.ProcessMessage
        ' Every failure in this method jumps to ErrorHandler, which logs it and leaves the "XXXX"
        ' set next as the result. This includes an index past the end of arr and a read through a
        ' null reply object.
        On Error GoTo ErrorHandler
        ProcessMessage = "XXXX"
        WriteLog("TPAY ProcessMessage", _logFile)
        Dim arr As String()
        ' Split keeps empty fields, so "100,,X" yields three entries with arr(1) empty. Field
        ' positions are fixed, and what each one means depends on MsgType.
        arr = Split(MsgIn, ",")
        Dim AcqBank As String = ""
        Dim TerminalId As String = ""
        Dim MerchantId As String = ""
        Dim VerifyParam As String = ""
        Dim StoreNo As String = ""
        Dim DesKey As String = ""
        ' When the executable is not DRALETO, the six fields before the last one override
        ' bank, terminal, merchant, verify parameter, store number and DES key for this call.
        ' The last field is never read. MsgIn then needs at least seven fields, or the index
        ' error ends in the handler.
        If App.EXEName <> "DRALETO" Then
            ' Overrides are counted from the end so they come after the type-specific leading
            ' fields. A ten-field PAYMENT message uses indexes 0–2 for its own data and 3–8 as
            ' overrides, and ignores 9. For the two groups not to overlap, REFUND needs twelve
            ' fields, QUERY nine and ECHO seven.
            AcqBank = arr(arr.Length - 7)
            TerminalId = arr(arr.Length - 6)
            MerchantId = arr(arr.Length - 5)
            VerifyParam = arr(arr.Length - 4)
            StoreNo = arr(arr.Length - 3)
            DesKey = arr(arr.Length - 2)
        End If
        ' Each empty override falls back to the value loaded from the ini file, and so does every
        ' setting when no overrides were read. A caller can therefore override one setting by
        ' leaving the others blank.
        If AcqBank = "" Then
            AcqBank = _AcqBank
        End If
        If TerminalId = "" Then
            TerminalId = _TerminalID
        End If
        If MerchantId = "" Then
            MerchantId = _MerchantID
        End If
        If VerifyParam = "" Then
            VerifyParam = _VerifyParam
        End If
        If StoreNo = "" Then
            StoreNo = _StoreNo
        End If
        If DesKey = "" Then
            DesKey = _DesKey
        End If
        Dim ReValue As String = "XXXX"
        Dim TKPay As UDT_TPay
        Dim EndPoint As String = ""
        Dim RequstData As String = ""
        ' This sets every string field to Nothing. VB string comparison treats Nothing as empty,
        ' so a ReturnCode that TPAY_Parse never fills still counts as not "0000".
        TKPay = Nothing
        ' The type is upper-cased once here, and TPAY_Parse tests TxnType against "QUERY", so the
        ' case of the input never matters.
        TKPay.TxnType = [MsgType].ToUpper
        Dim MTI As String = ""
        Dim ProcessingCode As String = ""
        ' Each handled case replaces these clock-based defaults. PAYMENT takes its date, time and
        ' trace from the caller's order number rather than the clock.
        Dim TraceNumber As String = FormatFS(Now, "HHMMSS")
        Dim LocalTime As String = FormatFS(Now, "HHMMSS")
        Dim LocalDate As String = FormatFS(Now, "yyyyMMdd")
        Dim TxnCurrencyCode As String = ""
        Dim VerifyCode As String = ""
        Dim Amt As String = ""
        ' These fixed values are sent as written and also hashed into the verify codes through the
        ' same variables. A change here therefore alters the body and the hash together.
        Dim CountryCode As String = "158"
        Dim PosEntryMode As String = "071"
        Dim PosConditionCode As String = "77"
        Dim OrderNumber As String = ""
        Dim OtherInfo As String = ""
        Dim TxnCurrency As String = "901"
        Dim BuyerID As String = ""
        Dim DesCheckCode As String = ""
        Dim CheckCode As String = ""
        WriteLog("uData.TxnType : " & TKPay.TxnType, _logFile)
        Select Case TKPay.TxnType
            Case "PAYMENT"
                ' PAYMENT posts to pos-pay in form mode and to QRauth otherwise; the other types
                ' use one endpoint in both modes.
                If _Focas = "N" Then
                    EndPoint = "pos-pay"
                Else
                    EndPoint = "QRauth"
                End If
                ' arr(1) is the caller's order number. LocalTime is RightFS of it with length 6
                ' and LocalDate is LeftFS with length 8, so the string must start with the date
                ' part and end with the time part. TraceNumber reuses LocalTime.
                OrderNumber = arr(1)
                LocalTime = RightFS(OrderNumber, 6)
                LocalDate = LeftFS(OrderNumber, 8)
                TraceNumber = LocalTime
                ' StoreNo is prefixed only after the date and time are taken. The right-six slice
                ' would be unaffected, but the left-eight slice would then begin with the store
                ' number.
                OrderNumber = StoreNo & OrderNumber
                MTI = "0200"
                ProcessingCode = "012541"
                ' arr(0) passes through ValFS into the string field Amt, which Option Strict Off
                ' converts implicitly. The wire amount is the FixLenRightWith0 result at width 10
                ' with "00" appended, so it carries two more trailing digits than the whole-unit
                ' value.
                TKPay.Amt = ValFS(arr(0))
                Amt = FixLenRightWith0(TKPay.Amt, 10) & "00"
                BuyerID = arr(2)
                ' CheckCode is the plain input to the DES step: trace, merchant, date, terminal,
                ' time and AcqBank in that order, followed by "00". This order differs from the
                ' verify code's alphabetical one and is kept separately.
                CheckCode = TraceNumber & MerchantId & LocalDate & TerminalId & LocalTime & AcqBank & "00"
                WriteLog("原始字串:" & CheckCode)
                ' VerifyParam is the DES key here and is also appended to the SHA256 input below,
                ' so changing it alters both OtherInfo and VerifyCode.
                DesCheckCode = FISC_DES_CBC(VerifyParam, IV, CheckCode)
                WriteLog("IV值:" & IV)
                WriteLog("DES加密後:" & DesCheckCode)
                ' Only the last eight characters of the DES result are sent, wrapped as a
                ' one-entry JSON object under tag05, and that same text is hashed into VerifyCode.
                OtherInfo = "{" & QuotDStr("tag05") & ":" & QuotDStr(RightFS(DesCheckCode, 8)) & "}"
                WriteLog("Tag:" & OtherInfo)
                ' The buyer ID is URL-encoded once, and that encoded form is both hashed and sent
                ' in either body. The hashed string therefore matches the transmitted value
                ' character for character.
                Dim BuyerID_EncodeC As String = Web.HttpUtility.UrlEncode(BuyerID, System.Text.Encoding.UTF8)
                WriteLog("BuyerID_EndCode:" & BuyerID_EncodeC)

                ' Fields are joined in alphabetical order of their request names (acqBank, amt,
                ' buyerID, countryCode … txnCurrencyCode), with VerifyParam last. REFUND and QUERY
                ' follow the same rule over their own field sets, so a new field keeps the rule
                ' only when inserted at its alphabetical position.
                VerifyCode = AcqBank
                VerifyCode = VerifyCode & Amt
                VerifyCode = VerifyCode & BuyerID_EncodeC
                VerifyCode = VerifyCode & CountryCode
                VerifyCode = VerifyCode & LocalDate
                VerifyCode = VerifyCode & LocalTime
                VerifyCode = VerifyCode & MerchantId
                VerifyCode = VerifyCode & MTI
                VerifyCode = VerifyCode & OrderNumber
                VerifyCode = VerifyCode & OtherInfo
                VerifyCode = VerifyCode & PosConditionCode
                VerifyCode = VerifyCode & PosEntryMode
                VerifyCode = VerifyCode & ProcessingCode
                VerifyCode = VerifyCode & TerminalId
                VerifyCode = VerifyCode & TraceNumber
                VerifyCode = VerifyCode & TxnCurrency
                VerifyCode = VerifyCode & VerifyParam
                ' The digest replaces the joined plain text, so the plain concatenation itself is
                ' never sent.
                VerifyCode = SHA256(VerifyCode)
                WriteLog("SHA256加密後:" & VerifyCode)
                ' Focas mode posts an XML document whose root element and namespace belong to the
                ' endpoint. Form mode posts the same values as name=value pairs joined by &.
                If _Focas <> "N" Then
                    RequstData = "<?xml version='1.0' encoding='UTF-8'?>"
                    RequstData = RequstData & "<FiscIIQRAuthReq xmlns=" & QuotDStr("http://www.focas.fisc.com.tw/FiscII/QRauth") & ">"
                    RequstData = RequstData & "<mti>" & MTI & "</mti>"
                    RequstData = RequstData & "<processingCode>" & ProcessingCode & "</processingCode>"
                    RequstData = RequstData & "<amt>" & Amt & "</amt>"
                    RequstData = RequstData & "<traceNumber>" & TraceNumber & "</traceNumber>"
                    RequstData = RequstData & "<localTime>" & LocalTime & "</localTime>"
                    RequstData = RequstData & "<localDate>" & LocalDate & "</localDate>"
                    RequstData = RequstData & "<countryCode>" & CountryCode & "</countryCode>"
                    RequstData = RequstData & "<posEntryMode>" & PosEntryMode & "</posEntryMode>"
                    RequstData = RequstData & "<posConditionCode>" & PosConditionCode & "</posConditionCode>"

                    RequstData = RequstData & "<acqBank>" & AcqBank & "</acqBank>"
                    RequstData = RequstData & "<terminalId>" & TerminalId & "</terminalId>"
                    RequstData = RequstData & "<merchantId>" & MerchantId & "</merchantId>"
                    RequstData = RequstData & "<orderNumber>" & OrderNumber & "</orderNumber>"
                    RequstData = RequstData & "<buyerID>" & BuyerID_EncodeC & "</buyerID>"
                    RequstData = RequstData & "<otherInfo>" & OtherInfo & "</otherInfo>"
                    RequstData = RequstData & "<txnCurrencyCode>" & TxnCurrency & "</txnCurrencyCode>"
                    RequstData = RequstData & "<verifyCode>" & VerifyCode & "</verifyCode>"
                    RequstData = RequstData & "</FiscIIQRAuthReq>"
                Else
                    RequstData = ""
                    RequstData = RequstData & "mti=" & MTI & "&"
                    RequstData = RequstData & "processingCode=" & ProcessingCode & "&"
                    RequstData = RequstData & "amt=" & Amt & "&"
                    RequstData = RequstData & "traceNumber=" & TraceNumber & "&"
                    RequstData = RequstData & "localTime=" & LocalTime & "&"
                    RequstData = RequstData & "localDate=" & LocalDate & "&"
                    RequstData = RequstData & "countryCode=" & CountryCode & "&"
                    RequstData = RequstData & "posEntryMode=" & PosEntryMode & "&"
                    RequstData = RequstData & "posConditionCode=" & PosConditionCode & "&"

                    RequstData = RequstData & "acqBank=" & AcqBank & "&"
                    RequstData = RequstData & "terminalId=" & TerminalId & "&"
                    RequstData = RequstData & "merchantId=" & MerchantId & "&"
                    RequstData = RequstData & "orderNumber=" & OrderNumber & "&"
                    RequstData = RequstData & "buyerID=" & BuyerID_EncodeC & "&"
                    RequstData = RequstData & "otherInfo=" & OtherInfo & "&"
                    RequstData = RequstData & "txnCurrencyCode=" & TxnCurrency & "&"
                    RequstData = RequstData & "verifyCode=" & VerifyCode
                End If
                WriteLog("SendMsg = " & RequstData, _logFile)
            Case "REFUND"
                ' REFUND uses the same endpoint in both modes and always reads arr(0) to arr(4):
                ' amount, original order number, card number, original SRRN and original system
                ' date-time.
                EndPoint = "refund2543"
                MTI = "0200"
                ProcessingCode = "002543"
                ' A fresh order number is built from StoreNo and the clock. RightFS with 14 then
                ' recovers the clock part whatever StoreNo's length, before it is split into date
                ' and time.
                OrderNumber = StoreNo & FormatFS(Now, "yyyyMMddHHmmss")
                LocalDate = RightFS(OrderNumber, 14)
                LocalTime = RightFS(LocalDate, 6)
                LocalDate = LeftFS(LocalDate, 8)
                TraceNumber = LocalTime

                Dim CardNumber As String = arr(2)
                TKPay.OrgOrderNo = arr(1)
                TKPay.OrgSRRN = arr(3)
                TKPay.OrgSystemDateTime = arr(4)
                TKPay.Amt = ValFS(arr(0))
                Amt = FixLenRightWith0(TKPay.Amt, 10) & "00"
                ' OrgTxnData identifies the payment being refunded as a JSON object. tag01 and
                ' tag02 hold fixed values, tag03 holds the newly formatted amount, and tag04 and
                ' tag08 hold the caller's original system date-time and SRRN.
                Dim OrgTxnData As String = ""
                OrgTxnData = OrgTxnData & "{"
                OrgTxnData = OrgTxnData & QuotDStr("tag01") & ":" & QuotDStr("0200") & ","
                OrgTxnData = OrgTxnData & QuotDStr("tag02") & ":" & QuotDStr("002541") & ","
                OrgTxnData = OrgTxnData & QuotDStr("tag03") & ":" & QuotDStr(Amt) & ","
                OrgTxnData = OrgTxnData & QuotDStr("tag04") & ":" & QuotDStr(TKPay.OrgSystemDateTime) & ","
                OrgTxnData = OrgTxnData & QuotDStr("tag08") & ":" & QuotDStr(TKPay.OrgSRRN)
                OrgTxnData = OrgTxnData & "}"
                ' The same alphabetical rule as PAYMENT applies, now with cardNumber and
                ' orgTxnData and without buyerID, countryCode or otherInfo, matching the fields
                ' the refund body carries.
                VerifyCode = AcqBank
                VerifyCode = VerifyCode & Amt
                VerifyCode = VerifyCode & CardNumber
                VerifyCode = VerifyCode & LocalDate
                VerifyCode = VerifyCode & LocalTime
                VerifyCode = VerifyCode & MerchantId
                VerifyCode = VerifyCode & MTI
                VerifyCode = VerifyCode & OrderNumber
                VerifyCode = VerifyCode & OrgTxnData
                VerifyCode = VerifyCode & PosConditionCode
                VerifyCode = VerifyCode & PosEntryMode
                VerifyCode = VerifyCode & ProcessingCode
                VerifyCode = VerifyCode & TerminalId
                VerifyCode = VerifyCode & TraceNumber
                VerifyCode = VerifyCode & TxnCurrency
                VerifyCode = VerifyCode & VerifyParam
                VerifyCode = SHA256(VerifyCode)
                If _Focas <> "N" Then
                    RequstData = "<?xml version='1.0' encoding='UTF-8'?>"
                    RequstData = RequstData & "<FiscIIRefund2543Req xmlns=" & QuotDStr("http://www.focas.fisc.com.tw/FiscII/refund2543") & ">"
                    RequstData = RequstData & "<mti>" & MTI & "</mti>"
                    RequstData = RequstData & "<cardNumber>" & CardNumber & "</cardNumber>"
                    RequstData = RequstData & "<processingCode>" & ProcessingCode & "</processingCode>"
                    RequstData = RequstData & "<amt>" & Amt & "</amt>"
                    RequstData = RequstData & "<traceNumber>" & TraceNumber & "</traceNumber>"
                    RequstData = RequstData & "<localTime>" & LocalTime & "</localTime>"
                    RequstData = RequstData & "<localDate>" & LocalDate & "</localDate>"
                    RequstData = RequstData & "<posEntryMode>" & PosEntryMode & "</posEntryMode>"
                    RequstData = RequstData & "<posConditionCode>" & PosConditionCode & "</posConditionCode>"

                    RequstData = RequstData & "<acqBank>" & AcqBank & "</acqBank>"
                    RequstData = RequstData & "<terminalId>" & TerminalId & "</terminalId>"
                    RequstData = RequstData & "<merchantId>" & MerchantId & "</merchantId>"
                    RequstData = RequstData & "<orderNumber>" & OrderNumber & "</orderNumber>"
                    RequstData = RequstData & "<txnCurrencyCode>" & TxnCurrency & "</txnCurrencyCode>"
                    RequstData = RequstData & "<verifyCode>" & VerifyCode & "</verifyCode>"
                    RequstData = RequstData & "<orgTxnData>" & OrgTxnData & "</orgTxnData>"
                    RequstData = RequstData & "</FiscIIRefund2543Req>"
                Else
                    RequstData = ""
                    RequstData = RequstData & "mti=" & MTI & "&"
                    RequstData = RequstData & "cardNumber=" & CardNumber & "&"
                    RequstData = RequstData & "processingCode=" & ProcessingCode & "&"
                    RequstData = RequstData & "amt=" & Amt & "&"
                    RequstData = RequstData & "traceNumber=" & TraceNumber & "&"
                    RequstData = RequstData & "localTime=" & LocalTime & "&"
                    RequstData = RequstData & "localDate=" & LocalDate & "&"
                    RequstData = RequstData & "posEntryMode=" & PosEntryMode & "&"
                    RequstData = RequstData & "posConditionCode=" & PosConditionCode & "&"

                    RequstData = RequstData & "acqBank=" & AcqBank & "&"
                    RequstData = RequstData & "terminalId=" & TerminalId & "&"
                    RequstData = RequstData & "merchantId=" & MerchantId & "&"
                    RequstData = RequstData & "orderNumber=" & OrderNumber & "&"
                    RequstData = RequstData & "orgTxnData=" & OrgTxnData & "&"
                    RequstData = RequstData & "txnCurrencyCode=" & TxnCurrency & "&"
                    RequstData = RequstData & "verifyCode=" & VerifyCode
                End If
            Case "QUERY"
                ' For the order numbers to match, arr(1) must be the same string PAYMENT received
                ' in its arr(1), because OrderNumber is rebuilt here as StoreNo plus that string
                ' exactly as PAYMENT built it.
                EndPoint = "orderinquery"
                MTI = "0800"
                ProcessingCode = "000173"
                ' Like REFUND, the query takes its own date, time and trace from the clock,
                ' independent of the order being looked up.
                LocalDate = FormatFS(Now, "yyyyMMddHHmmss")
                LocalTime = RightFS(LocalDate, 6)
                LocalDate = LeftFS(LocalDate, 8)
                TraceNumber = LocalTime
                TKPay.OrgLocalDateTime = arr(1)
                OrderNumber = StoreNo & TKPay.OrgLocalDateTime
                ' The original trace number is the last six characters of that string, because
                ' PAYMENT set TraceNumber to LocalTime, itself RightFS(order, 6). This is why
                ' tag05 and tag06 carry the same value.
                TKPay.OrgTxnNumber = RightFS(TKPay.OrgLocalDateTime, 6)
                TKPay.Amt = ValFS(arr(0))
                Amt = FixLenRightWith0(TKPay.Amt, 10) & "00"
                ' tag03 comes from arr(0), formatted as in PAYMENT. tag07 is LeftFS(…, 8), the
                ' same slice PAYMENT used for LocalDate.
                Dim OrgTxnData As String = ""
                OrgTxnData = OrgTxnData & "{"
                OrgTxnData = OrgTxnData & QuotDStr("tag01") & ":" & QuotDStr("0200") & ","
                OrgTxnData = OrgTxnData & QuotDStr("tag02") & ":" & QuotDStr("002541") & ","
                OrgTxnData = OrgTxnData & QuotDStr("tag03") & ":" & QuotDStr(Amt) & ","
                OrgTxnData = OrgTxnData & QuotDStr("tag05") & ":" & QuotDStr(TKPay.OrgTxnNumber) & ","
                OrgTxnData = OrgTxnData & QuotDStr("tag06") & ":" & QuotDStr(RightFS(TKPay.OrgLocalDateTime, 6)) & ","
                OrgTxnData = OrgTxnData & QuotDStr("tag07") & ":" & QuotDStr(LeftFS(TKPay.OrgLocalDateTime, 8))
                OrgTxnData = OrgTxnData & "}"
                ' The query hash covers neither amount nor currency directly; the amount enters
                ' only through the OrgTxnData text.
                VerifyCode = AcqBank
                VerifyCode = VerifyCode & LocalDate
                VerifyCode = VerifyCode & LocalTime
                VerifyCode = VerifyCode & MerchantId
                VerifyCode = VerifyCode & MTI
                VerifyCode = VerifyCode & OrderNumber
                VerifyCode = VerifyCode & OrgTxnData
                VerifyCode = VerifyCode & ProcessingCode
                VerifyCode = VerifyCode & TerminalId
                VerifyCode = VerifyCode & TraceNumber
                VerifyCode = VerifyCode & VerifyParam
                VerifyCode = SHA256(VerifyCode)
                If _Focas <> "N" Then
                    RequstData = "<?xml version='1.0' encoding='UTF-8'?>"
                    RequstData = RequstData & "<FiscIIOrderInqueryReq xmlns=" & QuotDStr("http://www.focas.fisc.com.tw/FiscII/orderinquery") & ">"
                    RequstData = RequstData & "<mti>" & MTI & "</mti>"
                    RequstData = RequstData & "<processingCode>" & ProcessingCode & "</processingCode>"
                    RequstData = RequstData & "<traceNumber>" & TraceNumber & "</traceNumber>"
                    RequstData = RequstData & "<localTime>" & LocalTime & "</localTime>"
                    RequstData = RequstData & "<localDate>" & LocalDate & "</localDate>"
                    RequstData = RequstData & "<acqBank>" & AcqBank & "</acqBank>"
                    RequstData = RequstData & "<terminalId>" & TerminalId & "</terminalId>"
                    RequstData = RequstData & "<merchantId>" & MerchantId & "</merchantId>"
                    RequstData = RequstData & "<orderNumber>" & OrderNumber & "</orderNumber>"
                    RequstData = RequstData & "<verifyCode>" & VerifyCode & "</verifyCode>"
                    RequstData = RequstData & "<orgTxnData>" & OrgTxnData & "</orgTxnData>"
                    RequstData = RequstData & "</FiscIIOrderInqueryReq>"
                Else
                    RequstData = ""
                    RequstData = RequstData & "mti=" & MTI & "&"
                    RequstData = RequstData & "processingCode=" & ProcessingCode & "&"
                    RequstData = RequstData & "traceNumber=" & TraceNumber & "&"
                    RequstData = RequstData & "localTime=" & LocalTime & "&"
                    RequstData = RequstData & "localDate=" & LocalDate & "&"
                    RequstData = RequstData & "acqBank=" & AcqBank & "&"
                    RequstData = RequstData & "terminalId=" & TerminalId & "&"
                    RequstData = RequstData & "merchantId=" & MerchantId & "&"
                    RequstData = RequstData & "orderNumber=" & OrderNumber & "&"
                    RequstData = RequstData & "orgTxnData=" & OrgTxnData & "&"
                    RequstData = RequstData & "verifyCode=" & VerifyCode
                End If
            Case "ECHO"
                ' ECHO reads no leading fields from MsgIn and sends no amount; its form body still
                ' includes an orderNumber pair, taken from the still-empty OrderNumber.
                EndPoint = "echoTest"
                MTI = "0800"
                ProcessingCode = "920000"
                'Trace號，每筆交易需不同 /可用時分秒來產生
                TraceNumber = FormatFS(Now, "HHMMSS")
                LocalTime = FormatFS(Now, "HHMMSS")
                'LocalDate 請帶YYYYMMDD
                LocalDate = FormatFS(Now, "yyyyMMdd")

                ' Unlike the other cases, this hash input is joined in the order written here
                ' rather than by the alphabetical rule.
                VerifyCode = AcqBank & LocalDate & LocalTime & MerchantId & MTI & ProcessingCode & TxnCurrencyCode & TerminalId & TraceNumber & VerifyParam
                VerifyCode = SHA256(VerifyCode)
                If _Focas <> "N" Then
                    RequstData = "<?xml version='1.0' encoding='UTF-8'?>"
                    RequstData = RequstData & "<FiscIIEchoTestReq xmlns=" & QuotDStr("http://www.focas.fisc.com.tw/FiscII/echoTest") & ">"
                    RequstData = RequstData & "<mti>" & MTI & "</mti>"
                    RequstData = RequstData & "<processingCode>" & ProcessingCode & "</processingCode>"
                    RequstData = RequstData & "<traceNumber>" & TraceNumber & "</traceNumber>"
                    RequstData = RequstData & "<localTime>" & LocalTime & "</localTime>"
                    RequstData = RequstData & "<localDate>" & LocalDate & "</localDate>"
                    RequstData = RequstData & "<acqBank>" & AcqBank & "</acqBank>"
                    RequstData = RequstData & "<terminalId>" & TerminalId & "</terminalId>"
                    RequstData = RequstData & "<merchantId>" & MerchantId & "</merchantId>"
                    RequstData = RequstData & "<verifyCode>" & VerifyCode & "</verifyCode>"
                    RequstData = RequstData & "</FiscIIEchoTestReq>"
                Else
                    RequstData = ""
                    RequstData = RequstData & "mti=" & MTI & "&"
                    RequstData = RequstData & "processingCode=" & ProcessingCode & "&"
                    RequstData = RequstData & "traceNumber=" & TraceNumber & "&"
                    RequstData = RequstData & "localTime=" & LocalTime & "&"
                    RequstData = RequstData & "localDate=" & LocalDate & "&"
                    RequstData = RequstData & "acqBank=" & AcqBank & "&"
                    RequstData = RequstData & "terminalId=" & TerminalId & "&"
                    RequstData = RequstData & "merchantId=" & MerchantId & "&"
                    RequstData = RequstData & "orderNumber=" & OrderNumber & "&"
                    RequstData = RequstData & "verifyCode=" & VerifyCode
                End If
        End Select
        ' TPAY_Post returns the URL-decoded reply text: XML in Focas mode, and JSON wrapping XML
        ' otherwise.
        _returnMessage = TPAY_Post(EndPoint, RequstData)
        ' TPAY_Post also returns "" after any exception. ReturnMessage is then "X900" and so
        ' is the code returned.
        If _returnMessage = "" Then
            _returnMessage = "X900"
            Return "X900"
        Else
            ' retJson stays Nothing in Focas mode, and the branches below use that to choose the
            ' placeholder fields.
            Dim retJson As TPAY_Response = Nothing
            If _Focas = "N" Then
                ' If ParseByJson returns Nothing, or the JSON has no data object, reading
                ' twpay_result raises. The handler then returns "XXXX", and ReturnMessage still
                ' holds the raw reply.
                retJson = ParseByJson(_returnMessage)
                _returnMessage = retJson.data.twpay_result
            End If
            ' TPAY_Parse fills TKPay by reference. In form mode it forces ReturnCode to "0000", so
            ' the success branch is taken there except for a QUERY with no orgTxnData; the
            ' service's own code then appears only as ResponseCode.
            ReValue = TPAY_Parse(_returnMessage, TKPay)
            If TKPay.ReturnCode <> "0000" Then
                _returnMessage = TKPay.ReturnMsg
            Else
                ' The success text has a fixed field count per type in either mode: PAYMENT 11,
                ' REFUND 9, and QUERY 8 or 7 depending on ReturnFlag. ECHO has no case, so
                ' ReturnMessage keeps the reply text, unwrapped from JSON in form mode.
                Select Case [MsgType].ToUpper
                    Case "PAYMENT"
                        _returnMessage = TKPay.Amt
                        _returnMessage = _returnMessage & "," & TKPay.OrderNumber
                        _returnMessage = _returnMessage & "," & TKPay.CardNumber
                        _returnMessage = _returnMessage & "," & TKPay.SRRN
                        _returnMessage = _returnMessage & "," & TKPay.SystemDateTime
                        _returnMessage = _returnMessage & "," & TKPay.ResponseCode
                        If Not retJson Is Nothing Then
                            _returnMessage = _returnMessage & "," & retJson.result
                            _returnMessage = _returnMessage & "," & retJson.data.original_amt
                            _returnMessage = _returnMessage & "," & retJson.data.discount_amt
                            _returnMessage = _returnMessage & "," & retJson.data.final_amt
                            _returnMessage = _returnMessage & "," & retJson.message
                        Else
                            _returnMessage = _returnMessage & ",false"
                            _returnMessage = _returnMessage & ",0"
                            _returnMessage = _returnMessage & ",0"
                            _returnMessage = _returnMessage & ",0"
                            _returnMessage = _returnMessage & ","
                        End If
                    ' For REFUND the original order number and SRRN come from the caller's input,
                    ' while OrderNumber and SRRN come from the reply.
                    Case "REFUND"
                        _returnMessage = TKPay.Amt
                        _returnMessage = _returnMessage & "," & TKPay.OrgOrderNo
                        _returnMessage = _returnMessage & "," & TKPay.OrgSRRN
                        _returnMessage = _returnMessage & "," & TKPay.OrderNumber
                        _returnMessage = _returnMessage & "," & TKPay.SRRN
                        _returnMessage = _returnMessage & "," & TKPay.CardNumber
                        If Not retJson Is Nothing Then
                            _returnMessage = _returnMessage & "," & retJson.result
                            _returnMessage = _returnMessage & "," & TKPay.ResponseCode
                            _returnMessage = _returnMessage & "," & retJson.message
                        Else
                            _returnMessage = _returnMessage & ",false"
                            _returnMessage = _returnMessage & "," & TKPay.ResponseCode
                            _returnMessage = _returnMessage & ","
                        End If
                    ' ReturnFlag "Y" (tag10 equal to "8" in TPAY_Parse) gives the refund-shaped
                    ' layout, with OrgOrderNo set to the reply's order number. Any other record
                    ' gives the payment-shaped layout, using the tag04–tag08 values.
                    Case "QUERY"
                        If TKPay.ReturnFlag = "Y" Then
                            _returnMessage = TKPay.Amt
                            _returnMessage = _returnMessage & "," & TKPay.OrgOrderNo
                            _returnMessage = _returnMessage & "," & TKPay.OrgSRRN
                            _returnMessage = _returnMessage & "," & TKPay.OrderNumber
                            _returnMessage = _returnMessage & "," & TKPay.SRRN
                            _returnMessage = _returnMessage & "," & TKPay.CardNumber
                        Else
                            _returnMessage = TKPay.Amt
                            _returnMessage = _returnMessage & "," & TKPay.OrderNumber
                            _returnMessage = _returnMessage & "," & TKPay.CardNumber
                            _returnMessage = _returnMessage & "," & TKPay.SRRN
                            _returnMessage = _returnMessage & "," & TKPay.SystemDateTime
                        End If
                        If Not retJson Is Nothing Then
                            _returnMessage = _returnMessage & "," & retJson.result
                            _returnMessage = _returnMessage & "," & retJson.message
                        Else
                            _returnMessage = _returnMessage & ",false"
                            _returnMessage = _returnMessage & ","
                        End If
                End Select
            End If
        End If
        ' Reached only when no step raised. The returned code is TPAY_Parse's result; "X900" has
        ' already left through Return.
        ProcessMessage = ReValue
ExitProc:
        On Error Resume Next
        Exit Function
' ErrorSave records the failure. Resume ExitProc then leaves with ProcessMessage still "XXXX",
' because ProcessMessage is assigned ReValue only on the normal path.
ErrorHandler:
        ErrorSave("TPay.ProcessMessage", "")
        Resume ExitProc
        Resume Next
    End Function

    ''' <summary>
    ''' Posts psSendMsg to the base address plus psEndPoint and returns the URL-decoded body. It
    ''' returns "" if anything raises, including a WebException for a non-success HTTP status or a
    ''' timeout.
    ''' </summary>
    Private Function TPAY_Post(ByVal psEndPoint As String, ByVal psSendMsg As String) As String
        On Error GoTo ErrorHandler
        ' Set first so that the error path, which exits without assigning, returns "".
        TPAY_Post = ""
        Dim ReturnMsg As String = ""
        ' The base address is reread from the ini file on every call rather than taken from _Url,
        ' so editing WebUrl affects the next request without a new instance.
        Dim Url As String = getIni(TKAPID, "WebUrl")
        If Url = "" Then
            ' With no WebUrl configured, CheckIDE picks one of two built-in base addresses, and
            ' both already end in "/".
            If CheckIDE() Then
                Url = "https://www.focas-test.fisc.com.tw/FOCAS_WS/API20/V1/FISCII/"
            Else
                Url = "https://www.focas.fisc.com.tw/FOCAS_WS/API20/V1/FISCII/"
            End If
        Else
            If RightFS(Url, 1) <> "/" Then
                Url += "/"
            End If
        End If
        Url += psEndPoint
        WriteLog("送出的網址:" & vbCrLf & Url & vbCrLf, _logFile)
        WriteLog("送出的訊息:" & vbCrLf & psSendMsg & vbCrLf, _logFile)
        ' The callback is registered for the whole process rather than just this request, and it
        ' stays in place after the call.
        ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateServerCertificate
        ' This replaces the process-wide protocol setting, leaving only TLS 1.2.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        Dim RequestStream As IO.Stream = Nothing
        Dim ResponseStream As IO.Stream
        Dim ResponseReader As IO.StreamReader
        Dim ByteArray As Byte()
        ' The body is encoded to UTF-8 bytes before ContentLength is set, so multi-byte characters
        ' are counted in bytes, not characters.
        ByteArray = Text.Encoding.UTF8.GetBytes(psSendMsg)
        ' TryCast yields Nothing if the address does not produce an HttpWebRequest. The first
        ' property access then raises, and the method returns "".
        With TryCast(WebRequest.Create(Url), HttpWebRequest)
            .Method = "POST"
            ' The timeout is 60000 milliseconds; a server that does not answer within 60 seconds
            ' ends in the error path, which ProcessMessage reports as "X900".
            .Timeout = 60000
            ' The content type follows the body format ProcessMessage built: XML in Focas mode,
            ' form-encoded pairs when Focas is "N".
            If _Focas <> "N" Then
                .ContentType = "application/xml"
            Else
                .ContentType = "application/x-www-form-urlencoded"
            End If
            .ContentLength = ByteArray.Length
            .UserAgent = "Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.1; SV1; .NET CLR 1.1.4322; .NET CLR 2.0.50727)"

            RequestStream = .GetRequestStream()
            RequestStream.Write(ByteArray, 0, ByteArray.Length)
            RequestStream.Flush()
            RequestStream.Close()
            ' GetResponse raises a WebException for HTTP error statuses, so only success responses
            ' reach the reader.
            With TryCast(.GetResponse(), HttpWebResponse)
                ResponseStream = .GetResponseStream()
                ResponseReader = New IO.StreamReader(ResponseStream, Text.Encoding.UTF8)
                ReturnMsg = ResponseReader.ReadToEnd()
                ResponseReader.Close()
                .Close()
                WriteLog("收到的訊息:" & vbCrLf & ReturnMsg, _logFile)
                ' Decoding happens after the log line, so the log keeps the body exactly as
                ' received.
                ReturnMsg = Web.HttpUtility.UrlDecode(ReturnMsg, System.Text.Encoding.UTF8)
                Return ReturnMsg
            End With
        End With
ExitProc:
        On Error Resume Next
        Exit Function
ErrorHandler:
        ErrorSave("TPAY_Post", "")
        Resume ExitProc
        Resume Next
    End Function

    ''' <summary>
    ''' Deserializes the form-mode reply. A malformed body is logged through WriteErr and yields
    ''' Nothing instead of raising.
    ''' </summary>
    Private Function ParseByJson(ByVal JString As String) As TPAY_Response
        Try
            Return JsonConvert.DeserializeObject(Of TPAY_Response)(JString)
        Catch ex As Exception
            WriteErr(ex, "TPAY.ParseByJson")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the reply XML's child elements by name into puData and returns ReturnCode. puData is
    ''' passed ByRef, so ProcessMessage sees every field written here.
    ''' </summary>
    Private Function TPAY_Parse(ByVal psMessage As String, ByRef puData As UDT_TPay) As String
        ' With Resume Next, any line that fails is skipped and its field keeps its earlier value,
        ' for example when reading InnerText of a missing element. If LoadXml fails, root is
        ' Nothing and every element read is skipped.
        On Error Resume Next
        TPAY_Parse = ""

        Dim myxml As New XmlDocument()
        myxml.LoadXml(psMessage)
        Dim root As XmlElement = myxml.DocumentElement
        puData.ReturnCode = root.Item("responseCode").InnerText
        puData.ResponseCode = root.Item("responseCode").InnerText
        ' In form mode responseCode is not treated as the outcome. ReturnCode is overwritten with
        ' "0000", and the service's code survives only in ResponseCode.
        If _Focas = "N" Then
            puData.ReturnCode = "0000"
        Else
            ' In Focas mode parsing stops here for any code other than "0000", including an empty
            ' one left by an unreadable reply, after TPAY_ErrorParse sets ReturnMsg.
            If puData.ReturnCode <> "0000" Then
                TPAY_ErrorParse(puData)
                Return puData.ReturnCode
            End If
        End If
        ' cardNumber may be absent from a reply; in that case the field gets "" instead of staying
        ' Nothing.
        If root.Item("cardNumber") IsNot Nothing Then
            puData.CardNumber = root.Item("cardNumber").InnerText
        Else
            puData.CardNumber = ""
        End If
        ' These elements are read unconditionally. Any that is absent is skipped through Resume
        ' Next, and its field stays Nothing.
        puData.OrderNumber = root.Item("orderNumber").InnerText
        puData.SRRN = root.Item("srrn").InnerText
        puData.SystemDateTime = root.Item("systemDateTime").InnerText
        puData.LocalDate = root.Item("localDate").InnerText
        puData.LocalTime = root.Item("localTime").InnerText
        puData.TraceNumber = root.Item("traceNumber").InnerText
        puData.OrgTxnData = root.Item("orgTxnData").InnerText

        ' For QUERY, orgTxnData is a JSON object describing the original transaction. tag10
        ' decides which of its values replace the top-level ones.
        If puData.TxnType = "QUERY" Then
            If puData.OrgTxnData <> "" Then
                Dim query As JObject = JsonConvert.DeserializeObject(Of JObject)(puData.OrgTxnData)

                ' CType of a missing tag gives Nothing, which falls to Case Else, so only tag10
                ' equal to "8" marks the refund-style result.
                Select Case CType(query("tag10"), String)
                    Case "8"
                        puData.ReturnFlag = "Y"
                        puData.OrgSRRN = CType(query("tag08"), String)
                        puData.OrgOrderNo = puData.OrderNumber
                    Case Else
                        puData.ReturnFlag = ""
                        puData.SystemDateTime = CType(query("tag04"), String)
                        puData.TraceNumber = CType(query("tag05"), String)
                        puData.LocalTime = CType(query("tag06"), String)
                        puData.LocalDate = CType(query("tag07"), String)
                        puData.SRRN = CType(query("tag08"), String)
                End Select
            Else
                ' An empty orgTxnData on a QUERY replaces the return code with "X902" and a fixed
                ' message, which ProcessMessage then shows as the error text.
                puData.ReturnCode = "X902"
                puData.ReturnMsg = "沒有原始交易資料"
            End If
        End If
        TPAY_Parse = puData.ReturnCode
ExitProc:
        On Error Resume Next
        Exit Function
        ErrorSave("TPAY_Parse", "")
        Resume ExitProc
        Resume Next
    End Function

    ''' <summary>
    ''' Maps a return code to the message shown to the cashier. Any code not listed gives a generic
    ''' message ending with the code itself.
    ''' </summary>
    Private Sub TPAY_ErrorParse(ByRef puData As UDT_TPay)
        On Error Resume Next

        Select Case puData.ReturnCode
            Case "0000" : puData.ReturnMsg = ""
            Case "0012" : puData.ReturnMsg = "系統忙線中。"
            Case "0013" : puData.ReturnMsg = "交易逾時。"
            Case "0018" : puData.ReturnMsg = "驗證碼錯誤。"
            Case "0021" : puData.ReturnMsg = "系統暫停服務。"
            Case "0022" : puData.ReturnMsg = "使用者未依指定時間內送出交易。"
            Case "0023" : puData.ReturnMsg = "退款(貨)金額超出原購物金額。"
            Case "0024" : puData.ReturnMsg = "發卡行拒絕交易。"
            Case "0025" : puData.ReturnMsg = "驗證參數未進行初始化設定"
            Case "0026" : puData.ReturnMsg = "驗證參數效期超出設定"
            Case "0027" : puData.ReturnMsg = "原交易授權失敗。"
            Case "0081" : puData.ReturnMsg = "無相對應的原始交易資料。"
            Case "0082" : puData.ReturnMsg = "此交易無法重覆授權。"
            Case "0083" : puData.ReturnMsg = "此訂單交易已取消。"
            Case "0098" : puData.ReturnMsg = "交易狀態未明。"
            Case "0207" : puData.ReturnMsg = "收信單位今日不營業。"
            Case "0304" : puData.ReturnMsg = "亂碼化設備故障。"
            Case "0601" : puData.ReturnMsg = "逾時交易取消。"
            Case "0602" : puData.ReturnMsg = "逾時交易取消。"
            Case "0701" : puData.ReturnMsg = "財金本項跨行業務暫停或停止營業。"
            Case "0702" : puData.ReturnMsg = "財金主機未在跨行作業運作狀態。"
            Case "0703" : puData.ReturnMsg = "財金跨行業務系統錯誤。"
            Case "1002" : puData.ReturnMsg = "跨行交易序號重覆或繳費單位交易序號重覆"
            Case "1004" : puData.ReturnMsg = "訊息內之跨行交易序號或繳費單位交易序號錯誤。"
            Case "2999" : puData.ReturnMsg = "其他類檢核錯誤。"
            Case "4201" : puData.ReturnMsg = "轉帳金額超過限額。"
            Case "4202" : puData.ReturnMsg = "轉帳累計金額超過限額。"
            Case "4203" : puData.ReturnMsg = "交易金額錯誤。"
            Case "4204" : puData.ReturnMsg = "金額超過繳納限額。"
            Case "4401" : puData.ReturnMsg = "帳號失效。"
            Case "4405" : puData.ReturnMsg = "帳號尚未生效。"
            Case "4406" : puData.ReturnMsg = "帳號已掛失。"
            Case "4501" : puData.ReturnMsg = "申請帳戶為問題帳戶。"
            Case "4505" : puData.ReturnMsg = "餘額不足。"
            Case "4507" : puData.ReturnMsg = "轉入帳戶或特店錯誤。"
            Case "4508" : puData.ReturnMsg = "非約定轉入帳號。"
            Case "4515" : puData.ReturnMsg = "帳戶/卡片為第一次進行電子支付交易，應進行身分確認。"
            Case "4516" : puData.ReturnMsg = "身分確認未成功，拒絕交易。"
            Case "4701" : puData.ReturnMsg = "無此交易。"
            Case "9103" : puData.ReturnMsg = "信用卡授權失敗。"
            Case "9997" : puData.ReturnMsg = "系統服務到達上限。請稍後再試"
            Case "0099" : puData.ReturnMsg = "不明原因異常。"
            Case "0801" : puData.ReturnMsg = "檔案故障。"
            Case "4809" : puData.ReturnMsg = "帳單重複繳納。"
            Case Else : puData.ReturnMsg = "作業錯誤,代碼:" & puData.ReturnCode
        End Select
ExitProc:
        On Error Resume Next
        Exit Sub
        ErrorSave("TPAY_ErrorParse", "")
        Resume ExitProc
        Resume Next
    End Sub

    ''' <summary>
    ''' Shape of the form-mode JSON reply read by ParseByJson; the defaults True and "" apply when
    ''' the JSON omits result or message.
    ''' </summary>
    Public Class TPAY_Response
        Public Property result As Boolean = True
        ''' <summary>
        ''' There is no default, so a reply without a data object leaves this Nothing, and
        ''' ProcessMessage's read of twpay_result raises.
        ''' </summary>
        Public Property data As TPAY_Response_Data
        Public Property message As String = ""
    End Class

    ''' <summary>
    ''' twpay_result carries the XML text passed on to TPAY_Parse. The three amounts are copied into
    ''' the PAYMENT result and default to 0 when absent.
    ''' </summary>
    Public Class TPAY_Response_Data
        Public Property twpay_result As String = ""
        Public Property original_amt As Integer = 0
        Public Property discount_amt As Integer = 0
        Public Property final_amt As Integer = 0
    End Class

End Class
