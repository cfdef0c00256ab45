' Reads rows of the WOServiceDetails table through SqlClient and returns them as a single typed
' row, a typed table, or a typed dataset. Every method selects the same seven columns. Some add a
' WHERE clause, either from a Guid ID or from the caller's SqlParameter names. In that clause a
' string value is compared with LIKE in the Like variants and with equality everywhere else. The
' Sort variants also append an ORDER BY that must first pass CheckQualifiedOrderBy. A fresh typed
' object is then filled with SqlDataAdapter, and all methods but GetRecordLike run the command
' inside the caller's SqlTransaction.
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

Partial Friend NotInheritable Class clsDbWOServiceDetails

    #Region " Query Methods "

    ''' <summary>
    ''' Returns every matching row in a new typed dataset. The WHERE clause is built from the
    ''' parameter names, so the caller chooses both the columns and the values. The command is
    ''' created without a transaction. If the connection has a pending local transaction, SqlClient
    ''' refuses to execute it, and that error reaches the caller wrapped in an ApplicationException.
    ''' </summary>
    Friend Shared Function GetRecordLike(ByVal scConnection As SqlConnection, _
        ByVal ParamArray aspParams() As SqlParameter) As clsDsWOServiceDetails

        Dim dsReturnValue As clsDsWOServiceDetails
        Dim strSQL As String
        Dim aspParam As SqlParameter
        Dim astrWhere As System.Collections.Generic.List(Of String)

        Try
            astrWhere = New System.Collections.Generic.List(Of String)

            strSQL = "SELECT [ID], [WOServiceID], [ItemID], [ItemNumber], [ItemDescription], [Qty], [DateCreated] FROM [WOServiceDetails]"

            ' The column name is the parameter name with '@' trimmed, so @ItemNumber targets
            ' [ItemNumber]. A name without the leading '@' throws here, inside the Try. The catch
            ' below then wraps that exception in a second ApplicationException.
            For Each aspParam In aspParams
                If aspParam.ParameterName.StartsWith("@") = False Then _
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & _
                    aspParam.ParameterName)
                ' String values are compared with LIKE, so % and _ in the value act as wildcards,
                ' and all other types use equality. For example, @ItemNumber = "AB%" becomes
                ' "[ItemNumber] LIKE @ItemNumber" and matches AB1 or AB22. An Integer @Qty = 5
                ' becomes "[Qty] = @Qty".
                If TypeOf aspParam.Value Is String Then
                    astrWhere.Add("[" & aspParam.ParameterName.Trim(New Char() {"@"c}) & _
                        "] LIKE " & aspParam.ParameterName)
                Else
                    astrWhere.Add("[" & aspParam.ParameterName.Trim(New Char() {"@"c}) & _
                        "] = " & aspParam.ParameterName)
                End If
            Next aspParam

            ' An empty ParamArray adds no WHERE clause, so the whole table is returned. Two
            ' parameters join with AND, as in "WHERE [WOServiceID] = @WOServiceID AND [ItemNumber]
            ' LIKE @ItemNumber".
            If astrWhere.Count > 0 Then _
                strSQL &= " WHERE " & Join(astrWhere.ToArray, " AND ")

            Using scCommand As New SqlCommand(strSQL, scConnection)
                ' The caller's own SqlParameter objects are added to this command. An SqlParameter
                ' can belong to only one SqlParameterCollection at a time, so pass new parameter
                ' objects on each call rather than ones already added to another command.
                scCommand.Parameters.AddRange(aspParams)

                Using sdaAdapter As New SqlDataAdapter(scCommand)
                    dsReturnValue = New clsDsWOServiceDetails
                    ' Fill opens the connection if it is closed and closes it again afterwards; a
                    ' connection that was already open stays open. The rows go into the dataset
                    ' table named "WOServiceDetails".
                    sdaAdapter.Fill(dsReturnValue, "WOServiceDetails")
                End Using
            End Using

        Catch exp As Threading.ThreadAbortException
            ' A thread abort is rethrown as it is, so it is never wrapped. Every other failure,
            ' including the '@' check and SQL errors, becomes an ApplicationException whose
            ' message carries the original text and whose InnerException holds the original.
            Throw
        Catch exp As Exception
            Throw New ApplicationException("clsDbWOServiceDetails.GetRecord: Error retrieving data from table ""WOServiceDetails"": " & exp.Message, exp)
        End Try

        Return dsReturnValue

    End Function

