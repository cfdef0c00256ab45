' Two log listeners turn a LogEntry into a list of text lines and then emit those lines in one
' locked step: one writes to the console and the other to a log file that is rotated by size. Each
' WriteLog builds a timestamped prefix and adds the entry text and any custom properties through
' BuildLog and AddText. It then walks the exception chain with BuildException, indenting each
' inner exception four spaces deeper. Lines are assembled before the lock is taken, so only the
' output itself is serialized. Per-tag levels are kept in a concurrent dictionary and fall back to
' MinLogLevel when a tag has no override.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Text

Public Class ConsoleLogListener
    Implements ILogListener

    ''' <summary>
    ''' Per-tag level overrides used by LogLevelForTag; the concurrent dictionary lets getters and
    ''' setters run on different threads without taking _syncRoot.
    ''' </summary>
    Private ReadOnly _tagLogLevels As New ConcurrentDictionary(Of String, LogLevel)

    ''' <summary>
    ''' Serializes console output so that the lines of one entry are not interleaved with lines from
    ''' another thread.
    ''' </summary>
    Private ReadOnly _syncRoot As New Object

    Public Sub New(llLevel As LogLevel)
        ' _MinLogLevel is the backing field of the read-only auto property, so the level is fixed
        ' once construction finishes.
        _MinLogLevel = llLevel
    End Sub

    Public Sub WriteLog(entry As LogEntry) Implements ILogListener.WriteLog
        Dim lines As New List(Of String)

        Dim prefix As String
        If Not String.IsNullOrEmpty(entry.Tag) Then
            ' The tag sits between timestamp and level only when it is present, so an untagged
            ' entry uses the shorter form in the Else branch.
            prefix = entry.Timestamp.ToString("yyyy/MM/dd HH:mm:ss.fff") & " " & entry.Tag & " " & entry.Level.ToString() & " in " & entry.Source & " (" & entry.ThreadID & "): "
        Else
            prefix = entry.Timestamp.ToString("yyyy/MM/dd HH:mm:ss.fff") & " " & entry.Level.ToString() & " in " & entry.Source & " (" & entry.ThreadID & "): "
        End If

        BuildLog(lines, prefix, entry.Text, entry.CustomProperties)
        ' Add exception details
        If entry.Exception IsNot Nothing Then
            BuildException(lines, prefix, 0, entry.Exception)
        End If

        ' All lines of the entry are written under one lock, so a multi-line entry stays
        ' contiguous on the console.
        SyncLock _syncRoot
            For Each strLine In lines
                Console.WriteLine(strLine)
            Next
        End SyncLock
    End Sub

    Private Sub BuildLog(ByVal lines As List(Of String), ByVal prefix As String, ByVal text As String, customProperties As Dictionary(Of String, String))
        AddText(lines, prefix, 0, text, customProperties)
    End Sub

    Private Sub BuildException(ByVal lines As List(Of String), ByVal prefix As String, ByVal indentSize As Integer, ByVal ex As Exception)
        ' Indent by 4 characters
        Dim newIndentSize As Integer = indentSize + 4

        AddText(lines, prefix, indentSize, "Exception: " & ex.GetType.Name & ": " & ex.Message, Nothing)
        AddText(lines, prefix, indentSize, "Message: " & ex.Message, Nothing)
        If Not String.IsNullOrEmpty(ex.Source) Then
            AddText(lines, prefix, indentSize, "Source:" & ex.Source, Nothing)
        End If
        ' Each stack frame becomes its own line, indented four spaces past the exception header it
        ' belongs to.
        If Not String.IsNullOrEmpty(ex.StackTrace) Then
            AddText(lines, prefix, indentSize, "Stack trace:", Nothing)
            For Each strLine In ex.StackTrace.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
                AddText(lines, prefix, newIndentSize, strLine, Nothing)
            Next
        End If

        ' Recursively add inner exception
        If ex.InnerException IsNot Nothing Then
            AddText(lines, prefix, indentSize, "Inner exception:", Nothing)
            ' The inner exception's header stays at the current indent while its details move four
            ' spaces in, so an exception n levels deep is indented 4n spaces.
            BuildException(lines, prefix, newIndentSize, ex.InnerException)
        End If
    End Sub

    Private Sub AddText(ByVal lines As List(Of String), ByVal prefix As String, ByVal indentSize As Integer, ByVal text As String, Optional customProperties As Dictionary(Of String, String) = Nothing)
        ' The split is on CRLF only and drops empty entries, so blank lines disappear and text
        ' separated only by LF stays on one line.
        For Each line In text.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
            lines.Add(prefix & New String(" "c, indentSize) & line)
        Next
        ' Properties are added as one extra line at the same indent; for example, {a:1, b:2}
        ' produces "a:1, b:2".
        If customProperties IsNot Nothing AndAlso customProperties.Count > 0 Then
            Dim sb As New StringBuilder
            For Each kvp In customProperties
                sb.Append($"{kvp.Key}:{kvp.Value}, ")
            Next
            ' Count > 0 guarantees at least one ", " was appended, so this removes exactly the
            ' trailing separator.
            sb.Remove(sb.Length - 2, 2)
            lines.Add(prefix & New String(" "c, indentSize) & sb.ToString)
        End If
    End Sub

    Public ReadOnly Property MinLogLevel As LogLevel Implements ILogListener.MinLogLevel

    Public Property LogLevelForTag(tag As String) As LogLevel Implements ILogListener.LogLevelForTag
        Get
            Dim tagLevel As LogLevel
            If _tagLogLevels.TryGetValue(tag, tagLevel) Then
                Return tagLevel
            End If

            ' The fallback reads MinLogLevel at call time, so tags without an override follow it.
            Return Me.MinLogLevel
        End Get
        Set(value As LogLevel)
            _tagLogLevels(tag) = value
        End Set
    End Property

