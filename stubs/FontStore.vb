' Stands in for the FONT ticket platform's store API that Call_Font posts JSON to at
' [Font] WebUrl + "api/fontrip/1/store/" + storeLogin, storeDeviceRegister,
' storeProductOrderQueryV2, storeProductOrderRedeemV2 or storeProductOrderReport.
Imports Newtonsoft.Json

Public Class FontStore
    Implements IHttpStub

    Private Const PageSize As Integer = 10
    Private Shared ReadOnly mLock As New Object
    Private Shared mAccounts As Dictionary(Of String, String())  ' accountCode: code, username, password, key, secret
    ' redeemCode: code, productId, specId, bookingId, orderId, name, specName, legacyId, number, quantity, expiry, mode
    Private Shared mOrders As Dictionary(Of String, String())
    Private Shared ReadOnly mTokens As New Dictionary(Of String, String())    ' accessToken: account, yyyyMMdd
    Private Shared ReadOnly mDevices As New HashSet(Of String)                 ' account|deviceId
    Private Shared ReadOnly mRedeems As New List(Of String())                  ' account, redeemCode, yyyy-MM-dd, deviceId

    Public ReadOnly Property Prefix As String Implements IHttpStub.Prefix
        Get
            Return "/font/"
        End Get
    End Property

    Public Function Handle(pReq As StubRequest, ByRef piStatus As Integer, ByRef psContentType As String) As String Implements IHttpStub.Handle
        SyncLock mLock
            If mAccounts Is Nothing Then
                mAccounts = Seed.Table("FONT_ACCOUNTS")
                mOrders = Seed.Table("FONT_ORDERS")
            End If
            Dim lsEp As String = pReq.Path.ToLower.Replace("api/fontrip/1/store/", "")
            Dim lBody As JObject = JObject.Parse(pReq.Body)
            Dim lR As JObject = CType(lBody("request"), JObject)
            Dim lA As String() = Nothing
            If Not mAccounts.TryGetValue(CStr(lR("accountCode")), lA) Then Return Reply("1001", "account not found")
            If pReq.Headers("key") <> lA(3) OrElse pReq.Headers("secret") <> lA(4) Then Return Reply("1002", "key or secret error")
            Dim lsToday As String = Date.Today.ToString("yyyyMMdd")
            If lsEp = "storelogin" OrElse lsEp = "storedeviceregister" Then
                If CStr(lR("username")) <> lA(1) OrElse CStr(lR("password")) <> lA(2) Then Return Reply("1003", "username or password error")
                If lsEp = "storedeviceregister" Then
                    mDevices.Add(lA(0) & "|" & CStr(lR("deviceId")))
                    Return Reply("0000", "device " & CStr(lR("deviceId")) & " registered")
                End If
                Dim lsToken As String = Guid.NewGuid.ToString("N")
                mTokens(lsToken) = {lA(0), lsToday}
                Return Reply("0000", "OK", New JObject From {{"accessToken", lsToken}})
            End If
            Dim lT As String() = Nothing
            If Not mTokens.TryGetValue(If(CStr(lR("accessToken")), ""), lT) OrElse lT(0) <> lA(0) OrElse lT(1) <> lsToday Then Return Reply("1004", "accessToken invalid")
            Dim lsDevice As String = CStr(lBody("basic")("deviceId"))
            Select Case lsEp
                Case "storeproductorderqueryv2", "storeproductorderredeemv2"
                    Dim lO As String() = Nothing
                    If Not mOrders.TryGetValue(If(CStr(lR("redeemCode")), ""), lO) Then Return Reply("2001", "redeemCode not found")
                    Dim liLeft As Integer = CInt(lO(9)) - mRedeems.Where(Function(r) r(1) = lO(0)).Count
                    If liLeft <= 0 Then Return Reply("2002", "no quantity left to redeem")
                    If lsEp.Contains("query") Then
                        Dim lItem As New JObject From {{"redeemMode", lO(11)}, {"productId", lO(1)}, {"productSpecId", lO(2)}, {"bookingOrderId", lO(3)},
                            {"productOrderId", lO(4)}, {"availableQuantity", liLeft}, {"expiredDate", lO(10)}, {"productName", lO(5)},
                            {"productSpecName", lO(6)}, {"specLegacyId", lO(7)}, {"productNumber", lO(8)}}
                        Return Reply("0000", "OK", New JObject From {{"availableRedeemDataList", New JArray(lItem)}})
                    End If
                    If Not mDevices.Contains(lA(0) & "|" & lsDevice) Then Return Reply("3001", "device " & lsDevice & " not registered")
                    If CStr(lR("productOrderId")) <> lO(4) OrElse CStr(lR("productSpecId")) <> lO(2) Then Return Reply("2003", "order data mismatch")
                    If CStr(lR("redeemQuantity")) <> "1" Then Return Reply("2004", "redeemQuantity must be 1")
                    mRedeems.Add({lA(0), lO(0), Date.Today.ToString("yyyy-MM-dd"), lsDevice})
                    Return Reply("0000", "OK", New JObject From {{"redeemCode", lO(0)}, {"specLegacyId", lO(7)}, {"redeemSucessCount", 1}, {"productId", lO(1)}})
                Case "storeproductorderreport"
                    Dim ldDay As Date
                    If Not Date.TryParse(CStr(lR("queryDate")), ldDay) Then Return Reply("2005", "queryDate required")
                    Dim liOffset As Integer = CInt(Val(CStr(lR("offset"))))
                    Dim lRows = mRedeems.Where(Function(r) r(0) = lA(0) AndAlso r(2) = ldDay.ToString("yyyy-MM-dd")).ToList
                    Dim lList As New JArray
                    For Each lRow As String() In lRows.Skip(liOffset).Take(PageSize)
                        Dim lO As String() = mOrders(lRow(1))
                        lList.Add(New JObject From {{"productId", lO(1)}, {"productOrderNo", lO(4)}, {"productName", lO(5)}, {"productSpecName", lO(6)},
                                  {"specLegacyId", lO(7)}, {"productNumber", lO(8)}, {"useDate", lRow(2)}, {"deviceId", lRow(3)}})
                    Next
                    Return Reply("0000", "total " & lRows.Count & " from " & liOffset, New JObject From {{"productOrderList", lList}})
            End Select
            piStatus = 404
            Return "no such service"
        End SyncLock
    End Function

    Private Shared Function Reply(psCode As String, psMsg As String, Optional pResult As JObject = Nothing) As String
        Dim lR As New JObject From {{"response", New JObject From {{"errorCode", psCode}, {"msg", psMsg}, {"success", psCode = "0000"}}}}
        If pResult IsNot Nothing Then lR("result") = pResult
        Return lR.ToString(Formatting.None)
    End Function
End Class
