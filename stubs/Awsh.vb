' Stands in for the hotel's AWS message service (AWSH channel, [AWSH] WebURL): one form field,
' messageProcessor, carrying an <aws_wrs> request; the answer is an <aws_wrs> reply.
Imports System.Xml.Linq

Public Class Awsh
    Implements IHttpStub

    Private Shared mHotels As New Dictionary(Of String, String)   ' hotel_cod -> name
    Private Shared mStan As Integer = 0

    Shared Sub New()
        For Each lsLine As String In Seed.Lines("AWSH")
            mHotels(lsLine.Split(","c)(0)) = lsLine.Split(","c)(1)
        Next
    End Sub

    Public ReadOnly Property Prefix As String Implements IHttpStub.Prefix
        Get
            Return "/awsh/"
        End Get
    End Property

    Public Function Handle(pReq As StubRequest, ByRef piStatus As Integer, ByRef psContentType As String) As String Implements IHttpStub.Handle
        psContentType = "text/xml; charset=utf-8"
        If Not pReq.Body.StartsWith("messageProcessor=") Then piStatus = 400 : Return "missing messageProcessor"
        Dim x As XElement = XDocument.Parse(pReq.Body.Substring("messageProcessor=".Length).Trim).Root
        Dim lsHotel As String = x.Element("hotel_cod").Value
        Dim lsCode As String = If(mHotels.ContainsKey(lsHotel), "0000", "0014")
        Dim liStan As Integer = Threading.Interlocked.Increment(mStan)
        Return New XElement("aws_wrs", New XElement("msg_typ", CInt(x.Element("msg_typ").Value) + 10),
                            New XElement("process_cod", x.Element("process_cod").Value), New XElement("stan", liStan.ToString("0000")),
                            New XElement("rsp_cod", lsCode), New XElement("hotel_nam", If(lsCode = "0000", mHotels(lsHotel), ""))).ToString(SaveOptions.DisableFormatting)
    End Function
End Class
