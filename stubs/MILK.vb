' Stands in for the MILK member service (class MILK): the OAuth token, member search, coupon
' redemption and order upload. Request and reply "data" are AES-CBC (PKCS7) in Base64 with
' [MILK] Hash_Key and Hash_IV; calls carry "Authorization: Bearer <token>".
Imports System.Security.Cryptography

Public Class MILK
    Implements IHttpStub
    ' The values shipped in DRALETO.ini [MILK].
    Private Const ClientID As String = "milk-client-01", ClientSecret As String = "milk-secret-01"
    Private Const HashKey As String = "MilkHashKey16By!", HashIV As String = "MilkHashIV16Byt!"

    Private Shared ReadOnly mLock As New Object
    ' uuid|full_name|membership_number|cell_phone|country_code|email|gender|birthday|zip|country|district|address|points
    Private Shared ReadOnly mMembers As List(Of String()) = Seed.Lines("MILK_MEMBER").Select(Function(s) s.Split("|"c)).ToList
    ' code|cell_phone|name|coupon_type|discount_rate|trust_amount|discount_string, then the order it was redeemed for
    Private Shared ReadOnly mCoupons As List(Of String()) = Seed.Lines("MILK_COUPON").Select(Function(s) (s & "|").Split("|"c)).ToList
    Private Shared ReadOnly mTokens As New HashSet(Of String)
    Private Shared ReadOnly mOrders As New HashSet(Of String)

    Public ReadOnly Property Prefix As String Implements IHttpStub.Prefix
        Get
            Return "/milk/"
        End Get
    End Property

    Public Function Handle(pReq As StubRequest, ByRef piStatus As Integer, ByRef psContentType As String) As String Implements IHttpStub.Handle
        Dim p As JObject = JObject.Parse(pReq.Body)
        If pReq.Path = "auth/oauth/token" Then
            If CStr(p("grant_type")) <> "client_credentials" OrElse CStr(p("client_id")) <> ClientID OrElse CStr(p("client_secret")) <> ClientSecret Then
                piStatus = 401
                Return New JObject From {{"error", "invalid_client"}, {"error_description", "Client authentication failed"}}.ToString
            End If
            Dim lsToken As String = "mk" & Guid.NewGuid.ToString("N")
            SyncLock mLock
                mTokens.Add(lsToken)
            End SyncLock
            ' Tokens issued here stay valid for as long as the process runs, because nothing ever
            ' removes them from mTokens, although the reply states expires_in 3600, which OAuth
            ' 2.0 defines as the token's lifetime in seconds.
            Return New JObject From {{"token_type", "Bearer"}, {"expires_in", "3600"}, {"access_token", lsToken}}.ToString
        End If
        Dim lsAuth As String = If(pReq.Headers("Authorization"), "")
        SyncLock mLock
            If Not lsAuth.StartsWith("Bearer ") OrElse Not mTokens.Contains(lsAuth.Substring(7)) Then Return Fail(piStatus, 401, "Unauthenticated")
            Dim d As JObject
            Try
                d = JObject.Parse(Aes(CStr(p("data")), False))
            Catch ex As Exception
                Return Fail(piStatus, 400, "data無法解密")
            End Try
            Select Case pReq.Path
                Case "api/v1/members/search"
                    Dim liCol As Integer = Array.IndexOf({"uuid", "", "membership_number", "cell_phone"}, CStr(d("account_type")))
                    If liCol < 0 Then Return Fail(piStatus, 422, "account_type錯誤")
                    Dim lM As String() = mMembers.FirstOrDefault(Function(m) m(liCol) = CStr(d("account_value")) AndAlso (liCol <> 3 OrElse m(4) = CStr(d("country_code"))))
                    If lM Is Nothing Then Return Fail(piStatus, 404, "查無會員")
                    Return Ok(New JObject From {{"uuid", lM(0)}, {"full_name", lM(1)}, {"membership_number", lM(2)}, {"cell_phone_verified", "Y"},
                        {"email", lM(5)}, {"country_code", lM(4)}, {"cell_phone", lM(3)}, {"gender", lM(6)}, {"birthday", lM(7)}, {"zip", lM(8)},
                        {"country", lM(9)}, {"district", lM(10)}, {"address", lM(11)}, {"document_type", ""}, {"document_number", ""},
                        {"issue_date", ""}, {"issue_place", ""}, {"point_balance", CInt(lM(12))}, {"next_expiry_point", CInt(lM(12))},
                        {"next_expiry_date", Now.Year & "-12-31"}})
                Case "api/v1/members/coupons/redeem"
                    If CStr(d("store_code")) = "" OrElse CStr(d("merchant_order_number")) = "" Then Return Fail(piStatus, 422, "缺少門市或訂單編號")
                    Dim lC As String() = mCoupons.FirstOrDefault(Function(c) c(0) = CStr(d("code")) AndAlso c(1) = CStr(d("cell_phone")))
                    If lC Is Nothing Then Return Fail(piStatus, 404, "查無優惠券")
                    If lC(7) <> "" Then Return Fail(piStatus, 422, "優惠券已使用")
                    lC(7) = CStr(d("merchant_order_number"))
                    Return Ok(New JObject From {{"code", lC(0)}, {"name", lC(2)}, {"coupon_type", lC(3)}, {"redeemed_at", Format(Now, "yyyy-MM-dd")},
                        {"discount_rate", lC(4)}, {"trust_amount", lC(5)}, {"discount_string", lC(6)}})
                Case "api/v1/orders/store"
                    Dim lM As String() = mMembers.FirstOrDefault(Function(m) m(3) = CStr(d("cell_phone")))
                    If lM Is Nothing Then Return Fail(piStatus, 404, "查無會員")
                    Dim lsOrder As String = CStr(d("merchant_order_number"))
                    If mOrders.Contains(lsOrder) Then Return Fail(piStatus, 409, "訂單重複")
                    If d("items").Sum(Function(i) CDec(i("price")) * CDec(i("qty"))) <> CDec(d("amount_total")) Then Return Fail(piStatus, 422, "商品金額合計不符")
                    mOrders.Add(lsOrder)
                    ' One point for every 100 of the net amount.
                    Dim liPoints As Integer = CInt(Int(CDec(d("net_amount_total")) / 100))
                    lM(12) = CStr(CInt(lM(12)) + liPoints)
                    Dim lPoints As New JArray
                    If liPoints > 0 Then lPoints.Add(New JObject From {{"promotion_uuid", "base-earn"}, {"catalog_name", "消費累點"}, {"transaction_type", "earn"}, {"point", liPoints}})
                    Return Ok(New JObject From {{"order_number", "MO-" & lsOrder}, {"merchant_order_number", lsOrder}, {"amount_total", CStr(d("amount_total"))},
                        {"post_point_balance", lM(12)}, {"point_total", liPoints}, {"order_point_details", lPoints},
                        {"order_coupon_details", New JArray(mCoupons.Where(Function(c) c(7) = lsOrder).Select(Function(c) New JObject From {
                            {"promotion_uuid", c(0)}, {"catalog_name", c(2)}, {"transaction_type", "redeem"}, {"qty", 1}}))}})
            End Select
        End SyncLock
        Return Fail(piStatus, 404, "查無此服務")
    End Function

    Private Shared Function Ok(pData As JObject) As String
        Return New JObject From {{"status", True}, {"code", "200"}, {"message", "OK"}, {"errs", ""}, {"data", Aes(pData.ToString, True)}}.ToString
    End Function

    Private Shared Function Fail(ByRef piStatus As Integer, piCode As Integer, psMessage As String) As String
        piStatus = piCode
        Return New JObject From {{"status", False}, {"code", CStr(piCode)}, {"message", psMessage}, {"errs", ""}}.ToString
    End Function

    Private Shared Function Aes(psText As String, pbEncrypt As Boolean) As String
        Using lAes As New RijndaelManaged With {.Key = Encoding.UTF8.GetBytes(HashKey), .IV = Encoding.UTF8.GetBytes(HashIV), .Mode = CipherMode.CBC, .Padding = PaddingMode.PKCS7}
            If pbEncrypt Then
                Dim lbIn() As Byte = Encoding.UTF8.GetBytes(psText)
                Return Convert.ToBase64String(lAes.CreateEncryptor.TransformFinalBlock(lbIn, 0, lbIn.Length))
            End If
            Dim lbData() As Byte = Convert.FromBase64String(psText)
            Return Encoding.UTF8.GetString(lAes.CreateDecryptor.TransformFinalBlock(lbData, 0, lbData.Length))
        End Using
    End Function
End Class
