Imports TelviVik

Public Class StartTests
    Public Sub New()
        ResetData()
    End Sub

    <Fact>
    Public Sub Start_ReadsTheUserChecksTheCredentialsAndEnablesTheJobs()
        ' Cleared so the name can only come from the start reading the database.
        CYNORENMobileDBBuild.CYNORENUsername = Nothing
        Using form As New CYNORENMobileDBBuild()
            form.Show()
            Assert.Equal("CYNOREN Mobile DB Build v1.0", form.Text)
            Assert.Equal("testmember", CYNORENMobileDBBuild.CYNORENUsername)
            Assert.True(form.btnBuildDatabase.Enabled AndAlso form.btnProcessLogs.Enabled)
            Assert.Equal("", form.lblStatus.Text)
            ' Init registered only the 16.0 engine key, so that is the driver expected in the log.
            Assert.Contains("Using the latest driver: 16.0", LogText())
            Assert.Contains("testmemberMachine " & Environment.MachineName & " - Start of Run", LogText())
            Assert.Contains("User credentials validated successfully", LogText())
        End Using
    End Sub

    <Fact>
    Public Sub Start_WithCredentialsThePortalRefuses_LeavesTheJobsDisabled()
        ' Saved credentials with a wrong password: the portal refuses them, and the test cancels
        ' the dialog that asks for new ones.
        UploadFile.SaveCredentials("member", "wrong")
        Using form As New CYNORENMobileDBBuild()
            Dim dialogs As List(Of String) = AnsweringDialogs(Sub() form.Show(), "Cancel")
            ' The dialog's labels joined by " | ", as AnsweringDialogs records them.
            Assert.Equal("Your stored credentials are invalid. Please update them to continue. | User name: | Password:", dialogs.Single())
            Assert.Equal("Error: Valid credentials are required to use the application", form.lblStatus.Text)
            Assert.False(form.btnBuildDatabase.Enabled OrElse form.btnProcessLogs.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub Start_WithoutTheUserTable_LeavesTheJobsDisabled()
        ' Without the user table the start cannot read the member, so both jobs stay disabled.
        RunSql(TelviVik.My.MySettings.Default.dtset, "DROP TABLE MsSysBuilder")
        Using form As New CYNORENMobileDBBuild()
            form.Show()
            Assert.StartsWith("Error: Error accessing CYNOREN database", form.lblStatus.Text)
            Assert.False(form.btnBuildDatabase.Enabled OrElse form.btnProcessLogs.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub AceLookup_PrefersTheNewestInstalledDriver()
        Const olderDriver As String = "SOFTWARE\Microsoft\Office\12.0"
        ' Registers an older 12.0 engine next to the 16.0 one from Init. The lookup must still
        ' choose 16.0. Finally removes the key so later tests see only 16.0.
        Microsoft.Win32.Registry.LocalMachine.CreateSubKey(olderDriver & "\Access Connectivity Engine\Engines").Close()
        Try
            Assert.Equal("Provider=Microsoft.ACE.OLEDB.16.0;Data Source=", ConnectionType.GetACEConnection())
        Finally
            Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree(olderDriver)
        End Try
    End Sub

    <Theory>
    <InlineData(1, "No application updates available")>
    <InlineData(2, "Application is now using version: 1.0.0.0")>
    <InlineData(22, "User declined application update - using version: 1.0.0.0")>
    Public Sub UpdateCheck_LogsWhatTheUpdaterReports(exitCode As Integer, logged As String)
        Environment.SetEnvironmentVariable("SSE_UPDATER_EXIT_CODE", exitCode.ToString())
        Try
            AppUpdateCheck.AppCheck()
        Finally
            Environment.SetEnvironmentVariable("SSE_UPDATER_EXIT_CODE", "1")
        End Try
        Assert.Equal(exitCode, AppUpdateCheck.exitCode)
        Assert.Contains(logged, LogText())
    End Sub

    <Fact>
    Public Sub Exit_ClosesTheProgram()
        ' No Using here, because Exit itself closes the form.
        Dim form As New CYNORENMobileDBBuild()
        form.Show()
        form.btnExit.PerformClick()
        Assert.False(form.Visible)
        ' Takes the quit message that Application.Exit leaves, which would end the next test's dialogs at once.
        Application.DoEvents()
    End Sub
End Class
