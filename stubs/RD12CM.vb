' Stands in for the 12CM member card service: members and points ([12CM] WebUrl, Token), the
' voucher gateway ([12CM] TKWebUrl, TKToken) and the voucher sender ([12CM] ESWebUrl, SecretES).
Public Class Cm12Stub
    Implements IHttpStub

    ' Shipped ini values: [12CM] Token, TKToken, SecretES, StoreID, POSID.
    Private Const Token As String = "MpsToken0425", TKToken As String = "TkToken0425", SecretES As String = "EsSecret0425"
    Private Const StoreID As String = "STORE01", POSID As String = "POS01"
    Private Shared mLock As New Object
    ''' <summary>phone -> user_name, member_card_name, points, total_amount, status.</summary>
    Private Shared mMembers As Dictionary(Of String, String())
    ''' <summary>batch_token -> batch_uuid, phone, vouchers.</summary>
    Private Shared mBatches As Dictionary(Of String, String())
    ''' <summary>voucher_hash_id -> phone, term_id, redeem_type, quantity, redeemed quantity.</summary>
    Private Shared mVouchers As New Dictionary(Of String, String())
    Private Shared mCredits As Dictionary(Of String, String)
    ''' <summary>amount_id -> phone, points given.</summary>
    Private Shared mAmounts As New Dictionary(Of String, String())
    Private Shared miSeq As Integer

    Public ReadOnly Property Prefix As String Implements IHttpStub.Prefix
        Get
            Return "/12cm/"
        End Get
    End Property

    Public Function Handle(pReq As StubRequest, ByRef piStatus As Integer, ByRef psContentType As String) As String Implements IHttpStub.Handle
        SyncLock mLock
            If mMembers Is Nothing Then Load()
            Dim lsBase As String = pReq.Path.Split("/"c)(0), lsPath As String = pReq.Path.Substring(lsBase.Length + 1)
            Dim lsWant As String = If(lsBase = "mps", Token, If(lsBase = "tk", TKToken, SecretES))
            If pReq.Headers("Authorization") <> "Bearer " & lsWant Then
                piStatus = 401
                Return If(lsBase = "tk", TkReply(False, "unauthorized"), Msg("unauthorized"))
            End If
            Dim lBody As JObject = If(pReq.Method = "POST", JObject.Parse(pReq.Body), Nothing)
            If lsBase = "mps" Then
                Dim lsPhone As String = If(lBody Is Nothing, pReq.Query("phone"), CStr(lBody("data")(0)("phone_number")))
                If lBody IsNot Nothing AndAlso CStr(lBody("data")(0)("store_open_id")) <> StoreID Then piStatus = 403 : Return Msg("unknown store")
                If lsPath.StartsWith("api/web/amounts/") AndAlso pReq.Method = "DELETE" Then
                    Dim lsId As String = lsPath.Substring(16)
                    If Not mAmounts.ContainsKey(lsId) Then piStatus = 404 : Return New JObject From {{"success", False}, {"message", "amount " & lsId & " not found"}}.ToString(Newtonsoft.Json.Formatting.None)
                    Dim lGiven = mAmounts(lsId)
                    mAmounts.Remove(lsId)
                    mMembers(lGiven(0))(2) = CStr(CInt(mMembers(lGiven(0))(2)) - CInt(lGiven(1)))
                    Return New JObject From {{"success", True}, {"message", "amount " & lsId & " voided, " & lGiven(1) & " points taken back"}}.ToString(Newtonsoft.Json.Formatting.None)
                End If
                If lsPhone Is Nothing OrElse Not mMembers.ContainsKey(lsPhone) Then piStatus = 404 : Return Msg("member " & lsPhone & " not found")
                Dim lMember() As String = mMembers(lsPhone)
                Select Case lsPath
                    Case "api/pos/member"
                        Return New JObject From {{"data", New JObject From {{"member_infos", New JObject From {{"user_name", lMember(0)},
                            {"member_card_name", lMember(1)}, {"mps_card_points", lMember(2)}, {"total_amount", lMember(3)}, {"status", lMember(4)}}}}}}.ToString(Newtonsoft.Json.Formatting.None)
                    Case "api/pos/mps-card-send-point"
                        Dim lItem As JToken = lBody("data")(0)
                        Dim ldSum As Decimal = lItem("details").Sum(Function(d) CDec(d("unit_price")) * CDec(d("quantity")))
                        If ldSum <> CDec(lItem("amount")) Then piStatus = 422 : Return Msg("amount " & CStr(lItem("amount")) & " differs from details " & ldSum)
                        Dim liPoint As Integer = CInt(Math.Floor(ldSum / 10))   ' one point per 10 dollars
                        lMember(2) = CStr(CInt(lMember(2)) + liPoint)
                        miSeq += 1
                        Dim lsId As String = "A" & miSeq
                        mAmounts(lsId) = {lsPhone, CStr(liPoint)}
                        Return New JObject From {{"data", New JObject From {{"message", "point sent successfully"}, {"point", CStr(liPoint)},
                            {"amount", CStr(lItem("amount"))}, {"amount_id", lsId}}}}.ToString(Newtonsoft.Json.Formatting.None)
                    Case "api/pos/mps-card-deduct-point"
                        Dim liPoint As Integer = CInt(lBody("data")(0)("point"))
                        If liPoint > CInt(lMember(2)) Then piStatus = 422 : Return Msg("not enough points: " & lMember(2))
                        lMember(2) = CStr(CInt(lMember(2)) - liPoint)
                        Return Msg("deducted " & liPoint & " points successfully, " & lMember(2) & " left")
                End Select
            ElseIf lsBase = "tk" Then
                If CStr(lBody("store_open_id")) <> StoreID OrElse CStr(lBody("pos_mac_uid")) <> POSID Then Return TkReply(False, "unknown store or POS")
                Select Case lsPath
                    Case "pos_gateway/api/query-redeem-batch"
                        Dim lsToken As String = CStr(lBody("batch_token"))
                        If Not mBatches.ContainsKey(lsToken) Then Return TkReply(False, "batch " & lsToken & " not found")
                        Dim lReply As New JObject From {{"data", New JObject From {{"success", True}, {"message", ""}, {"batch_uuid", mBatches(lsToken)(0)}}}}
                        Return lReply.ToString(Newtonsoft.Json.Formatting.None)
                    Case "pos_gateway/api/execute-redeem-batch"
                        Dim lBatch = mBatches.Values.FirstOrDefault(Function(b) b(0) = CStr(lBody("batch_uuid")))
                        If lBatch Is Nothing Then Return TkReply(False, "batch " & CStr(lBody("batch_uuid")) & " not found")
                        If lBatch(2) = "" Then Return TkReply(False, "batch " & lBatch(0) & " already redeemed")
                        Dim lDetails As New JArray
                        For Each lsV In lBatch(2).Split("|"c)
                            Dim v = lsV.Split("@"c)
                            mVouchers(v(1)) = {lBatch(1), v(0), v(2), v(3), v(3)}
                            lDetails.Add(New JObject From {{"term_id", v(0)}, {"voucher_hash_id", v(1)}, {"redeem_type", v(2)}, {"redeem_quantity", v(3)},
                                                          {"name", ""}, {"coupon_type", ""}, {"type_name", ""}})
                        Next
                        lBatch(2) = ""
                        Return New JObject From {{"data", New JObject From {{"success", True}, {"message", ""}, {"details", lDetails}}}}.ToString(Newtonsoft.Json.Formatting.None)
                    Case "pos_gateway/api/reverse-redeem"
                        If lBody("phone_number") Is Nothing Then Return TkReply(False, "phone_number is required")
                        Dim lsHash As String = CStr(lBody("voucher_hash_id"))
                        If Not mVouchers.ContainsKey(lsHash) OrElse mVouchers(lsHash)(0) <> CStr(lBody("phone_number")) Then Return TkReply(False, "voucher " & lsHash & " not redeemed by this phone")
                        Dim lV = mVouchers(lsHash), liCount As Integer = CInt(lBody("deduct_count"))
                        If CStr(lBody("type")) <> lV(2) OrElse liCount > CInt(lV(4)) Then Return TkReply(False, "voucher " & lsHash & " has " & lV(4) & " of type " & lV(2) & " redeemed")
                        lV(4) = CStr(CInt(lV(4)) - liCount)
                        Return TkReply(True, "reversed " & liCount & " of " & lsHash & ", " & lV(4) & " still redeemed")
                End Select
            ElseIf lsBase = "es" Then
                Dim lsBranch As String = Uri.UnescapeDataString(lsPath)
                If Not mCredits.ContainsKey(lsBranch) Then piStatus = 404 : Return Msg("branch " & lsBranch & " not found")
                If lBody("phone_numbers") Is Nothing OrElse CStr(lBody("store_open_id")) <> StoreID Then piStatus = 422 : Return Msg("phone_numbers and store_open_id are required")
                Dim liSent As Integer = 0
                For Each lsPhone As String In lBody("phone_numbers").Select(Function(p) CStr(p))
                    If mMembers.ContainsKey(lsPhone) Then
                        mMembers(lsPhone)(3) = CStr(CInt(mMembers(lsPhone)(3)) + CInt(mCredits(lsBranch)))
                        liSent += 1
                    End If
                Next
                Return New JObject From {{"sent", liSent}}.ToString(Newtonsoft.Json.Formatting.None)
            End If
            piStatus = 404
            Return Msg("unknown path")
        End SyncLock
    End Function

    Private Shared Sub Load()
        mMembers = New Dictionary(Of String, String())
        For Each lsLine In Seed.Lines("12CM_MEMBERS")
            Dim a = lsLine.Split(","c)
            mMembers(a(0)) = a.Skip(1).ToArray
        Next
        mBatches = New Dictionary(Of String, String())
        For Each lsLine In Seed.Lines("12CM_BATCHES")
            Dim a = lsLine.Split(","c)
            mBatches(a(0)) = a.Skip(1).ToArray
        Next
        mCredits = Seed.Lines("12CM_ES").ToDictionary(Function(l) l.Split(","c)(0), Function(l) l.Split(","c)(1))
    End Sub

    Private Shared Function Msg(psMessage As String) As String
        Return New JObject From {{"message", psMessage}}.ToString(Newtonsoft.Json.Formatting.None)
    End Function

    Private Shared Function TkReply(pbSuccess As Boolean, psMessage As String) As String
        Return New JObject From {{"data", New JObject From {{"success", pbSuccess}, {"message", psMessage}}}}.ToString(Newtonsoft.Json.Formatting.None)
    End Function
End Class
