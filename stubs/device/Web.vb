' stands in for an access-control terminal: its HTTP interface (ISAPI with Basic authentication, event pictures)

Public Module Web
    Sub Start()
        Dim l As New HttpListener()
        l.Prefixes.Add("http://" & Program.HttpAddr & "/")
        l.Start()
        Dim t As New Thread(Sub()
                                Do
                                    Dim ctx = l.GetContext()
                                    Try
                                        Serve(ctx)
                                    Catch ex As Exception
                                        Console.WriteLine("http: " & ex.Message)
                                    End Try
                                    Try
                                        ctx.Response.Close()
                                    Catch
                                    End Try
                                Loop
                            End Sub) With {.IsBackground = True}
        t.Start()
    End Sub

    Function Authorized(req As HttpListenerRequest) As Boolean
        Dim h = req.Headers("Authorization")
        If h Is Nothing OrElse Not h.StartsWith("Basic ", StringComparison.OrdinalIgnoreCase) Then Return False
        Dim pair = Encoding.UTF8.GetString(Convert.FromBase64String(h.Substring(6).Trim))
        Return pair = Program.HttpUser & ":" & Program.HttpPassword
    End Function

    Sub Serve(ctx As HttpListenerContext)
        Dim req = ctx.Request, res = ctx.Response
        Dim body As Byte()
        Using ms As New MemoryStream
            req.InputStream.CopyTo(ms)
            body = ms.ToArray
        End Using
        Dim status = 200, mime = "application/json", data As Byte() = Nothing
        If Not Authorized(req) Then
            status = 401
            res.AddHeader("WWW-Authenticate", "Basic realm=""" & Program.Id & """")
            data = Encoding.UTF8.GetBytes("Unauthorized")
            mime = "text/plain"
        ElseIf req.HttpMethod = "GET" AndAlso req.Url.AbsolutePath.StartsWith("/pic/") Then
            Dim n = Val(IO.Path.GetFileNameWithoutExtension(req.Url.AbsolutePath))
            SyncLock St.Lk
                Dim e = St.Events.FirstOrDefault(Function(x) x.Serial = n AndAlso x.Pic IsNot Nothing)
                If e Is Nothing Then status = 404 : data = Encoding.UTF8.GetBytes("Not Found") Else data = e.Pic
            End SyncLock
            mime = If(status = 200, "image/jpeg", "text/plain")
        Else
            Dim r = Isapi.Handle(req.HttpMethod, req.Url.PathAndQuery, body)
            status = r.Status
            data = Encoding.UTF8.GetBytes(r.Body)
            If r.Body.StartsWith("<") Then mime = "application/xml"
        End If
        Console.WriteLine("http: {0} {1} -> {2}", req.HttpMethod, req.Url.PathAndQuery, status)
        res.StatusCode = status
        res.ContentType = mime
        res.ContentLength64 = data.Length
        res.OutputStream.Write(data, 0, data.Length)
    End Sub
End Module
