' Stand-in for the member portal's php scripts (validate_credentials, database_upload, database_upload_chunked,
' get-file-info, download_logs), served on this machine with HttpListener. It keeps its users in a file of
' name:password lines and stores what it receives in a storage folder:
'   <storage>/<user or demo>/<file>       uploaded databases and db-info.json
'   <storage>/chunks/<session>/<index>    chunks of an upload in progress
'   <storage>/logs/<user>/*.json          pending mobile log records (arrays), moved to delivered/ once served
' Usage: DbPortal.exe <users file> <storage folder> [prefix, default http://127.0.0.1:8080/CYNORENMobile/php_scripts/]
Imports System.IO
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json.Linq

Public Module DbPortal
    Private users As Dictionary(Of String, String)
    Private storage As String

    Sub Main(args As String())
        Dim listener As HttpListener = Start(args(0), args(1), If(args.Length > 2, args(2), "http://127.0.0.1:8080/CYNORENMobile/php_scripts/"))
        Console.WriteLine("Portal stand-in listening on " & listener.Prefixes.First())
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    ''' <summary>Starts serving on a background thread and returns the listener.</summary>
    Public Function Start(usersFile As String, storageFolder As String, prefix As String) As HttpListener
        users = File.ReadAllLines(usersFile).Where(Function(l) l.Contains(":")).ToDictionary(Function(l) l.Split(":"c)(0), Function(l) l.Substring(l.IndexOf(":"c) + 1))
        storage = storageFolder
        Dim listener As New HttpListener()
        listener.Prefixes.Add(prefix)
        listener.Start()
        Dim worker As New Threading.Thread(Sub()
                                               While listener.IsListening
                                                   Dim context As HttpListenerContext
                                                   Try
                                                       context = listener.GetContext()
                                                   Catch
                                                       Return
                                                   End Try
                                                   Handle(context)
                                               End While
                                           End Sub) With {.IsBackground = True}
        worker.Start()
        Return listener
    End Function

    Private Sub Handle(context As HttpListenerContext)
        Dim request As HttpListenerRequest = context.Request
        Dim script As String = request.Url.Segments.Last()
        Dim query As Specialized.NameValueCollection = request.QueryString
        Dim demo As Boolean = query("demo") = "true"
        Try
            ' Every script but a demo upload asks for Basic authentication.
            If Not demo AndAlso Not Authenticated(request) Then
                context.Response.AddHeader("WWW-Authenticate", "Basic realm=""CYNOREN""")
                Reply(context, 401, "Unauthorized")
                Return
            End If
            Dim folder As String = Path.Combine(storage, If(demo, "demo", If(query("username"), "")))
            Select Case script
                Case "validate_credentials.php"
                    Reply(context, 200, "{""success"":true}")
                Case "database_upload.php"
                    Directory.CreateDirectory(folder)
                    Using target As FileStream = File.Create(Path.Combine(folder, UploadName(request)))
                        request.InputStream.CopyTo(target)
                    End Using
                    Reply(context, 200, "File uploaded successfully")
                Case "database_upload_chunked.php"
                    Dim chunks As String = Path.Combine(storage, "chunks", Path.GetFileName(If(query("session"), request.Headers("X-Session-ID"))))
                    Directory.CreateDirectory(chunks)
                    If query("action") = "status" Then
                        Dim held As New JArray(Directory.GetFiles(chunks).Select(Function(f) Integer.Parse(Path.GetFileName(f))))
                        Reply(context, 200, New JObject From {{"success", True}, {"data", New JObject From {{"chunks", held}}}}.ToString())
                        Return
                    End If
                    Using target As FileStream = File.Create(Path.Combine(chunks, CInt(request.Headers("X-Chunk-Index")).ToString()))
                        request.InputStream.CopyTo(target)
                    End Using
                    Dim total As Integer = CInt(request.Headers("X-Total-Chunks"))
                    If Directory.GetFiles(chunks).Length = total Then
                        Directory.CreateDirectory(folder)
                        Using target As FileStream = File.Create(Path.Combine(folder, UploadName(request)))
                            For index As Integer = 0 To total - 1
                                Dim part As Byte() = File.ReadAllBytes(Path.Combine(chunks, index.ToString()))
                                target.Write(part, 0, part.Length)
                            Next
                        End Using
                        Directory.Delete(chunks, True)
                    End If
                    Reply(context, 200, "Chunk received")
                Case "get-file-info.php"
                    Dim stored As String = Path.Combine(folder, Path.GetFileName(query("filename")))
                    Reply(context, 200, If(File.Exists(stored), "{""success"":true,""data"":{""size_bytes"":" & New FileInfo(stored).Length & "}}", "{""success"":false}"))
                Case "download_logs.php"
                    Dim pending As String = Path.Combine(storage, "logs", query("username"))
                    Dim delivered As String = Path.Combine(pending, "delivered")
                    Directory.CreateDirectory(delivered)
                    Dim records As New JArray()
                    For Each logFile As String In Directory.GetFiles(pending, "*.json").OrderBy(Function(f) f)
                        For Each record As JToken In JArray.Parse(File.ReadAllText(logFile))
                            records.Add(record)
                        Next
                        File.Move(logFile, Path.Combine(delivered, Guid.NewGuid().ToString("N") & "_" & Path.GetFileName(logFile)))
                    Next
                    Reply(context, 200, records.ToString())
                Case Else
                    Reply(context, 404, "Not found")
            End Select
        Catch ex As Exception
            Console.WriteLine(script & ": " & ex.Message)
            Reply(context, 500, ex.Message)
        End Try
    End Sub

    Private Function Authenticated(request As HttpListenerRequest) As Boolean
        Dim header As String = request.Headers("Authorization")
        If header Is Nothing OrElse Not header.StartsWith("Basic ") Then Return False
        Dim pair As String = Encoding.ASCII.GetString(Convert.FromBase64String(header.Substring(6)))
        Dim name As String = pair.Split(":"c)(0)
        Return users.ContainsKey(name) AndAlso users(name) = pair.Substring(name.Length + 1)
    End Function

    ' The file name from Content-Disposition: attachment; filename="..."
    Private Function UploadName(request As HttpListenerRequest) As String
        Dim header As String = request.Headers("Content-Disposition")
        Return Path.GetFileName(header.Substring(header.IndexOf("filename=") + 9).Trim(""""c))
    End Function

    Private Sub Reply(context As HttpListenerContext, status As Integer, body As String)
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(body)
        context.Response.StatusCode = status
        context.Response.ContentLength64 = bytes.Length
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
        context.Response.Close()
    End Sub
End Module
