' Static logging front end: each public overload wraps its arguments in a LogEntry at a fixed
' level and passes it to DispatchLog. DispatchLog offers the entry to each registered listener
' whose threshold is at or below the entry's level, using the per-tag threshold for a tagged entry
' and the default threshold for an untagged one. The table, model and hex-dump variants first
' render their payload into text lines and append them beneath the message, CRLF-separated, at
' Debug level. The table and model renderers share FormatTabular for the boxed grid layout.
' Registration and dispatch take the same lock over the listener list, so entries reach listeners
' one at a time.
Imports System.Text
Imports System.Reflection

''' <summary>
''' Sealed with a private constructor, so it is used only through its Shared members and the
''' listener list is shared by all callers.
''' </summary>
Public NotInheritable Class Log

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Held during registration and for the whole of each dispatch, so adding or removing a
    ''' listener waits until any entry being delivered has reached every listener.
    ''' </summary>
    Private Shared ReadOnly _syncRoot As New Object()
    ''' <summary>
    ''' Registration order is delivery order; a listener added twice receives each entry twice, and
    ''' RemoveListener drops only its first occurrence.
    ''' </summary>
    Private Shared ReadOnly _listeners As New List(Of ILogListener)()

    Public Shared Sub AddListener(ByVal listener As ILogListener)
        SyncLock _syncRoot
            _listeners.Add(listener)
        End SyncLock
    End Sub

    Public Shared Sub RemoveListener(ByVal listener As ILogListener)
        SyncLock _syncRoot
            _listeners.Remove(listener)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Renders the table as a bordered grid below the text; a two-row table adds six lines: top
    ''' border, header, separator, two rows and bottom border.
    ''' </summary>
    Public Shared Sub LogDebugTable(ByVal [text] As String, ByVal table As System.Data.DataTable)
        Dim lines As List(Of String) = FormatDataTable(table)
        ' Typing Nothing as the dictionary selects the constructor without an Exception parameter;
        ' an untyped Nothing would fit both the dictionary and the Exception overload, and the
        ' call would not resolve.
        DispatchLog(New LogEntry(LogLevel.Debug, [text] & vbCrLf & String.Join(vbCrLf, lines), DirectCast(Nothing, Dictionary(Of String, String))))
    End Sub

    Public Shared Sub LogDebugTable(ByVal tag As String, ByVal [text] As String, ByVal table As System.Data.DataTable)
        Dim lines As List(Of String) = FormatDataTable(table)
        DispatchLog(New LogEntry(tag, LogLevel.Debug, [text] & vbCrLf & String.Join(vbCrLf, lines), DirectCast(Nothing, Dictionary(Of String, String))))
    End Sub

    ''' <summary>
    ''' Columns come from the public instance properties of T, the declared element type, so
    ''' properties that exist only on a derived runtime type are not shown.
    ''' </summary>
    Public Shared Sub LogDebugModel(Of T)(ByVal [text] As String, ByVal source As IEnumerable(Of T))
        Dim lines As List(Of String) = FormatDataModel(source)
        DispatchLog(New LogEntry(LogLevel.Debug, [text] & vbCrLf & String.Join(vbCrLf, lines), DirectCast(Nothing, Dictionary(Of String, String))))
    End Sub

    Public Shared Sub LogDebugModel(Of T)(ByVal tag As String, ByVal [text] As String, ByVal source As IEnumerable(Of T))
        Dim lines As List(Of String) = FormatDataModel(source)
        DispatchLog(New LogEntry(tag, LogLevel.Debug, [text] & vbCrLf & String.Join(vbCrLf, lines), DirectCast(Nothing, Dictionary(Of String, String))))
    End Sub

    Public Shared Sub LogDebugHexDump(ByVal [text] As String, ByVal data() As Byte)
        Dim lines As List(Of String) = FormatHexDump(data)
        DispatchLog(New LogEntry(LogLevel.Debug, [text] & vbCrLf & String.Join(vbCrLf, lines), DirectCast(Nothing, Dictionary(Of String, String))))
    End Sub

    Public Shared Sub LogDebugHexDump(ByVal tag As String, ByVal [text] As String, ByVal data() As Byte)
        Dim lines As List(Of String) = FormatHexDump(data)
        DispatchLog(New LogEntry(tag, LogLevel.Debug, [text] & vbCrLf & String.Join(vbCrLf, lines), DirectCast(Nothing, Dictionary(Of String, String))))
    End Sub

    Public Shared Sub LogDebug(ByVal [text] As String)
        DispatchLog(New LogEntry(LogLevel.Debug, [text], DirectCast(Nothing, Dictionary(Of String, String))))
    End Sub

    ''' <summary>
    ''' A Nothing or empty tag behaves like the untagged overload, because LogEntry turns Nothing
    ''' into an empty string and DispatchLog treats empty as untagged.
    ''' </summary>
    Public Shared Sub LogDebug(ByVal tag As String, ByVal [text] As String)
        DispatchLog(New LogEntry(tag, LogLevel.Debug, [text], DirectCast(Nothing, Dictionary(Of String, String))))
    End Sub

    Public Shared Sub LogDebug(ByVal [text] As String, ByVal customProperties As Dictionary(Of String, String))
        DispatchLog(New LogEntry(LogLevel.Debug, [text], customProperties))
    End Sub

    Public Shared Sub LogDebug(ByVal tag As String, ByVal [text] As String, ByVal customProperties As Dictionary(Of String, String))
        DispatchLog(New LogEntry(tag, LogLevel.Debug, [text], customProperties))
    End Sub

    Public Shared Sub LogInfo(ByVal [text] As String)
        DispatchLog(New LogEntry(LogLevel.Info, [text], DirectCast(Nothing, Dictionary(Of String, String))))
    End Sub

    Public Shared Sub LogInfo(ByVal tag As String, ByVal [text] As String)
        DispatchLog(New LogEntry(tag, LogLevel.Info, [text], DirectCast(Nothing, Dictionary(Of String, String))))
    End Sub

    Public Shared Sub LogInfo(ByVal [text] As String, ByVal customProperties As Dictionary(Of String, String))
        DispatchLog(New LogEntry(LogLevel.Info, [text], customProperties))
    End Sub

    Public Shared Sub LogInfo(ByVal tag As String, ByVal [text] As String, ByVal customProperties As Dictionary(Of String, String))
        DispatchLog(New LogEntry(tag, LogLevel.Info, [text], customProperties))
    End Sub

    Public Shared Sub LogWarning(ByVal [text] As String)
        DispatchLog(New LogEntry(LogLevel.Warning, [text], DirectCast(Nothing, Dictionary(Of String, String))))
    End Sub

    Public Shared Sub LogWarning(ByVal tag As String, ByVal [text] As String)
        DispatchLog(New LogEntry(tag, LogLevel.Warning, [text], DirectCast(Nothing, Dictionary(Of String, String))))
    End Sub

    Public Shared Sub LogWarning(ByVal [text] As String, ByVal customProperties As Dictionary(Of String, String))
        DispatchLog(New LogEntry(LogLevel.Warning, [text], customProperties))
    End Sub

    Public Shared Sub LogWarning(ByVal tag As String, ByVal [text] As String, ByVal customProperties As Dictionary(Of String, String))
        DispatchLog(New LogEntry(tag, LogLevel.Warning, [text], customProperties))
    End Sub

    Public Shared Sub LogError(ByVal [text] As String)
        DispatchLog(New LogEntry(LogLevel.Error, [text], DirectCast(Nothing, Dictionary(Of String, String))))
    End Sub

    Public Shared Sub LogError(ByVal tag As String, ByVal [text] As String)
        DispatchLog(New LogEntry(tag, LogLevel.Error, [text], DirectCast(Nothing, Dictionary(Of String, String))))
    End Sub

    Public Shared Sub LogError(ByVal [text] As String, ByVal ex As Exception)
        ' Here the Exception argument already selects the constructor that records it, so a plain
        ' Nothing for the properties is unambiguous.
        DispatchLog(New LogEntry(LogLevel.Error, [text], ex, Nothing))
    End Sub

    Public Shared Sub LogError(ByVal tag As String, ByVal [text] As String, ByVal ex As Exception)
        DispatchLog(New LogEntry(tag, LogLevel.Error, [text], ex, Nothing))
    End Sub

    Public Shared Sub LogError(ByVal [text] As String, ByVal customProperties As Dictionary(Of String, String))
        DispatchLog(New LogEntry(LogLevel.Error, [text], customProperties))
    End Sub

    Public Shared Sub LogError(ByVal tag As String, ByVal [text] As String, ByVal customProperties As Dictionary(Of String, String))
        DispatchLog(New LogEntry(tag, LogLevel.Error, [text], customProperties))
    End Sub

    Public Shared Sub LogError(ByVal [text] As String, ByVal ex As Exception, ByVal customProperties As Dictionary(Of String, String))
        DispatchLog(New LogEntry(LogLevel.Error, [text], ex, customProperties))
    End Sub

    Public Shared Sub LogError(ByVal tag As String, ByVal [text] As String, ByVal ex As Exception, ByVal customProperties As Dictionary(Of String, String))
        DispatchLog(New LogEntry(tag, LogLevel.Error, [text], ex, customProperties))
    End Sub

    Public Shared Sub LogFatal(ByVal [text] As String)
        DispatchLog(New LogEntry(LogLevel.Fatal, [text], DirectCast(Nothing, Dictionary(Of String, String))))
    End Sub

    Public Shared Sub LogFatal(ByVal tag As String, ByVal [text] As String)
        DispatchLog(New LogEntry(tag, LogLevel.Fatal, [text], DirectCast(Nothing, Dictionary(Of String, String))))
    End Sub

    Public Shared Sub LogFatal(ByVal [text] As String, ByVal ex As Exception)
        DispatchLog(New LogEntry(LogLevel.Fatal, [text], ex, Nothing))
    End Sub

    Public Shared Sub LogFatal(ByVal tag As String, ByVal [text] As String, ByVal ex As Exception)
        DispatchLog(New LogEntry(tag, LogLevel.Fatal, [text], ex, Nothing))
    End Sub

    Public Shared Sub LogFatal(ByVal [text] As String, ByVal customProperties As Dictionary(Of String, String))
        DispatchLog(New LogEntry(LogLevel.Fatal, [text], customProperties))
    End Sub

    Public Shared Sub LogFatal(ByVal tag As String, ByVal [text] As String, ByVal customProperties As Dictionary(Of String, String))
        DispatchLog(New LogEntry(tag, LogLevel.Fatal, [text], customProperties))
    End Sub

    Public Shared Sub LogFatal(ByVal [text] As String, ByVal ex As Exception, ByVal customProperties As Dictionary(Of String, String))
        DispatchLog(New LogEntry(LogLevel.Fatal, [text], ex, customProperties))
    End Sub

    Public Shared Sub LogFatal(ByVal tag As String, ByVal [text] As String, ByVal ex As Exception, ByVal customProperties As Dictionary(Of String, String))
        DispatchLog(New LogEntry(tag, LogLevel.Fatal, [text], ex, customProperties))
    End Sub

    ''' <summary>
    ''' WriteLog runs inside the lock, so a slow listener delays every other thread that logs or
    ''' changes the listener list.
    ''' </summary>
    Private Shared Sub DispatchLog(ByVal entry As LogEntry)
        SyncLock _syncRoot
            ' Listeners are visited in registration order; calling AddListener or RemoveListener
            ' from inside WriteLog on the same thread re-enters the lock, because Monitor is
            ' reentrant, and changes the list during enumeration, which makes For Each throw.
            For Each listener As ILogListener In _listeners
                If String.IsNullOrEmpty(entry.Tag) Then
                    ' if there's no tag, we use the default minimum log level
                    If listener.MinLogLevel <= entry.Level Then
                        listener.WriteLog(entry)
                    End If
                Else
                    ' if there's a tag, find out the minimum log level for this tag on this listener
                    If listener.LogLevelForTag(entry.Tag) <= entry.Level Then
                        ' if the listener's minimum log level for a certain tag
                        ' is less or equal than the log level of the log entry,
                        ' we send the log to the listener
                        listener.WriteLog(entry)
                    End If
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Builds one string row per item in enumeration order, with one cell per property in the order
    ''' GetProperties returns them, then passes header and rows to FormatTabular.
    ''' </summary>
    Private Shared Function FormatDataModel(Of T)(ByVal source As IEnumerable(Of T)) As List(Of String)
        Dim header As New List(Of String)()
        Dim rows As New List(Of String())()

        Dim properties As PropertyInfo() = GetType(T).GetProperties(BindingFlags.Instance Or BindingFlags.Public)
        Dim column = 0, value As Object
        For Each prop In properties
            Call header.Add(prop.Name)
        Next

        For Each row As T In source
            ' Sized from the property count, so every row matches the header length, as
            ' FormatTabular requires.
            Dim newRow(properties.Length - 1) As String

            column = 0
            For Each prop In properties
                value = prop.GetValue(row)
                ' A Nothing value, including a Nullable with no value, prints as (dbnull), the
                ' same marker FormatDataTable uses for database nulls.
                If value Is Nothing Then
                    newRow(column) = "(dbnull)"
                Else
                    ' CR, LF and tab become dots so each cell stays on one line and the padding
                    ' keeps columns aligned; "a" & vbCrLf & "b" prints as a..b.
                    newRow(column) = value.ToString().Replace(vbCr, ".").Replace(vbLf, ".").Replace(vbTab, ".")
                End If
                column += 1
            Next

            Call rows.Add(newRow)
        Next

        Return FormatTabular(header.ToArray(), rows)
    End Function

    Private Shared Function FormatDataTable(ByVal table As System.Data.DataTable) As List(Of String)
        ' Header and every row are sized from Columns.Count, keeping all arrays the same length
        ' for FormatTabular.
        Dim header(table.Columns.Count - 1) As String
        Dim rows As New List(Of String())()

        For i As Integer = 0 To table.Columns.Count - 1
            header(i) = table.Columns(i).ColumnName
        Next

        ' Deleted and Detached rows are skipped because a Deleted row's current values cannot be
        ' read; the remaining rows keep table order.
        For Each row As System.Data.DataRow In (From r As System.Data.DataRow In table.Rows Where r.RowState <> System.Data.DataRowState.Detached AndAlso r.RowState <> System.Data.DataRowState.Deleted Select r)
            Dim newRow(table.Columns.Count - 1) As String

            For i As Integer = 0 To table.Columns.Count - 1
                If row.IsNull(i) Then
                    newRow(i) = "(dbnull)"
                Else
                    ' Only CR and LF are replaced here; tabs stay as they are, unlike in
                    ' FormatDataModel.
                    newRow(i) = row(i).ToString().Replace(vbCr, ".").Replace(vbLf, ".")
                End If
            Next

            rows.Add(newRow)
        Next

        Return FormatTabular(header, rows)
    End Function

    ''' <summary>
    ''' Emits 16 bytes per line: a six-digit hex offset, the bytes as two-digit hex, then the same
    ''' bytes as characters. Twenty bytes give a line at 000000 holding 16 bytes and a line at
    ''' 000010 holding 4. Empty input gives no lines, leaving only the message plus a trailing line
    ''' break.
    ''' </summary>
    Private Shared Function FormatHexDump(ByVal data() As Byte) As List(Of String)
        Dim lines As New List(Of String)()

        Dim linePrefix As String = String.Empty
        Dim buffer As New StringBuilder(64)
        Dim bufferL As New StringBuilder(16)
        For i As Integer = 0 To data.Length - 1
            ' At each multiple of 16 the previous line is flushed before byte i starts a new one;
            ' at i = 0 both buffers are empty, so only the prefix is set.
            If (i And &HF) = &H0 Then
                If buffer.Length > 0 OrElse bufferL.Length > 0 Then
                    ' Each byte adds three characters, so a full hex part is 48 long; padding to
                    ' 48 aligns the character column on a short last line, e.g. 4 bytes use 12
                    ' characters and get 36 spaces.
                    lines.Add(linePrefix & ":" & buffer.ToString() & New String(" "c, 48 - buffer.Length) & " : " & bufferL.ToString())
                    buffer.Remove(0, buffer.Length)
                    bufferL.Remove(0, bufferL.Length)
                End If
                ' Offset of the line's first byte in uppercase hex, at least six digits: offset 16
                ' prints as 000010, and offsets from 16777216 upward take seven or more digits.
                linePrefix = i.ToString("X6")
            End If
            buffer.Append(" " + data(i).ToString("X2"))
            ' Bytes below 32 print as a dot; every other byte, including 127 and 128 to 255,
            ' prints as the char with the same code.
            If data(i) < 32 Then
                bufferL.Append(".")
            Else
                bufferL.Append(Convert.ToChar(data(i)))
            End If
        Next
        ' Writes the last 1 to 16 bytes, which the loop leaves buffered because no further
        ' multiple of 16 is reached.
        If buffer.Length > 0 OrElse bufferL.Length > 0 Then
            lines.Add(linePrefix & ":" & buffer.ToString() & New String(" "c, 48 - buffer.Length) & " : " & bufferL.ToString())
        End If

        Return lines
    End Function

    ''' <summary>
    ''' The header and every row must hold the same number of cells, since each column index up to
    ''' the larger count is read from all of them.
    ''' </summary>
    Private Shared Function FormatTabular(ByVal header() As String, ByVal rows As List(Of String())) As List(Of String)
        ' rows.Max would throw on an empty list, so with no rows the header alone sets the column
        ' count.
        Dim columns As Integer = If((rows.Count > 0), Math.Max(header.Length, rows.Max(Function(s) s.Length)), header.Length)
        Dim sizes(columns - 1) As Integer

        Dim buffer As New StringBuilder()
        Dim lines As New List(Of String)()

        ' start with header lengths
        For x As Integer = 0 To columns - 1
            ' Each width ends as the longest of the header name and every cell in that column.
            sizes(x) = header(x).Length
        Next
        ' update maximum length from data values
        For Each row As String() In rows
            For x As Integer = 0 To columns - 1
                If row(x).Length > sizes(x) Then
                    sizes(x) = row(x).Length
                End If
            Next
        Next

        ' Header {Id, Name} with one row {7, abc} gives widths 2 and 4 and the lines
        ' +----+------+, | Id | Name |, +----+------+, | 7  | abc  |, +----+------+.
        buffer.Append("+-")
        For x As Integer = 0 To columns - 1
            If x > 0 Then
                buffer.Append("-+-")
            End If
            buffer.Append(New String("-", sizes(x)))
        Next
        buffer.Append("-+")
        lines.Add(buffer.ToString())
        ' The one buffer is cleared after each line and reused for the next.
        buffer.Remove(0, buffer.Length)

        buffer.Append("| ")
        For x As Integer = 0 To columns - 1
            If x > 0 Then
                buffer.Append(" | ")
            End If
            buffer.Append(header(x) & New String(" "c, sizes(x) - header(x).Length))
        Next
        buffer.Append(" |")
        lines.Add(buffer.ToString())
        buffer.Remove(0, buffer.Length)

        buffer.Append("+-")
        For x As Integer = 0 To columns - 1
            If x > 0 Then
                buffer.Append("-+-")
            End If
            buffer.Append(New String("-", sizes(x)))
        Next
        buffer.Append("-+")
        lines.Add(buffer.ToString())
        buffer.Remove(0, buffer.Length)

        For Each row As String() In rows
            buffer.Append("| ")
            For x As Integer = 0 To columns - 1
                If x > 0 Then
                    buffer.Append(" | ")
                End If
                ' Cells are left-aligned and right-padded with spaces to the column width.
                buffer.Append(row(x) & New String(" "c, sizes(x) - row(x).Length))
            Next
            buffer.Append(" |")
            lines.Add(buffer.ToString())
            buffer.Remove(0, buffer.Length)
        Next

        ' The closing border is built the same way as the top one, so the box is closed even when
        ' there are no rows.
        buffer.Append("+-")
        For x As Integer = 0 To columns - 1
            If x > 0 Then
                buffer.Append("-+-")
            End If
            buffer.Append(New String("-", sizes(x)))
        Next
        buffer.Append("-+")
        lines.Add(buffer.ToString())
        buffer.Remove(0, buffer.Length)

        Return lines
    End Function

End Class
