' Stands in for the MPay ticket and payment platform that Call_MPay and Call_HIQT post to at
' [MPAY] WebUrl + "Order.ashx" or "Refund.ashx": form field hxData, JSON whose SecureData is
' AES-CBC (key and IV per merchant, found by Config) and CheckMacValue its SHA-256.
Imports System.Security.Cryptography
Imports System.Web
Imports Newtonsoft.Json

Public Class MPay
    Implements IHttpStub

    Private Shared ReadOnly mLock As New Object
    Private Shared mMerchants As Dictionary(Of String, String())  ' UBNO: ubno, key, iv
    ' UserPayNo: no, TickNo, name, unit amount, orig no, orig invoice, state N/S/U, class, tax, cost, offset, period end, ship first
    Private Shared mTickets As Dictionary(Of String, String())
    Private Shared mWallets As Dictionary(Of String, String())    ' UserPayNo: no, balance
    ' ReCheckId: id, OrderNo, UserPayNo, amount, PayType, state (P pending, D done, R refunded)
    Private Shared ReadOnly mOrders As New Dictionary(Of String, String())
    Private Shared miSeq As Integer

    Public ReadOnly Property Prefix As String Implements IHttpStub.Prefix
        Get
            Return "/mpay/"
        End Get
    End Property

    Public Function Handle(pReq As StubRequest, ByRef piStatus As Integer, ByRef psContentType As String) As String Implements IHttpStub.Handle
        psContentType = "text/plain; charset=utf-8"
        SyncLock mLock
            If mMerchants Is Nothing Then
                mMerchants = Seed.Table("MPAY_MERCHANTS")
                mTickets = Seed.Table("MPAY_TICKETS")
                mWallets = Seed.Table("MPAY_WALLETS")
            End If
            Dim lOuter As JObject = JObject.Parse(HttpUtility.ParseQueryString(pReq.Body)("hxData"))
            Dim lM As String() = Nothing
            If Not mMerchants.TryGetValue(CStr(lOuter("Config")), lM) Then Return Wrap(Nothing, "E100", Nothing)
            Dim lsSecure As String = CStr(lOuter("SecureData"))
            If Sha(lsSecure).ToLower <> CStr(lOuter("CheckMacValue")) Then Return Wrap(lM, "E150", Result("0000", "E150", "CheckMacValue error"))
            Dim lIn As JObject = JObject.Parse(Aes(lM, lsSecure, False))
            Dim lsPayNo As String = CStr(lIn("UserPayNo")), lsAmt As String = CStr(lIn("Amount"))
            Dim lT As String() = Nothing
            mTickets.TryGetValue(lsPayNo, lT)
            Select Case pReq.Path.ToLower
                Case "api/order.ashx"
                    Select Case CStr(lIn("PayType"))
                        Case "MOHISTB"
                            Return Wrap(lM, "0000", TicketQuery(lT, CStr(lIn("ProductName")) = "票券銷售"))
                        Case "Auto"
                            Dim lW As String() = Nothing
                            If Not mWallets.TryGetValue(lsPayNo, lW) Then Return Wrap(lM, "0000", Result("0000", "E011", "payment code not found"))
                            Dim lO As String() = Order(lIn, "Auto")
                            If lO(5) = "N" Then Return Wrap(lM, "0000", Pending(lO, "waiting for confirmation"))
                            If CDec(lW(1)) < CDec(lO(3)) Then Return Wrap(lM, "0000", Result("0000", "E009", "balance not enough"))
                            lW(1) = CStr(CDec(lW(1)) - CDec(lO(3)))
                            Return Wrap(lM, "0000", Done(lO, Nothing))
                        Case Else
                            Dim lO As String() = Order(lIn, "MOHIST")
                            If lO(5) = "N" Then
                                Dim lsErr As String = If(lT Is Nothing, "E011ticket not found", If(lT(6) = "U", "E009ticket used up", If(lT(6) <> "S", "E011ticket not sold", "")))
                                If lsErr <> "" Then
                                    ' Every ticket order reply carries both detail texts, empty ones on refusal.
                                    Dim lErr As JObject = Result("0000", lsErr.Substring(0, 4), lsErr.Substring(4))
                                    lErr("TickProdDetail") = "{}"
                                    lErr("TickInfoDetail") = "{}"
                                    Return Wrap(lM, "0000", lErr)
                                End If
                                If lT(12) = "Y" Then Return Wrap(lM, "0000", Pending(lO, "ship first then confirm", lT))
                            End If
                            lT(6) = "U"
                            Return Wrap(lM, "0000", Done(lO, lT))
                    End Select
                Case "api/refund.ashx"
                    Dim lO As String() = Nothing
                    If Not mOrders.TryGetValue(CStr(lIn("ReCheckId")), lO) OrElse lO(1) <> CStr(lIn("OrderNo")) OrElse lO(2) <> lsPayNo Then
                        Return Wrap(lM, "0000", Result("0000", "E012", "original order not found"))
                    End If
                    If lO(5) <> "D" Then Return Wrap(lM, "0000", Result("0000", "E013", "order not refundable"))
                    If CDec(lsAmt) <> CDec(lO(3)) Then Return Wrap(lM, "0000", Result("0000", "E014", "amount differs from order"))
                    lO(5) = "R"
                    If lT IsNot Nothing Then lT(6) = "S" Else mWallets(lsPayNo)(1) = CStr(CDec(mWallets(lsPayNo)(1)) + CDec(lsAmt))
                    miSeq += 1
                    Dim lR As JObject = Result("0000", "0000", "refunded")
                    lR("RefundId") = "RF" & miSeq.ToString("0000")
                    Return Wrap(lM, "0000", lR)
            End Select
            piStatus = 404
            Return "no such service"
        End SyncLock
    End Function

    ''' <summary>
    ''' HIQT ticket query. Sale: an unsold ticket answers 0000 with its details. Use: a sold one
    ''' answers E024 with its details, an unsold one 0000 (nothing to use), a used one E025.
    ''' </summary>
    Private Shared Function TicketQuery(pT As String(), pbSale As Boolean) As JObject
        If pT Is Nothing Then Return Result("0000", "E011", "ticket not found", "查無票券")
        Dim lsState As String = If(pT(6) = "N", "未售出", If(pT(6) = "S", "已售出", "已使用"))
        If pbSale Then
            If pT(6) <> "N" Then Return Result("0000", "E011", "ticket not for sale", lsState)
            Dim lR As JObject = Result("0000", "0000", "OK", lsState)
            lR("TickInfoDetail") = New JObject From {{"TickUnitAmt", pT(3)}, {"TickNo", pT(1)}, {"TickOrigNo", pT(4)}, {"TickOrigInv", pT(5)}, {"TickProdName", pT(2)}}.ToString(Formatting.None)
            Return lR
        End If
        If pT(6) = "N" Then Return Result("0000", "0000", "OK", lsState)
        If pT(6) = "U" Then Return Result("0000", "E025", "nothing left to use", lsState)
        Dim lU As JObject = Result("0000", "E024", "ticket info", lsState)
        Dim lPay As JObject = JObject.Parse(CStr(lU("PayInfo")))
        lPay("TickInfo")("TickUnitAmt") = pT(3)
        lPay("TickInfo")("TickNo") = pT(1)
        lPay("TickInfo")("ProdName") = pT(2)
        lU("PayInfo") = lPay.ToString(Formatting.None)
        lU("TickInfoDetail") = New JObject From {{"TickOrigNo", pT(4)}, {"TickOrigInv", pT(5)}}.ToString(Formatting.None)
        Return lU
    End Function

    ''' <summary>The order of this request: a new one without ReCheckId, else the pending one it confirms.</summary>
    Private Shared Function Order(pIn As JObject, psPayType As String) As String()
        Dim lO As String() = Nothing
        If mOrders.TryGetValue(CStr(pIn("ReCheckId")), lO) AndAlso lO(5) = "P" AndAlso lO(1) = CStr(pIn("OrderNo")) Then Return lO
        miSeq += 1
        Return {"RC" & miSeq.ToString("0000"), CStr(pIn("OrderNo")), CStr(pIn("UserPayNo")), CStr(pIn("Amount")), psPayType, "N"}
    End Function

    Private Shared Function Pending(pO As String(), psDesc As String, Optional pT As String() = Nothing) As JObject
        Dim lR As JObject = Done(pO, pT)
        pO(5) = "P"
        lR("BoxStatus") = "0001"
        lR("ReturnStatus") = "0002"
        lR("ReturnDesc") = psDesc
        Return lR
    End Function

    Private Shared Function Done(pO As String(), pT As String()) As JObject
        pO(5) = "D"
        mOrders(pO(0)) = pO
        Dim lR As JObject = Result("0000", "0000", "OK")
        Dim ldDis As Decimal = If(pT Is Nothing, 0D, Math.Min(CDec(pT(3)), CDec(pO(3))))
        lR("ReCheckId") = pO(0)
        lR("TotalAmt") = pO(3)
        lR("RealAmt") = CStr(CDec(pO(3)) - ldDis)
        lR("DisAmt") = CStr(ldDis)
        lR("ReMark") = ""
        lR("PayType") = pO(4)
        lR("ProdClassNo") = If(pT Is Nothing, "", pT(7))
        If pT IsNot Nothing Then
            lR("TickProdDetail") = New JObject From {{"TickProdTax", pT(8)}, {"TickProdCost", pT(9)}, {"TickProdOffset", pT(10)}}.ToString(Formatting.None)
            lR("TickInfoDetail") = New JObject From {{"TickDisPeriodEnd", pT(11)}}.ToString(Formatting.None)
        End If
        Return lR
    End Function

    Private Shared Function Result(psBox As String, psStatus As String, psDesc As String, Optional psTickStatus As String = Nothing) As JObject
        Dim lR As New JObject From {{"BoxStatus", psBox}, {"BoxDesc", ""}, {"ReturnStatus", psStatus}, {"ReturnDesc", psDesc}}
        If psTickStatus IsNot Nothing Then lR("PayInfo") = New JObject From {{"TickInfo", New JObject From {{"TickStatus", psTickStatus}}}}.ToString(Formatting.None)
        Return lR
    End Function

    ''' <summary>The reply: hxData= and the URL-encoded outer JSON with the inner one encrypted.</summary>
    Private Shared Function Wrap(pM As String(), psCode As String, pInner As JObject) As String
        Dim lOuter As New JObject From {{"Code", psCode}, {"Msg", ""}}
        If pM IsNot Nothing AndAlso pInner IsNot Nothing Then
            lOuter("SecureData") = Aes(pM, pInner.ToString(Formatting.None), True)
            lOuter("CheckMacValue") = Sha(CStr(lOuter("SecureData"))).ToLower
        End If
        Return "hxData=" & HttpUtility.UrlEncode(lOuter.ToString(Formatting.None))
    End Function

    Private Shared Function Aes(pM As String(), psText As String, pbEncrypt As Boolean) As String
        Using lAes As System.Security.Cryptography.Aes = System.Security.Cryptography.Aes.Create
            lAes.Key = Encoding.UTF8.GetBytes(pM(1))
            lAes.IV = Encoding.UTF8.GetBytes(pM(2))
            If pbEncrypt Then
                Dim lbText As Byte() = Encoding.UTF8.GetBytes(psText)
                Return Convert.ToBase64String(lAes.CreateEncryptor.TransformFinalBlock(lbText, 0, lbText.Length))
            End If
            Dim lbData As Byte() = Convert.FromBase64String(psText)
            Return Encoding.UTF8.GetString(lAes.CreateDecryptor.TransformFinalBlock(lbData, 0, lbData.Length))
        End Using
    End Function

    Private Shared Function Sha(psText As String) As String
        Using lSha As SHA256 = SHA256.Create
            Return String.Concat(lSha.ComputeHash(Encoding.UTF8.GetBytes(psText)).Select(Function(b) b.ToString("x2")))
        End Using
    End Function
End Class
