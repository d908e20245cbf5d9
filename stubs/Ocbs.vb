' Stands in for the OCARD membership service (OCBS channel, [PARAM] TKWEBURL): sign-in, members
' and points, VIP levels, gift codes and transactions, form posts answered with {"code":500,...}.
Imports System.Security.Cryptography
Imports Newtonsoft.Json

Public Class Ocbs
    Implements IHttpStub

    Private Class Member
        Public Cell, Name, Vip, Carrier As String, Point, Deposit As Integer
    End Class
    Private Class Txn
        Public Cell As String, Point As Integer, Spend As Integer, Void As Boolean
    End Class
    Private Class GiftCode
        Public Code, PosCode, Cell As String, Cost, Left, Used As Integer
    End Class

    Private Shared ReadOnly mLock As New Object
    Private Shared mKeys As New Dictionary(Of String, String)
    Private Shared mVips As New List(Of String())                 ' id, name, pos_code
    Private Shared mMembers As New Dictionary(Of String, Member)
    Private Shared mCodes As New Dictionary(Of String, GiftCode)
    Private Shared mTxns As New Dictionary(Of String, Txn)
    Private Shared mDetails As New List(Of JObject)
    Private Shared mLastCell As String = ""

    Shared Sub New()
        For Each lsLine As String In Seed.Lines("OCBS")
            Dim f() As String = lsLine.Split(","c)
            Select Case f(0)
                Case "KEY" : mKeys(f(1)) = f(2)
                Case "VIP" : mVips.Add({f(1), f(2), f(3)})
                Case "MEMBER"
                    mMembers(f(1)) = New Member With {.Cell = f(1), .Name = f(2), .Vip = f(3), .Point = CInt(f(4)), .Carrier = f(5), .Deposit = CInt(f(6))}
                    If mLastCell = "" Then mLastCell = f(1)
                Case "CODE" : mCodes(f(1)) = New GiftCode With {.Code = f(1), .PosCode = f(2), .Cost = CInt(f(3)), .Cell = f(4), .Left = CInt(f(5))}
            End Select
        Next
    End Sub

    Public ReadOnly Property Prefix As String Implements IHttpStub.Prefix
        Get
            Return "/tkweb/"
        End Get
    End Property

    ''' <summary>The token the service gives a key for the day; it checks tokens by computing it again.</summary>
    Private Shared Function TokenOf(psKey As String) As String
        Using lMd5 As MD5 = MD5.Create
            Dim lb() As Byte = lMd5.ComputeHash(Encoding.UTF8.GetBytes(psKey & ":" & mKeys(psKey) & ":" & Format(Now, "yyyyMMdd")))
            Return BitConverter.ToString(lb).Replace("-", "").Substring(0, 20)
        End Using
    End Function

    Private Shared Function Intl(psCell As String) As String
        Return "886" & psCell.Substring(1)
    End Function

    Private Shared Function Fail(piCode As Integer, Optional psMsg As String = "") As String
        Return "{""code"":" & piCode & If(psMsg = "", "", ",""msg"":""" & psMsg & """") & "}"
    End Function

    Private Shared Function Ok(pData As JToken) As String
        Return New JObject From {{"code", 500}, {"data", pData}}.ToString(Formatting.None)
    End Function

    Public Function Handle(pReq As StubRequest, ByRef piStatus As Integer, ByRef psContentType As String) As String Implements IHttpStub.Handle
        ' The body is key=value pairs joined by "&", each value URL-decoded; a value may hold "=".
        Dim f As New Dictionary(Of String, String)
        For Each lsPair As String In pReq.Body.Split("&"c)
            Dim i As Integer = lsPair.IndexOf("="c)
            If i > 0 Then f(lsPair.Substring(0, i)) = System.Web.HttpUtility.UrlDecode(lsPair.Substring(i + 1))
        Next
        Dim V = Function(k As String) If(f.ContainsKey(k), f(k), "")
        SyncLock mLock
            If pReq.Path = "auth" Then
                If Not mKeys.ContainsKey(V("key")) OrElse mKeys(V("key")) <> V("secret") Then Return Fail(401, "key or secret error")
                Return Ok(New JObject From {{"uid", "U" & V("key")}, {"token", TokenOf(V("key"))}})
            End If
            Dim lsKey As String = Mid(V("uid"), 2)
            If Not mKeys.ContainsKey(lsKey) OrElse V("token") <> TokenOf(lsKey) Then Return Fail(305, "token error")
            Dim lsCell As String = V("cell")
            If lsCell <> "" AndAlso mMembers.ContainsKey(lsCell) Then mLastCell = lsCell
            Dim m As Member = If(mMembers.ContainsKey(lsCell), mMembers(lsCell), Nothing)
            Select Case pReq.Path
                Case "getBasicData"
                    Return Ok(New JObject From {{"vip", New JArray(mVips.Select(Function(r) New JObject From {{"id", CInt(r(0))}, {"name", r(1)}}))}})
                Case "getProfile"
                    If V("fromPad") = "1" Then m = mMembers(mLastCell)
                    If m Is Nothing Then Return Fail(404, "member not found")
                    Dim lVip() As String = mVips.First(Function(r) r(0) = m.Vip)
                    Dim lData As New JObject From {{"user", New JObject From {{"cell", Intl(m.Cell)}, {"name", m.Name}, {"vip_name", lVip(1)}}}}
                    For Each lsField As String In V("field").Split(","c)
                        Select Case lsField
                            Case "point" : lData("point_card") = New JObject From {{"point", m.Point}}
                            Case "vip" : lData("vip") = New JObject From {{"id", CInt(lVip(0))}, {"name", lVip(1)}, {"pos_code", lVip(2)}}
                            Case "cash_discount" : lData("cash_discount") = New JObject From {{"total_point", m.Point}, {"allowed_discount", m.Point \ 10}}
                            Case "carrier" : lData("carrier") = New JObject From {{"code", m.Carrier}}
                            Case "deposit" : lData("deposit") = m.Deposit
                        End Select
                    Next
                    Return Ok(lData)
                Case "changeVip"
                    If m Is Nothing Then Return Fail(404, "member not found")
                    If Not mVips.Any(Function(r) r(0) = V("vip_id")) Then Return Fail(400, "vip not found")
                    m.Vip = V("vip_id")
                    Return Fail(500)
                Case "givePoint", "mixTrans", "cashDiscount"
                    If m Is Nothing Then Return Fail(404, "member not found")
                    Dim lsSerial As String = V("trans_serial")
                    If mTxns.ContainsKey(lsSerial) AndAlso Not (pReq.Path = "givePoint" AndAlso V("allowResend") = "1") Then Return Fail(409, "serial used")
                    Dim t As Txn
                    If mTxns.ContainsKey(lsSerial) Then
                        t = mTxns(lsSerial)                            ' a resend answers the first result again
                    ElseIf pReq.Path = "cashDiscount" Then
                        Dim liCash As Integer = Math.Min(CInt(V("amount")), m.Point \ 10)
                        t = New Txn With {.Cell = m.Cell, .Point = -liCash * 10, .Spend = liCash}
                    Else
                        ' One point per 100 spent; a deposit (stored value) earns none and adds to the deposit.
                        If V("transDetail") <> "" AndAlso JArray.Parse("[" & V("transDetail") & "]").Sum(Function(d) CInt(d("qty")) * CInt(d("price"))) <> CInt(V("spend")) Then Return Fail(422, "detail total differs")
                        Dim liSpend As Integer = CInt(V("spend")) - CInt(Val(V("point_spend")))
                        t = New Txn With {.Cell = m.Cell, .Point = If(V("is_deposit") = "1", 0, liSpend \ 100), .Spend = CInt(V("spend"))}
                        If V("is_deposit") = "1" Then m.Deposit += t.Spend
                    End If
                    If Not mTxns.ContainsKey(lsSerial) Then
                        mTxns(lsSerial) = t
                        m.Point += t.Point
                    End If
                    Select Case pReq.Path
                        Case "givePoint" : Return Ok(New JObject From {{"result", New JObject From {{"point", t.Point}, {"total_point", m.Point}, {"spend", t.Spend}, {"bonus_point", 0}}}})
                        Case "mixTrans" : Return Ok(New JObject From {{"point", New JObject From {{"point", t.Point}, {"total_point", m.Point}}}})
                        Case Else : Return Ok(New JObject From {{"result", New JObject From {{"cash_discount", t.Spend}, {"point", t.Point}, {"total_point", m.Point}}}})
                    End Select
                Case "recoverTrans"
                    If Not mTxns.ContainsKey(V("trans_serial")) OrElse mTxns(V("trans_serial")).Void Then Return Fail(404, "transaction not found")
                    Dim t As Txn = mTxns(V("trans_serial"))
                    t.Void = True
                    mMembers(t.Cell).Point -= t.Point
                    Return Ok(New JArray(New JObject From {{"point", -t.Point}, {"total_point", mMembers(t.Cell).Point}, {"cell", Intl(t.Cell)}}))
                Case "batchTransDetail"
                    Dim lItems As JArray = JArray.Parse(V("data"))
                    For Each lItem As JObject In lItems
                        If Not mTxns.ContainsKey(CStr(lItem("trans_serial"))) Then Return Fail(404, "transaction not found")
                    Next
                    mDetails.AddRange(lItems.Cast(Of JObject))
                    Return Ok(New JObject From {{"count", lItems.Count}})
                Case "redeem", "recoverRedeem"
                    If Not mCodes.ContainsKey(V("code")) Then Return Fail(495, "查無此券")
                    Dim c As GiftCode = mCodes(V("code"))
                    Dim o As Member = mMembers(c.Cell)
                    If pReq.Path = "recoverRedeem" Then
                        If c.Used = 0 Then Return Fail(495, "尚未核銷")
                        o.Point += c.Cost * c.Used
                        Dim lBack As New JObject From {{"pos_code", c.PosCode}, {"point", c.Cost * c.Used}, {"total_point", o.Point}}
                        c.Left += c.Used
                        c.Used = 0
                        Return Ok(lBack)
                    End If
                    Dim liCount As Integer = CInt(V("count"))
                    If liCount > c.Left Then Return Fail(495, "剩餘" & c.Left & "張")
                    If c.Cost * liCount > o.Point Then Return Fail(495, "點數不足")
                    c.Left -= liCount
                    c.Used += liCount
                    o.Point -= c.Cost * liCount
                    Return Ok(New JObject From {{"profile", New JObject From {{"cell", Intl(o.Cell)}, {"id", "M" & o.Cell.Substring(4)}}},
                                               {"result", New JObject From {{"pos_code", c.PosCode}, {"point", -c.Cost * liCount}, {"total_point", o.Point}}}})
            End Select
            Return Fail(404, "no such function")
        End SyncLock
    End Function
End Class
