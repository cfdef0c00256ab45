Imports System
Imports System.Collections.Generic
Imports System.Data

Public Class WebServiceBulkCopyRequest
   Public Property ApiKey As String
   Public Property ConnectionString As String
   Public Property DestTable As String
   Public Property CommandType As CommandType
   Public Property ColumnNames As String()
   Public Property ColumnTypes As String()
   ''' <summary>
   ''' The list is created empty and cannot be reassigned, so callers add rows to this existing list
   ''' instead of setting it.
   ''' </summary>
   Public ReadOnly Property Rows As New List(Of Object())
End Class
