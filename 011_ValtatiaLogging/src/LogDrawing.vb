Option Explicit On
Option Strict On

Imports System.Threading

''' <summary>
''' Keeps the most recent log entries and paints them into an off-screen bitmap. All shared
''' state is read and written under the _logCache lock. Redraw requests are sent as Invalidated
''' events through the SynchronizationContext captured at construction.
''' </summary>
Class LogDrawing
	''' <summary>
	''' Maximum number of entries to keep in the internal log cache.
	''' </summary>
	Private Const MAX_LOG_ENTRIES As Integer = 2000

	''' <summary>
	''' Maximum number of entries whose values we save when new data is to be printed.
	''' </summary>
	Private Const MAX_NEW_LOG_ENTRIES As Integer = 1000

	''' <summary>
	''' By default, leave this at false as it causes strange paint effects.
	''' </summary>
	Private Const DRAW_BORDER As Boolean = False

	Public Event Invalidated As EventHandler

	''' <summary>
	''' Background color. Setting it invalidates the control.
	''' Access requires locking the cache (this is a weird architecture).
	''' </summary>
	Private _backColor As Color = SystemColors.Control
	Public Property BackColor As Color
		Get
			SyncLock _logCache
				Return _backColor
			End SyncLock
		End Get
		Set(value As Color)
			SetValueAndInvalidate(_backColor, value)
		End Set
	End Property

	''' <summary>
	''' Control font. Setting it invalidates the control.
	''' Access requires locking the cache (this is a weird architecture).
	''' </summary>
	Private _font As Font = SystemFonts.DefaultFont
	Public Property Font As Font
		Get
			SyncLock _logCache
				Return _font
			End SyncLock
		End Get
		Set(value As Font)
			' Column widths were measured with the old font, so every column, and the tag of
			' every cached entry, is measured again at the next redraw.
			SyncLock _logCache
				_columnTimestampWidth = 0
				_columnTagWidth = 0
				_columnLogLevelWidth = 0
				_columnTimestampWidthSet = False
				_columnLogLevelWidthSet = False
				_newLogs.Clear()
				_newLogs.AddRange(_logCache)
				SetValueAndInvalidate(_font, value)
			End SyncLock
		End Set
	End Property

	''' <summary>
	''' Spacing between columns. Setting it invalidates the control.
	''' Access requires locking the cache (this is a weird architecture).
	''' </summary>
	Private _columnSpacing As Integer = 6
	Public Property ColumnSpacing As Integer
		Get
			SyncLock _logCache
				Return _columnSpacing
			End SyncLock
		End Get
		Set(value As Integer)
			SetValueAndInvalidate(_columnSpacing, value)
		End Set
	End Property

	''' <summary>
	''' Show the Timestamp column. Setting it invalidates the control.
	''' Access requires locking the cache (this is a weird architecture).
	''' </summary>
	Private _columnTimestampShow As Boolean = True
	Public Property ColumnTimestampShow As Boolean
		Get
			SyncLock _logCache
				Return _columnTimestampShow
			End SyncLock
		End Get
		Set(value As Boolean)
			SetValueAndInvalidate(_columnTimestampShow, value)
		End Set
	End Property

	''' <summary>
	''' Show the Tag column. Setting it invalidates the control.
	''' Access requires locking the cache (this is a weird architecture).
	''' </summary>
	Private _columnTagShow As Boolean = False
	Public Property ColumnTagShow As Boolean
		Get
			SyncLock _logCache
				Return _columnTagShow
			End SyncLock
		End Get
		Set(value As Boolean)
			SetValueAndInvalidate(_columnTagShow, value)
		End Set
	End Property

	''' <summary>
	''' Show the Level column. Setting it invalidates the control.
	''' Access requires locking the cache (this is a weird architecture).
	''' </summary>
	Private _columnLevelShow As Boolean = True
	Public Property ColumnLevelShow As Boolean
		Get
			SyncLock _logCache
				Return _columnLevelShow
			End SyncLock
		End Get
		Set(value As Boolean)
			SetValueAndInvalidate(_columnLevelShow, value)
		End Set
	End Property

	''' <summary>
	''' Number of entries currently in the log cache.
	''' </summary>
	Public ReadOnly Property LogSize As Integer
		Get
			Return _logCache.Count
		End Get
	End Property

	''' <summary>
	''' The cache of log entries, of maximum size MAX_LOG_ENTRIES (order by arrival time: early+old first, late+new last).
	''' This control is meant to interact with it only WHILE LOCKING IT (weird architecture...).
	''' </summary>
	Private ReadOnly _logCache As New LinkedList(Of LogEntry)

	''' <summary>
	''' The circular buffer containing the last MAX_NEW_LOG_ENTRIES log entries to be examined for newly-visible data.
	''' These lazy "new" entries are opportunistically examined when entries going into _logCache are pruned and discarded; this will distribute workload nicely.
	''' This list is not meant to interact with us ever, except when it's being cleared in the lock on ClearLog().
	''' This control is meant to interact with it only WHILE LOCKING _logCache (weird architecture...).
	''' </summary>
	Private ReadOnly _newLogs As New List(Of LogEntry)

	''' <summary>
	''' Synchronization context for this control (if in a UI thread). We'll need it to send events coming from a background thread to a UI thread.
	''' </summary>
	Private _syncContext As SynchronizationContext

	''' <summary>
	''' TRUE when the display must be completely redrawn until FALSE is set again.
	''' This typically happens when more data is available, or pagination happens, etc...
	''' This control is meant to interact with it only WHILE LOCKING _logCache (weird architecture...).
	''' </summary>
	Private _redraw As Boolean

	''' <summary>
	''' The backbuffer which is drawn onto in Render.
	''' </summary>
	Private _backBuffer As Bitmap


	''' <summary>
	''' Readonly constructor.
	''' </summary>
	Public Sub New()
		' Construct this on the UI thread; Invalidated is raised through the context captured
		' here.
		_syncContext = SynchronizationContext.Current
	End Sub


	Public Sub WriteLog(leEntry As LogEntry)
		Try
			' Any exception here, including one from Invalidate, is swallowed so that writing
			' a log entry never throws back into the caller.
			SyncLock _logCache
				_logCache.AddLast(leEntry)
				_newLogs.Add(leEntry)

				' Thread is busy adding stuff to the cache; ensure a redrawn is imminent
				_redraw = True

				' Prune log cache to the needed size
				While _logCache.Count > MAX_LOG_ENTRIES
					_logCache.RemoveFirst()
				End While
				While _newLogs.Count > MAX_NEW_LOG_ENTRIES
					_newLogs.RemoveAt(0)
				End While

				Invalidate()
			End SyncLock

		Catch
		End Try
	End Sub

	Public Sub ClearLog()
		' Column widths are reset as well, so they can shrink to fit the entries logged after
		' the clear.
		SyncLock _logCache
			_logCache.Clear()
			_newLogs.Clear()
			_columnTimestampWidth = 0
			_columnTagWidth = 0
			_columnLogLevelWidth = 0
			_columnTimestampWidthSet = False
			_columnLogLevelWidthSet = False
			_redraw = True
			Invalidate()
		End SyncLock
	End Sub

	Public Sub RecreateBackBuffer(dimensions As Size)
		If _backBuffer IsNot Nothing Then
			_backBuffer.Dispose()
			_backBuffer = Nothing
		End If

		' A zero-sized client area, such as a minimized window, leaves no buffer. Render then
		' draws nothing until a later resize.
		If dimensions.Width > 0 AndAlso dimensions.Height > 0 Then
			_backBuffer = New Bitmap(dimensions.Width, dimensions.Height)
			_redraw = True
			Invalidate()
		End If
	End Sub

	Public Sub Render(canvas As Graphics, scrollPosY As Integer)
		If _backBuffer Is Nothing Then
			' Missing buffer, no way of redrawing
			Return
		End If

		If _redraw Then
			RedrawControl(scrollPosY)
		End If

		canvas.DrawImageUnscaled(_backBuffer, 0, 0)
	End Sub


	''' <summary>
	''' Stores the value into store and invalidates the control.
	''' </summary>
	Private Sub SetValueAndInvalidate(Of T)(ByRef store As T, value As T)
		' An equal value returns early without invalidating, so reassigning the same setting
		' costs no repaint.
		If Object.Equals(store, value) Then
			Return
		End If

		SyncLock _logCache
			store = value
		End SyncLock

		Invalidate()
	End Sub

	Private _ignoreInvalidate As Boolean
	Private Sub Invalidate()
		If _ignoreInvalidate Then
			Return
		End If

		_ignoreInvalidate = True
		' Coalesces requests. After one post is queued, later calls return until the callback
		' has run on the captured context and cleared the flag.
		_syncContext.Post(
			Sub(ignore As Object)
				_ignoreInvalidate = False
				RaiseEvent Invalidated(Me, EventArgs.Empty)
			End Sub,
			Nothing
		)
	End Sub

	''' <summary>
	''' Redraws the log entries onto the background buffer.
	''' </summary>
	Private Sub RedrawControl(intScrollPosY As Integer)
		SyncLock _logCache
			Dim drawRect As New Rectangle(0, 0, _backBuffer.Width, _backBuffer.Height)

			Using gxCanvas As Graphics = Graphics.FromImage(_backBuffer)
				Dim dpParameters As DrawParams = GetDrawParamsLocked(gxCanvas, intScrollPosY)
				If dpParameters Is Nothing Then
					gxCanvas.Clear(_backColor)
					Return
				End If

				' Clean up the new value
				gxCanvas.Clear(_backColor)

				' Draw parts now
				Dim intRowPosY = dpParameters.YStart
				Dim lnEntryNode = GetLogNodeLocked(dpParameters.LogStartIndex)
				For i = 0 To dpParameters.LogCount - 1
					' GetLogNodeLocked returns Nothing when the start index is at or past the
					' end of the cache, so no row is drawn.
					If lnEntryNode Is Nothing Then
						Exit Sub
					End If

					DrawLogEntry(gxCanvas, dpParameters, lnEntryNode.Value, drawRect.Left, intRowPosY, drawRect.Width)
					lnEntryNode = lnEntryNode.Next

					intRowPosY += dpParameters.LineHeight
				Next
			End Using
		End SyncLock
	End Sub


	''' <summary>
	''' Updates the display parameters to what's currently needed. Pulled at every such change.
	''' </summary>
	Private Class DrawParams
		Public ReadOnly LogStartIndex As Integer
		Public ReadOnly LogCount As Integer
		Public ReadOnly YStart As Integer
		Public ReadOnly LineHeight As Integer
		Public ReadOnly TimestampWidth As Integer
		Public ReadOnly TagWidth As Integer
		Public ReadOnly LogLevelWidth As Integer


		Public Sub New(
		 paramLogStartIndex As Integer,
		 paramCount As Integer,
		 paramYStart As Integer,
		 paramLineHeight As Integer,
		 paramTimestampWidth As Integer,
		 paramTagWidth As Integer,
		 paramLogLevelWidth As Integer)
			LogStartIndex = paramLogStartIndex
			LogCount = paramCount
			YStart = paramYStart
			LineHeight = paramLineHeight
			TimestampWidth = paramTimestampWidth
			TagWidth = paramTagWidth
			LogLevelWidth = paramLogLevelWidth
		End Sub
	End Class

	''' <summary>
	''' Width of the timestamp column (pixels), 0=yet unknown. Is loaded with minimum width if not yet computed.
	''' </summary>
	Private _columnTimestampWidthSet As Boolean
	Private _columnTimestampWidth As Integer
	Private _columnTagWidth As Integer
	Private _columnLogLevelWidthSet As Boolean
	Private _columnLogLevelWidth As Integer

	''' <summary>
	''' Retrieves the parameters for the next drawing.
	''' Returns NULL if nothing could be retrieved.
	''' </summary>
	''' <param name="canvas">Canvas onto which we're drawing.</param>
	Private Function GetDrawParamsLocked(canvas As Graphics, scrollPosY As Integer) As DrawParams
		Dim intLineHeight = _font.Height


		' If we have no entries, skip this routine and draw nothing (this is an exceptional condition so I will optimize the heck out of the below)
		If _logCache.Count = 0 Then
			Return Nothing
		End If


		' Figure out how many log entries we can draw, and which first one is in view
		Dim intVPEndPos = scrollPosY
		Dim intVPEndLog As Integer

		' Skips rows that are wholly above the viewport. scrollPosY is zero or negative.
		' Example: line height 15 and scrollPosY -40 give -40, -25, -10, so drawing starts at
		' entry 2 with y = -10 and that partly visible row is still shown.
		While (intVPEndPos <= -intLineHeight) And (intVPEndLog < _logCache.Count)
			intVPEndPos += intLineHeight
			intVPEndLog += 1
		End While

		Dim intTargetStartY = intVPEndPos
		Dim intElements As Integer

		Dim intLogIndex = intVPEndLog
		' Counts rows until one reaches the buffer bottom or the entries run out. Continuing
		' the example with a 100 px buffer: row tops are -10, 5, ... 95, which gives 8 rows.
		' The Do form always counts at least one row, even when the skip loop has passed every
		' entry.
		Do
			intVPEndPos += intLineHeight
			intElements += 1
			intLogIndex += 1

			If intVPEndPos >= _backBuffer.Height Then
				Exit Do
			End If
		Loop While intLogIndex < _logCache.Count


		' The timestamp width comes from a fixed template, and the level width comes from
		' every LogLevel name. Each is measured once until ClearLog resets it.
		If Not _columnTimestampWidthSet Then
			FitLogPart(canvas, "0000/00/00 00:00:00.000", _columnTimestampWidth)
			_columnTimestampWidthSet = True
		End If
		' The tag column only grows. It is measured only from entries added since the last
		' redraw, and then that list is emptied. Entries trimmed from _newLogs before a redraw
		' do not get their tags measured.
		For Each peEntry In _newLogs
			FitLogPart(canvas, peEntry.Tag, _columnTagWidth)
		Next
		_newLogs.Clear()

		If Not _columnLogLevelWidthSet Then
			For Each strLogLevel In System.Enum.GetNames(GetType(LogLevel))
				FitLogPart(canvas, strLogLevel, _columnLogLevelWidth)
			Next
			_columnLogLevelWidthSet = True
		End If

		Return New DrawParams(
		 intVPEndLog,
		 intElements,
		 intTargetStartY,
		 intLineHeight,
		 _columnTimestampWidth,
		 _columnTagWidth,
		 _columnLogLevelWidth
		)
	End Function

	''' <summary>
	''' Finds the first node with the given index in the log, then returns it.
	''' Returns NULL if nothing could be found.
	''' </summary>
	Private Function GetLogNodeLocked(index As Integer) As LinkedListNode(Of LogEntry)
		' Walks from the head, so the cost grows with the index.
		Dim lnCurrentEntry = _logCache.First
		Dim intCurrentIndex As Integer
		While lnCurrentEntry IsNot Nothing AndAlso intCurrentIndex < index
			lnCurrentEntry = lnCurrentEntry.Next
			intCurrentIndex += 1
		End While

		Return lnCurrentEntry
	End Function

	''' <summary>
	''' Draws a log entry to the graphics canvas.
	''' </summary>
	Private Sub DrawLogEntry(canvas As Graphics, params As DrawParams, entry As LogEntry, xPos As Integer, yPos As Integer, width As Integer)
		Dim logColor As Color

		' A level outside these five leaves logColor at its default Color value.
		Select Case entry.Level
			Case LogLevel.Debug
				logColor = Color.DarkGray
			Case LogLevel.Info
				logColor = Color.Black
			Case LogLevel.Warning
				logColor = Color.DarkOrange
			Case LogLevel.Error
				logColor = Color.DarkRed
			Case LogLevel.Fatal
				logColor = Color.Red
		End Select

		' Draw to the screen
		Dim strTimestamp As String = entry.Timestamp.ToString("yyyy/MM/dd HH:mm:ss.fff")
		Dim strTag As String = entry.Tag
		Dim strLogLevel As String = System.Enum.GetName(GetType(LogLevel), entry.Level)
		Dim strLogText As String
		If (entry.Exception IsNot Nothing) Then
			strLogText = String.Format("{0} - {1}: {2}", entry.Text, entry.Exception.GetType().Name, entry.Exception.Message)
		Else
			strLogText = entry.Text
		End If
		If entry.CustomProperties IsNot Nothing AndAlso entry.CustomProperties.Count > 0 Then
			Dim strCustomProperties As New System.Text.StringBuilder()
			For Each peProperty In entry.CustomProperties
				strCustomProperties.Append(String.Format("{0}:{1}, ", peProperty.Key, peProperty.Value))
			Next
			' Remove trailing comma and space
			strCustomProperties.Remove(strCustomProperties.Length - 2, 2)
			strLogText = strLogText & " " & strCustomProperties.ToString()
		End If

		Using brColor As New SolidBrush(logColor)
			' Each shown column takes its fixed width plus the spacing. Once x reaches the
			' right edge, the remaining parts are skipped. For example, a 150 px timestamp
			' with spacing 6 starts the next column at 156.
			If _columnTimestampShow AndAlso (Not DrawLogPart(canvas, brColor, xPos, yPos, width, strTimestamp, params.TimestampWidth, params.LineHeight)) Then
				Exit Sub
			End If
			If _columnTagShow AndAlso (Not DrawLogPart(canvas, brColor, xPos, yPos, width, strTag, params.TagWidth, params.LineHeight)) Then
				Exit Sub
			End If
			If _columnLevelShow AndAlso (Not DrawLogPart(canvas, brColor, xPos, yPos, width, strLogLevel, params.LogLevelWidth, params.LineHeight)) Then
				Exit Sub
			End If
			' Nothing means no fixed width, so the message takes whatever width remains and is
			' trimmed with an ellipsis.
			DrawLogPart(canvas, brColor, xPos, yPos, width, strLogText, Nothing, params.LineHeight)
		End Using
	End Sub

	''' <summary>
	''' Examines the "at most" width that needs to be drawn in the worst case for this string.
	''' </summary>
	Private Sub FitLogPart(canvas As Graphics, text As String, ByRef drawWidth As Integer)
		Dim strRealText As String = text
		' Measures no more than MAX_NEW_LOG_ENTRIES characters, which is the same cut
		' DrawLogPart applies when drawing.
		If strRealText.Length > MAX_NEW_LOG_ENTRIES Then
			strRealText = strRealText.Substring(0, MAX_NEW_LOG_ENTRIES)
		End If

		Using sfFit As New StringFormat(StringFormatFlags.FitBlackBox Or StringFormatFlags.NoWrap)
			Dim intLogTextWidth = CInt(Math.Ceiling(canvas.MeasureString(
			 strRealText,
			 _font,
			 New PointF(0.0F, 0.0F),
			 sfFit
			).Width))

			If intLogTextWidth > drawWidth Then
				drawWidth = intLogTextWidth
			End If
		End Using
	End Sub

	''' <summary>
	''' Draws ONE given part of a log entry to the graphics canvas, at the given X coordinate.
	''' If the piece fitted in the area, returns TRUE.
	''' Returns FALSE if the box could not be drawn in its entity, for whatever reason.
	''' </summary>
	Private Function DrawLogPart(canvas As Graphics, brush As Brush, ByRef xPos As Integer, yPos As Integer, maxWidth As Integer, text As String, drawWidth As Integer?, lineHeight As Integer) As Boolean
		Dim intWidthToDraw As Integer
		Dim stTrimming As StringTrimming
		If drawWidth.HasValue Then
			intWidthToDraw = drawWidth.Value
			stTrimming = StringTrimming.None
		Else
			intWidthToDraw = maxWidth - xPos
			stTrimming = StringTrimming.EllipsisPath
		End If

		Dim rect As New Rectangle(xPos, yPos, intWidthToDraw, lineHeight)

		Using sfFit As New StringFormat(StringFormatFlags.FitBlackBox Or StringFormatFlags.NoWrap)
			sfFit.Trimming = stTrimming
			If text.Length > MAX_NEW_LOG_ENTRIES Then
				canvas.DrawString(text.Substring(0, MAX_NEW_LOG_ENTRIES), _font, brush, rect, sfFit)
			Else
				canvas.DrawString(text, _font, brush, rect, sfFit)
			End If
		End Using

		' xPos is ByRef, so this advances the caller's position for the next column.
		xPos += intWidthToDraw + _columnSpacing
		Return xPos < maxWidth
	End Function
End Class
