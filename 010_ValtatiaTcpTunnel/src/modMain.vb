' Starts the program as a Windows service, a configuration window or a debug window, chosen on the
' command line. Main parses the arguments through CommandLine, attaches file and console log
' listeners at the chosen level, loads the shared Settings, then hands control to the chosen mode.
' That mode blocks until the service stops or its form closes, after which the listeners are
' detached.
Imports System.ServiceProcess
Imports Valtatia.Logging

Module modMain
   Public Settings As SettingsContainer

   'Logging
   Private m_fllFileLog As FileLogListener
   Private m_cllConsoleLog As ConsoleLogListener

   Private Enum AppMode
      Service
      Config
      Debug
   End Enum

   <MTAThread()>
   Sub Main()
      Dim clCommand As CommandLine
      ' Registered before anything else so that an exception escaping any later step still reaches
      ' the fatal log entry.
      AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf OnUnhandledException

      'Validate the command line
      Try
         ' Defaults apply to anything the arguments leave out: Info level, service mode and the
         ' settings container's log path; ConfigFolder stays Nothing unless given.
         clCommand = New CommandLine With {.LogLevel = LogLevel.Info, .AppMode = AppMode.Service, .LogFolder = SettingsContainer.LogPath}
         clCommand.Populate()
         ' Copied to the settings container before the settings are loaded below.
         SettingsContainer.ConfigFolder = clCommand.ConfigFolder
      Catch ex As Exception
         ' A parse failure only prints its message and exits, because no log listeners exist yet.
         Console.WriteLine(ex.Message)
         Return
      End Try

      'Startup logging
      m_fllFileLog = New FileLogListener(clCommand.LogLevel, clCommand.LogFolder, "Log")
      Log.AddListener(m_fllFileLog)
      m_cllConsoleLog = New ConsoleLogListener(clCommand.LogLevel)
      Log.AddListener(m_cllConsoleLog)

      Log.LogInfo("Valtatia TCP Forwarding Service")
      Log.LogInfo(String.Format("Version {0}", My.Application.Info.Version))

      Try
         Settings = SettingsContainer.LoadSettings
      Catch
         Settings = New SettingsContainer
         Settings.SaveSettings()
      End Try

      'Dispatch to the appropriate modes
      Select Case clCommand.AppMode
         Case AppMode.Service
            RunAsService()

         Case AppMode.Config
            RunAsConfig()

         Case AppMode.Debug
            RunAsDebug()
      End Select

      'Shutdown logging
      Log.RemoveListener(m_cllConsoleLog)
      m_cllConsoleLog = Nothing
      Log.RemoveListener(m_fllFileLog)
      m_fllFileLog = Nothing
   End Sub

   Private Sub RunAsService()
      Log.LogInfo("Starting as Windows service")
      ServiceBase.Run(New ServiceBase() {New TunnelService()})
   End Sub

   Private Sub RunAsConfig()
      Application.EnableVisualStyles()
      Log.LogInfo("Starting in config mode")
      Application.Run(New frmConfig)
   End Sub

   Private Sub RunAsDebug()
      Application.EnableVisualStyles()
      Log.LogInfo("Starting as debug console")
      Application.Run(New frmDebug)
   End Sub

   ''' <summary>
   ''' Log a fatal error when an unhandled exception is thrown
   ''' </summary>
   Private Sub OnUnhandledException(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
      ' TryCast passes Nothing as the exception when the thrown object is not an Exception.
      Log.LogFatal("Fatal error in service, service is dying", TryCast(e.ExceptionObject, Exception))
   End Sub

#Region "Nested Types"

   ''' <summary>
   ''' Parses the process arguments into mode, log level and folders; the properties keep the
   ''' caller's defaults until an option overrides them.
   ''' </summary>
   Private Class CommandLine
#Region "Properties"

      Public Property LogLevel As LogLevel
      Public Property AppMode As AppMode
      Public Property ConfigFolder As String
      Public Property LogFolder As String

#End Region

#Region "Public Methods"
      Public Sub Populate()
         Dim asCmdLine() As String
         Dim iCtr As Integer

         asCmdLine = System.Environment.GetCommandLineArgs()

         ' Parsing starts after the executable's own path (index 0, or later when mono-service put
         ' its own arguments first). Options are case-insensitive, and when repeated the last one wins.
         iCtr = Math.Max(1, Array.FindIndex(asCmdLine, Function(s) IO.Path.GetFileName(s).Equals(IO.Path.GetFileName(Reflection.Assembly.GetExecutingAssembly().Location), StringComparison.OrdinalIgnoreCase)) + 1)
         Do While iCtr < asCmdLine.Length
            ' Example: program.exe -config -logfolder logs gives AppMode Config and LogFolder
            ' logs; the value-taking option consumes two slots and the loop stops at index 4.
            If asCmdLine(iCtr).ToLower = "-service" OrElse
               asCmdLine(iCtr).ToLower = "/service" Then
               AppMode = AppMode.Service

            ElseIf asCmdLine(iCtr).ToLower = "-config" OrElse
               asCmdLine(iCtr).ToLower = "/config" Then
               AppMode = AppMode.Config

            ElseIf asCmdLine(iCtr).ToLower = "-debug" OrElse
               asCmdLine(iCtr).ToLower = "/debug" Then
               AppMode = AppMode.Debug

            ElseIf (asCmdLine(iCtr).ToLower = "-configfolder" OrElse
               asCmdLine(iCtr).ToLower = "/configfolder") AndAlso
               (iCtr + 1) < asCmdLine.Length Then
               iCtr += 1
               ConfigFolder = asCmdLine(iCtr)

            ElseIf (asCmdLine(iCtr).ToLower = "-logfolder" OrElse
               asCmdLine(iCtr).ToLower = "/logfolder") AndAlso
               (iCtr + 1) < asCmdLine.Length Then
               iCtr += 1
               LogFolder = asCmdLine(iCtr)

            ElseIf (asCmdLine(iCtr).ToLower = "-loglevel" OrElse
               asCmdLine(iCtr).ToLower = "/loglevel") AndAlso
               (iCtr + 1) < asCmdLine.Length Then
               iCtr += 1
               ' Level names match case-insensitively; an unrecognised name makes Enum.Parse
               ' throw, which Main prints before exiting.
               LogLevel = CType(System.Enum.Parse(GetType(LogLevel), asCmdLine(iCtr), True), LogLevel)

            Else
               Throw New ArgumentException("Unknown command line option: " & asCmdLine(iCtr))
            End If

            iCtr += 1
         Loop
      End Sub
#End Region
   End Class

#End Region
End Module
