' Stands in for the TurnCloud CRM member service (Call_TurnClound, class TurnClound): member and
' bonus query, sales that earn and spend bonus, and returns. Each body carries the static
' [TC_CRM] Sign and the unit, store, tenant and head-office codes.
Public Class TCCM
    Implements IHttpStub
    ' The values shipped in DRALETO.ini [TC_CRM].
    Private Const Sign As String = "tccm-static-sign-01", Unit As String = "OU01", Store As String = "TS001", Tenant As String = "TN01", HqId As String = "HQ01"

    Private Shared ReadOnly mLock As New Object
    ' CardNo (empty: no card)|MemberCellPhone|MemberName|bonus|GiftEventRuleItemId
    Private Shared ReadOnly mMembers As List(Of String()) = Seed.Lines("TCCM_MEMBER").Select(Function(s) s.Split("|"c)).ToList
    ' Sales by serial number: card, bonus earned, bonus spent, returned (Y/N).
    Private Shared ReadOnly mSales As New Dictionary(Of String, String())

    Public ReadOnly Property Prefix As String Implements IHttpStub.Prefix
        Get
            Return "/tccm/"
        End Get
    End Property

    Public Function Handle(pReq As StubRequest, ByRef piStatus As Integer, ByRef psContentType As String) As String Implements IHttpStub.Handle
        Dim p As JObject = JObject.Parse(pReq.Body)
        If CStr(p("Sign")) <> Sign OrElse CStr(p("HqId")) <> HqId Then Return Answer("401", "簽章錯誤")
        If CStr(p("OperationUnitCode")) <> Unit OrElse CStr(p("StoreCode")) <> Store OrElse CStr(p("TenantCode")) <> Tenant Then Return Answer("402", "營運單位或門市錯誤")
        Dim lsCard As String = CStr(p("CardNo"))
        SyncLock mLock
            Dim lM As String() = mMembers.FirstOrDefault(Function(m) If(lsCard = "", m(1) = CStr(p("MemberCellPhone")), m(0) = lsCard))
            If lM Is Nothing Then Return Answer("101", "查無會員")
            Select Case pReq.Path.Substring(pReq.Path.IndexOf("/"c) + 1)
                Case "GetMemberInfo"
                    Dim lO As JObject = JObject.Parse(Answer("000", "查詢成功"))
                    lO("body") = New JObject From {{"MemberName", lM(2)}, {"MemberCellPhone", lM(1)}, {"Cards", If(lM(0) = "", New JArray, New JArray(New JObject From {{"CardNo", lM(0)}}))},
                        {"Bonus", New JArray(New JObject From {{"BonusAmount", CInt(lM(3))}, {"InfoPaymentRule", New JArray(New JObject From {{"GiftEventRuleItemId", lM(4)}})}})}}
                    Return lO.ToString
                Case "Trade"
                    Dim lsSerial As String = CStr(p("TransactionSerialNo"))
                    If mSales.ContainsKey(lsSerial) Then Return Answer("202", "交易序號重複")
                    Dim liItems As Integer = p("Item").Sum(Function(i) CInt(i("ProductNumber")))
                    If liItems <= 0 Then Return Answer("203", "交易無商品")
                    Dim liSpent As Integer = 0
                    For Each lPay As JToken In p("PaymentTools").Where(Function(t) CStr(t("PaymentCode")) = "P1")
                        If CStr(lPay("GiftEventRuleItemId")) <> lM(4) Then Return Answer("204", "折抵規則錯誤")
                        liSpent += CInt(lPay("PaymentBonus"))
                    Next
                    If liSpent > CInt(lM(3)) Then Return Answer("201", "點數不足")
                    ' One bonus point for every 100 of the invoice amount.
                    Dim liEarned As Integer = CInt(Int(CDec(p("InvoiceAmount")) / 100))
                    lM(3) = CStr(CInt(lM(3)) - liSpent + liEarned)
                    mSales(lsSerial) = {lM(0), CStr(liEarned), CStr(liSpent), "N"}
                    Return Answer("000", "交易成功:商品" & liItems & "件/折抵" & liSpent & "點/累積" & liEarned & "點/餘額" & lM(3) & "點")
                Case "Return"
                    Dim lSale As String() = Nothing
                    If Not mSales.TryGetValue(CStr(p("TransactionSerialNo")), lSale) OrElse lSale(0) <> lM(0) Then Return Answer("301", "查無原交易")
                    If lSale(3) = "Y" Then Return Answer("302", "交易已退貨")
                    lSale(3) = "Y"
                    lM(3) = CStr(CInt(lM(3)) - CInt(lSale(1)) + CInt(lSale(2)))
                    Return Answer("000", "退貨成功:扣回" & lSale(1) & "點/退還" & lSale(2) & "點/餘額" & lM(3) & "點")
            End Select
        End SyncLock
        Return Answer("404", "查無此服務")
    End Function

    Private Shared Function Answer(psCode As String, psMessage As String) As String
        Return New JObject From {{"isSuccess", psCode = "000"}, {"code", psCode}, {"message", psMessage}}.ToString
    End Function
End Class
