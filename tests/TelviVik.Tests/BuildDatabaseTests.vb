Imports System.Data.SQLite
Imports Newtonsoft.Json.Linq
Imports TelviVik

Public Class BuildDatabaseTests
    ''' <summary>
    ''' Where the build writes the mobile database: the data folder, with the member name
    ''' "testmember" in the file name.
    ''' </summary>
    Private ReadOnly mobileDatabase As String

    Public Sub New()
        ' ResetData rebuilds the shared data folder, databases and credentials and zeroes
        ' ErrorCount, because tests share that static state.
        ResetData()
        mobileDatabase = Path.Combine(DataFolder, "CYNORENMobile_testmember.db3")
    End Sub

    Private Function Rows(database As String, sql As String) As List(Of String)
        Dim result As New List(Of String)
        Using connection As New SQLiteConnection("Data Source=" & database), command As New SQLiteCommand(sql, connection)
            connection.Open()
            Using reader As SQLiteDataReader = command.ExecuteReader()
                While reader.Read()
                    ' A NULL column gives an empty field, because DBNull.ToString returns "". So a
                    ' row (2, 'G-EFGH', NULL) becomes "2|G-EFGH|".
                    result.Add(String.Join("|", Enumerable.Range(0, reader.FieldCount).Select(Function(i) reader.GetValue(i).ToString())))
                End While
            End Using
        End Using
        Return result
    End Function

    <Fact>
    Public Sub BuildDatabase_BuildsTheMobileDatabaseFromAccessAndUploadsIt()
        ' FtpServer runs pyftpdlib on port 21 for the upload and kills it on Dispose, so the FTP
        ' path is tried only inside this block.
        Using ftp As New FtpServer(), form As New CYNORENMobileDBBuild()
            form.Show()
            ' The status must still read success with this leftover count, so the build must not
            ' report errors from before it ran.
            CYNORENMobileDBBuild.ErrorCount = 1 ' as an earlier build in this session left it
            form.btnBuildDatabase.PerformClick()
            ' WaitFor pumps the message loop until btnExit is enabled again, which the test takes
            ' as the end of the build.
            WaitFor(Function() form.btnExit.Enabled)
            Assert.Equal("Operation completed successfully", form.lblStatus.Text)
        End Using
        ' Empty fields between pipes are NULL columns. For example, row 2 has no RegisteredOwners
        ' and no Logged date.
        Assert.Equal({
            "1|Boeing 737-800 Next Gen|G-ABCD|gabcd|x42|Speedbird Ltd|PL|2024-03-05 00:00:00||City of London||Heathrow|1|||AC1",
            "2|Airbus A320-200|G-EFGH|gefgh|x||RQ||||||0||G-FAKE|",
            "3|Boeing 737-800 Next Gen|ZZ123|zz123|x42|RAF Brize Norton|Ps|2024-06-01 00:00:00|RAF 10 Sqn|Voyager|TC||0|ZZ124||MIL"},
            Rows(mobileDatabase, "SELECT AircraftID, Aircraft, Registration, normalisedreg, OperatorFlagCode, RegisteredOwners, UserTag, Logged, logunit, AircraftName, TailCode, Airfield, photo, psreg, OtherReg, log_acCode FROM Aircraft ORDER BY AircraftID"))
        Assert.Equal({"Brize Norton", "Gatwick", "Heathrow"}, Rows(mobileDatabase, "SELECT Location FROM LogLocationList ORDER BY Location"))
        Assert.Equal({"7.0"}, Rows(mobileDatabase, "SELECT value FROM app_settings WHERE key = 'db_version'"))
        ' The FTP upload lands under members/CYNORENMobile/database/<member> in the FTP server's
        ' root.
        Dim uploaded As String = Path.Combine(FtpRoot, "members", "CYNORENMobile", "database", "testmember")
        Assert.Equal(File.ReadAllBytes(mobileDatabase), File.ReadAllBytes(Path.Combine(uploaded, "CYNORENMobile_testmember.db3")))
        ' record_count 3 matches the three Aircraft rows checked above.
        Assert.Equal(3, CInt(JObject.Parse(File.ReadAllText(Path.Combine(uploaded, "db-info.json")))("record_count")))
        Assert.DoesNotContain("ERROR", LogText())
    End Sub

    <Fact>
    Public Sub SQLiteBuild_CountsAFailureToLoadOrToSave()
        ' Two rows share AircraftID 1, so the load fails. The test expects one message box,
        ' answered OK, and ErrorCount raised to 1.
        RunSql(CYNORENMobileDBBuild.DBName, "INSERT INTO CYNORENMobile (AircraftID, Registration) VALUES (1, 'G-ABCD'), (1, 'G-ABCE');")
        Assert.Single(AnsweringDialogs(Sub() BuildSQLDB.SQLitebuild(), "OK"))
        Assert.Equal(1, CYNORENMobileDBBuild.ErrorCount)

        RunSql(CYNORENMobileDBBuild.DBName, "DELETE FROM CYNORENMobile WHERE Registration = 'G-ABCE';")
        ' Once the duplicate row is gone the load succeeds. A folder at the database path then
        ' makes the save fail, and ErrorCount must rise to 2, adding to the earlier failure.
        Directory.CreateDirectory(mobileDatabase)
        Assert.Single(AnsweringDialogs(Sub() BuildSQLDB.SQLitebuild(), "OK"))
        Assert.Equal(2, CYNORENMobileDBBuild.ErrorCount)
    End Sub

    <Fact>
    Public Sub Upload_WithoutFtp_FallsBackToHttpsAndVerifiesThere()
        ' The database to upload needs only the db_version row here, as a build would leave it.
        RunSql(mobileDatabase, "CREATE TABLE app_settings (key TEXT, value TEXT); INSERT INTO app_settings VALUES ('db_version', '7.0');")
        ' LoadToServer reports through Instance.lblStatus, so Instance must be set when no form is
        ' shown.
        CYNORENMobileDBBuild.Instance = New CYNORENMobileDBBuild()
        UploadFile.LoadToServer()
        Assert.Equal("Files uploaded successfully to server.", CYNORENMobileDBBuild.Instance.lblStatus.Text)
        Dim stored As String = Path.Combine(PortalStorage, "testmember")
        Assert.Equal(File.ReadAllBytes(mobileDatabase), File.ReadAllBytes(Path.Combine(stored, "CYNORENMobile_testmember.db3")))
        Assert.True(File.Exists(Path.Combine(stored, "db-info.json")))
        Assert.Contains("File verification successful via HTTPS: CYNORENMobile_testmember.db3", LogText())
    End Sub

    <Fact>
    Public Sub UploadSQLFile_SendsTheFileWithTheMembersCredentials()
        Dim sqlFile As String = Path.Combine(DataFolder, "update.sql")
        File.WriteAllText(sqlFile, "UPDATE Aircraft SET photo = 1;")
        UploadFile.LoadCredentials()
        ' The file is expected back as testmember/update.sql although the name passed includes
        ' "folder/".
        Assert.True(HTTPSUpload.UploadSQLFile(sqlFile, TelviVik.My.MySettings.Default.ServerUrl & "database_upload.php?username=testmember", "folder/update.sql"))
        Assert.Equal(File.ReadAllText(sqlFile), File.ReadAllText(Path.Combine(PortalStorage, "testmember", "update.sql")))

        ' With a wrong password the portal answers 401, UploadSQLFile returns False, and the
        ' failure is logged in auth/auth_member.log.
        UploadFile.password = "wrong"
        Assert.False(HTTPSUpload.UploadSQLFile(sqlFile, TelviVik.My.MySettings.Default.ServerUrl & "database_upload.php?username=testmember", "update.sql"))
        Assert.Contains("UPLOAD - URL: " & TelviVik.My.MySettings.Default.ServerUrl & "database_upload.php?username=testmember - User: member - Status: FAILED", File.ReadAllText(Path.Combine(DataFolder, "auth", "auth_member.log")))
    End Sub

    <Fact>
    Public Sub ExportToJson_WritesTheMobileTable()
        RunSql(CYNORENMobileDBBuild.DBName, "INSERT INTO CYNORENMobile (AircraftID, Registration, OperatorFlagCode, LastModified) VALUES (1, 'G-ABCD', 'x42', '2024-03-05 10:30:00');")
        Dim output As String = Path.Combine(DataFolder, "export.json")
        ExportToJson.ExportCYNORENMobileToJson(CYNORENMobileDBBuild.DBName, output)
        Dim row As JObject = JArray.Parse(File.ReadAllText(output)).Cast(Of JObject)().Single()
        Assert.Equal(1, CInt(row("AircraftID")))
        Assert.Equal("G-ABCD", CStr(row("Registration")))
        ' Columns that were never set are exported as JSON null, not left out.
        Assert.Equal(JTokenType.Null, row("Aircraft").Type)
        Assert.Equal(New DateTime(2024, 3, 5, 10, 30, 0), CDate(row("LastModified")))
    End Sub

    <Fact>
    Public Sub ExecuteMultipleSQL_StopsAtTheFirstStatementThatFails()
        ' The second statement names a table that does not exist. Only the first insert may
        ' remain, and one error is counted.
        SQLforAccess.ExecuteMultipleSQL({"INSERT INTO loggedhex (ID) VALUES (1)", "INSERT INTO NoSuchTable VALUES (2)", "INSERT INTO loggedhex (ID) VALUES (3)"}, CYNORENMobileDBBuild.DBName)
        Assert.Equal(1, CYNORENMobileDBBuild.ErrorCount)
        Assert.Equal({"1"}, Rows(CYNORENMobileDBBuild.DBName, "SELECT ID FROM loggedhex"))
    End Sub
End Class
