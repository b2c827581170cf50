' Stand-in for MSXML's MSXML2.ServerXMLHTTP.6.0: a real HTTP request; an HTTP error status is no exception.
Imports System.IO
Imports System.Net
Imports System.Runtime.InteropServices

''' <summary>
''' Open ignores async, unlike MSXML, where true makes Send return before the response arrives.
''' </summary>
<ProgId("MSXML2.ServerXMLHTTP.6.0")>
Public Class ServerXMLHTTP
    Private request As WebRequest

    Public Property responseText As String

    Public Sub Open(method As String, url As String, async As Boolean)
        request = WebRequest.Create(url)
        request.Method = method
    End Sub

    Public Sub Send()
        Dim response As WebResponse
        Try
            response = request.GetResponse()
        Catch ex As WebException When ex.Response IsNot Nothing
            response = ex.Response
        End Try
        Using reader As New StreamReader(response.GetResponseStream())
            responseText = reader.ReadToEnd()
        End Using
    End Sub
End Class
