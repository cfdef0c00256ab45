' Writes rows of the ItemPickingDetails table through SqlClient; every method builds a
' parameterised INSERT or UPDATE and runs it once with ExecuteNonQuery. The overloads come in
' three connection modes: open and close their own connection from g_strConnectionString, run on a
' connection the caller has already opened, or run on that connection inside the caller's
' SqlTransaction so that several writes commit or roll back together. Insert functions create the
' row key with Guid.NewGuid and return it, while Insert subs store a key the caller supplies. Full
' updates rewrite every data column, whereas the ParamArray updates set only the columns named by
' the parameters they receive. Failures are rethrown as ApplicationException carrying the method
' name and the original exception.
Imports System.Data.SqlClient

Partial Friend NotInheritable Class clsDbItemPickingDetails

#Region " Insert "

#Region " Thick Insert "

    ''' <summary>
    ''' Inserts one row on its own connection and returns the key it generated. Each optional
    ''' argument left as Nothing is stored as SQL NULL, while an empty string is not Nothing and is
    ''' stored as an empty string.
    ''' </summary>
    Friend Shared Function Insert(ByVal guidItemPickingID As Guid?, _
                                  ByVal strItemCode As String, _
                                  ByVal strItemBarcode As String, _
                                  ByVal strItemSerialNo As String, _
                                  ByVal decQty As Decimal?, _
                                  ByVal dtDateCreated As Date?) As Guid

        Try
            Dim strSQL As String
            Dim guidID As Guid

            ' The column list and the VALUES list must stay in the same order, and every @name
            ' here needs a matching Parameters.Add below, or SQL Server rejects the statement when
            ' it runs.
            strSQL = "INSERT INTO [ItemPickingDetails] ([ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated]) " & _
                     "VALUES (@ID, @ItemPickingID, @ItemCode, @ItemBarcode, @ItemSerialNo, @Qty, @DateCreated)"

            ' The key is made on the client before the insert, so the method can return it without
            ' reading anything back from the database.
            guidID = Guid.NewGuid

            ' A fresh connection per call means this insert takes effect on its own and cannot
            ' join a transaction the caller holds elsewhere. The Using blocks dispose the command
            ' and connection even when ExecuteNonQuery throws.
            Using scDBConnection As New SqlClient.SqlConnection(g_strConnectionString)

                scDBConnection.Open()

                Using SQLCommand As New SqlCommand(strSQL, scDBConnection)

                    SQLCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID

                    ' Nothing is mapped to DBNull.Value because ADO.NET sends SQL NULL for DBNull;
                    ' the same pattern repeats for every optional column below.
                    If guidItemPickingID Is Nothing Then
                        SQLCommand.Parameters.Add("@ItemPickingID", SqlDbType.UniqueIdentifier).Value = DBNull.Value
                    Else
                        SQLCommand.Parameters.Add("@ItemPickingID", SqlDbType.UniqueIdentifier).Value = guidItemPickingID
                    End If

                    If strItemCode Is Nothing Then
                        SQLCommand.Parameters.Add("@ItemCode", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        SQLCommand.Parameters.Add("@ItemCode", SqlDbType.NVarChar).Value = strItemCode
                    End If

                    If strItemBarcode Is Nothing Then
                        SQLCommand.Parameters.Add("@ItemBarcode", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        SQLCommand.Parameters.Add("@ItemBarcode", SqlDbType.NVarChar).Value = strItemBarcode
                    End If

                    If strItemSerialNo Is Nothing Then
                        SQLCommand.Parameters.Add("@ItemSerialNo", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        SQLCommand.Parameters.Add("@ItemSerialNo", SqlDbType.NVarChar).Value = strItemSerialNo
                    End If

                    If decQty Is Nothing Then
                        SQLCommand.Parameters.Add("@Qty", SqlDbType.Decimal).Value = DBNull.Value
                    Else
                        SQLCommand.Parameters.Add("@Qty", SqlDbType.Decimal).Value = decQty
                    End If

                    ' DateCreated comes from the caller, not from the server clock, so the stored
                    ' time is whatever is passed. SqlDbType.DateTime holds only SQL Server's
                    ' datetime range, and a Date outside it fails when the command runs and
                    ' surfaces as the wrapped ApplicationException.
                    If dtDateCreated Is Nothing Then
                        SQLCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = DBNull.Value
                    Else
                        SQLCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = dtDateCreated
                    End If

                    ' The affected-row count is not used; a constraint violation or other database
                    ' error arrives as a SqlException and is wrapped by the Catch below.
                    SQLCommand.ExecuteNonQuery()
                End Using

                ' Close returns the connection before the Using ends; disposing it would also
                ' close it.
                scDBConnection.Close()

            End Using

            ' Reached only after ExecuteNonQuery succeeded, so the returned key names the row this
            ' call wrote.
            Return guidID


        Catch ex As Threading.ThreadAbortException
            ' ThreadAbortException is rethrown untouched so it is not turned into an
            ' ApplicationException; the runtime would re-raise it at the end of the Catch anyway.
            Throw
        Catch ex As Exception
            ' Every other failure, including SqlException and connection errors, becomes an
            ' ApplicationException whose message names this method and the table, with the
            ' original kept as InnerException.
            Throw New ApplicationException("clsDbItemPickingDetails.Insert: " & _
                           "Error inserting record to table ""ItemPickingDetails"": " & ex.Message, ex)
        End Try

    End Function

    ''' <summary>
    ''' Same insert with a caller-chosen key, for when the ID must be known before the row exists,
    ''' for example to refer to it from other records. Calling twice with the same guidID attempts a
    ''' second row with that ID, and whether that fails depends on the table's constraints.
    ''' </summary>
    Friend Shared Sub Insert(ByVal guidID As Guid, _
                             ByVal guidItemPickingID As Guid?, _
                             ByVal strItemCode As String, _
                             ByVal strItemBarcode As String, _
                             ByVal strItemSerialNo As String, _
                             ByVal decQty As Decimal?, _
                             ByVal dtDateCreated As Date?)

        Try
            Dim strSQL As String

            strSQL = "INSERT INTO [ItemPickingDetails] ([ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated]) " & _
                     "VALUES (@ID, @ItemPickingID, @ItemCode, @ItemBarcode, @ItemSerialNo, @Qty, @DateCreated)"

            Using scDBConnection As New SqlClient.SqlConnection(g_strConnectionString)

                scDBConnection.Open()

                Using SQLCommand As New SqlCommand(strSQL, scDBConnection)

                    ' The ID is sent exactly as given; unlike the other columns it has no NULL
                    ' branch because the argument is not nullable.
                    SQLCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID

                    If guidItemPickingID Is Nothing Then
                        SQLCommand.Parameters.Add("@ItemPickingID", SqlDbType.UniqueIdentifier).Value = DBNull.Value
                    Else
                        SQLCommand.Parameters.Add("@ItemPickingID", SqlDbType.UniqueIdentifier).Value = guidItemPickingID
                    End If

                    If strItemCode Is Nothing Then
                        SQLCommand.Parameters.Add("@ItemCode", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        SQLCommand.Parameters.Add("@ItemCode", SqlDbType.NVarChar).Value = strItemCode
                    End If

                    If strItemBarcode Is Nothing Then
                        SQLCommand.Parameters.Add("@ItemBarcode", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        SQLCommand.Parameters.Add("@ItemBarcode", SqlDbType.NVarChar).Value = strItemBarcode
                    End If

                    If strItemSerialNo Is Nothing Then
                        SQLCommand.Parameters.Add("@ItemSerialNo", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        SQLCommand.Parameters.Add("@ItemSerialNo", SqlDbType.NVarChar).Value = strItemSerialNo
                    End If

                    If decQty Is Nothing Then
                        SQLCommand.Parameters.Add("@Qty", SqlDbType.Decimal).Value = DBNull.Value
                    Else
                        SQLCommand.Parameters.Add("@Qty", SqlDbType.Decimal).Value = decQty
                    End If

                    If dtDateCreated Is Nothing Then
                        SQLCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = DBNull.Value
                    Else
                        SQLCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = dtDateCreated
                    End If

                    ' Nothing is returned on success; the caller already holds the key it passed
                    ' in.
                    SQLCommand.ExecuteNonQuery()
                End Using

                scDBConnection.Close()

            End Using


        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            ' The message text is identical to the function overload, so it does not tell which
            ' Insert overload failed; the InnerException and its stack trace do.
            Throw New ApplicationException("clsDbItemPickingDetails.Insert: " & _
                           "Error inserting record to table ""ItemPickingDetails"": " & ex.Message, ex)
        End Try

    End Sub

#End Region

#Region " Thick Insert (with supplied Connection) "

    ''' <summary>
    ''' Inserts on a connection the caller owns: the method neither opens nor closes scConnection,
    ''' so it must already be open, and ExecuteNonQuery throws InvalidOperationException otherwise,
    ''' which is then wrapped below. Reusing one open connection avoids connecting once per row when
    ''' many details are written.
    ''' </summary>
    Friend Shared Function Insert(ByVal scConnection As SqlConnection, _
                                  ByVal guidItemPickingID As Guid?, _
                                  ByVal strItemCode As String, _
                                  ByVal strItemBarcode As String, _
                                  ByVal strItemSerialNo As String, _
                                  ByVal decQty As Decimal?, _
                                  ByVal dtDateCreated As Date?) As Guid

        Try
            Dim strSQL As String
            Dim guidID As Guid

            strSQL = "INSERT INTO [ItemPickingDetails] ([ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated]) " & _
                     "VALUES (@ID, @ItemPickingID, @ItemCode, @ItemBarcode, @ItemSerialNo, @Qty, @DateCreated)"

            guidID = Guid.NewGuid

            ' The command carries no transaction; if the caller has begun a SqlTransaction on
            ' scConnection, SqlClient refuses to execute a command without it, so the transaction
            ' overloads are needed in that case.
            Using SQLCommand As New SqlCommand(strSQL, scConnection)

                SQLCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID

                If guidItemPickingID Is Nothing Then
                    SQLCommand.Parameters.Add("@ItemPickingID", SqlDbType.UniqueIdentifier).Value = DBNull.Value
                Else
                    SQLCommand.Parameters.Add("@ItemPickingID", SqlDbType.UniqueIdentifier).Value = guidItemPickingID
                End If

                If strItemCode Is Nothing Then
                    SQLCommand.Parameters.Add("@ItemCode", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    SQLCommand.Parameters.Add("@ItemCode", SqlDbType.NVarChar).Value = strItemCode
                End If

                If strItemBarcode Is Nothing Then
                    SQLCommand.Parameters.Add("@ItemBarcode", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    SQLCommand.Parameters.Add("@ItemBarcode", SqlDbType.NVarChar).Value = strItemBarcode
                End If

                If strItemSerialNo Is Nothing Then
                    SQLCommand.Parameters.Add("@ItemSerialNo", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    SQLCommand.Parameters.Add("@ItemSerialNo", SqlDbType.NVarChar).Value = strItemSerialNo
                End If

                If decQty Is Nothing Then
                    SQLCommand.Parameters.Add("@Qty", SqlDbType.Decimal).Value = DBNull.Value
                Else
                    SQLCommand.Parameters.Add("@Qty", SqlDbType.Decimal).Value = decQty
                End If

                If dtDateCreated Is Nothing Then
                    SQLCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    SQLCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = dtDateCreated
                End If

                ' Only the command is disposed here; scConnection stays open for the caller's next
                ' statement.
                SQLCommand.ExecuteNonQuery()
            End Using

            ' The key is returned only after the insert ran on the caller's connection.
            Return guidID


        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbItemPickingDetails.Insert: " & _
                           "Error inserting record to table ""ItemPickingDetails"": " & ex.Message, ex)
        End Try

    End Function

    ''' <summary>
    ''' Caller-supplied key on a caller-owned connection, with the same open-connection precondition
    ''' as the overload above.
    ''' </summary>
    Friend Shared Sub Insert(ByVal scConnection As SqlConnection, _
                             ByVal guidID As Guid, _
                             ByVal guidItemPickingID As Guid?, _
                             ByVal strItemCode As String, _
                             ByVal strItemBarcode As String, _
                             ByVal strItemSerialNo As String, _
                             ByVal decQty As Decimal?, _
                             ByVal dtDateCreated As Date?)

        Try
            Dim strSQL As String

            strSQL = "INSERT INTO [ItemPickingDetails] ([ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated]) " & _
                     "VALUES (@ID, @ItemPickingID, @ItemCode, @ItemBarcode, @ItemSerialNo, @Qty, @DateCreated)"

            ' Same statement and parameters as the other inserts; only the connection source
            ' differs.
            Using SQLCommand As New SqlCommand(strSQL, scConnection)

                SQLCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID

                If guidItemPickingID Is Nothing Then
                    SQLCommand.Parameters.Add("@ItemPickingID", SqlDbType.UniqueIdentifier).Value = DBNull.Value
                Else
                    SQLCommand.Parameters.Add("@ItemPickingID", SqlDbType.UniqueIdentifier).Value = guidItemPickingID
                End If

                If strItemCode Is Nothing Then
                    SQLCommand.Parameters.Add("@ItemCode", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    SQLCommand.Parameters.Add("@ItemCode", SqlDbType.NVarChar).Value = strItemCode
                End If

                If strItemBarcode Is Nothing Then
                    SQLCommand.Parameters.Add("@ItemBarcode", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    SQLCommand.Parameters.Add("@ItemBarcode", SqlDbType.NVarChar).Value = strItemBarcode
                End If

                If strItemSerialNo Is Nothing Then
                    SQLCommand.Parameters.Add("@ItemSerialNo", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    SQLCommand.Parameters.Add("@ItemSerialNo", SqlDbType.NVarChar).Value = strItemSerialNo
                End If

                If decQty Is Nothing Then
                    SQLCommand.Parameters.Add("@Qty", SqlDbType.Decimal).Value = DBNull.Value
                Else
                    SQLCommand.Parameters.Add("@Qty", SqlDbType.Decimal).Value = decQty
                End If

                If dtDateCreated Is Nothing Then
                    SQLCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    SQLCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = dtDateCreated
                End If

                SQLCommand.ExecuteNonQuery()
            End Using


        Catch ex As Threading.ThreadAbortException
            ' Same unwrapped rethrow of ThreadAbortException as in the other overloads.
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbItemPickingDetails.Insert: " & _
                           "Error inserting record to table ""ItemPickingDetails"": " & ex.Message, ex)
        End Try

    End Sub

#End Region

#Region " Thick Insert (with supplied Transaction) "

    ''' <summary>
    ''' Inserts inside the caller's transaction: the row becomes permanent only when the caller
    ''' commits stTransaction, and a rollback removes it even though the generated key has already
    ''' been returned. stTransaction must belong to scConnection.
    ''' </summary>
    Friend Shared Function Insert(ByVal scConnection As SqlConnection, _
                                  ByVal stTransaction As SqlTransaction, _
                                  ByVal guidItemPickingID As Guid?, _
                                  ByVal strItemCode As String, _
                                  ByVal strItemBarcode As String, _
                                  ByVal strItemSerialNo As String, _
                                  ByVal decQty As Decimal?, _
                                  ByVal dtDateCreated As Date?) As Guid

        Try
            Dim strSQL As String
            Dim guidID As Guid

            strSQL = "INSERT INTO [ItemPickingDetails] ([ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated]) " & _
                     "VALUES (@ID, @ItemPickingID, @ItemCode, @ItemBarcode, @ItemSerialNo, @Qty, @DateCreated)"

            guidID = Guid.NewGuid

            ' Passing the transaction to the command constructor enlists this statement in it; a
            ' transaction begun on a different connection makes execution fail.
            Using SQLCommand As New SqlCommand(strSQL, scConnection, stTransaction)

                SQLCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID

                If guidItemPickingID Is Nothing Then
                    SQLCommand.Parameters.Add("@ItemPickingID", SqlDbType.UniqueIdentifier).Value = DBNull.Value
                Else
                    SQLCommand.Parameters.Add("@ItemPickingID", SqlDbType.UniqueIdentifier).Value = guidItemPickingID
                End If

                If strItemCode Is Nothing Then
                    SQLCommand.Parameters.Add("@ItemCode", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    SQLCommand.Parameters.Add("@ItemCode", SqlDbType.NVarChar).Value = strItemCode
                End If

                If strItemBarcode Is Nothing Then
                    SQLCommand.Parameters.Add("@ItemBarcode", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    SQLCommand.Parameters.Add("@ItemBarcode", SqlDbType.NVarChar).Value = strItemBarcode
                End If

                If strItemSerialNo Is Nothing Then
                    SQLCommand.Parameters.Add("@ItemSerialNo", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    SQLCommand.Parameters.Add("@ItemSerialNo", SqlDbType.NVarChar).Value = strItemSerialNo
                End If

                If decQty Is Nothing Then
                    SQLCommand.Parameters.Add("@Qty", SqlDbType.Decimal).Value = DBNull.Value
                Else
                    SQLCommand.Parameters.Add("@Qty", SqlDbType.Decimal).Value = decQty
                End If

                If dtDateCreated Is Nothing Then
                    SQLCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    SQLCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = dtDateCreated
                End If

                SQLCommand.ExecuteNonQuery()
            End Using

            ' The returned key can be used in further statements of the same transaction before it
            ' is committed.
            Return guidID


        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbItemPickingDetails.Insert: " & _
                           "Error inserting record to table ""ItemPickingDetails"": " & ex.Message, ex)
        End Try

    End Function

    ''' <summary>
    ''' Caller-supplied key inside the caller's transaction, so a set of rows with known IDs can be
    ''' written and then committed or rolled back together.
    ''' </summary>
    Friend Shared Sub Insert(ByVal scConnection As SqlConnection, _
                             ByVal stTransaction As SqlTransaction, _
                             ByVal guidID As Guid, _
                             ByVal guidItemPickingID As Guid?, _
                             ByVal strItemCode As String, _
                             ByVal strItemBarcode As String, _
                             ByVal strItemSerialNo As String, _
                             ByVal decQty As Decimal?, _
                             ByVal dtDateCreated As Date?)

        Try
            Dim strSQL As String

            strSQL = "INSERT INTO [ItemPickingDetails] ([ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated]) " & _
                     "VALUES (@ID, @ItemPickingID, @ItemCode, @ItemBarcode, @ItemSerialNo, @Qty, @DateCreated)"

            ' Enlisted in stTransaction exactly as in the function overload above.
            Using SQLCommand As New SqlCommand(strSQL, scConnection, stTransaction)

                SQLCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID

                If guidItemPickingID Is Nothing Then
                    SQLCommand.Parameters.Add("@ItemPickingID", SqlDbType.UniqueIdentifier).Value = DBNull.Value
                Else
                    SQLCommand.Parameters.Add("@ItemPickingID", SqlDbType.UniqueIdentifier).Value = guidItemPickingID
                End If

                If strItemCode Is Nothing Then
                    SQLCommand.Parameters.Add("@ItemCode", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    SQLCommand.Parameters.Add("@ItemCode", SqlDbType.NVarChar).Value = strItemCode
                End If

                If strItemBarcode Is Nothing Then
                    SQLCommand.Parameters.Add("@ItemBarcode", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    SQLCommand.Parameters.Add("@ItemBarcode", SqlDbType.NVarChar).Value = strItemBarcode
                End If

                If strItemSerialNo Is Nothing Then
                    SQLCommand.Parameters.Add("@ItemSerialNo", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    SQLCommand.Parameters.Add("@ItemSerialNo", SqlDbType.NVarChar).Value = strItemSerialNo
                End If

                If decQty Is Nothing Then
                    SQLCommand.Parameters.Add("@Qty", SqlDbType.Decimal).Value = DBNull.Value
                Else
                    SQLCommand.Parameters.Add("@Qty", SqlDbType.Decimal).Value = decQty
                End If

                If dtDateCreated Is Nothing Then
                    SQLCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    SQLCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = dtDateCreated
                End If

                ' The caller decides the outcome; this method never commits or rolls back, even
                ' when the insert fails.
                SQLCommand.ExecuteNonQuery()
            End Using


        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            ' A failed insert inside a transaction is wrapped like the others; rolling back
            ' remains the caller's job.
            Throw New ApplicationException("clsDbItemPickingDetails.Insert: " & _
                           "Error inserting record to table ""ItemPickingDetails"": " & ex.Message, ex)
        End Try

    End Sub

#End Region

#End Region

#Region " Update "

#Region " Thick Update "

    ''' <summary>
    ''' Full update: overwrites all six data columns of the row whose ID is guidID, so any argument
    ''' passed as Nothing sets that column to NULL. DateCreated is rewritten too, so callers must
    ''' pass the stored value to keep it; to change only some columns, the ParamArray overload
    ''' leaves the others as they are.
    ''' </summary>
    Friend Shared Sub Update(ByVal guidID As Guid, _
                             ByVal guidItemPickingID As Guid?, _
                             ByVal strItemCode As String, _
                             ByVal strItemBarcode As String, _
                             ByVal strItemSerialNo As String, _
                             ByVal decQty As Decimal?, _
                             ByVal dtDateCreated As Date?)

        Try
            Dim strSQL As String

            ' The WHERE clause limits the change to the row with this key; if guidID matches no
            ' row the statement updates nothing and raises no error.
            strSQL = "UPDATE [ItemPickingDetails] SET " & _
                     "[ItemPickingID] = @ItemPickingID, " & _
                     "[ItemCode] = @ItemCode, " & _
                     "[ItemBarcode] = @ItemBarcode, " & _
                     "[ItemSerialNo] = @ItemSerialNo, " & _
                     "[Qty] = @Qty, " & _
                     "[DateCreated] = @DateCreated " & _
                     "WHERE [ID] = @ID"

            Using scDBConnection As New SqlClient.SqlConnection(g_strConnectionString)

                scDBConnection.Open()

                ' Runs on its own connection, so the update takes effect immediately and
                ' independently of any caller transaction.
                Using SQLCommand As New SqlCommand(strSQL, scDBConnection)

                    SQLCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID

                    If guidItemPickingID Is Nothing Then
                        SQLCommand.Parameters.Add("@ItemPickingID", SqlDbType.UniqueIdentifier).Value = DBNull.Value
                    Else
                        SQLCommand.Parameters.Add("@ItemPickingID", SqlDbType.UniqueIdentifier).Value = guidItemPickingID
                    End If

                    If strItemCode Is Nothing Then
                        SQLCommand.Parameters.Add("@ItemCode", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        SQLCommand.Parameters.Add("@ItemCode", SqlDbType.NVarChar).Value = strItemCode
                    End If

                    If strItemBarcode Is Nothing Then
                        SQLCommand.Parameters.Add("@ItemBarcode", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        SQLCommand.Parameters.Add("@ItemBarcode", SqlDbType.NVarChar).Value = strItemBarcode
                    End If

                    If strItemSerialNo Is Nothing Then
                        SQLCommand.Parameters.Add("@ItemSerialNo", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        SQLCommand.Parameters.Add("@ItemSerialNo", SqlDbType.NVarChar).Value = strItemSerialNo
                    End If

                    If decQty Is Nothing Then
                        SQLCommand.Parameters.Add("@Qty", SqlDbType.Decimal).Value = DBNull.Value
                    Else
                        SQLCommand.Parameters.Add("@Qty", SqlDbType.Decimal).Value = decQty
                    End If

                    If dtDateCreated Is Nothing Then
                        SQLCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = DBNull.Value
                    Else
                        SQLCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = dtDateCreated
                    End If

                    ' The row count is discarded, so the caller cannot tell whether one row or
                    ' none was changed.
                    SQLCommand.ExecuteNonQuery()
                End Using

                scDBConnection.Close()

            End Using


        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            ' Update failures are wrapped with their own message so they can be told apart from
            ' insert failures in logs.
            Throw New ApplicationException("clsDbItemPickingDetails.Update: " & _
                           "Error updating record in table ""ItemPickingDetails"": " & ex.Message, ex)
        End Try

    End Sub

#End Region

#Region " Medium Update "

    Friend Shared Sub Update(ByVal guidID As Guid, _
                             ByVal ParamArray aspParams() As SqlParameter)

        Dim strSQL As String
        Dim lstrColumns As New List(Of String)

        Try
            For Each sqlParam In aspParams
                ' Checked before any SQL is built, so a misnamed parameter aborts without touching
                ' the database. The ApplicationException thrown here is caught by the Catch below
                ' and wrapped again, so callers find it as the InnerException.
                If Not sqlParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & sqlParam.ParameterName)
                End If
                ' TrimStart removes the @ to get the column name while the full parameter name
                ' stays as the placeholder, so each name must match a column exactly apart from
                ' the @. Passing @Qty and @ItemCode yields "[Qty] = @Qty" and "[ItemCode] =
                ' @ItemCode".
                lstrColumns.Add("[" & sqlParam.ParameterName.TrimStart("@"c) & "]" & " = " & sqlParam.ParameterName)
            Next

            ' String.Join puts ", " between the assignments in the order the parameters were
            ' passed; with the two parameters above the SET part reads "[Qty] = @Qty, [ItemCode] =
            ' @ItemCode".
            strSQL = "UPDATE [ItemPickingDetails] SET " & String.Join(", ", lstrColumns.ToArray) & " WHERE [ID] = @ID"

            Using scDBConnection As New SqlClient.SqlConnection(g_strConnectionString)

                scDBConnection.Open()

                Using SQLCommand As New SqlCommand(strSQL, scDBConnection)

                    ' The key is bound here, separately from the caller's parameters, whose types
                    ' and values are used exactly as the caller set them.
                    SQLCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID
                    ' AddRange adds the caller's SqlParameter objects themselves, and SqlClient
                    ' rejects a parameter that already belongs to another command's collection, so
                    ' objects already added to another command cannot be passed here.
                    SQLCommand.Parameters.AddRange(aspParams)

                    SQLCommand.ExecuteNonQuery()
                End Using

                scDBConnection.Close()

            End Using


        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            ' Covers both the name check above and database errors, all reported with the same
            ' message prefix.
            Throw New ApplicationException("clsDbItemPickingDetails.Update: " & _
                           "Error updating record in table ""ItemPickingDetails"": " & ex.Message, ex)
        End Try

    End Sub

#End Region

#Region " Thick Update (with supplied Connection) "

    ''' <summary>
    ''' Full update like the one above, but on the caller's already open connection and without a
    ''' transaction; every data column is rewritten, with Nothing becoming NULL.
    ''' </summary>
    Friend Shared Sub Update(ByVal scConnection As SqlConnection, _
                             ByVal guidID As Guid, _
                             ByVal guidItemPickingID As Guid?, _
                             ByVal strItemCode As String, _
                             ByVal strItemBarcode As String, _
                             ByVal strItemSerialNo As String, _
                             ByVal decQty As Decimal?, _
                             ByVal dtDateCreated As Date?)

        Try
            Dim strSQL As String

            strSQL = "UPDATE [ItemPickingDetails] SET " & _
                     "[ItemPickingID] = @ItemPickingID, " & _
                     "[ItemCode] = @ItemCode, " & _
                     "[ItemBarcode] = @ItemBarcode, " & _
                     "[ItemSerialNo] = @ItemSerialNo, " & _
                     "[Qty] = @Qty, " & _
                     "[DateCreated] = @DateCreated " & _
                     "WHERE [ID] = @ID"

            ' The command uses scConnection as is; it is not opened here, and it remains open
            ' afterwards.
            Using SQLCommand As New SqlCommand(strSQL, scConnection)

                SQLCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID

                If guidItemPickingID Is Nothing Then
                    SQLCommand.Parameters.Add("@ItemPickingID", SqlDbType.UniqueIdentifier).Value = DBNull.Value
                Else
                    SQLCommand.Parameters.Add("@ItemPickingID", SqlDbType.UniqueIdentifier).Value = guidItemPickingID
                End If

                If strItemCode Is Nothing Then
                    SQLCommand.Parameters.Add("@ItemCode", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    SQLCommand.Parameters.Add("@ItemCode", SqlDbType.NVarChar).Value = strItemCode
                End If

                If strItemBarcode Is Nothing Then
                    SQLCommand.Parameters.Add("@ItemBarcode", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    SQLCommand.Parameters.Add("@ItemBarcode", SqlDbType.NVarChar).Value = strItemBarcode
                End If

                If strItemSerialNo Is Nothing Then
                    SQLCommand.Parameters.Add("@ItemSerialNo", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    SQLCommand.Parameters.Add("@ItemSerialNo", SqlDbType.NVarChar).Value = strItemSerialNo
                End If

                If decQty Is Nothing Then
                    SQLCommand.Parameters.Add("@Qty", SqlDbType.Decimal).Value = DBNull.Value
                Else
                    SQLCommand.Parameters.Add("@Qty", SqlDbType.Decimal).Value = decQty
                End If

                If dtDateCreated Is Nothing Then
                    SQLCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    SQLCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = dtDateCreated
                End If

                ' No rows-affected check; a key that matches no row completes without error, as in
                ' the other updates.
                SQLCommand.ExecuteNonQuery()

            End Using


        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbItemPickingDetails.Update: " & _
                           "Error updating record in table ""ItemPickingDetails"": " & ex.Message, ex)
        End Try

    End Sub

#End Region

#Region " Medium Update (with supplied Connection) "

    ''' <summary>
    ''' Partial update on the caller's open connection; the SET list is built from the parameter
    ''' names exactly as in the ParamArray overload above, so only the named columns change.
    ''' </summary>
    Friend Shared Sub Update(ByVal scConnection As SqlConnection, _
                             ByVal guidID As Guid, _
                             ByVal ParamArray aspParams() As SqlParameter)

        Dim strSQL As String
        Dim lstrColumns As New List(Of String)

        Try
            For Each sqlParam In aspParams
                ' A name without the leading @ stops the update before the statement runs, and the
                ' error is wrapped by the Catch below.
                If Not sqlParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & sqlParam.ParameterName)
                End If
                lstrColumns.Add("[" & sqlParam.ParameterName.TrimStart("@"c) & "]" & " = " & sqlParam.ParameterName)
            Next

            ' For a single parameter @ItemBarcode this produces UPDATE [ItemPickingDetails] SET
            ' [ItemBarcode] = @ItemBarcode WHERE [ID] = @ID.
            strSQL = "UPDATE [ItemPickingDetails] SET " & String.Join(", ", lstrColumns.ToArray) & " WHERE [ID] = @ID"

            ' No transaction is passed, so this overload cannot run while the caller has a
            ' SqlTransaction open on scConnection.
            Using SQLCommand As New SqlCommand(strSQL, scConnection)

                SQLCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID
                ' The caller's parameter objects become part of this command's collection, so the
                ' same objects cannot then be added to another command.
                SQLCommand.Parameters.AddRange(aspParams)

                SQLCommand.ExecuteNonQuery()

            End Using


        Catch ex As Threading.ThreadAbortException
            ' ThreadAbortException passes through unwrapped, matching every other method here.
            Throw
        Catch ex As Exception
            ' Any failure, whether from the name check, the connection state or the database,
            ' reaches the caller as one ApplicationException with the original inside.
            Throw New ApplicationException("clsDbItemPickingDetails.Update: " & _
                           "Error updating record in table ""ItemPickingDetails"": " & ex.Message, ex)
        End Try

    End Sub

#End Region

#End Region


End Class
