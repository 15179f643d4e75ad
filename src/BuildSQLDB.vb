' Builds a SQLite database file from rows read out of a source database over OLE DB. SQLitebuild
' first calls InitializeSQLite so the native SQLite interop DLL can be loaded. It then creates the
' schema in an in-memory connection held in BS_Con_mem, copies the CYNORENMobile rows into
' Aircraft and the distinct logllp locations into LogLocationList. Last, it backs the memory
' database up to a temp file, compacts that file and renames it to its final name. The three
' stages run in order in separate Try blocks, and a failure in either of the first two returns
' before anything is saved.
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Reflection
Imports System.Data.SQLite

Module BuildSQLDB

    ''' <summary>
    ''' Win32 call that adds a folder to the native DLL search path for this process. It returns
    ''' False on failure, and SetLastError:=True keeps the Win32 error code readable through
    ''' Marshal.GetLastWin32Error.
    ''' </summary>
    <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Auto)>
    Private Function SetDllDirectory(lpPathName As String) As Boolean
    End Function

    ''' <summary>
    ''' Holds the in-memory database for the whole build. An in-memory SQLite database lives only as
    ''' long as its connection, so this connection must still be open when the save stage runs
    ''' BackupDatabase.
    ''' </summary>
    Public BS_Con_mem As SQLiteConnection
    Public BS_Con As SQLiteConnection
    ''' <summary>
    ''' Backing field for BS_SQL1, which holds the text of the most recent schema statement. It is
    ''' overwritten before each CREATE or INSERT in the first stage.
    ''' </summary>
    Private _BS_SQL1 As String

    Property BS_SQL1() As String
        Get
            Return _BS_SQL1
        End Get
        Set
            _BS_SQL1 = Value
        End Set
    End Property
    ''' <summary>
    ''' Set after the Aircraft load to the SELECT COUNT(*) result. It is compared with the source
    ''' row count and stays readable by other code afterwards.
    ''' </summary>
    Public BSReccount As Integer
    ''' <summary>
    ''' Written into app_settings under the key 'db_version'. Changing this value changes what every
    ''' newly built file reports.
    ''' </summary>
    Public db_version As String = "7.0"  ' Database version for SQLite

    ' Point the native DLL search path at the SQLite interop folder
    Private Sub InitializeSQLite()
        ' Any exception in here is logged with its stack trace and then rethrown, so SQLitebuild's
        ' first Catch counts it and stops the build.
        Try
            ' First try the original path
            Dim basePath As String = AppDomain.CurrentDomain.BaseDirectory
            ' Both bitness folders are probed under the same base path. The existence check below
            ' passes if either DLL is present, but the folder actually chosen depends only on the
            ' bitness of the process.
            Dim x86Path As String = Path.Combine(basePath, "x86", "SQLite.Interop.dll")
            Dim x64Path As String = Path.Combine(basePath, "x64", "SQLite.Interop.dll")

            ' Log the paths we're checking
            Logger.Log(CYNORENMobileDBBuild.logfilepath, "Checking primary SQLite paths:", LogLevel.Info)
            Logger.Log(CYNORENMobileDBBuild.logfilepath, "Base directory: " & basePath, LogLevel.Info)
            Logger.Log(CYNORENMobileDBBuild.logfilepath, "x86 path: " & x86Path & " exists: " & File.Exists(x86Path).ToString(), LogLevel.Info)
            Logger.Log(CYNORENMobileDBBuild.logfilepath, "x64 path: " & x64Path & " exists: " & File.Exists(x64Path).ToString(), LogLevel.Info)

            ' If DLLs are not found at primary path, try alternate paths
            If Not File.Exists(x86Path) AndAlso Not File.Exists(x64Path) Then
                ' Second attempt: Try executable directory
                basePath = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
                ' Fallback search. It runs only when neither DLL exists under the AppDomain base
                ' directory, and it repeats the same probe next to the executing assembly.
                x86Path = Path.Combine(basePath, "x86", "SQLite.Interop.dll")
                x64Path = Path.Combine(basePath, "x64", "SQLite.Interop.dll")

                Logger.Log(CYNORENMobileDBBuild.logfilepath, "Checking secondary SQLite paths:", LogLevel.Info)
                Logger.Log(CYNORENMobileDBBuild.logfilepath, "Executable directory: " & basePath, LogLevel.Info)
                Logger.Log(CYNORENMobileDBBuild.logfilepath, "x86 path: " & x86Path & " exists: " & File.Exists(x86Path).ToString(), LogLevel.Info)
                Logger.Log(CYNORENMobileDBBuild.logfilepath, "x64 path: " & x64Path & " exists: " & File.Exists(x64Path).ToString(), LogLevel.Info)
            End If

            If Not File.Exists(x86Path) AndAlso Not File.Exists(x64Path) Then
                Throw New Exception("SQLite Interop DLLs not found. Please ensure x86/x64 folders containing SQLite.Interop.dll are present in the application directory.")
            End If

            ' Picks the subfolder that matches the process. A 64-bit process gets basePath\x64 and
            ' a 32-bit one gets basePath\x86, because a native DLL of the other bitness cannot be
            ' loaded.
            Dim dllPath = If(Environment.Is64BitProcess, Path.Combine(basePath, "x64"), Path.Combine(basePath, "x86"))

            ' This must succeed before the first SQLiteConnection is opened, because the interop
            ' DLL is loaded from the search path at that point.
            If Not SetDllDirectory(dllPath) Then
                Throw New Exception("Failed to set DLL directory: " & dllPath)
            End If

            Logger.Log(CYNORENMobileDBBuild.logfilepath, "Successfully set SQLite DLL directory to: " & dllPath, LogLevel.Info)
        Catch ex As Exception
            Logger.Log(CYNORENMobileDBBuild.logfilepath, "Failed to initialize SQLite: " & ex.Message & vbCrLf & "Stack trace: " & ex.StackTrace, LogLevel.[Error])
            Throw
        End Try
    End Sub

    ' Create memory connection with carefully selected pragmas for speed
    Private Function CreateMemoryConnection() As SQLiteConnection
        ' Set pragmas on connection string for building database
        Dim connStr As String = "Data Source=:memory:;Version=3;New=True;UTF8Encoding=True;Page Size=4096;Cache Size=2000;Foreign Keys=True;Journal Mode=DELETE;Synchronous=Full"
        Return New SQLiteConnection(connStr)
    End Function

    ''' <summary>
    ''' Runs the full build in three stages: schema, data load, then save. Every failure that
    ''' reaches one of the three stage-level Catch blocks adds one to
    ''' CYNORENMobileDBBuild.ErrorCount, logs the error and shows a message box. A location-list
    ''' failure or a compaction failure is only logged.
    ''' </summary>
    Public Sub SQLitebuild()

        'create the SQLite DB ready for loading
        Try
            ' Verify SQLite DLL paths before initialization
            Dim basePath As String = AppDomain.CurrentDomain.BaseDirectory
            Dim x86Path As String = Path.Combine(basePath, "x86", "SQLite.Interop.dll")
            Dim x64Path As String = Path.Combine(basePath, "x64", "SQLite.Interop.dll")

            Logger.Log(CYNORENMobileDBBuild.logfilepath, "Checking SQLite DLL paths:", LogLevel.Info)
            Logger.Log(CYNORENMobileDBBuild.logfilepath, "x86 DLL path: " & x86Path & " exists: " & File.Exists(x86Path).ToString(), LogLevel.Info)
            Logger.Log(CYNORENMobileDBBuild.logfilepath, "x64 DLL path: " & x64Path & " exists: " & File.Exists(x64Path).ToString(), LogLevel.Info)

            ' This check looks only under the AppDomain base directory. It throws into the Part 1
            ' Catch before InitializeSQLite runs.
            If Not File.Exists(x86Path) AndAlso Not File.Exists(x64Path) Then
                Throw New Exception("SQLite Interop DLLs not found in either x86 or x64 directories")
            End If

            Logger.Log(CYNORENMobileDBBuild.logfilepath, "Starting SQLitebuild - About to initialize SQLite", LogLevel.Info)
            InitializeSQLite()
            Logger.Log(CYNORENMobileDBBuild.logfilepath, "SQLite initialized successfully - About to create memory connection", LogLevel.Info)

            ' The connection is created only after InitializeSQLite, because opening it is what
            ' loads the native interop DLL.
            BS_Con_mem = CreateMemoryConnection()
            BS_Con_mem.Open()
            Logger.Log(CYNORENMobileDBBuild.logfilepath, "Memory connection opened successfully", LogLevel.Info)

            ' Configure SQLite database settings with minimal pragmas for speed
            Dim pragmas As String() = {
                "PRAGMA encoding = 'UTF-8';",
                "PRAGMA page_size = 4096;",
                "PRAGMA foreign_keys = ON;",
                "PRAGMA journal_mode = DELETE;",
                "PRAGMA synchronous = FULL;",
                "PRAGMA legacy_file_format = OFF;",
                "PRAGMA secure_delete = OFF;"
            }

            For Each pragma As String In pragmas
                Using cmd As New SQLiteCommand(pragma, BS_Con_mem)
                    cmd.ExecuteNonQuery()
                End Using
            Next

            'Create the SQLite DB and Aircraft table
            BS_SQL1 = "CREATE TABLE Aircraft (AircraftID INTEGER PRIMARY KEY, " &
            "Aircraft TEXT, ModeS TEXT, ModeSCountry TEXT, Registration TEXT, normalisedreg TEXT, ICAOTypeCode TEXT, " &
            "SerialNo TEXT, OperatorFlagCode TEXT, RegisteredOwners TEXT, UserTag TEXT, FKnonefield TEXT, " &
            "MuseumLocation TEXT, FKCMXO TEXT, Logged TEXT, [log_acCode] TEXT, logunit TEXT, " &
            "AircraftName TEXT, SpecialMarks TEXT, OtherReg TEXT, TailCode TEXT, Airfield TEXT, " &
            "photo INTEGER, psreg TEXT, FleetNo TEXT);"

            ' AircraftID is declared INTEGER PRIMARY KEY, so it becomes the rowid. The load stage
            ' supplies the source IDs explicitly, which keeps them unchanged, and a duplicate ID
            ' raises a constraint error.
            Using cmd As New SQLiteCommand(BS_SQL1, BS_Con_mem)
                cmd.ExecuteNonQuery()
            End Using

            'Create the SQLite DB Aircraft table Indexes
            BS_SQL1 = "Create Index idx_registration on Aircraft(Registration)"
            ' All ten Aircraft indexes are created before the data load, so each inserted row also
            ' updates every one of them.
            Using cmd As New SQLiteCommand(BS_SQL1, BS_Con_mem)
                cmd.ExecuteNonQuery()
            End Using

            BS_SQL1 = "Create Index idx_otherreg on Aircraft(OtherReg)"
            Using cmd As New SQLiteCommand(BS_SQL1, BS_Con_mem)
                cmd.ExecuteNonQuery()
            End Using
            BS_SQL1 = "Create Index idx_registeredowners on Aircraft(RegisteredOwners)"
            Using cmd As New SQLiteCommand(BS_SQL1, BS_Con_mem)
                cmd.ExecuteNonQuery()
            End Using

            BS_SQL1 = "Create Index idx_usertag on Aircraft(UserTag)"
            Using cmd As New SQLiteCommand(BS_SQL1, BS_Con_mem)
                cmd.ExecuteNonQuery()
            End Using
            BS_SQL1 = "Create Index idx_field on Aircraft(Airfield)"
            Using cmd As New SQLiteCommand(BS_SQL1, BS_Con_mem)
                cmd.ExecuteNonQuery()
            End Using
            BS_SQL1 = "Create Index idx_museumlocation on Aircraft(MuseumLocation)"
            Using cmd As New SQLiteCommand(BS_SQL1, BS_Con_mem)
                cmd.ExecuteNonQuery()
            End Using
            BS_SQL1 = "Create Index idx_fknonefield on Aircraft(FKnonefield)"
            Using cmd As New SQLiteCommand(BS_SQL1, BS_Con_mem)
                cmd.ExecuteNonQuery()
            End Using

            ' Create composite index for Owner+Registration searches
            BS_SQL1 = "Create Index idx_owner_registration on Aircraft(RegisteredOwners, Registration)"
            ' Composite index with RegisteredOwners first. It serves lookups filtered by owner
            ' alone or by owner plus registration.
            Using cmd As New SQLiteCommand(BS_SQL1, BS_Con_mem)
                cmd.ExecuteNonQuery()
            End Using

            ' Create index on normalised registration
            BS_SQL1 = "Create Index idx_normalisedreg on Aircraft(normalisedreg)"
            Using cmd As New SQLiteCommand(BS_SQL1, BS_Con_mem)
                cmd.ExecuteNonQuery()
            End Using

            ' Create index on photo flag
            BS_SQL1 = "Create Index idx_photo on Aircraft(photo)"
            Using cmd As New SQLiteCommand(BS_SQL1, BS_Con_mem)
                cmd.ExecuteNonQuery()
            End Using

            ' Create LogLocationList table
            BS_SQL1 = "CREATE TABLE LogLocationList (LocationID INTEGER PRIMARY KEY AUTOINCREMENT, Location TEXT UNIQUE);"
            ' The UNIQUE constraint on Location lets the later INSERT OR IGNORE skip repeated
            ' values without raising an error.
            Using cmd As New SQLiteCommand(BS_SQL1, BS_Con_mem)
                cmd.ExecuteNonQuery()
            End Using

            ' Create index on Locations table
            BS_SQL1 = "Create Index idx_location on LogLocationList(Location)"
            Using cmd As New SQLiteCommand(BS_SQL1, BS_Con_mem)
                cmd.ExecuteNonQuery()
            End Using

            ' Create app_settings table for storing database version and other metadata
            BS_SQL1 = "Create TABLE app_settings (" & vbCrLf &
                      "                            key TEXT PRIMARY KEY," & vbCrLf &
                      "                            value TEXT NOT NULL" & vbCrLf &
                      "                            );"
            Using cmd As New SQLiteCommand(BS_SQL1, BS_Con_mem)
                cmd.ExecuteNonQuery()
            End Using

            ' Store database version for version checking
            BS_SQL1 = "INSERT INTO app_settings (key, value) VALUES ('db_version', @version);"
            ' The version is passed as a parameter rather than joined into the SQL text. The table
            ' is newly created, so the primary key on key cannot clash here.
            Using cmd As New SQLiteCommand(BS_SQL1, BS_Con_mem)
                cmd.Parameters.AddWithValue("@version", db_version)
                cmd.ExecuteNonQuery()
            End Using

        Catch ex As Exception
            ' Each failure path adds one to CYNORENMobileDBBuild.ErrorCount. Exit Sub here skips
            ' loading and saving.
            CYNORENMobileDBBuild.ErrorCount += 1
            ' Exit Sub leaves BS_Con_mem as it stands and skips both the load and the save, so no
            ' file is written.
            Logger.Log(CYNORENMobileDBBuild.logfilepath, "SQLite DB build Part 1 failed: " & ex.Message, LogLevel.Error)
            MessageBox.Show(ex.Message)
            Exit Sub
        End Try

        'read the topic items from the aircraft table and write to the SQLite DB
        Try
            Logger.Log(CYNORENMobileDBBuild.logfilepath, "Start SQLite DB build Part 2", LogLevel.Info)

            ' Read from source Access database using ADO.NET
            Dim CYNORENMobile_query As String = "SELECT * FROM CYNORENMobile"
            ' The whole source table is loaded into memory before any SQLite write happens, so the
            ' OLE DB connection is closed before the insert loop starts.
            Dim CYNORENMobileTable As New DataTable()

            ' Fill DataTable from source database
            Using CYNORENMobile_cnx As New OleDb.OleDbConnection(CYNORENMobileDBBuild.connectionstring & CYNORENMobileDBBuild.DBName & ";")
                CYNORENMobile_cnx.Open()
                Using adapter As New OleDb.OleDbDataAdapter(CYNORENMobile_query, CYNORENMobile_cnx)
                    adapter.Fill(CYNORENMobileTable)
                End Using
            End Using

            ' Kept so it can be checked against the SQLite row count after the insert transaction
            ' commits.
            Dim CYNORENMobile_rowcount As Integer = CYNORENMobileTable.Rows.Count
            Logger.Log(CYNORENMobileDBBuild.logfilepath, "CYNORENMobile_rowcount: " & CYNORENMobile_rowcount, LogLevel.Info)

            ' Create insert command for SQLite
            Dim insertSQL As String = "INSERT INTO Aircraft (AircraftID, " &
              "Aircraft, ModeS, ModeSCountry, Registration, normalisedreg, ICAOTypeCode, SerialNo, RegisteredOwners, " &
              "OperatorFlagCode, UserTag, FKnonefield, MuseumLocation, FKCMXO, Logged, " &
              "log_acCode, logunit, AircraftName, SpecialMarks, OtherReg, TailCode, Airfield, photo, psreg, FleetNo) " &
              "VALUES (@AircraftID, @Aircraft, " &
              "@ModeS, @ModeSCountry, @Registration, @normalisedreg, @ICAOTypeCode, @SerialNo, @RegisteredOwners, " &
              "@OperatorFlagCode, @UserTag, @FKnonefield, @MuseumLocation, @FKCMXO, @Logged, " &
              "@log_acCode, @logunit, @AircraftName, @SpecialMarks, @OtherReg, @TailCode, @Airfield, @photo, @psreg, @FleetNo);"

            ' Use a transaction and prepared statement for better performance
            Using transaction = BS_Con_mem.BeginTransaction()
                ' One command is prepared for all rows inside one transaction. Without the
                ' transaction, SQLite would commit each insert on its own. If any row throws,
                ' Commit is never reached, and disposing the uncommitted transaction rolls back
                ' every row.
                Using cmd As New SQLiteCommand(insertSQL, BS_Con_mem, transaction)
                    ' Define parameters once and reuse them
                    cmd.Parameters.Add(New SQLiteParameter("@AircraftID", DbType.Int32))
                    ' Parameters bind by name, so their order in the collection does not have to
                    ' match the VALUES list. Here @normalisedreg is added near the end but sits
                    ' sixth in the SQL.
                    cmd.Parameters.Add(New SQLiteParameter("@Aircraft", DbType.String))
                    cmd.Parameters.Add(New SQLiteParameter("@ModeS", DbType.String))
                    cmd.Parameters.Add(New SQLiteParameter("@ModeSCountry", DbType.String))
                    cmd.Parameters.Add(New SQLiteParameter("@Registration", DbType.String))
                    cmd.Parameters.Add(New SQLiteParameter("@ICAOTypeCode", DbType.String))
                    cmd.Parameters.Add(New SQLiteParameter("@SerialNo", DbType.String))
                    cmd.Parameters.Add(New SQLiteParameter("@RegisteredOwners", DbType.String))
                    cmd.Parameters.Add(New SQLiteParameter("@OperatorFlagCode", DbType.String))
                    cmd.Parameters.Add(New SQLiteParameter("@UserTag", DbType.String))
                    cmd.Parameters.Add(New SQLiteParameter("@FKnonefield", DbType.String))
                    cmd.Parameters.Add(New SQLiteParameter("@MuseumLocation", DbType.String))
                    cmd.Parameters.Add(New SQLiteParameter("@FKCMXO", DbType.String))
                    ' Logged is declared TEXT in the schema, but the value is bound as DateTime,
                    ' so the provider converts it to text when storing it.
                    cmd.Parameters.Add(New SQLiteParameter("@Logged", DbType.DateTime))
                    cmd.Parameters.Add(New SQLiteParameter("@log_acCode", DbType.String))
                    cmd.Parameters.Add(New SQLiteParameter("@logunit", DbType.String))
                    cmd.Parameters.Add(New SQLiteParameter("@AircraftName", DbType.String))
                    cmd.Parameters.Add(New SQLiteParameter("@SpecialMarks", DbType.String))
                    cmd.Parameters.Add(New SQLiteParameter("@OtherReg", DbType.String))
                    cmd.Parameters.Add(New SQLiteParameter("@TailCode", DbType.String))
                    cmd.Parameters.Add(New SQLiteParameter("@Airfield", DbType.String))
                    cmd.Parameters.Add(New SQLiteParameter("@normalisedreg", DbType.String))
                    cmd.Parameters.Add(New SQLiteParameter("@photo", DbType.Int32))
                    cmd.Parameters.Add(New SQLiteParameter("@psreg", DbType.String))
                    cmd.Parameters.Add(New SQLiteParameter("@FleetNo", DbType.String))

                    ' Loop through DataTable rows instead of using data reader
                    For Each row As DataRow In CYNORENMobileTable.Rows
                        ' Set parameter values
                        cmd.Parameters("@AircraftID").Value = row("AircraftID")
                        ' Source values are copied as they are, and DBNull values become SQL NULL.
                        ' A column missing from the source table makes row(...) throw, which ends
                        ' the load through the outer Catch.
                        cmd.Parameters("@Aircraft").Value = row("Aircraft")
                        cmd.Parameters("@ModeS").Value = row("ModeS")
                        cmd.Parameters("@ModeSCountry").Value = row("ModeSCountry")
                        cmd.Parameters("@Registration").Value = row("Registration")
                        cmd.Parameters("@ICAOTypeCode").Value = row("ICAOTypeCode")
                        cmd.Parameters("@SerialNo").Value = row("SerialNo")
                        cmd.Parameters("@RegisteredOwners").Value = row("RegisteredOwners")
                        cmd.Parameters("@OperatorFlagCode").Value = row("OperatorFlagCode")
                        cmd.Parameters("@UserTag").Value = row("UserTag")
                        cmd.Parameters("@FKnonefield").Value = row("FKnonefield")
                        cmd.Parameters("@MuseumLocation").Value = row("MuseumLocation")
                        cmd.Parameters("@FKCMXO").Value = row("FKCMXO")
                        cmd.Parameters("@Logged").Value = row("Logged")
                        cmd.Parameters("@log_acCode").Value = row("log_acCode")
                        cmd.Parameters("@logunit").Value = row("logunit")
                        cmd.Parameters("@AircraftName").Value = row("AircraftName")
                        cmd.Parameters("@SpecialMarks").Value = row("SpecialMarks")
                        cmd.Parameters("@OtherReg").Value = row("OtherReg")
                        cmd.Parameters("@TailCode").Value = row("TailCode")
                        ' The source column is named Field, while the SQLite column and its
                        ' parameter are named Airfield.
                        cmd.Parameters("@Airfield").Value = row("Field")
                        cmd.Parameters("@normalisedreg").Value = row("normalisedreg")
                        ' The source flag is mapped to 1 or 0, so True becomes 1 and False becomes
                        ' 0. A DBNull in photo makes CBool throw InvalidCastException, which rolls
                        ' back the whole load.
                        cmd.Parameters("@photo").Value = If(CBool(row("photo")), 1, 0)
                        cmd.Parameters("@psreg").Value = row("psreg")
                        cmd.Parameters("@FleetNo").Value = row("FleetNo")

                        ' Each call reuses the same command and parameter objects, carrying only
                        ' the values that were just assigned for the current row.
                        cmd.ExecuteNonQuery()
                    Next

                    ' Commit all records at once
                    transaction.Commit()
                End Using
            End Using

            ' Dispose DataTable to free memory
            CYNORENMobileTable.Dispose()

            ' Verify record count
            Using verifyCmd As New SQLiteCommand("SELECT COUNT(*) FROM Aircraft", BS_Con_mem)
                ' COUNT(*) comes back as a 64-bit value, and Convert.ToInt32 narrows it for the
                ' comparison below.
                BSReccount = Convert.ToInt32(verifyCmd.ExecuteScalar())
            End Using

            ' For example, 12,000 source rows and 12,000 SQLite rows means the location step runs.
            ' If SQLite holds 11,999, the mismatch branch runs instead.
            If BSReccount = CYNORENMobile_rowcount Then
                Logger.Log(CYNORENMobileDBBuild.logfilepath, "SQLite DB build Part 2 Complete: " & BSReccount & " records loaded into SQLite table", LogLevel.Info)

                'Now update the Locations table with distinct Where values from logllp table
                Try
                    ' Read distinct Where values from logllp table using ADO.NET
                    Dim logllp_query As String = "SELECT DISTINCT [Where] FROM logllp WHERE [Where] IS NOT NULL AND [Where] <> ''"
                    Dim logllpTable As New DataTable()

                    ' Fill DataTable from logllp table
                    Using logllp_cnx As New OleDb.OleDbConnection(CYNORENMobileDBBuild.connectionstring & CYNORENMobileDBBuild.DBName & ";")
                        logllp_cnx.Open()
                        Using adapter As New OleDb.OleDbDataAdapter(logllp_query, logllp_cnx)
                            adapter.Fill(logllpTable)
                        End Using
                    End Using

                    ' Insert locations into SQLite LogLocationList table
                    Using transaction = BS_Con_mem.BeginTransaction()
                        ' A second, separate transaction for the locations. A failure here rolls
                        ' back only the location rows, and the Aircraft data stays committed.
                        Using cmd As New SQLiteCommand("INSERT OR IGNORE INTO LogLocationList (Location) VALUES (@Location)", BS_Con_mem, transaction)
                            cmd.Parameters.Add(New SQLiteParameter("@Location", DbType.String))

                            ' Loop through DataTable rows
                            For Each row As DataRow In logllpTable.Rows
                                cmd.Parameters("@Location").Value = row("Where").ToString()
                                cmd.ExecuteNonQuery()
                            Next

                            transaction.Commit()
                        End Using
                    End Using

                    ' Verify record count in LogLocationList table
                    Using verifyCmd As New SQLiteCommand("SELECT COUNT(*) FROM LogLocationList", BS_Con_mem)
                        ' The table was empty before this step, so its total row count equals the
                        ' number of locations that were actually inserted.
                        Dim locationCount As Integer = Convert.ToInt32(verifyCmd.ExecuteScalar())
                        Logger.Log(CYNORENMobileDBBuild.logfilepath, String.Format("Added {0} distinct locations to LogLocationList table", locationCount), LogLevel.Info)
                    End Using
                Catch ex As Exception
                    ' This error is only logged. ErrorCount is not incremented, and the save stage
                    ' still runs with an empty or partial LogLocationList.
                    Logger.Log(CYNORENMobileDBBuild.logfilepath, "Error populating Locations table: " & ex.Message, LogLevel.[Error])
                End Try
            Else
                ' The mismatch is counted and reported, but there is no Exit Sub here, so the save
                ' stage still writes the file.
                CYNORENMobileDBBuild.ErrorCount += 1
                Logger.Log(CYNORENMobileDBBuild.logfilepath, "Records Mismatch - CYNORENMobile = " & CYNORENMobile_rowcount & " SQLite = " & BSReccount, LogLevel.Error)
                MsgBox("Record Count Mismatch!")
            End If

        Catch ex As Exception
            CYNORENMobileDBBuild.ErrorCount += 1
            Logger.Log(CYNORENMobileDBBuild.logfilepath, "SQLite DB build failed: " & ex.Message, LogLevel.Error)
            MessageBox.Show(ex.Message)
            ' Leaves without saving. Any insert transaction that had not committed has already
            ' been rolled back when it was disposed.
            Exit Sub
        End Try

        Try
            'save the SQLite temp DB (with compaction)

            ' Make sure the source connection is still open
            If BS_Con_mem.State = ConnectionState.Open Then
                ' Demo mode writes to a fixed demo file name. Otherwise the user name is part of
                ' the name, so user abc gets CYNORENMobile_abc_temp.db3 in My.Settings.DataFolder.
                Dim tempDbPath As String = If(HTTPSUpload.DemoMode,
                    Path.Combine(My.Settings.DataFolder, "CYNORENMobile_demo1_temp.db3"),
                    Path.Combine(My.Settings.DataFolder, "CYNORENMobile_" & CYNORENMobileDBBuild.CYNORENUsername & "_temp.db3"))

                ' Create the target connection 
                Using targetConn As New SQLiteConnection("Data Source=" & tempDbPath & ";Version=3;UTF8Encoding=True;Page Size=4096;Cache Size=2000;Journal Mode=DELETE;synchronous=FULL;")
                    ' Opening creates the temp file if it does not exist. The backup then replaces
                    ' its entire main database with the in-memory contents.
                    targetConn.Open()

                    ' Use the Backup API to copy data
                    Logger.Log(CYNORENMobileDBBuild.logfilepath, "Starting BackupDatabase from memory to file", LogLevel.Info)
                    ' Copies the "main" database into the target's "main". A page count of -1
                    ' copies all pages in one step, and with no callback and a zero retry delay
                    ' there is no progress reporting or waiting.
                    BS_Con_mem.BackupDatabase(targetConn, "main", "main", -1, Nothing, 0)
                    Logger.Log(CYNORENMobileDBBuild.logfilepath, "BackupDatabase completed successfully", LogLevel.Info)
                End Using
            Else
                ' If this branch runs, no temp file is produced, so the File.Move below throws and
                ' the outer Catch counts the failure.
                Logger.Log(CYNORENMobileDBBuild.logfilepath, "BS_Con_mem is closed before backup!", LogLevel.Error)
            End If

            ' Now rename temp file to final name
            Dim finalPath As String = If(HTTPSUpload.DemoMode,
                Path.Combine(My.Settings.DataFolder, "CYNORENMobile_demo1.db3"),
                Path.Combine(My.Settings.DataFolder, "CYNORENMobile_" & CYNORENMobileDBBuild.CYNORENUsername & ".db3"))

            ' This must resolve to the same path as tempDbPath above, so both expressions have to
            ' be kept in step.
            Dim tempPath As String = If(HTTPSUpload.DemoMode,
                Path.Combine(My.Settings.DataFolder, "CYNORENMobile_demo1_temp.db3"),
                Path.Combine(My.Settings.DataFolder, "CYNORENMobile_" & CYNORENMobileDBBuild.CYNORENUsername & "_temp.db3"))

            ' Perform database compaction to recover dead space and optimize storage
            Try
                Logger.Log(CYNORENMobileDBBuild.logfilepath, "Starting database compaction...", LogLevel.Info)

                ' A fresh connection is opened on the file written by the backup, so the
                ' maintenance commands act on the saved file and not on the memory database.
                Using targetConn As New SQLiteConnection("Data Source=" & tempPath & ";")
                    targetConn.Open()

                    ' Checkpoint WAL files (should be minimal in DELETE mode but for safety)
                    Using cmd As New SQLiteCommand("PRAGMA wal_checkpoint(FULL)", targetConn)
                        ' The file was built with journal_mode DELETE rather than WAL, so this
                        ' checkpoint has nothing to flush and leaves the file unchanged.
                        cmd.ExecuteNonQuery()
                    End Using

                    ' Rebuild all indexes to eliminate fragmentation
                    Using cmd As New SQLiteCommand("REINDEX", targetConn)
                        cmd.ExecuteNonQuery()
                    End Using

                    ' Perform aggressive vacuum to compact the database
                    Using cmd As New SQLiteCommand("VACUUM", targetConn)
                        ' VACUUM rewrites the whole file into a new, compact copy. It cannot run
                        ' inside an open transaction, which holds here because none is started on
                        ' this connection.
                        cmd.ExecuteNonQuery()
                    End Using

                    ' Analyze tables for optimal query planning
                    Using cmd As New SQLiteCommand("ANALYZE", targetConn)
                        ' ANALYZE runs after VACUUM so that the statistics it records describe the
                        ' final, rebuilt tables and indexes.
                        cmd.ExecuteNonQuery()
                    End Using

                    targetConn.Close()
                End Using

                ' Log final database size after compaction
                Dim finalSize As New FileInfo(tempPath)
                ' The byte length is divided by 1,048,576 to get MB and rounded to two places. For
                ' example, 5,767,168 bytes is logged as 5.5.
                Logger.Log(CYNORENMobileDBBuild.logfilepath, String.Format("Database compaction completed. Final size: {0} MB", Math.Round(finalSize.Length / 1048576.0, 2)), LogLevel.Info)

            Catch ex As Exception
                ' A failed compaction is logged as a warning and not counted in ErrorCount. The
                ' uncompacted temp file is still renamed below.
                Logger.Log(CYNORENMobileDBBuild.logfilepath, String.Format("Database compaction failed: {0}", ex.Message), LogLevel.Warning)
                ' Continue with file save even if compaction fails
            End Try

            ' Remove existing final DB if it exists
            If File.Exists(finalPath) Then
                ' File.Move does not overwrite an existing destination, so the old final file is
                ' deleted first. Between the delete and the move, no file exists at finalPath.
                File.Delete(finalPath)
            End If

            ' Rename temp file to final name
            File.Move(tempPath, finalPath)

            Logger.Log(CYNORENMobileDBBuild.logfilepath, "SQLite DB save completed", LogLevel.Info)

        Catch ex As Exception
            ' Reached on a failed delete or move, including when no temp file was written. A
            ' previous final file may already have been deleted by this point.
            CYNORENMobileDBBuild.ErrorCount += 1
            Logger.Log(CYNORENMobileDBBuild.logfilepath, "SQLite DB save failed: " & ex.Message, LogLevel.Error)
            MessageBox.Show(ex.Message)
        End Try

    End Sub

End Module
