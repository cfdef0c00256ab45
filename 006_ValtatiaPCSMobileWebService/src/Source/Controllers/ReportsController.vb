Imports System.Web.Http
Imports System.Web.Hosting

Namespace Source.Controllers
Public Class ReportsController
    Inherits ApiController

    ''' <summary>
    ''' Takes the key in the query string and always exports .pdf with an empty header.
    ''' </summary>
    <Route("api/TestInvoicePDF")>
    <HttpGet>
    Public Function TestInvoicePDF(ByVal ApiKey As String, OrderID As String, ReportType As String) As IHttpActionResult
        ' MapPath turns the virtual reports folder under bin/App_Data into a physical path, which
        ' is passed to the Invoice constructor as its first argument.
        Dim strReportPath As String = HostingEnvironment.MapPath("~/bin/App_Data/Reports")
        ' The export type is fixed to ".pdf" here, while GetInvoiceReport takes it from the
        ' request body; the same ".pdf" is given to the Invoice constructor below.
        Dim srResponse As New ReportServiceResponse(".pdf")

        Dim liReport As Reporting.Invoice
        Dim lngReportPrimaryKey As Long
        Dim bytReport As Byte() = Nothing

        ' The key is checked before any database work, so a wrong key returns 401 without opening
        ' a connection.
        If ApiKey <> My.Settings.ApiKey Then
            Return Me.Unauthorized()
        End If

        ' Every exception inside this block, including the ArgumentExceptions thrown on purpose,
        ' is turned into an InternalServerError result that carries the exception.
        Try
            ' A non-numeric OrderID throws here and comes back as a 500, not a 400.
            If Long.TryParse(OrderID, lngReportPrimaryKey) Then
                ' The Using block disposes the connection even when a report branch throws.
                Using scConnectionSMS As New SqlClient.SqlConnection(My.Settings.SMSConnectionString)
                    scConnectionSMS.Open()

                    liReport = New Reporting.Invoice(strReportPath, My.Settings.PCSConnectionString, My.Settings.SMSConnectionString, ".pdf")
                    ' Initialise receives the already opened SMS connection, so Open must come
                    ' first.
                    liReport.Initialise(scConnectionSMS, 2)

                    ' Only CrystalReport yields a file; every other value ends as a 500.
                    Select Case ReportType
                        Case "CrystalReport"
                            bytReport = liReport.GetInvoiceCrystalReport(scConnectionSMS, lngReportPrimaryKey, "")
                        Case "ActiveReport"
                            Throw New ArgumentException($"Report file not implemented yet, ({ReportType})")
                        Case Else
                            Throw New ArgumentException($"Report file type not valid, ({ReportType})")
                    End Select

                    ' The bytes are captured before the connection closes; the response is
                    ' returned after the Using block.
                    srResponse.SetFileBytes(bytReport)

                    scConnectionSMS.Close()
                End Using
            Else
                ' For example, OrderID "12a" makes TryParse return False, so this exception is
                ' caught below and answered as a 500.
                Throw New ArgumentException($"Report primary key not valid, ({OrderID})")
            End If
        Catch ex As Exception
            Return InternalServerError(ex)
        End Try

        ' This line is reached only when the CrystalReport branch completed and its bytes were
        ' stored.
        Return srResponse.FileReponse()
    End Function

    ''' <summary>
    ''' This is the POST form of TestInvoicePDF: the key, primary key, report file type and export
    ''' type all come from the JSON body.
    ''' </summary>
    <Route("api/GetInvoiceReport")>
    <HttpPost>
    Public Function GetInvoiceReport(<FromBody> rsrRequest As ReportServiceRequest) As IHttpActionResult
        Dim strReportPath As String = HostingEnvironment.MapPath("~/bin/App_Data/Reports")

        Dim liReport As Reporting.Invoice
        Dim lngReportPrimaryKey As Long
        Dim bytReport As Byte() = Nothing

        If rsrRequest Is Nothing Then
            ' This check sits outside the Try, so this exception is not converted by the Catch
            ' below and goes to the Web API pipeline instead.
            Throw New NullReferenceException("Request body is null")
        End If
        Dim srResponse As New ReportServiceResponse(rsrRequest.ExportFileType)

        If rsrRequest.ApiKey <> My.Settings.ApiKey Then
            Return Me.Unauthorized()
        End If

        Try
            ' The key arrives as a string. "1234" becomes 1234, while "12a" throws and returns a
            ' 500.
            If Long.TryParse(rsrRequest.ReportPrimaryKey, lngReportPrimaryKey) Then
                Using scConnectionSMS As New SqlClient.SqlConnection(My.Settings.SMSConnectionString)
                    scConnectionSMS.Open()

                    liReport = New Reporting.Invoice(strReportPath, My.Settings.PCSConnectionString, My.Settings.SMSConnectionString, rsrRequest.ExportFileType)
                    liReport.Initialise(scConnectionSMS, 2)

                    ' As in TestInvoicePDF, only "CrystalReport" produces bytes, and the
                    ' comparison is case-sensitive.
                    Select Case rsrRequest.ReportFileType
                        Case "CrystalReport"
                            bytReport = liReport.GetInvoiceCrystalReport(scConnectionSMS, lngReportPrimaryKey, "")
                        Case "ActiveReport"
                            Throw New ArgumentException($"Report file not implemented yet, ({rsrRequest.ReportFileType})")
                        Case Else
                            Throw New ArgumentException($"Report file type not valid, ({rsrRequest.ReportFileType})")
                    End Select

                    srResponse.SetFileBytes(bytReport)

                    scConnectionSMS.Close()
                End Using
            Else
                Throw New ArgumentException($"Report primary key not valid, ({rsrRequest.ReportPrimaryKey})")
            End If
        Catch ex As Exception
            Return InternalServerError(ex)
        End Try

        ' The response is built from the bytes stored inside the Using block, after the connection
        ' has been disposed.
        Return srResponse.FileReponse()
    End Function

End Class
End Namespace
