' Reads rows of the WOServiceDetails table with ADO.NET and updates them, using shared methods on
' a partial class. The two Update methods write to the row with a given ID, using a connection and
' transaction that the caller supplies. Each of the other methods opens its own connection from
' g_strConnectionString and fills a clsDtWOServiceDetails or clsDsWOServiceDetails with the same
' seven columns, then returns the filled object or its first row. The filtered methods build their
' WHERE clause from the names of the SqlParameter objects passed in, so each name must be "@"
' followed by a column name. The sort methods append the caller's ORDER BY text only after
' IsValidOrderBy accepts it, and any error other than a thread abort is rethrown wrapped in an
' ApplicationException.
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

Partial Friend NotInheritable Class clsDbWOServiceDetails
    ''' <summary>
    ''' Update clsDrWOServiceDetails record in table "WOServiceDetails".
    ''' </summary>
    ''' <returns>Nothing.</returns>
    Friend Shared Sub Update(scConnection As SqlConnection, stTransaction As SqlTransaction, guidID As Guid, guidWOServiceID As Guid?, guidItemID As Guid?, strItemNumber As String, strItemDescription As String, decQty As Decimal?, dtDateCreated As DateTime?)
        ' Overwrites all six data columns of the row whose ID matches. An argument of Nothing
        ' writes SQL NULL into its column rather than leaving the column unchanged, so callers
        ' must pass current values for any column that should keep its value.
        Try ' Update record in table.
            Dim strSql As String = "UPDATE [WOServiceDetails] SET " _
                    & "[WOServiceID] = @WOServiceID" _
                    & ", [ItemID] = @ItemID" _
                    & ", [ItemNumber] = @ItemNumber" _
                    & ", [ItemDescription] = @ItemDescription" _
                    & ", [Qty] = @Qty" _
                    & ", [DateCreated] = @DateCreated" _
                    & " WHERE [ID] = @ID"
            ' The command runs on the caller's connection and is enlisted in stTransaction, so the
            ' connection must already be open. stTransaction must be the transaction pending on
            ' that connection, or Nothing when none is pending, or ExecuteNonQuery throws.
            ' Committing or rolling back is left to the caller.
            Using cmdUpdateRecords As SqlCommand = New SqlCommand(strSql, scConnection, stTransaction)
                cmdUpdateRecords.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID
                ' Empty nullables become DBNull.Value because ADO.NET does not send a parameter
                ' whose Value is Nothing, and the statement would then fail for a missing
                ' parameter. For example, decQty = Nothing stores NULL in Qty, and decQty = 2.5
                ' stores 2.5.
                If Not guidWOServiceID.HasValue Then
                    cmdUpdateRecords.Parameters.Add("@WOServiceID", SqlDbType.UniqueIdentifier).Value = DBNull.Value
                Else
                    cmdUpdateRecords.Parameters.Add("@WOServiceID",
                        SqlDbType.UniqueIdentifier).Value = guidWOServiceID
                End If
                If Not guidItemID.HasValue Then
                    cmdUpdateRecords.Parameters.Add("@ItemID", SqlDbType.UniqueIdentifier).Value = DBNull.Value
                Else
                    cmdUpdateRecords.Parameters.Add("@ItemID",
                        SqlDbType.UniqueIdentifier).Value = guidItemID
                End If
                ' Strings are tested for Nothing only, so an empty string "" is stored as an empty
                ' string, not as NULL.
                If strItemNumber Is Nothing Then
                    cmdUpdateRecords.Parameters.Add("@ItemNumber", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    ' An NVarChar parameter without an explicit size takes its size from the
                    ' length of the value that is sent.
                    cmdUpdateRecords.Parameters.Add("@ItemNumber",
                        SqlDbType.NVarChar).Value = strItemNumber
                End If
                If strItemDescription Is Nothing Then
                    cmdUpdateRecords.Parameters.Add("@ItemDescription", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    cmdUpdateRecords.Parameters.Add("@ItemDescription",
                        SqlDbType.NVarChar).Value = strItemDescription
                End If
                If Not decQty.HasValue Then
                    cmdUpdateRecords.Parameters.Add("@Qty", SqlDbType.Decimal).Value = DBNull.Value
                Else
                    cmdUpdateRecords.Parameters.Add("@Qty",
                        SqlDbType.Decimal).Value = decQty
                End If
                If Not dtDateCreated.HasValue Then
                    cmdUpdateRecords.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    cmdUpdateRecords.Parameters.Add("@DateCreated",
                        SqlDbType.DateTime).Value = dtDateCreated
                End If
                ' The affected-row count is not checked, so an ID that matches no row changes
                ' nothing and raises no error.
                cmdUpdateRecords.ExecuteNonQuery()
            End Using
        Catch ex As System.Threading.ThreadAbortException
            ' A thread abort is rethrown unchanged so that it is not hidden inside the
            ' ApplicationException wrapper below.
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with the original kept as InnerException, so callers
            ' can catch one exception type and still read the underlying SQL or connection error.
            Throw New ApplicationException(
                    "clsDbWOServiceDetails.Update: Error updating record in table ""WOServiceDetails"": " _
                    & ex.Message, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Update clsDrWOServiceDetails record in table "WOServiceDetails".
    ''' </summary>
    ''' <returns>Nothing.</returns>
    Friend Shared Sub Update(scConnection As SqlConnection, stTransaction As SqlTransaction, guidID As Guid, ParamArray aspParams As SqlParameter())
        ' Unlike the typed overload, this one changes only the columns named by the parameters
        ' passed in, and leaves every other column as it is.
        Dim strSql As String
        Dim lstUpdateColumns As List(Of String) = New List(Of String)()
        Try ' Update record in table.

            ' Each parameter name doubles as a column name: "@Qty" becomes the SET item "[Qty] =
            ' @Qty". A name without the leading "@" is refused before any SQL is built. The
            ' refusal is thrown inside the Try, so the Catch below wraps it again before it
            ' reaches the caller.
            For Each spParam As SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException(
                        "Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                End If
                ' TrimStart strips only the leading "@" characters to get the bracketed column
                ' name, and the untrimmed name stays as the placeholder.
                lstUpdateColumns.Add(
                    "[" & spParam.ParameterName.TrimStart("@"c) & "]" _
                    & " = " & spParam.ParameterName)
            Next
            ' For example, @Qty and @ItemNumber give "UPDATE [WOServiceDetails] SET [Qty] = @Qty,
            ' [ItemNumber] = @ItemNumber WHERE [ID] = @ID". With no parameters the SET list is
            ' empty, the server rejects the statement, and the error surfaces as the wrapped
            ' ApplicationException.
            strSql = "UPDATE [WOServiceDetails] SET " _
                & String.Join(", ", lstUpdateColumns.ToArray) _
                & " WHERE [ID] = @ID"
            Using cmdUpdateRecords As SqlCommand = New SqlCommand(strSql, scConnection, stTransaction)
                ' @ID is always filled from guidID and is used by the WHERE clause, so the row to
                ' update is chosen by this argument.
                cmdUpdateRecords.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID
                ' AddRange attaches the caller's own SqlParameter objects, with whatever type,
                ' size and value the caller set on them. ADO.NET allows a SqlParameter to sit in
                ' only one parameter collection.
                cmdUpdateRecords.Parameters.AddRange(aspParams)
                cmdUpdateRecords.ExecuteNonQuery()
            End Using
        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException(
                    "clsDbWOServiceDetails.Update: Error updating record in table ""WOServiceDetails"": " _
                    & ex.Message, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Retrieve first record from table "WOServiceDetails" in clsDrWOServiceDetails object.
    ''' </summary>
    ''' <returns>clsDrWOServiceDetails object filled with record or Nothing if not found.</returns>
    Friend Shared Function GetDataRow() As clsDrWOServiceDetails

        ' This stays Nothing unless a row is read, which gives the Nothing result for an empty
        ' table.
        Dim drRecord As clsDrWOServiceDetails = Nothing

        Try ' Retrieve record from table.

            ' There is no WHERE or ORDER BY clause, so which row comes back first is left to the
            ' server.
            Dim strSql As String = "SELECT [ID], [WOServiceID], [ItemID], [ItemNumber], [ItemDescription], [Qty]," _
                & " [DateCreated]" _
                & " FROM [WOServiceDetails]"
            ' Each call opens a fresh connection from g_strConnectionString, so this read runs
            ' outside any transaction a caller holds for Update.
            Using scConnection As New SqlConnection(g_strConnectionString)
                scConnection.Open()
                Using cmdSelectRecords As SqlCommand = New SqlCommand(strSql, scConnection)
                    Using daAdapter As New SqlDataAdapter(cmdSelectRecords)
                        ' The typed table receives the selected columns by name. The table itself
                        ' is disposed at End Using, while the row taken from it is what gets
                        ' returned.
                        Using dtDataTable As New clsDtWOServiceDetails
                            daAdapter.Fill(dtDataTable)
                            If dtDataTable.Rows.Count > 0 Then
                                ' The cast relies on clsDtWOServiceDetails producing
                                ' clsDrWOServiceDetails rows. Only the first filled row is kept
                                ' and any others are dropped.
                                drRecord = CType(dtDataTable.Rows(0), clsDrWOServiceDetails)
                            End If
                        End Using
                    End Using
                End Using
                ' If Fill throws and this line is skipped, the Using block still closes and
                ' disposes the connection.
                scConnection.Close()
            End Using

        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException(
                    "clsDbWOServiceDetails.GetDataRow: Error retrieving data from table ""WOServiceDetails"": " _
                    & ex.Message, ex)
        End Try

        Return drRecord

    End Function
    ''' <summary>
    ''' Retrieve first record from table "WOServiceDetails" in clsDrWOServiceDetails object.
    ''' </summary>
    ''' <returns>clsDrWOServiceDetails object filled with record or Nothing if not found.</returns>
    Friend Shared Function GetDataRow(ParamArray aspParams() As SqlParameter) As clsDrWOServiceDetails

        ' This is Nothing when no row matches every condition.
        Dim drRecord As clsDrWOServiceDetails = Nothing

        Try ' Retrieve record from table.
            Dim strSql As String
            Dim spParam As SqlParameter
            Dim lstWhereColumns As List(Of String) = New List(Of String)()
            strSql = "SELECT [ID], [WOServiceID], [ItemID], [ItemNumber], [ItemDescription], [Qty]," _
                & " [DateCreated]" _
                & " FROM [WOServiceDetails]"
            ' The naming rule is the same as in Update: each parameter is "@" plus a column name.
            ' Trim removes "@" from both ends of the name, so "@ItemID" becomes the condition
            ' "[ItemID] = @ItemID".
            For Each spParam In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException(
                        "Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                End If
                lstWhereColumns.Add(
                    "[" & spParam.ParameterName.Trim("@"c) & "]" _
                    & " = " & spParam.ParameterName)
            Next
            ' The conditions are joined with AND, so a row must satisfy every one. For example,
            ' @WOServiceID and @ItemNumber give " WHERE [WOServiceID] = @WOServiceID AND
            ' [ItemNumber] = @ItemNumber". With no parameters no WHERE clause is added, and the
            ' result is the same as from the parameterless GetDataRow.
            If lstWhereColumns.Count > 0 Then _
                strSql = strSql & " WHERE " & Join(lstWhereColumns.ToArray, " AND ")
            Using scConnection As New SqlConnection(g_strConnectionString)
                scConnection.Open()
                Using cmdSelectRecords As SqlCommand = New SqlCommand(strSql, scConnection)
                    ' The parameters are bound only after the SQL text is built from their names,
                    ' so each placeholder in the text has a parameter of the same name in the
                    ' collection.
                    cmdSelectRecords.Parameters.AddRange(aspParams)
                    Using daAdapter As New SqlDataAdapter(cmdSelectRecords)
                        Using dtDataTable As New clsDtWOServiceDetails
                            daAdapter.Fill(dtDataTable)
                            If dtDataTable.Rows.Count > 0 Then
                                ' Only the first matching row is returned. Without an ORDER BY
                                ' clause, which match comes first is left to the server.
                                drRecord = CType(dtDataTable.Rows(0), clsDrWOServiceDetails)
                            End If
                        End Using
                    End Using
                End Using
                scConnection.Close()
            End Using

        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException(
                    "clsDbWOServiceDetails.GetDataRow: Error retrieving data from table ""WOServiceDetails"": " _
                    & ex.Message, ex)
        End Try

        Return drRecord

    End Function
    ''' <summary>
    ''' Retrieve first record from table "WOServiceDetails" in clsDrWOServiceDetails object.
    ''' </summary>
    ''' <returns>clsDrWOServiceDetails object filled with record or Nothing if not found.</returns>
    Friend Shared Function GetDataRowLike(ParamArray aspParams() As SqlParameter) As clsDrWOServiceDetails

        ' This is Nothing when no row matches.
        Dim drRecord As clsDrWOServiceDetails = Nothing

        Try ' Retrieve record from table.
            Dim strSql As String
            Dim spParam As SqlParameter
            Dim lstWhereColumns As List(Of String) = New List(Of String)()
            strSql = "SELECT [ID], [WOServiceID], [ItemID], [ItemNumber], [ItemDescription], [Qty]," _
                & " [DateCreated]" _
                & " FROM [WOServiceDetails]"
            For Each spParam In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException(
                        "Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                End If
                ' The choice depends on the type of each parameter's current Value. String values
                ' are compared with LIKE, so the caller's text carries the wildcards: "AB%"
                ' matches item numbers that start with AB. Values of any other type, such as Guid,
                ' Decimal, DateTime or DBNull.Value, are compared with =.
                If TypeOf spParam.Value Is String Then
                    lstWhereColumns.Add(
                        "[" & spParam.ParameterName.Trim("@"c) & "]" _
                        & " LIKE " & spParam.ParameterName)
                Else
                    lstWhereColumns.Add(
                        "[" & spParam.ParameterName.Trim("@"c) & "]" _
                        & " = " & spParam.ParameterName)
                End If
            Next
            ' For example, @ItemDescription = "%pump%" and a Guid @WOServiceID give " WHERE
            ' [ItemDescription] LIKE @ItemDescription AND [WOServiceID] = @WOServiceID".
            If lstWhereColumns.Count > 0 Then _
                strSql = strSql & " WHERE " & Join(lstWhereColumns.ToArray, " AND ")
            Using scConnection As New SqlConnection(g_strConnectionString)
                scConnection.Open()
                Using cmdSelectRecords As SqlCommand = New SqlCommand(strSql, scConnection)
                    ' The caller's parameter objects are bound here, under the same one-collection
                    ' rule described for Update.
                    cmdSelectRecords.Parameters.AddRange(aspParams)
                    Using daAdapter As New SqlDataAdapter(cmdSelectRecords)
                        Using dtDataTable As New clsDtWOServiceDetails
                            daAdapter.Fill(dtDataTable)
                            If dtDataTable.Rows.Count > 0 Then
                                drRecord = CType(dtDataTable.Rows(0), clsDrWOServiceDetails)
                            End If
                        End Using
                    End Using
                End Using
                scConnection.Close()
            End Using

        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException(
                    "clsDbWOServiceDetails.GetDataRow: Error retrieving data from table ""WOServiceDetails"": " _
                    & ex.Message, ex)
        End Try

        Return drRecord

    End Function
    ''' <summary>
    ''' Retrieve specified record from table "WOServiceDetails" in clsDrWOServiceDetails object.
    ''' </summary>
    ''' <returns>clsDrWOServiceDetails object filled with record.</returns>
    Friend Shared Function GetDataRow(guidID As Guid) As clsDrWOServiceDetails

        Dim drRecord As clsDrWOServiceDetails = Nothing

        Try ' Retrieve record from table.

            ' The ID filter is passed as a parameter, so the Guid value never becomes part of the
            ' SQL text.
            Dim strSql As String = "SELECT [ID], [WOServiceID], [ItemID], [ItemNumber], [ItemDescription], [Qty]," _
                & " [DateCreated]" _
                & " FROM [WOServiceDetails]" _
                & " WHERE [ID] = @ID"
            Using scConnection As New SqlConnection(g_strConnectionString)
                scConnection.Open()
                Using cmdSelectRecords As SqlCommand = New SqlCommand(strSql, scConnection)
                    ' AddWithValue infers UniqueIdentifier from the Guid type of guidID.
                    cmdSelectRecords.Parameters.AddWithValue("@ID", guidID)
                    Using daAdapter As New SqlDataAdapter(cmdSelectRecords)
                        Using dtDataTable As New clsDtWOServiceDetails
                            daAdapter.Fill(dtDataTable)
                            ' If no row has this ID, Nothing is returned.
                            If dtDataTable.Rows.Count > 0 Then
                                drRecord = CType(dtDataTable.Rows(0), clsDrWOServiceDetails)
                            End If
                        End Using
                    End Using
                End Using
                scConnection.Close()
            End Using

        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException(
                    "clsDbWOServiceDetails.GetDataRow: Error retrieving data from table ""WOServiceDetails"": " _
                    & ex.Message, ex)
        End Try

        Return drRecord

    End Function
    ''' <summary>
    ''' Retrieve all recrods from table "WOServiceDetails" in clsDtWOServiceDetails object.
    ''' </summary>
    ''' <returns>clsDtWOServiceDetails object filled with all records.</returns>
    Friend Shared Function GetDataTable() As clsDtWOServiceDetails

        ' There is no initial value here. The variable is assigned before Fill, and any earlier
        ' failure leaves through a Throw, so Return runs only after a table has been created.
        Dim dtDataTable As clsDtWOServiceDetails

        Try ' Retrieve records from table.

            Dim strSql As String = "SELECT [ID], [WOServiceID], [ItemID], [ItemNumber], [ItemDescription], [Qty]," _
                & " [DateCreated]" _
                & " FROM [WOServiceDetails]"
            Using scConnection As New SqlConnection(g_strConnectionString)
                scConnection.Open()
                Using cmdSelectRecords As SqlCommand = New SqlCommand(strSql, scConnection)
                    Using daAdapter As New SqlDataAdapter(cmdSelectRecords)
                        ' This table is created inside the adapter block but is not disposed here,
                        ' so ownership passes to the caller.
                        dtDataTable = New clsDtWOServiceDetails
                        ' Fill adds one row per record, and an empty table comes back with zero
                        ' rows rather than as Nothing.
                        daAdapter.Fill(dtDataTable)
                    End Using
                End Using
                scConnection.Close()
            End Using

        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException(
                    "clsDbWOServiceDetails.GetDataTable: Error retrieving data from table ""WOServiceDetails"": " _
                    & ex.Message, ex)
        End Try

        Return dtDataTable

    End Function
    ''' <summary>
    ''' Retrieve all recrods from table "WOServiceDetails" in clsDtWOServiceDetails object.
    ''' </summary>
    ''' <returns>clsDtWOServiceDetails object filled with all records.</returns>
    Friend Shared Function GetDataTableSort(strOrderBy As String) As clsDtWOServiceDetails

        Dim dtDataTable As clsDtWOServiceDetails

        Try ' Retrieve records from table.

            ' The ORDER BY text must be checked because SQL parameters cannot supply column names,
            ' so the text is appended verbatim. A failed check is thrown inside the Try, so the
            ' caller sees "clsDbWOServiceDetails.GetDataTable: Error retrieving data from table
            ' "WOServiceDetails": Invalid ORDER BY clause: ...".
            If Not IsValidOrderBy(strOrderBy) Then
                Throw New ApplicationException("Invalid ORDER BY clause: " & strOrderBy)
            End If
            ' For example, strOrderBy = "[Qty] DESC, ItemNumber" ends the query with " ORDER BY
            ' [Qty] DESC, ItemNumber".
            Dim strSql As String = "SELECT [ID], [WOServiceID], [ItemID], [ItemNumber], [ItemDescription], [Qty]," _
                & " [DateCreated]" _
                & " FROM [WOServiceDetails]" _
                & " ORDER BY " & strOrderBy
            Using scConnection As New SqlConnection(g_strConnectionString)
                scConnection.Open()
                Using cmdSelectRecords As SqlCommand = New SqlCommand(strSql, scConnection)
                    Using daAdapter As New SqlDataAdapter(cmdSelectRecords)
                        dtDataTable = New clsDtWOServiceDetails
                        daAdapter.Fill(dtDataTable)
                    End Using
                End Using
                scConnection.Close()
            End Using

        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException(
                    "clsDbWOServiceDetails.GetDataTable: Error retrieving data from table ""WOServiceDetails"": " _
                    & ex.Message, ex)
        End Try

        Return dtDataTable

    End Function
    ''' <summary>
    ''' Retrieve all recrods from table "WOServiceDetails" in clsDtWOServiceDetails object.
    ''' </summary>
    ''' <returns>clsDtWOServiceDetails object filled with all records.</returns>
    Friend Shared Function GetDataTable(ParamArray aspParams() As SqlParameter) As clsDtWOServiceDetails

        Dim dtDataTable As clsDtWOServiceDetails

        Try ' Retrieve records from table.
            Dim strSql As String
            Dim spParam As SqlParameter
            Dim lstWhereColumns As List(Of String) = New List(Of String)()
            strSql = "SELECT [ID], [WOServiceID], [ItemID], [ItemNumber], [ItemDescription], [Qty]," _
                & " [DateCreated]" _
                & " FROM [WOServiceDetails]"
            ' Each parameter must start with "@", and its name becomes an equality condition on
            ' the column of the same name.
            For Each spParam In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException(
                        "Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                End If
                lstWhereColumns.Add(
                    "[" & spParam.ParameterName.Trim("@"c) & "]" _
                    & " = " & spParam.ParameterName)
            Next
            ' With no parameters there is no WHERE clause and every row is returned, as in the
            ' parameterless GetDataTable.
            If lstWhereColumns.Count > 0 Then _
                strSql = strSql & " WHERE " & Join(lstWhereColumns.ToArray, " AND ")
            Using scConnection As New SqlConnection(g_strConnectionString)
                scConnection.Open()
                Using cmdSelectRecords As SqlCommand = New SqlCommand(strSql, scConnection)
                    ' The caller's parameter objects are bound after the text is built, so each
                    ' placeholder has a parameter of the same name.
                    cmdSelectRecords.Parameters.AddRange(aspParams)
                    Using daAdapter As New SqlDataAdapter(cmdSelectRecords)
                        dtDataTable = New clsDtWOServiceDetails
                        daAdapter.Fill(dtDataTable)
                    End Using
                End Using
                scConnection.Close()
            End Using

        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException(
                    "clsDbWOServiceDetails.GetDataTable: Error retrieving data from table ""WOServiceDetails"": " _
                    & ex.Message, ex)
        End Try

        Return dtDataTable

    End Function
    ''' <summary>
    ''' Retrieve all recrods from table "WOServiceDetails" in clsDtWOServiceDetails object.
    ''' </summary>
    ''' <returns>clsDtWOServiceDetails object filled with all records.</returns>
    Friend Shared Function GetDataTableSort(strOrderBy As String, ParamArray aspParams() As SqlParameter) As clsDtWOServiceDetails

        Dim dtDataTable As clsDtWOServiceDetails

        Try ' Retrieve records from table.
            Dim strSql As String
            Dim spParam As SqlParameter
            Dim lstWhereColumns As List(Of String) = New List(Of String)()
            strSql = "SELECT [ID], [WOServiceID], [ItemID], [ItemNumber], [ItemDescription], [Qty]," _
                & " [DateCreated]" _
                & " FROM [WOServiceDetails]"
            For Each spParam In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException(
                        "Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                End If
                lstWhereColumns.Add(
                    "[" & spParam.ParameterName.Trim("@"c) & "]" _
                    & " = " & spParam.ParameterName)
            Next
            ' This builds the same AND-joined equality filter as the unsorted overload.
            If lstWhereColumns.Count > 0 Then _
                strSql = strSql & " WHERE " & Join(lstWhereColumns.ToArray, " AND ")
            ' The ORDER BY text is checked after the WHERE clause is built but before any
            ' connection is opened, so rejected text costs no round trip to the server.
            If Not IsValidOrderBy(strOrderBy) Then
                Throw New ApplicationException("Invalid ORDER BY clause: " & strOrderBy)
            End If
            ' SQL requires ORDER BY to come after WHERE, which is why this append happens only
            ' after the filter has been added.
            strSql = strSql & " ORDER BY " & strOrderBy
            Using scConnection As New SqlConnection(g_strConnectionString)
                scConnection.Open()
                Using cmdSelectRecords As SqlCommand = New SqlCommand(strSql, scConnection)
                    cmdSelectRecords.Parameters.AddRange(aspParams)
                    Using daAdapter As New SqlDataAdapter(cmdSelectRecords)
                        dtDataTable = New clsDtWOServiceDetails
                        daAdapter.Fill(dtDataTable)
                    End Using
                End Using
                scConnection.Close()
            End Using

        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException(
                    "clsDbWOServiceDetails.GetDataTable: Error retrieving data from table ""WOServiceDetails"": " _
                    & ex.Message, ex)
        End Try

        Return dtDataTable

    End Function
    ''' <summary>
    ''' Retrieve all recrods from table "WOServiceDetails" in clsDtWOServiceDetails object.
    ''' </summary>
    ''' <returns>clsDtWOServiceDetails object filled with all records.</returns>
    Friend Shared Function GetDataTableLike(ParamArray aspParams() As SqlParameter) As clsDtWOServiceDetails

        Dim dtDataTable As clsDtWOServiceDetails

        Try ' Retrieve records from table.
            Dim strSql As String
            Dim spParam As SqlParameter
            Dim lstWhereColumns As List(Of String) = New List(Of String)()
            strSql = "SELECT [ID], [WOServiceID], [ItemID], [ItemNumber], [ItemDescription], [Qty]," _
                & " [DateCreated]" _
                & " FROM [WOServiceDetails]"
            For Each spParam In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException(
                        "Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                End If
                ' As in GetDataRowLike, a String value gives LIKE with caller-supplied wildcards
                ' and any other value gives =. An NVarChar parameter whose Value is DBNull.Value
                ' is therefore compared with =.
                If TypeOf spParam.Value Is String Then
                    lstWhereColumns.Add(
                        "[" & spParam.ParameterName.Trim("@"c) & "]" _
                        & " LIKE " & spParam.ParameterName)
                Else
                    lstWhereColumns.Add(
                        "[" & spParam.ParameterName.Trim("@"c) & "]" _
                        & " = " & spParam.ParameterName)
                End If
            Next
            ' All the conditions are joined with AND, and no WHERE clause is added when no
            ' parameters are passed.
            If lstWhereColumns.Count > 0 Then _
                strSql = strSql & " WHERE " & Join(lstWhereColumns.ToArray, " AND ")
            Using scConnection As New SqlConnection(g_strConnectionString)
                scConnection.Open()
                Using cmdSelectRecords As SqlCommand = New SqlCommand(strSql, scConnection)
                    cmdSelectRecords.Parameters.AddRange(aspParams)
                    Using daAdapter As New SqlDataAdapter(cmdSelectRecords)
                        dtDataTable = New clsDtWOServiceDetails
                        daAdapter.Fill(dtDataTable)
                    End Using
                End Using
                scConnection.Close()
            End Using

        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException(
                    "clsDbWOServiceDetails.GetDataTable: Error retrieving data from table ""WOServiceDetails"": " _
                    & ex.Message, ex)
        End Try

        Return dtDataTable

    End Function
    ''' <summary>
    ''' Retrieve all recrods from table "WOServiceDetails" in clsDtWOServiceDetails object.
    ''' </summary>
    ''' <returns>clsDtWOServiceDetails object filled with all records.</returns>
    Friend Shared Function GetDataTableLikeSort(strOrderBy As String, ParamArray aspParams() As SqlParameter) As clsDtWOServiceDetails

        Dim dtDataTable As clsDtWOServiceDetails

        Try ' Retrieve records from table.
            Dim strSql As String
            Dim spParam As SqlParameter
            Dim lstWhereColumns As List(Of String) = New List(Of String)()
            strSql = "SELECT [ID], [WOServiceID], [ItemID], [ItemNumber], [ItemDescription], [Qty]," _
                & " [DateCreated]" _
                & " FROM [WOServiceDetails]"
            For Each spParam In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException(
                        "Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                End If
                ' A String value gives a LIKE condition and any other value gives =, the same rule
                ' as in GetDataTableLike.
                If TypeOf spParam.Value Is String Then
                    lstWhereColumns.Add(
                        "[" & spParam.ParameterName.Trim("@"c) & "]" _
                        & " LIKE " & spParam.ParameterName)
                Else
                    lstWhereColumns.Add(
                        "[" & spParam.ParameterName.Trim("@"c) & "]" _
                        & " = " & spParam.ParameterName)
                End If
            Next
            If lstWhereColumns.Count > 0 Then _
                strSql = strSql & " WHERE " & Join(lstWhereColumns.ToArray, " AND ")
            ' This check runs after the filter is built and before any connection opens. A
            ' rejected clause reaches the caller wrapped by the Catch below.
            If Not IsValidOrderBy(strOrderBy) Then
                Throw New ApplicationException("Invalid ORDER BY clause: " & strOrderBy)
            End If
            ' ORDER BY is appended last, after any WHERE clause, which is the order SQL requires.
            strSql = strSql & " ORDER BY " & strOrderBy
            Using scConnection As New SqlConnection(g_strConnectionString)
                scConnection.Open()
                Using cmdSelectRecords As SqlCommand = New SqlCommand(strSql, scConnection)
                    cmdSelectRecords.Parameters.AddRange(aspParams)
                    Using daAdapter As New SqlDataAdapter(cmdSelectRecords)
                        dtDataTable = New clsDtWOServiceDetails
                        daAdapter.Fill(dtDataTable)
                    End Using
                End Using
                scConnection.Close()
            End Using

        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException(
                    "clsDbWOServiceDetails.GetDataTable: Error retrieving data from table ""WOServiceDetails"": " _
                    & ex.Message, ex)
        End Try

        Return dtDataTable

    End Function
    ''' <summary>
    ''' Retrieve specified recrods from table "WOServiceDetails" in clsDtWOServiceDetails object.
    ''' </summary>
    ''' <returns>clsDtWOServiceDetails object filled with records.</returns>
    Friend Shared Function GetDataTable(guidID As Guid) As clsDtWOServiceDetails

        Dim dtDataTable As clsDtWOServiceDetails

        Try ' Retrieve records from table.

            ' This returns a table rather than a single row, and the table is empty when no row
            ' has this ID.
            Dim strSql As String = "SELECT [ID], [WOServiceID], [ItemID], [ItemNumber], [ItemDescription], [Qty]," _
                & " [DateCreated]" _
                & " FROM [WOServiceDetails]" _
                & " WHERE [ID] = @ID"
            Using scConnection As New SqlConnection(g_strConnectionString)
                scConnection.Open()
                Using cmdSelectRecords As SqlCommand = New SqlCommand(strSql, scConnection)
                    ' AddWithValue infers UniqueIdentifier from the Guid type of guidID.
                    cmdSelectRecords.Parameters.AddWithValue("@ID", guidID)
                    Using daAdapter As New SqlDataAdapter(cmdSelectRecords)
                        dtDataTable = New clsDtWOServiceDetails
                        daAdapter.Fill(dtDataTable)
                    End Using
                End Using
                scConnection.Close()
            End Using

        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException(
                    "clsDbWOServiceDetails.GetDataTable: Error retrieving data from table ""WOServiceDetails"": " _
                    & ex.Message, ex)
        End Try

        Return dtDataTable

    End Function
    ''' <summary>
    ''' Retrieve specified recrods from table "WOServiceDetails" in clsDtWOServiceDetails object.
    ''' </summary>
    ''' <returns>clsDtWOServiceDetails object filled with records.</returns>
    Friend Shared Function GetDataTableSort(strOrderBy As String, guidID As Guid) As clsDtWOServiceDetails

        Dim dtDataTable As clsDtWOServiceDetails

        Try ' Retrieve records from table.

            ' The ORDER BY text is checked before it is concatenated, and a rejected clause is
            ' wrapped by the Catch below like any other failure.
            If Not IsValidOrderBy(strOrderBy) Then
                Throw New ApplicationException("Invalid ORDER BY clause: " & strOrderBy)
            End If
            ' The ORDER BY clause follows the ID filter, so it orders only the rows that match
            ' guidID.
            Dim strSql As String = "SELECT [ID], [WOServiceID], [ItemID], [ItemNumber], [ItemDescription], [Qty]," _
                & " [DateCreated]" _
                & " FROM [WOServiceDetails]" _
                & " WHERE [ID] = @ID" _
                & " ORDER BY " & strOrderBy
            Using scConnection As New SqlConnection(g_strConnectionString)
                scConnection.Open()
                Using cmdSelectRecords As SqlCommand = New SqlCommand(strSql, scConnection)
                    cmdSelectRecords.Parameters.AddWithValue("@ID", guidID)
                    Using daAdapter As New SqlDataAdapter(cmdSelectRecords)
                        dtDataTable = New clsDtWOServiceDetails
                        daAdapter.Fill(dtDataTable)
                    End Using
                End Using
                scConnection.Close()
            End Using

        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException(
                    "clsDbWOServiceDetails.GetDataTable: Error retrieving data from table ""WOServiceDetails"": " _
                    & ex.Message, ex)
        End Try

        Return dtDataTable

    End Function
    ''' <summary>
    ''' Retrieve all recrods from table "WOServiceDetails" in clsDsWOServiceDetails object.
    ''' </summary>
    ''' <returns>clsDsWOServiceDetails object filled with all records.</returns>
    Friend Shared Function GetDataSet() As clsDsWOServiceDetails

        Dim dsDataSet As clsDsWOServiceDetails

        Try ' Retrieve records from table.

            ' The query selects every row with the same seven columns as the table-returning
            ' methods.
            Dim strSql As String = "SELECT [ID], [WOServiceID], [ItemID], [ItemNumber], [ItemDescription], [Qty]," _
                & " [DateCreated]" _
                & " FROM [WOServiceDetails]"
            Using scConnection As New SqlConnection(g_strConnectionString)
                scConnection.Open()
                Using cmdSelectRecords As SqlCommand = New SqlCommand(strSql, scConnection)
                    Using daAdapter As New SqlDataAdapter(cmdSelectRecords)
                        dsDataSet = New clsDsWOServiceDetails()
                        ' Fill puts the rows into the dataset's table named "WOServiceDetails",
                        ' and creates a table with that name if the dataset has none.
                        daAdapter.Fill(dsDataSet, "WOServiceDetails")
                    End Using
                End Using
                scConnection.Close()
            End Using

        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException(
                    "clsDbWOServiceDetails.GetDataSet: Error retrieving data from table ""WOServiceDetails"": " _
                    & ex.Message, ex)
        End Try

        Return dsDataSet

    End Function
    ''' <summary>
    ''' Check that an ORDER BY clause holds only column names with optional ASC/DESC.
    ''' </summary>
    ''' <returns>True if the clause is safe to append to a query.</returns>
    Private Shared Function IsValidOrderBy(strOrderBy As String) As Boolean
        ' The pattern accepts one or more comma-separated items. Each item is a run of letters,
        ' digits, underscores, dots and square brackets, optionally followed by whitespace and ASC
        ' or DESC in any case, and whitespace is allowed at either end. "[Qty] desc,
        ' dbo.ItemNumber" passes. "" fails because each item needs at least one character, and
        ' "Qty;" fails because ";" is not in the allowed set. A Nothing argument makes
        ' Regex.IsMatch throw ArgumentNullException, which the calling method's Catch wraps.
        Return Regex.IsMatch(strOrderBy,
            "^\s*[\w\.\[\]]+(\s+(ASC|DESC))?(\s*,\s*[\w\.\[\]]+(\s+(ASC|DESC))?)*\s*$",
            RegexOptions.IgnoreCase)
    End Function

End Class
