Imports System.Data.SqlClient

'''<summary>
'''Data access class for table "ItemPickings".
'''</summary>
Friend NotInheritable Class clsDbItemPickings

#Region "INSERT"

    ''' <summary>
    ''' Inserts one row on a connection that is opened and closed here, and returns the new key. The
    ''' key is made on the client with Guid.NewGuid, so the caller has it without reading it back.
    ''' It is returned only after the insert has run without error.
    ''' </summary>
    Friend Shared Function Insert(ByVal strReference As String, _
                                  ByVal strBranchName As String, _
                                  ByVal strComment As String, _
                                  ByVal blnIsActive As System.Nullable(Of Boolean), _
                                  ByVal dtDateCreated As System.Nullable(Of DateTime)) As System.Guid

        ' The Try covers building the SQL text, opening the connection and running the insert. A
        ' caller therefore sees only two outcomes from any failure here: ThreadAbortException, or
        ' an ApplicationException that wraps the inner error.
        Try

            ' strSQL is fixed text with no caller input joined into it. The six values reach the
            ' server only through the parameters bound below.
            Dim strSQL As String

            ' The column list and the VALUES list must stay in the same order. Every parameter
            ' named here must be added below, or the server rejects the statement for an
            ' undeclared variable.
            strSQL = "INSERT INTO [ItemPickings] ([ID]" & _
                                                ", [Reference]" & _
                                                ", [BranchName]" & _
                                                ", [Comment]" & _
                                                ", [IsActive]" & _
                                                ", [DateCreated]" & _
                                                ") VALUES (@ID" & _
                                                ", @Reference" & _
                                                ", @BranchName" & _
                                                ", @Comment" & _
                                                ", @IsActive" & _
                                                ", @DateCreated" & _
                                                ")"

            ' The key is held only in this local until ExecuteNonQuery succeeds. If any later step
            ' throws, the value is dropped and never returned, and a retry makes a different key.
            Dim guidID As System.Guid

            ' NewGuid runs before the connection opens, so making the key costs no round trip and
            ' does not depend on the server.
            guidID = System.Guid.NewGuid()

            ' g_strConnectionString is read on every call, so a change to it takes effect on the
            ' next call.
            Using scConnection As New SqlConnection(g_strConnectionString)

                ' A malformed g_strConnectionString fails in the SqlConnection constructor, and an
                ' unreachable server fails here. Both are inside the Try and come out as
                ' ApplicationException with the SqlClient error as InnerException.
                scConnection.Open()

                ' The command carries no transaction object, so no caller can roll this insert
                ' back once ExecuteNonQuery has returned.
                Using scCommand As New SqlCommand(strSQL, scConnection)

                    ' Declaring UniqueIdentifier explicitly keeps the key from being sent as any
                    ' other type.
                    scCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID

                    ' Nothing becomes DBNull.Value because ADO.NET does not send a parameter whose
                    ' Value is Nothing, and the server then reports it as not supplied. The column
                    ' is stored as NULL.
                    If strReference Is Nothing Then
                        ' Declaring the parameter with DBNull, rather than leaving it out, keeps
                        ' @Reference defined for the statement text. The INSERT names it whether
                        ' or not a value exists.
                        scCommand.Parameters.Add("@Reference", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        ' No size is given, so the parameter length follows the string. An empty
                        ' string is stored as an empty string, not as NULL.
                        scCommand.Parameters.Add("@Reference", SqlDbType.NVarChar).Value = strReference
                    End If

                    ' BranchName follows the same rule as Reference: Nothing is stored as NULL,
                    ' and an empty string is stored as an empty string.
                    If strBranchName Is Nothing Then
                        scCommand.Parameters.Add("@BranchName", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        ' The string is sent as given. For example, " North " keeps its spaces and
                        ' case, and any trimming is left to the caller.
                        scCommand.Parameters.Add("@BranchName", SqlDbType.NVarChar).Value = strBranchName
                    End If

                    ' Comment uses the same Nothing-to-NULL rule. If the column is narrower than
                    ' the text, the server rejects the whole insert rather than storing part of
                    ' it.
                    If strComment Is Nothing Then
                        scCommand.Parameters.Add("@Comment", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@Comment", SqlDbType.NVarChar).Value = strComment
                    End If

                    ' A Nullable without a value maps to NULL in the same way. True and False go
                    ' to the server as bit 1 and 0.
                    If Not blnIsActive.HasValue Then
                        ' A row stored with NULL IsActive never appears in GetItemPickingList or
                        ' GetAllBranches, because both filter on [IsActive]=1.
                        scCommand.Parameters.Add("@IsActive", SqlDbType.Bit).Value = DBNull.Value
                    Else
                        ' A Nullable(Of Boolean) that has a value boxes to a plain Boolean, which
                        ' the Bit parameter sends as 1 or 0.
                        scCommand.Parameters.Add("@IsActive", SqlDbType.Bit).Value = blnIsActive
                    End If

                    If Not dtDateCreated.HasValue Then
                        ' A NULL DateCreated also keeps the row out of the date-filtered lists,
                        ' because BETWEEN and the range test in GetAllBranches are never true for
                        ' NULL.
                        scCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = DBNull.Value
                    Else
                        ' SqlDbType.DateTime accepts only years 1753 to 9999 and keeps time to
                        ' about 3 ms. DateTime.MinValue therefore fails before reaching the
                        ' server, and fractions are rounded; for example, 10:15:30.001 is stored
                        ' as 10:15:30.000.
                        scCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = dtDateCreated
                    End If

                    ' The affected-row count is not read; success only means that no exception was
                    ' raised.
                    scCommand.ExecuteNonQuery()

                End Using

                ' Dispose at End Using would close the connection too. Either way it goes back to
                ' the pool when pooling is on.
                scConnection.Close()

            End Using

            ' This line is reached only after ExecuteNonQuery returned and both Using blocks have
            ' closed. The caller can then use the key at once with another overload, for example
            ' GetDataRow(guidID).
            Return guidID

        Catch tae As Threading.ThreadAbortException

            ' ThreadAbortException is rethrown unchanged so that an aborting thread is not
            ' reported as a data error.
            Throw

        Catch exc As Exception

            ' Every other failure, including SqlException and parameter conversion errors, is
            ' wrapped with the method name. The original exception stays in InnerException.
            Throw New ApplicationException("clsDbItemPickings.Insert: Error inserting record to table ""ItemPickings"": " & exc.Message, exc)

        End Try

    End Function

    ''' <summary>
    ''' Same insert, but with a key the caller supplies, so the key is fixed before the row exists.
    ''' Nothing here checks that the key is new.
    ''' </summary>
    Friend Shared Sub Insert(ByVal guidID As System.Guid, _
                             ByVal strReference As String, _
                             ByVal strBranchName As String, _
                             ByVal strComment As String, _
                             ByVal blnIsActive As System.Nullable(Of Boolean), _
                             ByVal dtDateCreated As System.Nullable(Of DateTime))

        ' No key is made in this overload. guidID is written exactly as the caller gives it.
        Try

            Dim strSQL As String

            ' The statement text is the same in all six Insert overloads. A column added to one
            ' must be added to every one, together with its parameter binding.
            strSQL = "INSERT INTO [ItemPickings] ([ID]" & _
                                                ", [Reference]" & _
                                                ", [BranchName]" & _
                                                ", [Comment]" & _
                                                ", [IsActive]" & _
                                                ", [DateCreated]" & _
                                                ") VALUES (@ID" & _
                                                ", @Reference" & _
                                                ", @BranchName" & _
                                                ", @Comment" & _
                                                ", @IsActive" & _
                                                ", @DateCreated" & _
                                                ")"

            ' The connection is opened and closed here, as in the first overload. This insert
            ' therefore cannot join a caller's transaction; the stTransaction overloads exist for
            ' that case.
            Using scConnection As New SqlConnection(g_strConnectionString)

                scConnection.Open()

                Using scCommand As New SqlCommand(strSQL, scConnection)

                    ' Because the caller chooses the key, it can be recorded elsewhere before this
                    ' call. It matches this row once the insert succeeds.
                    scCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID

                    If strReference Is Nothing Then
                        ' The same DBNull rule applies as in the first overload. Nothing becomes
                        ' NULL, and the parameter is still declared.
                        scCommand.Parameters.Add("@Reference", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@Reference", SqlDbType.NVarChar).Value = strReference
                    End If

                    If strBranchName Is Nothing Then
                        scCommand.Parameters.Add("@BranchName", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@BranchName", SqlDbType.NVarChar).Value = strBranchName
                    End If

                    If strComment Is Nothing Then
                        scCommand.Parameters.Add("@Comment", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@Comment", SqlDbType.NVarChar).Value = strComment
                    End If

                    If Not blnIsActive.HasValue Then
                        scCommand.Parameters.Add("@IsActive", SqlDbType.Bit).Value = DBNull.Value
                    Else
                        ' The Bit parameter receives the boxed Boolean when blnIsActive has a
                        ' value.
                        scCommand.Parameters.Add("@IsActive", SqlDbType.Bit).Value = blnIsActive
                    End If

                    If Not dtDateCreated.HasValue Then
                        scCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = DBNull.Value
                    Else
                        ' The DateTime range and rounding described in the first overload apply
                        ' here as well.
                        scCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = dtDateCreated
                    End If

                    ' If the server rejects the row, this throws and nothing is written, because
                    ' this one statement is the only work the method does.
                    scCommand.ExecuteNonQuery()

                End Using

                ' This line is reached only on success. On an exception, End Using still closes
                ' the connection before the catch runs.
                scConnection.Close()

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            ' All six Insert overloads use the same message text. The stack trace of the wrapping
            ' exception is what tells them apart.
            Throw New ApplicationException("clsDbItemPickings.Insert: Error inserting record to table ""ItemPickings"": " & exc.Message, exc)

        End Try

    End Sub

    ''' <summary>
    ''' Inserts on a connection the caller owns, which must already be open, because ExecuteNonQuery
    ''' does not open it and this method never closes it. If a transaction is pending on that
    ''' connection, use the overload that takes it, because SqlClient refuses a command without that
    ''' transaction.
    ''' </summary>
    Friend Shared Function Insert(ByVal scConnection As SqlConnection, _
                                  ByVal strReference As String, _
                                  ByVal strBranchName As String, _
                                  ByVal strComment As String, _
                                  ByVal blnIsActive As System.Nullable(Of Boolean), _
                                  ByVal dtDateCreated As System.Nullable(Of DateTime)) As System.Guid

        ' Nothing here checks scConnection.State. A closed connection fails at ExecuteNonQuery,
        ' and the failure is wrapped like any other error.
        Try

            Dim strSQL As String

            strSQL = "INSERT INTO [ItemPickings] ([ID]" & _
                                                ", [Reference]" & _
                                                ", [BranchName]" & _
                                                ", [Comment]" & _
                                                ", [IsActive]" & _
                                                ", [DateCreated]" & _
                                                ") VALUES (@ID" & _
                                                ", @Reference" & _
                                                ", @BranchName" & _
                                                ", @Comment" & _
                                                ", @IsActive" & _
                                                ", @DateCreated" & _
                                                ")"

            ' The key is made locally as in the first overload. A failed insert discards it, and a
            ' retry on the same connection gets a different one.
            Dim guidID As System.Guid

            ' NewGuid comes before the command exists, so the key is known even if building the
            ' command fails.
            guidID = System.Guid.NewGuid()

            ' Only the command is disposed; the connection stays open for the caller's next step.
            Using scCommand As New SqlCommand(strSQL, scConnection)

                ' The parameters are bound exactly as in the overload that owns its connection.
                ' Only ownership of the connection differs.
                scCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID

                If strReference Is Nothing Then
                    scCommand.Parameters.Add("@Reference", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@Reference", SqlDbType.NVarChar).Value = strReference
                End If

                If strBranchName Is Nothing Then
                    scCommand.Parameters.Add("@BranchName", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@BranchName", SqlDbType.NVarChar).Value = strBranchName
                End If

                If strComment Is Nothing Then
                    scCommand.Parameters.Add("@Comment", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@Comment", SqlDbType.NVarChar).Value = strComment
                End If

                If Not blnIsActive.HasValue Then
                    scCommand.Parameters.Add("@IsActive", SqlDbType.Bit).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@IsActive", SqlDbType.Bit).Value = blnIsActive
                End If

                If Not dtDateCreated.HasValue Then
                    scCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = dtDateCreated
                End If

                ' The statement runs under whatever session state scConnection carries, such as
                ' its current database. That state is set by the caller, not here.
                scCommand.ExecuteNonQuery()

            End Using

            ' The key is returned while scConnection is still open, so the caller can read the row
            ' back on the same connection with GetDataRow(scConnection, guidID).
            Return guidID

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            ' On failure scConnection stays open as well. Closing it is left to the caller in
            ' every case.
            Throw New ApplicationException("clsDbItemPickings.Insert: Error inserting record to table ""ItemPickings"": " & exc.Message, exc)

        End Try

    End Function

    ''' <summary>
    ''' Inserts with the caller's key on the caller's already open connection; the connection is
    ''' left open.
    ''' </summary>
    Friend Shared Sub Insert(ByVal scConnection As SqlConnection, _
                             ByVal guidID As System.Guid, _
                             ByVal strReference As String, _
                             ByVal strBranchName As String, _
                             ByVal strComment As String, _
                             ByVal blnIsActive As System.Nullable(Of Boolean), _
                             ByVal dtDateCreated As System.Nullable(Of DateTime))

        ' This is the thinnest Insert: the caller supplies both connection and key, and nothing is
        ' opened, closed or generated here.
        Try

            Dim strSQL As String

            strSQL = "INSERT INTO [ItemPickings] ([ID]" & _
                                                ", [Reference]" & _
                                                ", [BranchName]" & _
                                                ", [Comment]" & _
                                                ", [IsActive]" & _
                                                ", [DateCreated]" & _
                                                ") VALUES (@ID" & _
                                                ", @Reference" & _
                                                ", @BranchName" & _
                                                ", @Comment" & _
                                                ", @IsActive" & _
                                                ", @DateCreated" & _
                                                ")"

            Using scCommand As New SqlCommand(strSQL, scConnection)

                ' A caller-chosen key lets several rows written on one connection refer to each
                ' other before any of them is read back.
                scCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID

                If strReference Is Nothing Then
                    scCommand.Parameters.Add("@Reference", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@Reference", SqlDbType.NVarChar).Value = strReference
                End If

                If strBranchName Is Nothing Then
                    scCommand.Parameters.Add("@BranchName", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@BranchName", SqlDbType.NVarChar).Value = strBranchName
                End If

                If strComment Is Nothing Then
                    scCommand.Parameters.Add("@Comment", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@Comment", SqlDbType.NVarChar).Value = strComment
                End If

                If Not blnIsActive.HasValue Then
                    scCommand.Parameters.Add("@IsActive", SqlDbType.Bit).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@IsActive", SqlDbType.Bit).Value = blnIsActive
                End If

                If Not dtDateCreated.HasValue Then
                    scCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = dtDateCreated
                End If

                ' If this throws, including because the connection is closed, the error is wrapped
                ' below and scConnection is left as it was found.
                scCommand.ExecuteNonQuery()

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.Insert: Error inserting record to table ""ItemPickings"": " & exc.Message, exc)

        End Try

    End Sub

    ''' <summary>
    ''' Transactional insert. The row becomes permanent only when the caller commits stTransaction.
    ''' A rollback removes it even though its key has already been returned.
    ''' </summary>
    Friend Shared Function Insert(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, _
                                  ByVal strReference As String, _
                                  ByVal strBranchName As String, _
                                  ByVal strComment As String, _
                                  ByVal blnIsActive As System.Nullable(Of Boolean), _
                                  ByVal dtDateCreated As System.Nullable(Of DateTime)) As System.Guid

        ' This method neither commits nor rolls back. After a failure here, ending stTransaction
        ' is entirely the caller's decision.
        Try

            Dim strSQL As String

            strSQL = "INSERT INTO [ItemPickings] ([ID]" & _
                                                ", [Reference]" & _
                                                ", [BranchName]" & _
                                                ", [Comment]" & _
                                                ", [IsActive]" & _
                                                ", [DateCreated]" & _
                                                ") VALUES (@ID" & _
                                                ", @Reference" & _
                                                ", @BranchName" & _
                                                ", @Comment" & _
                                                ", @IsActive" & _
                                                ", @DateCreated" & _
                                                ")"

            Dim guidID As System.Guid

            ' The key comes from NewGuid, as in the other generated-key overloads, so the caller
            ' needs no read inside the transaction to learn it.
            guidID = System.Guid.NewGuid()

            ' stTransaction must belong to scConnection; SqlClient rejects a transaction from
            ' another connection.
            Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)

                ' All six values travel on one command, so the row is written by a single
                ' statement that belongs to stTransaction.
                scCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID

                If strReference Is Nothing Then
                    scCommand.Parameters.Add("@Reference", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@Reference", SqlDbType.NVarChar).Value = strReference
                End If

                If strBranchName Is Nothing Then
                    scCommand.Parameters.Add("@BranchName", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@BranchName", SqlDbType.NVarChar).Value = strBranchName
                End If

                If strComment Is Nothing Then
                    scCommand.Parameters.Add("@Comment", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@Comment", SqlDbType.NVarChar).Value = strComment
                End If

                If Not blnIsActive.HasValue Then
                    scCommand.Parameters.Add("@IsActive", SqlDbType.Bit).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@IsActive", SqlDbType.Bit).Value = blnIsActive
                End If

                If Not dtDateCreated.HasValue Then
                    scCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = dtDateCreated
                End If

                ' The inserted row is held by stTransaction until commit or rollback. Other
                ' sessions reading that row may therefore wait, depending on their isolation
                ' level.
                scCommand.ExecuteNonQuery()

            End Using

            ' The key is returned while stTransaction is still open, so later calls in the same
            ' transaction can address the new row, for example Update(scConnection, stTransaction,
            ' guid, …).
            Return guidID

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            ' The message is the same as in the non-transactional overloads, so the stack trace
            ' shows whether the failure happened inside a transaction.
            Throw New ApplicationException("clsDbItemPickings.Insert: Error inserting record to table ""ItemPickings"": " & exc.Message, exc)

        End Try

    End Function

    ''' <summary>
    ''' Transactional insert with a key the caller supplies. It is undone by a rollback of
    ''' stTransaction.
    ''' </summary>
    Friend Shared Sub Insert(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, _
                             ByVal guidID As System.Guid, _
                             ByVal strReference As String, _
                             ByVal strBranchName As String, _
                             ByVal strComment As String, _
                             ByVal blnIsActive As System.Nullable(Of Boolean), _
                             ByVal dtDateCreated As System.Nullable(Of DateTime))

        ' This overload combines a caller key with stTransaction. Nothing here opens, closes,
        ' commits or rolls back.
        Try

            Dim strSQL As String

            strSQL = "INSERT INTO [ItemPickings] ([ID]" & _
                                                ", [Reference]" & _
                                                ", [BranchName]" & _
                                                ", [Comment]" & _
                                                ", [IsActive]" & _
                                                ", [DateCreated]" & _
                                                ") VALUES (@ID" & _
                                                ", @Reference" & _
                                                ", @BranchName" & _
                                                ", @Comment" & _
                                                ", @IsActive" & _
                                                ", @DateCreated" & _
                                                ")"

            Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)

                ' Because the key is chosen by the caller, it can appear in other statements of
                ' the same transaction, before or after this one.
                scCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID

                If strReference Is Nothing Then
                    scCommand.Parameters.Add("@Reference", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@Reference", SqlDbType.NVarChar).Value = strReference
                End If

                If strBranchName Is Nothing Then
                    scCommand.Parameters.Add("@BranchName", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@BranchName", SqlDbType.NVarChar).Value = strBranchName
                End If

                If strComment Is Nothing Then
                    scCommand.Parameters.Add("@Comment", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@Comment", SqlDbType.NVarChar).Value = strComment
                End If

                If Not blnIsActive.HasValue Then
                    scCommand.Parameters.Add("@IsActive", SqlDbType.Bit).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@IsActive", SqlDbType.Bit).Value = blnIsActive
                End If

                If Not dtDateCreated.HasValue Then
                    scCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = dtDateCreated
                End If

                ' A failure raises before anything is committed. A rollback of stTransaction then
                ' also undoes any earlier work done in it.
                scCommand.ExecuteNonQuery()

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            ' The wrapped exception leaves stTransaction open, so the caller's own catch can still
            ' roll it back.
            Throw New ApplicationException("clsDbItemPickings.Insert: Error inserting record to table ""ItemPickings"": " & exc.Message, exc)

        End Try

    End Sub

#End Region

#Region "UPDATE"

    ''' <summary>
    ''' Overwrites all five data columns of the row whose ID is guidID. Any argument left as Nothing
    ''' clears that column to NULL, so pass the current values for columns that should stay. An ID
    ''' not in the table updates no row and raises no error.
    ''' </summary>
    Friend Shared Sub Update(ByVal guidID As System.Guid, _
                             ByVal strReference As String, _
                             ByVal strBranchName As String, _
                             ByVal strComment As String, _
                             ByVal blnIsActive As System.Nullable(Of Boolean), _
                             ByVal dtDateCreated As System.Nullable(Of DateTime))

        ' A single UPDATE sets all five data columns at once, so this overload cannot change only
        ' some of them. The ParamArray overload handles partial changes.
        Try

            Dim strSQL As String

            ' The row is matched on ID only, and ID itself is never changed.
            strSQL = "UPDATE [ItemPickings] SET [Reference] = @Reference" & _
                                             ", [BranchName] = @BranchName" & _
                                             ", [Comment] = @Comment" & _
                                             ", [IsActive] = @IsActive" & _
                                             ", [DateCreated] = @DateCreated" & _
                                               " WHERE [ID] = @ID"

            ' Each call gets its own connection from g_strConnectionString, as in Insert. The
            ' change is permanent as soon as ExecuteNonQuery returns.
            Using scConnection As New SqlConnection(g_strConnectionString)

                scConnection.Open()

                Using scCommand As New SqlCommand(strSQL, scConnection)

                    ' @ID appears only in the WHERE clause. guidID selects the row and is never
                    ' written.
                    scCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID

                    If strReference Is Nothing Then
                        scCommand.Parameters.Add("@Reference", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        ' Passing the current Reference back unchanged is the only way to keep it.
                        ' Nothing here reads the row before overwriting it.
                        scCommand.Parameters.Add("@Reference", SqlDbType.NVarChar).Value = strReference
                    End If

                    If strBranchName Is Nothing Then
                        scCommand.Parameters.Add("@BranchName", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@BranchName", SqlDbType.NVarChar).Value = strBranchName
                    End If

                    If strComment Is Nothing Then
                        scCommand.Parameters.Add("@Comment", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@Comment", SqlDbType.NVarChar).Value = strComment
                    End If

                    If Not blnIsActive.HasValue Then
                        scCommand.Parameters.Add("@IsActive", SqlDbType.Bit).Value = DBNull.Value
                    Else
                        ' An IsActive of False is written as 0. The row then drops out of
                        ' GetItemPickingList and GetAllBranches, just as it would with NULL.
                        scCommand.Parameters.Add("@IsActive", SqlDbType.Bit).Value = blnIsActive
                    End If

                    If Not dtDateCreated.HasValue Then
                        scCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = DBNull.Value
                    Else
                        ' The DateTime range applies as on insert. A date outside 1753 to 9999
                        ' fails before the row is touched, and the old values stay.
                        scCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = dtDateCreated
                    End If

                    ' The affected-row count is discarded, so a caller cannot tell an updated row
                    ' from an unknown ID. Reading the row first shows which case applies.
                    scCommand.ExecuteNonQuery()

                End Using

                scConnection.Close()

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            ' Update failures carry their own prefix, so log text shows which operation failed.
            ' InnerException still holds the server's message.
            Throw New ApplicationException("clsDbItemPickings.Update: Error updating record in table ""ItemPickings"": " & exc.Message, exc)

        End Try

    End Sub

    Friend Shared Sub Update(ByVal guidID As System.Guid, ByVal ParamArray aspParams() As SqlParameter)

        Dim strSQL As String

        ' This list collects one "[Column] = @Name" fragment per parameter, in the order the
        ' caller passed them.
        Dim strFields As New List(Of String)

        Try

            ' Names are checked before any connection opens. The ApplicationException thrown here
            ' is wrapped again by the outer catch, so the final message begins with
            ' "clsDbItemPickings.Update".
            For Each spParam As SqlParameter In aspParams

                ' Only the first character is tested. A name made of "@" alone passes and produces
                ' "[] = @", which the server rejects.
                If spParam.ParameterName.StartsWith("@") = False Then

                    ' This is thrown before any connection opens, so a bad name costs no round
                    ' trip.
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)

                End If

                ' Only leading '@' characters are removed. The remaining name must be a column of
                ' ItemPickings, or the server rejects the statement.
                strFields.Add("[" & spParam.ParameterName.TrimStart("@"c) & "] = " & spParam.ParameterName)

            Next

            ' With an empty aspParams the SET list is empty, the server rejects the statement, and
            ' no row changes. The failure surfaces as ApplicationException.
            strSQL = "UPDATE [ItemPickings] SET " & String.Join(", ", strFields.ToArray) & " WHERE [ID] = @ID"

            ' The connection opens only after the statement text is complete, so a naming error
            ' never reaches the server.
            Using scConnection As New SqlConnection(g_strConnectionString)

                scConnection.Open()

                Using scCommand As New SqlCommand(strSQL, scConnection)

                    ' The key is bound separately, so aspParams holds only the columns being
                    ' changed.
                    scCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID

                    ' AddRange attaches the caller's SqlParameter objects to this command. A
                    ' SqlParameter can belong to only one parameter collection, so build fresh
                    ' objects for each call. A parameter whose Value is Nothing is not sent at
                    ' all; use DBNull.Value to set a column to NULL.
                    scCommand.Parameters.AddRange(aspParams)

                    ' If a column is named twice in aspParams, the SET list repeats it and the
                    ' server rejects the statement. The row is not changed.
                    scCommand.ExecuteNonQuery()

                End Using

                ' The connection is closed whether the update matched a row or not.
                scConnection.Close()

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            ' The message is the same one the full-row Update uses, so both overloads look alike
            ' in logs.
            Throw New ApplicationException("clsDbItemPickings.Update: Error updating record in table ""ItemPickings"": " & exc.Message, exc)

        End Try

    End Sub

    ''' <summary>
    ''' Full overwrite of one row on the caller's already open connection, which is left open.
    ''' Nothing arguments clear their columns to NULL.
    ''' </summary>
    Friend Shared Sub Update(ByVal scConnection As SqlConnection, _
                             ByVal guidID As System.Guid, _
                             ByVal strReference As String, _
                             ByVal strBranchName As String, _
                             ByVal strComment As String, _
                             ByVal blnIsActive As System.Nullable(Of Boolean), _
                             ByVal dtDateCreated As System.Nullable(Of DateTime))

        ' This is the full overwrite on a caller-owned connection. The command has no transaction,
        ' so a connection with a pending transaction makes SqlClient refuse it; the overload with
        ' stTransaction covers that case.
        Try

            Dim strSQL As String

            strSQL = "UPDATE [ItemPickings] SET [Reference] = @Reference" & _
                                             ", [BranchName] = @BranchName" & _
                                             ", [Comment] = @Comment" & _
                                             ", [IsActive] = @IsActive" & _
                                             ", [DateCreated] = @DateCreated" & _
                                               " WHERE [ID] = @ID"

            ' Only the command is disposed at End Using. scConnection keeps its state.
            Using scCommand As New SqlCommand(strSQL, scConnection)

                ' As in the other overloads, the key is bound separately and used only to find the
                ' row.
                scCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID

                If strReference Is Nothing Then
                    scCommand.Parameters.Add("@Reference", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@Reference", SqlDbType.NVarChar).Value = strReference
                End If

                If strBranchName Is Nothing Then
                    scCommand.Parameters.Add("@BranchName", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@BranchName", SqlDbType.NVarChar).Value = strBranchName
                End If

                If strComment Is Nothing Then
                    scCommand.Parameters.Add("@Comment", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@Comment", SqlDbType.NVarChar).Value = strComment
                End If

                If Not blnIsActive.HasValue Then
                    scCommand.Parameters.Add("@IsActive", SqlDbType.Bit).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@IsActive", SqlDbType.Bit).Value = blnIsActive
                End If

                If Not dtDateCreated.HasValue Then
                    scCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = dtDateCreated
                End If

                ' Nothing is read back. GetDataRow(scConnection, guidID) afterwards shows the
                ' stored values, including DateCreated after its rounding.
                scCommand.ExecuteNonQuery()

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            ' On failure the connection stays open, and the caller decides whether to keep using
            ' it.
            Throw New ApplicationException("clsDbItemPickings.Update: Error updating record in table ""ItemPickings"": " & exc.Message, exc)

        End Try

    End Sub

    ''' <summary>
    ''' Partial update on the caller's already open connection, with the same naming rule for
    ''' aspParams as the overload above.
    ''' </summary>
    Friend Shared Sub Update(ByVal scConnection As SqlConnection, ByVal guidID As System.Guid, ByVal ParamArray aspParams() As SqlParameter)

        Dim strSQL As String

        Dim strFields As New List(Of String)

        Try

            ' Each parameter adds one SET fragment. For example, a single "@BranchName" gives
            ' "UPDATE [ItemPickings] SET [BranchName] = @BranchName WHERE [ID] = @ID".
            For Each spParam As SqlParameter In aspParams

                If spParam.ParameterName.StartsWith("@") = False Then

                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)

                End If

                ' The reading methods use Trim, but only leading '@' characters are stripped here.
                ' A normal name such as "@Comment" gives [Comment] either way.
                strFields.Add("[" & spParam.ParameterName.TrimStart("@"c) & "] = " & spParam.ParameterName)

            Next

            ' An empty aspParams leaves an empty SET list, which the server rejects.
            strSQL = "UPDATE [ItemPickings] SET " & String.Join(", ", strFields.ToArray) & " WHERE [ID] = @ID"

            ' Like the full-row overload above, the command is built without a transaction.
            Using scCommand As New SqlCommand(strSQL, scConnection)

                scCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID

                ' The caller's parameters are added after @ID. SqlClient matches parameters to the
                ' text by name, so their order in the collection does not matter.
                scCommand.Parameters.AddRange(aspParams)

                ' The affected-row count is not read here either, so an unknown guidID goes
                ' unnoticed.
                scCommand.ExecuteNonQuery()

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.Update: Error updating record in table ""ItemPickings"": " & exc.Message, exc)

        End Try

    End Sub

    ''' <summary>
    ''' Full overwrite inside stTransaction. It takes effect on commit and is undone on rollback.
    ''' </summary>
    Friend Shared Sub Update(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, _
                             ByVal guidID As System.Guid, _
                             ByVal strReference As String, _
                             ByVal strBranchName As String, _
                             ByVal strComment As String, _
                             ByVal blnIsActive As System.Nullable(Of Boolean), _
                             ByVal dtDateCreated As System.Nullable(Of DateTime))

        ' Taking stTransaction lets the overwrite sit with inserts and deletes in one unit of work
        ' that the caller commits or rolls back.
        Try

            Dim strSQL As String

            strSQL = "UPDATE [ItemPickings] SET [Reference] = @Reference" & _
                                             ", [BranchName] = @BranchName" & _
                                             ", [Comment] = @Comment" & _
                                             ", [IsActive] = @IsActive" & _
                                             ", [DateCreated] = @DateCreated" & _
                                               " WHERE [ID] = @ID"

            ' The command receives both the connection and the transaction. Omitting stTransaction
            ' on a connection with a pending transaction makes SqlClient refuse the command.
            Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)

                scCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID

                If strReference Is Nothing Then
                    scCommand.Parameters.Add("@Reference", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@Reference", SqlDbType.NVarChar).Value = strReference
                End If

                If strBranchName Is Nothing Then
                    scCommand.Parameters.Add("@BranchName", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@BranchName", SqlDbType.NVarChar).Value = strBranchName
                End If

                If strComment Is Nothing Then
                    scCommand.Parameters.Add("@Comment", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@Comment", SqlDbType.NVarChar).Value = strComment
                End If

                If Not blnIsActive.HasValue Then
                    scCommand.Parameters.Add("@IsActive", SqlDbType.Bit).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@IsActive", SqlDbType.Bit).Value = blnIsActive
                End If

                If Not dtDateCreated.HasValue Then
                    scCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = dtDateCreated
                End If

                ' The updated row stays held by stTransaction until the caller ends it. Other
                ' sessions reading it may wait until then, depending on their isolation level.
                scCommand.ExecuteNonQuery()

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.Update: Error updating record in table ""ItemPickings"": " & exc.Message, exc)

        End Try

    End Sub

    ''' <summary>
    ''' Partial update inside stTransaction. Each parameter name without '@' must be a column name.
    ''' </summary>
    Friend Shared Sub Update(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal guidID As System.Guid, ByVal ParamArray aspParams() As SqlParameter)

        Dim strSQL As String

        Dim strFields As New List(Of String)

        Try

            ' Names are validated before the command exists, so a bad name throws without sending
            ' anything inside stTransaction.
            For Each spParam As SqlParameter In aspParams

                If spParam.ParameterName.StartsWith("@") = False Then

                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)

                End If

                ' Each fragment pairs a column with the parameter of the same name. For example,
                ' "@IsActive" set to False gives "[IsActive] = @IsActive", and the server stores
                ' 0.
                strFields.Add("[" & spParam.ParameterName.TrimStart("@"c) & "] = " & spParam.ParameterName)

            Next

            ' With an empty aspParams the text is "UPDATE [ItemPickings] SET  WHERE [ID] = @ID",
            ' which the server rejects. The error is wrapped, and stTransaction is left to the
            ' caller.
            strSQL = "UPDATE [ItemPickings] SET " & String.Join(", ", strFields.ToArray) & " WHERE [ID] = @ID"

            Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)

                scCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID

                ' Once added, the caller's SqlParameter objects belong to this command and cannot
                ' be reused in another call within the same transaction.
                scCommand.Parameters.AddRange(aspParams)

                scCommand.ExecuteNonQuery()

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.Update: Error updating record in table ""ItemPickings"": " & exc.Message, exc)

        End Try

    End Sub

#End Region

#Region "GET DATA ROW"

    ''' <summary>
    ''' Returns the first row the server sends from the whole table, or Nothing when the table is
    ''' empty. There is no ORDER BY, so that row is whichever one the server returns first.
    ''' </summary>
    Friend Shared Function GetDataRow() As clsDrItemPickings

        ' drDataRow starts as Nothing, so an empty result returns Nothing without a further test.
        Dim drDataRow As clsDrItemPickings = Nothing

        Try

            Dim strSQL As String

            ' There is no WHERE clause, so Fill reads every row even though only one is kept.
            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings]"

            Using scConnection As New SqlConnection(g_strConnectionString)

                scConnection.Open()

                ' The adapter uses scCommand as its select command. Fill finds the connection
                ' already open and leaves it open for the Close below.
                Using scCommand As New SqlCommand(strSQL, scConnection)

                    Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                        ' The typed table gives Fill typed columns, and NewRowFromBuilder makes
                        ' each filled row a clsDrItemPickings.
                        Using dtDataTable As New clsDtItemPickings

                            ' Fill maps result columns to the typed columns by name, so the SELECT
                            ' list must keep the names used in InitClass.
                            sdaDataAdapter.Fill(dtDataTable)

                            ' Only the first row is kept; any others go with the table.
                            If dtDataTable.Rows.Count > 0 Then
                                ' Item(0) casts to the typed row. The row keeps its link to this
                                ' table, so the other fetched rows can still be reached through
                                ' its Table property.
                                drDataRow = dtDataTable.Item(0)
                            End If

                        End Using

                    End Using

                End Using

                ' The connection closes after the table's Using block has ended. The row already
                ' taken stays usable because it no longer needs the connection.
                scConnection.Close()

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.GetDataRow: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        ' The return sits outside the Try, but it is reached only on success, because every
        ' failure above throws.
        Return drDataRow

    End Function

    Friend Shared Function GetDataRow(ByVal ParamArray aspParams() As SqlParameter) As clsDrItemPickings

        Dim drDataRow As clsDrItemPickings = Nothing

        Try

            Dim strSQL As String

            Dim spWhereItem As SqlParameter
            ' This list holds one condition per parameter, in the caller's order, and they are
            ' joined with AND below.
            Dim strWheres As New List(Of String)

            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings]"

            ' An empty aspParams skips the loop, so no WHERE is added and the first row of the
            ' whole table is returned.
            For Each spWhereItem In aspParams
                If spWhereItem.ParameterName.StartsWith("@") = False Then
                    ' This is raised before the connection opens. The outer catch wraps it, so the
                    ' final message begins "clsDbItemPickings.GetDataRow".
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spWhereItem.ParameterName)
                End If
                ' Trim removes '@' from both ends of the name. What remains must be a column of
                ' ItemPickings.
                strWheres.Add("[" & spWhereItem.ParameterName.Trim("@"c) & "] = " & spWhereItem.ParameterName)
            Next

            ' Two parameters join with AND. For example, "@BranchName" and "@IsActive" give "WHERE
            ' [BranchName] = @BranchName AND [IsActive] = @IsActive".
            If strWheres.Count > 0 Then
                ' A DBNull value still produces "= @Name", and under the default ANSI_NULLS
                ' setting that matches no row, so this filter cannot select rows where a column is
                ' NULL.
                strSQL = strSQL & " WHERE " & Join(strWheres.ToArray, " AND ")
            End If


            Using scConnection As New SqlConnection(g_strConnectionString)

                scConnection.Open()

                Using scCommand As New SqlCommand(strSQL, scConnection)

                    ' The caller's parameter objects now belong to this command and cannot be
                    ' added to another one.
                    scCommand.Parameters.AddRange(aspParams)

                    ' Fill sends the statement with the caller's values. The rows come back in no
                    ' fixed order, so "first" means whichever row the server returns first.
                    Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                        Using dtDataTable As New clsDtItemPickings

                            ' Every matching row is loaded into the table, although the method
                            ' keeps only one.
                            sdaDataAdapter.Fill(dtDataTable)

                            If dtDataTable.Rows.Count > 0 Then
                                ' Nothing is returned when no row matches.
                                drDataRow = dtDataTable.Item(0)
                            End If

                        End Using

                    End Using

                End Using

                scConnection.Close()

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            ' Name errors and server errors both arrive here. The inner exception shows which one
            ' it was.
            Throw New ApplicationException("clsDbItemPickings.GetDataRow: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        Return drDataRow

    End Function

    Friend Shared Function GetDataRowLike(ByVal ParamArray aspParams() As SqlParameter) As clsDrItemPickings

        Dim drDataRow As clsDrItemPickings = Nothing

        Try

            Dim strSQL As String

            Dim spWhereItem As SqlParameter
            Dim strWheres As New List(Of String)


            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings]"

            ' Each parameter is judged on its own, so String and non-String values can be mixed in
            ' one call.
            For Each spWhereItem In aspParams
                If spWhereItem.ParameterName.StartsWith("@") = False Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spWhereItem.ParameterName)
                End If

                ' The test is on the runtime type of Value, not on the declared SqlDbType. Guid,
                ' Boolean, Date and DBNull values fall through to "=".
                If TypeOf spWhereItem.Value Is String Then
                    ' A String with no wildcard still goes through LIKE, and it matches only the
                    ' same text, apart from any '_' or '%' it happens to contain.
                    strWheres.Add("[" & spWhereItem.ParameterName.Trim("@"c) & "] LIKE " & spWhereItem.ParameterName)
                Else
                    ' A Boolean such as "@IsActive" with True takes this branch and gives
                    ' "[IsActive] = @IsActive".
                    strWheres.Add("[" & spWhereItem.ParameterName.Trim("@"c) & "] = " & spWhereItem.ParameterName)
                End If
            Next

            If strWheres.Count > 0 Then
                ' For example, "@Reference" with "PK%" and "@IsActive" with True give "WHERE
                ' [Reference] LIKE @Reference AND [IsActive] = @IsActive".
                strSQL = strSQL & " WHERE " & Join(strWheres.ToArray, " AND ")
            End If


            Using scConnection As New SqlConnection(g_strConnectionString)

                scConnection.Open()

                Using scCommand As New SqlCommand(strSQL, scConnection)

                    ' The values are bound after the text is fixed, so wildcard characters are
                    ' data for LIKE and not part of the statement.
                    scCommand.Parameters.AddRange(aspParams)

                    Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                        Using dtDataTable As New clsDtItemPickings

                            sdaDataAdapter.Fill(dtDataTable)

                            If dtDataTable.Rows.Count > 0 Then
                                ' Only the first match is kept. Narrower patterns make it more
                                ' likely to be the intended row.
                                drDataRow = dtDataTable.Item(0)
                            End If

                        End Using

                    End Using

                End Using

                scConnection.Close()

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            ' The message uses the GetDataRow prefix, so a log entry from this method reads like
            ' one from GetDataRow. The stack trace tells them apart.
            Throw New ApplicationException("clsDbItemPickings.GetDataRow: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        Return drDataRow

    End Function

    ''' <summary>
    ''' Returns the row with this ID, or Nothing when there is none.
    ''' </summary>
    Friend Shared Function GetDataRow(ByVal guidID As System.Guid) As clsDrItemPickings

        Dim drDataRow As clsDrItemPickings = Nothing

        Try

            Dim strSQL As String

            ' The WHERE clause is fixed text with one parameter, so no caller input reaches the
            ' statement.
            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings] WHERE [ID] = @ID"

            Using scConnection As New SqlConnection(g_strConnectionString)

                scConnection.Open()

                Using scCommand As New SqlCommand(strSQL, scConnection)

                    ' AddWithValue infers UniqueIdentifier from the Guid value.
                    scCommand.Parameters.AddWithValue("@ID", guidID)

                    Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                        Using dtDataTable As New clsDtItemPickings

                            ' If more than one row carried this ID, only the first one returned
                            ' would be kept.
                            sdaDataAdapter.Fill(dtDataTable)

                            If dtDataTable.Rows.Count > 0 Then
                                drDataRow = dtDataTable.Item(0)
                            End If

                        End Using

                    End Using

                End Using

                scConnection.Close()

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.GetDataRow: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        ' Nothing means no row had this ID when the query ran.
        Return drDataRow

    End Function

#End Region

#Region "GET DATA TABLE"

#Region "GET DATA TABLE"

    ''' <summary>
    ''' Returns the whole table unordered. With no rows it returns an empty table, not Nothing.
    ''' </summary>
    Friend Shared Function GetDataTable() As clsDtItemPickings

        ' dtDataTable is assigned only inside the adapter block. Every path that reaches the
        ' Return has assigned it, because any earlier failure throws.
        Dim dtDataTable As clsDtItemPickings

        Try

            Dim strSQL As String

            ' There is no WHERE and no ORDER BY, so the result is every row in whatever order the
            ' server sends.
            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings]"

            Using scConnection As New SqlConnection(g_strConnectionString)

                scConnection.Open()

                Using scCommand As New SqlCommand(strSQL, scConnection)

                    Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                        ' The table is created inside the Using blocks but not disposed there; the
                        ' caller owns it.
                        dtDataTable = New clsDtItemPickings

                        ' Fill adds rows to the new, empty table. With no rows the table still has
                        ' its six typed columns and Count is 0.
                        sdaDataAdapter.Fill(dtDataTable)

                    End Using

                End Using

                ' The connection closes once Fill is done. The returned table is disconnected from
                ' the database.
                scConnection.Close()

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.GetDataTable: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        ' The caller gets a table that belongs to no DataSet. No method in this class takes a
        ' table back, so edits to it reach the database only through the Insert, Update and Delete
        ' calls.
        Return dtDataTable

    End Function

    ''' <summary>
    ''' Returns the whole table sorted. strOrderBy is the text after ORDER BY, for example
    ''' "[DateCreated] DESC, [Reference]". It must name columns of ItemPickings; an empty string
    ''' leaves a bare ORDER BY, and the statement fails.
    ''' </summary>
    Friend Shared Function GetDataTableSort(ByVal strOrderBy As String) As clsDtItemPickings

        Dim dtDataTable As clsDtItemPickings

        Try

            Dim strSQL As String

            ' strOrderBy is joined into the statement text rather than bound. A parameter cannot
            ' name a column in ORDER BY, so the text goes in directly.
            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings]" & " ORDER BY " & strOrderBy

            Using scConnection As New SqlConnection(g_strConnectionString)

                scConnection.Open()

                Using scCommand As New SqlCommand(strSQL, scConnection)

                    Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                        dtDataTable = New clsDtItemPickings

                        ' The rows are added in the order the server sorted them, so the table's
                        ' row order matches strOrderBy.
                        sdaDataAdapter.Fill(dtDataTable)

                    End Using

                End Using

                scConnection.Close()

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.GetDataTable: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        ' A strOrderBy that names no column of ItemPickings makes Fill throw, so the caller never
        ' receives a partial table.
        Return dtDataTable

    End Function

#End Region

#Region "GET DATA TABLE WITH PARAM(S)"

    ''' <summary>
    ''' Rows matching every parameter by equality, joined with AND. With no parameters it returns
    ''' all rows, and with no match an empty table.
    ''' </summary>
    Friend Shared Function GetDataTable(ByVal ParamArray aspParams() As SqlParameter) As clsDtItemPickings

        Dim dtDataTable As clsDtItemPickings

        Try

            Dim strSQL As String

            Dim spWhereItem As SqlParameter
            Dim strWheres As New List(Of String)

            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings]"

            ' The name check and the condition building are the same as in the ParamArray
            ' GetDataRow.
            For Each spWhereItem In aspParams
                If spWhereItem.ParameterName.StartsWith("@") = False Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spWhereItem.ParameterName)
                End If
                strWheres.Add("[" & spWhereItem.ParameterName.Trim("@"c) & "] = " & spWhereItem.ParameterName)
            Next

            ' With no parameters no WHERE is added. With one, for example "@IsActive" set to True,
            ' the filter is "WHERE [IsActive] = @IsActive".
            If strWheres.Count > 0 Then
                strSQL = strSQL & " WHERE " & Join(strWheres.ToArray, " AND ")
            End If


            Using scConnection As New SqlConnection(g_strConnectionString)

                scConnection.Open()

                Using scCommand As New SqlCommand(strSQL, scConnection)

                    ' The caller's SqlParameter objects now belong to this command. Passing the
                    ' same objects to a second call makes AddRange throw, and that error is
                    ' wrapped below.
                    scCommand.Parameters.AddRange(aspParams)

                    Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                        dtDataTable = New clsDtItemPickings

                        ' Every matching row is kept, unlike GetDataRow, which keeps only the
                        ' first.
                        sdaDataAdapter.Fill(dtDataTable)

                    End Using

                End Using

                scConnection.Close()

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.GetDataTable: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        ' A table with no rows means nothing matched all the conditions.
        Return dtDataTable

    End Function

    ''' <summary>
    ''' Equality filter plus a sort: returns the rows matching every parameter, ordered by
    ''' strOrderBy. strOrderBy comes before the ParamArray, so GetDataTableSort("[DateCreated]
    ''' DESC", p1) sorts the matches, and with no parameters it sorts the whole table.
    ''' </summary>
    Friend Shared Function GetDataTableSort(ByVal strOrderBy As String, ByVal ParamArray aspParams() As SqlParameter) As clsDtItemPickings

        Dim dtDataTable As clsDtItemPickings

        Try

            Dim strSQL As String

            Dim spWhereItem As SqlParameter
            Dim strWheres As New List(Of String)

            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings]"

            ' The conditions are built exactly as in the ParamArray GetDataTable, and the ORDER BY
            ' is added after them.
            For Each spWhereItem In aspParams
                If spWhereItem.ParameterName.StartsWith("@") = False Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spWhereItem.ParameterName)
                End If
                strWheres.Add("[" & spWhereItem.ParameterName.Trim("@"c) & "] = " & spWhereItem.ParameterName)
            Next

            If strWheres.Count > 0 Then
                ' For strOrderBy "[Reference]" and one parameter "@BranchName", the final text is
                ' "... WHERE [BranchName] = @BranchName ORDER BY [Reference]".
                strSQL = strSQL & " WHERE " & Join(strWheres.ToArray, " AND ")
            End If

            ' ORDER BY must follow the WHERE clause, so it is appended last.
            strSQL = strSQL & " ORDER BY " & strOrderBy

            Using scConnection As New SqlConnection(g_strConnectionString)

                scConnection.Open()

                Using scCommand As New SqlCommand(strSQL, scConnection)

                    ' The values are bound after the ORDER BY text is joined, so only strOrderBy
                    ' is taken as raw statement text.
                    scCommand.Parameters.AddRange(aspParams)

                    Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                        dtDataTable = New clsDtItemPickings

                        ' The filtered rows arrive sorted and keep that order in the returned
                        ' table.
                        sdaDataAdapter.Fill(dtDataTable)

                    End Using

                End Using

                scConnection.Close()

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.GetDataTable: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        Return dtDataTable

    End Function

#End Region

#Region "GET DATA TABLE LIKE WITH PARAM(S)"

    ''' <summary>
    ''' Filter where String values use LIKE and all other values use "=". The caller supplies any
    ''' wildcards inside the values.
    ''' </summary>
    Friend Shared Function GetDataTableLike(ByVal ParamArray aspParams() As SqlParameter) As clsDtItemPickings

        ' dtDataTable is assigned in the adapter block and reached on every successful path.
        Dim dtDataTable As clsDtItemPickings

        Try

            Dim strSQL As String

            Dim spWhereItem As SqlParameter
            Dim strWheres As New List(Of String)

            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings]"

            ' Each parameter is tested on its own, so String and non-String values can be mixed.
            ' All the conditions join with AND.
            For Each spWhereItem In aspParams
                If spWhereItem.ParameterName.StartsWith("@") = False Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spWhereItem.ParameterName)
                End If
                ' Only a System.String value qualifies. A SqlString or a Char value is compared
                ' with "=" even if it contains '%'.
                If TypeOf spWhereItem.Value Is String Then
                    strWheres.Add("[" & spWhereItem.ParameterName.Trim("@"c) & "] LIKE " & spWhereItem.ParameterName)
                Else
                    strWheres.Add("[" & spWhereItem.ParameterName.Trim("@"c) & "] = " & spWhereItem.ParameterName)
                End If
            Next

            If strWheres.Count > 0 Then
                ' For example, "@BranchName" with "%North%" gives "WHERE [BranchName] LIKE
                ' @BranchName", which matches any name containing "North".
                strSQL = strSQL & " WHERE " & Join(strWheres.ToArray, " AND ")
            End If


            Using scConnection As New SqlConnection(g_strConnectionString)

                scConnection.Open()

                Using scCommand As New SqlCommand(strSQL, scConnection)

                    ' AddRange happens after the text is complete, and the LIKE or "=" choice has
                    ' already been made from each value's type.
                    scCommand.Parameters.AddRange(aspParams)

                    Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                        dtDataTable = New clsDtItemPickings

                        ' All matching rows are kept, in no fixed order.
                        sdaDataAdapter.Fill(dtDataTable)

                    End Using

                End Using

                scConnection.Close()

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            ' The GetDataTable prefix is used by all the DataTable readers here, the Sort and Like
            ' ones included.
            Throw New ApplicationException("clsDbItemPickings.GetDataTable: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        Return dtDataTable

    End Function

    ''' <summary>
    ''' LIKE filter plus a sort. The sort text follows the same rules as in GetDataTableSort.
    ''' </summary>
    Friend Shared Function GetDataTableLikeSort(ByVal strOrderBy As String, ByVal ParamArray aspParams() As SqlParameter) As clsDtItemPickings

        Dim dtDataTable As clsDtItemPickings

        Try

            Dim strSQL As String

            Dim spWhereItem As SqlParameter
            Dim strWheres As New List(Of String)

            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings]"

            For Each spWhereItem In aspParams
                If spWhereItem.ParameterName.StartsWith("@") = False Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spWhereItem.ParameterName)
                End If
                ' For example, "@Comment" with "%urgent%" and "@IsActive" with True give "WHERE
                ' [Comment] LIKE @Comment AND [IsActive] = @IsActive" before the ORDER BY.
                If TypeOf spWhereItem.Value Is String Then
                    strWheres.Add("[" & spWhereItem.ParameterName.Trim("@"c) & "] LIKE " & spWhereItem.ParameterName)
                Else
                    strWheres.Add("[" & spWhereItem.ParameterName.Trim("@"c) & "] = " & spWhereItem.ParameterName)
                End If
            Next

            If strWheres.Count > 0 Then
                strSQL = strSQL & " WHERE " & Join(strWheres.ToArray, " AND ")
            End If

            ' The sort applies only to the filtered rows, so the order of the conditions above has
            ' no effect on it.
            strSQL = strSQL & " ORDER BY " & strOrderBy

            Using scConnection As New SqlConnection(g_strConnectionString)

                scConnection.Open()

                Using scCommand As New SqlCommand(strSQL, scConnection)

                    ' The caller's objects become part of this command, so each call needs newly
                    ' built parameters.
                    scCommand.Parameters.AddRange(aspParams)

                    Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                        dtDataTable = New clsDtItemPickings

                        ' The rows are added in sorted order, and that order is the table's row
                        ' order.
                        sdaDataAdapter.Fill(dtDataTable)

                    End Using

                End Using

                scConnection.Close()

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.GetDataTable: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        Return dtDataTable

    End Function

#End Region

#Region "GET DATA TABLE ROW BY COLUMN NAME WITH PARAM(S)"

    ''' <summary>
    ''' Rows with this ID, or an empty table when there are none.
    ''' </summary>
    Friend Shared Function GetDataTable(ByVal guidID As System.Guid) As clsDtItemPickings

        Dim dtDataTable As clsDtItemPickings

        Try

            Dim strSQL As String

            ' The table places no limit on how many rows match this filter; the count depends only
            ' on the data.
            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings] WHERE [ID] = @ID"

            Using scConnection As New SqlConnection(g_strConnectionString)

                scConnection.Open()

                Using scCommand As New SqlCommand(strSQL, scConnection)

                    ' AddWithValue takes its type from the Guid, so this binds the same way as the
                    ' explicit UniqueIdentifier used in Insert and Update.
                    scCommand.Parameters.AddWithValue("@ID", guidID)

                    Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                        dtDataTable = New clsDtItemPickings

                        ' The matching row, if any, is added to a typed table that the caller then
                        ' owns.
                        sdaDataAdapter.Fill(dtDataTable)

                    End Using

                End Using

                scConnection.Close()

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.GetDataTable: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        ' An empty table, not Nothing, signals no match, unlike GetDataRow(guidID).
        Return dtDataTable

    End Function

    ''' <summary>
    ''' Rows with this ID, sorted by strOrderBy.
    ''' </summary>
    Friend Shared Function GetDataTableSort(ByVal strOrderBy As String, ByVal guidID As System.Guid) As clsDtItemPickings

        Dim dtDataTable As clsDtItemPickings

        Try

            Dim strSQL As String

            ' The ID filter comes first and strOrderBy is added after it. The sort text must still
            ' be valid even if only one row can match.
            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings] WHERE [ID] = @ID" & " ORDER BY " & strOrderBy

            Using scConnection As New SqlConnection(g_strConnectionString)

                scConnection.Open()

                Using scCommand As New SqlCommand(strSQL, scConnection)

                    ' The key is bound as a parameter, and only strOrderBy enters the text
                    ' directly.
                    scCommand.Parameters.AddWithValue("@ID", guidID)

                    Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                        dtDataTable = New clsDtItemPickings

                        ' Rows come back in the order strOrderBy sets.
                        sdaDataAdapter.Fill(dtDataTable)

                    End Using

                End Using

                scConnection.Close()

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.GetDataTable: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        Return dtDataTable

    End Function

#End Region

#End Region

#Region "GET DATA SET"

#Region "GET DATA SET"

    ''' <summary>
    ''' Whole table returned inside a DataSet.
    ''' </summary>
    Friend Shared Function GetDataSet() As clsDsItemPickings

        ' The DataSet is created inside the adapter block and returned to the caller, who owns it.
        Dim dsDataSet As clsDsItemPickings

        Try

            Dim strSQL As String

            ' This is the same full-table SELECT as GetDataTable(), with the result placed in a
            ' DataSet.
            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings]"

            Using scConnection As New SqlConnection(g_strConnectionString)

                scConnection.Open()

                Using scCommand As New SqlCommand(strSQL, scConnection)

                    Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                        ' A new DataSet is made on each call, so its ItemPickings table holds only
                        ' this query's rows.
                        dsDataSet = New clsDsItemPickings

                        ' Fill puts the rows into the DataSet table named ItemPickings and adds
                        ' that table if the set has none by that name. Callers reading
                        ' Tables("ItemPickings") depend on this name.
                        sdaDataAdapter.Fill(dsDataSet, "ItemPickings")

                    End Using

                End Using

                scConnection.Close()

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.GetDataSet: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        ' Callers read the rows through Tables("ItemPickings") of the returned set.
        Return dsDataSet

    End Function

    ''' <summary>
    ''' Whole table sorted by strOrderBy, returned in a DataSet.
    ''' </summary>
    Friend Shared Function GetDataSetSort(ByVal strOrderBy As String) As clsDsItemPickings

        Dim dsDataSet As clsDsItemPickings

        Try

            Dim strSQL As String

            ' The ORDER BY is added to the fixed SELECT, so an invalid strOrderBy fails at Fill
            ' and no DataSet is returned.
            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings]" & " ORDER BY " & strOrderBy

            Using scConnection As New SqlConnection(g_strConnectionString)

                scConnection.Open()

                Using scCommand As New SqlCommand(strSQL, scConnection)

                    Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                        dsDataSet = New clsDsItemPickings

                        ' Each call starts from a new set, so the ItemPickings table holds only
                        ' this result, in sorted order.
                        sdaDataAdapter.Fill(dsDataSet, "ItemPickings")

                    End Using

                End Using

                scConnection.Close()

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.GetDataSet: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        ' A DataView over this table with no Sort of its own shows the rows in the order received.
        Return dsDataSet

    End Function

#End Region

#Region "GET DATA SET WITH PARAM(S)"

    ''' <summary>
    ''' Equality filter returned in a DataSet. With no parameters the ItemPickings table holds every
    ''' row.
    ''' </summary>
    Friend Shared Function GetDataSet(ByVal ParamArray aspParams() As SqlParameter) As clsDsItemPickings

        Dim dsDataSet As clsDsItemPickings

        Try

            Dim strSQL As String

            Dim spWhereItem As SqlParameter
            Dim strWheres As New List(Of String)

            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings]"

            ' The name check and the "=" conditions are the same as in the ParamArray
            ' GetDataTable.
            For Each spWhereItem In aspParams
                If spWhereItem.ParameterName.StartsWith("@") = False Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spWhereItem.ParameterName)
                End If
                strWheres.Add("[" & spWhereItem.ParameterName.Trim("@"c) & "] = " & spWhereItem.ParameterName)
            Next

            If strWheres.Count > 0 Then
                ' For example, "@IsActive" with True gives "WHERE [IsActive] = @IsActive".
                strSQL = strSQL & " WHERE " & Join(strWheres.ToArray, " AND ")
            End If


            Using scConnection As New SqlConnection(g_strConnectionString)

                scConnection.Open()

                Using scCommand As New SqlCommand(strSQL, scConnection)

                    ' The parameters belong to this command from here on, so a second call needs
                    ' new ones.
                    scCommand.Parameters.AddRange(aspParams)

                    Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                        dsDataSet = New clsDsItemPickings

                        ' The rows go into the DataSet table named ItemPickings, as in
                        ' GetDataSet().
                        sdaDataAdapter.Fill(dsDataSet, "ItemPickings")

                    End Using

                End Using

                scConnection.Close()

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.GetDataSet: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        ' If nothing matched, the returned set still has the ItemPickings table, with no rows.
        Return dsDataSet

    End Function

    ''' <summary>
    ''' Equality filter plus a sort, returned in a DataSet.
    ''' </summary>
    Friend Shared Function GetDataSetSort(ByVal strOrderBy As String, ByVal ParamArray aspParams() As SqlParameter) As clsDsItemPickings

        Dim dsDataSet As clsDsItemPickings

        Try

            Dim strSQL As String

            Dim spWhereItem As SqlParameter
            Dim strWheres As New List(Of String)

            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings]"

            For Each spWhereItem In aspParams
                If spWhereItem.ParameterName.StartsWith("@") = False Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spWhereItem.ParameterName)
                End If
                ' Each parameter becomes an equality condition, and all are joined with AND below.
                strWheres.Add("[" & spWhereItem.ParameterName.Trim("@"c) & "] = " & spWhereItem.ParameterName)
            Next

            If strWheres.Count > 0 Then
                strSQL = strSQL & " WHERE " & Join(strWheres.ToArray, " AND ")
            End If

            ' For strOrderBy "[DateCreated] DESC" and "@BranchName" with "North", the text ends
            ' "WHERE [BranchName] = @BranchName ORDER BY [DateCreated] DESC".
            strSQL = strSQL & " ORDER BY " & strOrderBy

            Using scConnection As New SqlConnection(g_strConnectionString)

                scConnection.Open()

                Using scCommand As New SqlCommand(strSQL, scConnection)

                    scCommand.Parameters.AddRange(aspParams)

                    Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                        dsDataSet = New clsDsItemPickings

                        ' The sorted, filtered rows fill the set's ItemPickings table.
                        sdaDataAdapter.Fill(dsDataSet, "ItemPickings")

                    End Using

                End Using

                scConnection.Close()

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.GetDataSet: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        Return dsDataSet

    End Function

#End Region

#Region "GET DATA SET LIKE WITH PARAM(S)"

    ''' <summary>
    ''' LIKE filter for String values, returned in a DataSet.
    ''' </summary>
    Friend Shared Function GetDataSetLike(ByVal ParamArray aspParams() As SqlParameter) As clsDsItemPickings

        Dim dsDataSet As clsDsItemPickings

        Try

            Dim strSQL As String

            Dim spWhereItem As SqlParameter
            Dim strWheres As New List(Of String)

            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings]"

            For Each spWhereItem In aspParams
                If spWhereItem.ParameterName.StartsWith("@") = False Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spWhereItem.ParameterName)
                End If
                ' The type of each value decides between LIKE and "=", as in GetDataTableLike.
                If TypeOf spWhereItem.Value Is String Then
                    strWheres.Add("[" & spWhereItem.ParameterName.Trim("@"c) & "] LIKE " & spWhereItem.ParameterName)
                Else
                    strWheres.Add("[" & spWhereItem.ParameterName.Trim("@"c) & "] = " & spWhereItem.ParameterName)
                End If
            Next

            If strWheres.Count > 0 Then
                ' All the conditions, LIKE and "=" alike, must hold for a row to be returned.
                strSQL = strSQL & " WHERE " & Join(strWheres.ToArray, " AND ")
            End If


            Using scConnection As New SqlConnection(g_strConnectionString)

                scConnection.Open()

                Using scCommand As New SqlCommand(strSQL, scConnection)

                    scCommand.Parameters.AddRange(aspParams)

                    Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                        dsDataSet = New clsDsItemPickings

                        ' The matches land in the ItemPickings table of a new set.
                        sdaDataAdapter.Fill(dsDataSet, "ItemPickings")

                    End Using

                End Using

                scConnection.Close()

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.GetDataSet: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        Return dsDataSet

    End Function

    ''' <summary>
    ''' LIKE filter plus a sort, returned in a DataSet.
    ''' </summary>
    Friend Shared Function GetDataSetLikeSort(ByVal strOrderBy As String, ByVal ParamArray aspParams() As SqlParameter) As clsDsItemPickings

        Dim dsDataSet As clsDsItemPickings

        Try

            Dim strSQL As String

            Dim spWhereItem As SqlParameter
            Dim strWheres As New List(Of String)

            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings]"

            For Each spWhereItem In aspParams
                If spWhereItem.ParameterName.StartsWith("@") = False Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spWhereItem.ParameterName)
                End If
                ' As in the other Like methods, only System.String values use LIKE.
                If TypeOf spWhereItem.Value Is String Then
                    strWheres.Add("[" & spWhereItem.ParameterName.Trim("@"c) & "] LIKE " & spWhereItem.ParameterName)
                Else
                    strWheres.Add("[" & spWhereItem.ParameterName.Trim("@"c) & "] = " & spWhereItem.ParameterName)
                End If
            Next

            If strWheres.Count > 0 Then
                strSQL = strSQL & " WHERE " & Join(strWheres.ToArray, " AND ")
            End If

            ' The sort comes after the filter. An empty strOrderBy leaves "ORDER BY " at the end
            ' and the statement fails.
            strSQL = strSQL & " ORDER BY " & strOrderBy

            Using scConnection As New SqlConnection(g_strConnectionString)

                scConnection.Open()

                Using scCommand As New SqlCommand(strSQL, scConnection)

                    scCommand.Parameters.AddRange(aspParams)

                    Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                        dsDataSet = New clsDsItemPickings

                        ' The rows keep the sorted order in the set's ItemPickings table.
                        sdaDataAdapter.Fill(dsDataSet, "ItemPickings")

                    End Using

                End Using

                scConnection.Close()

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.GetDataSet: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        Return dsDataSet

    End Function

#End Region

#Region "GET DATA SET BY COLUMN NAME WITH PARAM(S)"

    ''' <summary>
    ''' Rows with this ID, returned in a DataSet. With no match, ItemPickings is empty.
    ''' </summary>
    Friend Shared Function GetDataSet(ByVal guidID As System.Guid) As clsDsItemPickings

        Dim dsDataSet As clsDsItemPickings

        Try

            Dim strSQL As String

            ' The query is the same as GetDataRow(guidID), but the result is kept in a DataSet
            ' instead of as a single row.
            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings] WHERE [ID] = @ID"

            Using scConnection As New SqlConnection(g_strConnectionString)

                scConnection.Open()

                Using scCommand As New SqlCommand(strSQL, scConnection)

                    ' The Guid is bound by AddWithValue, so its type is inferred as
                    ' UniqueIdentifier.
                    scCommand.Parameters.AddWithValue("@ID", guidID)

                    Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                        dsDataSet = New clsDsItemPickings

                        ' With no match the set's ItemPickings table is empty rather than the
                        ' method returning Nothing.
                        sdaDataAdapter.Fill(dsDataSet, "ItemPickings")

                    End Using

                End Using

                scConnection.Close()

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.GetDataSet: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        Return dsDataSet

    End Function

    ''' <summary>
    ''' Rows with this ID, sorted, returned in a DataSet.
    ''' </summary>
    Friend Shared Function GetDataSetSort(ByVal strOrderBy As String, ByVal guidID As System.Guid) As clsDsItemPickings

        Dim dsDataSet As clsDsItemPickings

        Try

            Dim strSQL As String

            ' strOrderBy follows the fixed ID filter, and it is the only text the caller adds to
            ' the statement.
            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings] WHERE [ID] = @ID" & " ORDER BY " & strOrderBy

            Using scConnection As New SqlConnection(g_strConnectionString)

                scConnection.Open()

                Using scCommand As New SqlCommand(strSQL, scConnection)

                    scCommand.Parameters.AddWithValue("@ID", guidID)

                    Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                        dsDataSet = New clsDsItemPickings

                        ' Whatever matches is stored in sorted order.
                        sdaDataAdapter.Fill(dsDataSet, "ItemPickings")

                    End Using

                End Using

                scConnection.Close()

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.GetDataSet: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        Return dsDataSet

    End Function

#End Region

#End Region

#Region "GET RECORD"

    ''' <summary>
    ''' Returns a DataSet rather than a row. An unmatched ID leaves its ItemPickings table empty
    ''' instead of returning Nothing.
    ''' </summary>
    Friend Shared Function GetRecord(ByVal guidID As System.Guid) As clsDsItemPickings

        Dim dsDataSet As clsDsItemPickings

        Try

            Dim strSQL As String

            ' The query and return type are the same as GetDataSet(guidID).
            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings] WHERE [ID] = @ID"

            Using scConnection As New SqlConnection(g_strConnectionString)

                scConnection.Open()

                Using scCommand As New SqlCommand(strSQL, scConnection)

                    ' The key is bound as a parameter, so the text is the same for every ID.
                    scCommand.Parameters.AddWithValue("@ID", guidID)

                    Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                        dsDataSet = New clsDsItemPickings

                        ' The row, if any, goes into the set's ItemPickings table.
                        sdaDataAdapter.Fill(dsDataSet, "ItemPickings")

                    End Using

                End Using

                scConnection.Close()

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            ' GetRecord has its own prefix, distinct from GetDataSet, although the work is the
            ' same.
            Throw New ApplicationException("clsDbItemPickings.GetRecord: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        Return dsDataSet

    End Function

    ''' <summary>
    ''' Equality filter returned as a DataSet. With no parameters it holds the whole table.
    ''' </summary>
    Friend Shared Function GetRecord(ByVal ParamArray aspParams() As SqlParameter) As clsDsItemPickings

        Dim dsDataSet As clsDsItemPickings

        Try

            Dim strSQL As String

            Dim spWhereItem As SqlParameter
            Dim strWheres As New List(Of String)


            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings]"

            ' The conditions are built as in the ParamArray GetDataSet, with "=" for every value.
            For Each spWhereItem In aspParams
                If spWhereItem.ParameterName.StartsWith("@") = False Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spWhereItem.ParameterName)
                End If
                strWheres.Add("[" & spWhereItem.ParameterName.Trim("@"c) & "] = " & spWhereItem.ParameterName)
            Next

            If strWheres.Count > 0 Then
                ' With no parameters no WHERE is added, and the set holds the whole table.
                strSQL = strSQL & " WHERE " & Join(strWheres.ToArray, " AND ")
            End If

            Using scConnection As New SqlConnection(g_strConnectionString)

                scConnection.Open()

                Using scCommand As New SqlCommand(strSQL, scConnection)

                    ' The caller's parameter objects are bound here and stay tied to this command.
                    scCommand.Parameters.AddRange(aspParams)

                    Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                        dsDataSet = New clsDsItemPickings

                        sdaDataAdapter.Fill(dsDataSet, "ItemPickings")

                    End Using

                End Using

                scConnection.Close()

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            ' The failure is reported under the GetRecord prefix.
            Throw New ApplicationException("clsDbItemPickings.GetRecord: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        Return dsDataSet

    End Function

    ''' <summary>
    ''' LIKE filter for String values, returned as a DataSet.
    ''' </summary>
    Friend Shared Function GetRecordLike(ByVal ParamArray aspParams() As SqlParameter) As clsDsItemPickings

        Dim dsDataSet As clsDsItemPickings

        Try

            Dim strSQL As String

            Dim spWhereItem As SqlParameter
            Dim strWheres As New List(Of String)


            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings]"

            For Each spWhereItem In aspParams
                If spWhereItem.ParameterName.StartsWith("@") = False Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spWhereItem.ParameterName)
                End If
                ' A String value uses LIKE and any other value uses "=", as in the other Like
                ' methods.
                If TypeOf spWhereItem.Value Is String Then
                    strWheres.Add("[" & spWhereItem.ParameterName.Trim("@"c) & "] LIKE " & spWhereItem.ParameterName)
                Else
                    strWheres.Add("[" & spWhereItem.ParameterName.Trim("@"c) & "] = " & spWhereItem.ParameterName)
                End If
            Next

            If strWheres.Count > 0 Then
                ' For example, "@Reference" with "PK%" gives "WHERE [Reference] LIKE @Reference".
                strSQL = strSQL & " WHERE " & Join(strWheres.ToArray, " AND ")
            End If


            Using scConnection As New SqlConnection(g_strConnectionString)

                scConnection.Open()

                Using scCommand As New SqlCommand(strSQL, scConnection)

                    scCommand.Parameters.AddRange(aspParams)

                    Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                        dsDataSet = New clsDsItemPickings

                        ' The matches fill the set's ItemPickings table.
                        sdaDataAdapter.Fill(dsDataSet, "ItemPickings")

                    End Using

                End Using

                scConnection.Close()

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            ' The message uses the GetRecord prefix, so a log entry from this method reads like
            ' one from GetRecord.
            Throw New ApplicationException("clsDbItemPickings.GetRecord: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        Return dsDataSet

    End Function

#End Region

#Region "SCONNECTION ADDED FOR DATACONTEXT HELPER OBJECT"

#Region "GET DATA ROW(s)"

    ''' <summary>
    ''' Reads on the caller's connection. Fill opens a closed connection and closes it again
    ''' afterwards, so either state works, and an open connection is left open. If a transaction is
    ''' pending on it, use the stTransaction overloads.
    ''' </summary>
    Friend Shared Function GetDataRow(ByVal scConnection As SqlConnection) As clsDrItemPickings

        Dim drDataRow As clsDrItemPickings = Nothing

        Try

            Dim strSQL As String

            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings]"

            ' Only the command, adapter and table are disposed. scConnection is neither closed nor
            ' disposed here, whatever state Fill leaves it in.
            Using scCommand As New SqlCommand(strSQL, scConnection)

                Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                    Using dtDataTable As New clsDtItemPickings

                        ' Fill reads every row of the table, and only the first is kept below.
                        sdaDataAdapter.Fill(dtDataTable)

                        If dtDataTable.Rows.Count > 0 Then
                            ' The row keeps its link to the disposed table, so drDataRow.Table
                            ' still reaches the other rows fetched.
                            drDataRow = dtDataTable.Item(0)
                        End If

                    End Using

                End Using

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.GetDataRow: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        ' Nothing means the table had no rows when read on this connection.
        Return drDataRow

    End Function

    ''' <summary>
    ''' Equality filter on the caller's connection; returns the first match, or Nothing.
    ''' </summary>
    Friend Shared Function GetDataRow(ByVal scConnection As SqlConnection, ByVal ParamArray aspParams() As SqlParameter) As clsDrItemPickings

        Dim drDataRow As clsDrItemPickings = Nothing

        Try

            Dim strSQL As String

            Dim spWhereItem As SqlParameter
            Dim strWheres As New List(Of String)

            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings]"

            ' Names are checked before the command is built, so a bad one never touches
            ' scConnection.
            For Each spWhereItem In aspParams
                If spWhereItem.ParameterName.StartsWith("@") = False Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spWhereItem.ParameterName)
                End If
                strWheres.Add("[" & spWhereItem.ParameterName.Trim("@"c) & "] = " & spWhereItem.ParameterName)
            Next

            If strWheres.Count > 0 Then
                ' For example, "@BranchName" with "North" gives "WHERE [BranchName] =
                ' @BranchName".
                strSQL = strSQL & " WHERE " & Join(strWheres.ToArray, " AND ")
            End If


            Using scCommand As New SqlCommand(strSQL, scConnection)

                ' The parameters join this command, which runs on the caller's connection without
                ' a transaction.
                scCommand.Parameters.AddRange(aspParams)

                Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                    Using dtDataTable As New clsDtItemPickings

                        ' If scConnection was closed, Fill opens it for this query and closes it
                        ' again. If it was open, it stays open.
                        sdaDataAdapter.Fill(dtDataTable)

                        If dtDataTable.Rows.Count > 0 Then
                            ' Only the first matching row is kept.
                            drDataRow = dtDataTable.Item(0)
                        End If

                    End Using

                End Using

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.GetDataRow: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        Return drDataRow

    End Function

    ''' <summary>
    ''' LIKE filter on the caller's connection; returns the first match, or Nothing.
    ''' </summary>
    Friend Shared Function GetDataRowLike(ByVal scConnection As SqlConnection, ByVal ParamArray aspParams() As SqlParameter) As clsDrItemPickings

        Dim drDataRow As clsDrItemPickings = Nothing

        Try

            Dim strSQL As String

            Dim spWhereItem As SqlParameter
            Dim strWheres As New List(Of String)


            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings]"

            For Each spWhereItem In aspParams
                If spWhereItem.ParameterName.StartsWith("@") = False Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spWhereItem.ParameterName)
                End If

                ' The choice between LIKE and "=" follows the value's runtime type, as in the
                ' other Like methods.
                If TypeOf spWhereItem.Value Is String Then
                    strWheres.Add("[" & spWhereItem.ParameterName.Trim("@"c) & "] LIKE " & spWhereItem.ParameterName)
                Else
                    strWheres.Add("[" & spWhereItem.ParameterName.Trim("@"c) & "] = " & spWhereItem.ParameterName)
                End If
            Next

            If strWheres.Count > 0 Then
                ' All the conditions join with AND.
                strSQL = strSQL & " WHERE " & Join(strWheres.ToArray, " AND ")
            End If


            Using scCommand As New SqlCommand(strSQL, scConnection)

                ' The parameters are bound only after the text is complete.
                scCommand.Parameters.AddRange(aspParams)

                Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                    Using dtDataTable As New clsDtItemPickings

                        sdaDataAdapter.Fill(dtDataTable)

                        If dtDataTable.Rows.Count > 0 Then
                            drDataRow = dtDataTable.Item(0)
                        End If

                    End Using

                End Using

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            ' This uses the GetDataRow prefix, like the other single-row readers.
            Throw New ApplicationException("clsDbItemPickings.GetDataRow: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        Return drDataRow

    End Function

    ''' <summary>
    ''' Row by ID on the caller's connection, or Nothing when there is none.
    ''' </summary>
    Friend Shared Function GetDataRow(ByVal scConnection As SqlConnection, ByVal guidID As System.Guid) As clsDrItemPickings

        Dim drDataRow As clsDrItemPickings = Nothing

        Try

            Dim strSQL As String

            ' This is the fixed ID query, the same as in GetDataRow(guidID), on the caller's
            ' connection.
            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings] WHERE [ID] = @ID"

            Using scCommand As New SqlCommand(strSQL, scConnection)

                ' The Guid is bound with an inferred UniqueIdentifier type.
                scCommand.Parameters.AddWithValue("@ID", guidID)

                Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                    Using dtDataTable As New clsDtItemPickings

                        ' Fill opens a closed connection and closes it again afterwards. An open
                        ' one is left open.
                        sdaDataAdapter.Fill(dtDataTable)

                        If dtDataTable.Rows.Count > 0 Then
                            drDataRow = dtDataTable.Item(0)
                        End If

                    End Using

                End Using

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.GetDataRow: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        ' Nothing means no row had this ID.
        Return drDataRow

    End Function

#End Region

#Region "GET DATA TABLE"

    ''' <summary>
    ''' Whole table on the caller's connection, in no fixed order.
    ''' </summary>
    Friend Shared Function GetDataTable(ByVal scConnection As SqlConnection) As clsDtItemPickings

        Dim dtDataTable As clsDtItemPickings

        Try

            Dim strSQL As String

            ' The full-table SELECT runs on the caller's connection.
            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings]"

            ' The command has no transaction. With one pending on scConnection, the stTransaction
            ' overloads are needed.
            Using scCommand As New SqlCommand(strSQL, scConnection)

                Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                    dtDataTable = New clsDtItemPickings

                    ' With no rows the typed table is returned empty, not as Nothing.
                    sdaDataAdapter.Fill(dtDataTable)

                End Using

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.GetDataTable: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        ' The caller owns the returned table, and scConnection stays in the caller's hands.
        Return dtDataTable

    End Function

    ''' <summary>
    ''' Whole table sorted, on the caller's connection. The parameter order here is strOrderBy
    ''' first, then the connection.
    ''' </summary>
    Friend Shared Function GetDataTableSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection) As clsDtItemPickings

        Dim dtDataTable As clsDtItemPickings

        Try

            Dim strSQL As String

            ' strOrderBy is joined into the text, as in GetDataTableSort without a connection.
            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings]" & " ORDER BY " & strOrderBy

            Using scCommand As New SqlCommand(strSQL, scConnection)

                Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                    dtDataTable = New clsDtItemPickings

                    ' The rows arrive in strOrderBy order.
                    sdaDataAdapter.Fill(dtDataTable)

                End Using

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.GetDataTable: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        Return dtDataTable

    End Function

    ''' <summary>
    ''' Equality filter on the caller's connection; all rows when there are no parameters.
    ''' </summary>
    Friend Shared Function GetDataTable(ByVal scConnection As SqlConnection, ByVal ParamArray aspParams() As SqlParameter) As clsDtItemPickings

        Dim dtDataTable As clsDtItemPickings

        Try

            Dim strSQL As String

            Dim spWhereItem As SqlParameter
            Dim strWheres As New List(Of String)

            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings]"

            ' This is the same condition building as the self-connecting overload, with only the
            ' connection source different.
            For Each spWhereItem In aspParams
                If spWhereItem.ParameterName.StartsWith("@") = False Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spWhereItem.ParameterName)
                End If
                strWheres.Add("[" & spWhereItem.ParameterName.Trim("@"c) & "] = " & spWhereItem.ParameterName)
            Next

            If strWheres.Count > 0 Then
                ' The WHERE is added only when at least one parameter was given.
                strSQL = strSQL & " WHERE " & Join(strWheres.ToArray, " AND ")
            End If


            Using scCommand As New SqlCommand(strSQL, scConnection)

                ' The parameters become part of this command and cannot be reused in another call.
                scCommand.Parameters.AddRange(aspParams)

                Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                    dtDataTable = New clsDtItemPickings

                    ' All matching rows are loaded.
                    sdaDataAdapter.Fill(dtDataTable)

                End Using

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.GetDataTable: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        Return dtDataTable

    End Function

    ''' <summary>
    ''' Equality filter plus a sort, on the caller's connection.
    ''' </summary>
    Friend Shared Function GetDataTableSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal ParamArray aspParams() As SqlParameter) As clsDtItemPickings

        Dim dtDataTable As clsDtItemPickings

        Try

            Dim strSQL As String

            Dim spWhereItem As SqlParameter
            Dim strWheres As New List(Of String)

            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings]"

            For Each spWhereItem In aspParams
                If spWhereItem.ParameterName.StartsWith("@") = False Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spWhereItem.ParameterName)
                End If
                ' The equality conditions are built before the ORDER BY is added.
                strWheres.Add("[" & spWhereItem.ParameterName.Trim("@"c) & "] = " & spWhereItem.ParameterName)
            Next

            If strWheres.Count > 0 Then
                strSQL = strSQL & " WHERE " & Join(strWheres.ToArray, " AND ")
            End If

            ' For strOrderBy "[Reference]" with "@IsActive" True, the text ends "WHERE [IsActive]
            ' = @IsActive ORDER BY [Reference]".
            strSQL = strSQL & " ORDER BY " & strOrderBy

            Using scCommand As New SqlCommand(strSQL, scConnection)

                scCommand.Parameters.AddRange(aspParams)

                Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                    dtDataTable = New clsDtItemPickings

                    ' The matches arrive in sorted order.
                    sdaDataAdapter.Fill(dtDataTable)

                End Using

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.GetDataTable: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        Return dtDataTable

    End Function

    ''' <summary>
    ''' LIKE filter for String values, on the caller's connection.
    ''' </summary>
    Friend Shared Function GetDataTableLike(ByVal scConnection As SqlConnection, ByVal ParamArray aspParams() As SqlParameter) As clsDtItemPickings

        Dim dtDataTable As clsDtItemPickings

        Try

            Dim strSQL As String

            Dim spWhereItem As SqlParameter
            Dim strWheres As New List(Of String)

            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings]"

            For Each spWhereItem In aspParams
                If spWhereItem.ParameterName.StartsWith("@") = False Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spWhereItem.ParameterName)
                End If
                ' A String value turns into a LIKE condition, and any other value into "=".
                If TypeOf spWhereItem.Value Is String Then
                    strWheres.Add("[" & spWhereItem.ParameterName.Trim("@"c) & "] LIKE " & spWhereItem.ParameterName)
                Else
                    strWheres.Add("[" & spWhereItem.ParameterName.Trim("@"c) & "] = " & spWhereItem.ParameterName)
                End If
            Next

            If strWheres.Count > 0 Then
                ' The conditions join with AND.
                strSQL = strSQL & " WHERE " & Join(strWheres.ToArray, " AND ")
            End If


            Using scCommand As New SqlCommand(strSQL, scConnection)

                scCommand.Parameters.AddRange(aspParams)

                Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                    dtDataTable = New clsDtItemPickings

                    ' Every match is kept, in no fixed order.
                    sdaDataAdapter.Fill(dtDataTable)

                End Using

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.GetDataTable: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        Return dtDataTable

    End Function

    ''' <summary>
    ''' LIKE filter plus a sort, on the caller's connection.
    ''' </summary>
    Friend Shared Function GetDataTableLikeSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal ParamArray aspParams() As SqlParameter) As clsDtItemPickings

        Dim dtDataTable As clsDtItemPickings

        Try

            Dim strSQL As String

            Dim spWhereItem As SqlParameter
            Dim strWheres As New List(Of String)

            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings]"

            For Each spWhereItem In aspParams
                If spWhereItem.ParameterName.StartsWith("@") = False Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spWhereItem.ParameterName)
                End If
                ' LIKE or "=" is chosen for each parameter from its value's type.
                If TypeOf spWhereItem.Value Is String Then
                    strWheres.Add("[" & spWhereItem.ParameterName.Trim("@"c) & "] LIKE " & spWhereItem.ParameterName)
                Else
                    strWheres.Add("[" & spWhereItem.ParameterName.Trim("@"c) & "] = " & spWhereItem.ParameterName)
                End If
            Next

            If strWheres.Count > 0 Then
                strSQL = strSQL & " WHERE " & Join(strWheres.ToArray, " AND ")
            End If

            ' The sort is added after the filter.
            strSQL = strSQL & " ORDER BY " & strOrderBy

            Using scCommand As New SqlCommand(strSQL, scConnection)

                scCommand.Parameters.AddRange(aspParams)

                Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                    dtDataTable = New clsDtItemPickings

                    ' The rows arrive sorted, on the caller's connection.
                    sdaDataAdapter.Fill(dtDataTable)

                End Using

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.GetDataTable: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        Return dtDataTable

    End Function

    ''' <summary>
    ''' Rows with this ID on the caller's connection.
    ''' </summary>
    Friend Shared Function GetDataTable(ByVal scConnection As SqlConnection, ByVal guidID As System.Guid) As clsDtItemPickings

        Dim dtDataTable As clsDtItemPickings

        Try

            Dim strSQL As String

            ' The ID filter is fixed text with one bound parameter.
            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings] WHERE [ID] = @ID"

            Using scCommand As New SqlCommand(strSQL, scConnection)

                scCommand.Parameters.AddWithValue("@ID", guidID)

                Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                    dtDataTable = New clsDtItemPickings

                    ' An empty table means no row with this ID.
                    sdaDataAdapter.Fill(dtDataTable)

                End Using

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.GetDataTable: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        Return dtDataTable

    End Function

    ''' <summary>
    ''' Rows with this ID, sorted, on the caller's connection.
    ''' </summary>
    Friend Shared Function GetDataTableSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal guidID As System.Guid) As clsDtItemPickings

        Dim dtDataTable As clsDtItemPickings

        Try

            Dim strSQL As String

            ' The ORDER BY is added after the ID filter.
            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings] WHERE [ID] = @ID" & " ORDER BY " & strOrderBy

            Using scCommand As New SqlCommand(strSQL, scConnection)

                scCommand.Parameters.AddWithValue("@ID", guidID)

                Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                    dtDataTable = New clsDtItemPickings

                    ' Any matches come back in strOrderBy order.
                    sdaDataAdapter.Fill(dtDataTable)

                End Using

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.GetDataTable: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        Return dtDataTable

    End Function