End Class

Public Class FileLogListener
    Implements ILogListener

    'Log Writer Constants
    Private Const MAX_LOG_FILE_SIZE As Integer = 10485760 '10 Mb
    ''' <summary>
    ''' With 10, the rotation loop starts at 8, so history files are numbered (1) through (9) beside
    ''' the current file.
    ''' </summary>
    Private Const NUM_LOG_HISTORY As Integer = 10 'Maximum number of log history

    Private ReadOnly _logFilePath As String
    Private ReadOnly _logFileBaseName As String
    Private ReadOnly _tagLogLevels As New ConcurrentDictionary(Of String, LogLevel)

    Private ReadOnly _syncRoot As New Object

    Public Sub New(minLevel As LogLevel, logFilePath As String, logFileBaseName As String)
        MinLogLevel = minLevel
        _logFilePath = logFilePath
        _logFileBaseName = logFileBaseName
    End Sub

    ''' <summary>
    ''' The file is opened per call in append mode, and FileShare.Read lets other readers view it
    ''' while it is being written; exceptions from rotation or writing are caught here and do not
    ''' reach the caller.
    ''' </summary>
    Private Sub WriteLogLines(lines As List(Of String))
        SyncLock _syncRoot
            Try
                ' GetLogFile runs inside the lock, so rotation and appending cannot overlap
                ' between threads that use this instance.
                Dim strFile = GetLogFile()
                Using fs = New FileStream(strFile, FileMode.Append, FileAccess.Write, FileShare.Read)
                    Using sw = New StreamWriter(fs)
                        For Each strLine In lines
                            sw.WriteLine(strLine)
                        Next
                    End Using
                End Using
            Catch ex As Exception
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' The prefix is tab-separated; an empty tag still leaves its column, so every line has the
    ''' same number of tab-separated fields.
    ''' </summary>
    Public Sub WriteLog(entry As LogEntry) Implements ILogListener.WriteLog
        Dim lines As New List(Of String)

        ' Construct the line prefix
        Dim prefix As String = entry.Timestamp.ToString("yyyy/MM/dd HH:mm:ss.fff") & vbTab & entry.Level.ToString() & vbTab & entry.Tag & vbTab

        ' Add main text
        BuildLog(lines, prefix, entry.Text, entry.CustomProperties)

        ' Add exception details
        If entry.Exception IsNot Nothing Then
            BuildException(lines, prefix, 0, entry.Exception)
        End If

        ' The whole entry is handed over at once, so it is appended in one locked write.
        WriteLogLines(lines)
    End Sub

    Private Sub BuildLog(ByVal lines As List(Of String), ByVal prefix As String, ByVal text As String, customProperties As Dictionary(Of String, String))
        AddText(lines, prefix, 0, text, customProperties)
    End Sub

    Private Sub BuildException(ByVal lines As List(Of String), ByVal prefix As String, ByVal indentSize As Integer, ByVal ex As Exception)
        ' Indent by 4 characters
        Dim newIndentSize As Integer = indentSize + 4

        AddText(lines, prefix, indentSize, "Exception: " & ex.GetType.Name & ": " & ex.Message, Nothing)
        AddText(lines, prefix, indentSize, "Message: " & ex.Message, Nothing)
        If Not String.IsNullOrEmpty(ex.Source) Then
            AddText(lines, prefix, indentSize, "Source:" & ex.Source, Nothing)
        End If
        If Not String.IsNullOrEmpty(ex.StackTrace) Then
            AddText(lines, prefix, indentSize, "Stack trace:", Nothing)
            For Each strLine In ex.StackTrace.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
                AddText(lines, prefix, newIndentSize, strLine, Nothing)
            Next
        End If

        ' Recursively add inner exception
        If ex.InnerException IsNot Nothing Then
            AddText(lines, prefix, indentSize, "Inner exception:", Nothing)
            BuildException(lines, prefix, newIndentSize, ex.InnerException)
        End If
    End Sub

    Private Sub AddText(ByVal lines As List(Of String), ByVal prefix As String, ByVal indentSize As Integer, ByVal text As String, Optional customProperties As Dictionary(Of String, String) = Nothing)
        For Each line In text.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
            lines.Add(prefix & New String(" "c, indentSize) & line)
        Next
        If customProperties IsNot Nothing AndAlso customProperties.Count > 0 Then
            If customProperties.Count > 0 Then
                Dim sb As New StringBuilder
                For Each kvp In customProperties
                    sb.Append($"{kvp.Key}:{kvp.Value}, ")
                Next
                sb.Remove(sb.Length - 2, 2)
                lines.Add(prefix & New String(" "c, indentSize) & sb.ToString)
            End If
        End If
    End Sub

    ''' <summary>
    ''' This returns the path of the current log file after creating the folder and, if needed,
    ''' rotating the file.
    ''' </summary>
    Private Function GetLogFile() As String
        'Check if the log file folder exists, create it if not
        If Directory.Exists(_logFilePath) = False Then
            Directory.CreateDirectory(_logFilePath)
        End If

        'Combine the folder and the actual file name
        Dim strLogFile As String = Path.Combine(_logFilePath, _logFileBaseName & ".log")
        Dim flLogFile As New FileInfo(strLogFile)

        'If the file exists, check its size and check wether its greater
        'than max allowed file size
        If flLogFile.Exists Then
            ' Rotation starts once the file reaches 10485760 bytes; smaller files are simply
            ' appended to.
            If flLogFile.Length >= MAX_LOG_FILE_SIZE Then
                '--------------------------------------------------------------------
                'Multiple history file schema, check the file
                'no file (0) to 9. Zero means the original file.
                '--------------------------------------------------------------------
                Dim i As Integer = NUM_LOG_HISTORY - 2
                ' Files are shifted from the highest number down, (8) to (9), then (7) to (8), so
                ' each file is copied before it is overwritten; the old (9) is replaced by (8).
                Do
                    If i = 0 Then
                        ' At i = 0 the current file becomes (1); the delete that follows makes the
                        ' next append start a fresh file.
                        File.Copy(Path.Combine(_logFilePath, _logFileBaseName & ".log"), Path.Combine(_logFilePath, _logFileBaseName & " (1).log"), True)
                    Else
                        ' Missing history numbers are skipped, so gaps remain until rotation fills
                        ' them.
                        If File.Exists(Path.Combine(_logFilePath, _logFileBaseName & " (" & i & ")" & ".log")) Then
                            File.Copy(Path.Combine(_logFilePath, _logFileBaseName & " (" & i & ")" & ".log"), Path.Combine(_logFilePath, _logFileBaseName & " (" & i + 1 & ")" & ".log"), True)
                        End If
                    End If
                    i -= 1
                Loop While i >= 0

                'Lastly delete the original file
                flLogFile.Delete()
            End If
        End If

        Return strLogFile
    End Function

    ''' <summary>
    ''' Unlike the console listener, this MinLogLevel has a public setter, so it can be changed
    ''' after construction.
    ''' </summary>
    Public Property MinLogLevel As LogLevel Implements ILogListener.MinLogLevel

    Public Property LogLevelForTag(tag As String) As LogLevel Implements ILogListener.LogLevelForTag
        Get
            Dim tagLevel As LogLevel
            If _tagLogLevels.TryGetValue(tag, tagLevel) Then
                Return tagLevel
            End If

            Return Me.MinLogLevel
        End Get
        Set(value As LogLevel)
            ' Assigning a value replaces any earlier override for the same tag.
            _tagLogLevels(tag) = value
        End Set
    End Property

End Class
