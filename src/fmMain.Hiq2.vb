' Sends one member-card, coupon, point or sales-transaction request to the HIQ2 service and
' returns a result code with a comma-joined result line. Call_HIQ2 splits the caller's
' comma-separated message and upper-cases the message type. That type picks an endpoint path and a
' JSON body, which is built by string concatenation. The JSON is Base64-encoded, signed with
' HMAC-SHA256 and posted inside a small {"sign": ...} envelope through HIQ2_Post. HIQ2_Parse reads
' the reply into a UDT_HIQ2 record and returns the result code. The same message type then decides
' which record fields are copied back to the caller, while settings come from the HIQ2 ini section
' and the POSID setting on each call.
Partial Public Class fmMain
    Inherits Form

    ''' <summary>
    ''' Returns "0000" when HIQ2_Parse reports success and otherwise the code it returns, "0001" for
    ''' an unknown message type, and the empty string when a run-time error happens before any code
    ''' is set. A message with too few comma fields is one such error. psMsgIn is positional and
    ''' split on commas, so no single field may itself contain a comma. psReturnMSG is written on
    ''' every path except the error path, where it keeps whatever the caller passed in.
    ''' </summary>
    Private Function Call_HIQ2(psMsgType As String, psMsgIn As String, ByRef psReturnMSG As String) As String
        ' Any run-time error, including reading past the end of laArgs, jumps to ErrHand, which
        ' records it and returns whatever lsReturn holds at that moment.
        On Error GoTo ErrHand
        '-----------------------------------------------------------------------------
        '*	Description	:提供LCRM會員卡交易
        '-----------------------------------------------------------------------------
        Dim lsReturn As String = ""
        Dim lsURL As String
        Dim lsParm As String
        ' Brand code, store code and source uuid are read fresh on every call and copied into most
        ' request bodies; UPLOADTX takes its store and uuid from the message instead.
        Dim lsBRAND_CODE As String = bmBase.getIni("HIQ2", "Brand_Code")
        Dim lsSTORE_CODE As String = bmBase.getIni("HIQ2", "Store_Code")
        Dim lssource_uuid As String = bmBase.getIni("HIQ2", "source_uuid")
        ' When FilePath is empty, UPLOADTX skips saving its copy of the raw message.
        Dim lsFilePath As String = bmBase.getIni("HIQ2", "FilePath")
        ' POSID is used only to name the UPLOADTX dump file; "000" is used when the setting is
        ' absent.
        Dim lsPOSID As String = GetSetting("BK3", "SYS", "POSID", "000")
        ' Every case below reads its fields by position from this array, e.g. "M,0900000000" gives
        ' laArgs(0) = "M" and laArgs(1) = "0900000000".
        Dim laArgs() As String = Split(psMsgIn, ",")
        Dim ltXapi As New UDT_HIQ2
        Dim lsRes As String = ""
        Dim lsIsign As String = ""
        ' Set to True only for COUPSEND and COUPVOID; it selects the SignKey_S key and is also
        ' passed on to HIQ2_Post.
        Dim lbSettle As Boolean = False

        ' Upper-casing lets callers pass the type in any letter case; the same value later picks
        ' the reply layout after parsing.
        ltXapi.TxnType = psMsgType.ToUpper

        Select Case ltXapi.TxnType
            '====================================================
            Case "VIPQUERY"
                lsURL = "member/search"
                lsIsign = laArgs(0)
                Dim lsIdentity = laArgs(1)
                ' Only "M" maps to a mobile number; any other flag, including an empty one, is
                ' sent as a card number.
                If lsIsign = "M" Then lsIsign = "mobile" Else lsIsign = "cardno"
                ' The timestamp is local time in yyyy/MM/dd HH:mm:ss form, the same format every
                ' case uses.
                lsParm = "{" & QuotDStr("request_parameter") & ":" _
                         & "{" & QuotDStr("member_identity") & ":" _
                         & "{" & QuotDStr("type") & ":" & QuotDStr(lsIsign) & "," _
                         & QuotDStr("identity") & ":" & QuotDStr(lsIdentity) & "}}," _
                         & QuotDStr("timestamp") & ":" & QuotDStr(Format(Now(), "yyyy/MM/dd HH:mm:ss")) _
                         & "}"
                '====================================================
            Case "COUPONQY"
                lsURL = "coupon/coupon_list"
                lsIsign = laArgs(0)
                Dim lsIdentity = laArgs(1)
                If lsIsign = "M" Then lsIsign = "mobile" Else lsIsign = "cardno"
                ' The offset from field 2 is sent as quoted text, and the coupon type filter is
                ' fixed to "valid".
                Dim lsOffset = laArgs(2)
                lsParm = "{" & QuotDStr("request_parameter") & ":" _
                         & "{" & QuotDStr("member_identity") & ":" _
                         & "{" & QuotDStr("type") & ":" & QuotDStr(lsIsign) & "," _
                         & QuotDStr("identity") & ":" & QuotDStr(lsIdentity) & "}," _
                         & QuotDStr("brand_code") & ":" & QuotDStr(lsBRAND_CODE) & "," _
                         & QuotDStr("store_code") & ":" & QuotDStr(lsSTORE_CODE) & "," _
                         & QuotDStr("type") & ":" & QuotDStr("valid") & "," _
                         & QuotDStr("offset") & ":" & QuotDStr(lsOffset) _
                         & "}," _
                         & QuotDStr("timestamp") & ":" & QuotDStr(Format(Now(), "yyyy/MM/dd HH:mm:ss")) _
                         & "}"
                '====================================================
            Case "COUPSGQY"
                lsURL = "coupon/search"
                lsIsign = laArgs(0)
                Dim lsIdentity = laArgs(1)
                If lsIsign = "M" Then lsIsign = "mobile" Else lsIsign = "cardno"
                Dim lsCouponNo = laArgs(2)
                ' quantity is appended without QuotDStr, so the caller must pass plain numeric
                ' text such as "1" for the body to stay valid JSON.
                Dim lsQuantity = laArgs(3)
                lsParm = "{" & QuotDStr("request_parameter") & ":" _
                         & "{" & QuotDStr("member_identity") & ":" _
                         & "{" & QuotDStr("type") & ":" & QuotDStr(lsIsign) & "," _
                         & QuotDStr("identity") & ":" & QuotDStr(lsIdentity) & "}," _
                         & QuotDStr("brand_code") & ":" & QuotDStr(lsBRAND_CODE) & "," _
                         & QuotDStr("store_code") & ":" & QuotDStr(lsSTORE_CODE) & "," _
                         & QuotDStr("source_uuid") & ":" & QuotDStr(lssource_uuid) & "," _
                         & QuotDStr("coupon_no") & ":" & QuotDStr(lsCouponNo) & "," _
                         & QuotDStr("quantity") & ":" & lsQuantity _
                         & "}," _
                         & QuotDStr("timestamp") & ":" & QuotDStr(Format(Now(), "yyyy/MM/dd HH:mm:ss")) _
                         & "}"
                '====================================================
            Case "COUPREDM"
                lsURL = "coupon/redeem"
                lsIsign = laArgs(0)
                Dim lsIdentity = laArgs(1)
                If lsIsign = "M" Then lsIsign = "mobile" Else lsIsign = "cardno"
                Dim lsCouponNo = laArgs(2)
                Dim lsQuantity = laArgs(3)
                ' Fields 4 to 6 carry this transaction's id, its type and the original order's id,
                ' sent as transaction_id, transaction_type and order_tid ahead of the member
                ' identity.
                Dim lsTID = laArgs(4)
                Dim lstype = laArgs(5)
                Dim lsORI_TID = laArgs(6)
                lsParm = "{" & QuotDStr("request_parameter") & ":" _
                         & "{" & QuotDStr("transaction_id") & ":" & QuotDStr(lsTID) & "," _
                         & QuotDStr("transaction_type") & ":" & QuotDStr(lstype) & "," _
                         & QuotDStr("order_tid") & ":" & QuotDStr(lsORI_TID) & "," _
                         & QuotDStr("member_identity") & ":" _
                         & "{" & QuotDStr("type") & ":" & QuotDStr(lsIsign) & "," _
                         & QuotDStr("identity") & ":" & QuotDStr(lsIdentity) & "}," _
                         & QuotDStr("brand_code") & ":" & QuotDStr(lsBRAND_CODE) & "," _
                         & QuotDStr("store_code") & ":" & QuotDStr(lsSTORE_CODE) & "," _
                         & QuotDStr("source_uuid") & ":" & QuotDStr(lssource_uuid) & "," _
                         & QuotDStr("coupon_no") & ":" & QuotDStr(lsCouponNo) & "," _
                         & QuotDStr("quantity") & ":" & lsQuantity _
                         & "}," _
                         & QuotDStr("timestamp") & ":" & QuotDStr(Format(Now(), "yyyy/MM/dd HH:mm:ss")) _
                         & "}"
                '====================================================
            Case "UPLOADTX"
                lsURL = "transaction/upload"
                If lsFilePath <> "" Then
                    ' The raw psMsgIn, not the JSON, is written in UTF-8 to a file named
                    ' HF_<POSID>_<yyMMddHHmmss>.txt under FilePath before the body is built.
                    Dim lsFileName As String = AddBackslash(lsFilePath, "\") & "HF_" & lsPOSID & "_" & Format(Now(), "yyMMddHHmmss") & ".txt"
                    bmBase.WriteText(psMsgIn, lsFileName, System.Text.Encoding.UTF8)
                End If

                ' Fields 0 to 10 are fixed positions, but the last three are read from the end:
                ' with 14 fields, products come from index 11, store from 12 and uuid from 13.
                lsIsign = laArgs(0)
                Dim laProducts() As String
                Dim lsIdentity = laArgs(1)
                If lsIsign = "M" Then lsIsign = "mobile" Else lsIsign = "cardno"
                Dim lsTID = laArgs(2)
                Dim lstype = laArgs(3)
                Dim lsInvoice_number = laArgs(4)
                Dim lsprand = laArgs(5)
                ' The invoice, level and point amounts are inserted unquoted as JSON numbers, so
                ' they must be plain numeric text.
                Dim lssINVOICE_AMOUNT = laArgs(6)
                Dim lsLEVEL_APPLY_AMOUNT = laArgs(7)
                Dim lsPOINT_APPLY_AMOUNT = laArgs(8)
                ' This description text is later sent as both the key and the value of the single
                ' transaction_description entry.
                Dim lsSALES_DESCRIPTION = laArgs(9)
                Dim siREMARK = laArgs(10)
                Dim lsuuid = laArgs(laArgs.Length - 1)
                Dim lsstore = laArgs(laArgs.Length - 2)
                lsParm = "{" & QuotDStr("request_parameter") & ":" _
                         & "{" & QuotDStr("transaction_id") & ":" & QuotDStr(lsTID) & "," _
                         & QuotDStr("transaction_type") & ":" & QuotDStr(lstype) & "," _
                         & QuotDStr("member_identity") & ":" _
                         & "{" & QuotDStr("type") & ":" & QuotDStr(lsIsign) & "," _
                         & QuotDStr("identity") & ":" & QuotDStr(lsIdentity) & "}," _
                         & QuotDStr("brand_code") & ":" & QuotDStr(lsBRAND_CODE) & "," _
                         & QuotDStr("store_code") & ":" & QuotDStr(lsstore) & "," _
                         & QuotDStr("source_uuid") & ":" & QuotDStr(lsuuid) & "," _
                         & QuotDStr("invoice_number") & ":" & QuotDStr(lsInvoice_number) & "," _
                         & QuotDStr("invoice_random_number") & ":" & QuotDStr(lsprand) & "," _
                         & QuotDStr("invoice_amount") & ":" & lssINVOICE_AMOUNT & "," _
                         & QuotDStr("level_apply_amount") & ":" & lsLEVEL_APPLY_AMOUNT & "," _
                         & QuotDStr("point_apply_amount") & ":" & lsPOINT_APPLY_AMOUNT & "," _
                         & QuotDStr("transaction_datetime") & ":" & QuotDStr(Format(Now(), "yyyy/MM/dd HH:mm:ss")) & "," _
                         & QuotDStr("products") & ": ["
                ' Products are separated by "@" and each product's fields by "|", because commas
                ' already separate the outer message; e.g.
                ' "Tea|T01|Drink|50|45|2@Cake|C02|Food|80|80|1" yields two product objects.
                laProducts = Split(laArgs(UBound(laArgs) - 2), "@")
                ' Each product must have at least six "|" fields; a shorter one raises an index
                ' error and the call returns "".
                For i As Integer = 0 To UBound(laProducts)
                    Dim laArgs2 As String()
                    laArgs2 = Split(laProducts(i), "|")
                    Dim lsproduct_title As String = laArgs2(0)
                    Dim lsTITLE_CODE As String = laArgs2(1)
                    Dim lsCategory As String = laArgs2(2)
                    Dim lsunit_price As String = laArgs2(3)
                    Dim lsunit_sale_price As String = laArgs2(4)
                    Dim lsquantity As String = laArgs2(5)
                    ' A comma is written before every product except the first, which keeps the
                    ' JSON array well formed.
                    If i > 0 Then lsParm = lsParm & ","
                    lsParm = lsParm & "{"
                    lsParm = lsParm & QuotDStr("title") & ":" & QuotDStr(lsproduct_title) & ","
                    lsParm = lsParm & QuotDStr("code") & ":" & QuotDStr(lsTITLE_CODE) & ","
                    ' The single category value is wrapped in a one-element JSON array.
                    lsParm = lsParm & QuotDStr("category") & ": [" & QuotDStr(lsCategory) & " ] ,"
                    ' Unit price, sale price and quantity are unquoted, so they must be numeric
                    ' text.
                    lsParm = lsParm & QuotDStr("unit_price") & ":" & lsunit_price & ","
                    lsParm = lsParm & QuotDStr("unit_sale_price") & ":" & lsunit_sale_price & ","
                    lsParm = lsParm & QuotDStr("quantity") & ":" & lsquantity
                    lsParm = lsParm & "}"
                Next i
                ' Closes the products array, adds transaction_description, and then closes
                ' request_parameter so that remark and timestamp sit at the top level.
                lsParm = lsParm & "],"
                lsParm = lsParm & QuotDStr("transaction_description") & ": ["
                lsParm = lsParm & "{"
                lsParm = lsParm & QuotDStr("key") & ":" & QuotDStr(lsSALES_DESCRIPTION) & ","
                lsParm = lsParm & QuotDStr("value") & ":" & QuotDStr(lsSALES_DESCRIPTION)
                lsParm = lsParm & "}"
                lsParm = lsParm & "]"
                lsParm = lsParm & "},"
                lsParm = lsParm & QuotDStr("remark") & ":" & QuotDStr(siREMARK) & ","
                lsParm = lsParm & QuotDStr("timestamp") & ":" & QuotDStr(Format(Now(), "yyyy/MM/dd HH:mm:ss")) & "}"
                '====================================================
            Case "UPLOADCA"
                ' UPLOADCA posts to the same path as UPLOADTX with a shorter body: no products or
                ' invoice details, and brand and store come from the ini settings.
                lsURL = "transaction/upload"
                '====================================================
                lsIsign = laArgs(0)
                Dim lsIdentity = laArgs(1)
                If lsIsign = "M" Then lsIsign = "mobile" Else lsIsign = "cardno"
                Dim lsTID = laArgs(2)
                Dim lstype = laArgs(3)
                ' Field 4 goes out as source_transaction_id, and field 5 is inserted unquoted as
                ' invoice_amount.
                Dim lssource_tran_id = laArgs(4)
                Dim lsAmount = laArgs(5)
                lsParm = "{" & QuotDStr("request_parameter") & ":" _
                         & "{" & QuotDStr("member_identity") & ":" _
                         & "{" & QuotDStr("type") & ":" & QuotDStr(lsIsign) & "," _
                         & QuotDStr("identity") & ":" & QuotDStr(lsIdentity) & "}," _
                         & QuotDStr("transaction_id") & ":" & QuotDStr(lsTID) & "," _
                         & QuotDStr("transaction_type") & ":" & QuotDStr(lstype) & "," _
                         & QuotDStr("brand_code") & ":" & QuotDStr(lsBRAND_CODE) & "," _
                         & QuotDStr("store_code") & ":" & QuotDStr(lsSTORE_CODE) & "," _
                         & QuotDStr("source_transaction_id") & ":" & QuotDStr(lssource_tran_id) & "," _
                         & QuotDStr("invoice_amount") & ":" & lsAmount & "," _
                         & QuotDStr("transaction_datetime") & ":" & QuotDStr(Format(Now(), "yyyy/MM/dd HH:mm:ss")) _
                         & "}," _
                         & QuotDStr("timestamp") & ":" & QuotDStr(Format(Now(), "yyyy/MM/dd HH:mm:ss")) _
                         & "}"
                '====================================================
            Case "POINTRED"
                ' Fields 2 to 8 map in order to point_transaction_id, point_code, transaction_id,
                ' point_transaction_type, redeem_unit, quantity and note; only quantity is
                ' unquoted.
                lsURL = "point/redeem"
                Dim lsIdentity As String
                lsIsign = laArgs(0)
                lsIdentity = laArgs(1)
                If lsIsign = "M" Then lsIsign = "mobile" Else lsIsign = "cardno"
                Dim lspoint_Tid = laArgs(2)
                Dim PointCode = laArgs(3)
                Dim lsTid = laArgs(4)
                Dim lsPoint_type = laArgs(5)
                Dim lspRedeem_unit = laArgs(6)
                Dim lsQty = laArgs(7)
                Dim lsNote = laArgs(8)
                lsParm = "{" & QuotDStr("request_parameter") & ":" _
                         & "{" & QuotDStr("member_identity") & ":" _
                         & "{" & QuotDStr("type") & ":" & QuotDStr(lsIsign) & "," _
                         & QuotDStr("identity") & ":" & QuotDStr(lsIdentity) & "}," _
                         & QuotDStr("point_transaction_id") & ":" & QuotDStr(lspoint_Tid) & "," _
                         & QuotDStr("point_code") & ":" & QuotDStr(PointCode) & "," _
                         & QuotDStr("brand_code") & ":" & QuotDStr(lsBRAND_CODE) & "," _
                         & QuotDStr("store_code") & ":" & QuotDStr(lsSTORE_CODE) & "," _
                         & QuotDStr("transaction_id") & ":" & QuotDStr(lsTid) & "," _
                         & QuotDStr("point_transaction_type") & ":" & QuotDStr(lsPoint_type) & "," _
                         & QuotDStr("redeem_unit") & ":" & QuotDStr(lspRedeem_unit) & "," _
                         & QuotDStr("quantity") & ":" & lsQty & "," _
                         & QuotDStr("note") & ":" & QuotDStr(lsNote) & "}," _
                         & QuotDStr("timestamp") & ":" & QuotDStr(Format(Now(), "yyyy/MM/dd HH:mm:ss")) _
                         & "}"
                '====================================================
            Case "POINTADD"
                lsURL = "point/add"
                lsIsign = laArgs(0)
                Dim lsIdentity = laArgs(1)
                If lsIsign = "M" Then lsIsign = "mobile" Else lsIsign = "cardno"
                ' point_quantity from field 4 is unquoted, while the expiry date in field 5 is
                ' sent as text exactly as given.
                Dim lspoint_Tid = laArgs(2)
                Dim PointCode = laArgs(3)
                Dim lspQuantity = laArgs(4)
                Dim lsExpired_date = laArgs(5)
                Dim lsTid = laArgs(6)
                Dim lsNote = laArgs(7)
                lsParm = "{" & QuotDStr("request_parameter") & ":" _
                         & "{" & QuotDStr("member_identity") & ":" _
                         & "{" & QuotDStr("type") & ":" & QuotDStr(lsIsign) & "," _
                         & QuotDStr("identity") & ":" & QuotDStr(lsIdentity) & "}," _
                         & QuotDStr("point_transaction_id") & ":" & QuotDStr(lspoint_Tid) & "," _
                         & QuotDStr("point_code") & ":" & QuotDStr(PointCode) & "," _
                         & QuotDStr("point_quantity") & ":" & lspQuantity & "," _
                         & QuotDStr("point_expired_datetime") & ":" & QuotDStr(lsExpired_date) & "," _
                         & QuotDStr("transaction_id") & ":" & QuotDStr(lsTid) & "," _
                         & QuotDStr("note") & ":" & QuotDStr(lsNote) & "," _
                         & QuotDStr("brand_code") & ":" & QuotDStr(lsBRAND_CODE) & "," _
                         & QuotDStr("store_code") & ":" & QuotDStr(lsSTORE_CODE) & "}," _
                         & QuotDStr("timestamp") & ":" & QuotDStr(Format(Now(), "yyyy/MM/dd HH:mm:ss")) _
                         & "}"
                '====================================================
            Case "COUPSEND"
                lbSettle = True 'coupon/coupon_send為特約用key加密，其他為一般key加密
                lsURL = "coupon/coupon_send"
                lsIsign = laArgs(0)
                Dim lsIdentity = laArgs(1)
                If lsIsign = "M" Then lsIsign = "mobile" Else lsIsign = "cardno"
                Dim lsTID = laArgs(2)
                ' coupon_id and amount are inserted without quotes, so both must be numeric text.
                Dim lsCOUPON_ID = laArgs(3)
                Dim lsTotal = laArgs(4)
                lsParm = "{" & QuotDStr("request_parameter") & ":" _
                         & "{" & QuotDStr("member_identity") & ":" _
                         & "{" & QuotDStr("type") & ":" & QuotDStr(lsIsign) & "," _
                         & QuotDStr("identity") & ":" & QuotDStr(lsIdentity) & "}," _
                         & QuotDStr("transaction_id") & ":" & QuotDStr(lsTID) & "," _
                         & QuotDStr("coupon_id") & ":" & lsCOUPON_ID & "," _
                         & QuotDStr("amount") & ":" & lsTotal _
                         & "}," _
                         & QuotDStr("timestamp") & ":" & QuotDStr(Format(Now(), "yyyy/MM/dd HH:mm:ss")) _
                         & "}"
            Case "COUPVOID"
                lbSettle = True 'coupon/coupon_void為特約用key加密，其他為一般key加密
                lsURL = "coupon/coupon_void"
                lsIsign = laArgs(0)
                Dim lsIdentity = laArgs(1)
                If lsIsign = "M" Then lsIsign = "mobile" Else lsIsign = "cardno"
                Dim lsTID = laArgs(2)
                Dim lsCouponNO = laArgs(3)
                ' The void body holds only transaction_id and a one-element coupon_no array, with
                ' no brand, store or member identity.
                lsParm = "{" & QuotDStr("request_parameter") & ":" _
                         & "{" & QuotDStr("transaction_id") & ":" & QuotDStr(lsTID) & "," _
                         & QuotDStr("coupon_no") & ":" _
                         & "[" & QuotDStr(lsCouponNO) & "] },"
                lsParm = lsParm & QuotDStr("timestamp") & ":" & QuotDStr(Format(Now(), "yyyy/MM/dd HH:mm:ss")) & "}"
            Case "COUPMULT"
                lsURL = "coupon/batch_redeem"
                ' The field order differs here: transaction id, type and original id come first.
                ' The identity type at index 3 is sent exactly as given, without the "M" mapping
                ' the other cases apply.
                Dim lsTID = laArgs(0)
                Dim lstype = laArgs(1)
                Dim lssource_tran_id = laArgs(2)
                lsIsign = laArgs(3)
                Dim lsIdentity = laArgs(4)
                Dim lsCouponList = laArgs(5)
                Dim laArgs2 As String()
                ' Coupon numbers are separated by "|"; an empty list still yields one entry with
                ' an empty coupon number.
                laArgs2 = Split(lsCouponList, "|")
                lsParm = "{" & QuotDStr("request_parameter") & ":" _
                         & "{" & QuotDStr("transaction_id") & ":" & QuotDStr(lsTID) & "," _
                         & QuotDStr("transaction_type") & ":" & QuotDStr(lstype) & "," _
                         & QuotDStr("order_tid") & ":" & QuotDStr(lssource_tran_id) & "," _
                         & QuotDStr("member_identity") & ":" _
                         & "{" & QuotDStr("type") & ":" & QuotDStr(lsIsign) & "," _
                         & QuotDStr("identity") & ":" & QuotDStr(lsIdentity) & "}," _
                         & QuotDStr("brand_code") & ":" & QuotDStr(lsBRAND_CODE) & "," _
                         & QuotDStr("store_code") & ":" & QuotDStr(lsSTORE_CODE) & "," _
                         & QuotDStr("source_uuid") & ":" & QuotDStr(lssource_uuid) & "," _
                         & QuotDStr("coupons") & ":["
                ' Each coupon is sent with quantity 1, so a coupon to be used twice must appear
                ' twice in the list.
                For i As Integer = 0 To laArgs2.Length - 1
                    Dim lsCouponNo As String = laArgs2(i)
                    If i > 0 Then lsParm = lsParm & ","
                    lsParm = lsParm & "{" & QuotDStr("coupon_no") & ":" & QuotDStr(lsCouponNo) & "," _
                                    & QuotDStr("quantity") & ": 1}"
                Next
                lsParm = lsParm & "] } ,"
                lsParm = lsParm & QuotDStr("timestamp") & ":" & QuotDStr(Format(Now(), "yyyy/MM/dd HH:mm:ss"))
                lsParm = lsParm & "}"
            ' Unknown types return "0001" without calling the service.
            Case Else
                psReturnMSG = "不支援此交易"
                lsReturn = "0001"
                GoTo ErrReturn
        End Select

        '===================================================================
        bmBase.WriteLog("加密前 : " & lsParm)
        ' The JSON is taken as UTF-8 bytes. The Base64 of those bytes is the payload that gets
        ' signed.
        Dim utf8_bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(lsParm)
        ' The Base64 text of the JSON is both the signed payload and the first half of the token
        ' sent.
        Dim lsPayload As String = System.Convert.ToBase64String(utf8_bytes)

        ' The general key signs every type except COUPSEND and COUPVOID, which switch to
        ' SignKey_S.
        Dim lsSignKey As String = getIni("HIQ2", "SignKey")
        If lbSettle = True Then
            lsSignKey = getIni("HIQ2", "SignKey_S")
        End If

        ' The HMAC key is the UTF-8 bytes of the ini string, and the hash covers the UTF-8 bytes
        ' of the Base64 text rather than the raw JSON.
        Dim hashSHA256 As New System.Security.Cryptography.HMACSHA256(System.Text.Encoding.UTF8.GetBytes(lsSignKey))
        Dim hashBytes As Byte() = hashSHA256.ComputeHash(System.Text.Encoding.UTF8.GetBytes(lsPayload))
        Dim hash As String = System.Convert.ToBase64String(hashBytes)
        ' The token has the form <payload>.<signature>, both standard Base64, so the request JSON
        ' travels inside the token itself.
        hash = lsPayload & "." & hash
        bmBase.WriteLog("加密後 : " & hash)

        ' Only the signed token is posted as the body; the endpoint path and the settle flag go to
        ' HIQ2_Post as separate arguments.
        lsParm = "{" & QuotDStr("sign") & ":" & QuotDStr(hash) & "}"
        lsRes = HIQ2_Post(lsURL, lsParm, lbSettle)
        ' HIQ2_Parse fills ltXapi from the reply and returns its result code; only "0000" leads to
        ' the type-specific output below.
        Dim lsResult As String = HIQ2_Parse(lsRes, ltXapi)

        Select Case lsResult
            Case "0000"
                'VIPQUERY:會員卡查詢(查詢會員：手機號碼或卡號)
                'COUPONQY:會員目前所持有的「優惠券、次數卡、現金禮券」等(查詢會員：手機號碼或卡號)
                'COUPSGQY：會員優惠券特定交易(查詢會員：手機號碼或卡號)
                'COUPREDM：優惠券折抵(查詢會員：手機號碼或卡號)
                'POINTRED：點數折抵 (查詢會員：手機號碼或卡號)
                'POINTADD：點數加點 (查詢會員：手機號碼或卡號)
                'COUPSEND:現金禮券使用調用 (查詢會員：手機號碼或卡號)
                'COUPMULT:批次折抵作業
                Select Case ltXapi.TxnType
                    Case "VIPQUERY"
                        ' The member query returns fourteen fields joined by commas with no
                        ' quoting, so the caller reads them by position.
                        psReturnMSG = ltXapi.RC & "," _
                                      & ltXapi.ReturnMsg & "," _
                                      & ltXapi.Mobile & "," _
                                      & ltXapi.CardNo & "," _
                                      & ltXapi.Member_No & "," _
                                      & ltXapi.Birthday & "," _
                                      & ltXapi.Name & "," _
                                      & ltXapi.Current_Level & "," _
                                      & ltXapi.Next_Level & "," _
                                      & ltXapi.Requirement & "," _
                                      & ltXapi.Point_Title & "," _
                                      & ltXapi.Amount & "," _
                                      & ltXapi.TxnTotal & "," _
                                      & ltXapi.Tag
                    ' Both coupon queries return RC, message, CouponNext and CouponList.
                    Case "COUPONQY", "COUPSGQY"
                        psReturnMSG = ltXapi.RC & "," _
                                      & ltXapi.ReturnMsg & "," _
                                      & ltXapi.CouponNext & "," _
                                      & ltXapi.CouponList
                    ' Redemption, upload and point types share a four-field reply of RC, message,
                    ' Transaction_ID and MMRM_Tid.
                    Case "COUPREDM", "UPLOADTX", "POINTRED", "POINTADD", "UPLOADCA"
                        psReturnMSG = ltXapi.RC & "," _
                                      & ltXapi.ReturnMsg & "," _
                                      & ltXapi.Transaction_ID & "," _
                                      & ltXapi.MMRM_Tid
                    Case "COUPVOID"
                        ' COUPVOID returns the same four fields plus the coupon number.
                        psReturnMSG = ltXapi.RC & "," _
                                      & ltXapi.ReturnMsg & "," _
                                      & ltXapi.Transaction_ID & "," _
                                      & ltXapi.MMRM_Tid & "," _
                                      & ltXapi.Coupon_No
                    Case "COUPSEND"
                        ' COUPSEND returns the transaction and coupon identifiers followed by the
                        ' member's card number, mobile and member number.
                        psReturnMSG = ltXapi.RC & "," _
                                      & ltXapi.ReturnMsg & "," _
                                      & ltXapi.Transaction_ID & "," _
                                      & ltXapi.Coupon_ID & "," _
                                      & ltXapi.MMRM_Tid & "," _
                                      & ltXapi.Coupon_No & "," _
                                      & ltXapi.CardNo & "," _
                                      & ltXapi.Mobile & "," _
                                      & ltXapi.Member_No
                    Case "COUPMULT"
                        ' Batch redemption returns the success and failure lists as separate
                        ' fields, followed by member details and CouponNext.
                        psReturnMSG = ltXapi.RC & "," _
                                     & ltXapi.ReturnMsg & "," _
                                     & ltXapi.SuccessList & "," _
                                     & ltXapi.FailureList & "," _
                                     & ltXapi.Mobile & "," _
                                     & ltXapi.Member_No & "," _
                                     & ltXapi.CardNo & "," _
                                     & ltXapi.Account & "," _
                                     & ltXapi.CouponNext
                End Select
                lsReturn = lsResult

            Case Else
                ' On any code other than "0000", only RC and the message are returned, and that
                ' code becomes the function's return value.
                psReturnMSG = ltXapi.RC & "," & ltXapi.ReturnMsg
                lsReturn = lsResult
        End Select

' The success path, the unknown-type path and the error path all end here, returning lsReturn as
' it stands.
ErrReturn:
        On Error Resume Next
        Call_HIQ2 = lsReturn

        Exit Function
ErrHand:
        ' Records the error under the function's name, then returns through ErrReturn; lsReturn is
        ' still "" if the failure came before a code was set.
        ErrorSave("Call_HIQ2", "")
        GoTo ErrReturn
        Resume Next
    End Function

End Class
