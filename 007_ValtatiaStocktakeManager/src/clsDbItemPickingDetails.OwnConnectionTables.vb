' Reads and updates rows of the ItemPickingDetails table through ADO.NET, returning results as the
' typed row, table and data set classes clsDrItemPickingDetails, clsDtItemPickingDetails and
' clsDsItemPickingDetails. The two Update overloads run on a connection and transaction that the
' caller supplies, while every read opens, uses and closes its own connection from
' mdlDeclaration.g_strConnectionString. The ParamArray overloads build their SET or WHERE text
' from the SqlParameter names: the name without its '@' becomes the bracketed column name, so each
' parameter must be named after a real column. Failures other than ThreadAbortException are
' rethrown as ApplicationException, with the method and table in the message and the original
' exception kept as the inner one.
Partial Friend NotInheritable Class clsDbItemPickingDetails

#Region "Update Row in Database"

    ''' <summary>
    ''' Overwrites every column except ID of the row with the given ID, so passing Nothing for a
    ''' value writes NULL rather than keeping the stored value. The connection must already be open
    ''' because this method never opens it, and the command is bound to stTransaction so the change
    ''' commits or rolls back with the caller's other work. The count from ExecuteNonQuery is
    ''' discarded, so an ID that matches no row raises no error.
    ''' </summary>
    Friend Shared Sub Update(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction, _
        ByVal guidID As System.Guid, ByVal guidItemPickingID As System.Nullable(Of System.Guid), ByVal strItemCode As String, ByVal strItemBarcode As String, _
        ByVal strItemSerialNo As String, ByVal decQty As System.Nullable(Of Decimal), ByVal dtDateCreated As System.Nullable(Of Date))

        ' Update a single record in the database:

        Try

            ' Define the SQL update:

            Const strSQL As String = "UPDATE [ItemPickingDetails] " & _
                "SET [ItemPickingID] = @ItemPickingID, " & _
                "[ItemCode] = @ItemCode, " & _
                "[ItemBarcode] = @ItemBarcode, " & _
                "[ItemSerialNo] = @ItemSerialNo, " & _
                "[Qty] = @Qty, " & _
                "[DateCreated] = @DateCreated " & _
                "WHERE [ID] = @ID"

            ' Define the SQL command:

            Using sccmCommand As New SqlClient.SqlCommand(strSQL, scConnection, stTransaction)

                ' Define parameters:

                sccmCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID
                ' A Nullable with no value is sent as DBNull.Value because ADO.NET treats a
                ' parameter whose Value is Nothing as not supplied, and the server then rejects
                ' the statement instead of storing NULL.
                If guidItemPickingID Is Nothing Then
                    sccmCommand.Parameters.Add("@ItemPickingID", SqlDbType.UniqueIdentifier).Value = DBNull.Value
                Else
                    sccmCommand.Parameters.Add("@ItemPickingID", SqlDbType.UniqueIdentifier).Value = guidItemPickingID
                End If

                ' For strings, only Nothing becomes NULL. Any other string value is sent as it is,
                ' with the NVarChar size taken from the value because no size is given.
                If strItemCode Is Nothing Then
                    sccmCommand.Parameters.Add("@ItemCode", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sccmCommand.Parameters.Add("@ItemCode", SqlDbType.NVarChar).Value = strItemCode
                End If

                If strItemBarcode Is Nothing Then
                    sccmCommand.Parameters.Add("@ItemBarcode", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sccmCommand.Parameters.Add("@ItemBarcode", SqlDbType.NVarChar).Value = strItemBarcode
                End If

                If strItemSerialNo Is Nothing Then
                    sccmCommand.Parameters.Add("@ItemSerialNo", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sccmCommand.Parameters.Add("@ItemSerialNo", SqlDbType.NVarChar).Value = strItemSerialNo
                End If

                ' Qty is sent as Decimal with no precision or scale set here, so the column
                ' definition decides how the stored value is rounded.
                If decQty Is Nothing Then
                    sccmCommand.Parameters.Add("@Qty", SqlDbType.Decimal).Value = DBNull.Value
                Else
                    sccmCommand.Parameters.Add("@Qty", SqlDbType.Decimal).Value = decQty
                End If

                ' DateCreated is treated like any other column here: the caller's value, or NULL,
                ' replaces what is stored.
                If dtDateCreated Is Nothing Then
                    sccmCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    sccmCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = dtDateCreated
                End If

                ' Execute UPDATE command:

                sccmCommand.ExecuteNonQuery()

            End Using

        Catch ex As Threading.ThreadAbortException
            ' Rethrowing ThreadAbortException unchanged keeps its type for outer handlers, since
            ' the general handler below would otherwise wrap it as an ApplicationException.
            Throw

        Catch ex As Exception
            ' Wraps any SQL or connection error with the method and table name in the message. The
            ' original exception stays available as InnerException.
            Throw New ApplicationException( _
                "clsDbItemPickingDetails.Update: Error updating record in table ""ItemPickingDetails"": " & _
                ex.Message, ex)

        End Try

    End Sub

    Friend Shared Sub Update(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction, _
        ByVal guidID As System.Guid, ByVal ParamArray aspParams() As SqlClient.SqlParameter)

        ' Update a single record in the database:

        Dim strSQL As String

        ' Holds one "[Column] = @Column" fragment per parameter, in the order the caller passed
        ' them. That order is the order of the SET list.
        Dim alstrColumns As New List(Of String)
        ' The name check below throws inside this Try, so a badly named parameter reaches the
        ' caller wrapped a second time by the general handler.
        Try


            ' Every parameter is checked before any SQL is built, so one bad name stops the whole
            ' update before the database is touched.
            For Each sqlparam In aspParams

                If Not sqlparam.ParameterName.StartsWith("@") _
                Then Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & sqlparam.ParameterName)

                ' TrimStart removes the leading '@' to get the column name, so "@Qty" updates the
                ' column [Qty].
                alstrColumns.Add("[" & sqlparam.ParameterName.TrimStart(New Char() {"@"c}) & "] = " & sqlparam.ParameterName)

            Next

            ' Define the SQL update:

            strSQL = "UPDATE [ItemPickingDetails] " & _
                "SET " & String.Join(", ", alstrColumns.ToArray) & _
                " WHERE [ID] = @ID"

            ' Define the SQL command:

            Using sccmCommand As New SqlClient.SqlCommand(strSQL, scConnection, stTransaction)

                ' Define parameters:

                sccmCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID

                ' The caller's SqlParameter objects themselves are added to this command. A
                ' SqlParameter can belong to only one parameter collection, so pass new parameter
                ' objects to each call instead of reusing them.
                sccmCommand.Parameters.AddRange(aspParams)

                ' Execute UPDATE command:

                sccmCommand.ExecuteNonQuery()

            End Using

        Catch ex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException( _
                "clsDbItemPickingDetails.Update: Error updating record in table ""ItemPickingDetails"": " & _
                ex.Message, ex)

        End Try

    End Sub

#End Region

#Region "Retrieve Row from Database"

    ''' <summary>
    ''' Returns the first row that an unordered SELECT of the whole table fills in, or Nothing when
    ''' the table is empty. Without ORDER BY the server chooses which row comes first, and every row
    ''' is read to keep only one.
    ''' </summary>
    Friend Shared Function GetDataRow() As clsDrItemPickingDetails

        ' Retrieve the first record of the table:

        Dim drResult As clsDrItemPickingDetails = Nothing

        ' Nothing is returned only when there are no rows. Any database error is thrown instead,
        ' so callers can tell an empty result from a failure.
        Try

            ' Define the SQL select:

            Const strSQL As String = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] " & _
                "FROM [ItemPickingDetails]"

            ' Each read opens its own connection and does not join any transaction used by Update.
            ' Reads made here therefore run outside a caller's uncommitted update.
            Using scConnection As New SqlClient.SqlConnection(mdlDeclaration.g_strConnectionString)

                ' Opening the connection here keeps it open for the whole Fill, instead of letting
                ' the adapter open and close it itself.
                scConnection.Open()

                ' No parameters are needed here because the SELECT has no WHERE clause.
                Using sccmCommand As New SqlClient.SqlCommand(strSQL, scConnection)

                    ' The adapter runs the command and copies the rows into the typed table below.
                    Using sdaAdapter As New SqlClient.SqlDataAdapter(sccmCommand)

                        ' The typed table is disposed when this block ends. The returned row is
                        ' still read through it, since disposing a DataTable does not remove its
                        ' rows.
                        Using dtTable As New clsDtItemPickingDetails

                            ' Fill maps result columns to the typed table's columns by name, so
                            ' the SELECT list must keep these column names.
                            sdaAdapter.Fill(dtTable)

                            ' DirectCast converts the first filled row to the typed row class.
                            ' With zero rows drResult stays Nothing.
                            If dtTable.Rows.Count > 0 Then drResult = DirectCast(dtTable.Rows(0), clsDrItemPickingDetails)

                        End Using

                    End Using

                End Using

                ' Close is called explicitly, and End Using would also dispose the connection if
                ' an exception skipped this line.
                scConnection.Close()

            End Using

        Catch ex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException( _
                "clsDbItemPickingDetails.GetDataRow: Error retrieving data from table ""ItemPickingDetails"": " & _
                ex.Message, ex)

        End Try

        ' Returns Nothing when no row was found. Errors never reach this line because they are
        ' thrown above.
        Return drResult

    End Function

    Friend Shared Function GetDataRow(ByVal ParamArray aspParams() As SqlClient.SqlParameter) As clsDrItemPickingDetails

        ' Retrieve the first record matching the given values:

        Dim drResult As clsDrItemPickingDetails = Nothing

        ' All building and querying is inside the Try, so the name check errors and the database
        ' errors reach the caller as the same wrapped exception type.
        Try

            Dim strSQL As String
            Dim sqlparam As SqlClient.SqlParameter
            ' Collects one "[Column] = @Column" condition per parameter, in the order the caller
            ' gave them.
            Dim alstrConditions As New List(Of String)

            ' Define the SQL select:

            strSQL = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] " & _
                "FROM [ItemPickingDetails]"

            ' Each name is checked before anything is sent, so one bad parameter stops the query
            ' before a connection is opened.
            For Each sqlparam In aspParams

                ' A name without the leading '@' would not match the placeholder written into the
                ' SQL, so it is rejected here.
                If Not sqlparam.ParameterName.StartsWith("@") _
                Then Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & sqlparam.ParameterName)

                ' Trim removes '@' from both ends of the name, so "@ItemCode" becomes the column
                ' [ItemCode].
                alstrConditions.Add("[" & sqlparam.ParameterName.Trim(New Char() {"@"c}) & "] = " & sqlparam.ParameterName)

            Next

            ' Join here is the Visual Basic Strings.Join. The WHERE keyword is added only when at
            ' least one condition exists.
            If alstrConditions.Count > 0 Then strSQL = strSQL & " WHERE " & Join(alstrConditions.ToArray(), " AND ")

            ' Like every read here, this query gets a new connection of its own from the shared
            ' connection string.
            Using scConnection As New SqlClient.SqlConnection(mdlDeclaration.g_strConnectionString)

                scConnection.Open()

                ' The command runs on this method's own connection only, with no transaction
                ' attached.
                Using sccmCommand As New SqlClient.SqlCommand(strSQL, scConnection)

                    ' The same parameter objects named in the WHERE text are added here, so each
                    ' placeholder gets its value. They must not already belong to another
                    ' command's parameter collection.
                    sccmCommand.Parameters.AddRange(aspParams)

                    ' The adapter runs the filtered command and copies the matching rows.
                    Using sdaAdapter As New SqlClient.SqlDataAdapter(sccmCommand)

                        ' Filling a new typed table on each call means no rows carry over from
                        ' earlier calls.
                        Using dtTable As New clsDtItemPickingDetails

                            ' All matching rows are read, even though only the first is kept.
                            sdaAdapter.Fill(dtTable)

                            ' Only the first match is returned. Its order is not defined because
                            ' this query has no ORDER BY.
                            If dtTable.Rows.Count > 0 Then drResult = DirectCast(dtTable.Rows(0), clsDrItemPickingDetails)

                        End Using

                    End Using

                End Using

                ' Closes the connection before the using block disposes it.
                scConnection.Close()

            End Using

        Catch ex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException( _
                "clsDbItemPickingDetails.GetDataRow: Error retrieving data from table ""ItemPickingDetails"": " & _
                ex.Message, ex)

        End Try

        ' Nothing here means no row matched all the conditions.
        Return drResult

    End Function

    Friend Shared Function GetDataRowLike(ByVal ParamArray aspParams() As SqlClient.SqlParameter) As clsDrItemPickingDetails

        ' Retrieve the first record matching the given values (text values with LIKE):

        Dim drResult As clsDrItemPickingDetails = Nothing

        ' As in the other reads, errors from the name check and from the query are wrapped the
        ' same way below.
        Try

            Dim strSQL As String
            Dim sqlparam As SqlClient.SqlParameter
            ' Holds one LIKE or "=" condition per parameter, in the caller's order.
            Dim alstrConditions As New List(Of String)

            ' Define the SQL select:

            strSQL = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] " & _
                "FROM [ItemPickingDetails]"

            ' Every name is checked first, so a bad parameter stops the query before a connection
            ' is opened.
            For Each sqlparam In aspParams

                ' Names without the leading '@' are rejected here.
                If Not sqlparam.ParameterName.StartsWith("@") _
                Then Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & sqlparam.ParameterName)

                ' The choice depends on the runtime type of Value, not on the SqlDbType. A DBNull
                ' or Guid value is not a String, so it uses "=".
                If TypeOf sqlparam.Value Is String Then
                    ' For a string, the column is compared with LIKE, using any wildcards the
                    ' caller put in the value.
                    alstrConditions.Add("[" & sqlparam.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & sqlparam.ParameterName)
                Else
                    ' Values that are not strings, such as a Guid, a Decimal, a Date or DBNull,
                    ' are compared with "=".
                    alstrConditions.Add("[" & sqlparam.ParameterName.Trim(New Char() {"@"c}) & "] = " & sqlparam.ParameterName)
                End If

            Next

            ' The conditions are joined with AND, and a WHERE clause is added only when there is
            ' at least one.
            If alstrConditions.Count > 0 Then strSQL = strSQL & " WHERE " & Join(alstrConditions.ToArray(), " AND ")

            ' Like the other reads, this query uses its own new connection.
            Using scConnection As New SqlClient.SqlConnection(mdlDeclaration.g_strConnectionString)

                scConnection.Open()

                ' The command runs with no transaction attached.
                Using sccmCommand As New SqlClient.SqlCommand(strSQL, scConnection)

                    ' The caller's parameter objects supply the placeholder values, so they must
                    ' not belong to another command's collection.
                    sccmCommand.Parameters.AddRange(aspParams)

                    ' The adapter runs the command and copies the matching rows.
                    Using sdaAdapter As New SqlClient.SqlDataAdapter(sccmCommand)

                        ' A new typed table receives the rows on each call.
                        Using dtTable As New clsDtItemPickingDetails

                            ' Every matching row is read, even though only the first is kept.
                            sdaAdapter.Fill(dtTable)

                            ' The first row is kept, or Nothing when there is no match.
                            If dtTable.Rows.Count > 0 Then drResult = DirectCast(dtTable.Rows(0), clsDrItemPickingDetails)

                        End Using

                    End Using

                End Using

                ' Closes the connection before it is disposed.
                scConnection.Close()

            End Using

        Catch ex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException( _
                "clsDbItemPickingDetails.GetDataRow: Error retrieving data from table ""ItemPickingDetails"": " & _
                ex.Message, ex)

        End Try

        ' Nothing means no row matched the LIKE and equality conditions.
        Return drResult

    End Function

    ''' <summary>
    ''' Returns the row whose ID equals guidID, or Nothing when there is none. If several rows share
    ''' the ID, only the first is returned.
    ''' </summary>
    Friend Shared Function GetDataRow(ByVal guidID As System.Guid) As clsDrItemPickingDetails

        ' Retrieve a single record by its ID:

        Dim drResult As clsDrItemPickingDetails = Nothing

        ' Database errors are wrapped below. A missing row is not an error and returns Nothing.
        Try

            ' Define the SQL select:

            Const strSQL As String = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] " & _
                "FROM [ItemPickingDetails] WHERE [ID] = @ID"

            ' This lookup opens its own connection, separate from any transaction used by Update.
            Using scConnection As New SqlClient.SqlConnection(mdlDeclaration.g_strConnectionString)

                ' The connection stays open for the single Fill below.
                scConnection.Open()

                ' The command carries the single @ID parameter.
                Using sccmCommand As New SqlClient.SqlCommand(strSQL, scConnection)

                    ' AddWithValue infers the UniqueIdentifier type from the Guid value.
                    sccmCommand.Parameters.AddWithValue("@ID", guidID)

                    ' The adapter runs the lookup and copies the result.
                    Using sdaAdapter As New SqlClient.SqlDataAdapter(sccmCommand)

                        ' The table is temporary. Only the row taken from it is returned.
                        Using dtTable As New clsDtItemPickingDetails

                            ' Fill loads zero or more rows with this ID.
                            sdaAdapter.Fill(dtTable)

                            ' The first row is kept, or Nothing when the ID is absent.
                            If dtTable.Rows.Count > 0 Then drResult = DirectCast(dtTable.Rows(0), clsDrItemPickingDetails)

                        End Using

                    End Using

                End Using

                ' Closes the connection before it is disposed.
                scConnection.Close()

            End Using

        Catch ex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException( _
                "clsDbItemPickingDetails.GetDataRow: Error retrieving data from table ""ItemPickingDetails"": " & _
                ex.Message, ex)

        End Try

        ' Nothing means there is no row with this ID.
        Return drResult

    End Function