#End Region

#Region "GET DATA SET"

    ''' <summary>
    ''' Whole table in a DataSet, on the caller's connection.
    ''' </summary>
    Friend Shared Function GetDataSet(ByVal scConnection As SqlConnection) As clsDsItemPickings

        Dim dsDataSet As clsDsItemPickings

        Try

            Dim strSQL As String

            ' The full-table SELECT runs on the caller's connection and the result goes into a
            ' DataSet.
            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings]"

            Using scCommand As New SqlCommand(strSQL, scConnection)

                Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                    dsDataSet = New clsDsItemPickings

                    ' The rows go into the set's ItemPickings table. Fill opens and closes
                    ' scConnection only if it was closed.
                    sdaDataAdapter.Fill(dsDataSet, "ItemPickings")

                End Using

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.GetDataSet: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        Return dsDataSet

    End Function

    ''' <summary>
    ''' Whole table sorted, in a DataSet, on the caller's connection.
    ''' </summary>
    Friend Shared Function GetDataSetSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection) As clsDsItemPickings

        Dim dsDataSet As clsDsItemPickings

        Try

            Dim strSQL As String

            ' strOrderBy is joined into the text as in the other Sort methods.
            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings]" & " ORDER BY " & strOrderBy

            Using scCommand As New SqlCommand(strSQL, scConnection)

                Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                    dsDataSet = New clsDsItemPickings

                    ' The sorted rows fill the ItemPickings table of a new set.
                    sdaDataAdapter.Fill(dsDataSet, "ItemPickings")

                End Using

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.GetDataSet: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        Return dsDataSet

    End Function

    ''' <summary>
    ''' Equality filter in a DataSet, on the caller's connection.
    ''' </summary>
    Friend Shared Function GetDataSet(ByVal scConnection As SqlConnection, ByVal ParamArray aspParams() As SqlParameter) As clsDsItemPickings

        Dim dsDataSet As clsDsItemPickings

        Try

            Dim strSQL As String

            Dim spWhereItem As SqlParameter
            Dim strWheres As New List(Of String)

            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings]"

            ' The equality conditions are built as in the self-connecting GetDataSet.
            For Each spWhereItem In aspParams
                If spWhereItem.ParameterName.StartsWith("@") = False Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spWhereItem.ParameterName)
                End If
                strWheres.Add("[" & spWhereItem.ParameterName.Trim("@"c) & "] = " & spWhereItem.ParameterName)
            Next

            If strWheres.Count > 0 Then
                ' With no parameters the set holds the whole table.
                strSQL = strSQL & " WHERE " & Join(strWheres.ToArray, " AND ")
            End If


            Using scCommand As New SqlCommand(strSQL, scConnection)

                scCommand.Parameters.AddRange(aspParams)

                Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                    dsDataSet = New clsDsItemPickings

                    ' Matches go to the set's ItemPickings table.
                    sdaDataAdapter.Fill(dsDataSet, "ItemPickings")

                End Using

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.GetDataSet: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        Return dsDataSet

    End Function

    ''' <summary>
    ''' Equality filter plus a sort, in a DataSet, on the caller's connection.
    ''' </summary>
    Friend Shared Function GetDataSetSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal ParamArray aspParams() As SqlParameter) As clsDsItemPickings

        Dim dsDataSet As clsDsItemPickings

        Try

            Dim strSQL As String

            Dim spWhereItem As SqlParameter
            Dim strWheres As New List(Of String)

            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings]"

            For Each spWhereItem In aspParams
                If spWhereItem.ParameterName.StartsWith("@") = False Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spWhereItem.ParameterName)
                End If
                ' Each parameter adds an equality condition before the sort.
                strWheres.Add("[" & spWhereItem.ParameterName.Trim("@"c) & "] = " & spWhereItem.ParameterName)
            Next

            If strWheres.Count > 0 Then
                strSQL = strSQL & " WHERE " & Join(strWheres.ToArray, " AND ")
            End If

            ' The sort text comes last, after any WHERE.
            strSQL = strSQL & " ORDER BY " & strOrderBy

            Using scCommand As New SqlCommand(strSQL, scConnection)

                scCommand.Parameters.AddRange(aspParams)

                Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                    dsDataSet = New clsDsItemPickings

                    ' The filtered rows fill the set in sorted order.
                    sdaDataAdapter.Fill(dsDataSet, "ItemPickings")

                End Using

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.GetDataSet: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        Return dsDataSet

    End Function

    ''' <summary>
    ''' LIKE filter in a DataSet, on the caller's connection.
    ''' </summary>
    Friend Shared Function GetDataSetLike(ByVal scConnection As SqlConnection, ByVal ParamArray aspParams() As SqlParameter) As clsDsItemPickings

        Dim dsDataSet As clsDsItemPickings

        Try

            Dim strSQL As String

            Dim spWhereItem As SqlParameter
            Dim strWheres As New List(Of String)

            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings]"

            For Each spWhereItem In aspParams
                If spWhereItem.ParameterName.StartsWith("@") = False Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spWhereItem.ParameterName)
                End If
                ' The LIKE-or-"=" choice depends on the value's runtime type.
                If TypeOf spWhereItem.Value Is String Then
                    strWheres.Add("[" & spWhereItem.ParameterName.Trim("@"c) & "] LIKE " & spWhereItem.ParameterName)
                Else
                    strWheres.Add("[" & spWhereItem.ParameterName.Trim("@"c) & "] = " & spWhereItem.ParameterName)
                End If
            Next

            If strWheres.Count > 0 Then
                ' All the conditions must hold.
                strSQL = strSQL & " WHERE " & Join(strWheres.ToArray, " AND ")
            End If


            Using scCommand As New SqlCommand(strSQL, scConnection)

                scCommand.Parameters.AddRange(aspParams)

                Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                    dsDataSet = New clsDsItemPickings

                    ' The matches go into the set's ItemPickings table.
                    sdaDataAdapter.Fill(dsDataSet, "ItemPickings")

                End Using

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.GetDataSet: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        Return dsDataSet

    End Function

    ''' <summary>
    ''' LIKE filter plus a sort, in a DataSet, on the caller's connection.
    ''' </summary>
    Friend Shared Function GetDataSetLikeSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal ParamArray aspParams() As SqlParameter) As clsDsItemPickings

        Dim dsDataSet As clsDsItemPickings

        Try

            Dim strSQL As String

            Dim spWhereItem As SqlParameter
            Dim strWheres As New List(Of String)

            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings]"

            For Each spWhereItem In aspParams
                If spWhereItem.ParameterName.StartsWith("@") = False Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spWhereItem.ParameterName)
                End If
                ' Only String values use LIKE here.
                If TypeOf spWhereItem.Value Is String Then
                    strWheres.Add("[" & spWhereItem.ParameterName.Trim("@"c) & "] LIKE " & spWhereItem.ParameterName)
                Else
                    strWheres.Add("[" & spWhereItem.ParameterName.Trim("@"c) & "] = " & spWhereItem.ParameterName)
                End If
            Next

            If strWheres.Count > 0 Then
                strSQL = strSQL & " WHERE " & Join(strWheres.ToArray, " AND ")
            End If

            ' The sort follows the filter.
            strSQL = strSQL & " ORDER BY " & strOrderBy

            Using scCommand As New SqlCommand(strSQL, scConnection)

                scCommand.Parameters.AddRange(aspParams)

                Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                    dsDataSet = New clsDsItemPickings

                    ' The set receives the sorted matches.
                    sdaDataAdapter.Fill(dsDataSet, "ItemPickings")

                End Using

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.GetDataSet: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        Return dsDataSet

    End Function

    ''' <summary>
    ''' Rows with this ID in a DataSet, on the caller's connection.
    ''' </summary>
    Friend Shared Function GetDataSet(ByVal scConnection As SqlConnection, ByVal guidID As System.Guid) As clsDsItemPickings

        Dim dsDataSet As clsDsItemPickings

        Try

            Dim strSQL As String

            ' The ID query is the same as in the other ID overloads.
            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings] WHERE [ID] = @ID"

            Using scCommand As New SqlCommand(strSQL, scConnection)

                ' The Guid is bound by AddWithValue.
                scCommand.Parameters.AddWithValue("@ID", guidID)

                Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                    dsDataSet = New clsDsItemPickings

                    ' With no match, the ItemPickings table is empty.
                    sdaDataAdapter.Fill(dsDataSet, "ItemPickings")

                End Using

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.GetDataSet: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        Return dsDataSet

    End Function

    ''' <summary>
    ''' Rows with this ID, sorted, in a DataSet, on the caller's connection.
    ''' </summary>
    Friend Shared Function GetDataSetSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal guidID As System.Guid) As clsDsItemPickings

        Dim dsDataSet As clsDsItemPickings

        Try

            Dim strSQL As String

            ' The ID filter comes first, then the caller's sort text.
            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings] WHERE [ID] = @ID" & " ORDER BY " & strOrderBy

            Using scCommand As New SqlCommand(strSQL, scConnection)

                scCommand.Parameters.AddWithValue("@ID", guidID)

                Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                    dsDataSet = New clsDsItemPickings

                    ' The rows fill the set in sorted order.
                    sdaDataAdapter.Fill(dsDataSet, "ItemPickings")

                End Using

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.GetDataSet: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        Return dsDataSet

    End Function

