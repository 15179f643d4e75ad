Imports System.IO
Imports System.Net

Public Module HTTPSUpload


    ''' <summary>
    ''' In demo mode no credentials are sent and "DEMO" is logged as the user.
    ''' </summary>
    Public ReadOnly Property DemoMode As Boolean
        Get
            Return CYNORENMobileDBBuild.DemoMode
        End Get
    End Property

    ''' <summary>
    ''' Uploads a SQL file to a remote server using HTTPS POST with Basic Auth
    ''' </summary>
    ''' <param name="filePath">Path to the file to upload</param>
    ''' <param name="uploadUrl">URL of the upload endpoint</param>
    ''' <param name="serverFileName">Filename to use on the server</param>
    ''' <returns>True if upload succeeded, False otherwise</returns>
    Public Function UploadSQLFile(filePath As String, uploadUrl As String, serverFileName As String) As Boolean
        ' Every failure path returns False, so no exception leaves this function.
        Try
            ' Log the upload request
            Dim authUsername As String = If(DemoMode, "DEMO", UploadFile.username)
            AuthLogger.LogServerRequest("UPLOAD", uploadUrl, authUsername, $"File: {serverFileName}")
            Dim request As HttpWebRequest = CType(HttpWebRequest.Create(uploadUrl), HttpWebRequest)
            request.Method = "POST"
            request.ContentType = "application/octet-stream"
            request.KeepAlive = True
            request.Timeout = 300000 ' 5 minutes timeout
            request.ReadWriteTimeout = 300000
            request.ProtocolVersion = HttpVersion.Version11
            ' Without write buffering, either SendChunked or ContentLength must be set before
            ' GetRequestStream, or that call throws.
            request.AllowWriteStreamBuffering = False ' Stream directly without buffering

            ' Get file size for progress tracking
            Dim fileInfo As New FileInfo(filePath)

            ' For very large files, use Content-Length instead of chunked encoding
            ' This is more memory-efficient and avoids ISAPI buffer issues
            If fileInfo.Length > 10485760 Then ' Use Content-Length for files over 10MB
                ' The threshold is 10 × 1024 × 1024 bytes. A file of exactly 10485760 bytes still
                ' goes chunked.
                request.SendChunked = False
                request.ContentLength = fileInfo.Length
                Logger.Log(CYNORENMobileDBBuild.logfilepath, $"Large file detected ({fileInfo.Length:N0} bytes), using Content-Length instead of chunked transfer", LogLevel.Info)
            Else
                request.SendChunked = True
            End If

            ' Explicitly set TLS version
            System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            ' Extract just the filename without folders for the Content-Disposition header
            Dim filenameOnly As String = Path.GetFileName(serverFileName)
            ' Path.GetFileName drops any folders, so "a/b/data.sql" is sent as "data.sql".
            request.Headers.Add("Content-Disposition", $"attachment; filename=""{filenameOnly}""")

            ' Log filenames
            Logger.Log(CYNORENMobileDBBuild.logfilepath, $"Uploading file: {filenameOnly}", LogLevel.Info)
            Logger.Log(CYNORENMobileDBBuild.logfilepath, $"Content-Disposition header: attachment; filename=""{filenameOnly}""", LogLevel.Info)
            Logger.Log(CYNORENMobileDBBuild.logfilepath, $"Content-Type: {request.ContentType}", LogLevel.Info)
            Logger.Log(CYNORENMobileDBBuild.logfilepath, $"SendChunked: {request.SendChunked}", LogLevel.Info)
            If Not request.SendChunked Then
                Logger.Log(CYNORENMobileDBBuild.logfilepath, $"Content-Length: {request.ContentLength}", LogLevel.Info)
            End If

            ' Add Basic Authentication (unless in Demo Mode)
            If Not DemoMode Then
                request.Credentials = New NetworkCredential(UploadFile.username, UploadFile.password)
                ' PreAuthenticate alone sends credentials only after a first challenge. The
                ' explicit header below sends them on the first request.
                request.PreAuthenticate = True

                ' Also add explicit Authorization header
                Dim credentials As String = Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes($"{UploadFile.username}:{UploadFile.password}"))
                request.Headers.Add("Authorization", $"Basic {credentials}")
            End If

            ' Upload the file
            Dim totalBytes As Long = fileInfo.Length
            Dim uploadedBytes As Long = 0
            Dim lastProgressUpdate As DateTime = DateTime.Now

            Using requestStream As Stream = request.GetRequestStream()
                Using fileStream As New FileStream(filePath, FileMode.Open, FileAccess.Read)
                    Dim buffer As Byte() = New Byte(8191) {} ' 8KB buffer
                    Dim bytesRead As Integer

                    Do
                        bytesRead = fileStream.Read(buffer, 0, buffer.Length)
                        If bytesRead > 0 Then
                            requestStream.Write(buffer, 0, bytesRead)
                            uploadedBytes += bytesRead

                            ' Progress tracking once 10MB have been sent, at most every 5 seconds
                            If uploadedBytes - (uploadedBytes Mod 10485760) > 0 Then
                                If DateTime.Now.Subtract(lastProgressUpdate).TotalSeconds > 5 Then
                                    ' 1048576 bytes is 1 MB, so 15728640 bytes logs as 15.0MB.
                                    Dim uploadedMB As Double = Math.Round(uploadedBytes / 1048576.0, 1)
                                    Dim totalMB As Double = Math.Round(totalBytes / 1048576.0, 1)
                                    Logger.Log(CYNORENMobileDBBuild.logfilepath, $"Upload progress: {uploadedMB}MB / {totalMB}MB", LogLevel.Info)
                                    lastProgressUpdate = DateTime.Now
                                End If
                            End If
                        End If
                    Loop While bytesRead > 0

                    ' Ensure all data is flushed and sent
                    requestStream.Flush()
                End Using

                ' This counts bytes written to the request stream. It does not show that the
                ' server accepted them.
                Logger.Log(CYNORENMobileDBBuild.logfilepath, $"Uploaded {serverFileName}: {uploadedBytes:N0} bytes", LogLevel.Info)
            End Using

            ' Get the response
            Using response As WebResponse = request.GetResponse()
                ' GetResponse throws WebException for non-success status codes. Reaching this line
                ' means the status was a success, and the body is logged but never checked.
                Dim statusCode As Integer = CType(response, HttpWebResponse).StatusCode
                Using reader As New StreamReader(response.GetResponseStream())
                    Dim responseText As String = reader.ReadToEnd()

                    ' Log response and successful authentication
                    AuthLogger.LogServerResponse("UPLOAD", uploadUrl, authUsername, statusCode, responseText)
                    AuthLogger.LogAuthAttempt("UPLOAD", uploadUrl, authUsername, True)

                    Logger.Log(CYNORENMobileDBBuild.logfilepath, $"Server response: {responseText}", LogLevel.Info)
                    Return True
                End Using
            End Using

        Catch ex As WebException
            Dim errorMessage As String = $"HTTPS Upload Error: {ex.Message}"
            Dim statusCode As Integer = 0
            Dim responseBody As String = ""

            ' Capture server response if available
            If ex.Response IsNot Nothing Then
                statusCode = CType(ex.Response, HttpWebResponse).StatusCode
                Using reader As New StreamReader(ex.Response.GetResponseStream())
                    responseBody = reader.ReadToEnd()
                    errorMessage &= vbCrLf & $"Server Response: {responseBody}"
                End Using
            End If

            ' Log failed authentication
            Dim authUsername As String = If(DemoMode, "DEMO", UploadFile.username)
            AuthLogger.LogServerResponse("UPLOAD", uploadUrl, authUsername, statusCode, responseBody)
            AuthLogger.LogAuthAttempt("UPLOAD", uploadUrl, authUsername, False, errorMessage)

            Logger.Log(CYNORENMobileDBBuild.logfilepath, errorMessage, LogLevel.Error)
            Return False

        Catch ex As Exception
            ' Log unexpected error
            Dim authUsername As String = If(DemoMode, "DEMO", UploadFile.username)
            AuthLogger.LogAuthAttempt("UPLOAD", uploadUrl, authUsername, False, ex.Message)

            Logger.Log(CYNORENMobileDBBuild.logfilepath, $"Failed to load to server: {ex.Message}", LogLevel.Error)
            Return False
        End Try
    End Function


End Module