#End Region

#Region "Retrieve Table from Database"

    ''' <summary>
    ''' Returns every row in an unordered typed table. When the table is empty the result has zero
    ''' rows, and it is not Nothing.
    ''' </summary>
    Friend Shared Function GetDataTable() As clsDtItemPickingDetails

        ' Retrieve all records of the table:

        Dim dtResult As clsDtItemPickingDetails

        ' Any failure is thrown wrapped, so reaching the Return always means a filled table.
        Try

            ' Define the SQL select:

            Const strSQL As String = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] " & _
                "FROM [ItemPickingDetails]"

            ' The read uses its own new connection from the shared connection string.
            Using scConnection As New SqlClient.SqlConnection(mdlDeclaration.g_strConnectionString)

                ' The connection stays open for the whole Fill.
                scConnection.Open()

                ' No parameters are needed because this SELECT has no WHERE clause.
                Using sccmCommand As New SqlClient.SqlCommand(strSQL, scConnection)

                    ' The adapter copies every row of the table.
                    Using sdaAdapter As New SqlClient.SqlDataAdapter(sccmCommand)

                        ' The table is created inside the using block, so it is always assigned
                        ' before the Return is reached.
                        dtResult = New clsDtItemPickingDetails
                        ' Every row of the table is loaded into memory at once.
                        sdaAdapter.Fill(dtResult)

                    End Using

                End Using

                ' Closes the connection before it is disposed.
                scConnection.Close()

            End Using

        Catch ex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException( _
                "clsDbItemPickingDetails.GetDataTable: Error retrieving data from table ""ItemPickingDetails"": " & _
                ex.Message, ex)

        End Try

        ' The caller owns the returned table, which is not disposed here.
        Return dtResult

    End Function

    ''' <summary>
    ''' Returns all rows ordered by strOrderBy. The string is appended as SQL text, not as a
    ''' parameter, so it must be a valid ORDER BY list such as "[DateCreated] DESC, [ItemCode]". An
    ''' empty string leaves "ORDER BY " with nothing after it, and that syntax error comes back
    ''' wrapped.
    ''' </summary>
    Friend Shared Function GetDataTableSort(ByVal strOrderBy As String) As clsDtItemPickingDetails

        ' Retrieve all records of the table, sorted:

        Dim dtResult As clsDtItemPickingDetails

        ' The SQL is built from strOrderBy, so it is a variable here rather than a constant.
        Try

            ' Define the SQL select:

            Dim strSQL As String = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] " & _
                "FROM [ItemPickingDetails] ORDER BY " & strOrderBy

            ' Like every read here, this query opens its own connection.
            Using scConnection As New SqlClient.SqlConnection(mdlDeclaration.g_strConnectionString)

                ' The connection stays open for the whole Fill.
                scConnection.Open()

                ' The command carries no parameters because the sort text is already in the SQL.
                Using sccmCommand As New SqlClient.SqlCommand(strSQL, scConnection)

                    ' The adapter runs the sorted query and copies the rows.
                    Using sdaAdapter As New SqlClient.SqlDataAdapter(sccmCommand)

                        ' A new typed table is created for each call.
                        dtResult = New clsDtItemPickingDetails
                        ' Rows are added in the server's sort order, which is the order callers
                        ' see.
                        sdaAdapter.Fill(dtResult)

                    End Using

                End Using

                ' Closes the connection before it is disposed.
                scConnection.Close()

            End Using

        Catch ex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException( _
                "clsDbItemPickingDetails.GetDataTable: Error retrieving data from table ""ItemPickingDetails"": " & _
                ex.Message, ex)

        End Try

        ' The caller owns the returned table.
        Return dtResult

    End Function

    ''' <summary>
    ''' Returns all rows matching the parameters with "=" and AND, built as in the filtered
    ''' GetDataRow. No parameters gives the whole table, and no match gives an empty table.
    ''' </summary>
    Friend Shared Function GetDataTable(ByVal ParamArray aspParams() As SqlClient.SqlParameter) As clsDtItemPickingDetails

        ' Retrieve the records matching the given values:

        Dim dtResult As clsDtItemPickingDetails

        ' Name check errors and query errors reach the caller wrapped the same way.
        Try

            Dim strSQL As String
            Dim sqlparam As SqlClient.SqlParameter
            ' Holds one "[Column] = @Column" condition per parameter.
            Dim alstrConditions As New List(Of String)

            ' Define the SQL select:

            strSQL = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] " & _
                "FROM [ItemPickingDetails]"

            ' Each parameter name is checked before anything is sent to the server.
            For Each sqlparam In aspParams

                ' Names without the leading '@' are rejected before any SQL runs.
                If Not sqlparam.ParameterName.StartsWith("@") _
                Then Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & sqlparam.ParameterName)

                ' Trim removes the '@' to get the column name, so the parameter name must equal
                ' the column name.
                alstrConditions.Add("[" & sqlparam.ParameterName.Trim(New Char() {"@"c}) & "] = " & sqlparam.ParameterName)

            Next

            ' The conditions are joined with AND, and WHERE is added only when at least one
            ' exists.
            If alstrConditions.Count > 0 Then strSQL = strSQL & " WHERE " & Join(alstrConditions.ToArray(), " AND ")

            ' The query uses its own new connection.
            Using scConnection As New SqlClient.SqlConnection(mdlDeclaration.g_strConnectionString)

                scConnection.Open()

                ' The command runs with no transaction attached.
                Using sccmCommand As New SqlClient.SqlCommand(strSQL, scConnection)

                    ' The caller's parameter objects are added to this command, so new ones are
                    ' needed for each call.
                    sccmCommand.Parameters.AddRange(aspParams)

                    ' The adapter copies every matching row.
                    Using sdaAdapter As New SqlClient.SqlDataAdapter(sccmCommand)

                        ' A new typed table receives the matches.
                        dtResult = New clsDtItemPickingDetails
                        ' All matching rows are loaded at once.
                        sdaAdapter.Fill(dtResult)

                    End Using

                End Using

                ' Closes the connection before it is disposed.
                scConnection.Close()

            End Using

        Catch ex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException( _
                "clsDbItemPickingDetails.GetDataTable: Error retrieving data from table ""ItemPickingDetails"": " & _
                ex.Message, ex)

        End Try

        ' The caller owns the returned table, which may have zero rows.
        Return dtResult

    End Function

    Friend Shared Function GetDataTableSort(ByVal strOrderBy As String, ByVal ParamArray aspParams() As SqlClient.SqlParameter) As clsDtItemPickingDetails

        ' Retrieve the records matching the given values, sorted:

        Dim dtResult As clsDtItemPickingDetails

        ' Wrapped errors come from the name check, bad sort text or the query itself.
        Try

            Dim strSQL As String
            Dim sqlparam As SqlClient.SqlParameter
            ' Holds one "[Column] = @Column" condition per parameter, in the caller's order.
            Dim alstrConditions As New List(Of String)

            ' Define the SQL select:

            strSQL = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] " & _
                "FROM [ItemPickingDetails]"

            ' Each name is checked before the SQL is finished.
            For Each sqlparam In aspParams

                ' Names without the leading '@' are rejected here.
                If Not sqlparam.ParameterName.StartsWith("@") _
                Then Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & sqlparam.ParameterName)

                ' The parameter name without its '@' becomes the bracketed column name.
                alstrConditions.Add("[" & sqlparam.ParameterName.Trim(New Char() {"@"c}) & "] = " & sqlparam.ParameterName)

            Next

            ' The WHERE clause is added only when at least one condition exists.
            If alstrConditions.Count > 0 Then strSQL = strSQL & " WHERE " & Join(alstrConditions.ToArray(), " AND ")

            ' ORDER BY has to come after WHERE in SQL, so it is appended last.
            strSQL = strSQL & " ORDER BY " & strOrderBy

            ' The query uses its own new connection.
            Using scConnection As New SqlClient.SqlConnection(mdlDeclaration.g_strConnectionString)

                scConnection.Open()

                ' The command carries the sorted, filtered SQL.
                Using sccmCommand As New SqlClient.SqlCommand(strSQL, scConnection)

                    ' The caller's parameters supply the placeholder values and must not belong to
                    ' another command's collection.
                    sccmCommand.Parameters.AddRange(aspParams)

                    ' The adapter runs the query and copies the rows.
                    Using sdaAdapter As New SqlClient.SqlDataAdapter(sccmCommand)

                        ' A new typed table is created for each call.
                        dtResult = New clsDtItemPickingDetails
                        ' Rows arrive in the requested order.
                        sdaAdapter.Fill(dtResult)

                    End Using

                End Using

                ' Closes the connection before it is disposed.
                scConnection.Close()

            End Using

        Catch ex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException( _
                "clsDbItemPickingDetails.GetDataTable: Error retrieving data from table ""ItemPickingDetails"": " & _
                ex.Message, ex)

        End Try

        ' The caller owns the sorted table.
        Return dtResult

    End Function

    ''' <summary>
    ''' Returns all rows matching the parameters, with LIKE for string values and "=" for the rest,
    ''' joined with AND. The caller puts wildcards such as % in the string values.
    ''' </summary>
    Friend Shared Function GetDataTableLike(ByVal ParamArray aspParams() As SqlClient.SqlParameter) As clsDtItemPickingDetails

        ' Retrieve the records matching the given values (text values with LIKE):

        Dim dtResult As clsDtItemPickingDetails

        ' Errors are wrapped as in the other reads.
        Try

            Dim strSQL As String
            Dim sqlparam As SqlClient.SqlParameter
            ' Holds one condition per parameter, in the caller's order.
            Dim alstrConditions As New List(Of String)

            ' Define the SQL select:

            strSQL = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] " & _
                "FROM [ItemPickingDetails]"

            ' Each name is checked before any SQL runs.
            For Each sqlparam In aspParams

                ' Names without the leading '@' are rejected here.
                If Not sqlparam.ParameterName.StartsWith("@") _
                Then Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & sqlparam.ParameterName)

                ' The runtime type of Value decides the operator. A DBNull value is not a String,
                ' so it falls through to "=".
                If TypeOf sqlparam.Value Is String Then
                    ' String values use LIKE with the caller's wildcards.
                    alstrConditions.Add("[" & sqlparam.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & sqlparam.ParameterName)
                Else
                    ' Values that are not strings use "=".
                    alstrConditions.Add("[" & sqlparam.ParameterName.Trim(New Char() {"@"c}) & "] = " & sqlparam.ParameterName)
                End If

            Next

            ' The conditions are joined with AND, and WHERE is added only when needed.
            If alstrConditions.Count > 0 Then strSQL = strSQL & " WHERE " & Join(alstrConditions.ToArray(), " AND ")

            ' The query uses its own new connection.
            Using scConnection As New SqlClient.SqlConnection(mdlDeclaration.g_strConnectionString)

                scConnection.Open()

                ' The command runs with no transaction attached.
                Using sccmCommand As New SqlClient.SqlCommand(strSQL, scConnection)

                    ' The caller's parameter objects are attached here, so new ones are needed for
                    ' each call.
                    sccmCommand.Parameters.AddRange(aspParams)

                    ' The adapter copies the matching rows.
                    Using sdaAdapter As New SqlClient.SqlDataAdapter(sccmCommand)

                        ' A new typed table receives the matches.
                        dtResult = New clsDtItemPickingDetails
                        ' All matches are loaded at once.
                        sdaAdapter.Fill(dtResult)

                    End Using

                End Using

                ' Closes the connection before it is disposed.
                scConnection.Close()

            End Using

        Catch ex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException( _
                "clsDbItemPickingDetails.GetDataTable: Error retrieving data from table ""ItemPickingDetails"": " & _
                ex.Message, ex)

        End Try

        ' The result may be an empty table, but never Nothing.
        Return dtResult

    End Function

    Friend Shared Function GetDataTableLikeSort(ByVal strOrderBy As String, ByVal ParamArray aspParams() As SqlClient.SqlParameter) As clsDtItemPickingDetails

        ' Retrieve the records matching the given values (text values with LIKE), sorted:

        Dim dtResult As clsDtItemPickingDetails

        ' Errors are wrapped as in the other reads.
        Try

            Dim strSQL As String
            Dim sqlparam As SqlClient.SqlParameter
            ' Holds one LIKE or "=" condition per parameter.
            Dim alstrConditions As New List(Of String)

            ' Define the SQL select:

            strSQL = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] " & _
                "FROM [ItemPickingDetails]"

            ' Each name is checked before the SQL is finished.
            For Each sqlparam In aspParams

                ' Names without the leading '@' are rejected here.
                If Not sqlparam.ParameterName.StartsWith("@") _
                Then Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & sqlparam.ParameterName)

                ' The runtime type of Value chooses LIKE or "=", as in GetDataTableLike.
                If TypeOf sqlparam.Value Is String Then
                    ' String values use LIKE.
                    alstrConditions.Add("[" & sqlparam.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & sqlparam.ParameterName)
                Else
                    ' Values that are not strings use "=".
                    alstrConditions.Add("[" & sqlparam.ParameterName.Trim(New Char() {"@"c}) & "] = " & sqlparam.ParameterName)
                End If

            Next

            ' WHERE is added only when at least one condition exists.
            If alstrConditions.Count > 0 Then strSQL = strSQL & " WHERE " & Join(alstrConditions.ToArray(), " AND ")

            ' The sort is appended after WHERE, as SQL requires.
            strSQL = strSQL & " ORDER BY " & strOrderBy

            ' The query uses its own new connection.
            Using scConnection As New SqlClient.SqlConnection(mdlDeclaration.g_strConnectionString)

                scConnection.Open()

                ' The command holds the filtered, sorted SQL.
                Using sccmCommand As New SqlClient.SqlCommand(strSQL, scConnection)

                    ' The caller's parameters supply the placeholder values and must not belong to
                    ' another command's collection.
                    sccmCommand.Parameters.AddRange(aspParams)

                    ' The adapter copies the sorted matches.
                    Using sdaAdapter As New SqlClient.SqlDataAdapter(sccmCommand)

                        ' A new typed table is created for each call.
                        dtResult = New clsDtItemPickingDetails
                        ' Rows arrive in the requested order.
                        sdaAdapter.Fill(dtResult)

                    End Using

                End Using

                ' Closes the connection before it is disposed.
                scConnection.Close()

            End Using

        Catch ex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException( _
                "clsDbItemPickingDetails.GetDataTable: Error retrieving data from table ""ItemPickingDetails"": " & _
                ex.Message, ex)

        End Try

        ' The caller owns the returned table.
        Return dtResult

    End Function

    ''' <summary>
    ''' Returns the rows with the given ID as a table: no rows when the ID is absent, and more than
    ''' one only if IDs repeat.
    ''' </summary>
    Friend Shared Function GetDataTable(ByVal guidID As System.Guid) As clsDtItemPickingDetails

        ' Retrieve the records with the given ID:

        Dim dtResult As clsDtItemPickingDetails

        ' Errors are wrapped below.
        Try

            ' Define the SQL select:

            Const strSQL As String = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] " & _
                "FROM [ItemPickingDetails] WHERE [ID] = @ID"

            ' The query uses its own new connection.
            Using scConnection As New SqlClient.SqlConnection(mdlDeclaration.g_strConnectionString)

                scConnection.Open()

                ' The command carries only the @ID parameter.
                Using sccmCommand As New SqlClient.SqlCommand(strSQL, scConnection)

                    ' The parameter type is inferred from the Guid as UniqueIdentifier.
                    sccmCommand.Parameters.AddWithValue("@ID", guidID)

                    ' The adapter copies the rows with this ID.
                    Using sdaAdapter As New SqlClient.SqlDataAdapter(sccmCommand)

                        ' A new typed table is created for each call.
                        dtResult = New clsDtItemPickingDetails
                        ' The matching rows are loaded into the new table.
                        sdaAdapter.Fill(dtResult)

                    End Using

                End Using

                ' Closes the connection before it is disposed.
                scConnection.Close()

            End Using

        Catch ex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException( _
                "clsDbItemPickingDetails.GetDataTable: Error retrieving data from table ""ItemPickingDetails"": " & _
                ex.Message, ex)

        End Try

        ' An empty table here means the ID is absent.
        Return dtResult

    End Function

    ''' <summary>
    ''' Returns the rows with the given ID, ordered by strOrderBy, which is plain ORDER BY text
    ''' appended after the ID filter.
    ''' </summary>
    Friend Shared Function GetDataTableSort(ByVal strOrderBy As String, ByVal guidID As System.Guid) As clsDtItemPickingDetails

        ' Retrieve the records with the given ID, sorted:

        Dim dtResult As clsDtItemPickingDetails

        ' Errors, including bad sort text, are wrapped below.
        Try

            ' Define the SQL select:

            Dim strSQL As String = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] " & _
                "FROM [ItemPickingDetails] WHERE [ID] = @ID ORDER BY " & strOrderBy

            ' The query uses its own new connection.
            Using scConnection As New SqlClient.SqlConnection(mdlDeclaration.g_strConnectionString)

                scConnection.Open()

                ' The command carries the filter and the sort in one statement.
                Using sccmCommand As New SqlClient.SqlCommand(strSQL, scConnection)

                    ' The parameter type is inferred from the Guid as UniqueIdentifier.
                    sccmCommand.Parameters.AddWithValue("@ID", guidID)

                    ' The adapter copies the sorted matches.
                    Using sdaAdapter As New SqlClient.SqlDataAdapter(sccmCommand)

                        ' A new typed table is created for each call.
                        dtResult = New clsDtItemPickingDetails
                        ' Rows arrive in the requested order.
                        sdaAdapter.Fill(dtResult)

                    End Using

                End Using

                ' Closes the connection before it is disposed.
                scConnection.Close()

            End Using

        Catch ex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException( _
                "clsDbItemPickingDetails.GetDataTable: Error retrieving data from table ""ItemPickingDetails"": " & _
                ex.Message, ex)

        End Try

        ' The caller owns the returned table.
        Return dtResult

    End Function

