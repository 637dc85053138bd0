' Stand-in for the WinHttp COM library's WinHttpRequest: real HTTP through System.Net, with only
' the members the add-in calls.
Imports System.IO
Imports System.Net
Imports System.Text

Namespace WinHttp

    Public Enum WinHttpRequestCredTarget
        WinHttpRequestCredTargetServer = 0
        WinHttpRequestCredTargetProxy = 1
    End Enum

    Public Class WinHttpRequest
        Private request As HttpWebRequest
        Private response As HttpWebResponse
        Private body As String

        ''' <summary>
        ''' The async argument is ignored here and Send always blocks. WinHttp sends asynchronously
        ''' when it is True.
        ''' </summary>
        Public Sub Open(method As String, url As String, Optional async As Object = False)
            request = CType(WebRequest.Create(url), HttpWebRequest)
            request.Method = method
        End Sub

        Public Sub SetCredentials(userName As String, password As String, flags As WinHttpRequestCredTarget)
            If flags = WinHttpRequestCredTarget.WinHttpRequestCredTargetProxy Then
                If request.Proxy IsNot Nothing Then request.Proxy.Credentials = New NetworkCredential(userName, password)
            Else
                request.Credentials = New NetworkCredential(userName, password)
            End If
        End Sub

        Public Sub SetRequestHeader(header As String, value As String)
            If String.Equals(header, "Content-Type", StringComparison.OrdinalIgnoreCase) Then
                request.ContentType = value
            Else
                request.Headers(header) = value
            End If
        End Sub

        ''' <summary>
        ''' Setting 2 (HTTPREQUEST_PROXYSETTING_PROXY) sends the request through the given proxy.
        ''' </summary>
        Public Sub SetProxy(proxySetting As Integer, Optional proxyServer As Object = Nothing, Optional bypassList As Object = Nothing)
            ' The bypass list is ignored here. WinHttp sends hosts on that list past the proxy.
            If proxySetting = 2 Then request.Proxy = New WebProxy(CStr(proxyServer))
        End Sub

        Public Sub Send(Optional content As Object = Nothing)
            If content IsNot Nothing Then
                Dim bytes = Encoding.UTF8.GetBytes(CStr(content))
                request.ContentLength = bytes.Length
                Using s = request.GetRequestStream()
                    s.Write(bytes, 0, bytes.Length)
                End Using
            End If
            Try
                response = CType(request.GetResponse(), HttpWebResponse)
            Catch ex As WebException When ex.Response IsNot Nothing
                response = CType(ex.Response, HttpWebResponse)
            End Try
            Using reader As New StreamReader(response.GetResponseStream())
                body = reader.ReadToEnd()
            End Using
        End Sub

        Public ReadOnly Property Status As Integer
            Get
                Return CInt(response.StatusCode)
            End Get
        End Property

        Public ReadOnly Property ResponseText As String
            Get
                Return body
            End Get
        End Property
    End Class
End Namespace
