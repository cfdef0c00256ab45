' Sends one HTML e-mail through SMTP. The MailMessage is built from ";"-separated address and
' attachment lists, then an SmtpClient is set up with port, SSL, timeout and explicit credentials.
' Before sending, it installs a certificate check for the whole process. The client and message
' are disposed whether or not the send succeeds.
Imports System.Net.Mail
Imports System.Net
Imports System.IO
Imports System.Security.Cryptography.X509Certificates


Public Class clsSMTPMail

    Public Shared Sub SendMail(ByVal strFromMailAddress As String, ByVal strToMailAddress As String, ByVal strSubject As String, ByVal strBody As String, Optional ByVal strSMTPServer As String = "", Optional ByVal strSMTPUser As String = "", Optional ByVal strSMTPPass As String = "", Optional ByVal strSMTPPort As String = "", Optional ByVal blnSMTPSSLRequired As Boolean = True, Optional ByVal strCC As String = "", Optional ByVal strBCC As String = "", Optional ByVal strAttachmentFiles As String = "")

        Dim mMailClient As System.Net.Mail.SmtpClient = Nothing
        Dim mMailMessage As MailMessage = Nothing

        Try
            mMailMessage = New MailMessage()

            With mMailMessage

                ' Each ";"-separated part must be a valid address. An empty part, such as one left
                ' by a trailing ";", makes MailAddress throw, and nothing is sent.
                For Each strEmail As String In strToMailAddress.Split(";")
                    .To.Add(New MailAddress(strEmail.Trim))
                Next

                .From = New MailAddress(strFromMailAddress)
                .Subject = strSubject
                .Body = strBody

                'set true to use html format
                .IsBodyHtml = True

                If strCC <> "" Then
                    For Each strEmail As String In strCC.Split(";")
                        .CC.Add(New MailAddress(strEmail.Trim))
                    Next
                End If

                If strBCC <> "" Then
                    For Each strEmail As String In strBCC.Split(";")
                        .Bcc.Add(New MailAddress(strEmail.Trim))
                    Next
                End If

                If strAttachmentFiles <> "" Then
                    ' Paths that do not exist are skipped without error.
                    For Each strFile As String In strAttachmentFiles.Split(";")
                        If File.Exists(strFile) = True Then
                            .Attachments.Add(New Attachment(strFile))
                        End If
                    Next
                End If

            End With

            'use specific STMP Server or localhost
            If strSMTPServer = "" Then
                mMailClient = New System.Net.Mail.SmtpClient("127.0.0.1")
            Else
                mMailClient = New System.Net.Mail.SmtpClient(strSMTPServer)
            End If

            'if SMTP port is specified
            If strSMTPPort <> "" Then
                ' The string is converted to Integer implicitly, so non-numeric text throws here.
                mMailClient.Port = strSMTPPort
            End If


            'Pass SMTP credentials if it is required
            mMailClient.EnableSsl = blnSMTPSSLRequired
            ' ServicePointManager is process-wide, so this callback also governs any later TLS
            ' connection the program opens, not just this mail.
            ServicePointManager.ServerCertificateValidationCallback = New System.Net.Security.RemoteCertificateValidationCallback(AddressOf ServerCertificateValidationCallback)
            mMailClient.UseDefaultCredentials = False
            ' The value is in milliseconds: 100000 is 100 seconds.
            mMailClient.Timeout = 100000
            ' Credentials are set even when user and password are empty strings.
            mMailClient.Credentials = New System.Net.NetworkCredential(strSMTPUser, strSMTPPass)

            'sending the email
            mMailClient.Send(mMailMessage)

        Catch ex As Exception
            Throw ex
        Finally
            If mMailClient IsNot Nothing Then mMailClient.Dispose()
            If mMailMessage IsNot Nothing Then
                ' Mono's MailMessage.Dispose leaves the attachment files open, so they are closed here.
                mMailMessage.Attachments.Dispose()
                mMailMessage.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Accepts the server certificate only when the chain, name and availability checks all report
    ''' no error.
    ''' </summary>
    Public Shared Function ServerCertificateValidationCallback(ByVal sender As Object, ByVal cert As X509Certificate, ByVal chain As X509Chain, ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean

        Return (sslPolicyErrors = System.Net.Security.SslPolicyErrors.None)

    End Function

End Class
