' Reads active products through ODBC in two overloads. The first returns only code, group and
' description. The second also returns each product's base price and its price in one given price
' schedule. Both open their own connection from g_strMoProODBCConnectionString. Both rethrow any
' failure as an ApplicationException wrapping the original error.
Imports System.Data.Odbc

Friend NotInheritable Class clsDbMoProItems
    Friend Shared Function GetItemList() As DataTable
        Dim strSqlCommand As String
        ' Only products flagged Active=1 are returned, with no ordering imposed.
        strSqlCommand = "SELECT prod_code, prod_group, Description FROM PUB.product"
        strSqlCommand += " WHERE product.Active=1"
        Dim odtItems As DataTable
        Try
            Using ccnMoProConnection As New OdbcConnection(g_strMoProODBCConnectionString)
                ccnMoProConnection.Open()
                Using cmdMoProCommand As New OdbcCommand(strSqlCommand, ccnMoProConnection)
                    Using dadItems As Odbc.OdbcDataAdapter = New OdbcDataAdapter(cmdMoProCommand)
                        odtItems = New DataTable("Items")
                        dadItems.Fill(odtItems)
                    End Using
                End Using
                ccnMoProConnection.Close()
            End Using
        Catch excError As Exception
            'rethrow error
            Throw New System.ApplicationException("clsDbMoProItems.GetItemList: Error retrieving data from table ""product"": " & excError.Message, excError)
        End Try
        Return odtItems
    End Function

    ''' <summary>
    ''' The result has one row for each active product, whether or not the product appears in the
    ''' requested schedule.
    ''' </summary>
    Friend Shared Function GetItemList(ByVal strPriceScheduleCode As String) As DataTable
        Dim strSqlCommand As String
        strSqlCommand = "SELECT schedprod.sched_code, product.prod_code, product.prod_group, product.Description, product.Base_Price, schedprod.Price FROM PUB.product "
        ' The schedule code is tested in the ON clause rather than in WHERE, so products missing
        ' from the schedule are still returned. For those rows, sched_code and Price are null and
        ' Base_Price is the only price.
        strSqlCommand += " LEFT JOIN PUB.schedprod ON product.SKU=schedprod.SKU AND schedprod.sched_code=?"
        strSqlCommand += " WHERE product.Active=1"
        Dim odtItems As DataTable
        Try
            Using ccnMoProConnection As New OdbcConnection(g_strMoProODBCConnectionString)
                ccnMoProConnection.Open()
                Using cmdMoProCommand As New OdbcCommand(strSqlCommand, ccnMoProConnection)
                    ' The single "?" marker in the join condition receives the schedule code.
                    cmdMoProCommand.Parameters.Add(New OdbcParameter("@sched_code", strPriceScheduleCode))
                    Using dadItems As Odbc.OdbcDataAdapter = New OdbcDataAdapter(cmdMoProCommand)
                        odtItems = New DataTable("Items")
                        dadItems.Fill(odtItems)
                    End Using
                End Using
                ccnMoProConnection.Close()
            End Using
        Catch excError As Exception
            'rethrow error
            Throw New System.ApplicationException("clsDbMoProItems.GetItemList: Error retrieving data from table ""product"": " & excError.Message, excError)
        End Try
        Return odtItems
    End Function
End Class
