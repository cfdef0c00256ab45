Imports System.Diagnostics
Imports System.Threading

''' <summary>
''' Settings storage and the program as started from the command line (run under mono / mono-service).
''' </summary>
Public Class ProgramTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit creates a new instance for each test, so every test gets its own folder, which Dispose
    ''' removes.
    ''' </summary>
    Private ReadOnly m_strFolder As String = Path.Combine(Path.GetTempPath(), "tcptunnel-test-" & Guid.NewGuid.ToString("N"))

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Any error is ignored, for example when a test never created the folder.
        Try : Directory.Delete(m_strFolder, True) : Catch : End Try
    End Sub

    <Fact>
    Public Sub SettingsSaveAndLoadRoundTrip()
        ' The "sub" folder does not exist, so saving has to create it.
        Dim strFile As String = Path.Combine(m_strFolder, "sub", "settings.xml")
        Dim scSaved As New SettingsContainer With {
            .BindAddress = IPAddress.Parse("127.0.0.2"), .BindPort = 15001, .ForwardHost = "db.example",
            .ForwardPort = 15002, .PreSharedKey = "k<&>", .ConnectionMode = ConnectionMode.Client}
        scSaved.SaveSettings(strFile)

        Dim scLoaded As SettingsContainer = SettingsContainer.LoadSettings(strFile)
        Assert.Equal(scSaved.BindAddress, scLoaded.BindAddress)
        Assert.Equal(15001, scLoaded.BindPort)
        Assert.Equal("db.example", scLoaded.ForwardHost)
        Assert.Equal(15002, scLoaded.ForwardPort)
        Assert.Equal("k<&>", scLoaded.PreSharedKey)
        Assert.Equal(ConnectionMode.Client, scLoaded.ConnectionMode)
    End Sub

    <Fact>
    Public Sub BrokenSettingsFileIsReplacedByDefaultsInConfigFolder()
        Dim strConfig As String = Path.Combine(m_strFolder, "cfg"), strLogs As String = Path.Combine(m_strFolder, "logs")
        Directory.CreateDirectory(strConfig)
        ' Truncated XML with a non-numeric port, which cannot be loaded as it stands.
        File.WriteAllText(Path.Combine(strConfig, "settings.xml"), "<Settings><BindPort>not a number")

        ' RunProgram waits for the process to end, so the file and the log are read only after the
        ' program has exited.
        RunProgram("mono", $"""{ProgramPath()}"" -service -configfolder ""{strConfig}"" -logfolder ""{strLogs}""")

        Dim scLoaded As SettingsContainer = SettingsContainer.LoadSettings(Path.Combine(strConfig, "settings.xml"))
        ' 1433 and Server are the values written in place of the broken file.
        Assert.Equal(1433, scLoaded.BindPort)
        Assert.Equal(ConnectionMode.Server, scLoaded.ConnectionMode)
        Assert.Contains("Starting as Windows service", File.ReadAllText(Path.Combine(strLogs, "Log.log")))
    End Sub

    <Fact>
    Public Sub CommandLineOptionsAndUnknownOption()
        Dim strConfig As String = Path.Combine(m_strFolder, "cfg"), strLogs As String = Path.Combine(m_strFolder, "logs")

        ' options and level names are case-insensitive; at Error level no Info line reaches the log
        RunProgram("mono", $"""{ProgramPath()}"" /LOGLEVEL error -ConfigFolder ""{strConfig}"" /logfolder ""{strLogs}"" -service")
        ' Even at Error level the settings file is created in the named config folder.
        Assert.True(File.Exists(Path.Combine(strConfig, "settings.xml")))
        ' If the log folder was never made, the check falls back to the test folder; either way no
        ' file may contain "Info".
        Assert.DoesNotContain(Directory.GetFiles(If(Directory.Exists(strLogs), strLogs, m_strFolder)), Function(f) File.ReadAllText(f).Contains("Info"))

        ' an unknown option, or a value option without its value, ends the program before settings are touched
        Dim strOther As String = Path.Combine(m_strFolder, "other")
        Assert.Contains("Unknown command line option: -bogus", RunProgram("mono", $"""{ProgramPath()}"" -configfolder ""{strOther}"" -bogus"))
        Assert.Contains("Unknown command line option: -logfolder", RunProgram("mono", $"""{ProgramPath()}"" -configfolder ""{strOther}"" -logfolder"))
        ' The unknown or incomplete option stops the program before it creates the config folder.
        Assert.False(Directory.Exists(strOther))
    End Sub

    <Fact>
    Public Sub ServiceModeRunsUnderMonoService()
        Dim strConfig As String = Path.Combine(m_strFolder, "cfg"), strLogs As String = Path.Combine(m_strFolder, "logs")
        Dim strLock As String = Path.Combine(m_strFolder, "service.lock")
        ' Port 0 makes the operating system pick a free port, which is freed again for the service
        ' to bind.
        Dim tlProbe As New TcpListener(IPAddress.Loopback, 0)
        tlProbe.Start()
        Dim intPort As Integer = CType(tlProbe.LocalEndpoint, IPEndPoint).Port
        tlProbe.Stop()
        ' Call is needed to invoke a method on a New expression as a statement.
        Call New SettingsContainer With {.BindAddress = IPAddress.Loopback, .BindPort = intPort, .PreSharedKey = "k"}.SaveSettings(Path.Combine(strConfig, "settings.xml"))

        ' mono-service starts the service and returns; the -l lock file holds the process ID read
        ' below.
        RunProgram("mono-service", $"-l:""{strLock}"" ""{ProgramPath()}"" -configfolder ""{strConfig}"" -logfolder ""{strLogs}""")
        Dim strPid As String = Nothing
        Try
            Assert.True(WaitFor(Function() LogText(strLogs).Contains("TCP forwarding service started")), LogText(strLogs))
            ' A successful connect proves the service listens on the configured port.
            Using tcClient As New TcpClient("127.0.0.1", intPort)
            End Using
            strPid = File.ReadAllText(strLock).Trim()
        Finally
            ' If an assertion failed before the ID was read, it is read here so the service is
            ' still stopped.
            If strPid Is Nothing AndAlso File.Exists(strLock) Then strPid = File.ReadAllText(strLock).Trim()
            ' SIGTERM makes mono-service stop the service, which should then log that it stopped.
            If strPid IsNot Nothing Then RunProgram("kill", "-TERM " & strPid)
        End Try
        Assert.True(WaitFor(Function() LogText(strLogs).Contains("TCP forwarding service stopped")), LogText(strLogs))
    End Sub

#Region "Helpers"

    Private Shared Function ProgramPath() As String
        ' the output folder, not the test runner's shadow copy, holds the program's libraries
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ValtatiaTcpTunnel.exe")
    End Function

    ''' <summary>
    ''' Runs a command to its end and returns what it printed.
    ''' </summary>
    Private Shared Function RunProgram(strFile As String, strArguments As String) As String
        Dim psiStart As New ProcessStartInfo(strFile, strArguments) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using pProcess As Process = Process.Start(psiStart)
            Dim strOutput As String = pProcess.StandardOutput.ReadToEnd() & pProcess.StandardError.ReadToEnd()
            ' Waits at most 60 seconds, and the test fails if the command has not ended by then.
            Assert.True(pProcess.WaitForExit(60000), strFile & " did not end")
            Return strOutput
        End Using
    End Function

    ''' <summary>
    ''' A log that does not exist or cannot be read yet counts as empty, so WaitFor keeps polling.
    ''' </summary>
    Private Shared Function LogText(strLogs As String) As String
        Try
            Return File.ReadAllText(Path.Combine(strLogs, "Log.log"))
        Catch
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Polls every 100 ms for up to 20 seconds; the last check's result is returned, so a condition
    ''' that turns true at the deadline still passes.
    ''' </summary>
    Private Shared Function WaitFor(fnCondition As Func(Of Boolean)) As Boolean
        Dim dtEnd As Date = Date.Now.AddSeconds(20)
        Do Until fnCondition() OrElse Date.Now > dtEnd
            Thread.Sleep(100)
        Loop
        Return fnCondition()
    End Function

#End Region

End Class
