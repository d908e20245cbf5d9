' The stand-in program: serves every outside service that DRALETO calls, on 127.0.0.1 only.
' One HTTP port (HttpPort) carries each web stand-in under its own path prefix; each socket
' stand-in listens on its own TCP port. Stand-ins are found by reflection: a class that
' implements IHttpStub or ITcpStub is started without being named here.
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading

''' <summary>One HTTP request as a web stand-in sees it.</summary>
Public Class StubRequest
    Public Method As String
    ''' <summary>The path below the stand-in's prefix, without the leading slash.</summary>
    Public Path As String
    Public Query As Specialized.NameValueCollection
    Public Headers As Specialized.NameValueCollection
    Public Body As String
End Class

''' <summary>A web stand-in: answers the requests whose path starts with its prefix.</summary>
Public Interface IHttpStub
    ''' <summary>Path prefix such as "/eden/", lower case.</summary>
    ReadOnly Property Prefix As String
    ''' <summary>Returns the reply body; sets psContentType and piStatus when not JSON and 200.</summary>
    Function Handle(pReq As StubRequest, ByRef piStatus As Integer, ByRef psContentType As String) As String
End Interface

''' <summary>A socket stand-in: one text request in, one text reply out, then the socket closes.</summary>
Public Interface ITcpStub
    ReadOnly Property Port As Integer
    Function Answer(psRequest As String) As String
End Interface

Module Program
    Public Const HttpPort As Integer = 18080
    Private mHttpStubs As New List(Of IHttpStub)

    Sub Main()
        For Each lType As Type In Assembly.GetExecutingAssembly.GetTypes
            If lType.IsClass AndAlso Not lType.IsAbstract Then
                If GetType(IHttpStub).IsAssignableFrom(lType) Then mHttpStubs.Add(CType(Activator.CreateInstance(lType), IHttpStub))
                If GetType(ITcpStub).IsAssignableFrom(lType) Then StartTcp(CType(Activator.CreateInstance(lType), ITcpStub))
            End If
        Next
        Dim lListener As New HttpListener
        lListener.Prefixes.Add("http://127.0.0.1:" & HttpPort & "/")
        lListener.Start()
        Console.WriteLine("stubs listening on 127.0.0.1:" & HttpPort)
        Do
            Dim lContext As HttpListenerContext = lListener.GetContext
            ThreadPool.QueueUserWorkItem(Sub() ServeHttp(lContext))
        Loop
    End Sub

    Private Sub ServeHttp(pContext As HttpListenerContext)
        Dim liStatus As Integer = 200
        Dim lsType As String = "application/json; charset=utf-8"
        Dim lsReply As String
        Try
            Dim lsPath As String = pContext.Request.Url.AbsolutePath
            Dim lReq As New StubRequest With {.Method = pContext.Request.HttpMethod, .Query = pContext.Request.QueryString,
                                              .Headers = pContext.Request.Headers}
            Using lReader As New StreamReader(pContext.Request.InputStream, Encoding.UTF8)
                lReq.Body = lReader.ReadToEnd
            End Using
            Console.WriteLine(lReq.Method & " " & pContext.Request.Url.PathAndQuery & " " & lReq.Body)
            Dim lStub As IHttpStub = mHttpStubs.Where(Function(s) lsPath.StartsWith(s.Prefix, StringComparison.OrdinalIgnoreCase)).
                OrderByDescending(Function(s) s.Prefix.Length).FirstOrDefault
            If lsPath = "/ping" Then
                lsReply = "ok"
            ElseIf lStub Is Nothing Then
                liStatus = 404
                lsReply = "no stand-in for " & lsPath
            Else
                lReq.Path = lsPath.Substring(lStub.Prefix.Length)
                lsReply = lStub.Handle(lReq, liStatus, lsType)
            End If
        Catch ex As Exception
            liStatus = 500
            lsReply = ex.Message
        End Try
        Try
            Dim lbReply() As Byte = Encoding.UTF8.GetBytes(If(lsReply, ""))
            pContext.Response.StatusCode = liStatus
            pContext.Response.ContentType = lsType
            pContext.Response.ContentLength64 = lbReply.Length
            pContext.Response.OutputStream.Write(lbReply, 0, lbReply.Length)
            pContext.Response.Close()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub StartTcp(pStub As ITcpStub)
        Dim lListener As New TcpListener(IPAddress.Loopback, pStub.Port)
        lListener.Start()
        Dim lThread As New Thread(Sub()
                                      Do
                                          Dim lClient As TcpClient = lListener.AcceptTcpClient
                                          ThreadPool.QueueUserWorkItem(Sub() ServeTcp(pStub, lClient))
                                      Loop
                                  End Sub) With {.IsBackground = True}
        lThread.Start()
    End Sub

    ' The clients send one text and wait: read until no more data comes for a short while.
    Private Sub ServeTcp(pStub As ITcpStub, pClient As TcpClient)
        Try
            Using pClient
                Dim lStream As NetworkStream = pClient.GetStream
                Dim lData As New MemoryStream
                Dim lbBuf(8191) As Byte
                lStream.ReadTimeout = 10000
                Do
                    Dim liRead As Integer = lStream.Read(lbBuf, 0, lbBuf.Length)
                    If liRead <= 0 Then Exit Do
                    lData.Write(lbBuf, 0, liRead)
                    For i As Integer = 1 To 6
                        If lStream.DataAvailable Then Exit For
                        Thread.Sleep(50)
                    Next
                Loop While lStream.DataAvailable
                Dim lsRequest As String = Encoding.UTF8.GetString(lData.ToArray)
                Console.WriteLine("TCP " & pStub.Port & " " & lsRequest)
                Dim lbReply() As Byte = Encoding.UTF8.GetBytes(pStub.Answer(lsRequest))
                lStream.Write(lbReply, 0, lbReply.Length)
            End Using
        Catch ex As IOException
        End Try
    End Sub
End Module

''' <summary>The records that exist before a run, read from seed.txt beside the program.</summary>
Public Module Seed
    ''' <summary>The lines of one [SECTION] of seed.txt, blank lines and ";" comments left out.</summary>
    Public Function Lines(psSection As String) As List(Of String)
        Dim lLines As New List(Of String)
        Dim lbIn As Boolean = False
        For Each lsLine As String In File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "seed.txt"))
            lsLine = lsLine.Trim
            If lsLine.StartsWith("[") Then
                lbIn = String.Equals(lsLine, "[" & psSection & "]", StringComparison.OrdinalIgnoreCase)
            ElseIf lbIn AndAlso lsLine <> "" AndAlso Not lsLine.StartsWith(";") Then
                lLines.Add(lsLine)
            End If
        Next
        Return lLines
    End Function

    ''' <summary>The lines of [SECTION] split at "|", by their first field.</summary>
    Public Function Table(psSection As String) As Dictionary(Of String, String())
        Return Lines(psSection).Select(Function(l) l.Split("|"c)).ToDictionary(Function(a) a(0))
    End Function
End Module
