Imports System
Imports System.Collections.Generic
Imports System.Data

''' <summary>
''' One SQL text or command, its command type and its parameters, run against the given connection.
''' </summary>
Public Class WebServiceRequest
   Public Property ApiKey As String
   Public Property ConnectionString As String
   Public Property Sql As String
   Public Property CommandType As CommandType
   ''' <summary>
   ''' Starts empty, and parameters are added to it because the list itself cannot be replaced.
   ''' </summary>
   Public ReadOnly Property Parameters As New List(Of SqlParam)
End Class
