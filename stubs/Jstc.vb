' Stands in for the JSTC sales make-up upload service that Call_JSTC posts to. Checks HASH_KEY
' (SHA-256 of the ten header fields), that API_TIME names the present moment, that the store
' belongs to the shop (seeded under [JSTC]) and that the payments add up to the sale; each store
' and ORDER_M is taken once.
Imports System.Security.Cryptography

Public Class JstcService
    Implements IHttpStub

    Private Shared mStores As New HashSet(Of String)
    Private Shared mUploads As New HashSet(Of String)

    Public Sub New()
        For Each lsLine As String In Seed.Lines("JSTC")   ' SHOP_ID,STORE_ID
            mStores.Add(lsLine)
        Next
    End Sub

    Public ReadOnly Property Prefix As String Implements IHttpStub.Prefix
        Get
            Return "/jstc/"
        End Get
    End Property

    Private Shared Function Reply(psRC As String, psRM As String) As String
        Return New JObject From {{"rcrm", New JObject From {{"RC", psRC}, {"RM", psRM}}}}.ToString(Newtonsoft.Json.Formatting.None)
    End Function

    Public Function Handle(pReq As StubRequest, ByRef piStatus As Integer, ByRef psContentType As String) As String Implements IHttpStub.Handle
        Dim b As JObject = JObject.Parse(pReq.Body)
        Dim liHash As Integer = pReq.Body.IndexOf(",""HASH_KEY""")
        If liHash < 0 Then Return Reply("0", "缺少HASH_KEY")
        Dim lsHash As String = BitConverter.ToString(SHA256.Create.ComputeHash(Encoding.UTF8.GetBytes(pReq.Body.Substring(0, liHash) & "}"))).Replace("-", "").ToLower
        If b.Value(Of String)("HASH_KEY") <> lsHash Then Return Reply("0", "HASH_KEY驗證失敗")
        Dim ldApi As DateTimeOffset
        If Not DateTimeOffset.TryParse(b.Value(Of String)("API_TIME"), ldApi) OrElse Math.Abs((ldApi - DateTimeOffset.UtcNow).TotalMinutes) > 10 Then
            Return Reply("0", "API_TIME錯誤")
        End If
        If Not mStores.Contains(b.Value(Of String)("SHOP_ID") & "," & b.Value(Of String)("STORE_ID")) Then Return Reply("0", "查無門市")
        Dim ldSale As Decimal = b("TC_Sales_Makeup_D").Sum(Function(d) d.Value(Of Decimal)("SALE_AMT"))
        Dim ldPaid As Decimal = b("TC_Sales_Makeup_P").Sum(Function(p) p.Value(Of Decimal)("AMOUNT"))
        If ldPaid <> ldSale Then Return Reply("0", "付款金額" & ldPaid & "與業績" & ldSale & "不符")
        SyncLock mUploads
            If Not mUploads.Add(b.Value(Of String)("STORE_ID") & "," & b.Value(Of String)("ORDER_M")) Then Return Reply("0", "重複上傳")
        End SyncLock
        Return Reply("1", "上傳成功 付款" & b("TC_Sales_Makeup_P").Count & "筆 合計" & ldPaid)
    End Function
End Class
