' Builds Orders objects from SQL command results, one per row, through a constructor taking the
' data reader, and drops the #Source temporary table, which exists only within the connection
' session that created it.
Imports System.ComponentModel
Imports System.Data.SqlClient

Partial Class Orders
   Implements INotifyPropertyChanged

   Protected Shared Async Function DropSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
      Dim sSQL As String = "DROP TABLE [#Source]"
      ' The transaction must be passed whenever the connection has one pending, otherwise
      ' SqlCommand refuses to execute.
      Using scCommand As New SqlCommand(sSQL, scConnection, stTransaction)
         scCommand.CommandTimeout = SQLTIMEOUT
         Await scCommand.ExecuteNonQueryAsync()
      End Using
   End Function

   Protected Shared Async Function LoadFromCommandAsync(scCommand As SqlCommand) As Task(Of Orders)
      Dim oResult As Orders = Nothing
      Using sdrReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
         Try
            ' Only the first row is used; any further rows are ignored, and an empty result
            ' returns Nothing.
            If Await sdrReader.ReadAsync() Then
               oResult = New Orders(sdrReader)
            End If
         Finally
            sdrReader.Close()
         End Try
      End Using
      Return oResult
   End Function

   Protected Shared Async Function LoadFromCommandListAsync(scCommand As SqlCommand) As Task(Of List(Of Orders))
      Dim xListOfOrders As New List(Of Orders)
      Using sdrReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
         Try
            ' An empty result yields an empty list rather than Nothing.
            While Await sdrReader.ReadAsync()
               xListOfOrders.Add(New Orders(sdrReader))
            End While
         Finally
            sdrReader.Close()
         End Try
      End Using
      Return xListOfOrders
   End Function

End Class
