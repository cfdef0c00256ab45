' Runs a caller-built SqlCommand asynchronously and turns its rows into Company objects through
' the constructor that reads from a SqlDataReader. One helper returns the first row's Company, or
' Nothing if there are no rows; the other returns every row in reader order.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports Valtatia.PCS.Mobile.Reporting.ReportCore
Imports CommonData = Valtatia.PCS.Mobile.SharedData

Partial Friend Class Company
    Implements INotifyPropertyChanged

    #Region "Methods"
    #Region "Get Data"

    Protected Shared Async Function LoadFromCommandAsync(scCommand As SqlCommand) As Task(Of Company)
        Dim loadedCompany As Company = Nothing

        Using rdrData As SqlDataReader = Await scCommand.ExecuteReaderAsync
            Try
                ' Only the first row is read, and any further rows are ignored.
                If Await rdrData.ReadAsync Then
                    loadedCompany = New Company(rdrData)
                End If
            Finally
                ' The reader is closed even if the Company constructor throws.
                rdrData.Close()
            End Try
        End Using

        Return loadedCompany
    End Function

    Protected Shared Async Function LoadFromCommandListAsync(scCommand As SqlCommand) As Task(Of List(Of Company))
        Dim companies As New List(Of Company)

        Using rdrData As SqlDataReader = Await scCommand.ExecuteReaderAsync
            Try
                While Await rdrData.ReadAsync
                    companies.Add(New Company(rdrData))
                End While
            Finally
                rdrData.Close()
            End Try
        End Using

        ' A query with no rows gives an empty list, not Nothing.
        Return companies
    End Function

    #End Region
    #End Region
End Class
