' Stand-in for the cloud web API that SendFiles posts to (UriOrdenesCompra, UriCatalogos,
' UriEntradasSalidas, each followed by "/X-API-KEY/<token>"). That service cannot be reached
' from here, so this plain HttpListener on 127.0.0.1 takes its place:
'   WebApiStandIn.exe <port> <token> <folder>
' POST /api/<name>/X-API-KEY/<token> with the accepted token keeps the body in <folder> as
' NNNN_<name>.json and answers 200 with what it received (bytes, and the item count of each
' list at the top of the body or one object below it). A wrong token answers 401, a body that
' is not JSON 400, any other path or method 404.
Imports Newtonsoft.Json.Linq

Module Program
    Function Main(args As String()) As Integer
        If args.Length < 3 Then
            Console.Error.WriteLine("usage: WebApiStandIn.exe <port> <token> <folder>")
            Return 2
        End If
        Dim port As Integer = CInt(args(0))
        Dim token As String = args(1)
        Dim folder As String = args(2)
        Directory.CreateDirectory(folder)

        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Console.WriteLine("listening on http://127.0.0.1:" & port & "/")
        Console.Out.Flush()

        Do
            Dim ctx As HttpListenerContext = listener.GetContext()
            Try
                Handle(ctx, token, folder)
            Catch ex As Exception
                Console.Error.WriteLine(ex.Message)
                Try
                    ctx.Response.Abort()
                Catch
                End Try
            End Try
        Loop
    End Function

    Sub Handle(ctx As HttpListenerContext, token As String, folder As String)
        Dim req As HttpListenerRequest = ctx.Request
        ' /api/<name>/X-API-KEY/<token>
        Dim parts As String() = req.Url.AbsolutePath.Trim("/"c).Split("/"c)
        Dim status As Integer
        Dim answer As String
        If req.HttpMethod <> "POST" OrElse parts.Length <> 4 OrElse parts(0) <> "api" OrElse parts(2) <> "X-API-KEY" OrElse parts(1) = "" Then
            status = 404
            answer = "{""error"":""not found""}"
        ElseIf Uri.UnescapeDataString(parts(3)) <> token Then
            status = 401
            answer = "{""error"":""unauthorized""}"
        Else
            Dim body As Byte()
            Using ms As New MemoryStream()
                req.InputStream.CopyTo(ms)
                body = ms.ToArray()
            End Using
            Dim counts As New JObject()
            Try
                Dim root As JObject = JObject.Parse(Encoding.UTF8.GetString(body))
                For Each p As JProperty In root.Properties()
                    If p.Value.Type = JTokenType.Array Then
                        counts(p.Name) = CType(p.Value, JArray).Count
                    ElseIf p.Value.Type = JTokenType.Object Then
                        For Each q As JProperty In CType(p.Value, JObject).Properties()
                            If q.Value.Type = JTokenType.Array Then counts(p.Name & "." & q.Name) = CType(q.Value, JArray).Count
                        Next
                    End If
                Next
                Dim name As String = parts(1)
                Dim file As String = Path.Combine(folder, (Directory.GetFiles(folder, "*.json").Length + 1).ToString("0000") & "_" & name & ".json")
                IO.File.WriteAllBytes(file, body)
                status = 200
                answer = New JObject(New JProperty("received", name), New JProperty("file", Path.GetFileName(file)),
                                     New JProperty("bytes", body.Length), New JProperty("counts", counts)).ToString(Newtonsoft.Json.Formatting.None)
            Catch ex As Newtonsoft.Json.JsonException
                status = 400
                answer = New JObject(New JProperty("error", ex.Message)).ToString(Newtonsoft.Json.Formatting.None)
            End Try
        End If
        Console.WriteLine(req.HttpMethod & " " & req.Url.AbsolutePath & " -> " & status & " " & answer)
        Console.Out.Flush()
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(answer)
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = "application/json"
        ctx.Response.ContentLength64 = bytes.Length
        ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
        ctx.Response.Close()
    End Sub
End Module
