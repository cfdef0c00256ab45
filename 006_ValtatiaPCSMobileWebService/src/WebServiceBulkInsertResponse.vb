Imports System
Imports System.Collections.Generic

''' <summary>
''' Column names, types and rows sent back; unlike the request lists, Rows stays Nothing until it is
''' set.
''' </summary>
Public Class WebServiceBulkInsertResponse
    Public Property ColumnNames As String()
    Public Property ColumnTypes As String()
    Public Property Rows As List(Of Object())
End Class
