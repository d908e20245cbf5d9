' Sends requests to the OCARD, TagFans and Mohist web services and turns their replies into fields
' of ByRef structures. The Post and Get helpers send UTF-8 text, read the whole reply as UTF-8 and
' undo escaping before returning it. The Parse functions take such reply text and fill a UDT_OCARD
' or UDT_Mohist. The OCARD and TagFans redeem parsers turn the service success code "0500" into
' "0000" and return the code. Every function logs failures through bmBase.ErrorSave and leaves
' through ErrorExit, returning "" or Nothing instead of raising.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Net
Imports System.Net.Security
Imports System.Web


Partial Public Class fmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Posts psSendMsg as a form-urlencoded body to psEndPoint with a 12-second timeout and returns
    ''' the reply text. HttpWebRequest raises a WebException for timeouts and for HTTP error
    ''' statuses, so these go to ErrorHandler and the caller gets "" rather than an exception.
    ''' </summary>
    Private Function OCARD_Post(psEndPoint As String, psSendMsg As String) As String
        On Error GoTo ErrorHandler

        Dim sResult As String = ""

        Dim postStream As Stream
        Dim responseStream As Stream
        Dim responseReader As StreamReader

        Dim request As WebRequest = WebRequest.Create(psEndPoint)
        request.Timeout = 12000
        request.Method = "POST"
        Dim bPostData() As Byte = System.Text.Encoding.UTF8.GetBytes(psSendMsg)

        request.ContentType = "application/x-www-form-urlencoded"
        ' ContentLength must be the byte count, not the character count; a character such as 點
        ' takes 3 bytes in UTF-8, so using Len(psSendMsg) would cut the body short.
        request.ContentLength = bPostData.Length
        postStream = request.GetRequestStream()
        postStream.Write(bPostData, 0, bPostData.Length)
        postStream.Close()

        Dim response As WebResponse = request.GetResponse()
        ' The cast assumes an HTTP response; the status text only goes to the console and is not
        ' checked.
        Console.WriteLine(CType(response, HttpWebResponse).StatusDescription)

        responseStream = response.GetResponseStream()
        responseReader = New StreamReader(responseStream, Encoding.UTF8)
        sResult = responseReader.ReadToEnd()
        responseReader.Close()
        response.Close()
        sResult = Regex.Unescape(sResult)

        Return sResult
ErrorExit:
        On Error Resume Next

        Return ""
ErrorHandler:
        Call bmBase.ErrorSave("OCARD_Post", "")
        Resume ErrorExit
        Resume Next
    End Function

    ''' <summary>
    ''' Sends a GET request to the URL in the ini entry TagFans/Point_Url, with psSendMsg appended
    ''' after "?" exactly as given. Any query encoding must therefore be done by the caller. The
    ''' timeout is 30 seconds.
    ''' </summary>
    Private Function TagFans_Get(psSendMsg As String) As String
        On Error GoTo ErrorHandler
        Dim ostrMessage As String = ""

        Dim sUrl As String = GetIni("TagFans", "Point_Url")
        sUrl = sUrl & "?" & psSendMsg
        Call bmBase.WriteLog("送出的網址:" & vbCrLf & sUrl)

        Dim strResponse As String = ""

        Dim requestUri As New Uri(sUrl)
        Dim request As HttpWebRequest = WebRequest.Create(sUrl)
        request.KeepAlive = True
        request.Timeout = 30000
        request.Method = "GET"
        Dim response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
        ' The body is read only for status 200. Any other status that does not throw leaves
        ' strResponse empty, so the function returns "".
        If response.StatusCode = HttpStatusCode.OK Then
            Dim streamResponse As Stream = response.GetResponseStream()
            Dim streamRead As StreamReader = New StreamReader(streamResponse)
            strResponse = streamRead.ReadToEnd()
            streamRead.Close()
            streamResponse.Close()
        End If
        response.Close()
        request.Abort()
        Call bmBase.WriteLog("收到的訊息:" & vbCrLf & strResponse)

        Dim sResult As String = ""
        ' UrlDecode turns %xx sequences into characters and "+" into a space, so a literal plus
        ' sign in the reply comes back as a space.
        sResult = HttpUtility.UrlDecode(strResponse, Encoding.UTF8)
        Call bmBase.WriteLog("訊息UrlDecode:" & vbCrLf & strResponse)

        Return sResult
ErrorExit:
        On Error Resume Next
        Return ""
