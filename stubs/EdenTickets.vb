' Stands in for the EDEN ticket service (Call_EDEN, [EDEN] HostIP and Port, TCP 18101).
' Request "EDEN" & type (6) & "00" & text. TKSIGN (store,pos) issues a WorkKey; REDEEM, CANCEL and
' QUERY (ticket) come with ",WorkKey" appended and need a key it issued. Tickets are the [EDEN]
' lines of seed.txt (number,product,value); a redeemed one is used (by the store that signed)
' until it is cancelled.
' Reply: the request's first 10 characters, status, message.
Imports System.Security.Cryptography

Public Class EdenTickets
    Implements ITcpStub

    Private Shared ReadOnly mTickets As Dictionary(Of String, String()) =
        Seed.Lines("EDEN").Select(Function(l) l.Split(","c)).ToDictionary(Function(f) f(0), Function(f) f)
    Private Shared ReadOnly mUsed As New Dictionary(Of String, String)
    Private Shared ReadOnly mKeys As New Dictionary(Of String, String)

    Public ReadOnly Property Port As Integer Implements ITcpStub.Port
        Get
            Return 18101
        End Get
    End Property

    Public Function Answer(psRequest As String) As String Implements ITcpStub.Answer
        Return psRequest.PadRight(10).Substring(0, 10) & Serve(Mid(psRequest, 5, 6).Trim, Mid(psRequest, 13).Split(","c))
    End Function

    Private Function Serve(psType As String, pFields() As String) As String
        SyncLock mKeys
            If psType = "TKSIGN" Then
                If pFields.Length < 2 OrElse pFields.Any(Function(f) f.Trim = "") Then Return "0001簽到資料錯誤"
                Using lMd5 As MD5 = MD5.Create
                    Dim lsKey As String = "WK" & BitConverter.ToString(lMd5.ComputeHash(Encoding.UTF8.GetBytes(String.Join(",", pFields)))).Replace("-", "").Substring(0, 16)
                    mKeys(lsKey) = pFields(0).Trim
                    Return "0000" & lsKey
                End Using
            End If
            If Not {"REDEEM", "CANCEL", "QUERY"}.Contains(psType) Then Return "0099不支援的交易:" & psType
            If pFields.Length < 2 OrElse Not mKeys.ContainsKey(pFields.Last) Then Return "0401WorkKey無效,請重新簽到"
            Dim lsNo As String = pFields(0).Trim
            If Not mTickets.ContainsKey(lsNo) Then Return "0002查無此票券:" & lsNo
            Dim lsTicket As String = lsNo & "," & mTickets(lsNo)(1) & "," & mTickets(lsNo)(2)
            Dim lbUsed As Boolean = mUsed.ContainsKey(lsNo)
            Select Case psType
                Case "REDEEM"
                    If lbUsed Then Return "0003票券已使用:" & lsNo & "," & mUsed(lsNo)
                    mUsed(lsNo) = mKeys(pFields.Last)
                    Return "0000" & lsTicket
                Case "CANCEL"
                    If Not lbUsed Then Return "0004票券未使用:" & lsNo
                    mUsed.Remove(lsNo)
                    Return "0000" & lsTicket
                Case Else
                    Return "0000" & lsTicket & "," & If(lbUsed, "已使用:" & mUsed(lsNo), "未使用")
            End Select
        End SyncLock
    End Function
End Class
