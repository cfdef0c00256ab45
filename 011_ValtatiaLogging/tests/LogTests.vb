Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Valtatia.Logging

' Log is one process-wide dispatcher, so the tests that register listeners run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class ConsoleAndTagTests

    ''' <summary>
    ''' Runs the action with a listener registered and stdout captured; returns the lines written.
    ''' </summary>
    Private Shared Function CaptureConsole(ByVal listener As ILogListener, ByVal action As Action) As String()
        ' Log is process-wide, so both stdout and the listener are restored in Finally. Otherwise
        ' a failing action would leave the capture or the listener in place for later tests.
        Dim swOut As New StringWriter()
        Dim twOld As TextWriter = Console.Out
        Console.SetOut(swOut)
        Log.AddListener(listener)
        Try
            action()
        Finally
            Log.RemoveListener(listener)
            Console.SetOut(twOld)
        End Try
        ' Empty entries are dropped, so a trailing newline adds no line.
        Return swOut.ToString().Split(New String() {Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    <Fact>
    Public Sub ConsoleListenerPrintsEachEntryWithItsPrefix()
        ' A message with a line break is expected to come out as two lines, each carrying the full
        ' prefix and the tag.
        Dim astrLines = CaptureConsole(New ConsoleLogListener(LogLevel.Debug),
                                       Sub()
                                           Log.LogInfo("hello")
                                           Log.LogWarning("Net", "two" & vbCrLf & "lines")
                                       End Sub)

        Assert.Equal(3, astrLines.Length)
        ' The prefix is a date and a time with milliseconds, then the level, then "in", a token
        ' without spaces and a number in parentheses.
        Assert.Matches("^\d{4}/\d\d/\d\d \d\d:\d\d:\d\d\.\d{3} Info in \S+ \(\d+\): hello$", astrLines(0))
        Assert.Matches(" Net Warning in \S+ \(\d+\): two$", astrLines(1))
        Assert.Matches(" Net Warning in \S+ \(\d+\): lines$", astrLines(2))
        ' An untagged entry must not leave an empty tag slot behind, such as ": :".
        Assert.DoesNotContain(astrLines, Function(s) s.Contains(": :"))
    End Sub

    <Fact>
    Public Sub PerTagLevelOverridesTheListenerLevel()
        ' The listener passes Warning and above, but entries tagged "Net" pass from Debug up.
        Dim cll As New ConsoleLogListener(LogLevel.Warning)
        cll.LogLevelForTag("Net") = LogLevel.Debug

        Dim astrLines = CaptureConsole(cll,
                                       Sub()
                                           Log.LogDebug("Net", "tag debug")
                                           Log.LogInfo("untagged info")
                                           Log.LogInfo("Db", "other tag info")
                                           Log.LogError("untagged error")
                                           Log.LogWarning("Db", "other tag warning")
                                       End Sub)

        ' Tracing the five calls: Net Debug passes through the tag override. Untagged Info and Db
        ' Info fall below Warning and are dropped. Untagged Error and Db Warning pass. Taking the
        ' text after the last ": " strips the prefix from each line.
        Assert.Equal({"tag debug", "untagged error", "other tag warning"}, astrLines.Select(Function(s) s.Substring(s.LastIndexOf(": ") + 2)).ToArray())
    End Sub

End Class

Public Class FileListenerTests
    Implements IDisposable

    Private ReadOnly m_strFolder As String = Path.Combine(Path.GetTempPath(), "ValtatiaLoggingTests_" & Guid.NewGuid().ToString("N"))

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Only some tests create the folder, hence the existence check.
        If Directory.Exists(m_strFolder) Then Directory.Delete(m_strFolder, True)
    End Sub

    ''' <summary>
    ''' Removing the listener in Finally stops it from getting entries logged by later tests.
    ''' </summary>
    Private Sub LogThrough(ByVal listener As ILogListener, ByVal action As Action)
        Log.AddListener(listener)
        Try
            action()
        Finally
            Log.RemoveListener(listener)
        End Try
    End Sub

    <Fact>
    Public Sub FileListenerAppendsTabSeparatedLinesWithExceptionDetail()
        ' The base name "app" gives the file app.log, and the Info threshold drops the Debug call.
        LogThrough(New FileLogListener(LogLevel.Info, m_strFolder, "app"),
                   Sub()
                       Log.LogDebug("below the level")
                       Log.LogInfo("Sync", "started", New Dictionary(Of String, String) From {{"id", "7"}})
                       Log.LogError("failed", New InvalidOperationException("boom"))
                   End Sub)

        Dim astrLines = File.ReadAllLines(Path.Combine(m_strFolder, "app.log"))
        ' Each entry is a timestamp, level, tag and message, separated by tabs. Metadata comes on
        ' the next line as key:value. An untagged entry leaves an empty field between two tabs. An
        ' exception follows on its own line as its type and message.
        Assert.Matches("^\S+ \S+\tInfo\tSync\tstarted$", astrLines(0))
        Assert.EndsWith(vbTab & "Info" & vbTab & "Sync" & vbTab & "id:7", astrLines(1))
        Assert.EndsWith(vbTab & "Error" & vbTab & vbTab & "failed", astrLines(2))
        Assert.EndsWith(vbTab & "Exception: InvalidOperationException: boom", astrLines(3))
        Assert.DoesNotContain(astrLines, Function(s) s.Contains("below the level"))
    End Sub

    <Fact>
    Public Sub FileRotatesOnceItReachesTenMegabytes()
        Directory.CreateDirectory(m_strFolder)
        File.WriteAllBytes(Path.Combine(m_strFolder, "app (1).log"), Encoding.ASCII.GetBytes("older"))
        ' app.log is pre-filled to exactly 10485760 bytes, and an older app (1).log already
        ' exists.
        File.WriteAllBytes(Path.Combine(m_strFolder, "app.log"), New Byte(10485760 - 1) {})

        LogThrough(New FileLogListener(LogLevel.Debug, m_strFolder, "app"), Sub() Log.LogInfo("fresh"))

        ' The expected rotation shifts each numbered file up by one: app (1).log becomes app
        ' (2).log and the full app.log becomes app (1).log. A new app.log then holds only the new
        ' entry.
        Assert.Equal(10485760L, New FileInfo(Path.Combine(m_strFolder, "app (1).log")).Length)
        Assert.Equal("older", File.ReadAllText(Path.Combine(m_strFolder, "app (2).log")))
        Dim astrLines = File.ReadAllLines(Path.Combine(m_strFolder, "app.log"))
        Assert.Single(astrLines)
        Assert.EndsWith(vbTab & "fresh", astrLines(0))
    End Sub

