''' <summary>
''' Provides static data access for the Branches table of a SQL Server database, whose rows hold a
''' GUID ID, a nullable Name and a nullable IsActive flag. Most operations come in up to three
''' overload families: one that opens its own connection from g_strConnectionString, one that runs
''' on a caller-supplied connection, and one that also enlists a caller-supplied transaction. Most
''' read methods fill the nested typed table clsDtBranches, whose rows are clsDrBranches, or a
''' clsDsBranches through SqlDataAdapter. Filtered reads and partial updates build their WHERE or
''' SET text from the names of the SqlParameter objects passed in, and sorted reads pass their ORDER
''' BY text through ValidateOrderBy first. Errors are rethrown as ApplicationException with the
''' method name prefixed and the original kept as inner exception, while most methods let
''' ThreadAbortException pass through unchanged.
''' </summary>
Friend NotInheritable Class clsDbBranches
    ''' <summary>
    ''' Inserts one branch under a newly generated GUID and returns that GUID, opening and disposing
    ''' its own connection. A Nothing name or a Nullable without a value is stored as SQL NULL. For
    ''' example, Insert("North", True) sends one INSERT and returns the new ID, which the caller can
    ''' pass straight to GetDataRow(guidID).
    ''' </summary>
    Friend Shared Function Insert(strName As String, blnIsActive As System.Nullable(Of Boolean)) As System.Guid
        Try
            ' The column list and the three placeholders must stay in step with the three
            ' parameters added below, because SqlClient binds parameters by name.
            Dim strSQL As String = "INSERT INTO [Branches] ([ID], [Name], [IsActive]) VALUES (@ID, @Name, @IsActive)"
            ' Assigning the function's return variable first lets the same GUID be bound to @ID
            ' and returned. If the INSERT fails, the exception leaves the method and the caller
            ' never receives this GUID.
            Insert = System.Guid.NewGuid
            ' The connection is created and opened per call, so this overload cannot join a
            ' caller's transaction; use the scConnection/stTransaction overloads for that.
            Using cnn As New SqlClient.SqlConnection(g_strConnectionString)
                cnn.Open()
                Using cmd As New SqlClient.SqlCommand(strSQL, cnn)
                    ' The GUID is sent with an explicit uniqueidentifier type instead of letting
                    ' SqlClient infer it.
                    cmd.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = Insert
                    ' Only Nothing becomes NULL; any other string, including a zero-length one, is
                    ' stored exactly as given.
                    If strName Is Nothing Then
                        cmd.Parameters.Add("@Name", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        cmd.Parameters.Add("@Name", SqlDbType.NVarChar).Value = strName
                    End If
                    ' A Nullable(Of Boolean) without a value maps to NULL in the bit column, so
                    ' three states can be stored: True, False and NULL.
                    If Not blnIsActive.HasValue Then
                        cmd.Parameters.Add("@IsActive", SqlDbType.Bit).Value = DBNull.Value
                    Else
                        ' CType unwraps the Nullable, which is safe here because the HasValue
                        ' check has just passed.
                        cmd.Parameters.Add("@IsActive", SqlDbType.Bit).Value = CType(blnIsActive, Boolean)
                    End If
                    ' The affected-row count is discarded; a successful return means only that the
                    ' server raised no error.
                    cmd.ExecuteNonQuery()
                End Using
                ' Close runs only on the success path; on an exception, the Using block still
                ' disposes and so closes the connection.
                cnn.Close()
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            ' The wrapper prefixes the method and table names to the original message and keeps
            ' the original as InnerException, so the server error stays available to callers.
            Throw New System.ApplicationException("clsDbBranches.Insert: Error inserting record to table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Same INSERT as the overload above, except that the caller supplies the ID, so the key is
    ''' known before the row exists; nothing is returned. The name and flag follow the same NULL
    ''' mapping.
    ''' </summary>
    Friend Shared Sub Insert(guidID As System.Guid, strName As String, blnIsActive As System.Nullable(Of Boolean))
        Try
            Dim strSQL As String = "INSERT INTO [Branches] ([ID], [Name], [IsActive]) VALUES (@ID, @Name, @IsActive)"
            Using cnn As New SqlClient.SqlConnection(g_strConnectionString)
                cnn.Open()
                Using cmd As New SqlClient.SqlCommand(strSQL, cnn)
                    ' The caller's GUID is bound unchanged; this overload does not generate or
                    ' check the value in any way.
                    cmd.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID
                    If strName Is Nothing Then
                        cmd.Parameters.Add("@Name", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        cmd.Parameters.Add("@Name", SqlDbType.NVarChar).Value = strName
                    End If
                    If Not blnIsActive.HasValue Then
                        cmd.Parameters.Add("@IsActive", SqlDbType.Bit).Value = DBNull.Value
                    Else
                        cmd.Parameters.Add("@IsActive", SqlDbType.Bit).Value = CType(blnIsActive, Boolean)
                    End If
                    cmd.ExecuteNonQuery()
                End Using
                ' Reached only when the INSERT succeeded; the surrounding Using handles closing
                ' when an exception is thrown.
                cnn.Close()
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.Insert: Error inserting record to table ""Branches"": " & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Generates and returns a new GUID like the first Insert, but runs on a connection the caller
    ''' owns. The connection must already be open, because ExecuteNonQuery does not open it, and
    ''' this method neither opens nor closes it.
    ''' </summary>
    Friend Shared Function Insert(scConnection As SqlClient.SqlConnection, strName As String, blnIsActive As System.Nullable(Of Boolean)) As System.Guid
        Try
            Dim strSQL As String = "INSERT INTO [Branches] ([ID], [Name], [IsActive]) VALUES (@ID, @Name, @IsActive)"
            Insert = System.Guid.NewGuid
            ' The command carries no transaction; if the connection has a pending local
            ' transaction, SqlClient refuses to execute it, so callers inside a transaction need
            ' the stTransaction overload.
            Using cmd As New SqlClient.SqlCommand(strSQL, scConnection)
                cmd.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = Insert
                If strName Is Nothing Then
                    cmd.Parameters.Add("@Name", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    cmd.Parameters.Add("@Name", SqlDbType.NVarChar).Value = strName
                End If
                If Not blnIsActive.HasValue Then
                    cmd.Parameters.Add("@IsActive", SqlDbType.Bit).Value = DBNull.Value
                Else
                    cmd.Parameters.Add("@IsActive", SqlDbType.Bit).Value = CType(blnIsActive, Boolean)
                End If
                ' Any failure here, such as a closed connection, reaches the generic catch and
                ' comes back as ApplicationException with the SqlClient error as InnerException.
                cmd.ExecuteNonQuery()
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.Insert: Error inserting record to table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Inserts with a caller-chosen GUID on a caller-owned, already open connection, and leaves
    ''' that connection open afterwards. This overload has no transaction argument, so the
    ''' connection must not have a pending local transaction.
    ''' </summary>
    Friend Shared Sub Insert(scConnection As SqlClient.SqlConnection, guidID As System.Guid, strName As String, blnIsActive As System.Nullable(Of Boolean))
        Try
            Dim strSQL As String = "INSERT INTO [Branches] ([ID], [Name], [IsActive]) VALUES (@ID, @Name, @IsActive)"
            Using cmd As New SqlClient.SqlCommand(strSQL, scConnection)
                cmd.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID
                If strName Is Nothing Then
                    cmd.Parameters.Add("@Name", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    cmd.Parameters.Add("@Name", SqlDbType.NVarChar).Value = strName
                End If
                If Not blnIsActive.HasValue Then
                    cmd.Parameters.Add("@IsActive", SqlDbType.Bit).Value = DBNull.Value
                Else
                    cmd.Parameters.Add("@IsActive", SqlDbType.Bit).Value = CType(blnIsActive, Boolean)
                End If
                cmd.ExecuteNonQuery()
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.Insert: Error inserting record to table ""Branches"": " & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Generates and returns a new GUID and inserts on the caller's connection inside the caller's
    ''' transaction. The row becomes permanent only when the caller commits stTransaction; a
    ''' rollback discards it, while the returned GUID stays in the caller's hands.
    ''' </summary>
    Friend Shared Function Insert(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction, strName As String, blnIsActive As System.Nullable(Of Boolean)) As System.Guid
        Try
            Dim strSQL As String = "INSERT INTO [Branches] ([ID], [Name], [IsActive]) VALUES (@ID, @Name, @IsActive)"
            Insert = System.Guid.NewGuid
            ' Passing stTransaction to the command enlists it; SqlClient expects it to belong to
            ' scConnection.
            Using cmd As New SqlClient.SqlCommand(strSQL, scConnection, stTransaction)
                cmd.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = Insert
                If strName Is Nothing Then
                    cmd.Parameters.Add("@Name", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    cmd.Parameters.Add("@Name", SqlDbType.NVarChar).Value = strName
                End If
                If Not blnIsActive.HasValue Then
                    cmd.Parameters.Add("@IsActive", SqlDbType.Bit).Value = DBNull.Value
                Else
                    cmd.Parameters.Add("@IsActive", SqlDbType.Bit).Value = CType(blnIsActive, Boolean)
                End If
                cmd.ExecuteNonQuery()
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.Insert: Error inserting record to table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Inserts with a caller-chosen GUID inside the caller's transaction on the caller's open
    ''' connection. Commit, rollback and closing the connection are all left to the caller.
    ''' </summary>
    Friend Shared Sub Insert(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction, guidID As System.Guid, strName As String, blnIsActive As System.Nullable(Of Boolean))
        Try
            Dim strSQL As String = "INSERT INTO [Branches] ([ID], [Name], [IsActive]) VALUES (@ID, @Name, @IsActive)"
            Using cmd As New SqlClient.SqlCommand(strSQL, scConnection, stTransaction)
                cmd.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID
                If strName Is Nothing Then
                    cmd.Parameters.Add("@Name", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    cmd.Parameters.Add("@Name", SqlDbType.NVarChar).Value = strName
                End If
                If Not blnIsActive.HasValue Then
                    cmd.Parameters.Add("@IsActive", SqlDbType.Bit).Value = DBNull.Value
                Else
                    cmd.Parameters.Add("@IsActive", SqlDbType.Bit).Value = CType(blnIsActive, Boolean)
                End If
                cmd.ExecuteNonQuery()
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.Insert: Error inserting record to table ""Branches"": " & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Overwrites both Name and IsActive of the row with the given ID, opening its own connection.
    ''' This is a full replace: passing Nothing or an empty Nullable writes NULL into that column
    ''' rather than leaving it unchanged, so use the ParamArray overload to change only some
    ''' columns.
    ''' </summary>
    Friend Shared Sub Update(guidID As System.Guid, strName As String, blnIsActive As System.Nullable(Of Boolean))
        Try
            ' The WHERE on [ID] limits the change to rows with that key; an unknown ID updates
            ' nothing and raises no error.
            Dim strSQL As String = "UPDATE [Branches] SET [Name] = @Name, [IsActive] = @IsActive WHERE [ID] = @ID"
            Using cnn As New SqlClient.SqlConnection(g_strConnectionString)
                cnn.Open()
                Using cmd As New SqlClient.SqlCommand(strSQL, cnn)
                    cmd.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID
                    If strName Is Nothing Then
                        cmd.Parameters.Add("@Name", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        cmd.Parameters.Add("@Name", SqlDbType.NVarChar).Value = strName
                    End If
                    If Not blnIsActive.HasValue Then
                        cmd.Parameters.Add("@IsActive", SqlDbType.Bit).Value = DBNull.Value
                    Else
                        cmd.Parameters.Add("@IsActive", SqlDbType.Bit).Value = CType(blnIsActive, Boolean)
                    End If
                    ' The returned row count is ignored, so callers cannot tell from this method
                    ' whether any row matched.
                    cmd.ExecuteNonQuery()
                End Using
                cnn.Close()
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.Update: Error updating record in table ""Branches"": " & ex.Message, ex)
        End Try
    End Sub

    Friend Shared Sub Update(guidID As System.Guid, ParamArray aspParams As SqlClient.SqlParameter())
        Try
            Dim lstParamNames As New System.Collections.Generic.List(Of String)
            For Each sp As SqlClient.SqlParameter In aspParams
                ' A name without '@' is rejected before any SQL runs. The check throws inside the
                ' Try, so the caller receives it wrapped a second time by the generic catch below.
                If Not sp.ParameterName.StartsWith("@") Then _
                Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " & sp.ParameterName)
                ' TrimStart removes only leading '@' characters, so "@Name" yields the fragment
                ' "[Name] = @Name"; the column name comes from the parameter name and is not
                ' checked against the table's columns.
                lstParamNames.Add("[" & sp.ParameterName.TrimStart(New Char() {"@"c}) & "] = " & sp.ParameterName)
            Next
            ' The fragments are joined with commas; with two parameters, "@Name" and "@IsActive",
            ' the text is "SET [Name] = @Name, [IsActive] = @IsActive". With no parameters, the
            ' SET list is empty and the server rejects the statement, which surfaces as
            ' ApplicationException.
            Dim strSQL As String = "UPDATE [Branches] SET " & String.Join(", ", lstParamNames.ToArray()) & " WHERE [ID] = @ID"
            Using cnn As New SqlClient.SqlConnection(g_strConnectionString)
                cnn.Open()
                Using cmd As New SqlClient.SqlCommand(strSQL, cnn)
                    ' @ID is added by the method itself, so callers must pass only the column
                    ' parameters.
                    cmd.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID
                    ' The caller's SqlParameter objects are attached to this command's collection;
                    ' SqlClient does not let one parameter object sit in two collections, so pass
                    ' fresh parameter objects on each call.
                    cmd.Parameters.AddRange(aspParams)
                    cmd.ExecuteNonQuery()
                End Using
                cnn.Close()
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.Update: Error updating record in table ""Branches"": " & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Full replace of Name and IsActive on a caller-owned, already open connection, outside any
    ''' transaction. As in the self-connecting version, Nothing values write NULL rather than keep
    ''' the stored value.
    ''' </summary>
    Friend Shared Sub Update(scConnection As SqlClient.SqlConnection, guidID As System.Guid, strName As String, blnIsActive As System.Nullable(Of Boolean))
        Try
            Dim strSQL As String = "UPDATE [Branches] SET [Name] = @Name, [IsActive] = @IsActive WHERE [ID] = @ID"
            Using cmd As New SqlClient.SqlCommand(strSQL, scConnection)
                cmd.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID
                If strName Is Nothing Then
                    cmd.Parameters.Add("@Name", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    cmd.Parameters.Add("@Name", SqlDbType.NVarChar).Value = strName
                End If
                If Not blnIsActive.HasValue Then
                    cmd.Parameters.Add("@IsActive", SqlDbType.Bit).Value = DBNull.Value
                Else
                    cmd.Parameters.Add("@IsActive", SqlDbType.Bit).Value = CType(blnIsActive, Boolean)
                End If
                ' This needs an open connection and does not close it, so the caller can run
                ' several statements on the same connection.
                cmd.ExecuteNonQuery()
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.Update: Error updating record in table ""Branches"": " & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Partial update on a caller-owned, already open connection. The SET list is built from
    ''' parameter names exactly as in the self-connecting ParamArray overload, with the same '@'
    ''' check and the same failure when no parameters are passed.
    ''' </summary>
    Friend Shared Sub Update(scConnection As SqlClient.SqlConnection, guidID As System.Guid, ParamArray aspParams As SqlClient.SqlParameter())
        Try
            Dim lstParamNames As New System.Collections.Generic.List(Of String)
            For Each sp As SqlClient.SqlParameter In aspParams
                If Not sp.ParameterName.StartsWith("@") Then _
                Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " & sp.ParameterName)
                lstParamNames.Add("[" & sp.ParameterName.TrimStart(New Char() {"@"c}) & "] = " & sp.ParameterName)
            Next
            ' The WHERE clause is fixed to the ID, so the caller's parameters can change columns
            ' but cannot widen the set of rows touched.
            Dim strSQL As String = "UPDATE [Branches] SET " & String.Join(", ", lstParamNames.ToArray()) & " WHERE [ID] = @ID"
            Using cmd As New SqlClient.SqlCommand(strSQL, scConnection)
                cmd.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID
                cmd.Parameters.AddRange(aspParams)
                cmd.ExecuteNonQuery()
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.Update: Error updating record in table ""Branches"": " & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Full replace of both columns inside the caller's transaction. The new values are visible
    ''' only within that transaction until the caller commits it.
    ''' </summary>
    Friend Shared Sub Update(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction, guidID As System.Guid, strName As String, blnIsActive As System.Nullable(Of Boolean))
        Try
            Dim strSQL As String = "UPDATE [Branches] SET [Name] = @Name, [IsActive] = @IsActive WHERE [ID] = @ID"
            Using cmd As New SqlClient.SqlCommand(strSQL, scConnection, stTransaction)
                cmd.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID
                If strName Is Nothing Then
                    cmd.Parameters.Add("@Name", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    cmd.Parameters.Add("@Name", SqlDbType.NVarChar).Value = strName
                End If
                If Not blnIsActive.HasValue Then
                    cmd.Parameters.Add("@IsActive", SqlDbType.Bit).Value = DBNull.Value
                Else
                    cmd.Parameters.Add("@IsActive", SqlDbType.Bit).Value = CType(blnIsActive, Boolean)
                End If
                ' Errors bubble out as ApplicationException and the method does not roll back;
                ' handling the transaction after a failure is up to the caller.
                cmd.ExecuteNonQuery()
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.Update: Error updating record in table ""Branches"": " & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Partial update inside the caller's transaction, with the same name-to-column mapping as the
    ''' other ParamArray Update overloads. The '@' check runs before the command is created, so a
    ''' bad name fails without touching the transaction.
    ''' </summary>
    Friend Shared Sub Update(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction, guidID As System.Guid, ParamArray aspParams As SqlClient.SqlParameter())
        Try
            Dim lstParamNames As New System.Collections.Generic.List(Of String)
            For Each sp As SqlClient.SqlParameter In aspParams
                If Not sp.ParameterName.StartsWith("@") Then _
                Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " & sp.ParameterName)
                lstParamNames.Add("[" & sp.ParameterName.TrimStart(New Char() {"@"c}) & "] = " & sp.ParameterName)
            Next
            Dim strSQL As String = "UPDATE [Branches] SET " & String.Join(", ", lstParamNames.ToArray()) & " WHERE [ID] = @ID"
            Using cmd As New SqlClient.SqlCommand(strSQL, scConnection, stTransaction)
                cmd.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID
                ' The caller's parameters are appended after @ID; their order does not matter
                ' because SqlClient binds by name.
                cmd.Parameters.AddRange(aspParams)
                cmd.ExecuteNonQuery()
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.Update: Error updating record in table ""Branches"": " & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first row of an unfiltered, unordered SELECT over the whole table, or Nothing
    ''' when the table is empty. With no ORDER BY, SQL Server does not guarantee which row comes
    ''' first, so this suits empty checks or single-row tables rather than picking a specific
    ''' branch.
    ''' </summary>
    Friend Shared Function GetDataRow() As clsDrBranches
        Try
            Dim strSQL As String = "SELECT [ID], [Name], [IsActive] FROM [Branches]"
            Using cnn As New SqlClient.SqlConnection(g_strConnectionString)
                cnn.Open()
                Using cmd As New SqlClient.SqlCommand(strSQL, cnn)
                    Using da As New SqlClient.SqlDataAdapter(cmd)
                        ' The typed table supplies columns named ID, Name and IsActive, which Fill
                        ' matches by name to the SELECT list.
                        Using dt As New clsDtBranches()
                            da.Fill(dt)
                            ' The return variable is assigned only when a row exists, so an empty
                            ' result leaves it at Nothing. The CType succeeds because
                            ' clsDtBranches creates its rows as clsDrBranches.
                            If dt.Rows.Count > 0 Then GetDataRow = CType(dt.Rows(0), clsDrBranches)
                        End Using
                    End Using
                End Using
                cnn.Close()
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetDataRow: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    Friend Shared Function GetDataRow(ParamArray aspParams As SqlClient.SqlParameter()) As clsDrBranches
        Try
            Dim strSQL As String
            Dim sp As SqlClient.SqlParameter
            Dim lstParamNames As New System.Collections.Generic.List(Of String)
            strSQL = "SELECT [ID], [Name], [IsActive] FROM [Branches]"
            For Each sp In aspParams
                If Not sp.ParameterName.StartsWith("@") Then _
                Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " & sp.ParameterName)
                ' Trim removes '@' from both ends of the name, so the bracketed column name is the
                ' parameter name with any leading and trailing '@' stripped.
                lstParamNames.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] = " & sp.ParameterName)
            Next
            ' VB's Join combines the conditions with AND, so every condition must hold; no WHERE
            ' is added when the list is empty.
            If lstParamNames.Count > 0 Then strSQL = strSQL & " WHERE " & Join(lstParamNames.ToArray(), " AND ")
            Using cnn As New SqlClient.SqlConnection(g_strConnectionString)
                cnn.Open()
                Using cmd As New SqlClient.SqlCommand(strSQL, cnn)
                    ' The parameter objects are attached to this command, so the same objects
                    ' cannot then be reused in another command's collection.
                    cmd.Parameters.AddRange(aspParams)
                    Using da As New SqlClient.SqlDataAdapter(cmd)
                        Using dt As New clsDtBranches()
                            da.Fill(dt)
                            If dt.Rows.Count > 0 Then GetDataRow = CType(dt.Rows(0), clsDrBranches)
                        End Using
                    End Using
                End Using
                cnn.Close()
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetDataRow: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    Friend Shared Function GetDataRowLike(ParamArray aspParams As SqlClient.SqlParameter()) As clsDrBranches
        Try
            Dim strSQL As String
            Dim sp As SqlClient.SqlParameter
            Dim lstParamNames As New System.Collections.Generic.List(Of String)
            strSQL = "SELECT [ID], [Name], [IsActive] FROM [Branches]"
            For Each sp In aspParams
                If Not sp.ParameterName.StartsWith("@") Then _
                Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " & sp.ParameterName)
                ' The choice depends on the runtime type of the value: a String uses LIKE, while
                ' anything else, including Boolean, Guid and DBNull, uses equality.
                If TypeOf sp.Value Is String Then
                    ' A string without '%' or '_' wildcards is compared by LIKE as a plain
                    ' pattern, so it matches only that exact text.
                    lstParamNames.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & sp.ParameterName)
                Else
                    lstParamNames.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] = " & sp.ParameterName)
                End If
            Next
            If lstParamNames.Count > 0 Then strSQL = strSQL & " WHERE " & Join(lstParamNames.ToArray(), " AND ")
            Using cnn As New SqlClient.SqlConnection(g_strConnectionString)
                cnn.Open()
                Using cmd As New SqlClient.SqlCommand(strSQL, cnn)
                    cmd.Parameters.AddRange(aspParams)
                    Using da As New SqlClient.SqlDataAdapter(cmd)
                        Using dt As New clsDtBranches()
                            da.Fill(dt)
                            If dt.Rows.Count > 0 Then GetDataRowLike = CType(dt.Rows(0), clsDrBranches)
                        End Using
                    End Using
                End Using
                cnn.Close()
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetDataRow: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Fetches the row whose ID equals guidID, or Nothing when no row has that ID. If more than one
    ''' row shares the ID, only the first returned by the server is kept.
    ''' </summary>
    Friend Shared Function GetDataRow(guidID As System.Guid) As clsDrBranches
        Try
            Dim strSQL As String = "SELECT [ID], [Name], [IsActive] FROM [Branches] WHERE [ID] = @ID"
            Using cnn As New SqlClient.SqlConnection(g_strConnectionString)
                cnn.Open()
                Using cmd As New SqlClient.SqlCommand(strSQL, cnn)
                    ' AddWithValue infers the uniqueidentifier type from the Guid value, giving
                    ' the same binding as the explicit SqlDbType used in Insert and Update.
                    cmd.Parameters.AddWithValue("@ID", guidID)
                    Using da As New SqlClient.SqlDataAdapter(cmd)
                        Using dt As New clsDtBranches()
                            da.Fill(dt)
                            If dt.Rows.Count > 0 Then GetDataRow = CType(dt.Rows(0), clsDrBranches)
                        End Using
                    End Using
                End Using
                cnn.Close()
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetDataRow: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Loads every branch row, unordered, into a new typed table. An empty table comes back as an
    ''' empty clsDtBranches, not Nothing.
    ''' </summary>
    Friend Shared Function GetDataTable() As clsDtBranches
        Try
            Dim strSQL As String = "SELECT [ID], [Name], [IsActive] FROM [Branches]"
            Using cnn As New SqlClient.SqlConnection(g_strConnectionString)
                cnn.Open()
                Using cmd As New SqlClient.SqlCommand(strSQL, cnn)
                    Using da As New SqlClient.SqlDataAdapter(cmd)
                        ' The table is created before Fill so that the result lands in the typed
                        ' columns; Fill adds rows to this instance.
                        GetDataTable = New clsDtBranches()
                        da.Fill(GetDataTable)
                    End Using
                End Using
                cnn.Close()
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetDataTable: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Loads every row, ordered by the caller's ORDER BY text, for example "[Name] DESC" or
    ''' "IsActive, Name". The text is checked by ValidateOrderBy and then pasted into the SQL, since
    ''' ORDER BY cannot take a parameter.
    ''' </summary>
    Friend Shared Function GetDataTableSort(strOrderBy As String) As clsDtBranches
        Try
            ' Validation comes first, so an unacceptable clause fails before a connection is
            ' opened. Its ApplicationException is caught by the generic catch below and wrapped
            ' again with this method's prefix.
            ValidateOrderBy(strOrderBy)
            ' The validated clause is appended verbatim; column names that pass the pattern but do
            ' not exist in the table are rejected by the server.
            Dim strSQL As String = "SELECT [ID], [Name], [IsActive] FROM [Branches] ORDER BY " & strOrderBy
            Using cnn As New SqlClient.SqlConnection(g_strConnectionString)
                cnn.Open()
                Using cmd As New SqlClient.SqlCommand(strSQL, cnn)
                    Using da As New SqlClient.SqlDataAdapter(cmd)
                        GetDataTableSort = New clsDtBranches()
                        da.Fill(GetDataTableSort)
                    End Using
                End Using
                cnn.Close()
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetDataTable: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Loads all rows matching every given parameter by equality into a typed table. Column names
    ''' come from the parameter names, with '@' trimmed from both ends; no parameters means no WHERE
    ''' and the whole table.
    ''' </summary>
    Friend Shared Function GetDataTable(ParamArray aspParams As SqlClient.SqlParameter()) As clsDtBranches
        Try
            Dim strSQL As String
            Dim sp As SqlClient.SqlParameter
            Dim lstParamNames As New System.Collections.Generic.List(Of String)
            strSQL = "SELECT [ID], [Name], [IsActive] FROM [Branches]"
            For Each sp In aspParams
                If Not sp.ParameterName.StartsWith("@") Then _
                Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " & sp.ParameterName)
                lstParamNames.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] = " & sp.ParameterName)
            Next
            ' Conditions are combined with AND; for example, three parameters give "WHERE [A] = @A
            ' AND [B] = @B AND [C] = @C".
            If lstParamNames.Count > 0 Then strSQL = strSQL & " WHERE " & Join(lstParamNames.ToArray(), " AND ")
            Using cnn As New SqlClient.SqlConnection(g_strConnectionString)
                cnn.Open()
                Using cmd As New SqlClient.SqlCommand(strSQL, cnn)
                    cmd.Parameters.AddRange(aspParams)
                    Using da As New SqlClient.SqlDataAdapter(cmd)
                        GetDataTable = New clsDtBranches()
                        da.Fill(GetDataTable)
                    End Using
                End Using
                cnn.Close()
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetDataTable: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Equality filter plus caller-supplied ordering. The WHERE text is built first and
    ''' ValidateOrderBy runs afterwards, so a parameter name missing '@' is reported before an
    ''' invalid ORDER BY, and both are reported before any connection opens.
    ''' </summary>
    Friend Shared Function GetDataTableSort(strOrderBy As String, ParamArray aspParams As SqlClient.SqlParameter()) As clsDtBranches
        Try
            Dim strSQL As String
            Dim sp As SqlClient.SqlParameter
            Dim lstParamNames As New System.Collections.Generic.List(Of String)
            strSQL = "SELECT [ID], [Name], [IsActive] FROM [Branches]"
            For Each sp In aspParams
                If Not sp.ParameterName.StartsWith("@") Then _
                Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " & sp.ParameterName)
                lstParamNames.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] = " & sp.ParameterName)
            Next
            If lstParamNames.Count > 0 Then strSQL = strSQL & " WHERE " & Join(lstParamNames.ToArray(), " AND ")
            ValidateOrderBy(strOrderBy)
            ' ORDER BY is appended after the optional WHERE, which is the only order SQL accepts
            ' here; for example, "... WHERE [IsActive] = @IsActive ORDER BY Name".
            strSQL = strSQL & " ORDER BY " & strOrderBy
            Using cnn As New SqlClient.SqlConnection(g_strConnectionString)
                cnn.Open()
                Using cmd As New SqlClient.SqlCommand(strSQL, cnn)
                    cmd.Parameters.AddRange(aspParams)
                    Using da As New SqlClient.SqlDataAdapter(cmd)
                        GetDataTableSort = New clsDtBranches()
                        da.Fill(GetDataTableSort)
                    End Using
                End Using
                cnn.Close()
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetDataTable: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    Friend Shared Function GetDataTableLike(ParamArray aspParams As SqlClient.SqlParameter()) As clsDtBranches
        Try
            Dim strSQL As String
            Dim sp As SqlClient.SqlParameter
            Dim lstParamNames As New System.Collections.Generic.List(Of String)
            strSQL = "SELECT [ID], [Name], [IsActive] FROM [Branches]"
            For Each sp In aspParams
                If Not sp.ParameterName.StartsWith("@") Then _
                Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " & sp.ParameterName)
                ' The decision looks at sp.Value at call time, so a parameter whose value is set
                ' only later is still compared by equality.
                If TypeOf sp.Value Is String Then
                    lstParamNames.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & sp.ParameterName)
                Else
                    lstParamNames.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] = " & sp.ParameterName)
                End If
            Next
            If lstParamNames.Count > 0 Then strSQL = strSQL & " WHERE " & Join(lstParamNames.ToArray(), " AND ")
            Using cnn As New SqlClient.SqlConnection(g_strConnectionString)
                cnn.Open()
                Using cmd As New SqlClient.SqlCommand(strSQL, cnn)
                    cmd.Parameters.AddRange(aspParams)
                    Using da As New SqlClient.SqlDataAdapter(cmd)
                        GetDataTableLike = New clsDtBranches()
                        da.Fill(GetDataTableLike)
                    End Using
                End Using
                cnn.Close()
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetDataTable: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    Friend Shared Function GetDataTableLikeSort(strOrderBy As String, ParamArray aspParams As SqlClient.SqlParameter()) As clsDtBranches
        Try
            Dim strSQL As String
            Dim sp As SqlClient.SqlParameter
            Dim lstParamNames As New System.Collections.Generic.List(Of String)
            strSQL = "SELECT [ID], [Name], [IsActive] FROM [Branches]"
            For Each sp In aspParams
                If Not sp.ParameterName.StartsWith("@") Then _
                Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " & sp.ParameterName)
                If TypeOf sp.Value Is String Then
                    lstParamNames.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & sp.ParameterName)
                Else
                    lstParamNames.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] = " & sp.ParameterName)
                End If
            Next
            If lstParamNames.Count > 0 Then strSQL = strSQL & " WHERE " & Join(lstParamNames.ToArray(), " AND ")
            ValidateOrderBy(strOrderBy)
            ' The validated ORDER BY text follows the WHERE built above; with no parameters it
            ' follows the bare SELECT.
            strSQL = strSQL & " ORDER BY " & strOrderBy
            Using cnn As New SqlClient.SqlConnection(g_strConnectionString)
                cnn.Open()
                Using cmd As New SqlClient.SqlCommand(strSQL, cnn)
                    cmd.Parameters.AddRange(aspParams)
                    Using da As New SqlClient.SqlDataAdapter(cmd)
                        GetDataTableLikeSort = New clsDtBranches()
                        da.Fill(GetDataTableLikeSort)
                    End Using
                End Using
                cnn.Close()
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetDataTable: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns a typed table with the rows whose ID equals guidID: an empty table when none match,
    ''' rather than the Nothing that GetDataRow returns.
    ''' </summary>
    Friend Shared Function GetDataTable(guidID As System.Guid) As clsDtBranches
        Try
            Dim strSQL As String = "SELECT [ID], [Name], [IsActive] FROM [Branches] WHERE [ID] = @ID"
            Using cnn As New SqlClient.SqlConnection(g_strConnectionString)
                cnn.Open()
                Using cmd As New SqlClient.SqlCommand(strSQL, cnn)
                    cmd.Parameters.AddWithValue("@ID", guidID)
                    Using da As New SqlClient.SqlDataAdapter(cmd)
                        GetDataTable = New clsDtBranches()
                        da.Fill(GetDataTable)
                    End Using
                End Using
                cnn.Close()
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetDataTable: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' ID lookup with an ORDER BY; the ordering only matters if several rows share the ID.
    ''' Validation precedes building the SQL, so a bad clause fails before the connection opens.
    ''' </summary>
    Friend Shared Function GetDataTableSort(strOrderBy As String, guidID As System.Guid) As clsDtBranches
        Try
            ValidateOrderBy(strOrderBy)
            ' The ORDER BY is placed after the fixed WHERE on [ID], with @ID bound below.
            Dim strSQL As String = "SELECT [ID], [Name], [IsActive] FROM [Branches] WHERE [ID] = @ID ORDER BY " & strOrderBy
            Using cnn As New SqlClient.SqlConnection(g_strConnectionString)
                cnn.Open()
                Using cmd As New SqlClient.SqlCommand(strSQL, cnn)
                    cmd.Parameters.AddWithValue("@ID", guidID)
                    Using da As New SqlClient.SqlDataAdapter(cmd)
                        GetDataTableSort = New clsDtBranches()
                        da.Fill(GetDataTableSort)
                    End Using
                End Using
                cnn.Close()
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetDataTable: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Loads the whole table into a new clsDsBranches instead of a standalone table.
    ''' </summary>
    Friend Shared Function GetDataSet() As clsDsBranches
        Try
            Dim strSQL As String = "SELECT [ID], [Name], [IsActive] FROM [Branches]"
            Using cnn As New SqlClient.SqlConnection(g_strConnectionString)
                cnn.Open()
                Using cmd As New SqlClient.SqlCommand(strSQL, cnn)
                    Using da As New SqlClient.SqlDataAdapter(cmd)
                        GetDataSet = New clsDsBranches()
                        ' The source-table name "Branches" makes Fill put the rows into the
                        ' DataSet table of that name, creating it if the DataSet has none.
                        da.Fill(GetDataSet, "Branches")
                    End Using
                End Using
                cnn.Close()
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetDataSet: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Whole-table DataSet load ordered by the caller's validated ORDER BY text, for example "Name
    ''' DESC".
    ''' </summary>
    Friend Shared Function GetDataSetSort(strOrderBy As String) As clsDsBranches
        Try
            ValidateOrderBy(strOrderBy)
            Dim strSQL As String = "SELECT [ID], [Name], [IsActive] FROM [Branches] ORDER BY " & strOrderBy
            Using cnn As New SqlClient.SqlConnection(g_strConnectionString)
                cnn.Open()
                Using cmd As New SqlClient.SqlCommand(strSQL, cnn)
                    Using da As New SqlClient.SqlDataAdapter(cmd)
                        GetDataSetSort = New clsDsBranches()
                        ' Fill uses the same "Branches" table name as the unsorted version, so
                        ' consumers find the rows in the same place either way.
                        da.Fill(GetDataSetSort, "Branches")
                    End Using
                End Using
                cnn.Close()
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetDataSet: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    Friend Shared Function GetDataSet(ParamArray aspParams As SqlClient.SqlParameter()) As clsDsBranches
        Try
            Dim strSQL As String
            Dim sp As SqlClient.SqlParameter
            Dim lstParamNames As New System.Collections.Generic.List(Of String)
            strSQL = "SELECT [ID], [Name], [IsActive] FROM [Branches]"
            For Each sp In aspParams
                If Not sp.ParameterName.StartsWith("@") Then _
                Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " & sp.ParameterName)
                lstParamNames.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] = " & sp.ParameterName)
            Next
            If lstParamNames.Count > 0 Then strSQL = strSQL & " WHERE " & Join(lstParamNames.ToArray(), " AND ")
            Using cnn As New SqlClient.SqlConnection(g_strConnectionString)
                cnn.Open()
                Using cmd As New SqlClient.SqlCommand(strSQL, cnn)
                    cmd.Parameters.AddRange(aspParams)
                    Using da As New SqlClient.SqlDataAdapter(cmd)
                        GetDataSet = New clsDsBranches()
                        da.Fill(GetDataSet, "Branches")
                    End Using
                End Using
                cnn.Close()
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetDataSet: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Equality filter and validated ORDER BY, with the result in a clsDsBranches. The WHERE text
    ''' is built before the ORDER BY is checked, and both checks come before the connection opens.
    ''' </summary>
    Friend Shared Function GetDataSetSort(strOrderBy As String, ParamArray aspParams As SqlClient.SqlParameter()) As clsDsBranches
        Try
            Dim strSQL As String
            Dim sp As SqlClient.SqlParameter
            Dim lstParamNames As New System.Collections.Generic.List(Of String)
            strSQL = "SELECT [ID], [Name], [IsActive] FROM [Branches]"
            For Each sp In aspParams
                If Not sp.ParameterName.StartsWith("@") Then _
                Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " & sp.ParameterName)
                lstParamNames.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] = " & sp.ParameterName)
            Next
            If lstParamNames.Count > 0 Then strSQL = strSQL & " WHERE " & Join(lstParamNames.ToArray(), " AND ")
            ValidateOrderBy(strOrderBy)
            strSQL = strSQL & " ORDER BY " & strOrderBy
            Using cnn As New SqlClient.SqlConnection(g_strConnectionString)
                cnn.Open()
                Using cmd As New SqlClient.SqlCommand(strSQL, cnn)
                    cmd.Parameters.AddRange(aspParams)
                    Using da As New SqlClient.SqlDataAdapter(cmd)
                        GetDataSetSort = New clsDsBranches()
                        da.Fill(GetDataSetSort, "Branches")
                    End Using
                End Using
                cnn.Close()
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetDataSet: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' DataSet variant of the LIKE filter: strings match by LIKE pattern, other values by equality,
    ''' and all conditions must hold.
    ''' </summary>
    Friend Shared Function GetDataSetLike(ParamArray aspParams As SqlClient.SqlParameter()) As clsDsBranches
        Try
            Dim strSQL As String
            Dim sp As SqlClient.SqlParameter
            Dim lstParamNames As New System.Collections.Generic.List(Of String)
            strSQL = "SELECT [ID], [Name], [IsActive] FROM [Branches]"
            For Each sp In aspParams
                If Not sp.ParameterName.StartsWith("@") Then _
                Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " & sp.ParameterName)
                ' Each parameter picks its own operator, so one call can mix "[Name] LIKE @Name"
                ' with "[IsActive] = @IsActive".
                If TypeOf sp.Value Is String Then
                    lstParamNames.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & sp.ParameterName)
                Else
                    lstParamNames.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] = " & sp.ParameterName)
                End If
            Next
            If lstParamNames.Count > 0 Then strSQL = strSQL & " WHERE " & Join(lstParamNames.ToArray(), " AND ")
            Using cnn As New SqlClient.SqlConnection(g_strConnectionString)
                cnn.Open()
                Using cmd As New SqlClient.SqlCommand(strSQL, cnn)
                    cmd.Parameters.AddRange(aspParams)
                    Using da As New SqlClient.SqlDataAdapter(cmd)
                        GetDataSetLike = New clsDsBranches()
                        da.Fill(GetDataSetLike, "Branches")
                    End Using
                End Using
                cnn.Close()
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetDataSet: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' LIKE/equality filter plus validated ORDER BY, filled into a clsDsBranches under "Branches".
    ''' </summary>
    Friend Shared Function GetDataSetLikeSort(strOrderBy As String, ParamArray aspParams As SqlClient.SqlParameter()) As clsDsBranches
        Try
            Dim strSQL As String
            Dim sp As SqlClient.SqlParameter
            Dim lstParamNames As New System.Collections.Generic.List(Of String)
            strSQL = "SELECT [ID], [Name], [IsActive] FROM [Branches]"
            For Each sp In aspParams
                If Not sp.ParameterName.StartsWith("@") Then _
                Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " & sp.ParameterName)
                If TypeOf sp.Value Is String Then
                    lstParamNames.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & sp.ParameterName)
                Else
                    lstParamNames.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] = " & sp.ParameterName)
                End If
            Next
            If lstParamNames.Count > 0 Then strSQL = strSQL & " WHERE " & Join(lstParamNames.ToArray(), " AND ")
            ValidateOrderBy(strOrderBy)
            strSQL = strSQL & " ORDER BY " & strOrderBy
            Using cnn As New SqlClient.SqlConnection(g_strConnectionString)
                cnn.Open()
                Using cmd As New SqlClient.SqlCommand(strSQL, cnn)
                    cmd.Parameters.AddRange(aspParams)
                    Using da As New SqlClient.SqlDataAdapter(cmd)
                        GetDataSetLikeSort = New clsDsBranches()
                        da.Fill(GetDataSetLikeSort, "Branches")
                    End Using
                End Using
                cnn.Close()
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetDataSet: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' DataSet containing the rows whose ID equals guidID; the Branches table in it is empty when
    ''' the ID is unknown.
    ''' </summary>
    Friend Shared Function GetDataSet(guidID As System.Guid) As clsDsBranches
        Try
            Dim strSQL As String = "SELECT [ID], [Name], [IsActive] FROM [Branches] WHERE [ID] = @ID"
            Using cnn As New SqlClient.SqlConnection(g_strConnectionString)
                cnn.Open()
                Using cmd As New SqlClient.SqlCommand(strSQL, cnn)
                    cmd.Parameters.AddWithValue("@ID", guidID)
                    Using da As New SqlClient.SqlDataAdapter(cmd)
                        GetDataSet = New clsDsBranches()
                        da.Fill(GetDataSet, "Branches")
                    End Using
                End Using
                cnn.Close()
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetDataSet: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' ID lookup into a DataSet with a validated ORDER BY appended after the WHERE on [ID].
    ''' </summary>
    Friend Shared Function GetDataSetSort(strOrderBy As String, guidID As System.Guid) As clsDsBranches
        Try
            ValidateOrderBy(strOrderBy)
            Dim strSQL As String = "SELECT [ID], [Name], [IsActive] FROM [Branches] WHERE [ID] = @ID ORDER BY " & strOrderBy
            Using cnn As New SqlClient.SqlConnection(g_strConnectionString)
                cnn.Open()
                Using cmd As New SqlClient.SqlCommand(strSQL, cnn)
                    cmd.Parameters.AddWithValue("@ID", guidID)
                    Using da As New SqlClient.SqlDataAdapter(cmd)
                        GetDataSetSort = New clsDsBranches()
                        da.Fill(GetDataSetSort, "Branches")
                    End Using
                End Using
                cnn.Close()
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetDataSet: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Same query and result type as GetDataSet(guidID): a clsDsBranches whose "Branches" table
    ''' holds the rows with that ID.
    ''' </summary>
    Friend Shared Function GetRecord(guidID As System.Guid) As clsDsBranches
        Try
            Dim strSQL As String = "SELECT [ID], [Name], [IsActive] FROM [Branches] WHERE [ID] = @ID"
            Using cnn As New SqlClient.SqlConnection(g_strConnectionString)
                cnn.Open()
                Using cmd As New SqlClient.SqlCommand(strSQL, cnn)
                    cmd.Parameters.AddWithValue("@ID", guidID)
                    Using da As New SqlClient.SqlDataAdapter(cmd)
                        GetRecord = New clsDsBranches()
                        ' The table name passed to Fill matches the other DataSet readers, so a
                        ' record and a full listing have the same shape.
                        da.Fill(GetRecord, "Branches")
                    End Using
                End Using
                cnn.Close()
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetRecord: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Equality-filtered read into a clsDsBranches, built the same way as the filtered GetDataSet,
    ''' under the GetRecord name and error prefix.
    ''' </summary>
    Friend Shared Function GetRecord(ParamArray aspParams As SqlClient.SqlParameter()) As clsDsBranches
        Try
            Dim strSQL As String
            Dim sp As SqlClient.SqlParameter
            Dim lstParamNames As New System.Collections.Generic.List(Of String)
            strSQL = "SELECT [ID], [Name], [IsActive] FROM [Branches]"
            For Each sp In aspParams
                If Not sp.ParameterName.StartsWith("@") Then _
                Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " & sp.ParameterName)
                lstParamNames.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] = " & sp.ParameterName)
            Next
            If lstParamNames.Count > 0 Then strSQL = strSQL & " WHERE " & Join(lstParamNames.ToArray(), " AND ")
            Using cnn As New SqlClient.SqlConnection(g_strConnectionString)
                cnn.Open()
                Using cmd As New SqlClient.SqlCommand(strSQL, cnn)
                    cmd.Parameters.AddRange(aspParams)
                    Using da As New SqlClient.SqlDataAdapter(cmd)
                        GetRecord = New clsDsBranches()
                        da.Fill(GetRecord, "Branches")
                    End Using
                End Using
                cnn.Close()
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetRecord: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' LIKE-filtered read into a clsDsBranches: strings use LIKE, everything else uses equality.
    ''' With no parameters, every row is returned.
    ''' </summary>
    Friend Shared Function GetRecordLike(ParamArray aspParams As SqlClient.SqlParameter()) As clsDsBranches
        Try
            Dim strSQL As String
            Dim sp As SqlClient.SqlParameter
            Dim lstParamNames As New System.Collections.Generic.List(Of String)
            strSQL = "SELECT [ID], [Name], [IsActive] FROM [Branches]"
            For Each sp In aspParams
                If Not sp.ParameterName.StartsWith("@") Then _
                Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " & sp.ParameterName)
                If TypeOf sp.Value Is String Then
                    lstParamNames.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & sp.ParameterName)
                Else
                    lstParamNames.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] = " & sp.ParameterName)
                End If
            Next
            If lstParamNames.Count > 0 Then strSQL = strSQL & " WHERE " & Join(lstParamNames.ToArray(), " AND ")
            Using cnn As New SqlClient.SqlConnection(g_strConnectionString)
                cnn.Open()
                Using cmd As New SqlClient.SqlCommand(strSQL, cnn)
                    cmd.Parameters.AddRange(aspParams)
                    Using da As New SqlClient.SqlDataAdapter(cmd)
                        GetRecordLike = New clsDsBranches()
                        da.Fill(GetRecordLike, "Branches")
                    End Using
                End Using
                cnn.Close()
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetRecord: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' First row of the whole table, read over the caller's connection and returned as a typed row,
    ''' or Nothing if the table is empty. SqlDataAdapter.Fill opens a closed connection itself and
    ''' closes it again afterwards, while an open connection is left open.
    ''' </summary>
    Friend Shared Function GetDataRow(scConnection As SqlClient.SqlConnection) As clsDrBranches
        Try
            Dim strSQL As String = "SELECT [ID], [Name], [IsActive] FROM [Branches]"
            Using cmd As New SqlClient.SqlCommand(strSQL, scConnection)
                Using da As New SqlClient.SqlDataAdapter(cmd)
                    Using dt As New clsDtBranches()
                        da.Fill(dt)
                        ' Without an ORDER BY, which row is first is up to the server; an empty
                        ' result leaves the function returning Nothing.
                        If dt.Rows.Count > 0 Then GetDataRow = CType(dt.Rows(0), clsDrBranches)
                    End Using
                End Using
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetDataRow: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' First row matching every parameter by equality, on the caller's connection. It has no
    ''' transaction argument, so it cannot be used while the connection has a pending local
    ''' transaction.
    ''' </summary>
    Friend Shared Function GetDataRow(scConnection As SqlClient.SqlConnection, ParamArray aspParams As SqlClient.SqlParameter()) As clsDrBranches
        Try
            Dim strSQL As String
            Dim sp As SqlClient.SqlParameter
            Dim lstParamNames As New System.Collections.Generic.List(Of String)
            strSQL = "SELECT [ID], [Name], [IsActive] FROM [Branches]"
            For Each sp In aspParams
                If Not sp.ParameterName.StartsWith("@") Then _
                Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " & sp.ParameterName)
                lstParamNames.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] = " & sp.ParameterName)
            Next
            ' The filter text is built before the command exists, so a name without '@' fails
            ' without touching the connection.
            If lstParamNames.Count > 0 Then strSQL = strSQL & " WHERE " & Join(lstParamNames.ToArray(), " AND ")
            Using cmd As New SqlClient.SqlCommand(strSQL, scConnection)
                cmd.Parameters.AddRange(aspParams)
                Using da As New SqlClient.SqlDataAdapter(cmd)
                    Using dt As New clsDtBranches()
                        da.Fill(dt)
                        If dt.Rows.Count > 0 Then GetDataRow = CType(dt.Rows(0), clsDrBranches)
                    End Using
                End Using
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetDataRow: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' First row matching the LIKE/equality filter, on the caller's connection, or Nothing when no
    ''' row matches.
    ''' </summary>
    Friend Shared Function GetDataRowLike(scConnection As SqlClient.SqlConnection, ParamArray aspParams As SqlClient.SqlParameter()) As clsDrBranches
        Try
            Dim strSQL As String
            Dim sp As SqlClient.SqlParameter
            Dim lstParamNames As New System.Collections.Generic.List(Of String)
            strSQL = "SELECT [ID], [Name], [IsActive] FROM [Branches]"
            For Each sp In aspParams
                If Not sp.ParameterName.StartsWith("@") Then _
                Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " & sp.ParameterName)
                ' The operator choice depends only on whether the value is a String, not on the
                ' parameter's declared SqlDbType.
                If TypeOf sp.Value Is String Then
                    lstParamNames.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & sp.ParameterName)
                Else
                    lstParamNames.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] = " & sp.ParameterName)
                End If
            Next
            If lstParamNames.Count > 0 Then strSQL = strSQL & " WHERE " & Join(lstParamNames.ToArray(), " AND ")
            Using cmd As New SqlClient.SqlCommand(strSQL, scConnection)
                cmd.Parameters.AddRange(aspParams)
                Using da As New SqlClient.SqlDataAdapter(cmd)
                    Using dt As New clsDtBranches()
                        da.Fill(dt)
                        If dt.Rows.Count > 0 Then GetDataRowLike = CType(dt.Rows(0), clsDrBranches)
                    End Using
                End Using
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetDataRow: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Row lookup by ID on the caller's connection, or Nothing when the ID is not found. Fill opens
    ''' the connection if it is closed and leaves it in the state it was found.
    ''' </summary>
    Friend Shared Function GetDataRow(scConnection As SqlClient.SqlConnection, guidID As System.Guid) As clsDrBranches
        Try
            Dim strSQL As String = "SELECT [ID], [Name], [IsActive] FROM [Branches] WHERE [ID] = @ID"
            Using cmd As New SqlClient.SqlCommand(strSQL, scConnection)
                cmd.Parameters.AddWithValue("@ID", guidID)
                Using da As New SqlClient.SqlDataAdapter(cmd)
                    Using dt As New clsDtBranches()
                        da.Fill(dt)
                        If dt.Rows.Count > 0 Then GetDataRow = CType(dt.Rows(0), clsDrBranches)
                    End Using
                End Using
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetDataRow: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Whole-table load into a new clsDtBranches on the caller's connection, leaving the
    ''' connection's open or closed state as it was.
    ''' </summary>
    Friend Shared Function GetDataTable(scConnection As SqlClient.SqlConnection) As clsDtBranches
        Try
            Dim strSQL As String = "SELECT [ID], [Name], [IsActive] FROM [Branches]"
            Using cmd As New SqlClient.SqlCommand(strSQL, scConnection)
                Using da As New SqlClient.SqlDataAdapter(cmd)
                    GetDataTable = New clsDtBranches()
                    da.Fill(GetDataTable)
                End Using
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetDataTable: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Whole-table load on the caller's connection, ordered by the caller's text after
    ''' ValidateOrderBy accepts it. The sort string comes before the connection in this signature,
    ''' unlike the transaction position used elsewhere.
    ''' </summary>
    Friend Shared Function GetDataTableSort(strOrderBy As String, scConnection As SqlClient.SqlConnection) As clsDtBranches
        Try
            ValidateOrderBy(strOrderBy)
            ' Only text matching the identifier pattern gets this far, for example "[Name] ASC,
            ' [ID]".
            Dim strSQL As String = "SELECT [ID], [Name], [IsActive] FROM [Branches] ORDER BY " & strOrderBy
            Using cmd As New SqlClient.SqlCommand(strSQL, scConnection)
                Using da As New SqlClient.SqlDataAdapter(cmd)
                    GetDataTableSort = New clsDtBranches()
                    da.Fill(GetDataTableSort)
                End Using
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetDataTable: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Equality-filtered typed table on the caller's connection. The parameter objects become
    ''' attached to this command and should not be reused in another command.
    ''' </summary>
    Friend Shared Function GetDataTable(scConnection As SqlClient.SqlConnection, ParamArray aspParams As SqlClient.SqlParameter()) As clsDtBranches
        Try
            Dim strSQL As String
            Dim sp As SqlClient.SqlParameter
            Dim lstParamNames As New System.Collections.Generic.List(Of String)
            strSQL = "SELECT [ID], [Name], [IsActive] FROM [Branches]"
            For Each sp In aspParams
                If Not sp.ParameterName.StartsWith("@") Then _
                Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " & sp.ParameterName)
                lstParamNames.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] = " & sp.ParameterName)
            Next
            If lstParamNames.Count > 0 Then strSQL = strSQL & " WHERE " & Join(lstParamNames.ToArray(), " AND ")
            Using cmd As New SqlClient.SqlCommand(strSQL, scConnection)
                cmd.Parameters.AddRange(aspParams)
                Using da As New SqlClient.SqlDataAdapter(cmd)
                    GetDataTable = New clsDtBranches()
                    da.Fill(GetDataTable)
                End Using
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetDataTable: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Equality filter and validated sort on the caller's connection; the WHERE text is assembled
    ''' first and the sort is checked just before being appended.
    ''' </summary>
    Friend Shared Function GetDataTableSort(strOrderBy As String, scConnection As SqlClient.SqlConnection, ParamArray aspParams As SqlClient.SqlParameter()) As clsDtBranches
        Try
            Dim strSQL As String
            Dim sp As SqlClient.SqlParameter
            Dim lstParamNames As New System.Collections.Generic.List(Of String)
            strSQL = "SELECT [ID], [Name], [IsActive] FROM [Branches]"
            For Each sp In aspParams
                If Not sp.ParameterName.StartsWith("@") Then _
                Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " & sp.ParameterName)
                lstParamNames.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] = " & sp.ParameterName)
            Next
            If lstParamNames.Count > 0 Then strSQL = strSQL & " WHERE " & Join(lstParamNames.ToArray(), " AND ")
            ValidateOrderBy(strOrderBy)
            strSQL = strSQL & " ORDER BY " & strOrderBy
            Using cmd As New SqlClient.SqlCommand(strSQL, scConnection)
                cmd.Parameters.AddRange(aspParams)
                Using da As New SqlClient.SqlDataAdapter(cmd)
                    GetDataTableSort = New clsDtBranches()
                    da.Fill(GetDataTableSort)
                End Using
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetDataTable: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' LIKE/equality-filtered typed table on the caller's connection. Rows are returned in server
    ''' order because no ORDER BY is added.
    ''' </summary>
    Friend Shared Function GetDataTableLike(scConnection As SqlClient.SqlConnection, ParamArray aspParams As SqlClient.SqlParameter()) As clsDtBranches
        Try
            Dim strSQL As String
            Dim sp As SqlClient.SqlParameter
            Dim lstParamNames As New System.Collections.Generic.List(Of String)
            strSQL = "SELECT [ID], [Name], [IsActive] FROM [Branches]"
            For Each sp In aspParams
                If Not sp.ParameterName.StartsWith("@") Then _
                Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " & sp.ParameterName)
                ' Non-string values, including a DBNull.Value, are compared with '=' rather than
                ' LIKE.
                If TypeOf sp.Value Is String Then
                    lstParamNames.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & sp.ParameterName)
                Else
                    lstParamNames.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] = " & sp.ParameterName)
                End If
            Next
            If lstParamNames.Count > 0 Then strSQL = strSQL & " WHERE " & Join(lstParamNames.ToArray(), " AND ")
            Using cmd As New SqlClient.SqlCommand(strSQL, scConnection)
                cmd.Parameters.AddRange(aspParams)
                Using da As New SqlClient.SqlDataAdapter(cmd)
                    GetDataTableLike = New clsDtBranches()
                    da.Fill(GetDataTableLike)
                End Using
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetDataTable: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' LIKE/equality filter with validated ordering on the caller's connection, returning a
    ''' clsDtBranches.
    ''' </summary>
    Friend Shared Function GetDataTableLikeSort(strOrderBy As String, scConnection As SqlClient.SqlConnection, ParamArray aspParams As SqlClient.SqlParameter()) As clsDtBranches
        Try
            Dim strSQL As String
            Dim sp As SqlClient.SqlParameter
            Dim lstParamNames As New System.Collections.Generic.List(Of String)
            strSQL = "SELECT [ID], [Name], [IsActive] FROM [Branches]"
            For Each sp In aspParams
                If Not sp.ParameterName.StartsWith("@") Then _
                Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " & sp.ParameterName)
                If TypeOf sp.Value Is String Then
                    lstParamNames.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & sp.ParameterName)
                Else
                    lstParamNames.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] = " & sp.ParameterName)
                End If
            Next
            If lstParamNames.Count > 0 Then strSQL = strSQL & " WHERE " & Join(lstParamNames.ToArray(), " AND ")
            ValidateOrderBy(strOrderBy)
            strSQL = strSQL & " ORDER BY " & strOrderBy
            Using cmd As New SqlClient.SqlCommand(strSQL, scConnection)
                cmd.Parameters.AddRange(aspParams)
                Using da As New SqlClient.SqlDataAdapter(cmd)
                    GetDataTableLikeSort = New clsDtBranches()
                    da.Fill(GetDataTableLikeSort)
                End Using
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetDataTable: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Typed table of the rows with the given ID, read over the caller's connection; it comes back
    ''' empty, not Nothing, when none match.
    ''' </summary>
    Friend Shared Function GetDataTable(scConnection As SqlClient.SqlConnection, guidID As System.Guid) As clsDtBranches
        Try
            Dim strSQL As String = "SELECT [ID], [Name], [IsActive] FROM [Branches] WHERE [ID] = @ID"
            Using cmd As New SqlClient.SqlCommand(strSQL, scConnection)
                cmd.Parameters.AddWithValue("@ID", guidID)
                Using da As New SqlClient.SqlDataAdapter(cmd)
                    GetDataTable = New clsDtBranches()
                    da.Fill(GetDataTable)
                End Using
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetDataTable: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' ID lookup with a validated ORDER BY on the caller's connection.
    ''' </summary>
    Friend Shared Function GetDataTableSort(strOrderBy As String, scConnection As SqlClient.SqlConnection, guidID As System.Guid) As clsDtBranches
        Try
            ValidateOrderBy(strOrderBy)
            Dim strSQL As String = "SELECT [ID], [Name], [IsActive] FROM [Branches] WHERE [ID] = @ID ORDER BY " & strOrderBy
            Using cmd As New SqlClient.SqlCommand(strSQL, scConnection)
                cmd.Parameters.AddWithValue("@ID", guidID)
                Using da As New SqlClient.SqlDataAdapter(cmd)
                    GetDataTableSort = New clsDtBranches()
                    da.Fill(GetDataTableSort)
                End Using
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetDataTable: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Whole table into a clsDsBranches over the caller's connection, with the rows in the DataSet
    ''' table named "Branches".
    ''' </summary>
    Friend Shared Function GetDataSet(scConnection As SqlClient.SqlConnection) As clsDsBranches
        Try
            Dim strSQL As String = "SELECT [ID], [Name], [IsActive] FROM [Branches]"
            Using cmd As New SqlClient.SqlCommand(strSQL, scConnection)
                Using da As New SqlClient.SqlDataAdapter(cmd)
                    GetDataSet = New clsDsBranches()
                    da.Fill(GetDataSet, "Branches")
                End Using
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetDataSet: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Whole table into a clsDsBranches on the caller's connection, ordered by validated text such
    ''' as "Name".
    ''' </summary>
    Friend Shared Function GetDataSetSort(strOrderBy As String, scConnection As SqlClient.SqlConnection) As clsDsBranches
        Try
            ValidateOrderBy(strOrderBy)
            Dim strSQL As String = "SELECT [ID], [Name], [IsActive] FROM [Branches] ORDER BY " & strOrderBy
            Using cmd As New SqlClient.SqlCommand(strSQL, scConnection)
                Using da As New SqlClient.SqlDataAdapter(cmd)
                    GetDataSetSort = New clsDsBranches()
                    da.Fill(GetDataSetSort, "Branches")
                End Using
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetDataSet: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Equality-filtered DataSet read on the caller's connection; with no parameters the query has
    ''' no WHERE and returns every row.
    ''' </summary>
    Friend Shared Function GetDataSet(scConnection As SqlClient.SqlConnection, ParamArray aspParams As SqlClient.SqlParameter()) As clsDsBranches
        Try
            Dim strSQL As String
            Dim sp As SqlClient.SqlParameter
            Dim lstParamNames As New System.Collections.Generic.List(Of String)
            strSQL = "SELECT [ID], [Name], [IsActive] FROM [Branches]"
            For Each sp In aspParams
                If Not sp.ParameterName.StartsWith("@") Then _
                Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " & sp.ParameterName)
                lstParamNames.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] = " & sp.ParameterName)
            Next
            If lstParamNames.Count > 0 Then strSQL = strSQL & " WHERE " & Join(lstParamNames.ToArray(), " AND ")
            Using cmd As New SqlClient.SqlCommand(strSQL, scConnection)
                cmd.Parameters.AddRange(aspParams)
                Using da As New SqlClient.SqlDataAdapter(cmd)
                    GetDataSet = New clsDsBranches()
                    da.Fill(GetDataSet, "Branches")
                End Using
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetDataSet: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Equality filter plus validated ORDER BY into a clsDsBranches, on the caller's connection.
    ''' </summary>
    Friend Shared Function GetDataSetSort(strOrderBy As String, scConnection As SqlClient.SqlConnection, ParamArray aspParams As SqlClient.SqlParameter()) As clsDsBranches
        Try
            Dim strSQL As String
            Dim sp As SqlClient.SqlParameter
            Dim lstParamNames As New System.Collections.Generic.List(Of String)
            strSQL = "SELECT [ID], [Name], [IsActive] FROM [Branches]"
            For Each sp In aspParams
                If Not sp.ParameterName.StartsWith("@") Then _
                Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " & sp.ParameterName)
                lstParamNames.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] = " & sp.ParameterName)
            Next
            If lstParamNames.Count > 0 Then strSQL = strSQL & " WHERE " & Join(lstParamNames.ToArray(), " AND ")
            ValidateOrderBy(strOrderBy)
            strSQL = strSQL & " ORDER BY " & strOrderBy
            Using cmd As New SqlClient.SqlCommand(strSQL, scConnection)
                cmd.Parameters.AddRange(aspParams)
                Using da As New SqlClient.SqlDataAdapter(cmd)
                    GetDataSetSort = New clsDsBranches()
                    da.Fill(GetDataSetSort, "Branches")
                End Using
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetDataSet: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' LIKE/equality-filtered DataSet read on the caller's connection, with all conditions ANDed.
    ''' </summary>
    Friend Shared Function GetDataSetLike(scConnection As SqlClient.SqlConnection, ParamArray aspParams As SqlClient.SqlParameter()) As clsDsBranches
        Try
            Dim strSQL As String
            Dim sp As SqlClient.SqlParameter
            Dim lstParamNames As New System.Collections.Generic.List(Of String)
            strSQL = "SELECT [ID], [Name], [IsActive] FROM [Branches]"
            For Each sp In aspParams
                If Not sp.ParameterName.StartsWith("@") Then _
                Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " & sp.ParameterName)
                If TypeOf sp.Value Is String Then
                    lstParamNames.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & sp.ParameterName)
                Else
                    lstParamNames.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] = " & sp.ParameterName)
                End If
            Next
            If lstParamNames.Count > 0 Then strSQL = strSQL & " WHERE " & Join(lstParamNames.ToArray(), " AND ")
            Using cmd As New SqlClient.SqlCommand(strSQL, scConnection)
                cmd.Parameters.AddRange(aspParams)
                Using da As New SqlClient.SqlDataAdapter(cmd)
                    GetDataSetLike = New clsDsBranches()
                    da.Fill(GetDataSetLike, "Branches")
                End Using
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetDataSet: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' LIKE/equality filter with validated ordering into a clsDsBranches, on the caller's
    ''' connection.
    ''' </summary>
    Friend Shared Function GetDataSetLikeSort(strOrderBy As String, scConnection As SqlClient.SqlConnection, ParamArray aspParams As SqlClient.SqlParameter()) As clsDsBranches
        Try
            Dim strSQL As String
            Dim sp As SqlClient.SqlParameter
            Dim lstParamNames As New System.Collections.Generic.List(Of String)
            strSQL = "SELECT [ID], [Name], [IsActive] FROM [Branches]"
            For Each sp In aspParams
                If Not sp.ParameterName.StartsWith("@") Then _
                Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " & sp.ParameterName)
                If TypeOf sp.Value Is String Then
                    lstParamNames.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & sp.ParameterName)
                Else
                    lstParamNames.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] = " & sp.ParameterName)
                End If
            Next
            ' With no parameters, the ORDER BY follows the bare SELECT directly, giving a sorted
            ' full-table read.
            If lstParamNames.Count > 0 Then strSQL = strSQL & " WHERE " & Join(lstParamNames.ToArray(), " AND ")
            ValidateOrderBy(strOrderBy)
            strSQL = strSQL & " ORDER BY " & strOrderBy
            Using cmd As New SqlClient.SqlCommand(strSQL, scConnection)
                cmd.Parameters.AddRange(aspParams)
                Using da As New SqlClient.SqlDataAdapter(cmd)
                    GetDataSetLikeSort = New clsDsBranches()
                    da.Fill(GetDataSetLikeSort, "Branches")
                End Using
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetDataSet: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' DataSet of the rows with the given ID, on the caller's connection.
    ''' </summary>
    Friend Shared Function GetDataSet(scConnection As SqlClient.SqlConnection, guidID As System.Guid) As clsDsBranches
        Try
            Dim strSQL As String = "SELECT [ID], [Name], [IsActive] FROM [Branches] WHERE [ID] = @ID"
            Using cmd As New SqlClient.SqlCommand(strSQL, scConnection)
                cmd.Parameters.AddWithValue("@ID", guidID)
                Using da As New SqlClient.SqlDataAdapter(cmd)
                    GetDataSet = New clsDsBranches()
                    da.Fill(GetDataSet, "Branches")
                End Using
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetDataSet: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' ID lookup into a DataSet with a validated ORDER BY, on the caller's connection.
    ''' </summary>
    Friend Shared Function GetDataSetSort(strOrderBy As String, scConnection As SqlClient.SqlConnection, guidID As System.Guid) As clsDsBranches
        Try
            ValidateOrderBy(strOrderBy)
            Dim strSQL As String = "SELECT [ID], [Name], [IsActive] FROM [Branches] WHERE [ID] = @ID ORDER BY " & strOrderBy
            Using cmd As New SqlClient.SqlCommand(strSQL, scConnection)
                cmd.Parameters.AddWithValue("@ID", guidID)
                Using da As New SqlClient.SqlDataAdapter(cmd)
                    GetDataSetSort = New clsDsBranches()
                    da.Fill(GetDataSetSort, "Branches")
                End Using
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetDataSet: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Same as GetDataSet(scConnection, guidID) under the GetRecord name: the rows with that ID in
    ''' the "Branches" table of a new clsDsBranches.
    ''' </summary>
    Friend Shared Function GetRecord(scConnection As SqlClient.SqlConnection, guidID As System.Guid) As clsDsBranches
        Try
            Dim strSQL As String = "SELECT [ID], [Name], [IsActive] FROM [Branches] WHERE [ID] = @ID"
            Using cmd As New SqlClient.SqlCommand(strSQL, scConnection)
                cmd.Parameters.AddWithValue("@ID", guidID)
                Using da As New SqlClient.SqlDataAdapter(cmd)
                    GetRecord = New clsDsBranches()
                    da.Fill(GetRecord, "Branches")
                End Using
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetRecord: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Equality-filtered clsDsBranches on the caller's connection, built like the other ParamArray
    ''' readers.
    ''' </summary>
    Friend Shared Function GetRecord(scConnection As SqlClient.SqlConnection, ParamArray aspParams As SqlClient.SqlParameter()) As clsDsBranches
        Try
            Dim strSQL As String
            Dim sp As SqlClient.SqlParameter
            Dim lstParamNames As New System.Collections.Generic.List(Of String)
            strSQL = "SELECT [ID], [Name], [IsActive] FROM [Branches]"
            For Each sp In aspParams
                If Not sp.ParameterName.StartsWith("@") Then _
                Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " & sp.ParameterName)
                lstParamNames.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] = " & sp.ParameterName)
            Next
            If lstParamNames.Count > 0 Then strSQL = strSQL & " WHERE " & Join(lstParamNames.ToArray(), " AND ")
            Using cmd As New SqlClient.SqlCommand(strSQL, scConnection)
                cmd.Parameters.AddRange(aspParams)
                Using da As New SqlClient.SqlDataAdapter(cmd)
                    GetRecord = New clsDsBranches()
                    da.Fill(GetRecord, "Branches")
                End Using
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetRecord: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' LIKE/equality-filtered clsDsBranches on the caller's connection.
    ''' </summary>
    Friend Shared Function GetRecordLike(scConnection As SqlClient.SqlConnection, ParamArray aspParams As SqlClient.SqlParameter()) As clsDsBranches
        Try
            Dim strSQL As String
            Dim sp As SqlClient.SqlParameter
            Dim lstParamNames As New System.Collections.Generic.List(Of String)
            strSQL = "SELECT [ID], [Name], [IsActive] FROM [Branches]"
            For Each sp In aspParams
                If Not sp.ParameterName.StartsWith("@") Then _
                Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " & sp.ParameterName)
                If TypeOf sp.Value Is String Then
                    lstParamNames.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & sp.ParameterName)
                Else
                    lstParamNames.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] = " & sp.ParameterName)
                End If
            Next
            If lstParamNames.Count > 0 Then strSQL = strSQL & " WHERE " & Join(lstParamNames.ToArray(), " AND ")
            Using cmd As New SqlClient.SqlCommand(strSQL, scConnection)
                cmd.Parameters.AddRange(aspParams)
                Using da As New SqlClient.SqlDataAdapter(cmd)
                    GetRecordLike = New clsDsBranches()
                    da.Fill(GetRecordLike, "Branches")
                End Using
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetRecord: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' First row of the whole table, read inside the caller's transaction, so it sees rows the
    ''' transaction has inserted or changed but not yet committed. Returns Nothing for an empty
    ''' result.
    ''' </summary>
    Friend Shared Function GetDataRow(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As clsDrBranches
        Try
            Dim strSQL As String = "SELECT [ID], [Name], [IsActive] FROM [Branches]"
            ' Binding stTransaction lets the command run on a connection that has a pending local
            ' transaction, which the connection-only overloads cannot do.
            Using cmd As New SqlClient.SqlCommand(strSQL, scConnection, stTransaction)
                Using da As New SqlClient.SqlDataAdapter(cmd)
                    Using dt As New clsDtBranches()
                        da.Fill(dt)
                        If dt.Rows.Count > 0 Then GetDataRow = CType(dt.Rows(0), clsDrBranches)
                    End Using
                End Using
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetDataRow: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' First row matching every parameter by equality, read inside the caller's transaction.
    ''' </summary>
    Friend Shared Function GetDataRow(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction, ParamArray aspParams As SqlClient.SqlParameter()) As clsDrBranches
        Try
            Dim strSQL As String
            Dim sp As SqlClient.SqlParameter
            Dim lstParamNames As New System.Collections.Generic.List(Of String)
            strSQL = "SELECT [ID], [Name], [IsActive] FROM [Branches]"
            For Each sp In aspParams
                If Not sp.ParameterName.StartsWith("@") Then _
                Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " & sp.ParameterName)
                lstParamNames.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] = " & sp.ParameterName)
            Next
            If lstParamNames.Count > 0 Then strSQL = strSQL & " WHERE " & Join(lstParamNames.ToArray(), " AND ")
            Using cmd As New SqlClient.SqlCommand(strSQL, scConnection, stTransaction)
                cmd.Parameters.AddRange(aspParams)
                Using da As New SqlClient.SqlDataAdapter(cmd)
                    Using dt As New clsDtBranches()
                        da.Fill(dt)
                        If dt.Rows.Count > 0 Then GetDataRow = CType(dt.Rows(0), clsDrBranches)
                    End Using
                End Using
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetDataRow: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' First row matching the LIKE/equality filter, read inside the caller's transaction, or
    ''' Nothing.
    ''' </summary>
    Friend Shared Function GetDataRowLike(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction, ParamArray aspParams As SqlClient.SqlParameter()) As clsDrBranches
        Try
            Dim strSQL As String
            Dim sp As SqlClient.SqlParameter
            Dim lstParamNames As New System.Collections.Generic.List(Of String)
            strSQL = "SELECT [ID], [Name], [IsActive] FROM [Branches]"
            For Each sp In aspParams
                If Not sp.ParameterName.StartsWith("@") Then _
                Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " & sp.ParameterName)
                If TypeOf sp.Value Is String Then
                    lstParamNames.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & sp.ParameterName)
                Else
                    lstParamNames.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] = " & sp.ParameterName)
                End If
            Next
            If lstParamNames.Count > 0 Then strSQL = strSQL & " WHERE " & Join(lstParamNames.ToArray(), " AND ")
            Using cmd As New SqlClient.SqlCommand(strSQL, scConnection, stTransaction)
                cmd.Parameters.AddRange(aspParams)
                Using da As New SqlClient.SqlDataAdapter(cmd)
                    Using dt As New clsDtBranches()
                        da.Fill(dt)
                        If dt.Rows.Count > 0 Then GetDataRowLike = CType(dt.Rows(0), clsDrBranches)
                    End Using
                End Using
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetDataRow: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Row lookup by ID inside the caller's transaction; a row inserted earlier in the same
    ''' transaction is found even before commit.
    ''' </summary>
    Friend Shared Function GetDataRow(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction, guidID As System.Guid) As clsDrBranches
        Try
            Dim strSQL As String = "SELECT [ID], [Name], [IsActive] FROM [Branches] WHERE [ID] = @ID"
            Using cmd As New SqlClient.SqlCommand(strSQL, scConnection, stTransaction)
                cmd.Parameters.AddWithValue("@ID", guidID)
                Using da As New SqlClient.SqlDataAdapter(cmd)
                    Using dt As New clsDtBranches()
                        da.Fill(dt)
                        If dt.Rows.Count > 0 Then GetDataRow = CType(dt.Rows(0), clsDrBranches)
                    End Using
                End Using
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetDataRow: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Whole-table typed read inside the caller's transaction.
    ''' </summary>
    Friend Shared Function GetDataTable(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As clsDtBranches
        Try
            Dim strSQL As String = "SELECT [ID], [Name], [IsActive] FROM [Branches]"
            Using cmd As New SqlClient.SqlCommand(strSQL, scConnection, stTransaction)
                Using da As New SqlClient.SqlDataAdapter(cmd)
                    GetDataTable = New clsDtBranches()
                    da.Fill(GetDataTable)
                End Using
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetDataTable: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Whole-table typed read inside the caller's transaction, ordered by validated text; the
    ''' signature puts the sort string first.
    ''' </summary>
    Friend Shared Function GetDataTableSort(strOrderBy As String, scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As clsDtBranches
        Try
            ValidateOrderBy(strOrderBy)
            Dim strSQL As String = "SELECT [ID], [Name], [IsActive] FROM [Branches] ORDER BY " & strOrderBy
            Using cmd As New SqlClient.SqlCommand(strSQL, scConnection, stTransaction)
                Using da As New SqlClient.SqlDataAdapter(cmd)
                    GetDataTableSort = New clsDtBranches()
                    da.Fill(GetDataTableSort)
                End Using
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetDataTable: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Equality-filtered typed table read inside the caller's transaction.
    ''' </summary>
    Friend Shared Function GetDataTable(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction, ParamArray aspParams As SqlClient.SqlParameter()) As clsDtBranches
        Try
            Dim strSQL As String
            Dim sp As SqlClient.SqlParameter
            Dim lstParamNames As New System.Collections.Generic.List(Of String)
            strSQL = "SELECT [ID], [Name], [IsActive] FROM [Branches]"
            For Each sp In aspParams
                If Not sp.ParameterName.StartsWith("@") Then _
                Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " & sp.ParameterName)
                lstParamNames.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] = " & sp.ParameterName)
            Next
            ' Combining with AND means every supplied column must match; no parameters yields no
            ' WHERE.
            If lstParamNames.Count > 0 Then strSQL = strSQL & " WHERE " & Join(lstParamNames.ToArray(), " AND ")
            Using cmd As New SqlClient.SqlCommand(strSQL, scConnection, stTransaction)
                cmd.Parameters.AddRange(aspParams)
                Using da As New SqlClient.SqlDataAdapter(cmd)
                    GetDataTable = New clsDtBranches()
                    da.Fill(GetDataTable)
                End Using
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetDataTable: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Equality filter and validated ORDER BY inside the caller's transaction.
    ''' </summary>
    Friend Shared Function GetDataTableSort(strOrderBy As String, scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction, ParamArray aspParams As SqlClient.SqlParameter()) As clsDtBranches
        Try
            Dim strSQL As String
            Dim sp As SqlClient.SqlParameter
            Dim lstParamNames As New System.Collections.Generic.List(Of String)
            strSQL = "SELECT [ID], [Name], [IsActive] FROM [Branches]"
            For Each sp In aspParams
                If Not sp.ParameterName.StartsWith("@") Then _
                Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " & sp.ParameterName)
                lstParamNames.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] = " & sp.ParameterName)
            Next
            If lstParamNames.Count > 0 Then strSQL = strSQL & " WHERE " & Join(lstParamNames.ToArray(), " AND ")
            ValidateOrderBy(strOrderBy)
            strSQL = strSQL & " ORDER BY " & strOrderBy
            Using cmd As New SqlClient.SqlCommand(strSQL, scConnection, stTransaction)
                cmd.Parameters.AddRange(aspParams)
                Using da As New SqlClient.SqlDataAdapter(cmd)
                    GetDataTableSort = New clsDtBranches()
                    da.Fill(GetDataTableSort)
                End Using
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetDataTable: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' LIKE/equality-filtered typed table inside the caller's transaction.
    ''' </summary>
    Friend Shared Function GetDataTableLike(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction, ParamArray aspParams As SqlClient.SqlParameter()) As clsDtBranches
        Try
            Dim strSQL As String
            Dim sp As SqlClient.SqlParameter
            Dim lstParamNames As New System.Collections.Generic.List(Of String)
            strSQL = "SELECT [ID], [Name], [IsActive] FROM [Branches]"
            For Each sp In aspParams
                If Not sp.ParameterName.StartsWith("@") Then _
                Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " & sp.ParameterName)
                If TypeOf sp.Value Is String Then
                    lstParamNames.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & sp.ParameterName)
                Else
                    lstParamNames.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] = " & sp.ParameterName)
                End If
            Next
            If lstParamNames.Count > 0 Then strSQL = strSQL & " WHERE " & Join(lstParamNames.ToArray(), " AND ")
            Using cmd As New SqlClient.SqlCommand(strSQL, scConnection, stTransaction)
                cmd.Parameters.AddRange(aspParams)
                Using da As New SqlClient.SqlDataAdapter(cmd)
                    GetDataTableLike = New clsDtBranches()
                    da.Fill(GetDataTableLike)
                End Using
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetDataTable: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' LIKE/equality filter with validated ordering inside the caller's transaction.
    ''' </summary>
    Friend Shared Function GetDataTableLikeSort(strOrderBy As String, scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction, ParamArray aspParams As SqlClient.SqlParameter()) As clsDtBranches
        Try
            Dim strSQL As String
            Dim sp As SqlClient.SqlParameter
            Dim lstParamNames As New System.Collections.Generic.List(Of String)
            strSQL = "SELECT [ID], [Name], [IsActive] FROM [Branches]"
            For Each sp In aspParams
                If Not sp.ParameterName.StartsWith("@") Then _
                Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " & sp.ParameterName)
                If TypeOf sp.Value Is String Then
                    lstParamNames.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & sp.ParameterName)
                Else
                    lstParamNames.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] = " & sp.ParameterName)
                End If
            Next
            If lstParamNames.Count > 0 Then strSQL = strSQL & " WHERE " & Join(lstParamNames.ToArray(), " AND ")
            ValidateOrderBy(strOrderBy)
            strSQL = strSQL & " ORDER BY " & strOrderBy
            Using cmd As New SqlClient.SqlCommand(strSQL, scConnection, stTransaction)
                cmd.Parameters.AddRange(aspParams)
                Using da As New SqlClient.SqlDataAdapter(cmd)
                    GetDataTableLikeSort = New clsDtBranches()
                    da.Fill(GetDataTableLikeSort)
                End Using
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetDataTable: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Typed table of the rows with the given ID, read inside the caller's transaction; empty when
    ''' none match.
    ''' </summary>
    Friend Shared Function GetDataTable(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction, guidID As System.Guid) As clsDtBranches
        Try
            Dim strSQL As String = "SELECT [ID], [Name], [IsActive] FROM [Branches] WHERE [ID] = @ID"
            Using cmd As New SqlClient.SqlCommand(strSQL, scConnection, stTransaction)
                cmd.Parameters.AddWithValue("@ID", guidID)
                Using da As New SqlClient.SqlDataAdapter(cmd)
                    GetDataTable = New clsDtBranches()
                    da.Fill(GetDataTable)
                End Using
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetDataTable: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' ID lookup with a validated ORDER BY inside the caller's transaction.
    ''' </summary>
    Friend Shared Function GetDataTableSort(strOrderBy As String, scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction, guidID As System.Guid) As clsDtBranches
        Try
            ValidateOrderBy(strOrderBy)
            Dim strSQL As String = "SELECT [ID], [Name], [IsActive] FROM [Branches] WHERE [ID] = @ID ORDER BY " & strOrderBy
            Using cmd As New SqlClient.SqlCommand(strSQL, scConnection, stTransaction)
                cmd.Parameters.AddWithValue("@ID", guidID)
                Using da As New SqlClient.SqlDataAdapter(cmd)
                    GetDataTableSort = New clsDtBranches()
                    da.Fill(GetDataTableSort)
                End Using
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetDataTable: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Whole table into a clsDsBranches inside the caller's transaction, under the table name
    ''' "Branches".
    ''' </summary>
    Friend Shared Function GetDataSet(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As clsDsBranches
        Try
            Dim strSQL As String = "SELECT [ID], [Name], [IsActive] FROM [Branches]"
            Using cmd As New SqlClient.SqlCommand(strSQL, scConnection, stTransaction)
                Using da As New SqlClient.SqlDataAdapter(cmd)
                    GetDataSet = New clsDsBranches()
                    da.Fill(GetDataSet, "Branches")
                End Using
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetDataSet: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Whole table into a clsDsBranches inside the caller's transaction, ordered by validated text.
    ''' </summary>
    Friend Shared Function GetDataSetSort(strOrderBy As String, scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As clsDsBranches
        Try
            ValidateOrderBy(strOrderBy)
            Dim strSQL As String = "SELECT [ID], [Name], [IsActive] FROM [Branches] ORDER BY " & strOrderBy
            Using cmd As New SqlClient.SqlCommand(strSQL, scConnection, stTransaction)
                Using da As New SqlClient.SqlDataAdapter(cmd)
                    GetDataSetSort = New clsDsBranches()
                    da.Fill(GetDataSetSort, "Branches")
                End Using
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetDataSet: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Equality-filtered clsDsBranches inside the caller's transaction.
    ''' </summary>
    Friend Shared Function GetDataSet(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction, ParamArray aspParams As SqlClient.SqlParameter()) As clsDsBranches
        Try
            Dim strSQL As String
            Dim sp As SqlClient.SqlParameter
            Dim lstParamNames As New System.Collections.Generic.List(Of String)
            strSQL = "SELECT [ID], [Name], [IsActive] FROM [Branches]"
            For Each sp In aspParams
                If Not sp.ParameterName.StartsWith("@") Then _
                Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " & sp.ParameterName)
                lstParamNames.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] = " & sp.ParameterName)
            Next
            If lstParamNames.Count > 0 Then strSQL = strSQL & " WHERE " & Join(lstParamNames.ToArray(), " AND ")
            Using cmd As New SqlClient.SqlCommand(strSQL, scConnection, stTransaction)
                cmd.Parameters.AddRange(aspParams)
                Using da As New SqlClient.SqlDataAdapter(cmd)
                    GetDataSet = New clsDsBranches()
                    da.Fill(GetDataSet, "Branches")
                End Using
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetDataSet: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Equality filter and validated sort into a clsDsBranches, inside the caller's transaction.
    ''' </summary>
    Friend Shared Function GetDataSetSort(strOrderBy As String, scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction, ParamArray aspParams As SqlClient.SqlParameter()) As clsDsBranches
        Try
            Dim strSQL As String
            Dim sp As SqlClient.SqlParameter
            Dim lstParamNames As New System.Collections.Generic.List(Of String)
            strSQL = "SELECT [ID], [Name], [IsActive] FROM [Branches]"
            For Each sp In aspParams
                If Not sp.ParameterName.StartsWith("@") Then _
                Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " & sp.ParameterName)
                lstParamNames.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] = " & sp.ParameterName)
            Next
            If lstParamNames.Count > 0 Then strSQL = strSQL & " WHERE " & Join(lstParamNames.ToArray(), " AND ")
            ValidateOrderBy(strOrderBy)
            strSQL = strSQL & " ORDER BY " & strOrderBy
            Using cmd As New SqlClient.SqlCommand(strSQL, scConnection, stTransaction)
                cmd.Parameters.AddRange(aspParams)
                Using da As New SqlClient.SqlDataAdapter(cmd)
                    GetDataSetSort = New clsDsBranches()
                    da.Fill(GetDataSetSort, "Branches")
                End Using
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetDataSet: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' LIKE/equality-filtered clsDsBranches inside the caller's transaction.
    ''' </summary>
    Friend Shared Function GetDataSetLike(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction, ParamArray aspParams As SqlClient.SqlParameter()) As clsDsBranches
        Try
            Dim strSQL As String
            Dim sp As SqlClient.SqlParameter
            Dim lstParamNames As New System.Collections.Generic.List(Of String)
            strSQL = "SELECT [ID], [Name], [IsActive] FROM [Branches]"
            For Each sp In aspParams
                If Not sp.ParameterName.StartsWith("@") Then _
                Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " & sp.ParameterName)
                If TypeOf sp.Value Is String Then
                    lstParamNames.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & sp.ParameterName)
                Else
                    lstParamNames.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] = " & sp.ParameterName)
                End If
            Next
            If lstParamNames.Count > 0 Then strSQL = strSQL & " WHERE " & Join(lstParamNames.ToArray(), " AND ")
            Using cmd As New SqlClient.SqlCommand(strSQL, scConnection, stTransaction)
                cmd.Parameters.AddRange(aspParams)
                Using da As New SqlClient.SqlDataAdapter(cmd)
                    GetDataSetLike = New clsDsBranches()
                    da.Fill(GetDataSetLike, "Branches")
                End Using
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetDataSet: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' LIKE/equality filter with validated sort into a clsDsBranches, inside the caller's
    ''' transaction.
    ''' </summary>
    Friend Shared Function GetDataSetLikeSort(strOrderBy As String, scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction, ParamArray aspParams As SqlClient.SqlParameter()) As clsDsBranches
        Try
            Dim strSQL As String
            Dim sp As SqlClient.SqlParameter
            Dim lstParamNames As New System.Collections.Generic.List(Of String)
            strSQL = "SELECT [ID], [Name], [IsActive] FROM [Branches]"
            For Each sp In aspParams
                If Not sp.ParameterName.StartsWith("@") Then _
                Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " & sp.ParameterName)
                If TypeOf sp.Value Is String Then
                    lstParamNames.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & sp.ParameterName)
                Else
                    lstParamNames.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] = " & sp.ParameterName)
                End If
            Next
            If lstParamNames.Count > 0 Then strSQL = strSQL & " WHERE " & Join(lstParamNames.ToArray(), " AND ")
            ValidateOrderBy(strOrderBy)
            strSQL = strSQL & " ORDER BY " & strOrderBy
            Using cmd As New SqlClient.SqlCommand(strSQL, scConnection, stTransaction)
                cmd.Parameters.AddRange(aspParams)
                Using da As New SqlClient.SqlDataAdapter(cmd)
                    GetDataSetLikeSort = New clsDsBranches()
                    da.Fill(GetDataSetLikeSort, "Branches")
                End Using
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetDataSet: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' DataSet of the rows with the given ID, read inside the caller's transaction.
    ''' </summary>
    Friend Shared Function GetDataSet(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction, guidID As System.Guid) As clsDsBranches
        Try
            Dim strSQL As String = "SELECT [ID], [Name], [IsActive] FROM [Branches] WHERE [ID] = @ID"
            Using cmd As New SqlClient.SqlCommand(strSQL, scConnection, stTransaction)
                cmd.Parameters.AddWithValue("@ID", guidID)
                Using da As New SqlClient.SqlDataAdapter(cmd)
                    GetDataSet = New clsDsBranches()
                    da.Fill(GetDataSet, "Branches")
                End Using
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetDataSet: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' GetRecord by ID inside the caller's transaction; same result shape as GetDataSet with a
    ''' transaction.
    ''' </summary>
    Friend Shared Function GetRecord(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction, guidID As System.Guid) As clsDsBranches
        Try
            Dim strSQL As String = "SELECT [ID], [Name], [IsActive] FROM [Branches] WHERE [ID] = @ID"
            Using cmd As New SqlClient.SqlCommand(strSQL, scConnection, stTransaction)
                cmd.Parameters.AddWithValue("@ID", guidID)
                Using da As New SqlClient.SqlDataAdapter(cmd)
                    GetRecord = New clsDsBranches()
                    da.Fill(GetRecord, "Branches")
                End Using
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetRecord: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Equality-filtered GetRecord inside the caller's transaction.
    ''' </summary>
    Friend Shared Function GetRecord(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction, ParamArray aspParams As SqlClient.SqlParameter()) As clsDsBranches
        Try
            Dim strSQL As String
            Dim sp As SqlClient.SqlParameter
            Dim lstParamNames As New System.Collections.Generic.List(Of String)
            strSQL = "SELECT [ID], [Name], [IsActive] FROM [Branches]"
            For Each sp In aspParams
                If Not sp.ParameterName.StartsWith("@") Then _
                Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " & sp.ParameterName)
                lstParamNames.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] = " & sp.ParameterName)
            Next
            If lstParamNames.Count > 0 Then strSQL = strSQL & " WHERE " & Join(lstParamNames.ToArray(), " AND ")
            Using cmd As New SqlClient.SqlCommand(strSQL, scConnection, stTransaction)
                cmd.Parameters.AddRange(aspParams)
                Using da As New SqlClient.SqlDataAdapter(cmd)
                    GetRecord = New clsDsBranches()
                    da.Fill(GetRecord, "Branches")
                End Using
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetRecord: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' LIKE/equality-filtered GetRecord inside the caller's transaction, the last of the reader
    ''' overloads.
    ''' </summary>
    Friend Shared Function GetRecordLike(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction, ParamArray aspParams As SqlClient.SqlParameter()) As clsDsBranches
        Try
            Dim strSQL As String
            Dim sp As SqlClient.SqlParameter
            Dim lstParamNames As New System.Collections.Generic.List(Of String)
            strSQL = "SELECT [ID], [Name], [IsActive] FROM [Branches]"
            For Each sp In aspParams
                If Not sp.ParameterName.StartsWith("@") Then _
                Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " & sp.ParameterName)
                If TypeOf sp.Value Is String Then
                    lstParamNames.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & sp.ParameterName)
                Else
                    lstParamNames.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] = " & sp.ParameterName)
                End If
            Next
            If lstParamNames.Count > 0 Then strSQL = strSQL & " WHERE " & Join(lstParamNames.ToArray(), " AND ")
            Using cmd As New SqlClient.SqlCommand(strSQL, scConnection, stTransaction)
                cmd.Parameters.AddRange(aspParams)
                Using da As New SqlClient.SqlDataAdapter(cmd)
                    GetRecordLike = New clsDsBranches()
                    da.Fill(GetRecordLike, "Branches")
                End Using
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetRecord: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Typed row for clsDtBranches, exposing ID, Name and IsActive as typed properties. Name and
    ''' IsActive also get IsXxxNull and SetXxxNull helpers, because their columns accept DBNull.
    ''' </summary>
    Friend Class clsDrBranches
        Inherits System.Data.DataRow
        ''' <summary>
        ''' Holds the owning table so the property accessors can reach its column objects instead of
        ''' looking columns up by name.
        ''' </summary>
        Private m_dtBranches As clsDtBranches
        ''' <summary>
        ''' Rows are created by the table through NewRowFromBuilder, not by callers directly.
        ''' </summary>
        Friend Sub New(rb As System.Data.DataRowBuilder)
            MyBase.New(rb)
            ' The cast requires the owning table to be a clsDtBranches; clsDtBranches guarantees
            ' this by creating all of its rows through this constructor.
            Me.m_dtBranches = CType(Me.Table, clsDtBranches)
        End Sub

        ''' <summary>
        ''' The ID column is declared non-null, so a filled or added row holds a Guid here.
        ''' </summary>
        Public Property ID As System.Guid
            Get
                Dim objValue As Object = Me(Me.m_dtBranches.IDColumn)
                ' An object reference of Nothing returns a default Guid instead of reaching the
                ' cast below.
                If objValue Is Nothing Then
                    Return New System.Guid()
                End If
                Return CType(objValue, Global.System.Guid)
            End Get
            Set(value As System.Guid)
                ' Assigning goes through the ID column, which rejects DBNull.
                Me(Me.m_dtBranches.IDColumn) = value
            End Set
        End Property

        ''' <summary>
        ''' Reading Name when the column holds DBNull fails, so check IsNameNull first.
        ''' </summary>
        Public Property Name As String
            Get
                Try
                    ' VB's CType cannot convert DBNull to String and raises InvalidCastException,
                    ' which the catch turns into StrongTypingException.
                    Return CType(Me(Me.m_dtBranches.NameColumn), String)
                Catch e As System.InvalidCastException
                    ' The typed exception keeps the cast error as InnerException.
                    Throw New System.Data.StrongTypingException("The value for column 'Name' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(value As String)
                ' Assigning Nothing here does not go through SetNameNull; use SetNameNull to store
                ' NULL explicitly.
                Me(Me.m_dtBranches.NameColumn) = value
            End Set
        End Property

        ''' <summary>
        ''' Returns True when Name is DBNull, which happens after a NULL was read from the database
        ''' or SetNameNull was called.
        ''' </summary>
        Public Function IsNameNull() As Boolean
            Return Me.IsNull(Me.m_dtBranches.NameColumn)
        End Function

        ''' <summary>
        ''' Stores DBNull, which a later Update call sends as NULL if the caller passes Nothing for
        ''' the name.
        ''' </summary>
        Public Sub SetNameNull()
            Me(Me.m_dtBranches.NameColumn) = System.Convert.DBNull
        End Sub

        ''' <summary>
        ''' Boolean view of the nullable bit column; a NULL in the column cannot be represented, so
        ''' reading it throws.
        ''' </summary>
        Public Property IsActive As Boolean
            Get
                Try
                    ' A DBNull value fails the Boolean cast and is reported as
                    ' StrongTypingException below.
                    Return CType(Me(Me.m_dtBranches.IsActiveColumn), Boolean)
                Catch e As System.InvalidCastException
                    Throw New System.Data.StrongTypingException("The value for column 'IsActive' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(value As Boolean)
                Me(Me.m_dtBranches.IsActiveColumn) = value
            End Set
        End Property

        ''' <summary>
        ''' Call this before reading IsActive on rows where the database may hold NULL in the flag.
        ''' </summary>
        Public Function IsIsActiveNull() As Boolean
            Return Me.IsNull(Me.m_dtBranches.IsActiveColumn)
        End Function

        ''' <summary>
        ''' Sets the flag to DBNull, which the IsActive getter then refuses to read.
        ''' </summary>
        Public Sub SetIsActiveNull()
            Me(Me.m_dtBranches.IsActiveColumn) = System.Convert.DBNull
        End Sub
    End Class

    ''' <summary>
    ''' Event data for the table's typed row events, carrying the affected row already cast to
    ''' clsDrBranches and the DataRowAction reported by ADO.NET.
    ''' </summary>
    Friend Class clsDtBranchesRowChangeEventArgs
        Inherits System.EventArgs
        Private eventRow As clsDrBranches
        Private eventAction As System.Data.DataRowAction
        ''' <summary>
        ''' Both values are fixed at construction and exposed read-only.
        ''' </summary>
        Public Sub New(row As clsDrBranches, action As System.Data.DataRowAction)
            Me.eventRow = row
            Me.eventAction = action
        End Sub

        Public ReadOnly Property Row As clsDrBranches
            Get
                Return Me.eventRow
            End Get
        End Property

        Public ReadOnly Property Action As System.Data.DataRowAction
            Get
                Return Me.eventAction
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Typed DataTable for the Branches rows. It builds the ID, Name and IsActive columns, creates
    ''' its rows as clsDrBranches, and re-raises ADO.NET row events as typed events. Fill matches
    ''' the SELECT columns to these columns by name.
    ''' </summary>
    Friend Class clsDtBranches
        Inherits System.Data.TypedTableBase(Of clsDrBranches)
        ''' <summary>
        ''' Column references cached by InitClass or InitVars and used by the row accessors.
        ''' </summary>
        Private m_dcID As System.Data.DataColumn
        Private m_dcName As System.Data.DataColumn
        Private m_dcIsActive As System.Data.DataColumn
        ''' <summary>
        ''' Builds a fresh table named "Branches" with its three columns. BeginInit and EndInit
        ''' bracket the column setup, as DataTable expects for multi-step initialization.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            MyBase.TableName = "Branches"
            Me.BeginInit()
            InitClass()
            Me.EndInit()
        End Sub

        ''' <summary>
        ''' Copies table-level settings from an existing table, taking case sensitivity, locale and
        ''' namespace only where the source differs from its DataSet. The source table must belong
        ''' to a DataSet, because table.DataSet is read directly.
        ''' </summary>
        Friend Sub New(table As System.Data.DataTable)
            MyBase.New()
            MyBase.TableName = table.TableName
            If (table.CaseSensitive <> table.DataSet.CaseSensitive) Then
                MyBase.CaseSensitive = table.CaseSensitive
            End If
            If (table.Locale.ToString() <> table.DataSet.Locale.ToString()) Then
                MyBase.Locale = table.Locale
            End If
            If (table.Namespace <> table.DataSet.Namespace) Then
                MyBase.Namespace = table.Namespace
            End If
            ' Prefix and minimum capacity are copied whether or not they differ.
            MyBase.Prefix = table.Prefix
            MyBase.MinimumCapacity = table.MinimumCapacity
        End Sub

        ''' <summary>
        ''' Deserialization constructor: the base class restores the columns, and InitVars then
        ''' reattaches the cached fields by column name.
        ''' </summary>
        Protected Sub New(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
            Me.InitVars()
        End Sub

        ''' <summary>
        ''' Exposes the cached ID column that clsDrBranches uses for its typed indexer access.
        ''' </summary>
        Public ReadOnly Property IDColumn As System.Data.DataColumn
            Get
                Return Me.m_dcID
            End Get
        End Property

        Public ReadOnly Property NameColumn As System.Data.DataColumn
            Get
                Return Me.m_dcName
            End Get
        End Property

        Public ReadOnly Property IsActiveColumn As System.Data.DataColumn
            Get
                Return Me.m_dcIsActive
            End Get
        End Property

        ''' <summary>
        ''' Row count of this table, read from Rows.
        ''' </summary>
        Public ReadOnly Property Count As Integer
            Get
                Return Me.Rows.Count
            End Get
        End Property

        ''' <summary>
        ''' Default indexer: table(0) returns the first row already cast to clsDrBranches.
        ''' </summary>
        Default Public ReadOnly Property Item(index As Integer) As clsDrBranches
            Get
                Return CType(Me.Rows(index), clsDrBranches)
            End Get
        End Property

        ''' <summary>
        ''' Typed counterparts of the base row events; each one is raised by the matching OnRowXxx
        ''' override after the base handlers have run.
        ''' </summary>
        Public Event BranchesRowChanging As BranchesRowChangeEventHandler

        Public Event BranchesRowChanged As BranchesRowChangeEventHandler

        Public Event BranchesRowDeleting As BranchesRowChangeEventHandler

        Public Event BranchesRowDeleted As BranchesRowChangeEventHandler

        ''' <summary>
        ''' Adds a row that was created by this table, for example through NewBranchesRow. ADO.NET
        ''' rejects a row that already belongs to another table.
        ''' </summary>
        Public Overloads Sub AddBranchesRow(row As clsDrBranches)
            Me.Rows.Add(row)
        End Sub

        ''' <summary>
        ''' Creates, fills and appends a row in one call and returns it. The array order must match
        ''' the column order created in InitClass: ID, Name, then IsActive.
        ''' </summary>
        Public Overloads Function AddBranchesRow(ID As Global.System.Guid, Name As String, IsActive As Boolean) As clsDrBranches
            Dim rowBranchesRow As clsDrBranches = CType(Me.NewRow, clsDrBranches)
            Dim columnValuesArray() As Object = New Object() {ID, Name, IsActive}
            ' Assigning ItemArray sets all three columns at once, positionally.
            rowBranchesRow.ItemArray = columnValuesArray
            Me.Rows.Add(rowBranchesRow)
            Return rowBranchesRow
        End Function

        ''' <summary>
        ''' Clone goes through CreateInstance, so the copy is a clsDtBranches; InitVars then points
        ''' its cached fields at the copy's own columns.
        ''' </summary>
        Public Overrides Function Clone() As System.Data.DataTable
            Dim cln As clsDtBranches = CType(MyBase.Clone, clsDtBranches)
            cln.InitVars()
            Return cln
        End Function

        ''' <summary>
        ''' Lets ADO.NET create new instances of the typed table, for example during Clone, instead
        ''' of a plain DataTable.
        ''' </summary>
        Protected Overrides Function CreateInstance() As System.Data.DataTable
            Return New clsDtBranches()
        End Function

        ''' <summary>
        ''' Looks the columns up by name, so these names must stay identical to the ones given in
        ''' InitClass.
        ''' </summary>
        Friend Sub InitVars()
            Me.m_dcID = Me.Columns("ID")
            Me.m_dcName = Me.Columns("Name")
            Me.m_dcIsActive = Me.Columns("IsActive")
        End Sub

        ''' <summary>
        ''' Defines the three columns in the order ID, Name, IsActive, which is the order
        ''' AddBranchesRow relies on.
        ''' </summary>
        Private Sub InitClass()
            Me.m_dcID = New System.Data.DataColumn("ID", GetType(Global.System.Guid), Nothing, System.Data.MappingType.Element)
            ' ID must always hold a value in the table, matching the ID property, which has no
            ' null helper.
            Me.m_dcID.AllowDBNull = False
            Me.Columns.Add(Me.m_dcID)
            Me.m_dcName = New System.Data.DataColumn("Name", GetType(Global.System.String), Nothing, System.Data.MappingType.Element)
            ' Name accepts DBNull so NULL names from the database can be loaded.
            Me.m_dcName.AllowDBNull = True
            Me.Columns.Add(Me.m_dcName)
            Me.m_dcIsActive = New System.Data.DataColumn("IsActive", GetType(Global.System.Boolean), Nothing, System.Data.MappingType.Element)
            ' IsActive also accepts DBNull, matching the Nullable flag that Insert and Update can
            ' write.
            Me.m_dcIsActive.AllowDBNull = True
            Me.Columns.Add(Me.m_dcIsActive)
        End Sub

        ''' <summary>
        ''' Returns a new detached row with this table's schema; it joins the table only once passed
        ''' to AddBranchesRow.
        ''' </summary>
        Public Function NewBranchesRow() As clsDrBranches
            Return CType(Me.NewRow, clsDrBranches)
        End Function

        ''' <summary>
        ''' Makes every row this table creates a clsDrBranches, which is what the CType casts in the
        ''' reader methods and the Item property depend on.
        ''' </summary>
        Protected Overrides Function NewRowFromBuilder(builder As System.Data.DataRowBuilder) As System.Data.DataRow
            Return New clsDrBranches(builder)
        End Function

        ''' <summary>
        ''' Tells the base class the row type used by this table.
        ''' </summary>
        Protected Overrides Function GetRowType() As System.Type
            Return GetType(clsDrBranches)
        End Function

        ''' <summary>
        ''' The base handler runs first, then the typed BranchesRowChanged event fires with the row
        ''' cast to clsDrBranches.
        ''' </summary>
        Protected Overrides Sub OnRowChanged(e As System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanged(e)
            RaiseEvent BranchesRowChanged(Me, New clsDtBranchesRowChangeEventArgs(CType(e.Row, clsDrBranches), e.Action))
        End Sub

        ''' <summary>
        ''' Raised before a change is applied, so handlers of BranchesRowChanging see the row before
        ''' the new values take effect.
        ''' </summary>
        Protected Overrides Sub OnRowChanging(e As System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanging(e)
            RaiseEvent BranchesRowChanging(Me, New clsDtBranchesRowChangeEventArgs(CType(e.Row, clsDrBranches), e.Action))
        End Sub

        ''' <summary>
        ''' Fires the typed deleted event after the base class has processed the deletion.
        ''' </summary>
        Protected Overrides Sub OnRowDeleted(e As System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleted(e)
            RaiseEvent BranchesRowDeleted(Me, New clsDtBranchesRowChangeEventArgs(CType(e.Row, clsDrBranches), e.Action))
        End Sub

        ''' <summary>
        ''' Fires the typed deleting event before the deletion takes effect.
        ''' </summary>
        Protected Overrides Sub OnRowDeleting(e As System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleting(e)
            RaiseEvent BranchesRowDeleting(Me, New clsDtBranchesRowChangeEventArgs(CType(e.Row, clsDrBranches), e.Action))
        End Sub

        ''' <summary>
        ''' Removes the row from the collection outright, unlike DataRow.Delete, which only marks
        ''' the row as deleted.
        ''' </summary>
        Public Sub RemoveBranchesRow(row As clsDrBranches)
            Me.Rows.Remove(row)
        End Sub

        ''' <summary>
        ''' Signature shared by the four typed row events.
        ''' </summary>
        Public Delegate Sub BranchesRowChangeEventHandler(sender As Object, e As clsDtBranchesRowChangeEventArgs)
    End Class

    ''' <summary>
    ''' Deletes the row with the given ID using its own connection. An ID that matches no row
    ''' deletes nothing and raises no error, because the affected count is not checked.
    ''' </summary>
    Friend Shared Sub Delete(guidID As System.Guid)
        Try
            Dim strSQL As String = "DELETE FROM [Branches] WHERE [ID] = @ID"
            Using cnn As New SqlClient.SqlConnection(g_strConnectionString)
                cnn.Open()
                Using cmd As New SqlClient.SqlCommand(strSQL, cnn)
                    ' The key is bound as a parameter, and the inferred type is uniqueidentifier.
                    cmd.Parameters.AddWithValue("@ID", guidID)
                    cmd.ExecuteNonQuery()
                End Using
                cnn.Close()
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.Delete: Error deleting data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes by ID on the caller's open connection, outside any transaction; the connection stays
    ''' open.
    ''' </summary>
    Friend Shared Sub Delete(scConnection As SqlClient.SqlConnection, guidID As System.Guid)
        Try
            Dim strSQL As String = "DELETE FROM [Branches] WHERE [ID] = @ID"
            Using cmd As New SqlClient.SqlCommand(strSQL, scConnection)
                cmd.Parameters.AddWithValue("@ID", guidID)
                cmd.ExecuteNonQuery()
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.Delete: Error deleting data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes by ID inside the caller's transaction; the delete is undone if the caller rolls the
    ''' transaction back.
    ''' </summary>
    Friend Shared Sub Delete(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction, guidID As System.Guid)
        Try
            Dim strSQL As String = "DELETE FROM [Branches] WHERE [ID] = @ID"
            Using cmd As New SqlClient.SqlCommand(strSQL, scConnection, stTransaction)
                cmd.Parameters.AddWithValue("@ID", guidID)
                cmd.ExecuteNonQuery()
            End Using
        Catch exThreadAbort As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.Delete: Error deleting data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a plain, untyped DataTable of active branches with only ID and Name, sorted by name,
    ''' for example for a selection list.
    ''' </summary>
    Friend Shared Function GetBranches() As System.Data.DataTable
        Try
            ' [IsActive]=1 keeps only rows whose flag is true; rows with 0 or NULL are left out.
            Dim strSQL As String = "SELECT [ID], [Name] FROM [Branches] WHERE [IsActive]=1 ORDER BY [Name] ASC"
            Using cnn As New SqlClient.SqlConnection(g_strConnectionString)
                cnn.Open()

                Using cmd As New SqlClient.SqlCommand(strSQL, cnn)
                    Using da As New SqlClient.SqlDataAdapter(cmd)
                        ' A plain DataTable is used here, so Fill creates its columns from the two
                        ' selected fields.
                        GetBranches = New System.Data.DataTable("Branches")
                        da.Fill(GetBranches)
                    End Using
                End Using

                cnn.Close()
            End Using

        Catch ex As Exception
            Throw New System.ApplicationException("clsDbBranches.GetDataTable: Error retrieving data from table ""Branches"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Accepts an ORDER BY list only when every item is a plain or bracketed identifier, optionally
    ''' dotted and optionally followed by ASC or DESC, and throws ApplicationException otherwise. It
    ''' checks shape only, so a well-formed name of a column that does not exist passes here and
    ''' fails at the server.
    ''' </summary>
    Private Shared Sub ValidateOrderBy(strOrderBy As String)
        ' One item is a bracketed name or a run of word characters, optionally followed by ".part"
        ' segments and a direction; for example, "dbo.[Name] DESC" matches, while "LEN(Name)" does
        ' not, because parentheses are not allowed.
        Dim strItem As String = "(?:\[[^\]]+\]|\w+)(?:\.(?:\[[^\]]+\]|\w+))*(?:\s+(?:ASC|DESC))?"
        ' Anchored at both ends, with items separated by commas and optional whitespace, so "Name,
        ' [ID] asc" passes; a blank or whitespace-only string fails because at least one item is
        ' required.
        Dim strPattern As String = "^\s*" & strItem & "(?:\s*,\s*" & strItem & ")*\s*$"
        ' OrElse rejects Nothing before IsMatch is called, and IgnoreCase lets "asc" and "desc"
        ' match in any letter case.
        If strOrderBy Is Nothing OrElse Not System.Text.RegularExpressions.Regex.IsMatch(strOrderBy, strPattern, System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
            Throw New System.ApplicationException("Invalid ORDER BY clause: " & strOrderBy)
        End If
    End Sub
End Class