#End Region

#Region "GET RECORD"

    ''' <summary>
    ''' Record by ID as a DataSet on the caller's connection; its table is empty when there is no
    ''' match.
    ''' </summary>
    Friend Shared Function GetRecord(ByVal scConnection As SqlConnection, ByVal guidID As System.Guid) As clsDsItemPickings

        Dim dsDataSet As clsDsItemPickings

        Try

            Dim strSQL As String

            ' This is the same ID query as GetDataSet(scConnection, guidID).
            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings] WHERE [ID] = @ID"

            Using scCommand As New SqlCommand(strSQL, scConnection)

                scCommand.Parameters.AddWithValue("@ID", guidID)

                Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                    dsDataSet = New clsDsItemPickings

                    ' The row, if any, goes into the set's ItemPickings table.
                    sdaDataAdapter.Fill(dsDataSet, "ItemPickings")

                End Using

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            ' The failure is reported under the GetRecord prefix.
            Throw New ApplicationException("clsDbItemPickings.GetRecord: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        Return dsDataSet

    End Function

    ''' <summary>
    ''' Equality filter as a DataSet, on the caller's connection.
    ''' </summary>
    Friend Shared Function GetRecord(ByVal scConnection As SqlConnection, ByVal ParamArray aspParams() As SqlParameter) As clsDsItemPickings

        Dim dsDataSet As clsDsItemPickings

        Try

            Dim strSQL As String

            Dim spWhereItem As SqlParameter
            Dim strWheres As New List(Of String)

            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings]"

            For Each spWhereItem In aspParams
                If spWhereItem.ParameterName.StartsWith("@") = False Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spWhereItem.ParameterName)
                End If
                ' Each parameter becomes an equality condition.
                strWheres.Add("[" & spWhereItem.ParameterName.Trim("@"c) & "] = " & spWhereItem.ParameterName)
            Next

            If strWheres.Count > 0 Then
                ' The WHERE is added only when there are parameters.
                strSQL = strSQL & " WHERE " & Join(strWheres.ToArray, " AND ")
            End If


            Using scCommand As New SqlCommand(strSQL, scConnection)

                scCommand.Parameters.AddRange(aspParams)

                Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                    dsDataSet = New clsDsItemPickings

                    ' The matches fill the set.
                    sdaDataAdapter.Fill(dsDataSet, "ItemPickings")

                End Using

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.GetRecord: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        Return dsDataSet

    End Function

    ''' <summary>
    ''' LIKE filter as a DataSet, on the caller's connection.
    ''' </summary>
    Friend Shared Function GetRecordLike(ByVal scConnection As SqlConnection, ByVal ParamArray aspParams() As SqlParameter) As clsDsItemPickings

        Dim dsDataSet As clsDsItemPickings

        Try

            Dim strSQL As String

            Dim spWhereItem As SqlParameter
            Dim strWheres As New List(Of String)


            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings]"

            For Each spWhereItem In aspParams
                If spWhereItem.ParameterName.StartsWith("@") = False Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spWhereItem.ParameterName)
                End If
                ' A String value uses LIKE and any other value uses "=".
                If TypeOf spWhereItem.Value Is String Then
                    strWheres.Add("[" & spWhereItem.ParameterName.Trim("@"c) & "] LIKE " & spWhereItem.ParameterName)
                Else
                    strWheres.Add("[" & spWhereItem.ParameterName.Trim("@"c) & "] = " & spWhereItem.ParameterName)
                End If
            Next

            If strWheres.Count > 0 Then
                ' The conditions join with AND.
                strSQL = strSQL & " WHERE " & Join(strWheres.ToArray, " AND ")
            End If


            Using scCommand As New SqlCommand(strSQL, scConnection)

                scCommand.Parameters.AddRange(aspParams)

                Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                    dsDataSet = New clsDsItemPickings

                    ' The matches fill the set's ItemPickings table.
                    sdaDataAdapter.Fill(dsDataSet, "ItemPickings")

                End Using

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            ' This uses the GetRecord prefix.
            Throw New ApplicationException("clsDbItemPickings.GetRecord: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        Return dsDataSet

    End Function

#End Region

#Region "STRANSACTION ADDED FOR DATACONTEXT HELPER OBJECT"

#Region "GET DATA ROW(s)"

    ''' <summary>
    ''' Reads inside stTransaction, so uncommitted changes made in that transaction are visible.
    ''' Returns the first row, or Nothing.
    ''' </summary>
    Friend Shared Function GetDataRow(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As clsDrItemPickings

        Dim drDataRow As clsDrItemPickings = Nothing

        Try

            Dim strSQL As String

            ' The full-table SELECT runs inside stTransaction.
            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings]"

            ' stTransaction exists only on an open connection, so Fill here finds scConnection
            ' open and leaves it open.
            Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)

                Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                    Using dtDataTable As New clsDtItemPickings

                        ' How long read locks last depends on the isolation level stTransaction
                        ' was begun with. Fill reads every row even though one is kept.
                        sdaDataAdapter.Fill(dtDataTable)

                        If dtDataTable.Rows.Count > 0 Then
                            ' Only the first row returned is kept.
                            drDataRow = dtDataTable.Item(0)
                        End If

                    End Using

                End Using

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.GetDataRow: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        ' Nothing means the table, as seen inside stTransaction, had no rows.
        Return drDataRow

    End Function

    ''' <summary>
    ''' Equality filter inside stTransaction; returns the first match, or Nothing.
    ''' </summary>
    Friend Shared Function GetDataRow(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal ParamArray aspParams() As SqlParameter) As clsDrItemPickings

        Dim drDataRow As clsDrItemPickings = Nothing

        Try

            Dim strSQL As String

            Dim spWhereItem As SqlParameter
            Dim strWheres As New List(Of String)

            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings]"

            ' Names are checked before the command is created, so a bad one sends nothing inside
            ' the transaction.
            For Each spWhereItem In aspParams
                If spWhereItem.ParameterName.StartsWith("@") = False Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spWhereItem.ParameterName)
                End If
                strWheres.Add("[" & spWhereItem.ParameterName.Trim("@"c) & "] = " & spWhereItem.ParameterName)
            Next

            If strWheres.Count > 0 Then
                ' For example, "@BranchName" with "North" gives "WHERE [BranchName] =
                ' @BranchName".
                strSQL = strSQL & " WHERE " & Join(strWheres.ToArray, " AND ")
            End If

            Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)

                ' The parameters join a command that is enlisted in stTransaction.
                scCommand.Parameters.AddRange(aspParams)

                Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                    Using dtDataTable As New clsDtItemPickings

                        ' Rows written earlier in the same transaction are part of what Fill can
                        ' read.
                        sdaDataAdapter.Fill(dtDataTable)

                        If dtDataTable.Rows.Count > 0 Then
                            ' Only the first match is kept.
                            drDataRow = dtDataTable.Item(0)
                        End If

                    End Using

                End Using

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.GetDataRow: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        Return drDataRow

    End Function

    ''' <summary>
    ''' LIKE filter inside stTransaction; returns the first match, or Nothing.
    ''' </summary>
    Friend Shared Function GetDataRowLike(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal ParamArray aspParams() As SqlParameter) As clsDrItemPickings

        Dim drDataRow As clsDrItemPickings = Nothing

        Try

            Dim strSQL As String

            Dim spWhereItem As SqlParameter
            Dim strWheres As New List(Of String)


            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings]"

            For Each spWhereItem In aspParams
                If spWhereItem.ParameterName.StartsWith("@") = False Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spWhereItem.ParameterName)
                End If

                ' LIKE is used only for String values.
                If TypeOf spWhereItem.Value Is String Then
                    strWheres.Add("[" & spWhereItem.ParameterName.Trim("@"c) & "] LIKE " & spWhereItem.ParameterName)
                Else
                    strWheres.Add("[" & spWhereItem.ParameterName.Trim("@"c) & "] = " & spWhereItem.ParameterName)
                End If
            Next

            If strWheres.Count > 0 Then
                ' The conditions join with AND.
                strSQL = strSQL & " WHERE " & Join(strWheres.ToArray, " AND ")
            End If


            Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)

                scCommand.Parameters.AddRange(aspParams)

                Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                    Using dtDataTable As New clsDtItemPickings

                        ' The read runs inside stTransaction, so its own uncommitted rows can
                        ' match.
                        sdaDataAdapter.Fill(dtDataTable)

                        If dtDataTable.Rows.Count > 0 Then
                            ' Only the first match is returned.
                            drDataRow = dtDataTable.Item(0)
                        End If

                    End Using

                End Using

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.GetDataRow: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        Return drDataRow

    End Function

    ''' <summary>
    ''' Row by ID inside stTransaction; this sees a row inserted earlier in the same transaction.
    ''' </summary>
    Friend Shared Function GetDataRow(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal guidID As System.Guid) As clsDrItemPickings

        Dim drDataRow As clsDrItemPickings = Nothing

        Try

            Dim strSQL As String

            ' This is the fixed ID query, run inside stTransaction.
            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings] WHERE [ID] = @ID"

            Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)

                ' The Guid is bound by AddWithValue.
                scCommand.Parameters.AddWithValue("@ID", guidID)

                Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                    Using dtDataTable As New clsDtItemPickings

                        ' A row inserted with this key earlier in the same transaction is visible
                        ' here before commit.
                        sdaDataAdapter.Fill(dtDataTable)

                        If dtDataTable.Rows.Count > 0 Then
                            drDataRow = dtDataTable.Item(0)
                        End If

                    End Using

                End Using

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.GetDataRow: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        ' Nothing means no such row is visible inside stTransaction.
        Return drDataRow

    End Function

#End Region

#Region "GET DATA TABLE"

    ''' <summary>
    ''' Whole table inside stTransaction.
    ''' </summary>
    Friend Shared Function GetDataTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As clsDtItemPickings

        Dim dtDataTable As clsDtItemPickings

        Try

            Dim strSQL As String

            ' The full-table SELECT runs inside stTransaction.
            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings]"

            Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)

                Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                    dtDataTable = New clsDtItemPickings

                    ' The table holds every row visible to the transaction.
                    sdaDataAdapter.Fill(dtDataTable)

                End Using

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.GetDataTable: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        Return dtDataTable

    End Function

    ''' <summary>
    ''' Whole table sorted, inside stTransaction.
    ''' </summary>
    Friend Shared Function GetDataTableSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As clsDtItemPickings

        Dim dtDataTable As clsDtItemPickings

        Try

            Dim strSQL As String

            ' strOrderBy is joined into the text as elsewhere.
            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings]" & " ORDER BY " & strOrderBy

            Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)

                Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                    dtDataTable = New clsDtItemPickings

                    ' The rows come back sorted, as the transaction sees them.
                    sdaDataAdapter.Fill(dtDataTable)

                End Using

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.GetDataTable: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        Return dtDataTable

    End Function

    ''' <summary>
    ''' Equality filter inside stTransaction.
    ''' </summary>
    Friend Shared Function GetDataTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal ParamArray aspParams() As SqlParameter) As clsDtItemPickings

        Dim dtDataTable As clsDtItemPickings

        Try

            Dim strSQL As String

            Dim spWhereItem As SqlParameter
            Dim strWheres As New List(Of String)

            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings]"

            For Each spWhereItem In aspParams
                If spWhereItem.ParameterName.StartsWith("@") = False Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spWhereItem.ParameterName)
                End If
                ' Each parameter becomes an equality condition.
                strWheres.Add("[" & spWhereItem.ParameterName.Trim("@"c) & "] = " & spWhereItem.ParameterName)
            Next

            If strWheres.Count > 0 Then
                ' The WHERE is added only with parameters.
                strSQL = strSQL & " WHERE " & Join(strWheres.ToArray, " AND ")
            End If


            Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)

                scCommand.Parameters.AddRange(aspParams)

                Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                    dtDataTable = New clsDtItemPickings

                    ' All matches visible to stTransaction are loaded.
                    sdaDataAdapter.Fill(dtDataTable)

                End Using

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.GetDataTable: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        Return dtDataTable

    End Function

    ''' <summary>
    ''' Equality filter plus a sort, inside stTransaction.
    ''' </summary>
    Friend Shared Function GetDataTableSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal ParamArray aspParams() As SqlParameter) As clsDtItemPickings

        Dim dtDataTable As clsDtItemPickings

        Try

            Dim strSQL As String

            Dim spWhereItem As SqlParameter
            Dim strWheres As New List(Of String)

            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings]"

            For Each spWhereItem In aspParams
                If spWhereItem.ParameterName.StartsWith("@") = False Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spWhereItem.ParameterName)
                End If
                ' The equality conditions come before the sort.
                strWheres.Add("[" & spWhereItem.ParameterName.Trim("@"c) & "] = " & spWhereItem.ParameterName)
            Next

            If strWheres.Count > 0 Then
                strSQL = strSQL & " WHERE " & Join(strWheres.ToArray, " AND ")
            End If

            ' The ORDER BY is added last.
            strSQL = strSQL & " ORDER BY " & strOrderBy

            Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)

                scCommand.Parameters.AddRange(aspParams)

                Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                    dtDataTable = New clsDtItemPickings

                    ' The matches arrive in sorted order.
                    sdaDataAdapter.Fill(dtDataTable)

                End Using

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.GetDataTable: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        Return dtDataTable

    End Function

    ''' <summary>
    ''' LIKE filter inside stTransaction.
    ''' </summary>
    Friend Shared Function GetDataTableLike(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal ParamArray aspParams() As SqlParameter) As clsDtItemPickings

        Dim dtDataTable As clsDtItemPickings

        Try

            Dim strSQL As String

            Dim spWhereItem As SqlParameter
            Dim strWheres As New List(Of String)

            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings]"

            For Each spWhereItem In aspParams
                If spWhereItem.ParameterName.StartsWith("@") = False Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spWhereItem.ParameterName)
                End If
                ' The LIKE-or-"=" choice depends on each value's type.
                If TypeOf spWhereItem.Value Is String Then
                    strWheres.Add("[" & spWhereItem.ParameterName.Trim("@"c) & "] LIKE " & spWhereItem.ParameterName)
                Else
                    strWheres.Add("[" & spWhereItem.ParameterName.Trim("@"c) & "] = " & spWhereItem.ParameterName)
                End If
            Next

            If strWheres.Count > 0 Then
                ' All the conditions must hold.
                strSQL = strSQL & " WHERE " & Join(strWheres.ToArray, " AND ")
            End If


            Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)

                scCommand.Parameters.AddRange(aspParams)

                Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                    dtDataTable = New clsDtItemPickings

                    ' Matches visible inside the transaction are loaded.
                    sdaDataAdapter.Fill(dtDataTable)

                End Using

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.GetDataTable: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        Return dtDataTable

    End Function

    ''' <summary>
    ''' LIKE filter plus a sort, inside stTransaction.
    ''' </summary>
    Friend Shared Function GetDataTableLikeSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal ParamArray aspParams() As SqlParameter) As clsDtItemPickings

        Dim dtDataTable As clsDtItemPickings

        Try

            Dim strSQL As String

            Dim spWhereItem As SqlParameter
            Dim strWheres As New List(Of String)

            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings]"

            For Each spWhereItem In aspParams
                If spWhereItem.ParameterName.StartsWith("@") = False Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spWhereItem.ParameterName)
                End If
                ' Only String values use LIKE.
                If TypeOf spWhereItem.Value Is String Then
                    strWheres.Add("[" & spWhereItem.ParameterName.Trim("@"c) & "] LIKE " & spWhereItem.ParameterName)
                Else
                    strWheres.Add("[" & spWhereItem.ParameterName.Trim("@"c) & "] = " & spWhereItem.ParameterName)
                End If
            Next

            If strWheres.Count > 0 Then
                strSQL = strSQL & " WHERE " & Join(strWheres.ToArray, " AND ")
            End If

            ' The sort is added after the filter.
            strSQL = strSQL & " ORDER BY " & strOrderBy

            Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)

                scCommand.Parameters.AddRange(aspParams)

                Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                    dtDataTable = New clsDtItemPickings

                    ' The rows are sorted as the transaction sees them.
                    sdaDataAdapter.Fill(dtDataTable)

                End Using

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.GetDataTable: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        Return dtDataTable

    End Function

    ''' <summary>
    ''' Rows with this ID inside stTransaction.
    ''' </summary>
    Friend Shared Function GetDataTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal guidID As System.Guid) As clsDtItemPickings

        Dim dtDataTable As clsDtItemPickings

        Try

            Dim strSQL As String

            ' This is the fixed ID query, inside stTransaction.
            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings] WHERE [ID] = @ID"

            Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)

                scCommand.Parameters.AddWithValue("@ID", guidID)

                Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                    dtDataTable = New clsDtItemPickings

                    ' An empty table means no visible row with this ID.
                    sdaDataAdapter.Fill(dtDataTable)

                End Using

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.GetDataTable: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        Return dtDataTable

    End Function

    ''' <summary>
    ''' Rows with this ID, sorted, inside stTransaction.
    ''' </summary>
    Friend Shared Function GetDataTableSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal guidID As System.Guid) As clsDtItemPickings

        Dim dtDataTable As clsDtItemPickings

        Try

            Dim strSQL As String

            ' The sort text follows the ID filter.
            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings] WHERE [ID] = @ID" & " ORDER BY " & strOrderBy

            Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)

                scCommand.Parameters.AddWithValue("@ID", guidID)

                Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                    dtDataTable = New clsDtItemPickings

                    ' Any matches arrive in sorted order.
                    sdaDataAdapter.Fill(dtDataTable)

                End Using

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.GetDataTable: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        Return dtDataTable

    End Function

#End Region

#Region "GET DATA SET"

    ''' <summary>
    ''' Whole table in a DataSet, inside stTransaction.
    ''' </summary>
    Friend Shared Function GetDataSet(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As clsDsItemPickings

        Dim dsDataSet As clsDsItemPickings

        Try

            Dim strSQL As String

            ' The full-table SELECT runs inside stTransaction, and the result goes into a DataSet.
            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings]"

            Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)

                Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                    dsDataSet = New clsDsItemPickings

                    ' The rows go into the set's ItemPickings table.
                    sdaDataAdapter.Fill(dsDataSet, "ItemPickings")

                End Using

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.GetDataSet: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        Return dsDataSet

    End Function

    ''' <summary>
    ''' Whole table sorted, in a DataSet, inside stTransaction.
    ''' </summary>
    Friend Shared Function GetDataSetSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As clsDsItemPickings

        Dim dsDataSet As clsDsItemPickings

        Try

            Dim strSQL As String

            ' strOrderBy is joined into the text.
            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings]" & " ORDER BY " & strOrderBy

            Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)

                Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                    dsDataSet = New clsDsItemPickings

                    ' The sorted rows fill a new set.
                    sdaDataAdapter.Fill(dsDataSet, "ItemPickings")

                End Using

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.GetDataSet: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        Return dsDataSet

    End Function

    ''' <summary>
    ''' Equality filter in a DataSet, inside stTransaction.
    ''' </summary>
    Friend Shared Function GetDataSet(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal ParamArray aspParams() As SqlParameter) As clsDsItemPickings

        Dim dsDataSet As clsDsItemPickings

        Try

            Dim strSQL As String

            Dim spWhereItem As SqlParameter
            Dim strWheres As New List(Of String)

            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings]"

            For Each spWhereItem In aspParams
                If spWhereItem.ParameterName.StartsWith("@") = False Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spWhereItem.ParameterName)
                End If
                ' Each parameter becomes an equality condition.
                strWheres.Add("[" & spWhereItem.ParameterName.Trim("@"c) & "] = " & spWhereItem.ParameterName)
            Next

            If strWheres.Count > 0 Then
                ' The WHERE is added only with parameters.
                strSQL = strSQL & " WHERE " & Join(strWheres.ToArray, " AND ")
            End If


            Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)

                scCommand.Parameters.AddRange(aspParams)

                Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                    dsDataSet = New clsDsItemPickings

                    ' The matches fill the ItemPickings table.
                    sdaDataAdapter.Fill(dsDataSet, "ItemPickings")

                End Using

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.GetDataSet: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        Return dsDataSet

    End Function

    ''' <summary>
    ''' Equality filter plus a sort, in a DataSet, inside stTransaction.
    ''' </summary>
    Friend Shared Function GetDataSetSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal ParamArray aspParams() As SqlParameter) As clsDsItemPickings

        Dim dsDataSet As clsDsItemPickings

        Try

            Dim strSQL As String

            Dim spWhereItem As SqlParameter
            Dim strWheres As New List(Of String)

            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings]"

            For Each spWhereItem In aspParams
                If spWhereItem.ParameterName.StartsWith("@") = False Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spWhereItem.ParameterName)
                End If
                ' The equality conditions come before the sort.
                strWheres.Add("[" & spWhereItem.ParameterName.Trim("@"c) & "] = " & spWhereItem.ParameterName)
            Next

            If strWheres.Count > 0 Then
                strSQL = strSQL & " WHERE " & Join(strWheres.ToArray, " AND ")
            End If

            ' The ORDER BY is added last.
            strSQL = strSQL & " ORDER BY " & strOrderBy

            Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)

                scCommand.Parameters.AddRange(aspParams)

                Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                    dsDataSet = New clsDsItemPickings

                    ' The set receives the sorted matches.
                    sdaDataAdapter.Fill(dsDataSet, "ItemPickings")

                End Using

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.GetDataSet: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        Return dsDataSet

    End Function

    ''' <summary>
    ''' LIKE filter in a DataSet, inside stTransaction.
    ''' </summary>
    Friend Shared Function GetDataSetLike(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal ParamArray aspParams() As SqlParameter) As clsDsItemPickings

        Dim dsDataSet As clsDsItemPickings

        Try

            Dim strSQL As String

            Dim spWhereItem As SqlParameter
            Dim strWheres As New List(Of String)

            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings]"

            For Each spWhereItem In aspParams
                If spWhereItem.ParameterName.StartsWith("@") = False Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spWhereItem.ParameterName)
                End If
                ' A String value uses LIKE and any other value uses "=".
                If TypeOf spWhereItem.Value Is String Then
                    strWheres.Add("[" & spWhereItem.ParameterName.Trim("@"c) & "] LIKE " & spWhereItem.ParameterName)
                Else
                    strWheres.Add("[" & spWhereItem.ParameterName.Trim("@"c) & "] = " & spWhereItem.ParameterName)
                End If
            Next

            If strWheres.Count > 0 Then
                ' The conditions join with AND.
                strSQL = strSQL & " WHERE " & Join(strWheres.ToArray, " AND ")
            End If


            Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)

                scCommand.Parameters.AddRange(aspParams)

                Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                    dsDataSet = New clsDsItemPickings

                    ' The matches fill the ItemPickings table.
                    sdaDataAdapter.Fill(dsDataSet, "ItemPickings")

                End Using

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.GetDataSet: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        Return dsDataSet

    End Function

    ''' <summary>
    ''' LIKE filter plus a sort, in a DataSet, inside stTransaction.
    ''' </summary>
    Friend Shared Function GetDataSetLikeSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal ParamArray aspParams() As SqlParameter) As clsDsItemPickings

        Dim dsDataSet As clsDsItemPickings

        Try

            Dim strSQL As String

            Dim spWhereItem As SqlParameter
            Dim strWheres As New List(Of String)

            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings]"

            For Each spWhereItem In aspParams
                If spWhereItem.ParameterName.StartsWith("@") = False Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spWhereItem.ParameterName)
                End If
                ' Only String values use LIKE.
                If TypeOf spWhereItem.Value Is String Then
                    strWheres.Add("[" & spWhereItem.ParameterName.Trim("@"c) & "] LIKE " & spWhereItem.ParameterName)
                Else
                    strWheres.Add("[" & spWhereItem.ParameterName.Trim("@"c) & "] = " & spWhereItem.ParameterName)
                End If
            Next

            If strWheres.Count > 0 Then
                strSQL = strSQL & " WHERE " & Join(strWheres.ToArray, " AND ")
            End If

            ' The sort follows the filter.
            strSQL = strSQL & " ORDER BY " & strOrderBy

            Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)

                scCommand.Parameters.AddRange(aspParams)

                Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                    dsDataSet = New clsDsItemPickings

                    ' The set receives the sorted matches.
                    sdaDataAdapter.Fill(dsDataSet, "ItemPickings")

                End Using

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.GetDataSet: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        Return dsDataSet

    End Function

    ''' <summary>
    ''' Rows with this ID in a DataSet, inside stTransaction.
    ''' </summary>
    Friend Shared Function GetDataSet(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal guidID As System.Guid) As clsDsItemPickings

        Dim dsDataSet As clsDsItemPickings

        Try

            Dim strSQL As String

            ' This is the fixed ID query inside stTransaction.
            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings] WHERE [ID] = @ID"

            Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)

                scCommand.Parameters.AddWithValue("@ID", guidID)

                Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                    dsDataSet = New clsDsItemPickings

                    ' With no visible match, the ItemPickings table is empty.
                    sdaDataAdapter.Fill(dsDataSet, "ItemPickings")

                End Using

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.GetDataSet: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        Return dsDataSet

    End Function

