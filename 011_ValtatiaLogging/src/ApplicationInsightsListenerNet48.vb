' Sends log entries to Application Insights from a background thread. WriteLog splits an entry's
' text on CRLF into lines and queues one entry per line under a lock on the queue, then signals an
' auto-reset event. The submit thread wakes, drains the whole queue into a reused list and sends
' each item as exception and/or trace telemetry. Dispose signals the thread to exit, waits for its
' acknowledgement, flushes the client and only then disposes the events and configuration. Per-tag
' levels fall back to the minimum level given to the constructor.
Imports System.Collections.Concurrent
Imports System.Threading
Imports Microsoft.ApplicationInsights
Imports Microsoft.ApplicationInsights.DataContracts
Imports Microsoft.ApplicationInsights.Extensibility

Public Class ApplicationInsightsListenerNet48
    Implements ILogListener
    Implements IDisposable

    ''' <summary>
    ''' Shared by WriteLog callers and the submit thread; every access is inside SyncLock on this
    ''' queue object.
    ''' </summary>
    Private _logQueue As New Queue(Of LogEntry)
    ''' <summary>
    ''' One Set per WriteLog, but several Sets before a wait collapse into a single wake-up, which
    ''' is enough because the thread drains the whole queue each time.
    ''' </summary>
    Private _areEntryWaiting As AutoResetEvent
    ''' <summary>
    ''' Exit request (set by Dispose) and exit acknowledgement (set by the thread), used as a
    ''' handshake.
    ''' </summary>
    Private _mreExitThread As ManualResetEvent
    Private _mreThreadExited As ManualResetEvent
    Private _tSubmitThread As Thread
    Private _blnDisposed As Boolean
    Private ReadOnly _traceTelemetry As TelemetryClient
    Private ReadOnly _telemetryConfiguration As TelemetryConfiguration
    ''' <summary>
    ''' Per-tag overrides; tags never set here report the minimum level.
    ''' </summary>
    Private ReadOnly _tagLogLevels As New ConcurrentDictionary(Of String, LogLevel)
    Private _MinLogLevel As LogLevel

    Public Sub New(ByVal llLevel As LogLevel, ByVal strConnectionString As String)
        _MinLogLevel = llLevel
        _areEntryWaiting = New AutoResetEvent(False)
        _mreExitThread = New ManualResetEvent(False)
        _mreThreadExited = New ManualResetEvent(False)
        ' As a background thread it does not keep the process alive when Dispose is never called.
        _tSubmitThread = New Thread(AddressOf SubmitThread) With {
            .Name = "Log Submit Thread",
            .IsBackground = True
        }
        ' Initialize TelemetryConfiguration.
        Dim configuration = TelemetryConfiguration.CreateDefault()
        configuration.ConnectionString = strConnectionString
        _telemetryConfiguration = configuration
        _traceTelemetry = New TelemetryClient(configuration)
        ' Started last, after the client exists, because the thread sends through _traceTelemetry.
        _tSubmitThread.Start()
    End Sub

    Public ReadOnly Property MinLogLevel() As LogLevel Implements ILogListener.MinLogLevel
        Get
            Return _MinLogLevel
        End Get
    End Property

    Public Property LogLevelForTag(tag As String) As LogLevel Implements ILogListener.LogLevelForTag
        Get
            Dim val As LogLevel
            ' A Nothing tag makes the concurrent dictionary throw ArgumentNullException, in the
            ' getter and the setter alike.
            If Not _tagLogLevels.TryGetValue(tag, val) Then
                val = MinLogLevel
            End If
            Return val
        End Get
        Set(ByVal value As LogLevel)
            _tagLogLevels(tag) = value
        End Set
    End Property

    Public Sub WriteLog(leEntry As LogEntry) Implements ILogListener.WriteLog
        ' Lines are split before taking the lock, so the lock is held only for the enqueueing.
        Dim lstBuffer As New List(Of String)
        BuildLog(lstBuffer, leEntry.Text)
        SyncLock _logQueue
            For Each strItem In lstBuffer
                ' Each line keeps the original's level, exception and properties, so an entry with
                ' an exception and three text lines produces three exception telemetry items.
                _logQueue.Enqueue(New LogEntry(leEntry.Level, strItem, leEntry.Exception, leEntry.CustomProperties))
            Next
            _areEntryWaiting.Set()
        End SyncLock
    End Sub

    Private Sub BuildLog(ByVal lstLines As List(Of String), ByVal strText As String)
        AddText(lstLines, 0, strText)
    End Sub

    Private Sub AddText(ByVal lstLines As List(Of String), ByVal intIndentSize As Integer, ByVal strText As String)
        Dim astrSplits As String()
        ' Splits only on CRLF, so a lone LF stays inside a line; "a" & vbCrLf & vbCrLf & "b" gives
        ' "a" and "b". Empty text queues nothing; Nothing text throws NullReferenceException.
        astrSplits = strText.Split(New String() {vbCrLf}, System.StringSplitOptions.RemoveEmptyEntries)
        For Each strSplit As String In astrSplits
            ' BuildLog always passes 0, so the indent prefix is empty.
            lstLines.Add(New String(" "c, intIndentSize) & strSplit)
        Next
    End Sub

    Private Sub SubmitThread()
        Dim lstLogs As New List(Of LogEntry)
        Dim intWhich As Integer
        Do
            ' Any exception during a drain or submission is swallowed and the outer loop waits
            ' again; items left in that batch are not resent.
            Try
                Do
                    ' When both handles are signalled WaitAny returns the lower index, so entries
                    ' queued before Dispose are drained before the exit request is seen.
                    intWhich = WaitHandle.WaitAny(New WaitHandle() {_areEntryWaiting, _mreExitThread})
                    If intWhich = 0 Then
                        SyncLock _logQueue
                            lstLogs.Clear()
                            Do While _logQueue.Count > 0
                                lstLogs.Add(_logQueue.Dequeue())
                            Loop
                        End SyncLock
                        SubmitLogs(lstLogs)
                    ElseIf intWhich = 1 Then
                        Exit Do
                    End If
                Loop
            Catch
            End Try
        Loop While intWhich <> 1
        ' Set only after the loop ends, so Dispose's wait returns once no submission is still
        ' running.
        _mreThreadExited.Set()
    End Sub

    Private Sub SubmitLogs(ByVal lstLogs As List(Of LogEntry))
        For Each leLog In lstLogs
            If leLog.Exception IsNot Nothing Then
                Dim exTelemetry = New ExceptionTelemetry() With {
                    .SeverityLevel = SetSeverityLevel(leLog.Level),
                    .Exception = leLog.Exception,
                    .Message = leLog.Text
                }
                ' Nothing properties become an empty dictionary; keys from a dictionary are
                ' unique, so Add cannot hit a duplicate.
                For Each kvpCustomProperty As KeyValuePair(Of String, String) In If(leLog.CustomProperties, New Dictionary(Of String, String))
                    exTelemetry.Properties.Add(kvpCustomProperty.Key, kvpCustomProperty.Value)
                Next
                _traceTelemetry.TrackException(exTelemetry)
            End If
            ' Log has already filtered entries by the listener's levels, so an entry without an
            ' exception is always sent as a trace. One with an exception is also sent as a trace
            ' only when the listener's minimum level is Warning or lower.
            If leLog.Exception Is Nothing OrElse
               MinLogLevel = LogLevel.Debug OrElse
               MinLogLevel = LogLevel.Info OrElse
               MinLogLevel = LogLevel.Warning Then
                Dim trcTelemetry = New TraceTelemetry() With {
                    .SeverityLevel = SetSeverityLevel(leLog.Level),
                    .Message = leLog.Text
                }
                For Each kvpCustomProperty As KeyValuePair(Of String, String) In If(leLog.CustomProperties, New Dictionary(Of String, String))
                    trcTelemetry.Properties.Add(kvpCustomProperty.Key, kvpCustomProperty.Value)
                Next
                _traceTelemetry.TrackTrace(trcTelemetry)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Maps the five LogLevel members one to one. Any other value throws, and on the submit thread
    ''' that exception lands in its Catch.
    ''' </summary>
    Private Function SetSeverityLevel(ByVal llLevel As LogLevel) As SeverityLevel
        Select Case llLevel
            Case LogLevel.Debug
                Return SeverityLevel.Verbose
            Case LogLevel.Info
                Return SeverityLevel.Information
            Case LogLevel.Warning
                Return SeverityLevel.Warning
            Case LogLevel.Error
                Return SeverityLevel.Error
            Case LogLevel.Fatal
                Return SeverityLevel.Critical
            Case Else
                Throw New ArgumentException(String.Format("The enum member {0} was not found in the LogLevel enum",
                    llLevel))
        End Select
    End Function

    ''' <summary>
    ''' A second call does nothing. With disposing False the object is only marked as disposed.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not _blnDisposed Then
            If disposing Then
                _mreExitThread.Set()
                ' Waits with no timeout for the submit thread's acknowledgement.
                _mreThreadExited.WaitOne()
                ' Flushed after the thread has stopped, so its last telemetry is included before
                ' the configuration is disposed.
                _traceTelemetry.Flush()

                _areEntryWaiting.Dispose()
                _areEntryWaiting = Nothing
                _mreExitThread.Dispose()
                _mreExitThread = Nothing
                _mreThreadExited.Dispose()
                _mreThreadExited = Nothing
                _telemetryConfiguration.Dispose()

            End If
        End If
        _blnDisposed = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub

End Class
