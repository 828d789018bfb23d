' Stand-in for the homework site and the product feed: a small loopback HTTP server.
' Serves fixed page files from the site folder, answers the remote service with SPASS through the
' program's own SpassSolver, and builds every other answer from what is sent.
Module Program

    ' stubs/site, seen from stubs/StubServer/bin/Debug/net48/.
    Private ReadOnly SiteDir As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "site"))
    Private KeptDir As String = Path.Combine(Path.GetTempPath(), "appeditor-stub")

    Sub Main(args As String())
        Dim prefix As String = If(args.Length > 0, args(0), "http://localhost:8765/")
        If Not prefix.EndsWith("/") Then prefix &= "/"
        Directory.CreateDirectory(KeptDir)
        Dim listener As New HttpListener()
        listener.Prefixes.Add(prefix)
        listener.Start()
        Console.WriteLine("listening on " & prefix)
        Do
            Dim ctx As HttpListenerContext = listener.GetContext()
            Try
                Handle(ctx)
            Catch ex As Exception
                Console.Error.WriteLine(ex.Message)
                Try
                    Send(ctx, 500, "text/plain", "Server error: " & ex.Message)
                Catch
                End Try
            End Try
        Loop
    End Sub

    Private Sub Handle(ctx As HttpListenerContext)
        Dim method As String = ctx.Request.HttpMethod.ToUpperInvariant()
        Dim p As String = ctx.Request.Url.AbsolutePath
        Console.WriteLine(method & " " & p)
        Dim m As Match = Regex.Match(p, "^/homework/exams/([a-z][a-z0-9-]*)/([a-z][a-z0-9-]*)\.html$")

        If method = "GET" AndAlso p = "/homework/index.html" Then
            SendFile(ctx, Path.Combine(SiteDir, "index.html"), "text/html")
        ElseIf method = "GET" AndAlso p = "/homework/catalog.xml" Then
            SendFile(ctx, Path.Combine(SiteDir, "catalog.xml"), "text/xml")
        ElseIf method = "GET" AndAlso m.Success Then
            SendFile(ctx, Path.Combine(SiteDir, "exams", m.Groups(1).Value, m.Groups(2).Value & ".html"), "text/html")
        ElseIf method = "POST" AndAlso p = "/homework/submit" Then
            Submit(ctx)
        ElseIf method = "GET" AndAlso p = "/feed/version.xml" Then
            Send(ctx, 200, "text/xml", "<version latest=""1.0.0.0"" minimum=""1.0.0.0"" />")
        ElseIf method = "POST" AndAlso p = "/feed/feedback" Then
            Dim f As NameValueCollection = ReadForm(ctx)
            Keep("feedback.txt", f)
            Send(ctx, 200, "text/html", "<p>Feedback</p><!--reply-->Thank you: feedback from client " &
                 HttpUtility.HtmlEncode(f("client")) & " recorded.<!--reply-->")
        ElseIf method = "POST" AndAlso p = "/feed/activate" Then
            ' A licence server stand-in: it never accepts a key, and repeats nothing it was sent.
            Send(ctx, 200, "text/plain", "KEY_REFUSED: this licence server accepts no key.")
        ElseIf method = "POST" AndAlso p = "/feed/remote" Then
            ' Sent ¬(solution ↔ answer): when SPASS proves its negation, the two agree everywhere.
            Dim first As String = ReadBody(ctx).Replace(vbCr, "").Split(ControlChars.Lf)(0)
            If New App.Editor.SpassSolver().Prove("¬(" & first & ")") Then
                Send(ctx, 200, "text/plain", "No counterexample found for: " & first)
            Else
                Send(ctx, 200, "text/plain", "A counterexample exists for: " & first)
            End If
        Else
            Send(ctx, 404, "text/plain", "Not found: " & method & " " & p)
        End If
    End Sub

    Private Sub Submit(ctx As HttpListenerContext)
        Dim f As NameValueCollection = ReadForm(ctx)
        Keep("submissions.txt", f)
        Dim answer As String = If(f("answer"), "").Replace(vbCr, "")
        Dim lines As Integer = answer.Split(ControlChars.Lf).Count(Function(l) l.Trim() <> "")
        Dim state As String = If(f("state"), "")
        Dim receipt As String = "Receipt: homework " & OneLine(f("homework")) & ", exam " & OneLine(f("exam")) &
                                " (state " & OneLine(state) & "), " & lines & " answer line" & If(lines = 1, "", "s") & " received"
        If String.Equals(state.Trim(), "Closed", StringComparison.OrdinalIgnoreCase) Then
            receipt &= " after the closing date and kept for the record."
        Else
            receipt &= " and accepted for review."
        End If
        Send(ctx, 200, "text/plain", receipt)
    End Sub

    ' Appends one record (time and every form field) to a kept file.
    Private Sub Keep(fileName As String, f As NameValueCollection)
        Dim sb As New StringBuilder()
        sb.AppendLine("--- " & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"))
        For Each k As String In f.AllKeys
            sb.AppendLine(k & ": " & If(f(k), "").Replace(vbCr, "").Replace(vbLf, vbLf & "    "))
        Next
        File.AppendAllText(Path.Combine(KeptDir, fileName), sb.ToString(), New UTF8Encoding(False))
    End Sub

    Private Function OneLine(s As String) As String
        Return If(s, "").Replace(vbCr, " ").Replace(vbLf, " ").Trim()
    End Function

    Private Function ReadBody(ctx As HttpListenerContext) As String
        Using r As New StreamReader(ctx.Request.InputStream, Encoding.UTF8)
            Return r.ReadToEnd()
        End Using
    End Function

    Private Function ReadForm(ctx As HttpListenerContext) As NameValueCollection
        Return HttpUtility.ParseQueryString(ReadBody(ctx), Encoding.UTF8)
    End Function

    Private Sub SendFile(ctx As HttpListenerContext, file As String, contentType As String)
        If IO.File.Exists(file) Then
            Send(ctx, 200, contentType, IO.File.ReadAllText(file, Encoding.UTF8))
        Else
            Send(ctx, 404, "text/plain", "Not found: " & ctx.Request.Url.AbsolutePath)
        End If
    End Sub

    Private Sub Send(ctx As HttpListenerContext, status As Integer, contentType As String, text As String)
        Dim bytes As Byte() = New UTF8Encoding(False).GetBytes(text)
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = contentType & "; charset=utf-8"
        ctx.Response.ContentLength64 = bytes.Length
        ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
        ctx.Response.OutputStream.Close()
    End Sub

End Module
