' Turn comma-separated POS messages into JSON calls to a web service. Each public method splits
' its input into fields, fills a request object, and posts it through SendData to an endpoint
' under the configured base address. It then maps the reply to a four-character status and a text
' in ReturnMessage. "0000" means the server returned "000", "0091" means no reply was obtained,
' and "0092" means the reply could not be parsed.
Imports System.IO
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json

Public Class TurnClound
    ''' <summary>
    ''' Read once in the constructor from the TC_CRM section's WebUrl key; SendData appends the
    ''' endpoint name to it.
    ''' </summary>
    Private _url As String = ""

    Public Sub New()
        _url = getIni("TC_CRM", "WebUrl")
    End Sub

    ''' <summary>
    ''' Only the first comma field is used. On success ReturnMessage becomes
    ''' "name,phone,card,bonus,ruleId", e.g. a member without a Bonus list gives
    ''' "Name,Phone,Card,0,".
    ''' </summary>
    Public Function QueryVIP(SendMessage As String, ByRef ReturnMessage As String) As String
        Dim tcReq As TC_QueryVIP_Request = New TC_QueryVIP_Request()

        Dim rAry As String() = Split(SendMessage, ",")

        tcReq.CardNo = rAry(0) 'CARDNO

        ' A 10-character value starting with "09" is sent as MemberCellPhone with CardNo cleared,
        ' which later makes the reply take its card from the response.
        If tcReq.CardNo.Length = 10 And Left(tcReq.CardNo, 2) = "09" Then
            tcReq.MemberCellPhone = tcReq.CardNo
            tcReq.CardNo = ""
        End If


        Dim Qf As TC_QueryFilter = New TC_QueryFilter
        Qf.QueryType = "Cards"
        tcReq.QueryFilter.Add(Qf)

        Dim Qf2 As TC_QueryFilter = New TC_QueryFilter
        Qf2.QueryType = "Bonus"
        tcReq.QueryFilter.Add(Qf2)

        Dim ReceiveMessage As String = SendData(tcReq.ToJsonString, "GetMemberInfo")

        If ReceiveMessage = "" Then
            ReturnMessage = "伺服器端無回應"
            Return "0091"
        Else
            Dim tcRple_Normal As TC_QueryVIP_Normal_Response = Nothing
            Try
                ' The reply is first read only for code and message, so the status can be checked
                ' without depending on the body's shape. A parse exception is logged and leaves
                ' the object Nothing.
                tcRple_Normal = JsonConvert.DeserializeObject(Of TC_QueryVIP_Normal_Response)(ReceiveMessage)
            Catch ex As Exception
                WriteErr(ex, "TurnClound.QueryVIP")
            End Try
            If tcRple_Normal Is Nothing Then
                ReturnMessage = "無法解析回應的資料"
                Return "0092"
            Else

                ' A server failure returns its code through FixLenRightWith0 along with the
                ' server's message text.
                If Not tcRple_Normal.code = "000" Then
                    ReturnMessage = tcRple_Normal.message
                    Return FixLenRightWith0(tcRple_Normal.code, 4)
                Else
                    Dim tcRple As TC_QueryVIP_Response = JsonConvert.DeserializeObject(Of TC_QueryVIP_Response)(ReceiveMessage)

                    ReturnMessage = tcRple.body.MemberName & "," & tcRple.body.MemberCellPhone
                    ' After a lookup by mobile number, the card comes from the first card in the
                    ' reply; a member without cards gets an empty card field.
                    If tcReq.CardNo = "" Then
                        ReturnMessage = ReturnMessage & "," & If(tcRple.body.Cards Is Nothing OrElse tcRple.body.Cards.Count = 0, "", tcRple.body.Cards.Item(0).CardNo)
                    Else
                        ReturnMessage = ReturnMessage & "," & tcReq.CardNo
                    End If

                    ' Only the first bonus is reported: its amount, then its first rule id or an
                    ' empty field. Every branch appends exactly two fields, so the reply keeps the
                    ' same field count.
                    If Not tcRple.body.Bonus Is Nothing Then

                        If tcRple.body.Bonus.Count > 0 Then
                            Dim BO As TC_QueryVIP_Body_Bonus = tcRple.body.Bonus.Item(0)
                            ReturnMessage = ReturnMessage & "," & BO.BonusAmount

                            If Not BO.InfoPaymentRule Is Nothing Then
                                If BO.InfoPaymentRule.Count > 0 Then
                                    ReturnMessage = ReturnMessage & "," & BO.InfoPaymentRule.Item(0).GiftEventRuleItemId
                                Else
                                    ReturnMessage = ReturnMessage & ","
                                End If
                            Else
                                ReturnMessage = ReturnMessage & ","
                            End If
                        Else
                            ReturnMessage = ReturnMessage & ",0"
                            ReturnMessage = ReturnMessage & ","
                        End If
                    Else
                        ReturnMessage = ReturnMessage & ",0"
                        ReturnMessage = ReturnMessage & ","
                    End If
                    Return "0000"
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Fields: 0 serial, 1 POS, 2 card, 3 invoice number, 4 date, used for both CreateDate and
    ''' InvoiceDateTime.
    ''' </summary>
    Public Function ReturnTxn(SendMessage As String, ByRef ReturnMessage As String) As String
        Dim rAry As String() = Split(SendMessage, ",")
        Dim tcReq As TC_ReturnTxn_Request = New TC_ReturnTxn_Request
        tcReq.PosNo = rAry(1)
        tcReq.TransactionSerialNo = rAry(0)
        tcReq.CreateDate = rAry(4)
        tcReq.CardNo = rAry(2)
        tcReq.InvoiceNo = rAry(3)
        tcReq.InvoiceDateTime = rAry(4)


        ' Hyphens become zeros, so "A-01" is sent as "A001"; SendTxn does the same.
        tcReq.TransactionSerialNo = Replace(tcReq.TransactionSerialNo, "-", "0")


        Dim ReceiveMessage As String = SendData(tcReq.ToJsonString, "Return")

        If ReceiveMessage = "" Then
            ReturnMessage = "伺服器端無回應"
            Return "0091"
        Else
            Dim tcRple As TC_UploadTxn_Response = Nothing
            Try
                tcRple = JsonConvert.DeserializeObject(Of TC_UploadTxn_Response)(ReceiveMessage)
            Catch ex As Exception
                WriteErr(ex, "TurnClound.ReturnTxn")
            End Try
            If tcRple Is Nothing Then
                ReturnMessage = "無法解析回應的資料"
                Return "0092"
            Else
                ReturnMessage = tcRple.message
                If tcRple.code = "000" Then
                    Return "0000"
                Else
                    ' Codes of up to three characters just gain a leading zero ("123" gives
                    ' "0123", "12" gives "012"); longer codes go through RightFS with length 4.
                    If tcRple.code.Length > 3 Then
                        Return RightFS(tcRple.code, 4)
                    Else
                        Return "0" & tcRple.code
                    End If
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Fields: 0 serial, 1 amount, 2 POS, 3 card, 4 invoice, 5 date, 6 payment code, 7 optional
    ''' "ruleId@amount" redemption, and the last field holds the '|'-separated order items.
    ''' </summary>
    Public Function SendTxn(SendMessage As String, ByRef ReturnMessage As String) As String
        Dim rAry As String() = Split(SendMessage, ",")
        Dim tcReq As TC_UploadTxn_Request = New TC_UploadTxn_Request
        tcReq.BonusAmount = ValFS(rAry(1))
        tcReq.InvoiceAmount = ValFS(rAry(1))
        tcReq.PosNo = rAry(2)
        tcReq.TransactionSerialNo = rAry(0)
        tcReq.TransactionAmount = ValFS(rAry(1))
        tcReq.CreateDate = rAry(5)
        tcReq.CardNo = rAry(3)
        tcReq.InvoiceNo = rAry(4)
        tcReq.InvoiceDateTime = rAry(5)

        tcReq.TransactionSerialNo = Replace(tcReq.TransactionSerialNo, "-", "0")

        ' Each '|' part is parsed by TC_OrderItem's constructor into one order line.
        Dim oiAry As String() = Split(rAry(rAry.Length - 1), "|")

        For ii = 0 To oiAry.Length - 1
            Dim oi As TC_OrderItem = New TC_OrderItem(oiAry(ii))
            tcReq.Item.Add(oi)
        Next

        ' The main payment takes the field-1 amount before any redemption is added to
        ' TransactionAmount.
        Dim pt As TC_PayItem = New TC_PayItem()
        pt.CreditCardNo = ""
        pt.PaymentAmount = tcReq.TransactionAmount
        pt.PaymentCode = rAry(6)
        pt.PaymentEncryptNo = ""
        pt.PaymentInstallment = ""
        tcReq.PaymentTools.Add(pt)

        ' Field 7 counts only when it is non-empty and more fields follow it; with exactly eight
        ' fields it is the item list itself.
        If Not rAry(7) = "" And rAry.Length > 8 Then
            Dim pta As String() = Split(rAry(7), "@")
            Dim pte As TC_PayItem = New TC_PayItem
            pte.CreditCardNo = ""
            pte.PaymentAmount = pta(1)
            pte.PaymentCode = "P1"
            pte.PaymentEncryptNo = ""
            pte.PaymentInstallment = ""
            pte.GiftEventRuleItemId = pta(0)
            pte.PaymentBonus = pta(1)

            ' For example, field 1 = 500 with "R1@50" sends a total of 550, split into payments of
            ' 500 and 50 (code P1).
            tcReq.TransactionAmount = tcReq.TransactionAmount + Val(pta(1))

            tcReq.PaymentTools.Add(pte)
        End If

        Dim ReceiveMessage As String = SendData(tcReq.ToJsonString, "Trade")

        If ReceiveMessage = "" Then
            ReturnMessage = "伺服器端無回應"
            Return "0091"
        Else
            Dim tcRple As TC_UploadTxn_Response = Nothing
            Try
                tcRple = JsonConvert.DeserializeObject(Of TC_UploadTxn_Response)(ReceiveMessage)
            Catch ex As Exception
                WriteErr(ex, "TurnClound.SendTxn")
            End Try
            If tcRple Is Nothing Then
                ReturnMessage = "無法解析回應的資料"
                Return "0092"
            Else
                ReturnMessage = tcRple.message
                If tcRple.code = "000" Then
                    Return "0000"
                Else
                    If tcRple.code.Length > 3 Then
                        Return RightFS(tcRple.code, 4)
                    Else
                        Return "0" & tcRple.code
                    End If
                End If
            End If
        End If
    End Function


    ''' <summary>
    ''' Accepts a server certificate only when there are no SSL policy errors.
    ''' </summary>
    Private Function ValidateCertification(sender As Object,
    certification As System.Security.Cryptography.X509Certificates.X509Certificate,
    chain As System.Security.Cryptography.X509Certificates.X509Chain,
    sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function

    ''' <summary>
    ''' Returns the reply body, or "" when no response was obtained; callers turn "" into "0091".
    ''' </summary>
    Private Function SendData(ByVal SendMessage As String, ByVal EndPoint As String) As String
        Dim ReceiveMessage As String = ""
        Dim URL As String = _url

        ' A slash is added only if missing, so "base" and "base/" both give "base/Trade".
        If Not RightFS(URL, 1) = "/" Then
            URL = URL & "/"
        End If

        URL = URL & EndPoint

        WriteLog("送出的網址:" & vbNewLine & URL)
        WriteLog("送出的訊息:" & vbNewLine & SendMessage)

        Dim bytDataToSend() As Byte = System.Text.Encoding.UTF8.GetBytes(SendMessage)

        ' ServicePointManager is process-wide, so this callback applies to every later HTTPS
        ' request, not just this one.
        System.Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateCertification

        Dim r As WebRequest = WebRequest.Create(URL)

        r.Method = "POST"
        r.ContentType = "application/json"

        ' A failure while writing the body is only logged; the code still goes on to request the
        ' response.
        Try
            r.ContentLength = bytDataToSend.Length
            Dim stream As System.IO.Stream = r.GetRequestStream
            stream.Write(bytDataToSend, 0, bytDataToSend.Length)
            stream.Close()
        Catch ex As Exception
            WriteErr(ex, "TurnClound.SendData")
        End Try

        Dim responseStream As System.IO.Stream = Nothing
        Try
            responseStream = r.GetResponse.GetResponseStream()
        Catch exo As WebException
            ' An HTTP error status still carries a response, and its body is read so the server's
            ' code and message reach the caller. Only a missing response gives "".
            If exo.Response Is Nothing Then
                WriteErr(exo, "TurnClound.ResponseRead")
                Return ""
            End If
            responseStream = exo.Response.GetResponseStream
        Catch ex2 As Exception
            WriteErr(ex2, "TurnClound.ResponseRead")
            Return ""
        End Try

        Dim rReader As New System.IO.StreamReader(responseStream, Encoding.UTF8)
        ReceiveMessage = rReader.ReadToEnd

        rReader.Close()
        responseStream.Close()

        ' Unescape only makes escaped text readable in the log; the raw text is what gets
        ' returned.
        WriteLog("收到的訊息:" & vbNewLine & System.Text.RegularExpressions.Regex.Unescape(ReceiveMessage))

        Return ReceiveMessage
    End Function
End Class