ErrorHandler:
        Call bmBase.ErrorSave("TagFans_Get", "")
        Resume ErrorExit
        Resume Next
        Return ""
    End Function

    ''' <summary>
    ''' Posts a JSON body to psEndPoint and returns the URL-decoded reply. No Timeout is set, so the
    ''' HttpWebRequest default of 100 seconds applies. The raw reply is logged before decoding.
    ''' </summary>
    Private Function TagFans_Post(psEndPoint As String, psSendMsg As String) As String
        On Error GoTo ErrorHandler

        Dim sResult As String = ""

        Dim postStream As Stream
        Dim responseStream As Stream
        Dim responseReader As StreamReader

        Dim request As WebRequest = WebRequest.Create(psEndPoint)
        request.Method = "POST"
        Dim bPostData() As Byte = System.Text.Encoding.UTF8.GetBytes(psSendMsg)

        request.ContentType = "application/json"
        request.ContentLength = bPostData.Length
        postStream = request.GetRequestStream()
        postStream.Write(bPostData, 0, bPostData.Length)
        postStream.Close()

        Dim response As WebResponse = request.GetResponse()
        Console.WriteLine(CType(response, HttpWebResponse).StatusDescription)

        responseStream = response.GetResponseStream()
        responseReader = New StreamReader(responseStream, Encoding.UTF8)
        sResult = responseReader.ReadToEnd()
        responseReader.Close()
        response.Close()
        Call bmBase.WriteLog("TF_M: Return=>" & sResult)
        ' Decoding happens after the log line, so the log keeps the reply exactly as received. As
        ' in TagFans_Get, any "+" in the JSON becomes a space.
        sResult = HttpUtility.UrlDecode(sResult, Encoding.UTF8)

        Return sResult
ErrorExit:
        On Error Resume Next

        Return ""
ErrorHandler:
        Call bmBase.ErrorSave("TagFans_Post", "")
        Resume ErrorExit
        Resume Next
    End Function
    ''' <summary>
    ''' Mohist_Post matches TagFans_Post, including the default timeout and the UrlDecode step, but
    ''' does not log the reply.
    ''' </summary>
    Private Function Mohist_Post(psEndPoint As String, psSendMsg As String) As String
        On Error GoTo ErrorHandler

        Dim sResult As String = ""

        Dim postStream As Stream
        Dim responseStream As Stream
        Dim responseReader As StreamReader

        Dim request As WebRequest = WebRequest.Create(psEndPoint)
        request.Method = "POST"
        Dim bPostData() As Byte = System.Text.Encoding.UTF8.GetBytes(psSendMsg)

        request.ContentType = "application/json"
        request.ContentLength = bPostData.Length
        postStream = request.GetRequestStream()
        postStream.Write(bPostData, 0, bPostData.Length)
        postStream.Close()

        Dim response As WebResponse = request.GetResponse()
        Console.WriteLine(CType(response, HttpWebResponse).StatusDescription)

        responseStream = response.GetResponseStream()
        responseReader = New StreamReader(responseStream, Encoding.UTF8)
        sResult = responseReader.ReadToEnd()
        responseReader.Close()
        response.Close()
        sResult = HttpUtility.UrlDecode(sResult, Encoding.UTF8)

        Return sResult
ErrorExit:
        On Error Resume Next

        Return ""
