' Stand-in for the COM server Msxml2.XMLHTTP: a real HTTP request through System.Net, which follows
' the machine's proxy setting (http_proxy, WebRequest.DefaultWebProxy). Requests are synchronous.
Imports System.Runtime.InteropServices

<ProgId("Msxml2.XMLHTTP")>
Public Class XMLHTTP
    Private Request As Net.WebRequest
    Public Property responseText As String

    Public Sub Open(bstrMethod As String, bstrUrl As String, Optional varAsync As Object = False)
        Request = Net.WebRequest.Create(bstrUrl)
        Request.Method = bstrMethod
    End Sub

    Public Sub send(Optional varBody As Object = Nothing)
        Using response = Request.GetResponse(), reader As New IO.StreamReader(response.GetResponseStream(), Text.Encoding.UTF8)
            responseText = reader.ReadToEnd()
        End Using
    End Sub
End Class
