Imports Microsoft.Win32

Module ConnectionType
    Public ACEBitness As String = ""

    ''' <summary>
    ''' Returns the provider part of an OLE DB connection string ending in "Data Source=", so the
    ''' caller appends only the database path. Returns an empty string when no ACE registry key is
    ''' found.
    ''' </summary>
    Public Function GetACEConnection() As String
        ' Define the desired ACE drivers in the order of preference
        Dim DesiredDrivers As New Dictionary(Of String, String) From {
        {"18.0", "Provider=Microsoft.ACE.OLEDB.18.0;Data Source="},
        {"17.0", "Provider=Microsoft.ACE.OLEDB.17.0;Data Source="},
        {"16.0", "Provider=Microsoft.ACE.OLEDB.16.0;Data Source="},
        {"15.0", "Provider=Microsoft.ACE.OLEDB.15.0;Data Source="},
        {"14.0", "Provider=Microsoft.ACE.OLEDB.14.0;Data Source="},
        {"12.0", "Provider=Microsoft.ACE.OLEDB.12.0;Data Source="}
    }

        ' Variables to track the latest available ACE driver
        Dim LatestConnection As String = ""
        Dim LatestDriverVersion As String = ""
        Dim LatestBitness As String = ""

        ' Iterate through the desired drivers to find the latest available in the registry
        For Each DriverVersion As String In DesiredDrivers.Keys
            ' Define registry paths for both Click-to-Run and Local installs
            Dim ClickToRunKeyPath As String = $"SOFTWARE\Microsoft\Office\ClickToRun\Registry\Machine\Software\Microsoft\Office\{DriverVersion}\Access Connectivity Engine\Engines"
            Dim LocalKeyPath As String = $"SOFTWARE\Microsoft\Office\{DriverVersion}\Access Connectivity Engine\Engines"
            ' Define registry path for the WOW6432Node (32-bit on 64-bit systems)
            Dim WOW6432NodeKeyPath As String = $"SOFTWARE\WOW6432Node\Microsoft\Office\{DriverVersion}\Access Connectivity Engine\Engines"

            ' Check for 64-bit drivers first
            If CheckRegistryKeys(ClickToRunKeyPath, is64Bit:=True, registryType:="Click-to-Run") Then
                LatestConnection = DesiredDrivers(DriverVersion)
                LatestDriverVersion = $"{DriverVersion} (64-bit Click-to-Run)"
                LatestBitness = "64-bit"
            End If
            ' A Local key found for the same version replaces a Click-to-Run match.
            If CheckRegistryKeys(LocalKeyPath, is64Bit:=True, registryType:="Local") Then
                LatestConnection = DesiredDrivers(DriverVersion)
                LatestDriverVersion = $"{DriverVersion} (64-bit Local)"
                LatestBitness = "64-bit"
            End If

            ' Check for 32-bit drivers if no 64-bit driver was found
            If String.IsNullOrEmpty(LatestConnection) OrElse LatestBitness <> "64-bit" Then
                If CheckRegistryKeys(ClickToRunKeyPath, is64Bit:=False, registryType:="Click-to-Run") Then
                    LatestConnection = DesiredDrivers(DriverVersion)
                    LatestDriverVersion = $"{DriverVersion} (32-bit Click-to-Run)"
                    LatestBitness = "32-bit"
                End If
                If CheckRegistryKeys(LocalKeyPath, is64Bit:=False, registryType:="Local") Then
                    LatestConnection = DesiredDrivers(DriverVersion)
                    LatestDriverVersion = $"{DriverVersion} (32-bit Local)"
                    LatestBitness = "32-bit"
                End If
                ' WOW6432Node is checked last, so for a given version it takes precedence over the
                ' other 32-bit paths.
                If CheckRegistryKeys(WOW6432NodeKeyPath, is64Bit:=False, registryType:="WOW6432Node") Then
                    LatestConnection = DesiredDrivers(DriverVersion)
                    LatestDriverVersion = $"{DriverVersion} (32-bit WOW6432Node)"
                    LatestBitness = "32-bit"
                End If
            End If
            ' The drivers are listed newest first, so the first version found is kept.
            If Not String.IsNullOrEmpty(LatestConnection) Then Exit For
        Next

        ' Return the latest available ACE driver if found
        If Not String.IsNullOrEmpty(LatestConnection) Then
            ' ACEBitness is set only here, so it keeps its previous value when nothing is found.
            ACEBitness = LatestBitness
            Logger.Log(CYNORENMobileDBBuild.logfilepath, $"Using the latest driver: {LatestDriverVersion}", LogLevel.Info)
            Return LatestConnection
        Else
            Logger.Log(CYNORENMobileDBBuild.logfilepath, "No compatible ACE driver found. Defaulting to no driver.", LogLevel.Warning)
            Return ""
        End If
    End Function

    ' Helper function to check if a registry key exists
    Private Function CheckRegistryKeys(keyPath As String, is64Bit As Boolean, registryType As String) As Boolean
        Dim expectedViewType As RegistryView
        If is64Bit Then
            expectedViewType = RegistryView.Registry64
        Else
            expectedViewType = RegistryView.Registry32
        End If

        ' An explicit registry view makes the lookup independent of this process's bitness. A
        ' missing key gives Nothing rather than an exception.
        Using baseKey As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, expectedViewType), subKey As RegistryKey = baseKey.OpenSubKey(keyPath)
            If subKey IsNot Nothing Then
                ' If the key exists, log the success with the appropriate registry type
                Logger.Log(CYNORENMobileDBBuild.logfilepath, $"Found ACE driver in {registryType} registry ({If(is64Bit, "64-bit", "32-bit")}): {keyPath}", LogLevel.Info)
                Return True
            Else
                Return False
            End If
        End Using
    End Function

End Module
