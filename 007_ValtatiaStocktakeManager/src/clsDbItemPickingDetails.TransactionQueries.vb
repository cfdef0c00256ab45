Imports System.Data.SqlClient

Partial Friend NotInheritable Class clsDbItemPickingDetails

#Region "Methods - Queries"
    ''' <summary>Get all data for records in the ItemPickingDetails table where the given parameter values are LIKE the actual values.</summary>
    ''' <param name="scConnection">The connection to use for database access.</param>
    ''' <param name="aspParams">The set of paramaters used to match records in the DB.</param>
    ''' <returns>Returns an instance of clsDsItemPickingDetails containing the record(s).</returns>
    Friend Shared Function GetRecordLike(ByVal scConnection As SqlConnection, ByVal ParamArray aspParams() As SqlParameter) As clsDsItemPickingDetails
        ' Runs without a transaction, so it fails with InvalidOperationException when scConnection
        ' has a pending local transaction; the overloads taking stTransaction cover that case.
        ' With an empty parameter array no WHERE is added and every row of the table is read into
        ' the DataSet.
        Dim dsItemPickingDetails As clsDsItemPickingDetails   ' Typed DataSet to fill and return.

        ' The missing '@' check below throws inside this Try, so its ApplicationException reaches
        ' the caller wrapped in a second ApplicationException whose message ends with the first
        ' one's text.
        Try
            ' -----------------------------------------------------------------------------------------
            ' Build the query, processing the parameters into a array to be concatenated into the 
            ' WHERE clause, so we can build a query string dynamically in code.
            ' -----------------------------------------------------------------------------------------
            Dim lstrWhereElements As New List(Of String)   ' Conditions to be concatenated to the SQL.
            ' Each parameter name, minus its '@', is used as the column name, so "@ItemCode"
            ' becomes "[ItemCode] LIKE @ItemCode". The name must therefore match a column of
            ' ItemPickingDetails or the server rejects the query. The .NET type of Value decides
            ' LIKE or '=', not the column type: a number passed as a String is compared with LIKE,
            ' and DBNull.Value is not a String, so it gets '='.
            Dim spParam As SqlParameter                    ' Loop SqlParameter variable.

            ' This is the bit we start with. This selects everything for the table when executed if there are no records.
            Dim strSQL As String = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] FROM [ItemPickingDetails]"

            ' -----------------------------------------------------------------------------------------
            '   Process the dynamic elements and the parameter list, to  put the SQL query together...
            ' -----------------------------------------------------------------------------------------

            ' Process parameter array/list: Note that each SQL Types need to be considered to handle text, etc...
            For Each spParam In aspParams
                ' Check the parameter has a leading @.
                If Not spParam.ParameterName.StartsWith("@") Then
                    ' The user did not include an @ at the beginning of the paramater name.
                    Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                Else
                    ' Parameter name contains @, if it is a string compare as a match...
                    If TypeOf (spParam.Value) Is String Then
                        ' A condition on a string, do a LIKE comparison...
                        lstrWhereElements.Add("[" & spParam.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & spParam.ParameterName)
                    Else
                        ' Check equals on any other type. NULLs in the DB will not match here...
                        lstrWhereElements.Add("[" & spParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & spParam.ParameterName)
                    End If
                End If
            Next

            ' -----------------------------------------------------------------------------------------
            ' Append the filter/WHERE information...
            ' -----------------------------------------------------------------------------------------
            If lstrWhereElements.Count > 0 Then
                ' Conditions are joined with AND, so a row must satisfy all of them. Example:
                ' @ItemCode = "AB%" and @Qty = 3 give " WHERE [ItemCode] LIKE @ItemCode AND [Qty]
                ' = @Qty".
                strSQL &= " WHERE " & Join(lstrWhereElements.ToArray(), " AND ")
            End If

            ' -----------------------------------------------------------------------------------------
            '   Use a Command and Adapter to get the data...
            ' -----------------------------------------------------------------------------------------

            Using sqlComm As New SqlCommand(strSQL, scConnection)
                ' The same SqlParameter objects are attached to the command, so the placeholders
                ' built above find their values by name. A SqlParameter can belong to only one
                ' parameter collection, so passing an instance already added to another command
                ' makes AddRange throw ArgumentException.
                sqlComm.Parameters.AddRange(aspParams)

                ' Fill opens scConnection if it is closed and closes it again afterwards; a
                ' connection that is already open is left open.
                Using sdaAdapter As New SqlDataAdapter(sqlComm)
                    dsItemPickingDetails = New clsDsItemPickingDetails
                    ' The table name makes the rows land in the typed DataSet's ItemPickingDetails
                    ' table; without it Fill maps the result to a table named "Table" instead.
                    sdaAdapter.Fill(dsItemPickingDetails, "ItemPickingDetails")
                End Using
            End Using

        Catch ex As System.Threading.ThreadAbortException
            ' Caught ahead of the general handler so a thread abort passes through unwrapped; this
            ' Catch must stay above Catch ex As Exception.
            Throw

        Catch ex As Exception
            ' Every other failure, SQL errors included, is wrapped with the original as
            ' InnerException, so the SqlException details stay reachable.
            Throw New ApplicationException("clsDbItemPickingDetails.GetRecord: Error retrieving data from table ""ItemPickingDetails"": " & _
                                           ex.Message, ex)
        End Try

        ' Only reached when Fill completed, so the DataSet is always created here; it may hold
        ' zero rows.
        Return dsItemPickingDetails
    End Function