ErrorHandler:
        Call bmBase.ErrorSave("Mohist_Post", "")
        Resume ErrorExit
        Resume Next
    End Function

    ''' <summary>
    ''' Returns the reply's name and credit joined as "name,credit". A comma inside the name makes
    ''' the result impossible to split back into two parts. On a parse error the function leaves
    ''' through ErrorExit before the return value is set, so it returns Nothing.
    ''' </summary>
    Private Function TagFans_Parse(psMsg As String) As String
        On Error GoTo ErrorHandler
        Dim jResult As Newtonsoft.Json.Linq.JObject

        Dim sName As String, sCredit As String

        jResult = JsonConvert.DeserializeObject(Of JObject)(psMsg)

        sName = jResult("name")
        sCredit = jResult("credit")

        TagFans_Parse = sName & "," & sCredit
        Exit Function

ErrorExit:
        On Error Resume Next
        Exit Function
ErrorHandler:
        Call bmBase.ErrorSave("TagFans_Parse", "")
        Resume ErrorExit
        Resume Next
        Return ""
    End Function

    ''' <summary>
    ''' Fills puData from a TagFans redeem or auth reply. On success it returns "0000"; on any other
    ''' service code it returns that code and sets ReturnMsg.
    ''' </summary>
    Private Function TagFans_Redeem_Parse(psMsg As String, ByRef puData As UDT_OCARD) As String
        On Error GoTo ErrorHandler
        Dim jResult As Newtonsoft.Json.Linq.JObject

        jResult = JsonConvert.DeserializeObject(Of JObject)(psMsg)

        puData.ReturnCode = jResult("code")
        ' The code goes through bmBase.FixLenRightWith0 with width 4 so that it can be compared as
        ' the four-character string "0500".
        puData.ReturnCode = bmBase.FixLenRightWith0(puData.ReturnCode, 4)

        ' Only "0500" counts as success, and it is rewritten to "0000". Every other code returns
        ' early and leaves the data fields of puData unchanged.
        If puData.ReturnCode <> "0500" Then
            puData.ReturnMsg = "作業錯誤_代碼:" & puData.ReturnCode
            Return puData.ReturnCode

        Else
            puData.ReturnCode = "0000"
        End If

        ' The comparison is case-sensitive, so only the exact lowercase "auth" reads uid and
        ' token. Any other MsgType is read as a redeem reply, and id is set to the mobile number.
        If puData.MsgType = "auth" Then
            puData.UID = jResult("data")("uid")
            puData.Token = jResult("data")("token")
        Else
            puData.POS_Code = jResult("data")("pos_code")
            puData.TxnPoint = jResult("data")("point_diff")
            puData.TotalPoint = jResult("data")("remain_point")
            puData.Mobile = jResult("data")("cell")
            puData.id = puData.Mobile
        End If


        TagFans_Redeem_Parse = puData.ReturnCode
        Exit Function

ErrorExit:
        On Error Resume Next
        Exit Function
ErrorHandler:
        Call bmBase.ErrorSave("TagFans_Redeem_Parse", "")
        Resume ErrorExit
        Resume Next
    End Function

    ''' <summary>
    ''' Reads an OCARD JSON reply into puData according to puData.MsgType. It returns "0000" on
    ''' success or the service code on failure. Text given to it is URL-decoded once more before
    ''' parsing.
    ''' </summary>
    Private Function OCARD_Parse(psMsg As String, ByRef puData As UDT_OCARD) As String
        On Error GoTo ErrorHandler
        Dim jResult As Newtonsoft.Json.Linq.JObject
        Dim sLine As String
        Dim sQuote As String = """"

        psMsg = System.Web.HttpUtility.UrlDecode(psMsg)

        jResult = JsonConvert.DeserializeObject(Of JObject)(psMsg)

        puData.ReturnCode = jResult("code")
        puData.ReturnCode = bmBase.FixLenRightWith0(puData.ReturnCode, 4)

        ' Only "0500" goes on to read data. "0305" clears the saved OPDATE and TOKEN registry
        ' settings under BK3/OCARD and asks the user to retry. "0495" reports an unusable gift
        ' voucher and adds the service's msg text after a colon when msg is present.
        Select Case puData.ReturnCode
            Case "0500"
                puData.ReturnCode = "0000"
            Case "0305" 'Token error
                Call SaveSetting("BK3", "OCARD", "OPDATE", "")
                Call SaveSetting("BK3", "OCARD", "TOKEN", "")
                puData.ReturnMsg = "作業錯誤_代碼:" & puData.ReturnCode & " 請再嘗試一次"
                Return puData.ReturnCode

            Case "0495"
                Dim sMsg As String
                sMsg = ""
                If jResult("msg") IsNot Nothing Then
                    sMsg = jResult("msg")
                    sMsg = ":" & sMsg
                End If
                puData.ReturnMsg = "這張禮物券無法使用" & sMsg
                Return puData.ReturnCode
            Case Else
                puData.ReturnMsg = "作業錯誤_代碼:" & puData.ReturnCode
                Return puData.ReturnCode
        End Select


        ' Each MsgType reads its own JSON shape. A missing node makes the indexing fail, which
        ' lands in ErrorHandler with puData only partly filled and the function returning Nothing.
        Select Case puData.MsgType
            Case "VIPLEVEL"
                Dim items = jResult("data")("vip")
                Dim itemArray As JArray = DirectCast(items, JArray)
                puData.VIPLevelString = ""
                ' The data.vip items are joined into "id|name" pairs separated by commas. For
                ' example, ids 1 and 2 named A and B give "1|A,2|B". An array element that is not
                ' an object makes the cast fail.
                For Each item As JObject In itemArray
                    If puData.VIPLevelString <> "" Then
                        puData.VIPLevelString &= ","
                    End If
                    puData.VIPLevelString &= item("id").ToString & "|" & item("name").ToString
                Next

            Case "AUTH"
                puData.Token = jResult("data")("token")
                puData.UID = jResult("data")("uid")

            Case "VIPQUERY"
                puData.Mobile = Trim(jResult("data")("user")("cell"))
                sLine = Trim(jResult("data")("user")("name"))
                Dim simpleUnicode As New UnicodeEncoding()
                Dim bUserName As Byte() = simpleUnicode.GetBytes(sLine)
                puData.User = simpleUnicode.GetString(bUserName)
                puData.VIPName = ""
                ' VIPName stays "" when vip_name is absent or empty, rather than failing in Trim.
                If Not String.IsNullOrEmpty(jResult("data")("user")("vip_name")) Then
                    puData.VIPName = Trim(jResult("data")("user")("vip_name"))
                End If

                puData.CashDiscount = 0
                puData.TotalPoint = 0
                ' QueryType chooses which balances to read. "2" adds VIP_Discount from
                ' vip.pos_code. "3" adds the carrier code. "4" adds the carrier code and the
                ' deposit. Any other value reads only point_card.point, so CashDiscount stays 0.
                Select Case puData.QueryType
                    Case "2"
                        puData.TotalPoint = Trim(jResult("data")("cash_discount")("total_point"))
                        puData.CashDiscount = Trim(jResult("data")("cash_discount")("allowed_discount"))
                        puData.VIP_Discount = ValFS(Trim(jResult("data")("vip")("pos_code")))

                    Case "3"
                        puData.TotalPoint = Trim(jResult("data")("cash_discount")("total_point"))
                        puData.CashDiscount = Trim(jResult("data")("cash_discount")("allowed_discount"))
                        puData.Carrier = Trim(jResult("data")("carrier")("code"))
                    Case "4"
                        puData.TotalPoint = Trim(jResult("data")("cash_discount")("total_point"))
                        puData.CashDiscount = Trim(jResult("data")("cash_discount")("allowed_discount"))
                        puData.Carrier = Trim(jResult("data")("carrier")("code"))
                        puData.Deposit = Trim(jResult("data")("deposit"))
                    Case Else
                        puData.TotalPoint = Trim(jResult("data")("point_card")("point"))
                End Select
            Case "CASHDIST"
                puData.CashDiscount = Trim(jResult("data")("result")("cash_discount"))
                puData.TxnPoint = Trim(jResult("data")("result")("point"))
                puData.TotalPoint = Trim(jResult("data")("result")("total_point"))

            Case "USERDATA"
                puData.Mobile = Trim(jResult("data")("user")("cell"))
            Case "GETPOINT"
                puData.TxnPoint = jResult("data")("result")("point").ToString
                puData.TotalPoint = jResult("data")("result")("total_point").ToString
                puData.TxnAmt = jResult("data")("result")("spend").ToString
                puData.BonusPoint = jResult("data")("result")("bonus_point").ToString

            Case "MIXTRANS"
                puData.TxnPoint = "0"
                puData.TotalPoint = jResult("data")("point")("total_point").ToString
                puData.TxnAmt = "0"
                puData.BonusPoint = "0"

            Case "REDEEM"
                ' An empty profile array cannot be indexed by "cell", so the raw text is checked
                ' first. The check matches only the exact text "profile":[] with no spaces, so a
                ' reply formatted as "profile": [] would still be indexed.
                If InStr(psMsg, sQuote & "profile" & sQuote & ":[]") = 0 Then
                    puData.Mobile = Trim(jResult("data")("profile")("cell"))
                    puData.id = Trim(jResult("data")("profile")("id"))
                End If
                puData.POS_Code = jResult("data")("result")("pos_code")
                ' point and total_point are optional. When either is absent, the value that puData
                ' already held is kept.
                If jResult("data")("result")("point") IsNot Nothing Then
                    puData.TxnPoint = jResult("data")("result")("point")
                End If
                If jResult("data")("result")("total_point") IsNot Nothing Then
                    puData.TotalPoint = jResult("data")("result")("total_point")
                End If
            Case "XXREDEEM"
                puData.POS_Code = jResult("data")("pos_code")
                puData.TxnPoint = jResult("data")("point")
                puData.TotalPoint = jResult("data")("total_point")

            Case "VOIDTXN"
                ' Here data is an array, and only its first element is read.
                puData.TxnPoint = ValFS(jResult("data")(0)("point").ToString)
                puData.TotalPoint = ValFS(jResult("data")(0)("total_point").ToString)
                puData.Mobile = Trim(jResult("data")(0)("cell"))
        End Select


        ' A mobile number in international form is turned into local form. For example,
        ' "886912345678" becomes "0" followed by the text from the 4th character, giving
        ' "0912345678".
        If puData.Mobile <> "" Then
            If LeftFS(puData.Mobile, 3) = "886" Then
                puData.Mobile = "0" & Mid(puData.Mobile, 4)
            End If
        End If
        OCARD_Parse = puData.ReturnCode
        Exit Function

ErrorExit:
        On Error Resume Next
        Exit Function
ErrorHandler:
        Call bmBase.ErrorSave("OCARD_Parse", "")
        Resume ErrorExit
        Resume Next
    End Function
    ''' <summary>
    ''' Reads a Mohist reply without a JSON parser. Braces, brackets, spaces and line breaks are
    ''' removed, the text is split on commas, quotes are dropped, and each item is split on colons.
    ''' The lowercased key then picks the field. A value that contains a comma or colon is cut at
    ''' that character, spaces inside values such as ProdName are lost, and an item with no colon
    ''' raises an error through sPart(1).
    ''' </summary>
    Private Function Mohist_Parse(psMsg As String, ByRef puData As UDT_Mohist) As String
        On Error GoTo ErrorHandler

        Dim sTemp As String

        Dim sQuote As String = """"
        sTemp = Replace(psMsg, "{", "")
        sTemp = Replace(sTemp, "}", "")
        sTemp = Replace(sTemp, " ", "")
        sTemp = Replace(sTemp, vbCr, "")
        sTemp = Replace(sTemp, vbLf, "")

        sTemp = Replace(sTemp, "[", "")
        sTemp = Replace(sTemp, "]", "")


        Dim sItem() As String, sPart() As String

        sItem = Split(sTemp, ",")
        For Each Item As String In sItem
            sTemp = Replace(Item, sQuote, "")
            sPart = Split(sTemp, ":")
            Select Case sPart(0).ToLower
                Case "qr_no"
                    puData.QRNo = sPart(1)
                Case "tickno"
                    puData.TKNo = sPart(1)
                Case "prodno"
                    puData.ProdNo = sPart(1)
                Case "prodname"
                    puData.ProdName = sPart(1)
                Case "returndata"
                    ' Brackets and braces are already removed, so a nested reply such as
                    ' "ReturnData":{"Point":"10"} becomes ReturnData:Point:10. The number is then
                    ' the third part, sPart(2), which here is 10.
                    puData.Point = ValFS(sPart(2))
                Case "prodamt"
                    puData.Amt = sPart(1)
                Case "prodcost"
                    puData.Cost = sPart(1)
                Case "specialyn"
                    puData.SpecialYN = sPart(1)
                Case "specialdates"
                    puData.SpecialDateB = sPart(1)
                Case "specialdatee"
                    puData.SpecialDateE = sPart(1)
                Case "tickstatus"
                    puData.TKStatus = sPart(1)
                Case "useddate"
                    puData.UsedDate = sPart(1)
                Case "canceldate"
                    puData.CancelDate = sPart(1)
                Case "returncode"
                    puData.ReturnCode = sPart(1)
                Case "returnmsg"
                    puData.ReturnMsg = sPart(1)
            End Select
        Next

        Mohist_Parse = puData.ReturnCode
        Exit Function

ErrorExit:
        On Error Resume Next
        Exit Function
ErrorHandler:
        Call bmBase.ErrorSave("Mohist_Parse", "")
        Resume ErrorExit
        Resume Next
    End Function
    ''' <summary>
    ''' Wraps a value in double quotes after removing any quotes already in it and trimming it. For
    ''' example, ` a"b ` becomes "ab". Both branches give the same result, and an input of Nothing
    ''' becomes a pair of empty quotes.
    ''' </summary>
    Private Function DQuotStr(ByVal pvStr As String) As String
        Dim sQuote As String = """"

        If InStr(1, pvStr, sQuote) > 0 Then
            DQuotStr = sQuote & Trim(Replace(pvStr, sQuote, "")) & sQuote
        Else
            DQuotStr = sQuote & Trim(pvStr) & sQuote
        End If
    End Function

End Class
