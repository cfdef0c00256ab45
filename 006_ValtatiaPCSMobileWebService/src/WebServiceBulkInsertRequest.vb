Imports System
Imports System.Collections.Generic
Imports System.Data

''' <summary>
''' Source columns and rows to insert into DestTable, with the connection string and command type
''' sent with each request.
''' </summary>
Public Class WebServiceBulkInsertRequest
   Public Property ApiKey As String
   Public Property ConnectionString As String
   Public Property DestTable As String
   Public Property CommandType As CommandType
   Public Property SourceColumnNames As String()
   Public Property SourceColumnTypes As String()
   ''' <summary>
   ''' Starts empty and is read-only, so rows go into this list by adding, never by assignment.
   ''' </summary>
   Public ReadOnly Property SourceRows As New List(Of Object())
   Public Property [ReturnColumnNames] As String()
End Class
