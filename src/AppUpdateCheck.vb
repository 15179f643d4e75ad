Module AppUpdateCheck
    ' Checks for application updates using SSE updater
    ' Sets CarryOn flag to True if the update check fails and the user chooses to continue

    Public exitCode As Integer
    Public CarryOn As Boolean = False

    Public Sub AppCheck()
        ' Check for application updates using SSE updater
        ' This will check the update mechanism and its output

        Try
            ' When offline, neither exitCode nor CarryOn is set; answering Yes just falls through
            ' to the end of the check.
            If Not InternetCheck.CheckForInternetConnection() Then
                Dim reply As MsgBoxResult

                reply = MsgBox("Your system appears not to be connected to the Internet, so we cannot check for software changes" & vbCrLf & " - continue?", vbYesNo, "CYNORENMobileDBBuild Upgrade check")

                If reply = vbYes Then
                    Logger.Log(CYNORENMobileDBBuild.logfilepath, "System Offline - user continuing", LogLevel.Info)
                End If

                If reply = vbNo Then
                    Logger.Log(CYNORENMobileDBBuild.logfilepath, "System Offline - user stopping run", LogLevel.Info)
                    ' The log is closed first because End stops the process at once and no later
                    ' cleanup runs.
                    Logger.CloseLog(CYNORENMobileDBBuild.logfilepath)
                    End

                End If

            Else
                Dim APP As String = IO.Path.Combine(My.Settings.DataFolder, "SSEInternetUpdater.exe")
                Const ARGUMENTS As String = "/CHECK /AUTO /NOANIM /SILENT"

                ' Prepare the process to run
                Dim start As New ProcessStartInfo(APP)
                start.Arguments = ARGUMENTS ' Start the process with the info we specified.
                ' Call WaitForExit and then read ExitCode
                ' This will capture the updater exit process and determine any further actions
                Dim exeProcess As New Process With {.StartInfo = start}
                exeProcess.Start()
                ' Blocks the calling thread, with no timeout, until the updater exits.
                exeProcess.WaitForExit()
                exitCode = exeProcess.ExitCode

                ' Zero and negative codes count as a failed contact; choosing to continue sets
                ' CarryOn, and nothing in this module resets it to False.
                If exitCode <= 0 Then
                    Dim reply As MsgBoxResult
                    reply = MsgBox("Application update check ended with exit code " & exitCode & " - unable to contact website" & vbCrLf & "Do you want to continue?", vbYesNo)
                    If reply = MsgBoxResult.No Then
                        Logger.Log(CYNORENMobileDBBuild.logfilepath, "Application update check ended with exit code " & exitCode & " - unable to contact website", LogLevel.Warning)
                        Logger.CloseLog(CYNORENMobileDBBuild.logfilepath)
                        End
                    Else
                        CarryOn = True
                    End If
                End If

                ' Only codes 1, 2 and 22 are logged; any other positive code passes with no log
                ' entry and no prompt.
                If exitCode = 1 Then
                    Logger.Log(CYNORENMobileDBBuild.logfilepath, "No application updates available", LogLevel.Info)
                End If

                If exitCode = 2 Then
                    Logger.Log(CYNORENMobileDBBuild.logfilepath, "Application is now using version: " & VersionHelper.GetVersion(), LogLevel.Info)
                End If

                If exitCode = 22 Then
                    Logger.Log(CYNORENMobileDBBuild.logfilepath, "User declined application update - using version: " & VersionHelper.GetVersion(), LogLevel.Warning)
                End If

            End If
        Catch er As Exception
            ' A missing updater or a failed start lands here, and the run goes on with CarryOn
            ' unchanged.
            Logger.Log(CYNORENMobileDBBuild.logfilepath, "Error checking for App Update: " & er.Message, LogLevel.Error)
        End Try
    End Sub
End Module
