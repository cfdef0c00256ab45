Partial Friend NotInheritable Class clsDbPurchaseOrders

#Region "Methods - Public - Select - clsDataTable Derived"

    ''' <summary>
    ''' Returns the records of the table as a clsDtPurchaseOrders with no sort order applied ->
    ''' a.k.a. database sort order. If a parameter is provided, then a suitable WHERE statement is
    ''' generated to return the appropriate subset of records.
    ''' </summary>
    ''' <param name="aspParams">Empty (for all records), or API_SetPurchaseOrder_Params parameters to filter on (if required, multiple parameters are automatically "AND'ed"</param>
    ''' <returns>clsDtPurchaseOrders (filtered by record if parameterised)</returns>
    Friend Shared Function GetDataTable(ByVal ParamArray aspParams() As SqlClient.SqlParameter) As clsDtPurchaseOrders
        ' Filters with "=" on each parameter. A DBNull value compares as "= NULL", which under
        ' default ANSI_NULLS matches no rows. Passing Nothing as the whole array makes the For
        ' Each throw, and that error is wrapped below.
        Try
            Dim strSQL As String
            Dim param As SqlClient.SqlParameter
            Dim listSqlParams As New List(Of String)

            ' Build suitable SELECT SQL
            strSQL = _
                   "SELECT [ID], [PurchaseOrderNo], [EntityCode], [DailyLimit], [Comment], [IsOverSpendApproved], [IsHidden], [IsActive], [DateCreated], [DateApproved] " & _
                   "FROM [PurchaseOrders]"

            ' Add the WHERE clause by looking over all parameters
            For Each param In aspParams

                ' This check runs before any connection is opened, so a bad name costs no database
                ' round trip. Because it sits inside the Try, the exception is caught below and
                ' wrapped again, and the '@' message ends up as the InnerException.
                If param.ParameterName.StartsWith("@") = False Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & param.ParameterName)
                Else
                    ' The column name comes from the parameter name, so "@EntityCode" becomes
                    ' "[EntityCode] = @EntityCode". Trim removes every leading and trailing '@',
                    ' so "@@EntityCode@" gives the same column. Once the '@' is stripped, the name
                    ' must match a column of PurchaseOrders exactly, otherwise the server rejects
                    ' the query and the error is wrapped below.
                    listSqlParams.Add("[" & param.ParameterName.Trim("@"c) & "] = " & param.ParameterName)
                End If

            Next param

            If listSqlParams.Count > 0 Then
                ' Conditions are joined in argument order. For example, (@EntityCode, @IsActive)
                ' gives " WHERE [EntityCode] = @EntityCode AND [IsActive] = @IsActive". With no
                ' parameters the query returns every row.
                strSQL &= " WHERE " & Join(listSqlParams.ToArray, " AND ")
            End If

            ' Pass a DataTable back that contains the retrieved data (no need to sort at database
            Using cnThis As New SqlClient.SqlConnection(g_strConnectionString)

                cnThis.Open()     ' Must explicitly open so can pass the connection object into SqlCommand

                ' AddRange below puts the caller's SqlParameter objects into this command's
                ' collection. A SqlParameter can belong to only one collection, so passing the
                ' same instances to a second call throws, and each call needs new parameter
                ' objects.
                Using cmdThis As New SqlClient.SqlCommand(strSQL, cnThis)

                    ' Set the parameters on the SQL Command object
                    cmdThis.Parameters.AddRange(aspParams)

                    Using adpThis As New SqlClient.SqlDataAdapter(cmdThis)

                        ' Create and fill a DataSet with the DataAdapter
                        Dim dtThis As New clsDtPurchaseOrders
                        ' Fill matches result columns to clsDtPurchaseOrders by name. A column
                        ' added to the SELECT but not to the typed table is added as an untyped
                        ' column, so the two column lists must change together. No matching rows
                        ' gives an empty table, never Nothing.
                        adpThis.Fill(dtThis)

                        ' Pass the DataTable back for usage
                        GetDataTable = dtThis

                    End Using   ' adpThis

                End Using   ' cmdThis

                cnThis.Close()

            End Using   ' cnThis

        Catch ex As System.Threading.ThreadAbortException
            ' A ThreadAbortException is rethrown unchanged so it is not disguised as an
            ' ApplicationException. The runtime would raise it again at the end of any catch block
            ' anyway.
            Throw
        Catch ex As Exception
            ' Every other failure, including the '@' check above, surfaces as an
            ' ApplicationException with the original kept as InnerException, so this method never
            ' returns Nothing.
            Throw New ApplicationException("clsDbPurchaseOrders.GetDataTable: Error retrieving data from table ""PurchaseOrders"": " & ex.Message, ex)
        End Try
    End Function


    ''' <summary>
    ''' Returns the records of the table as a clsDtPurchaseOrders sorted by the given
    ''' SQL sort string. If a parameter is provided, then a suitable WHERE statement is
    ''' generated to return the appropriate subset of records.
    ''' </summary>
    ''' <param name="strOrderBy">SQL ORDER BY statement to sort by (excluding the "ORDER BY" directive, e.g. "[Age] DESC")</param>
    ''' <param name="aspParams">Empty (for all records), or API_SetPurchaseOrder_Params parameters to filter on (if required, multiple parameters are automatically "AND'ed"</param>
    ''' <returns>clsDtPurchaseOrders (sorted, and filtered by record if parameterised)</returns>
    Friend Shared Function GetDataTableSort(ByVal strOrderBy As String, ByVal ParamArray aspParams() As SqlClient.SqlParameter) As clsDtPurchaseOrders
        ' strOrderBy is appended as-is after " ORDER BY ", so it must be a valid sort list. For
        ' example, "[PurchaseOrderNo] DESC, [DateCreated]" sorts by number and then by date. An
        ' empty string or Nothing leaves a bare "ORDER BY", which the server rejects.
        Try
            Dim strSQL As String
            Dim param As SqlClient.SqlParameter
            Dim listSqlParams As New List(Of String)

            ' Build suitable SELECT SQL
            strSQL = _
                   "SELECT [ID], [PurchaseOrderNo], [EntityCode], [DailyLimit], [Comment], [IsOverSpendApproved], [IsHidden], [IsActive], [DateCreated], [DateApproved] " & _
                   "FROM [PurchaseOrders]"

            ' Add the WHERE clause by looking over all parameters
            For Each param In aspParams

                If param.ParameterName.StartsWith("@") = False Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & param.ParameterName)
                Else
                    listSqlParams.Add("[" & param.ParameterName.Trim("@"c) & "] = " & param.ParameterName)
                End If

            Next param

            ' The WHERE clause has to be appended before the ORDER BY text, because SQL requires
            ' WHERE to precede ORDER BY.
            If listSqlParams.Count > 0 Then
                strSQL &= " WHERE " & Join(listSqlParams.ToArray, " AND ")
            End If

            ' Apply the ORDER BY
            strSQL &= " ORDER BY " & strOrderBy

            ' Pass a DataTable back that contains the retrieved data (pass sort key to the database instruction for order)
            Using cnThis As New SqlClient.SqlConnection(g_strConnectionString)

                ' The connection is opened before the command runs. Fill leaves an already-open
                ' connection open, and the Using block closes it even if Fill throws.
                cnThis.Open()     ' Must explicitly open so can pass the connection object into SqlCommand

                Using cmdThis As New SqlClient.SqlCommand(strSQL, cnThis)

                    ' Set the parameters on the SQL Command object
                    cmdThis.Parameters.AddRange(aspParams)

                    Using adpThis As New SqlClient.SqlDataAdapter(cmdThis)

                        ' Create and fill a DataSet with the DataAdapter
                        Dim dtThis As New clsDtPurchaseOrders
                        adpThis.Fill(dtThis)

                        ' Pass the DataTable back for usage
                        GetDataTableSort = dtThis

                    End Using   ' adpThis

                End Using   ' cmdThis

                cnThis.Close()

            End Using   ' cnThis

        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbPurchaseOrders.GetDataTable: Error retrieving data from table ""PurchaseOrders"": " & ex.Message, ex)
        End Try
    End Function


    ''' <summary>
    ''' Returns the records of the table as a clsDtPurchaseOrders with no sort order applied ->
    ''' a.k.a. database sort order. If a parameter is provided, then a suitable WHERE statement is
    ''' generated to return the appropriate subset of records. All string Like parameterss.
    ''' </summary>
    ''' <param name="aspParams">Empty (for all records), or API_SetPurchaseOrder_Params parameters to filter on (if required, multiple parameters are automatically "AND'ed"</param>
    ''' <returns>clsDtPurchaseOrders (filtered by record if parameterised)</returns>
    Friend Shared Function GetDataTableLike(ByVal ParamArray aspParams() As SqlClient.SqlParameter) As clsDtPurchaseOrders
        ' Same as GetDataTable(params), except that String values use LIKE. Without an ORDER BY,
        ' SQL Server guarantees no row order, so callers must not rely on the order returned.
        Try
            Dim strSQL As String
            Dim param As SqlClient.SqlParameter
            Dim listSqlParams As New List(Of String)

            ' Build suitable SELECT SQL
            strSQL = _
                   "SELECT [ID], [PurchaseOrderNo], [EntityCode], [DailyLimit], [Comment], [IsOverSpendApproved], [IsHidden], [IsActive], [DateCreated], [DateApproved] " & _
                   "FROM [PurchaseOrders]"

            ' Add the WHERE clause by looking over all parameters
            For Each param In aspParams

                If param.ParameterName.StartsWith("@") = False Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & param.ParameterName)
                Else
                    If TypeOf param.Value Is String Then
                        ' Only values whose runtime type is String are compared with LIKE, so the
                        ' caller supplies the wildcards in the value. For example,
                        ' @PurchaseOrderNo = "PO-1%" matches "PO-1" and "PO-100", while "PO-1"
                        ' with no wildcard matches only "PO-1". Guid, Boolean, Decimal and Date
                        ' values fall through to "=".
                        listSqlParams.Add("[" & param.ParameterName.Trim("@"c) & "] LIKE " & param.ParameterName)
                    Else
                        listSqlParams.Add("[" & param.ParameterName.Trim("@"c) & "] = " & param.ParameterName)
                    End If
                End If

            Next param

            If listSqlParams.Count > 0 Then
                strSQL &= " WHERE " & Join(listSqlParams.ToArray, " AND ")
            End If

            ' Pass a DataTable back that contains the retrieved data (no need to sort at database
            Using cnThis As New SqlClient.SqlConnection(g_strConnectionString)

                cnThis.Open()     ' Must explicitly open so can pass the connection object into SqlCommand

                Using cmdThis As New SqlClient.SqlCommand(strSQL, cnThis)

                    ' Set the parameters on the SQL Command object
                    cmdThis.Parameters.AddRange(aspParams)

                    Using adpThis As New SqlClient.SqlDataAdapter(cmdThis)

                        ' Create and fill a DataSet with the DataAdapter
                        Dim dtThis As New clsDtPurchaseOrders
                        adpThis.Fill(dtThis)

                        ' Pass the DataTable back for usage
                        GetDataTableLike = dtThis

                    End Using   ' adpThis

                End Using   ' cmdThis

                cnThis.Close()

            End Using   ' cnThis

        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbPurchaseOrders.GetDataTable: Error retrieving data from table ""PurchaseOrders"": " & ex.Message, ex)
        End Try
    End Function


    ''' <summary>
    ''' Returns the records of the table as a clsDtPurchaseOrders sorted by the given
    ''' SQL sort string. If a parameter is provided, then a suitable WHERE statement is
    ''' generated to return the appropriate subset of records. All string Like parameters.
    ''' </summary>
    ''' <param name="strOrderBy">SQL ORDER BY statement to sort by (excluding the "ORDER BY" directive, e.g. "[Age] DESC")</param>
    ''' <param name="aspParams">Empty (for all records), or API_SetPurchaseOrder_Params parameters to filter on (if required, multiple parameters are automatically "AND'ed"</param>
    ''' <returns>clsDtPurchaseOrders (sorted, and filtered by record if parameterised)</returns>
    Friend Shared Function GetDataTableLikeSort(ByVal strOrderBy As String, ByVal ParamArray aspParams() As SqlClient.SqlParameter) As clsDtPurchaseOrders
        ' This combines the LIKE filtering of GetDataTableLike with the ORDER BY rules of
        ' GetDataTableSort. The sort is applied after filtering, to the matching rows only.
        Try
            Dim strSQL As String
            Dim param As SqlClient.SqlParameter
            Dim listSqlParams As New List(Of String)

            ' Build suitable SELECT SQL
            strSQL = _
                   "SELECT [ID], [PurchaseOrderNo], [EntityCode], [DailyLimit], [Comment], [IsOverSpendApproved], [IsHidden], [IsActive], [DateCreated], [DateApproved] " & _
                   "FROM [PurchaseOrders]"

            ' Add the WHERE clause by looking over all parameters
            For Each param In aspParams

                If param.ParameterName.StartsWith("@") = False Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & param.ParameterName)
                Else
                    If TypeOf param.Value Is String Then
                        listSqlParams.Add("[" & param.ParameterName.Trim("@"c) & "] LIKE " & param.ParameterName)
                    Else
                        listSqlParams.Add("[" & param.ParameterName.Trim("@"c) & "] = " & param.ParameterName)
                    End If
                End If

            Next param

            ' WHERE goes in first, then ORDER BY, so the sort text never ends up between
            ' conditions.
            If listSqlParams.Count > 0 Then
                strSQL &= " WHERE " & Join(listSqlParams.ToArray, " AND ")
            End If

            ' Apply the ORDER BY
            strSQL &= " ORDER BY " & strOrderBy

            ' Pass a DataTable back that contains the retrieved data (pass sort key to the database instruction for order)
            Using cnThis As New SqlClient.SqlConnection(g_strConnectionString)

                ' Every failure from here on, including a bad ORDER BY, reaches the catch below
                ' and is wrapped with the inner error kept.
                cnThis.Open()     ' Must explicitly open so can pass the connection object into SqlCommand

                Using cmdThis As New SqlClient.SqlCommand(strSQL, cnThis)

                    ' Set the parameters on the SQL Command object
                    cmdThis.Parameters.AddRange(aspParams)

                    Using adpThis As New SqlClient.SqlDataAdapter(cmdThis)

                        ' Create and fill a DataSet with the DataAdapter
                        Dim dtThis As New clsDtPurchaseOrders
                        adpThis.Fill(dtThis)

                        ' Pass the DataTable back for usage
                        GetDataTableLikeSort = dtThis

                    End Using   ' adpThis

                End Using   ' cmdThis

                cnThis.Close()

            End Using   ' cnThis

        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbPurchaseOrders.GetDataTable: Error retrieving data from table ""PurchaseOrders"": " & ex.Message, ex)
        End Try
    End Function

