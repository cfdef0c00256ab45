Imports System.IO
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

''' <summary>
''' Wraps one Crystal report file: GenerateReport loads it and binds the data set, the Set* methods
''' fill its text objects, parameters and formulas, and ExportReport returns the exported file.
''' </summary>
Public Class CrystalReports

    Private ReadOnly m_strReportPath As String
    Private ReadOnly m_dsReportData As DataSet
    Private ReadOnly m_strExportFileType As String

    Public Property ReportDoc As ReportDocument

    ''' <summary>
    ''' strExportFileType includes the leading dot, as Invoice.ExportFileType does.
    ''' </summary>
    Public Sub New(strReportPath As String, dsReportData As DataSet, strExportFileType As String)
        m_strReportPath = strReportPath
        m_dsReportData = dsReportData
        m_strExportFileType = strExportFileType
    End Sub

    ''' <summary>
    ''' Loads the report file and binds the data set to it. Call before any Set* method.
    ''' </summary>
    Public Sub GenerateReport()
        ReportDoc = New ReportDocument
        ReportDoc.Load(m_strReportPath)
        ReportDoc.SetDataSource(m_dsReportData)
    End Sub

    Public Sub SetReportTextValue(rdReport As ReportDocument, strTextObjectName As String, strText As String)
        Dim toText As TextObject = CType(rdReport.ReportDefinition.ReportObjects(strTextObjectName), TextObject)
        toText.Text = strText
    End Sub

    Public Sub SetReportParamValue(rdReport As ReportDocument, strParameterName As String, objValue As Object)
        rdReport.SetParameterValue(strParameterName, objValue)
    End Sub

    Public Sub SetReportFomularValue(rdReport As ReportDocument, strFormulaName As String, strFormula As String)
        rdReport.DataDefinition.FormulaFields(strFormulaName).Text = strFormula
    End Sub

    ''' <summary>
    ''' Turns plain text into a Crystal formula that yields it: a quoted string literal with the
    ''' quotes doubled and each line break as Chr(13) + Chr(10). "Say ""hi""" + CRLF + "Bye"
    ''' gives "Say ""hi""" + Chr(13) + Chr(10) + "Bye".
    ''' </summary>
    Public Function TranslateStringToCRFormula(strText As String) As String
        Dim strFormula As String = If(strText, "").Replace("""", """""")
        strFormula = strFormula.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)
        strFormula = strFormula.Replace(vbLf, """ + Chr(13) + Chr(10) + """)
        Return """" & strFormula & """"
    End Function

    ''' <summary>
    ''' Exports the loaded report. Every export type gives PDF, as Invoice.ExportContentType says.
    ''' </summary>
    Public Function ExportReport() As Byte()
        Dim eftFormat As ExportFormatType
        Select Case m_strExportFileType
            Case ".pdf"
                eftFormat = ExportFormatType.PortableDocFormat
            Case Else
                eftFormat = ExportFormatType.PortableDocFormat
        End Select

        Using stmReport As Stream = ReportDoc.ExportToStream(eftFormat)
            Using msReport As New MemoryStream
                stmReport.CopyTo(msReport)
                ReportDoc.Close()
                Return msReport.ToArray()
            End Using
        End Using
    End Function

End Class
