' Appends timestamped, tab-separated entries to a daily text log file. Both WriteEvent overloads
' get the file path from GetLogFile, which roots the folder under the application base directory,
' creates it if needed and stores it back in the folder field. The one-argument overload therefore
' writes to whichever folder the latest GetLogFile call stored.
Imports System.IO

Public Class clsLogging
    Private m_strLoggingFolderPath As String
    Private m_strLoggingFileName As String

    Public Sub New(ByVal strLoggingFolderPath As String, strLoggingFileName As String)
        m_strLoggingFolderPath = strLoggingFolderPath
        m_strLoggingFileName = strLoggingFileName
    End Sub

    Public Sub WriteEvent(ByVal msg As String, Optional ByVal logType As EventLogEntryType = EventLogEntryType.Error)
        Try
            ' opens the existing log file; otherwise creates a new one
            ' adds the log entry
            Dim strLogFilePath As String = GetLogFile(m_strLoggingFolderPath)
            ' FileMode.Append creates a missing file and writes at its end, so earlier entries are
            ' kept.
            Using fs As New FileStream(strLogFilePath, FileMode.Append, FileAccess.Write)
                Using w As New StreamWriter(fs)
                    w.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") & vbTab &
                                logType.ToString & vbTab &
                                msg)
                End Using
            End Using
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public Sub WriteEvent(ByVal msg As String, ByVal strSubFolder As String, Optional ByVal logType As EventLogEntryType = EventLogEntryType.Error)
        Try
            ' opens the existing log file; otherwise creates a new one
            ' adds the log entry
            Dim strLogFilePath As String = GetLogFile(strSubFolder)
            Using fs As New FileStream(strLogFilePath, FileMode.Append, FileAccess.Write)
                Using w As New StreamWriter(fs)
                    w.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") & vbTab &
                                logType.ToString & vbTab &
                                msg)
                End Using
            End Using
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public Function GetLogFile(ByVal strSubFolder As String) As String
        'Add sub folder for monthly logging and creation
        m_strLoggingFolderPath = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, strSubFolder)
        If Not System.IO.Directory.Exists(m_strLoggingFolderPath) Then
            System.IO.Directory.CreateDirectory(m_strLoggingFolderPath)
        End If

        ' The date suffix gives one file per day, for example prefix "App" becomes "App", then
        ' year_month_day, then ".txt".
        Return Path.Combine(m_strLoggingFolderPath, m_strLoggingFileName & Format(Today, "yyyy_MM_dd") & ".txt")
    End Function
End Class
