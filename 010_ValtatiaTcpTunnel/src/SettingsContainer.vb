Imports System.ComponentModel
Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Xml
Imports System.Xml.Serialization


''' <summary>
''' Serialised with XmlSerializer under the root name Settings. Properties missing from the file
''' keep the initial values shown here.
''' </summary>
<Serializable, XmlType("Settings")>
Public Class SettingsContainer
    Private Const APPDATA_FOLDER_NAME As String = "Valtatia Pty Ltd\Valtatia TCP Tunnel"
    ''' <summary>
    ''' Kept out of the XML and round-tripped as text through BindAddress_Proxy.
    ''' </summary>
    <XmlIgnore>
    Public Property BindAddress As IPAddress = IPAddress.Any
    ''' <summary>
    ''' Hidden from property grids. Unparsable text leaves BindAddress unchanged; for example,
    ''' "localhost" keeps IPAddress.Any.
    ''' </summary>
    <XmlElement("BindAddress"), Browsable(False)>
    Public Property BindAddress_Proxy As String
        Get
            Return BindAddress.ToString
        End Get
        Set(value As String)
            Dim ipa As IPAddress = IPAddress.Any
            If IPAddress.TryParse(value, ipa) Then
                BindAddress = ipa
            End If
        End Set
    End Property
    Public Property BindPort As Integer = 1433
    Public Property ForwardHost As String = "127.0.0.1"
    Public Property ForwardPort As Integer = 1433
    Public Property PreSharedKey As String = String.Empty
    Public Property ConnectionMode As ConnectionMode = ConnectionMode.Server

    <DebuggerStepThrough>
    Public Sub SaveSettings()
        SaveSettings(SettingsFile)
    End Sub

    <DebuggerStepThrough>
    Public Sub SaveSettings(strPath As String)
        Dim fiPath As New FileInfo(strPath)
        If Not fiPath.Directory.Exists Then
            fiPath.Directory.Create()
        End If

        Using fsFile As New FileStream(fiPath.FullName, FileMode.Create)
            Dim xs As New XmlSerializer(GetType(SettingsContainer))
            xs.Serialize(fsFile, Me)

            fsFile.Flush()
            fsFile.Close()
        End Using
    End Sub

    <DebuggerStepThrough>
    Public Shared Function LoadSettings() As SettingsContainer
        Return LoadSettings(SettingsFile)
    End Function

    <DebuggerStepThrough>
    Public Shared Function LoadSettings(strPath As String) As SettingsContainer
        Dim ret As SettingsContainer

        Dim fiPath As New FileInfo(strPath)

        If Not fiPath.Directory.Exists Then
            fiPath.Directory.Create()
        End If

        If fiPath.Exists Then
            Using fsFile As New FileStream(fiPath.FullName, FileMode.Open, FileAccess.Read)
                Dim xs As New XmlSerializer(GetType(SettingsContainer))
                ret = DirectCast(xs.Deserialize(fsFile), SettingsContainer)

                fsFile.Close()
            End Using
        Else
            Throw New FileNotFoundException("Settings file not found.")
        End If

        Return ret
    End Function


    ''' <summary>
    ''' Under the all-users application data folder.
    ''' </summary>
    Public Shared ReadOnly Property SettingsPath As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), APPDATA_FOLDER_NAME)
        End Get
    End Property

    Public Shared ReadOnly Property LogPath As String
        Get
            Return Path.Combine(SettingsPath, "Logs")
        End Get
    End Property

    ''' <summary>
    ''' Folder given by -configfolder; when set, the settings file lives there instead of SettingsPath.
    ''' </summary>
    Public Shared Property ConfigFolder As String

    ''' <summary>
    ''' Uses ConfigFolder when it is not Nothing, otherwise SettingsPath.
    ''' </summary>
    Public Shared ReadOnly Property SettingsFile As String
        Get
            Return Path.Combine(If(ConfigFolder, SettingsPath), "settings.xml")
        End Get
    End Property
End Class
