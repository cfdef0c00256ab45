' Records one log event whose properties are set only by its constructors. Each constructor stamps
' local time, the managed thread id and the calling method, then stores the level, text, tag,
' exception and custom properties it receives. The calling method is found by walking the stack
' past every frame whose method is declared in the assembly that declares LogEntry.
Imports System.Diagnostics
Imports System.Reflection
Imports System.Threading

Public Class LogEntry

    Public Sub New(ByVal logLevel As LogLevel, ByVal logText As String, Optional ByVal logCustomProperties As Dictionary(Of String, String) = Nothing)
        Dim caller As MethodBase
        ' A failure inside GetCaller is caught and recorded as <unknown> rather than escaping from
        ' the constructor.
        Try
            caller = Me.GetCaller()
        Catch
            caller = Nothing
        End Try
        ' DateTime.Now is local time, so Timestamp follows the machine's time zone and
        ' daylight-saving changes.
        _Timestamp = System.DateTime.Now
        _Tag = String.Empty
        _Level = logLevel
        _ThreadID = Thread.CurrentThread.ManagedThreadId
        If caller IsNot Nothing Then
            ' Source reads as the simple type name, a dot, then the method name, e.g.
            ' OrderService.Save.
            _Source = caller.ReflectedType.Name & "." & caller.Name
        Else
            _Source = "<unknown>"
        End If
        _Text = logText
        _Exception = Nothing
        ' The dictionary reference is stored as is, so later changes the caller makes to it show
        ' up in this entry.
        _CustomProperties = logCustomProperties
    End Sub

    Public Sub New(ByVal logLevel As LogLevel, ByVal logText As String, ByVal ex As Exception, Optional ByVal logCustomProperties As Dictionary(Of String, String) = Nothing)
        Dim caller As MethodBase
        Try
            caller = Me.GetCaller()
        Catch
            caller = Nothing
        End Try
        _Timestamp = System.DateTime.Now
        _Tag = String.Empty
        _Level = logLevel
        _ThreadID = Thread.CurrentThread.ManagedThreadId
        If caller IsNot Nothing Then
            _Source = caller.ReflectedType.Name & "." & caller.Name
        Else
            _Source = "<unknown>"
        End If
        _Text = logText
        _Exception = ex
        _CustomProperties = logCustomProperties
    End Sub

    Public Sub New(ByVal logTag As String, ByVal logLevel As LogLevel, ByVal logText As String, Optional ByVal logCustomProperties As Dictionary(Of String, String) = Nothing)
        Dim caller As MethodBase
        Try
            caller = Me.GetCaller()
        Catch
            caller = Nothing
        End Try
        _Timestamp = System.DateTime.Now
        ' Nothing becomes an empty tag, which DispatchLog treats as untagged.
        _Tag = If(logTag, String.Empty)
        _Level = logLevel
        _ThreadID = Thread.CurrentThread.ManagedThreadId
        If caller IsNot Nothing Then
            _Source = caller.ReflectedType.Name & "." & caller.Name
        Else
            _Source = "<unknown>"
        End If
        _Text = logText
        _Exception = Nothing
        _CustomProperties = logCustomProperties
    End Sub

    Public Sub New(ByVal logTag As String, ByVal logLevel As LogLevel, ByVal logText As String, ByVal ex As Exception, Optional ByVal logCustomProperties As Dictionary(Of String, String) = Nothing)
        Dim caller As MethodBase
        Try
            caller = Me.GetCaller()
        Catch
            caller = Nothing
        End Try
        _Timestamp = System.DateTime.Now
        _Tag = If(logTag, String.Empty)
        _Level = logLevel
        _ThreadID = Thread.CurrentThread.ManagedThreadId
        If caller IsNot Nothing Then
            _Source = caller.ReflectedType.Name & "." & caller.Name
        Else
            _Source = "<unknown>"
        End If
        _Text = logText
        _Exception = ex
        _CustomProperties = logCustomProperties
    End Sub

    Private Function GetCaller() As MethodBase
        Dim stack As New StackTrace()
        Dim frame As StackFrame
        Dim caller As MethodBase

        ' Get the current executing assembly.
        Dim currentAssembly As Assembly = GetType(LogEntry).Assembly
        caller = Nothing
        For x As Integer = 0 To stack.FrameCount - 1
            frame = stack.GetFrame(x)
            ' The first frame declared outside this assembly wins; a method with no declaring type
            ' makes this line throw, which the constructors record as <unknown>.
            If frame.GetMethod().DeclaringType.Assembly IsNot currentAssembly Then
                caller = frame.GetMethod()
                Exit For
            End If
        Next x
        ' Nothing when every frame belongs to this assembly, which also yields <unknown>.
        Return caller
    End Function

    Public ReadOnly Property Timestamp As System.DateTime

    Public ReadOnly Property Tag As String

    Public ReadOnly Property Level As LogLevel

    Public ReadOnly Property ThreadID As Integer

    Public ReadOnly Property Source As String

    Public ReadOnly Property Text As String

    Public ReadOnly Property Exception As Exception

    Public ReadOnly Property CustomProperties As Dictionary(Of String, String)

End Class
