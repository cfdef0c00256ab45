''' <summary>
''' Loads the OrdersInformation rows for one order into an unnamed DataTable.
''' GetOrderReportDataTable reads only the first row's PortDischarge and FinalDestination. With no
''' matching row the table is empty. Any failure is rethrown as an ApplicationException naming the
''' method and table, with the original kept as its inner exception.
''' </summary>
Public Class SMSDBOrdersInformation


    Friend Shared Function GetDataTable(ByVal scConnection As SqlClient.SqlConnection, ByVal lngOrderID As Long) As DataTable
        Dim dtbResult As DataTable
        Try
            Dim strSQL As String
            strSQL = "SELECT [OrdersInformationID], [OrderID], [Consignee], [NotifyParty], [VesselAircraft], [VoyageNo], [PortLoading], [DateDeparture], [PortDischarge]
                        , [FinalDestination], [Marks], [Country], [BookingNo], [MTCNo], [InterimHalalNo], [PalletNo] 
                      FROM [OrdersInformation]
                      WHERE [OrderID] = @OrderID"
            Using cmd As New SqlClient.SqlCommand(strSQL, scConnection)
                cmd.Parameters.AddWithValue("@OrderID", lngOrderID)
                Using da As New SqlClient.SqlDataAdapter(cmd)
                    dtbResult = New DataTable()
                    da.Fill(dtbResult)
                End Using
            End Using

        Catch ex As Exception
            Throw New ApplicationException("SMSDBOrdersInformation.GetDataTable: Error retrieving data from table ""OrdersInformation"": " & ex.Message, ex)
        End Try
        Return dtbResult
    End Function

End Class
