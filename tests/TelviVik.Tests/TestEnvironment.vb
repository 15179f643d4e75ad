Imports System.Data.SQLite
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' This run's own data folder, databases, portal stand-in and settings, shared by the tests.
''' </summary>
Public Module TestEnvironment
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "TelviVikTests-" & Process.GetCurrentProcess().Id)
    Public ReadOnly DataFolder As String = Path.Combine(Root, "data")
    Public ReadOnly PortalStorage As String = Path.Combine(Root, "portal")
    Public ReadOnly FtpRoot As String = Path.Combine(Root, "ftp")
    Private ReadOnly Output As String = AppDomain.CurrentDomain.BaseDirectory
    Private started As Boolean

    ''' <summary>Points the program at this run's folders and stand-ins, before any of its types starts.</summary>
    Public Sub Init()
        If started Then Return
        started = True
        Dim settings = TelviVik.My.MySettings.Default
        settings("DataFolder") = DataFolder
        settings("dtset") = Path.Combine(Root, "DataAir", "dtset.mdb")
        settings("ServerUrl") = "http://127.0.0.1:18080/CYNORENMobile/php_scripts/"
        settings("FtpHost") = "127.0.0.1"
        Directory.CreateDirectory(PortalStorage)
        File.WriteAllText(Path.Combine(Root, "users.txt"), "member:secret" & vbLf)
        DbPortal.DbPortal.Start(Path.Combine(Root, "users.txt"), PortalStorage, settings("ServerUrl"))
        ' The Access Database Engine stand-in's installation, and an Internet that answers (see InternetStandIn).
        Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\Office\16.0\Access Connectivity Engine\Engines").Close()
        WebRequest.DefaultWebProxy = New WebProxy(InternetStandIn(), True, {"127\.0\.0\.1"})
        Environment.SetEnvironmentVariable("SSE_UPDATER_EXIT_CODE", "1")
    End Sub

    ''' <summary>An empty data folder with the updater, the member's two databases and valid credentials.</summary>
    Public Sub ResetData()
        ' Mono may start the program's types when it compiles a method that names them: Init comes first.
        Init()
        FillDataFolder()
    End Sub

    Private Sub FillDataFolder()
        If Directory.Exists(DataFolder) Then Directory.Delete(DataFolder, True)
        Directory.CreateDirectory(DataFolder)
        If Directory.Exists(Path.Combine(PortalStorage, "logs")) Then Directory.Delete(Path.Combine(PortalStorage, "logs"), True)
        Directory.CreateDirectory(Path.GetDirectoryName(TelviVik.My.MySettings.Default.dtset))
        File.Copy(Path.Combine(Output, "SSEInternetUpdater.exe"), Path.Combine(DataFolder, "SSEInternetUpdater.exe"))
        RunSql(TelviVik.CYNORENMobileDBBuild.DBName, File.ReadAllText(Path.Combine(Output, "Schema", "LoggedMobile.sql")) & File.ReadAllText(Path.Combine(Output, "Data", "member.sql")))
        File.Delete(TelviVik.My.MySettings.Default.dtset)
        RunSql(TelviVik.My.MySettings.Default.dtset, File.ReadAllText(Path.Combine(Output, "Schema", "dtset.sql")) & "INSERT INTO MsSysBuilder VALUES ('Test Member', 'TM', NULL);")
        TelviVik.CYNORENMobileDBBuild.ErrorCount = 0
        TelviVik.CYNORENMobileDBBuild.CYNORENUsername = "testmember"
        TelviVik.CYNORENMobileDBBuild.connectionstring = TelviVik.ConnectionType.GetACEConnection()
        TelviVik.UploadFile.SaveCredentials("member", "secret")
    End Sub

    Public Function RunSql(database As String, sql As String) As Object
        Using connection As New SQLiteConnection("Data Source=" & database), command As New SQLiteCommand(sql, connection)
            connection.Open()
            Return command.ExecuteScalar()
        End Using
    End Function

    Public Function LogText(Optional logFile As String = Nothing) As String
        Return File.ReadAllText(If(logFile, TelviVik.CYNORENMobileDBBuild.logfilepath))
    End Function

    ''' <summary>Runs the form's message loop until the condition holds.</summary>
    Public Sub WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 60)
        Dim deadline As DateTime = DateTime.Now.AddSeconds(seconds)
        While Not condition()
            If DateTime.Now > deadline Then Throw New TimeoutException("Gave up waiting")
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
    End Sub

    ''' <summary>A private control of a form.</summary>
    Public Function Field(Of T)(form As Object, name As String) As T
        Return CType(form.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form), T)
    End Function

    ''' <summary>
    ''' While the action runs, clicks in the dialogs and message boxes that it opens the buttons of these texts,
    ''' one after the other, and returns the labels of the dialogs it clicked in.
    ''' </summary>
    Public Function AnsweringDialogs(action As Action, ParamArray answers As String()) As List(Of String)
        Dim seen As New List(Of String)
        Dim pending As New Queue(Of String)(answers)
        Using timer As New Timer() With {.Interval = 100}
            AddHandler timer.Tick, Sub()
                                       Dim dialog As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Modal)
                                       If dialog Is Nothing OrElse pending.Count = 0 Then Return
                                       Dim controls As IEnumerable(Of Control) = Descendants(dialog)
                                       Dim button As Button = controls.OfType(Of Button)().FirstOrDefault(Function(b) b.Text.Replace("&", "") = pending.Peek())
                                       If button Is Nothing Then Return
                                       seen.Add(String.Join(" | ", controls.OfType(Of Label)().Select(Function(l) l.Text)))
                                       pending.Dequeue()
                                       button.PerformClick()
                                   End Sub
            timer.Start()
            action()
        End Using
        Return seen
    End Function

    Private Function Descendants(parent As Control) As IEnumerable(Of Control)
        Return parent.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(Descendants(c)))
    End Function

    ''' <summary>
    ''' The Internet as the program's connection check sees it: a proxy on this machine that answers every
    ''' request, which this process uses for every address but 127.0.0.1.
    ''' </summary>
    Private Function InternetStandIn() As String
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim worker As New Threading.Thread(Sub()
                                               While True
                                                   Using client As TcpClient = listener.AcceptTcpClient(), stream As NetworkStream = client.GetStream()
                                                       Dim reader As New StreamReader(stream)
                                                       While reader.ReadLine() <> ""
                                                       End While
                                                       Dim reply As Byte() = Text.Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Content-Length: 2" & vbCrLf & "Connection: close" & vbCrLf & vbCrLf & "ok")
                                                       stream.Write(reply, 0, reply.Length)
                                                   End Using
                                               End While
                                           End Sub) With {.IsBackground = True}
        worker.Start()
        Return "http://127.0.0.1:" & CType(listener.LocalEndpoint, IPEndPoint).Port
    End Function

    ''' <summary>The FTP server from Debian on 127.0.0.1:21, for as long as it is not disposed.</summary>
    Public Class FtpServer
        Implements IDisposable
        Private ReadOnly server As Process

        Public Sub New()
            Directory.CreateDirectory(FtpRoot)
            server = Process.Start(New ProcessStartInfo("/usr/bin/python3", $"-m pyftpdlib -i 127.0.0.1 -p 21 -u YOUR_FTP_USERNAME -P YOUR_FTP_PASSWORD -d {FtpRoot} -w") With {.UseShellExecute = False, .RedirectStandardError = True})
            server.BeginErrorReadLine()
            WaitFor(Function()
                        Try
                            Using client As New TcpClient("127.0.0.1", 21)
                                Return True
                            End Using
                        Catch
                            Return False
                        End Try
                    End Function, 20)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            server.Kill()
            server.WaitForExit()
        End Sub
    End Class
End Module