#End Region

#Region "Methods - Public - Select - clsDataTable Derived with ID"

    ''' <summary>
    ''' Loads the record from the database for the supplied ID
    ''' </summary>
    ''' <param name="guidID">ID of record to retrieve</param>
    ''' <returns>Loaded record if successful, Nothing otherwise (and raises an error)</returns>
    Friend Shared Function GetDataTable(ByVal guidID As System.Guid) As clsDtPurchaseOrders
        ' AddWithValue infers uniqueidentifier from the Guid. An ID that does not exist gives a
        ' table with zero rows rather than an exception or Nothing.
        Try
            Dim strSQL As String

            ' Build suitable SELECT SQL for the record
            strSQL = _
                "SELECT [ID], [PurchaseOrderNo], [EntityCode], [DailyLimit], [Comment], [IsOverSpendApproved], [IsHidden], [IsActive], [DateCreated], [DateApproved] " & _
                "FROM [PurchaseOrders] " & _
                "WHERE [ID] = @ID"

            ' Open Connection
            Using cnThis As New SqlClient.SqlConnection(g_strConnectionString)

                cnThis.Open()     ' Must explicitly open so can pass the connection object into SqlCommand

                Using cmdThis As New SqlClient.SqlCommand(strSQL, cnThis)
                    ' Set the parameters on the SQL Command object
                    cmdThis.Parameters.AddWithValue("@ID", guidID)

                    ' Create the DataAdapter & DataSet
                    Using adpThis As New SqlClient.SqlDataAdapter(cmdThis)

                        ' Create and fill a DataSet with the DataAdapter
                        Dim dtThis As New clsDtPurchaseOrders
                        adpThis.Fill(dtThis)

                        ' Pass the record back for usage
                        GetDataTable = dtThis

                    End Using   ' adpThis
                End Using   ' cmdThis

                cnThis.Close()
            End Using   ' cnThis

        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbPurchaseOrders.GetDataTable: Error retrieving data from table ""PurchaseOrders"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Loads the record from the database sorted by the given
    ''' SQL sort string for the supplied ID
    ''' </summary>
    ''' <param name="strOrderBy">SQL ORDER BY statement to sort by (excluding the "ORDER BY" directive, e.g. "[Age] DESC")</param>
    ''' <param name="guidID">ID of record to retrieve</param>
    ''' <returns>Loaded record if successful, Nothing otherwise (and raises an error)</returns>
    Friend Shared Function GetDataTableSort(ByVal strOrderBy As String, _
                                            ByVal guidID As System.Guid) As clsDtPurchaseOrders
        ' The WHERE on [ID] limits the rows first. strOrderBy then orders only those rows and
        ' follows the same rules as in GetDataTableSort: it must not be empty and must name real
        ' columns.
        Try
            Dim strSQL As String

            ' Build suitable SELECT SQL for the record
            strSQL = _
                "SELECT [ID], [PurchaseOrderNo], [EntityCode], [DailyLimit], [Comment], [IsOverSpendApproved], [IsHidden], [IsActive], [DateCreated], [DateApproved] " & _
                "FROM [PurchaseOrders] " & _
                "WHERE [ID] = @ID " & _
                "ORDER BY " & strOrderBy

            ' Open Connection
            Using cnThis As New SqlClient.SqlConnection(g_strConnectionString)

                cnThis.Open()     ' Must explicitly open so can pass the connection object into SqlCommand

                Using cmdThis As New SqlClient.SqlCommand(strSQL, cnThis)
                    ' Set the parameters on the SQL Command object
                    cmdThis.Parameters.AddWithValue("@ID", guidID)

                    ' Create the DataAdapter & DataSet
                    Using adpThis As New SqlClient.SqlDataAdapter(cmdThis)

                        ' Create and fill a DataSet with the DataAdapter
                        Dim dtThis As New clsDtPurchaseOrders
                        adpThis.Fill(dtThis)

                        ' Pass the record back for usage
                        GetDataTableSort = dtThis

                    End Using   ' adpThis
                End Using   ' cmdThis

                cnThis.Close()
            End Using   ' cnThis

        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbPurchaseOrders.GetDataTable: Error retrieving data from table ""PurchaseOrders"": " & ex.Message, ex)
        End Try

    End Function