#End Region ' " Query Methods "

#Region " Retrieve Single Row "

    ''' <summary>
    ''' Runs the unfiltered SELECT and keeps only the first row that Fill returns. The query has no
    ''' ORDER BY, so which row comes first is whatever order SQL Server returns. An empty table
    ''' yields Nothing.
    ''' </summary>
    Friend Shared Function GetDataRow(ByVal scConnection As SqlConnection, _
        ByVal stTransaction As SqlTransaction) As clsDbWOServiceDetails.clsDrWOServiceDetails

        Dim drReturnValue As clsDbWOServiceDetails.clsDrWOServiceDetails = Nothing
        Dim strSQL As String

        Try
            strSQL = "SELECT [ID], [WOServiceID], [ItemID], [ItemNumber], [ItemDescription], [Qty], [DateCreated] FROM [WOServiceDetails]"

            ' The command joins the caller's transaction. SqlClient requires that transaction to
            ' belong to scConnection, and passing Nothing is only accepted when the connection has
            ' no pending local transaction.
            Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
                Using sdaAdapter As New SqlDataAdapter(scCommand)
                    Using dtTable As New clsDbWOServiceDetails.clsDtWOServiceDetails
                        sdaAdapter.Fill(dtTable)

                        ' An empty result leaves drReturnValue as Nothing, so callers must test
                        ' for Nothing before reading the row.
                        If dtTable.Rows.Count > 0 Then
                            drReturnValue = DirectCast(dtTable.Rows(0), clsDbWOServiceDetails.clsDrWOServiceDetails)
                        End If
                    End Using
                End Using
            End Using

        Catch exp As Threading.ThreadAbortException
            Throw
        Catch exp As Exception
            Throw New ApplicationException("clsDbWOServiceDetails.GetDataRow: Error retrieving data from table ""WOServiceDetails"": " & exp.Message, _
                exp)
        End Try

        Return drReturnValue

    End Function

    Friend Shared Function GetDataRow(ByVal scConnection As SqlConnection, _
        ByVal stTransaction As SqlTransaction, _
        ByVal ParamArray aspParams() As SqlParameter) As clsDbWOServiceDetails.clsDrWOServiceDetails

        Dim drReturnValue As clsDbWOServiceDetails.clsDrWOServiceDetails = Nothing
        Dim strSQL As String
        Dim aspParam As SqlParameter
        Dim astrWhere As System.Collections.Generic.List(Of String)

        Try
            astrWhere = New System.Collections.Generic.List(Of String)

            strSQL = "SELECT [ID], [WOServiceID], [ItemID], [ItemNumber], [ItemDescription], [Qty], [DateCreated] FROM [WOServiceDetails]"

            ' Each parameter must start with '@'. Its name without the '@' becomes the bracketed
            ' column name, so the parameter names must match real columns, or SQL Server rejects
            ' the query when Fill runs.
            For Each aspParam In aspParams
                If aspParam.ParameterName.StartsWith("@") = False Then _
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & _
                    aspParam.ParameterName)
                ' Unlike the Like variants, this clause is always "=", so a string such as "AB%"
                ' only matches the literal text AB%.
                astrWhere.Add("[" & aspParam.ParameterName.Trim(New Char() {"@"c}) & _
                "] = " & aspParam.ParameterName)
            Next aspParam

            If astrWhere.Count > 0 Then _
                strSQL &= " WHERE " & Join(astrWhere.ToArray, " AND ")

            Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
                ' Adding the caller's parameters here ties them to this command; reuse them in a
                ' later call only as new SqlParameter objects.
                scCommand.Parameters.AddRange(aspParams)
                Using sdaAdapter As New SqlDataAdapter(scCommand)
                    Using dtTable As New clsDbWOServiceDetails.clsDtWOServiceDetails
                        sdaAdapter.Fill(dtTable)

                        If dtTable.Rows.Count > 0 Then
                            drReturnValue = DirectCast(dtTable.Rows(0), clsDbWOServiceDetails.clsDrWOServiceDetails)
                        End If
                    End Using
                End Using
            End Using

        Catch exp As Threading.ThreadAbortException
            Throw
        Catch exp As Exception
            Throw New ApplicationException("clsDbWOServiceDetails.GetDataRow: Error retrieving data from table ""WOServiceDetails"": " & exp.Message, _
                exp)
        End Try

        Return drReturnValue

    End Function

    ''' <summary>
    ''' Works like the parameter overload of GetDataRow, except that string values use LIKE. It
    ''' returns only the first matching row, or Nothing when no row matches.
    ''' </summary>
    Friend Shared Function GetDataRowLike(ByVal scConnection As SqlConnection, _
    ByVal stTransaction As SqlTransaction, _
    ByVal ParamArray aspParams() As SqlParameter) As clsDbWOServiceDetails.clsDrWOServiceDetails

        Dim drReturnValue As clsDbWOServiceDetails.clsDrWOServiceDetails = Nothing
        Dim strSQL As String
        Dim aspParam As SqlParameter
        Dim astrWhere As System.Collections.Generic.List(Of String)

        Try
            astrWhere = New System.Collections.Generic.List(Of String)

            strSQL = "SELECT [ID], [WOServiceID], [ItemID], [ItemNumber], [ItemDescription], [Qty], [DateCreated] FROM [WOServiceDetails]"

            For Each aspParam In aspParams
                If aspParam.ParameterName.StartsWith("@") = False Then _
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & _
                    aspParam.ParameterName)
                ' For example, @ItemDescription = "%cable%" becomes "[ItemDescription] LIKE
                ' @ItemDescription", while a Guid @WOServiceID stays an equality test.
                If TypeOf aspParam.Value Is String Then
                    astrWhere.Add("[" & aspParam.ParameterName.Trim(New Char() {"@"c}) & _
                        "] LIKE " & aspParam.ParameterName)
                Else
                    astrWhere.Add("[" & aspParam.ParameterName.Trim(New Char() {"@"c}) & _
                        "] = " & aspParam.ParameterName)
                End If
            Next aspParam

            ' With no parameters the query has no WHERE clause, and the method returns the first
            ' row of the whole table.
            If astrWhere.Count > 0 Then _
                strSQL &= " WHERE " & Join(astrWhere.ToArray, " AND ")

            Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
                scCommand.Parameters.AddRange(aspParams)
                Using sdaAdapter As New SqlDataAdapter(scCommand)
                    Using dtTable As New clsDbWOServiceDetails.clsDtWOServiceDetails
                        sdaAdapter.Fill(dtTable)

                        If dtTable.Rows.Count > 0 Then
                            ' Only the first matching row is returned even when the pattern
                            ' matches many; use GetDataTableLike to get them all.
                            drReturnValue = DirectCast(dtTable.Rows(0), clsDbWOServiceDetails.clsDrWOServiceDetails)
                        End If
                    End Using
                End Using
            End Using

        Catch exp As Threading.ThreadAbortException
            Throw
        Catch exp As Exception
            Throw New ApplicationException("clsDbWOServiceDetails.GetDataRow: Error retrieving data from table ""WOServiceDetails"": " & exp.Message, _
                exp)
        End Try

        Return drReturnValue

    End Function

    ''' <summary>
    ''' Looks up rows by the [ID] column and returns the first row filled, or Nothing when no row
    ''' has that ID.
    ''' </summary>
    Friend Shared Function GetDataRow(ByVal scConnection As SqlConnection, _
        ByVal stTransaction As SqlTransaction, _
        ByVal guidID As Guid) As clsDbWOServiceDetails.clsDrWOServiceDetails

        Dim drReturnValue As clsDbWOServiceDetails.clsDrWOServiceDetails = Nothing
        Dim strSQL As String

        Try
            strSQL = "SELECT [ID], [WOServiceID], [ItemID], [ItemNumber], [ItemDescription], [Qty], [DateCreated] FROM [WOServiceDetails] WHERE [ID] = @ID"

            Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
                ' AddWithValue infers the SQL type from the Guid value, so @ID is sent as a
                ' uniqueidentifier.
                scCommand.Parameters.AddWithValue("@ID", guidID)
                Using sdaAdapter As New SqlDataAdapter(scCommand)
                    Using dtTable As New clsDbWOServiceDetails.clsDtWOServiceDetails
                        sdaAdapter.Fill(dtTable)

                        If dtTable.Rows.Count > 0 Then
                            ' The cast names the same nested row type as the other overloads,
                            ' reached through its full namespace path.
                            drReturnValue = DirectCast(dtTable.Rows(0), Global.Valtatia.IP.Manager.clsDbWOServiceDetails.clsDrWOServiceDetails)
                        End If
                    End Using
                End Using
            End Using

        Catch exp As Threading.ThreadAbortException
            Throw
        Catch exp As Exception
            Throw New ApplicationException("clsDbWOServiceDetails.GetDataRow: Error retrieving data from table ""WOServiceDetails"": " & exp.Message, _
                exp)
        End Try

        Return drReturnValue

    End Function

#End Region ' " Retrieve Single Row "

#Region " Retrieve Table "

    ''' <summary>
    ''' Returns the whole table, unfiltered and unordered. An empty table comes back as an empty
    ''' typed table, not Nothing.
    ''' </summary>
    Friend Shared Function GetDataTable(ByVal scConnection As SqlConnection, _
        ByVal stTransaction As SqlTransaction) As clsDbWOServiceDetails.clsDtWOServiceDetails

        Dim dtReturnValue As clsDbWOServiceDetails.clsDtWOServiceDetails
        Dim strSQL As String

        Try
            strSQL = "SELECT [ID], [WOServiceID], [ItemID], [ItemNumber], [ItemDescription], [Qty], [DateCreated] FROM [WOServiceDetails]"

            Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
                Using sdaAdapter As New SqlDataAdapter(scCommand)
                    ' The typed table is created inside the Using blocks, but only the adapter and
                    ' the command are disposed, so the filled table outlives them and is returned.
                    dtReturnValue = New clsDbWOServiceDetails.clsDtWOServiceDetails
                    sdaAdapter.Fill(dtReturnValue)
                End Using
            End Using

        Catch exp As Threading.ThreadAbortException
            Throw
        Catch exp As Exception
            Throw New ApplicationException("clsDbWOServiceDetails.GetDataTable: Error retrieving data from table ""WOServiceDetails"": " & exp.Message, _
            exp)
        End Try

        Return dtReturnValue

    End Function

    ''' <summary>
    ''' Returns the whole table sorted by strOrderBy. For example, "DateCreated DESC" lists the
    ''' newest rows first.
    ''' </summary>
    Friend Shared Function GetDataTableSort(ByVal strOrderBy As String, _
    ByVal scConnection As SqlConnection, _
    ByVal stTransaction As SqlTransaction) As clsDbWOServiceDetails.clsDtWOServiceDetails

        Dim dtReturnValue As clsDbWOServiceDetails.clsDtWOServiceDetails
        Dim strSQL As String

        Try
            ' CheckQualifiedOrderBy runs while the string is built, so an invalid sort throws before any
            ' command is created or any query is sent.
            strSQL = "SELECT [ID], [WOServiceID], [ItemID], [ItemNumber], [ItemDescription], [Qty], [DateCreated] FROM [WOServiceDetails] ORDER BY " & CheckQualifiedOrderBy(strOrderBy)

            Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
                Using sdaAdapter As New SqlDataAdapter(scCommand)
                    dtReturnValue = New clsDbWOServiceDetails.clsDtWOServiceDetails
                    ' Fill loads the rows in the order the ORDER BY produced.
                    sdaAdapter.Fill(dtReturnValue)
                End Using
            End Using

        Catch exp As Threading.ThreadAbortException
            Throw
        Catch exp As Exception
            Throw New ApplicationException("clsDbWOServiceDetails.GetDataTable: Error retrieving data from table ""WOServiceDetails"": " & exp.Message, _
            exp)
        End Try

        Return dtReturnValue

    End Function

    ''' <summary>
    ''' Returns every row matching all parameters by equality, string values included. An empty
    ''' ParamArray returns the whole table.
    ''' </summary>
    Friend Shared Function GetDataTable(ByVal scConnection As SqlConnection, _
        ByVal stTransaction As SqlTransaction, _
        ByVal ParamArray aspParams() As SqlParameter) As clsDbWOServiceDetails.clsDtWOServiceDetails

        Dim dtReturnValue As clsDbWOServiceDetails.clsDtWOServiceDetails
        Dim strSQL As String
        Dim aspParam As SqlParameter
        Dim astrWhere As System.Collections.Generic.List(Of String)

        Try
            astrWhere = New System.Collections.Generic.List(Of String)

            strSQL = "SELECT [ID], [WOServiceID], [ItemID], [ItemNumber], [ItemDescription], [Qty], [DateCreated] FROM [WOServiceDetails]"

            ' Any parameter missing its '@' aborts the call before SQL runs; the exception reaches
            ' the caller wrapped in an ApplicationException.
            For Each aspParam In aspParams
                If aspParam.ParameterName.StartsWith("@") = False Then _
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & _
                    aspParam.ParameterName)
                astrWhere.Add("[" & aspParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & aspParam.ParameterName)
            Next aspParam

            If astrWhere.Count > 0 Then _
                strSQL &= " WHERE " & Join(astrWhere.ToArray, " AND ")

            Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
                scCommand.Parameters.AddRange(aspParams)
                Using sdaAdapter As New SqlDataAdapter(scCommand)
                    dtReturnValue = New clsDbWOServiceDetails.clsDtWOServiceDetails
                    sdaAdapter.Fill(dtReturnValue)
                End Using
            End Using

        Catch exp As Threading.ThreadAbortException
            Throw
        Catch exp As Exception
            Throw New ApplicationException("clsDbWOServiceDetails.GetDataTable: Error retrieving data from table ""WOServiceDetails"": " & exp.Message, _
                exp)
        End Try

        Return dtReturnValue

    End Function

    Friend Shared Function GetDataTableSort(ByVal strOrderBy As String, _
        ByVal scConnection As SqlConnection, _
        ByVal stTransaction As SqlTransaction, _
        ByVal ParamArray aspParams() As SqlParameter) As clsDbWOServiceDetails.clsDtWOServiceDetails

        Dim dtReturnValue As clsDbWOServiceDetails.clsDtWOServiceDetails
        Dim strSQL As String
        Dim aspParam As SqlParameter
        Dim astrWhere As System.Collections.Generic.List(Of String)

        Try
            astrWhere = New System.Collections.Generic.List(Of String)

            strSQL = "SELECT [ID], [WOServiceID], [ItemID], [ItemNumber], [ItemDescription], [Qty], [DateCreated] FROM [WOServiceDetails]"

            For Each aspParam In aspParams
                If aspParam.ParameterName.StartsWith("@") = False Then _
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & _
                    aspParam.ParameterName)
                astrWhere.Add("[" & aspParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & aspParam.ParameterName)
            Next aspParam

            If astrWhere.Count > 0 Then _
                strSQL &= " WHERE " & Join(astrWhere.ToArray, " AND ")
            ' ORDER BY must follow WHERE in SQL, so it is appended last. Because the check runs
            ' after the parameter loop, a bad '@' name is reported before a bad sort string.
            strSQL &= " ORDER BY " & CheckQualifiedOrderBy(strOrderBy)

            Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
                scCommand.Parameters.AddRange(aspParams)
                Using sdaAdapter As New SqlDataAdapter(scCommand)
                    dtReturnValue = New clsDbWOServiceDetails.clsDtWOServiceDetails
                    sdaAdapter.Fill(dtReturnValue)
                End Using
            End Using

        Catch exp As Threading.ThreadAbortException
            Throw
        Catch exp As Exception
            Throw New ApplicationException("clsDbWOServiceDetails.GetDataTable: Error retrieving data from table ""WOServiceDetails"": " & exp.Message, _
                exp)
        End Try

        Return dtReturnValue

    End Function

    ''' <summary>
    ''' Returns every matching row, using LIKE for string values and equality for the rest. With no
    ''' parameters it returns the whole table.
    ''' </summary>
    Friend Shared Function GetDataTableLike(ByVal scConnection As SqlConnection, _
    ByVal stTransaction As SqlTransaction, _
    ByVal ParamArray aspParams() As SqlParameter) As clsDbWOServiceDetails.clsDtWOServiceDetails

        Dim dtReturnValue As clsDbWOServiceDetails.clsDtWOServiceDetails
        Dim strSQL As String
        Dim aspParam As SqlParameter
        Dim astrWhere As System.Collections.Generic.List(Of String)

        Try
            astrWhere = New System.Collections.Generic.List(Of String)

            strSQL = "SELECT [ID], [WOServiceID], [ItemID], [ItemNumber], [ItemDescription], [Qty], [DateCreated] FROM [WOServiceDetails]"

            For Each aspParam In aspParams
                If aspParam.ParameterName.StartsWith("@") = False Then _
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & _
                    aspParam.ParameterName)
                ' The test is on the runtime type of the value. A string holding digits, such as
                ' "5", still uses LIKE.
                If TypeOf aspParam.Value Is String Then
                    astrWhere.Add("[" & aspParam.ParameterName.Trim(New Char() {"@"c}) & _
                        "] LIKE " & aspParam.ParameterName)
                Else
                    astrWhere.Add("[" & aspParam.ParameterName.Trim(New Char() {"@"c}) & _
                        "] = " & aspParam.ParameterName)
                End If
            Next aspParam

            If astrWhere.Count > 0 Then _
                strSQL &= " WHERE " & Join(astrWhere.ToArray, " AND ")

            Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
                scCommand.Parameters.AddRange(aspParams)
                Using sdaAdapter As New SqlDataAdapter(scCommand)
                    dtReturnValue = New clsDbWOServiceDetails.clsDtWOServiceDetails
                    sdaAdapter.Fill(dtReturnValue)
                End Using
            End Using

        Catch exp As Threading.ThreadAbortException
            Throw
        Catch exp As Exception
            Throw New ApplicationException("clsDbWOServiceDetails.GetDataTable: Error retrieving data from table ""WOServiceDetails"": " & exp.Message, _
                exp)
        End Try

        Return dtReturnValue

    End Function

    Friend Shared Function GetDataTableLikeSort(ByVal strOrderBy As String, _
    ByVal scConnection As SqlConnection, _
    ByVal stTransaction As SqlTransaction, _
    ByVal ParamArray aspParams() As SqlParameter) As clsDbWOServiceDetails.clsDtWOServiceDetails

        Dim dtReturnValue As clsDbWOServiceDetails.clsDtWOServiceDetails
        Dim strSQL As String
        Dim aspParam As SqlParameter
        Dim astrWhere As System.Collections.Generic.List(Of String)

        Try
            astrWhere = New System.Collections.Generic.List(Of String)

            strSQL = "SELECT [ID], [WOServiceID], [ItemID], [ItemNumber], [ItemDescription], [Qty], [DateCreated] FROM [WOServiceDetails]"

            For Each aspParam In aspParams
                If aspParam.ParameterName.StartsWith("@") = False Then _
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & _
                    aspParam.ParameterName)
                If TypeOf aspParam.Value Is String Then
                    astrWhere.Add("[" & aspParam.ParameterName.Trim(New Char() {"@"c}) & _
                        "] LIKE " & aspParam.ParameterName)
                Else
                    astrWhere.Add("[" & aspParam.ParameterName.Trim(New Char() {"@"c}) & _
                        "] = " & aspParam.ParameterName)
                End If
            Next aspParam

            If astrWhere.Count > 0 Then _
                strSQL &= " WHERE " & Join(astrWhere.ToArray, " AND ")
            ' The sort text passes CheckQualifiedOrderBy before it is concatenated. A rejected
            ' sort throws ArgumentException, which the catch wraps in an ApplicationException.
            strSQL &= " ORDER BY " & CheckQualifiedOrderBy(strOrderBy)

            Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
                scCommand.Parameters.AddRange(aspParams)
                Using sdaAdapter As New SqlDataAdapter(scCommand)
                    dtReturnValue = New clsDbWOServiceDetails.clsDtWOServiceDetails
                    sdaAdapter.Fill(dtReturnValue)
                End Using
            End Using

        Catch exp As Threading.ThreadAbortException
            Throw
        Catch exp As Exception
            Throw New ApplicationException("clsDbWOServiceDetails.GetDataTable: Error retrieving data from table ""WOServiceDetails"": " & exp.Message, _
                exp)
        End Try

        Return dtReturnValue

    End Function

    ''' <summary>
    ''' Returns all rows whose [ID] equals guidID in a typed table, which is empty rather than
    ''' Nothing when none match.
    ''' </summary>
    Friend Shared Function GetDataTable(ByVal scConnection As SqlConnection, _
        ByVal stTransaction As SqlTransaction, _
        ByVal guidID As Guid) As clsDbWOServiceDetails.clsDtWOServiceDetails

        Dim dtReturnValue As clsDbWOServiceDetails.clsDtWOServiceDetails
        Dim strSQL As String

        Try
            strSQL = "SELECT [ID], [WOServiceID], [ItemID], [ItemNumber], [ItemDescription], [Qty], [DateCreated] FROM [WOServiceDetails] WHERE [ID] = @ID"

            Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
                scCommand.Parameters.AddWithValue("@ID", guidID)
                Using sdaAdapter As New SqlDataAdapter(scCommand)
                    dtReturnValue = New clsDbWOServiceDetails.clsDtWOServiceDetails
                    sdaAdapter.Fill(dtReturnValue)
                End Using
            End Using

        Catch exp As Threading.ThreadAbortException
            Throw
        Catch exp As Exception
            Throw New ApplicationException("clsDbWOServiceDetails.GetDataTable: Error retrieving data from table ""WOServiceDetails"": " & exp.Message, _
                exp)
        End Try

        Return dtReturnValue

    End Function

    ''' <summary>
    ''' Filters on [ID] and then sorts. The ORDER BY only changes the result when more than one row
    ''' has that ID.
    ''' </summary>
    Friend Shared Function GetDataTableSort(ByVal strOrderBy As String, _
        ByVal scConnection As SqlConnection, _
        ByVal stTransaction As SqlTransaction, _
        ByVal guidID As Guid) As clsDbWOServiceDetails.clsDtWOServiceDetails

        Dim dtReturnValue As clsDbWOServiceDetails.clsDtWOServiceDetails
        Dim strSQL As String

        Try
            ' The sort string is validated as the SQL text is built, so no command exists yet when
            ' it fails.
            strSQL = "SELECT [ID], [WOServiceID], [ItemID], [ItemNumber], [ItemDescription], [Qty], [DateCreated] FROM [WOServiceDetails] WHERE [ID] = @ID ORDER BY " & CheckQualifiedOrderBy(strOrderBy)

            Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
                scCommand.Parameters.AddWithValue("@ID", guidID)
                Using sdaAdapter As New SqlDataAdapter(scCommand)
                    dtReturnValue = New clsDbWOServiceDetails.clsDtWOServiceDetails
                    sdaAdapter.Fill(dtReturnValue)
                End Using
            End Using

        Catch exp As Threading.ThreadAbortException
            Throw
        Catch exp As Exception
            Throw New ApplicationException("clsDbWOServiceDetails.GetDataTable: Error retrieving data from table ""WOServiceDetails"": " & exp.Message, _
                exp)
        End Try

        Return dtReturnValue

    End Function

#End Region ' "Retrieve Table"

#Region " Retrieve DataSet "

    ''' <summary>
    ''' Fills a new typed dataset with the whole table under the table name "WOServiceDetails",
    ''' unfiltered and unordered.
    ''' </summary>
    Friend Shared Function GetDataSet(ByVal scConnection As SqlConnection, _
        ByVal stTransaction As SqlTransaction) As clsDsWOServiceDetails

        Dim dsReturnValue As clsDsWOServiceDetails
        Dim strSQL As String

        Try
            strSQL = "SELECT [ID], [WOServiceID], [ItemID], [ItemNumber], [ItemDescription], [Qty], [DateCreated] FROM [WOServiceDetails]"

            Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
                Using sdaAdapter As New SqlDataAdapter(scCommand)
                    dsReturnValue = New clsDsWOServiceDetails
                    sdaAdapter.Fill(dsReturnValue, "WOServiceDetails")
                End Using
            End Using

        Catch exp As Threading.ThreadAbortException
            Throw
        Catch exp As Exception
            Throw New ApplicationException("clsDbWOServiceDetails.GetDataSet: Error retrieving data from table ""WOServiceDetails"": " & exp.Message, _
                exp)
        End Try

        Return dsReturnValue

    End Function

    ''' <summary>
    ''' A sort string that fails CheckQualifiedOrderBy surfaces as an ApplicationException wrapping the
    ''' ArgumentException.
    ''' </summary>
    Friend Shared Function GetDataSetSort(ByVal strOrderBy As String, _
    ByVal scConnection As SqlConnection, _
    ByVal stTransaction As SqlTransaction) As clsDsWOServiceDetails

        Dim dsReturnValue As clsDsWOServiceDetails
        Dim strSQL As String

        Try
            ' For example, "Qty DESC, ItemNumber" sorts by quantity descending, and rows with the
            ' same quantity by item number ascending.
            strSQL = "SELECT [ID], [WOServiceID], [ItemID], [ItemNumber], [ItemDescription], [Qty], [DateCreated] FROM [WOServiceDetails] ORDER BY " & CheckQualifiedOrderBy(strOrderBy)

            Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
                Using sdaAdapter As New SqlDataAdapter(scCommand)
                    dsReturnValue = New clsDsWOServiceDetails
                    ' The table name passed to Fill decides which dataset table receives the rows,
                    ' so it must stay "WOServiceDetails" to match the other dataset methods.
                    sdaAdapter.Fill(dsReturnValue, "WOServiceDetails")
                End Using
            End Using

        Catch exp As Threading.ThreadAbortException
            Throw
        Catch exp As Exception
            Throw New ApplicationException("clsDbWOServiceDetails.GetDataSet: Error retrieving data from table ""WOServiceDetails"": " & exp.Message, _
                exp)
        End Try

        Return dsReturnValue

    End Function

    ''' <summary>
    ''' Returns a typed dataset holding the rows that match all parameters by equality. With no
    ''' parameters it holds the whole table.
    ''' </summary>
    Friend Shared Function GetDataSet(ByVal scConnection As SqlConnection, _
        ByVal stTransaction As SqlTransaction, _
        ByVal ParamArray aspParams() As SqlParameter) As clsDsWOServiceDetails

        Dim dsReturnValue As clsDsWOServiceDetails
        Dim strSQL As String
        Dim aspParam As SqlParameter
        Dim astrWhere As System.Collections.Generic.List(Of String)

        Try
            astrWhere = New System.Collections.Generic.List(Of String)

            strSQL = "SELECT [ID], [WOServiceID], [ItemID], [ItemNumber], [ItemDescription], [Qty], [DateCreated] FROM [WOServiceDetails]"

            For Each aspParam In aspParams
                If aspParam.ParameterName.StartsWith("@") = False Then _
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & _
                    aspParam.ParameterName)
                ' As in the other equality overloads, each parameter name without its '@' becomes
                ' the column compared, e.g. @ItemID gives "[ItemID] = @ItemID".
                astrWhere.Add("[" & aspParam.ParameterName.Trim(New Char() {"@"c}) & _
                    "] = " & aspParam.ParameterName)
            Next aspParam

            If astrWhere.Count > 0 Then _
                strSQL &= " WHERE " & Join(astrWhere.ToArray, " AND ")

            Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
                scCommand.Parameters.AddRange(aspParams)
                Using sdaAdapter As New SqlDataAdapter(scCommand)
                    dsReturnValue = New clsDsWOServiceDetails
                    sdaAdapter.Fill(dsReturnValue, "WOServiceDetails")
                End Using
            End Using

        Catch exp As Threading.ThreadAbortException
            Throw
        Catch exp As Exception
            Throw New ApplicationException("clsDbWOServiceDetails.GetDataSet: Error retrieving data from table ""WOServiceDetails"": " & exp.Message, _
                exp)
        End Try

        Return dsReturnValue

    End Function

#End Region ' " Retrieve DataSet "

#Region " Helpers "

    ' Accepts only a comma-separated list of column names, each optionally followed by ASC or DESC.
    Private Shared Function CheckQualifiedOrderBy(ByVal strOrderBy As String) As String

        ' Each list item is an optional qualifier followed by a dot, then a name; either part may
        ' be in square brackets and consists of \w characters (letters, digits, underscore). An
        ' optional ASC or DESC in any letter case may follow, and commas with any whitespace
        ' separate items. "[WOServiceDetails].[Qty] desc , ItemNumber" passes. "Qty+1", "Item
        ' Number" and an empty string fail, since at least one name is required. Passing Nothing
        ' makes Regex.IsMatch throw ArgumentNullException.
        If Not Regex.IsMatch(strOrderBy, _
            "^\s*(\[?\w+\]?\.)?\[?\w+\]?(\s+(ASC|DESC))?\s*(,\s*(\[?\w+\]?\.)?\[?\w+\]?(\s+(ASC|DESC))?\s*)*$", _
            RegexOptions.IgnoreCase) Then _
            Throw New ArgumentException("Invalid sort order: " & strOrderBy)

        ' The input is returned unchanged, surrounding whitespace included, and is concatenated
        ' into the SQL exactly as given.
        Return strOrderBy

    End Function

#End Region ' " Helpers "

End Class
