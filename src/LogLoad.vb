' Downloads pending log records into a timestamped JSON file in Logs, then reads every JSON file
' there together with the failures of the previous run, and inserts each record into logllp over
' one OleDb connection. Each record ends in one of three ways. It is inserted, or it fails
' (unknown aircraft or unparseable date) and is written to LastFailedRecords.json with a
' failReason, or it is a duplicate and is appended to DroppedRecords.json. Downloads that were
' read are then moved to Logs\Processed so they are not read again. Initialize has to run first,
' because DownloadLogs writes into Logs and Directory.GetFiles throws when that folder is missing.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Data.OleDb
Imports Newtonsoft.Json.Linq

''' <summary>
''' Downloads the member's mobile logs and loads them into logllp. Records that cannot be loaded go to
''' LastFailedRecords.json for the Failed Records editor; duplicates go to DroppedRecords.json.
''' </summary>
Module LogLoad
    ''' <summary>
    ''' Initialize deletes this file, so it holds the messages of one run; ProcessLogFiles closes it
    ''' with Logger.CloseLog at the end.
    ''' </summary>
    Public logLoadFilePath As String = Path.Combine(My.Settings.DataFolder, "LogLoadLog.html")
    Private ReadOnly LogsFolder As String = Path.Combine(My.Settings.DataFolder, "Logs")
    Private ReadOnly FailedRecordsPath As String = Path.Combine(My.Settings.DataFolder, "LastFailedRecords.json")
    Private ReadOnly DroppedRecordsPath As String = Path.Combine(My.Settings.DataFolder, "DroppedRecords.json")

    ' Record keys, in the order of the logllp columns they fill; the Failed Records editor edits the same keys.
    Friend ReadOnly RecordKeys As String() = {"AircraftID", "registration", "aircraft", "date", "location", "operator", "unit", "acCode",
        "tailCode", "aircraftName", "specialMarks", "falseReg", "fleetNo", "SerialNo", "mpdo", "notes"}

    Public Sub Initialize()
        If Not Directory.Exists(LogsFolder) Then
            Directory.CreateDirectory(LogsFolder)
        End If
        If File.Exists(logLoadFilePath) Then
            File.Delete(logLoadFilePath)
        End If
    End Sub

    Public Sub ProcessLogFiles()
        ' A failed download throws out of ProcessLogFiles before any file is read or moved, so
        ' nothing is loaded in that run.
        DownloadLogs()

        ' The downloaded files and the failures of the last run are tried together.
        Dim logFiles As String() = Directory.GetFiles(LogsFolder, "*.json")
        Dim records As New List(Of JObject)()
        For Each logFile As String In logFiles
            records.AddRange(ReadRecords(logFile))
        Next
        ' All files are parsed before the connection opens, so one malformed file stops the run
        ' before any insert. The failures of the last run join the new records; the failed file is
        ' later rewritten with this run's failures only.
        records.AddRange(ReadRecords(FailedRecordsPath))

        Dim failed As New List(Of JObject)()
        Dim dropped As New List(Of JObject)()
        Dim added As Integer = 0
        ' The inserts run without a transaction. If an exception stops the loop, the rows already
        ' inserted stay, but the failed and dropped files are not written and the logs are not
        ' moved. The next run then reads those logs again and drops the inserted rows as
        ' duplicates.
        Using connection As New OleDbConnection(CYNORENMobileDBBuild.connectionstring & CYNORENMobileDBBuild.DBName & ";")
            connection.Open()
            For Each record As JObject In records
                ' Clears the reason from an earlier attempt, so a retried record that now succeeds
                ' or is dropped carries no stale failReason.
                record.Remove("failReason")
                Dim failReason As String = Nothing
                Dim aircraftId As Integer
                Dim logDate As DateTime
                ' OrElse skips the query for an ID that is not an integer. Both that case and an
                ' ID missing from tbldataset give "Aircraft not found".
                If Not Integer.TryParse(record("AircraftID")?.ToString(), aircraftId) OrElse CInt(Scalar(connection, "SELECT COUNT(*) FROM tbldataset WHERE ID = ?", aircraftId)) = 0 Then
                    failReason = "Aircraft not found"
                ElseIf Not DateTime.TryParse(record("date")?.ToString(), logDate) Then
                    failReason = "Invalid date"
                ElseIf CInt(Scalar(connection, "SELECT COUNT(*) FROM logllp WHERE ID = ? AND Registration = ? AND [when] = ?", aircraftId, record("registration")?.ToString(), logDate)) > 0 Then
                    record("dropReason") = "Duplicate record"
                    dropped.Add(record)
                    Logger.Log(logLoadFilePath, $"Discarded duplicate record: aircraft {aircraftId}, {record("registration")}, {record("date")}", LogLevel.Warning)
                Else
                    ' Values follow RecordKeys, whose 16 keys line up one to one with the 16
                    ' columns of the INSERT. A key missing from the record gives Nothing.
                    Dim values As Object() = RecordKeys.Select(Function(key) CObj(record(key)?.ToString())).ToArray()
                    ' The slots for ID and [when] get the parsed Integer and DateTime in place of
                    ' the JSON text.
                    values(0) = aircraftId
                    values(3) = logDate
                    Scalar(connection, "INSERT INTO logllp (ID, Registration, Aircraft, [when], [Where], Operator, Unit, acCode, TailCode, AircraftName, SpecialMarks, FalseReg, FleetNo, SerialNo, mpdo, Notes) VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)", values)
                    added += 1
                End If
                ' failReason stays Nothing for inserted and dropped records, so only the first two
                ' checks reach this branch.
                If failReason IsNot Nothing Then
                    record("failReason") = failReason
                    failed.Add(record)
                    Logger.Log(logLoadFilePath, $"{failReason}: aircraft {record("AircraftID")}, {record("registration")}, {record("date")}", LogLevel.Warning)
                End If
            Next
        End Using

        ' When nothing failed, the file is deleted, so the Failed Records editor reports that no
        ' file was found.
        If failed.Count > 0 Then
            File.WriteAllText(FailedRecordsPath, New JArray(failed).ToString(Newtonsoft.Json.Formatting.Indented), New UTF8Encoding(False))
        ElseIf File.Exists(FailedRecordsPath) Then
            File.Delete(FailedRecordsPath)
        End If
        If dropped.Count > 0 Then
            ' New duplicates are appended to the ones already in the file; nothing here ever
            ' clears it.
            Dim allDropped As New JArray(ReadRecords(DroppedRecordsPath).Concat(dropped))
            File.WriteAllText(DroppedRecordsPath, allDropped.ToString(Newtonsoft.Json.Formatting.Indented), New UTF8Encoding(False))
        End If

        Dim processedFolder As String = Path.Combine(LogsFolder, "Processed")
        Directory.CreateDirectory(processedFolder)
        For Each logFile As String In logFiles
            Dim target As String = Path.Combine(processedFolder, Path.GetFileName(logFile))
            ' File.Move throws if the target exists, so a processed file with the same name is
            ' removed first.
            If File.Exists(target) Then
                File.Delete(target)
            End If
            File.Move(logFile, target)
        Next

        Logger.Log(logLoadFilePath, $"{added} log records added, {failed.Count} failed, {dropped.Count} discarded", LogLevel.Info)
        If failed.Count = 0 AndAlso dropped.Count = 0 Then
            CYNORENMobileDBBuild.UpdateStatus($"{added} log records added")
        Else
            CYNORENMobileDBBuild.UpdateStatusWithWarning($"{added} log records added, {failed.Count} failed, {dropped.Count} discarded")
        End If
        Logger.CloseLog(logLoadFilePath)
    End Sub

    ' Saves the member's pending log records, a JSON array, as a new file in the Logs folder.
    Private Sub DownloadLogs()
        ' UploadFile.username and password have to be loaded already, because this method does not
        ' load them.
        Dim url As String = My.Settings.ServerUrl & "download_logs.php?username=" & CYNORENMobileDBBuild.CYNORENUsername
        AuthLogger.LogServerRequest("DOWNLOAD_LOGS", url, UploadFile.username)
        Try
            Dim request As HttpWebRequest = DirectCast(WebRequest.Create(url), HttpWebRequest)
            request.Method = "GET"
            request.Timeout = 30000
            request.Credentials = New NetworkCredential(UploadFile.username, UploadFile.password)
            ' The header makes the first request carry Basic authentication; Credentials alone
            ' would be sent only after a 401 challenge.
            request.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(UploadFile.username & ":" & UploadFile.password)))

            Using response As HttpWebResponse = DirectCast(request.GetResponse(), HttpWebResponse)
                Using reader As New StreamReader(response.GetResponseStream())
                    Dim body As String = reader.ReadToEnd()
                    AuthLogger.LogServerResponse("DOWNLOAD_LOGS", url, UploadFile.username, CInt(response.StatusCode), body)
                    ' GetResponse throws a WebException for an error status, so success is logged
                    ' only for a response that arrived.
                    AuthLogger.LogAuthAttempt("DOWNLOAD_LOGS", url, UploadFile.username, True)
                    ' The millisecond timestamp keeps repeated downloads from overwriting each
                    ' other.
                    Dim logFile As String = Path.Combine(LogsFolder, $"logs_{DateTime.Now:yyyyMMdd_HHmmss_fff}.json")
                    File.WriteAllText(logFile, body, New UTF8Encoding(False))
                    ' The body is already on disk when JArray.Parse runs. A body that is not an
                    ' array throws here, and that exception leaves the method without being
                    ' wrapped.
                    Logger.Log(logLoadFilePath, $"Downloaded {JArray.Parse(body).Count} log records to {logFile}", LogLevel.Info)
                End Using
            End Using
        Catch ex As WebException
            AuthLogger.LogAuthAttempt("DOWNLOAD_LOGS", url, UploadFile.username, False, ex.Message)
            ' Only a WebException is caught; it is logged as a failed attempt and rethrown with
            ' the cause attached.
            Throw New Exception("Log download failed: " & ex.Message, ex)
        End Try
    End Sub

    Private Function ReadRecords(filePath As String) As List(Of JObject)
        ' A missing file counts as no records, which covers both the first run and a run after all
        ' failures were cleared.
        If Not File.Exists(filePath) Then Return New List(Of JObject)()
        Return JArray.Parse(File.ReadAllText(filePath, Encoding.UTF8)).OfType(Of JObject)().ToList()
    End Function

    ''' <summary>
    ''' The parameters are positional, so values must come in the order of the ? marks in sql.
    ''' </summary>
    Private Function Scalar(connection As OleDbConnection, sql As String, ParamArray values As Object()) As Object
        Using command As New OleDbCommand(sql, connection)
            For Each value As Object In values
                command.Parameters.AddWithValue("?", value)
            Next
            Return command.ExecuteScalar()
        End Using
    End Function
End Module
