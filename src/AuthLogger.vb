Imports System.IO
Imports System.Threading

''' <summary>
''' All methods share one static lock, so writes from different threads in this process never
''' interleave within a file.
''' </summary>
Public Class AuthLogger
    ' Tracks authentication and server communication attempts
    ' Thread-safe logger for auth.log file management

    Private Shared ReadOnly lockObject As Object = New Object()
    ''' <summary>
    ''' Each method creates this folder on demand, so callers need not prepare it.
    ''' </summary>
    Private Shared ReadOnly AuthLogBasePath As String = Path.Combine(My.Settings.DataFolder, "auth")

    ''' <summary>
    ''' Like the logging methods, "DEMO" clears the general auth.log.
    ''' </summary>
    Public Shared Sub ClearAuthLog(Optional username As String = "")
        ' Clear the auth log file for specific user or general auth log
        ' Called once at start of DB Build run to provide clean log history

        Try
            SyncLock lockObject
                ' Ensure output directory exists
                If Not Directory.Exists(AuthLogBasePath) Then
                    Directory.CreateDirectory(AuthLogBasePath)
                End If

                Dim authLogPath As String
                If String.IsNullOrEmpty(username) OrElse username = "DEMO" Then
                    authLogPath = Path.Combine(AuthLogBasePath, "auth.log")
                Else
                    authLogPath = Path.Combine(AuthLogBasePath, String.Format("auth_{0}.log", username))
                End If

                ' Clear the file by writing empty content
                File.WriteAllText(authLogPath, "")
                ' Only reached once the truncate has succeeded; a failed truncate is logged by the
                ' catch instead.
                Logger.Log(CYNORENMobileDBBuild.logfilepath, String.Format("Auth log cleared at start of run for user: {0}", If(String.IsNullOrEmpty(username), "general", username)), LogLevel.Info)
            End SyncLock
        Catch ex As Exception
            Logger.Log(CYNORENMobileDBBuild.logfilepath, String.Format("Error clearing auth log: {0}", ex.Message), LogLevel.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Write errors are caught and go to the main log, never thrown, so auth logging cannot abort
    ''' the caller.
    ''' </summary>
    Public Shared Sub LogAuthAttempt(operation As String, url As String, username As String, success As Boolean, Optional errorMessage As String = "")
        ' Log authentication attempt with timestamp and result
        ' Operation: GET_CREDENTIALS, UPDATE_CREDENTIALS, etc.
        ' URL: The endpoint being accessed
        ' Username: The user making the request
        ' Success: Whether the attempt succeeded
        ' ErrorMessage: Optional error details if failed

        Try
            SyncLock lockObject
                ' This routing matches LogServerRequest and LogServerResponse, so one user's
                ' request, result and response land in the same file.
                Dim authLogPath As String

                ' For validation functions with no specific user or when testing with "DEMO" credentials, use general auth.log
                If String.IsNullOrEmpty(username) OrElse username = "DEMO" Then
                    authLogPath = Path.Combine(AuthLogBasePath, "auth.log")
                Else
                    ' For other operations with specific usernames, use user-specific auth_username.log
                    authLogPath = Path.Combine(AuthLogBasePath, String.Format("auth_{0}.log", username))
                End If

                ' Ensure output directory exists
                If Not Directory.Exists(AuthLogBasePath) Then
                    Directory.CreateDirectory(AuthLogBasePath)
                End If

                ' Local time in 24-hour form to the second; entries in the same second are ordered
                ' only by their place in the file.
                Dim timestamp As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")
                Dim status As String = If(success, "SUCCESS", "FAILED")
                Dim logEntry As String = String.Format("[{0}] {1} - URL: {2} - User: {3} - Status: {4}", _
                    timestamp, operation, url, username, status)

                If Not String.IsNullOrEmpty(errorMessage) Then
                    ' A failed attempt then ends with " - Status: FAILED - Error: <message>"; an
                    ' empty errorMessage adds nothing, even when success is False.
                    logEntry += String.Format(" - Error: {0}", errorMessage)
                End If

                ' AppendAllText creates the file if it is missing, so no earlier ClearAuthLog call
                ' is required.
                File.AppendAllText(authLogPath, logEntry + Environment.NewLine)
            End SyncLock
        Catch ex As Exception
            Logger.Log(CYNORENMobileDBBuild.logfilepath, String.Format("Error writing to auth log: {0}", ex.Message), LogLevel.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Per its own description this is written before sending, so a request line with no matching
    ''' RESPONSE line marks a call that never returned.
    ''' </summary>
    Public Shared Sub LogServerRequest(operation As String, url As String, username As String, Optional additionalInfo As String = "")
        ' Log server request with details before sending
        ' Useful for debugging hanging issues

        Try
            SyncLock lockObject
                Dim authLogPath As String

                ' For validation functions with no specific user or when testing with "DEMO" credentials, use general auth.log
                If String.IsNullOrEmpty(username) OrElse username = "DEMO" Then
                    authLogPath = Path.Combine(AuthLogBasePath, "auth.log")
                Else
                    ' For other operations with specific usernames, use user-specific auth_username.log
                    authLogPath = Path.Combine(AuthLogBasePath, String.Format("auth_{0}.log", username))
                End If

                ' Ensure output directory exists
                If Not Directory.Exists(AuthLogBasePath) Then
                    Directory.CreateDirectory(AuthLogBasePath)
                End If

                Dim timestamp As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")
                Dim logEntry As String = String.Format("[{0}] {1} - URL: {2} - User: {3}", _
                    timestamp, operation, url, username)

                If Not String.IsNullOrEmpty(additionalInfo) Then
                    logEntry += String.Format(" - {0}", additionalInfo)
                End If

                File.AppendAllText(authLogPath, logEntry + Environment.NewLine)
            End SyncLock
        Catch ex As Exception
            Logger.Log(CYNORENMobileDBBuild.logfilepath, String.Format("Error writing to auth log: {0}", ex.Message), LogLevel.Error)
        End Try
    End Sub

    Public Shared Sub LogServerResponse(operation As String, url As String, username As String, responseCode As Integer, Optional responseText As String = "")
        ' Log server response with details
        ' Useful for tracking response codes and messages

        Try
            SyncLock lockObject
                Dim authLogPath As String

                ' For validation functions with no specific user or when testing with "DEMO" credentials, use general auth.log
                If String.IsNullOrEmpty(username) OrElse username = "DEMO" Then
                    authLogPath = Path.Combine(AuthLogBasePath, "auth.log")
                Else
                    ' For other operations with specific usernames, use user-specific auth_username.log
                    authLogPath = Path.Combine(AuthLogBasePath, String.Format("auth_{0}.log", username))
                End If

                ' Ensure output directory exists
                If Not Directory.Exists(AuthLogBasePath) Then
                    Directory.CreateDirectory(AuthLogBasePath)
                End If

                Dim timestamp As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")
                ' The word RESPONSE after the operation tells these lines apart from the request
                ' line of the same operation.
                Dim logEntry As String = String.Format("[{0}] {1} RESPONSE - URL: {2} - User: {3} - Code: {4}", _
                    timestamp, operation, url, username, responseCode)

                If Not String.IsNullOrEmpty(responseText) Then
                    ' Truncate response text if too long
                    If responseText.Length > 200 Then
                        ' A 250-character text is logged as its first 200 characters plus "...",
                        ' 203 in all; exactly 200 is kept whole. The parameter is ByVal, so the
                        ' caller's string is unchanged.
                        responseText = responseText.Substring(0, 200) + "..."
                    End If
                    logEntry += String.Format(" - Response: {0}", responseText)
                End If

                File.AppendAllText(authLogPath, logEntry + Environment.NewLine)
            End SyncLock
        Catch ex As Exception
            Logger.Log(CYNORENMobileDBBuild.logfilepath, String.Format("Error writing to auth log: {0}", ex.Message), LogLevel.Error)
        End Try
    End Sub
End Class
