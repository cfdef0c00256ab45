' Persists application settings as XML through XmlSerializer, either to a fixed file in the common
' application data folder or to a path the caller gives. The public fields and their initializers
' form the serialized state and its defaults. When a file is read, the serializer builds the
' object with the parameterless constructor, so any element missing from the file keeps its
' initializer value. Every save overload creates the target folder and overwrites the whole file,
' silently ignoring failures. Every load overload returns a fresh default instance when the file
' is absent or cannot be read, so callers always receive an object.
Imports System
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization

<Serializable()> _
Public Class clsSettings

#Region " Properties "

    ''' <summary>
    ''' Combines the common application data folder with Valtatia\Stocktake\AppSettings.xml; this is
    ''' the file used by the overloads that take no path.
    ''' </summary>
    Public Shared ReadOnly Property SettingsFile() As String
        Get
            Return Path.Combine( _
                    Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Valtatia\Stocktake"), _
                    "AppSettings.xml")
        End Get
    End Property

#End Region

#Region "SQL Server DB Connection"
    Public SQLServerName As String = ""
    Public SQLDBName As String = ""
    Public SQLUseWindowAuth As Boolean = True
    Public SQLUserName As String = ""
    Public SQLUserPass As String = ""
    Public SQLConnectionTimeOut As String = "30"


#End Region

#Region "Email Server Settings"
    Public SMTPHost As String = ""
    ''' <summary>
    ''' Kept as a string, the same form clsSMTPMail.SendMail takes for its port argument.
    ''' </summary>
    Public SMTPPort As String = "0"
    Public SMTPSSLRequired As Boolean = True
    Public SMTPSubject As String = ""
    Public SMTPFrom As String = ""
    Public SMTPTo As String = ""
    Public SMTPUser As String = ""
    Public SMTPPass As String = ""

#End Region

#Region "OPTIONAL"

    Public OPTSystemTrayMode As Boolean = False
    Public OPTUseExcel972003 As Boolean = False
    Public OPTEnableItemPicking As Boolean = False

#End Region

#Region "Sync Service"
    Public SyncServiceIntervalInSeconds As Integer = 5

    ''' <summary>
    ''' XmlSerializer writes enum values by member name, so renaming a member makes existing files
    ''' fail to load.
    ''' </summary>
    Public Enum SyncScheduleType
        Interval
        Schedule
    End Enum

    Public ScheduleEnabled As Boolean = False
    Public ScheduleType As SyncScheduleType = SyncScheduleType.Schedule
    Public LastSynced As String = "04/10/2013 08:10:20 AM"
    Public ScheduleTime As String = "11:00 PM"
    Public ScheduleIntervalInMinute As Integer = 30

#End Region

#Region " Methods "

    ''' <summary>
    ''' Saves this instance to the default file; a failure such as a denied write is swallowed, so
    ''' the caller cannot tell whether it succeeded.
    ''' </summary>
    Public Sub SaveSettings()
        Try
            Dim settFile As FileInfo = New FileInfo(SettingsFile)
            If Not settFile.Directory.Exists Then
                settFile.Directory.Create()
            End If
            ' FileMode.Create truncates an existing file, so a shorter document leaves no stale
            ' bytes from the previous one.
            Using fs As New FileStream(settFile.FullName, FileMode.Create)
                Dim s As New XmlSerializer(GetType(clsSettings))
                s.Serialize(fs, Me)
                fs.Flush()
                fs.Close()
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same as the instance version, but serializes the object passed in rather than Me.
    ''' </summary>
    Public Shared Sub SaveSettings(ByVal objSettings As clsSettings)
        Try
            Dim settFile As FileInfo = New FileInfo(SettingsFile)
            If Not settFile.Directory.Exists Then
                settFile.Directory.Create()
            End If
            Using fs As New FileStream(settFile.FullName, FileMode.Create)
                Dim s As New XmlSerializer(GetType(clsSettings))
                s.Serialize(fs, objSettings)
                fs.Flush()
                fs.Close()
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Writes to a caller-chosen path; a relative path is resolved against the current directory,
    ''' and its folder is created if missing.
    ''' </summary>
    Public Sub SaveSettings(ByVal strPath As String)
        Try
            Dim settFile As FileInfo = New FileInfo(strPath)
            If Not settFile.Directory.Exists Then
                settFile.Directory.Create()
            End If
            Using fs As New FileStream(settFile.FullName, FileMode.Create)
                Dim s As New XmlSerializer(GetType(clsSettings))
                s.Serialize(fs, Me)
                fs.Flush()
                fs.Close()
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Combines both variations: the given object is written to the given path.
    ''' </summary>
    Public Shared Sub SaveSettings(ByVal objSettings As clsSettings, ByVal strPath As String)
        Try
            Dim settFile As FileInfo = New FileInfo(strPath)
            If Not settFile.Directory.Exists Then
                settFile.Directory.Create()
            End If
            Using fs As New FileStream(settFile.FullName, FileMode.Create)
                Dim s As New XmlSerializer(GetType(clsSettings))
                s.Serialize(fs, objSettings)
                fs.Flush()
                fs.Close()
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Reads the default file; the folder is created here as a side effect even though only reading
    ''' happens.
    ''' </summary>
    Public Shared Function LoadSettings() As clsSettings
        Try
            Dim settFile As FileInfo = New FileInfo(SettingsFile)
            If Not settFile.Directory.Exists Then
                settFile.Directory.Create()
            End If

            If settFile.Exists Then
                Using fs As New FileStream(settFile.FullName, FileMode.Open, FileAccess.Read)
                    Dim s As New XmlSerializer(GetType(clsSettings))
                    ' Elements absent from the XML keep their field initializers, so a file
                    ' written before a field existed still loads with that field's default.
                    Dim obj As clsSettings = DirectCast(s.Deserialize(fs), clsSettings)
                    fs.Close()
                    Return obj
                End Using
            Else
                Return New clsSettings
            End If
        Catch ex As Exception
            ' A corrupt or unreadable file yields defaults and is left as it is; the next save
            ' replaces it.
            Return New clsSettings
        End Try
    End Function

    ''' <summary>
    ''' Same lookup against a caller-given path, with the same fallback to a default instance on a
    ''' missing file or any error.
    ''' </summary>
    Public Shared Function LoadSettings(ByVal strPath As String) As clsSettings
        Try
            Dim settFile As FileInfo = New FileInfo(strPath)
            If Not settFile.Directory.Exists Then
                settFile.Directory.Create()
            End If

            If settFile.Exists Then
                Using fs As New FileStream(settFile.FullName, FileMode.Open, FileAccess.Read)
                    Dim s As New XmlSerializer(GetType(clsSettings))
                    Dim obj As clsSettings = DirectCast(s.Deserialize(fs), clsSettings)
                    fs.Close()
                    Return obj
                End Using
            Else
                Return New clsSettings
            End If
        Catch
            Return New clsSettings
        End Try
    End Function

#End Region

End Class
