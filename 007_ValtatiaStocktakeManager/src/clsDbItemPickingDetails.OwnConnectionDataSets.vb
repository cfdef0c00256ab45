Imports System.Data.Common
Imports System.Data.SqlClient

Partial Friend NotInheritable Class clsDbItemPickingDetails

#Region "Data Retrieval"

    ''' <summary>
    ''' Rejects sort expressions that contain statement separators or comment markers
    ''' </summary>
    Private Shared Function CheckOrderBy(ByVal strOrderBy As String) As String
        If strOrderBy IsNot Nothing AndAlso (strOrderBy.Contains(";") OrElse strOrderBy.Contains("--") OrElse strOrderBy.Contains("/*")) Then
            ' Every caller runs this check inside its own Try block, so the ArgumentException
            ' reaches the caller wrapped in an ApplicationException and is kept as its
            ' InnerException.
            Throw New ArgumentException("Invalid ORDER BY expression.", "strOrderBy")
        End If
        Return strOrderBy
    End Function

    ''' <summary>
    ''' Returns every row of ItemPickingDetails, sorted by the given expression.
    ''' </summary>
    Friend Shared Function GetDataSetSort(ByVal strOrderBy As String) As clsDsItemPickingDetails

        Try

            ' The sort expression goes into the SQL text as given, not as a parameter, so it must
            ' use this table's column names, for example "[Qty] DESC". With no WHERE clause, every
            ' row comes back in that order.
            Dim strSQL As String = String.Concat("SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] FROM [ItemPickingDetails] ORDER BY ", CheckOrderBy(strOrderBy))
            Using objSqlConnection As New SqlConnection(g_strConnectionString)
                objSqlConnection.Open()

                Using objSqlCommand As New SqlCommand(strSQL, objSqlConnection)
                    Using objDataAdapter As New SqlDataAdapter(objSqlCommand)
                        Dim objDataSet As New clsDsItemPickingDetails
                        ' Fill with a source table name maps the rows to the DataSet table of that
                        ' name. This string must therefore match the table name the typed DataSet
                        ' uses, or the rows land in a different table.
                        objDataAdapter.Fill(objDataSet, "ItemPickingDetails")
                        GetDataSetSort = objDataSet

                    End Using
                End Using

                ' End Using also closes the connection, including when Fill throws, so the
                ' connection is closed on every path out of this block.
                objSqlConnection.Close()
            End Using
        Catch objException As System.Threading.ThreadAbortException
            ' This Catch must stay ahead of the general one. Otherwise the general Catch would
            ' take the abort and wrap it in an ApplicationException instead of rethrowing it with
            ' its own type.
            Throw
        Catch objException As Exception
            ' wrap exception
            Throw New System.ApplicationException(
                String.Concat("clsDbItemPickingDetails.GetDataSet: ",
                "Error retrieving data from table ""ItemPickingDetails"": ", objException.Message), objException)
        End Try

    End Function

    ''' <summary>
    ''' Returns clsDsItemPickingDetails (strongly typed DataSet) with ItemPickingDetails table containing record(s) matching specified criteria
    ''' </summary>
    ''' <returns>clsDsItemPickingDetails (strongly typed DataSet)</returns>
    Friend Shared Function GetDataSet(ByVal ParamArray aspParams() As SqlParameter) As clsDsItemPickingDetails

        Try

            ' format SQL statement
            Dim lstWhere As New List(Of String)
            Dim strSQL As String = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] FROM [ItemPickingDetails]"
            ' add WHERE clauses
            Dim objParam As SqlParameter
            For Each objParam In aspParams
                ' This check runs before the connection is opened, so a bad name fails without a
                ' round trip to the server. The exception is caught by the general Catch below and
                ' rethrown wrapped in an ApplicationException.
                If Not objParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException(String.Concat("Parameter name missing leading '@'. Parameter: ", objParam.ParameterName))
                End If
                ' The parameter name without its "@" becomes the column name, so it must match a
                ' column of ItemPickingDetails. For example, "@ItemCode" gives "[ItemCode] =
                ' @ItemCode". Trim removes every leading and trailing "@", not just the first one.
                lstWhere.Add(String.Concat("[", objParam.ParameterName.Trim(New Char() {"@"c}), "] = ", objParam.ParameterName))
            Next
            ' With no parameters no WHERE clause is added, so every row in the table is returned.
            If lstWhere.Count > 0 Then
                ' Conditions are joined with AND. With "@ItemCode" and "@Qty" the clause reads
                ' "WHERE [ItemCode] = @ItemCode AND [Qty] = @Qty".
                strSQL = String.Concat(strSQL, " WHERE ", String.Join(" AND ", lstWhere.ToArray))
            End If
            ' end format SQL statement

            Using objSqlConnection As New SqlConnection(g_strConnectionString)
                objSqlConnection.Open()

                Using objSqlCommand As New SqlCommand(strSQL, objSqlConnection)
                    ' add parameters
                    objSqlCommand.Parameters.AddRange(aspParams)

                    Using objDataAdapter As New SqlDataAdapter(objSqlCommand)
                        Dim objDataSet As New clsDsItemPickingDetails
                        objDataAdapter.Fill(objDataSet, "ItemPickingDetails")
                        GetDataSet = objDataSet

                    End Using
                End Using

                objSqlConnection.Close()
            End Using
        Catch objException As System.Threading.ThreadAbortException
            Throw
        Catch objException As Exception
            ' wrap exception
            Throw New System.ApplicationException(
                String.Concat("clsDbItemPickingDetails.GetDataSet: ",
                "Error retrieving data from table ""ItemPickingDetails"": ", objException.Message), objException)
        End Try

    End Function

    ''' <summary>
    ''' Equality filter as in GetDataSet(ParamArray), followed by the sort expression.
    ''' </summary>
    Friend Shared Function GetDataSetSort(ByVal strOrderBy As String, ByVal ParamArray aspParams() As SqlParameter) As clsDsItemPickingDetails

        Try

            ' format SQL statement
            Dim lstWhere As New List(Of String)
            Dim strSQL As String = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] FROM [ItemPickingDetails]"
            ' add WHERE clauses
            Dim objParam As SqlParameter
            For Each objParam In aspParams
                If Not objParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException(String.Concat("Parameter name missing leading '@'. Parameter: ", objParam.ParameterName))
                End If
                lstWhere.Add(String.Concat("[", objParam.ParameterName.Trim(New Char() {"@"c}), "] = ", objParam.ParameterName))
            Next
            If lstWhere.Count > 0 Then
                strSQL = String.Concat(strSQL, " WHERE ", String.Join(" AND ", lstWhere.ToArray))
            End If

            ' ORDER BY must follow WHERE in T-SQL, so it is appended only after the conditions. A
            ' rejected expression fails the call before any connection is opened.
            strSQL = String.Concat(strSQL, " ORDER BY ", CheckOrderBy(strOrderBy))
            ' end format SQL statement

            Using objSqlConnection As New SqlConnection(g_strConnectionString)
                objSqlConnection.Open()

                Using objSqlCommand As New SqlCommand(strSQL, objSqlConnection)
                    ' add parameters
                    objSqlCommand.Parameters.AddRange(aspParams)

                    Using objDataAdapter As New SqlDataAdapter(objSqlCommand)
                        Dim objDataSet As New clsDsItemPickingDetails
                        objDataAdapter.Fill(objDataSet, "ItemPickingDetails")
                        GetDataSetSort = objDataSet

                    End Using
                End Using

                objSqlConnection.Close()
            End Using
        Catch objException As System.Threading.ThreadAbortException
            Throw
        Catch objException As Exception
            ' wrap exception
            Throw New System.ApplicationException(
                String.Concat("clsDbItemPickingDetails.GetDataSet: ",
                "Error retrieving data from table ""ItemPickingDetails"": ", objException.Message), objException)
        End Try

    End Function

    ''' <summary>
    ''' Returns clsDsItemPickingDetails (strongly typed DataSet) with ItemPickingDetails table containing record(s) matching specified criteria. 
    ''' String type parameter values are used in the WHERE clause condition along with a LIKE operator.
    ''' </summary>
    ''' <param name="aspParams">Array of parameters specifying search criteria for WHERE clause. String type parameter values are compared with a LIKE operator, all others with "=". The parameters relationship will be of an AND type. If no parameters specified, the routine will return all records in the table</param>
    ''' <returns>clsDsItemPickingDetails (strongly typed DataSet)</returns>
    Friend Shared Function GetDataSetLike(ByVal ParamArray aspParams() As SqlParameter) As clsDsItemPickingDetails

        Try

            ' format SQL statement
            Dim lstWhere As New List(Of String)
            Dim strSQL As String = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] FROM [ItemPickingDetails]"
            ' add WHERE clauses
            Dim objParam As SqlParameter
            For Each objParam In aspParams
                If Not objParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException(String.Concat("Parameter name missing leading '@'. Parameter: ", objParam.ParameterName))
                End If
                ' Only a Value of type String selects LIKE, so the caller supplies any % or _
                ' wildcards inside the value itself. For example, "AB%" matches codes starting
                ' with AB, while a value with no wildcard compares much like "=". A DBNull or
                ' Nothing value is not a String, so it gets "=", which matches no row while
                ' ANSI_NULLS is on.
                If TypeOf (objParam.Value) Is String Then
                    lstWhere.Add(String.Concat("[", objParam.ParameterName.Trim(New Char() {"@"c}), "] LIKE ", objParam.ParameterName))
                Else
                    lstWhere.Add(String.Concat("[", objParam.ParameterName.Trim(New Char() {"@"c}), "] = ", objParam.ParameterName))
                End If
            Next
            If lstWhere.Count > 0 Then
                strSQL = String.Concat(strSQL, " WHERE ", String.Join(" AND ", lstWhere.ToArray))
            End If
            ' end format SQL statement

            Using objSqlConnection As New SqlConnection(g_strConnectionString)
                objSqlConnection.Open()

                Using objSqlCommand As New SqlCommand(strSQL, objSqlConnection)
                    ' add parameters
                    objSqlCommand.Parameters.AddRange(aspParams)

                    Using objDataAdapter As New SqlDataAdapter(objSqlCommand)
                        Dim objDataSet As New clsDsItemPickingDetails
                        objDataAdapter.Fill(objDataSet, "ItemPickingDetails")
                        GetDataSetLike = objDataSet

                    End Using
                End Using

                objSqlConnection.Close()
            End Using
        Catch objException As System.Threading.ThreadAbortException
            Throw
        Catch objException As Exception
            ' wrap exception
            Throw New System.ApplicationException(
                String.Concat("clsDbItemPickingDetails.GetDataSet: ",
                "Error retrieving data from table ""ItemPickingDetails"": ", objException.Message), objException)
        End Try

    End Function

    ''' <summary>
    ''' Returns clsDsItemPickingDetails (strongly typed DataSet) with ItemPickingDetails table containing record(s) matching specified criteria, sorted as specified. 
    ''' String type parameter values are used in the WHERE clause condition along with a LIKE operator.
    ''' </summary>
    ''' <param name="aspParams">Array of parameters specifying search criteria for WHERE clause. String type parameter values are compared with a LIKE operator, all others with "=". The parameters relationship will be of an AND type. If no parameters specified, the routine will return all records in the table</param>
    ''' <returns>clsDsItemPickingDetails (strongly typed DataSet)</returns>
    Friend Shared Function GetDataSetLikeSort(ByVal strOrderBy As String, ByVal ParamArray aspParams() As SqlParameter) As clsDsItemPickingDetails

        Try

            ' format SQL statement
            Dim lstWhere As New List(Of String)
            Dim strSQL As String = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] FROM [ItemPickingDetails]"
            ' add WHERE clauses
            Dim objParam As SqlParameter
            For Each objParam In aspParams
                If Not objParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException(String.Concat("Parameter name missing leading '@'. Parameter: ", objParam.ParameterName))
                End If
                ' String values select LIKE and all other values use "=", as in GetDataSetLike.
                ' The sort is appended after the WHERE clause.
                If TypeOf (objParam.Value) Is String Then
                    lstWhere.Add(String.Concat("[", objParam.ParameterName.Trim(New Char() {"@"c}), "] LIKE ", objParam.ParameterName))
                Else
                    lstWhere.Add(String.Concat("[", objParam.ParameterName.Trim(New Char() {"@"c}), "] = ", objParam.ParameterName))
                End If
            Next
            If lstWhere.Count > 0 Then
                strSQL = String.Concat(strSQL, " WHERE ", String.Join(" AND ", lstWhere.ToArray))
            End If

            ' The expression is checked here, before the connection opens, so a rejected sort
            ' never reaches the server.
            strSQL = String.Concat(strSQL, " ORDER BY ", CheckOrderBy(strOrderBy))
            ' end format SQL statement

            Using objSqlConnection As New SqlConnection(g_strConnectionString)
                objSqlConnection.Open()

                Using objSqlCommand As New SqlCommand(strSQL, objSqlConnection)
                    ' add parameters
                    objSqlCommand.Parameters.AddRange(aspParams)

                    Using objDataAdapter As New SqlDataAdapter(objSqlCommand)
                        Dim objDataSet As New clsDsItemPickingDetails
                        objDataAdapter.Fill(objDataSet, "ItemPickingDetails")
                        GetDataSetLikeSort = objDataSet

                    End Using
                End Using

                objSqlConnection.Close()
            End Using
        Catch objException As System.Threading.ThreadAbortException
            Throw
        Catch objException As Exception
            ' wrap exception
            Throw New System.ApplicationException(
                String.Concat("clsDbItemPickingDetails.GetDataSet: ",
                "Error retrieving data from table ""ItemPickingDetails"": ", objException.Message), objException)
        End Try

    End Function

    ''' <summary>
    ''' Returns clsDsItemPickingDetails (strongly typed DataSet) with ItemPickingDetails table containing record matching specified ID
    ''' </summary>
    ''' <param name="guidID">ID of ItemPickingDetails record to retrieve (System.Guid)</param>
    ''' <returns>clsDsItemPickingDetails (strongly typed DataSet)</returns>
    Friend Shared Function GetDataSet(ByVal guidID As Guid) As clsDsItemPickingDetails

        Try

            Dim strSQL As String = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] FROM [ItemPickingDetails] WHERE [ID] = @ID"
            Using objSqlConnection As New SqlConnection(g_strConnectionString)
                objSqlConnection.Open()

                Using objSqlCommand As New SqlCommand(strSQL, objSqlConnection)
                    ' The Guid is sent as a uniqueidentifier parameter. When no row has this ID,
                    ' the typed table is simply empty and no error is raised.
                    objSqlCommand.Parameters.AddWithValue("@ID", guidID)

                    Using objDataAdapter As New SqlDataAdapter(objSqlCommand)
                        Dim objDataSet As New clsDsItemPickingDetails
                        objDataAdapter.Fill(objDataSet, "ItemPickingDetails")
                        GetDataSet = objDataSet

                    End Using
                End Using

                objSqlConnection.Close()
            End Using
        Catch objException As System.Threading.ThreadAbortException
            Throw
        Catch objException As Exception
            ' wrap exception
            Throw New System.ApplicationException(
                String.Concat("clsDbItemPickingDetails.GetDataSet: ",
                "Error retrieving data from table ""ItemPickingDetails"": ", objException.Message), objException)
        End Try

    End Function

    ''' <summary>
    ''' Filters on a single ID and then applies the sort. The expression is checked before the
    ''' connection is opened.
    ''' </summary>
    Friend Shared Function GetDataSetSort(ByVal strOrderBy As String, ByVal guidID As Guid) As clsDsItemPickingDetails

        Try

            Dim strSQL As String = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] FROM [ItemPickingDetails] WHERE [ID] = @ID ORDER BY " & CheckOrderBy(strOrderBy)
            Using objSqlConnection As New SqlConnection(g_strConnectionString)
                objSqlConnection.Open()

                Using objSqlCommand As New SqlCommand(strSQL, objSqlConnection)
                    objSqlCommand.Parameters.AddWithValue("@ID", guidID)

                    Using objDataAdapter As New SqlDataAdapter(objSqlCommand)
                        Dim objDataSet As New clsDsItemPickingDetails
                        objDataAdapter.Fill(objDataSet, "ItemPickingDetails")
                        GetDataSetSort = objDataSet

                    End Using
                End Using

                objSqlConnection.Close()
            End Using
        Catch objException As System.Threading.ThreadAbortException
            Throw
        Catch objException As Exception
            ' wrap exception
            Throw New System.ApplicationException(
                String.Concat("clsDbItemPickingDetails.GetDataSet: ",
                "Error retrieving data from table ""ItemPickingDetails"": ", objException.Message), objException)
        End Try

    End Function

    ''' <summary>
    ''' Returns clsDsItemPickingDetails (strongly typed DataSet) with ItemPickingDetails table containing record matching specified ID
    ''' </summary>
    ''' <param name="guidID">ID of ItemPickingDetails record to retrieve (System.Guid)</param>
    ''' <returns>clsDsItemPickingDetails (strongly typed DataSet)</returns>
    Friend Shared Function GetRecord(ByVal guidID As Guid) As clsDsItemPickingDetails

        ' Runs the same query as GetDataSet(Guid) and returns the whole DataSet, not a row. The
        ' table is empty when the ID is not found.
        Try

            Dim strSQL As String = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] FROM [ItemPickingDetails] WHERE [ID] = @ID"
            Using objSqlConnection As New SqlConnection(g_strConnectionString)
                objSqlConnection.Open()

                Using objSqlCommand As New SqlCommand(strSQL, objSqlConnection)
                    objSqlCommand.Parameters.AddWithValue("@ID", guidID)

                    Using objDataAdapter As New SqlDataAdapter(objSqlCommand)
                        Dim objDataSet As New clsDsItemPickingDetails
                        objDataAdapter.Fill(objDataSet, "ItemPickingDetails")
                        GetRecord = objDataSet

                    End Using
                End Using

                objSqlConnection.Close()
            End Using
        Catch objException As System.Threading.ThreadAbortException
            Throw
        Catch objException As Exception
            ' wrap exception
            Throw New System.ApplicationException(
                String.Concat("clsDbItemPickingDetails.GetRecord: ",
                "Error retrieving data from table ""ItemPickingDetails"": ", objException.Message), objException)
        End Try

    End Function

    ''' <summary>
    ''' Returns clsDsItemPickingDetails (strongly typed DataSet) with ItemPickingDetails table containing record(s) matching specified criteria
    ''' </summary>
    ''' <returns>clsDsItemPickingDetails (strongly typed DataSet)</returns>
    Friend Shared Function GetRecord(ByVal ParamArray aspParams() As SqlParameter) As clsDsItemPickingDetails

        ' Despite its name, this returns every matching row, not only the first, and all
        ' parameters use "=".
        Try

            ' format SQL statement
            Dim lstWhere As New List(Of String)
            Dim strSQL As String = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] FROM [ItemPickingDetails]"
            ' add WHERE clauses
            Dim objParam As SqlParameter
            For Each objParam In aspParams
                If Not objParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException(String.Concat("Parameter name missing leading '@'. Parameter: ", objParam.ParameterName))
                End If
                lstWhere.Add(String.Concat("[", objParam.ParameterName.Trim(New Char() {"@"c}), "] = ", objParam.ParameterName))
            Next
            If lstWhere.Count > 0 Then
                strSQL = String.Concat(strSQL, " WHERE ", String.Join(" AND ", lstWhere.ToArray))
            End If
            ' end format SQL statement

            Using objSqlConnection As New SqlConnection(g_strConnectionString)
                objSqlConnection.Open()

                Using objSqlCommand As New SqlCommand(strSQL, objSqlConnection)
                    ' add parameters
                    objSqlCommand.Parameters.AddRange(aspParams)

                    Using objDataAdapter As New SqlDataAdapter(objSqlCommand)
                        Dim objDataSet As New clsDsItemPickingDetails
                        objDataAdapter.Fill(objDataSet, "ItemPickingDetails")
                        GetRecord = objDataSet

                    End Using
                End Using

                objSqlConnection.Close()
            End Using
        Catch objException As System.Threading.ThreadAbortException
            Throw
        Catch objException As Exception
            ' wrap exception
            Throw New System.ApplicationException(
                String.Concat("clsDbItemPickingDetails.GetRecord: ",
                "Error retrieving data from table ""ItemPickingDetails"": ", objException.Message), objException)
        End Try

    End Function

    ''' <summary>
    ''' Returns clsDsItemPickingDetails (strongly typed DataSet) with ItemPickingDetails table containing record(s) matching specified criteria. 
    ''' String type parameter values are used in the WHERE clause condition along with a LIKE operator.
    ''' </summary>
    ''' <param name="aspParams">Array of parameters specifying search criteria for WHERE clause. String type parameter values are compared with a LIKE operator, all others with "=". The parameters relationship will be of an AND type. If no parameters specified, the routine will return all records in the table</param>
    ''' <returns>clsDsItemPickingDetails (strongly typed DataSet)</returns>
    Friend Shared Function GetRecordLike(ByVal ParamArray aspParams() As SqlParameter) As clsDsItemPickingDetails

        ' Like GetRecord(ParamArray), this returns every matching row. String values use LIKE and
        ' all other values use "=".
        Try

            ' format SQL statement
            Dim lstWhere As New List(Of String)
            Dim strSQL As String = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] FROM [ItemPickingDetails]"
            ' add WHERE clauses
            Dim objParam As SqlParameter
            For Each objParam In aspParams
                If Not objParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException(String.Concat("Parameter name missing leading '@'. Parameter: ", objParam.ParameterName))
                End If
                ' With "@ItemCode" = "AB%" and "@Qty" = 5, this builds "[ItemCode] LIKE @ItemCode
                ' AND [Qty] = @Qty".
                If TypeOf (objParam.Value) Is String Then
                    lstWhere.Add(String.Concat("[", objParam.ParameterName.Trim(New Char() {"@"c}), "] LIKE ", objParam.ParameterName))
                Else
                    lstWhere.Add(String.Concat("[", objParam.ParameterName.Trim(New Char() {"@"c}), "] = ", objParam.ParameterName))
                End If
            Next
            If lstWhere.Count > 0 Then
                strSQL = String.Concat(strSQL, " WHERE ", String.Join(" AND ", lstWhere.ToArray))
            End If
            ' end format SQL statement

            Using objSqlConnection As New SqlConnection(g_strConnectionString)
                objSqlConnection.Open()

                Using objSqlCommand As New SqlCommand(strSQL, objSqlConnection)
                    ' add parameters
                    objSqlCommand.Parameters.AddRange(aspParams)

                    Using objDataAdapter As New SqlDataAdapter(objSqlCommand)
                        Dim objDataSet As New clsDsItemPickingDetails
                        objDataAdapter.Fill(objDataSet, "ItemPickingDetails")
                        GetRecordLike = objDataSet

                    End Using
                End Using

                objSqlConnection.Close()
            End Using
        Catch objException As System.Threading.ThreadAbortException
            Throw
        Catch objException As Exception
            ' wrap exception
            Throw New System.ApplicationException(
                String.Concat("clsDbItemPickingDetails.GetRecord: ",
                "Error retrieving data from table ""ItemPickingDetails"": ", objException.Message), objException)
        End Try

    End Function

    ''' <summary>
    ''' Returns the first clsDbItemPickingDetails.clsDrItemPickingDetails (strongly typed DataRow) of the ItemPickingDetails table. 
    ''' </summary>
    ''' <param name="scConnection">Existing (open) SqlConnection to use</param>
    ''' <returns>clsDbItemPickingDetails.clsDrItemPickingDetails (strongly typed DataRow)</returns>
    Friend Shared Function GetDataRow(ByVal scConnection As SqlConnection) As clsDrItemPickingDetails

        ' This stays Nothing when no row matches, and Nothing is returned rather than an
        ' exception, so callers must check for it.
        Dim drReturn As clsDrItemPickingDetails = Nothing

        Try
            ' format SQL statement
            Dim strSQL As String = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] FROM [ItemPickingDetails]"
            ' end format SQL statement

            Using objSqlCommand As New SqlCommand(strSQL, scConnection)
                ' The connection belongs to the caller and is neither disposed nor explicitly
                ' opened here. Fill opens a closed connection and closes it again afterwards, and
                ' leaves an already open connection open.
                Using objDataAdapter As New SqlDataAdapter(objSqlCommand)
                    Using objDataTable As New clsDtItemPickingDetails
                        objDataAdapter.Fill(objDataTable)
                        ' Without ORDER BY the server decides which matching row comes first, so
                        ' when several rows match, which one is returned is not fixed.
                        If objDataTable.Rows.Count > 0 Then
                            drReturn = CType(objDataTable.Rows(0), clsDrItemPickingDetails)
                        End If
                    End Using
                End Using
            End Using
        Catch objException As System.Threading.ThreadAbortException
            Throw
        Catch objException As Exception
            ' wrap exception
            Throw New System.ApplicationException(
                String.Concat("clsDbItemPickingDetails.GetDataRow: ",
                "Error retrieving data from table ""ItemPickingDetails"": ", objException.Message), objException)
        End Try

        ' When the table has no rows, drReturn is still Nothing at this point.
        Return drReturn

    End Function

    ''' <summary>
    ''' Returns clsDbItemPickingDetails.clsDrItemPickingDetails (strongly typed DataRow) containing record matching specified criteria
    ''' </summary>
    ''' <param name="scConnection">Existing (open) SqlConnection to use</param>
    ''' <returns>clsDbItemPickingDetails.clsDrItemPickingDetails (strongly typed DataRow)</returns>
    Friend Shared Function GetDataRow(ByVal scConnection As SqlConnection,
                                      ByVal ParamArray aspParams() As SqlParameter) As clsDrItemPickingDetails

        Dim drReturn As clsDrItemPickingDetails = Nothing

        Try

            ' format SQL statement
            Dim lstWhere As New List(Of String)
            Dim strSQL As String = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] FROM [ItemPickingDetails]"
            ' add WHERE clauses
            Dim objParam As SqlParameter
            For Each objParam In aspParams
                If Not objParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException(String.Concat("Parameter name missing leading '@'. Parameter: ", objParam.ParameterName))
                End If
                lstWhere.Add(String.Concat("[", objParam.ParameterName.Trim(New Char() {"@"c}), "] = ", objParam.ParameterName))
            Next
            If lstWhere.Count > 0 Then
                strSQL = String.Concat(strSQL, " WHERE ", String.Join(" AND ", lstWhere.ToArray))
            End If
            ' end format SQL statement

            Using objSqlCommand As New SqlCommand(strSQL, scConnection)
                ' add parameters
                objSqlCommand.Parameters.AddRange(aspParams)

                Using objDataAdapter As New SqlDataAdapter(objSqlCommand)
                    Using objDataTable As New clsDtItemPickingDetails
                        ' Only the first row of the result is kept, so when several rows match,
                        ' the server's order decides which one is returned.
                        objDataAdapter.Fill(objDataTable)
                        If objDataTable.Rows.Count > 0 Then
                            drReturn = CType(objDataTable.Rows(0), clsDrItemPickingDetails)
                        End If
                    End Using
                End Using
            End Using
        Catch objException As System.Threading.ThreadAbortException
            Throw
        Catch objException As Exception
            ' wrap exception
            Throw New System.ApplicationException(
                String.Concat("clsDbItemPickingDetails.GetDataRow: ",
                "Error retrieving data from table ""ItemPickingDetails"": ", objException.Message), objException)
        End Try

        Return drReturn

    End Function

    ''' <summary>
    ''' Returns the first matching clsDbItemPickingDetails.clsDrItemPickingDetails (strongly typed DataRow). 
    ''' WHERE clause condition with a LIKE operator will be used for any parameters with string values.
    ''' </summary>
    ''' <param name="scConnection">Existing (open) SQLConnection to use</param>
    ''' <param name="aspParams">Array of parameters specifying search criteria for WHERE clause. String type parameter values are compared with a LIKE operator, all others with "=". The parameters relationship will be of an AND type. If no parameters specified, the routine will return the first record in the table</param>
    ''' <returns>clsDbItemPickingDetails.clsDrItemPickingDetails (strongly typed DataRow)</returns>
    Friend Shared Function GetDataRowLike(ByVal scConnection As SqlConnection,
                                          ByVal ParamArray aspParams() As SqlParameter) As clsDrItemPickingDetails

        Dim drReturn As clsDrItemPickingDetails = Nothing

        Try

            ' format SQL statement
            Dim lstWhere As New List(Of String)
            Dim strSQL As String = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] FROM [ItemPickingDetails]"
            ' add WHERE clauses
            Dim objParam As SqlParameter
            For Each objParam In aspParams
                If Not objParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException(String.Concat("Parameter name missing leading '@'. Parameter: ", objParam.ParameterName))
                End If
                ' String values use LIKE and all other values use "=". With no parameters this
                ' returns the first row of the whole table, or Nothing when the table is empty.
                If TypeOf (objParam.Value) Is String Then
                    lstWhere.Add(String.Concat("[", objParam.ParameterName.Trim(New Char() {"@"c}), "] LIKE ", objParam.ParameterName))
                Else
                    ' Non-string values, including DBNull and Nothing, take the "=" branch.
                    lstWhere.Add(String.Concat("[", objParam.ParameterName.Trim(New Char() {"@"c}), "] = ", objParam.ParameterName))
                End If
            Next
            If lstWhere.Count > 0 Then
                strSQL = String.Concat(strSQL, " WHERE ", String.Join(" AND ", lstWhere.ToArray))
            End If
            ' end format SQL statement

            Using objSqlCommand As New SqlCommand(strSQL, scConnection)
                ' add parameters
                objSqlCommand.Parameters.AddRange(aspParams)

                Using objDataAdapter As New SqlDataAdapter(objSqlCommand)
                    Using objDataTable As New clsDtItemPickingDetails
                        objDataAdapter.Fill(objDataTable)
                        If objDataTable.Rows.Count > 0 Then
                            drReturn = CType(objDataTable.Rows(0), clsDrItemPickingDetails)
                        End If
                    End Using
                End Using
            End Using
        Catch objException As System.Threading.ThreadAbortException
            Throw
        Catch objException As Exception
            ' wrap exception
            Throw New System.ApplicationException(
                String.Concat("clsDbItemPickingDetails.GetDataRow: ",
                "Error retrieving data from table ""ItemPickingDetails"": ", objException.Message), objException)
        End Try

        Return drReturn

    End Function

    ''' <summary>
    ''' Returns clsDbItemPickingDetails.clsDrItemPickingDetails (strongly typed DataRow) containing record matching specified ID
    ''' </summary>
    ''' <param name="scConnection">Existing (open) SqlConnection to use</param>
    ''' <param name="guidID">ID of ItemPickingDetails record to retrieve (System.Guid)</param>
    ''' <returns>clsDbItemPickingDetails.clsDrItemPickingDetails (strongly typed DataRow)</returns>
    Friend Shared Function GetDataRow(ByVal scConnection As SqlConnection, ByVal guidID As Guid) As clsDrItemPickingDetails

        Dim drReturn As clsDrItemPickingDetails = Nothing

        Try
            ' format SQL statement
            Dim strSQL As String = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] FROM [ItemPickingDetails] WHERE [ID] = @ID"
            ' end format SQL statement

            Using objSqlCommand As New SqlCommand(strSQL, scConnection)
                ' When no row has this ID, Nothing is returned rather than an exception.
                objSqlCommand.Parameters.AddWithValue("@ID", guidID)

                Using objDataAdapter As New SqlDataAdapter(objSqlCommand)
                    Using objDataTable As New clsDtItemPickingDetails
                        objDataAdapter.Fill(objDataTable)
                        If objDataTable.Rows.Count > 0 Then
                            ' The row is cast to the typed row class and returned to the caller.
                            drReturn = CType(objDataTable.Rows(0), clsDrItemPickingDetails)
                        End If
                    End Using
                End Using
            End Using
        Catch objException As System.Threading.ThreadAbortException
            Throw
        Catch objException As Exception
            ' wrap exception
            Throw New System.ApplicationException(
                String.Concat("clsDbItemPickingDetails.GetDataRow: ",
                "Error retrieving data from table ""ItemPickingDetails"": ", objException.Message), objException)
        End Try

        Return drReturn

    End Function

    ''' <summary>
    ''' Returns clsDbItemPickingDetails.clsDtItemPickingDetails (strongly typed DataTable) with all records in ItemPickingDetails table
    ''' </summary>
    ''' <param name="scConnection">Existing (open) SqlConnection to use</param>
    ''' <returns>clsDbItemPickingDetails.clsDtItemPickingDetails (strongly typed DataTable)</returns>
    Friend Shared Function GetDataTable(ByVal scConnection As SqlConnection) As clsDtItemPickingDetails

        Try
            ' format SQL statement
            Dim strSQL As String = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] FROM [ItemPickingDetails]"
            ' end format SQL statement

            Using objSqlCommand As New SqlCommand(strSQL, scConnection)

                Using objDataAdapter As New SqlDataAdapter(objSqlCommand)
                    ' The table is handed back to the caller, so unlike the row methods it is not
                    ' in a Using block, and the caller owns it.
                    Dim objDataTable As New clsDtItemPickingDetails
                    objDataAdapter.Fill(objDataTable)
                    GetDataTable = objDataTable

                End Using
            End Using
        Catch objException As System.Threading.ThreadAbortException
            Throw
        Catch objException As Exception
            ' wrap exception
            Throw New System.ApplicationException(
                String.Concat("clsDbItemPickingDetails.GetDataTable: ",
                "Error retrieving data from table ""ItemPickingDetails"": ", objException.Message), objException)
        End Try

    End Function

    ''' <summary>
    ''' Here the sort expression comes first and the connection second, the reverse of the
    ''' connection-first row methods.
    ''' </summary>
    Friend Shared Function GetDataTableSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection) As clsDtItemPickingDetails

        Try
            ' format SQL statement
            Dim strSQL As String = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] FROM [ItemPickingDetails] ORDER BY " & CheckOrderBy(strOrderBy)
            ' end format SQL statement

            Using objSqlCommand As New SqlCommand(strSQL, scConnection)

                Using objDataAdapter As New SqlDataAdapter(objSqlCommand)
                    Dim objDataTable As New clsDtItemPickingDetails
                    objDataAdapter.Fill(objDataTable)
                    GetDataTableSort = objDataTable

                End Using
            End Using
        Catch objException As System.Threading.ThreadAbortException
            Throw
        Catch objException As Exception
            ' wrap exception
            Throw New System.ApplicationException(
                String.Concat("clsDbItemPickingDetails.GetDataTable: ",
                "Error retrieving data from table ""ItemPickingDetails"": ", objException.Message), objException)
        End Try

    End Function

#End Region

End Class
