' Posts a fixed JSON request to a local recognition endpoint and turns the reply into a
' comma-separated list of top candidate product codes. ProcessMessage ignores both of its
' arguments and calls SendData_Post. It deserializes the reply into the nested response classes
' and puts the codes in _ReturnMessage, which ReturnMessage exposes. The function returns a status
' code: 0000 on success, 9002 when the reply is empty, and XXXX when parsing fails. _ReturnMessage
' is cleared at the start of every call, so it only describes the latest call.
Imports Newtonsoft.Json
Imports System.IO
Imports System.Web
Imports System.Text.RegularExpressions
Public Class VSCY
    Implements IWebService
    Private _ReturnMessage As String = ""
    Public ReadOnly Property ReturnMessage As String Implements IWebService.ReturnMessage
        Get
            Return _ReturnMessage
        End Get
    End Property

    Public Class VSCY_ResponseData
        Public Property Code As String = ""
        Public Property Data As VSCY_Data
    End Class
    Public Class VSCY_Data
        Public Property Result As List(Of VSCY_ResultData)
    End Class
    Public Class VSCY_ResultData
        Public Property Topk_Candidates As List(Of VSCY_ProductData)
    End Class
    Public Class VSCY_ProductData
        Public Property Product_Code As String = ""
        Public Property Product_Name As String = ""
        Public Property Confidence_Level As String = ""
    End Class


    Public Function ProcessMessage(MsgType As String, MsgIn As String) As String Implements IWebService.ProcessMessage
        Dim sRet As String


        Dim strData As String
        _ReturnMessage = ""
        strData = SendData_Post()

        sRet = ""
        If strData = "" Then
            _ReturnMessage = "伺服器沒有回傳資料"
            Return "9002"
        End If


        Try
            Dim OData As VSCY_ResponseData
            OData = JsonConvert.DeserializeObject(Of VSCY_ResponseData)(strData)

            ' Results are joined in order, so two results whose first candidates are A and B give
            ' "A,B". Only Topk_Candidates(0) is read. An empty candidate list, or a reply without
            ' Data, throws and ends in the Catch with XXXX.
            For Each Prd In OData.Data.Result
                If _ReturnMessage <> "" Then _ReturnMessage &= ","
                _ReturnMessage &= Prd.Topk_Candidates(0).Product_Code
            Next

            sRet = "0000"

        Catch ex As Exception
            If strData = "" Then
                _ReturnMessage = "資料解析錯誤"
                Return "9002"
            End If

            WriteErr(ex, "VSCY.ProcessMessage", gERRFile)
            _ReturnMessage = "資料解析錯誤"
            Return "XXXX"
        End Try


        Return sRet
    End Function
    Private Function SendData_Post() As String
        Dim strResponse As String = ""


        Dim httpUrl As String = "http://127.0.0.1:1688/api/v2/recognition"
        WriteLog("送出的網址:" & vbCrLf & httpUrl, gLOGFile)

        ' The request body is always the same, and nothing from ProcessMessage's arguments is
        ' sent.
        Dim RQJSON As String = "{" & QuotDStr("response_image") & ":false }"

        WriteLog("送出的訊息:" & vbCrLf & RQJSON, gLOGFile)

        Dim param As Byte() = System.Text.Encoding.UTF8.GetBytes(RQJSON)
        ' 建立Post用http request
        Dim req As System.Net.WebRequest = System.Net.WebRequest.Create(httpUrl)
        req.Method = "POST"
        req.ContentType = "application/json"

        ' 寫入Post參數
        Dim reqStream As System.IO.Stream = Nothing
        Try
            req.ContentLength = param.Length
            reqStream = req.GetRequestStream()
            reqStream.Write(param, 0, param.Length)
            reqStream.Close()
        Catch ex As Exception
            WriteErr(ex, "MILK_Post.RequestWrite", gERRFile)
            WriteLog("ERROR : " & ex.Message)
            If reqStream IsNot Nothing Then reqStream.Close()
        End Try

        Dim resStream As System.IO.Stream = Nothing
        Try
            ' If a WebException carries a response, such as an HTTP error status, its body is
            ' still read and returned, so ProcessMessage tries to parse it. If there is no
            ' response, an empty string comes back, which ProcessMessage reports as 9002.
            resStream = req.GetResponse().GetResponseStream()
        Catch ex As Net.WebException
            If ex.Response Is Nothing Then
                WriteErr(ex, "VSCYPost.ResponseRead", gERRFile)
                Return ""
            End If
            resStream = ex.Response.GetResponseStream()
        Catch ex As Exception
            WriteErr(ex, "VSCYPost.ResponseRead", gERRFile)
            Return ""
        End Try


        Dim sr As New System.IO.StreamReader(resStream, System.Text.Encoding.UTF8)
        strResponse = sr.ReadToEnd

        sr.Close()
        resStream.Close()



        ' The reply is parsed as it comes; only the logged copy is unescaped and URL-decoded.
        WriteLog("收到的訊息:" & vbCrLf & System.Web.HttpUtility.UrlDecode(System.Text.RegularExpressions.Regex.Unescape(strResponse)), gLOGFile)

        Return strResponse
    End Function

End Class
