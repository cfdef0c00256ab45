Option Explicit On
Option Strict On

''' <summary>
''' Interface for a cProject log listener.
'''
''' NOTE: Implementations should NOT throw exceptions.
''' </summary>
Public Interface ILogListener
	''' <summary>
	''' Get the minimum log level.
	''' </summary>
	ReadOnly Property MinLogLevel As LogLevel

	''' <summary>
	''' Get the minimum log level for a specified tag.
	'''
	''' Returns the <see cref="MinLogLevel"/> if the tag has no custom log level.
	''' </summary>
	Property LogLevelForTag(tag As String) As LogLevel

	''' <summary>
	''' Output a log entry.
	''' </summary>
	Sub WriteLog(entry As LogEntry)
End Interface
