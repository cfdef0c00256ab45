' Reads price schedule data through ODBC. GetPriceScheduleList lists the schedules that are not
' finalised, sorted by description, for the caller to choose a code from.
' GetProductPriceScheduleList returns each product's price in one chosen schedule, together with
' the schedule's start date. It can optionally be limited to active or inactive products. Each
' method opens its own connection and rethrows failures as ApplicationException with the original
' error inside.
Imports System.Data.Odbc

Friend NotInheritable Class clsDbMoProSchedule

    Friend Shared Function GetPriceScheduleList() As DataTable
        Dim strSqlCommand As String
        strSqlCommand = "SELECT sched_code, Description FROM PUB.Schedule"
        ' Only schedules with Finalised=0 are listed.
        strSqlCommand += " Where Finalised=0"
        strSqlCommand += " ORDER BY Description"
        Dim odtSchedule As DataTable
        Try
            Using ccnMoProConnection As New OdbcConnection(g_strMoProODBCConnectionString)
                ccnMoProConnection.Open()
                Using cmdMoProCommand As New OdbcCommand(strSqlCommand, ccnMoProConnection)
                    Using dadPriceScheduleList As Odbc.OdbcDataAdapter = New OdbcDataAdapter(cmdMoProCommand)
                        odtSchedule = New DataTable("Schedule")
                        dadPriceScheduleList.Fill(odtSchedule)
                    End Using
                End Using
                ccnMoProConnection.Close()
            End Using
        Catch excError As Exception
            'rethrow error
            Throw New System.ApplicationException("clsDbMoProSchedule.GetPriceScheduleList: Error retrieving data from table ""Schedule"": " & excError.Message, excError)
        End Try
        Return odtSchedule
    End Function

    Friend Shared Function GetProductPriceScheduleList(ByVal strPriceScheduleCode As String, ByVal intItemStatusFilter As Integer) As DataTable
        Dim strSqlCommand As String
        strSqlCommand = "SELECT product.prod_code, product.prod_group, product.Description, schedprod.Price, Schedule.Start_Date"
        strSqlCommand += " FROM PUB.schedprod"
        strSqlCommand += " INNER JOIN PUB.Schedule ON schedprod.sched_code = Schedule.sched_code"
        strSqlCommand += " INNER JOIN PUB.product ON schedprod.SKU=product.SKU"
        ' A filter of 0 keeps active products, and 1 keeps inactive ones. Any other value adds no
        ' condition, so all products are returned.
        Select Case intItemStatusFilter
            Case 0
                ' The condition begins with AND and is appended straight after the product join,
                ' so it becomes part of that INNER JOIN's ON clause. Because the join is inner, a
                ' product failing it drops out just as it would in WHERE.
                strSqlCommand += " AND product.Active=1"
            Case 1
                strSqlCommand += " AND product.Active=0"
        End Select
        ' WHERE must come after the optional join condition. Appending it earlier would leave the
        ' "AND product.Active" text after WHERE instead of extending the ON clause.
        strSqlCommand += " WHERE schedprod.sched_code=?"
        strSqlCommand += " ORDER BY product.prod_code"
        Dim odtSchedule As DataTable
        Try
            Using ccnMoProConnection As New OdbcConnection(g_strMoProODBCConnectionString)
                ccnMoProConnection.Open()
                Using cmdMoProCommand As New OdbcCommand(strSqlCommand, ccnMoProConnection)
                    ' The single "?" in the WHERE clause receives the schedule code, so only that
                    ' schedule's rows are returned, ordered by product code.
                    cmdMoProCommand.Parameters.Add(New OdbcParameter("@sched_code", strPriceScheduleCode))
                    Using dadPriceScheduleList As Odbc.OdbcDataAdapter = New OdbcDataAdapter(cmdMoProCommand)
                        odtSchedule = New DataTable("Schedule")
                        dadPriceScheduleList.Fill(odtSchedule)
                    End Using
                End Using
                ccnMoProConnection.Close()
            End Using
        Catch excError As Exception
            'rethrow error
            Throw New System.ApplicationException("clsDbMoProSchedule.GetPriceScheduleList: Error retrieving data from table ""Schedule"": " & excError.Message, excError)
        End Try
        Return odtSchedule
    End Function

End Class
