Imports System.Runtime.InteropServices

''' <summary>
''' The "WScript.Shell" object that clsLabelPrinting makes with CreateObject. There is no COM here:
''' CreateObject finds this class by its ProgId, and Run starts the command line as a process.
''' </summary>
<ProgId("WScript.Shell")>
Public Class clsWScriptShell

    ''' <summary>
    ''' Starts the program the command line names (the first word, or the quoted path it starts
    ''' with) with the rest of the line as its arguments. With blnWaitOnReturn it waits and returns
    ''' the exit code, otherwise it returns 0 once the program started.
    ''' </summary>
    Public Function Run(ByVal strCommand As String, Optional ByVal intWindowStyle As Integer = 1, Optional ByVal blnWaitOnReturn As Boolean = False) As Integer
        Dim strProgram As String
        Dim strArguments As String = ""
        strCommand = strCommand.Trim
        If strCommand.StartsWith("""") Then
            Dim intEnd As Integer = strCommand.IndexOf(""""c, 1)
            If intEnd < 0 Then intEnd = strCommand.Length
            strProgram = strCommand.Substring(1, intEnd - 1)
            If intEnd + 1 < strCommand.Length Then strArguments = strCommand.Substring(intEnd + 1).Trim
        Else
            Dim intEnd As Integer = strCommand.IndexOf(" "c)
            If intEnd < 0 Then intEnd = strCommand.Length
            strProgram = strCommand.Substring(0, intEnd)
            If intEnd < strCommand.Length Then strArguments = strCommand.Substring(intEnd + 1).Trim
        End If

        Dim psiStart As New ProcessStartInfo(strProgram, strArguments)
        psiStart.UseShellExecute = False
        psiStart.WindowStyle = If(intWindowStyle = 0, ProcessWindowStyle.Hidden, If(intWindowStyle = 2 OrElse intWindowStyle = 6, ProcessWindowStyle.Minimized, ProcessWindowStyle.Normal))
        Using prcProgram As Process = Process.Start(psiStart)
            If Not blnWaitOnReturn Then Return 0
            prcProgram.WaitForExit()
            Return prcProgram.ExitCode
        End Using
    End Function

End Class
