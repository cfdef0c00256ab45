' Reads rows from the WorkOrders table into the typed classes clsDtWorkOrders, clsDrWorkOrders and
' clsDsWorkOrders. Results come back as a single row, a table or a data set, filtered by ID, by
' caller-supplied SqlParameters or not at all, and optionally ordered by a caller-supplied clause.
' The filtered overloads turn each parameter's name into a column condition and join the
' conditions with AND; the Like variants compare string values with LIKE. Each method opens its
' own connection from g_strConnectionString, fills through a SqlDataAdapter and closes it again,
' so calls share no state. Failures surface as ApplicationException wrapping the cause, except
' ThreadAbortException, which passes through unchanged.
Partial Friend NotInheritable Class clsDbWorkOrders
#Region " Public Methods "

    ' Synopsis: Populates a single row Data Row object based on a search criteria.
    ' Parameters: List of one or more SqlParameter objects.
    ' Return Values: clsDrWorkOrders object.
    Friend Shared Function GetDataRow(ByVal ParamArray aspParams() As SqlClient.SqlParameter) As clsDrWorkOrders
        ' Stays Nothing unless a row matches, so a search that finds nothing returns Nothing
        ' rather than throwing.
        Dim objDr As clsDrWorkOrders = Nothing
        Try
            Dim strSelectCmd As String
            Dim objParam As SqlClient.SqlParameter
            Dim lstWhere As New List(Of String)
            ' Every query in this file selects these same fourteen columns, and Fill matches them
            ' by name to the columns of clsDtWorkOrders, so a column change has to be repeated in
            ' every method.
            strSelectCmd = "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported] FROM [WorkOrders]"
            For Each objParam In aspParams
                ' The parameter name doubles as the column name, so it must carry the '@' prefix.
                ' A name without it throws here, and the general Catch below rewraps that error
                ' with this method's prefix.
                If Not objParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & objParam.ParameterName)

                Else
                    ' Trim strips every leading and trailing '@', so a parameter named
                    ' "@WorkOrderNo" produces "[WorkOrderNo] = @WorkOrderNo". The stripped name
                    ' must exactly match a WorkOrders column, or the server rejects the statement.
                    lstWhere.Add("[" & objParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & objParam.ParameterName)
                End If
            Next
            ' An empty ParamArray adds no WHERE clause, so the whole table is read. Calling
            ' GetDataRow() with no arguments picks this overload and returns whichever row the
            ' server sends first, with no defined order.
            If lstWhere.Count > 0 Then
                ' All conditions must hold. For example, "@AssetCode" plus "@IsActive" gives
                ' "WHERE [AssetCode] = @AssetCode AND [IsActive] = @IsActive".
                strSelectCmd &= " WHERE " & Join(lstWhere.ToArray(), " AND ")
            End If
            Using objConnection As New SqlClient.SqlConnection(g_strConnectionString)
                objConnection.Open()
                Using objCommand As New SqlClient.SqlCommand(strSelectCmd, objConnection)
                    ' The caller's own SqlParameter objects are attached to this command.
                    ' SqlClient will not add a parameter that another collection already holds, so
                    ' callers should pass new instances on each call.
                    objCommand.Parameters.AddRange(aspParams)
                    Using objAdapter As New SqlClient.SqlDataAdapter(objCommand)
                        ' Disposed at the end of the block; only the first row is kept as the
                        ' result.
                        Using objDt As New clsDtWorkOrders
                            objAdapter.Fill(objDt)
                            If objDt.Rows.Count > 0 Then
                                ' The cast relies on clsDtWorkOrders creating clsDrWorkOrders
                                ' rows; any other row type raises InvalidCastException, which the
                                ' general Catch wraps. Rows after the first are ignored.
                                objDr = CType(objDt.Rows(0), clsDbWorkOrders.clsDrWorkOrders)
                            End If
                        End Using
                    End Using
                End Using
                ' Closes the connection on success; on an exception the Using block still disposes
                ' it.
                objConnection.Close()
            End Using
            Return objDr
        Catch ex As System.Threading.ThreadAbortException
            ' ThreadAbortException is rethrown untouched. This Catch must stay above the general
            ' one, which would otherwise wrap it.
            Throw

        Catch ex As Exception
            ' Every other failure, including the missing-'@' check, an unknown column name or a
            ' SQL error, becomes an ApplicationException whose InnerException is the original.
            Throw New ApplicationException("clsDbWorkOrders.GetDataRow: Error retrieving data from table ""WorkOrders"": " & ex.Message, ex)
        End Try
    End Function

    ' Synopsis: Populates a single row Data Row object based on a search criteria. Use the wildcard "%" to enable LIKE comparisons (Strings only)
    ' Parameters: List of one or more SqlParameter objects.
    ' Return Values: clsDrWorkOrders object.
    Friend Shared Function GetDataRowLike(ByVal ParamArray aspParams() As SqlClient.SqlParameter) As clsDrWorkOrders
        ' Nothing is the result when no row matches the pattern.
        Dim objDr As clsDrWorkOrders = Nothing
        Try
            Dim strSelectCmd As String
            Dim objParam As SqlClient.SqlParameter
            Dim lstWhere As New List(Of String)
            strSelectCmd = "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported] FROM [WorkOrders]"
            For Each objParam In aspParams
                If Not objParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & objParam.ParameterName)

                Else
                    ' The runtime type of Value picks the operator. A String such as "WO-1%"
                    ' produces "[WorkOrderNo] LIKE @WorkOrderNo" and matches every work order
                    ' number starting with WO-1. A string without wildcards still goes through
                    ' LIKE.
                    If TypeOf objParam.Value Is String Then
                        lstWhere.Add("[" & objParam.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & objParam.ParameterName)
                    Else
                        ' Guid, Boolean, Date and other non-string values compare with "=". So do
                        ' Nothing and DBNull.Value, because TypeOf gives False for them; under SQL
                        ' Server's default null handling, "=" against a null parameter matches no
                        ' rows.
                        lstWhere.Add("[" & objParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & objParam.ParameterName)
                    End If

                End If
            Next
            ' With no parameters the whole table is read and the first returned row comes back.
            If lstWhere.Count > 0 Then
                strSelectCmd &= " WHERE " & Join(lstWhere.ToArray(), " AND ")
            End If
            Using objConnection As New SqlClient.SqlConnection(g_strConnectionString)
                objConnection.Open()
                Using objCommand As New SqlClient.SqlCommand(strSelectCmd, objConnection)
                    ' Same parameter attachment as GetDataRow, so parameter objects must not be
                    ' reused across calls.
                    objCommand.Parameters.AddRange(aspParams)
                    Using objAdapter As New SqlClient.SqlDataAdapter(objCommand)
                        Using objDt As New clsDtWorkOrders
                            objAdapter.Fill(objDt)
                            If objDt.Rows.Count > 0 Then
                                ' Several rows can match a wildcard pattern; only the first one
                                ' returned is kept, and the order is not defined.
                                objDr = CType(objDt.Rows(0), clsDbWorkOrders.clsDrWorkOrders)
                            End If
                        End Using
                    End Using
                End Using
                objConnection.Close()
            End Using
            Return objDr
        Catch ex As System.Threading.ThreadAbortException
            ' Thread aborts bypass the wrapping below.
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbWorkOrders.GetDataRow: Error retrieving data from table ""WorkOrders"": " & ex.Message, ex)
        End Try
    End Function

    ' Synopsis: Populates a single row Data Row object based on a unique key.
    ' Parameters: All unique key fields.
    ' Return Values: clsDrWorkOrders object.
    Friend Shared Function GetDataRow(ByVal guidID As Guid) As clsDrWorkOrders
        ' Remains Nothing when no row has the given ID.
        Dim objDr As clsDrWorkOrders = Nothing
        Try
            Dim strSql As String
            ' Fixed query text. Unlike the ParamArray overloads, the caller supplies no column
            ' names here.
            strSql = "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported] FROM [WorkOrders] WHERE [ID] = @ID"
            Using objConnection As New SqlClient.SqlConnection(g_strConnectionString)
                objConnection.Open()
                Using objCommand As New SqlClient.SqlCommand(strSql, objConnection)
                    ' AddWithValue infers the uniqueidentifier type from the Guid argument.
                    objCommand.Parameters.AddWithValue("@ID", guidID)
                    Using objAdapter As New SqlClient.SqlDataAdapter(objCommand)
                        Using objDt As New clsDtWorkOrders
                            objAdapter.Fill(objDt)
                            If objDt.Rows.Count > 0 Then
                                ' If more than one row had this ID, only the first would be
                                ' returned.
                                objDr = CType(objDt.Rows(0), clsDbWorkOrders.clsDrWorkOrders)
                            End If
                        End Using
                    End Using
                End Using
                ' Closed here on success; the Using block covers the error path.
                objConnection.Close()
            End Using
            Return objDr
        Catch ex As System.Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            ' The Guid overload wraps failures the same way as the search overload.
            Throw New ApplicationException("clsDbWorkOrders.GetDataRow: Error retrieving data from table ""WorkOrders"": " & ex.Message, ex)
        End Try
    End Function

    ' Synopsis: Returns all records in the table.
    ' Parameters: None.
    ' Return Values: clsDtWorkOrders object
    Friend Shared Function GetDataTable() As clsDtWorkOrders
        ' Has no initial value; any path that reaches Return has assigned it, because every
        ' failure leaves through a Throw in the Catch blocks.
        Dim objDt As clsDtWorkOrders
        Try
            Dim strSql As String
            strSql = "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported] FROM [WorkOrders]"
            Using objConnection As New SqlClient.SqlConnection(g_strConnectionString)
                ' Opened before Fill, so the adapter uses this connection as it is.
                objConnection.Open()
                Using objCommand As New SqlClient.SqlCommand(strSql, objConnection)
                    Using objAdapter As New SqlClient.SqlDataAdapter(objCommand)
                        ' Unlike the row lookups, the table is not wrapped in Using, because it is
                        ' the return value and the caller owns it.
                        objDt = New clsDbWorkOrders.clsDtWorkOrders
                        ' An empty WorkOrders table yields a table with zero rows, not Nothing.
                        objAdapter.Fill(objDt)
                    End Using
                End Using
                objConnection.Close()
            End Using
        Catch ex As System.Threading.ThreadAbortException
            ' Thread aborts leave unwrapped.
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbWorkOrders.GetDataTable: Error retrieving data from table ""WorkOrders"": " & ex.Message, ex)
        End Try
        ' Reached only after a successful Fill.
        Return objDt
    End Function

    ' Synopsis: Returns a sorted recordset of all in the table.
    ' Parameters: Sort order field name(s).
    ' Return Values: clsDtWorkOrders object
    Friend Shared Function GetDataTableSort(ByVal strOrderBy As String) As clsDtWorkOrders
        Dim objDt As clsDtWorkOrders
        Try
            Dim strSql As String
            ' strOrderBy is appended verbatim as SQL text, not as a parameter, so it must be a
            ' valid clause such as "[DateCreated] DESC, [WorkOrderNo]". An empty string leaves a
            ' bare "ORDER BY", which fails and is wrapped below.
            strSql = "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported] FROM [WorkOrders] ORDER BY " & strOrderBy
            Using objConnection As New SqlClient.SqlConnection(g_strConnectionString)
                objConnection.Open()
                Using objCommand As New SqlClient.SqlCommand(strSql, objConnection)
                    Using objAdapter As New SqlClient.SqlDataAdapter(objCommand)
                        objDt = New clsDbWorkOrders.clsDtWorkOrders
                        ' Rows keep the order given by strOrderBy.
                        objAdapter.Fill(objDt)
                    End Using
                End Using
                objConnection.Close()
            End Using
        Catch ex As System.Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbWorkOrders.GetDataTable: Error retrieving data from table ""WorkOrders"": " & ex.Message, ex)
        End Try
        ' The caller owns the returned table.
        Return objDt
    End Function

    ' Synopsis: Returns records in the table based on search criteria.
    ' Parameters: List of one or more SqlParameter objects.
    ' Return Values: clsDtWorkOrders object
    Friend Shared Function GetDataTable(ByVal ParamArray aspParams() As SqlClient.SqlParameter) As clsDtWorkOrders
        ' Assigned before any successful return; failures throw instead.
        Dim objDt As clsDtWorkOrders
        Try
            Dim strSelectCmd As String
            Dim objParam As SqlClient.SqlParameter
            Dim lstWhere As New List(Of String)
            strSelectCmd = "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported] FROM [WorkOrders]"
            For Each objParam In aspParams
                If Not objParam.ParameterName.StartsWith("@") Then
                    ' The check runs before any connection is opened, so a bad name costs no
                    ' database round trip.
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & objParam.ParameterName)

                Else
                    ' Always an equality test: a "%" inside a string value is matched literally
                    ' here, unlike in the Like variants.
                    lstWhere.Add("[" & objParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & objParam.ParameterName)
                End If
            Next
            ' With no arguments, VB overload resolution picks the parameterless GetDataTable. An
            ' explicitly empty array reaches this branch and also reads every row.
            If lstWhere.Count > 0 Then
                strSelectCmd &= " WHERE " & Join(lstWhere.ToArray(), " AND ")
            End If
            Using objConnection As New SqlClient.SqlConnection(g_strConnectionString)
                objConnection.Open()
                Using objCommand As New SqlClient.SqlCommand(strSelectCmd, objConnection)
                    ' Parameters are bound by name to the placeholders built above, one
                    ' placeholder per parameter.
                    objCommand.Parameters.AddRange(aspParams)
                    Using objAdapter As New SqlClient.SqlDataAdapter(objCommand)
                        objDt = New clsDbWorkOrders.clsDtWorkOrders
                        ' No matches give an empty table rather than Nothing.
                        objAdapter.Fill(objDt)
                    End Using
                End Using
                objConnection.Close()
            End Using
        Catch ex As System.Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbWorkOrders.GetDataTable: Error retrieving data from table ""WorkOrders"": " & ex.Message, ex)
        End Try
        ' Returns the filled table to the caller.
        Return objDt
    End Function

    ' Synopsis: Returns a sorted recordset of records in the table based on search criteria.
    ' Parameters: Sort order field name(s), list of one or more SqlParameter objects.
    ' Return Values: clsDtWorkOrders object
    Friend Shared Function GetDataTableSort(ByVal strOrderBy As String, ByVal ParamArray aspParams() As SqlClient.SqlParameter) As clsDtWorkOrders
        Dim objDt As clsDtWorkOrders
        Try
            Dim strSelectCmd As String
            Dim objParam As SqlClient.SqlParameter
            Dim lstWhere As New List(Of String)
            ' The filter is built first so that ORDER BY can be appended after it.
            strSelectCmd = "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported] FROM [WorkOrders]"
            For Each objParam In aspParams
                If Not objParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & objParam.ParameterName)

                Else
                    ' Same name-to-column rule as GetDataTable: "@EntityCode" becomes
                    ' "[EntityCode] = @EntityCode".
                    lstWhere.Add("[" & objParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & objParam.ParameterName)
                End If
            Next
            If lstWhere.Count > 0 Then
                strSelectCmd &= " WHERE " & Join(lstWhere.ToArray(), " AND ")
            End If
            ' ORDER BY must follow WHERE in SQL, so it is appended only after the filter is
            ' complete. strOrderBy is inserted verbatim, for example " WHERE [IsActive] =
            ' @IsActive ORDER BY [DateCreated] DESC".
            strSelectCmd &= " ORDER BY " & strOrderBy
            Using objConnection As New SqlClient.SqlConnection(g_strConnectionString)
                objConnection.Open()
                Using objCommand As New SqlClient.SqlCommand(strSelectCmd, objConnection)
                    ' Each SqlParameter object can be attached to only one command collection, so
                    ' callers should supply new instances per call.
                    objCommand.Parameters.AddRange(aspParams)
                    Using objAdapter As New SqlClient.SqlDataAdapter(objCommand)
                        objDt = New clsDbWorkOrders.clsDtWorkOrders
                        ' Fill keeps the server's sorted order as the row order.
                        objAdapter.Fill(objDt)
                    End Using
                End Using
                objConnection.Close()
            End Using
        Catch ex As System.Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbWorkOrders.GetDataTable: Error retrieving data from table ""WorkOrders"": " & ex.Message, ex)
        End Try
        ' Sorted, filtered rows for the caller.
        Return objDt
    End Function

    ' Synopsis: Returns records in the table based on search criteria. Use the wildcard "%" to enable LIKE comparisons (Strings only)
    ' Parameters: A list of one or more SqlParameter objects.
    ' Return Values: clsDtWorkOrders object
    Friend Shared Function GetDataTableLike(ByVal ParamArray aspParams() As SqlClient.SqlParameter) As clsDtWorkOrders
        Dim objDt As clsDtWorkOrders
        Try
            Dim strSelectCmd As String
            Dim objParam As SqlClient.SqlParameter
            Dim lstWhere As New List(Of String)
            ' Same column list as every other query here.
            strSelectCmd = "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported] FROM [WorkOrders]"
            For Each objParam In aspParams
                If Not objParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & objParam.ParameterName)

                Else
                    ' String values switch the condition to LIKE. For example, "@BayName" = "B%"
                    ' returns every bay whose name starts with B. Other types keep "=", as in
                    ' GetDataRowLike.
                    If TypeOf objParam.Value Is String Then
                        lstWhere.Add("[" & objParam.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & objParam.ParameterName)
                    Else
                        ' A null or DBNull value takes this "=" branch and, under default null
                        ' handling, matches nothing.
                        lstWhere.Add("[" & objParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & objParam.ParameterName)
                    End If

                End If

            Next

            If lstWhere.Count > 0 Then
                ' Conditions combine with AND, so a LIKE on one column and an equality on another
                ' must both hold.
                strSelectCmd &= " WHERE " & Join(lstWhere.ToArray(), " AND ")

            End If

            Using objConnection As New SqlClient.SqlConnection(g_strConnectionString)
                objConnection.Open()

                Using objCommand As New SqlClient.SqlCommand(strSelectCmd, objConnection)
                    ' Placeholders and attached parameters correspond one to one, because each
                    ' placeholder came from one parameter's name.
                    objCommand.Parameters.AddRange(aspParams)

                    Using objAdapter As New SqlClient.SqlDataAdapter(objCommand)
                        objDt = New clsDbWorkOrders.clsDtWorkOrders
                        ' Every matching row is returned, not only the first as in GetDataRowLike.
                        objAdapter.Fill(objDt)

                    End Using

                End Using

                objConnection.Close()

            End Using

        Catch ex As System.Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbWorkOrders.GetDataTable: Error retrieving data from table ""WorkOrders"": " & ex.Message, ex)

        End Try

        ' Assigned whenever this line is reached, because errors throw from the Catch.
        Return objDt

    End Function

    ' Synopsis: Returns a sorted recordset of records in the table based on search criteria. Use the wildcard "%" to enable LIKE comparisons (Strings only)
    ' Parameters: Sort order field name(s), list of one or more SqlParameter objects.
    ' Return Values: clsDtWorkOrders object
    Friend Shared Function GetDataTableLikeSort(ByVal strOrderBy As String, ByVal ParamArray aspParams() As SqlClient.SqlParameter) As clsDtWorkOrders
        Dim objDt As clsDtWorkOrders
        Try
            Dim strSelectCmd As String
            Dim objParam As SqlClient.SqlParameter
            Dim lstWhere As New List(Of String)
            strSelectCmd = "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported] FROM [WorkOrders]"
            For Each objParam In aspParams
                If Not objParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & objParam.ParameterName)

                Else
                    ' String values use LIKE, everything else uses "=", exactly as in
                    ' GetDataTableLike.
                    If TypeOf objParam.Value Is String Then
                        lstWhere.Add("[" & objParam.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & objParam.ParameterName)
                    Else
                        lstWhere.Add("[" & objParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & objParam.ParameterName)
                    End If

                End If

            Next

            If lstWhere.Count > 0 Then
                ' No parameters means no WHERE clause, and only the sort applies.
                strSelectCmd &= " WHERE " & Join(lstWhere.ToArray(), " AND ")

            End If

            ' Appended after WHERE because SQL requires that order. strOrderBy is raw SQL text,
            ' for example "[WorkOrderNo] ASC".
            strSelectCmd &= " ORDER BY " & strOrderBy

            Using objConnection As New SqlClient.SqlConnection(g_strConnectionString)
                objConnection.Open()

                Using objCommand As New SqlClient.SqlCommand(strSelectCmd, objConnection)
                    ' Parameters are attached after the text is final; a parameter already held by
                    ' another command's collection is refused.
                    objCommand.Parameters.AddRange(aspParams)

                    Using objAdapter As New SqlClient.SqlDataAdapter(objCommand)
                        objDt = New clsDbWorkOrders.clsDtWorkOrders
                        ' Rows arrive in the requested order.
                        objAdapter.Fill(objDt)

                    End Using

                End Using

                objConnection.Close()

            End Using

        Catch ex As System.Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbWorkOrders.GetDataTable: Error retrieving data from table ""WorkOrders"": " & ex.Message, ex)

        End Try

        ' The caller owns the returned table.
        Return objDt

    End Function

    ' Synopsis: Populates a single row Data Table object based on a unique key.
    ' Parameters: All unique key fields.
    ' Return Values: clsDtWorkOrders object
    Friend Shared Function GetDataTable(ByVal guidID As Guid) As clsDtWorkOrders
        Dim objDt As clsDtWorkOrders
        Try
            Dim strSql As String
            ' Same fixed ID query as GetDataRow(Guid), but every matching row is kept.
            strSql = "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported] FROM [WorkOrders] WHERE [ID] = @ID"
            Using objConnection As New SqlClient.SqlConnection(g_strConnectionString)
                objConnection.Open()
                Using objCommand As New SqlClient.SqlCommand(strSql, objConnection)
                    ' The Guid maps to uniqueidentifier through AddWithValue.
                    objCommand.Parameters.AddWithValue("@ID", guidID)
                    Using objAdapter As New SqlClient.SqlDataAdapter(objCommand)
                        objDt = New clsDbWorkOrders.clsDtWorkOrders
                        ' An ID that no row has gives an empty table, whereas GetDataRow(Guid)
                        ' returns Nothing in that case.
                        objAdapter.Fill(objDt)
                    End Using
                End Using
                objConnection.Close()
            End Using
        Catch ex As System.Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbWorkOrders.GetDataTable: Error retrieving data from table ""WorkOrders"": " & ex.Message, ex)
        End Try
        ' Returns the table, possibly empty.
        Return objDt
    End Function

    ' Synopsis: Populates a single row Data Table object based on a unique key.
    ' Parameters: Sort order field name(s), all unique key fields.
    ' Return Values: clsDtWorkOrders object
    Friend Shared Function GetDataTableSort(ByVal strOrderBy As String, ByVal guidID As Guid) As clsDtWorkOrders
        Dim objDt As clsDtWorkOrders
        Try
            Dim strSql As String
            ' Filter and sort share one statement, with ORDER BY placed after "WHERE [ID] = @ID".
            ' strOrderBy is raw SQL text, and an empty value makes the statement fail.
            strSql = "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported] FROM [WorkOrders] WHERE [ID] = @ID ORDER BY " & strOrderBy
            Using objConnection As New SqlClient.SqlConnection(g_strConnectionString)
                objConnection.Open()
                Using objCommand As New SqlClient.SqlCommand(strSql, objConnection)
                    ' Only @ID is parameterised; the sort clause is part of the text.
                    objCommand.Parameters.AddWithValue("@ID", guidID)
                    Using objAdapter As New SqlClient.SqlDataAdapter(objCommand)
                        objDt = New clsDbWorkOrders.clsDtWorkOrders
                        ' Fills zero or more rows with the given ID, in the requested order.
                        objAdapter.Fill(objDt)
                    End Using
                End Using
                objConnection.Close()
            End Using
        Catch ex As System.Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbWorkOrders.GetDataTable: Error retrieving data from table ""WorkOrders"": " & ex.Message, ex)
        End Try
        ' Returns the table, possibly empty.
        Return objDt
    End Function

    ' Synopsis: Returns all records in the table.
    ' Parameters: None.
    ' Return Values: clsDsWorkOrders object
    Friend Shared Function GetDataSet() As clsDsWorkOrders
        Dim objDs As clsDsWorkOrders
        Try
            Dim strSql As String
            ' Same column list as the table-returning methods, but the result goes into a data
            ' set.
            strSql = "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported] FROM [WorkOrders]"
            Using objConnection As New SqlClient.SqlConnection(g_strConnectionString)
                objConnection.Open()
                Using objCommand As New SqlClient.SqlCommand(strSql, objConnection)
                    Using objAdapter As New SqlClient.SqlDataAdapter(objCommand)
                        ' A new data set per call, owned by the caller.
                        objDs = New clsDsWorkOrders
                        ' The table name "WorkOrders" directs the rows into the data set table of
                        ' that name, which Fill creates if the data set lacks it. Callers should
                        ' look the table up by this name.
                        objAdapter.Fill(objDs, "WorkOrders")
                    End Using
                End Using
                objConnection.Close()
            End Using
        Catch ex As System.Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbWorkOrders.GetDataSet: Error retrieving data from table ""WorkOrders"": " & ex.Message, ex)
        End Try
        ' Assigned on every successful path; failures throw instead.
        Return objDs
    End Function

    ' Synopsis: Returns a sorted recordset of all in the table.
    ' Parameters: Sort order field name(s).
    ' Return Values: clsDsWorkOrders object
    Friend Shared Function GetDataSetSort(ByVal strOrderBy As String) As clsDsWorkOrders
        Dim objDs As clsDsWorkOrders
        Try
            Dim strSql As String
            ' strOrderBy is inserted as raw SQL text after the FROM clause.
            strSql = "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported] FROM [WorkOrders] ORDER BY " & strOrderBy
            Using objConnection As New SqlClient.SqlConnection(g_strConnectionString)
                objConnection.Open()
                Using objCommand As New SqlClient.SqlCommand(strSql, objConnection)
                    Using objAdapter As New SqlClient.SqlDataAdapter(objCommand)
                        objDs = New clsDsWorkOrders
                        ' The sorted rows go into the data set table named "WorkOrders".
                        objAdapter.Fill(objDs, "WorkOrders")
                    End Using
                End Using
                objConnection.Close()
            End Using
        Catch ex As System.Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbWorkOrders.GetDataSet: Error retrieving data from table ""WorkOrders"": " & ex.Message, ex)
        End Try
        ' The caller owns the data set.
        Return objDs
    End Function

    ' Synopsis: Returns records in the table based on search criteria.
    ' Parameters: A list of one or more SqlParameter objects.
    ' Return Values: clsDsWorkOrders object
    Friend Shared Function GetDataSet(ByVal ParamArray aspParams() As SqlClient.SqlParameter) As clsDsWorkOrders
        Dim objDs As clsDsWorkOrders
        Try
            Dim strSelectCmd As String
            Dim objParam As SqlClient.SqlParameter
            Dim lstWhere As New List(Of String)
            ' Filtering follows the same rules as GetDataTable(ParamArray), only the container
            ' differs.
            strSelectCmd = "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported] FROM [WorkOrders]"
            For Each objParam In aspParams
                If Not objParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & objParam.ParameterName)

                Else
                    ' An equality test only; no LIKE variant exists for data sets.
                    lstWhere.Add("[" & objParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & objParam.ParameterName)
                End If
            Next
            If lstWhere.Count > 0 Then
                ' An empty ParamArray leaves out the WHERE clause, so every row is loaded.
                strSelectCmd &= " WHERE " & Join(lstWhere.ToArray(), " AND ")
            End If
            Using objConnection As New SqlClient.SqlConnection(g_strConnectionString)
                objConnection.Open()
                Using objCommand As New SqlClient.SqlCommand(strSelectCmd, objConnection)
                    ' The caller's parameter objects become part of this command's collection.
                    objCommand.Parameters.AddRange(aspParams)
                    Using objAdapter As New SqlClient.SqlDataAdapter(objCommand)
                        objDs = New clsDsWorkOrders
                        ' Matching rows go into the data set table "WorkOrders"; no matches leave
                        ' that table empty.
                        objAdapter.Fill(objDs, "WorkOrders")
                    End Using
                End Using
                objConnection.Close()
            End Using
        Catch ex As System.Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbWorkOrders.GetDataSet: Error retrieving data from table ""WorkOrders"": " & ex.Message, ex)
        End Try
        ' Returned to the caller, who owns it.
        Return objDs
    End Function

    ' Synopsis: Returns a sorted recordset of records in the table based on search criteria.
    ' Parameters: Sort order field name(s), list of one or more SqlParameter objects.
    ' Return Values: clsDsWorkOrders object
    Friend Shared Function GetDataSetSort(ByVal strOrderBy As String, ByVal ParamArray aspParams() As SqlClient.SqlParameter) As clsDsWorkOrders
        Dim objDs As clsDsWorkOrders
        Try
            Dim strSelectCmd As String
            Dim objParam As SqlClient.SqlParameter
            Dim lstWhere As New List(Of String)
            strSelectCmd = "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported] FROM [WorkOrders]"
            For Each objParam In aspParams
                If Not objParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & objParam.ParameterName)

                Else
                    ' "@IsUploaded" becomes "[IsUploaded] = @IsUploaded", and the parameter's
                    ' value supplies the comparison.
                    lstWhere.Add("[" & objParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & objParam.ParameterName)
                End If
            Next
            If lstWhere.Count > 0 Then
                strSelectCmd &= " WHERE " & Join(lstWhere.ToArray(), " AND ")
            End If
            ' Appended after the WHERE clause, as SQL requires. For example, strOrderBy
            ' "[DateExported] DESC" sorts the filtered rows newest first.
            strSelectCmd &= " ORDER BY " & strOrderBy
            Using objConnection As New SqlClient.SqlConnection(g_strConnectionString)
                objConnection.Open()
                Using objCommand As New SqlClient.SqlCommand(strSelectCmd, objConnection)
                    ' Parameters are bound to the placeholders built in the loop above.
                    objCommand.Parameters.AddRange(aspParams)
                    Using objAdapter As New SqlClient.SqlDataAdapter(objCommand)
                        objDs = New clsDsWorkOrders
                        ' Sorted matching rows go into the data set table named "WorkOrders".
                        objAdapter.Fill(objDs, "WorkOrders")
                    End Using
                End Using
                objConnection.Close()
            End Using
        Catch ex As System.Threading.ThreadAbortException
            ' Thread aborts pass through unwrapped.
            Throw

        Catch ex As Exception
            ' Any other failure, including a bad sort clause, arrives as ApplicationException with
            ' the original inside.
            Throw New ApplicationException("clsDbWorkOrders.GetDataSet: Error retrieving data from table ""WorkOrders"": " & ex.Message, ex)
        End Try
        ' Assigned whenever this line runs, because errors leave through the Catch blocks.
        Return objDs
    End Function

#End Region

End Class