#Region "DataRow Queries"
    ''' <summary>Get all data for a single record in the ItemPickingDetails table.


    ''' </summary>
    ''' <param name="scConnection">The connection to use for database access.</param>
    ''' <param name="stTransaction">The transaction for the query to be included in.</param>
    ''' <returns>Returns an instance of a clsDtItemPickingDetails DataRow containing the data found.</returns>
    Friend Shared Function GetDataRow(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As clsDrItemPickingDetails
        ' Reads the whole table and keeps the first row only. Without ORDER BY, SQL Server does
        ' not define which row comes first, so repeated calls can return different rows.
        Dim drItemPickingDetails As clsDrItemPickingDetails = Nothing    ' Typed DataRow to load.
        Dim strSQL As String                                             ' SQL Query.

        Try
            ' -----------------------------------------------------------------------------------------
            '   Set the SQL query to retrieve a single record, passing back all the fields...
            ' -----------------------------------------------------------------------------------------
            strSQL = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] FROM [ItemPickingDetails]"

            ' -----------------------------------------------------------------------------------------
            '   Use a Command and Adapter to get the data...
            ' -----------------------------------------------------------------------------------------
            Using sqlComm As New SqlCommand(strSQL, scConnection, stTransaction)
                ' When scConnection has a pending local transaction, stTransaction must be that
                ' transaction; Nothing is accepted only when none is open.
                Using sdaAdapter As New SqlDataAdapter(sqlComm)
                    Using dtItemPickingDetails As New clsDtItemPickingDetails
                        ' The typed DataTable is filled directly, so no table-name mapping is
                        ' involved.
                        sdaAdapter.Fill(dtItemPickingDetails)

                        ' With no rows, drItemPickingDetails stays Nothing, and that is what the
                        ' caller receives.
                        If dtItemPickingDetails.Rows.Count > 0 Then
                            ' DirectCast relies on clsDtItemPickingDetails creating
                            ' clsDrItemPickingDetails rows; any other row type raises
                            ' InvalidCastException, which is wrapped below. Rows after the first
                            ' are dropped.
                            drItemPickingDetails = DirectCast(dtItemPickingDetails.Rows(0), clsDrItemPickingDetails)
                        End If
                    End Using
                End Using
            End Using

        Catch ex As System.Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbItemPickingDetails.GetDataRow: Error retrieving data from table ""ItemPickingDetails"": " & _
                                           ex.Message, ex)
        End Try

        ' Nothing means no row was found; callers must check before using the row.
        Return drItemPickingDetails
    End Function

    ''' <summary>Get all data for records in the ItemPickingDetails table where the given parameter values match the actual values.</summary>
    ''' <param name="scConnection">The connection to use for database access.</param>
    ''' <param name="stTransaction">The transaction for the query to be included in.</param>
    ''' <param name="aspParams">The set of paramaters used to match records in the DB.</param>
    ''' <returns>Returns an instance of a clsDtItemPickingDetails DataRow containing the data found.</returns>
    Friend Shared Function GetDataRow(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, _
                                          ByVal ParamArray aspParams() As SqlParameter) As clsDrItemPickingDetails
        ' Exact-match variant: every parameter, strings included, becomes '=', so '%' and '_'
        ' inside a value are compared literally. A parameter whose value is DBNull.Value yields
        ' "[Col] = NULL", which does not match NULL columns under SQL Server's default ANSI_NULLS
        ' setting.
        Dim drItemPickingDetails As clsDrItemPickingDetails = Nothing    ' Typed DataRow to load.

        Try
            ' -----------------------------------------------------------------------------------------
            ' Build the WHERE condition, processing the parameters into a array to be concatenated, 
            ' so we can build a query dynamically in code.
            ' -----------------------------------------------------------------------------------------
            Dim lstrWhereElements As New List(Of String)   ' Conditions to be concatenated to the SQL.
            ' As in the other builders, the parameter name without '@' is taken as the column
            ' name, e.g. "@ItemPickingID" gives "[ItemPickingID] = @ItemPickingID".
            Dim spParam As SqlParameter                    ' Loop SqlParameter variable.

            ' This is the bit we start with. This selects everything for the table and everything for the single row.
            Dim strSQL As String = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] FROM [ItemPickingDetails]"

            ' -----------------------------------------------------------------------------------------
            '   Process the dynamic elements and the parameter list, to  put the SQL query together...
            ' -----------------------------------------------------------------------------------------

            ' Process parameter array/list: Note that each SQL Types need to be considered to handle text, etc...
            For Each spParam In aspParams
                ' Check the parameter has a leading @.
                If Not spParam.ParameterName.StartsWith("@") Then
                    ' The user did not include an @ at the beginning of the paramater name.
                    Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                Else
                    ' Param name contains @, check equals on any type. NULLs in the DB will not match here...
                    lstrWhereElements.Add("[" & spParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & spParam.ParameterName)
                End If
            Next

            ' -----------------------------------------------------------------------------------------
            ' Append the filter/WHERE information...
            ' -----------------------------------------------------------------------------------------
            If lstrWhereElements.Count > 0 Then
                ' All conditions must hold. When several rows match, only the first is returned,
                ' and which one comes first is not defined without ORDER BY.
                strSQL &= " WHERE " & Join(lstrWhereElements.ToArray(), " AND ")
            End If

            ' -----------------------------------------------------------------------------------------
            '   Use a Command and Adapter to get the data...
            ' -----------------------------------------------------------------------------------------
            Using sqlComm As New SqlCommand(strSQL, scConnection, stTransaction)
                ' Placeholder names in the WHERE text come from these same parameters, so they
                ' always line up; reusing instances already attached to another command makes this
                ' throw.
                sqlComm.Parameters.AddRange(aspParams)

                Using sdaAdapter As New SqlDataAdapter(sqlComm)
                    Using dtItemPickingDetails As New clsDtItemPickingDetails
                        sdaAdapter.Fill(dtItemPickingDetails)

                        If dtItemPickingDetails.Rows.Count > 0 Then
                            ' Only the first matching row is kept; callers needing every match use
                            ' the DataTable overloads.
                            drItemPickingDetails = DirectCast(dtItemPickingDetails.Rows(0), clsDrItemPickingDetails)
                        End If
                    End Using
                End Using
            End Using

        Catch ex As System.Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbItemPickingDetails.GetDataRow: Error retrieving data from table ""ItemPickingDetails"": " & _
                                           ex.Message, ex)
        End Try

        ' Nothing when no row matched the conditions.
        Return drItemPickingDetails
    End Function

    ''' <summary>Get all data for records in the ItemPickingDetails table where the given parameter values are LIKE the actual values.</summary>
    ''' <param name="scConnection">The connection to use for database access.</param>
    ''' <param name="stTransaction">The transaction for the query to be included in.</param>
    ''' <param name="aspParams">The set of paramaters used to match records in the DB.</param>
    ''' <returns>Returns an instance of a clsDtItemPickingDetails DataRow containing the data found.</returns>
    Friend Shared Function GetDataRowLike(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, _
                                          ByVal ParamArray aspParams() As SqlParameter) As clsDrItemPickingDetails
        ' String values become LIKE, so wildcards come from the caller: "AB%" matches codes
        ' starting with AB, while "AB" alone matches only values equal to AB. Non-string values
        ' are still compared with '='.
        Dim drItemPickingDetails As clsDrItemPickingDetails = Nothing    ' Typed DataRow to load.

        Try
            ' -----------------------------------------------------------------------------------------
            ' Build the query, processing the parameters into a array to be concatenated into the 
            ' WHERE clause, so we can build a query string dynamically in code.
            ' -----------------------------------------------------------------------------------------
            Dim lstrWhereElements As New List(Of String)   ' Conditions to be concatenated to the SQL.
            Dim spParam As SqlParameter                    ' Loop SqlParameter variable.

            ' This is the bit we start with. This selects everything for the table and everything for the single row.
            Dim strSQL As String = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] FROM [ItemPickingDetails]"

            ' -----------------------------------------------------------------------------------------
            '   Process the dynamic elements and the parameter list, to  put the SQL query together...
            ' -----------------------------------------------------------------------------------------

            ' Process parameter array/list: Note that each SQL Types need to be considered to handle text, etc...
            For Each spParam In aspParams
                ' Check the parameter has a leading @.
                If Not spParam.ParameterName.StartsWith("@") Then
                    ' The user did not include an @ at the beginning of the paramater name.
                    Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                Else
                    ' Parameter name contains @, if it is a string compare as a match...
                    If TypeOf (spParam.Value) Is String Then
                        ' A condition on a string, do a LIKE comparison...
                        lstrWhereElements.Add("[" & spParam.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & spParam.ParameterName)
                    Else
                        ' Check equals on any other type. NULLs in the DB will not match here...
                        lstrWhereElements.Add("[" & spParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & spParam.ParameterName)
                    End If
                End If
            Next

            ' -----------------------------------------------------------------------------------------
            ' Append the filter/WHERE information...
            ' -----------------------------------------------------------------------------------------
            If lstrWhereElements.Count > 0 Then
                ' Several string parameters can each be a pattern; a row is returned only if every
                ' pattern and every '=' condition matches, and then only the first such row.
                strSQL &= " WHERE " & Join(lstrWhereElements.ToArray(), " AND ")
            End If

            ' -----------------------------------------------------------------------------------------
            '   Use a Command and Adapter to get the data...
            ' -----------------------------------------------------------------------------------------
            Using sqlComm As New SqlCommand(strSQL, scConnection, stTransaction)
                ' Values are sent as parameters, so pattern characters are interpreted by LIKE on
                ' the server, not by string building here.
                sqlComm.Parameters.AddRange(aspParams)

                Using sdaAdapter As New SqlDataAdapter(sqlComm)
                    Using dtItemPickingDetails As New clsDtItemPickingDetails
                        sdaAdapter.Fill(dtItemPickingDetails)

                        If dtItemPickingDetails.Rows.Count > 0 Then
                            ' Same cast rule as the other row lookups; further matches are
                            ' dropped.
                            drItemPickingDetails = DirectCast(dtItemPickingDetails.Rows(0), clsDrItemPickingDetails)
                        End If
                    End Using
                End Using
            End Using

        Catch ex As System.Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbItemPickingDetails.GetDataRow: Error retrieving data from table ""ItemPickingDetails"": " & _
                                           ex.Message, ex)
        End Try

        Return drItemPickingDetails
    End Function

    ''' <summary>Get all data for a single record in the ItemPickingDetails table.


    ''' </summary>
    ''' <param name="scConnection">The connection to use for database access.</param>
    ''' <param name="stTransaction">The transaction for the query to be included in.</param>
    ''' <param name="guidID">The unique identifier of the record.</param>
    ''' <returns>Returns an instance of a clsDtItemPickingDetails DataRow containing the data found.</returns>
    Friend Shared Function GetDataRow(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal guidID As Guid) As clsDrItemPickingDetails
        ' Lookup by the ID column; returns Nothing when no row carries that ID.
        Dim drItemPickingDetails As clsDrItemPickingDetails = Nothing    ' Typed DataRow to load.
        Dim strSQL As String                                             ' SQL Query.

        Try
            ' -----------------------------------------------------------------------------------------
            '   Set the SQL query to retrieve a single record, passing back all the fields...
            ' -----------------------------------------------------------------------------------------
            strSQL = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] FROM [ItemPickingDetails]"
            ' The placeholder here must keep the same name as the parameter added below, or the
            ' server reports an undeclared variable.
            strSQL &= " WHERE [ID] = @ID"

            ' -----------------------------------------------------------------------------------------
            '   Use a Command and Adapter to get the data...
            ' -----------------------------------------------------------------------------------------
            Using sqlComm As New SqlCommand(strSQL, scConnection, stTransaction)
                ' AddWithValue infers SqlDbType.UniqueIdentifier from the Guid, matching a
                ' uniqueidentifier ID column without conversion.
                sqlComm.Parameters.AddWithValue("@ID", guidID)

                Using sdaAdapter As New SqlDataAdapter(sqlComm)
                    Using dtItemPickingDetails As New clsDtItemPickingDetails
                        sdaAdapter.Fill(dtItemPickingDetails)

                        If dtItemPickingDetails.Rows.Count > 0 Then
                            drItemPickingDetails = DirectCast(dtItemPickingDetails.Rows(0), clsDrItemPickingDetails)
                        End If
                    End Using
                End Using
            End Using

        Catch ex As System.Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbItemPickingDetails.GetDataRow: Error retrieving data from table ""ItemPickingDetails"": " & _
                                           ex.Message, ex)
        End Try

        Return drItemPickingDetails
    End Function
#End Region
#Region "DataTable Queries"
    ''' <summary>Get all data for all records in the ItemPickingDetails table.


    ''' </summary>
    ''' <param name="scConnection">The connection to use for database access.</param>
    ''' <param name="stTransaction">The transaction for the query to be included in.</param>
    ''' <returns>Returns an instance of a clsDtItemPickingDetails DataTable containing the data found.</returns>
    Friend Shared Function GetDataTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As clsDtItemPickingDetails
        ' Returns every row, with no defined order; an empty table rather than Nothing when the
        ' table has no rows.
        Dim dtItemPickingDetails As clsDtItemPickingDetails     ' Typed DataTable to fill and return.
        Dim strSQL As String                        ' SQL Query.

        Try
            ' -----------------------------------------------------------------------------------------
            '   Set the SQL query to retrieve all records, passing back all the fields...
            ' -----------------------------------------------------------------------------------------
            strSQL = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] FROM [ItemPickingDetails]"

            ' -----------------------------------------------------------------------------------------
            '   Use a Command and Adapter to get the data...
            ' -----------------------------------------------------------------------------------------
            Using sqlComm As New SqlCommand(strSQL, scConnection, stTransaction)
                Using sdaAdapter As New SqlDataAdapter(sqlComm)
                    dtItemPickingDetails = New clsDtItemPickingDetails
                    ' The typed table is created only just before Fill, so on failure nothing is
                    ' returned and the exception below is thrown.
                    sdaAdapter.Fill(dtItemPickingDetails)
                End Using
            End Using

        Catch ex As System.Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbItemPickingDetails.GetDataTable: Error retrieving data from table ""ItemPickingDetails"": " & _
                                           ex.Message, ex)
        End Try

        Return dtItemPickingDetails
    End Function
    ''' <summary>Get all data for all records in the ItemPickingDetails table.Sort returned data, provided by a given SQL Order By clause.


    ''' </summary>
    ''' <param name="strOrderBy">The 'Order By' clause to apply to the SQL.</param>
    ''' <param name="scConnection">The connection to use for database access.</param>
    ''' <param name="stTransaction">The transaction for the query to be included in.</param>
    ''' <returns>Returns an instance of a clsDtItemPickingDetails DataTable containing the data found.</returns>
    Friend Shared Function GetDataTableSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As clsDtItemPickingDetails
        ' Same as the unsorted overload except for the ORDER BY text supplied by the caller.
        Dim dtItemPickingDetails As clsDtItemPickingDetails     ' Typed DataTable to fill and return.
        Dim strSQL As String                        ' SQL Query.

        Try
            ' -----------------------------------------------------------------------------------------
            '   Set the SQL query to retrieve all records, passing back all the fields...
            ' -----------------------------------------------------------------------------------------
            strSQL = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] FROM [ItemPickingDetails]"
            ' strOrderBy is appended to the SQL text as given, so it must be a valid ORDER BY list
            ' for this SELECT, for example "[DateCreated] DESC, [ItemCode]". An empty string or
            ' Nothing leaves a bare ORDER BY, which the server rejects.
            strSQL &= " ORDER BY " & strOrderBy

            ' -----------------------------------------------------------------------------------------
            '   Use a Command and Adapter to get the data...
            ' -----------------------------------------------------------------------------------------
            Using sqlComm As New SqlCommand(strSQL, scConnection, stTransaction)
                Using sdaAdapter As New SqlDataAdapter(sqlComm)
                    dtItemPickingDetails = New clsDtItemPickingDetails
                    sdaAdapter.Fill(dtItemPickingDetails)
                End Using
            End Using

        Catch ex As System.Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbItemPickingDetails.GetDataTable: Error retrieving data from table ""ItemPickingDetails"": " & _
                                           ex.Message, ex)
        End Try

        Return dtItemPickingDetails
    End Function

    ''' <summary>Get all data for records in the ItemPickingDetails table where the given parameter values match the actual values.</summary>
    ''' <param name="scConnection">The connection to use for database access.</param>
    ''' <param name="stTransaction">The transaction for the query to be included in.</param>
    ''' <param name="aspParams">The set of paramaters used to match records in the DB.</param>
    ''' <returns>Returns an instance of a clsDtItemPickingDetails DataTable containing the data found.</returns>
    Friend Shared Function GetDataTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, _
                                        ByVal ParamArray aspParams() As SqlParameter) As clsDtItemPickingDetails
        ' Exact-match variant returning all matching rows; with an empty parameter array it
        ' returns the whole table.
        Dim dtItemPickingDetails As clsDtItemPickingDetails     ' Typed DataTable to fill and return.

        Try
            ' -----------------------------------------------------------------------------------------
            ' Build the WHERE condition, processing the parameters into a array to be concatenated, 
            ' so we can build a query dynamically in code.
            ' -----------------------------------------------------------------------------------------
            Dim lstrWhereElements As New List(Of String)   ' Conditions to be concatenated to the SQL.
            Dim spParam As SqlParameter                    ' Loop SqlParameter variable.

            ' This is the bit we start with. This selects everything for the table and everything for the single row.
            Dim strSQL As String = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] FROM [ItemPickingDetails]"

            ' -----------------------------------------------------------------------------------------
            '   Process the dynamic elements and the parameter list, to  put the SQL query together...
            ' -----------------------------------------------------------------------------------------

            ' Process parameter array/list: Note that each SQL Types need to be considered to handle text, etc...
            For Each spParam In aspParams
                ' Check the parameter has a leading @.
                If Not spParam.ParameterName.StartsWith("@") Then
                    ' The user did not include an @ at the beginning of the paramater name.
                    Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                Else
                    ' Param name contains @, check equals on any type. NULLs in the DB will not match here...
                    lstrWhereElements.Add("[" & spParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & spParam.ParameterName)
                End If
            Next

            ' -----------------------------------------------------------------------------------------
            ' Append the filter/WHERE information...
            ' -----------------------------------------------------------------------------------------
            If lstrWhereElements.Count > 0 Then
                ' Example: @ItemPickingID and @ItemCode give " WHERE [ItemPickingID] =
                ' @ItemPickingID AND [ItemCode] = @ItemCode".
                strSQL &= " WHERE " & Join(lstrWhereElements.ToArray(), " AND ")
            End If

            ' -----------------------------------------------------------------------------------------
            '   Use a Command and Adapter to get the data...
            ' -----------------------------------------------------------------------------------------
            Using sqlComm As New SqlCommand(strSQL, scConnection, stTransaction)
                ' Each parameter object can be added to only one command, so callers build fresh
                ' instances for every call.
                sqlComm.Parameters.AddRange(aspParams)

                Using sdaAdapter As New SqlDataAdapter(sqlComm)
                    dtItemPickingDetails = New clsDtItemPickingDetails
                    sdaAdapter.Fill(dtItemPickingDetails)
                End Using
            End Using

        Catch ex As System.Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbItemPickingDetails.GetDataTable: Error retrieving data from table ""ItemPickingDetails"": " & _
                                           ex.Message, ex)
        End Try

        Return dtItemPickingDetails
    End Function

    ''' <summary>Get all data for records in the ItemPickingDetails table where the given parameter values match the actual values.Sort returned data, provided by a given SQL Order By clause.


    ''' </summary>
    ''' <param name="strOrderBy">The 'Order By' clause to apply to the SQL.</param>
    ''' <param name="scConnection">The connection to use for database access.</param>
    ''' <param name="stTransaction">The transaction for the query to be included in.</param>
    ''' <param name="aspParams">The set of paramaters used to match records in the DB.</param>
    ''' <returns>Returns an instance of a clsDtItemPickingDetails DataTable containing the data found.</returns>
    Friend Shared Function GetDataTableSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, _
                                    ByVal ParamArray aspParams() As SqlParameter) As clsDtItemPickingDetails
        ' Exact-match filter plus caller-supplied sorting; strOrderBy follows the same rules as in
        ' the other Sort methods.
        Dim dtItemPickingDetails As clsDtItemPickingDetails     ' Typed DataTable to fill and return.

        Try
            ' -----------------------------------------------------------------------------------------
            ' Build the WHERE condition, processing the parameters into a array to be concatenated, 
            ' so we can build a query dynamically in code.
            ' -----------------------------------------------------------------------------------------
            Dim lstrWhereElements As New List(Of String)   ' Conditions to be concatenated to the SQL.
            Dim spParam As SqlParameter                    ' Loop SqlParameter variable.

            ' This is the bit we start with. This selects everything for the table and everything for the single row.
            Dim strSQL As String = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] FROM [ItemPickingDetails]"

            ' -----------------------------------------------------------------------------------------
            '   Process the dynamic elements and the parameter list, to  put the SQL query together...
            ' -----------------------------------------------------------------------------------------

            ' Process parameter array/list: Note that each SQL Types need to be considered to handle text, etc...
            For Each spParam In aspParams
                ' Check the parameter has a leading @.
                If Not spParam.ParameterName.StartsWith("@") Then
                    ' The user did not include an @ at the beginning of the paramater name.
                    Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                Else
                    ' Param name contains @, check equals on any type. NULLs in the DB will not match here...
                    lstrWhereElements.Add("[" & spParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & spParam.ParameterName)
                End If
            Next

            ' -----------------------------------------------------------------------------------------
            ' Append the filter/WHERE information, and the ORDER BY...
            ' -----------------------------------------------------------------------------------------
            If lstrWhereElements.Count > 0 Then
                ' WHERE has to come before ORDER BY in the statement, so the filter is appended
                ' first.
                strSQL &= " WHERE " & Join(lstrWhereElements.ToArray(), " AND ")
            End If
            ' Appended even when there are no conditions, giving "SELECT ... FROM
            ' [ItemPickingDetails] ORDER BY ..." for an empty parameter array.
            strSQL &= " ORDER BY " & strOrderBy

            ' -----------------------------------------------------------------------------------------
            '   Use a Command and Adapter to get the data...
            ' -----------------------------------------------------------------------------------------
            Using sqlComm As New SqlCommand(strSQL, scConnection, stTransaction)
                sqlComm.Parameters.AddRange(aspParams)

                Using sdaAdapter As New SqlDataAdapter(sqlComm)
                    dtItemPickingDetails = New clsDtItemPickingDetails
                    sdaAdapter.Fill(dtItemPickingDetails)
                End Using
            End Using

        Catch ex As System.Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbItemPickingDetails.GetDataTable: Error retrieving data from table ""ItemPickingDetails"": " & _
                                           ex.Message, ex)
        End Try

        Return dtItemPickingDetails
    End Function

    ''' <summary>Get all data for records in the ItemPickingDetails table where the given parameter values are LIKE the actual values.</summary>
    ''' <param name="scConnection">The connection to use for database access.</param>
    ''' <param name="stTransaction">The transaction for the query to be included in.</param>
    ''' <param name="aspParams">The set of paramaters used to match records in the DB.</param>
    ''' <returns>Returns an instance of a clsDtItemPickingDetails DataTable containing the data found.</returns>
    Friend Shared Function GetDataTableLike(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, _
                                        ByVal ParamArray aspParams() As SqlParameter) As clsDtItemPickingDetails
        ' Pattern variant returning all matching rows: String values use LIKE with caller-supplied
        ' wildcards, all other values use '='.
        Dim dtItemPickingDetails As clsDtItemPickingDetails     ' Typed DataTable to fill and return.

        Try
            ' -----------------------------------------------------------------------------------------
            ' Build the query, processing the parameters into a array to be concatenated into the 
            ' WHERE clause, so we can build a query string dynamically in code.
            ' -----------------------------------------------------------------------------------------
            Dim lstrWhereElements As New List(Of String)   ' Conditions to be concatenated to the SQL.
            Dim spParam As SqlParameter                    ' Loop SqlParameter variable.

            ' This is the bit we start with. This selects everything for the table and everything for the single row.
            Dim strSQL As String = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] FROM [ItemPickingDetails]"

            ' -----------------------------------------------------------------------------------------
            '   Process the dynamic elements and the parameter list, to  put the SQL query together...
            ' -----------------------------------------------------------------------------------------

            ' Process parameter array/list: Note that each SQL Types need to be considered to handle text, etc...
            For Each spParam In aspParams
                ' Check the parameter has a leading @.
                If Not spParam.ParameterName.StartsWith("@") Then
                    ' The user did not include an @ at the beginning of the paramater name.
                    Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                Else
                    ' Parameter name contains @, if it is a string compare as a match...
                    If TypeOf (spParam.Value) Is String Then
                        ' A condition on a string, do a LIKE comparison...
                        lstrWhereElements.Add("[" & spParam.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & spParam.ParameterName)
                    Else
                        ' Check equals on any other type. NULLs in the DB will not match here...
                        lstrWhereElements.Add("[" & spParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & spParam.ParameterName)
                    End If
                End If
            Next

            ' -----------------------------------------------------------------------------------------
            ' Append the filter/WHERE information...
            ' -----------------------------------------------------------------------------------------
            If lstrWhereElements.Count > 0 Then
                ' Example: @ItemBarcode = "%123" and @ItemPickingID as a Guid give " WHERE
                ' [ItemBarcode] LIKE @ItemBarcode AND [ItemPickingID] = @ItemPickingID".
                strSQL &= " WHERE " & Join(lstrWhereElements.ToArray(), " AND ")
            End If

            ' -----------------------------------------------------------------------------------------
            '   Use a Command and Adapter to get the data...
            ' -----------------------------------------------------------------------------------------
            Using sqlComm As New SqlCommand(strSQL, scConnection, stTransaction)
                ' Parameters are bound by name to the placeholders built in the loop above.
                sqlComm.Parameters.AddRange(aspParams)

                Using sdaAdapter As New SqlDataAdapter(sqlComm)
                    dtItemPickingDetails = New clsDtItemPickingDetails
                    sdaAdapter.Fill(dtItemPickingDetails)
                End Using
            End Using

        Catch ex As System.Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbItemPickingDetails.GetDataTable: Error retrieving data from table ""ItemPickingDetails"": " & _
                                           ex.Message, ex)
        End Try

        Return dtItemPickingDetails
    End Function

    ''' <summary>Get all data for records in the ItemPickingDetails table where the given parameter values are LIKE the actual values.Sort returned data, provided by a given SQL Order By clause.


    ''' </summary>
    ''' <param name="strOrderBy">The 'Order By' clause to apply to the SQL.</param>
    ''' <param name="scConnection">The connection to use for database access.</param>
    ''' <param name="stTransaction">The transaction for the query to be included in.</param>
    ''' <param name="aspParams">The set of paramaters used to match records in the DB.</param>
    ''' <returns>Returns an instance of a clsDtItemPickingDetails DataTable containing the data found.</returns>
    Friend Shared Function GetDataTableLikeSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, _
                                        ByVal ParamArray aspParams() As SqlParameter) As clsDtItemPickingDetails
        ' Pattern filter plus caller-supplied sorting; the LIKE and '=' rules are those of
        ' GetDataTableLike.
        Dim dtItemPickingDetails As clsDtItemPickingDetails     ' Typed DataTable to fill and return.

        Try
            ' -----------------------------------------------------------------------------------------
            ' Build the query, processing the parameters into a array to be concatenated into the 
            ' WHERE clause, so we can build a query string dynamically in code.
            ' -----------------------------------------------------------------------------------------
            Dim lstrWhereElements As New List(Of String)   ' Conditions to be concatenated to the SQL.
            Dim spParam As SqlParameter                    ' Loop SqlParameter variable.

            ' This is the bit we start with. This selects everything for the table and everything for the single row.
            Dim strSQL As String = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] FROM [ItemPickingDetails]"

            ' -----------------------------------------------------------------------------------------
            '   Process the dynamic elements and the parameter list, to  put the SQL query together...
            ' -----------------------------------------------------------------------------------------

            ' Process parameter array/list: Note that each SQL Types need to be considered to handle text, etc...
            For Each spParam In aspParams
                ' Check the parameter has a leading @.
                If Not spParam.ParameterName.StartsWith("@") Then
                    ' The user did not include an @ at the beginning of the paramater name.
                    Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                Else
                    ' Parameter name contains @, if it is a string compare as a match...
                    If TypeOf (spParam.Value) Is String Then
                        ' A condition on a string, do a LIKE comparison...
                        lstrWhereElements.Add("[" & spParam.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & spParam.ParameterName)
                    Else
                        ' Check equals on any other type. NULLs in the DB will not match here...
                        lstrWhereElements.Add("[" & spParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & spParam.ParameterName)
                    End If
                End If
            Next

            ' -----------------------------------------------------------------------------------------
            ' Append the filter/WHERE information, and the ORDER BY...
            ' -----------------------------------------------------------------------------------------
            If lstrWhereElements.Count > 0 Then
                strSQL &= " WHERE " & Join(lstrWhereElements.ToArray(), " AND ")
            End If
            ' The sort text follows the optional WHERE, so it works with or without conditions.
            strSQL &= " ORDER BY " & strOrderBy

            ' -----------------------------------------------------------------------------------------
            '   Use a Command and Adapter to get the data...
            ' -----------------------------------------------------------------------------------------
            Using sqlComm As New SqlCommand(strSQL, scConnection, stTransaction)
                sqlComm.Parameters.AddRange(aspParams)

                Using sdaAdapter As New SqlDataAdapter(sqlComm)
                    dtItemPickingDetails = New clsDtItemPickingDetails
                    sdaAdapter.Fill(dtItemPickingDetails)
                End Using
            End Using

        Catch ex As System.Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbItemPickingDetails.GetDataTable: Error retrieving data from table ""ItemPickingDetails"": " & _
                                           ex.Message, ex)
        End Try

        Return dtItemPickingDetails
    End Function
    ''' <summary>Get all data for all records in the ItemPickingDetails table.


    ''' </summary>
    ''' <param name="scConnection">The connection to use for database access.</param>
    ''' <param name="stTransaction">The transaction for the query to be included in.</param>
    ''' <param name="guidID">The unique identifier of the record.</param>
    ''' <returns>Returns an instance of a clsDtItemPickingDetails DataTable containing the data found.</returns>
    Friend Shared Function GetDataTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal guidID As Guid) As clsDtItemPickingDetails
        ' Returns a table rather than a single row: the rows whose ID equals guidID, and an empty
        ' table when none do.
        Dim dtItemPickingDetails As clsDtItemPickingDetails     ' Typed DataTable to fill and return.
        Dim strSQL As String                        ' SQL Query.

        Try
            ' -----------------------------------------------------------------------------------------
            '   Set the SQL query to retrieve all records, passing back all the fields...
            ' -----------------------------------------------------------------------------------------
            strSQL = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] FROM [ItemPickingDetails]"
            strSQL &= " WHERE [ID] = @ID"

            ' -----------------------------------------------------------------------------------------
            '   Use a Command and Adapter to get the data...
            ' -----------------------------------------------------------------------------------------
            Using sqlComm As New SqlCommand(strSQL, scConnection, stTransaction)
                ' The Guid maps to uniqueidentifier, as in the row lookup by ID.
                sqlComm.Parameters.AddWithValue("@ID", guidID)

                Using sdaAdapter As New SqlDataAdapter(sqlComm)
                    dtItemPickingDetails = New clsDtItemPickingDetails
                    sdaAdapter.Fill(dtItemPickingDetails)
                End Using
            End Using

        Catch ex As System.Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbItemPickingDetails.GetDataTable: Error retrieving data from table ""ItemPickingDetails"": " & _
                                           ex.Message, ex)
        End Try

        Return dtItemPickingDetails
    End Function
    ''' <summary>Get all data for all records in the ItemPickingDetails table.Sort returned data, provided by a given SQL Order By clause.


    ''' </summary>
    ''' <param name="strOrderBy">The 'Order By' clause to apply to the SQL.</param>
    ''' <param name="scConnection">The connection to use for database access.</param>
    ''' <param name="stTransaction">The transaction for the query to be included in.</param>
    ''' <param name="guidID">The unique identifier of the record.</param>
    ''' <returns>Returns an instance of a clsDtItemPickingDetails DataTable containing the data found.</returns>
    Friend Shared Function GetDataTableSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal guidID As Guid) As clsDtItemPickingDetails
        ' Filter by ID with caller-supplied sorting; the ORDER BY only changes the result when
        ' more than one row shares that ID.
        Dim dtItemPickingDetails As clsDtItemPickingDetails     ' Typed DataTable to fill and return.
        Dim strSQL As String                        ' SQL Query.

        Try
            ' -----------------------------------------------------------------------------------------
            '   Set the SQL query to retrieve all records, passing back all the fields...
            ' -----------------------------------------------------------------------------------------
            strSQL = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] FROM [ItemPickingDetails]"
            ' The fixed WHERE comes before the ORDER BY text; strOrderBy must be a valid column
            ' list, as in the other Sort methods.
            strSQL &= " WHERE [ID] = @ID ORDER BY " & strOrderBy

            ' -----------------------------------------------------------------------------------------
            '   Use a Command and Adapter to get the data...
            ' -----------------------------------------------------------------------------------------
            Using sqlComm As New SqlCommand(strSQL, scConnection, stTransaction)
                sqlComm.Parameters.AddWithValue("@ID", guidID)

                Using sdaAdapter As New SqlDataAdapter(sqlComm)
                    dtItemPickingDetails = New clsDtItemPickingDetails
                    sdaAdapter.Fill(dtItemPickingDetails)
                End Using
            End Using

        Catch ex As System.Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbItemPickingDetails.GetDataTable: Error retrieving data from table ""ItemPickingDetails"": " & _
                                           ex.Message, ex)
        End Try

        Return dtItemPickingDetails
    End Function
#End Region
#Region "DataSet Queries"
    ''' <summary>Get all data for all records in the ItemPickingDetails table.


    ''' </summary>
    ''' <param name="scConnection">The connection to use for database access.</param>
    ''' <param name="stTransaction">The transaction for the query to be included in.</param>
    ''' <returns>Returns an instance of a clsDsItemPickingDetails dataset containing the data found.</returns>
    Friend Shared Function GetDataSet(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As clsDsItemPickingDetails
        ' Fills a new typed DataSet with every row of the table, with no defined order.
        Dim dsItemPickingDetails As clsDsItemPickingDetails        ' Typed DataSet to fill and return.
        Dim strSQL As String                        ' SQL Query.

        Try
            ' -----------------------------------------------------------------------------------------
            '   Set the SQL query to retrieve all records, passing back all the fields...
            ' -----------------------------------------------------------------------------------------
            strSQL = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] FROM [ItemPickingDetails]"

            ' -----------------------------------------------------------------------------------------
            '   Use a Command and Adapter to get the data...
            ' -----------------------------------------------------------------------------------------
            Using sqlComm As New SqlCommand(strSQL, scConnection, stTransaction)
                Using sdaAdapter As New SqlDataAdapter(sqlComm)
                    dsItemPickingDetails = New clsDsItemPickingDetails
                    ' The table name sends the rows into the typed DataSet's ItemPickingDetails
                    ' table instead of a new table named "Table".
                    sdaAdapter.Fill(dsItemPickingDetails, "ItemPickingDetails")
                End Using
            End Using

        Catch ex As System.Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbItemPickingDetails.GetDataSet: Error retrieving data from table ""ItemPickingDetails"": " & _
                                           ex.Message, ex)
        End Try

        Return dsItemPickingDetails
    End Function
    ''' <summary>Get all data for all records in the ItemPickingDetails table.Sort returned data, provided by a given SQL Order By clause.


    ''' </summary>
    ''' <param name="strOrderBy">The 'Order By' clause to apply to the SQL.</param>
    ''' <param name="scConnection">The connection to use for database access.</param>
    ''' <param name="stTransaction">The transaction for the query to be included in.</param>
    ''' <returns>Returns an instance of a clsDsItemPickingDetails dataset containing the data found.</returns>
    Friend Shared Function GetDataSetSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As clsDsItemPickingDetails
        ' Sorted counterpart of GetDataSet; the order comes only from strOrderBy.
        Dim dsItemPickingDetails As clsDsItemPickingDetails        ' Typed DataSet to fill and return.
        Dim strSQL As String                        ' SQL Query.

        Try
            ' -----------------------------------------------------------------------------------------
            '   Set the SQL query to retrieve all records, passing back all the fields...
            ' -----------------------------------------------------------------------------------------
            strSQL = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] FROM [ItemPickingDetails]"
            ' An empty strOrderBy leaves a bare ORDER BY and the query fails, which surfaces as
            ' the wrapped ApplicationException below.
            strSQL &= " ORDER BY " & strOrderBy

            ' -----------------------------------------------------------------------------------------
            '   Use a Command and Adapter to get the data...
            ' -----------------------------------------------------------------------------------------
            Using sqlComm As New SqlCommand(strSQL, scConnection, stTransaction)
                Using sdaAdapter As New SqlDataAdapter(sqlComm)
                    dsItemPickingDetails = New clsDsItemPickingDetails
                    sdaAdapter.Fill(dsItemPickingDetails, "ItemPickingDetails")
                End Using
            End Using

        Catch ex As System.Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbItemPickingDetails.GetDataSet: Error retrieving data from table ""ItemPickingDetails"": " & _
                                           ex.Message, ex)
        End Try

        Return dsItemPickingDetails
    End Function

    ''' <summary>Get all data for records in the ItemPickingDetails table where the given parameter values match the actual values.</summary>
    ''' <param name="scConnection">The connection to use for database access.</param>
    ''' <param name="stTransaction">The transaction for the query to be included in.</param>
    ''' <param name="aspParams">The set of paramaters used to match records in the DB.</param>
    ''' <returns>Returns an instance of a clsDsItemPickingDetails dataset containing the data found.</returns>
    Friend Shared Function GetDataSet(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, _
                                      ByVal ParamArray aspParams() As SqlParameter) As clsDsItemPickingDetails
        ' Exact-match filter returning a typed DataSet; strings are compared with '=', so
        ' wildcards are not expanded.
        Dim dsItemPickingDetails As clsDsItemPickingDetails        ' Typed DataSet to fill and return.

        Try
            ' -----------------------------------------------------------------------------------------
            ' Build the WHERE condition, processing the parameters into a array to be concatenated, 
            ' so we can build a query dynamically in code.
            ' -----------------------------------------------------------------------------------------
            Dim lstrWhereElements As New List(Of String)   ' Conditions to be concatenated to the SQL.
            Dim spParam As SqlParameter                    ' Loop SqlParameter variable.

            ' This is the bit we start with. This selects everything for the table and everything for the single row.
            Dim strSQL As String = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] FROM [ItemPickingDetails]"

            ' -----------------------------------------------------------------------------------------
            '   Process the dynamic elements and the parameter list, to  put the SQL query together...
            ' -----------------------------------------------------------------------------------------

            ' Process parameter array/list: Note that each SQL Types need to be considered to handle text, etc...
            For Each spParam In aspParams
                ' Check the parameter has a leading @.
                If Not spParam.ParameterName.StartsWith("@") Then
                    ' The user did not include an @ at the beginning of the paramater name.
                    Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                Else
                    ' Param name contains @, check equals on any type. NULLs in the DB will not match here...
                    lstrWhereElements.Add("[" & spParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & spParam.ParameterName)
                End If
            Next

            ' -----------------------------------------------------------------------------------------
            ' Append the filter/WHERE information...
            ' -----------------------------------------------------------------------------------------
            If lstrWhereElements.Count > 0 Then
                ' An empty parameter array leaves out the WHERE, so the whole table is loaded.
                strSQL &= " WHERE " & Join(lstrWhereElements.ToArray(), " AND ")
            End If

            ' -----------------------------------------------------------------------------------------
            '   Use a Command and Adapter to get the data...
            ' -----------------------------------------------------------------------------------------
            Using sqlComm As New SqlCommand(strSQL, scConnection, stTransaction)
                ' The parameters are attached to this command, so they cannot also be in another
                ' command's collection.
                sqlComm.Parameters.AddRange(aspParams)

                Using sdaAdapter As New SqlDataAdapter(sqlComm)
                    dsItemPickingDetails = New clsDsItemPickingDetails
                    ' The explicit table name keeps the rows in the typed ItemPickingDetails
                    ' table, as in the other DataSet queries.
                    sdaAdapter.Fill(dsItemPickingDetails, "ItemPickingDetails")
                End Using
            End Using

        Catch ex As System.Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbItemPickingDetails.GetDataSet: Error retrieving data from table ""ItemPickingDetails"": " & _
                                           ex.Message, ex)
        End Try

        Return dsItemPickingDetails
    End Function
#End Region
#End Region
End Class
