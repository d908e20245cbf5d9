' Stands in for the UPAY payment service (createPOSOrder, refundPOSOrder), called by class UPAY.
' Checks the "HmacSHA256 uid;1;hex" header with the [UPAY] settings of the shipped DRALETO.ini,
' pays from the wallets seeded under [UPAY] and refunds the orders it has made.
Imports System.Security.Cryptography

Public Class UpayService
    Implements IHttpStub

    ' The same values as [UPAY] SellerMemberUid, ContractNo and SecretKey in src/DRALETO.ini.
    Private Const Uid As String = "U00017"
    Private Const Contract As String = "CT2026001"
    Private Const SecretHex As String = "3f9a6c1e82d4b7055e1a9c3d7b2f4e6081a3c5e7f90b2d4f6a8c0e1b3d5f7092"

    Private Class Wallet
        Public Balance As Decimal, CarrierType As String, CarrierNo As String
    End Class
    Private Class Order
        Public OrderNo As String, Barcode As String, Amount As Decimal, Refunded As Decimal
    End Class

    Private Shared mWallets As New Dictionary(Of String, Wallet)
    Private Shared mOrders As New Dictionary(Of String, Order)
    Private Shared mMerchantNos As New HashSet(Of String)
    Private Shared mSeq As Integer = 0

    Public Sub New()
        ' barcode,balance,carrier type,carrier number
        For Each lsLine As String In Seed.Lines("UPAY")
            Dim f() As String = lsLine.Split(","c)
            mWallets(f(0)) = New Wallet With {.Balance = CDec(f(1)), .CarrierType = f(2), .CarrierNo = f(3)}
        Next
    End Sub

    Public ReadOnly Property Prefix As String Implements IHttpStub.Prefix
        Get
            Return "/upay/"
        End Get
    End Property

    Private Shared Function Reply(psCode As String, psMsg As String, Optional pData As JObject = Nothing) As String
        Dim lReply As New JObject From {{"returnCode", psCode}, {"returnMsg", psMsg}}
        If pData IsNot Nothing Then lReply("data") = pData
        Return lReply.ToString(Newtonsoft.Json.Formatting.None)
    End Function

    Public Function Handle(pReq As StubRequest, ByRef piStatus As Integer, ByRef psContentType As String) As String Implements IHttpStub.Handle
        Dim lsAuth() As String = (If(pReq.Headers("Authorization"), "") & ";;").Split(";"c)
        Dim lKey() As Byte = Enumerable.Range(0, SecretHex.Length \ 2).Select(Function(i) Convert.ToByte(SecretHex.Substring(i * 2, 2), 16)).ToArray
        Dim lsMac As String = BitConverter.ToString(New HMACSHA256(lKey).ComputeHash(Encoding.UTF8.GetBytes(pReq.Body))).Replace("-", "").ToLower
        If lsAuth(0) <> "HmacSHA256 " & Uid OrElse lsAuth(2) <> lsMac Then
            piStatus = 401
            Return Reply("90001", "簽章驗證失敗")
        End If
        Dim lBody As JObject = JObject.Parse(pReq.Body)
        SyncLock mOrders
            Select Case pReq.Path
                Case "createPOSOrder"
                    Dim lOrd As JObject = lBody("order")
                    Dim lsMerchantNo As String = lOrd("merchantOrderNo")
                    Dim ldAmount As Decimal = lOrd("orderAmount")
                    Dim lWallet As Wallet = Nothing
                    If lOrd.Value(Of String)("contractNo") <> Contract Then Return Reply("10004", "合約編號錯誤")
                    If mMerchantNos.Contains(lsMerchantNo) Then Return Reply("10003", "訂單編號""" & lsMerchantNo & """重複")
                    If Not mWallets.TryGetValue(lOrd.Value(Of String)("paymentBarCode"), lWallet) Then Return Reply("10001", "付款條碼無效")
                    If lWallet.Balance < ldAmount Then Return Reply("10002", "餘額不足")
                    lWallet.Balance -= ldAmount
                    mSeq += 1
                    Dim lOrder As New Order With {.OrderNo = "UO" & mSeq.ToString("000000"), .Barcode = lOrd("paymentBarCode"), .Amount = ldAmount}
                    mOrders(lOrder.OrderNo) = lOrder
                    mMerchantNos.Add(lsMerchantNo)
                    Dim lData As New JObject From {{"merchantOrderNo", lsMerchantNo}, {"orderNo", lOrder.OrderNo}, {"orderStatus", "PAID"},
                                                   {"orderAmount", ldAmount}, {"paymentAmount", ldAmount}}
                    If lWallet.CarrierType <> "" Then
                        lData("einvoiceCarrier") = New JObject From {{"einvoiceCarrierType", lWallet.CarrierType},
                            {"einvoiceCarrierNo", lWallet.CarrierNo}, {"dntFlag", "N"}, {"dntNo", ""}}
                    End If
                    Return Reply("00000", "交易成功", lData)
                Case "refundPOSOrder"
                    Dim lOrder As Order = Nothing
                    Dim ldAmount As Decimal = lBody("refundAmount")
                    If lBody.Value(Of String)("contractNo") <> Contract Then Return Reply("10004", "合約編號錯誤")
                    If Not mOrders.TryGetValue(lBody.Value(Of String)("orderNo"), lOrder) Then Return Reply("20001", "查無訂單")
                    If ldAmount <= 0 OrElse lOrder.Refunded + ldAmount > lOrder.Amount Then Return Reply("20002", "退款金額超過可退金額")
                    lOrder.Refunded += ldAmount
                    mWallets(lOrder.Barcode).Balance += ldAmount
                    mSeq += 1
                    Return Reply("00000", "退款成功", New JObject From {{"orderNo", lOrder.OrderNo},
                        {"orderStatus", If(lOrder.Refunded = lOrder.Amount, "REFUNDED", "PARTIAL_REFUNDED")},
                        {"refundPaymentNo", "UR" & mSeq.ToString("000000")}, {"refundPaymentStatus", "SUCCESS"}})
            End Select
        End SyncLock
        piStatus = 404
        Return Reply("40400", "no such API")
    End Function
End Class
