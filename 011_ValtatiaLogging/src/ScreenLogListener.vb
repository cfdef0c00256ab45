Option Explicit On
Option Strict On

''' <summary>
''' Listener for a screen log view.
''' </summary>
Public Class ScreenLogListener
	Inherits ScrollableControl
	Implements ILogListener


	Private WithEvents _drawing As New LogDrawing
	Private _LogLevel As Valtatia.Logging.LogLevel = Valtatia.Logging.LogLevel.Debug

	<ComponentModel.DefaultValue(GetType(Valtatia.Logging.LogLevel), "Debug")>
	<ComponentModel.Category("Data")>
	<ComponentModel.Description("Specifies the minimum log level to listen to.")>
	Public Property LogLevel() As Valtatia.Logging.LogLevel
		Get
			Return _LogLevel
		End Get
		Set(value As Valtatia.Logging.LogLevel)
			_LogLevel = value
		End Set
	End Property


#Region "Drawing relationships"
	<ComponentModel.Category("Appearance")>
	<ComponentModel.DefaultValue(6)>
	Public Property ColumnSpacing As Integer
		Get
			Return _drawing.ColumnSpacing
		End Get
		Set(value As Integer)
			_drawing.ColumnSpacing = value
		End Set
	End Property

	<ComponentModel.Category("Appearance")>
	<ComponentModel.DefaultValue(True)>
	Public Property ColumnTimestampShow As Boolean
		Get
			Return _drawing.ColumnTimestampShow
		End Get
		Set(value As Boolean)
			_drawing.ColumnTimestampShow = value
		End Set
	End Property

	<ComponentModel.Category("Appearance")>
	<ComponentModel.DefaultValue(False)>
	Public Property ColumnTagShow As Boolean
		Get
			Return _drawing.ColumnTagShow
		End Get
		Set(value As Boolean)
			_drawing.ColumnTagShow = value
		End Set
	End Property

	<ComponentModel.Category("Appearance")>
	<ComponentModel.DefaultValue(True)>
	Public Property ColumnLevelShow As Boolean
		Get
			Return _drawing.ColumnLevelShow
		End Get
		Set(value As Boolean)
			_drawing.ColumnLevelShow = value
		End Set
	End Property


	Public Overrides Property BackColor As Color
		Get
			' BackColor and Font are stored in the drawing object, not in the base control.
			Return _drawing.BackColor
		End Get
		Set(value As Color)
			_drawing.BackColor = value
		End Set
	End Property

	Public Overrides Property Font As Font
		Get
			Return _drawing.Font
		End Get
		Set(value As Font)
			_drawing.Font = value
		End Set
	End Property
#End Region


	''' <summary>
	''' Clears the control's log; for display purposes only.
	''' </summary>
	Public Sub ClearLog()
		_drawing.ClearLog()
	End Sub


#Region "Log listening"
	''' <summary>
	''' Current minimum log level.
	''' </summary>
	<ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
	<ComponentModel.Browsable(False)>
	Public ReadOnly Property MinLogLevel As LogLevel Implements ILogListener.MinLogLevel
		Get
			Return LogLevel
		End Get
	End Property

	''' <summary>
	'''	Tag-specific log levels.
	''' </summary>
	Private ReadOnly _tagLogLevels As New System.Collections.Concurrent.ConcurrentDictionary(Of String, LogLevel)

	''' <summary>
	''' Get the minimum log level for a specified tag.
	'''
	''' Returns the <see cref="MinLogLevel"/> if the tag has no custom log level.
	''' </summary>
	Public Property LogLevelForTag(tag As String) As LogLevel Implements ILogListener.LogLevelForTag
		Get
			Dim value As LogLevel
			' A tag with no custom level falls back to MinLogLevel. The concurrent dictionary
			' lets WriteLog callers on other threads read it while the UI changes it. A
			' Nothing tag throws ArgumentNullException.
			If Not _tagLogLevels.TryGetValue(tag, value) Then
				value = MinLogLevel
			End If
			Return value
		End Get
		Set(value As LogLevel)
			_tagLogLevels(tag) = value
		End Set
	End Property

	''' <summary>
	''' Output a log entry.
	''' </summary>
	Public Sub WriteLog(entry As LogEntry) Implements ILogListener.WriteLog
		_drawing.WriteLog(entry)
	End Sub
#End Region


#Region "Main paint routines"
	''' <summary>
	''' Setup the backbuffer and such when the window is created.
	''' </summary>
	Protected Overrides Sub OnHandleCreated(e As EventArgs)
		MyBase.OnHandleCreated(e)

		' The buffer must match the client size; RecreateBackBuffer also schedules a full
		' redraw.
		_drawing.RecreateBackBuffer(Me.ClientSize)

		' Registration follows the handle's lifetime. A recreated handle registers again, and
		' OnHandleDestroyed removes the listener.
		Log.AddListener(Me)
	End Sub

	''' <summary>
	''' Removes log listener when the handle of this control gets destroyed.
	''' </summary>
	Protected Overrides Sub OnHandleDestroyed(e As EventArgs)
		Log.RemoveListener(Me)

		MyBase.OnHandleDestroyed(e)
	End Sub

	''' <summary>
	''' Recreate our backbuffer when the window is resized.
	''' </summary>
	Protected Overrides Sub OnResize(e As EventArgs)
		MyBase.OnResize(e)

		_drawing.RecreateBackBuffer(Me.ClientSize)
	End Sub

	''' <summary>
	''' Bypass the standard background-painting routine; we don't care about preserving anything no standard clearing feature because we paint everything in a backbuffer and swap the finished image over to the control.
	''' </summary>
	Protected Overrides Sub OnPaintBackground(pevent As PaintEventArgs)
	End Sub

	''' <summary>
	''' Override the painting routine to redraw something from the back buffer.
	''' </summary>
	Protected Overrides Sub OnPaint(e As PaintEventArgs)
		' AutoScrollPosition.Y is zero or negative, which is what LogDrawing's row
		' skipping expects.
		_drawing.Render(e.Graphics, Me.AutoScrollPosition.Y)
	End Sub

	''' <summary>
	''' Repaint the display whenever the class says so.
	''' </summary>
	Private Sub _drawing_Invalidated(sender As Object, e As EventArgs) Handles _drawing.Invalidated
		' Set autoscroll before invalidating
		Me.AutoScrollMinSize = New Size(0, Me.Font.Height * _drawing.LogSize)
		' Scrolls to the newest entry on every change. For example, font height 15, 100
		' entries and a 300 px client give a 1500 px scroll range with the position at 1200.
		' Me.Font is the drawing font, so the row height matches the rendered rows.
		Me.AutoScrollPosition = New Point(0, Me.Font.Height * _drawing.LogSize - Me.ClientSize.Height)

		Me.Invalidate()
	End Sub
#End Region
End Class