End Class

Public Class WebListenerTests

    ''' <summary>
    ''' Starts an HTTP listener at a free port of this machine under strPath (its address in strUrl);
    ''' tskReceive gives the first request's method, content type and body (gzip undone).
    ''' </summary>
    Private Shared Function ListenOnce(ByVal strPath As String, ByRef strUrl As String, ByRef tskReceive As Tasks.Task(Of (Method As String, ContentType As String, Body As String))) As HttpListener
        ' The probe finds a free port the same way FreePort does. HttpListener prefixes must end
        ' with "/", so strPath carries the trailing slash.
        Dim tcpProbe As New TcpListener(IPAddress.Loopback, 0)
        tcpProbe.Start()
        strUrl = "http://127.0.0.1:" & CType(tcpProbe.LocalEndpoint, IPEndPoint).Port & strPath
        tcpProbe.Stop()
        Dim hlServer As New HttpListener()
        hlServer.Prefixes.Add(strUrl)
        hlServer.Start()
        ' Serves a single request in the background. The body is unzipped when Content-Encoding
        ' says gzip. The response is closed so that the sender's request completes.
        tskReceive = Tasks.Task.Run(Function()
                                        Dim ctx = hlServer.GetContext()
                                        Dim sBody As Stream = ctx.Request.InputStream
                                        If ctx.Request.Headers("Content-Encoding") = "gzip" Then sBody = New Compression.GZipStream(sBody, Compression.CompressionMode.Decompress)
                                        Using sr As New StreamReader(sBody, Encoding.UTF8)
                                            Dim strBody = sr.ReadToEnd()
                                            ctx.Response.Close()
                                            Return (ctx.Request.HttpMethod, ctx.Request.ContentType, strBody)
                                        End Using
                                    End Function)
        Return hlServer
    End Function

    <Fact>
    Public Sub WebListenerPostsJsonToTheServer()
        Dim strUrl As String = Nothing
        Dim tskReceive As Tasks.Task(Of (Method As String, ContentType As String, Body As String)) = Nothing
        Dim hlServer = ListenOnce("/Log.ashx/", strUrl, tskReceive)
        Try
            ' A random product id, checked as it appears in the posted JSON.
            Dim gProduct = Guid.NewGuid()

            Using wl As New WebListener(LogLevel.Info, strUrl, gProduct)
                Log.AddListener(wl)
                Try
                    Log.LogDebug("not sent")
                    ' The quotes in the message test the JSON escaping.
                    Log.LogWarning("disk ""C"" low", New Dictionary(Of String, String) From {{"free", "5%"}})
                Finally
                    Log.RemoveListener(wl)
                End Try
                ' The test expects the flush to post the queued entries and return True within the
                ' timeout.
                Assert.True(wl.FlushToWebLogServer(TimeSpan.FromSeconds(10)))
            End Using

            Assert.True(tskReceive.Wait(TimeSpan.FromSeconds(10)))
            ' Tracing the post: the Debug entry is filtered out, Warning is sent as level 2, the
            ' quotes become \", and the metadata becomes a nested object inside a one-element
            ' array.
            Assert.Equal("POST text/json [{""productid"":""" & gProduct.ToString() & """,""level"":2,""msg"":""disk \""C\"" low"",""meta"":{""free"":""5%""}}]", tskReceive.Result.Method & " " & tskReceive.Result.ContentType & " " & tskReceive.Result.Body)
        Finally
            hlServer.Close()
        End Try
    End Sub

    <Fact>
    Public Sub WebListenerSendsControlCharactersAndEmptyMetaValuesAsValidJson()
        Dim strUrl As String = Nothing
        Dim tskReceive As Tasks.Task(Of (Method As String, ContentType As String, Body As String)) = Nothing
        Dim hlServer = ListenOnce("/Log.ashx/", strUrl, tskReceive)
        Try
            Using wl As New WebListener(LogLevel.Info, strUrl)
                wl.WriteLog(New LogEntry(LogLevel.Warning, "bell" & ChrW(7), New Dictionary(Of String, String) From {{"user", Nothing}}))
                Assert.True(wl.FlushToWebLogServer(TimeSpan.FromSeconds(5)))
            End Using

            Assert.True(tskReceive.Wait(TimeSpan.FromSeconds(5)))
            ' Without a product Guid in the constructor, the test expects no productid key at all.
            Assert.Equal("[{""level"":2,""msg"":""bell\u0007"",""meta"":{""user"":""""}}]", tskReceive.Result.Body)
        Finally
            hlServer.Close()
        End Try
    End Sub

    <Fact>
    Public Sub ApplicationInsightsListenerAtErrorLevelSendsAnErrorWithoutException()
        Dim strUrl As String = Nothing
        Dim tskReceive As Tasks.Task(Of (Method As String, ContentType As String, Body As String)) = Nothing
        Dim hlServer = ListenOnce("/", strUrl, tskReceive)
        Try
            ' The connection string points ingestion at the local listener, and the
            ' instrumentation key is random.
            Using ail As New ApplicationInsightsListenerNet48(LogLevel.Error, "InstrumentationKey=" & Guid.NewGuid().ToString() & ";IngestionEndpoint=" & strUrl)
                Log.AddListener(ail)
                Try
                    Log.LogError("disk full")
                Finally
                    Log.RemoveListener(ail)
                End Try
            End Using

            Assert.True(tskReceive.Wait(TimeSpan.FromSeconds(10)))
            ' Only the message text is checked, not the layout of the body.
            Assert.Contains("disk full", tskReceive.Result.Body)
        Finally
            hlServer.Close()
        End Try
    End Sub

End Class