#End Region

#Region "Retrieve DataSet from Database"

    ''' <summary>
    ''' Loads every row into a new typed data set instead of a single table, for callers that work
    ''' with DataSet objects.
    ''' </summary>
    Friend Shared Function GetDataSet() As clsDsItemPickingDetails

        ' Retrieve all records of the table into a data set:

        Dim dsResult As clsDsItemPickingDetails

        ' Errors are wrapped below.
        Try

            ' Define the SQL select:

            Const strSQL As String = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] " & _
                "FROM [ItemPickingDetails]"

            ' The query uses its own new connection.
            Using scConnection As New SqlClient.SqlConnection(mdlDeclaration.g_strConnectionString)

                scConnection.Open()

                ' The command takes the full, unfiltered SELECT.
                Using sccmCommand As New SqlClient.SqlCommand(strSQL, scConnection)

                    ' The adapter fills the data set under a named table.
                    Using sdaAdapter As New SqlClient.SqlDataAdapter(sccmCommand)

                        ' A new typed data set is created for each call.
                        dsResult = New clsDsItemPickingDetails
                        ' The source table name "ItemPickingDetails" decides which table of the
                        ' data set receives the rows, so callers read them under that name.
                        sdaAdapter.Fill(dsResult, "ItemPickingDetails")

                    End Using

                End Using

                ' Closes the connection before it is disposed.
                scConnection.Close()

            End Using

        Catch ex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException( _
                "clsDbItemPickingDetails.GetDataSet: Error retrieving data from table ""ItemPickingDetails"": " & _
                ex.Message, ex)

        End Try

        ' The caller owns the returned data set.
        Return dsResult

    End Function

#End Region

End Class
