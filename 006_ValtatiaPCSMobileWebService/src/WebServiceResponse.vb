''' <summary>
''' Holds an affected-row count and a result set; Rows stays Nothing until it is set.
''' </summary>
Public Class WebServiceResponse
    Public Property RowsAffected As Integer
    Public Property ColumnNames As String()
    Public Property ColumnTypes As String()
    Public Property Rows As List(Of Object())
End Class
