' Builds an HTML mail from semicolon-separated address lists and optional attachment paths, then
' sends it synchronously with SmtpClient. The server falls back to the local host when none is
' given, and the port is changed only when a port string is supplied. Sending also installs an
' application-wide certificate check that accepts only certificates with no policy errors. Client
' and message are disposed in every case, including the attachment streams.
Imports System
Imports System.Net.Mail

Public Class clsSMTPMail
    Public Shared Sub SendMail(ByVal strFromMailAddress As String _
                               , ByVal strToMailAddress As String _
                               , ByVal strSubject As String _
                               , ByVal strBody As String _
                               , Optional ByVal strSMTPServer As String = "" _
                               , Optional ByVal strSMTPUser As String = "" _
                               , Optional ByVal strSMTPPass As String = "" _
                               , Optional ByVal strSMTPPort As String = "" _
                               , Optional ByVal blnSMTPSSLRequired As Boolean = True _
                               , Optional ByVal strCC As String = "" _
                               , Optional ByVal strBCC As String = "" _
                               , Optional ByVal strAttachmentFiles As String = "")

        Dim Message As MailMessage = Nothing
        Dim SmtpMail As SmtpClient = Nothing
        Try
        Message = New MailMessage

        With Message
            For Each strMail As String In strToMailAddress.Split(";")
                .To.Add(New MailAddress(strMail.Trim))
            Next
            .From = New MailAddress(strFromMailAddress)
            .Subject = strSubject
            .Body = strBody
            .IsBodyHtml = True

            'CC
            If strCC <> "" Then
                For Each strMail As String In strCC.Split(";")
                    .CC.Add(New MailAddress(strMail.Trim))
                Next
            End If

            'BCC
            If strBCC <> "" Then
                For Each strMail As String In strBCC.Split(";")
                    .Bcc.Add(New MailAddress(strMail.Trim))
                Next
            End If

            'ATTACHMENT
            If strAttachmentFiles <> "" Then
                For Each strFile As String In strAttachmentFiles.Split(";")
                    ' Paths that do not exist are skipped without error, so the mail still goes
                    ' out with the remaining attachments.
                    If IO.File.Exists(strFile) Then
                        .Attachments.Add(New Attachment(strFile))
                    End If
                Next
            End If

        End With

        If strSMTPServer = "" Then
            ' An empty server name means the SMTP server on this machine.
            SmtpMail = New SmtpClient("127.0.0.1")
        Else
            SmtpMail = New SmtpClient(strSMTPServer)
        End If
        If strSMTPPort <> "" Then
            ' The string must parse as an integer: "587" sets port 587, while non-numeric text
            ' makes CInt throw before anything is sent.
            SmtpMail.Port = CInt(strSMTPPort)
        End If

        SmtpMail.EnableSsl = blnSMTPSSLRequired

        ' This callback lives on ServicePointManager, so it applies to every SSL connection in the
        ' process, not only this client.
        System.Net.ServicePointManager.ServerCertificateValidationCallback = _
            New System.Net.Security.RemoteCertificateValidationCallback(AddressOf ServerCertificateValidationCallback)
        SmtpMail.UseDefaultCredentials = False
        ' SmtpClient timeouts are in milliseconds, so this allows 100 seconds for Send.
        SmtpMail.Timeout = 100000
        ' Credentials are always set, even when user and password are empty strings.
        SmtpMail.Credentials = New System.Net.NetworkCredential(strSMTPUser, strSMTPPass)
        SmtpMail.Send(Message)
        Catch ex As Exception
            ' Passes any failure up to the caller after the Finally block has released the client
            ' and message.
            Throw ex
        Finally
            If SmtpMail IsNot Nothing Then
                SmtpMail.Dispose()
            End If
            If Message IsNot Nothing Then
                ' Mono's MailMessage.Dispose leaves the attachment files open, so they are closed here.
                Message.Attachments.Dispose()
                Message.Dispose()
            End If
        End Try


    End Sub
    Public Shared Function ServerCertificateValidationCallback(ByVal sender As Object, ByVal cert As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean

        ' Accepts the server certificate only when validation reported no errors of any kind.
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None

    End Function
End Class
