' Stands in for the mobile member card service of channel MBCD ([MBCD] WebUrl): points query,
' point add/use with voids, gift redeem; each request signed with an MD5 apikey.
Imports System.Security.Cryptography

Public Class MobileCardStub
    Implements IHttpStub

    ' Shipped ini values: [MBCD] SecretKey, VendorID, ShopID, BranchID.
    Private Const SecretKey As String = "MbcdSecret0425", VendorID As String = "VEN01", ShopID As String = "SHOP01", BranchID As String = "BR01"
    Private Shared mLock As New Object
    ''' <summary>memberid -> phone, name, pts, membergrade, memberdiscountcode.</summary>
    Private Shared mMembers As Dictionary(Of String, String())
    ''' <summary>memberid, giftcode, cost, receipt that redeemed it ("" = not yet).</summary>
    Private Shared mGifts As List(Of String())
    ''' <summary>receiptid -> memberid, points moved.</summary>
    Private Shared mReceipts As New Dictionary(Of String, String())

    Public ReadOnly Property Prefix As String Implements IHttpStub.Prefix
        Get
            Return "/mbcd/"
        End Get
    End Property

    Public Function Handle(pReq As StubRequest, ByRef piStatus As Integer, ByRef psContentType As String) As String Implements IHttpStub.Handle
        SyncLock mLock
            If mMembers Is Nothing Then Load()
            Dim lBody As JObject = JObject.Parse(pReq.Body)
            Dim lsInput As String = CStr(lBody("memberinput"))
            Dim lsKey As String
            Using lMd5 As MD5 = MD5.Create
                lsKey = String.Concat(lMd5.ComputeHash(Encoding.UTF8.GetBytes(String.Join("|", SecretKey, CStr(lBody("shopid")), CStr(lBody("branchid")),
                                                                                                lsInput, lBody("timestamp").ToString))).Select(Function(b) b.ToString("x2")))
            End Using
            If Not String.Equals(lsKey, CStr(lBody("apikey")), StringComparison.OrdinalIgnoreCase) Then Return Fail("apikey error")
            If CStr(lBody("vendorid")) <> VendorID OrElse CStr(lBody("shopid")) <> ShopID OrElse CStr(lBody("branchid")) <> BranchID Then Return Fail("unknown vendor, shop or branch")
            Dim lsId As String = mMembers.Keys.FirstOrDefault(Function(k) k = lsInput OrElse mMembers(k)(0) = lsInput)
            If lsId Is Nothing Then Return Fail("member " & lsInput & " not found")
            Dim lM() As String = mMembers(lsId)
            Dim lReply As New JObject From {{"result", 1}, {"message", ""}, {"memberid", lsId}, {"phone", lM(0)}}
            Dim lsReceipt As String = CStr(lBody("receiptid"))
            Dim lbVoid As Boolean = CStr(lBody("isvoided")) = "1"
            Select Case pReq.Path
                Case "api/checkPoints"
                    lReply.Add("name", lM(1)) : lReply.Add("pts", CInt(lM(2))) : lReply.Add("membergrade", lM(3)) : lReply.Add("memberdiscountcode", lM(4))
                Case "api/updatePoints"
                    Dim liMove As Integer
                    If lbVoid Then
                        If Not mReceipts.ContainsKey(lsReceipt) OrElse mReceipts(lsReceipt)(0) <> lsId Then Return Fail("receipt " & lsReceipt & " not found")
                        liMove = -CInt(mReceipts(lsReceipt)(1))
                        mReceipts.Remove(lsReceipt)
                    Else
                        If mReceipts.ContainsKey(lsReceipt) Then Return Fail("receipt " & lsReceipt & " already used")
                        ' ADDPOINT sends the sale amount (one point per 100), USEPOINT the points to use.
                        liMove = If(lBody("amount") IsNot Nothing, CInt(lBody("amount")) \ 100, -CInt(lBody("point")))
                        If CInt(lM(2)) + liMove < 0 Then Return Fail("not enough points: " & lM(2))
                        mReceipts(lsReceipt) = {lsId, CStr(liMove)}
                    End If
                    lM(2) = CStr(CInt(lM(2)) + liMove)
                    lReply.Add("actionpts", liMove) : lReply.Add("pts", CInt(lM(2)))
                Case "api/redeem"
                    Dim lGift() As String
                    If lbVoid Then
                        lGift = mGifts.FirstOrDefault(Function(g) g(0) = lsId AndAlso g(3) = lsReceipt AndAlso lsReceipt <> "")
                        If lGift Is Nothing Then Return Fail("no gift redeemed on receipt " & lsReceipt)
                        lGift(3) = "" : lM(2) = CStr(CInt(lM(2)) + CInt(lGift(2)))
                    Else
                        lGift = mGifts.FirstOrDefault(Function(g) g(0) = lsId AndAlso g(3) = "")
                        If lGift Is Nothing Then Return Fail("no gift to redeem")
                        If CInt(lM(2)) < CInt(lGift(2)) Then Return Fail("not enough points: " & lM(2))
                        lGift(3) = lsReceipt : lM(2) = CStr(CInt(lM(2)) - CInt(lGift(2)))
                    End If
                    lReply.Add("giftcode", lGift(1)) : lReply.Add("pts", CInt(lM(2)))
                Case Else
                    piStatus = 404
                    Return Fail("unknown path")
            End Select
            Return lReply.ToString(Newtonsoft.Json.Formatting.None)
        End SyncLock
    End Function

    Private Shared Sub Load()
        mMembers = New Dictionary(Of String, String())
        For Each lsLine In Seed.Lines("MBCD_MEMBERS")
            Dim a = lsLine.Split(","c)
            mMembers(a(0)) = a.Skip(1).ToArray
        Next
        mGifts = Seed.Lines("MBCD_GIFTS").Select(Function(l) (l & ",").Split(","c)).ToList
    End Sub

    Private Shared Function Fail(psMessage As String) As String
        Return New JObject From {{"result", 0}, {"message", psMessage}}.ToString(Newtonsoft.Json.Formatting.None)
    End Function
End Class