#End Region

#Region "Methods - Public - Select - DataSet"

    ''' <summary>
    ''' Returns the records of the table as a clsDsPurchaseOrders with no sort order applied ->
    ''' a.k.a. database sort order.
    ''' </summary>
    ''' <returns>Loaded record if successful, Nothing otherwise (and raises an error)</returns>
    Friend Shared Function GetDataSet() As clsDsPurchaseOrders
        ' This returns every row, unfiltered, with no guaranteed order, wrapped in the typed
        ' dataset.
        Try
            Dim strSQL As String

            ' Build suitable SELECT SQL for the record
            strSQL = _
                "SELECT [ID], [PurchaseOrderNo], [EntityCode], [DailyLimit], [Comment], [IsOverSpendApproved], [IsHidden], [IsActive], [DateCreated], [DateApproved] " & _
                "FROM [PurchaseOrders]"

            ' Open Connection
            Using cnThis As New SqlClient.SqlConnection(g_strConnectionString)

                cnThis.Open()     ' Must explicitly open so can pass the connection object into SqlCommand

                Using cmdThis As New SqlClient.SqlCommand(strSQL, cnThis)

                    ' Create the DataAdapter & DataSet
                    Using adpThis As New SqlClient.SqlDataAdapter(cmdThis)

                        ' Create and fill a DataSet with the DataAdapter
                        Dim dsThis As New clsDsPurchaseOrders
                        ' The rows go into the dataset table named "PurchaseOrders". If that name
                        ' stops matching the typed table inside clsDsPurchaseOrders, Fill creates
                        ' a separate untyped table and the typed one stays empty.
                        adpThis.Fill(dsThis, "PurchaseOrders")

                        ' Pass the DataTable back for usage
                        GetDataSet = dsThis

                    End Using   ' adpThis
                End Using   ' cmdThis

                cnThis.Close()
            End Using   ' cnThis

        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbPurchaseOrders.GetDataSet: Error retrieving data from table ""PurchaseOrders"": " & ex.Message, ex)
        End Try
    End Function


    ''' <summary>
    ''' Returns the records of the table as a clsDsPurchaseOrders sorted by the given
    ''' SQL sort string.
    ''' </summary>
    ''' <param name="strOrderBy">SQL ORDER BY statement to sort by (excluding the "ORDER BY" directive, e.g. "[Age] DESC")</param>
    ''' <returns>Loaded record if successful, Nothing otherwise (and raises an error)</returns>
    ''' <remarks>NB: Can sort by multiple fields by using a comma-separated list, e.g. "[Surname], [FirstName], [Initials]"</remarks>
    Friend Shared Function GetDataSetSort(ByVal strOrderBy As String) As clsDsPurchaseOrders
        ' With no WHERE clause, the ORDER BY follows FROM directly. A comma-separated strOrderBy
        ' sorts on each field in turn.
        Try
            Dim strSQL As String

            ' Build suitable SELECT SQL for the record
            strSQL = _
                "SELECT [ID], [PurchaseOrderNo], [EntityCode], [DailyLimit], [Comment], [IsOverSpendApproved], [IsHidden], [IsActive], [DateCreated], [DateApproved] " & _
                "FROM [PurchaseOrders] " & _
                "ORDER BY " & strOrderBy

            ' Open Connection
            Using cnThis As New SqlClient.SqlConnection(g_strConnectionString)

                cnThis.Open()     ' Must explicitly open so can pass the connection object into SqlCommand

                Using cmdThis As New SqlClient.SqlCommand(strSQL, cnThis)

                    ' Create the DataAdapter & DataSet
                    Using adpThis As New SqlClient.SqlDataAdapter(cmdThis)

                        ' Create and fill a DataSet with the DataAdapter
                        Dim dsThis As New clsDsPurchaseOrders
                        adpThis.Fill(dsThis, "PurchaseOrders")

                        ' Pass the DataTable back for usage
                        GetDataSetSort = dsThis

                    End Using   ' adpThis
                End Using   ' cmdThis

                cnThis.Close()
            End Using   ' cnThis

        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbPurchaseOrders.GetDataSet: Error retrieving data from table ""PurchaseOrders"": " & ex.Message, ex)
        End Try
    End Function


    ''' <summary>
    ''' Returns the records of the table as a clsDtPurchaseOrders with no sort order applied ->
    ''' a.k.a. database sort order. If a parameter is provided, then a suitable WHERE statement is
    ''' generated to return the appropriate subset of records.
    ''' </summary>
    ''' <param name="aspParams">Empty (for all records), or API_SetPurchaseOrder_Params parameters to filter on (if required, multiple parameters are automatically "AND'ed"</param>
    ''' <returns>clsDsPurchaseOrders (filtered by record if parameterised)</returns>
    Friend Shared Function GetDataSet(ByVal ParamArray aspParams() As SqlClient.SqlParameter) As clsDsPurchaseOrders
        ' This is the dataset form of GetDataTable(params). It uses the same "=" filtering, the
        ' same '@' rule and the same column-name rule.
        Try
            Dim strSQL As String
            Dim param As SqlClient.SqlParameter
            Dim listSqlParams As New List(Of String)

            ' Build suitable SELECT SQL
            strSQL = _
                   "SELECT [ID], [PurchaseOrderNo], [EntityCode], [DailyLimit], [Comment], [IsOverSpendApproved], [IsHidden], [IsActive], [DateCreated], [DateApproved] " & _
                   "FROM [PurchaseOrders]"

            ' Add the WHERE clause by looking over all parameters
            For Each param In aspParams

                If param.ParameterName.StartsWith("@") = False Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & param.ParameterName)
                Else
                    listSqlParams.Add("[" & param.ParameterName.Trim("@"c) & "] = " & param.ParameterName)
                End If

            Next param

            If listSqlParams.Count > 0 Then
                strSQL &= " WHERE " & Join(listSqlParams.ToArray, " AND ")
            End If

            ' Pass a DataTable back that contains the retrieved data (no need to sort at database
            Using cnThis As New SqlClient.SqlConnection(g_strConnectionString)

                ' No sort is sent to the database, so the order of rows in the returned dataset is
                ' not defined.
                cnThis.Open()     ' Must explicitly open so can pass the connection object into SqlCommand

                Using cmdThis As New SqlClient.SqlCommand(strSQL, cnThis)

                    ' Set the parameters on the SQL Command object
                    cmdThis.Parameters.AddRange(aspParams)

                    Using adpThis As New SqlClient.SqlDataAdapter(cmdThis)

                        ' Create and fill a DataSet with the DataAdapter
                        Dim dsThis As New clsDsPurchaseOrders
                        ' As in the other dataset methods, "PurchaseOrders" must match the typed
                        ' table name, or the rows land in a new table.
                        adpThis.Fill(dsThis, "PurchaseOrders")

                        ' Pass the DataTable back for usage
                        GetDataSet = dsThis

                    End Using   ' adpThis

                End Using   ' cmdThis

                cnThis.Close()

            End Using   ' cnThis

        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbPurchaseOrders.GetDataSet: Error retrieving data from table ""PurchaseOrders"": " & ex.Message, ex)
        End Try
    End Function


    ''' <summary>
    ''' Returns the records of the table as a clsDsPurchaseOrders sorted by the given
    ''' SQL sort string. If a parameter is provided, then a suitable WHERE statement is
    ''' generated to return the appropriate subset of records.
    ''' </summary>
    ''' <param name="strOrderBy">SQL ORDER BY statement to sort by (excluding the "ORDER BY" directive, e.g. "[Age] DESC")</param>
    ''' <param name="aspParams">Empty (for all records), or API_SetPurchaseOrder_Params parameters to filter on (if required, multiple parameters are automatically "AND'ed"</param>
    ''' <returns>clsDsPurchaseOrders (sorted, and filtered by record if parameterised)</returns>
    Friend Shared Function GetDataSetSort(ByVal strOrderBy As String, ByVal ParamArray aspParams() As SqlClient.SqlParameter) As clsDsPurchaseOrders
        ' This is the dataset form of GetDataTableSort(params). Filters go in before the ORDER BY,
        ' and strOrderBy must not be empty.
        Try
            Dim strSQL As String
            Dim param As SqlClient.SqlParameter
            Dim listSqlParams As New List(Of String)

            ' Build suitable SELECT SQL
            strSQL = _
                   "SELECT [ID], [PurchaseOrderNo], [EntityCode], [DailyLimit], [Comment], [IsOverSpendApproved], [IsHidden], [IsActive], [DateCreated], [DateApproved] " & _
                   "FROM [PurchaseOrders]"

            ' Add the WHERE clause by looking over all parameters
            For Each param In aspParams

                If param.ParameterName.StartsWith("@") = False Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & param.ParameterName)
                Else
                    listSqlParams.Add("[" & param.ParameterName.Trim("@"c) & "] = " & param.ParameterName)
                End If

            Next param

            If listSqlParams.Count > 0 Then
                strSQL &= " WHERE " & Join(listSqlParams.ToArray, " AND ")
            End If

            ' Apply the ORDER BY
            strSQL &= " ORDER BY " & strOrderBy

            ' Pass a DataTable back that contains the retrieved data (pass sort key to the database instruction for order)
            Using cnThis As New SqlClient.SqlConnection(g_strConnectionString)

                cnThis.Open()     ' Must explicitly open so can pass the connection object into SqlCommand

                Using cmdThis As New SqlClient.SqlCommand(strSQL, cnThis)

                    ' Set the parameters on the SQL Command object
                    cmdThis.Parameters.AddRange(aspParams)

                    Using adpThis As New SqlClient.SqlDataAdapter(cmdThis)

                        ' Create and fill a DataSet with the DataAdapter
                        Dim dsThis As New clsDsPurchaseOrders
                        adpThis.Fill(dsThis, "PurchaseOrders")

                        ' Pass the DataTable back for usage
                        GetDataSetSort = dsThis

                    End Using   ' adpThis

                End Using   ' cmdThis

                cnThis.Close()

            End Using   ' cnThis

        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbPurchaseOrders.GetDataSet: Error retrieving data from table ""PurchaseOrders"": " & ex.Message, ex)
        End Try
    End Function


    ''' <summary>
    ''' Returns the records of the table as a clsDtPurchaseOrders with no sort order applied ->
    ''' a.k.a. database sort order. If a parameter is provided, then a suitable WHERE statement is
    ''' generated to return the appropriate subset of records. All string Like parameters.
    ''' </summary>
    ''' <param name="aspParams">Empty (for all records), or API_SetPurchaseOrder_Params parameters to filter on (if required, multiple parameters are automatically "AND'ed"</param>
    ''' <returns>clsDsPurchaseOrders (filtered by record if parameterised)</returns>
    Friend Shared Function GetDataSetLike(ByVal ParamArray aspParams() As SqlClient.SqlParameter) As clsDsPurchaseOrders
        ' This is the dataset form of GetDataTableLike. Only String values get LIKE, and wildcards
        ' come from the caller's values.
        Try
            Dim strSQL As String
            Dim param As SqlClient.SqlParameter
            Dim listSqlParams As New List(Of String)

            ' Build suitable SELECT SQL
            strSQL = _
                   "SELECT [ID], [PurchaseOrderNo], [EntityCode], [DailyLimit], [Comment], [IsOverSpendApproved], [IsHidden], [IsActive], [DateCreated], [DateApproved] " & _
                   "FROM [PurchaseOrders]"

            ' Add the WHERE clause by looking over all parameters
            For Each param In aspParams

                If param.ParameterName.StartsWith("@") = False Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & param.ParameterName)
                Else
                    ' Strings use LIKE and every other type uses "=". A String filter without '%'
                    ' or '_' therefore behaves like an exact match.
                    If TypeOf param.Value Is String Then
                        listSqlParams.Add("[" & param.ParameterName.Trim("@"c) & "] LIKE " & param.ParameterName)
                    Else
                        listSqlParams.Add("[" & param.ParameterName.Trim("@"c) & "] = " & param.ParameterName)
                    End If
                End If

            Next param

            If listSqlParams.Count > 0 Then
                strSQL &= " WHERE " & Join(listSqlParams.ToArray, " AND ")
            End If

            ' Pass a DataTable back that contains the retrieved data (no need to sort at database
            Using cnThis As New SqlClient.SqlConnection(g_strConnectionString)

                cnThis.Open()     ' Must explicitly open so can pass the connection object into SqlCommand

                Using cmdThis As New SqlClient.SqlCommand(strSQL, cnThis)

                    ' Set the parameters on the SQL Command object
                    cmdThis.Parameters.AddRange(aspParams)

                    Using adpThis As New SqlClient.SqlDataAdapter(cmdThis)

                        ' Create and fill a DataSet with the DataAdapter
                        Dim dsThis As New clsDsPurchaseOrders
                        adpThis.Fill(dsThis, "PurchaseOrders")

                        ' Pass the DataTable back for usage
                        GetDataSetLike = dsThis

                    End Using   ' adpThis

                End Using   ' cmdThis

                cnThis.Close()

            End Using   ' cnThis

        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbPurchaseOrders.GetDataSet: Error retrieving data from table ""PurchaseOrders"": " & ex.Message, ex)
        End Try
    End Function


    ''' <summary>
    ''' Returns the records of the table as a clsDtPurchaseOrders sorted by the given
    ''' SQL sort string. If a parameter is provided, then a suitable WHERE statement is
    ''' generated to return the appropriate subset of records. All string Like parameters.
    ''' </summary>
    ''' <param name="strOrderBy">SQL ORDER BY statement to sort by (excluding the "ORDER BY" directive, e.g. "[Age] DESC")</param>
    ''' <param name="aspParams">Empty (for all records), or API_SetPurchaseOrder_Params parameters to filter on (if required, multiple parameters are automatically "AND'ed"</param>
    ''' <returns>clsDsPurchaseOrders (sorted, and filtered by record if parameterised)</returns>
    Friend Shared Function GetDataSetLikeSort(ByVal strOrderBy As String, ByVal ParamArray aspParams() As SqlClient.SqlParameter) As clsDsPurchaseOrders
        ' This is the dataset form of GetDataTableLikeSort: LIKE for strings, "=" for everything
        ' else, then the caller's ORDER BY.
        Try
            Dim strSQL As String
            Dim param As SqlClient.SqlParameter
            Dim listSqlParams As New List(Of String)

            ' Build suitable SELECT SQL
            strSQL = _
                   "SELECT [ID], [PurchaseOrderNo], [EntityCode], [DailyLimit], [Comment], [IsOverSpendApproved], [IsHidden], [IsActive], [DateCreated], [DateApproved] " & _
                   "FROM [PurchaseOrders]"

            ' Add the WHERE clause by looking over all parameters
            For Each param In aspParams

                If param.ParameterName.StartsWith("@") = False Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & param.ParameterName)
                Else
                    If TypeOf param.Value Is String Then
                        listSqlParams.Add("[" & param.ParameterName.Trim("@"c) & "] LIKE " & param.ParameterName)
                    Else
                        listSqlParams.Add("[" & param.ParameterName.Trim("@"c) & "] = " & param.ParameterName)
                    End If
                End If

            Next param

            If listSqlParams.Count > 0 Then
                strSQL &= " WHERE " & Join(listSqlParams.ToArray, " AND ")
            End If

            ' Apply the ORDER BY
            strSQL &= " ORDER BY " & strOrderBy

            ' Pass a DataTable back that contains the retrieved data (pass sort key to the database instruction for order)
            Using cnThis As New SqlClient.SqlConnection(g_strConnectionString)

                cnThis.Open()     ' Must explicitly open so can pass the connection object into SqlCommand

                Using cmdThis As New SqlClient.SqlCommand(strSQL, cnThis)

                    ' Set the parameters on the SQL Command object
                    cmdThis.Parameters.AddRange(aspParams)

                    Using adpThis As New SqlClient.SqlDataAdapter(cmdThis)

                        ' Create and fill a DataSet with the DataAdapter
                        Dim dsThis As New clsDsPurchaseOrders
                        adpThis.Fill(dsThis, "PurchaseOrders")

                        ' Pass the DataTable back for usage
                        GetDataSetLikeSort = dsThis

                    End Using   ' adpThis

                End Using   ' cmdThis

                cnThis.Close()

            End Using   ' cnThis

        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbPurchaseOrders.GetDataSet: Error retrieving data from table ""PurchaseOrders"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Loads the record from the database for the supplied ID
    ''' </summary>
    ''' <param name="guidID">ID of record to retrieve</param>
    ''' <returns>Loaded record if successful, Nothing otherwise (and raises an error)</returns>
    Friend Shared Function GetDataSet(ByVal guidID As System.Guid) As clsDsPurchaseOrders
        ' This fetches one ID into the typed dataset. A missing ID gives a dataset whose
        ' PurchaseOrders table has zero rows, not Nothing.
        Try
            Dim strSQL As String

            ' Build suitable SELECT SQL for the record
            strSQL = _
                "SELECT [ID], [PurchaseOrderNo], [EntityCode], [DailyLimit], [Comment], [IsOverSpendApproved], [IsHidden], [IsActive], [DateCreated], [DateApproved] " & _
                "FROM [PurchaseOrders] " & _
                "WHERE [ID] = @ID"

            ' Open Connection
            Using cnThis As New SqlClient.SqlConnection(g_strConnectionString)

                cnThis.Open()     ' Must explicitly open so can pass the connection object into SqlCommand

                Using cmdThis As New SqlClient.SqlCommand(strSQL, cnThis)
                    ' Set the parameters on the SQL Command object
                    cmdThis.Parameters.AddWithValue("@ID", guidID)

                    ' Create the DataAdapter & DataSet
                    Using adpThis As New SqlClient.SqlDataAdapter(cmdThis)

                        ' Create and fill a DataSet with the DataAdapter
                        Dim dsThis As New clsDsPurchaseOrders
                        adpThis.Fill(dsThis, "PurchaseOrders")

                        ' Pass the record back for usage
                        GetDataSet = dsThis

                    End Using   ' adpThis
                End Using   ' cmdThis

                cnThis.Close()
            End Using   ' cnThis

        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbPurchaseOrders.GetDataSet: Error retrieving data from table ""PurchaseOrders"": " & ex.Message, ex)
        End Try
    End Function


    ''' <summary>
    ''' Loads the record from the database sorted by the given
    ''' SQL sort string for the supplied ID
    ''' </summary>
    ''' <param name="strOrderBy">SQL ORDER BY statement to sort by (excluding the "ORDER BY" directive, e.g. "[Age] DESC")</param>
    ''' <param name="guidID">ID of record to retrieve</param>
    ''' <returns>Loaded record if successful, Nothing otherwise (and raises an error)</returns>
    Friend Shared Function GetDataSetSort(ByVal strOrderBy As String, _
                                          ByVal guidID As System.Guid) As clsDsPurchaseOrders
        ' This filters by ID and then applies strOrderBy. The sort text still has to be a valid,
        ' non-empty ORDER BY list.
        Try
            Dim strSQL As String

            ' Build suitable SELECT SQL for the record
            strSQL = _
                "SELECT [ID], [PurchaseOrderNo], [EntityCode], [DailyLimit], [Comment], [IsOverSpendApproved], [IsHidden], [IsActive], [DateCreated], [DateApproved] " & _
                "FROM [PurchaseOrders] " & _
                "WHERE [ID] = @ID " & _
                "ORDER BY " & strOrderBy

            ' Open Connection
            Using cnThis As New SqlClient.SqlConnection(g_strConnectionString)

                cnThis.Open()     ' Must explicitly open so can pass the connection object into SqlCommand

                Using cmdThis As New SqlClient.SqlCommand(strSQL, cnThis)
                    ' Set the parameters on the SQL Command object
                    cmdThis.Parameters.AddWithValue("@ID", guidID)

                    ' Create the DataAdapter & DataSet
                    Using adpThis As New SqlClient.SqlDataAdapter(cmdThis)

                        ' Create and fill a DataSet with the DataAdapter
                        Dim dsThis As New clsDsPurchaseOrders
                        adpThis.Fill(dsThis, "PurchaseOrders")

                        ' Pass the record back for usage
                        GetDataSetSort = dsThis

                    End Using   ' adpThis
                End Using   ' cmdThis

                cnThis.Close()
            End Using   ' cnThis

        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbPurchaseOrders.GetDataSet: Error retrieving data from table ""PurchaseOrders"": " & ex.Message, ex)
        End Try

    End Function

