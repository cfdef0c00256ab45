Option Strict Off
Option Explicit On

Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

Partial Friend NotInheritable Class clsDbStores

#Region "Table Operations"

#Region "Insert Record"

    ''' <summary>
    ''' Insert a record into the "Stores" table.
    ''' </summary>
    ''' <param name="strName">Database field: Name</param>
    ''' <param name="strEntityCode">Database field: EntityCode</param>
    ''' <param name="strRivetCode">Database field: RivetCode</param>
    ''' <returns>Generated UniqueIdentifier ID</returns>
    Friend Shared Function Insert( _
                            strName As String, _
                            strEntityCode As String, _
                            strRivetCode As String _
                            ) As Guid
        ' Opens and closes its own connection from g_strConnectionString, so this insert runs
        ' outside any caller transaction.
        Try

            ' The column list and the VALUES list must stay in the same order; @ID is bound
            ' separately from the three text fields.
            Dim strSql As String = _
                "INSERT INTO [Stores] " & _
                "([ID], [Name], [EntityCode], [RivetCode]) " & _
                "VALUES " & _
                "(@ID, @Name, @EntityCode, @RivetCode)"

            ' The ID is generated on the client, so it is known before the insert and can be
            ' returned without reading the row back. NewGuid values are random, not
            ' sequential.
            Dim guidID As Guid = Guid.NewGuid

            ' The Using block disposes the connection even when an exception skips the
            ' explicit Close below.
            Using scConnection As New SqlConnection(g_strConnectionString)
                scConnection.Open()

                Using scCommand As New SqlCommand(strSql, scConnection)

                    ' The type is set explicitly, so the ID is always sent as a
                    ' uniqueidentifier.
                    scCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID

                    ' A parameter whose Value is Nothing counts as not supplied, and the
                    ' server then rejects the statement. Nothing is therefore mapped to DBNull
                    ' and stored as NULL. An empty string is sent as an empty string, not as
                    ' NULL.
                    If strName Is Nothing Then
                        scCommand.Parameters.Add("@Name", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@Name", SqlDbType.NVarChar).Value = strName
                    End If

                    ' Same rule as @Name: Nothing is stored as NULL, and "" is stored as an
                    ' empty string.
                    If strEntityCode Is Nothing Then
                        scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = strEntityCode
                    End If

                    ' Same rule as @Name: Nothing is stored as NULL, and "" is stored as an
                    ' empty string.
                    If strRivetCode Is Nothing Then
                        scCommand.Parameters.Add("@RivetCode", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@RivetCode", SqlDbType.NVarChar).Value = strRivetCode
                    End If

                    ' If this fails, guidID is never returned, so the caller never holds an ID
                    ' for a row that was not written.
                    scCommand.ExecuteNonQuery()

                End Using

                scConnection.Close()
            End Using

            ' The ID is returned only after ExecuteNonQuery has succeeded; every failure ends
            ' in the Catch instead.
            Return guidID

        Catch tex As Threading.ThreadAbortException
            ' Thread aborts pass through unchanged instead of being wrapped as
            ' ApplicationException.
            Throw

        Catch ex As Exception
            ' The method name is prefixed to the message, and the original exception, such as
            ' a SqlException, stays available as InnerException.
            Throw New ApplicationException("clsDbStores.Insert: Error inserting record to table ""Stores"": " & ex.Message, ex)

        End Try

    End Function

    ''' <summary>
    ''' Insert a record into the "Stores" table (Existing UniqueIdentifier ID)
    ''' </summary>
    ''' <param name="guidID">Database field: ID</param>
    ''' <param name="strName">Database field: Name</param>
    ''' <param name="strEntityCode">Database field: EntityCode</param>
    ''' <param name="strRivetCode">Database field: RivetCode</param>
    Friend Shared Sub Insert( _
                    guidID As Guid, _
                    strName As String, _
                    strEntityCode As String, _
                    strRivetCode As String _
                    )
        ' The caller supplies the ID, which lets related rows be prepared under the same key
        ' before this call. Otherwise this behaves like the overload that generates the ID.
        Try

            Dim strSql As String = _
                "INSERT INTO [Stores] " & _
                "([ID], [Name], [EntityCode], [RivetCode]) " & _
                "VALUES " & _
                "(@ID, @Name, @EntityCode, @RivetCode)"

            Using scConnection As New SqlConnection(g_strConnectionString)
                scConnection.Open()

                Using scCommand As New SqlCommand(strSql, scConnection)

                    ' guidID is written exactly as given; this method does not generate or
                    ' check it.
                    scCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID

                    ' Nothing is stored as NULL, because a parameter with Value Nothing counts
                    ' as not supplied.
                    If strName Is Nothing Then
                        scCommand.Parameters.Add("@Name", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@Name", SqlDbType.NVarChar).Value = strName
                    End If

                    If strEntityCode Is Nothing Then
                        scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = strEntityCode
                    End If

                    If strRivetCode Is Nothing Then
                        scCommand.Parameters.Add("@RivetCode", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@RivetCode", SqlDbType.NVarChar).Value = strRivetCode
                    End If

                    ' On failure, the caller-chosen ID is not stored, and the error is wrapped
                    ' below.
                    scCommand.ExecuteNonQuery()

                End Using

                scConnection.Close()
            End Using

        Catch tex As Threading.ThreadAbortException
            ' Thread aborts are rethrown as they are, not wrapped.
            Throw

        Catch ex As Exception
            ' The inner exception carries the server's original error for the caller to
            ' inspect.
            Throw New ApplicationException("clsDbStores.Insert: Error inserting record to table ""Stores"": " & ex.Message, ex)

        End Try

    End Sub

    ''' <summary>
    ''' Insert a record into the "Stores" table.
    ''' </summary>
    ''' <param name="scConnection">Existing SqlConnection</param>
    ''' <param name="strName">Database field: Name</param>
    ''' <param name="strEntityCode">Database field: EntityCode</param>
    ''' <param name="strRivetCode">Database field: RivetCode</param>
    ''' <returns>Generated UniqueIdentifier ID</returns>
    Friend Shared Function Insert( _
                            scConnection As SqlConnection, _
                            strName As String, _
                            strEntityCode As String, _
                            strRivetCode As String _
                            ) As Guid
        ' Runs on the caller's open connection without a transaction, and returns the ID
        ' generated here.
        Try

            Dim strSql As String = _
                "INSERT INTO [Stores] " & _
                "([ID], [Name], [EntityCode], [RivetCode]) " & _
                "VALUES " & _
                "(@ID, @Name, @EntityCode, @RivetCode)"

            ' The ID is generated before the command is built so that it can be bound and
            ' later returned.
            Dim guidID As Guid = Guid.NewGuid

            ' scConnection must already be open, because ExecuteNonQuery throws on a closed
            ' connection. This method neither opens nor closes it, so the caller owns the
            ' connection's lifetime. This overload cannot be used while the connection has a
            ' pending transaction; use the overload that takes stTransaction instead.
            Using scCommand As New SqlCommand(strSql, scConnection)

                scCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID

                ' Nothing is stored as NULL; an empty string is stored as an empty string.
                If strName Is Nothing Then
                    scCommand.Parameters.Add("@Name", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@Name", SqlDbType.NVarChar).Value = strName
                End If

                If strEntityCode Is Nothing Then
                    scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = strEntityCode
                End If

                If strRivetCode Is Nothing Then
                    scCommand.Parameters.Add("@RivetCode", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@RivetCode", SqlDbType.NVarChar).Value = strRivetCode
                End If

                ' Throws if scConnection is closed or has a pending transaction, and the Catch
                ' wraps the error.
                scCommand.ExecuteNonQuery()

            End Using

            ' Reached only after a successful insert.
            Return guidID

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.Insert: Error inserting record to table ""Stores"": " & ex.Message, ex)

        End Try

    End Function

    ''' <summary>
    ''' Insert a record into the "Stores" table (Existing UniqueIdentifier ID).
    ''' </summary>
    ''' <param name="scConnection">Existing SqlConnection</param>
    ''' <param name="guidID">Database field: ID</param>
    ''' <param name="strName">Database field: Name</param>
    ''' <param name="strEntityCode">Database field: EntityCode</param>
    ''' <param name="strRivetCode">Database field: RivetCode</param>
    Friend Shared Sub Insert( _
                    scConnection As SqlConnection, _
                    guidID As Guid, _
                    strName As String, _
                    strEntityCode As String, _
                    strRivetCode As String _
                    )
        ' Runs on the caller's open connection with a caller-supplied ID, and must not be used
        ' while that connection has a pending transaction.
        Try

            Dim strSql As String = _
                "INSERT INTO [Stores] " & _
                "([ID], [Name], [EntityCode], [RivetCode]) " & _
                "VALUES " & _
                "(@ID, @Name, @EntityCode, @RivetCode)"

            ' The command is disposed here, but scConnection is left open for the caller.
            Using scCommand As New SqlCommand(strSql, scConnection)

                scCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID

                ' Nothing becomes NULL, because a parameter with Value Nothing would count as
                ' not supplied.
                If strName Is Nothing Then
                    scCommand.Parameters.Add("@Name", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@Name", SqlDbType.NVarChar).Value = strName
                End If

                If strEntityCode Is Nothing Then
                    scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = strEntityCode
                End If

                If strRivetCode Is Nothing Then
                    scCommand.Parameters.Add("@RivetCode", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@RivetCode", SqlDbType.NVarChar).Value = strRivetCode
                End If

                ' A closed connection makes this throw, and the Catch then wraps the error.
                scCommand.ExecuteNonQuery()

            End Using

        Catch tex As Threading.ThreadAbortException
            ' Thread aborts are not wrapped.
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.Insert: Error inserting record to table ""Stores"": " & ex.Message, ex)

        End Try

    End Sub

    ''' <summary>
    ''' Insert a record into the "Stores" table.
    ''' </summary>
    ''' <param name="scConnection">Existing SqlConnection</param>
    ''' <param name="stTransaction">Existing SqlTransaction</param>
    ''' <param name="strName">Database field: Name</param>
    ''' <param name="strEntityCode">Database field: EntityCode</param>
    ''' <param name="strRivetCode">Database field: RivetCode</param>
    ''' <returns>Generated UniqueIdentifier ID</returns>
    Friend Shared Function Insert( _
                            scConnection As SqlConnection, _
                            stTransaction As SqlTransaction, _
                            strName As String, _
                            strEntityCode As String, _
                            strRivetCode As String _
                            ) As Guid
        ' Runs inside the caller's transaction, so the row becomes permanent only when the
        ' caller commits, and a rollback removes it.
        Try

            Dim strSql As String = _
                "INSERT INTO [Stores] " & _
                "([ID], [Name], [EntityCode], [RivetCode]) " & _
                "VALUES " & _
                "(@ID, @Name, @EntityCode, @RivetCode)"

            ' The ID is returned even though the caller may later roll back; after a rollback,
            ' the ID refers to no row.
            Dim guidID As Guid = Guid.NewGuid

            ' SqlClient refuses to run a command on a connection that has a pending local
            ' transaction unless the command carries that transaction. stTransaction must
            ' therefore be the transaction begun on scConnection, and the insert commits or
            ' rolls back with it.
            Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)

                scCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID

                ' Nothing is stored as NULL; an empty string stays an empty string.
                If strName Is Nothing Then
                    scCommand.Parameters.Add("@Name", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@Name", SqlDbType.NVarChar).Value = strName
                End If

                If strEntityCode Is Nothing Then
                    scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = strEntityCode
                End If

                If strRivetCode Is Nothing Then
                    scCommand.Parameters.Add("@RivetCode", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@RivetCode", SqlDbType.NVarChar).Value = strRivetCode
                End If

                ' The caller's transaction stays open after this, whether it succeeds or
                ' fails. Deciding whether to commit or roll back is left to the caller.
                scCommand.ExecuteNonQuery()

            End Using

            ' Reached only after the insert succeeded inside the transaction.
            Return guidID

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.Insert: Error inserting record to table ""Stores"": " & ex.Message, ex)

        End Try

    End Function

    ''' <summary>
    ''' Insert a record into the "Stores" table (Existing UniqueIdentifier ID).
    ''' </summary>
    ''' <param name="scConnection">Existing SqlConnection</param>
    ''' <param name="stTransaction">Existing SqlTransaction</param>
    ''' <param name="guidID">Database field: ID</param>
    ''' <param name="strName">Database field: Name</param>
    ''' <param name="strEntityCode">Database field: EntityCode</param>
    ''' <param name="strRivetCode">Database field: RivetCode</param>
    Friend Shared Sub Insert( _
                        scConnection As SqlConnection, _
                        stTransaction As SqlTransaction, _
                        guidID As Guid, _
                        strName As String, _
                        strEntityCode As String, _
                        strRivetCode As String _
                        )
        ' Runs inside the caller's transaction with a caller-supplied ID, and persists only if
        ' the caller commits.
        Try

            Dim strSql As String = _
                "INSERT INTO [Stores] " & _
                "([ID], [Name], [EntityCode], [RivetCode]) " & _
                "VALUES " & _
                "(@ID, @Name, @EntityCode, @RivetCode)"

            ' The transaction passed here must belong to scConnection; SqlClient rejects a
            ' command whose transaction is from another connection.
            Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)

                scCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID

                ' Nothing maps to DBNull so that the statement does not fail for a parameter
                ' that was not supplied.
                If strName Is Nothing Then
                    scCommand.Parameters.Add("@Name", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@Name", SqlDbType.NVarChar).Value = strName
                End If

                If strEntityCode Is Nothing Then
                    scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = strEntityCode
                End If

                If strRivetCode Is Nothing Then
                    scCommand.Parameters.Add("@RivetCode", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@RivetCode", SqlDbType.NVarChar).Value = strRivetCode
                End If

                ' A failure leaves the transaction for the caller to roll back; nothing here
                ' ends it.
                scCommand.ExecuteNonQuery()

            End Using

        Catch tex As Threading.ThreadAbortException
            ' Thread aborts are not wrapped.
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.Insert: Error inserting record to table ""Stores"": " & ex.Message, ex)

        End Try

    End Sub

#End Region

#Region "Update Record"
    ''' <summary>
    ''' Update a record in the "Stores" table.
    ''' </summary>
    ''' <param name="strName">Database field: Name</param>
    ''' <param name="strEntityCode">Database field: EntityCode</param>
    ''' <param name="strRivetCode">Database field: RivetCode</param>
    ''' <param name="guidID">Database field: ID</param>
    Friend Shared Sub Update( _
                guidID As Guid, _
                strName As String, _
                strEntityCode As String, _
                strRivetCode As String _
                )
        ' Opens its own connection and writes all three text fields in one statement.
        Try
            ' All three fields are written every time, and a Nothing argument stores NULL. To
            ' change one field, pass the current values of the other two. A guidID that
            ' matches no row changes nothing and raises no error.
            Dim strSql As String = _
                "UPDATE [Stores] SET " & _
                "[Name] = @Name, [EntityCode] = @EntityCode, [RivetCode] = @RivetCode " & _
                "WHERE [ID] = @ID"

            ' The Using block disposes the connection even when an error skips Close.
            Using scConnection As New SqlConnection(g_strConnectionString)
                scConnection.Open()

                Using scCommand As New SqlCommand(strSql, scConnection)

                    scCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID

                    ' Nothing clears the field to NULL; it does not mean "leave the field
                    ' unchanged".
                    If strName Is Nothing Then
                        scCommand.Parameters.Add("@Name", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@Name", SqlDbType.NVarChar).Value = strName
                    End If

                    If strEntityCode Is Nothing Then
                        scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = strEntityCode
                    End If

                    If strRivetCode Is Nothing Then
                        scCommand.Parameters.Add("@RivetCode", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@RivetCode", SqlDbType.NVarChar).Value = strRivetCode
                    End If

                    ' The count of affected rows is not read, so zero affected rows passes
                    ' silently.
                    scCommand.ExecuteNonQuery()

                End Using

                scConnection.Close()
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            ' The message is prefixed with the method name, and the original error stays
            ' available as InnerException.
            Throw New ApplicationException("clsDbStores.Update: Error updating record in table ""Stores"": " & ex.Message, ex)

        End Try
    End Sub

    ''' <summary>
    ''' Update a record in the "Stores" table.
    ''' </summary>
    ''' <param name="guidID">Specifies the "Stores" record to update</param>
    ''' <param name="aspParams">Array of one or more SqlParameters used to update the record - parameter names should match database field names</param>
    Friend Shared Sub Update( _
                guidID As Guid, _
                ParamArray aspParams As SqlParameter() _
                )
        ' Updates only the columns named by aspParams and leaves the other fields as they are.
        Try
            ' Collects one "[Column] = @Column" pair for each parameter.
            Dim alsSet As New List(Of String)
            For Each spParam As SqlParameter In aspParams
                ' This check runs inside Try, so its error is wrapped again. The caller sees
                ' "clsDbStores.Update: Error updating record in table "Stores": Parameter name
                ' missing leading '@'. ..."
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                Else
                    ' The column name is taken from the parameter name: "@EntityCode" gives
                    ' "[EntityCode] = @EntityCode". The parameter name must therefore match a
                    ' Stores column exactly.
                    alsSet.Add("[" & spParam.ParameterName.TrimStart("@") & "] = " & spParam.ParameterName)
                End If
            Next
            ' With two parameters, the statement becomes "UPDATE [Stores] SET [Name] = @Name,
            ' [RivetCode] = @RivetCode WHERE [ID] = @ID". With none, the SET list is empty,
            ' and the server rejects the statement.
            Dim strSql As String = "UPDATE [Stores] SET " & String.Join(", ", alsSet.ToArray) & " WHERE [ID] = @ID"

            Using scConnection As New SqlConnection(g_strConnectionString)
                scConnection.Open()

                Using scCommand As New SqlCommand(strSql, scConnection)

                    ' The record key is always bound as @ID, separately from aspParams, which
                    ' only feed the SET list.
                    scCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID
                    ' The caller's SqlParameter objects are attached to this command's
                    ' collection. An instance that already belongs to another command's
                    ' collection is rejected, so each call needs fresh parameter objects. A
                    ' parameter whose Value is Nothing counts as not supplied; to write NULL,
                    ' the caller must set DBNull.Value.
                    scCommand.Parameters.AddRange(aspParams)

                    ' A guidID that matches no row changes nothing, and no error is raised.
                    scCommand.ExecuteNonQuery()

                End Using

                scConnection.Close()
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            ' Errors from the '@' check and from the server both arrive here and are wrapped
            ' the same way.
            Throw New ApplicationException("clsDbStores.Update: Error updating record in table ""Stores"": " & ex.Message, ex)

        End Try
    End Sub

    ''' <summary>
    ''' Update a record in the "Stores" table.
    ''' </summary>
    ''' <param name="scConnection">Existing SqlConnection</param>
    ''' <param name="guidID">Specifies the "Stores" record to update</param>
    ''' <param name="strName">Database field: Name</param>
    ''' <param name="strEntityCode">Database field: EntityCode</param>
    ''' <param name="strRivetCode">Database field: RivetCode</param>
    Friend Shared Sub Update( _
                        scConnection As SqlConnection, _
                        guidID As Guid, _
                        strName As String, _
                        strEntityCode As String, _
                        strRivetCode As String _
                        )
        ' Same full-row update as the overload without a connection, but runs on the caller's
        ' open connection and does not close it.
        Try
            Dim strSql As String = _
                "UPDATE [Stores] SET " & _
                "[Name] = @Name, [EntityCode] = @EntityCode, [RivetCode] = @RivetCode " & _
                "WHERE [ID] = @ID"

            ' Throws if scConnection is closed or has a pending transaction.
            Using scCommand As New SqlCommand(strSql, scConnection)

                scCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID

                ' Nothing stores NULL; it does not leave the field as it was.
                If strName Is Nothing Then
                    scCommand.Parameters.Add("@Name", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@Name", SqlDbType.NVarChar).Value = strName
                End If

                If strEntityCode Is Nothing Then
                    scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = strEntityCode
                End If

                If strRivetCode Is Nothing Then
                    scCommand.Parameters.Add("@RivetCode", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@RivetCode", SqlDbType.NVarChar).Value = strRivetCode
                End If

                ' The count of affected rows is ignored, so an unknown guidID passes silently.
                scCommand.ExecuteNonQuery()

            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.Update: Error updating record in table ""Stores"": " & ex.Message, ex)

        End Try
    End Sub

    ''' <summary>
    ''' Update a record in the "Stores" table.
    ''' </summary>
    ''' <param name="scConnection">Existing SqlConnection</param>
    ''' <param name="guidID">Specifies the "Stores" record to update</param>
    ''' <param name="aspParams">Array of one or more SqlParameters used to update the record - parameter names should match database field names</param>
    Friend Shared Sub Update( _
                        scConnection As SqlConnection, _
                        guidID As Guid, _
                        ParamArray aspParams As SqlParameter() _
                        )
        ' Partial update on the caller's open connection; only the columns named in aspParams
        ' change.
        Try

            Dim alsSet As New List(Of String)
            ' Every name must start with '@'. The rest of the name, after '@' is removed,
            ' becomes the column name in the SET list.
            For Each spParam As SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                Else
                    alsSet.Add("[" & spParam.ParameterName.TrimStart("@") & "] = " & spParam.ParameterName)
                End If
            Next
            ' An empty aspParams produces "SET  WHERE", which the server rejects when the
            ' command runs.
            Dim strSql As String = "UPDATE [Stores] SET " & String.Join(", ", alsSet.ToArray) & " WHERE [ID] = @ID"

            Using scCommand As New SqlCommand(strSql, scConnection)

                ' The key is bound as @ID, apart from the SET parameters.
                scCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID
                ' These parameter objects become part of this command's collection; pass new
                ' instances on every call.
                scCommand.Parameters.AddRange(aspParams)

                scCommand.ExecuteNonQuery()

            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.Update: Error updating record in table ""Stores"": " & ex.Message, ex)

        End Try
    End Sub

    ''' <summary>
    ''' Update a record in the "Stores" table.
    ''' </summary>
    ''' <param name="scConnection">Existing SqlConnection</param>
    ''' <param name="stTransaction">Existing SqlTransaction</param>
    ''' <param name="guidID">Specifies the "Stores" record to update</param>
    ''' <param name="strName">Database field: Name</param>
    ''' <param name="strEntityCode">Database field: EntityCode</param>
    ''' <param name="strRivetCode">Database field: RivetCode</param>
    Friend Shared Sub Update( _
                        scConnection As SqlConnection, _
                        stTransaction As SqlTransaction, _
                        guidID As Guid, _
                        strName As String, _
                        strEntityCode As String, _
                        strRivetCode As String _
                        )
        ' Full-row update inside the caller's transaction; it becomes permanent only on
        ' commit.
        Try
            Dim strSql As String = _
                "UPDATE [Stores] SET " & _
                "[Name] = @Name, [EntityCode] = @EntityCode, [RivetCode] = @RivetCode " & _
                "WHERE [ID] = @ID"

            ' stTransaction must be the pending transaction of scConnection, or SqlClient
            ' refuses to run the command.
            Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)

                scCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID

                ' Nothing writes NULL into the field.
                If strName Is Nothing Then
                    scCommand.Parameters.Add("@Name", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@Name", SqlDbType.NVarChar).Value = strName
                End If

                If strEntityCode Is Nothing Then
                    scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = strEntityCode
                End If

                If strRivetCode Is Nothing Then
                    scCommand.Parameters.Add("@RivetCode", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@RivetCode", SqlDbType.NVarChar).Value = strRivetCode
                End If

                ' A failure leaves the transaction open for the caller to roll back.
                scCommand.ExecuteNonQuery()

            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.Update: Error updating record in table ""Stores"": " & ex.Message, ex)

        End Try
    End Sub

    ''' <summary>
    ''' Update a record in the "Stores" table.
    ''' </summary>
    ''' <param name="scConnection">Existing SqlConnection</param>
    ''' <param name="stTransaction">Existing SqlTransaction</param>
    ''' <param name="guidID">Specifies the "Stores" record to update</param>
    ''' <param name="aspParams">Array of one or more SqlParameters used to update the record - parameter names should match database field names</param>
    Friend Shared Sub Update( _
                        scConnection As SqlConnection, _
                        stTransaction As SqlTransaction, _
                        guidID As Guid, _
                        ParamArray aspParams As SqlParameter() _
                        )
        ' Partial update inside the caller's transaction; only the columns named in aspParams
        ' change.
        Try
            Dim alsSet As New List(Of String)
            For Each spParam As SqlParameter In aspParams
                ' The rejection happens before any SQL is sent, and it is wrapped by the Catch
                ' below.
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                Else
                    ' "@Name" gives "[Name] = @Name"; several parameters are joined with
                    ' commas.
                    alsSet.Add("[" & spParam.ParameterName.TrimStart("@") & "] = " & spParam.ParameterName)
                End If
            Next
            ' With no parameters, the SET list is empty, and the server rejects the statement.
            Dim strSql As String = "UPDATE [Stores] SET " & String.Join(", ", alsSet.ToArray) & " WHERE [ID] = @ID"

            Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)

                scCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID
                ' Values of Nothing count as not supplied; use DBNull.Value to write NULL.
                scCommand.Parameters.AddRange(aspParams)

                scCommand.ExecuteNonQuery()

            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.Update: Error updating record in table ""Stores"": " & ex.Message, ex)

        End Try
    End Sub

#End Region

#Region "Select Record(s)"

    ''' <summary>
    ''' Get a populated clsDrStores object for a record in the "Stores" table.
    ''' </summary>
    ''' <returns>Populated clsDrStores object or Nothing if no record found</returns>
    Friend Shared Function GetDataRow() As clsDrStores
        ' drStores starts as Nothing, so an empty Stores table returns Nothing instead of
        ' throwing.
        Dim drStores As clsDrStores = Nothing
        Try

            ' There is no WHERE or ORDER BY, so the whole table is fetched and whichever row
            ' the server returns first is kept.
            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores]"

            Using scConnection As New SqlConnection(g_strConnectionString)
                scConnection.Open()

                Using scCommand As New SqlCommand(strSql, scConnection)

                    Using sdaAdapter As New SqlDataAdapter(scCommand)

                        ' Using disposes the table, but the returned row keeps its own
                        ' reference to it in m_dtStores, which its column properties use.
                        Using dtStores As New clsDtStores
                            sdaAdapter.Fill(dtStores)

                            ' Only the first row is kept, and any further rows are dropped.
                            If dtStores.Rows.Count > 0 Then drStores = CType(dtStores.Rows(0), clsDrStores)

                        End Using

                    End Using
                End Using

                scConnection.Close()
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            ' The method name is prefixed to the message, and the original error stays
            ' available as InnerException.
            Throw New ApplicationException("clsDbStores.GetDataRow: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return drStores
    End Function

    ''' <summary>
    ''' Get a populated clsDrStores object for a record in the "Stores" table.
    ''' </summary>
    ''' <param name="aspParams">Array of one or more SqlParameters used for record selection - parameter names should match database field names</param>
    ''' <returns>Populated clsDrStores object or Nothing if no record found</returns>
    Friend Shared Function GetDataRow( _
                      ParamArray aspParams As SqlParameter() _
                      ) As clsDrStores
        ' Filters by exact match on each named column and returns the first matching row, or
        ' Nothing.
        Dim drStores As clsDrStores = Nothing
        Try
            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores]"

            Dim alsWhere As New List(Of String)
            For Each spParam As SqlParameter In aspParams
                ' This check runs inside Try, so a name without '@' reaches the caller wrapped
                ' under GetDataRow.
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                Else
                    ' Trim removes '@' from both ends of the name to get the column. Two
                    ' parameters give "WHERE [Name] = @Name AND [RivetCode] = @RivetCode".
                    alsWhere.Add("[" & spParam.ParameterName.Trim("@") & "] = " & spParam.ParameterName)
                End If
            Next
            ' With no parameters, no WHERE clause is added, and the method behaves like
            ' GetDataRow() on the whole table.
            If alsWhere.Count > 0 Then strSql &= " WHERE " & Join(alsWhere.ToArray, " AND ")

            Using scConnection As New SqlConnection(g_strConnectionString)
                scConnection.Open()

                Using scCommand As New SqlCommand(strSql, scConnection)

                    ' A parameter whose value is DBNull produces "[Col] = @Col", which under
                    ' default ANSI_NULLS matches no row, so NULL fields cannot be found this
                    ' way. Each parameter object must be new to this command.
                    scCommand.Parameters.AddRange(aspParams)

                    Using sdaAdapter As New SqlDataAdapter(scCommand)

                        Using dtStores As New clsDtStores()
                            sdaAdapter.Fill(dtStores)

                            ' When several rows match, which one comes first is not defined,
                            ' because there is no ORDER BY.
                            If dtStores.Rows.Count > 0 Then drStores = CType(dtStores.Rows(0), clsDrStores)

                        End Using

                    End Using
                End Using

                scConnection.Close()
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetDataRow: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return drStores
    End Function

    ''' <summary>
    ''' Get a populated clsDrStores object for a record in the "Stores" table using field-matching with LIKE instead of =
    ''' </summary>
    ''' <param name="aspParams">Array of one or more SqlParameters used for record selection - parameter names should match database field names</param>
    ''' <returns>Populated clsDrStores object or Nothing if no record found</returns>
    Friend Shared Function GetDataRowLike( _
                      ParamArray aspParams As SqlParameter() _
                      ) As clsDrStores
        ' Like GetDataRow with parameters, except that String values are compared with LIKE.
        Dim drStores As clsDrStores = Nothing
        Try
            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores]"

            Dim alsWhere As New List(Of String)
            For Each spParam As SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                ElseIf TypeOf spParam.Value Is String Then
                    ' LIKE is used only when the value's .NET type is String, and the caller
                    ' supplies any wildcards. A value of "NOR%" matches every Name starting
                    ' with NOR, while "NOR" with no wildcard matches only that exact text.
                    ' Guids, numbers and DBNull values fall through to "=".
                    alsWhere.Add("[" & spParam.ParameterName.Trim("@") & "] LIKE " & spParam.ParameterName)
                Else
                    ' Non-string values, including DBNull, use "="; a DBNull value therefore
                    ' matches no row.
                    alsWhere.Add("[" & spParam.ParameterName.Trim("@") & "] = " & spParam.ParameterName)
                End If
            Next
            ' Conditions are joined with AND, so every parameter must match.
            If alsWhere.Count > 0 Then strSql &= " WHERE " & Join(alsWhere.ToArray, " AND ")

            Using scConnection As New SqlConnection(g_strConnectionString)
                scConnection.Open()

                Using scCommand As New SqlCommand(strSql, scConnection)

                    scCommand.Parameters.AddRange(aspParams)

                    Using sdaAdapter As New SqlDataAdapter(scCommand)

                        Using dtStores As New clsDtStores()
                            sdaAdapter.Fill(dtStores)

                            ' Only the first matching row is returned, and the order is not
                            ' defined.
                            If dtStores.Rows.Count > 0 Then drStores = CType(dtStores.Rows(0), clsDrStores)

                        End Using

                    End Using
                End Using

                scConnection.Close()
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetDataRow: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return drStores
    End Function

    ''' <summary>
    ''' Get a populated clsDrStores object for a record in the "Stores" table.
    ''' </summary>
    ''' <param name="guidID">Database field: ID</param>
    ''' <returns>Populated clsDrStores object or Nothing if no record found</returns>
    Friend Shared Function GetDataRow( _
                    guidID As Guid _
                    ) As clsDrStores
        ' Looks up one row by key and returns Nothing when no row has that ID.
        Dim drStores As clsDrStores = Nothing
        Try

            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores] WHERE [ID] = @ID"

            Using scConnection As New SqlConnection(g_strConnectionString)
                scConnection.Open()

                Using scCommand As New SqlCommand(strSql, scConnection)

                    ' AddWithValue infers uniqueidentifier from the Guid type.
                    scCommand.Parameters.AddWithValue("@ID", guidID)

                    Using sdaAdapter As New SqlDataAdapter(scCommand)

                        Using dtStores As New clsDtStores
                            sdaAdapter.Fill(dtStores)

                            ' Any row beyond the first is dropped.
                            If dtStores.Rows.Count > 0 Then drStores = CType(dtStores.Rows(0), clsDrStores)

                        End Using

                    End Using
                End Using

                scConnection.Close()
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetDataRow: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return drStores
    End Function

    ''' <summary>
    ''' Get a populated clsDtStores object containing all records in the "Stores" table.
    ''' </summary>
    ''' <returns>Populated clsDtStores object</returns>
    Friend Shared Function GetDataTable() As clsDtStores

        ' Returns a new table for each call; the caller owns it and must dispose it.
        Dim dtStores As clsDtStores
        Try

            ' There is no filter or sort, so every row is returned in the order the server
            ' chooses.
            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores]"

            Using scConnection As New SqlConnection(g_strConnectionString)
                scConnection.Open()

                Using scCommand As New SqlCommand(strSql, scConnection)

                    Using sdaAdapter As New SqlDataAdapter(scCommand)

                        ' Fill matches result columns by name to the four columns built by
                        ' clsDtStores. A selected column the table lacks would be added as an
                        ' extra untyped column by the adapter's default schema handling.
                        dtStores = New clsDtStores
                        sdaAdapter.Fill(dtStores)

                    End Using
                End Using

                scConnection.Close()
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetDataTable: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        ' When no rows exist, the table is empty, never Nothing; on error, control never gets
        ' here.
        Return dtStores
    End Function

    ''' <summary>
    ''' Get a populated clsDtStores object containing all records in the "Stores" table.
    ''' </summary>
    ''' <param name="strOrderBy">String containing the ORDER BY clause</param>
    ''' <returns>Populated clsDtStores object</returns>
    Friend Shared Function GetDataTableSort( _
                    strOrderBy As String _
                    ) As clsDtStores

        ' Returns all rows sorted by the caller's ORDER BY text.
        Dim dtStores As clsDtStores
        Try

            ' CheckOrderBy runs while the string is built inside Try, so a rejected clause
            ' surfaces as ApplicationException under GetDataTable. Example: "[EntityCode]
            ' DESC" gives "SELECT ... FROM [Stores] ORDER BY [EntityCode] DESC".
            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores]" & _
                " ORDER BY " & CheckOrderBy(strOrderBy)

            Using scConnection As New SqlConnection(g_strConnectionString)
                scConnection.Open()

                Using scCommand As New SqlCommand(strSql, scConnection)

                    Using sdaAdapter As New SqlDataAdapter(scCommand)

                        dtStores = New clsDtStores
                        ' The rows arrive in the order given by the clause, and the table
                        ' keeps that order.
                        sdaAdapter.Fill(dtStores)

                    End Using
                End Using

                scConnection.Close()
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetDataTable: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return dtStores
    End Function

    ''' <summary>
    ''' Get a populated clsDtStores object for a record in the "Stores" table.
    ''' </summary>
    ''' <param name="aspParams">Array of one or more SqlParameters used for record selection - parameter names should match database field names</param>
    ''' <returns>Populated clsDtStores object</returns>
    Friend Shared Function GetDataTable( _
                    ParamArray aspParams As SqlParameter() _
                    ) As clsDtStores
        ' Returns every row where all named columns equal the given values; an empty aspParams
        ' returns the whole table.
        Dim dtStores As clsDtStores
        Try

            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores]"

            Dim alsWhere As New List(Of String)
            For Each spParam As SqlParameter In aspParams
                ' A missing '@' is reported before any SQL is sent, wrapped under
                ' GetDataTable.
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                Else
                    ' The column comes from the parameter name with '@' trimmed, so the name
                    ' must match a Stores column.
                    alsWhere.Add("[" & spParam.ParameterName.Trim("@") & "] = " & spParam.ParameterName)
                End If
            Next
            ' No parameters means no WHERE clause, so all rows are returned.
            If alsWhere.Count > 0 Then strSql &= " WHERE " & Join(alsWhere.ToArray, " AND ")

            Using scConnection As New SqlConnection(g_strConnectionString)
                scConnection.Open()

                Using scCommand As New SqlCommand(strSql, scConnection)

                    ' DBNull values match nothing under "="; each parameter object must be new
                    ' to this command.
                    scCommand.Parameters.AddRange(aspParams)

                    Using sdaAdapter As New SqlDataAdapter(scCommand)

                        dtStores = New clsDtStores
                        sdaAdapter.Fill(dtStores)

                    End Using
                End Using

                scConnection.Close()
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetDataTable: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return dtStores
    End Function

    ''' <summary>
    ''' Get a populated clsDtStores object for a record in the "Stores" table.
    ''' </summary>
    ''' <param name="strOrderBy">String containing the ORDER BY clause</param>
    ''' <param name="aspParams">Array of one or more SqlParameters used for record selection - parameter names should match database field names</param>
    ''' <returns>Populated clsDtStores object</returns>
    Friend Shared Function GetDataTableSort( _
                    strOrderBy As String, _
                    ParamArray aspParams As SqlParameter() _
                    ) As clsDtStores
        ' Exact-match filter plus the caller's sort.
        Dim dtStores As clsDtStores
        Try

            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores]"

            Dim alsWhere As New List(Of String)
            For Each spParam As SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                Else
                    ' "@RivetCode" gives "[RivetCode] = @RivetCode"; several conditions are
                    ' joined with AND.
                    alsWhere.Add("[" & spParam.ParameterName.Trim("@") & "] = " & spParam.ParameterName)
                End If
            Next
            If alsWhere.Count > 0 Then strSql &= " WHERE " & Join(alsWhere.ToArray, " AND ")

            ' ORDER BY is appended after WHERE, as SQL requires. A rejected clause throws
            ' here, inside Try, and is wrapped.
            strSql &= " ORDER BY " & CheckOrderBy(strOrderBy)

            Using scConnection As New SqlConnection(g_strConnectionString)
                scConnection.Open()

                Using scCommand As New SqlCommand(strSql, scConnection)

                    ' The parameter objects must not already belong to another command.
                    scCommand.Parameters.AddRange(aspParams)

                    Using sdaAdapter As New SqlDataAdapter(scCommand)

                        dtStores = New clsDtStores
                        sdaAdapter.Fill(dtStores)

                    End Using
                End Using

                scConnection.Close()
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetDataTable: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return dtStores
    End Function

    ''' <summary>
    ''' Get a populated clsDtStores object for a record in the "Stores" table using field-matching with LIKE instead of =
    ''' </summary>
    ''' <param name="aspParams">Array of one or more SqlParameters used for record selection - parameter names should match database field names</param>
    ''' <returns>Populated clsDtStores object</returns>
    Friend Shared Function GetDataTableLike( _
                    ParamArray aspParams As SqlParameter() _
                    ) As clsDtStores
        ' Returns every row matching all parameters, with String values compared by LIKE and
        ' others by "=".
        Dim dtStores As clsDtStores
        Try

            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores]"

            Dim alsWhere As New List(Of String)
            For Each spParam As SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                ElseIf TypeOf spParam.Value Is String Then
                    ' The caller adds wildcards: "%Store" matches names ending in Store.
                    ' Without '%' or '_', LIKE matches only the exact text.
                    alsWhere.Add("[" & spParam.ParameterName.Trim("@") & "] LIKE " & spParam.ParameterName)
                Else
                    alsWhere.Add("[" & spParam.ParameterName.Trim("@") & "] = " & spParam.ParameterName)
                End If
            Next
            ' An empty aspParams gives no WHERE clause and returns the whole table.
            If alsWhere.Count > 0 Then strSql &= " WHERE " & Join(alsWhere.ToArray, " AND ")

            Using scConnection As New SqlConnection(g_strConnectionString)
                scConnection.Open()

                Using scCommand As New SqlCommand(strSql, scConnection)

                    scCommand.Parameters.AddRange(aspParams)

                    Using sdaAdapter As New SqlDataAdapter(scCommand)

                        dtStores = New clsDtStores
                        sdaAdapter.Fill(dtStores)

                    End Using
                End Using

                scConnection.Close()
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetDataTable: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return dtStores
    End Function

    ''' <summary>
    ''' Get a populated clsDtStores object for a record in the "Stores" table using field-matching with LIKE instead of =
    ''' </summary>
    ''' <param name="aspParams">Array of one or more SqlParameters used for record selection - parameter names should match database field names</param>
    ''' <returns>Populated clsDtStores object</returns>
    Friend Shared Function GetDataTableLikeSort( _
                    strOrderBy As String, _
                    ParamArray aspParams As SqlParameter() _
                    ) As clsDtStores
        ' Pattern filter plus sort; the ORDER BY text must pass CheckOrderBy.
        Dim dtStores As clsDtStores
        Try

            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores]"

            Dim alsWhere As New List(Of String)
            For Each spParam As SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                ElseIf TypeOf spParam.Value Is String Then
                    ' Only values typed as String get LIKE; a Guid value still uses "=".
                    alsWhere.Add("[" & spParam.ParameterName.Trim("@") & "] LIKE " & spParam.ParameterName)
                Else
                    alsWhere.Add("[" & spParam.ParameterName.Trim("@") & "] = " & spParam.ParameterName)
                End If
            Next
            If alsWhere.Count > 0 Then strSql &= " WHERE " & Join(alsWhere.ToArray, " AND ")

            ' The sort is appended after the WHERE built above; an empty or Nothing clause
            ' leaves a bare ORDER BY, which the server rejects.
            strSql &= " ORDER BY " & CheckOrderBy(strOrderBy)

            Using scConnection As New SqlConnection(g_strConnectionString)
                scConnection.Open()

                Using scCommand As New SqlCommand(strSql, scConnection)

                    scCommand.Parameters.AddRange(aspParams)

                    Using sdaAdapter As New SqlDataAdapter(scCommand)

                        dtStores = New clsDtStores
                        sdaAdapter.Fill(dtStores)

                    End Using
                End Using

                scConnection.Close()
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetDataTable: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return dtStores
    End Function

    ''' <summary>
    ''' Get a populated clsDtStores object for a record in the "Stores" table.
    ''' </summary>
    ''' <param name="guidID">Database field: ID</param>
    ''' <returns>Populated clsDtStores object</returns>
    Friend Shared Function GetDataTable( _
                    guidID As Guid _
                    ) As clsDtStores
        ' Returns a table with the row for guidID, or an empty table when none matches.
        Dim dtStores As clsDtStores
        Try

            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores] WHERE [ID] = @ID"

            Using scConnection As New SqlConnection(g_strConnectionString)
                scConnection.Open()

                Using scCommand As New SqlCommand(strSql, scConnection)

                    ' The uniqueidentifier type is inferred from the Guid value.
                    scCommand.Parameters.AddWithValue("@ID", guidID)

                    Using sdaAdapter As New SqlDataAdapter(scCommand)

                        dtStores = New clsDtStores
                        sdaAdapter.Fill(dtStores)

                    End Using
                End Using

                scConnection.Close()
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetDataTable: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return dtStores
    End Function

    ''' <summary>
    ''' Get a populated clsDtStores object for a record in the "Stores" table.
    ''' </summary>
    ''' <param name="strOrderBy">String containing the ORDER BY clause</param>
    ''' <param name="guidID">Database field: ID</param>
    ''' <returns>Populated clsDtStores object</returns>
    Friend Shared Function GetDataTableSort( _
                    strOrderBy As String, _
                    guidID As Guid _
                    ) As clsDtStores
        ' Key lookup with a sort clause added after WHERE.
        Dim dtStores As clsDtStores
        Try

            ' The clause is checked before the command exists, so a rejected clause costs no
            ' round trip.
            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores] " & _
                "WHERE [ID] = @ID " & _
                "ORDER BY " & CheckOrderBy(strOrderBy)

            Using scConnection As New SqlConnection(g_strConnectionString)
                scConnection.Open()

                Using scCommand As New SqlCommand(strSql, scConnection)

                    scCommand.Parameters.AddWithValue("@ID", guidID)

                    Using sdaAdapter As New SqlDataAdapter(scCommand)

                        dtStores = New clsDtStores
                        sdaAdapter.Fill(dtStores)

                    End Using
                End Using

                scConnection.Close()
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetDataTable: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return dtStores
    End Function

    ''' <summary>
    ''' Get a populated clsDsStores object containing all records in the "Stores" table.
    ''' </summary>
    ''' <returns>Populated clsDsStores object</returns>
    Friend Shared Function GetDataSet() As clsDsStores
        ' Returns a new clsDsStores holding all rows, which the caller then owns.
        Dim dsStores As clsDsStores
        Try

            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores]"

            Using scConnection As New SqlConnection(g_strConnectionString)
                scConnection.Open()

                Using scCommand As New SqlCommand(strSql, scConnection)

                    Using sdaAdapter As New SqlDataAdapter(scCommand)

                        dsStores = New clsDsStores
                        ' Rows go into the DataSet table named "Stores". If the set has no
                        ' table by that name, the adapter creates one.
                        sdaAdapter.Fill(dsStores, "Stores")

                    End Using
                End Using

                scConnection.Close()
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetDataSet: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return dsStores
    End Function

    ''' <summary>
    ''' Get a populated clsDsStores object containing all records in the "Stores" table.
    ''' </summary>
    ''' <param name="strOrderBy">String containing the ORDER BY clause</param>
    ''' <returns>Populated clsDsStores object</returns>
    Friend Shared Function GetDataSetSort( _
                    strOrderBy As String _
                    ) As clsDsStores
        ' All rows, sorted by the caller's clause.
        Dim dsStores As clsDsStores
        Try

            ' CheckOrderBy runs inside Try, so a rejected clause is wrapped under GetDataSet.
            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores]" & _
                " ORDER BY " & CheckOrderBy(strOrderBy)

            Using scConnection As New SqlConnection(g_strConnectionString)
                scConnection.Open()

                Using scCommand As New SqlCommand(strSql, scConnection)

                    Using sdaAdapter As New SqlDataAdapter(scCommand)

                        dsStores = New clsDsStores
                        sdaAdapter.Fill(dsStores, "Stores")

                    End Using
                End Using

                scConnection.Close()
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetDataSet: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return dsStores
    End Function

    ''' <summary>
    ''' Get a populated clsDsStores object for a record in the "Stores" table.
    ''' </summary>
    ''' <param name="aspParams">Array of one or more SqlParameters used for record selection - parameter names should match database field names</param>
    ''' <returns>Populated clsDsStores object</returns>
    Friend Shared Function GetDataSet( _
                  ParamArray aspParams As SqlParameter() _
                  ) As clsDsStores
        ' Exact-match filter into a DataSet; an empty aspParams returns every row.
        Dim dsStores As clsDsStores
        Try

            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores]"

            Dim alsWhere As New List(Of String)
            For Each spParam As SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                Else
                    ' Trim removes '@' from both ends to get the column name.
                    alsWhere.Add("[" & spParam.ParameterName.Trim("@") & "] = " & spParam.ParameterName)
                End If
            Next
            ' Conditions are joined with AND; with none, the statement has no WHERE clause.
            If alsWhere.Count > 0 Then strSql &= " WHERE " & Join(alsWhere.ToArray, " AND ")

            Using scConnection As New SqlConnection(g_strConnectionString)
                scConnection.Open()

                Using scCommand As New SqlCommand(strSql, scConnection)

                    ' A DBNull value produces "= NULL" semantics and matches no row.
                    scCommand.Parameters.AddRange(aspParams)

                    Using sdaAdapter As New SqlDataAdapter(scCommand)

                        dsStores = New clsDsStores
                        sdaAdapter.Fill(dsStores, "Stores")

                    End Using
                End Using

                scConnection.Close()
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetDataSet: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return dsStores
    End Function

    ''' <summary>
    ''' Get a populated clsDsStores object for a record in the "Stores" table.
    ''' </summary>
    ''' <param name="strOrderBy">String containing the ORDER BY clause</param>
    ''' <param name="aspParams">Array of one or more SqlParameters used for record selection - parameter names should match database field names</param>
    ''' <returns>Populated clsDsStores object</returns>
    Friend Shared Function GetDataSetSort( _
                  strOrderBy As String, _
                  ParamArray aspParams As SqlParameter() _
                  ) As clsDsStores
        ' Exact-match filter and sort into a DataSet.
        Dim dsStores As clsDsStores
        Try

            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores]"

            Dim alsWhere As New List(Of String)
            For Each spParam As SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                Else
                    alsWhere.Add("[" & spParam.ParameterName.Trim("@") & "] = " & spParam.ParameterName)
                End If
            Next
            If alsWhere.Count > 0 Then strSql &= " WHERE " & Join(alsWhere.ToArray, " AND ")

            ' The sort must come after WHERE; a Nothing or empty clause leaves a bare ORDER
            ' BY, which the server rejects.
            strSql &= " ORDER BY " & CheckOrderBy(strOrderBy)

            Using scConnection As New SqlConnection(g_strConnectionString)
                scConnection.Open()

                Using scCommand As New SqlCommand(strSql, scConnection)

                    scCommand.Parameters.AddRange(aspParams)

                    Using sdaAdapter As New SqlDataAdapter(scCommand)

                        dsStores = New clsDsStores
                        sdaAdapter.Fill(dsStores, "Stores")

                    End Using
                End Using

                scConnection.Close()
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetDataSet: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return dsStores
    End Function

    ''' <summary>
    ''' Get a populated clsDsStores object using field-matching with LIKE instead of =
    ''' </summary>
    ''' <param name="aspParams">Array of one or more SqlParameters used for record selection - parameter names should match database field names</param>
    ''' <returns>Populated clsDsStores object</returns>
    Friend Shared Function GetDataSetLike( _
                  ParamArray aspParams As SqlParameter() _
                  ) As clsDsStores
        ' Pattern filter into a DataSet; the caller's String values carry their own wildcards.
        Dim dsStores As clsDsStores
        Try

            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores]"

            Dim alsWhere As New List(Of String)
            For Each spParam As SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                ElseIf TypeOf spParam.Value Is String Then
                    ' Example: "@Name" set to "A%" gives "[Name] LIKE @Name" and matches names
                    ' starting with A.
                    alsWhere.Add("[" & spParam.ParameterName.Trim("@") & "] LIKE " & spParam.ParameterName)
                Else
                    ' Non-string values use equality, and DBNull matches nothing.
                    alsWhere.Add("[" & spParam.ParameterName.Trim("@") & "] = " & spParam.ParameterName)
                End If
            Next
            If alsWhere.Count > 0 Then strSql &= " WHERE " & Join(alsWhere.ToArray, " AND ")

            Using scConnection As New SqlConnection(g_strConnectionString)
                scConnection.Open()

                Using scCommand As New SqlCommand(strSql, scConnection)

                    scCommand.Parameters.AddRange(aspParams)

                    Using sdaAdapter As New SqlDataAdapter(scCommand)

                        dsStores = New clsDsStores
                        sdaAdapter.Fill(dsStores, "Stores")

                    End Using
                End Using

                scConnection.Close()
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetDataSet: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return dsStores
    End Function

    ''' <summary>
    ''' Get a populated clsDsStores object for a record in the "Stores" table.
    ''' </summary>
    ''' <param name="strOrderBy">String containing the ORDER BY clause</param>
    ''' <param name="aspParams">Array of one or more SqlParameters used for record selection - parameter names should match database field names</param>
    ''' <returns>Populated clsDsStores object</returns>
    Friend Shared Function GetDataSetLikeSort( _
                  strOrderBy As String, _
                  ParamArray aspParams As SqlParameter() _
                  ) As clsDsStores
        ' Pattern filter plus sort into a DataSet.
        Dim dsStores As clsDsStores
        Try

            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores]"

            Dim alsWhere As New List(Of String)
            For Each spParam As SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                ElseIf TypeOf spParam.Value Is String Then
                    alsWhere.Add("[" & spParam.ParameterName.Trim("@") & "] LIKE " & spParam.ParameterName)
                Else
                    alsWhere.Add("[" & spParam.ParameterName.Trim("@") & "] = " & spParam.ParameterName)
                End If
            Next
            If alsWhere.Count > 0 Then strSql &= " WHERE " & Join(alsWhere.ToArray, " AND ")

            ' Appended after WHERE; the clause has already been checked before any connection
            ' opens.
            strSql &= " ORDER BY " & CheckOrderBy(strOrderBy)

            Using scConnection As New SqlConnection(g_strConnectionString)
                scConnection.Open()

                Using scCommand As New SqlCommand(strSql, scConnection)

                    scCommand.Parameters.AddRange(aspParams)

                    Using sdaAdapter As New SqlDataAdapter(scCommand)

                        dsStores = New clsDsStores
                        sdaAdapter.Fill(dsStores, "Stores")

                    End Using
                End Using

                scConnection.Close()
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetDataSet: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return dsStores
    End Function

    ''' <summary>
    ''' Get a populated clsDsStores object for a record in the "Stores" table.
    ''' </summary>
    ''' <param name="guidID">Database field: ID</param>
    ''' <returns>Populated clsDsStores object</returns>
    Friend Shared Function GetDataSet( _
                      guidID As Guid _
                      ) As clsDsStores
        ' Returns a DataSet with the row for guidID, or with an empty "Stores" table when none
        ' matches.
        Dim dsStores As clsDsStores
        Try

            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores] WHERE [ID] = @ID"

            Using scConnection As New SqlConnection(g_strConnectionString)
                scConnection.Open()

                Using scCommand As New SqlCommand(strSql, scConnection)

                    ' The type is inferred as uniqueidentifier from the Guid value.
                    scCommand.Parameters.AddWithValue("@ID", guidID)

                    Using sdaAdapter As New SqlDataAdapter(scCommand)

                        dsStores = New clsDsStores
                        sdaAdapter.Fill(dsStores, "Stores")

                    End Using
                End Using

                scConnection.Close()
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetDataSet: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return dsStores
    End Function

    ''' <summary>
    ''' Get a populated clsDsStores object for a record in the "Stores" table.
    ''' </summary>
    ''' <param name="strOrderBy">String containing the ORDER BY clause</param>
    ''' <param name="guidID">Database field: ID</param>
    ''' <returns>Populated clsDsStores object</returns>
    Friend Shared Function GetDataSetSort( _
                      strOrderBy As String, _
                      guidID As Guid _
                      ) As clsDsStores
        ' Key lookup into a DataSet, with a checked sort clause after WHERE.
        Dim dsStores As clsDsStores
        Try

            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores] " & _
                "WHERE [ID] = @ID " & _
                "ORDER BY " & CheckOrderBy(strOrderBy)

            Using scConnection As New SqlConnection(g_strConnectionString)
                scConnection.Open()

                Using scCommand As New SqlCommand(strSql, scConnection)

                    scCommand.Parameters.AddWithValue("@ID", guidID)

                    Using sdaAdapter As New SqlDataAdapter(scCommand)

                        dsStores = New clsDsStores
                        sdaAdapter.Fill(dsStores, "Stores")

                    End Using
                End Using

                scConnection.Close()
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetDataSet: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return dsStores
    End Function

    ''' <summary>
    ''' Get a populated clsDsStores object for a record in the "Stores" table.
    ''' </summary>
    ''' <param name="guidID">Database field: ID</param>
    ''' <returns>Populated clsDsStores object</returns>
    Friend Shared Function GetRecord( _
                      guidID As Guid _
                      ) As clsDsStores
        ' Same query and result as GetDataSet(guidID); only the method name in the error
        ' message differs.
        Dim dsStores As clsDsStores
        Try

            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores] WHERE [ID] = @ID"

            Using scConnection As New SqlConnection(g_strConnectionString)
                scConnection.Open()

                Using scCommand As New SqlCommand(strSql, scConnection)

                    scCommand.Parameters.AddWithValue("@ID", guidID)

                    Using sdaAdapter As New SqlDataAdapter(scCommand)

                        dsStores = New clsDsStores
                        ' Fills the table named "Stores", creating it if the DataSet lacks it.
                        sdaAdapter.Fill(dsStores, "Stores")

                    End Using
                End Using

                scConnection.Close()
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            ' Errors are reported under GetRecord.
            Throw New ApplicationException("clsDbStores.GetRecord: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return dsStores
    End Function

    ''' <summary>
    ''' Get a populated clsDsStores object for a record in the "Stores" table.
    ''' </summary>
    ''' <param name="aspParams">Array of one or more SqlParameters used for record selection - parameter names should match database field names</param>
    ''' <returns>Populated clsDsStores object</returns>
    Friend Shared Function GetRecord( _
                  ParamArray aspParams As SqlParameter() _
                  ) As clsDsStores
        ' Exact-match filter into a DataSet, reported under GetRecord on error.
        Dim dsStores As clsDsStores
        Try

            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores]"

            Dim alsWhere As New List(Of String)
            For Each spParam As SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                Else
                    ' The column name comes from the parameter name, and conditions are joined
                    ' with AND.
                    alsWhere.Add("[" & spParam.ParameterName.Trim("@") & "] = " & spParam.ParameterName)
                End If
            Next
            ' With no parameters, every row is returned.
            If alsWhere.Count > 0 Then strSql &= " WHERE " & Join(alsWhere.ToArray, " AND ")

            Using scConnection As New SqlConnection(g_strConnectionString)
                scConnection.Open()

                Using scCommand As New SqlCommand(strSql, scConnection)

                    scCommand.Parameters.AddRange(aspParams)

                    Using sdaAdapter As New SqlDataAdapter(scCommand)

                        dsStores = New clsDsStores
                        sdaAdapter.Fill(dsStores, "Stores")

                    End Using
                End Using

                scConnection.Close()
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetRecord: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return dsStores
    End Function

    ''' <summary>
    ''' Get a populated clsDsStores object for a record in the "Stores" table using field-matching with LIKE instead of =
    ''' </summary>
    ''' <param name="aspParams">Array of one or more SqlParameters used for record selection - parameter names should match database field names</param>
    ''' <returns>Populated clsDsStores object</returns>
    Friend Shared Function GetRecordLike( _
                  ParamArray aspParams As SqlParameter() _
                  ) As clsDsStores
        ' Pattern filter into a DataSet; String values use LIKE, others "=".
        Dim dsStores As clsDsStores
        Try

            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores]"

            Dim alsWhere As New List(Of String)
            For Each spParam As SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                ElseIf TypeOf spParam.Value Is String Then
                    ' Wildcards come from the caller's value, such as "%North%".
                    alsWhere.Add("[" & spParam.ParameterName.Trim("@") & "] LIKE " & spParam.ParameterName)
                Else
                    alsWhere.Add("[" & spParam.ParameterName.Trim("@") & "] = " & spParam.ParameterName)
                End If
            Next
            If alsWhere.Count > 0 Then strSql &= " WHERE " & Join(alsWhere.ToArray, " AND ")

            Using scConnection As New SqlConnection(g_strConnectionString)
                scConnection.Open()

                Using scCommand As New SqlCommand(strSql, scConnection)

                    scCommand.Parameters.AddRange(aspParams)

                    Using sdaAdapter As New SqlDataAdapter(scCommand)

                        dsStores = New clsDsStores
                        sdaAdapter.Fill(dsStores, "Stores")

                    End Using
                End Using

                scConnection.Close()
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetRecord: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return dsStores
    End Function

    ''' <summary>
    ''' Get a populated clsDrStores object for a record in the "Stores" table.
    ''' </summary>
    ''' <param name="scConnection">Existing SqlConnection</param>
    ''' <returns>Populated clsDrStores object or Nothing if no record found</returns>
    Friend Shared Function GetDataRow( _
                    scConnection As SqlConnection _
                    ) As clsDrStores
        ' Uses the caller's connection, which Fill opens if it is closed and then restores to
        ' closed. The connection must have no pending transaction.
        Dim drStores As clsDrStores = Nothing
        Try

            ' There is no WHERE or ORDER BY, so the row kept is whichever comes first.
            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores]"

            Using scCommand As New SqlCommand(strSql, scConnection)

                Using sdaAdapter As New SqlDataAdapter(scCommand)

                    Using dtStores As New clsDtStores
                        sdaAdapter.Fill(dtStores)

                        ' Returns Nothing for an empty table; any rows after the first are
                        ' dropped.
                        If dtStores.Rows.Count > 0 Then drStores = CType(dtStores.Rows(0), clsDrStores)

                    End Using

                End Using
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetDataRow: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return drStores
    End Function

    ''' <summary>
    ''' Get a populated clsDrStores object for a record in the "Stores" table.
    ''' </summary>
    ''' <param name="scConnection">Existing SqlConnection</param>
    ''' <param name="aspParams">Array of one or more SqlParameters used for record selection - parameter names should match database field names</param>
    ''' <returns>Populated clsDrStores object or Nothing if no record found</returns>
    Friend Shared Function GetDataRow( _
                  scConnection As SqlConnection, _
                  ParamArray aspParams As SqlParameter() _
                  ) As clsDrStores
        ' Exact-match lookup on the caller's connection, returning the first match or Nothing.
        Dim drStores As clsDrStores = Nothing
        Try

            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores]"

            Dim alsWhere As New List(Of String)
            For Each spParam As SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                Else
                    ' "@EntityCode" gives "[EntityCode] = @EntityCode"; several conditions are
                    ' joined with AND.
                    alsWhere.Add("[" & spParam.ParameterName.Trim("@") & "] = " & spParam.ParameterName)
                End If
            Next
            If alsWhere.Count > 0 Then strSql &= " WHERE " & Join(alsWhere.ToArray, " AND ")

            Using scCommand As New SqlCommand(strSql, scConnection)

                ' Parameter objects must be new to this command; DBNull values match no row.
                scCommand.Parameters.AddRange(aspParams)

                Using sdaAdapter As New SqlDataAdapter(scCommand)

                    Using dtStores As New clsDtStores
                        sdaAdapter.Fill(dtStores)

                        ' The first match is kept, and its order among several matches is not
                        ' defined.
                        If dtStores.Rows.Count > 0 Then drStores = CType(dtStores.Rows(0), clsDrStores)

                    End Using

                End Using
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetDataRow: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return drStores
    End Function

    ''' <summary>
    ''' Get a populated clsDrStores object for a record in the "Stores" table using field-matching with LIKE instead of =
    ''' </summary>
    ''' <param name="scConnection">Existing SqlConnection</param>
    ''' <param name="aspParams">Array of one or more SqlParameters used for record selection - parameter names should match database field names</param>
    ''' <returns>Populated clsDrStores object or Nothing if no record found</returns>
    Friend Shared Function GetDataRowLike( _
                  scConnection As SqlConnection, _
                  ParamArray aspParams As SqlParameter() _
                  ) As clsDrStores
        ' Pattern lookup on the caller's connection, returning the first match or Nothing.
        Dim drStores As clsDrStores = Nothing
        Try

            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores]"

            Dim alsWhere As New List(Of String)
            For Each spParam As SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                ElseIf TypeOf spParam.Value Is String Then
                    ' The caller supplies the '%' or '_' wildcards in String values.
                    alsWhere.Add("[" & spParam.ParameterName.Trim("@") & "] LIKE " & spParam.ParameterName)
                Else
                    alsWhere.Add("[" & spParam.ParameterName.Trim("@") & "] = " & spParam.ParameterName)
                End If
            Next
            If alsWhere.Count > 0 Then strSql &= " WHERE " & Join(alsWhere.ToArray, " AND ")

            Using scCommand As New SqlCommand(strSql, scConnection)

                scCommand.Parameters.AddRange(aspParams)

                Using sdaAdapter As New SqlDataAdapter(scCommand)

                    Using dtStores As New clsDtStores
                        sdaAdapter.Fill(dtStores)

                        If dtStores.Rows.Count > 0 Then drStores = CType(dtStores.Rows(0), clsDrStores)

                    End Using

                End Using
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetDataRow: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return drStores
    End Function

    ''' <summary>
    ''' Get a populated clsDrStores object for a record in the "Stores" table.
    ''' </summary>
    ''' <param name="scConnection">Existing SqlConnection</param>
    ''' <param name="guidID">Database field: ID</param>
    ''' <returns>Populated clsDrStores object or Nothing if no record found</returns>
    Friend Shared Function GetDataRow( _
                    scConnection As SqlConnection, _
                    guidID As Guid _
                    ) As clsDrStores
        ' Key lookup on the caller's connection, returning Nothing when no row matches.
        Dim drStores As clsDrStores = Nothing
        Try

            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores] WHERE [ID] = @ID"

            Using scCommand As New SqlCommand(strSql, scConnection)

                ' The Guid value makes AddWithValue send a uniqueidentifier.
                scCommand.Parameters.AddWithValue("@ID", guidID)

                Using sdaAdapter As New SqlDataAdapter(scCommand)

                    Using dtStores As New clsDtStores
                        sdaAdapter.Fill(dtStores)

                        If dtStores.Rows.Count > 0 Then drStores = CType(dtStores.Rows(0), clsDrStores)

                    End Using

                End Using
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetDataRow: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return drStores
    End Function

    ''' <summary>
    ''' Get a populated clsDtStores object containing all records in the "Stores" table.
    ''' </summary>
    ''' <param name="scConnection">Existing SqlConnection</param>
    ''' <returns>Populated clsDtStores object</returns>
    Friend Shared Function GetDataTable( _
                    scConnection As SqlConnection _
                    ) As clsDtStores

        ' All rows through the caller's connection; Fill opens a closed connection and closes
        ' it again afterward.
        Dim dtStores As clsDtStores
        Try

            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores]"

            Using scCommand As New SqlCommand(strSql, scConnection)

                Using sdaAdapter As New SqlDataAdapter(scCommand)

                    dtStores = New clsDtStores
                    ' The caller owns the returned table.
                    sdaAdapter.Fill(dtStores)

                End Using
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetDataTable: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return dtStores
    End Function

    ''' <summary>
    ''' Get a populated clsDtStores object containing all records in the "Stores" table.
    ''' </summary>
    ''' <param name="strOrderBy">String containing the ORDER BY clause</param>
    ''' <param name="scConnection">Existing SqlConnection</param>
    ''' <returns>Populated clsDtStores object</returns>
    Friend Shared Function GetDataTableSort( _
                    strOrderBy As String, _
                    scConnection As SqlConnection _
                    ) As clsDtStores

        ' Sorted full table on the caller's connection.
        Dim dtStores As clsDtStores
        Try

            ' A rejected clause throws inside Try and is wrapped under GetDataTable.
            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores]" & _
                " ORDER BY " & CheckOrderBy(strOrderBy)

            Using scCommand As New SqlCommand(strSql, scConnection)

                Using sdaAdapter As New SqlDataAdapter(scCommand)

                    dtStores = New clsDtStores
                    sdaAdapter.Fill(dtStores)

                End Using
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetDataTable: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return dtStores
    End Function

    ''' <summary>
    ''' Get a populated clsDtStores object for a record in the "Stores" table.
    ''' </summary>
    ''' <param name="scConnection">Existing SqlConnection</param>
    ''' <param name="aspParams">Array of one or more SqlParameters used for record selection - parameter names should match database field names</param>
    ''' <returns>Populated clsDtStores object</returns>
    Friend Shared Function GetDataTable( _
                    scConnection As SqlConnection, _
                    ParamArray aspParams As SqlParameter() _
                    ) As clsDtStores
        ' Exact-match filter on the caller's connection; an empty aspParams returns all rows.
        Dim dtStores As clsDtStores
        Try

            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores]"

            Dim alsWhere As New List(Of String)
            For Each spParam As SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                Else
                    ' The column name is taken from the parameter name with '@' trimmed.
                    alsWhere.Add("[" & spParam.ParameterName.Trim("@") & "] = " & spParam.ParameterName)
                End If
            Next
            If alsWhere.Count > 0 Then strSql &= " WHERE " & Join(alsWhere.ToArray, " AND ")

            Using scCommand As New SqlCommand(strSql, scConnection)

                ' Each parameter object must not already belong to another command.
                scCommand.Parameters.AddRange(aspParams)

                Using sdaAdapter As New SqlDataAdapter(scCommand)

                    dtStores = New clsDtStores
                    sdaAdapter.Fill(dtStores)

                End Using
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetDataTable: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return dtStores
    End Function

    ''' <summary>
    ''' Get a populated clsDtStores object for a record in the "Stores" table.
    ''' </summary>
    ''' <param name="strOrderBy">String containing the ORDER BY clause</param>
    ''' <param name="scConnection">Existing SqlConnection</param>
    ''' <param name="aspParams">Array of one or more SqlParameters used for record selection - parameter names should match database field names</param>
    ''' <returns>Populated clsDtStores object</returns>
    Friend Shared Function GetDataTableSort( _
                    strOrderBy As String, _
                    scConnection As SqlConnection, _
                    ParamArray aspParams As SqlParameter() _
                    ) As clsDtStores
        ' Exact-match filter plus sort on the caller's connection.
        Dim dtStores As clsDtStores
        Try

            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores]"

            Dim alsWhere As New List(Of String)
            For Each spParam As SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                Else
                    alsWhere.Add("[" & spParam.ParameterName.Trim("@") & "] = " & spParam.ParameterName)
                End If
            Next
            If alsWhere.Count > 0 Then strSql &= " WHERE " & Join(alsWhere.ToArray, " AND ")

            ' Appended after WHERE; an empty clause leaves a bare ORDER BY, which the server
            ' rejects.
            strSql &= " ORDER BY " & CheckOrderBy(strOrderBy)

            Using scCommand As New SqlCommand(strSql, scConnection)

                scCommand.Parameters.AddRange(aspParams)

                Using sdaAdapter As New SqlDataAdapter(scCommand)

                    dtStores = New clsDtStores
                    sdaAdapter.Fill(dtStores)

                End Using
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetDataTable: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return dtStores
    End Function

    ''' <summary>
    ''' Get a populated clsDtStores object for a record in the "Stores" table using field-matching with LIKE instead of =
    ''' </summary>
    ''' <param name="scConnection">Existing SqlConnection</param>
    ''' <param name="aspParams">Array of one or more SqlParameters used for record selection - parameter names should match database field names</param>
    ''' <returns>Populated clsDtStores object</returns>
    Friend Shared Function GetDataTableLike( _
                    scConnection As SqlConnection, _
                    ParamArray aspParams As SqlParameter() _
                    ) As clsDtStores
        ' Pattern filter on the caller's connection.
        Dim dtStores As clsDtStores
        Try

            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores]"

            Dim alsWhere As New List(Of String)
            For Each spParam As SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                ElseIf TypeOf spParam.Value Is String Then
                    ' LIKE applies only to String values, with wildcards supplied by the
                    ' caller.
                    alsWhere.Add("[" & spParam.ParameterName.Trim("@") & "] LIKE " & spParam.ParameterName)
                Else
                    alsWhere.Add("[" & spParam.ParameterName.Trim("@") & "] = " & spParam.ParameterName)
                End If
            Next
            If alsWhere.Count > 0 Then strSql &= " WHERE " & Join(alsWhere.ToArray, " AND ")

            Using scCommand As New SqlCommand(strSql, scConnection)

                scCommand.Parameters.AddRange(aspParams)

                Using sdaAdapter As New SqlDataAdapter(scCommand)

                    dtStores = New clsDtStores
                    sdaAdapter.Fill(dtStores)

                End Using
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetDataTable: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return dtStores
    End Function

    ''' <summary>
    ''' Get a populated clsDtStores object for a record in the "Stores" table using field-matching with LIKE instead of =
    ''' </summary>
    ''' <param name="scConnection">Existing SqlConnection</param>
    ''' <param name="aspParams">Array of one or more SqlParameters used for record selection - parameter names should match database field names</param>
    ''' <returns>Populated clsDtStores object</returns>
    Friend Shared Function GetDataTableLikeSort( _
                    strOrderBy As String, _
                    scConnection As SqlConnection, _
                    ParamArray aspParams As SqlParameter() _
                    ) As clsDtStores
        ' Pattern filter plus sort on the caller's connection.
        Dim dtStores As clsDtStores
        Try

            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores]"

            Dim alsWhere As New List(Of String)
            For Each spParam As SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                ElseIf TypeOf spParam.Value Is String Then
                    alsWhere.Add("[" & spParam.ParameterName.Trim("@") & "] LIKE " & spParam.ParameterName)
                Else
                    alsWhere.Add("[" & spParam.ParameterName.Trim("@") & "] = " & spParam.ParameterName)
                End If
            Next
            If alsWhere.Count > 0 Then strSql &= " WHERE " & Join(alsWhere.ToArray, " AND ")

            ' The sort must follow the WHERE clause built above.
            strSql &= " ORDER BY " & CheckOrderBy(strOrderBy)

            Using scCommand As New SqlCommand(strSql, scConnection)

                scCommand.Parameters.AddRange(aspParams)

                Using sdaAdapter As New SqlDataAdapter(scCommand)

                    dtStores = New clsDtStores
                    sdaAdapter.Fill(dtStores)

                End Using
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetDataTable: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return dtStores
    End Function

    ''' <summary>
    ''' Get a populated clsDtStores object for a record in the "Stores" table.
    ''' </summary>
    ''' <param name="scConnection">Existing SqlConnection</param>
    ''' <param name="guidID">Database field: ID</param>
    ''' <returns>Populated clsDtStores object</returns>
    Friend Shared Function GetDataTable( _
                    scConnection As SqlConnection, _
                    guidID As Guid _
                    ) As clsDtStores
        ' Key lookup into a table on the caller's connection; there is one row or none.
        Dim dtStores As clsDtStores
        Try

            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores] WHERE [ID] = @ID"

            Using scCommand As New SqlCommand(strSql, scConnection)

                scCommand.Parameters.AddWithValue("@ID", guidID)

                Using sdaAdapter As New SqlDataAdapter(scCommand)

                    dtStores = New clsDtStores
                    sdaAdapter.Fill(dtStores)

                End Using
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetDataTable: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return dtStores
    End Function

    ''' <summary>
    ''' Get a populated clsDtStores object for a record in the "Stores" table.
    ''' </summary>
    ''' <param name="strOrderBy">String containing the ORDER BY clause</param>
    ''' <param name="scConnection">Existing SqlConnection</param>
    ''' <param name="guidID">Database field: ID</param>
    ''' <returns>Populated clsDtStores object</returns>
    Friend Shared Function GetDataTableSort( _
                    strOrderBy As String, _
                    scConnection As SqlConnection, _
                    guidID As Guid _
                    ) As clsDtStores
        ' Key lookup with a checked sort clause, on the caller's connection.
        Dim dtStores As clsDtStores
        Try

            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores] " & _
                "WHERE [ID] = @ID " & _
                "ORDER BY " & CheckOrderBy(strOrderBy)

            Using scCommand As New SqlCommand(strSql, scConnection)

                scCommand.Parameters.AddWithValue("@ID", guidID)

                Using sdaAdapter As New SqlDataAdapter(scCommand)

                    dtStores = New clsDtStores
                    sdaAdapter.Fill(dtStores)

                End Using
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetDataTable: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return dtStores
    End Function

    ''' <summary>
    ''' Get a populated clsDsStores object containing all records in the "Stores" table.
    ''' </summary>
    ''' <param name="scConnection">Existing SqlConnection</param>
    ''' <returns>Populated clsDsStores object</returns>
    Friend Shared Function GetDataSet( _
                    scConnection As SqlConnection _
                    ) As clsDsStores
        ' Whole table into a DataSet on the caller's connection.
        Dim dsStores As clsDsStores
        Try

            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores]"

            Using scCommand As New SqlCommand(strSql, scConnection)

                Using sdaAdapter As New SqlDataAdapter(scCommand)

                    dsStores = New clsDsStores
                    ' Fills the "Stores" table in the set, creating it if absent.
                    sdaAdapter.Fill(dsStores, "Stores")

                End Using
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetDataSet: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return dsStores
    End Function

    ''' <summary>
    ''' Get a populated clsDsStores object containing all records in the "Stores" table.
    ''' </summary>
    ''' <param name="strOrderBy">String containing the ORDER BY clause</param>
    ''' <param name="scConnection">Existing SqlConnection</param>
    ''' <returns>Populated clsDsStores object</returns>
    Friend Shared Function GetDataSetSort( _
                    strOrderBy As String, _
                    scConnection As SqlConnection _
                    ) As clsDsStores
        ' Sorted whole table into a DataSet on the caller's connection.
        Dim dsStores As clsDsStores
        Try

            ' The clause is validated before the command is built.
            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores]" & _
                " ORDER BY " & CheckOrderBy(strOrderBy)

            Using scCommand As New SqlCommand(strSql, scConnection)

                Using sdaAdapter As New SqlDataAdapter(scCommand)

                    dsStores = New clsDsStores
                    sdaAdapter.Fill(dsStores, "Stores")

                End Using
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetDataSet: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return dsStores
    End Function

    ''' <summary>
    ''' Get a populated clsDsStores object for a record in the "Stores" table.
    ''' </summary>
    ''' <param name="scConnection">Existing SqlConnection</param>
    ''' <param name="aspParams">Array of one or more SqlParameters used for record selection - parameter names should match database field names</param>
    ''' <returns>Populated clsDsStores object</returns>
    Friend Shared Function GetDataSet( _
                  scConnection As SqlConnection, _
                  ParamArray aspParams As SqlParameter() _
                  ) As clsDsStores
        ' Exact-match filter into a DataSet on the caller's connection.
        Dim dsStores As clsDsStores
        Try

            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores]"

            Dim alsWhere As New List(Of String)
            For Each spParam As SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                Else
                    alsWhere.Add("[" & spParam.ParameterName.Trim("@") & "] = " & spParam.ParameterName)
                End If
            Next
            ' With no parameters, no WHERE clause is added.
            If alsWhere.Count > 0 Then strSql &= " WHERE " & Join(alsWhere.ToArray, " AND ")

            Using scCommand As New SqlCommand(strSql, scConnection)

                scCommand.Parameters.AddRange(aspParams)

                Using sdaAdapter As New SqlDataAdapter(scCommand)

                    dsStores = New clsDsStores
                    sdaAdapter.Fill(dsStores, "Stores")

                End Using
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetDataSet: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return dsStores
    End Function

    ''' <summary>
    ''' Get a populated clsDsStores object for a record in the "Stores" table.
    ''' </summary>
    ''' <param name="strOrderBy">String containing the ORDER BY clause</param>
    ''' <param name="scConnection">Existing SqlConnection</param>
    ''' <param name="aspParams">Array of one or more SqlParameters used for record selection - parameter names should match database field names</param>
    ''' <returns>Populated clsDsStores object</returns>
    Friend Shared Function GetDataSetSort( _
                  strOrderBy As String, _
                  scConnection As SqlConnection, _
                  ParamArray aspParams As SqlParameter() _
                  ) As clsDsStores
        ' Exact-match filter and sort into a DataSet on the caller's connection.
        Dim dsStores As clsDsStores
        Try

            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores]"

            Dim alsWhere As New List(Of String)
            For Each spParam As SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                Else
                    alsWhere.Add("[" & spParam.ParameterName.Trim("@") & "] = " & spParam.ParameterName)
                End If
            Next
            If alsWhere.Count > 0 Then strSql &= " WHERE " & Join(alsWhere.ToArray, " AND ")

            ' ORDER BY must come after WHERE.
            strSql &= " ORDER BY " & CheckOrderBy(strOrderBy)

            Using scCommand As New SqlCommand(strSql, scConnection)

                scCommand.Parameters.AddRange(aspParams)

                Using sdaAdapter As New SqlDataAdapter(scCommand)

                    dsStores = New clsDsStores
                    sdaAdapter.Fill(dsStores, "Stores")

                End Using
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetDataSet: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return dsStores
    End Function

    ''' <summary>
    ''' Get a populated clsDsStores object using field-matching with LIKE instead of =
    ''' </summary>
    ''' <param name="scConnection">Existing SqlConnection</param>
    ''' <param name="aspParams">Array of one or more SqlParameters used for record selection - parameter names should match database field names</param>
    ''' <returns>Populated clsDsStores object</returns>
    Friend Shared Function GetDataSetLike( _
                  scConnection As SqlConnection, _
                  ParamArray aspParams As SqlParameter() _
                  ) As clsDsStores
        ' Pattern filter into a DataSet on the caller's connection.
        Dim dsStores As clsDsStores
        Try

            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores]"

            Dim alsWhere As New List(Of String)
            For Each spParam As SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                ElseIf TypeOf spParam.Value Is String Then
                    ' String values use LIKE; all others use "=".
                    alsWhere.Add("[" & spParam.ParameterName.Trim("@") & "] LIKE " & spParam.ParameterName)
                Else
                    alsWhere.Add("[" & spParam.ParameterName.Trim("@") & "] = " & spParam.ParameterName)
                End If
            Next
            If alsWhere.Count > 0 Then strSql &= " WHERE " & Join(alsWhere.ToArray, " AND ")

            Using scCommand As New SqlCommand(strSql, scConnection)

                scCommand.Parameters.AddRange(aspParams)

                Using sdaAdapter As New SqlDataAdapter(scCommand)

                    dsStores = New clsDsStores
                    sdaAdapter.Fill(dsStores, "Stores")

                End Using
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetDataSet: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return dsStores
    End Function

    ''' <summary>
    ''' Get a populated clsDsStores object for a record in the "Stores" table.
    ''' </summary>
    ''' <param name="strOrderBy">String containing the ORDER BY clause</param>
    ''' <param name="scConnection">Existing SqlConnection</param>
    ''' <param name="aspParams">Array of one or more SqlParameters used for record selection - parameter names should match database field names</param>
    ''' <returns>Populated clsDsStores object</returns>
    Friend Shared Function GetDataSetLikeSort( _
                  strOrderBy As String, _
                  scConnection As SqlConnection, _
                  ParamArray aspParams As SqlParameter() _
                  ) As clsDsStores
        ' Pattern filter and sort into a DataSet on the caller's connection.
        Dim dsStores As clsDsStores
        Try

            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores]"

            Dim alsWhere As New List(Of String)
            For Each spParam As SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                ElseIf TypeOf spParam.Value Is String Then
                    alsWhere.Add("[" & spParam.ParameterName.Trim("@") & "] LIKE " & spParam.ParameterName)
                Else
                    alsWhere.Add("[" & spParam.ParameterName.Trim("@") & "] = " & spParam.ParameterName)
                End If
            Next
            If alsWhere.Count > 0 Then strSql &= " WHERE " & Join(alsWhere.ToArray, " AND ")

            ' Appended after WHERE; the clause is rejected here if it contains characters
            ' outside the allowed set.
            strSql &= " ORDER BY " & CheckOrderBy(strOrderBy)

            Using scCommand As New SqlCommand(strSql, scConnection)

                scCommand.Parameters.AddRange(aspParams)

                Using sdaAdapter As New SqlDataAdapter(scCommand)

                    dsStores = New clsDsStores
                    sdaAdapter.Fill(dsStores, "Stores")

                End Using
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetDataSet: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return dsStores
    End Function

    ''' <summary>
    ''' Get a populated clsDsStores object for a record in the "Stores" table.
    ''' </summary>
    ''' <param name="scConnection">Existing SqlConnection</param>
    ''' <param name="guidID">Database field: ID</param>
    ''' <returns>Populated clsDsStores object</returns>
    Friend Shared Function GetDataSet( _
                      scConnection As SqlConnection, _
                      guidID As Guid _
                      ) As clsDsStores
        ' Key lookup into a DataSet on the caller's connection.
        Dim dsStores As clsDsStores
        Try

            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores] WHERE [ID] = @ID"

            Using scCommand As New SqlCommand(strSql, scConnection)

                scCommand.Parameters.AddWithValue("@ID", guidID)

                Using sdaAdapter As New SqlDataAdapter(scCommand)

                    dsStores = New clsDsStores
                    sdaAdapter.Fill(dsStores, "Stores")

                End Using
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetDataSet: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return dsStores
    End Function

    ''' <summary>
    ''' Get a populated clsDsStores object for a record in the "Stores" table.
    ''' </summary>
    ''' <param name="strOrderBy">String containing the ORDER BY clause</param>
    ''' <param name="scConnection">Existing SqlConnection</param>
    ''' <param name="guidID">Database field: ID</param>
    ''' <returns>Populated clsDsStores object</returns>
    Friend Shared Function GetDataSetSort( _
                      strOrderBy As String, _
                      scConnection As SqlConnection, _
                      guidID As Guid _
                      ) As clsDsStores
        ' Key lookup with a sort clause, into a DataSet on the caller's connection.
        Dim dsStores As clsDsStores
        Try

            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores] " & _
                "WHERE [ID] = @ID " & _
                "ORDER BY " & CheckOrderBy(strOrderBy)

            Using scCommand As New SqlCommand(strSql, scConnection)

                scCommand.Parameters.AddWithValue("@ID", guidID)

                Using sdaAdapter As New SqlDataAdapter(scCommand)

                    dsStores = New clsDsStores
                    sdaAdapter.Fill(dsStores, "Stores")

                End Using
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetDataSet: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return dsStores
    End Function

    ''' <summary>
    ''' Get a populated clsDsStores object for a record in the "Stores" table.
    ''' </summary>
    ''' <param name="scConnection">Existing SqlConnection</param>
    ''' <param name="guidID">Database field: ID</param>
    ''' <returns>Populated clsDsStores object</returns>
    Friend Shared Function GetRecord( _
                      scConnection As SqlConnection, _
                      guidID As Guid _
                      ) As clsDsStores
        ' Same as GetDataSet(scConnection, guidID), with errors reported under GetRecord.
        Dim dsStores As clsDsStores
        Try

            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores] WHERE [ID] = @ID"

            Using scCommand As New SqlCommand(strSql, scConnection)

                scCommand.Parameters.AddWithValue("@ID", guidID)

                Using sdaAdapter As New SqlDataAdapter(scCommand)

                    dsStores = New clsDsStores
                    sdaAdapter.Fill(dsStores, "Stores")

                End Using
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetRecord: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return dsStores
    End Function

    ''' <summary>
    ''' Get a populated clsDsStores object for a record in the "Stores" table.
    ''' </summary>
    ''' <param name="scConnection">Existing SqlConnection</param>
    ''' <param name="aspParams">Array of one or more SqlParameters used for record selection - parameter names should match database field names</param>
    ''' <returns>Populated clsDsStores object</returns>
    Friend Shared Function GetRecord( _
                  scConnection As SqlConnection, _
                  ParamArray aspParams As SqlParameter() _
                  ) As clsDsStores
        ' Exact-match filter into a DataSet, with errors reported under GetRecord.
        Dim dsStores As clsDsStores
        Try

            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores]"

            Dim alsWhere As New List(Of String)
            For Each spParam As SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                Else
                    ' Conditions are joined with AND, one for each parameter.
                    alsWhere.Add("[" & spParam.ParameterName.Trim("@") & "] = " & spParam.ParameterName)
                End If
            Next
            If alsWhere.Count > 0 Then strSql &= " WHERE " & Join(alsWhere.ToArray, " AND ")

            Using scCommand As New SqlCommand(strSql, scConnection)

                scCommand.Parameters.AddRange(aspParams)

                Using sdaAdapter As New SqlDataAdapter(scCommand)

                    dsStores = New clsDsStores
                    sdaAdapter.Fill(dsStores, "Stores")

                End Using
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetRecord: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return dsStores
    End Function

    ''' <summary>
    ''' Get a populated clsDsStores object for a record in the "Stores" table using field-matching with LIKE instead of =
    ''' </summary>
    ''' <param name="scConnection">Existing SqlConnection</param>
    ''' <param name="aspParams">Array of one or more SqlParameters used for record selection - parameter names should match database field names</param>
    ''' <returns>Populated clsDsStores object</returns>
    Friend Shared Function GetRecordLike( _
                  scConnection As SqlConnection, _
                  ParamArray aspParams As SqlParameter() _
                  ) As clsDsStores
        ' Pattern filter into a DataSet, with errors reported under GetRecord.
        Dim dsStores As clsDsStores
        Try

            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores]"

            Dim alsWhere As New List(Of String)
            For Each spParam As SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                ElseIf TypeOf spParam.Value Is String Then
                    ' The caller includes wildcards in String values.
                    alsWhere.Add("[" & spParam.ParameterName.Trim("@") & "] LIKE " & spParam.ParameterName)
                Else
                    alsWhere.Add("[" & spParam.ParameterName.Trim("@") & "] = " & spParam.ParameterName)
                End If
            Next
            If alsWhere.Count > 0 Then strSql &= " WHERE " & Join(alsWhere.ToArray, " AND ")

            Using scCommand As New SqlCommand(strSql, scConnection)

                scCommand.Parameters.AddRange(aspParams)

                Using sdaAdapter As New SqlDataAdapter(scCommand)

                    dsStores = New clsDsStores
                    sdaAdapter.Fill(dsStores, "Stores")

                End Using
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetRecord: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return dsStores
    End Function

    ''' <summary>
    ''' Get a populated clsDrStores object for a record in the "Stores" table.
    ''' </summary>
    ''' <param name="scConnection">Existing SqlConnection</param>
    ''' <param name="stTransaction">Existing SqlTransaction</param>
    ''' <returns>Populated clsDrStores object or Nothing if no record found</returns>
    Friend Shared Function GetDataRow( _
                    scConnection As SqlConnection, _
                    stTransaction As SqlTransaction _
                    ) As clsDrStores
        ' Reads inside the caller's transaction, so it sees that transaction's uncommitted
        ' changes. The transaction must belong to scConnection.
        Dim drStores As clsDrStores = Nothing
        Try

            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores]"

            ' Without stTransaction, SqlClient would refuse this command on a connection with
            ' a pending transaction.
            Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)

                Using sdaAdapter As New SqlDataAdapter(scCommand)

                    Using dtStores As New clsDtStores
                        sdaAdapter.Fill(dtStores)

                        ' Returns Nothing when the table is empty; otherwise returns the first
                        ' row in server order.
                        If dtStores.Rows.Count > 0 Then drStores = CType(dtStores.Rows(0), clsDrStores)

                    End Using

                End Using
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetDataRow: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return drStores
    End Function

    ''' <summary>
    ''' Get a populated clsDrStores object for a record in the "Stores" table.
    ''' </summary>
    ''' <param name="scConnection">Existing SqlConnection</param>
    ''' <param name="stTransaction">Existing SqlTransaction</param>
    ''' <param name="aspParams">Array of one or more SqlParameters used for record selection - parameter names should match database field names</param>
    ''' <returns>Populated clsDrStores object or Nothing if no record found</returns>
    Friend Shared Function GetDataRow( _
                  scConnection As SqlConnection, _
                  stTransaction As SqlTransaction, _
                  ParamArray aspParams As SqlParameter() _
                  ) As clsDrStores
        ' Exact-match lookup inside the caller's transaction, returning the first match or
        ' Nothing.
        Dim drStores As clsDrStores = Nothing
        Try

            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores]"

            Dim alsWhere As New List(Of String)
            For Each spParam As SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                Else
                    ' "@Name" gives "[Name] = @Name"; several conditions are joined with AND.
                    alsWhere.Add("[" & spParam.ParameterName.Trim("@") & "] = " & spParam.ParameterName)
                End If
            Next
            If alsWhere.Count > 0 Then strSql &= " WHERE " & Join(alsWhere.ToArray, " AND ")

            Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)

                ' Parameter objects must be new to this command; DBNull values match no row.
                scCommand.Parameters.AddRange(aspParams)

                Using sdaAdapter As New SqlDataAdapter(scCommand)

                    Using dtStores As New clsDtStores
                        sdaAdapter.Fill(dtStores)

                        If dtStores.Rows.Count > 0 Then drStores = CType(dtStores.Rows(0), clsDrStores)

                    End Using

                End Using
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetDataRow: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return drStores
    End Function

    ''' <summary>
    ''' Get a populated clsDrStores object for a record in the "Stores" table using field-matching with LIKE instead of =
    ''' </summary>
    ''' <param name="scConnection">Existing SqlConnection</param>
    ''' <param name="stTransaction">Existing SqlTransaction</param>
    ''' <param name="aspParams">Array of one or more SqlParameters used for record selection - parameter names should match database field names</param>
    ''' <returns>Populated clsDrStores object or Nothing if no record found</returns>
    Friend Shared Function GetDataRowLike( _
                  scConnection As SqlConnection, _
                  stTransaction As SqlTransaction, _
                  ParamArray aspParams As SqlParameter() _
                  ) As clsDrStores
        ' Pattern lookup inside the caller's transaction.
        Dim drStores As clsDrStores = Nothing
        Try

            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores]"

            Dim alsWhere As New List(Of String)
            For Each spParam As SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                ElseIf TypeOf spParam.Value Is String Then
                    ' The caller supplies the wildcards in String values.
                    alsWhere.Add("[" & spParam.ParameterName.Trim("@") & "] LIKE " & spParam.ParameterName)
                Else
                    alsWhere.Add("[" & spParam.ParameterName.Trim("@") & "] = " & spParam.ParameterName)
                End If
            Next
            If alsWhere.Count > 0 Then strSql &= " WHERE " & Join(alsWhere.ToArray, " AND ")

            Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)

                scCommand.Parameters.AddRange(aspParams)

                Using sdaAdapter As New SqlDataAdapter(scCommand)

                    Using dtStores As New clsDtStores
                        sdaAdapter.Fill(dtStores)

                        If dtStores.Rows.Count > 0 Then drStores = CType(dtStores.Rows(0), clsDrStores)

                    End Using

                End Using
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetDataRow: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return drStores
    End Function

    ''' <summary>
    ''' Get a populated clsDrStores object for a record in the "Stores" table.
    ''' </summary>
    ''' <param name="scConnection">Existing SqlConnection</param>
    ''' <param name="stTransaction">Existing SqlTransaction</param>
    ''' <param name="guidID">Database field: ID</param>
    ''' <returns>Populated clsDrStores object or Nothing if no record found</returns>
    Friend Shared Function GetDataRow( _
                    scConnection As SqlConnection, _
                    stTransaction As SqlTransaction, _
                    guidID As Guid _
                    ) As clsDrStores
        ' Key lookup inside the caller's transaction; rows inserted earlier in the same
        ' transaction are visible here.
        Dim drStores As clsDrStores = Nothing
        Try

            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores] WHERE [ID] = @ID"

            Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)

                ' A Guid value is sent as a uniqueidentifier.
                scCommand.Parameters.AddWithValue("@ID", guidID)

                Using sdaAdapter As New SqlDataAdapter(scCommand)

                    Using dtStores As New clsDtStores
                        sdaAdapter.Fill(dtStores)

                        If dtStores.Rows.Count > 0 Then drStores = CType(dtStores.Rows(0), clsDrStores)

                    End Using

                End Using
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetDataRow: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return drStores
    End Function

    ''' <summary>
    ''' Get a populated clsDtStores object containing all records in the "Stores" table.
    ''' </summary>
    ''' <param name="scConnection">Existing SqlConnection</param>
    ''' <param name="stTransaction">Existing SqlTransaction</param>
    ''' <returns>Populated clsDtStores object</returns>
    Friend Shared Function GetDataTable( _
                    scConnection As SqlConnection, _
                    stTransaction As SqlTransaction _
                    ) As clsDtStores

        ' Whole table read inside the caller's transaction.
        Dim dtStores As clsDtStores
        Try

            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores]"

            Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)

                Using sdaAdapter As New SqlDataAdapter(scCommand)

                    dtStores = New clsDtStores
                    sdaAdapter.Fill(dtStores)

                End Using
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetDataTable: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return dtStores
    End Function

    ''' <summary>
    ''' Get a populated clsDtStores object containing all records in the "Stores" table.
    ''' </summary>
    ''' <param name="strOrderBy">String containing the ORDER BY clause</param>
    ''' <param name="scConnection">Existing SqlConnection</param>
    ''' <param name="stTransaction">Existing SqlTransaction</param>
    ''' <returns>Populated clsDtStores object</returns>
    Friend Shared Function GetDataTableSort( _
                    strOrderBy As String, _
                    scConnection As SqlConnection, _
                    stTransaction As SqlTransaction _
                    ) As clsDtStores

        ' Sorted whole table inside the caller's transaction.
        Dim dtStores As clsDtStores
        Try

            ' A rejected clause throws before anything runs on the connection.
            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores]" & _
                " ORDER BY " & CheckOrderBy(strOrderBy)

            Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)

                Using sdaAdapter As New SqlDataAdapter(scCommand)

                    dtStores = New clsDtStores
                    sdaAdapter.Fill(dtStores)

                End Using
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetDataTable: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return dtStores
    End Function

    ''' <summary>
    ''' Get a populated clsDtStores object for a record in the "Stores" table.
    ''' </summary>
    ''' <param name="scConnection">Existing SqlConnection</param>
    ''' <param name="stTransaction">Existing SqlTransaction</param>
    ''' <param name="aspParams">Array of one or more SqlParameters used for record selection - parameter names should match database field names</param>
    ''' <returns>Populated clsDtStores object</returns>
    Friend Shared Function GetDataTable( _
                    scConnection As SqlConnection, _
                    stTransaction As SqlTransaction, _
                    ParamArray aspParams As SqlParameter() _
                    ) As clsDtStores
        ' Exact-match filter inside the caller's transaction; an empty aspParams returns every
        ' row.
        Dim dtStores As clsDtStores
        Try

            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores]"

            Dim alsWhere As New List(Of String)
            For Each spParam As SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                Else
                    ' The column name is taken from the parameter name with '@' trimmed.
                    alsWhere.Add("[" & spParam.ParameterName.Trim("@") & "] = " & spParam.ParameterName)
                End If
            Next
            If alsWhere.Count > 0 Then strSql &= " WHERE " & Join(alsWhere.ToArray, " AND ")

            Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)

                scCommand.Parameters.AddRange(aspParams)

                Using sdaAdapter As New SqlDataAdapter(scCommand)

                    dtStores = New clsDtStores
                    sdaAdapter.Fill(dtStores)

                End Using
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetDataTable: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return dtStores
    End Function

    ''' <summary>
    ''' Get a populated clsDtStores object for a record in the "Stores" table.
    ''' </summary>
    ''' <param name="strOrderBy">String containing the ORDER BY clause</param>
    ''' <param name="scConnection">Existing SqlConnection</param>
    ''' <param name="stTransaction">Existing SqlTransaction</param>
    ''' <param name="aspParams">Array of one or more SqlParameters used for record selection - parameter names should match database field names</param>
    ''' <returns>Populated clsDtStores object</returns>
    Friend Shared Function GetDataTableSort( _
                    strOrderBy As String, _
                    scConnection As SqlConnection, _
                    stTransaction As SqlTransaction, _
                    ParamArray aspParams As SqlParameter() _
                    ) As clsDtStores
        ' Exact-match filter plus sort inside the caller's transaction.
        Dim dtStores As clsDtStores
        Try

            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores]"

            Dim alsWhere As New List(Of String)
            For Each spParam As SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                Else
                    alsWhere.Add("[" & spParam.ParameterName.Trim("@") & "] = " & spParam.ParameterName)
                End If
            Next
            If alsWhere.Count > 0 Then strSql &= " WHERE " & Join(alsWhere.ToArray, " AND ")

            ' The sort is appended after WHERE.
            strSql &= " ORDER BY " & CheckOrderBy(strOrderBy)

            Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)

                scCommand.Parameters.AddRange(aspParams)

                Using sdaAdapter As New SqlDataAdapter(scCommand)

                    dtStores = New clsDtStores
                    sdaAdapter.Fill(dtStores)

                End Using
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetDataTable: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return dtStores
    End Function

    ''' <summary>
    ''' Get a populated clsDtStores object for a record in the "Stores" table using field-matching with LIKE instead of =
    ''' </summary>
    ''' <param name="scConnection">Existing SqlConnection</param>
    ''' <param name="stTransaction">Existing SqlTransaction</param>
    ''' <param name="aspParams">Array of one or more SqlParameters used for record selection - parameter names should match database field names</param>
    ''' <returns>Populated clsDtStores object</returns>
    Friend Shared Function GetDataTableLike( _
                    scConnection As SqlConnection, _
                    stTransaction As SqlTransaction, _
                    ParamArray aspParams As SqlParameter() _
                    ) As clsDtStores
        ' Pattern filter inside the caller's transaction.
        Dim dtStores As clsDtStores
        Try

            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores]"

            Dim alsWhere As New List(Of String)
            For Each spParam As SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                ElseIf TypeOf spParam.Value Is String Then
                    ' LIKE applies only to String values.
                    alsWhere.Add("[" & spParam.ParameterName.Trim("@") & "] LIKE " & spParam.ParameterName)
                Else
                    alsWhere.Add("[" & spParam.ParameterName.Trim("@") & "] = " & spParam.ParameterName)
                End If
            Next
            If alsWhere.Count > 0 Then strSql &= " WHERE " & Join(alsWhere.ToArray, " AND ")

            Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)

                scCommand.Parameters.AddRange(aspParams)

                Using sdaAdapter As New SqlDataAdapter(scCommand)

                    dtStores = New clsDtStores
                    sdaAdapter.Fill(dtStores)

                End Using
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetDataTable: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return dtStores
    End Function

    ''' <summary>
    ''' Get a populated clsDtStores object for a record in the "Stores" table using field-matching with LIKE instead of =
    ''' </summary>
    ''' <param name="scConnection">Existing SqlConnection</param>
    ''' <param name="stTransaction">Existing SqlTransaction</param>
    ''' <param name="aspParams">Array of one or more SqlParameters used for record selection - parameter names should match database field names</param>
    ''' <returns>Populated clsDtStores object</returns>
    Friend Shared Function GetDataTableLikeSort( _
                    strOrderBy As String, _
                    scConnection As SqlConnection, _
                    stTransaction As SqlTransaction, _
                    ParamArray aspParams As SqlParameter() _
                    ) As clsDtStores
        ' Pattern filter plus sort inside the caller's transaction.
        Dim dtStores As clsDtStores
        Try

            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores]"

            Dim alsWhere As New List(Of String)
            For Each spParam As SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                ElseIf TypeOf spParam.Value Is String Then
                    alsWhere.Add("[" & spParam.ParameterName.Trim("@") & "] LIKE " & spParam.ParameterName)
                Else
                    alsWhere.Add("[" & spParam.ParameterName.Trim("@") & "] = " & spParam.ParameterName)
                End If
            Next
            If alsWhere.Count > 0 Then strSql &= " WHERE " & Join(alsWhere.ToArray, " AND ")

            ' A Nothing or empty clause leaves a bare ORDER BY, which the server rejects.
            strSql &= " ORDER BY " & CheckOrderBy(strOrderBy)

            Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)

                scCommand.Parameters.AddRange(aspParams)

                Using sdaAdapter As New SqlDataAdapter(scCommand)

                    dtStores = New clsDtStores
                    sdaAdapter.Fill(dtStores)

                End Using
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetDataTable: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return dtStores
    End Function

    ''' <summary>
    ''' Get a populated clsDtStores object for a record in the "Stores" table.
    ''' </summary>
    ''' <param name="scConnection">Existing SqlConnection</param>
    ''' <param name="stTransaction">Existing SqlTransaction</param>
    ''' <param name="guidID">Database field: ID</param>
    ''' <returns>Populated clsDtStores object</returns>
    Friend Shared Function GetDataTable( _
                    scConnection As SqlConnection, _
                    stTransaction As SqlTransaction, _
                    guidID As Guid _
                    ) As clsDtStores
        ' Key lookup into a table inside the caller's transaction.
        Dim dtStores As clsDtStores
        Try

            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores] WHERE [ID] = @ID"

            Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)

                scCommand.Parameters.AddWithValue("@ID", guidID)

                Using sdaAdapter As New SqlDataAdapter(scCommand)

                    dtStores = New clsDtStores
                    sdaAdapter.Fill(dtStores)

                End Using
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetDataTable: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return dtStores
    End Function

    ''' <summary>
    ''' Get a populated clsDtStores object for a record in the "Stores" table.
    ''' </summary>
    ''' <param name="strOrderBy">String containing the ORDER BY clause</param>
    ''' <param name="scConnection">Existing SqlConnection</param>
    ''' <param name="stTransaction">Existing SqlTransaction</param>
    ''' <param name="guidID">Database field: ID</param>
    ''' <returns>Populated clsDtStores object</returns>
    Friend Shared Function GetDataTableSort( _
                    strOrderBy As String, _
                    scConnection As SqlConnection, _
                    stTransaction As SqlTransaction, _
                    guidID As Guid _
                    ) As clsDtStores
        ' Key lookup with a sort clause inside the caller's transaction.
        Dim dtStores As clsDtStores
        Try

            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores] " & _
                "WHERE [ID] = @ID " & _
                "ORDER BY " & CheckOrderBy(strOrderBy)

            Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)

                scCommand.Parameters.AddWithValue("@ID", guidID)

                Using sdaAdapter As New SqlDataAdapter(scCommand)

                    dtStores = New clsDtStores
                    sdaAdapter.Fill(dtStores)

                End Using
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetDataTable: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return dtStores
    End Function

    ''' <summary>
    ''' Get a populated clsDsStores object containing all records in the "Stores" table.
    ''' </summary>
    ''' <param name="scConnection">Existing SqlConnection</param>
    ''' <param name="stTransaction">Existing SqlTransaction</param>
    ''' <returns>Populated clsDsStores object</returns>
    Friend Shared Function GetDataSet( _
                    scConnection As SqlConnection, _
                    stTransaction As SqlTransaction _
                    ) As clsDsStores
        ' Whole table into a DataSet inside the caller's transaction.
        Dim dsStores As clsDsStores
        Try

            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores]"

            Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)

                Using sdaAdapter As New SqlDataAdapter(scCommand)

                    dsStores = New clsDsStores
                    sdaAdapter.Fill(dsStores, "Stores")

                End Using
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetDataSet: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return dsStores
    End Function

    ''' <summary>
    ''' Get a populated clsDsStores object containing all records in the "Stores" table.
    ''' </summary>
    ''' <param name="strOrderBy">String containing the ORDER BY clause</param>
    ''' <param name="scConnection">Existing SqlConnection</param>
    ''' <param name="stTransaction">Existing SqlTransaction</param>
    ''' <returns>Populated clsDsStores object</returns>
    Friend Shared Function GetDataSetSort( _
                    strOrderBy As String, _
                    scConnection As SqlConnection, _
                    stTransaction As SqlTransaction _
                    ) As clsDsStores
        ' Sorted whole table into a DataSet inside the caller's transaction.
        Dim dsStores As clsDsStores
        Try

            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores]" & _
                " ORDER BY " & CheckOrderBy(strOrderBy)

            Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)

                Using sdaAdapter As New SqlDataAdapter(scCommand)

                    dsStores = New clsDsStores
                    sdaAdapter.Fill(dsStores, "Stores")

                End Using
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetDataSet: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return dsStores
    End Function

    ''' <summary>
    ''' Get a populated clsDsStores object for a record in the "Stores" table.
    ''' </summary>
    ''' <param name="scConnection">Existing SqlConnection</param>
    ''' <param name="stTransaction">Existing SqlTransaction</param>
    ''' <param name="aspParams">Array of one or more SqlParameters used for record selection - parameter names should match database field names</param>
    ''' <returns>Populated clsDsStores object</returns>
    Friend Shared Function GetDataSet( _
                  scConnection As SqlConnection, _
                  stTransaction As SqlTransaction, _
                  ParamArray aspParams As SqlParameter() _
                  ) As clsDsStores
        ' Exact-match filter into a DataSet inside the caller's transaction.
        Dim dsStores As clsDsStores
        Try

            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores]"

            Dim alsWhere As New List(Of String)
            For Each spParam As SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                Else
                    alsWhere.Add("[" & spParam.ParameterName.Trim("@") & "] = " & spParam.ParameterName)
                End If
            Next
            If alsWhere.Count > 0 Then strSql &= " WHERE " & Join(alsWhere.ToArray, " AND ")

            Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)

                ' Each parameter object must be new to this command.
                scCommand.Parameters.AddRange(aspParams)

                Using sdaAdapter As New SqlDataAdapter(scCommand)

                    dsStores = New clsDsStores
                    sdaAdapter.Fill(dsStores, "Stores")

                End Using
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetDataSet: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return dsStores
    End Function

    ''' <summary>
    ''' Get a populated clsDsStores object for a record in the "Stores" table.
    ''' </summary>
    ''' <param name="strOrderBy">String containing the ORDER BY clause</param>
    ''' <param name="scConnection">Existing SqlConnection</param>
    ''' <param name="stTransaction">Existing SqlTransaction</param>
    ''' <param name="aspParams">Array of one or more SqlParameters used for record selection - parameter names should match database field names</param>
    ''' <returns>Populated clsDsStores object</returns>
    Friend Shared Function GetDataSetSort( _
                  strOrderBy As String, _
                  scConnection As SqlConnection, _
                  stTransaction As SqlTransaction, _
                  ParamArray aspParams As SqlParameter() _
                  ) As clsDsStores
        ' Exact-match filter and sort into a DataSet inside the caller's transaction.
        Dim dsStores As clsDsStores
        Try

            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores]"

            Dim alsWhere As New List(Of String)
            For Each spParam As SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                Else
                    alsWhere.Add("[" & spParam.ParameterName.Trim("@") & "] = " & spParam.ParameterName)
                End If
            Next
            If alsWhere.Count > 0 Then strSql &= " WHERE " & Join(alsWhere.ToArray, " AND ")

            ' ORDER BY must follow WHERE.
            strSql &= " ORDER BY " & CheckOrderBy(strOrderBy)

            Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)

                scCommand.Parameters.AddRange(aspParams)

                Using sdaAdapter As New SqlDataAdapter(scCommand)

                    dsStores = New clsDsStores
                    sdaAdapter.Fill(dsStores, "Stores")

                End Using
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetDataSet: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return dsStores
    End Function

    ''' <summary>
    ''' Get a populated clsDsStores object using field-matching with LIKE instead of =
    ''' </summary>
    ''' <param name="scConnection">Existing SqlConnection</param>
    ''' <param name="stTransaction">Existing SqlTransaction</param>
    ''' <param name="aspParams">Array of one or more SqlParameters used for record selection - parameter names should match database field names</param>
    ''' <returns>Populated clsDsStores object</returns>
    Friend Shared Function GetDataSetLike( _
                  scConnection As SqlConnection, _
                  stTransaction As SqlTransaction, _
                  ParamArray aspParams As SqlParameter() _
                  ) As clsDsStores
        ' Pattern filter into a DataSet inside the caller's transaction.
        Dim dsStores As clsDsStores
        Try

            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores]"

            Dim alsWhere As New List(Of String)
            For Each spParam As SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                ElseIf TypeOf spParam.Value Is String Then
                    ' The caller's wildcards decide how much of the value must match.
                    alsWhere.Add("[" & spParam.ParameterName.Trim("@") & "] LIKE " & spParam.ParameterName)
                Else
                    alsWhere.Add("[" & spParam.ParameterName.Trim("@") & "] = " & spParam.ParameterName)
                End If
            Next
            If alsWhere.Count > 0 Then strSql &= " WHERE " & Join(alsWhere.ToArray, " AND ")

            Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)

                scCommand.Parameters.AddRange(aspParams)

                Using sdaAdapter As New SqlDataAdapter(scCommand)

                    dsStores = New clsDsStores
                    sdaAdapter.Fill(dsStores, "Stores")

                End Using
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetDataSet: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return dsStores
    End Function

    ''' <summary>
    ''' Get a populated clsDsStores object for a record in the "Stores" table.
    ''' </summary>
    ''' <param name="strOrderBy">String containing the ORDER BY clause</param>
    ''' <param name="scConnection">Existing SqlConnection</param>
    ''' <param name="stTransaction">Existing SqlTransaction</param>
    ''' <param name="aspParams">Array of one or more SqlParameters used for record selection - parameter names should match database field names</param>
    ''' <returns>Populated clsDsStores object</returns>
    Friend Shared Function GetDataSetLikeSort( _
                  strOrderBy As String, _
                  scConnection As SqlConnection, _
                  stTransaction As SqlTransaction, _
                  ParamArray aspParams As SqlParameter() _
                  ) As clsDsStores
        ' Pattern filter and sort into a DataSet inside the caller's transaction.
        Dim dsStores As clsDsStores
        Try

            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores]"

            Dim alsWhere As New List(Of String)
            For Each spParam As SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                ElseIf TypeOf spParam.Value Is String Then
                    alsWhere.Add("[" & spParam.ParameterName.Trim("@") & "] LIKE " & spParam.ParameterName)
                Else
                    alsWhere.Add("[" & spParam.ParameterName.Trim("@") & "] = " & spParam.ParameterName)
                End If
            Next
            If alsWhere.Count > 0 Then strSql &= " WHERE " & Join(alsWhere.ToArray, " AND ")

            strSql &= " ORDER BY " & CheckOrderBy(strOrderBy)

            Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)

                scCommand.Parameters.AddRange(aspParams)

                Using sdaAdapter As New SqlDataAdapter(scCommand)

                    dsStores = New clsDsStores
                    sdaAdapter.Fill(dsStores, "Stores")

                End Using
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetDataSet: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return dsStores
    End Function

    ''' <summary>
    ''' Get a populated clsDsStores object for a record in the "Stores" table.
    ''' </summary>
    ''' <param name="scConnection">Existing SqlConnection</param>
    ''' <param name="stTransaction">Existing SqlTransaction</param>
    ''' <param name="guidID">Database field: ID</param>
    ''' <returns>Populated clsDsStores object</returns>
    Friend Shared Function GetDataSet( _
                      scConnection As SqlConnection, _
                      stTransaction As SqlTransaction, _
                      guidID As Guid _
                      ) As clsDsStores
        ' Key lookup into a DataSet inside the caller's transaction.
        Dim dsStores As clsDsStores
        Try

            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores] WHERE [ID] = @ID"

            Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)

                scCommand.Parameters.AddWithValue("@ID", guidID)

                Using sdaAdapter As New SqlDataAdapter(scCommand)

                    dsStores = New clsDsStores
                    sdaAdapter.Fill(dsStores, "Stores")

                End Using
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetDataSet: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return dsStores
    End Function

    ''' <summary>
    ''' Get a populated clsDsStores object for a record in the "Stores" table.
    ''' </summary>
    ''' <param name="scConnection">Existing SqlConnection</param>
    ''' <param name="stTransaction">Existing SqlTransaction</param>
    ''' <param name="guidID">Database field: ID</param>
    ''' <returns>Populated clsDsStores object</returns>
    Friend Shared Function GetRecord( _
                      scConnection As SqlConnection, _
                      stTransaction As SqlTransaction, _
                      guidID As Guid _
                      ) As clsDsStores
        ' Same as GetDataSet with a transaction and guidID, with errors reported under
        ' GetRecord.
        Dim dsStores As clsDsStores
        Try

            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores] WHERE [ID] = @ID"

            Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)

                scCommand.Parameters.AddWithValue("@ID", guidID)

                Using sdaAdapter As New SqlDataAdapter(scCommand)

                    dsStores = New clsDsStores
                    sdaAdapter.Fill(dsStores, "Stores")

                End Using
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetRecord: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return dsStores
    End Function

    ''' <summary>
    ''' Get a populated clsDsStores object for a record in the "Stores" table.
    ''' </summary>
    ''' <param name="scConnection">Existing SqlConnection</param>
    ''' <param name="stTransaction">Existing SqlTransaction</param>
    ''' <param name="aspParams">Array of one or more SqlParameters used for record selection - parameter names should match database field names</param>
    ''' <returns>Populated clsDsStores object</returns>
    Friend Shared Function GetRecord( _
                  scConnection As SqlConnection, _
                  stTransaction As SqlTransaction, _
                  ParamArray aspParams As SqlParameter() _
                  ) As clsDsStores
        ' Exact-match filter into a DataSet inside the caller's transaction, reported under
        ' GetRecord.
        Dim dsStores As clsDsStores
        Try

            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores]"

            Dim alsWhere As New List(Of String)
            For Each spParam As SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                Else
                    alsWhere.Add("[" & spParam.ParameterName.Trim("@") & "] = " & spParam.ParameterName)
                End If
            Next
            If alsWhere.Count > 0 Then strSql &= " WHERE " & Join(alsWhere.ToArray, " AND ")

            Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)

                scCommand.Parameters.AddRange(aspParams)

                Using sdaAdapter As New SqlDataAdapter(scCommand)

                    dsStores = New clsDsStores
                    sdaAdapter.Fill(dsStores, "Stores")

                End Using
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetRecord: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return dsStores
    End Function

    ''' <summary>
    ''' Get a populated clsDsStores object for a record in the "Stores" table using field-matching with LIKE instead of =
    ''' </summary>
    ''' <param name="scConnection">Existing SqlConnection</param>
    ''' <param name="stTransaction">Existing SqlTransaction</param>
    ''' <param name="aspParams">Array of one or more SqlParameters used for record selection - parameter names should match database field names</param>
    ''' <returns>Populated clsDsStores object</returns>
    Friend Shared Function GetRecordLike( _
                  scConnection As SqlConnection, _
                  stTransaction As SqlTransaction, _
                  ParamArray aspParams As SqlParameter() _
                  ) As clsDsStores
        ' Pattern filter into a DataSet inside the caller's transaction, reported under
        ' GetRecord.
        Dim dsStores As clsDsStores
        Try

            Dim strSql As String = "SELECT " & _
                "[ID], [Name], [EntityCode], [RivetCode] " & _
                "FROM [Stores]"

            Dim alsWhere As New List(Of String)
            For Each spParam As SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                ElseIf TypeOf spParam.Value Is String Then
                    alsWhere.Add("[" & spParam.ParameterName.Trim("@") & "] LIKE " & spParam.ParameterName)
                Else
                    alsWhere.Add("[" & spParam.ParameterName.Trim("@") & "] = " & spParam.ParameterName)
                End If
            Next
            If alsWhere.Count > 0 Then strSql &= " WHERE " & Join(alsWhere.ToArray, " AND ")

            Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)

                scCommand.Parameters.AddRange(aspParams)

                Using sdaAdapter As New SqlDataAdapter(scCommand)

                    dsStores = New clsDsStores
                    sdaAdapter.Fill(dsStores, "Stores")

                End Using
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.GetRecord: Error retrieving data from table ""Stores"": " & ex.Message, ex)

        End Try

        Return dsStores
    End Function

