' Stands in for the LINE ticket service that Call_LINE reaches at [PARAM] TKWebURL +
' "/Line_POS/TicketCheck" (query, FunctionFlag 0; redeem, 1) and "/Line_POS/Settlement".
Imports System.Security.Cryptography
Imports Newtonsoft.Json

Public Class LineTicket
    Implements IHttpStub

    Private Shared ReadOnly mLock As New Object
    Private Shared mMerchants As Dictionary(Of String, String())  ' Mid: Mid, key 1, key 2
    Private Shared mTickets As Dictionary(Of String, String())    ' barcode: barcode, id, name, price, status
    Private Shared ReadOnly mRedeemed As New List(Of String())    ' Mid, Tid, yyyy-MM-dd, barcode

    Public ReadOnly Property Prefix As String Implements IHttpStub.Prefix
        Get
            Return "/tkweb/line_pos/"
        End Get
    End Property

    Public Function Handle(pReq As StubRequest, ByRef piStatus As Integer, ByRef psContentType As String) As String Implements IHttpStub.Handle
        SyncLock mLock
            If mTickets Is Nothing Then
                mMerchants = Seed.Table("LINE_MERCHANTS")
                mTickets = Seed.Table("LINE_TICKETS")
            End If
            Dim lReq As JObject = JObject.Parse(pReq.Body)
            Dim lsMid As String = CStr(lReq("Mid")), lsTid As String = CStr(lReq("Tid")), lsOrder As String = CStr(lReq("Orderno"))
            If Not mMerchants.ContainsKey(lsMid) Then Return Reply("21", "Unknown merchant")
            Dim lsKey1 As String = mMerchants(lsMid)(1), lsKey2 As String = mMerchants(lsMid)(2)
            Select Case pReq.Path.ToLower
                Case "ticketcheck"
                    Dim lsFlag As String = CStr(lReq("FunctionFlag")), lsBar As String = CStr(lReq("BarCode"))
                    If Not MD5Hex(lsKey1 & lsOrder & lsMid & lsTid & lsFlag & lsBar & lsKey2).Equals(CStr(lReq("EdcHash")), StringComparison.OrdinalIgnoreCase) Then
                        Return Reply("03", "EdcHash error")
                    End If
                    If Not mTickets.ContainsKey(lsBar) Then Return Reply("10", "Ticket not found")
                    Dim lT As String() = mTickets(lsBar)
                    If lsFlag = "0" Then
                        Dim lInfo As JObject = ReplyObj("success", "OK")
                        lInfo("Status") = lT(4)
                        Return lInfo.ToString(Formatting.None)
                    End If
                    If lT(4) = "2" Then Return Reply("11", "Redeemed")
                    If lT(4) = "3" Then Return Reply("12", "Void ticket")
                    lT(4) = "2"
                    mRedeemed.Add({lsMid, lsTid, Date.Today.ToString("yyyy-MM-dd"), lsBar})
                    Dim lOk As JObject = ReplyObj("success", "OK")
                    lOk("Productid") = lT(1)
                    lOk("Productname") = lT(2)
                    lOk("Price") = lT(3)
                    Return lOk.ToString(Formatting.None)
                Case "settlement"
                    Dim lsDay As String = CStr(lReq("SettleDT"))
                    ' Upper case, as in the ticket checks.
                    If MD5Hex(lsKey1 & lsOrder & lsMid & lsTid & lsDay & lsKey2).ToUpper <> CStr(lReq("EdcHash")) Then
                        Return Reply("03", "EdcHash error")
                    End If
                    Dim lList As New JArray
                    For Each lGroup In mRedeemed.Where(Function(r) r(0) = lsMid AndAlso r(1) = lsTid AndAlso r(2) = lsDay).
                                                 Select(Function(r) mTickets(r(3))).GroupBy(Function(t) t(1))
                        lList.Add(New JObject From {{"Productid", lGroup.Key}, {"Productname", lGroup.First()(2)},
                                  {"Count", CStr(lGroup.Count)}, {"Amt", CStr(lGroup.Sum(Function(t) CInt(t(3))))}})
                    Next
                    Dim lOk As JObject = ReplyObj("success", "OK")
                    lOk("SettlementList") = lList
                    Return lOk.ToString(Formatting.None)
            End Select
            piStatus = 404
            Return "no such service"
        End SyncLock
    End Function

    Private Shared Function ReplyObj(psCode As String, psText As String) As JObject
        Return New JObject From {{"CodeId", psCode}, {"CodeDescription", psText}}
    End Function

    Private Shared Function Reply(psCode As String, psText As String) As String
        Return ReplyObj(psCode, psText).ToString(Formatting.None)
    End Function

    Private Shared Function MD5Hex(psText As String) As String
        Using lMD5 As MD5 = MD5.Create
            Return String.Concat(lMD5.ComputeHash(Encoding.ASCII.GetBytes(psText)).Select(Function(b) b.ToString("x2")))
        End Using
    End Function
End Class
