' Stand-in for the LINE Notify service (https://notify-api.line.me/api/notify), on loopback only.
' Usage: mono LineNotify.exe <port> [image-folder]
Module Program

    Private imageFolder As String = Nothing

    Function Main(args As String()) As Integer
        Dim port As Integer
        If args.Length < 1 OrElse Not Integer.TryParse(args(0), port) OrElse port < 1 OrElse port > 65535 Then
            Console.Error.WriteLine("usage: mono LineNotify.exe <port> [image-folder]")
            Return 2
        End If
        If args.Length > 1 Then
            imageFolder = args(1)
            Directory.CreateDirectory(imageFolder)
        End If
        Console.OutputEncoding = New UTF8Encoding(False)

        Dim listener As New HttpListener()
        ' Plain HTTP on the loopback address only, where the real LINE Notify service is reached
        ' over HTTPS.
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Console.WriteLine("LINE Notify stand-in listening on http://127.0.0.1:" & port & "/api/notify")
        Console.Out.Flush()
        Do
            Dim ctx As HttpListenerContext = listener.GetContext()
            Try
                Handle(ctx)
            Catch ex As Exception
                Console.WriteLine("  error: " & ex.Message)
                Try
                    Reply(ctx, 500, "{""status"":500,""message"":""" & ex.GetType().Name & """}")
                Catch
                End Try
            End Try
            Console.Out.Flush()
        Loop
    End Function

    Private Sub Handle(ctx As HttpListenerContext)
        Dim req As HttpListenerRequest = ctx.Request
        Console.WriteLine("[" & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "] " &
                          req.HttpMethod & " " & req.Url.AbsolutePath & " from " & req.RemoteEndPoint.ToString())

        Dim body As Byte()
        Using ms As New MemoryStream()
            req.InputStream.CopyTo(ms)
            body = ms.ToArray()
        End Using

        If req.HttpMethod <> "POST" OrElse req.Url.AbsolutePath.TrimEnd("/"c) <> "/api/notify" Then
            Console.WriteLine("  not found")
            Reply(ctx, 404, "{""status"":404,""message"":""Not Found""}")
            Return
        End If

        Dim auth As String = If(req.Headers("Authorization"), "")
        ' Any non-empty Bearer token is accepted and printed here. The real service checks the
        ' token and answers 401 for one it does not know.
        If Not auth.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase) OrElse auth.Substring(7).Trim() = "" Then
            Console.WriteLine("  no Bearer token: 401")
            Reply(ctx, 401, "{""status"":401,""message"":""Invalid access token""}")
            Return
        End If
        Console.WriteLine("  token: " & auth.Substring(7).Trim())

        Dim contentType As String = If(req.ContentType, "")
        If contentType.StartsWith("multipart/form-data", StringComparison.OrdinalIgnoreCase) Then
            ReadMultipart(contentType, body)
        Else
            ' The program sends "message=" & the URL-encoded text; the decoded text is printed.
            Dim text As String = Encoding.UTF8.GetString(body)
            Dim i As Integer = text.IndexOf("message=", StringComparison.Ordinal)
            ' Everything after the first "message=" up to the end of the body is printed, so
            ' fields sent after it stay in the text. The real service parses the form fields
            ' separately and refuses a request that has no message.
            Console.WriteLine("  message: " & If(i >= 0, WebUtility.UrlDecode(text.Substring(i + 8)), "(none) body=" & text))
        End If

        ' Every request that gets this far is answered 200, without the rate-limit headers the
        ' real service adds to its replies.
        Reply(ctx, 200, "{""status"":200,""message"":""ok""}")
    End Sub

    Private Sub ReadMultipart(contentType As String, body As Byte())
        Dim boundary As String = Nothing
        For Each p As String In contentType.Split(";"c)
            Dim kv As String = p.Trim()
            If kv.StartsWith("boundary=", StringComparison.OrdinalIgnoreCase) Then boundary = kv.Substring(9).Trim(""""c)
        Next
        If String.IsNullOrEmpty(boundary) Then
            Console.WriteLine("  multipart without boundary")
            Return
        End If

        Dim delim As Byte() = Encoding.ASCII.GetBytes("--" & boundary)
        Dim pos As Integer = IndexOf(body, delim, 0)
        While pos >= 0
            Dim start As Integer = pos + delim.Length
            If start + 1 < body.Length AndAlso body(start) = AscW("-"c) AndAlso body(start + 1) = AscW("-"c) Then Exit While
            Dim nextPos As Integer = IndexOf(body, delim, start)
            If nextPos < 0 Then Exit While
            Dim headerEnd As Integer = IndexOf(body, Encoding.ASCII.GetBytes(vbCrLf & vbCrLf), start)
            If headerEnd < 0 OrElse headerEnd > nextPos Then Exit While
            Dim headers As String = Encoding.UTF8.GetString(body, start, headerEnd - start)
            Dim dataStart As Integer = headerEnd + 4
            Dim dataLen As Integer = nextPos - 2 - dataStart ' the CRLF before the next delimiter
            If dataLen < 0 Then dataLen = 0
            Dim data(dataLen - 1) As Byte
            Array.Copy(body, dataStart, data, 0, dataLen)
            ShowPart(headers, data)
            pos = nextPos
        End While
    End Sub

    Private Sub ShowPart(headers As String, data As Byte())
        Dim name As String = HeaderParam(headers, "name")
        Dim fileName As String = HeaderParam(headers, "filename")
        If fileName Is Nothing Then
            Console.WriteLine("  " & If(name, "(unnamed)") & ": " & Encoding.UTF8.GetString(data))
            Return
        End If
        Dim line As String = "  " & If(name, "(unnamed)") & ": " & fileName & " (" & data.Length & " bytes)"
        If imageFolder IsNot Nothing Then
            Dim safe As String = Path.GetFileName(fileName.Replace("\"c, "/"c))
            If safe = "" Then safe = Guid.NewGuid().ToString() & ".jpg"
            Dim target As String = Path.Combine(imageFolder, safe)
            File.WriteAllBytes(target, data)
            line &= " saved to " & target
        End If
        Console.WriteLine(line)
    End Sub

    ' Value of a Content-Disposition parameter such as name=message or filename="x.jpg" (quoted or not).
    Private Function HeaderParam(headers As String, key As String) As String
        For Each h As String In headers.Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
            If Not h.StartsWith("Content-Disposition:", StringComparison.OrdinalIgnoreCase) Then Continue For
            For Each p As String In h.Substring(20).Split(";"c)
                Dim kv As String = p.Trim()
                If kv.StartsWith(key & "=", StringComparison.OrdinalIgnoreCase) Then Return kv.Substring(key.Length + 1).Trim(""""c)
            Next
        Next
        Return Nothing
    End Function

    Private Function IndexOf(hay As Byte(), needle As Byte(), from As Integer) As Integer
        For i As Integer = from To hay.Length - needle.Length
            Dim ok As Boolean = True
            For j As Integer = 0 To needle.Length - 1
                If hay(i + j) <> needle(j) Then
                    ok = False
                    Exit For
                End If
            Next
            If ok Then Return i
        Next
        Return -1
    End Function

    Private Sub Reply(ctx As HttpListenerContext, status As Integer, json As String)
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(json)
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = "application/json;charset=UTF-8"
        ctx.Response.ContentLength64 = bytes.Length
        ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
        ctx.Response.OutputStream.Close()
    End Sub

End Module