#End Region

#Region "Delete Record"

    ''' <summary>
    ''' Delete a single record from the "Stores" table.
    ''' </summary>
    ''' <param name="guidID">Database field: ID</param>
    Friend Shared Sub Delete( _
                        guidID As Guid _
                        )
        ' Opens its own connection, so the delete commits on its own, independent of any
        ' caller transaction.
        Try

            ' A guidID that matches no row deletes nothing, and no error is raised.
            Dim strSql As String = "DELETE FROM " & _
                "[Stores] WHERE [ID] = @ID"

            Using scConnection As New SqlConnection(g_strConnectionString)
                scConnection.Open()

                Using scCommand As New SqlCommand(strSql, scConnection)

                    ' A Guid value is sent as a uniqueidentifier.
                    scCommand.Parameters.AddWithValue("@ID", guidID)

                    scCommand.ExecuteNonQuery()

                End Using

                scConnection.Close()
            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            ' Server errors, such as a row still referenced elsewhere, arrive here wrapped
            ' with the original as InnerException.
            Throw New ApplicationException("clsDbStores.Delete: Error deleting data from table ""Stores"": " & ex.Message, ex)

        End Try

    End Sub

    ''' <summary>
    ''' Delete a single record from the "Stores" table.
    ''' </summary>
    ''' <param name="scConnection">Existing SqlConnection</param>
    ''' <param name="guidID">Database field: ID</param>
    Friend Shared Sub Delete( _
                        scConnection As SqlConnection, _
                        guidID As Guid _
                        )
        ' Deletes on the caller's open connection; this throws if the connection is closed or
        ' has a pending transaction.
        Try

            Dim strSql As String = "DELETE FROM " & _
                "[Stores] WHERE [ID] = @ID"

            Using scCommand As New SqlCommand(strSql, scConnection)

                scCommand.Parameters.AddWithValue("@ID", guidID)

                ' The count of affected rows is not read, so an unknown ID passes silently.
                scCommand.ExecuteNonQuery()

            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.Delete: Error deleting data from table ""Stores"": " & ex.Message, ex)

        End Try

    End Sub

    ''' <summary>
    ''' Delete a single record from the "Stores" table.
    ''' </summary>
    ''' <param name="scConnection">Existing SqlConnection</param>
    ''' <param name="stTransaction">Existing SqlTransaction</param>
    ''' <param name="guidID">Database field: ID</param>
    Friend Shared Sub Delete( _
                        scConnection As SqlConnection, _
                        stTransaction As SqlTransaction, _
                        guidID As Guid _
                        )
        ' The delete is undone if the caller rolls back stTransaction.
        Try

            Dim strSql As String = "DELETE FROM " & _
                "[Stores] WHERE [ID] = @ID"

            Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)

                scCommand.Parameters.AddWithValue("@ID", guidID)

                scCommand.ExecuteNonQuery()

            End Using

        Catch tex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbStores.Delete: Error deleting data from table ""Stores"": " & ex.Message, ex)

        End Try

    End Sub

#End Region

#End Region

#Region "Complex Methods"

    ''' <summary>
    ''' Gets a list of all Stores from the database sorted by EntityCode in ascending order.
    ''' </summary>
    ''' <returns>DataTable of Stores</returns>
    Friend Shared Function GetStores() As DataTable

        ' Returns an untyped table of stores for listing.
        Try

            ' Name is not selected. Rows with a NULL EntityCode sort first under ascending
            ' order in SQL Server.
            Dim strSql As String = "SELECT [ID], [EntityCode], [RivetCode] FROM [Stores] ORDER BY [EntityCode] ASC"

            Using scConnection As New SqlConnection( _
                    g_strConnectionString)
                scConnection.Open()

                Using scCommand As New SqlCommand(strSql, scConnection)

                    Using sdaAdapter As New SqlDataAdapter( _
                        scCommand)

                        ' This is a plain DataTable, not clsDtStores, so its rows have no
                        ' typed accessors.
                        Dim dtStores As New DataTable("Stores")

                        sdaAdapter.Fill(dtStores)

                        ' Returning inside the Using blocks still disposes the adapter,
                        ' command and connection on the way out.
                        Return dtStores

                    End Using

                End Using

                scConnection.Close()
            End Using

        Catch ex As Exception
            ' This method has only one Catch, so every error is wrapped here under GetStores.
            Throw New ApplicationException( _
                "clsDbStores.GetStores: " & _
                "Error retrieving data from table ""Stores"": " & _
                ex.Message, _
                ex)

        End Try

    End Function

#End Region

#Region "Helpers"

    ''' <summary>
    ''' Ensures an ORDER BY clause holds only column names, sort directions and separators.
    ''' </summary>
    ''' <param name="strOrderBy">String containing the ORDER BY clause</param>
    ''' <returns>The unchanged ORDER BY clause</returns>
    Private Shared Function CheckOrderBy(strOrderBy As String) As String
        ' Each comma-separated item must be one column name, plain or in square brackets,
        ' optionally dotted, followed by at most ASC or DESC, so "[Name] ASC, [EntityCode] DESC"
        ' is accepted while anything holding ';', '(', a quote, '-' or a further word is
        ' rejected. Nothing and "" both pass the check, and the caller then sends "ORDER BY "
        ' with no column after it, which the server rejects when the command runs.
        If strOrderBy IsNot Nothing AndAlso Not clsMethods.IsColumnSortList(strOrderBy, True) Then
            Throw New ApplicationException("Invalid ORDER BY clause.")
        End If
        Return strOrderBy
    End Function

#End Region

End Class
