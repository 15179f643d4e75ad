Imports Newtonsoft.Json.Linq
Imports TelviVik

Public Class ProcessLogsTests
    Private ReadOnly failedFile As String
    Private ReadOnly droppedFile As String

    Public Sub New()
        ResetData()
        failedFile = Path.Combine(DataFolder, "LastFailedRecords.json")
        droppedFile = Path.Combine(DataFolder, "DroppedRecords.json")
    End Sub

    Private Sub Pending(records As String)
        Dim folder As String = Path.Combine(PortalStorage, "logs", "testmember")
        Directory.CreateDirectory(folder)
        File.WriteAllText(Path.Combine(folder, "pending.json"), records)
    End Sub

    Private Function LoggedRegistrations() As String
        ' Row ID 3 is left out. The rest are ordered by date and joined as "Registration when
        ' Where", such as "G-OLD1 2023-01-10 00:00:00 Gatwick", which is already in the member
        ' data.
        Return CStr(RunSql(CYNORENMobileDBBuild.DBName, "SELECT group_concat(Registration || ' ' || [when] || ' ' || [Where], ', ') FROM (SELECT * FROM logllp WHERE ID <> 3 ORDER BY [when])"))
    End Function

    <Fact>
    Public Sub ProcessLogs_LoadsTheMembersLogsAndSetsAsideWhatItCannot()
        ' Four records: a valid one; aircraft 99, which does not exist; an unreadable date; and
        ' G-ABCD on 2024-03-05, which is already logged. Expected: 1 added, 2 failed, 1 discarded.
        Pending("[{""AircraftID"": 2, ""registration"": ""G-EFGH"", ""date"": ""2024-07-01"", ""location"": ""Stansted""},
                  {""AircraftID"": 99, ""registration"": ""G-NONE"", ""date"": ""2024-07-02""},
                  {""AircraftID"": 1, ""registration"": ""G-ABCD"", ""date"": ""not a date""},
                  {""AircraftID"": 1, ""registration"": ""G-ABCD"", ""date"": ""2024-03-05""}]")
        Using form As New CYNORENMobileDBBuild()
            form.Show()
            form.btnProcessLogs.PerformClick()
            WaitFor(Function() form.btnExit.Enabled)
            Assert.Equal("1 log records added, 2 failed, 1 discarded", form.lblStatus.Text)
            ' Yellow marks a run that left failed or discarded records. It comes with both review
            ' buttons shown.
            Assert.Equal(Drawing.Color.Yellow, form.lblStatus.BackColor)
            Assert.True(form.btnFailedRecords.Visible AndAlso form.btnDroppedRecords.Visible)
        End Using
        Assert.Equal("G-OLD1 2023-01-10 00:00:00 Gatwick, G-ABCD 2024-03-05 00:00:00 Heathrow, G-EFGH 2024-07-01 00:00:00 Stansted", LoggedRegistrations())
        Assert.Equal({"Aircraft not found", "Invalid date"}, JArray.Parse(File.ReadAllText(failedFile)).Select(Function(r) CStr(r("failReason"))))
        Assert.Equal("Duplicate record", CStr(JArray.Parse(File.ReadAllText(droppedFile)).Single()("dropReason")))
        ' The downloaded log file is moved into Logs/Processed, leaving none behind in Logs.
        Assert.Single(Directory.GetFiles(Path.Combine(DataFolder, "Logs", "Processed")))
        Assert.Empty(Directory.GetFiles(Path.Combine(DataFolder, "Logs")))
    End Sub

    <Fact>
    Public Sub ProcessLogs_TriesACorrectedFailureAgain()
        ' A failed file as the editor might leave it, with AircraftID as text. The first record
        ' now names aircraft 2, which exists, so it loads at Luton. The second still has a bad
        ' date and must stay failed.
        File.WriteAllText(failedFile, "[{""AircraftID"": ""2"", ""registration"": ""G-NONE"", ""date"": ""2024-07-02"", ""location"": ""Luton"", ""failReason"": ""Aircraft not found""},
                                       {""AircraftID"": ""1"", ""registration"": ""G-ABCD"", ""date"": ""<not a date>"", ""failReason"": ""Invalid date""}]")
        CYNORENMobileDBBuild.Instance = New CYNORENMobileDBBuild()
        ' Without a form shown, Instance and Initialize give ProcessLogFiles its status label and
        ' log file.
        LogLoad.Initialize()
        LogLoad.ProcessLogFiles()
        Assert.Equal("1 log records added, 1 failed, 0 discarded", CYNORENMobileDBBuild.Instance.lblStatus.Text)
        Assert.Contains("G-NONE 2024-07-02 00:00:00 Luton", LoggedRegistrations())
        Assert.Equal("Invalid date", CStr(JArray.Parse(File.ReadAllText(failedFile)).Single()("failReason")))
        ' The HTML log escapes the record's text, so <not a date> appears as &lt;not a date&gt;.
        Assert.Contains("<td class='td-message'>Invalid date: aircraft 1, G-ABCD, &lt;not a date&gt;</td>", LogText(LogLoad.logLoadFilePath))
        Assert.False(File.Exists(droppedFile))
    End Sub

    <Fact>
    Public Sub ProcessLogs_WhenTheDownloadIsRefused_LoadsNothing()
        Pending("[{""AircraftID"": 2, ""registration"": ""G-EFGH"", ""date"": ""2024-07-01""}]")
        ' With a wrong password the download gets a 401. The exception must leave ProcessLogFiles,
        ' and no record may be added.
        UploadFile.password = "wrong"
        LogLoad.Initialize()
        Dim refused As Exception = Assert.ThrowsAny(Of Exception)(Sub() LogLoad.ProcessLogFiles())
        Assert.Contains("(401) Unauthorized", refused.Message)
        Assert.DoesNotContain("G-EFGH", LoggedRegistrations())
    End Sub
End Class