#End Region


#Region "Methods - Friend - Get"


    ''' <summary>
    ''' Gets a single record of the table (all fields) for the given ID. Returns nothing if
    ''' the record does not exist.
    ''' </summary>
    ''' <param name="guidID">ID of record to get</param>
    ''' <returns>clsDsPurchaseOrders if successful, Nothing otherwise (and raises an error)</returns>
    Friend Shared Function GetRecord(ByVal guidID As System.Guid) As clsDsPurchaseOrders
        ' This runs the same query as GetDataSet(guidID). A missing ID gives zero rows, and
        ' failures are reported under the GetRecord prefix.
        Try
            Dim strSQL As String

            ' Build suitable SELECT SQL for the record
            strSQL = _
            "SELECT [ID], [PurchaseOrderNo], [EntityCode], [DailyLimit], [Comment], [IsOverSpendApproved], [IsHidden], [IsActive], [DateCreated], [DateApproved] " & _
            "FROM [PurchaseOrders] " & _
            "WHERE [ID] = @ID"

            ' Open Connection
            Using cnThis As New SqlClient.SqlConnection(g_strConnectionString)

                cnThis.Open()     ' Must explicitly open so can pass the connection object into SqlCommand

                Using cmdThis As New SqlClient.SqlCommand(strSQL, cnThis)
                    ' Set the parameters on the SQL Command object
                    cmdThis.Parameters.AddWithValue("@ID", guidID)

                    ' Create the DataAdapter & DataSet
                    Using adpThis As New SqlClient.SqlDataAdapter(cmdThis)

                        ' Create and fill a DataSet with the DataAdapter
                        Dim dsThis As New clsDsPurchaseOrders
                        ' The table name must match the typed table in clsDsPurchaseOrders, or the
                        ' record lands in a new untyped table.
                        adpThis.Fill(dsThis, "PurchaseOrders")

                        ' Pass the record back for usage
                        GetRecord = dsThis

                    End Using   ' adpThis
                End Using   ' cmdThis

                cnThis.Close()
            End Using   ' cnThis

        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbPurchaseOrders.GetRecord: Error retrieving data from table ""PurchaseOrders"": " & ex.Message, ex)
        End Try

    End Function

#End Region


End Class
