Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' clsSMTPMail.SendMail against a local SMTP server: Debian's python3-aiosmtpd, started here on
''' a free port so the test can read the message it prints.
''' </summary>
Public Class SMTPMailTests

    <Fact>
    Public Sub SendMail_DeliversHtmlMailWithAttachmentToEveryRecipient()
        ' A unique temporary name, so runs never share or overwrite an attachment file.
        Dim strAttachment As String = Path.Combine(Path.GetTempPath(), "ItemPicking_" & Guid.NewGuid.ToString("N") & ".csv")
        File.WriteAllText(strAttachment, "Branch,Barcode,Quantity")
        Dim intPort As Integer = FreePort()
        Dim sbOutput As New Text.StringBuilder
        ' Debian's interpreter, which holds the python3-aiosmtpd package, before any other on PATH.
        Dim psi As New ProcessStartInfo(If(File.Exists("/usr/bin/python3"), "/usr/bin/python3", "python3"), "-u -m aiosmtpd -n -l 127.0.0.1:" & intPort)
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.RedirectStandardError = True
        Using prc As Process = Process.Start(psi)
            ' The handler runs on another thread, so the builder is locked here and in
            ' WaitForText.
            AddHandler prc.OutputDataReceived, Sub(s, e)
                                                   SyncLock sbOutput
                                                       sbOutput.AppendLine(e.Data)
                                                   End SyncLock
                                               End Sub
            prc.BeginOutputReadLine()
            Try
                ' Sending before the server accepts connections would fail, so this waits until a
                ' connect succeeds.
                WaitForPort(intPort)
                ' The two recipients go in one string separated by "; ", with empty user name and
                ' password, the port as text and SSL off.
                clsSMTPMail.SendMail("stocktake@example.com", "manager@example.com; office@example.com", "Item Picking 14/03/2026",
                                     "<b>Attached</b>", "127.0.0.1", "", "", intPort.ToString, False,
                                     strAttachmentFiles:=strAttachment)

                ' The server prints "END MESSAGE" after the whole message, so waiting for it
                ' avoids checking a half-printed mail.
                Dim strMessage As String = WaitForText(sbOutput, "END MESSAGE")
                Assert.Contains("Subject: Item Picking 14/03/2026", strMessage)
                Assert.Contains("manager@example.com", strMessage)
                Assert.Contains("office@example.com", strMessage)
                Assert.Contains("text/html", strMessage)
                Assert.Contains(Path.GetFileName(strAttachment), strMessage)
                ' The attachment travels base64 encoded, so the file's text is compared in that
                ' form.
                Assert.Contains(Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("Branch,Barcode,Quantity")), strMessage)
                ' The attachment file is released once SendMail returns, so it can be written again.
                File.WriteAllText(strAttachment, "Branch,Barcode,Quantity")
            Finally
                ' Killing the server in Finally keeps it from outliving a failed assertion.
                prc.Kill()
                File.Delete(strAttachment)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub SendMail_WithDefaultSettingsPortZero_Fails()
        ' clsSettings defaults SMTPPort to "0", which SmtpClient.Port refuses.
        Dim objSettings As New clsSettings
        ' The exception type shows the call fails on the port value, not on a connection attempt.
        Assert.Throws(Of ArgumentOutOfRangeException)(
            Sub() clsSMTPMail.SendMail("stocktake@example.com", "manager@example.com", "s", "b",
                                       "127.0.0.1", "", "", objSettings.SMTPPort, False))
    End Sub

    ''' <summary>
    ''' Binding to port 0 lets the operating system choose a free port; the listener is stopped so
    ''' the SMTP server can take that port.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim tl As New TcpListener(IPAddress.Loopback, 0)
        tl.Start()
        FreePort = CType(tl.LocalEndpoint, IPEndPoint).Port
        tl.Stop()
    End Function

    ''' <summary>
    ''' Up to 100 tries, 100 ms apart, so about ten seconds before giving up.
    ''' </summary>
    Private Shared Sub WaitForPort(intPort As Integer)
        For i As Integer = 1 To 100
            Try
                ' A completed connect means the server is listening; the connection is closed at
                ' once.
                Using tc As New TcpClient("127.0.0.1", intPort)
                    Return
                End Using
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        Throw New TimeoutException("aiosmtpd did not start on port " & intPort)
    End Sub

    ''' <summary>
    ''' After about ten seconds it returns whatever was printed, so a missing marker shows up as
    ''' failing Contains asserts that display the output.
    ''' </summary>
    Private Shared Function WaitForText(sb As Text.StringBuilder, strText As String) As String
        For i As Integer = 1 To 100
            SyncLock sb
                If sb.ToString.Contains(strText) Then Return sb.ToString
            End SyncLock
            Threading.Thread.Sleep(100)
        Next
        Return sb.ToString
    End Function

End Class
