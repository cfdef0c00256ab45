Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading

''' <summary>
''' Log listener for directing log output to the web log server
''' </summary>
Public Class WebListener
    Implements ILogListener
    Implements IDisposable

    ''' <summary>
    ''' Endpoint used by the constructor that takes only a level and a product id.
    ''' </summary>
    Public Const DEFAULT_SUBMIT_URL As String = "https://telemetry-host.example/Log.ashx"

    ''' <summary>
    ''' The log lines to be submitted to the web log server
    ''' </summary>
    Private Class LogLine

        ''' <summary>
        ''' Numeric value of the entry's LogLevel, written as a JSON number.
        ''' </summary>
        Public Level As Integer

        Public Text As String

        ''' <summary>
        ''' Every line produced from one entry holds the same dictionary reference. Nothing or
        ''' empty means the "meta" field is left out.
        ''' </summary>
        Public MetaData As Dictionary(Of String, String)

        Public Sub New(ByVal logLevel As Integer, ByVal logText As String, ByVal logMetaData As Dictionary(Of String, String))
            Level = logLevel
            Text = logText
            MetaData = logMetaData
        End Sub

    End Class

    Private ReadOnly _submitUrl As String
    ''' <summary>
    ''' When this has no value, the "productid" field is left out of every serialized line.
    ''' </summary>
    Private _productId As Guid?
    ''' <summary>
    ''' Guarded by SyncLock on itself. WriteLog enqueues and the submit thread drains under the
    ''' same lock.
    ''' </summary>
    Private ReadOnly _logQueue As New Queue(Of LogLine)

    ''' <summary>
    ''' Event signaled when a new entry is waiting to be submitted
    ''' </summary>
    Private _entryWaiting As New AutoResetEvent(False)

    ''' <summary>
    ''' Event signaled when entries have been submitted
    ''' </summary>
    Private _submitted As New AutoResetEvent(False)

    ''' <summary>
    ''' Event signaled when shutting down the submission thread
    ''' </summary>
    Private _exitThread As New ManualResetEvent(False)

    ''' <summary>
    ''' Event signaled when the submission thread has exited
    ''' </summary>
    Private _threadExited As New ManualResetEvent(False)

    ''' <summary>
    ''' Synchronization to ensure that only one thread performs log submission
    ''' </summary>
    Private _submissionMutex As New Mutex(False)

    ''' <summary>
    ''' The thread used to submit log lines
    ''' </summary>
    Private ReadOnly _submitThread As Thread

    ''' <summary>
    ''' Per-tag overrides. Tags without an entry fall back to MinLogLevel.
    ''' </summary>
    Private ReadOnly _tagLogLevels As New ConcurrentDictionary(Of String, LogLevel)

    Public Sub New(ByVal submitUrl As String, Optional ByVal productId As Guid? = Nothing)
        Me.New(LogLevel.Info, submitUrl, productId)
    End Sub

    Public Sub New(ByVal minLevel As LogLevel, ByVal productId As Guid)
        Me.New(minLevel, DEFAULT_SUBMIT_URL, productId)
    End Sub

    Public Sub New(ByVal minLevel As LogLevel, ByVal submitUrl As String, Optional ByVal productId As Guid? = Nothing)
        MinLogLevel = minLevel
        _submitUrl = submitUrl
        _productId = productId

        ' Set up submit thread
        _submitThread = New Thread(AddressOf SubmitThread)
        _submitThread.Name = "Log Submit Thread"
        ' A background thread does not keep the process alive, so lines still queued at exit
        ' are posted only if Dispose runs first.
        _submitThread.IsBackground = True
        _submitThread.Start()
    End Sub

    ''' <summary>
    ''' Writes a log message to the log
    ''' </summary>
    ''' <param name="entry">The log entry</param>
    Public Sub WriteLog(ByVal entry As LogEntry) Implements ILogListener.WriteLog
        ' One entry becomes several queue items, one per line of text, exception detail or
        ' stack frame.
        Dim logLines As New List(Of String)

        ' Add main text
        BuildLog(logLines, entry.Text)

        ' Add exception details
        If entry.Exception IsNot Nothing Then BuildException(logLines, 0, entry.Exception)

        ' Add lines to queue
        SyncLock _logQueue
            ' All lines are enqueued under one lock, and the drain takes the same lock, so an
            ' entry's lines stay contiguous and go out in the same batch.
            For Each strLine In logLines
                _logQueue.Enqueue(New LogLine(entry.Level, strLine, entry.CustomProperties))
            Next
            ' An AutoResetEvent folds repeated signals into one wake-up. That is enough
            ' because the submit thread drains the whole queue on each pass.
            _entryWaiting.Set()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Forces all pending log entries to be submitted
    ''' </summary>
    ''' <param name="timeout">The maximum time to wait</param>
    ''' <returns>True if all pending log entried where successfully submitted</returns>
    Public Function FlushToWebLogServer(ByVal timeout As TimeSpan) As Boolean
        ' Returns False only when the submit thread does not signal within the timeout. The
        ' timeout does not cover taking the mutex, which can block while a post is in flight.
        Dim queueHasEntries As Boolean

        ' Prevent other threads from submitting to the web log server
        If _submissionMutex.WaitOne Then
            ' Resetting here discards any earlier completion signal that is still set, so the
            ' wait below needs a fresh one.
            Try
                ' Set so we can wait for it
                _submitted.Reset()

                ' Check for entries
                SyncLock _logQueue
                    queueHasEntries = _logQueue.Count > 0
                End SyncLock

                ' Check if done
                If Not queueHasEntries Then Return True
            Finally
                ' Allow other threads to submit to the web log server
                _submissionMutex.ReleaseMutex()
            End Try
        End If

        ' Wake the submit thread
        _entryWaiting.Set()

        ' Wait for the event
        If _submitted.WaitOne(timeout) Then
            ' Prevent other threads from submitting to the web log server
            If _submissionMutex.WaitOne Then
                Try
                    ' Check for entries
                    SyncLock _logQueue
                        queueHasEntries = _logQueue.Count > 0
                    End SyncLock

                    ' Check if done
                    If Not queueHasEntries Then Return True
                Finally
                    ' Allow other threads to submit to the web log server
                    _submissionMutex.ReleaseMutex()
                End Try
            End If

            ' Reached once the submit thread has finished a pass, whether or not the queue is
            ' empty again.
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub BuildLog(ByVal lines As List(Of String), ByVal text As String)
        AddText(lines, 0, text)
    End Sub

    ''' <summary>
    ''' Indentation example: the top exception's lines are at 0 spaces and its stack frames at
    ''' 4. The "Inner exception:" header is at 0, the inner exception at 4 and its stack frames
    ''' at 8.
    ''' </summary>
    Private Sub BuildException(ByVal lines As List(Of String), ByVal indentSize As Integer, ByVal ex As Exception)
        ' Indent by 4 characters
        Dim newIndentSize As Integer = indentSize + 4

        AddText(lines, indentSize, ex.GetType.Name & ": " & ex.Message)

        If Not String.IsNullOrEmpty(ex.Source) Then
            AddText(lines, indentSize, "Source:" & ex.Source)
        End If
        If Not String.IsNullOrEmpty(ex.StackTrace) Then
            AddText(lines, indentSize, "Stack trace:")
            For Each strLine In ex.StackTrace.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
                AddText(lines, newIndentSize, strLine)
            Next
        End If

        ' Recursively add inner exception
        If ex.InnerException IsNot Nothing Then
            AddText(lines, indentSize, "Inner exception:")
            BuildException(lines, newIndentSize, ex.InnerException)
        End If
    End Sub

    ''' <summary>
    ''' Splits on CRLF only and drops empty pieces. Empty text adds no lines, and a bare LF
    ''' stays inside a line, where it is later escaped as \n. text must not be Nothing.
    ''' </summary>
    Private Sub AddText(ByVal lines As List(Of String), ByVal indentSize As Integer, ByVal text As String)
        For Each line In text.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
            lines.Add(New String(" "c, indentSize) & line)
        Next
    End Sub

    Private Sub SubmitThread()
        ' WaitAny returns the array index of the signaled handle: 0 for _entryWaiting, 1 for
        ' _exitThread. When both are set the lower index wins, so pending entries are
        ' submitted before the exit is seen.
        Const WAIT_OBJECT_0 As Integer = 0
        Dim nResult As Integer
        Dim logs As New List(Of LogLine)
        ' Exceptions are swallowed and the wait starts again. The thread ends only after it
        ' has seen the exit event.
        Do
            Try
                Do
                    ' Wait for something to happen
                    nResult = WaitHandle.WaitAny(New WaitHandle() {_entryWaiting, _exitThread})

                    ' See whether there are any entries to submit
                    If nResult = WAIT_OBJECT_0 Then
                        ' Prevent other threads from submitting to the web log server
                        If _submissionMutex.WaitOne Then
                            Try
                                ' Prevent other threads from putting items on the queue
                                ' And get all items on the queue
                                SyncLock _logQueue
                                    ' The list is reused across batches, so it must be cleared
                                    ' before refilling.
                                    logs.Clear()
                                    Do While _logQueue.Count > 0
                                        logs.Add(_logQueue.Dequeue)
                                    Loop
                                End SyncLock

                                ' Check that there is something to submit
                                If logs.Count > 0 Then
                                    ' If this throws, the dequeued batch is not put back and
                                    ' _submitted is not set, so a waiting flush runs out its
                                    ' timeout.
                                    SubmitLogs(logs)
                                End If

                                ' Signal that entries have been processed
                                _submitted.Set()
                            Finally
                                ' Allow other threads to submit to the web log server
                                _submissionMutex.ReleaseMutex()
                            End Try
                        End If
                    End If
                Loop While nResult <> 1
            Catch
            End Try
        Loop Until nResult = 1

        ' We are now exiting the thread
        _threadExited.Set()
    End Sub

    ''' <summary>
    ''' All drained lines go in one POST as a UTF-8 JSON array. GetResponse throws WebException
    ''' for an error status, and the submit thread's Catch absorbs it.
    ''' </summary>
    Private Sub SubmitLogs(ByVal logs As List(Of LogLine))
        ' Build json structure from the list of log lines
        Dim logData = "[" & String.Join(",", logs.Select(Function(llLine) SerializeLogLine(llLine))) & "]"

        ' Create http web request
        Dim request = WebRequest.Create(_submitUrl)
        request.Method = "POST"
        request.ContentType = "text/json"
        Dim byteArray = Encoding.UTF8.GetBytes(logData)

        ' Submit the log data
        Using dataStream = request.GetRequestStream
            dataStream.Write(byteArray, 0, byteArray.Length)
        End Using

        ' Check the response
        Using response = request.GetResponse
        End Using
    End Sub

    ''' <summary>
    ''' Example without a product id: Level 2 with text say "hi" and no metadata gives
    ''' {"level":2,"msg":"say \"hi\""}.
    ''' </summary>
    Private Function SerializeLogLine(ByVal line As LogLine) As String
        If _productId.HasValue Then
            If line.MetaData IsNot Nothing AndAlso line.MetaData.Count > 0 Then
                Return String.Format("{{""productid"":""{0}"",""level"":{1},""msg"":""{2}"",""meta"":{3}}}", _
                                     EscapeJsonString(_productId.Value.ToString), line.Level, EscapeJsonString(line.Text), _
                                     SerializeMetaData(line.MetaData))
            Else
                Return String.Format("{{""productid"":""{0}"",""level"":{1},""msg"":""{2}""}}", EscapeJsonString(_productId.Value.ToString), _
                                     line.Level, EscapeJsonString(line.Text))
            End If
        Else
            If line.MetaData IsNot Nothing AndAlso line.MetaData.Count > 0 Then
                Return String.Format("{{""level"":{0},""msg"":""{1}"",""meta"":{2}}}", line.Level, EscapeJsonString(line.Text), _
                                     SerializeMetaData(line.MetaData))
            Else
                Return String.Format("{{""level"":{0},""msg"":""{1}""}}", line.Level, EscapeJsonString(line.Text))
            End If
        End If
    End Function

    ''' <summary>
    ''' Backslashes must be doubled first. Doing it later would also double the backslashes that
    ''' the other replacements add.
    ''' </summary>
    Private Function EscapeJsonString(ByVal jsonString As String) As String
        ' http://www.json.org/
        Dim escaped = jsonString.Replace("\", "\\") _
            .Replace(vbBack, "\b") _
            .Replace(vbFormFeed, "\f") _
            .Replace(vbLf, "\n") _
            .Replace(vbCr, "\r") _
            .Replace(vbTab, "\t") _
            .Replace("""", "\""")
        Dim sb As New StringBuilder(escaped.Length)
        For Each ch In escaped
            If AscW(ch) < &H20 Then
                sb.AppendFormat("\u{0:x4}", AscW(ch))
            Else
                sb.Append(ch)
            End If
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Every value is written as a JSON string, and pairs follow the dictionary's enumeration
    ''' order.
    ''' </summary>
    Private Function SerializeMetaData(ByVal metaData As Dictionary(Of String, String)) As String
        Dim metaLines As New List(Of String)
        For Each kvpMeta In metaData
            metaLines.Add(String.Format("""{0}"":""{1}""", EscapeJsonString(kvpMeta.Key), EscapeJsonString(If(kvpMeta.Value, String.Empty))))
        Next
        Return "{" & String.Join(",", metaLines) & "}"
    End Function

    Public ReadOnly Property MinLogLevel As LogLevel Implements ILogListener.MinLogLevel

    ''' <summary>
    ''' tag must not be Nothing, because ConcurrentDictionary rejects null keys. Setting a tag
    ''' again replaces its earlier level.
    ''' </summary>
    Public Property LogLevelForTag(tag As String) As LogLevel Implements ILogListener.LogLevelForTag
        Get
            Dim tagLevel As LogLevel
            If _tagLogLevels.TryGetValue(tag, tagLevel) Then
                Return tagLevel
            End If

            Return Me.MinLogLevel
        End Get
        Set(value As LogLevel)
            _tagLogLevels(tag) = value
        End Set
    End Property

#Region "IDisposable Support"
    Private _disposed As Boolean ' To detect redundant calls

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The flush gives queued lines up to two seconds. Lines queued after it are still
        ' posted, because WaitAny favors _entryWaiting over _exitThread. The wait for
        ' _threadExited has no timeout, so it waits out any post in flight.
        If Not _disposed Then
            If disposing Then
                ' Flush anything pending while we still can (with a two-second timeout)
                FlushToWebLogServer(TimeSpan.FromSeconds(2))

                ' Signal the thread to exit
                _exitThread.Set()

                ' Wait for the thread to exit
                _threadExited.WaitOne()

                ' Handles are disposed only after the thread has exited, since it waits on
                ' them. WriteLog and FlushToWebLogServer must not be called after this point.
                If _exitThread IsNot Nothing Then
                    _exitThread.Dispose()
                    _exitThread = Nothing
                End If

                If _threadExited IsNot Nothing Then
                    _threadExited.Dispose()
                    _threadExited = Nothing
                End If

                If _entryWaiting IsNot Nothing Then
                    _entryWaiting.Dispose()
                    _entryWaiting = Nothing
                End If

                If _submitted IsNot Nothing Then
                    _submitted.Dispose()
                    _submitted = Nothing
                End If

                If _submissionMutex IsNot Nothing Then
                    _submissionMutex.Dispose()
                    _submissionMutex = Nothing
                End If
            End If
        End If
        _disposed = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
    End Sub
#End Region

End Class
