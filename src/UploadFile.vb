' Publishes a locally built SQLite database and a generated db-info.json metadata file to a
' server, then confirms each remote copy by byte size. LoadToServer drives the flow: it checks
' that the database exists, then sends each file through UploadFileWithFallback, which tries FTP
' and then HTTPS for up to three attempts, and then through VerifyFileExistsAndSizeMatches, which
' checks over FTP and falls back to an HTTPS info endpoint. HTTPS uploads over 50 MB are split
' into resumable chunks keyed by a SHA-256 session id, and are retried with smaller chunks after
' timeouts. HTTPSUpload.DemoMode selects the local file, remote folder and query string
' throughout, and the module-level username and password supply Basic authentication in live mode.
Imports System.Data.SQLite
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports Newtonsoft.Json
Imports FluentFTP
Imports System.Threading
Imports Newtonsoft.Json.Linq

Module UploadFile
    ''' <summary>
    ''' Read from application settings once, when the module is first initialised, so a later change
    ''' to the setting does not reach this field during the same run.
    ''' </summary>
    Private ReadOnly FtpHost As String = My.Settings.FtpHost
    ''' <summary>
    ''' Port 21 is the standard FTP control port; with the Auto encryption mode used below, TLS is
    ''' negotiated on this same port rather than on a separate implicit-TLS port.
    ''' </summary>
    Private Const FtpPort As Integer = 21
    ''' <summary>
    ''' Lives in the same data folder as the database. LoadCredentials, SaveCredentials and
    ''' CredentialsExist all use this one path, so moving it moves the credential store for all
    ''' three.
    ''' </summary>
    Private ReadOnly CredFilePath As String = Path.Combine(My.Settings.DataFolder, "credentials.dat")

    ''' <summary>
    ''' Shared, mutable state: LoadCredentials and SaveCredentials write these, and every live-mode
    ''' HTTPS request in the module reads them for Basic authentication. An empty string means no
    ''' credentials are loaded, and ValidateUserCredentials treats that as failure.
    ''' </summary>
    Public username As String = ""
    Public password As String = ""
    ''' <summary>
    ''' Common return type for the FTP path, both HTTPS paths and each single chunk, despite its
    ''' name. Being a Structure, a value created with New has IsSuccess False and ErrorMessage
    ''' Nothing; only the FTP path ever sets UploadStatus.
    ''' </summary>
    Private Structure FtpUploadResult
        Public IsSuccess As Boolean
        Public UploadStatus As FtpStatus
        Public ErrorMessage As String
    End Structure

    ''' <summary>
    ''' Flattens an exception into one line: the outer message, then the first inner exception's
    ''' message only (deeper ones are dropped), then the full type name, e.g. "Unable to write data
    ''' | InnerException: connection reset | ExceptionType: System.IO.IOException".
    ''' IsLikelyConnectionTimeoutOrReset later scans this text, so phrases in the inner message
    ''' count too.
    ''' </summary>
    Private Function BuildDetailedExceptionMessage(ex As Exception) As String
        Dim builder As New System.Text.StringBuilder()
        builder.Append(ex.Message)
        If ex.InnerException IsNot Nothing Then
            builder.Append(" | InnerException: ")
            builder.Append(ex.InnerException.Message)
        End If
        builder.Append(" | ExceptionType: ")
        builder.Append(ex.GetType().FullName)
        Return builder.ToString()
    End Function

    ''' <summary>
    ''' Classifies a failure by substring match on its message; returns False for null, empty or
    ''' whitespace text. UploadFileViaHttpsChunkedAdaptive uses the result to decide whether a
    ''' smaller chunk size is worth trying. Example: "Chunk upload WebException: The operation has
    ''' timed out" lowercases to contain "timed out" and returns True.
    ''' </summary>
    Private Function IsLikelyConnectionTimeoutOrReset(errorMessage As String) As Boolean
        If String.IsNullOrWhiteSpace(errorMessage) Then
            Return False
        End If

        ' Culture-invariant lowercasing keeps the match independent of the machine's locale, so
        ' the lowercase phrases below match messages in any letter case.
        Dim msg As String = errorMessage.ToLowerInvariant()
        Return msg.Contains("forcibly closed by the remote host") _
            OrElse msg.Contains("unable to write data to the transport connection") _
            OrElse msg.Contains("timed out") _
            OrElse msg.Contains("timeout") _
            OrElse msg.Contains("connection was closed")
    End Function

    ' Dynamic server URL based on mode - uses CYNORENUsername for live mode
    Private Function GetServerUrl() As String
        ' Only read through the Server property. Live mode appends the build username as a query
        ' parameter, demo mode passes demo=true instead.
        If HTTPSUpload.DemoMode = False Then
            Return My.Settings.ServerUrl & "database_upload.php?username=" & CYNORENMobileDBBuild.CYNORENUsername
        Else
            Return My.Settings.ServerUrl & "database_upload.php?demo=true"
        End If
    End Function

    ' Separate DB file path for live mode based on CYNORENUsername
    Private Function GetFilePath() As String
        ' Live mode keeps one local database per username, demo mode one fixed file. LoadToServer
        ' builds the remote name with the same pattern, so the uploaded and verified name matches
        ' this local file name.
        If HTTPSUpload.DemoMode = False Then
            Return Path.Combine(My.Settings.DataFolder, "CYNORENMobile_" & CYNORENMobileDBBuild.CYNORENUsername & ".db3")
        Else
            Return Path.Combine(My.Settings.DataFolder, "CYNORENMobile_demo1.db3")
        End If
    End Function
    Private Function GetFtpUploadPath() As String
        ' Both paths end with a slash because callers append the file name directly, e.g. the live
        ' folder plus "db-info.json". The live path puts each user in their own folder under the
        ' members tree.
        If HTTPSUpload.DemoMode = False Then
            Return $"/members/CYNORENMobile/database/{CYNORENMobileDBBuild.CYNORENUsername}/"
        Else
            Return "/CYNORENMobile/"
        End If
    End Function
    ''' <summary>
    ''' Reads the DPAPI-protected JSON written by SaveCredentials. A missing file clears both fields
    ''' quietly; any failure along the way (decryption, JSON parsing, a missing key) deletes the
    ''' file, clears both fields and shows a message box, so the user must re-enter credentials. The
    ''' message box means this must run where UI can be shown.
    ''' </summary>
    Public Sub LoadCredentials()
        Try
            If File.Exists(CredFilePath) Then
                Dim encryptedBytes() As Byte = File.ReadAllBytes(CredFilePath)
                ' CurrentUser scope means only the same Windows account that saved the file can
                ' decrypt it. The entropy argument must stay Nothing here as long as
                ' SaveCredentials passes Nothing, or every existing file becomes unreadable.
                Dim decryptedBytes() As Byte = ProtectedData.Unprotect(encryptedBytes, Nothing, DataProtectionScope.CurrentUser)
                Dim decryptedJson As String = Encoding.UTF8.GetString(decryptedBytes)
                Dim creds As Dictionary(Of String, String) = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(decryptedJson)
                ' The indexer throws if either key is absent, and a JSON body of null leaves creds
                ' Nothing; both cases go to the Catch and are treated as a corrupted file.
                username = creds("username")
                password = creds("password")
            Else
                username = ""
                password = ""
            End If
        Catch ex As Exception
            ' Deletion has its own Try so that a locked or already-removed file cannot stop the
            ' fields from being cleared and the user from being told.
            Try
                File.Delete(CredFilePath)
            Catch
                ' Ignore errors during file deletion
            End Try
            username = ""
            password = ""
            MessageBox.Show("Credentials file was invalid or corrupted. Please re-enter your credentials.", "Credentials Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the pair under the same "username" and "password" keys LoadCredentials reads,
    ''' encrypts it for the current Windows user, creates the data folder if needed (no-op when it
    ''' exists) and overwrites any previous file. The in-memory fields change only after the write
    ''' succeeds, so a failed write leaves the old values in place.
    ''' </summary>
    Public Sub SaveCredentials(ByVal newUsername As String, ByVal newPassword As String)
        Dim credentials As New Dictionary(Of String, String) From {{"username", newUsername}, {"password", newPassword}}
        Dim json As String = JsonConvert.SerializeObject(credentials)
        Dim encryptedBytes() As Byte = ProtectedData.Protect(Encoding.UTF8.GetBytes(json), Nothing, DataProtectionScope.CurrentUser)
        Directory.CreateDirectory(Path.GetDirectoryName(CredFilePath))
        File.WriteAllBytes(CredFilePath, encryptedBytes)
        username = newUsername
        password = newPassword
    End Sub

    ''' <summary>
    ''' Checks presence only; a file that exists but cannot be decrypted still returns True until
    ''' LoadCredentials deletes it.
    ''' </summary>
    Public Function CredentialsExist() As Boolean
        Return File.Exists(CredFilePath)
    End Function

    ''' <summary>
    ''' Reloads credentials from disk first, so values held only in memory are replaced by the
    ''' stored ones. Returns False without any network call when either value is empty; otherwise
    ''' sends a GET with a 10-second timeout and returns True only for status 200. Every exception
    ''' ends as a logged False.
    ''' </summary>
    Public Function ValidateUserCredentials() As Boolean
        Try
            LoadCredentials()
            If String.IsNullOrEmpty(username) OrElse String.IsNullOrEmpty(password) Then
                Return False
            End If

            Dim request As HttpWebRequest = DirectCast(WebRequest.Create(My.Settings.ServerUrl & "validate_credentials.php"), HttpWebRequest)
            request.Method = "GET"
            request.Timeout = 10000
            request.Credentials = New NetworkCredential(username, password)
            ' With PreAuthenticate, later requests to the same URI can send the Authorization
            ' header without waiting for a challenge; the first request still depends on the
            ' server's 401 challenge.
            request.PreAuthenticate = True

            ' This is a process-wide setting: assigning Tls12 replaces whatever protocols were
            ' enabled for every later request in the process. It is set before GetResponse so this
            ' request's connection uses it.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            Using response As WebResponse = request.GetResponse()
                Dim httpResponse As HttpWebResponse = DirectCast(response, HttpWebResponse)
                ' Other success codes such as 204 are treated as failure. Error codes of 400 and
                ' above do not reach this branch, because GetResponse throws a WebException for
                ' them.
                If httpResponse.StatusCode = HttpStatusCode.OK Then
                    Logger.Log(CYNORENMobileDBBuild.logfilepath, "User credentials validated successfully", LogLevel.Info)
                    Return True
                Else
                    Logger.Log(CYNORENMobileDBBuild.logfilepath, $"Credential validation failed with response code: {CInt(httpResponse.StatusCode)}", LogLevel.Error)
                    Return False
                End If
            End Using
        Catch webEx As WebException
            ' Response is present for HTTP error statuses, so a rejected login logs 401; for DNS
            ' or connection failures it is Nothing and 0 is logged. Disposing the response
            ' releases the underlying connection.
            Dim statusCode As Integer = If(webEx.Response IsNot Nothing, CType(CType(webEx.Response, HttpWebResponse).StatusCode, Integer), 0)
            webEx.Response?.Dispose()
            Logger.Log(CYNORENMobileDBBuild.logfilepath, $"Credential validation failed: {webEx.Message} (Response: {statusCode})", LogLevel.Error)
            Return False
        Catch ex As Exception
            Logger.Log(CYNORENMobileDBBuild.logfilepath, $"Credential validation failed: {ex.Message}", LogLevel.Error)
            Return False
        End Try
    End Function

    ' --- Helper: Create db-info.json metadata file ---
    Private Function CreateDbInfoJson() As String
        ' Writes db-info.json next to the local database and returns its path for upload. It
        ' records db_version from the app_settings table, record_count from BuildSQLDB.BSReccount,
        ' file size in bytes and MB, a UTC timestamp, Demo or Live, and the app's major.minor
        ' version. Any failure is logged with the full exception and rethrown, which sends
        ' LoadToServer to its outer Catch.
        Dim dbInfo As New DbInfo()
        Dim jsonFilePath As String = Path.Combine(Path.GetDirectoryName(GetFilePath()), "db-info.json")
        Try
            ' Extract metadata from the database
            Using conn As New SQLiteConnection($"Data Source={GetFilePath()}")
                ' The connection is opened only to read the version and is disposed before the
                ' file size is read below.
                conn.Open()
                ' Version (db_version)
                Using cmd As New SQLiteCommand("SELECT value FROM app_settings WHERE key = 'db_version'", conn)
                    ' ExecuteScalar returns Nothing when no row matches; the ?. leaves db_version
                    ' Nothing, which serializes as null in the JSON.
                    dbInfo.db_version = cmd.ExecuteScalar()?.ToString()
                End Using

            End Using
            ' Record count
            dbInfo.record_count = BuildSQLDB.BSReccount

            ' File size
            Dim dbFile As New FileInfo(GetFilePath())
            dbInfo.size_bytes = dbFile.Length
            ' Divides by 1,048,576 bytes per MB and rounds to two places, e.g. 3,670,016 bytes
            ' gives 3.5.
            dbInfo.size_mb = Math.Round(dbFile.Length / 1048576.0, 2)
            ' Timestamp
            dbInfo.last_updated = DateTime.UtcNow.ToString("yyyy-MM-dd'T'HH:mm:ss'Z'")
            ' Database type
            If HTTPSUpload.DemoMode Then
                dbInfo.database_type = "Demo"
            Else
                dbInfo.database_type = "Live"
            End If
            ' App version
            dbInfo.app_version = $"v{CYNORENMobileDBBuild.AppVersion.Major}.{CYNORENMobileDBBuild.AppVersion.Minor}"
            ' Serialize to JSON
            Dim jsonText As String = Newtonsoft.Json.JsonConvert.SerializeObject(dbInfo, Newtonsoft.Json.Formatting.Indented)
            ' Write to file as UTF-8
            Using writer As New StreamWriter(jsonFilePath, False, New System.Text.UTF8Encoding(False))
                ' The writer was opened with append False and a UTF-8 encoding without a
                ' byte-order mark, so each run replaces the file and its first byte is the opening
                ' brace; the byte length written here is what verification later compares against
                ' the server copy.
                writer.Write(jsonText)
            End Using
            Return jsonFilePath
        Catch ex As Exception
            Logger.Log(CYNORENMobileDBBuild.logfilepath, "Error creating db-info.json: " & ex.ToString(), LogLevel.Error)
            ' A bare Throw keeps the original stack trace for the caller's log.
            Throw
        End Try
    End Function
    ' --- Class for db-info.json metadata ---
    Private Class DbInfo
        Public Property db_version As String
        Public Property app_version As String
        Public Property last_updated As String
        Public Property record_count As Integer
        Public Property size_bytes As Long
        Public Property size_mb As Double
        Public Property database_type As String
    End Class

    ' --- FTP Upload Method (Primary Method) ---
    Private Function UploadFileViaFtp(localFilePath As String, remoteFileName As String) As FtpUploadResult
        Try
            Logger.Log(CYNORENMobileDBBuild.logfilepath, $"Starting FTP upload: {localFilePath} -> {remoteFileName}", LogLevel.Info)

            ' Disposing the client at End Using closes the connection on every path, including the
            ' Return statements inside the block.
            Using ftpClient As New FtpClient(FtpHost, "YOUR_FTP_USERNAME", "YOUR_FTP_PASSWORD", FtpPort)
                ' TLS when the server offers it, plain FTP when it does not
                ftpClient.Config.EncryptionMode = FtpEncryptionMode.Auto

                ' Increase timeouts to handle large file transfers
                ftpClient.Config.ConnectTimeout = 300000  ' 5 minutes for connection
                ftpClient.Config.ReadTimeout = 300000     ' 5 minutes for read operations
                ftpClient.Config.DataConnectionConnectTimeout = 300000  ' 5 minutes for data connection
                ftpClient.Config.DataConnectionReadTimeout = 300000     ' 5 minutes for data read operations

                Logger.Log(CYNORENMobileDBBuild.logfilepath, $"Connecting to FTP server: {FtpHost}:{FtpPort}", LogLevel.Info)
                ' Throws on refused connections, failed logins or timeouts; those end in the Catch
                ' below as a failure result.
                ftpClient.Connect()
                Logger.Log(CYNORENMobileDBBuild.logfilepath, "Successfully connected to FTP server", LogLevel.Info)

                Dim uploadPath As String = GetFtpUploadPath()
                Logger.Log(CYNORENMobileDBBuild.logfilepath, $"Upload path: {uploadPath}", LogLevel.Info)

                ' Create directory if it doesn't exist
                If Not ftpClient.DirectoryExists(uploadPath) Then
                    Logger.Log(CYNORENMobileDBBuild.logfilepath, $"Creating directory: {uploadPath}", LogLevel.Info)
                    ' Runs only when the folder is missing, so the upload below can pass
                    ' createRemoteDir False.
                    ftpClient.CreateDirectory(uploadPath)
                End If

                Dim remotePath = uploadPath & remoteFileName

                Logger.Log(CYNORENMobileDBBuild.logfilepath, $"Uploading to: {remotePath}", LogLevel.Info)
                ' Overwrite replaces an existing remote file, so each run replaces the previous
                ' upload under the same name.
                Dim ftpStatus = ftpClient.UploadFile(localFilePath, remotePath, FtpRemoteExists.Overwrite, createRemoteDir:=False)

                ' Every status other than Success is reported as failure, and its name appears in
                ' the error message.
                If ftpStatus = FtpStatus.Success Then
                    Logger.Log(CYNORENMobileDBBuild.logfilepath, $"FTP upload operation successful: {remoteFileName}", LogLevel.Info)
                    Dim result As New FtpUploadResult()
                    result.IsSuccess = True
                    result.UploadStatus = ftpStatus
                    Return result
                Else
                    Logger.Log(CYNORENMobileDBBuild.logfilepath, $"FTP upload operation failed with status: {ftpStatus}", LogLevel.Error)
                    Dim failureResult As New FtpUploadResult()
                    failureResult.IsSuccess = False
                    failureResult.UploadStatus = ftpStatus
                    failureResult.ErrorMessage = $"FTP upload failed with status: {ftpStatus}"
                    Return failureResult
                End If
            End Using
        Catch ex As Exception
            ' The stack trace is logged separately, so the returned message stays one line for the
            ' caller's log.
            Dim detailedMessage As String = BuildDetailedExceptionMessage(ex)
            Logger.Log(CYNORENMobileDBBuild.logfilepath, $"FTP upload error: {detailedMessage}", LogLevel.Error)
            Logger.Log(CYNORENMobileDBBuild.logfilepath, $"FTP upload stack trace: {ex.StackTrace}", LogLevel.Error)
            Dim exceptionResult As New FtpUploadResult()
            exceptionResult.IsSuccess = False
            exceptionResult.ErrorMessage = $"FTP upload error: {detailedMessage}"
            Return exceptionResult
        End Try
    End Function

    ' --- HTTPS Upload Method (Fallback - Handles Large Files) ---
    Private Function UploadFileViaHttps(localFilePath As String, remoteFileName As String) As FtpUploadResult
        ' Chooses between a single POST and the chunked path by size and returns their result;
        ' both of those methods catch their own errors and return failure results. The threshold
        ' 52,428,800 is 50 × 1,048,576, and the test is strictly greater, so a file of exactly 50
        ' MB goes through the regular upload while a 60 MB file is chunked.
        Try
            Logger.Log(CYNORENMobileDBBuild.logfilepath, $"Starting HTTPS upload: {localFilePath} -> {remoteFileName}", LogLevel.Info)

            ' Set security protocol
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            ' Check file size to determine upload method
            Dim fileInfo As New FileInfo(localFilePath)
            ' Rounded to one decimal place and used only in log text; the size decision below uses
            ' the exact byte length.
            Dim fileSizeMB As Double = Math.Round(fileInfo.Length / 1048576.0, 1)

            ' For files larger than 50MB, use chunked upload (works within Firewalla/carrier timeout windows)
            If fileInfo.Length > 52428800 Then ' 50MB
                Logger.Log(CYNORENMobileDBBuild.logfilepath, $"File is large ({fileSizeMB}MB), using chunked upload", LogLevel.Info)
                Return UploadFileViaHttpsChunkedAdaptive(localFilePath, remoteFileName, fileInfo.Length)
            Else
                Logger.Log(CYNORENMobileDBBuild.logfilepath, $"File is small ({fileSizeMB}MB), using regular upload", LogLevel.Info)
                Return UploadFileViaHttpsRegular(localFilePath, remoteFileName)
            End If

        Catch ex As WebException
            ' Starts from the exception message and appends status and body details when the
            ' server sent a response.
            Dim errorMessage As String = $"HTTPS upload WebException: {ex.Message}"
            Logger.Log(CYNORENMobileDBBuild.logfilepath, errorMessage, LogLevel.Error)

            ' Try to get the response message for better error reporting
            If ex.Response IsNot Nothing Then
                Try
                    Dim httpResponse As HttpWebResponse = DirectCast(ex.Response, HttpWebResponse)
                    Logger.Log(CYNORENMobileDBBuild.logfilepath, $"HTTPS upload failed with status: {httpResponse.StatusCode} ({httpResponse.StatusDescription})", LogLevel.Error)

                    ' Check if this is a 413 error (file too large)
                    If httpResponse.StatusCode = HttpStatusCode.RequestEntityTooLarge Then
                        ' For status 413 the message is replaced instead of extended, and the
                        ' response body is not read.
                        Dim fileInfo As New FileInfo(localFilePath)
                        Dim fileSizeMB As Double = Math.Round(fileInfo.Length / 1048576.0, 1)
                        errorMessage = $"HTTPS upload failed: File too large ({fileSizeMB}MB). Web server rejected the request before it reached PHP. Please use FTP for large files."
                        Logger.Log(CYNORENMobileDBBuild.logfilepath, errorMessage, LogLevel.Error)
                    Else
                        ' For any other error status, the body text the server returned is logged
                        ' and appended to the message.
                        Using reader As New StreamReader(httpResponse.GetResponseStream())
                            Dim errorResponse As String = reader.ReadToEnd()
                            Logger.Log(CYNORENMobileDBBuild.logfilepath, $"HTTPS upload error response: {errorResponse}", LogLevel.Error)
                            errorMessage += $" (Status: {httpResponse.StatusCode}, Response: {errorResponse})"
                        End Using
                    End If
                Catch responseEx As Exception
                    Logger.Log(CYNORENMobileDBBuild.logfilepath, $"Could not read HTTPS error response: {responseEx.Message}", LogLevel.Error)
                    errorMessage += $" (Could not read response: {responseEx.Message})"
                End Try
                ' Runs after the inner Try even if reading the body failed, because that Try
                ' swallows its exception; disposing releases the connection.
                ex.Response.Dispose()
            Else
                Logger.Log(CYNORENMobileDBBuild.logfilepath, "HTTPS upload failed with no response available", LogLevel.Error)
                errorMessage += " (No response available)"
            End If

            Return New FtpUploadResult With {
                .IsSuccess = False,
                .ErrorMessage = errorMessage
            }
        Catch ex As Exception
            ' Unlike the FTP path, only the outer message is kept here, without inner-exception
            ' details.
            Logger.Log(CYNORENMobileDBBuild.logfilepath, $"HTTPS upload error: {ex.Message}", LogLevel.Error)
            Logger.Log(CYNORENMobileDBBuild.logfilepath, $"HTTPS upload stack trace: {ex.StackTrace}", LogLevel.Error)
            Return New FtpUploadResult With {
                .IsSuccess = False,
                .ErrorMessage = $"HTTPS upload error: {ex.Message}"
            }
        End Try
    End Function

    ''' <summary>
    ''' Tries chunk sizes of 5, 2 and 1 MB in turn. Success returns at once; a failure whose message
    ''' looks like a timeout or reset moves on to the next smaller size; any other failure, or a
    ''' failure at 1 MB, ends the loop and returns that last result. Chunk size is part of the
    ''' session id, so each smaller size starts a new session from chunk 0 instead of resuming the
    ''' previous one.
    ''' </summary>
    Private Function UploadFileViaHttpsChunkedAdaptive(localFilePath As String, remoteFileName As String, fileSizeBytes As Long) As FtpUploadResult
        ' Keep chunks below 5MB to stay safely below carrier/Firewalla upload time limits.
        Dim chunkSizesMB() As Integer = {5, 2, 1}
        ' Returned only if the loop never assigned a result; with three sizes in the array, at
        ' least one attempt replaces it.
        Dim lastResult As FtpUploadResult = New FtpUploadResult() With {
            .IsSuccess = False,
            .ErrorMessage = "Chunked upload failed before first attempt."
        }

        For i As Integer = 0 To chunkSizesMB.Length - 1
            ' Converts MB to bytes, e.g. 2 × 1024 × 1024 = 2,097,152.
            Dim chunkSize As Integer = chunkSizesMB(i) * 1024 * 1024
            Logger.Log(CYNORENMobileDBBuild.logfilepath, $"Chunked upload attempt with chunk size {chunkSizesMB(i)}MB", LogLevel.Info)
            lastResult = UploadFileViaHttpsChunked(localFilePath, remoteFileName, chunkSize)
            If lastResult.IsSuccess Then
                Return lastResult
            End If

            ' The index check stops the retry after the last size and keeps chunkSizesMB(i + 1) in
            ' the log message inside the array bounds. Example: a 5 MB pass ending in "forcibly
            ' closed by the remote host" continues at 2 MB, while a pass that fails with a server
            ' error text stops.
            If i < chunkSizesMB.Length - 1 AndAlso IsLikelyConnectionTimeoutOrReset(lastResult.ErrorMessage) Then
                Logger.Log(CYNORENMobileDBBuild.logfilepath, $"Chunked upload failed due to connection timeout/reset. Retrying with smaller chunk size ({chunkSizesMB(i + 1)}MB).", LogLevel.Warning)
                Continue For
            End If

            Exit For
        Next

        Return lastResult
    End Function

    ''' <summary>
    ''' Sends the whole file as one POST body. File.ReadAllBytes loads the full file into memory,
    ''' which is why UploadFileViaHttps routes only files up to 50 MB here. Success is decided from
    ''' the body text, not the status code: the lowercased response must contain "success" or
    ''' "uploaded".
    ''' </summary>
    Private Function UploadFileViaHttpsRegular(localFilePath As String, remoteFileName As String) As FtpUploadResult
        Try

            ' Dynamic upload URL based on mode - uses CYNORENUsername for live mode
            Dim uploadUrl As String
            ' Builds the same URL as GetServerUrl.
            If HTTPSUpload.DemoMode Then
                uploadUrl = My.Settings.ServerUrl & "database_upload.php?demo=true"
            Else
                uploadUrl = My.Settings.ServerUrl & $"database_upload.php?username={CYNORENMobileDBBuild.CYNORENUsername}"
            End If

            Logger.Log(CYNORENMobileDBBuild.logfilepath, $"Uploading to HTTPS URL: {uploadUrl}", LogLevel.Info)

            ' Create HTTP request for regular upload
            Dim request As HttpWebRequest = DirectCast(WebRequest.Create(uploadUrl), HttpWebRequest)
            request.Method = "POST"
            request.Timeout = 300000  ' 5 minutes
            request.ContentType = "application/octet-stream"

            If HTTPSUpload.DemoMode = False Then
                ' The explicit header sends Basic credentials on the first request instead of
                ' waiting for a 401 challenge. The token is Base64 of "user:password", e.g. user
                ' "a" and password "b" give "a:b" and then "YTpi".
                request.Credentials = New NetworkCredential(username, password)

                ' Also add explicit Authorization header as backup
                Dim authBytes As Byte() = System.Text.Encoding.ASCII.GetBytes(username & ":" & password)
                Dim authString As String = Convert.ToBase64String(authBytes)
                request.Headers.Add("Authorization", "Basic " & authString)
            End If
            ' The upload URL carries no file name, so the remote name travels only in this header.
            request.Headers.Add("Content-Disposition", $"attachment; filename=""{remoteFileName}""")

            ' Read file data
            Dim fileData As Byte() = File.ReadAllBytes(localFilePath)

            ' Write file data to request stream
            request.ContentLength = fileData.Length
            Logger.Log(CYNORENMobileDBBuild.logfilepath, $"Uploading {fileData.Length} bytes to {uploadUrl}", LogLevel.Info)
            ' ContentLength must be set before GetRequestStream, and exactly that many bytes are
            ' written, or the request fails.
            Using stream As Stream = request.GetRequestStream()
                stream.Write(fileData, 0, fileData.Length)
            End Using

            ' Get response
            Using response As WebResponse = request.GetResponse()
                ' Reaching here means the status was below 400; status 400 and above throw and are
                ' handled in the WebException Catch.
                Using reader As New StreamReader(response.GetResponseStream())
                    Dim responseText As String = reader.ReadToEnd()
                    Logger.Log(CYNORENMobileDBBuild.logfilepath, $"HTTPS upload response: {responseText}", LogLevel.Info)

                    ' Check for success in response
                    If responseText.ToLower().Contains("success") OrElse responseText.ToLower().Contains("uploaded") Then
                        ' A 2xx response whose body lacks both words falls to the Else branch and
                        ' counts as failure.
                        Logger.Log(CYNORENMobileDBBuild.logfilepath, $"Successfully uploaded via HTTPS: {remoteFileName}", LogLevel.Info)
                        Return New FtpUploadResult With {
                            .IsSuccess = True
                        }
                    Else
                        Logger.Log(CYNORENMobileDBBuild.logfilepath, $"HTTPS upload failed - server response: {responseText}", LogLevel.Error)
                        Return New FtpUploadResult With {
                            .IsSuccess = False,
                            .ErrorMessage = $"HTTPS upload failed - server response: {responseText}"
                        }
                    End If
                End Using
            End Using
        Catch ex As WebException
            ' Same handling as in UploadFileViaHttps: status 413 gets a size message, other
            ' statuses get the body text appended, and no response adds a note instead.
            Dim errorMessage As String = $"HTTPS upload WebException: {ex.Message}"
            Logger.Log(CYNORENMobileDBBuild.logfilepath, errorMessage, LogLevel.Error)

            ' Try to get the response message for better error reporting
            If ex.Response IsNot Nothing Then
                Try
                    Dim httpResponse As HttpWebResponse = DirectCast(ex.Response, HttpWebResponse)
                    Logger.Log(CYNORENMobileDBBuild.logfilepath, $"HTTPS upload failed with status: {httpResponse.StatusCode} ({httpResponse.StatusDescription})", LogLevel.Error)

                    ' Check if this is a 413 error (file too large)
                    If httpResponse.StatusCode = HttpStatusCode.RequestEntityTooLarge Then
                        Dim fileInfo As New FileInfo(localFilePath)
                        Dim fileSizeMB As Double = Math.Round(fileInfo.Length / 1048576.0, 1)
                        errorMessage = $"HTTPS upload failed: File too large ({fileSizeMB}MB). Web server rejected the request before it reached PHP. Please use FTP for large files."
                        Logger.Log(CYNORENMobileDBBuild.logfilepath, errorMessage, LogLevel.Error)
                    Else
                        Using reader As New StreamReader(httpResponse.GetResponseStream())
                            Dim errorResponse As String = reader.ReadToEnd()
                            Logger.Log(CYNORENMobileDBBuild.logfilepath, $"HTTPS upload error response: {errorResponse}", LogLevel.Error)
                            errorMessage += $" (Status: {httpResponse.StatusCode}, Response: {errorResponse})"
                        End Using
                    End If
                Catch responseEx As Exception
                    Logger.Log(CYNORENMobileDBBuild.logfilepath, $"Could not read HTTPS error response: {responseEx.Message}", LogLevel.Error)
                    errorMessage += $" (Could not read response: {responseEx.Message})"
                End Try
                ex.Response.Dispose()
            Else
                Logger.Log(CYNORENMobileDBBuild.logfilepath, "HTTPS upload failed with no response available", LogLevel.Error)
                errorMessage += " (No response available)"
            End If

            Return New FtpUploadResult With {
                .IsSuccess = False,
                .ErrorMessage = errorMessage
            }
        Catch ex As Exception
            Logger.Log(CYNORENMobileDBBuild.logfilepath, $"HTTPS upload error: {ex.Message}", LogLevel.Error)
            Logger.Log(CYNORENMobileDBBuild.logfilepath, $"HTTPS upload stack trace: {ex.StackTrace}", LogLevel.Error)
            Return New FtpUploadResult With {
                .IsSuccess = False,
                .ErrorMessage = $"HTTPS upload error: {ex.Message}"
            }
        End Try
    End Function

    ' --- Chunked HTTPS Upload Method (For Large Files) ---
    Private Function UploadFileViaHttpsChunked(localFilePath As String, remoteFileName As String, chunkSize As Integer) As FtpUploadResult
        ' Splits the file into chunkSize pieces and posts them in order under one session id,
        ' first asking the server which indices it already holds so they can be skipped. The first
        ' failed chunk stops the pass and its result is returned. Any exception, such as a short
        ' read, becomes a failure result with the flattened exception text.
        Try
            Dim fileInfo As New FileInfo(localFilePath)
            ' In VB "/" is floating-point division, so Ceiling rounds a partial last chunk up.
            ' Example: 12,582,912 bytes with 5,242,880-byte chunks gives 2.4, so 3 chunks of
            ' 5,242,880, 5,242,880 and 2,097,152 bytes. An empty file gives 0 chunks and succeeds
            ' without sending anything.
            Dim totalChunks As Integer = CInt(Math.Ceiling(fileInfo.Length / chunkSize))

            ' chunkSize / 1048576.0 shows the size in MB, e.g. 5,242,880 gives 5.
            Logger.Log(CYNORENMobileDBBuild.logfilepath, $"Starting chunked upload: {totalChunks} chunks of {chunkSize / 1048576.0}MB each", LogLevel.Info)

            ' First, try chunked upload endpoint
            Dim uploadUrl As String
            If HTTPSUpload.DemoMode Then
                uploadUrl = My.Settings.ServerUrl & "database_upload_chunked.php?demo=true"
            Else
                uploadUrl = My.Settings.ServerUrl & $"database_upload_chunked.php?username={CYNORENMobileDBBuild.CYNORENUsername}"
            End If

            ' Compute deterministic session id so retries can resume
            Dim sessionBase As String = $"{fileInfo.Length}_{File.GetLastWriteTimeUtc(localFilePath).Ticks}_{chunkSize}"
            ' The id hashes the username, remote name, file length, last-write ticks and chunk
            ' size. A rerun on an unchanged file with the same chunk size reproduces the id, so
            ' the server can report chunks it already holds; any change to the file's size or
            ' write time, or to the chunk size, starts a new session.
            Dim sessionId As String = ComputeSessionId(CYNORENMobileDBBuild.CYNORENUsername, remoteFileName, sessionBase)
            Logger.Log(CYNORENMobileDBBuild.logfilepath, $"Chunked upload session ID: {sessionId}", LogLevel.Info)

            ' Ask server which chunks already exist for this session (to resume)
            Dim uploadedChunks As HashSet(Of Integer) = QueryUploadedChunks(sessionId)
            ' QueryUploadedChunks returns an empty set when the status check fails, so resume
            ' quietly degrades into a full upload.
            If uploadedChunks IsNot Nothing AndAlso uploadedChunks.Count > 0 Then
                Logger.Log(CYNORENMobileDBBuild.logfilepath, $"Server reports {uploadedChunks.Count} chunks already present; will resume", LogLevel.Info)
            End If

            ' Upload each chunk
            Using fileStream As New FileStream(localFilePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                ' Chunk indices are zero-based here and in the X-Chunk-Index header, matching the
                ' indices the status query returns.
                For chunkIndex As Integer = 0 To totalChunks - 1
                    ' Skip chunks already uploaded (resume)
                    If uploadedChunks IsNot Nothing AndAlso uploadedChunks.Contains(chunkIndex) Then
                        ' A skipped chunk is not read, so the stream must be moved past it before
                        ' the next chunk is read.
                        Logger.Log(CYNORENMobileDBBuild.logfilepath, $"Skipping already uploaded chunk {chunkIndex + 1}/{totalChunks}", LogLevel.Info)
                        ' Seek to the start of the next chunk to keep stream position valid
                        Dim skipOffset As Long = CLng(chunkIndex + 1) * CLng(chunkSize)
                        ' The operands are widened to Long before multiplying so the offset cannot
                        ' overflow Integer: with 5 MB chunks, index 409 gives 410 × 5,242,880 =
                        ' 2,149,580,800, beyond Int32's 2,147,483,647.
                        fileStream.Seek(skipOffset, SeekOrigin.Begin)
                        Continue For
                    End If
                    ' Full chunkSize except for the last chunk, e.g. for the 12 MB file above the
                    ' third chunk is Min(5,242,880, 12,582,912 − 10,485,760) = 2,097,152.
                    Dim currentChunkSize As Integer = CInt(Math.Min(chunkSize, fileInfo.Length - chunkIndex * chunkSize))
                    ' VB array declarations give the upper bound, not the length, hence the −1 for
                    ' an array of exactly currentChunkSize bytes.
                    Dim chunkData(currentChunkSize - 1) As Byte
                    ' Read may return fewer bytes than asked for; a short read is treated as an
                    ' error and thrown, ending the pass with a "Chunked upload error" result.
                    Dim bytesRead As Integer = fileStream.Read(chunkData, 0, currentChunkSize)

                    If bytesRead <> currentChunkSize Then
                        Throw New Exception($"Failed to read complete chunk {chunkIndex + 1}")
                    End If

                    Logger.Log(CYNORENMobileDBBuild.logfilepath, $"Uploading chunk {chunkIndex + 1}/{totalChunks} ({bytesRead} bytes)", LogLevel.Info)

                    Dim chunkStartTime As DateTime = DateTime.UtcNow
                    ' UploadChunk never throws; its failure message is passed back unchanged so
                    ' the adaptive loop can look for timeout or reset phrases in it.
                    Dim chunkResult As FtpUploadResult = UploadChunk(uploadUrl, remoteFileName, sessionId, chunkIndex, totalChunks, chunkData)
                    If Not chunkResult.IsSuccess Then
                        Logger.Log(CYNORENMobileDBBuild.logfilepath, $"Chunk {chunkIndex + 1} upload failed: {chunkResult.ErrorMessage}", LogLevel.Error)
                        Return chunkResult
                    End If

                    ' The floor of 0.001 seconds avoids dividing by zero for an instant response.
                    ' Example: 5,242,880 bytes in 10 s is 5,242,880 × 8 / 1024 / 1024 = 40 Mbit,
                    ' or 4 Mbps.
                    Dim elapsedSeconds As Double = Math.Max(0.001, DateTime.UtcNow.Subtract(chunkStartTime).TotalSeconds)
                    Dim throughputMbps As Double = Math.Round((bytesRead * 8.0 / 1024.0 / 1024.0) / elapsedSeconds, 2)
                    Logger.Log(CYNORENMobileDBBuild.logfilepath, $"Chunk {chunkIndex + 1} throughput: {throughputMbps} Mbps over {Math.Round(elapsedSeconds, 1)}s", LogLevel.Info)

                    Logger.Log(CYNORENMobileDBBuild.logfilepath, $"Chunk {chunkIndex + 1}/{totalChunks} uploaded successfully", LogLevel.Info)
                Next
            End Using

            Logger.Log(CYNORENMobileDBBuild.logfilepath, $"All chunks uploaded successfully for {remoteFileName}", LogLevel.Info)
            ' Success here only means each remaining chunk was accepted; LoadToServer's size
            ' verification afterwards checks the assembled remote file.
            Return New FtpUploadResult With {
                .IsSuccess = True
            }

        Catch ex As Exception
            Dim detailedMessage As String = BuildDetailedExceptionMessage(ex)
            Logger.Log(CYNORENMobileDBBuild.logfilepath, $"Chunked upload error: {detailedMessage}", LogLevel.Error)
            Logger.Log(CYNORENMobileDBBuild.logfilepath, $"Chunked upload stack trace: {ex.StackTrace}", LogLevel.Error)
            Return New FtpUploadResult With {
                .IsSuccess = False,
                .ErrorMessage = $"Chunked upload error: {detailedMessage}"
            }
        End Try
    End Function

    ''' <summary>
    ''' Posts one chunk as a raw body with session, index, total and size headers, using the same
    ''' authentication as the regular upload. Both timeouts are 5 minutes, and ReadWriteTimeout also
    ''' limits stalls while the body is being written. Success means the lowercased response
    ''' contains "success" or "chunk received"; every error is returned as a failure result.
    ''' </summary>
    Private Function UploadChunk(uploadUrl As String, fileName As String, sessionId As String, chunkIndex As Integer, totalChunks As Integer, chunkData As Byte()) As FtpUploadResult
        Try
            Dim request As HttpWebRequest = DirectCast(WebRequest.Create(uploadUrl), HttpWebRequest)
            request.Method = "POST"
            request.Timeout = 300000  ' 5 minutes
            request.ReadWriteTimeout = 300000
            request.ContentType = "application/octet-stream"

            If HTTPSUpload.DemoMode = False Then
                request.Credentials = New NetworkCredential(username, password)

                ' Also add explicit Authorization header as backup
                Dim authBytes As Byte() = System.Text.Encoding.ASCII.GetBytes(username & ":" & password)
                Dim authString As String = Convert.ToBase64String(authBytes)
                request.Headers.Add("Authorization", "Basic " & authString)
            End If

            request.Headers.Add("Content-Disposition", $"attachment; filename=""{fileName}""")
            ' The session id ties this chunk to the others from the same pass; X-Chunk-Size is the
            ' actual byte count, which is smaller than chunkSize for the last chunk.
            request.Headers.Add("X-Session-ID", sessionId)
            request.Headers.Add("X-Chunk-Index", chunkIndex.ToString())
            request.Headers.Add("X-Total-Chunks", totalChunks.ToString())
            request.Headers.Add("X-Chunk-Size", chunkData.Length.ToString())

            request.ContentLength = chunkData.Length

            Using stream As Stream = request.GetRequestStream()
                stream.Write(chunkData, 0, chunkData.Length)
            End Using

            Using response As WebResponse = request.GetResponse()
                Using reader As New StreamReader(response.GetResponseStream())
                    Dim responseText As String = reader.ReadToEnd()
                    Logger.Log(CYNORENMobileDBBuild.logfilepath, $"Chunk {chunkIndex + 1} response: {responseText}", LogLevel.Info)

                    If responseText.ToLower().Contains("success") OrElse responseText.ToLower().Contains("chunk received") Then
                        Return New FtpUploadResult With {
                            .IsSuccess = True
                        }
                    Else
                        Return New FtpUploadResult With {
                            .IsSuccess = False,
                            .ErrorMessage = $"Chunk upload failed: {responseText}"
                        }
                    End If
                End Using
            End Using

        Catch ex As WebException
            ' The WebException message, e.g. "The operation has timed out", is kept at the start
            ' of the returned text so the adaptive loop's phrase matching can find it.
            Dim errorMessage As String = $"Chunk upload WebException: {ex.Message}"
            Logger.Log(CYNORENMobileDBBuild.logfilepath, errorMessage, LogLevel.Error)

            If ex.Response IsNot Nothing Then
                Try
                    Dim httpResponse As HttpWebResponse = DirectCast(ex.Response, HttpWebResponse)
                    Logger.Log(CYNORENMobileDBBuild.logfilepath, $"Chunk upload failed with status: {httpResponse.StatusCode} ({httpResponse.StatusDescription})", LogLevel.Error)

                    Using reader As New StreamReader(httpResponse.GetResponseStream())
                        Dim errorResponse As String = reader.ReadToEnd()
                        Logger.Log(CYNORENMobileDBBuild.logfilepath, $"Chunk upload error response: {errorResponse}", LogLevel.Error)
                        errorMessage += $" (Status: {httpResponse.StatusCode}, Response: {errorResponse})"
                    End Using
                Catch responseEx As Exception
                    Logger.Log(CYNORENMobileDBBuild.logfilepath, $"Could not read chunk upload error response: {responseEx.Message}", LogLevel.Error)
                    errorMessage += $" (Could not read response: {responseEx.Message})"
                End Try
            End If

            Return New FtpUploadResult With {
                .IsSuccess = False,
                .ErrorMessage = errorMessage
            }
        Catch ex As Exception
            ' Other exceptions, such as I/O errors while writing the body, are flattened with
            ' their inner message, so that text is also visible to
            ' IsLikelyConnectionTimeoutOrReset.
            Dim detailedMessage As String = BuildDetailedExceptionMessage(ex)
            Logger.Log(CYNORENMobileDBBuild.logfilepath, $"Chunk upload error: {detailedMessage}", LogLevel.Error)
            Return New FtpUploadResult With {
                .IsSuccess = False,
                .ErrorMessage = $"Chunk upload error: {detailedMessage}"
            }
        End Try
    End Function

    ' --- Helper: compute deterministic session id ---
    Private Function ComputeSessionId(user As String, fileName As String, stamp As String) As String
        ' Joins the three parts with "|", hashes the UTF-8 bytes with SHA-256 and returns 64
        ' lowercase hex characters. The same inputs give the same id on every run.
        Dim raw As String = $"{user}|{fileName}|{stamp}"
        Using sha As SHA256 = SHA256.Create()
            Dim bytes() As Byte = System.Text.Encoding.UTF8.GetBytes(raw)
            Dim hash() As Byte = sha.ComputeHash(bytes)
            ' Two hex characters per byte, so capacity 64 for the 32-byte hash.
            Dim sb As New System.Text.StringBuilder(hash.Length * 2)
            For Each b As Byte In hash
                sb.Append(b.ToString("x2"))
            Next
            Return sb.ToString()
        End Using
    End Function

    ' --- Helper: query server for already uploaded chunks for a session ---
    Private Function QueryUploadedChunks(sessionId As String) As HashSet(Of Integer)
        ' Asks the chunked endpoint for the indices already stored under this session. The value
        ' returned is never Nothing: it is the parsed set when the JSON "success" is true, and an
        ' empty set otherwise, including after any network or parse error, which is logged only as
        ' a warning.
        Try
            Dim statusUrl As String
            If HTTPSUpload.DemoMode Then
                statusUrl = My.Settings.ServerUrl & $"database_upload_chunked.php?demo=true&action=status&session={sessionId}"
            Else
                statusUrl = My.Settings.ServerUrl & $"database_upload_chunked.php?username={CYNORENMobileDBBuild.CYNORENUsername}&action=status&session={sessionId}"
            End If

            Dim request As HttpWebRequest = DirectCast(WebRequest.Create(statusUrl), HttpWebRequest)
            request.Method = "GET"
            ' 30 seconds, much shorter than the upload timeouts, since this request carries no
            ' file data.
            request.Timeout = 30000

            If HTTPSUpload.DemoMode = False Then
                request.Credentials = New NetworkCredential(username, password)

                ' Also add explicit Authorization header as backup
                Dim authBytes As Byte() = System.Text.Encoding.ASCII.GetBytes(username & ":" & password)
                Dim authString As String = Convert.ToBase64String(authBytes)
                request.Headers.Add("Authorization", "Basic " & authString)
            End If

            Using response As WebResponse = request.GetResponse()
                Using reader As New StreamReader(response.GetResponseStream())
                    Dim json As String = reader.ReadToEnd()
                    ' Expect JSON: { success: true, data: { chunks: [0,1,2] } }
                    Dim root As JObject = JObject.Parse(json)
                    Dim successToken As JToken = root.SelectToken("success")
                    ' ToString of a JSON boolean gives "True", lowered to "true", so both a JSON
                    ' true and the string "true" count as success.
                    If successToken IsNot Nothing AndAlso successToken.ToString().ToLower() = "true" Then
                        Dim chunksToken As JToken = root.SelectToken("data.chunks")
                        Dim [set] As New HashSet(Of Integer)
                        If chunksToken IsNot Nothing AndAlso chunksToken.Type = JTokenType.Array Then
                            For Each t As JToken In chunksToken.Children()
                                Dim idx As Integer
                                ' Entries whose text is not an integer are skipped instead of
                                ' failing the whole query; a duplicate index is stored once in the
                                ' set.
                                If Integer.TryParse(t.ToString(), idx) Then
                                    [set].Add(idx)
                                End If
                            Next
                        End If
                        Return [set]
                    End If
                End Using
            End Using
        Catch ex As Exception
            Logger.Log(CYNORENMobileDBBuild.logfilepath, $"Resume status check failed: {ex.Message}", LogLevel.Warning)
        End Try
        ' Reached when "success" is missing or not true, or after an exception.
        Return New HashSet(Of Integer)()
    End Function

    ' --- Verify Uploaded File Exists and Matches Size (via FTP first, then HTTPS fallback) ---
    Private Function VerifyFileExistsAndSizeMatches(localFilePath As String, fileName As String) As Boolean
        ' Returns True only when the remote file's byte size equals the local size exactly. Every
        ' FTP outcome short of a match (connection error, missing file, unknown size or size
        ' mismatch) falls through to the HTTPS check, so an FTP mismatch still gets a second
        ' opinion.
        Try
            Dim localSizeResult As Long = New FileInfo(localFilePath).Length

            Logger.Log(CYNORENMobileDBBuild.logfilepath, $"Verifying file exists and size matches: {fileName}. Local size: {localSizeResult} bytes", LogLevel.Info)

            ' Try FTP verification first
            Try
                Using ftpClient As New FtpClient(FtpHost, "YOUR_FTP_USERNAME", "YOUR_FTP_PASSWORD", FtpPort)
                    ' TLS when the server offers it, plain FTP when it does not
                    ftpClient.Config.EncryptionMode = FtpEncryptionMode.Auto

                    ' Add timeouts to prevent hanging
                    ftpClient.Config.ConnectTimeout = 30000  ' 30 seconds
                    ftpClient.Config.ReadTimeout = 30000     ' 30 seconds

                    ' Shorter 30-second timeouts than the upload, since only metadata is fetched.
                    ftpClient.Connect()

                    Dim uploadPath As String = GetFtpUploadPath()
                    Dim remotePath = uploadPath & fileName

                    If ftpClient.FileExists(remotePath) Then
                        ' Use GetFileSize with a default value of -1 (instead of throwing) to avoid exceptions
                        Dim remoteSize As Long = ftpClient.GetFileSize(remotePath, -1)
                        If remoteSize >= 0 Then
                            Logger.Log(CYNORENMobileDBBuild.logfilepath, $"FTP verification for {fileName}: exists=True, remote size={remoteSize} bytes", LogLevel.Info)

                            If remoteSize = localSizeResult Then
                                Logger.Log(CYNORENMobileDBBuild.logfilepath, $"File verification successful via FTP: {fileName}", LogLevel.Info)
                                Return True
                            Else
                                Logger.Log(CYNORENMobileDBBuild.logfilepath, $"Size mismatch via FTP for {fileName}: local={localSizeResult}, remote={remoteSize}", LogLevel.Error)
                            End If
                        Else
                            Logger.Log(CYNORENMobileDBBuild.logfilepath, $"FTP could not determine remote size for {fileName}", LogLevel.Warning)
                        End If
                    Else
                        Logger.Log(CYNORENMobileDBBuild.logfilepath, $"File verification failed via FTP: {fileName} does not exist", LogLevel.Warning)
                    End If
                End Using
            Catch ftpEx As Exception
                ' FTP verification errors are logged as warnings only, and execution continues to
                ' the HTTPS fallback below.
                Logger.Log(CYNORENMobileDBBuild.logfilepath, $"FTP verification error for {fileName}: {ftpEx.Message}", LogLevel.Warning)
            End Try

            ' FTP verification failed, try HTTPS verification as fallback
            Return VerifyFileExistsAndSizeViaHttps(localFilePath, fileName)

        Catch ex As Exception
            ' Reached mainly when the local file cannot be read, since FileInfo.Length throws for
            ' a missing file.
            Logger.Log(CYNORENMobileDBBuild.logfilepath, $"Unexpected error during verification for {fileName}: {ex.Message}", LogLevel.Error)
            Return False
        End Try
    End Function

    ' --- Verify File Exists and Size Matches via HTTPS ---
    Private Function VerifyFileExistsAndSizeViaHttps(localFilePath As String, fileName As String) As Boolean
        ' Asks the server's file-info endpoint for the remote size and compares it with the local
        ' length. A match needs JSON "success" true and a data.size_bytes value; every other
        ' outcome, including network and parse errors, is logged and returns False.
        Try
            ' Get local file size
            Dim localSize As Long = New FileInfo(localFilePath).Length

            Logger.Log(CYNORENMobileDBBuild.logfilepath, $"Attempting HTTPS verification for: {fileName}", LogLevel.Info)

            ' Construct verification URL
            Dim verifyUrl As String
            If HTTPSUpload.DemoMode Then
                verifyUrl = My.Settings.ServerUrl & $"get-file-info.php?demo=true&filename={fileName}"
            Else
                verifyUrl = My.Settings.ServerUrl & $"get-file-info.php?username={CYNORENMobileDBBuild.CYNORENUsername}&filename={fileName}"
            End If

            ' Create HTTP request
            Dim request As HttpWebRequest = DirectCast(WebRequest.Create(verifyUrl), HttpWebRequest)
            request.Method = "GET"
            request.Timeout = 30000  ' 30 seconds

            If HTTPSUpload.DemoMode = False Then
                request.Credentials = New NetworkCredential(username, password)

                ' Also add explicit Authorization header as backup
                Dim authBytes As Byte() = System.Text.Encoding.ASCII.GetBytes(username & ":" & password)
                Dim authString As String = Convert.ToBase64String(authBytes)
                request.Headers.Add("Authorization", "Basic " & authString)
            End If

            ' Get response
            Using response As WebResponse = request.GetResponse()
                Using reader As New StreamReader(response.GetResponseStream())
                    Dim responseText As String = reader.ReadToEnd()
                    Logger.Log(CYNORENMobileDBBuild.logfilepath, $"HTTPS verification response for {fileName}: {responseText}", LogLevel.Info)

                    ' Parse JSON response
                    Try
                        Dim root As JObject = JObject.Parse(responseText)
                        Dim successToken As JToken = root.SelectToken("success")
                        Dim sizeToken As JToken = root.SelectToken("data.size_bytes")

                        If successToken IsNot Nothing AndAlso successToken.ToString().ToLower() = "true" AndAlso sizeToken IsNot Nothing Then
                            Dim remoteSize As Long = 0
                            ' The TryParse result is ignored; an unparseable size leaves
                            ' remoteSize 0, which fails the comparison unless the local file is
                            ' also empty.
                            Long.TryParse(sizeToken.ToString(), remoteSize)

                            Logger.Log(CYNORENMobileDBBuild.logfilepath, $"HTTPS verification for {fileName}: exists=True, remote size={remoteSize} bytes", LogLevel.Info)

                            If remoteSize = localSize Then
                                Logger.Log(CYNORENMobileDBBuild.logfilepath, $"File verification successful via HTTPS: {fileName}", LogLevel.Info)
                                Return True
                            Else
                                Logger.Log(CYNORENMobileDBBuild.logfilepath, $"Size mismatch via HTTPS for {fileName}: local={localSize}, remote={remoteSize}", LogLevel.Error)
                            End If
                        Else
                            Logger.Log(CYNORENMobileDBBuild.logfilepath, $"HTTPS verification failed for {fileName}: file does not exist or invalid response", LogLevel.Warning)
                        End If
                    Catch jsonEx As Exception
                        Logger.Log(CYNORENMobileDBBuild.logfilepath, $"Failed to parse HTTPS verification response for {fileName}: {jsonEx.Message}", LogLevel.Error)
                    End Try
                End Using
            End Using

        Catch ex As Exception
            Logger.Log(CYNORENMobileDBBuild.logfilepath, $"HTTPS verification error for {fileName}: {ex.Message}", LogLevel.Error)
        End Try

        Return False
    End Function

    ' --- Upload file with fallback handling ---
    Private Function UploadFileWithFallback(localFilePath As String, remoteFileName As String) As FtpUploadResult
        ' Makes up to maxRetries + 1 = 3 attempts, each trying FTP and then HTTPS, and returns the
        ' first success. Before the second and third attempts the calling thread sleeps 5 seconds.
        ' The final failure message is generic; the specific FTP and HTTPS errors appear only in
        ' the log.
        Dim maxRetries As Integer = 2  ' Maximum 2 retries (3 total attempts)
        Dim retryDelay As Integer = 5000  ' 5 seconds between retries

        For attempt As Integer = 0 To maxRetries
            If attempt > 0 Then
                Logger.Log(CYNORENMobileDBBuild.logfilepath, $"Retry attempt {attempt} for {remoteFileName}", LogLevel.Info)
                Thread.Sleep(retryDelay)
            End If

            ' First, try FTP upload
            Logger.Log(CYNORENMobileDBBuild.logfilepath, $"Attempting to upload file via FTP (attempt {attempt + 1})...", LogLevel.Info)
            Dim ftpResult As FtpUploadResult = UploadFileViaFtp(localFilePath, remoteFileName)

            If ftpResult.IsSuccess Then
                Logger.Log(CYNORENMobileDBBuild.logfilepath, $"FTP upload successful: {remoteFileName}", LogLevel.Info)
                Return ftpResult
            Else
                Logger.Log(CYNORENMobileDBBuild.logfilepath, $"FTP upload failed: {ftpResult.ErrorMessage}", LogLevel.Warning)
                ' FTP failed, try HTTPS fallback
                Logger.Log(CYNORENMobileDBBuild.logfilepath, "Attempting HTTPS fallback...", LogLevel.Warning)

                Dim httpsResult As FtpUploadResult = UploadFileViaHttps(localFilePath, remoteFileName)

                If httpsResult.IsSuccess Then
                    Logger.Log(CYNORENMobileDBBuild.logfilepath, $"HTTPS upload successful: {remoteFileName}", LogLevel.Info)
                    Return httpsResult
                Else
                    Logger.Log(CYNORENMobileDBBuild.logfilepath, $"HTTPS upload also failed: {httpsResult.ErrorMessage}", LogLevel.Error)
                End If
            End If

            ' If we've reached max retries, don't retry again
            If attempt >= maxRetries Then
                ' The loop bounds would end it anyway; leaving here skips the "will retry" log
                ' after the last attempt.
                Exit For
            End If

            ' Log that we're about to retry
            Logger.Log(CYNORENMobileDBBuild.logfilepath, $"Upload attempt {attempt + 1} failed for {remoteFileName}, will retry...", LogLevel.Warning)
        Next

        ' All attempts failed
        Return New FtpUploadResult With {
            .IsSuccess = False,
            .ErrorMessage = $"Failed to upload file via both FTP and HTTPS after {maxRetries + 1} attempts."
        }
    End Function

    ''' <summary>
    ''' Does nothing if an earlier step has already recorded an error. Otherwise it uploads and
    ''' verifies the database, then creates, uploads and verifies db-info.json whatever happened to
    ''' the database, and succeeds only when both are verified. Each other outcome sets ErrorCount
    ''' to 1, reports status and throws; those throws, and any other exception, also pass through
    ''' the outer Catch, which logs again, reports a generic status and rethrows to the caller.
    ''' </summary>
    Public Sub LoadToServer()
        If CYNORENMobileDBBuild.ErrorCount <> 0 Then
            Logger.Log(CYNORENMobileDBBuild.logfilepath, "Skipping upload due to previous step failures", LogLevel.Warning)
            Exit Sub
        End If

        Try
            Dim directoryPath As String = My.Settings.DataFolder
            If Not Directory.Exists(directoryPath) Then
                ' When the folder has just been created, the database cannot be inside it yet, so
                ' the check below fails.
                Directory.CreateDirectory(directoryPath)
                Logger.Log(CYNORENMobileDBBuild.logfilepath, $"Created directory: {directoryPath}", LogLevel.Info)
            End If


            If Not File.Exists(GetFilePath()) Then
                Dim errorMessage = "Error: File not found - " & GetFilePath()
                Logger.Log(CYNORENMobileDBBuild.logfilepath, errorMessage, LogLevel.Error)
                CYNORENMobileDBBuild.UpdateStatusWithError(errorMessage)
                CYNORENMobileDBBuild.ErrorCount = 1
                Throw New Exception(errorMessage)
            End If


            ' --- Upload both files first, then verify ---
            Dim dbUploaded As Boolean = False
            Dim jsonUploaded As Boolean = False
            Dim dbUploadError As String = ""
            Dim jsonUploadError As String = ""

            ' Step 1: Upload database file
            Dim remoteDBName As String = If(HTTPSUpload.DemoMode, "CYNORENMobile_demo1.db3", "CYNORENMobile_" & CYNORENMobileDBBuild.CYNORENUsername & ".db3")
            ' The remote name follows the same pattern as GetFilePath's file name, so verification
            ' looks up the same name that was uploaded.
            Dim dbResult As FtpUploadResult = UploadFileWithFallback(GetFilePath(), remoteDBName)
            If dbResult.IsSuccess Then
                Logger.Log(CYNORENMobileDBBuild.logfilepath, $"Database file uploaded successfully: {remoteDBName}", LogLevel.Info)

                ' Verify DB file
                If VerifyFileExistsAndSizeMatches(GetFilePath(), remoteDBName) Then
                    Logger.Log(CYNORENMobileDBBuild.logfilepath, $"Database file verification successful: {remoteDBName}", LogLevel.Info)
                    dbUploaded = True
                Else
                    dbUploadError = "Upload appeared successful but server verification failed"
                    Logger.Log(CYNORENMobileDBBuild.logfilepath, $"Database file verification failed: {remoteDBName}", LogLevel.Error)
                End If
            Else
                dbUploadError = dbResult.ErrorMessage
                Logger.Log(CYNORENMobileDBBuild.logfilepath, $"Database file upload failed: {dbUploadError}", LogLevel.Error)
            End If

            ' Step 2: Create and upload db-info.json
            Dim jsonPath As String = CreateDbInfoJson()
            ' The JSON is created after the database attempt, so its size and timestamp describe
            ' the file just sent. CreateDbInfoJson rethrows its errors, which skips the evaluation
            ' below and goes straight to the outer Catch.
            Dim jsonResult As FtpUploadResult = UploadFileWithFallback(jsonPath, "db-info.json")
            If jsonResult.IsSuccess Then
                Logger.Log(CYNORENMobileDBBuild.logfilepath, "db-info.json uploaded successfully", LogLevel.Info)

                ' Verify JSON file
                If VerifyFileExistsAndSizeMatches(jsonPath, "db-info.json") Then
                    Logger.Log(CYNORENMobileDBBuild.logfilepath, "db-info.json verification successful", LogLevel.Info)
                    jsonUploaded = True
                Else
                    jsonUploadError = "Upload appeared successful but server verification failed"
                    Logger.Log(CYNORENMobileDBBuild.logfilepath, "db-info.json verification failed", LogLevel.Error)
                End If
            Else
                jsonUploadError = jsonResult.ErrorMessage
                Logger.Log(CYNORENMobileDBBuild.logfilepath, $"db-info.json upload failed: {jsonUploadError}", LogLevel.Error)
            End If

            ' Step 3: Evaluate results
            If dbUploaded AndAlso jsonUploaded Then
                ' The only outcome that returns normally without throwing.
                Logger.Log(CYNORENMobileDBBuild.logfilepath, "All files uploaded successfully to server", LogLevel.Info)
                CYNORENMobileDBBuild.UpdateStatus("Files uploaded successfully to server.")
            ElseIf dbUploaded AndAlso Not jsonUploaded Then
                ' Partial outcomes are still errors: the caller gets an exception even though one
                ' file reached the server.
                Dim errorMessage = $"Database file uploaded successfully, but db-info.json failed: {jsonUploadError}"
                Logger.Log(CYNORENMobileDBBuild.logfilepath, errorMessage, LogLevel.Error)
                CYNORENMobileDBBuild.UpdateStatusWithError(errorMessage)
                CYNORENMobileDBBuild.ErrorCount = 1
                Throw New Exception(errorMessage)
            ElseIf Not dbUploaded AndAlso jsonUploaded Then
                Dim errorMessage = $"db-info.json uploaded successfully, but database file failed: {dbUploadError}"
                Logger.Log(CYNORENMobileDBBuild.logfilepath, errorMessage, LogLevel.Error)
                CYNORENMobileDBBuild.UpdateStatusWithError(errorMessage)
                CYNORENMobileDBBuild.ErrorCount = 1
                Throw New Exception(errorMessage)
            Else
                Dim errorMessage = $"Both uploads failed. Database file: {dbUploadError}. db-info.json: {jsonUploadError}"
                Logger.Log(CYNORENMobileDBBuild.logfilepath, errorMessage, LogLevel.Error)
                CYNORENMobileDBBuild.UpdateStatusWithError(errorMessage)
                CYNORENMobileDBBuild.ErrorCount = 1
                Throw New Exception(errorMessage)
            End If

        Catch ex As Exception
            ' Rethrowing keeps the original exception for the caller after the status and
            ' ErrorCount have been updated.
            Dim errorMessage = "Upload failed due to an unexpected error."
            Logger.Log(CYNORENMobileDBBuild.logfilepath, errorMessage & ": " & ex.ToString(), LogLevel.Error)
            CYNORENMobileDBBuild.UpdateStatusWithError(errorMessage & vbCrLf & ex.Message)
            CYNORENMobileDBBuild.ErrorCount = 1
            Throw
        End Try
    End Sub


    ''' <summary>
    ''' Exposes the module-level username as last set by LoadCredentials or SaveCredentials; empty
    ''' until one of them has run.
    ''' </summary>
    Public ReadOnly Property FtpUsername As String
        Get
            Return username
        End Get
    End Property

    ''' <summary>
    ''' Exposes the module-level password on the same terms as the username.
    ''' </summary>
    Public ReadOnly Property FtpPassword As String
        Get
            Return password
        End Get
    End Property

    ''' <summary>
    ''' Recomputed on each read, so a change to DemoMode or the build username shows up immediately.
    ''' </summary>
    Public ReadOnly Property Server As String
        Get
            Return GetServerUrl()  ' Use the dynamic server URL
        End Get
    End Property
End Module
