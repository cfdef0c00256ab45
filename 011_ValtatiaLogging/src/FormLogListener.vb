Option Explicit On
Option Strict On

''' <summary>
''' Listener for an on-screen log view.
''' </summary>
Public Class FormLogListener
	Implements ILogListener


	''' <summary>
	''' Raised from the log display thread when the form closes.
	''' </summary>
	Public Event Closed As EventHandler

	Private WithEvents _displayForm As frmFormLogDisplay
	Private _logThread As Threading.Thread


	''' <summary>
	''' True if the log form is visible, false if not.
	''' </summary>
	Public ReadOnly Property IsVisible As Boolean
		Get
			SyncLock Me
				Return _logThread IsNot Nothing
			End SyncLock
		End Get
	End Property


	''' <summary>
	''' Get the minimum log level.
	''' </summary>
	Public ReadOnly Property MinLogLevel As LogLevel Implements ILogListener.MinLogLevel
		Get
			' This listener accepts every level, and LogLevelForTag ignores the values it is
			' given.
			Return Logging.LogLevel.Debug
		End Get
	End Property

	''' <summary>
	''' Get the minimum log level for a specified tag.
	'''
	''' Returns the <see cref="MinLogLevel"/> if the tag has no custom log level.
	''' </summary>
	Public Property LogLevelForTag(tag As String) As LogLevel Implements ILogListener.LogLevelForTag
		Get
			Return Logging.LogLevel.Debug
		End Get
		Set(value As LogLevel)
		End Set
	End Property


	''' <summary>
	''' Output a log entry.
	''' </summary>
	Public Sub WriteLog(entry As LogEntry) Implements ILogListener.WriteLog
		' Entries are forwarded only after the form exists and reports FormReady. Entries that
		' arrive earlier are dropped. BeginInvoke moves the work onto the form's own thread.
		SyncLock Me
			If _displayForm?.FormReady Then
				_displayForm.BeginInvoke(Sub()
					                         ' Search for the form; maybe it was closed while we were asking...
					                         _displayForm?.OnLogEntry(entry)
				                         End Sub)
			End If
		End SyncLock
	End Sub


	''' <summary>
	''' Shows the log form.
	''' </summary>
	Public Sub Show()
		SyncLock Me
			If _logThread Is Nothing Then
				' The form runs its own message loop on a background thread, so it does not
				' keep the process alive.
				_logThread = New Threading.Thread(AddressOf LogDisplayThread)
				_logThread.IsBackground = True
				_logThread.Name = "Log display thread"
				_logThread.Start()
			End If
		End SyncLock
	End Sub

	''' <summary>
	''' Hides the log form if the form is being displayed.
	''' </summary>
	Public Sub Hide()
		If _logThread Is Nothing Then
			Return
		End If

		SyncLock Me
			If _displayForm Is Nothing OrElse Not _displayForm.IsHandleCreated Then
				Return
			End If
			_displayForm.BeginInvoke(Sub()
				                         _displayForm?.Close()
			                         End Sub)
		End SyncLock
	End Sub


	''' <summary>
	''' Main logging thread; creates a form and pumps.
	''' </summary>
	Private Sub LogDisplayThread()
		Try

			SyncLock Me
				_displayForm = New frmFormLogDisplay()
			End SyncLock

			' Pump away so we don't need to use Form.Show() (and orphaned threads) to show this form
			Try
				' Blocks until the form closes. Any failure is swallowed and the thread ends.
				Application.Run(_displayForm)
			Catch
			End Try

		Catch
		End Try
	End Sub

	Private Sub _displayForm_Closed(sender As Object, e As EventArgs) Handles _displayForm.Closed
		SyncLock Me
			' Clearing both fields makes IsVisible false and allows Show to start a fresh
			' thread.
			_displayForm = Nothing
			_logThread = Nothing
		End SyncLock

		' Broadcast this

		RaiseEvent Closed(Me, EventArgs.Empty)
	End Sub
End Class
