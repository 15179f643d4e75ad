' Rebuilds the Access table CYNORENMobile from tbldataset and its lookup tables, turns the result
' into an SQLite database through BuildSQLDB and uploads it through UploadFile, and separately
' runs log-file processing through LogLoad. Load reads the user from MsSysBuilder and checks the
' stored credentials, and it enables the two action buttons only after that. Both action buttons
' hand their work to the one BackgroundWorker. The shared ErrorCount and the currentOperation
' field carry state from the click handler through DoWork, ProgressChanged and RunWorkerCompleted.
' The shared status helpers reach the form through Instance, and the label colours they set also
' serve as the final-status signal that is read on completion.
Imports System.IO
Imports System.Threading
Imports FluentFTP
Imports System.Data.OleDb
Imports System.Reflection
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json

Public Class CYNORENMobileDBBuild
    ''' <summary>
    ''' Set once in Load from ConnectionType.GetACEConnection. The MsSysBuilder read appends dtset
    ''' and a closing ";" to it to form the full connection string.
    ''' </summary>
    Public Shared connectionstring As String
    Public Shared Con As OleDbConnection
    ''' <summary>
    ''' Target database of every SQLforAccess.AccessSQL call in a build. CYNORENMobile and loggedhex
    ''' in it are emptied at the start of each build and then refilled.
    ''' </summary>
    Public Shared DBName As String = Path.Combine(My.Settings.DataFolder, "LoggedMobile.mdb") 'used for updating with logs and addresses
    ''' <summary>
    ''' Appended as-is right after connectionstring in Load, so its text completes the OLE DB
    ''' connection string used for the MsSysBuilder read.
    ''' </summary>
    Public Shared dtset As String = My.Settings.dtset 'used to read data into access temp table for import into SQLite
    ''' <summary>
    ''' Deleted on every Load once its folder exists, so each session starts a new log.
    ''' RunWorkerCompleted passes it to Logger.CloseLog after each run.
    ''' </summary>
    Public Shared logfilepath As String = Path.Combine(My.Settings.DataFolder, "MobileDBBuilderLog.html") 'sets the path for the html log file that is produced
    Public Shared firstArg As String
    ''' <summary>
    ''' Counts failures. Every gated build step runs only while this is zero. Each Build click sets
    ''' it back to zero, so a count from Load or an earlier run does not carry into a later build.
    ''' </summary>
    Public Shared ErrorCount As Integer = 0 'counts the failed steps
    ''' <summary>
    ''' Set by the /Demo switch on a build run and never set back to False, so after one demo run
    ''' every later build in the same session also uses the TOP 20000 insert.
    ''' </summary>
    Public Shared DemoMode As Boolean = False 'defines demo mode
    Public Shared hostname As String = Environment.MachineName
    ''' <summary>
    ''' Stored lowercased with spaces removed. It prefixes the start-of-run log line and is the key
    ''' passed to AuthLogger.ClearAuthLog at Load and at the start of each run.
    ''' </summary>
    Public Shared CYNORENUsername As String
    Private Shared _instance As CYNORENMobileDBBuild
    ''' <summary>
    ''' Read once from the executing assembly. Load shows only its Major and Minor parts in the
    ''' window title.
    ''' </summary>
    Public Shared AppVersion As Version = Assembly.GetExecutingAssembly().GetName().Version
    ''' <summary>
    ''' Set by each click handler before RunWorkerAsync and set back to "" in RunWorkerCompleted.
    ''' ProgressChanged and RunWorkerCompleted branch on its values "BuildDatabase" and
    ''' "ProcessLogs".
    ''' </summary>
    Private currentOperation As String = ""

    ''' <summary>
    ''' Steps run in a fixed order. The form is registered first, then the log folder is created,
    ''' the user is read from MsSysBuilder, and credentials are checked last. If the log-folder step
    ''' or the database read fails, both action buttons are disabled before Load returns.
    ''' </summary>
    Public Sub CYNORENMobileDBBuild_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Must come first, because UpdateStatusWithError in the catch blocks below reaches the
        ' label through Instance.
        Instance = Me

        ' Both record buttons start hidden. The two Check calls below then show each one only if
        ' its JSON file lists at least one record.
        If btnFailedRecords IsNot Nothing Then
            btnFailedRecords.Visible = False
            btnFailedRecords.Enabled = False
        End If

        If btnDroppedRecords IsNot Nothing Then
            btnDroppedRecords.Visible = False
            btnDroppedRecords.Enabled = False
        End If


        CheckForFailedRecords()
        CheckForDroppedRecords()

        'Create Log Directory for LogLoad - logging aircraft not found etc and moved records
        Try
            ' Set version to the version from the assembly


            Dim formattedVersion As String = String.Format("v{0}.{1}",
                AppVersion.Major,
                AppVersion.Minor)
            Me.Text = $"CYNOREN Mobile DB Build {formattedVersion}"

            ' Creating the folder here lets the later File.Delete and every Logger.Log call find
            ' their directory. A failure stops Load before the database is opened.
            Dim logDir As String = Path.GetDirectoryName(logfilepath)
            If Not Directory.Exists(logDir) Then
                Directory.CreateDirectory(logDir)
            End If

        Catch ex As Exception
            UpdateStatusWithError("Unable to create log directory: " & ex.Message)
            btnBuildDatabase.Enabled = False
            btnProcessLogs.Enabled = False
            ErrorCount += 1
            Return
        End Try

        ' Clear existing log file to start fresh
        If File.Exists(logfilepath) Then
            ' Removed before the Start of Run line is logged below, so that line opens a fresh
            ' file.
            File.Delete(logfilepath)
        End If

        AppUpdateCheck.AppCheck()

        connectionstring = ConnectionType.GetACEConnection()
        Try
            ' The connection lives only for this read. Nothing here keeps it for the shared Con
            ' field.
            Using connection As New OleDb.OleDbConnection(connectionstring & dtset & ";")
                connection.Open()
                Dim sqlQuery As String = "SELECT MsSysWho, MsSySIni, MsSysUpdate FROM MsSysBuilder"
                Using command As New OleDb.OleDbCommand(sqlQuery, connection)
                    Using reader As OleDb.OleDbDataReader = command.ExecuteReader()
                        Dim usernames As New List(Of String)()
                        While reader.Read()
                            ' Only the first column, MsSysWho, is read. Each row adds one name,
                            ' and duplicate names are kept.
                            usernames.Add(reader(0).ToString())
                        End While
                        ' With no rows, CYNORENUsername keeps its previous value, and the
                        ' start-of-run line begins with just "Machine".
                        If usernames.Count = 1 Then
                            ' With a single row, that name is used without asking. For example,
                            ' "Ab Cd" is stored as "abcd".
                            CYNORENUsername = usernames(0)
                            CYNORENUsername = CYNORENUsername.Replace(" ", "").ToLower()
                        ElseIf usernames.Count > 1 Then
                            ' Defaults to the first name. Cancelling or closing the dialog, or
                            ' ending it with nothing selected, still leaves a user.
                            Dim selectedUser As String = usernames(0)
                            ' The dialog is built in code. ShowDialog(Me) makes it modal to this
                            ' form, AcceptButton and CancelButton map Enter and Esc to the two
                            ' buttons, and DropDownList stops free typing.
                            Using selectionForm As New System.Windows.Forms.Form()
                                selectionForm.Text = "Select CYNOREN User"
                                selectionForm.FormBorderStyle = FormBorderStyle.FixedDialog
                                selectionForm.StartPosition = FormStartPosition.CenterParent
                                selectionForm.MinimizeBox = False
                                selectionForm.MaximizeBox = False
                                selectionForm.ShowInTaskbar = False
                                selectionForm.ClientSize = New Size(420, 130)
                                Dim label As New Label()
                                label.AutoSize = True
                                label.Text = "Multiple CYNOREN users were found. Select one to use:"
                                label.Location = New Point(12, 12)
                                Dim combo As New ComboBox()
                                combo.DropDownStyle = ComboBoxStyle.DropDownList
                                combo.Location = New Point(15, 40)
                                combo.Size = New Size(390, 25)
                                ' Cast(Of Object) is needed because Items.AddRange takes an Object
                                ' array, not a list of strings.
                                combo.Items.AddRange(usernames.Cast(Of Object)().ToArray())
                                combo.SelectedIndex = 0
                                Dim okButton As New Button()
                                okButton.Text = "OK"
                                okButton.Location = New Point(249, 82)
                                okButton.Size = New Size(75, 30)
                                okButton.DialogResult = DialogResult.OK

                                Dim cancelButton As New Button()
                                cancelButton.Text = "Cancel"
                                cancelButton.Location = New Point(330, 82)
                                cancelButton.Size = New Size(75, 30)
                                cancelButton.DialogResult = DialogResult.Cancel


                                selectionForm.Controls.Add(label)
                                selectionForm.Controls.Add(combo)
                                selectionForm.Controls.Add(okButton)
                                selectionForm.Controls.Add(cancelButton)
                                selectionForm.AcceptButton = okButton
                                selectionForm.CancelButton = cancelButton
                                If selectionForm.ShowDialog(Me) = DialogResult.OK AndAlso combo.SelectedItem IsNot Nothing Then
                                    selectedUser = combo.SelectedItem.ToString()
                                End If
                            End Using
                            ' The same normalisation as the single-user case, applied to whichever
                            ' name survived the dialog.
                            CYNORENUsername = selectedUser
                            CYNORENUsername = CYNORENUsername.Replace(" ", "").ToLower()
                        End If
                        ' The username is joined to "Machine" with no separator. For example,
                        ' "abcd" on host PC1 logs "abcdMachine PC1 - Start of Run".
                        Logger.Log(logfilepath, CYNORENUsername & "Machine " & hostname & " - Start of Run", LogLevel.Info)
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' Any failure to open the Access file or to read MsSysBuilder is counted here. Load
            ' then stops with both action buttons disabled, before credentials are checked and
            ' before the auth log is cleared.
            ErrorCount += 1
            Logger.Log(logfilepath, "Error accessing CYNOREN database: " & ex.Message, LogLevel.Error)
            UpdateStatusWithError("Error accessing CYNOREN database: " & ex.Message)
            btnBuildDatabase.Enabled = False
            btnProcessLogs.Enabled = False
            Return
        End Try
        ' Clear out the per-user auth log at startup, once the user is known
        AuthLogger.ClearAuthLog(CYNORENUsername)

        'Check and load FTP credentials
        Dim validUser = False
        ' When nothing is stored, the user must supply credentials or the app exits. After OK,
        ' they are loaded and validated the same way as stored credentials.
        If Not UploadFile.CredentialsExist() Then
            Using credForm As New CredentialForm()
                If credForm.ShowDialog(Me) = DialogResult.OK Then
                    UploadFile.LoadCredentials()
                    validUser = UploadFile.ValidateUserCredentials()
                Else
                    MessageBox.Show("Credentials are required to use the application.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    ' The Return stops the rest of Load from running while the application shuts
                    ' down.
                    Application.Exit()
                    Return
                End If
            End Using
        Else
            UploadFile.LoadCredentials()
            validUser = UploadFile.ValidateUserCredentials()
        End If
        ' Only a validated user gets both action buttons enabled straight away.
        If validUser Then
            btnBuildDatabase.Enabled = True
            btnProcessLogs.Enabled = True
            ResetStatusDisplay()
        Else
            btnBuildDatabase.Enabled = False
            btnProcessLogs.Enabled = False
            ' A second chance for the user. Pressing OK enables the buttons without calling
            ' ValidateUserCredentials again, while cancelling leaves both disabled under a red
            ' error status.
            Using credForm As New CredentialForm()
                ' CredentialsExist is checked again here. Stored values are loaded into the form
                ' for editing; otherwise the form opens empty with a prompt.
                If Not UploadFile.CredentialsExist() Then
                    credForm.SetMessage("Please enter your credentials to use the application.")
                Else
                    credForm.LoadExisting()
                    credForm.SetMessage("Your stored credentials are invalid. Please update them to continue.")
                End If

                If credForm.ShowDialog(Me) = DialogResult.OK Then
                    btnBuildDatabase.Enabled = True
                    btnProcessLogs.Enabled = True
                    ResetStatusDisplay()
                Else
                    UpdateStatusWithError("Valid credentials are required to use the application")
                    btnBuildDatabase.Enabled = False
                    btnProcessLogs.Enabled = False
                End If
            End Using
        End If
    End Sub

    Private Sub btnExit_Click(sender As Object, e As EventArgs) Handles btnExit.Click
        'closes the form
        Application.Exit()
    End Sub

    ''' <summary>
    ''' Safe to call from any thread. Off the UI thread it re-invokes itself through
    ''' lblStatus.Invoke, which blocks the caller until the label is updated. Green is one of the
    ''' three colours that ProgressChanged treats as a final status.
    ''' </summary>
    Public Shared Sub UpdateStatus(ByVal message As String)
        If Instance.lblStatus.InvokeRequired Then
            Instance.lblStatus.Invoke(New Action(Sub() UpdateStatus(message)))
        Else
            Instance.lblStatus.Text = message
            Instance.lblStatus.ForeColor = Color.White
            Instance.lblStatus.BackColor = Color.Green  ' Green for success
            Instance.ProgressBar1.Visible = True
            ' DoEvents lets the label repaint when this runs on the UI thread during long
            ' synchronous work.
            Application.DoEvents()
        End If
    End Sub

    ' Standard message display
    Private Shared Sub UpdateProgressStatus(ByVal message As String)
        ' Dark blue marks an in-progress message. Unlike red, green and yellow, it does not stop
        ' later progress messages in a log run from replacing it.
        If Instance.lblStatus.InvokeRequired Then
            Instance.lblStatus.Invoke(New Action(Sub() UpdateProgressStatus(message)))
        Else
            Instance.lblStatus.Text = message
            Instance.lblStatus.ForeColor = Color.White
            Instance.lblStatus.BackColor = Color.DarkBlue
            Instance.ProgressBar1.Visible = True
            Application.DoEvents()
        End If
    End Sub

    ' Warning display
    Public Shared Sub UpdateStatusWithWarning(ByVal message As String)
        ' Yellow counts as a final status in ProgressChanged, so after a warning a log-processing
        ' run shows no further progress messages.
        If Instance.lblStatus.InvokeRequired Then
            Instance.lblStatus.Invoke(New Action(Sub() UpdateStatusWithWarning(message)))
        Else
            Instance.lblStatus.Text = message
            Instance.lblStatus.ForeColor = Color.Black
            Instance.lblStatus.BackColor = Color.Yellow  ' Warning in yellow
            Instance.ProgressBar1.Visible = True
            Application.DoEvents()
        End If
    End Sub

    ' Error display
    Public Shared Sub UpdateStatusWithError(ByVal message As String)
        ' Besides painting the label red with an "Error:" prefix, this hides the progress bar and
        ' re-enables all three buttons. RunWorkerCompleted checks both the red colour and that
        ' prefix when it picks a build's final message.
        If Instance.lblStatus.InvokeRequired Then
            Instance.lblStatus.Invoke(New Action(Sub() UpdateStatusWithError(message)))
        Else
            Instance.lblStatus.Text = "Error: " & message
            Instance.lblStatus.ForeColor = Color.White
            Instance.lblStatus.BackColor = Color.Red  ' Red for errors
            Instance.ProgressBar1.Visible = False
            Instance.btnBuildDatabase.Enabled = True
            Instance.btnExit.Enabled = True
            Instance.btnProcessLogs.Enabled = True
            Application.DoEvents()
        End If
    End Sub

    ' Helper methods to reset status display back to normal
    Public Shared Sub ResetStatusDisplay()
        ' Restores the system colours. This clears any final-status colour, so later progress
        ' messages in a log run show again.
        If Instance.lblStatus.InvokeRequired Then
            Instance.lblStatus.Invoke(New Action(AddressOf ResetStatusDisplay))
        Else
            Instance.lblStatus.ForeColor = SystemColors.ControlText
            Instance.lblStatus.BackColor = SystemColors.Control
            Instance.lblStatus.Text = ""
            Instance.ProgressBar1.Visible = False
            Application.DoEvents()
        End If
    End Sub

    'shows and starts marquee
    Private Sub StartProgress()
        ' Marquee style shows motion without a percentage. The numbers passed to ReportProgress
        ' are never applied to the bar; ProgressChanged uses only the message.
        ProgressBar1.Style = ProgressBarStyle.Marquee
        ProgressBar1.MarqueeAnimationSpeed = 30
        ProgressBar1.Visible = True
    End Sub

    'stops and hides marquee
    Private Sub StopProgress()
        ' A speed of 0 halts the marquee animation before the bar is hidden.
        ProgressBar1.MarqueeAnimationSpeed = 0
        ProgressBar1.Visible = False
    End Sub


    Private Sub btnBuildDatabase_Click(sender As Object, e As EventArgs) Handles btnBuildDatabase.Click
        ' All three buttons stay disabled for the whole run, and RunWorkerCompleted re-enables
        ' them.
        btnBuildDatabase.Enabled = False
        btnExit.Enabled = False
        btnProcessLogs.Enabled = False
        StartProgress()
        currentOperation = "BuildDatabase"
        ErrorCount = 0
        ' No argument is passed, so e.Argument in DoWork is Nothing and DoWork takes the build
        ' path.
        bgWorker.RunWorkerAsync()

    End Sub

    Private Sub btnProcessLogs_Click(sender As Object, e As EventArgs) Handles btnProcessLogs.Click
        btnBuildDatabase.Enabled = False
        btnExit.Enabled = False
        btnProcessLogs.Enabled = False
        StartProgress()

        currentOperation = "ProcessLogs"
        ' The string "ProcessLogs" arrives as e.Argument. DoWork compares it as text and returns
        ' once LogLoad finishes, skipping the command-line switches and every Access step.
        ' ErrorCount is not reset for this path.
        bgWorker.RunWorkerAsync("ProcessLogs")
    End Sub

    ''' <summary>
    ''' Runs on the BackgroundWorker thread. The Access steps depend on each other and must keep
    ''' this order: insert the base rows, normalise registrations, enrich them, tag them, then build
    ''' and upload SQLite. Each gated step runs only while ErrorCount is still zero.
    ''' </summary>
    Private Sub bgWorker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles bgWorker.DoWork
        Try
            ' Cleared at the start of every run, whether a build or log processing, in addition to
            ' the clear done in Load.
            AuthLogger.ClearAuthLog(CYNORENUsername)


            If e.Argument IsNot Nothing AndAlso e.Argument.ToString() = "ProcessLogs" Then
                bgWorker.ReportProgress(0, "Initializing log processing")
                ' An exception from here skips the 100% report and reaches RunWorkerCompleted as
                ' e.Error.
                DownloadAndProcessLogs()
                bgWorker.ReportProgress(100, "Log processing completed successfully")
                Return
            End If
            ' Read on every build run, so the switches are checked again on each click. Contains
            ' needs an exact, case-sensitive match such as "/Demo".
            Dim args = Environment.GetCommandLineArgs()
            ' Check command line arguments
            If args.Contains("/Demo") Then
                DemoMode = True
                ' The Demo flag changes only the initial insert below. The /SQLite and /Upload
                ' paths return before that insert runs.
                bgWorker.ReportProgress(0, "Running in Demo Mode - Limited to 20,000 records")
                Logger.Log(logfilepath, "Running in Demo Mode - Limited to 20,000 records", LogLevel.Info)
            End If

            ' /SQLite skips the Access cleanup and every Access step, running only
            ' BuildSQLDB.SQLitebuild and the upload. Because /Upload is checked after this, only
            ' this branch runs when both switches are given.
            If args.Contains("/SQLite") Then
                bgWorker.ReportProgress(0, "Building SQLite database only")
                BuildSQLDB.SQLitebuild()
                UploadFile.LoadToServer()
                bgWorker.ReportProgress(100, "SQLite build complete")
                Return
            End If

            If args.Contains("/Upload") Then
                bgWorker.ReportProgress(0, "Uploading database to server")
                ' /Upload sends the existing SQLite file without rebuilding anything.
                UploadFile.LoadToServer()
                bgWorker.ReportProgress(100, "Upload complete")
                Return
            End If

            ' Database cleanup
            bgWorker.ReportProgress(0, "Cleaning existing database")
            ' The two deletes, the initial insert and the normalisation below run without any
            ' ErrorCount check. The gated steps start after them.
            SQLforAccess.AccessSQL("DELETE FROM CYNORENMobile", DBName)
            ' Emptied because the UserTag step below inserts into loggedhex again on every build.
            SQLforAccess.AccessSQL("DELETE FROM loggedhex", DBName)
            Logger.Log(logfilepath, "Cleaned existing databases successfully", LogLevel.Info)

            ' Initial database build
            bgWorker.ReportProgress(10, "Building initial database")
            Dim sql As String
            ' The two queries differ only in TOP 20000. Rows whose Registration is "Canx" or null
            ' fail the WHERE test, and the INNER JOINs to tblManufacturer and tblSeries drop rows
            ' without a match. For FKoperator 42, Str gives " 42", TRIM removes the space and the
            ' code becomes "x42". A null operator key yields just "x", because the & operator
            ' treats Null as empty text.
            If DemoMode Then
                sql = "INSERT INTO CYNORENMobile ( AircraftID, ModeS, ModeSCountry, Registration, ICAOTypecode, SerialNo, RegisteredOwners, OperatorFlagCode, Field, MuseumLocation, FKnonefield, FKCMXO, FleetNo )
                                SELECT TOP 20000 tbldataset.ID, tbldataset.Hex, tblCountry.CountryName, tbldataset.Registration, tblSeries.code, tbldataset.CN, PRO_tbloperator.Operator, 'x' & TRIM(Str([PRO_tbloperator].[FKoperator])) AS OperatorFlagCode, PRO_tblField.[field], tblnonefield.noneField, tbldataset.FKnonefield, tbldataset.FKcmxo, tbldataset.FleetNo
                                FROM tblManufacturer INNER JOIN (((PRO_tbloperator RIGHT JOIN (tblSeries INNER JOIN (tblCountry RIGHT JOIN tbldataset ON tblCountry.FKcountry = tbldataset.FKcountry) ON tblSeries.FKseries = tbldataset.FKseries) ON PRO_tbloperator.FKoperator = tbldataset.FKoperator) LEFT JOIN tblnonefield ON tbldataset.FKnonefield = tblnonefield.FKnonefield) LEFT JOIN PRO_tblfield ON tbldataset.FKfront = PRO_tblfield.FKfield) ON tblManufacturer.UID = tbldataset.UID
                                WHERE (tbldataset.Registration <> 'Canx');"
            Else
                sql = "INSERT INTO CYNORENMobile ( AircraftID, ModeS, ModeSCountry, Registration, ICAOTypecode, SerialNo, RegisteredOwners, OperatorFlagCode, Field, MuseumLocation, FKnonefield, FKCMXO, FleetNo )
                                SELECT tbldataset.ID, tbldataset.Hex, tblCountry.CountryName, tbldataset.Registration, tblSeries.code, tbldataset.CN, PRO_tbloperator.Operator, 'x' & TRIM(Str([PRO_tbloperator].[FKoperator])) AS OperatorFlagCode, PRO_tblField.[field], tblnonefield.noneField, tbldataset.FKnonefield, tbldataset.FKcmxo, tbldataset.FleetNo
                                FROM tblManufacturer INNER JOIN (((PRO_tbloperator RIGHT JOIN (tblSeries INNER JOIN (tblCountry RIGHT JOIN tbldataset ON tblCountry.FKcountry = tbldataset.FKcountry) ON tblSeries.FKseries = tbldataset.FKseries) ON PRO_tbloperator.FKoperator = tbldataset.FKoperator) LEFT JOIN tblnonefield ON tbldataset.FKnonefield = tblnonefield.FKnonefield) LEFT JOIN PRO_tblfield ON tbldataset.FKfront = PRO_tblfield.FKfield) ON tblManufacturer.UID = tbldataset.UID
                                WHERE (tbldataset.Registration <> 'Canx');"
            End If
            ' Every later step updates or reads only the rows this insert creates.
            SQLforAccess.AccessSQL(sql, DBName)

            ' Removes hyphens and spaces, then lowercases. For example, "G-AB CD" becomes "gabcd".
            SQLforAccess.AccessSQL("UPDATE CYNORENMobile SET normalisedreg = LCase(Replace(Replace([Registration], '-', ''), ' ', ''))", DBName)
            Logger.Log(logfilepath, "CYNORENMobile DB Build Part 1 Complete", LogLevel.Info)
            If ErrorCount = 0 Then
                bgWorker.ReportProgress(20, "Updating aircraft information")
                ' Builds the Aircraft text from Builder, a space, FKsp2 when present, Model, the
                ' variant without its first character, and then a space plus TypeName when
                ' present. For Builder "B", no FKsp2, Model "M1", variant "-10" and no TypeName,
                ' the result is "B M110". Rows with no model or variant match keep an empty
                ' Aircraft value.
                SQLforAccess.AccessSQL("UPDATE CYNORENMobile INNER JOIN (SELECT tbldataset.ID, tblManufacturer.Builder & ' ' & IIf(tbldataset.FKsp2 Is Null, '', tbldataset.FKsp2) & 
                              tblModel.Model & RIGHT([tblvariant].[variant], LEN([tblvariant].[variant]) - 1) & IIf(tblNames.TypeName Is Null, '', ' ' & tblNames.TypeName) AS Aircraft 
                              FROM (((tbldataset INNER JOIN tblManufacturer ON tbldataset.UID = tblManufacturer.UID) 
                              INNER JOIN tblModel ON tbldataset.FKmodel = tblModel.FKmodel) 
                              INNER JOIN tblVariant ON tbldataset.FKvariant = tblVariant.FKvariant) 
                              LEFT JOIN tblNames ON tblVariant.FKname = tblNames.FKname) AS AircraftQuery 
                              ON CYNORENMobile.AircraftID = AircraftQuery.ID 
                              SET CYNORENMobile.Aircraft = AircraftQuery.Aircraft;", DBName)
                Logger.Log(logfilepath, "CYNORENMobile Aircraft column updated successfully.", LogLevel.Info)
            End If
            'Reports progress for progress bar. Updates the operator information
            If ErrorCount = 0 Then
                bgWorker.ReportProgress(30, "Updating operator information")
                ' Replaces RegisteredOwners with the first 100 characters of OpComment only where
                ' UseAsOp is Yes. Other rows keep the operator name set by the insert.
                SQLforAccess.AccessSQL("UPDATE PRO_tbloperator RIGHT JOIN (CYNORENMobile INNER JOIN tbldataset ON CYNORENMobile.AircraftID = tbldataset.ID) 
                                ON PRO_tbloperator.FKoperator = tbldataset.FKoperator 
                                SET CYNORENMobile.registeredowners = LEFT(tbldataset.OpComment, 100) WHERE tbldataset.UseAsOp = Yes;", DBName)
                Logger.Log(logfilepath, "CYNORENMobile Correct Operator set", LogLevel.Info)
            End If
            If ErrorCount = 0 Then
                bgWorker.ReportProgress(40, "Adding additional aircraft details")
                ' Each IIF keeps the current column value when the source is null, so this step
                ' only fills values. AircraftName takes Fleetname, cut to 50 characters, only when
                ' FKcmxo is not 502.
                SQLforAccess.AccessSQL("UPDATE tbldataset 
                                INNER JOIN CYNORENMobile ON tbldataset.ID = CYNORENMobile.AircraftID 
                                SET 
                                CYNORENMobile.AircraftName = IIF(tbldataset.FKcmxo <> 502 AND tbldataset.Fleetname IS NOT NULL, LEFT(tbldataset.Fleetname, 50), CYNORENMobile.AircraftName),
                                CYNORENMobile.SpecialMarks = IIF(tbldataset.SpecialMarks IS NOT NULL, tbldataset.SpecialMarks, CYNORENMobile.SpecialMarks),
                                CYNORENMobile.OtherReg = IIF(tbldataset.FalseReg IS NOT NULL, tbldataset.FalseReg, CYNORENMobile.OtherReg),
                                CYNORENMobile.log_acCode = IIF(tbldataset.acCode IS NOT NULL, tbldataset.acCode, CYNORENMobile.log_acCode);", DBName)
                Logger.Log(logfilepath, "CYNORENMobile Added Fleetname, SpecialMarks, OtherReg and logA/C Code", LogLevel.Info)
            End If
            'Second SQL Query to populate contemporary data (masked excluded). 
            ''if statement allows Fleetname to remain for other aircraft but updates for FKcmxo > 0 which are dropped due to mask
            If ErrorCount = 0 Then
                bgWorker.ReportProgress(50, "Updating military records")
                ' Touches only rows with FKChild above 0. The LEFT JOINs keep rows that lack a
                ' unit. logunit is the unit, a space and FamilyUnit when FKParent is set, and
                ' TailCode comes from tblChildUnit.FKtail. Because this runs after the previous
                ' step, its FleetName value wins for these rows whatever their FKcmxo.
                SQLforAccess.AccessSQL("UPDATE CYNORENMobile INNER JOIN ((tbldataset LEFT JOIN tblUnits ON tbldataset.FKParent = tblUnits.FKUnits) LEFT JOIN tblChildUnit ON 
                                (tbldataset.FKBaby = tblChildUnit.SubUnit) AND (tbldataset.FKChild = tblChildUnit.FKChild)) 
                                ON CYNORENMobile.AircraftID = tbldataset.ID SET CYNORENMobile.log_acCode = IIf(tbldataset.acCode Is Not Null, tbldataset.[acCode], 
                                CYNORENMobile.log_acCode), CYNORENMobile.AircraftName = IIf(tbldataset.FleetName Is Not Null, LEFT(tbldataset.FleetName, 50), 
                                CYNORENMobile.AircraftName), CYNORENMobile.logunit = IIf(tbldataset.FKChild > 0 And tbldataset.FKParent Is Not Null, 
                                tblUnits.unit & ' ' & tblChildUnit.FamilyUnit, CYNORENMobile.logunit), CYNORENMobile.TailCode = IIf(tbldataset.FKChild > 0 
                                And tbldataset.FKChild Is Not Null, tblChildUnit.FKtail, CYNORENMobile.TailCode) WHERE tbldataset.FKChild > 0;", DBName)

            End If
            ' Written even when the gated update above was skipped.
            Logger.Log(logfilepath, "CYNORENMobile Added Units etc for mil records (FKcmxo = 502)", LogLevel.Info)
            'third query for mil unit sqn aircraft history
            'next step takes info from ps Addresses (Projected Registration Address list. Build table of other recorded aircraft per address. If the record has 'UseAsOp' set true, the aircraft is from training notes (log) record & address can be confirmed & used.
            If ErrorCount = 0 Then
                bgWorker.ReportProgress(60, "Building UserTag information")
                ' For each logllp ID, keeps the row or rows whose [when] equals that ID's latest
                ' date, and only IDs present in tbldataset. Two log rows sharing the latest date
                ' both get inserted.
                SQLforAccess.AccessSQL("INSERT INTO loggedhex (ID, Registration) 
                                SELECT logllp.ID, logllp.Registration 
                                FROM (logllp INNER JOIN (SELECT ID, Max([when]) AS LastDate FROM logllp GROUP BY ID) AS B 
                                ON (logllp.ID = B.ID) AND (logllp.[when] = B.LastDate)) 
                                INNER JOIN tbldataset ON B.ID = tbldataset.ID;", DBName)
                Logger.Log(logfilepath, "Completed build UserTag Step 1", LogLevel.Info)
            End If
            'next step seeds the process adding all aircraft to the hex table (used for recently seen in unit (future log add)  
            If ErrorCount = 0 Then
                bgWorker.ReportProgress(65, "Updating UserTag status")
                ' Starts every null or "Ps" tag as "RQ". The updates that follow promote some rows
                ' to "PL" or "Ps", so they must keep this order.
                SQLforAccess.AccessSQL("Update CYNORENMobile SET UserTag = ""RQ"" WHERE (UserTag = ""Ps"") OR (UserTag IS NULL);", DBName)
                Logger.Log(logfilepath, "Completed build UserTag Step 2", LogLevel.Info)
                'next step adds all records with reg address (ps) 
                'next step adds training notes ops data (matches UseAsOp ps entries)
                SQLforAccess.AccessSQL("UPDATE CYNORENMobile
                                SET UserTag = 'PL'
                                WHERE EXISTS (
                                SELECT 1 FROM logLLp
                                WHERE CYNORENMobile.AircraftID = logLLp.ID
                                AND (CYNORENMobile.Registration = logLLp.Registration OR CYNORENMobile.Registration IS NULL));", DBName)
                Logger.Log(logfilepath, "Completed build UserTag Step 3", LogLevel.Info)
                'next step adds middles records into Ps records: should catch any aircraft with mismatch Ps to log ex photo and NO training notes
                SQLforAccess.AccessSQL("UPDATE CYNORENMobile
                                INNER JOIN logllp ON logllp.ID = CYNORENMobile.AircraftID
                                SET CYNORENMobile.UserTag = 'Ps'
                                WHERE CYNORENMobile.Registration <> logllp.Registration
                                AND CYNORENMobile.UserTag <> 'PL';", DBName)
                Logger.Log(logfilepath, "Completed build UserTag Step 4", LogLevel.Info)
                'below SQL resets the ps reg for any shells with present ps no log per 1) live case and 2) changed addresses - additional work may be required for 2 to pull out the most recent reg address
                SQLforAccess.AccessSQL("INSERT INTO Ps_Reset ( Registration, AircraftID) SELECT DISTINCT logLLp.Registration,  logLLp.ID AS AircraftID FROM ((logLLp INNER JOIN tblOperatorHistory ON logLLp.ID = tblOperatorHistory.ID) INNER JOIN tbldataset ON logLLp.ID = tbldataset.ID) INNER JOIN CYNORENMobile ON logLLp.ID = CYNORENMobile.AircraftID WHERE (((logLLp.Registration) In (select tblOperatorHistory.previous from tblOperatorHistory)));", DBName)
                Logger.Log(logfilepath, "Completed build UserTag Step 5", LogLevel.Info)
                ' Switches back to "PL" any aircraft whose current registration equals one of its
                ' Ps_Reset registrations.
                SQLforAccess.AccessSQL("UPDATE (CYNORENMobile 
                                INNER JOIN Ps_Reset ON CYNORENMobile.AircraftID = Ps_Reset.AircraftID)
                                INNER JOIN logllp ON Ps_Reset.AircraftID = logllp.ID
                                SET CYNORENMobile.UserTag = 'PL'
                                WHERE CYNORENMobile.Registration = Ps_Reset.Registration;", DBName)
                Logger.Log(logfilepath, "Completed build UserTag Step 6", LogLevel.Info)
            End If

            ' Step 7: Set Logged and psreg for all eligible aircraft - Access compatible

            ' 1. Create a temp table with the last seen date for each aircraft
            SQLforAccess.AccessSQL("SELECT CYNORENMobile.AircraftID, MAX(logLLP.[when]) AS LatestDate
                                INTO TempLoggedDates
                                FROM CYNORENMobile
                                INNER JOIN logLLP ON CYNORENMobile.AircraftID = logLLP.ID
                                WHERE logLLP.[when] IS NOT NULL AND CYNORENMobile.UserTag <> 'RQ'
                                GROUP BY CYNORENMobile.AircraftID;", DBName)

            ' 2. Update CYNORENMobile.Logged from the temp table
            SQLforAccess.AccessSQL("UPDATE CYNORENMobile
                                INNER JOIN TempLoggedDates ON CYNORENMobile.AircraftID = TempLoggedDates.AircraftID
                                SET CYNORENMobile.Logged = FORMAT(TempLoggedDates.LatestDate, 'dd-mm-yyyy');", DBName)

            ' 3. For UserTag = 'Ps', create a temp table with the last logLLP.Registration for each aircraft
            SQLforAccess.AccessSQL("SELECT CYNORENMobile.AircraftID, MAX(logLLP.Registration) AS Registration
                                INTO TempPsRegDates
                                FROM CYNORENMobile
                                INNER JOIN logLLP ON CYNORENMobile.AircraftID = logLLP.ID
                                WHERE logLLP.[when] IS NOT NULL AND CYNORENMobile.UserTag = 'Ps'
                                GROUP BY CYNORENMobile.AircraftID;", DBName)

            ' 4. Update CYNORENMobile.psreg from the temp table
            SQLforAccess.AccessSQL("UPDATE CYNORENMobile
                                INNER JOIN TempPsRegDates ON CYNORENMobile.AircraftID = TempPsRegDates.AircraftID
                                SET CYNORENMobile.psreg = TempPsRegDates.Registration;", DBName)

            ' 5. Clean up temp tables
            SQLforAccess.AccessSQL("DROP TABLE TempLoggedDates;", DBName)
            ' Step 7 runs whether or not ErrorCount is zero. Both temp tables are created with
            ' SELECT ... INTO, which needs them absent, so these drops let the next build create
            ' them again. Logged holds the latest dated log entry, formatted day-month-year with
            ' dashes, for rows not tagged "RQ". psreg for "Ps" rows takes MAX over text, meaning
            ' the registration that sorts highest, so "G-B" wins over "G-A".
            SQLforAccess.AccessSQL("DROP TABLE TempPsRegDates;", DBName)
            ' Final steps
            Logger.Log(logfilepath, "Completed build UserTag Step 7", LogLevel.Info)
            If ErrorCount = 0 Then
                bgWorker.ReportProgress(70, "Updating photo status")
                ' Sets photo to True only when tblmyphotos has a row with the same ID and the same
                ' registration, so a photo under another registration does not count.
                SQLforAccess.AccessSQL("UPDATE CYNORENMobile SET photo = True WHERE EXISTS (    SELECT 1 FROM tblmyphotos     WHERE CYNORENMobile.AircraftID = tblmyphotos.ID     AND CYNORENMobile.Registration = tblmyphotos.Registration);", DBName) ', uses AircraftID and reg to confirm photo
                Logger.Log(logfilepath, "Completed photo status update", LogLevel.Info)
            End If

            ' Build SQLite database
            If ErrorCount = 0 Then
                ' A failure here is counted and logged with its stack trace, and the method
                ' returns before the upload. RunWorkerCompleted then reports the error count.
                Try
                    bgWorker.ReportProgress(80, "Building SQLite database")
                    Logger.Log(logfilepath, "Starting SQLite database build", LogLevel.Info)
                    BuildSQLDB.SQLitebuild()
                    Logger.Log(logfilepath, "SQLite build completed successfully", LogLevel.Info)
                Catch ex As Exception
                    ErrorCount += 1
                    Logger.Log(logfilepath, "Error during SQLite build: " & ex.Message & vbCrLf & "Stack trace: " & ex.StackTrace, LogLevel.Error)
                    MessageBox.Show("SQLite build failed: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return
                End Try
            End If
            ' Final steps
            bgWorker.ReportProgress(90, "Uploading to server")

            'runs the LoadtoServer function to upload the SQLite dbase to server
            If ErrorCount = 0 Then
                ' The 90% message before this block is sent even when the upload is skipped
                ' because of earlier errors.
                Try

                    UploadFile.LoadToServer()
                Catch ex As Exception
                    ErrorCount += 1
                    Logger.Log(logfilepath, "Error during upload: " & ex.Message & vbCrLf & "Stack trace: " & ex.StackTrace, LogLevel.Error)
                    MessageBox.Show("Upload failed: " & ex.Message, "Upload Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return
                End Try
            End If
            ' Also reached when gated steps were skipped, so this message does not mean every step
            ' ran. RunWorkerCompleted decides the final status from ErrorCount and the label.
            bgWorker.ReportProgress(100, "Database build complete")
            Logger.Log(logfilepath, "Export Complete", LogLevel.Info)
        Catch ex As Exception
            ' Rethrowing lets the BackgroundWorker pass the exception to RunWorkerCompleted as
            ' e.Error.
            Throw

        End Try
    End Sub

    Private Sub bgWorker_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles bgWorker.ProgressChanged
        ' The BackgroundWorker raises this event on the thread that started it, here the UI
        ' thread. The Invoke branch therefore matters only for a call arriving from another
        ' thread.
        If lblStatus.InvokeRequired Then
            lblStatus.Invoke(New Action(Sub() bgWorker_ProgressChanged(sender, e)))
        Else
            ' Always update progress, regardless of which operation
            If currentOperation = "BuildDatabase" Then
                ' During a build, each step's message always replaces the label in dark blue, even
                ' over a red or yellow status.
                UpdateProgressStatus(e.UserState.ToString())
            ElseIf currentOperation = "ProcessLogs" Then
                ' For log processing, only update if we don't have a final status displayed
                If lblStatus.BackColor <> Color.Red AndAlso
                   lblStatus.BackColor <> Color.Green AndAlso
                   lblStatus.BackColor <> Color.Yellow Then
                    ' In a log run, once a helper has painted the label red, green or yellow,
                    ' later progress messages are dropped so that final status stays visible.
                    UpdateProgressStatus(e.UserState.ToString())
                End If
            Else
                ' For other operations (Cloud processing, Upload, etc.)
                ' Only update if we don't have a final status displayed
                If lblStatus.BackColor <> Color.Red AndAlso
                   lblStatus.BackColor <> Color.Green AndAlso
                   lblStatus.BackColor <> Color.Yellow Then
                    UpdateProgressStatus(e.UserState.ToString())
                End If
            End If
        End If
    End Sub
    'code for the various background tasks to be performed in sequence but not freeze main Form = for progress bar and updates
    Private Sub bgWorker_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bgWorker.RunWorkerCompleted
        ' e.Error holds exceptions rethrown by DoWork. Only its message is shown; ErrorCount is
        ' not consulted on this path.
        If e.Error IsNot Nothing Then
            UpdateStatusWithError(e.Error.Message)
        ElseIf e.Cancelled Then
            UpdateStatus("Operation cancelled")
        Else
            ' Handle different operations on completion
            If currentOperation = "ProcessLogs" Then
                ' Check for failed files and show edit button if needed
                CheckForFailedRecords()

                ' Check for dropped records and show button if needed
                CheckForDroppedRecords()
            Else
                ' For other operations, show completion status
                Dim hasError As Boolean = lblStatus.BackColor = Color.Red OrElse lblStatus.Text.StartsWith("Error:", StringComparison.OrdinalIgnoreCase)
                ' With ErrorCount at zero, a red or "Error:" label left by a step still turns the
                ' final status into an error.
                If ErrorCount = 0 Then
                    ' Some worked cases: ErrorCount 0 with a dark-blue label gives success.
                    ' ErrorCount 0 with a red label gives "completed with errors". ErrorCount 2
                    ' gives "Operation completed with 2 errors".
                    If Not hasError Then
                        UpdateStatus("Operation completed successfully")
                    Else
                        UpdateStatusWithError("Operation completed with errors. Check logs for details.")
                    End If
                Else
                    UpdateStatusWithError("Operation completed with " & ErrorCount & " errors. Check logs for details.")
                End If
            End If
        End If

        ' Always finalize log and button state for all operations
        currentOperation = ""
        ' This part runs after every outcome, including e.Error, so the buttons come back and the
        ' marquee stops. A log run gets no completion message above, so the label keeps its last
        ' status or progress text.
        Logger.CloseLog(logfilepath)
        btnBuildDatabase.Enabled = True
        btnExit.Enabled = True
        btnProcessLogs.Enabled = True

        StopProgress()
    End Sub

    Public Sub DownloadAndProcessLogs()
        Try
            ' Initialize runs before ProcessLogFiles. A failure in either one is logged to
            ' LogLoad's own log file and rethrown to DoWork.
            LogLoad.Initialize()
            LogLoad.ProcessLogFiles()
        Catch ex As Exception
            Logger.Log(LogLoad.logLoadFilePath, "Error processing logs: " & ex.Message, LogLevel.Error)
            Throw
        End Try
    End Sub

    Private Sub CheckForFailedRecords()
        Try
            ' Check if UI elements are accessible before trying to modify them
            If Me.InvokeRequired Then
                Me.Invoke(New Action(AddressOf CheckForFailedRecords))
                Return
            End If
            ' The file must hold a JSON array with at least one element to show the button. A
            ' missing file or an empty array hides the button. So does a file that is empty, not
            ' an array or unreadable, because the parse throws into the catch.
            Dim failedFilePath As String = System.IO.Path.Combine(My.Settings.DataFolder, "LastFailedRecords.json")

            If System.IO.File.Exists(failedFilePath) Then
                Dim failedRecordsJson As String = System.IO.File.ReadAllText(failedFilePath)
                ' Parse the JSON array directly
                Dim failedRecords As Newtonsoft.Json.Linq.JArray = Newtonsoft.Json.Linq.JArray.Parse(failedRecordsJson)
                Dim failedCount As Integer = failedRecords.Count

                If failedCount > 0 AndAlso btnFailedRecords IsNot Nothing Then
                    ' Show the failed records editor button
                    btnFailedRecords.Visible = True
                    btnFailedRecords.Enabled = True
                ElseIf btnFailedRecords IsNot Nothing Then
                    ' No failed records, hide button
                    btnFailedRecords.Visible = False
                    btnFailedRecords.Enabled = False
                End If
            Else
                If btnFailedRecords IsNot Nothing Then
                    ' No failed records file, hide button
                    btnFailedRecords.Visible = False
                    btnFailedRecords.Enabled = False
                End If
            End If
        Catch ex As Exception
            If btnFailedRecords IsNot Nothing Then
                ' On error, hide the button as a fallback
                btnFailedRecords.Visible = False
                btnFailedRecords.Enabled = False
            End If
        End Try
    End Sub

    Private Sub CheckForDroppedRecords()
        Try
            If Me.InvokeRequired Then
                Me.Invoke(New Action(AddressOf CheckForDroppedRecords))
                Return
            End If
            ' Follows the same rules as CheckForFailedRecords, applied to DroppedRecords.json and
            ' btnDroppedRecords.
            Dim droppedFilePath As String = System.IO.Path.Combine(My.Settings.DataFolder, "DroppedRecords.json")

            If System.IO.File.Exists(droppedFilePath) Then
                Dim droppedRecordsJson As String = System.IO.File.ReadAllText(droppedFilePath)
                Dim droppedRecords As Newtonsoft.Json.Linq.JArray = Newtonsoft.Json.Linq.JArray.Parse(droppedRecordsJson)
                Dim droppedCount As Integer = droppedRecords.Count
                If droppedCount > 0 AndAlso btnDroppedRecords IsNot Nothing Then
                    btnDroppedRecords.Visible = True
                    btnDroppedRecords.Enabled = True
                ElseIf btnDroppedRecords IsNot Nothing Then
                    btnDroppedRecords.Visible = False
                    btnDroppedRecords.Enabled = False
                End If
            Else
                If btnDroppedRecords IsNot Nothing Then
                    btnDroppedRecords.Visible = False
                    btnDroppedRecords.Enabled = False
                End If
            End If
        Catch ex As Exception
            If btnDroppedRecords IsNot Nothing Then
                btnDroppedRecords.Visible = False
                btnDroppedRecords.Enabled = False
            End If
        End Try
    End Sub

    Private Sub btnFailedRecords_Click(sender As Object, e As EventArgs) Handles btnFailedRecords.Click
        Using failedRecordsForm As New FailedRecordsEditor()
            ' The list is rechecked only when the editor returns OK. If that leaves no failed
            ' records, the status label is cleared as well.
            If failedRecordsForm.ShowDialog(Me) = DialogResult.OK Then
                CheckForFailedRecords()
                If Not btnFailedRecords.Visible Then
                    ResetStatusDisplay()
                End If
            End If
        End Using
    End Sub

    Private Sub btnDroppedRecords_Click(sender As Object, e As EventArgs) Handles btnDroppedRecords.Click
        Using droppedRecordsForm As New DroppedRecordsViewer()
            droppedRecordsForm.ShowDialog(Me)
            ' Rechecked after the viewer closes, whatever the viewer returned.
            CheckForDroppedRecords()
        End Using
    End Sub

    Private Sub btnEditCredentials_Click(sender As Object, e As EventArgs) Handles btnEditCredentials.Click
        Using credForm As New CredentialForm()
            ' Pre-fills the form with the stored values. On OK the new credentials are reloaded
            ' but not validated, and the action buttons keep their current state.
            credForm.LoadExisting()
            Dim result = credForm.ShowDialog(Me)
            If result = DialogResult.OK Then
                UploadFile.LoadCredentials()
                MessageBox.Show("Credentials updated.", "Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Shared handle to the running form, set at the top of Load. Every shared status helper
    ''' dereferences it, so calling one before Load has run throws a NullReferenceException.
    ''' </summary>
    Public Shared Property Instance As CYNORENMobileDBBuild
        Get
            Return _instance
        End Get
        Set
            _instance = Value
        End Set
    End Property

    Private Sub lblStatus_Click(sender As Object, e As EventArgs) Handles lblStatus.Click

    End Sub

    ' Custom button class with rounded corners
    Public Class RoundedButton
        Inherits System.Windows.Forms.Button

        Public Sub New()
            ' Flat style with no border, so only the painted shape shows. The colours, font and
            ' hand cursor apply to every instance unless changed after construction.
            Me.FlatStyle = FlatStyle.Flat
            Me.FlatAppearance.BorderSize = 0
            Me.BackColor = Color.FromArgb(0, 122, 204)  ' Bootstrap primary blue
            Me.ForeColor = Color.White
            Me.Font = New Font("Segoe UI", 9, FontStyle.Regular)
            Me.Cursor = Cursors.Hand
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            ' Create rounded corners for the button
            Dim path As New System.Drawing.Drawing2D.GraphicsPath()
            ' Each corner's arc is drawn inside a 15-pixel square, so the visible corner radius is
            ' 7.5 pixels.
            Dim radius As Integer = 15
            Dim rect As New Rectangle(0, 0, Me.Width - 1, Me.Height - 1)

            ' The four quarter-arcs run clockwise from the top-left, and CloseFigure joins them
            ' with straight edges. For a 100x30 button, rect is 99x29, the right arcs start at x
            ' 84 and the bottom arcs start at y 14.
            path.AddArc(rect.X, rect.Y, radius, radius, 180, 90)
            path.AddArc(rect.Width - radius, rect.Y, radius, radius, 270, 90)
            path.AddArc(rect.Width - radius, rect.Height - radius, radius, radius, 0, 90)
            path.AddArc(rect.X, rect.Height - radius, radius, radius, 90, 90)
            path.CloseFigure()

            ' The new Region is assigned before the old one is disposed, so the control never
            ' holds a disposed region. The path can then be released because the Region has
            ' already been built from it.
            Dim oldRegion As Region = Me.Region
            Me.Region = New Region(path)
            oldRegion?.Dispose()
            path.Dispose()

            ' Base painting runs after the Region is set, so the button draws inside the rounded
            ' shape.
            MyBase.OnPaint(e)
        End Sub

    End Class
End Class
