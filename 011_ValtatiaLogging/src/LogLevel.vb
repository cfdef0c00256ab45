Option Explicit On
Option Strict On

''' <summary>
''' Log levels, from least granular (debug) to most granular (fatal).
''' </summary>
Public Enum LogLevel
	''' <summary>
	''' Declaration order sets the values Debug=0 through Fatal=4. Every name here is measured
	''' for the level column's width.
	''' </summary>
	Debug
	Info
	Warning
	[Error]
	Fatal
End Enum
