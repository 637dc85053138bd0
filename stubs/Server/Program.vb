' Stand-in for the vendor's XBRL web API (token, validate, render, conversion jobs) and its
' download site (/downloads/...), served on 127.0.0.1 for the add-in's tests.
' mono Server.exe --port N --user U --password P [--site DIR]
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading.Tasks

Module Program
    Private ReadOnly Latin1 As Encoding = Encoding.GetEncoding(28591)
    Private ReadOnly Tokens As New HashSet(Of String)
    Private ReadOnly Jobs As New Dictionary(Of String, Job)
    Private User, Password, Site As String

    ' A job's result is computed a short moment after it was posted; status is "false" until then.
    Private Class Job
        Public Kind As String
        Public Result As Task(Of Outcome)
    End Class

    Sub Main(args As String())
        Dim port = ""
        For i = 0 To args.Length - 2
            Select Case args(i)
                Case "--port" : port = args(i + 1)
                Case "--user" : User = args(i + 1)
                Case "--password" : Password = args(i + 1)
                Case "--site" : Site = args(i + 1)
            End Select
        Next
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Console.WriteLine("Listening on http://127.0.0.1:" & port & "/")
        Do
            Dim ctx = listener.GetContext()
            Try
                Handle(ctx)
            Catch ex As Exception
                Send(ctx, 500, ex.Message)
            End Try
        Loop
    End Sub

    Private Sub Handle(ctx As HttpListenerContext)
        Dim req = ctx.Request
        Dim p = req.Url.AbsolutePath
        Dim body As Byte() = {}
        If req.HasEntityBody Then
            Using ms As New MemoryStream
                req.InputStream.CopyTo(ms)
                body = ms.ToArray()
            End Using
        End If

        If req.HttpMethod = "GET" AndAlso p.StartsWith("/downloads/") Then
            Dim file = If(Site Is Nothing, Nothing, Path.Combine(Site, Uri.UnescapeDataString(p.Substring(11)).Replace("/"c, Path.DirectorySeparatorChar)))
            If file Is Nothing OrElse Not IO.File.Exists(file) Then Send(ctx, 404, "") Else Send(ctx, 200, IO.File.ReadAllBytes(file))
            Return
        End If

        If req.HttpMethod = "POST" AndAlso p = "/connect/token" Then
            Dim form = ParseForm(Encoding.UTF8.GetString(body))
            If form.ContainsKey("username") AndAlso form.ContainsKey("password") AndAlso form("username") = User AndAlso form("password") = Password Then
                Dim token = Guid.NewGuid().ToString("N")
                Tokens.Add(token)
                Send(ctx, 200, "{""access_token"":""" & token & """}")
            Else
                Send(ctx, 400, "{""error"":""invalid_grant""}")
            End If
            Return
        End If

        If Not p.StartsWith("/api/") Then Send(ctx, 404, "") : Return
        Dim auth = If(req.Headers("Authorization"), "")
        If Not auth.StartsWith("bearer ", StringComparison.OrdinalIgnoreCase) OrElse Not Tokens.Contains(auth.Substring(7).Trim()) Then
            Send(ctx, 401, "")
            Return
        End If

        If req.HttpMethod = "POST" Then
            Dim parts = ParseMultipart(req.ContentType, body)
            Select Case p
                Case "/api/validate"
                    Send(ctx, 200, "{""validationId"":""" & NewJob("validate", Function() Xbrl.ForInstance(Utf8(parts("xbrl")), False)) & """}")
                Case "/api/render"
                    Dim json = req.QueryString("json") = "true"
                    Send(ctx, 200, "{""renderId"":""" & NewJob("render", Function() Xbrl.ForInstance(Utf8(parts("xbrl")), json)) & """}")
                Case "/api/conversion/convert"
                    Send(ctx, 200, NewJob("conversion", Function() Conversion.Run(parts("xlsx"))))
                Case Else
                    Send(ctx, 404, "")
            End Select
            Return
        End If

        ' GET /api/{kind}/{id}/{status|errors|report|xbrl}
        Dim seg = p.Trim("/"c).Split("/"c)
        Dim job As Job = Nothing
        If seg.Length <> 4 OrElse Not Jobs.TryGetValue(seg(2), job) OrElse job.Kind <> seg(1) Then Send(ctx, 404, "") : Return
        Select Case seg(3)
            Case "status" : Send(ctx, 200, If(job.Result.IsCompleted, "true", "false"))
            Case "errors" : Send(ctx, 200, job.Result.Result.Errors)
            Case "report" : Send(ctx, 200, job.Result.Result.Report)
            Case "xbrl" : Send(ctx, 200, job.Result.Result.Instance)
            Case Else : Send(ctx, 404, "")
        End Select
    End Sub

    Private Function NewJob(kind As String, work As Func(Of Outcome)) As String
        Dim id = Guid.NewGuid().ToString("N")
        Jobs(id) = New Job With {.Kind = kind, .Result = Task.Delay(1000).ContinueWith(Function(t) work())}
        Return id
    End Function

    Private Function Utf8(bytes As Byte()) As String
        Dim s = Encoding.UTF8.GetString(bytes)
        Return s.TrimStart(ChrW(&HFEFF))
    End Function

    Private Function ParseForm(s As String) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        For Each pair In s.Split("&"c)
            Dim kv = pair.Split({"="c}, 2)
            If kv.Length = 2 Then d(Uri.UnescapeDataString(kv(0).Replace("+", " "))) = Uri.UnescapeDataString(kv(1).Replace("+", " "))
        Next
        Return d
    End Function

    ' Multipart form data, worked on as Latin-1 text so that binary parts come back byte for byte.
    Private Function ParseMultipart(contentType As String, body As Byte()) As Dictionary(Of String, Byte())
        Dim parts As New Dictionary(Of String, Byte())
        Dim b = contentType.Substring(contentType.IndexOf("boundary=") + 9).Split(";"c)(0).Trim().Trim(""""c)
        Dim all = Latin1.GetString(body)
        For Each part In all.Split({"--" & b}, StringSplitOptions.None)
            Dim headEnd = part.IndexOf(vbCrLf & vbCrLf)
            If headEnd < 0 Then Continue For
            Dim name As String = Nothing
            For Each field In part.Substring(0, headEnd).Split({";"c, ControlChars.Cr, ControlChars.Lf})
                If field.Trim().StartsWith("name=") Then name = field.Trim().Substring(5).Trim(""""c)
            Next
            Dim content = part.Substring(headEnd + 4)
            If content.EndsWith(vbCrLf) Then content = content.Substring(0, content.Length - 2)
            If name IsNot Nothing Then parts(name) = Latin1.GetBytes(content)
        Next
        Return parts
    End Function

    Private Sub Send(ctx As HttpListenerContext, status As Integer, body As String)
        Send(ctx, status, New UTF8Encoding(False).GetBytes(If(body, "")))
    End Sub

    Private Sub Send(ctx As HttpListenerContext, status As Integer, body As Byte())
        ctx.Response.StatusCode = status
        ctx.Response.ContentLength64 = body.Length
        ctx.Response.OutputStream.Write(body, 0, body.Length)
        ctx.Response.Close()
    End Sub
End Module
