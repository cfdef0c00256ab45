Imports System
Imports System.Data

''' <summary>
''' Name, database type and untyped value of one SQL command parameter.
''' </summary>
Public Class SqlParam
   Public Property Name As String
   Public Property Type As SqlDbType
   Public Property Value As Object
End Class
