' Provides static insert, update, select and delete operations for a SQL Server table named Bays,
' whose columns are ID (uniqueidentifier), BayName and EntityCode. Nested typed table, row and
' event-argument classes carry the results. Most operations come in three forms. One opens and
' closes its own connection from g_strConnectionString. One runs on an SqlConnection the caller
' owns. One also enlists in the caller's SqlTransaction, which leaves commit and rollback with the
' caller. Filter overloads turn SqlParameter names into column names for WHERE or SET lists. Sort
' overloads pass their text through GetOrderByClause, which accepts only columns defined by
' clsDtBays. Every failure except a thread abort is rethrown as ApplicationException, with the
' method name in the message and the original exception as InnerException.
Option Explicit On
Option Strict On

Imports System.Data.SqlClient

''' <summary>
''' Holds no state: the empty constructor and the all-Shared members mean callers go through the
''' class name, for example clsDbBays.Delete(guidID). NotInheritable keeps the set of table
''' operations fixed in one place.
''' </summary>
Friend NotInheritable Class clsDbBays

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Turns a caller's comma-separated sort text into an ORDER BY list in which every column name
    ''' comes from clsDtBays, so free text never reaches the SQL. Each term is a column name,
    ''' optionally in square brackets, optionally followed by ASC or DESC in any letter case;
    ''' anything else throws ArgumentException. Example: "bayname desc, [ID]" splits into "bayname
    ''' desc" and "[ID]". These become "[BayName] DESC" and "[ID]", joined as "[BayName] DESC,
    ''' [ID]".
    ''' </summary>
    Private Shared Function GetOrderByClause(ByVal strOrderBy As String) As String
        Dim lstTerms As New List(Of String)
        ' A throwaway typed table is built only to look up its column names; Using disposes it
        ' once the list is complete.
        Using dtColumns As clsDtBays = New clsDtBays
            ' A Nothing argument fails on Split with NullReferenceException. Every caller in this
            ' class invokes this method inside its Try, so that error, or any ArgumentException
            ' from here, reaches the caller's caller wrapped in ApplicationException.
            For Each strTerm As String In strOrderBy.Split(","c)
                ' Splitting on spaces, tabs and line breaks with empty entries removed lets "ID
                ' DESC", or a term broken over two lines, still yield exactly the parts "ID" and
                ' "DESC".
                Dim astrParts() As String = strTerm.Split(New Char() {" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
                ' Zero parts covers a blank term, such as the one after a trailing comma in "ID,".
                ' More than two parts covers "ID DESC extra" or an unbracketed name containing a
                ' space. Both are rejected before any SQL is built.
                If astrParts.Length = 0 OrElse astrParts.Length > 2 Then
                    Throw New System.ArgumentException("Invalid sort expression: " & strOrderBy)
                End If
                Dim strColumn As String = astrParts(0)
                ' Brackets are removed only when something lies between them: "[ID]" becomes "ID",
                ' while "[]" (length 2) is kept as is and then fails the column check below.
                If strColumn.Length > 2 AndAlso strColumn.StartsWith("[") AndAlso strColumn.EndsWith("]") Then
                    strColumn = strColumn.Substring(1, strColumn.Length - 2)
                End If
                ' The check uses the typed table's column collection, whose name lookup ignores
                ' case, so "entitycode" is accepted and "Name" is rejected.
                If Not dtColumns.Columns.Contains(strColumn) Then
                    Throw New System.ArgumentException("Invalid sort column: " & astrParts(0))
                End If
                ' The name is rebuilt from the matched DataColumn and bracketed again, so the
                ' output uses the column's own spelling rather than the caller's: "entitycode"
                ' becomes "[EntityCode]".
                Dim strTermSQL As String = "[" & dtColumns.Columns(strColumn).ColumnName & "]"
                ' A term without a direction word is left bare, which SQL Server sorts ascending;
                ' only the exact words ASC and DESC, in any case, are accepted as a second part.
                If astrParts.Length = 2 Then
                    If String.Equals(astrParts(1), "ASC", StringComparison.OrdinalIgnoreCase) Then
                        strTermSQL &= " ASC"
                    ElseIf String.Equals(astrParts(1), "DESC", StringComparison.OrdinalIgnoreCase) Then
                        strTermSQL &= " DESC"
                    Else
                        Throw New System.ArgumentException("Invalid sort direction: " & astrParts(1))
                    End If
                End If
                lstTerms.Add(strTermSQL)
            Next
        End Using
        ' Terms keep the caller's order, which fixes sort priority; a single term yields no comma,
        ' for example "[ID]".
        Return String.Join(", ", lstTerms.ToArray)
    End Function

    ' INSERT FUNCTION #1
    Friend Shared Function Insert( _
            ByVal strBayName As String, _
            ByVal strEntityCode As String _
        ) As System.Guid

        ' Adds one row under a GUID generated here and returns that GUID so the caller can find
        ' the row later. The value is returned only after ExecuteNonQuery succeeds; otherwise the
        ' wrapped exception propagates and the GUID is discarded.
        Dim guidID As System.Guid
        Try
            Const strSQL As String = "INSERT INTO [Bays] ([ID], [BayName], [EntityCode]) VALUES (@ID, @BayName, @EntityCode)"
            ' The key is created on the client before any connection work, so the same value feeds
            ' the @ID parameter and the return value without reading anything back from the
            ' server.
            guidID = System.Guid.NewGuid

            ' Opens a private connection from g_strConnectionString; the nested Using blocks
            ' dispose the command and the connection even when the insert throws.
            Using scConnection As SqlConnection = New SqlConnection(g_strConnectionString)
                scConnection.Open()
                Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                    ' The ID parameter is declared UniqueIdentifier explicitly rather than
                    ' inferred from the value, matching the column type.
                    scCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID
                    ' ADO.NET sends SQL NULL only for DBNull.Value; a parameter whose Value is
                    ' Nothing counts as not supplied and the command fails. Each string argument
                    ' is therefore mapped from Nothing to DBNull, storing NULL in that column.
                    If strBayName Is Nothing Then
                        scCommand.Parameters.Add("@BayName", SqlDbType.NVarChar).Value = System.DBNull.Value
                    Else
                        scCommand.Parameters.Add("@BayName", SqlDbType.NVarChar).Value = strBayName
                    End If
                    If strEntityCode Is Nothing Then
                        scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = System.DBNull.Value
                    Else
                        scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = strEntityCode
                    End If

                    ' The affected-row count is ignored; success means only that the statement ran
                    ' without a server error.
                    scCommand.ExecuteNonQuery()
                End Using
                ' Close is reached only on success; when an exception leaves early, the enclosing
                ' Using still closes the connection through Dispose.
                scConnection.Close()
            End Using
        Catch excError As System.Threading.ThreadAbortException
            ' Rethrowing the thread abort unchanged keeps it out of the catch-all clause below,
            ' which would otherwise wrap it. This clause must stay ahead of the System.Exception
            ' clause for that to hold.
            Throw
        Catch excError As System.Exception
            ' The method name goes into the message, and the original exception becomes
            ' InnerException, so SqlException details such as constraint violations remain
            ' reachable by callers.
            Throw New System.ApplicationException("clsDbBays.Insert: Error inserting record to table ""Bays"": " & excError.Message, excError)
        End Try

        ' Reached only when no exception occurred, so the returned GUID always belongs to a
        ' statement that executed.
        Return guidID

    End Function

    ' INSERT FUNCTION #2
    Friend Shared Sub Insert( _
            ByVal guidID As System.Guid, _
            ByVal strBayName As String, _
            ByVal strEntityCode As String _
        )

        ' Performs the same insert as the GUID-returning overload, but the caller chooses the ID,
        ' for example one generated earlier and already referenced elsewhere. A value the database
        ' rejects surfaces as ApplicationException, and nothing is returned.
        Try
            Const strSQL As String = "INSERT INTO [Bays] ([ID], [BayName], [EntityCode]) VALUES (@ID, @BayName, @EntityCode)"

            Using scConnection As SqlConnection = New SqlConnection(g_strConnectionString)
                scConnection.Open()
                Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                    ' guidID is sent as given and is not checked against existing rows here; any
                    ' uniqueness rule is left to the database.
                    scCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID
                    If strBayName Is Nothing Then
                        scCommand.Parameters.Add("@BayName", SqlDbType.NVarChar).Value = System.DBNull.Value
                    Else
                        scCommand.Parameters.Add("@BayName", SqlDbType.NVarChar).Value = strBayName
                    End If
                    If strEntityCode Is Nothing Then
                        scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = System.DBNull.Value
                    Else
                        scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = strEntityCode
                    End If

                    ' No count is examined, so success says only that SQL Server accepted the
                    ' statement.
                    scCommand.ExecuteNonQuery()
                End Using
                scConnection.Close()
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.Insert: Error inserting record to table ""Bays"": " & excError.Message, excError)
        End Try

    End Sub

    ' INSERT FUNCTION #3
    Friend Shared Function Insert( _
            ByVal scConnection As SqlConnection, _
            ByVal strBayName As String, _
            ByVal strEntityCode As String _
        ) As System.Guid

        ' Runs on a connection the caller owns. The connection must already be open, and this
        ' method neither opens nor closes it, so several calls can share one connection. Like the
        ' self-connecting form, it creates the GUID here and returns it.
        Dim guidID As System.Guid
        Try
            Const strSQL As String = "INSERT INTO [Bays] ([ID], [BayName], [EntityCode]) VALUES (@ID, @BayName, @EntityCode)"
            guidID = System.Guid.NewGuid

            ' No transaction is attached. If the caller has begun a local transaction on this
            ' connection, SqlClient refuses to run a command that lacks it, so the overload taking
            ' a SqlTransaction is needed in that case.
            Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                scCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID
                If strBayName Is Nothing Then
                    scCommand.Parameters.Add("@BayName", SqlDbType.NVarChar).Value = System.DBNull.Value
                Else
                    scCommand.Parameters.Add("@BayName", SqlDbType.NVarChar).Value = strBayName
                End If
                If strEntityCode Is Nothing Then
                    scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = System.DBNull.Value
                Else
                    scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = strEntityCode
                End If

                ' ExecuteNonQuery requires an open connection; a closed one raises
                ' InvalidOperationException, which returns wrapped in ApplicationException.
                scCommand.ExecuteNonQuery()
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.Insert: Error inserting record to table ""Bays"": " & excError.Message, excError)
        End Try

        Return guidID

    End Function

    ' INSERT FUNCTION #4
    Friend Shared Sub Insert( _
            ByVal scConnection As SqlConnection, _
            ByVal guidID As System.Guid, _
            ByVal strBayName As String, _
            ByVal strEntityCode As String _
        )

        ' Inserts with a caller-chosen ID on the caller's open connection. Nothing is returned,
        ' and the connection stays open for the caller's next statement.
        Try
            Const strSQL As String = "INSERT INTO [Bays] ([ID], [BayName], [EntityCode]) VALUES (@ID, @BayName, @EntityCode)"

            ' Only the command is disposed when this block ends; disposing a command does not
            ' close the connection it used.
            Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                scCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID
                If strBayName Is Nothing Then
                    scCommand.Parameters.Add("@BayName", SqlDbType.NVarChar).Value = System.DBNull.Value
                Else
                    scCommand.Parameters.Add("@BayName", SqlDbType.NVarChar).Value = strBayName
                End If
                If strEntityCode Is Nothing Then
                    scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = System.DBNull.Value
                Else
                    scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = strEntityCode
                End If

                scCommand.ExecuteNonQuery()
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.Insert: Error inserting record to table ""Bays"": " & excError.Message, excError)
        End Try

    End Sub

    ' INSERT FUNCTION #5
    Friend Shared Function Insert( _
            ByVal scConnection As SqlConnection, _
            ByVal stTransaction As SqlTransaction, _
            ByVal strBayName As String, _
            ByVal strEntityCode As String _
        ) As System.Guid

        ' Inserts inside the caller's transaction and returns the GUID created here. The row
        ' becomes permanent only when the caller commits; after a rollback, the returned GUID
        ' refers to no row.
        Dim guidID As System.Guid
        Try
            Const strSQL As String = "INSERT INTO [Bays] ([ID], [BayName], [EntityCode]) VALUES (@ID, @BayName, @EntityCode)"
            guidID = System.Guid.NewGuid

            ' Passing stTransaction to the constructor enlists the command. The transaction must
            ' belong to scConnection, or SqlClient rejects the command when it executes.
            Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
                scCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID
                If strBayName Is Nothing Then
                    scCommand.Parameters.Add("@BayName", SqlDbType.NVarChar).Value = System.DBNull.Value
                Else
                    scCommand.Parameters.Add("@BayName", SqlDbType.NVarChar).Value = strBayName
                End If
                If strEntityCode Is Nothing Then
                    scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = System.DBNull.Value
                Else
                    scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = strEntityCode
                End If

                scCommand.ExecuteNonQuery()
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.Insert: Error inserting record to table ""Bays"": " & excError.Message, excError)
        End Try

        Return guidID

    End Function

    ' INSERT FUNCTION #6
    Friend Shared Sub Insert( _
            ByVal scConnection As SqlConnection, _
                ByVal stTransaction As SqlTransaction, _
            ByVal guidID As System.Guid, _
            ByVal strBayName As String, _
            ByVal strEntityCode As String _
        )

        ' Inserts with a caller-chosen ID inside the caller's transaction, so related rows
        ' elsewhere can be written with the same key in the same unit of work.
        Try
            Const strSQL As String = "INSERT INTO [Bays] ([ID], [BayName], [EntityCode]) VALUES (@ID, @BayName, @EntityCode)"

            ' This method never calls Rollback. On failure, the caller receives
            ' ApplicationException and decides whether to roll back or continue the transaction.
            Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
                scCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID
                If strBayName Is Nothing Then
                    scCommand.Parameters.Add("@BayName", SqlDbType.NVarChar).Value = System.DBNull.Value
                Else
                    scCommand.Parameters.Add("@BayName", SqlDbType.NVarChar).Value = strBayName
                End If
                If strEntityCode Is Nothing Then
                    scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = System.DBNull.Value
                Else
                    scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = strEntityCode
                End If

                scCommand.ExecuteNonQuery()
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.Insert: Error inserting record to table ""Bays"": " & excError.Message, excError)
        End Try

    End Sub

    ' UPDATE FUNCTION #1
    Friend Shared Sub Update( _
            ByVal guidID As System.Guid, _
            ByVal strBayName As String, _
            ByVal strEntityCode As String _
        )

        ' Overwrites both BayName and EntityCode of the row whose ID matches; there is no partial
        ' form here. Passing Nothing for a column stores NULL rather than keeping the old value,
        ' so the SqlParameter overload is the one that changes only some columns.
        Try
            ' Both columns are always in the SET list, so every call writes both.
            Const strSQL As String = "UPDATE [Bays] SET [BayName] = @BayName, [EntityCode] = @EntityCode WHERE [ID] = @ID"

            Using scConnection As SqlConnection = New SqlConnection(g_strConnectionString)
                scConnection.Open()
                Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                    scCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID
                    If strBayName Is Nothing Then
                        scCommand.Parameters.Add("@BayName", SqlDbType.NVarChar).Value = System.DBNull.Value
                    Else
                        scCommand.Parameters.Add("@BayName", SqlDbType.NVarChar).Value = strBayName
                    End If
                    If strEntityCode Is Nothing Then
                        scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = System.DBNull.Value
                    Else
                        scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = strEntityCode
                    End If

                    ' The row count is not checked, so an ID that matches no row finishes
                    ' silently, exactly as a successful update does.
                    scCommand.ExecuteNonQuery()
                End Using
                scConnection.Close()
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.Update: Error updating record in table ""Bays"": " & excError.Message, excError)
        End Try

    End Sub

    ' UPDATE FUNCTION #2
    Friend Shared Sub Update( _
            ByVal guidID As System.Guid, _
            ByVal ParamArray aspParams() As SqlParameter _
        )

        ' Builds the SET list from whatever parameters the caller supplies, so only the named
        ' columns change. Each parameter name, minus its leading '@', is used as the column name.
        ' For example, @BayName = "Dock 4" plus @EntityCode gives "UPDATE [Bays] SET [BayName] =
        ' @BayName, [EntityCode] = @EntityCode WHERE [ID] = @ID".
        Dim strSQL As String
        Dim lstParams As New List(Of String)
        Try
            For Each spThis As SqlParameter In aspParams
                ' A name without '@' is refused before any connection opens. The
                ' ApplicationException thrown here is caught by the catch-all below and wrapped
                ' again, so the caller sees the clsDbBays.Update prefix in front of the parameter
                ' message.
                If Not spThis.ParameterName.StartsWith("@") Then
                    Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " + spThis.ParameterName)
                Else
                    ' TrimStart removes only leading '@' characters, so "@EntityCode" becomes
                    ' "EntityCode" and any later characters are kept.
                    lstParams.Add("[" + spThis.ParameterName.TrimStart(CType("@", Char)) + "] = " + spThis.ParameterName)
                End If
            Next

            ' With zero parameters the SET list is empty, so the statement cannot parse, and the
            ' server error arrives wrapped in ApplicationException.
            strSQL = "UPDATE [Bays] SET " + String.Join(", ", lstParams.ToArray) + " WHERE [ID] = @ID"

            Using scConnection As SqlConnection = New SqlConnection(g_strConnectionString)
                scConnection.Open()
                Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                    ' @ID is added separately from the caller's parameters; the WHERE clause
                    ' always targets a single ID value.
                    scCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID
                    ' The caller's SqlParameter objects are attached as they are, with their own
                    ' types and values. ADO.NET lets a parameter belong to only one command's
                    ' collection, so new parameter objects are needed on each call.
                    scCommand.Parameters.AddRange(aspParams)

                    scCommand.ExecuteNonQuery()
                End Using
                scConnection.Close()
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.Update: Error updating record in table ""Bays"": " & excError.Message, excError)
        End Try

    End Sub

    ' UPDATE FUNCTION #3
    Friend Shared Sub Update( _
            ByVal scConnection As SqlConnection, _
            ByVal guidID As System.Guid, _
            ByVal strBayName As String, _
            ByVal strEntityCode As String _
        )

        ' Performs the full two-column update on the caller's open connection, which stays open
        ' afterwards. Nothing still writes NULL, and a missing ID still completes silently.
        Try
            Const strSQL As String = "UPDATE [Bays] SET [BayName] = @BayName, [EntityCode] = @EntityCode WHERE [ID] = @ID"

            ' No transaction is attached, so this overload cannot be used while the caller holds a
            ' pending local transaction on the same connection.
            Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                scCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID
                If strBayName Is Nothing Then
                    scCommand.Parameters.Add("@BayName", SqlDbType.NVarChar).Value = System.DBNull.Value
                Else
                    scCommand.Parameters.Add("@BayName", SqlDbType.NVarChar).Value = strBayName
                End If
                If strEntityCode Is Nothing Then
                    scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = System.DBNull.Value
                Else
                    scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = strEntityCode
                End If

                scCommand.ExecuteNonQuery()
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.Update: Error updating record in table ""Bays"": " & excError.Message, excError)
        End Try

    End Sub

    ' UPDATE FUNCTION #4
    Friend Shared Sub Update( _
            ByVal scConnection As SqlConnection, _
            ByVal guidID As System.Guid, _
            ByVal ParamArray aspParams() As SqlParameter _
        )

        ' Partial update on the caller's open connection, with the SET list derived from parameter
        ' names as in the self-connecting ParamArray form. For example, a single @EntityCode
        ' parameter yields "UPDATE [Bays] SET [EntityCode] = @EntityCode WHERE [ID] = @ID".
        Dim strSQL As String
        Dim lstParams As New List(Of String)
        Try
            For Each spThis As SqlParameter In aspParams
                If Not spThis.ParameterName.StartsWith("@") Then
                    Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " + spThis.ParameterName)
                Else
                    lstParams.Add("[" + spThis.ParameterName.TrimStart(CType("@", Char)) + "] = " + spThis.ParameterName)
                End If
            Next

            ' Names are joined with ", " in the order given; order does not matter to SQL Server,
            ' since each assignment stands alone.
            strSQL = "UPDATE [Bays] SET " + String.Join(", ", lstParams.ToArray) + " WHERE [ID] = @ID"

            Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                scCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID
                ' The SQL text refers to parameters by name, so it does not matter that @ID is
                ' added before the caller's parameters.
                scCommand.Parameters.AddRange(aspParams)

                scCommand.ExecuteNonQuery()
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.Update: Error updating record in table ""Bays"": " & excError.Message, excError)
        End Try

    End Sub

    ' UPDATE FUNCTION #5
    Friend Shared Sub Update( _
            ByVal scConnection As SqlConnection, _
            ByVal stTransaction As SqlTransaction, _
            ByVal guidID As System.Guid, _
            ByVal strBayName As String, _
            ByVal strEntityCode As String _
        )

        ' Full two-column update enlisted in the caller's transaction; the change is permanent
        ' only when the caller commits. Nothing still writes NULL.
        Try
            Const strSQL As String = "UPDATE [Bays] SET [BayName] = @BayName, [EntityCode] = @EntityCode WHERE [ID] = @ID"

            ' The transaction passed here must belong to scConnection; a mismatched pair is
            ' rejected by SqlClient at execution and returns as ApplicationException.
            Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
                scCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID
                If strBayName Is Nothing Then
                    scCommand.Parameters.Add("@BayName", SqlDbType.NVarChar).Value = System.DBNull.Value
                Else
                    scCommand.Parameters.Add("@BayName", SqlDbType.NVarChar).Value = strBayName
                End If
                If strEntityCode Is Nothing Then
                    scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = System.DBNull.Value
                Else
                    scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = strEntityCode
                End If

                scCommand.ExecuteNonQuery()
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.Update: Error updating record in table ""Bays"": " & excError.Message, excError)
        End Try

    End Sub

    ' UPDATE FUNCTION #6
    Friend Shared Sub Update( _
            ByVal scConnection As SqlConnection, _
            ByVal stTransaction As SqlTransaction, _
            ByVal guidID As System.Guid, _
            ByVal ParamArray aspParams() As SqlParameter _
        )

        ' Partial update inside the caller's transaction. Parameter names become column names
        ' exactly as in the other ParamArray updates, and the name check runs before the command
        ' is created.
        Dim strSQL As String
        Dim lstParams As New List(Of String)
        Try
            For Each spThis As SqlParameter In aspParams
                If Not spThis.ParameterName.StartsWith("@") Then
                    Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " + spThis.ParameterName)
                Else
                    lstParams.Add("[" + spThis.ParameterName.TrimStart(CType("@", Char)) + "] = " + spThis.ParameterName)
                End If
            Next

            ' For example, @BayName then @EntityCode give "UPDATE [Bays] SET [BayName] = @BayName,
            ' [EntityCode] = @EntityCode WHERE [ID] = @ID"; with no parameters the text cannot
            ' parse.
            strSQL = "UPDATE [Bays] SET " + String.Join(", ", lstParams.ToArray) + " WHERE [ID] = @ID"

            Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
                scCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID
                scCommand.Parameters.AddRange(aspParams)

                ' An update that matches no ID leaves the transaction unchanged and raises no
                ' error.
                scCommand.ExecuteNonQuery()
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.Update: Error updating record in table ""Bays"": " & excError.Message, excError)
        End Try

    End Sub

    ' SELECT FUNCTION #1
    Friend Shared Function GetDataRow() As clsDrBays

        ' Returns the first row of an unfiltered read of the whole table, or Nothing when the
        ' table is empty. Without ORDER BY, which row comes first is up to SQL Server, so a
        ' different row may come back on different calls.
        Dim drThis As clsDrBays = Nothing
        Try
            Const strSQL As String = "SELECT [ID], [BayName], [EntityCode] FROM [Bays]"

            Using scConnection As SqlConnection = New SqlConnection(g_strConnectionString)
                scConnection.Open()
                Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                    Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                        Using dtData As clsDtBays = New clsDtBays
                            ' Fill matches result columns to the typed table's ID, BayName and
                            ' EntityCode columns by name, so the rows it adds are clsDrBays
                            ' carrying those values.
                            daAdapter.Fill(dtData)
                            ' Only Rows(0) is kept; every other row read is dropped along with the
                            ' table.
                            If dtData.Rows.Count > 0 Then
                                ' DirectCast succeeds because the typed table creates its rows
                                ' through NewRowFromBuilder as clsDrBays.
                                drThis = DirectCast(dtData.Rows(0), clsDrBays)
                            End If
                        End Using
                    End Using
                End Using
                scConnection.Close()
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetDataRow: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return drThis

    End Function

    ' SELECT FUNCTION #2
    Friend Shared Function GetDataRow( _
            ByVal ParamArray aspParams() As SqlParameter _
        ) As clsDrBays

        ' Returns the first row matching every supplied parameter by equality, or Nothing when no
        ' row matches. For example, @EntityCode = "E1" and @BayName = "Dock 4" give "WHERE
        ' [EntityCode] = @EntityCode AND [BayName] = @BayName". With no parameters the WHERE
        ' clause is omitted, and the result is the first row of the whole table.
        Dim drThis As clsDrBays = Nothing
        Try
            Dim strSQL As String
            Dim spThis As SqlParameter
            Dim lstParams As New List(Of String)
            strSQL = "SELECT [ID], [BayName], [EntityCode] FROM [Bays]"
            For Each spThis In aspParams
                If Not spThis.ParameterName.StartsWith("@") Then
                    Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " + spThis.ParameterName)
                Else
                    ' Trim strips '@' from both ends of the name, so "@BayName" becomes "BayName"
                    ' for the bracketed column reference.
                    lstParams.Add("[" + spThis.ParameterName.Trim(CType("@", Char)) + "] = " + spThis.ParameterName)
                End If
            Next
            ' Join here is the Visual Basic Strings.Join, joining the conditions with AND. A
            ' parameter holding DBNull produces "= NULL", which matches no row under SQL Server's
            ' default ANSI_NULLS behaviour.
            If lstParams.Count > 0 Then strSQL += " WHERE " + Join(lstParams.ToArray, " AND ")

            Using scConnection As SqlConnection = New SqlConnection(g_strConnectionString)
                scConnection.Open()
                Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                    ' The same parameter objects named in the WHERE text are attached here, so
                    ' each placeholder gets the value the caller gave it.
                    scCommand.Parameters.AddRange(aspParams)
                    Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                        Using dtData As clsDtBays = New clsDtBays
                            daAdapter.Fill(dtData)
                            If dtData.Rows.Count > 0 Then
                                drThis = DirectCast(dtData.Rows(0), clsDrBays)
                            End If
                        End Using
                    End Using
                End Using
                scConnection.Close()
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetDataRow: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return drThis

    End Function

    ' SELECT FUNCTION #2 (LIKE)
    Friend Shared Function GetDataRowLike( _
            ByVal ParamArray aspParams() As SqlParameter _
        ) As clsDrBays

        ' Works like the equality filter, except that a parameter whose Value is a String is
        ' compared with LIKE, so wildcards in it apply. For example, @BayName = "Dock%" gives
        ' "[BayName] LIKE @BayName" and matches names starting with Dock. Returns the first match,
        ' or Nothing.
        Dim drThis As clsDrBays = Nothing
        Try
            Dim strSQL As String
            Dim spThis As SqlParameter
            Dim lstParams As New List(Of String)
            strSQL = "SELECT [ID], [BayName], [EntityCode] FROM [Bays]"
            For Each spThis In aspParams
                If Not spThis.ParameterName.StartsWith("@") Then
                    Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " & spThis.ParameterName)
                Else
                    ' The choice depends on the runtime type of Value, not on SqlDbType. A Guid,
                    ' DBNull or Nothing value gets "=", even on a parameter declared NVarChar.
                    If TypeOf spThis.Value Is String Then
                        lstParams.Add("[" & spThis.ParameterName.Trim(CType("@", Char)) & "] LIKE " & spThis.ParameterName)
                    Else
                        lstParams.Add("[" & spThis.ParameterName.Trim(CType("@", Char)) & "] = " & spThis.ParameterName)
                    End If
                End If
            Next
            ' Conditions are still joined with AND, so a LIKE on BayName and an equality on ID
            ' must both hold.
            If lstParams.Count > 0 Then strSQL += " WHERE " & Join(lstParams.ToArray, " AND ")

            Using scConnection As SqlConnection = New SqlConnection(g_strConnectionString)
                scConnection.Open()
                Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                    scCommand.Parameters.AddRange(aspParams)
                    Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                        Using dtData As clsDtBays = New clsDtBays
                            daAdapter.Fill(dtData)
                            If dtData.Rows.Count > 0 Then
                                drThis = DirectCast(dtData.Rows(0), clsDrBays)
                            End If
                        End Using
                    End Using
                End Using
                scConnection.Close()
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            ' The error text uses the GetDataRow prefix, the same as the equality overloads.
            Throw New System.ApplicationException("clsDbBays.GetDataRow: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return drThis

    End Function

    ' SELECT FUNCTION #3
    Friend Shared Function GetDataRow( _
            ByVal guidID As System.Guid _
        ) As clsDrBays

        ' Looks up a row by ID and returns it, or Nothing when no row has that ID. If several rows
        ' carried the ID, only the first would be returned.
        Dim drThis As clsDrBays = Nothing
        Try
            Const strSQL As String = "SELECT [ID], [BayName], [EntityCode] FROM [Bays] WHERE [ID] = @ID"

            Using scConnection As SqlConnection = New SqlConnection(g_strConnectionString)
                scConnection.Open()
                Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                    ' AddWithValue infers the UniqueIdentifier type from the Guid argument.
                    scCommand.Parameters.AddWithValue("@ID", guidID)
                    Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                        Using dtData As clsDtBays = New clsDtBays
                            daAdapter.Fill(dtData)
                            If dtData.Rows.Count > 0 Then
                                drThis = DirectCast(dtData.Rows(0), clsDrBays)
                            End If
                        End Using
                    End Using
                End Using
                scConnection.Close()
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetDataRow: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return drThis

    End Function

    ' SELECT FUNCTION #4
    Friend Shared Function GetDataTable() As clsDtBays

        ' Reads the whole table into a new clsDtBays and returns it; an empty table yields an
        ' empty clsDtBays, never Nothing.
        Dim dtThis As clsDtBays
        Try
            Const strSQL As String = "SELECT [ID], [BayName], [EntityCode] FROM [Bays]"

            Using scConnection As SqlConnection = New SqlConnection(g_strConnectionString)
                scConnection.Open()
                Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                    Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                        ' The table is created inside the adapter's Using but is not itself
                        ' disposed, since ownership passes to the caller.
                        dtThis = New clsDtBays
                        daAdapter.Fill(dtThis)
                    End Using
                End Using
                ' The connection is closed before the table is returned; the table holds its rows
                ' in memory and needs no connection afterwards.
                scConnection.Close()
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetDataTable: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return dtThis

    End Function

    ' SELECT FUNCTION #4 (SORT)
    Friend Shared Function GetDataTableSort( _
            ByVal strOrderBy As String _
        ) As clsDtBays

        ' Reads the whole table, ordered by the caller's sort text. For example, "EntityCode,
        ' BayName DESC" becomes "SELECT [ID], [BayName], [EntityCode] FROM [Bays] ORDER BY
        ' [EntityCode], [BayName] DESC".
        Dim dtThis As clsDtBays
        Try
            ' Validation runs first inside Try. A bad term such as "Name" throws before any
            ' connection opens and reaches the caller as ApplicationException wrapping the
            ' ArgumentException.
            strOrderBy = GetOrderByClause(strOrderBy)
            Const strSQLSansOrderBy As String = "SELECT [ID], [BayName], [EntityCode] FROM [Bays]"
            ' The clause is always appended, so a sort text is required; an empty one fails
            ' validation above.
            Dim strSQL As String = strSQLSansOrderBy & " ORDER BY " & strOrderBy

            Using scConnection As SqlConnection = New SqlConnection(g_strConnectionString)
                scConnection.Open()
                Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                    Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                        dtThis = New clsDtBays
                        daAdapter.Fill(dtThis)
                    End Using
                End Using
                scConnection.Close()
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetDataTable: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return dtThis

    End Function

    ' SELECT FUNCTION #5
    Friend Shared Function GetDataTable( _
            ByVal ParamArray aspParams() As SqlParameter _
        ) As clsDtBays

        ' Returns every row matching all parameters by equality, in whatever order the server
        ' produces; no match gives an empty table. With no parameters it reads the whole table.
        Dim dtThis As clsDtBays
        Try
            Dim strSQL As String
            Dim spThis As SqlParameter
            Dim lstParams As New List(Of String)

            strSQL = "SELECT [ID], [BayName], [EntityCode] FROM [Bays]"
            For Each spThis In aspParams
                If Not spThis.ParameterName.StartsWith("@") Then
                    Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " + spThis.ParameterName)
                Else
                    lstParams.Add("[" + spThis.ParameterName.Trim(CType("@", Char)) + "] = " + spThis.ParameterName)
                End If
            Next
            ' A single @ID parameter gives "... WHERE [ID] = @ID", the same filter as the Guid
            ' overload.
            If lstParams.Count > 0 Then strSQL += " WHERE " + Join(lstParams.ToArray, " AND ")

            Using scConnection As SqlConnection = New SqlConnection(g_strConnectionString)
                scConnection.Open()
                Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                    scCommand.Parameters.AddRange(aspParams)
                    Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                        dtThis = New clsDtBays
                        daAdapter.Fill(dtThis)
                    End Using
                End Using
                scConnection.Close()
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetDataTable: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return dtThis

    End Function

    ' SELECT FUNCTION #5 (SORT)
    Friend Shared Function GetDataTableSort( _
            ByVal strOrderBy As String, _
            ByVal ParamArray aspParams() As SqlParameter _
        ) As clsDtBays

        ' Applies an equality filter plus validated ordering, with the ORDER BY appended after the
        ' optional WHERE. For example, @EntityCode with sort "BayName" gives "... WHERE
        ' [EntityCode] = @EntityCode ORDER BY [BayName]".
        Dim dtThis As clsDtBays
        Try
            ' The sort is validated before any parameter name is examined, so when both are bad,
            ' the sort error is the one reported.
            strOrderBy = GetOrderByClause(strOrderBy)
            Dim strSQL As String
            Dim spThis As SqlParameter
            Dim lstParams As New List(Of String)

            strSQL = "SELECT [ID], [BayName], [EntityCode] FROM [Bays]"
            For Each spThis In aspParams
                If Not spThis.ParameterName.StartsWith("@") Then
                    Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " + spThis.ParameterName)
                Else
                    lstParams.Add("[" + spThis.ParameterName.Trim(CType("@", Char)) + "] = " + spThis.ParameterName)
                End If
            Next
            If lstParams.Count > 0 Then strSQL += " WHERE " + Join(lstParams.ToArray, " AND ")
            ' ORDER BY comes after WHERE in the statement text, so this line must stay after the
            ' filter is appended.
            strSQL += " ORDER BY " + strOrderBy

            Using scConnection As SqlConnection = New SqlConnection(g_strConnectionString)
                scConnection.Open()
                Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                    scCommand.Parameters.AddRange(aspParams)
                    Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                        dtThis = New clsDtBays
                        daAdapter.Fill(dtThis)
                    End Using
                End Using
                scConnection.Close()
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetDataTable: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return dtThis

    End Function

    ' SELECT FUNCTION #5 (LIKE)
    Friend Shared Function GetDataTableLike( _
            ByVal ParamArray aspParams() As SqlParameter _
        ) As clsDtBays

        ' Returns all rows matching the parameters, using LIKE for string values and "=" for the
        ' rest. For example, @BayName = "%North%" returns every bay whose name contains North; no
        ' parameters means the whole table.
        Dim dtThis As clsDtBays
        Try
            Dim strSQL As String
            Dim spThis As SqlParameter
            Dim lstParams As New List(Of String)

            strSQL = "SELECT [ID], [BayName], [EntityCode] FROM [Bays]"
            For Each spThis In aspParams
                If Not spThis.ParameterName.StartsWith("@") Then
                    Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " & spThis.ParameterName)
                Else
                    ' A string value without wildcards still goes through LIKE, which behaves like
                    ' equality for that text apart from trailing-space and escape rules.
                    If TypeOf spThis.Value Is String Then
                        lstParams.Add("[" & spThis.ParameterName.Trim(CType("@", Char)) & "] LIKE " & spThis.ParameterName)
                    Else
                        lstParams.Add("[" & spThis.ParameterName.Trim(CType("@", Char)) & "] = " & spThis.ParameterName)
                    End If
                End If
            Next
            ' Mixed parameters combine with AND; a Guid @ID and a string @BayName give "[ID] = @ID
            ' AND [BayName] LIKE @BayName".
            If lstParams.Count > 0 Then strSQL += " WHERE " & Join(lstParams.ToArray, " AND ")

            Using scConnection As SqlConnection = New SqlConnection(g_strConnectionString)
                scConnection.Open()
                Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                    scCommand.Parameters.AddRange(aspParams)
                    Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                        dtThis = New clsDtBays
                        daAdapter.Fill(dtThis)
                    End Using
                End Using
                scConnection.Close()
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetDataTable: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return dtThis

    End Function

    ' SELECT FUNCTION #5 (LIKE + SORT)
    Friend Shared Function GetDataTableLikeSort( _
            ByVal strOrderBy As String, _
            ByVal ParamArray aspParams() As SqlParameter _
        ) As clsDtBays

        ' Applies the LIKE filter with validated ordering. For example, @BayName = "D%" and sort
        ' "BayName" give "... WHERE [BayName] LIKE @BayName ORDER BY [BayName]".
        Dim dtThis As clsDtBays
        Try
            ' A bad sort term stops the call before any parameter is checked or any connection
            ' opens.
            strOrderBy = GetOrderByClause(strOrderBy)
            Dim strSQL As String
            Dim spThis As SqlParameter
            Dim lstParams As New List(Of String)

            strSQL = "SELECT [ID], [BayName], [EntityCode] FROM [Bays]"
            For Each spThis In aspParams
                If Not spThis.ParameterName.StartsWith("@") Then
                    Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " + spThis.ParameterName)
                Else
                    If TypeOf spThis.Value Is String Then
                        lstParams.Add("[" + spThis.ParameterName.Trim(CType("@", Char)) + "] LIKE " + spThis.ParameterName)
                    Else
                        lstParams.Add("[" + spThis.ParameterName.Trim(CType("@", Char)) + "] = " + spThis.ParameterName)
                    End If
                End If
            Next
            If lstParams.Count > 0 Then strSQL += " WHERE " + Join(lstParams.ToArray, " AND ")
            strSQL += " ORDER BY " + strOrderBy

            Using scConnection As SqlConnection = New SqlConnection(g_strConnectionString)
                scConnection.Open()
                Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                    scCommand.Parameters.AddRange(aspParams)
                    Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                        dtThis = New clsDtBays
                        daAdapter.Fill(dtThis)
                    End Using
                End Using
                scConnection.Close()
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetDataTable: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return dtThis

    End Function

    ' SELECT FUNCTION #6
    Friend Shared Function GetDataTable( _
            ByVal guidID As System.Guid _
        ) As clsDtBays

        ' Returns the rows with the given ID as a table. A missing ID gives an empty table rather
        ' than Nothing, unlike the GetDataRow lookup.
        Dim dtThis As clsDtBays
        Try
            Const strSQL As String = "SELECT [ID], [BayName], [EntityCode] FROM [Bays] WHERE [ID] = @ID"

            Using scConnection As SqlConnection = New SqlConnection(g_strConnectionString)
                scConnection.Open()
                Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                    ' AddWithValue infers the UniqueIdentifier type from the Guid argument.
                    scCommand.Parameters.AddWithValue("@ID", guidID)
                    Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                        dtThis = New clsDtBays
                        daAdapter.Fill(dtThis)
                    End Using
                End Using
                scConnection.Close()
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetDataTable: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return dtThis

    End Function

    ' SELECT FUNCTION #6 (SORT)
    Friend Shared Function GetDataTableSort( _
            ByVal strOrderBy As String, _
            ByVal guidID As System.Guid _
        ) As clsDtBays

        ' Performs the ID lookup with a validated ORDER BY appended after the WHERE; the ordering
        ' applies only among rows sharing that ID.
        Dim dtThis As clsDtBays
        Try
            strOrderBy = GetOrderByClause(strOrderBy)
            Const strSQLSansOrderBy As String = "SELECT [ID], [BayName], [EntityCode] FROM [Bays] WHERE [ID] = @ID"
            ' The constant WHERE text already ends the statement body, so appending " ORDER BY "
            ' here yields valid SQL.
            Dim strSQL As String = strSQLSansOrderBy & " ORDER BY " & strOrderBy

            Using scConnection As SqlConnection = New SqlConnection(g_strConnectionString)
                scConnection.Open()
                Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                    scCommand.Parameters.AddWithValue("@ID", guidID)
                    Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                        dtThis = New clsDtBays
                        daAdapter.Fill(dtThis)
                    End Using
                End Using
                scConnection.Close()
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetDataTable: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return dtThis

    End Function

    ' SELECT FUNCTION #7
    Friend Shared Function GetDataSet() As clsDsBays

        ' Reads the whole table into a new clsDsBays, filling the table named Bays inside it; the
        ' returned object is never Nothing.
        Dim dsThis As clsDsBays
        Try
            Const strSQL As String = "SELECT [ID], [BayName], [EntityCode] FROM [Bays]"

            Using scConnection As SqlConnection = New SqlConnection(g_strConnectionString)
                scConnection.Open()
                Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                    Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                        dsThis = New clsDsBays
                        ' The second argument names the source table. With no table mappings,
                        ' ADO.NET fills the dataset table of that name and adds one if it is
                        ' absent.
                        daAdapter.Fill(dsThis, "Bays")
                    End Using
                End Using
                scConnection.Close()
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetDataSet: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return dsThis

    End Function

    ' SELECT FUNCTION #7 (SORT)
    Friend Shared Function GetDataSetSort( _
            ByVal strOrderBy As String _
        ) As clsDsBays

        ' Fills a clsDsBays with the whole table, ordered by validated sort text. For example, "ID
        ' DESC" gives "... FROM [Bays] ORDER BY [ID] DESC".
        Dim dsThis As clsDsBays
        Try
            ' The sort text is validated before the dataset is created, so a bad term costs no
            ' connection.
            strOrderBy = GetOrderByClause(strOrderBy)
            Const strSQLSansOrderBy As String = "SELECT [ID], [BayName], [EntityCode] FROM [Bays]"
            Dim strSQL As String = strSQLSansOrderBy & " ORDER BY " & strOrderBy

            Using scConnection As SqlConnection = New SqlConnection(g_strConnectionString)
                scConnection.Open()
                Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                    Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                        dsThis = New clsDsBays
                        daAdapter.Fill(dsThis, "Bays")
                    End Using
                End Using
                scConnection.Close()
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetDataSet: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return dsThis

    End Function

    ' SELECT FUNCTION #8
    Friend Shared Function GetDataSet( _
            ByVal ParamArray aspParams() As SqlParameter _
        ) As clsDsBays

        ' Fills a clsDsBays with rows matching every parameter by equality, or with all rows when
        ' no parameters are given. An unmatched filter leaves the Bays table empty rather than
        ' returning Nothing.
        Dim dsThis As clsDsBays
        Try
            Dim strSQL As String
            Dim spThis As SqlParameter
            Dim lstParams As New List(Of String)

            strSQL = "SELECT [ID], [BayName], [EntityCode] FROM [Bays]"
            For Each spThis In aspParams
                If Not spThis.ParameterName.StartsWith("@") Then
                    Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " + spThis.ParameterName)
                Else
                    lstParams.Add("[" + spThis.ParameterName.Trim(CType("@", Char)) + "] = " + spThis.ParameterName)
                End If
            Next
            ' For example, @BayName = "Dock 4" gives "SELECT [ID], [BayName], [EntityCode] FROM
            ' [Bays] WHERE [BayName] = @BayName".
            If lstParams.Count > 0 Then strSQL += " WHERE " + Join(lstParams.ToArray, " AND ")

            Using scConnection As SqlConnection = New SqlConnection(g_strConnectionString)
                scConnection.Open()
                Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                    scCommand.Parameters.AddRange(aspParams)
                    Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                        dsThis = New clsDsBays
                        daAdapter.Fill(dsThis, "Bays")
                    End Using
                End Using
                scConnection.Close()
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetDataSet: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return dsThis

    End Function

    ' SELECT FUNCTION #8 (SORT)
    Friend Shared Function GetDataSetSort( _
            ByVal strOrderBy As String, _
            ByVal ParamArray aspParams() As SqlParameter _
        ) As clsDsBays

        ' Combines the equality filter and the validated sort into a dataset fill. For example,
        ' @EntityCode and "BayName ASC" give "... WHERE [EntityCode] = @EntityCode ORDER BY
        ' [BayName] ASC".
        Dim dsThis As clsDsBays
        Try
            strOrderBy = GetOrderByClause(strOrderBy)
            Dim strSQL As String
            Dim spThis As SqlParameter
            Dim lstParams As New List(Of String)

            strSQL = "SELECT [ID], [BayName], [EntityCode] FROM [Bays]"
            For Each spThis In aspParams
                If Not spThis.ParameterName.StartsWith("@") Then
                    Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " + spThis.ParameterName)
                Else
                    lstParams.Add("[" + spThis.ParameterName.Trim(CType("@", Char)) + "] = " + spThis.ParameterName)
                End If
            Next
            If lstParams.Count > 0 Then strSQL += " WHERE " + Join(lstParams.ToArray, " AND ")
            ' The ordering is applied by the server, so the DataTable's Rows already follow it.
            strSQL += " ORDER BY " + strOrderBy

            Using scConnection As SqlConnection = New SqlConnection(g_strConnectionString)
                scConnection.Open()
                Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                    scCommand.Parameters.AddRange(aspParams)
                    Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                        dsThis = New clsDsBays
                        daAdapter.Fill(dsThis, "Bays")
                    End Using
                End Using
                scConnection.Close()
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetDataSet: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return dsThis

    End Function

    ' SELECT FUNCTION #8 (LIKE)
    Friend Shared Function GetDataSetLike( _
            ByVal ParamArray aspParams() As SqlParameter _
        ) As clsDsBays

        ' Fills a clsDsBays using LIKE for string parameter values and equality for others. For
        ' example, @EntityCode = "E_" matches two-character codes starting with E.
        Dim dsThis As clsDsBays
        Try
            Dim strSQL As String
            Dim spThis As SqlParameter
            Dim lstParams As New List(Of String)

            strSQL = "SELECT [ID], [BayName], [EntityCode] FROM [Bays]"
            For Each spThis In aspParams
                If Not spThis.ParameterName.StartsWith("@") Then
                    Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " & spThis.ParameterName)
                Else
                    ' Only the runtime type of Value decides between LIKE and "="; a Guid @ID
                    ' always gets "=".
                    If TypeOf spThis.Value Is String Then
                        lstParams.Add("[" & spThis.ParameterName.Trim(CType("@", Char)) & "] LIKE " & spThis.ParameterName)
                    Else
                        lstParams.Add("[" & spThis.ParameterName.Trim(CType("@", Char)) & "] = " & spThis.ParameterName)
                    End If
                End If
            Next
            If lstParams.Count > 0 Then strSQL += " WHERE " & Join(lstParams.ToArray, " AND ")

            Using scConnection As SqlConnection = New SqlConnection(g_strConnectionString)
                scConnection.Open()
                Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                    scCommand.Parameters.AddRange(aspParams)
                    Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                        dsThis = New clsDsBays
                        daAdapter.Fill(dsThis, "Bays")
                    End Using
                End Using
                scConnection.Close()
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetDataSet: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return dsThis

    End Function

    ' SELECT FUNCTION #8 (LIKE + SORT)
    Friend Shared Function GetDataSetLikeSort( _
            ByVal strOrderBy As String, _
            ByVal ParamArray aspParams() As SqlParameter _
        ) As clsDsBays

        ' Applies the LIKE filter with a validated ORDER BY into a dataset. For example, @BayName
        ' = "%Yard%" with "EntityCode DESC" gives "... WHERE [BayName] LIKE @BayName ORDER BY
        ' [EntityCode] DESC".
        Dim dsThis As clsDsBays
        Try
            strOrderBy = GetOrderByClause(strOrderBy)
            Dim strSQL As String
            Dim spThis As SqlParameter
            Dim lstParams As New List(Of String)

            strSQL = "SELECT [ID], [BayName], [EntityCode] FROM [Bays]"
            For Each spThis In aspParams
                If Not spThis.ParameterName.StartsWith("@") Then
                    Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " + spThis.ParameterName)
                Else
                    If TypeOf spThis.Value Is String Then
                        lstParams.Add("[" + spThis.ParameterName.Trim(CType("@", Char)) + "] LIKE " + spThis.ParameterName)
                    Else
                        lstParams.Add("[" + spThis.ParameterName.Trim(CType("@", Char)) + "] = " + spThis.ParameterName)
                    End If
                End If
            Next
            If lstParams.Count > 0 Then strSQL += " WHERE " + Join(lstParams.ToArray, " AND ")
            strSQL += " ORDER BY " + strOrderBy

            Using scConnection As SqlConnection = New SqlConnection(g_strConnectionString)
                scConnection.Open()
                Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                    scCommand.Parameters.AddRange(aspParams)
                    Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                        dsThis = New clsDsBays
                        daAdapter.Fill(dsThis, "Bays")
                    End Using
                End Using
                scConnection.Close()
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetDataSet: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return dsThis

    End Function

    ' SELECT FUNCTION #9
    Friend Shared Function GetDataSet( _
            ByVal guidID As System.Guid _
        ) As clsDsBays

        ' Fills a clsDsBays with the rows for one ID; a missing ID leaves the Bays table empty.
        Dim dsThis As clsDsBays
        Try
            Const strSQL As String = "SELECT [ID], [BayName], [EntityCode] FROM [Bays] WHERE [ID] = @ID"

            Using scConnection As SqlConnection = New SqlConnection(g_strConnectionString)
                scConnection.Open()
                Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                    scCommand.Parameters.AddWithValue("@ID", guidID)
                    Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                        dsThis = New clsDsBays
                        daAdapter.Fill(dsThis, "Bays")
                    End Using
                End Using
                scConnection.Close()
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetDataSet: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return dsThis

    End Function

    ' SELECT FUNCTION #9 (SORT)
    Friend Shared Function GetDataSetSort( _
            ByVal strOrderBy As String, _
            ByVal guidID As System.Guid _
        ) As clsDsBays

        ' Fills a dataset from an ID lookup with a validated ORDER BY appended after the WHERE
        ' clause.
        Dim dsThis As clsDsBays
        Try
            strOrderBy = GetOrderByClause(strOrderBy)
            Const strSQLSansOrderBy As String = "SELECT [ID], [BayName], [EntityCode] FROM [Bays] WHERE [ID] = @ID"
            Dim strSQL As String = strSQLSansOrderBy & " ORDER BY " & strOrderBy

            Using scConnection As SqlConnection = New SqlConnection(g_strConnectionString)
                scConnection.Open()
                Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                    scCommand.Parameters.AddWithValue("@ID", guidID)
                    Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                        dsThis = New clsDsBays
                        daAdapter.Fill(dsThis, "Bays")
                    End Using
                End Using
                scConnection.Close()
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetDataSet: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return dsThis

    End Function

    ' SELECT FUNCTION #10
    Friend Shared Function GetRecord( _
            ByVal guidID As System.Guid _
        ) As clsDsBays

        ' Runs the same ID query and dataset fill as GetDataSet(guidID); only the method name in
        ' the error message differs.
        Dim dsThis As clsDsBays
        Try
            Const strSQL As String = "SELECT [ID], [BayName], [EntityCode] FROM [Bays] WHERE [ID] = @ID"

            Using scConnection As SqlConnection = New SqlConnection(g_strConnectionString)
                scConnection.Open()
                Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                    ' AddWithValue infers the UniqueIdentifier type from the Guid argument.
                    scCommand.Parameters.AddWithValue("@ID", guidID)
                    Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                        dsThis = New clsDsBays
                        daAdapter.Fill(dsThis, "Bays")
                    End Using
                End Using
                scConnection.Close()
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetRecord: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return dsThis

    End Function

    ' SELECT FUNCTION #11
    Friend Shared Function GetRecord( _
            ByVal ParamArray aspParams() As SqlParameter _
        ) As clsDsBays

        ' Runs the same query and fill as GetDataSet with equality parameters; errors carry the
        ' GetRecord prefix instead. No parameters reads the whole table.
        Dim dsThis As clsDsBays
        Try
            Dim strSQL As String
            Dim spThis As SqlParameter
            Dim lstParams As New List(Of String)

            strSQL = "SELECT [ID], [BayName], [EntityCode] FROM [Bays]"
            For Each spThis In aspParams
                If Not spThis.ParameterName.StartsWith("@") Then
                    Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " + spThis.ParameterName)
                Else
                    lstParams.Add("[" + spThis.ParameterName.Trim(CType("@", Char)) + "] = " + spThis.ParameterName)
                End If
            Next
            If lstParams.Count > 0 Then strSQL += " WHERE " + Join(lstParams.ToArray, " AND ")

            Using scConnection As SqlConnection = New SqlConnection(g_strConnectionString)
                scConnection.Open()
                Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                    scCommand.Parameters.AddRange(aspParams)
                    Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                        dsThis = New clsDsBays
                        daAdapter.Fill(dsThis, "Bays")
                    End Using
                End Using
                scConnection.Close()
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetRecord: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return dsThis

    End Function

    ' SELECT FUNCTION #11 (LIKE)
    Friend Shared Function GetRecordLike( _
            ByVal ParamArray aspParams() As SqlParameter _
        ) As clsDsBays

        ' Runs the same LIKE-or-equality filter and dataset fill as GetDataSetLike, reporting
        ' errors under the GetRecord name.
        Dim dsThis As clsDsBays
        Try
            Dim strSQL As String
            Dim spThis As SqlParameter
            Dim lstParams As New List(Of String)

            strSQL = "SELECT [ID], [BayName], [EntityCode] FROM [Bays]"
            For Each spThis In aspParams
                If Not spThis.ParameterName.StartsWith("@") Then
                    Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " & spThis.ParameterName)
                Else
                    If TypeOf spThis.Value Is String Then
                        lstParams.Add("[" & spThis.ParameterName.Trim(CType("@", Char)) & "] LIKE " & spThis.ParameterName)
                    Else
                        lstParams.Add("[" & spThis.ParameterName.Trim(CType("@", Char)) & "] = " & spThis.ParameterName)
                    End If
                End If
            Next
            If lstParams.Count > 0 Then strSQL += " WHERE " & Join(lstParams.ToArray, " AND ")

            Using scConnection As SqlConnection = New SqlConnection(g_strConnectionString)
                scConnection.Open()
                Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                    scCommand.Parameters.AddRange(aspParams)
                    Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                        dsThis = New clsDsBays
                        daAdapter.Fill(dsThis, "Bays")
                    End Using
                End Using
                scConnection.Close()
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetRecord: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return dsThis

    End Function


    ' SELECT FUNCTION #1
    Friend Shared Function GetDataRow( _
            ByVal scConnection As SqlConnection _
        ) As clsDrBays

        ' Returns the first row of the whole table, read over the caller's connection, or Nothing
        ' when the table is empty. The connection is left in the state it was in.
        Dim drThis As clsDrBays = Nothing
        Try
            Const strSQL As String = "SELECT [ID], [BayName], [EntityCode] FROM [Bays]"

            ' DataAdapter.Fill opens a closed connection itself and closes it again afterwards.
            ' Unlike the insert, update and delete overloads, these reads therefore also work on a
            ' closed connection.
            Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                    Using dtData As clsDtBays = New clsDtBays
                        daAdapter.Fill(dtData)
                        If dtData.Rows.Count > 0 Then
                            drThis = DirectCast(dtData.Rows(0), clsDrBays)
                        End If
                    End Using
                End Using
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetDataRow: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return drThis

    End Function

    ' SELECT FUNCTION #2
    Friend Shared Function GetDataRow( _
            ByVal scConnection As SqlConnection, _
            ByVal ParamArray aspParams() As SqlParameter _
        ) As clsDrBays

        ' Returns the first row matching every parameter by equality, over the caller's
        ' connection, or Nothing when nothing matches. For example, @ID alone gives "WHERE [ID] =
        ' @ID".
        Dim drThis As clsDrBays = Nothing
        Try
            Dim strSQL As String
            Dim spThis As SqlParameter
            Dim lstParams As New List(Of String)
            strSQL = "SELECT [ID], [BayName], [EntityCode] FROM [Bays]"
            For Each spThis In aspParams
                If Not spThis.ParameterName.StartsWith("@") Then
                    Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " + spThis.ParameterName)
                Else
                    lstParams.Add("[" + spThis.ParameterName.Trim(CType("@", Char)) + "] = " + spThis.ParameterName)
                End If
            Next
            ' With no parameters the WHERE is omitted, and the first row of the whole table comes
            ' back.
            If lstParams.Count > 0 Then strSQL += " WHERE " + Join(lstParams.ToArray, " AND ")

            Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                scCommand.Parameters.AddRange(aspParams)
                Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                    Using dtData As clsDtBays = New clsDtBays
                        daAdapter.Fill(dtData)
                        If dtData.Rows.Count > 0 Then
                            drThis = DirectCast(dtData.Rows(0), clsDrBays)
                        End If
                    End Using
                End Using
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetDataRow: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return drThis

    End Function

    ' SELECT FUNCTION #2 (LIKE)
    Friend Shared Function GetDataRowLike( _
            ByVal scConnection As SqlConnection, _
            ByVal ParamArray aspParams() As SqlParameter _
        ) As clsDrBays

        ' Returns the first row using LIKE for string values and equality otherwise, over the
        ' caller's connection. For example, @BayName = "A%" returns one bay whose name starts with
        ' A, chosen by the server.
        Dim drThis As clsDrBays = Nothing
        Try
            Dim strSQL As String
            Dim spThis As SqlParameter
            Dim lstParams As New List(Of String)
            strSQL = "SELECT [ID], [BayName], [EntityCode] FROM [Bays]"
            For Each spThis In aspParams
                If Not spThis.ParameterName.StartsWith("@") Then
                    Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " & spThis.ParameterName)
                Else
                    If TypeOf spThis.Value Is String Then
                        lstParams.Add("[" & spThis.ParameterName.Trim(CType("@", Char)) & "] LIKE " & spThis.ParameterName)
                    Else
                        lstParams.Add("[" & spThis.ParameterName.Trim(CType("@", Char)) & "] = " & spThis.ParameterName)
                    End If
                End If
            Next
            If lstParams.Count > 0 Then strSQL += " WHERE " & Join(lstParams.ToArray, " AND ")

            Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                scCommand.Parameters.AddRange(aspParams)
                Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                    Using dtData As clsDtBays = New clsDtBays
                        daAdapter.Fill(dtData)
                        If dtData.Rows.Count > 0 Then
                            drThis = DirectCast(dtData.Rows(0), clsDrBays)
                        End If
                    End Using
                End Using
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetDataRow: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return drThis

    End Function

    ' SELECT FUNCTION #3
    Friend Shared Function GetDataRow( _
            ByVal scConnection As SqlConnection, _
            ByVal guidID As System.Guid _
        ) As clsDrBays

        ' Performs the ID lookup over the caller's connection, returning the row or Nothing. The
        ' connection must not have a pending local transaction, since none is attached to the
        ' command.
        Dim drThis As clsDrBays = Nothing
        Try
            Const strSQL As String = "SELECT [ID], [BayName], [EntityCode] FROM [Bays] WHERE [ID] = @ID"

            Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                scCommand.Parameters.AddWithValue("@ID", guidID)
                Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                    Using dtData As clsDtBays = New clsDtBays
                        daAdapter.Fill(dtData)
                        If dtData.Rows.Count > 0 Then
                            drThis = DirectCast(dtData.Rows(0), clsDrBays)
                        End If
                    End Using
                End Using
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetDataRow: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return drThis

    End Function

    ' SELECT FUNCTION #4
    Friend Shared Function GetDataTable( _
            ByVal scConnection As SqlConnection _
        ) As clsDtBays

        ' Reads the whole table into a new clsDtBays over the caller's connection; the result is
        ' empty, not Nothing, when the table has no rows.
        Dim dtThis As clsDtBays
        Try
            Const strSQL As String = "SELECT [ID], [BayName], [EntityCode] FROM [Bays]"

            Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                    dtThis = New clsDtBays
                    daAdapter.Fill(dtThis)
                End Using
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetDataTable: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return dtThis

    End Function

    ' SELECT FUNCTION #4 (SORT)
    Friend Shared Function GetDataTableSort( _
            ByVal strOrderBy As String, _
            ByVal scConnection As SqlConnection _
        ) As clsDtBays

        ' Whole-table read ordered by validated sort text, over the caller's connection. In this
        ' overload the sort text comes first and the connection second, for example
        ' GetDataTableSort("BayName", conn).
        Dim dtThis As clsDtBays
        Try
            ' Validation precedes any use of the connection, so an invalid sort leaves the
            ' connection untouched.
            strOrderBy = GetOrderByClause(strOrderBy)
            Const strSQLSansOrderBy As String = "SELECT [ID], [BayName], [EntityCode] FROM [Bays]"
            Dim strSQL As String = strSQLSansOrderBy & " ORDER BY " & strOrderBy

            Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                    dtThis = New clsDtBays
                    daAdapter.Fill(dtThis)
                End Using
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetDataTable: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return dtThis

    End Function

    ' SELECT FUNCTION #5
    Friend Shared Function GetDataTable( _
            ByVal scConnection As SqlConnection, _
            ByVal ParamArray aspParams() As SqlParameter _
        ) As clsDtBays

        ' Returns all rows matching every parameter by equality, over the caller's connection, in
        ' server order.
        Dim dtThis As clsDtBays
        Try
            Dim strSQL As String
            Dim spThis As SqlParameter
            Dim lstParams As New List(Of String)

            strSQL = "SELECT [ID], [BayName], [EntityCode] FROM [Bays]"
            For Each spThis In aspParams
                If Not spThis.ParameterName.StartsWith("@") Then
                    Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " + spThis.ParameterName)
                Else
                    lstParams.Add("[" + spThis.ParameterName.Trim(CType("@", Char)) + "] = " + spThis.ParameterName)
                End If
            Next
            ' Each added condition narrows the result, for example @BayName and @EntityCode
            ' together require both values to match.
            If lstParams.Count > 0 Then strSQL += " WHERE " + Join(lstParams.ToArray, " AND ")

            Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                scCommand.Parameters.AddRange(aspParams)
                Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                    dtThis = New clsDtBays
                    daAdapter.Fill(dtThis)
                End Using
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetDataTable: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return dtThis

    End Function

    ' SELECT FUNCTION #5 (SORT)
    Friend Shared Function GetDataTableSort( _
            ByVal strOrderBy As String, _
            ByVal scConnection As SqlConnection, _
            ByVal ParamArray aspParams() As SqlParameter _
        ) As clsDtBays

        ' Equality filter plus validated ordering over the caller's connection. For example,
        ' @EntityCode with "BayName DESC" gives "... WHERE [EntityCode] = @EntityCode ORDER BY
        ' [BayName] DESC".
        Dim dtThis As clsDtBays
        Try
            strOrderBy = GetOrderByClause(strOrderBy)
            Dim strSQL As String
            Dim spThis As SqlParameter
            Dim lstParams As New List(Of String)

            strSQL = "SELECT [ID], [BayName], [EntityCode] FROM [Bays]"
            For Each spThis In aspParams
                If Not spThis.ParameterName.StartsWith("@") Then
                    Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " + spThis.ParameterName)
                Else
                    lstParams.Add("[" + spThis.ParameterName.Trim(CType("@", Char)) + "] = " + spThis.ParameterName)
                End If
            Next
            If lstParams.Count > 0 Then strSQL += " WHERE " + Join(lstParams.ToArray, " AND ")
            strSQL += " ORDER BY " + strOrderBy

            Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                scCommand.Parameters.AddRange(aspParams)
                Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                    dtThis = New clsDtBays
                    daAdapter.Fill(dtThis)
                End Using
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetDataTable: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return dtThis

    End Function

    ' SELECT FUNCTION #5 (LIKE)
    Friend Shared Function GetDataTableLike( _
            ByVal scConnection As SqlConnection, _
            ByVal ParamArray aspParams() As SqlParameter _
        ) As clsDtBays

        ' Returns all rows using LIKE for string values and equality otherwise, over the caller's
        ' connection; no parameters reads the whole table.
        Dim dtThis As clsDtBays
        Try
            Dim strSQL As String
            Dim spThis As SqlParameter
            Dim lstParams As New List(Of String)

            strSQL = "SELECT [ID], [BayName], [EntityCode] FROM [Bays]"
            For Each spThis In aspParams
                If Not spThis.ParameterName.StartsWith("@") Then
                    Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " & spThis.ParameterName)
                Else
                    If TypeOf spThis.Value Is String Then
                        lstParams.Add("[" & spThis.ParameterName.Trim(CType("@", Char)) & "] LIKE " & spThis.ParameterName)
                    Else
                        lstParams.Add("[" & spThis.ParameterName.Trim(CType("@", Char)) & "] = " & spThis.ParameterName)
                    End If
                End If
            Next
            If lstParams.Count > 0 Then strSQL += " WHERE " & Join(lstParams.ToArray, " AND ")

            Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                scCommand.Parameters.AddRange(aspParams)
                Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                    dtThis = New clsDtBays
                    daAdapter.Fill(dtThis)
                End Using
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetDataTable: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return dtThis

    End Function

    ' SELECT FUNCTION #5 (LIKE + SORT)
    Friend Shared Function GetDataTableLikeSort( _
            ByVal strOrderBy As String, _
            ByVal scConnection As SqlConnection, _
            ByVal ParamArray aspParams() As SqlParameter _
        ) As clsDtBays

        ' LIKE filter with validated ordering over the caller's connection. Arguments run sort
        ' text, connection, then parameters.
        Dim dtThis As clsDtBays
        Try
            strOrderBy = GetOrderByClause(strOrderBy)
            Dim strSQL As String
            Dim spThis As SqlParameter
            Dim lstParams As New List(Of String)

            strSQL = "SELECT [ID], [BayName], [EntityCode] FROM [Bays]"
            For Each spThis In aspParams
                If Not spThis.ParameterName.StartsWith("@") Then
                    Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " + spThis.ParameterName)
                Else
                    If TypeOf spThis.Value Is String Then
                        lstParams.Add("[" + spThis.ParameterName.Trim(CType("@", Char)) + "] LIKE " + spThis.ParameterName)
                    Else
                        lstParams.Add("[" + spThis.ParameterName.Trim(CType("@", Char)) + "] = " + spThis.ParameterName)
                    End If
                End If
            Next
            If lstParams.Count > 0 Then strSQL += " WHERE " + Join(lstParams.ToArray, " AND ")
            strSQL += " ORDER BY " + strOrderBy

            Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                scCommand.Parameters.AddRange(aspParams)
                Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                    dtThis = New clsDtBays
                    daAdapter.Fill(dtThis)
                End Using
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetDataTable: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return dtThis

    End Function

    ' SELECT FUNCTION #6
    Friend Shared Function GetDataTable( _
            ByVal scConnection As SqlConnection, _
            ByVal guidID As System.Guid _
        ) As clsDtBays

        ' Returns the rows with the given ID as a table over the caller's connection, empty when
        ' the ID is missing.
        Dim dtThis As clsDtBays
        Try
            Const strSQL As String = "SELECT [ID], [BayName], [EntityCode] FROM [Bays] WHERE [ID] = @ID"

            Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                scCommand.Parameters.AddWithValue("@ID", guidID)
                Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                    dtThis = New clsDtBays
                    daAdapter.Fill(dtThis)
                End Using
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetDataTable: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return dtThis

    End Function

    ' SELECT FUNCTION #6 (SORT)
    Friend Shared Function GetDataTableSort( _
            ByVal strOrderBy As String, _
            ByVal scConnection As SqlConnection, _
            ByVal guidID As System.Guid _
        ) As clsDtBays

        ' ID lookup ordered by validated sort text over the caller's connection; the ORDER BY
        ' follows the WHERE on ID.
        Dim dtThis As clsDtBays
        Try
            strOrderBy = GetOrderByClause(strOrderBy)
            Const strSQLSansOrderBy As String = "SELECT [ID], [BayName], [EntityCode] FROM [Bays] WHERE [ID] = @ID"
            Dim strSQL As String = strSQLSansOrderBy & " ORDER BY " & strOrderBy

            Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                scCommand.Parameters.AddWithValue("@ID", guidID)
                Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                    dtThis = New clsDtBays
                    daAdapter.Fill(dtThis)
                End Using
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetDataTable: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return dtThis

    End Function

    ' SELECT FUNCTION #7
    Friend Shared Function GetDataSet( _
            ByVal scConnection As SqlConnection _
        ) As clsDsBays

        ' Fills a new clsDsBays with the whole table over the caller's connection, under the table
        ' name Bays.
        Dim dsThis As clsDsBays
        Try
            Const strSQL As String = "SELECT [ID], [BayName], [EntityCode] FROM [Bays]"

            Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                    dsThis = New clsDsBays
                    daAdapter.Fill(dsThis, "Bays")
                End Using
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetDataSet: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return dsThis

    End Function

    ' SELECT FUNCTION #7 (SORT)
    Friend Shared Function GetDataSetSort( _
            ByVal strOrderBy As String, _
            ByVal scConnection As SqlConnection _
        ) As clsDsBays

        ' Fills a dataset with the whole table in validated sort order over the caller's
        ' connection. For example, "EntityCode" gives "ORDER BY [EntityCode]".
        Dim dsThis As clsDsBays
        Try
            strOrderBy = GetOrderByClause(strOrderBy)
            Const strSQLSansOrderBy As String = "SELECT [ID], [BayName], [EntityCode] FROM [Bays]"
            Dim strSQL As String = strSQLSansOrderBy & " ORDER BY " & strOrderBy

            Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                    dsThis = New clsDsBays
                    daAdapter.Fill(dsThis, "Bays")
                End Using
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetDataSet: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return dsThis

    End Function

    ' SELECT FUNCTION #8
    Friend Shared Function GetDataSet( _
            ByVal scConnection As SqlConnection, _
            ByVal ParamArray aspParams() As SqlParameter _
        ) As clsDsBays

        ' Fills a dataset with rows matching every parameter by equality, over the caller's
        ' connection. A parameter name without '@' is rejected before the command is built.
        Dim dsThis As clsDsBays
        Try
            Dim strSQL As String
            Dim spThis As SqlParameter
            Dim lstParams As New List(Of String)

            strSQL = "SELECT [ID], [BayName], [EntityCode] FROM [Bays]"
            For Each spThis In aspParams
                If Not spThis.ParameterName.StartsWith("@") Then
                    Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " + spThis.ParameterName)
                Else
                    lstParams.Add("[" + spThis.ParameterName.Trim(CType("@", Char)) + "] = " + spThis.ParameterName)
                End If
            Next
            ' The WHERE text and the attached parameters come from the same array, so each
            ' placeholder is matched to its own value.
            If lstParams.Count > 0 Then strSQL += " WHERE " + Join(lstParams.ToArray, " AND ")

            Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                scCommand.Parameters.AddRange(aspParams)
                Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                    dsThis = New clsDsBays
                    daAdapter.Fill(dsThis, "Bays")
                End Using
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetDataSet: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return dsThis

    End Function

    ' SELECT FUNCTION #8 (SORT)
    Friend Shared Function GetDataSetSort( _
            ByVal strOrderBy As String, _
            ByVal scConnection As SqlConnection, _
            ByVal ParamArray aspParams() As SqlParameter _
        ) As clsDsBays

        ' Combines the equality filter and the validated sort into a dataset over the caller's
        ' connection. The sort is checked before the parameter names.
        Dim dsThis As clsDsBays
        Try
            strOrderBy = GetOrderByClause(strOrderBy)
            Dim strSQL As String
            Dim spThis As SqlParameter
            Dim lstParams As New List(Of String)

            strSQL = "SELECT [ID], [BayName], [EntityCode] FROM [Bays]"
            For Each spThis In aspParams
                If Not spThis.ParameterName.StartsWith("@") Then
                    Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " + spThis.ParameterName)
                Else
                    lstParams.Add("[" + spThis.ParameterName.Trim(CType("@", Char)) + "] = " + spThis.ParameterName)
                End If
            Next
            If lstParams.Count > 0 Then strSQL += " WHERE " + Join(lstParams.ToArray, " AND ")
            strSQL += " ORDER BY " + strOrderBy

            Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                scCommand.Parameters.AddRange(aspParams)
                Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                    dsThis = New clsDsBays
                    daAdapter.Fill(dsThis, "Bays")
                End Using
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetDataSet: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return dsThis

    End Function

    ' SELECT FUNCTION #8 (LIKE)
    Friend Shared Function GetDataSetLike( _
            ByVal scConnection As SqlConnection, _
            ByVal ParamArray aspParams() As SqlParameter _
        ) As clsDsBays

        ' Fills a dataset using LIKE for string values and equality for others, over the caller's
        ' connection.
        Dim dsThis As clsDsBays
        Try
            Dim strSQL As String
            Dim spThis As SqlParameter
            Dim lstParams As New List(Of String)

            strSQL = "SELECT [ID], [BayName], [EntityCode] FROM [Bays]"
            For Each spThis In aspParams
                If Not spThis.ParameterName.StartsWith("@") Then
                    Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " & spThis.ParameterName)
                Else
                    If TypeOf spThis.Value Is String Then
                        lstParams.Add("[" & spThis.ParameterName.Trim(CType("@", Char)) & "] LIKE " & spThis.ParameterName)
                    Else
                        lstParams.Add("[" & spThis.ParameterName.Trim(CType("@", Char)) & "] = " & spThis.ParameterName)
                    End If
                End If
            Next
            If lstParams.Count > 0 Then strSQL += " WHERE " & Join(lstParams.ToArray, " AND ")

            Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                scCommand.Parameters.AddRange(aspParams)
                Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                    dsThis = New clsDsBays
                    daAdapter.Fill(dsThis, "Bays")
                End Using
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetDataSet: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return dsThis

    End Function

    ' SELECT FUNCTION #8 (LIKE + SORT)
    Friend Shared Function GetDataSetLikeSort( _
            ByVal strOrderBy As String, _
            ByVal scConnection As SqlConnection, _
            ByVal ParamArray aspParams() As SqlParameter _
        ) As clsDsBays

        ' LIKE filter with validated ordering into a dataset, over the caller's connection. For
        ' example, @BayName = "%Dock%" and "BayName" return matching bays alphabetised.
        Dim dsThis As clsDsBays
        Try
            strOrderBy = GetOrderByClause(strOrderBy)
            Dim strSQL As String
            Dim spThis As SqlParameter
            Dim lstParams As New List(Of String)

            strSQL = "SELECT [ID], [BayName], [EntityCode] FROM [Bays]"
            For Each spThis In aspParams
                If Not spThis.ParameterName.StartsWith("@") Then
                    Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " + spThis.ParameterName)
                Else
                    If TypeOf spThis.Value Is String Then
                        lstParams.Add("[" + spThis.ParameterName.Trim(CType("@", Char)) + "] LIKE " + spThis.ParameterName)
                    Else
                        lstParams.Add("[" + spThis.ParameterName.Trim(CType("@", Char)) + "] = " + spThis.ParameterName)
                    End If
                End If
            Next
            If lstParams.Count > 0 Then strSQL += " WHERE " + Join(lstParams.ToArray, " AND ")
            strSQL += " ORDER BY " + strOrderBy

            Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                scCommand.Parameters.AddRange(aspParams)
                Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                    dsThis = New clsDsBays
                    daAdapter.Fill(dsThis, "Bays")
                End Using
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetDataSet: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return dsThis

    End Function

    ' SELECT FUNCTION #9
    Friend Shared Function GetDataSet( _
            ByVal scConnection As SqlConnection, _
            ByVal guidID As System.Guid _
        ) As clsDsBays

        ' Fills a dataset with the rows for one ID over the caller's connection; a missing ID
        ' leaves the Bays table empty.
        Dim dsThis As clsDsBays
        Try
            Const strSQL As String = "SELECT [ID], [BayName], [EntityCode] FROM [Bays] WHERE [ID] = @ID"

            Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                scCommand.Parameters.AddWithValue("@ID", guidID)
                Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                    dsThis = New clsDsBays
                    daAdapter.Fill(dsThis, "Bays")
                End Using
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetDataSet: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return dsThis

    End Function

    ' SELECT FUNCTION #9 (SORT)
    Friend Shared Function GetDataSetSort( _
            ByVal strOrderBy As String, _
            ByVal scConnection As SqlConnection, _
            ByVal guidID As System.Guid _
        ) As clsDsBays

        ' Fills a dataset from an ID lookup with a validated ORDER BY, over the caller's
        ' connection.
        Dim dsThis As clsDsBays
        Try
            strOrderBy = GetOrderByClause(strOrderBy)
            Const strSQLSansOrderBy As String = "SELECT [ID], [BayName], [EntityCode] FROM [Bays] WHERE [ID] = @ID"
            Dim strSQL As String = strSQLSansOrderBy & " ORDER BY " & strOrderBy

            Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                scCommand.Parameters.AddWithValue("@ID", guidID)
                Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                    dsThis = New clsDsBays
                    daAdapter.Fill(dsThis, "Bays")
                End Using
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetDataSet: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return dsThis

    End Function

    ' SELECT FUNCTION #10
    Friend Shared Function GetRecord( _
            ByVal scConnection As SqlConnection, _
            ByVal guidID As System.Guid _
        ) As clsDsBays

        ' Runs the same ID query and fill as GetDataSet(scConnection, guidID), reporting errors
        ' under the GetRecord name.
        Dim dsThis As clsDsBays
        Try
            Const strSQL As String = "SELECT [ID], [BayName], [EntityCode] FROM [Bays] WHERE [ID] = @ID"

            Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                scCommand.Parameters.AddWithValue("@ID", guidID)
                Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                    dsThis = New clsDsBays
                    daAdapter.Fill(dsThis, "Bays")
                End Using
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetRecord: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return dsThis

    End Function

    ' SELECT FUNCTION #11
    Friend Shared Function GetRecord( _
            ByVal scConnection As SqlConnection, _
            ByVal ParamArray aspParams() As SqlParameter _
        ) As clsDsBays

        ' Runs the same equality-filtered dataset fill as GetDataSet(scConnection, params),
        ' reporting errors under the GetRecord name.
        Dim dsThis As clsDsBays
        Try
            Dim strSQL As String
            Dim spThis As SqlParameter
            Dim lstParams As New List(Of String)

            strSQL = "SELECT [ID], [BayName], [EntityCode] FROM [Bays]"
            For Each spThis In aspParams
                If Not spThis.ParameterName.StartsWith("@") Then
                    Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " + spThis.ParameterName)
                Else
                    lstParams.Add("[" + spThis.ParameterName.Trim(CType("@", Char)) + "] = " + spThis.ParameterName)
                End If
            Next
            If lstParams.Count > 0 Then strSQL += " WHERE " + Join(lstParams.ToArray, " AND ")

            Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                scCommand.Parameters.AddRange(aspParams)
                Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                    dsThis = New clsDsBays
                    daAdapter.Fill(dsThis, "Bays")
                End Using
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetRecord: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return dsThis

    End Function

    ' SELECT FUNCTION #11 (LIKE)
    Friend Shared Function GetRecordLike( _
            ByVal scConnection As SqlConnection, _
            ByVal ParamArray aspParams() As SqlParameter _
        ) As clsDsBays

        ' Runs the same LIKE-or-equality dataset fill as GetDataSetLike(scConnection, params),
        ' reporting errors under the GetRecord name.
        Dim dsThis As clsDsBays
        Try
            Dim strSQL As String
            Dim spThis As SqlParameter
            Dim lstParams As New List(Of String)

            strSQL = "SELECT [ID], [BayName], [EntityCode] FROM [Bays]"
            For Each spThis In aspParams
                If Not spThis.ParameterName.StartsWith("@") Then
                    Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " & spThis.ParameterName)
                Else
                    If TypeOf spThis.Value Is String Then
                        lstParams.Add("[" & spThis.ParameterName.Trim(CType("@", Char)) & "] LIKE " & spThis.ParameterName)
                    Else
                        lstParams.Add("[" & spThis.ParameterName.Trim(CType("@", Char)) & "] = " & spThis.ParameterName)
                    End If
                End If
            Next
            If lstParams.Count > 0 Then strSQL += " WHERE " & Join(lstParams.ToArray, " AND ")

            Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                scCommand.Parameters.AddRange(aspParams)
                Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                    dsThis = New clsDsBays
                    daAdapter.Fill(dsThis, "Bays")
                End Using
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetRecord: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return dsThis

    End Function


    ' SELECT FUNCTION #1
    Friend Shared Function GetDataRow( _
            ByVal scConnection As SqlConnection, _
            ByVal stTransaction As SqlTransaction _
        ) As clsDrBays

        ' Returns the first row of the whole table, read inside the caller's transaction, or
        ' Nothing when empty. Reads in the same transaction also see that transaction's
        ' uncommitted inserts and updates.
        Dim drThis As clsDrBays = Nothing
        Try
            Const strSQL As String = "SELECT [ID], [BayName], [EntityCode] FROM [Bays]"

            ' Enlisting the command is required: while a local transaction is pending on the
            ' connection, SqlClient refuses commands that lack it.
            Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
                Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                    Using dtData As clsDtBays = New clsDtBays
                        daAdapter.Fill(dtData)
                        If dtData.Rows.Count > 0 Then
                            drThis = DirectCast(dtData.Rows(0), clsDrBays)
                        End If
                    End Using
                End Using
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetDataRow: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return drThis

    End Function

    ' SELECT FUNCTION #2
    Friend Shared Function GetDataRow( _
            ByVal scConnection As SqlConnection, _
            ByVal stTransaction As SqlTransaction, _
            ByVal ParamArray aspParams() As SqlParameter _
        ) As clsDrBays

        ' Returns the first row matching every parameter by equality inside the caller's
        ' transaction, or Nothing. A row inserted earlier in the same transaction can already be
        ' found here.
        Dim drThis As clsDrBays = Nothing
        Try
            Dim strSQL As String
            Dim spThis As SqlParameter
            Dim lstParams As New List(Of String)
            strSQL = "SELECT [ID], [BayName], [EntityCode] FROM [Bays]"
            For Each spThis In aspParams
                If Not spThis.ParameterName.StartsWith("@") Then
                    Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " + spThis.ParameterName)
                Else
                    lstParams.Add("[" + spThis.ParameterName.Trim(CType("@", Char)) + "] = " + spThis.ParameterName)
                End If
            Next
            ' For example, @ID alone gives "WHERE [ID] = @ID"; no parameters selects the first row
            ' of the whole table.
            If lstParams.Count > 0 Then strSQL += " WHERE " + Join(lstParams.ToArray, " AND ")

            Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
                scCommand.Parameters.AddRange(aspParams)
                Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                    Using dtData As clsDtBays = New clsDtBays
                        daAdapter.Fill(dtData)
                        If dtData.Rows.Count > 0 Then
                            drThis = DirectCast(dtData.Rows(0), clsDrBays)
                        End If
                    End Using
                End Using
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetDataRow: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return drThis

    End Function

    ' SELECT FUNCTION #2 (LIKE)
    Friend Shared Function GetDataRowLike( _
            ByVal scConnection As SqlConnection, _
            ByVal stTransaction As SqlTransaction, _
            ByVal ParamArray aspParams() As SqlParameter _
        ) As clsDrBays

        ' Returns the first row using LIKE for string values and equality otherwise, inside the
        ' caller's transaction, or Nothing when nothing matches.
        Dim drThis As clsDrBays = Nothing
        Try
            Dim strSQL As String
            Dim spThis As SqlParameter
            Dim lstParams As New List(Of String)
            strSQL = "SELECT [ID], [BayName], [EntityCode] FROM [Bays]"
            For Each spThis In aspParams
                If Not spThis.ParameterName.StartsWith("@") Then
                    Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " & spThis.ParameterName)
                Else
                    If TypeOf spThis.Value Is String Then
                        lstParams.Add("[" & spThis.ParameterName.Trim(CType("@", Char)) & "] LIKE " & spThis.ParameterName)
                    Else
                        lstParams.Add("[" & spThis.ParameterName.Trim(CType("@", Char)) & "] = " & spThis.ParameterName)
                    End If
                End If
            Next
            If lstParams.Count > 0 Then strSQL += " WHERE " & Join(lstParams.ToArray, " AND ")

            Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
                scCommand.Parameters.AddRange(aspParams)
                Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                    Using dtData As clsDtBays = New clsDtBays
                        daAdapter.Fill(dtData)
                        If dtData.Rows.Count > 0 Then
                            drThis = DirectCast(dtData.Rows(0), clsDrBays)
                        End If
                    End Using
                End Using
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetDataRow: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return drThis

    End Function

    ' SELECT FUNCTION #3
    Friend Shared Function GetDataRow( _
            ByVal scConnection As SqlConnection, _
            ByVal stTransaction As SqlTransaction, _
            ByVal guidID As System.Guid _
        ) As clsDrBays

        ' Performs the ID lookup inside the caller's transaction, returning the row or Nothing. A
        ' row deleted earlier in the same transaction is no longer found.
        Dim drThis As clsDrBays = Nothing
        Try
            Const strSQL As String = "SELECT [ID], [BayName], [EntityCode] FROM [Bays] WHERE [ID] = @ID"

            Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
                scCommand.Parameters.AddWithValue("@ID", guidID)
                Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                    Using dtData As clsDtBays = New clsDtBays
                        daAdapter.Fill(dtData)
                        If dtData.Rows.Count > 0 Then
                            drThis = DirectCast(dtData.Rows(0), clsDrBays)
                        End If
                    End Using
                End Using
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetDataRow: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return drThis

    End Function

    ' SELECT FUNCTION #4
    Friend Shared Function GetDataTable( _
            ByVal scConnection As SqlConnection, _
            ByVal stTransaction As SqlTransaction _
        ) As clsDtBays

        ' Reads the whole table into a new clsDtBays inside the caller's transaction; the result
        ' is empty, not Nothing, for an empty table.
        Dim dtThis As clsDtBays
        Try
            Const strSQL As String = "SELECT [ID], [BayName], [EntityCode] FROM [Bays]"

            Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
                Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                    dtThis = New clsDtBays
                    daAdapter.Fill(dtThis)
                End Using
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetDataTable: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return dtThis

    End Function

    ' SELECT FUNCTION #4 (SORT)
    Friend Shared Function GetDataTableSort( _
            ByVal strOrderBy As String, _
            ByVal scConnection As SqlConnection, _
            ByVal stTransaction As SqlTransaction _
        ) As clsDtBays

        ' Whole-table read in validated sort order inside the caller's transaction. Arguments run
        ' sort text, connection, transaction.
        Dim dtThis As clsDtBays
        Try
            ' A bad sort term throws before the command is created; this method does not roll back
            ' the caller's transaction.
            strOrderBy = GetOrderByClause(strOrderBy)
            Const strSQLSansOrderBy As String = "SELECT [ID], [BayName], [EntityCode] FROM [Bays]"
            Dim strSQL As String = strSQLSansOrderBy & " ORDER BY " & strOrderBy

            Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
                Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                    dtThis = New clsDtBays
                    daAdapter.Fill(dtThis)
                End Using
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetDataTable: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return dtThis

    End Function

    ' SELECT FUNCTION #5
    Friend Shared Function GetDataTable( _
            ByVal scConnection As SqlConnection, _
            ByVal stTransaction As SqlTransaction, _
            ByVal ParamArray aspParams() As SqlParameter _
        ) As clsDtBays

        ' Returns all rows matching every parameter by equality, inside the caller's transaction,
        ' in server order.
        Dim dtThis As clsDtBays
        Try
            Dim strSQL As String
            Dim spThis As SqlParameter
            Dim lstParams As New List(Of String)

            strSQL = "SELECT [ID], [BayName], [EntityCode] FROM [Bays]"
            For Each spThis In aspParams
                If Not spThis.ParameterName.StartsWith("@") Then
                    Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " + spThis.ParameterName)
                Else
                    lstParams.Add("[" + spThis.ParameterName.Trim(CType("@", Char)) + "] = " + spThis.ParameterName)
                End If
            Next
            If lstParams.Count > 0 Then strSQL += " WHERE " + Join(lstParams.ToArray, " AND ")

            Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
                scCommand.Parameters.AddRange(aspParams)
                Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                    dtThis = New clsDtBays
                    daAdapter.Fill(dtThis)
                End Using
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetDataTable: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return dtThis

    End Function

    ' SELECT FUNCTION #5 (SORT)
    Friend Shared Function GetDataTableSort( _
            ByVal strOrderBy As String, _
            ByVal scConnection As SqlConnection, _
            ByVal stTransaction As SqlTransaction, _
            ByVal ParamArray aspParams() As SqlParameter _
        ) As clsDtBays

        ' Equality filter with validated ordering inside the caller's transaction. For example,
        ' @EntityCode and "ID" give "... WHERE [EntityCode] = @EntityCode ORDER BY [ID]".
        Dim dtThis As clsDtBays
        Try
            strOrderBy = GetOrderByClause(strOrderBy)
            Dim strSQL As String
            Dim spThis As SqlParameter
            Dim lstParams As New List(Of String)

            strSQL = "SELECT [ID], [BayName], [EntityCode] FROM [Bays]"
            For Each spThis In aspParams
                If Not spThis.ParameterName.StartsWith("@") Then
                    Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " + spThis.ParameterName)
                Else
                    lstParams.Add("[" + spThis.ParameterName.Trim(CType("@", Char)) + "] = " + spThis.ParameterName)
                End If
            Next
            If lstParams.Count > 0 Then strSQL += " WHERE " + Join(lstParams.ToArray, " AND ")
            strSQL += " ORDER BY " + strOrderBy

            Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
                scCommand.Parameters.AddRange(aspParams)
                Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                    dtThis = New clsDtBays
                    daAdapter.Fill(dtThis)
                End Using
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetDataTable: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return dtThis

    End Function

    ' SELECT FUNCTION #5 (LIKE)
    Friend Shared Function GetDataTableLike( _
            ByVal scConnection As SqlConnection, _
            ByVal stTransaction As SqlTransaction, _
            ByVal ParamArray aspParams() As SqlParameter _
        ) As clsDtBays

        ' Returns all rows using LIKE for string values and equality otherwise, inside the
        ' caller's transaction.
        Dim dtThis As clsDtBays
        Try
            Dim strSQL As String
            Dim spThis As SqlParameter
            Dim lstParams As New List(Of String)

            strSQL = "SELECT [ID], [BayName], [EntityCode] FROM [Bays]"
            For Each spThis In aspParams
                If Not spThis.ParameterName.StartsWith("@") Then
                    Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " & spThis.ParameterName)
                Else
                    If TypeOf spThis.Value Is String Then
                        lstParams.Add("[" & spThis.ParameterName.Trim(CType("@", Char)) & "] LIKE " & spThis.ParameterName)
                    Else
                        lstParams.Add("[" & spThis.ParameterName.Trim(CType("@", Char)) & "] = " & spThis.ParameterName)
                    End If
                End If
            Next
            If lstParams.Count > 0 Then strSQL += " WHERE " & Join(lstParams.ToArray, " AND ")

            Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
                scCommand.Parameters.AddRange(aspParams)
                Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                    dtThis = New clsDtBays
                    daAdapter.Fill(dtThis)
                End Using
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetDataTable: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return dtThis

    End Function

    ' SELECT FUNCTION #5 (LIKE + SORT)
    Friend Shared Function GetDataTableLikeSort( _
            ByVal strOrderBy As String, _
            ByVal scConnection As SqlConnection, _
            ByVal stTransaction As SqlTransaction, _
            ByVal ParamArray aspParams() As SqlParameter _
        ) As clsDtBays

        ' LIKE filter with validated ordering inside the caller's transaction. For example,
        ' @BayName = "B%" and "BayName DESC" give "... WHERE [BayName] LIKE @BayName ORDER BY
        ' [BayName] DESC".
        Dim dtThis As clsDtBays
        Try
            strOrderBy = GetOrderByClause(strOrderBy)
            Dim strSQL As String
            Dim spThis As SqlParameter
            Dim lstParams As New List(Of String)

            strSQL = "SELECT [ID], [BayName], [EntityCode] FROM [Bays]"
            For Each spThis In aspParams
                If Not spThis.ParameterName.StartsWith("@") Then
                    Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " + spThis.ParameterName)
                Else
                    If TypeOf spThis.Value Is String Then
                        lstParams.Add("[" + spThis.ParameterName.Trim(CType("@", Char)) + "] LIKE " + spThis.ParameterName)
                    Else
                        lstParams.Add("[" + spThis.ParameterName.Trim(CType("@", Char)) + "] = " + spThis.ParameterName)
                    End If
                End If
            Next
            If lstParams.Count > 0 Then strSQL += " WHERE " + Join(lstParams.ToArray, " AND ")
            strSQL += " ORDER BY " + strOrderBy

            Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
                scCommand.Parameters.AddRange(aspParams)
                Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                    dtThis = New clsDtBays
                    daAdapter.Fill(dtThis)
                End Using
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetDataTable: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return dtThis

    End Function

    ' SELECT FUNCTION #6
    Friend Shared Function GetDataTable( _
            ByVal scConnection As SqlConnection, _
            ByVal stTransaction As SqlTransaction, _
            ByVal guidID As System.Guid _
        ) As clsDtBays

        ' Returns the rows with one ID as a table, inside the caller's transaction; empty when the
        ' ID is missing.
        Dim dtThis As clsDtBays
        Try
            Const strSQL As String = "SELECT [ID], [BayName], [EntityCode] FROM [Bays] WHERE [ID] = @ID"

            Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
                scCommand.Parameters.AddWithValue("@ID", guidID)
                Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                    dtThis = New clsDtBays
                    daAdapter.Fill(dtThis)
                End Using
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetDataTable: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return dtThis

    End Function

    ' SELECT FUNCTION #6 (SORT)
    Friend Shared Function GetDataTableSort( _
            ByVal strOrderBy As String, _
            ByVal scConnection As SqlConnection, _
            ByVal stTransaction As SqlTransaction, _
            ByVal guidID As System.Guid _
        ) As clsDtBays

        ' ID lookup with validated ordering inside the caller's transaction; the ORDER BY follows
        ' the WHERE on ID.
        Dim dtThis As clsDtBays
        Try
            strOrderBy = GetOrderByClause(strOrderBy)
            Const strSQLSansOrderBy As String = "SELECT [ID], [BayName], [EntityCode] FROM [Bays] WHERE [ID] = @ID"
            Dim strSQL As String = strSQLSansOrderBy & " ORDER BY " & strOrderBy

            Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
                scCommand.Parameters.AddWithValue("@ID", guidID)
                Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                    dtThis = New clsDtBays
                    daAdapter.Fill(dtThis)
                End Using
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetDataTable: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return dtThis

    End Function

    ' SELECT FUNCTION #7
    Friend Shared Function GetDataSet( _
            ByVal scConnection As SqlConnection, _
            ByVal stTransaction As SqlTransaction _
        ) As clsDsBays

        ' Fills a new clsDsBays with the whole table inside the caller's transaction, under the
        ' table name Bays.
        Dim dsThis As clsDsBays
        Try
            Const strSQL As String = "SELECT [ID], [BayName], [EntityCode] FROM [Bays]"

            Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
                Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                    dsThis = New clsDsBays
                    daAdapter.Fill(dsThis, "Bays")
                End Using
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetDataSet: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return dsThis

    End Function

    ' SELECT FUNCTION #7 (SORT)
    Friend Shared Function GetDataSetSort( _
            ByVal strOrderBy As String, _
            ByVal scConnection As SqlConnection, _
            ByVal stTransaction As SqlTransaction _
        ) As clsDsBays

        ' Fills a dataset in validated sort order inside the caller's transaction; the sort text
        ' is checked before the command exists.
        Dim dsThis As clsDsBays
        Try
            strOrderBy = GetOrderByClause(strOrderBy)
            Const strSQLSansOrderBy As String = "SELECT [ID], [BayName], [EntityCode] FROM [Bays]"
            Dim strSQL As String = strSQLSansOrderBy & " ORDER BY " & strOrderBy

            Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
                Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                    dsThis = New clsDsBays
                    daAdapter.Fill(dsThis, "Bays")
                End Using
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetDataSet: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return dsThis

    End Function

    ' SELECT FUNCTION #8
    Friend Shared Function GetDataSet( _
            ByVal scConnection As SqlConnection, _
            ByVal stTransaction As SqlTransaction, _
            ByVal ParamArray aspParams() As SqlParameter _
        ) As clsDsBays

        ' Fills a dataset with rows matching every parameter by equality, inside the caller's
        ' transaction.
        Dim dsThis As clsDsBays
        Try
            Dim strSQL As String
            Dim spThis As SqlParameter
            Dim lstParams As New List(Of String)

            strSQL = "SELECT [ID], [BayName], [EntityCode] FROM [Bays]"
            For Each spThis In aspParams
                If Not spThis.ParameterName.StartsWith("@") Then
                    Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " + spThis.ParameterName)
                Else
                    lstParams.Add("[" + spThis.ParameterName.Trim(CType("@", Char)) + "] = " + spThis.ParameterName)
                End If
            Next
            ' With no parameters the statement has no WHERE and the whole table is read.
            If lstParams.Count > 0 Then strSQL += " WHERE " + Join(lstParams.ToArray, " AND ")

            Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
                scCommand.Parameters.AddRange(aspParams)
                Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                    dsThis = New clsDsBays
                    daAdapter.Fill(dsThis, "Bays")
                End Using
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetDataSet: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return dsThis

    End Function

    ' SELECT FUNCTION #8 (SORT)
    Friend Shared Function GetDataSetSort( _
            ByVal strOrderBy As String, _
            ByVal scConnection As SqlConnection, _
            ByVal stTransaction As SqlTransaction, _
            ByVal ParamArray aspParams() As SqlParameter _
        ) As clsDsBays

        ' Combines the equality filter and validated ordering into a dataset inside the caller's
        ' transaction.
        Dim dsThis As clsDsBays
        Try
            strOrderBy = GetOrderByClause(strOrderBy)
            Dim strSQL As String
            Dim spThis As SqlParameter
            Dim lstParams As New List(Of String)

            strSQL = "SELECT [ID], [BayName], [EntityCode] FROM [Bays]"
            For Each spThis In aspParams
                If Not spThis.ParameterName.StartsWith("@") Then
                    Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " + spThis.ParameterName)
                Else
                    lstParams.Add("[" + spThis.ParameterName.Trim(CType("@", Char)) + "] = " + spThis.ParameterName)
                End If
            Next
            If lstParams.Count > 0 Then strSQL += " WHERE " + Join(lstParams.ToArray, " AND ")
            strSQL += " ORDER BY " + strOrderBy

            Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
                scCommand.Parameters.AddRange(aspParams)
                Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                    dsThis = New clsDsBays
                    daAdapter.Fill(dsThis, "Bays")
                End Using
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetDataSet: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return dsThis

    End Function

    ' SELECT FUNCTION #8 (LIKE)
    Friend Shared Function GetDataSetLike( _
            ByVal scConnection As SqlConnection, _
            ByVal stTransaction As SqlTransaction, _
            ByVal ParamArray aspParams() As SqlParameter _
        ) As clsDsBays

        ' Fills a dataset using LIKE for string values and equality for others, inside the
        ' caller's transaction.
        Dim dsThis As clsDsBays
        Try
            Dim strSQL As String
            Dim spThis As SqlParameter
            Dim lstParams As New List(Of String)

            strSQL = "SELECT [ID], [BayName], [EntityCode] FROM [Bays]"
            For Each spThis In aspParams
                If Not spThis.ParameterName.StartsWith("@") Then
                    Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " & spThis.ParameterName)
                Else
                    If TypeOf spThis.Value Is String Then
                        lstParams.Add("[" & spThis.ParameterName.Trim(CType("@", Char)) & "] LIKE " & spThis.ParameterName)
                    Else
                        lstParams.Add("[" & spThis.ParameterName.Trim(CType("@", Char)) & "] = " & spThis.ParameterName)
                    End If
                End If
            Next
            If lstParams.Count > 0 Then strSQL += " WHERE " & Join(lstParams.ToArray, " AND ")

            Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
                scCommand.Parameters.AddRange(aspParams)
                Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                    dsThis = New clsDsBays
                    daAdapter.Fill(dsThis, "Bays")
                End Using
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetDataSet: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return dsThis

    End Function

    ' SELECT FUNCTION #8 (LIKE + SORT)
    Friend Shared Function GetDataSetLikeSort( _
            ByVal strOrderBy As String, _
            ByVal scConnection As SqlConnection, _
            ByVal stTransaction As SqlTransaction, _
            ByVal ParamArray aspParams() As SqlParameter _
        ) As clsDsBays

        ' LIKE filter with validated ordering into a dataset inside the caller's transaction.
        Dim dsThis As clsDsBays
        Try
            strOrderBy = GetOrderByClause(strOrderBy)
            Dim strSQL As String
            Dim spThis As SqlParameter
            Dim lstParams As New List(Of String)

            strSQL = "SELECT [ID], [BayName], [EntityCode] FROM [Bays]"
            For Each spThis In aspParams
                If Not spThis.ParameterName.StartsWith("@") Then
                    Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " + spThis.ParameterName)
                Else
                    If TypeOf spThis.Value Is String Then
                        lstParams.Add("[" + spThis.ParameterName.Trim(CType("@", Char)) + "] LIKE " + spThis.ParameterName)
                    Else
                        lstParams.Add("[" + spThis.ParameterName.Trim(CType("@", Char)) + "] = " + spThis.ParameterName)
                    End If
                End If
            Next
            If lstParams.Count > 0 Then strSQL += " WHERE " + Join(lstParams.ToArray, " AND ")
            strSQL += " ORDER BY " + strOrderBy

            Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
                scCommand.Parameters.AddRange(aspParams)
                Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                    dsThis = New clsDsBays
                    daAdapter.Fill(dsThis, "Bays")
                End Using
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetDataSet: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return dsThis

    End Function

    ' SELECT FUNCTION #9
    Friend Shared Function GetDataSet( _
            ByVal scConnection As SqlConnection, _
            ByVal stTransaction As SqlTransaction, _
            ByVal guidID As System.Guid _
        ) As clsDsBays

        ' Fills a dataset with the rows for one ID inside the caller's transaction; a missing ID
        ' leaves the Bays table empty.
        Dim dsThis As clsDsBays
        Try
            Const strSQL As String = "SELECT [ID], [BayName], [EntityCode] FROM [Bays] WHERE [ID] = @ID"

            Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
                scCommand.Parameters.AddWithValue("@ID", guidID)
                Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                    dsThis = New clsDsBays
                    daAdapter.Fill(dsThis, "Bays")
                End Using
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetDataSet: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return dsThis

    End Function

    ' SELECT FUNCTION #10
    Friend Shared Function GetRecord( _
            ByVal scConnection As SqlConnection, _
            ByVal stTransaction As SqlTransaction, _
            ByVal guidID As System.Guid _
        ) As clsDsBays

        ' Runs the same ID query and fill as the transactional GetDataSet(guidID), reporting
        ' errors under the GetRecord name.
        Dim dsThis As clsDsBays
        Try
            Const strSQL As String = "SELECT [ID], [BayName], [EntityCode] FROM [Bays] WHERE [ID] = @ID"

            Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
                scCommand.Parameters.AddWithValue("@ID", guidID)
                Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                    dsThis = New clsDsBays
                    daAdapter.Fill(dsThis, "Bays")
                End Using
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetRecord: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return dsThis

    End Function

    ' SELECT FUNCTION #11
    Friend Shared Function GetRecord( _
            ByVal scConnection As SqlConnection, _
            ByVal stTransaction As SqlTransaction, _
            ByVal ParamArray aspParams() As SqlParameter _
        ) As clsDsBays

        ' Runs the same equality-filtered dataset fill as the transactional GetDataSet with
        ' parameters, reporting errors under the GetRecord name.
        Dim dsThis As clsDsBays
        Try
            Dim strSQL As String
            Dim spThis As SqlParameter
            Dim lstParams As New List(Of String)

            strSQL = "SELECT [ID], [BayName], [EntityCode] FROM [Bays]"
            For Each spThis In aspParams
                If Not spThis.ParameterName.StartsWith("@") Then
                    Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " + spThis.ParameterName)
                Else
                    lstParams.Add("[" + spThis.ParameterName.Trim(CType("@", Char)) + "] = " + spThis.ParameterName)
                End If
            Next
            If lstParams.Count > 0 Then strSQL += " WHERE " + Join(lstParams.ToArray, " AND ")

            Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
                scCommand.Parameters.AddRange(aspParams)
                Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                    dsThis = New clsDsBays
                    daAdapter.Fill(dsThis, "Bays")
                End Using
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetRecord: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return dsThis

    End Function

    ' SELECT FUNCTION #11 (LIKE)
    Friend Shared Function GetRecordLike( _
            ByVal scConnection As SqlConnection, _
            ByVal stTransaction As SqlTransaction, _
            ByVal ParamArray aspParams() As SqlParameter _
        ) As clsDsBays

        ' Runs the same LIKE-or-equality dataset fill as the transactional GetDataSetLike,
        ' reporting errors under the GetRecord name.
        Dim dsThis As clsDsBays
        Try
            Dim strSQL As String
            Dim spThis As SqlParameter
            Dim lstParams As New List(Of String)

            strSQL = "SELECT [ID], [BayName], [EntityCode] FROM [Bays]"
            For Each spThis In aspParams
                If Not spThis.ParameterName.StartsWith("@") Then
                    Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " & spThis.ParameterName)
                Else
                    If TypeOf spThis.Value Is String Then
                        lstParams.Add("[" & spThis.ParameterName.Trim(CType("@", Char)) & "] LIKE " & spThis.ParameterName)
                    Else
                        lstParams.Add("[" & spThis.ParameterName.Trim(CType("@", Char)) & "] = " & spThis.ParameterName)
                    End If
                End If
            Next
            If lstParams.Count > 0 Then strSQL += " WHERE " & Join(lstParams.ToArray, " AND ")

            Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
                scCommand.Parameters.AddRange(aspParams)
                Using daAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                    dsThis = New clsDsBays
                    daAdapter.Fill(dsThis, "Bays")
                End Using
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.GetRecord: Error retrieving data from table ""Bays"": " & excError.Message, excError)
        End Try

        Return dsThis

    End Function

    ' DELETE FUNCTION #1
    Friend Shared Sub Delete( _
            ByVal guidID As System.Guid _
        )

        ' Removes the rows with the given ID over a private connection; an ID that matches nothing
        ' finishes without error, since the row count is ignored.
        Try
            Const strSQL As String = "DELETE FROM [Bays] WHERE [ID] = @ID"

            Using scConnection As SqlConnection = New SqlConnection(g_strConnectionString)
                scConnection.Open()
                Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                    ' AddWithValue infers the UniqueIdentifier type from the Guid argument.
                    scCommand.Parameters.AddWithValue("@ID", guidID)
                    scCommand.ExecuteNonQuery()
                End Using
                scConnection.Close()
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.Delete: Error deleting data from table ""Bays"": " & excError.Message, excError)
        End Try

    End Sub

    ' DELETE FUNCTION #2
    Friend Shared Sub Delete( _
            ByVal scConnection As SqlConnection, _
            ByVal guidID As System.Guid _
        )

        ' Deletes on the caller's open connection without a transaction; the connection stays
        ' open. A closed connection makes ExecuteNonQuery throw, which returns as
        ' ApplicationException.
        Try
            Const strSQL As String = "DELETE FROM [Bays] WHERE [ID] = @ID"

            Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                scCommand.Parameters.AddWithValue("@ID", guidID)
                scCommand.ExecuteNonQuery()
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.Delete: Error deleting data from table ""Bays"": " & excError.Message, excError)
        End Try

    End Sub

    ' DELETE FUNCTION #3
    Friend Shared Sub Delete( _
            ByVal scConnection As SqlConnection, _
            ByVal stTransaction As SqlTransaction, _
            ByVal guidID As System.Guid _
        )

        ' Deletes inside the caller's transaction; the row disappears for good only when the
        ' caller commits, and a rollback restores it.
        Try
            Const strSQL As String = "DELETE FROM [Bays] WHERE [ID] = @ID"

            Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
                scCommand.Parameters.AddWithValue("@ID", guidID)
                scCommand.ExecuteNonQuery()
            End Using
        Catch excError As System.Threading.ThreadAbortException
            Throw
        Catch excError As System.Exception
            Throw New System.ApplicationException("clsDbBays.Delete: Error deleting data from table ""Bays"": " & excError.Message, excError)
        End Try

    End Sub

    ''' <summary>
    ''' Typed DataTable for Bays rows. The Fill calls in the outer class rely on its column names
    ''' matching their SELECT lists, and GetOrderByClause uses the same columns as its list of
    ''' sortable names.
    ''' </summary>
    Friend Class clsDtBays
        Inherits TypedTableBase(Of clsDrBays)
        ''' <summary>
        ''' Cached column references for the typed row properties. InitClass sets them for a new
        ''' table; InitVars sets them when the columns already exist, after deserialization or
        ''' cloning.
        ''' </summary>
        Private m_dcID As DataColumn
        Private m_dcBayName As DataColumn
        Private m_dcEntityCode As DataColumn

        ''' <summary>
        ''' BeginInit and EndInit bracket column creation, so the table stays in its initializing
        ''' state while InitClass adds the schema.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            Me.TableName = "Bays"
            Me.BeginInit()
            Me.InitClass()
            Me.EndInit()
        End Sub

        ''' <summary>
        ''' Copies table-level settings from an existing DataTable, taking CaseSensitive, Locale and
        ''' Namespace only where they differ from the owning DataSet's. It creates no columns and
        ''' calls neither InitClass nor InitVars, so the column fields stay Nothing. table must
        ''' belong to a DataSet, because table.DataSet is read.
        ''' </summary>
        Friend Sub New(ByVal table As DataTable)
            MyBase.New()
            Me.TableName = table.TableName
            If (table.CaseSensitive <> table.DataSet.CaseSensitive) Then
                Me.CaseSensitive = table.CaseSensitive
            End If
            If (table.Locale.ToString <> table.DataSet.Locale.ToString) Then
                Me.Locale = table.Locale
            End If
            If (table.Namespace <> table.DataSet.Namespace) Then
                Me.Namespace = table.Namespace
            End If
            Me.Prefix = table.Prefix
            Me.MinimumCapacity = table.MinimumCapacity
        End Sub

        ''' <summary>
        ''' Deserialization rebuilds the columns in the base constructor; InitVars then points the
        ''' cached fields at those columns by name.
        ''' </summary>
        Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
            Me.InitVars()
        End Sub

        Public ReadOnly Property IDColumn() As DataColumn
            Get
                Return Me.m_dcID
            End Get
        End Property

        Public ReadOnly Property BayNameColumn() As DataColumn
            Get
                Return Me.m_dcBayName
            End Get
        End Property

        Public ReadOnly Property EntityCodeColumn() As DataColumn
            Get
                Return Me.m_dcEntityCode
            End Get
        End Property

        ''' <summary>
        ''' Mirrors Rows.Count, so the typed table can be counted without going through Rows.
        ''' </summary>
        Public ReadOnly Property Count() As Integer
            Get
                Return Me.Rows.Count
            End Get
        End Property

        ''' <summary>
        ''' The index follows Rows, so an index at or beyond Count throws the row collection's
        ''' IndexOutOfRangeException.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal index As Integer) As clsDrBays
            Get
                Return DirectCast(Me.Rows(index), clsDrBays)
            End Get
        End Property

        ''' <summary>
        ''' These four typed events mirror the DataTable row events and are raised from the On...
        ''' overrides below.
        ''' </summary>
        Public Event BaysRowChanging As BaysRowChangeEventHandler

        Public Event BaysRowChanged As BaysRowChangeEventHandler

        Public Event BaysRowDeleting As BaysRowChangeEventHandler

        Public Event BaysRowDeleted As BaysRowChangeEventHandler

        ''' <summary>
        ''' Rows.Add throws if the row already belongs to a table, so a row taken from another
        ''' clsDtBays must be removed there first or copied.
        ''' </summary>
        Public Overloads Sub AddBaysRow(ByVal row As clsDrBays)
            Me.Rows.Add(row)
        End Sub

        ''' <summary>
        ''' Values are placed by position, so the array must follow the column order created in
        ''' InitClass: ID, then BayName, then EntityCode. Swapping the two strings would store each
        ''' value in the other column.
        ''' </summary>
        Public Overloads Function AddBaysRow(ByVal ID As Guid, ByVal BayName As String, ByVal EntityCode As String) As clsDrBays
            Dim clsDrBaysRow As clsDrBays = DirectCast(Me.NewRow, clsDrBays)
            Dim columnValuesArray() As Object = New Object() {ID, BayName, EntityCode}
            clsDrBaysRow.ItemArray = columnValuesArray
            Me.Rows.Add(clsDrBaysRow)
            Return clsDrBaysRow
        End Function

        ''' <summary>
        ''' MyBase.Clone builds the copy through CreateInstance and copies the schema; InitVars then
        ''' binds the copy's cached column fields to its own columns.
        ''' </summary>
        Public Overrides Function Clone() As DataTable
            Dim cln As clsDtBays = DirectCast(MyBase.Clone, clsDtBays)
            cln.InitVars()
            Return cln
        End Function

        ''' <summary>
        ''' Lets base DataTable operations such as Clone produce a clsDtBays rather than a plain
        ''' DataTable.
        ''' </summary>
        Protected Overrides Function CreateInstance() As DataTable
            Return New clsDtBays
        End Function

        ''' <summary>
        ''' Looks columns up by name, so it works only once ID, BayName and EntityCode exist; a
        ''' missing name leaves the matching field Nothing.
        ''' </summary>
        Friend Sub InitVars()
            Me.m_dcID = MyBase.Columns("ID")
            Me.m_dcBayName = MyBase.Columns("BayName")
            Me.m_dcEntityCode = MyBase.Columns("EntityCode")
        End Sub

        ''' <summary>
        ''' Defines the schema: ID is a Guid column that refuses DBNull, while BayName and
        ''' EntityCode are strings that accept it. This matches the Nothing-to-NULL handling in the
        ''' insert and update methods.
        ''' </summary>
        Private Sub InitClass()
            Me.m_dcID = New DataColumn("ID", GetType(System.Guid), Nothing, System.Data.MappingType.Element)
            Me.m_dcID.AllowDBNull = False
            MyBase.Columns.Add(Me.m_dcID)
            Me.m_dcBayName = New DataColumn("BayName", GetType(System.String), Nothing, System.Data.MappingType.Element)
            Me.m_dcBayName.AllowDBNull = True
            MyBase.Columns.Add(Me.m_dcBayName)
            Me.m_dcEntityCode = New DataColumn("EntityCode", GetType(System.String), Nothing, System.Data.MappingType.Element)
            Me.m_dcEntityCode.AllowDBNull = True
            MyBase.Columns.Add(Me.m_dcEntityCode)
        End Sub

        ''' <summary>
        ''' Creates a detached row through NewRowFromBuilder; it joins Rows only when added with
        ''' AddBaysRow or Rows.Add.
        ''' </summary>
        Public Function NewBaysRow() As clsDrBays
            Return DirectCast(Me.NewRow, clsDrBays)
        End Function

        ''' <summary>
        ''' This override makes every row of this table a clsDrBays, which the DirectCast calls in
        ''' the select methods and in Item depend on.
        ''' </summary>
        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New clsDrBays(builder)
        End Function

        ''' <summary>
        ''' Reports clsDrBays as the row type, consistent with NewRowFromBuilder.
        ''' </summary>
        Protected Overrides Function GetRowType() As System.Type
            Return GetType(clsDrBays)
        End Function

        ''' <summary>
        ''' Calls the base first so ordinary RowChanged handlers run, then raises the typed event.
        ''' The test on the hidden BaysRowChangedEvent field skips building event arguments when no
        ''' typed handler is attached.
        ''' </summary>
        Protected Overrides Sub OnRowChanged(ByVal e As DataRowChangeEventArgs)
            MyBase.OnRowChanged(e)
            If (Not (Me.BaysRowChangedEvent) Is Nothing) Then
                RaiseEvent BaysRowChanged(Me, New clsDtBaysRowChangeEventArgs(DirectCast(e.Row, clsDrBays), e.Action))
            End If
        End Sub

        ''' <summary>
        ''' Same pattern for RowChanging: untyped handlers run first, then the typed BaysRowChanging
        ''' event, only when a typed handler exists.
        ''' </summary>
        Protected Overrides Sub OnRowChanging(ByVal e As DataRowChangeEventArgs)
            MyBase.OnRowChanging(e)
            If (Not (Me.BaysRowChangingEvent) Is Nothing) Then
                RaiseEvent BaysRowChanging(Me, New clsDtBaysRowChangeEventArgs(DirectCast(e.Row, clsDrBays), e.Action))
            End If
        End Sub

        ''' <summary>
        ''' Same pattern for RowDeleted: the typed args carry the row as clsDrBays together with the
        ''' base event's action.
        ''' </summary>
        Protected Overrides Sub OnRowDeleted(ByVal e As DataRowChangeEventArgs)
            MyBase.OnRowDeleted(e)
            If (Not (Me.BaysRowDeletedEvent) Is Nothing) Then
                RaiseEvent BaysRowDeleted(Me, New clsDtBaysRowChangeEventArgs(DirectCast(e.Row, clsDrBays), e.Action))
            End If
        End Sub

        ''' <summary>
        ''' Same pattern for RowDeleting, raised before the deletion completes.
        ''' </summary>
        Protected Overrides Sub OnRowDeleting(ByVal e As DataRowChangeEventArgs)
            MyBase.OnRowDeleting(e)
            If (Not (Me.BaysRowDeletingEvent) Is Nothing) Then
                RaiseEvent BaysRowDeleting(Me, New clsDtBaysRowChangeEventArgs(DirectCast(e.Row, clsDrBays), e.Action))
            End If
        End Sub

        ''' <summary>
        ''' Rows.Remove detaches the row outright instead of marking it Deleted, so the row no
        ''' longer appears among the table's changes.
        ''' </summary>
        Public Sub RemoveBaysRow(ByVal row As clsDrBays)
            Me.Rows.Remove(row)
        End Sub

        ''' <summary>
        ''' Shared signature for the four typed row events, passing the table as sender.
        ''' </summary>
        Public Delegate Sub BaysRowChangeEventHandler(ByVal sender As Object, ByVal e As clsDtBaysRowChangeEventArgs)

    End Class

    ''' <summary>
    ''' Typed row over clsDtBays. It exposes each column as a property and adds null tests and null
    ''' setters for the two nullable string columns.
    ''' </summary>
    Friend Class clsDrBays
        Inherits DataRow
        ''' <summary>
        ''' Cached owning table, so the properties reach the typed column objects without a cast on
        ''' each access.
        ''' </summary>
        Private m_dtBays As clsDtBays

        Friend Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
            ' Rows are built only through the table's NewRowFromBuilder, so Me.Table is a
            ' clsDtBays here and the DirectCast succeeds.
            Me.m_dtBays = DirectCast(Me.Table, clsDtBays)
        End Sub

        Public Property ID() As System.Guid
            Get
                Dim dbNullValue As System.Guid = New Guid
                Dim resultValue As System.Object
                ' Reading through the cached DataColumn avoids a lookup by name on each access.
                resultValue = Me(Me.m_dtBays.IDColumn)
                If (resultValue Is Nothing) Then
                    Return dbNullValue
                Else
                    ' CType unboxes the stored Guid from the ID column, whose type is Guid.
                    Return CType(resultValue, System.Guid)
                End If
            End Get
            Set(ByVal val As System.Guid)
                ' Writing through the typed column lets the DataTable check the value against the
                ' Guid column type.
                Me(Me.m_dtBays.IDColumn) = val
            End Set
        End Property

        Public Property BayName() As String
            Get
                ' Reading a NULL BayName makes the String conversion throw InvalidCastException,
                ' which is rethrown as StrongTypingException; call IsBayNameNull first when NULL
                ' is possible.
                Try
                    Return CType(Me(Me.m_dtBays.BayNameColumn), String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'BayName' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(ByVal val As String)
                ' The value is stored through the typed column; the table's change events fire for
                ' this assignment.
                Me(Me.m_dtBays.BayNameColumn) = val
            End Set
        End Property

        ''' <summary>
        ''' Returns True when BayName holds DBNull, whether loaded as NULL from the database or set
        ''' through SetBayNameNull.
        ''' </summary>
        Public Function IsBayNameNull() As Boolean
            Return Me.IsNull(Me.m_dtBays.BayNameColumn)
        End Function

        ''' <summary>
        ''' Convert.DBNull is the same object as DBNull.Value, so this stores NULL, the only way to
        ''' clear BayName that IsBayNameNull then reports as True.
        ''' </summary>
        Public Sub SetBayNameNull()
            Me(Me.m_dtBays.BayNameColumn) = System.Convert.DBNull
        End Sub

        Public Property EntityCode() As String
            Get
                Try
                    ' Same pattern as BayName: a NULL EntityCode makes the conversion fail, and
                    ' the failure is rethrown as StrongTypingException.
                    Return CType(Me(Me.m_dtBays.EntityCodeColumn), String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'EntityCode' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(ByVal val As String)
                ' Writing through the typed column raises the table's row change events.
                Me(Me.m_dtBays.EntityCodeColumn) = val
            End Set
        End Property

        Public Function IsEntityCodeNull() As Boolean
            ' Returns True when EntityCode holds DBNull; test this before reading the EntityCode
            ' property.
            Return Me.IsNull(Me.m_dtBays.EntityCodeColumn)
        End Function

        Public Sub SetEntityCodeNull()
            ' Stores DBNull in EntityCode; the column allows it, as InitClass set AllowDBNull to
            ' True.
            Me(Me.m_dtBays.EntityCodeColumn) = System.Convert.DBNull
        End Sub

    End Class

    ''' <summary>
    ''' Immutable carrier for the typed row events, holding the row involved and the DataRowAction
    ''' reported by the base event.
    ''' </summary>
    Friend Class clsDtBaysRowChangeEventArgs
        Inherits EventArgs

        ''' <summary>
        ''' Set once in the constructor and exposed read-only, so handlers cannot swap the row or
        ''' action.
        ''' </summary>
        Private eventRow As clsDrBays
        Private eventAction As DataRowAction

        ''' <summary>
        ''' Receives the row already cast to clsDrBays by the raising override.
        ''' </summary>
        Public Sub New(ByVal row As clsDrBays, ByVal action As DataRowAction)
            MyBase.New()
            Me.eventRow = row
            Me.eventAction = action
        End Sub

        Public ReadOnly Property Row() As clsDrBays
            Get
                Return Me.eventRow
            End Get
        End Property

        Public ReadOnly Property Action() As DataRowAction
            Get
                Return Me.eventAction
            End Get
        End Property
    End Class

End Class
