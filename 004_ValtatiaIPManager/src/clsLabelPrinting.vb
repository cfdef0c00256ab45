Imports System.IO

Public Class clsLabelPrinting
    Private m_strExLabelProgramPath As String = ""
    ''' <summary>
    ''' This function allows users to send commands to ExLabel.
    ''' </summary>
    ''' <param name="strExLabelProgramPath">Full file path to ExLabel.exe program to send commands to</param>
    ''' <param name="strCommand">Command to be sent to ExLabel with syntax from documentation</param>
    Private Sub SendCommandsToExLabel(ByVal strExLabelProgramPath As String, ByVal strCommand As String)
        Try
            Dim shell = CreateObject("WScript.Shell")
            ' The program path is quoted so that a path with spaces stays one argument. The
            ' arguments are appended exactly as the caller built them.
            strCommand = """" & strExLabelProgramPath & """ " & strCommand
            ' Run is not asked to wait, so it returns once the program starts and printing errors
            ' are not reported here.
            Dim Returncode As Double = shell.Run(strCommand, AppWinStyle.MinimizedNoFocus)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Class constructor to configure file path to ExLabel application downloaded from Avery
    ''' </summary>
    ''' <param name="strExLabelProgramPath">File path to ex label program folder</param>
    Public Sub New(ByVal strExLabelProgramPath As String)
        m_strExLabelProgramPath = strExLabelProgramPath
    End Sub
    ''' <summary>
    ''' Data file stores information that will be printed in the label. This is a CSV file with £ as the delimiter and ~ as the encoding delimiter
    ''' </summary>
    ''' <param name="strDataFilePath">File path to location where data to be printed into label will be stored</param>
    ''' <param name="strData">Data to be stored in the file</param>
    Public Sub WriteExLabelData(ByVal strDataFilePath As String, strData As String)
        Try
            ' False overwrites any existing file, and the text is written as UTF-8 without a byte
            ' order mark.
            Using myFile As New System.IO.StreamWriter(strDataFilePath, False)
                myFile.Write(strData)
                myFile.Dispose()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Prints a label based on a desired file path
    ''' </summary>
    ''' <param name="strLabelFilePath">Label file path</param>
    ''' <param name="strDataFilePath">Data file path</param>
    ''' <param name="strPrinterName">Printer name</param>
    ''' <param name="intNoCopies">No copies</param>
    Public Sub PrintLabel(ByVal strLabelFilePath As String, ByVal strDataFilePath As String, Optional strPrinterName As String = "", Optional intNoCopies As Integer = 1)
        Try
            Dim strCommandBuilder As String = ""
            ' With label C:\L.lbl, data C:\d.csv, printer Front and 2 copies this gives
            ' /F="C:\L.lbl" /D="C:\d.csv" /PRN="Front" /C="2" /P.
            strCommandBuilder = "/F=""" & RemoveQuotes(strLabelFilePath) & """ /D=""" & RemoveQuotes(strDataFilePath) & """"
            ' A blank or whitespace name leaves out /PRN. Nothing throws here, because Trim is
            ' called on it.
            If strPrinterName.Trim.Length > 0 Then
                strCommandBuilder = strCommandBuilder & " /PRN=""" & RemoveQuotes(strPrinterName) & """"
            End If
            ' The copy count is passed as given, including zero or negative values.
            strCommandBuilder = strCommandBuilder & " /C=""" & intNoCopies.ToString & """"
            strCommandBuilder = strCommandBuilder & " /P"
            SendCommandsToExLabel(m_strExLabelProgramPath, strCommandBuilder)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Removes double quotes so a value cannot break out of its quoted command line argument
    ''' </summary>
    ''' <param name="strValue">Value to be placed inside quotes</param>
    Private Shared Function RemoveQuotes(ByVal strValue As String) As String
        If strValue Is Nothing Then
            Return ""
        End If
        Return strValue.Replace("""", "")
    End Function
End Class
