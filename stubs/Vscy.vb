' Stands in for the VSCY product recognition service on the POS, which class VSCY calls at the
' fixed address http://127.0.0.1:1688/api/v2/recognition. It listens there itself (started from
' the constructor); the items under the camera are seeded under [VSCY], one line per item with
' its candidates "code:name:confidence;...", and each result lists them best first.
Imports System.Threading

Public Class VscyService
    Implements IHttpStub

    Private Shared mItems As List(Of String)

    Public Sub New()
        mItems = Seed.Lines("VSCY")
        Dim lListener As New HttpListener
        lListener.Prefixes.Add("http://127.0.0.1:1688/")
        Try
            lListener.Start()
        Catch ex As Exception
            Console.WriteLine("VSCY stand-in cannot listen on 127.0.0.1:1688: " & ex.Message)
            Return
        End Try
        Dim lThread As New Thread(Sub()
                                      Do
                                          Dim lContext As HttpListenerContext = lListener.GetContext
                                          ThreadPool.QueueUserWorkItem(Sub() Serve(lContext))
                                      Loop
                                  End Sub) With {.IsBackground = True}
        lThread.Start()
    End Sub

    ' Not used: everything of this service arrives on port 1688.
    Public ReadOnly Property Prefix As String Implements IHttpStub.Prefix
        Get
            Return "/vscy-unused/"
        End Get
    End Property

    Public Function Handle(pReq As StubRequest, ByRef piStatus As Integer, ByRef psContentType As String) As String Implements IHttpStub.Handle
        piStatus = 404
        Return ""
    End Function

    Private Shared Sub Serve(pContext As HttpListenerContext)
        Dim lsBody As String
        Using lReader As New StreamReader(pContext.Request.InputStream, Encoding.UTF8)
            lsBody = lReader.ReadToEnd
        End Using
        Console.WriteLine("VSCY " & pContext.Request.HttpMethod & " " & pContext.Request.Url.AbsolutePath & " " & lsBody)
        Dim lReply As JObject
        Dim lReq As JObject = Nothing
        Try
            lReq = JObject.Parse(lsBody)
        Catch ex As Exception
        End Try
        If pContext.Request.HttpMethod <> "POST" OrElse pContext.Request.Url.AbsolutePath <> "/api/v2/recognition" OrElse
           lReq Is Nothing OrElse lReq("response_image") Is Nothing OrElse lReq("response_image").Type <> JTokenType.Boolean Then
            pContext.Response.StatusCode = 400
            lReply = New JObject From {{"code", "400"}, {"message", "bad request"}}
        Else
            Dim lResults As New JArray
            For Each lsItem As String In mItems
                Dim lCands = lsItem.Split(";"c).Select(Function(c) c.Split(":"c)).OrderByDescending(Function(c) CDbl(c(2)))
                lResults.Add(New JObject From {{"topk_candidates", New JArray(lCands.Select(Function(c) New JObject From {
                    {"product_code", c(0)}, {"product_name", c(1)}, {"confidence_level", c(2)}}))}})
            Next
            lReply = New JObject From {{"code", "0"}, {"data", New JObject From {{"result", lResults}}}}
            If CBool(lReq("response_image")) Then lReply("data")("image") = ""
        End If
        Dim lbReply() As Byte = Encoding.UTF8.GetBytes(lReply.ToString(Newtonsoft.Json.Formatting.None))
        pContext.Response.ContentType = "application/json; charset=utf-8"
        pContext.Response.ContentLength64 = lbReply.Length
        pContext.Response.OutputStream.Write(lbReply, 0, lbReply.Length)
        pContext.Response.Close()
    End Sub
End Class