#End Region

#Region "GET RECORD"

    ''' <summary>
    ''' Record by ID as a DataSet inside stTransaction.
    ''' </summary>
    Friend Shared Function GetRecord(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal guidID As System.Guid) As clsDsItemPickings

        Dim dsDataSet As clsDsItemPickings

        Try

            Dim strSQL As String

            ' This is the same ID query as GetDataSet(scConnection, stTransaction, guidID).
            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings] WHERE [ID] = @ID"

            Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)

                scCommand.Parameters.AddWithValue("@ID", guidID)

                Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                    dsDataSet = New clsDsItemPickings

                    ' The row, if visible inside the transaction, goes into the set.
                    sdaDataAdapter.Fill(dsDataSet, "ItemPickings")

                End Using

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.GetRecord: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        Return dsDataSet

    End Function

    ''' <summary>
    ''' Equality filter as a DataSet, inside stTransaction.
    ''' </summary>
    Friend Shared Function GetRecord(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal ParamArray aspParams() As SqlParameter) As clsDsItemPickings

        Dim dsDataSet As clsDsItemPickings

        Try

            Dim strSQL As String

            Dim spWhereItem As SqlParameter
            Dim strWheres As New List(Of String)


            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings]"

            For Each spWhereItem In aspParams
                If spWhereItem.ParameterName.StartsWith("@") = False Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spWhereItem.ParameterName)
                End If
                ' Each parameter becomes an equality condition.
                strWheres.Add("[" & spWhereItem.ParameterName.Trim("@"c) & "] = " & spWhereItem.ParameterName)
            Next

            If strWheres.Count > 0 Then
                ' The WHERE is added only with parameters.
                strSQL = strSQL & " WHERE " & Join(strWheres.ToArray, " AND ")
            End If

            Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)

                scCommand.Parameters.AddRange(aspParams)

                Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                    dsDataSet = New clsDsItemPickings

                    ' The matches fill the set.
                    sdaDataAdapter.Fill(dsDataSet, "ItemPickings")

                End Using

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.GetRecord: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        Return dsDataSet

    End Function

    ''' <summary>
    ''' LIKE filter as a DataSet, inside stTransaction.
    ''' </summary>
    Friend Shared Function GetRecordLike(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal ParamArray aspParams() As SqlParameter) As clsDsItemPickings

        Dim dsDataSet As clsDsItemPickings

        Try

            Dim strSQL As String

            Dim spWhereItem As SqlParameter
            Dim strWheres As New List(Of String)


            strSQL = "SELECT [ID], [Reference], [BranchName], [Comment], [IsActive], [DateCreated] FROM [ItemPickings]"

            For Each spWhereItem In aspParams
                If spWhereItem.ParameterName.StartsWith("@") = False Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spWhereItem.ParameterName)
                End If
                ' LIKE is used for String values only.
                If TypeOf spWhereItem.Value Is String Then
                    strWheres.Add("[" & spWhereItem.ParameterName.Trim("@"c) & "] LIKE " & spWhereItem.ParameterName)
                Else
                    strWheres.Add("[" & spWhereItem.ParameterName.Trim("@"c) & "] = " & spWhereItem.ParameterName)
                End If
            Next

            If strWheres.Count > 0 Then
                ' The conditions join with AND.
                strSQL = strSQL & " WHERE " & Join(strWheres.ToArray, " AND ")
            End If


            Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)

                scCommand.Parameters.AddRange(aspParams)

                Using sdaDataAdapter As New SqlDataAdapter(scCommand)

                    dsDataSet = New clsDsItemPickings

                    ' The matches fill the set's ItemPickings table.
                    sdaDataAdapter.Fill(dsDataSet, "ItemPickings")

                End Using

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.GetRecord: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

        Return dsDataSet

    End Function

#End Region

#End Region

#End Region

#Region "DELETE"

    ''' <summary>
    ''' Deletes the row with this ID. An unknown ID deletes nothing and raises no error.
    ''' </summary>
    Friend Shared Sub Delete(ByVal guidID As System.Guid)

        Try

            Dim strSQL As String

            ' The row is matched on ID only, so it is removed whatever its IsActive value is.
            strSQL = "DELETE FROM [ItemPickings] WHERE [ID] = @ID"

            Using scConnection As New SqlConnection(g_strConnectionString)

                ' The connection opens just for this one statement.
                scConnection.Open()

                Using scCommand As New SqlCommand(strSQL, scConnection)

                    ' The Guid is bound by AddWithValue, with its type inferred as
                    ' UniqueIdentifier.
                    scCommand.Parameters.AddWithValue("@ID", guidID)

                    ' The count of deleted rows is not read, so a deleted row and an unknown ID
                    ' look the same to the caller.
                    scCommand.ExecuteNonQuery()

                End Using

                scConnection.Close()

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            ' Delete failures carry their own prefix. InnerException holds the server's error.
            Throw New ApplicationException("clsDbItemPickings.Delete: Error deleting data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

    End Sub

    ''' <summary>
    ''' Delete on the caller's connection, which must already be open because ExecuteNonQuery does
    ''' not open it.
    ''' </summary>
    Friend Shared Sub Delete(ByVal scConnection As SqlConnection, ByVal guidID As System.Guid)

        Try

            Dim strSQL As String

            ' This is the same DELETE text as above, run on the caller's connection.
            strSQL = "DELETE FROM [ItemPickings] WHERE [ID] = @ID"

            Using scCommand As New SqlCommand(strSQL, scConnection)

                scCommand.Parameters.AddWithValue("@ID", guidID)

                ' The command has no transaction, so a connection with a pending transaction
                ' refuses it.
                scCommand.ExecuteNonQuery()

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.Delete: Error deleting data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

    End Sub


    ''' <summary>
    ''' Delete inside stTransaction. It is undone if the caller rolls back.
    ''' </summary>
    Friend Shared Sub Delete(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal guidID As System.Guid)

        Try

            Dim strSQL As String

            ' This is the same DELETE text, enlisted in stTransaction.
            strSQL = "DELETE FROM [ItemPickings] WHERE [ID] = @ID"

            Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)

                scCommand.Parameters.AddWithValue("@ID", guidID)

                ' The deleted row stays held by stTransaction until the caller commits or rolls
                ' back.
                scCommand.ExecuteNonQuery()

            End Using

        Catch tae As Threading.ThreadAbortException

            Throw

        Catch exc As Exception

            Throw New ApplicationException("clsDbItemPickings.Delete: Error deleting data from table ""ItemPickings"": " & exc.Message, exc)

        End Try

    End Sub

#End Region

#Region "HELPER FUNCTIONS"

    ''' <summary>
    ''' Lists active pickings, newest first, as a plain DataTable with only ID, BranchName, Comment
    ''' and DateCreated. Reference and IsActive are not selected, so the typed row class does not
    ''' fit this result. strBranchName must not be Nothing; pass an empty string for no branch
    ''' filter.
    ''' </summary>
    Friend Shared Function GetItemPickingList(ByVal blnFilterByDate As Boolean, _
                                             ByVal dtFromDate As Date?, _
                                             ByVal dtToDate As Date?, _
                                             ByVal strBranchName As String) As DataTable

        ' dt_Data is assigned only inside the adapter block, and every path that reaches the
        ' Return has set it.
        Dim dt_Data As DataTable
        Dim strSelect As String

        Try

            ' Only four columns are selected. Reading Reference or IsActive from the returned rows
            ' fails, because those columns do not exist in this table.
            strSelect = "SELECT [ID], [BranchName], [Comment], [DateCreated] FROM [ItemPickings]"
            ' IsActive=1 leaves out rows whose IsActive is 0 and also rows where it is NULL.
            strSelect = strSelect & " WHERE [IsActive]=1"

            ' With blnFilterByDate True, both dtFromDate and dtToDate must have values, because
            ' the two date parameters are bound only when dtFromDate has one.
            If blnFilterByDate = True Then
                ' BETWEEN includes both ends. A dtToDate whose time is 00:00 ends the range at the
                ' start of that day, so later rows from that day fall outside it.
                strSelect = strSelect & " AND ([DateCreated] BETWEEN @FromDate AND @ToDate)"
            End If

            ' An empty strBranchName adds no branch condition, and the same test below then binds
            ' no @BranchName, so the text and the parameters stay in step.
            If strBranchName.Length > 0 Then
                ' With strBranchName "North" this condition is added, and "%North%" is bound
                ' below.
                strSelect = strSelect & " AND [BranchName] LIKE @BranchName"
            End If

            ' Sorted newest first. In SQL Server, NULL sorts lowest, so a NULL DateCreated comes
            ' last under DESC.
            strSelect = strSelect & " ORDER BY [DateCreated] DESC"

            Using scConnection As New SqlConnection(g_strConnectionString)

                scConnection.Open()

                Using scCommand As New SqlCommand(strSelect, scConnection)

                    ' Example: with blnFilterByDate True, dtFromDate at 08:00 and dtToDate at
                    ' 17:00 on the same day, a row at 12:00 that day is included and one at
                    ' 17:00:01 is not.
                    If dtFromDate.HasValue Then
                        ' New SqlParameter(name, value) infers the type from the boxed Date, which
                        ' is DateTime.
                        scCommand.Parameters.Add(New SqlParameter("@FromDate", dtFromDate))
                        ' Both dates are bound together under the dtFromDate test. If
                        ' blnFilterByDate is False while dtFromDate has a value, they are sent but
                        ' not used by the statement.
                        scCommand.Parameters.Add(New SqlParameter("@ToDate", dtToDate))
                    End If

                    If strBranchName.Length > 0 Then
                        ' The name is wrapped in '%' on both sides. For example, "North" matches
                        ' both "Northgate" and "Far North". Any '%' or '_' in strBranchName still
                        ' acts as a wildcard.
                        scCommand.Parameters.Add(New SqlParameter("@BranchName", "%" & strBranchName & "%"))
                    End If

                    Using sdaDataAdapter As New SqlDataAdapter(scCommand)
                        ' This is a plain, untyped DataTable named ItemPickings. Fill creates its
                        ' four columns from the result, with their types taken from it, and there
                        ' is no typed row class.
                        dt_Data = New DataTable("ItemPickings")
                        ' The rows arrive newest first, as the ORDER BY sets.
                        sdaDataAdapter.Fill(dt_Data)
                    End Using

                End Using

                scConnection.Close()

            End Using

        Catch exc As Exception
            ' This method has its own prefix in the message. InnerException carries the server's
            ' error.
            Throw New ApplicationException("clsDbItemPickings.GetItemPickingList: Error retrieving data from table ""ItemPickings"": " & exc.Message, exc)
        End Try

        Return dt_Data

    End Function

    ''' <summary>
    ''' Returns the distinct branch names with at least one active picking on the calendar day of
    ''' dtDateTime, as a one-column DataTable sorted A to Z. Errors are not wrapped here, so a
    ''' SqlException reaches the caller as it is.
    ''' </summary>
    Friend Shared Function GetAllBranches(ByVal dtDateTime As Date) As DataTable

        ' dtBranches is unnamed and untyped. Fill adds one column, BranchName, from the result.
        Dim dtBranches As New DataTable
        Dim strSelect As String
        ' DISTINCT gives one row per branch name. Rows with a NULL BranchName together produce a
        ' single NULL row, which sorts first under ASC.
        strSelect = "SELECT DISTINCT BranchName FROM ItemPickings " & _
                    " WHERE [IsActive]=1 AND (DateCreated >= @FromDate AND DateCreated < @ToDate)" & _
                    " ORDER BY BranchName ASC"

        Using scConnection As New SqlClient.SqlConnection(g_strConnectionString)
            ' The command text and connection are fixed here. The two date parameters below are
            ' its only inputs.
            Dim cmd As New SqlClient.SqlCommand(strSelect, scConnection)
            ' The time of day in dtDateTime is dropped. For example, any time on a given day gives
            ' a range from 00:00:00 of that day up to, but not including, 00:00:00 of the next day.
            cmd.Parameters.Add("@FromDate", SqlDbType.DateTime).Value = dtDateTime.Date
            ' AddDays(1) on the day's midnight gives the next midnight. With "<" as the upper
            ' test, a row at 23:59:59.997 is included and one at the next 00:00:00.000 is not.
            cmd.Parameters.Add("@ToDate", SqlDbType.DateTime).Value = dtDateTime.Date.AddDays(1)
            ' The connection is opened before Fill, so Fill leaves it open and the Close below
            ' ends it.
            scConnection.Open()
            Dim sdaBranches As New SqlClient.SqlDataAdapter(cmd)
            ' Each result row holds one BranchName. Reading Rows(i)(0) gives a String, or DBNull
            ' for the NULL group.
            sdaBranches.Fill(dtBranches)
            ' The connection is closed explicitly. End Using would also close it.
            scConnection.Close()
        End Using

        ' With no active pickings that day, the returned table has no rows.
        Return dtBranches

    End Function

#End Region

#Region "TYPED ADO CLASSES"

    ''' <summary>
    '''Represents a strongly typed in-memory cache of data.
    '''</summary>
    Friend Class clsDtItemPickings
        Inherits TypedTableBase(Of clsDrItemPickings)

        ''' <summary>
        ''' The typed row reads and writes through these fields. They must refer to this table's own
        ''' columns, which is why Clone and the serialization constructor call InitVars.
        ''' </summary>
        Private m_dcID As DataColumn
        Private m_dcReference As DataColumn
        Private m_dcBranchName As DataColumn
        Private m_dcComment As DataColumn
        Private m_dcIsActive As DataColumn
        Private m_dcDateCreated As DataColumn

        ''' <summary>
        ''' Builds the six columns. BeginInit and EndInit bracket the setup so the table counts as
        ''' initialising while the columns are added.
        ''' </summary>
        Public Sub New()

            ' The base constructor makes an empty table. The name and columns are set next.
            MyBase.New()

            ' The name is set before the columns are built, so the table is already called
            ' ItemPickings when InitClass runs.
            Me.TableName = "ItemPickings"

            Me.BeginInit()

            ' InitClass both adds the columns and stores them in the m_dc fields, so InitVars is
            ' not needed on this path.
            Me.InitClass()

            ' EndInit ends the initialising state that BeginInit started.
            Me.EndInit()

        End Sub

        ''' <summary>
        ''' Copies only table-level settings from table, not its columns or rows. table must belong
        ''' to a DataSet, because each setting is compared with the DataSet's and only a differing
        ''' one is copied.
        ''' </summary>
        Friend Sub New(ByVal table As DataTable)

            ' Only the name and the settings below are copied. No columns are created here, so the
            ' column properties stay Nothing until columns are added and InitVars runs.
            Me.TableName = table.TableName

            ' table.DataSet is read directly, so a table that belongs to no DataSet raises
            ' NullReferenceException here.
            If table.CaseSensitive <> table.DataSet.CaseSensitive Then
                Me.CaseSensitive = table.CaseSensitive
            End If

            ' The locales are compared by their culture names, and one is copied only when the
            ' names differ.
            If table.Locale.ToString <> table.DataSet.Locale.ToString Then
                Me.Locale = table.Locale
            End If

            If table.Namespace <> table.DataSet.Namespace Then
                Me.Namespace = table.Namespace
            End If

            ' Prefix and MinimumCapacity are copied whether or not they differ from the DataSet's.
            Me.Prefix = table.Prefix
            Me.MinimumCapacity = table.MinimumCapacity

        End Sub

        ''' <summary>
        ''' The base constructor restores the columns from the serialized data. InitVars then
        ''' rebinds the column fields, which would otherwise be Nothing.
        ''' </summary>
        Protected Sub New(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext)

            MyBase.New(info, context)

            Me.InitVars()

        End Sub

        ''' <summary>
        ''' The column properties return the fields set by InitClass or InitVars. They give Nothing
        ''' if neither has run on this instance.
        ''' </summary>
        Public ReadOnly Property IDColumn() As DataColumn
            Get
                Return Me.m_dcID
            End Get
        End Property

        Public ReadOnly Property ReferenceColumn() As DataColumn
            Get
                Return Me.m_dcReference
            End Get
        End Property

        Public ReadOnly Property BranchNameColumn() As DataColumn
            Get
                Return Me.m_dcBranchName
            End Get
        End Property

        Public ReadOnly Property CommentColumn() As DataColumn
            Get
                Return Me.m_dcComment
            End Get
        End Property

        Public ReadOnly Property IsActiveColumn() As DataColumn
            Get
                Return Me.m_dcIsActive
            End Get
        End Property

        Public ReadOnly Property DateCreatedColumn() As DataColumn
            Get
                Return Me.m_dcDateCreated
            End Get
        End Property

        ''' <summary>
        ''' This is the same as Rows.Count, which includes rows marked Deleted until AcceptChanges
        ''' removes them.
        ''' </summary>
        Public ReadOnly Property Count() As Integer
            Get
                Return Me.Rows.Count
            End Get
        End Property

        ''' <summary>
        ''' index must run from 0 to Count - 1. The cast holds because every row of this table is
        ''' made by NewRowFromBuilder.
        ''' </summary>
        Public Default ReadOnly Property Item(ByVal index As Integer) As clsDrItemPickings
            Get
                ' An index outside 0 to Count - 1 makes Rows raise IndexOutOfRangeException.
                Return CType(Me.Rows(index), clsDrItemPickings)
            End Get
        End Property

        ''' <summary>
        ''' Typed counterparts of the DataTable row events, carrying the row already cast to
        ''' clsDrItemPickings.
        ''' </summary>
        Public Delegate Sub ItemPickingsRowChangeEventHandler(ByVal sender As Object, ByVal e As clsDtItemPickingsRowChangeEventArgs)

        ''' <summary>
        ''' Each typed event is raised after the matching base DataTable event, because the
        ''' overrides below call MyBase first.
        ''' </summary>
        Public Event ItemPickingsRowChanging As ItemPickingsRowChangeEventHandler

        Public Event ItemPickingsRowChanged As ItemPickingsRowChangeEventHandler

        Public Event ItemPickingsRowDeleting As ItemPickingsRowChangeEventHandler

        Public Event ItemPickingsRowDeleted As ItemPickingsRowChangeEventHandler

        ''' <summary>
        ''' The row must come from this table's NewRow and not be added yet. Rows.Add raises
        ''' ArgumentException otherwise.
        ''' </summary>
        Public Overloads Sub AddItemPickingsRow(ByVal row As clsDrItemPickings)
            Me.Rows.Add(row)
        End Sub

        ''' <summary>
        ''' Values go into ItemArray in column order: ID, Reference, BranchName, Comment, IsActive,
        ''' DateCreated. That order must match InitClass. IsActive and DateCreated cannot be NULL
        ''' through this overload; call SetIsActiveNull or SetDateCreatedNull afterwards.
        ''' </summary>
        Public Overloads Function AddItemPickingsRow(ByVal ID As System.Guid, _
                                                     ByVal Reference As String, _
                                                     ByVal BranchName As String, _
                                                     ByVal Comment As String, _
                                                     ByVal IsActive As Boolean, _
                                                     ByVal DateCreated As Date) As clsDrItemPickings

            ' NewRow goes through NewRowFromBuilder, so this cast to the typed row always
            ' succeeds.
            Dim rowItemPickingsRow As clsDrItemPickings = CType(Me.NewRow, clsDrItemPickings)

            ' The values are listed in column order. Swapping two entries puts each value in the
            ' wrong column, or fails where the types differ.
            Dim columnValuesArray() As Object = New Object() {ID, _
                                                              Reference, _
                                                              BranchName, _
                                                              Comment, _
                                                              IsActive, _
                                                              DateCreated}

            ' Assigning ItemArray converts each value to its column's type before the row is
            ' added.
            rowItemPickingsRow.ItemArray = columnValuesArray

            ' Adding the row raises the Changing and Changed events below with action Add.
            Me.Rows.Add(rowItemPickingsRow)

            ' The caller gets the row already added to the table.
            Return rowItemPickingsRow

        End Function


        Public Overrides Function Clone() As DataTable

            ' MyBase.Clone copies the columns, but the copy's column fields still point at this
            ' table's columns until InitVars rebinds them by name.
            Dim cln As clsDtItemPickings = CType(MyBase.Clone, clsDtItemPickings)

            ' InitVars rebinds the fields by name, so the copy's typed accessors use the copy's
            ' own columns.
            cln.InitVars()

            Return cln

        End Function

        ''' <summary>
        ''' Clone and Copy create their new table through this method, so the copy keeps the typed
        ''' class.
        ''' </summary>
        Protected Overrides Function CreateInstance() As DataTable

            ' A new instance built here runs InitClass, so it has the six columns before any
            ' copying begins.
            Return New clsDtItemPickings()

        End Function

        ''' <summary>
        ''' These names must match those in InitClass and in every SELECT list. A missing name
        ''' leaves its field Nothing, and the typed row accessors then fail.
        ''' </summary>
        Friend Sub InitVars()

            ' Columns("ID") returns Nothing when no column has that name, and IDColumn then
            ' returns Nothing too.
            Me.m_dcID = Me.Columns("ID")
            Me.m_dcReference = Me.Columns("Reference")
            Me.m_dcBranchName = Me.Columns("BranchName")
            Me.m_dcComment = Me.Columns("Comment")
            Me.m_dcIsActive = Me.Columns("IsActive")
            ' These six names are the same as those in InitClass and in every SELECT list in this
            ' class.
            Me.m_dcDateCreated = Me.Columns("DateCreated")

        End Sub

        ''' <summary>
        ''' The columns are added in the order ID, Reference, BranchName, Comment, IsActive,
        ''' DateCreated, which AddItemPickingsRow's array follows.
        ''' </summary>
        Private Sub InitClass()

            ' ID is the only column that rejects DBNull. The other columns accept it, matching the
            ' Insert and Update overloads that send DBNull for Nothing.
            Me.m_dcID = New DataColumn("ID", GetType(System.Guid), Nothing, MappingType.Element)
            Me.m_dcID.AllowDBNull = False
            Me.Columns.Add(m_dcID)

            Me.m_dcReference = New DataColumn("Reference", GetType(String), Nothing, MappingType.Element)
            Me.m_dcReference.AllowDBNull = True
            Me.Columns.Add(m_dcReference)

            Me.m_dcBranchName = New DataColumn("BranchName", GetType(String), Nothing, MappingType.Element)
            Me.m_dcBranchName.AllowDBNull = True
            Me.Columns.Add(m_dcBranchName)

            Me.m_dcComment = New DataColumn("Comment", GetType(String), Nothing, MappingType.Element)
            Me.m_dcComment.AllowDBNull = True
            Me.Columns.Add(m_dcComment)

            ' IsActive is Boolean here and bit in the parameters. A NULL in the database arrives
            ' as DBNull, not as False.
            Me.m_dcIsActive = New DataColumn("IsActive", GetType(Boolean), Nothing, MappingType.Element)
            Me.m_dcIsActive.AllowDBNull = True
            Me.Columns.Add(m_dcIsActive)

            ' DateCreated is a DateTime column. Values read from the database already carry the
            ' rounding the server applied on insert or update.
            Me.m_dcDateCreated = New DataColumn("DateCreated", GetType(DateTime), Nothing, MappingType.Element)
            Me.m_dcDateCreated.AllowDBNull = True
            Me.Columns.Add(m_dcDateCreated)

        End Sub

        ''' <summary>
        ''' This returns a detached typed row. It joins the table only through AddItemPickingsRow or
        ''' Rows.Add.
        ''' </summary>
        Public Function NewItemPickingsRow() As clsDrItemPickings

            ' The cast holds because NewRow creates rows through NewRowFromBuilder.
            Return CType(NewRow(), clsDrItemPickings)

        End Function

        ''' <summary>
        ''' Makes NewRow, Fill and Rows.Add create clsDrItemPickings, which every cast to that class
        ''' in this file depends on.
        ''' </summary>
        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow

            ' The builder ties the new row to this table, which the row's constructor relies on.
            Return New clsDrItemPickings(builder)

        End Function

        ''' <summary>
        ''' Reports the typed row class to the base table so that it agrees with NewRowFromBuilder.
        ''' </summary>
        Protected Overrides Function GetRowType() As Type

            ' This must name the same class that NewRowFromBuilder creates.
            Return GetType(clsDrItemPickings)

        End Function

        Protected Overrides Sub OnRowChanged(ByVal e As DataRowChangeEventArgs)

            ' The base call runs first, so base RowChanged handlers see the change before typed
            ' ones.
            MyBase.OnRowChanged(e)

            ' The hidden event field is Nothing while no handler is attached, so the event
            ' arguments are built only when someone is listening.
            If Not Me.ItemPickingsRowChangedEvent Is Nothing Then
                ' e.Row is cast to the typed row, and e.Action is passed on unchanged, for example
                ' Add or Change.
                RaiseEvent ItemPickingsRowChanged(Me, New clsDtItemPickingsRowChangeEventArgs(CType(e.Row, clsDrItemPickings), e.Action))
            End If

        End Sub

        Protected Overrides Sub OnRowChanging(ByVal e As DataRowChangeEventArgs)

            ' The base RowChanging handlers run before the typed one.
            MyBase.OnRowChanging(e)

            If Not Me.ItemPickingsRowChangingEvent Is Nothing Then
                ' The typed event receives the same row and action as the base one.
                RaiseEvent ItemPickingsRowChanging(Me, New clsDtItemPickingsRowChangeEventArgs(CType(e.Row, clsDrItemPickings), e.Action))
            End If

        End Sub

        Protected Overrides Sub OnRowDeleted(ByVal e As DataRowChangeEventArgs)

            ' The base RowDeleted handlers run first.
            MyBase.OnRowDeleted(e)

            If Not Me.ItemPickingsRowDeletedEvent Is Nothing Then
                ' The row passed here is already in the Deleted state, so reading its current
                ' values raises an exception.
                RaiseEvent ItemPickingsRowDeleted(Me, New clsDtItemPickingsRowChangeEventArgs(CType(e.Row, clsDrItemPickings), e.Action))
            End If

        End Sub

        Protected Overrides Sub OnRowDeleting(ByVal e As DataRowChangeEventArgs)

            ' The base RowDeleting handlers run first.
            MyBase.OnRowDeleting(e)

            If Not Me.ItemPickingsRowDeletingEvent Is Nothing Then
                ' The row is still readable here, before Delete marks it.
                RaiseEvent ItemPickingsRowDeleting(Me, New clsDtItemPickingsRowChangeEventArgs(CType(e.Row, clsDrItemPickings), e.Action))
            End If

        End Sub

        ''' <summary>
        ''' Takes the row out of the collection entirely. By contrast, DataRow.Delete only marks a
        ''' row for a later database delete.
        ''' </summary>
        Public Sub RemoveItemPickingsRow(ByVal row As clsDrItemPickings)

            ' Rows.Remove raises an exception if the row is not in this table.
            Me.Rows.Remove(row)

        End Sub

    End Class

    ''' <summary>
    '''Represents strongly named DataRow class.
    '''</summary>
    Friend Class clsDrItemPickings
        Inherits DataRow

        ''' <summary>
        ''' Set once in the constructor. It is safe to cache because rows are made only through
        ''' NewRowFromBuilder of clsDtItemPickings.
        ''' </summary>
        Private m_dtItemPickings As clsDtItemPickings

        ''' <summary>
        ''' Rows are built only by the table's NewRowFromBuilder, which supplies rb.
        ''' </summary>
        Friend Sub New(ByVal rb As DataRowBuilder)

            ' The base constructor attaches the row to its table, so Me.Table is set before the
            ' next line.
            MyBase.New(rb)

            ' Me.Table is already set by the builder, so the cast succeeds for any row this table
            ' creates.
            Me.m_dtItemPickings = CType(Me.Table, clsDtItemPickings)

        End Sub

        ''' <summary>
        ''' The ID column rejects DBNull once a row is in the table, so a stored row always holds a
        ''' Guid here.
        ''' </summary>
        Public Property ID() As System.Guid
            Get
                Dim guidValue As System.Guid = Nothing
                ' o is the boxed value stored for the ID column.
                Dim o As Object = Me.Item(Me.m_dtItemPickings.IDColumn)
                If o Is Nothing Then
                    guidValue = Nothing
                Else
                    ' DirectCast unboxes the stored Guid without any conversion.
                    guidValue = DirectCast(o, Guid)
                End If
                Return guidValue
            End Get
            Set(ByVal value As System.Guid)
                ' Setting ID on a row already in the table raises RowChanging and RowChanged with
                ' action Change.
                Me.Item(Me.m_dtItemPickings.IDColumn) = value
            End Set
        End Property

        ''' <summary>
        ''' Reading a DBNull value raises StrongTypingException, so call IsReferenceNull first. The
        ''' message names 'dtDataTable' as it stands.
        ''' </summary>
        Public Property Reference() As String
            Get
                Try
                    ' CType on a DBNull value raises InvalidCastException, which is turned into
                    ' StrongTypingException below.
                    Return CType(Me(Me.m_dtItemPickings.ReferenceColumn), String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'Reference' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As String)
                ' Setting a value on a row in the table raises the typed change events with action
                ' Change.
                Me(Me.m_dtItemPickings.ReferenceColumn) = value
            End Set
        End Property

        ''' <summary>
        ''' This is True when Reference is NULL, for example when it was inserted with Nothing.
        ''' </summary>
        Public Function IsReferenceNull() As Boolean

            Return Me.IsNull(Me.m_dtItemPickings.ReferenceColumn)

        End Function

        ''' <summary>
        ''' DBNull is how NULL is stored in the row; IsReferenceNull returns True afterwards.
        ''' </summary>
        Public Sub SetReferenceNull()

            Me(Me.m_dtItemPickings.ReferenceColumn) = Convert.DBNull

        End Sub

        ''' <summary>
        ''' Reading a DBNull value raises StrongTypingException, so call IsBranchNameNull first.
        ''' </summary>
        Public Property BranchName() As String
            Get
                Try
                    ' Reading a NULL BranchName fails here, so IsBranchNameNull should be checked
                    ' first.
                    Return CType(Me(Me.m_dtItemPickings.BranchNameColumn), String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'BranchName' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As String)
                ' The new value is stored in the row only. It reaches the database only through
                ' Insert or Update.
                Me(Me.m_dtItemPickings.BranchNameColumn) = value
            End Set
        End Property

        ''' <summary>
        ''' This is True when BranchName is DBNull.
        ''' </summary>
        Public Function IsBranchNameNull() As Boolean

            Return Me.IsNull(Me.m_dtItemPickings.BranchNameColumn)

        End Function

        ''' <summary>
        ''' Stores DBNull, and IsBranchNameNull then returns True.
        ''' </summary>
        Public Sub SetBranchNameNull()

            Me(Me.m_dtItemPickings.BranchNameColumn) = Convert.DBNull

        End Sub

        ''' <summary>
        ''' Reading a DBNull value raises StrongTypingException, so call IsCommentNull first.
        ''' </summary>
        Public Property Comment() As String
            Get
                Try
                    ' Reading a NULL Comment fails here, so IsCommentNull should be checked first.
                    Return CType(Me(Me.m_dtItemPickings.CommentColumn), String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'Comment' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As String)
                Me(Me.m_dtItemPickings.CommentColumn) = value
            End Set
        End Property

        ''' <summary>
        ''' This is True when Comment is DBNull.
        ''' </summary>
        Public Function IsCommentNull() As Boolean

            Return Me.IsNull(Me.m_dtItemPickings.CommentColumn)

        End Function

        ''' <summary>
        ''' Stores DBNull for Comment.
        ''' </summary>
        Public Sub SetCommentNull()

            Me(Me.m_dtItemPickings.CommentColumn) = Convert.DBNull

        End Sub

        ''' <summary>
        ''' A NULL IsActive cannot be read as Boolean; call IsIsActiveNull before reading this
        ''' property.
        ''' </summary>
        Public Property IsActive() As Boolean
            Get
                Try
                    ' A NULL IsActive makes CType raise InvalidCastException, which is wrapped
                    ' below.
                    Return CType(Me(Me.m_dtItemPickings.IsActiveColumn), Boolean)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'IsActive' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As Boolean)
                ' True or False is stored as a Boolean in the row.
                Me(Me.m_dtItemPickings.IsActiveColumn) = value
            End Set
        End Property

        ''' <summary>
        ''' This is True when IsActive is DBNull, and such rows are not listed by GetItemPickingList
        ''' or GetAllBranches.
        ''' </summary>
        Public Function IsIsActiveNull() As Boolean

            Return Me.IsNull(Me.m_dtItemPickings.IsActiveColumn)

        End Function

        ''' <summary>
        ''' Stores DBNull for IsActive.
        ''' </summary>
        Public Sub SetIsActiveNull()

            Me(Me.m_dtItemPickings.IsActiveColumn) = Convert.DBNull

        End Sub

        ''' <summary>
        ''' A NULL DateCreated cannot be read as DateTime; call IsDateCreatedNull before reading
        ''' this property.
        ''' </summary>
        Public Property DateCreated() As DateTime
            Get
                Try
                    ' A NULL DateCreated makes CType raise InvalidCastException, which is wrapped
                    ' below.
                    Return CType(Me(Me.m_dtItemPickings.DateCreatedColumn), DateTime)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'DateCreated' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As DateTime)
                ' The DateTime is stored as given. The server's rounding applies only when it is
                ' written to the database.
                Me(Me.m_dtItemPickings.DateCreatedColumn) = value
            End Set
        End Property

        ''' <summary>
        ''' This is True when DateCreated is DBNull.
        ''' </summary>
        Public Function IsDateCreatedNull() As Boolean

            Return Me.IsNull(Me.m_dtItemPickings.DateCreatedColumn)

        End Function

        ''' <summary>
        ''' Stores DBNull for DateCreated.
        ''' </summary>
        Public Sub SetDateCreatedNull()

            Me(Me.m_dtItemPickings.DateCreatedColumn) = Convert.DBNull

        End Sub

    End Class

    ''' <summary>
    '''Row event argument class
    '''</summary>
    Friend Class clsDtItemPickingsRowChangeEventArgs
        Inherits EventArgs

        ''' <summary>
        ''' The row and action are fixed when the arguments are built and are read-only afterwards.
        ''' </summary>
        Private eventRow As clsDrItemPickings
        ''' <summary>
        ''' The DataRowAction tells handlers what happened, for example Add, Change or Delete.
        ''' </summary>
        Private eventAction As DataRowAction

        ''' <summary>
        ''' The arguments are built only by the table's event overrides, which pass the row already
        ''' cast.
        ''' </summary>
        Public Sub New(ByVal row As clsDrItemPickings, ByVal action As DataRowAction)

            MyBase.New()

            Me.eventRow = row
            Me.eventAction = action

        End Sub

        ''' <summary>
        ''' This is the typed row the event is about.
        ''' </summary>
        Public ReadOnly Property Row() As clsDrItemPickings
            Get
                Return Me.eventRow
            End Get
        End Property

        ''' <summary>
        ''' This is the action the base DataTable event reported.
        ''' </summary>
        Public ReadOnly Property Action() As DataRowAction
            Get
                Return Me.eventAction
            End Get
        End Property


    End Class

#End Region  ' TYPED ADO CLASSES

End Class
