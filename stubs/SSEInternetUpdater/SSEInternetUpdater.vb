' Stand-in for SSEInternetUpdater.exe, the application updater that TelviVik's update check runs with
' /CHECK /AUTO /NOANIM /SILENT. It updates nothing: it exits with the code in the environment variable
' SSE_UPDATER_EXIT_CODE, by default 1 ("no updates"); 2 means updated, 22 update declined.
Module SSEInternetUpdater
    Function Main(args As String()) As Integer
        Dim code As Integer
        Return If(Integer.TryParse(Environment.GetEnvironmentVariable("SSE_UPDATER_EXIT_CODE"), code), code, 1)
    End Function
End Module
