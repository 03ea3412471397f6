' Stand-in for MSXML's Microsoft.XMLHTTP: CreateObject("Microsoft.XMLHTTP") finds this class by its
' ProgId. It makes the request with System.Net, and only the members that TorneTor calls are here.
Imports System.IO
Imports System.Net

<System.Runtime.InteropServices.ProgId("Microsoft.XMLHTTP")>
Public Class XMLHTTP
    Private method As String
    Private url As String
    Public responseText As String = ""

    Public Sub open(ByVal bstrMethod As String, ByVal bstrUrl As String, Optional ByVal varAsync As Object = Nothing)
        method = bstrMethod
        url = bstrUrl
    End Sub

    ''' <summary>
    ''' A reply with an HTTP error status still gives its body; a refused connection throws.
    ''' </summary>
    Public Sub send(Optional ByVal varBody As Object = Nothing)
        Dim request As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
        request.Method = method
        request.KeepAlive = False
        Dim response As WebResponse
        Try
            response = request.GetResponse()
        Catch ex As WebException When ex.Response IsNot Nothing
            response = ex.Response
        End Try
        Using reader As New StreamReader(response.GetResponseStream())
            responseText = reader.ReadToEnd()
        End Using
        response.Close()
    End Sub
End Class
