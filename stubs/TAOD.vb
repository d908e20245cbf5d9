' Stands in for the TAOD member and transaction service ([TAOD] WebUrl): member lookup by phone,
' transactions and gifts, each request carrying a SHA-256 check code over its fields and the secret.
Imports System.Security.Cryptography

Public Class TaodStub
    Implements IHttpStub

    ' Shipped ini values: [TAOD] ApiSecret, POSID, StoreID.
    Private Const ApiSecret As String = "TaodSecret0425", POSID As String = "3", StoreID As String = "25"
    Private Shared mLock As New Object
    Private Shared mMembers As List(Of JObject)
    ''' <summary>user_gift_id -> user_id, gift_name, pos serials, used ("1"/"").</summary>
    Private Shared mGifts As Dictionary(Of String, String())
    ''' <summary>transaction_id -> user_id, transaction_code, amount, points.</summary>
    Private Shared mTxns As New Dictionary(Of String, String())
    Private Shared miSeq As Integer

    Public ReadOnly Property Prefix As String Implements IHttpStub.Prefix
        Get
            Return "/taod/"
        End Get
    End Property

    Public Function Handle(pReq As StubRequest, ByRef piStatus As Integer, ByRef psContentType As String) As String Implements IHttpStub.Handle
        SyncLock mLock
            If mMembers Is Nothing Then Load()
            Dim lBody As JObject = JObject.Parse(pReq.Body)
            Dim lsCheck As String = String.Join("&", lBody.Properties.Where(Function(p) p.Name <> "checkCode").OrderBy(Function(p) p.Name, StringComparer.Ordinal).
                                                Select(Function(p) p.Name & "=" & p.Value.ToString)) & "&apiSecret=" & ApiSecret
            If Not String.Equals(CheckCode(lsCheck), CStr(lBody("checkCode")), StringComparison.OrdinalIgnoreCase) Then Return Status(401, "checkCode error")
            If CStr(lBody("posid")) <> POSID OrElse CStr(lBody("sid")) <> StoreID Then Return Status(403, "unknown store or POS")
            If pReq.Path = "member/getByTelephone" Then
                Dim lFound = mMembers.FirstOrDefault(Function(m) CStr(m("telephone")) = CStr(lBody("telephone")))
                If lFound Is Nothing Then Return Status(404, "member not found")
                Dim lProfile As JObject = CType(lFound.DeepClone, JObject)
                lProfile("gift") = New JArray(mGifts.Where(Function(g) g.Value(0) = CStr(lFound("user_id")) AndAlso g.Value(3) = "").
                    Select(Function(g) New JObject From {{"user_gift_id", g.Key}, {"gift_name", g.Value(1)}, {"gift_pos_sn", g.Value(2)}}))
                Return Answer(New JObject From {{"profiles", New JArray(lProfile)}})
            End If
            Dim lMember = mMembers.FirstOrDefault(Function(m) CStr(m("user_id")) = CStr(lBody("user_id")) AndAlso CStr(m("token")("value")) = CStr(lBody("token")))
            If lMember Is Nothing Then Return Status(404, "token does not belong to user")
            Dim lTxn As JObject = CType(lMember("transaction"), JObject)
            Select Case pReq.Path
                Case "transaction/addNewTransaction"
                    Dim lsSn As String = CStr(lBody("pos_transaction_sn"))
                    If mTxns.Values.Any(Function(t) t(1) = lsSn) Then Return Status(409, "transaction " & lsSn & " already uploaded")
                    Dim liAmount As Integer = CInt(lBody("transaction_amount")), liPoints As Integer = liAmount \ 100
                    miSeq += 1
                    mTxns("TX" & miSeq) = {CStr(lBody("user_id")), lsSn, CStr(liAmount), CStr(liPoints)}
                    Book(lMember, 1, liAmount, liPoints)
                    lTxn("last_datetime") = Now.ToString("yyyy-MM-dd HH:mm:ss")
                    Return Answer(New JObject From {{"transaction_id", "TX" & miSeq}, {"transaction_code", lsSn}})
                Case "transaction/cancelTransaction"
                    Dim lsId As String = CStr(lBody("transaction_id"))
                    If Not mTxns.ContainsKey(lsId) OrElse mTxns(lsId)(1) <> CStr(lBody("transaction_code")) OrElse mTxns(lsId)(0) <> CStr(lBody("user_id")) Then Return Status(404, "transaction " & lsId & " not found")
                    Book(lMember, -1, -CInt(mTxns(lsId)(2)), -CInt(mTxns(lsId)(3)))
                    mTxns.Remove(lsId)
                    Return Answer(New JObject)
                Case "posgift/useGift", "posgift/refundGift"
                    Dim lsGift As String = CStr(lBody("user_gift_id"))
                    If Not mGifts.ContainsKey(lsGift) OrElse mGifts(lsGift)(0) <> CStr(lBody("user_id")) Then Return Status(404, "gift " & lsGift & " not found")
                    Dim lGift = mGifts(lsGift), lbUse As Boolean = pReq.Path.EndsWith("useGift")
                    If (lGift(3) = "1") = lbUse Then Return Status(409, "gift " & lsGift & If(lbUse, " already used", " not used"))
                    lGift(3) = If(lbUse, "1", "")
                    Return Answer(If(lbUse, New JObject From {{"gift_pos_sn", New JArray(lGift(2).Split("|"c))}}, New JObject))
            End Select
            Return Status(404, "unknown path")
        End SyncLock
    End Function

    Private Shared Sub Book(pMember As JObject, piTimes As Integer, piAmount As Integer, piPoints As Integer)
        pMember("transaction")("times") = CInt(pMember("transaction")("times")) + piTimes
        pMember("transaction")("amount") = CInt(pMember("transaction")("amount")) + piAmount
        pMember("point")("value") = CInt(pMember("point")("value")) + piPoints
    End Sub

    ''' <summary>SHA-256 (hex) of the URL-encoded, HTML-encoded, lower-cased check text.</summary>
    Private Shared Function CheckCode(psText As String) As String
        Dim lHtml As New StringBuilder
        For Each c As Char In psText.ToLowerInvariant
            Select Case c
                Case "&"c : lHtml.Append("&amp;")
                Case "<"c : lHtml.Append("&lt;")
                Case ">"c : lHtml.Append("&gt;")
                Case """"c : lHtml.Append("&quot;")
                Case "'"c : lHtml.Append("&#39;")
                Case ChrW(&HA0) To ChrW(&HFF) : lHtml.Append("&#" & AscW(c) & ";")
                Case Else : lHtml.Append(c)
            End Select
        Next
        Dim lUrl As New StringBuilder
        For Each b As Byte In Encoding.UTF8.GetBytes(lHtml.ToString)
            Dim c As Char = ChrW(b)
            If Char.IsLetterOrDigit(c) AndAlso b < 128 OrElse "-_.!*()".Contains(c) Then
                lUrl.Append(c)
            ElseIf c = " "c Then
                lUrl.Append("+"c)
            Else
                lUrl.Append("%" & b.ToString("x2"))
            End If
        Next
        Using lSha As SHA256 = SHA256.Create
            Return String.Concat(lSha.ComputeHash(Encoding.UTF8.GetBytes(lUrl.ToString)).Select(Function(x) x.ToString("X2")))
        End Using
    End Function

    Private Shared Sub Load()
        mMembers = New List(Of JObject)
        For Each lsLine In Seed.Lines("TAOD_MEMBERS")
            Dim a = lsLine.Split(","c)
            Dim lTags As New JArray(a(11).Split("|"c).Select(Function(t, i) New JObject From {{"tag_name", t.Split("@"c)(0)}, {"tag_sorting", i + 1}, {"is_name_hide", CBool(t.Split("@"c)(1))}}))
            mMembers.Add(New JObject From {{"user_id", a(1)}, {"telephone", a(0)}, {"token", New JObject From {{"value", a(2)}}}, {"name", a(3)},
                {"gender", a(4)}, {"birthday", a(5)}, {"join_datetime", a(6)}, {"user_note", ""}, {"tag", lTags}, {"vip", New JObject From {{"level", 1}, {"name", a(7)}}},
                {"point", New JObject From {{"value", CInt(a(8))}, {"expiring_point", New JObject From {{"expiring_value", CInt(a(9))}, {"expiring_datetime", a(10)}}}}},
                {"transaction", New JObject From {{"times", 0}, {"amount", 0}, {"transaction_after", ""}, {"history_duration", ""}, {"last_datetime", Nothing}}}})
        Next
        mGifts = New Dictionary(Of String, String())
        For Each lsLine In Seed.Lines("TAOD_GIFTS")
            Dim a = lsLine.Split(","c)
            mGifts(a(0)) = {a(1), a(2), a(3), ""}
        Next
    End Sub

    Private Shared Function Answer(pReply As JObject) As String
        pReply.AddFirst(New JProperty("code", New JObject From {{"status", 200}, {"msg", "OK"}}))
        Return pReply.ToString(Newtonsoft.Json.Formatting.None)
    End Function

    Private Shared Function Status(piStatus As Integer, psMsg As String) As String
        Return New JObject From {{"code", New JObject From {{"status", piStatus}, {"msg", psMsg}}}}.ToString(Newtonsoft.Json.Formatting.None)
    End Function
End Class
