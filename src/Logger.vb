' Appends log entries as rows of an HTML table to the file named on each call. When the file is
' still empty, Log first writes the page head, styles and table header. After that it writes one
' row per call, with a timestamp and a CSS class chosen by level. CloseLog appends the closing
' tags, so it belongs after the last Log call for that file, and it does not take the shared lock.
Imports System.IO
Imports System.Text
Imports System.Threading

Public Class Logger

    ''' <summary>
    ''' Shared by every call, so concurrent Log calls from any thread write one at a time, even to
    ''' different files.
    ''' </summary>
    Private Shared ReadOnly lockObject As New Object()

    Public Shared Sub Log(targetfile As String, message As String, level As LogLevel)
        Try
            SyncLock lockObject ' Use lock to synchronize access to the log file
                ' Opening in append mode creates a missing file, so its length reads as zero here
                ' and the header is written before the first row.
                Using writer As New StreamWriter(targetfile, True, Encoding.UTF8)
                    ' Write HTML table header if file is empty
                    If New FileInfo(targetfile).Length = 0 Then
                        writer.WriteLine("<html><head><style>table {border-collapse: collapse;} th, td {border: 1px solid black; padding: 8px;} .debug {background-color: #ADD8E6;} .highlight {background-color: #ffef96;} .info {background-color: #f0f0f0;} .warning {background-color: #ffdd00; } .error {background-color: #ff0000;  color: white;} .td-message { word-wrap: break-word;} </style></head><body>")

                        writer.WriteLine("<table>")
                        writer.WriteLine("<tr><th>Date</th><th>Level</th><th>Message</th></tr>")
                    End If

                    ' Outside text such as error messages or server replies is shown as text, not markup.
                    message = System.Net.WebUtility.HtmlEncode(message)

                    ' Determine the log level label and CSS class
                    Dim levelLabel As String
                    ' A level outside the five named cases falls to Case Else, which gives a row
                    ' with no class and an empty level cell.
                    Select Case level
                        Case LogLevel.Debug
                            levelLabel = $"<tr class='debug'><td>{DateTime.Now:yyyy-MM-dd HH:mm:ss}</td><td>DEBUG</td><td class='td-message'>{message}</td></tr>"
                        Case LogLevel.Highlight
                            levelLabel = $"<tr class='highlight'><td>{DateTime.Now:yyyy-MM-dd HH:mm:ss}</td><td>HIGHLIGHT</td><td class='td-message'>{message}</td></tr>"
                        Case LogLevel.Info
                            levelLabel = $"<tr class='info'><td>{DateTime.Now:yyyy-MM-dd HH:mm:ss}</td><td>INFO</td><td class='td-message'>{message}</td></tr>"
                        Case LogLevel.Warning
                            levelLabel = $"<tr class='warning'><td>{DateTime.Now:yyyy-MM-dd HH:mm:ss}</td><td>WARNING</td><td class='td-message'>{message}</td></tr>"
                        Case LogLevel.Error
                            levelLabel = $"<tr class='error'><td>{DateTime.Now:yyyy-MM-dd HH:mm:ss}</td><td>ERROR</td><td class='td-message'>{message}</td></tr>"
                        Case Else
                            levelLabel = $"<tr><td>{DateTime.Now:yyyy-MM-dd HH:mm:ss}</td><td></td><td class='td-message'>{message}</td></tr>"
                    End Select

                    ' Write the row to the log file
                    writer.WriteLine(levelLabel)
                End Using
            End SyncLock

        Catch ex As Exception
            ' Failures such as an unwritable path show a message box instead of being rethrown to
            ' the caller.
            MsgBox($"Error writing to log file: {ex.Message}")

        End Try
    End Sub

    Public Shared Sub CloseLog(targetfile As String)
        Try
            Using writer As New StreamWriter(targetfile, True, Encoding.UTF8)

                ' Write HTML table footer
                writer.WriteLine("</table></body></html>")

            End Using


        Catch ex As Exception
            MsgBox($"Error writing to log file: {ex.Message}")

        End Try
    End Sub

End Class
