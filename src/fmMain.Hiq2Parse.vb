' Turns a JSON reply message into fields of a UDT_HIQ2 record, choosing how to read it from the
' record's TxnType. Each transaction branch first maps the reply's rcrm.RC into a ReturnCode,
' stops early on anything other than "C01", and otherwise copies the needed values from "results"
' into pData. List-shaped data is flattened into delimited strings ("|", ",", "@") so that callers
' get plain string fields. Any runtime error, such as a missing key or an array that is not there,
' jumps to one error handler that logs through bmBase.ErrorSave and leaves the function returning
' "XXXX".
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class fmMain
    Inherits Form

    ''' <summary>
    ''' Returns the ReturnCode it computes, and fills pData in place through ByRef. The caller must
    ''' set pData.TxnType before the call, because that field alone picks the parsing branch. On
    ''' error, pData can be left partly filled, since fields are written one at a time as the JSON
    ''' is read.
    ''' </summary>
    Private Function HIQ2_Parse(pMessage As String, ByRef pData As UDT_HIQ2) As String
        'Parse 電文內容
        On Error GoTo CATCH_ERROR

        ' The return value is reassigned only at the early exits and at the normal end. A jump to
        ' CATCH_ERROR therefore returns exactly this marker.
        HIQ2_Parse = "XXXX"

        ' JSON that is not an object makes this throw and go to CATCH_ERROR. A missing property
        ' indexed on a JObject gives Nothing, and chaining another index onto Nothing throws, so
        ' each deep path below needs the whole chain to be present.
        Dim jsonObj = JsonConvert.DeserializeObject(Of JObject)(pMessage)

        ' A TxnType not listed here matches no branch, and the function returns whatever
        ' ReturnCode pData already held.
        Select Case pData.TxnType
            Case "VIPQUERY" '會員查詢 CRM_MF003_VipQuery
                ' RC is converted from a JToken to a string. If RC is missing or null, the ToUpper
                ' call below throws and the error handler takes over.
                pData.RC = jsonObj("rcrm")("RC")
                pData.ReturnMsg = jsonObj("rcrm")("RM")
                ' The check ignores case, so "c01" and "C01" both give "0000". A longer code such
                ' as "E12345" (6 characters) becomes "0099". A code of 4 characters or fewer, such
                ' as "E1", is passed with 4 to bmBase.FixLenRightWith0.
                If pData.RC.ToUpper = "C01" Then
                    '成功
                    pData.ReturnCode = "0000"
                Else
                    If pData.RC.Length > 4 Then
                        pData.ReturnCode = "0099"
                    Else
                        pData.ReturnCode = bmBase.FixLenRightWith0(pData.RC, 4)
                    End If
                    ' On failure, the fields after this point keep whatever values the caller left
                    ' in them. Only RC, ReturnMsg and ReturnCode are updated.
                    HIQ2_Parse = pData.ReturnCode
                    Exit Function
                End If

                pData.Mobile = jsonObj("results")("member_information")("mobile")
                pData.Member_No = jsonObj("results")("member_information")("member_no")
                pData.CardNo = jsonObj("results")("member_information")("cardno")
                pData.Birthday = jsonObj("results")("member_information")("birthday")

                ' member_data is an array of key/value objects, and only the entry whose key is
                ' "name" is used. If several match, the last one wins. If none match, Name is left
                ' unchanged. If member_data is not an array, jAry is Nothing and Count throws.
                Dim jAry = TryCast(jsonObj("results")("member_information")("member_data"), JArray)
                For i As Integer = 0 To jAry.Count - 1
                    If CStr(jAry(i)("key")) = "name" Then
                        pData.Name = jAry(i)("value")
                    End If
                Next

                pData.Current_Level = jsonObj("results")("level_information")("current_level")("level_title")
                ' An absent key or a JSON null means no next level, and the three progress fields
                ' read "-".
                If jsonObj("results")("level_information")("next_level") Is Nothing OrElse jsonObj("results")("level_information")("next_level").Type = JTokenType.Null Then
                    pData.Next_Level = "-"
                    pData.TxnTotal = "-"
                    pData.Requirement = "-"
                Else
                    ' Only the first progress entry is read. Thousands separators are removed, so
                    ' "1,200" is stored as "1200".
                    pData.Next_Level = jsonObj("results")("level_information")("next_level")("level_title")
                    jAry = TryCast(jsonObj("results")("level_information")("next_level")("progress"), JArray)
                    pData.TxnTotal = Replace(jAry(0)("amount"), ",", "")
                    pData.Requirement = Replace(jAry(0)("requirement"), ",", "")
                End If


                ' The tags are joined with "|". For example, ["A","B"] becomes "A|B". When the
                ' array is missing or empty, Tag is set to "-".
                jAry = TryCast(jsonObj("results")("member_information")("tags"), JArray)
                ' The reset is needed because the loop appends with &=. The loop also treats an
                ' empty Tag as "no separator yet".
                pData.Tag = ""
                If jAry Is Nothing OrElse jAry.Count = 0 Then
                    pData.Tag = "-"
                Else
                    For i As Integer = 0 To jAry.Count - 1
                        If pData.Tag <> "" Then
                            pData.Tag &= "|"
                        End If
                        pData.Tag &= jAry(i).ToString
                    Next
                End If

                ' Only the first current_point entry supplies Point_Title and Amount. Commas are
                ' removed from the amount in the same way as the progress figures.
                jAry = TryCast(jsonObj("results")("point_information")("current_point"), JArray)
                pData.Point_Title = jAry(0)("point_title")
                pData.Amount = Replace(jAry(0)("amount"), ",", "")


            Case "COUPONQY" '優惠券查詢 CRM_MF005_CouponInformationQuery
                pData.RC = jsonObj("rcrm")("RC")
                pData.ReturnMsg = jsonObj("rcrm")("RM")
                If pData.RC.ToUpper = "C01" Then
                    '成功
                    pData.ReturnCode = "0000"
                Else
                    If pData.RC.Length > 4 Then
                        pData.ReturnCode = "0099"
                    Else
                        pData.ReturnCode = bmBase.FixLenRightWith0(pData.RC, 4)
                    End If
                    HIQ2_Parse = pData.ReturnCode
                    Exit Function
                End If

                ' The "next" token is converted to a string first. A missing key or a JSON null
                ' both give Nothing, which results in "-".
                If String.IsNullOrEmpty(jsonObj("next")) Then
                    pData.CouponNext = "-"
                Else
                    pData.CouponNext = jsonObj("next").ToString
                End If

                ' The list is cleared before the early Exit Select checks. With no coupons,
                ' CouponList ends up "" (not "-") while ReturnCode stays "0000".
                pData.CouponList = ""
                If jsonObj("results")("coupon_information") Is Nothing Then
                    Exit Select
                End If

                ' An empty coupon_information value ends the branch here. Anything else that is
                ' not an array makes TryCast return Nothing, and the For Each then throws.
                If String.IsNullOrEmpty(jsonObj("results")("coupon_information").ToString) Then Exit Select
                Dim jAry = TryCast(jsonObj("results")("coupon_information"), JArray)

                ' iCoupon only decides whether a "," goes in front of the next coupon record.
                Dim iCoupon As Integer = 0
                For Each jO As JObject In jAry
                    If iCoupon > 0 Then pData.CouponList &= ","

                    ' Each coupon record is written as
                    ' title|type|redeemable_times|redeem_end_datetime|min|max|coupon_no|details.
                    ' Backslashes are removed from the end datetime before it is appended.
                    Dim sType As String = jO("type").ToString
                    'coupon name
                    pData.CouponList &= jO("title").ToString & "|"
                    pData.CouponList &= jO("type").ToString & "|"
                    'redeemable_times
                    pData.CouponList &= jO("redeemable_times").ToString & "|"
                    'redeem_end_datetime
                    pData.CouponList &= Replace(jO("redeem_end_datetime").ToString, "\", "") & "|"

                    '優惠券可折抵最低金額(滿多少可使用)
                    If jO("restricted_min_amount") Is Nothing Then
                        ' An absent key leaves this field empty. A key that is present but null or
                        ' empty writes "-". Readers can therefore tell the two cases apart.
                        pData.CouponList &= "|"
                    ElseIf String.IsNullOrEmpty(jO("restricted_min_amount")) Then
                        pData.CouponList &= "-|"
                    Else
                        pData.CouponList &= jO("restricted_min_amount").ToString & "|"
                    End If

                    '優惠券可折抵最高金額
                    If jO("restricted_max_discount_amount") Is Nothing Then
                        ' This uses the same three-way rule as the minimum amount: absent gives
                        ' empty, null or empty gives "-", and otherwise the value is written.
                        pData.CouponList &= "|"
                    ElseIf String.IsNullOrEmpty(jO("restricted_max_discount_amount")) Then
                        pData.CouponList &= "-|"
                    Else
                        pData.CouponList &= jO("restricted_max_discount_amount").ToString & "|"
                    End If

                    ' coupon_no is the last fixed field. Everything after this final "|" belongs
                    ' to the detail part.
                    pData.CouponList &= jO("coupon_no").ToString & "|"

                    Dim iC As Integer = 0
                    Dim jAry2 As JArray = Nothing
                    ' The ratio type reads product_discount_info and the amount type reads
                    ' product_voucher_info. Any other type writes "@@", which has the same shape
                    ' as one detail item with an empty title, value and code.
                    Select Case sType
                        Case "product_discount_ratio"
                            jAry2 = TryCast(jO("product_discount_info"), JArray)
                        Case "product_discount_amount"
                            jAry2 = TryCast(jO("product_voucher_info"), JArray)
                        Case Else
                            pData.CouponList &= "@@"
                    End Select

                    If sType = "product_discount_ratio" OrElse sType = "product_discount_amount" Then
                        For Each jO2 As JObject In jAry2
                            If iC > 0 Then pData.CouponList &= "@"
                            'coupon name
                            pData.CouponList &= jO2("title").ToString
                            Select Case sType
                                Case "product_discount_ratio"
                                    'product_discount_ratio
                                    pData.CouponList &= "@" & jO2("ratio").ToString
                                Case "product_discount_amount"
                                    '優惠金額
                                    pData.CouponList &= "@" & jO2("discount").ToString
                                Case Else
                                    pData.CouponList &= "@"
                            End Select

                            Dim jAry3 As JArray = Nothing
                            ' Amount coupons take their code from product_category, and ratio
                            ' coupons take theirs from product_item. If that property is not an
                            ' array, jAry3 is Nothing and Count throws.
                            If sType = "product_discount_amount" Then
                                jAry3 = TryCast(jO2("product_category"), JArray)
                            Else
                                jAry3 = TryCast(jO2("product_item"), JArray)
                            End If

                            ' Only the first entry's code is kept. An empty array leaves the code
                            ' field empty but still writes its "@".
                            If jAry3.Count >= 1 Then
                                '品項代號
                                pData.CouponList &= "@" & jAry3(0)("code").ToString
                            Else
                                pData.CouponList &= "@"
                            End If

                            ' iC counts the items of the current coupon. Because it is declared
                            ' inside the coupon loop, the "@" separator rule starts fresh for each
                            ' coupon.
                            iC += 1
                        Next
                    End If

                    ' This is incremented after the coupon's full record, so the "," is added only
                    ' between records.
                    iCoupon += 1
                Next

            ' This branch reads the reply in the same way as the coupon list, except that
            ' coupon_information is a single object. It therefore produces exactly one record with
            ' no "," separators.
            Case "COUPSGQY" '單張優惠券查詢 CRM_MF005_CouponInformationQuery
                pData.RC = jsonObj("rcrm")("RC")
                pData.ReturnMsg = jsonObj("rcrm")("RM")
                If pData.RC.ToUpper = "C01" Then
                    '成功
                    pData.ReturnCode = "0000"
                Else
                    If pData.RC.Length > 4 Then
                        pData.ReturnCode = "0099"
                    Else
                        pData.ReturnCode = bmBase.FixLenRightWith0(pData.RC, 4)
                    End If
                    HIQ2_Parse = pData.ReturnCode
                    Exit Function
                End If

                If String.IsNullOrEmpty(jsonObj("next")) Then
                    pData.CouponNext = "-"
                Else
                    pData.CouponNext = jsonObj("next").ToString
                End If

                pData.CouponList = ""
                If jsonObj("results")("coupon_information") Is Nothing Then
                    Exit Select
                End If

                If String.IsNullOrEmpty(jsonObj("results")("coupon_information").ToString) Then Exit Select
                ' DirectCast throws if coupon_information is an array or a plain value. Such a
                ' reply goes to CATCH_ERROR and returns "XXXX".
                Dim jO As JObject = DirectCast(jsonObj("results")("coupon_information"), JObject)

                ' The record layout and the "-" or empty rules are the same as in the list branch,
                ' so the same reader can split the result.
                Dim sType As String = jO("type").ToString
                'coupon name
                pData.CouponList &= jO("title").ToString & "|"
                pData.CouponList &= jO("type").ToString & "|"
                'redeemable_times
                pData.CouponList &= jO("redeemable_times").ToString & "|"
                'redeem_end_datetime
                pData.CouponList &= Replace(jO("redeem_end_datetime").ToString, "\", "") & "|"

                '優惠券可折抵最低金額(滿多少可使用)
                If jO("restricted_min_amount") Is Nothing Then
                    pData.CouponList &= "|"
                ElseIf String.IsNullOrEmpty(jO("restricted_min_amount")) Then
                    pData.CouponList &= "-|"
                Else
                    pData.CouponList &= jO("restricted_min_amount").ToString & "|"
                End If

                '優惠券可折抵最高金額
                If jO("restricted_max_discount_amount") Is Nothing Then
                    pData.CouponList &= "|"
                ElseIf String.IsNullOrEmpty(jO("restricted_max_discount_amount")) Then
                    pData.CouponList &= "-|"
                Else
                    pData.CouponList &= jO("restricted_max_discount_amount").ToString & "|"
                End If

                pData.CouponList &= jO("coupon_no").ToString & "|"

                Dim iC As Integer = 0
                Dim jAry2 As JArray = Nothing
                Select Case sType
                    Case "product_discount_ratio"
                        jAry2 = TryCast(jO("product_discount_info"), JArray)
                    Case "product_discount_amount"
                        jAry2 = TryCast(jO("product_voucher_info"), JArray)
                    Case Else
                        ' Types other than the two product discount types get the "@@" placeholder
                        ' here as well.
                        pData.CouponList &= "@@"
                End Select

                If sType = "product_discount_ratio" OrElse sType = "product_discount_amount" Then
                    For Each jO2 As JObject In jAry2
                        If iC > 0 Then pData.CouponList &= "@"
                        'coupon name
                        pData.CouponList &= jO2("title").ToString
                        Select Case sType
                            Case "product_discount_ratio"
                                'product_discount_ratio
                                pData.CouponList &= "@" & jO2("ratio").ToString
                            Case "product_discount_amount"
                                '優惠金額
                                pData.CouponList &= "@" & jO2("discount").ToString
                            Case Else
                                pData.CouponList &= "@"
                        End Select

                        Dim jAry3 As JArray = Nothing
                        ' The condition is written the other way round from the list branch, but
                        ' the mapping is the same: ratio uses product_item and amount uses
                        ' product_category.
                        If sType = "product_discount_ratio" Then
                            jAry3 = TryCast(jO2("product_item"), JArray)
                        Else
                            jAry3 = TryCast(jO2("product_category"), JArray)
                        End If

                        ' Only the first code is taken. An empty array still writes the "@" so
                        ' that the item keeps three fields.
                        If jAry3.Count >= 1 Then
                            '品項代號
                            pData.CouponList &= "@" & jAry3(0)("code").ToString
                        Else
                            pData.CouponList &= "@"
                        End If

                        iC += 1
                    Next
                End If

            ' After success, only the transaction identifiers are read from
            ' coupon_transaction_information.
            Case "COUPREDM" '折抵優惠 CRM_MF007_RedeemCoupon (for Coupon)
                pData.RC = jsonObj("rcrm")("RC")
                pData.ReturnMsg = jsonObj("rcrm")("RM")
                If pData.RC.ToUpper = "C01" Then
                    '成功
                    pData.ReturnCode = "0000"
                Else
                    If pData.RC.Length > 4 Then
                        pData.ReturnCode = "0099"
                    Else
                        pData.ReturnCode = bmBase.FixLenRightWith0(pData.RC, 4)
                    End If
                    HIQ2_Parse = pData.ReturnCode
                    Exit Function
                End If
                ' A missing coupon_transaction_information makes this throw, so a successful RC
                ' with an incomplete body still returns "XXXX".
                pData.Transaction_ID = jsonObj("results")("coupon_transaction_information")("transaction_id")
                pData.MMRM_Tid = jsonObj("results")("coupon_transaction_information")("mmrm_tid")

            ' This branch reads transaction_information instead of the coupon or point sections.
            Case "UPLOADTX" '上傳交易 CRM_SF004_Upload_Transaction
                pData.RC = jsonObj("rcrm")("RC")
                pData.ReturnMsg = jsonObj("rcrm")("RM")
                If pData.RC.ToUpper = "C01" Then
                    '成功
                    pData.ReturnCode = "0000"
                Else
                    If pData.RC.Length > 4 Then
                        pData.ReturnCode = "0099"
                    Else
                        pData.ReturnCode = bmBase.FixLenRightWith0(pData.RC, 4)
                    End If
                    HIQ2_Parse = pData.ReturnCode
                    Exit Function
                End If
                pData.Transaction_ID = jsonObj("results")("transaction_information")("transaction_id")
                pData.MMRM_Tid = jsonObj("results")("transaction_information")("mmrm_tid")
                'UploadTX回傳值有coupon_no這裡不取，折讓需直接用現有券號ReturnApi判斷的。

            Case "POINTRED" '折抵優惠 PLUK_MF004_RedeemPoint (for Point)
                ' The point redeem reply and the add reply below are read identically, from
                ' point_transaction_information.
                pData.RC = jsonObj("rcrm")("RC")
                pData.ReturnMsg = jsonObj("rcrm")("RM")
                If pData.RC.ToUpper = "C01" Then
                    '成功
                    pData.ReturnCode = "0000"
                Else
                    If pData.RC.Length > 4 Then
                        pData.ReturnCode = "0099"
                    Else
                        pData.ReturnCode = bmBase.FixLenRightWith0(pData.RC, 4)
                    End If
                    HIQ2_Parse = pData.ReturnCode
                    Exit Function
                End If
                pData.Transaction_ID = jsonObj("results")("point_transaction_information")("transaction_id")
                pData.MMRM_Tid = jsonObj("results")("point_transaction_information")("mmrm_tid")
            ' This branch is identical to the redeem branch above. Only TxnType tells the two
            ' apart.
            Case "POINTADD" '折抵優惠 PLUK_MF004_RedeemPoint (for Point)
                pData.RC = jsonObj("rcrm")("RC")
                pData.ReturnMsg = jsonObj("rcrm")("RM")
                If pData.RC.ToUpper = "C01" Then
                    '成功
                    pData.ReturnCode = "0000"
                Else
                    If pData.RC.Length > 4 Then
                        pData.ReturnCode = "0099"
                    Else
                        pData.ReturnCode = bmBase.FixLenRightWith0(pData.RC, 4)
                    End If
                    HIQ2_Parse = pData.ReturnCode
                    Exit Function
                End If
                pData.Transaction_ID = jsonObj("results")("point_transaction_information")("transaction_id")
                pData.MMRM_Tid = jsonObj("results")("point_transaction_information")("mmrm_tid")

            ' Besides the transaction identifiers, this branch collects every issued coupon number
            ' and the member identity fields.
            Case "COUPSEND" '折抵發送 CRM_MF008_SendCoupon
                pData.RC = jsonObj("rcrm")("RC")
                pData.ReturnMsg = jsonObj("rcrm")("RM")
                If pData.RC.ToUpper = "C01" Then
                    '成功
                    pData.ReturnCode = "0000"
                Else
                    If pData.RC.Length > 4 Then
                        pData.ReturnCode = "0099"
                    Else
                        pData.ReturnCode = bmBase.FixLenRightWith0(pData.RC, 4)
                    End If
                    HIQ2_Parse = pData.ReturnCode
                    Exit Function
                End If
                pData.Transaction_ID = jsonObj("results")("coupon_transaction_information")("transaction_id")
                pData.Coupon_ID = jsonObj("results")("coupon_transaction_information")("coupon_id")
                pData.MMRM_Tid = jsonObj("results")("coupon_transaction_information")("mmrm_tid")

                ' The coupon numbers are joined with "|". For example, ["C1","C2"] becomes
                ' "C1|C2". If coupon_no is not an array, jAry is Nothing and the loop bound
                ' throws.
                Dim jAry = TryCast(jsonObj("results")("coupon_transaction_information")("coupon_no"), JArray)
                pData.Coupon_No = ""
                For i As Integer = 0 To jAry.Count - 1
                    If pData.Coupon_No <> "" Then
                        pData.Coupon_No &= "|"
                    End If
                    pData.Coupon_No &= jAry(i).ToString
                Next

                pData.CardNo = jsonObj("results")("member_identity_detail_information")("cardno")
                pData.Mobile = jsonObj("results")("member_identity_detail_information")("mobile")
                ' The member number is read from the key "memberno" here, while the member query
                ' and multi-send branches use "member_no".
                pData.Member_No = jsonObj("results")("member_identity_detail_information")("memberno")


            Case "COUPVOID" '折抵取消發送 COUPON_RF001_VOID_COUPON
                pData.RC = jsonObj("rcrm")("RC")
                pData.ReturnMsg = jsonObj("rcrm")("RM")
                If pData.RC.ToUpper = "C01" Then
                    '成功
                    pData.ReturnCode = "0000"
                Else
                    If pData.RC.Length > 4 Then
                        pData.ReturnCode = "0099"
                    Else
                        pData.ReturnCode = bmBase.FixLenRightWith0(pData.RC, 4)
                    End If
                    HIQ2_Parse = pData.ReturnCode
                    Exit Function
                End If
                ' This branch reads the same section as the single send, but keeps only one coupon
                ' number.
                pData.Transaction_ID = jsonObj("results")("coupon_transaction_information")("transaction_id")
                pData.MMRM_Tid = jsonObj("results")("coupon_transaction_information")("mmrm_tid")
                ' Only element 0 of the coupon_no array is taken. An empty array throws on this
                ' index and goes to CATCH_ERROR.
                pData.Coupon_No = jsonObj("results")("coupon_transaction_information")("coupon_no")(0)

            ' This branch mirrors the upload transaction branch and reads transaction_information.
            Case "UPLOADCA" '上傳授權資訊 CRM_DF002_Upload_Card_Authorization
                pData.RC = jsonObj("rcrm")("RC")
                pData.ReturnMsg = jsonObj("rcrm")("RM")
                If pData.RC.ToUpper = "C01" Then
                    '成功
                    pData.ReturnCode = "0000"
                Else
                    If pData.RC.Length > 4 Then
                        pData.ReturnCode = "0099"
                    Else
                        pData.ReturnCode = bmBase.FixLenRightWith0(pData.RC, 4)
                    End If
                    HIQ2_Parse = pData.ReturnCode
                    Exit Function
                End If
                pData.Transaction_ID = jsonObj("results")("transaction_information")("transaction_id")
                pData.MMRM_Tid = jsonObj("results")("transaction_information")("mmrm_tid")
            ' Member fields are read first, then the success and failure lists, and finally the
            ' "next" marker.
            Case "COUPMULT" '多張優惠券發送 CRM_MF009_Multiple_Send_Coupon
                pData.RC = jsonObj("rcrm")("RC")
                pData.ReturnMsg = jsonObj("rcrm")("RM")
                If pData.RC.ToUpper = "C01" Then
                    '成功
                    pData.ReturnCode = "0000"
                Else
                    If pData.RC.Length > 4 Then
                        pData.ReturnCode = "0099"
                    Else
                        pData.ReturnCode = bmBase.FixLenRightWith0(pData.RC, 4)
                    End If
                    HIQ2_Parse = pData.ReturnCode
                    Exit Function
                End If
                ' These come from member_information, the same section the member query branch
                ' uses, plus account.
                pData.Mobile = jsonObj("results")("member_information")("mobile")
                pData.Member_No = jsonObj("results")("member_information")("member_no")
                pData.CardNo = jsonObj("results")("member_information")("cardno")
                pData.Account = jsonObj("results")("member_information")("account")

                Dim jAry As JArray

                '發送成功的優惠券
                jAry = TryCast(jsonObj("results")("coupon_transactions")("success"), JArray)
                ' The list is cleared because it is built with &=, and its emptiness decides
                ' whether to add the "|" separator.
                pData.SuccessList = ""
                For i As Integer = 0 To jAry.Count - 1
                    If pData.SuccessList <> "" Then
                        pData.SuccessList &= "|"
                    End If
                    pData.SuccessList &= jAry(i)("coupon_no").ToString & "@"
                    pData.SuccessList &= jAry(i)("mmrm_tid").ToString & "@"
                    pData.SuccessList &= jAry(i)("transaction_id").ToString
                Next

                '發送失敗的優惠券
                jAry = TryCast(jsonObj("results")("coupon_transactions")("failure"), JArray)
                ' The list is cleared for the same reason as the success list, so entries are
                ' never added to stale content.
                pData.FailureList = ""
                For i As Integer = 0 To jAry.Count - 1
                    If pData.FailureList <> "" Then
                        pData.FailureList &= "|"
                    End If
                    pData.FailureList &= jAry(i)("coupon_no").ToString & "@"
                    pData.FailureList &= jAry(i)("mmrm_tid").ToString & "@"
                    pData.FailureList &= jAry(i)("transaction_id").ToString
                Next

                'Next 這個參數，會需要降下一個Sequence，再繼續執行一次，直到沒Next值代表已執行完畢
                If String.IsNullOrEmpty(jsonObj("next")) Then
                    ' A missing or null "next" becomes "-", which callers can read as having no
                    ' further sequence to send.
                    pData.CouponNext = "-"
                Else
                    pData.CouponNext = jsonObj("next").ToString
                End If

        End Select

        ' This is the normal exit. After a successful branch it returns "0000".
        HIQ2_Parse = pData.ReturnCode
        '------------------------------------------------------------------------------

        On Error Resume Next
        ' The exit keeps normal execution from falling into CATCH_ERROR.
        Exit Function
CATCH_ERROR:
        ' The error is logged under this method's name with an empty second argument. The return
        ' value stays "XXXX", and pData keeps whatever fields were written before the failure.
        bmBase.ErrorSave("HIQ2_Parse", "")
        Exit Function
        Resume Next
        Exit Function
    End Function

End Class
