' Queues an invoice or credit email from a web API call, checking a shared API key first.
' EmailInvoiceReport reads the sender, subject and body templates, the order and its company over
' the SMS connection. It fills the template tokens, then writes the queue row and its attachments
' over the PCS connection. GetInvoiceAttachment renders each report as bytes for those rows. The
' first call registers one file log listener, guarded by a lock, which every later request on the
' controller reuses.
Imports System.Data.SqlClient
Imports System.Web.Http
Imports System.Web.Hosting
Imports Valtatia.Logging

Public Class EmailController
    Inherits ApiController

    Private Shared ReadOnly m_objFileLogLock As New Object
    Private Shared m_fllFileLog As FileLogListener

    <Route("api/TestEmailApi")>
    <HttpGet>
    Public Function TestEmailApi(ByVal ApiKey As String) As IHttpActionResult
        ' The key is compared as plain text against the application setting, and a mismatch
        ' returns 401.
        If ApiKey <> My.Settings.ApiKey Then
            Return Me.Unauthorized
        Else
            Return Me.Ok("Test")
        End If
    End Function

    <Route("api/EmailInvoiceReport")>
    <HttpPost>
    Public Function EmailInvoiceReport(<FromBody> esrRequest As EmailServiceRequest) As IHttpActionResult
        Dim strAcceptedBy As String = ""
        ' One GUID ties the body's [SignatureID] token to the ContentID of the signature
        ' attachment, so the body can refer to the inline image by that ID.
        Dim strSignatureContentID As String = Guid.NewGuid.ToString
        Dim srResponse As New EmailServiceResponse

        ' This check and the key check sit outside the Try, so a missing body surfaces as an
        ' unhandled exception rather than a logged 500, and a bad key returns 401 before any
        ' logging or database work.
        If esrRequest Is Nothing Then
            Throw New NullReferenceException("Request body is null")
        End If
        Dim bytSignature As Byte() = esrRequest.Signature

        If esrRequest.ApiKey <> My.Settings.ApiKey Then
            Return Me.Unauthorized()
        End If

        Try
            Dim lngOrderID As Long
            Dim lngCreditID As Long

            ' One file listener at Debug level serves every call; the first call adds it, before
            ' any database work.
            SyncLock m_objFileLogLock
                If m_fllFileLog Is Nothing Then
                    m_fllFileLog = New FileLogListener(LogLevel.Debug, My.Settings.LogPath, "Log.txt")
                    Log.AddListener(m_fllFileLog)
                End If
            End SyncLock

            lngOrderID = esrRequest.OrderID
            lngCreditID = esrRequest.CreditID
            strAcceptedBy = esrRequest.AcceptedBy

            Using scConnectionSMS As New SqlConnection(My.Settings.SMSConnectionString)
                scConnectionSMS.Open()

                Using scConnectionPCS As New SqlConnection(My.Settings.PCSConnectionString)
                    scConnectionPCS.Open()

                    Dim scEmailFrom As SMSConfig
                    Dim scEmailSubject As SMSConfig
                    Dim scEmailBody As SMSConfig
                    Dim objOrder As Orders
                    Dim objCompany As Company


                    scEmailFrom = SMSConfig.LoadByID("SMTPEmailFrom", scConnectionSMS, Nothing)
                    scEmailSubject = SMSConfig.LoadByID("SMTPEmailInvoiceSubject", scConnectionSMS, Nothing)
                    scEmailBody = SMSConfig.LoadByID("SMTPEmailInvoiceBody", scConnectionSMS, Nothing)

                    ' CInt throws OverflowException for an OrderID above Int32.MaxValue, which the
                    ' Catch turns into a 500. The company is always taken from this order, even
                    ' for credit emails.
                    objOrder = Orders.LoadByID(CInt(lngOrderID), scConnectionSMS, Nothing)
                    If objOrder Is Nothing Then
                        Throw New Exception($"Order ID ({lngOrderID}) not found!")
                    End If

                    ' If CompanyID has no value, .Value throws InvalidOperationException, which
                    ' also ends in a 500.
                    Dim intCompanyID As Integer = objOrder.CompanyID.Value
                    objCompany = Company.LoadByID(intCompanyID, scConnectionSMS, Nothing)
                    If objCompany Is Nothing Then
                        Throw New Exception($"Company ID ({intCompanyID}) not found!")
                    End If

                    ' A config row whose value is Nothing yields an empty string, so the Replace
                    ' calls below never run on Nothing.
                    Dim strEmailAddressFrom As String = If(scEmailFrom.fldConfigValue, "")
                    Dim strEmailAddressTo As String = objCompany.CompanyEmailAddress
                    Dim strEmailSubject As String = If(scEmailSubject.fldConfigValue, "")
                    ' For example, with the template "[Order] [Credit]", OrderID 42, CreditID 0
                    ' and company name N, the subject becomes "Invoice: N - 42 ". An ID of zero or
                    ' less blanks its token.
                    If lngOrderID > 0 Then
                        strEmailSubject = strEmailSubject.Replace("[Order]", $"Invoice: {objCompany.CompanyName} - {lngOrderID}")
                    Else
                        strEmailSubject = strEmailSubject.Replace("[Order]", "")
                    End If
                    If lngCreditID > 0 Then
                        strEmailSubject = strEmailSubject.Replace("[Credit]", $"Credit: {objCompany.CompanyName} - {lngCreditID}")
                    Else
                        strEmailSubject = strEmailSubject.Replace("[Credit]", "")
                    End If

                    'Body of Email
                    Dim strEmailBody As String = If(scEmailBody.fldConfigValue, "")

                    ' [CR][LF] is expanded first, so a line break held in a stored template is a
                    ' literal token until here.
                    strEmailBody = strEmailBody.Replace("[CR][LF]", vbCrLf)
                    strEmailBody = strEmailBody.Replace("[AcceptedBy]", strAcceptedBy)
                    strEmailBody = strEmailBody.Replace("[SignatureID]", strSignatureContentID)

                    ' The row is marked ready to send with zero tries before any attachment
                    ' exists.
                    Dim qsEmailQueue As New EmailQueue With {.EmailQueueID = Guid.NewGuid, .EmailQueueFrom = strEmailAddressFrom, .EmailQueueTo = strEmailAddressTo, .EmailQueueSubject = strEmailSubject, .EmailQueueBody = strEmailBody, .EmailQueueSubmitedUtc = DateTime.UtcNow, .EmailQueueReadyToSend = True, .EmailQueueSendTries = 0}
                    ' The queue row is saved first because every attachment row carries its
                    ' EmailQueueID.
                    qsEmailQueue.Save(scConnectionPCS, Nothing)

                    ' The signature bytes are stored exactly as posted, as a PNG attachment under
                    ' the shared content ID.
                    Dim eqSignatureAttachment As New EmailQueueAttachments With {.EmailQueueAttachmentID = Guid.NewGuid, .EmailQueueID = qsEmailQueue.EmailQueueID, .EmailQueueAttachmentContentID = strSignatureContentID, .EmailQueueAttachmentFileName = "signature.png", .EmailQueueAttachmentMimeType = "image/png", .EmailQueueAttachmentContent = bytSignature}
                    eqSignatureAttachment.Save(scConnectionPCS, Nothing)

                    'Attach the invoices and or credits
                    If lngOrderID > 0 Then
                        Dim eqOrderAttachment As EmailQueueAttachments = GetInvoiceAttachment(scConnectionSMS, esrRequest, lngOrderID, qsEmailQueue.EmailQueueID, "Invoice")
                        eqOrderAttachment.Save(scConnectionPCS, Nothing)
                    End If

                    If lngCreditID > 0 Then
                        ' The credit ID goes in as the report ID, and "Credit" is both the report
                        ' header and the file name prefix.
                        Dim eqOrderAttachment As EmailQueueAttachments = GetInvoiceAttachment(scConnectionSMS, esrRequest, lngCreditID, qsEmailQueue.EmailQueueID, "Credit")
                        eqOrderAttachment.Save(scConnectionPCS, Nothing)
                    End If

                    ' These explicit Close calls come before the Using blocks dispose the
                    ' connections, which would close them anyway.
                    scConnectionPCS.Close()
                End Using
                scConnectionSMS.Close()
            End Using
        Catch ex As Exception
            Log.LogError(General.GetMethodName("EmailInvoiceReport"), ex)
            ' Any failure after the key check, including the ArgumentException from an unsupported
            ' report type, is logged and returned as a 500 with the exception.
            Return InternalServerError(ex)
        End Try
        Return srResponse.Reponse()
    End Function

    Private Function GetInvoiceAttachment(scConnectionSMS As SqlClient.SqlConnection, esrRequest As EmailServiceRequest, lngOrderID As Long, _
                                          gEmailID As Guid, strHeader As String) As EmailQueueAttachments
        ' Report definitions are resolved under the site's bin/App_Data/Reports folder on disk.
        Dim strReportPath As String = HostingEnvironment.MapPath("~/bin/App_Data/Reports")

        Dim eqReport As New EmailQueueAttachments
        Dim liReport As Reporting.Invoice
        Dim bytReport As Byte() = Nothing

        ' The export file type from the request fixes the output format, which also supplies the
        ' MIME type used below.
        liReport = New Reporting.Invoice(strReportPath, My.Settings.PCSConnectionString, My.Settings.SMSConnectionString, esrRequest.ExportFileType)
        liReport.Initialise(scConnectionSMS, 2)

        ' The match is exact and case-sensitive: only "CrystalReport" produces bytes, and every
        ' other value, "ActiveReport" included, throws.
        Select Case esrRequest.ReportFileType
            Case "CrystalReport"
                bytReport = liReport.GetInvoiceCrystalReport(scConnectionSMS, lngOrderID, strHeader)
            Case "ActiveReport"
                Throw New ArgumentException($"Report file not implemented yet, ({esrRequest.ReportFileType})")
            Case Else
                Throw New ArgumentException($"Report file type not valid, ({esrRequest.ReportFileType})")
        End Select

        eqReport.EmailQueueAttachmentID = Guid.NewGuid
        eqReport.EmailQueueID = gEmailID
        ' With no content ID, the report is a plain attachment and is not referenced inline from
        ' the body.
        eqReport.EmailQueueAttachmentContentID = Nothing
        ' The name uses the report object's OrderID, not the parameter, and always ends in .pdf
        ' whatever the export type. For example, a header of "Credit" and an OrderID of 77 give
        ' "Credit_77.pdf".
        eqReport.EmailQueueAttachmentFileName = $"{strHeader}_{liReport.OrderID}.pdf"
        eqReport.EmailQueueAttachmentMimeType = liReport.ExportContentType()
        eqReport.EmailQueueAttachmentContent = bytReport

        Return eqReport
    End Function

    Private Sub LogError(strForm As String, strFunction As String, strError As String)
        Try
            Dim lxErrorLog As New xDebugLog With {.DebugLogID = Guid.NewGuid(), .DebugLogDate = Now, .DebugLogForm = strForm, .DebugLogFunction = strFunction, .DebugLogErrorMessage = strError, .DebugLogMachineName = System.Environment.MachineName}

            Using scConnection As New SqlClient.SqlConnection(My.Settings.PCSConnectionString)
                scConnection.Open()

                lxErrorLog.Save(scConnection, Nothing)

                scConnection.Close()
            End Using
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try
    End Sub

End Class
