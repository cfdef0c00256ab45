Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Web.Http.Results

Public Class ReportServiceRequest
    Public Property ApiKey As String
    Public Property ReportFileType As String
    Public Property ExportFileType As String
    Public Property ReportPrimaryKey As String

    ''' <summary>
    ''' These constants name the two report kinds, but ReportFileType is a plain string that nothing
    ''' here checks against them.
    ''' </summary>
    Public Const CRYSTAL_REPORT As String = "CrystalReport"
    Public Const ACTIVE_REPORT As String = "ActiveReport"
End Class

Public Class ReportServiceResponse
    Public Property ExportFileType As String
    Public Property ExportFileBytes As Byte()

    Private ReadOnly Property MediaType As String
        Get
            ' Every value, including Nothing, ends up as application/pdf, so the header does not
            ' vary with ExportFileType.
            Select Case ExportFileType
                Case ".pdf"
                    Return "application/pdf"
                Case Else
                    Return "application/pdf"
            End Select
        End Get
    End Property

    ''' <summary>
    ''' The value is stored with its leading dot, which is the form MediaType matches.
    ''' </summary>
    Public Sub New(Optional strReportFileType As String = ".pdf")
        MyBase.New()
        Me.ExportFileType = strReportFileType
    End Sub


    Public Sub SetFileBytes(abytFile As Byte())
        Me.ExportFileBytes = abytFile
    End Sub

    ''' <summary>
    ''' SetFileBytes must run first, because ByteArrayContent throws on Nothing; the bytes are sent
    ''' as-is with a 200 status.
    ''' </summary>
    Public Function [FileReponse]() As ResponseMessageResult

        Dim objHttpResponseMessage As New HttpResponseMessage(Net.HttpStatusCode.OK)
        objHttpResponseMessage.Content = New ByteArrayContent(Me.ExportFileBytes)
        objHttpResponseMessage.Content.Headers.ContentType = New MediaTypeHeaderValue(Me.MediaType)
        Return New ResponseMessageResult(objHttpResponseMessage)
    End Function
End Class
