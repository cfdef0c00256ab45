''' <summary>
''' Loads all OrdersDelivery rows for one order into a table named "OrdersDelivery", using an open
''' connection supplied by the caller. An order with no delivery row yields an empty table. Any
''' failure is rethrown as an ApplicationException whose message names the method and table, with
''' the original kept as its inner exception.
''' </summary>
Public Class SMSDBOrdersDelivery

    Friend Shared Function GetDataTable(ByVal scConnection As SqlClient.SqlConnection, _
                                         ByVal lngOrderID As Long) As DataTable
        Dim dtbResult As DataTable
        Try
            Dim strSQL As String
            ' The multi-line literal keeps its line breaks, which SQL treats as whitespace.
            strSQL = "SELECT [OrderDeliveryID], [OrderID], [OnlineOrderID], [OrderDeliveryEmail], [OrderDeliveryCompanyName], [OrderDeliveryFirstName], [OrderDeliveryLastName]
                        , [OrderDeliveryAddress1], [OrderDeliveryAddress2], [OrderDeliveryCity], [OrderDeliveryState], [OrderDeliveryCountry], [OrderDeliveryPostcode], [OrderDeliveryPhone], [OrderDeliveryAllowMarketing] 
                     FROM [OrdersDelivery]
                     WHERE [OrderID]=@OrderID"

            Using cmd As New SqlClient.SqlCommand(strSQL, scConnection)
                cmd.Parameters.Add(New SqlClient.SqlParameter("@OrderID", lngOrderID))

                Using da As New SqlClient.SqlDataAdapter(cmd)
                    dtbResult = New DataTable("OrdersDelivery")
                    da.Fill(dtbResult)
                End Using
            End Using

        Catch ex As Exception
            Throw New ApplicationException("SMSDBOrdersDelivery.GetDataTable: Error retrieving data from table ""OrdersDelivery"": " & ex.Message, ex)
        End Try

        Return dtbResult
    End Function

End Class
