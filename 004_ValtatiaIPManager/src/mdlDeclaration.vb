Imports System.IO
Imports System.ServiceProcess

''' <summary>
''' Globals shared by the desktop program and the service, and the start of both. Sub Main loads
''' the settings into the globals, then runs the service when a service host started the program
''' and the main window otherwise.
''' </summary>
Public Module mdlDeclaration

    Public g_AppSettings As clsSettings
    Public g_SettingPath As String = ""
    Public g_strConnectionString As String = ""
    Public g_strMoProODBCConnectionString As String = ""
    Public g_strLoggingFolder As String = ""
    Public g_strExLabelAppPath As String = ""
    Public g_strExLabelTemplatePath As String = ""
    Public g_strExLabelDataPath As String = ""

    Public Sub Main()
        LoadGlobalSettings()

        If IsStartedAsService() Then
            ServiceBase.Run(New ServiceBase() {New ValtatiaIPService})
        Else
            Application.EnableVisualStyles()
            Application.Run(New frmMain)
        End If
    End Sub

    ''' <summary>
    ''' Reads the settings file (strPath, or the per-user file when empty) and fills every global
    ''' from it. The desktop's configuration window saves to the same file.
    ''' </summary>
    Public Sub LoadGlobalSettings(Optional ByVal strPath As String = "")
        If strPath = "" Then strPath = clsSettings.SettingsFile
        g_SettingPath = strPath
        g_AppSettings = clsSettings.LoadSettings(g_SettingPath)

        With g_AppSettings
            g_strConnectionString = clsMethods.BuildConnectionString(.SQLUseWindowAuth, .SQLServerName, .SQLDBName, .SQLConnectionTimeOut, .SQLUserName, .SQLUserPass)
            g_strMoProODBCConnectionString = clsMethods.BuildODBCConnectionString(.MoProODBCDSN, .MoProODBCUserID, .MoProODBCPassword)
            g_strExLabelAppPath = .ExLabelAppPath
            g_strExLabelTemplatePath = .ExLabelTemplatePath
            g_strExLabelDataPath = .ExLabelDataPath
        End With

        g_strLoggingFolder = Path.Combine(Path.GetDirectoryName(g_SettingPath), "Logs")
    End Sub

    ''' <summary>
    ''' The Windows service control manager starts the program without a desktop session; Mono's
    ''' mono-service runs it inside its own host program (mono-service.exe).
    ''' </summary>
    Private Function IsStartedAsService() As Boolean
        If Type.GetType("Mono.Runtime") Is Nothing Then
            Return Not Environment.UserInteractive
        End If
        Dim strProgram As String = Path.GetFileName(Environment.GetCommandLineArgs()(0))
        Return Not strProgram.Equals(Path.GetFileName(GetType(mdlDeclaration).Assembly.Location), StringComparison.OrdinalIgnoreCase)
    End Function

End Module
