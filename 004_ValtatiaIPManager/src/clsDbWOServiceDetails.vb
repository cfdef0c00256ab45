' Writes rows of the WOServiceDetails table through parameterized INSERT and UPDATE statements run
' with SqlClient. The overloads differ in who owns the connection. Those without a connection
' argument open one from g_strConnectionString and dispose it. Those taking scConnection run on it
' as given, and those that also take stTransaction enlist the command in that transaction. Insert
' overloads without a guidID create a new Guid and return it, while those with one store the
' caller's key. Nullable arguments left as Nothing are written as NULL, and every failure except a
' thread abort is rethrown as an ApplicationException that keeps the original as its inner
' exception.
Partial Friend NotInheritable Class clsDbWOServiceDetails

    ''' <summary>
    ''' Insert New Database Record
    ''' </summary>
    ''' <param name="guidWOServiceID"></param>
    ''' <param name="guidItemID"></param>
    ''' <param name="strItemNumber"></param>
    ''' <param name="strItemDescription"></param>
    ''' <param name="decQty"></param>
    ''' <param name="dtDateCreated"></param>
    ''' <returns>The Guid of the new record</returns>
    ''' <remarks></remarks>
    Friend Shared Function Insert(ByVal guidWOServiceID As Guid?, _
                                  ByVal guidItemID As Guid?, _
                                  ByVal strItemNumber As String, _
                                  ByVal strItemDescription As String, _
                                  ByVal decQty As Decimal?, _
                                  ByVal dtDateCreated As Date?) As Guid

        ' The statement text is fixed and every value travels as a parameter, so quotes or other
        ' SQL characters inside strItemNumber or strItemDescription are stored as literal text.
        Dim strSQL As String
        ' guidID reaches the caller only when the insert succeeds; on any failure the Catch blocks
        ' throw first and Return is never reached.
        Dim guidID As Guid

        Try

        ' SqlClient binds parameters by name, so the order in which they are added below need not
        ' follow this column list, but each @ name here must get exactly one parameter or the
        ' server reports an undeclared variable.
        strSQL = "INSERT INTO [WOServiceDetails] ([ID], [WOServiceID], [ItemID], [ItemNumber], [ItemDescription], [Qty], [DateCreated]) VALUES (@ID, @WOServiceID, @ItemID, @ItemNumber, @ItemDescription, @Qty, @DateCreated)"

        ' Creating the key on the client lets the method return it without a second query to read
        ' back the new row's ID.
        guidID = Guid.NewGuid

        ' This overload owns its connection: the Using block disposes it whether or not the insert
        ' throws, so no connection is left open on the error path.
        Using sqlConnection As New SqlClient.SqlConnection(g_strConnectionString)

            ' Open failures, such as an unreachable server or a bad connection string, land in the
            ' generic Catch and come back wrapped with the Insert message.
            sqlConnection.Open()

            Using sqlCmd As New SqlClient.SqlCommand(strSQL, sqlConnection)

                ' Primary Key
                sqlCmd.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID

                ' Nothing must become DBNull.Value because SqlClient does not send a parameter
                ' whose Value is Nothing as SQL NULL; the server would report it as not supplied.
                ' The other five nullable arguments follow the same pattern.
                If guidWOServiceID Is Nothing Then
                    sqlCmd.Parameters.Add("@WOServiceID", SqlDbType.UniqueIdentifier).Value = DBNull.Value
                Else
                    ' A Guid? that has a value is boxed as its underlying Guid when assigned to
                    ' the Object-typed Value, so the parameter receives a plain Guid.
                    sqlCmd.Parameters.Add("@WOServiceID", SqlDbType.UniqueIdentifier).Value = guidWOServiceID
                End If
                If guidItemID Is Nothing Then
                    sqlCmd.Parameters.Add("@ItemID", SqlDbType.UniqueIdentifier).Value = DBNull.Value
                Else
                    sqlCmd.Parameters.Add("@ItemID", SqlDbType.UniqueIdentifier).Value = guidItemID
                End If
                ' Only a Nothing reference becomes NULL; any other string, whatever its length, is
                ' sent as given.
                If strItemNumber Is Nothing Then
                    sqlCmd.Parameters.Add("@ItemNumber", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    ' No size is declared for the NVarChar parameter, so SqlClient sizes it from
                    ' the value. Any length limit on the column is enforced by the server when the
                    ' statement runs.
                    sqlCmd.Parameters.Add("@ItemNumber", SqlDbType.NVarChar).Value = strItemNumber
                End If
                If strItemDescription Is Nothing Then
                    sqlCmd.Parameters.Add("@ItemDescription", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlCmd.Parameters.Add("@ItemDescription", SqlDbType.NVarChar).Value = strItemDescription
                End If
                ' Precision and scale are not set, so they are taken from the Decimal value
                ' itself; a value that does not fit the column's declared type is rejected when
                ' the statement runs.
                If decQty Is Nothing Then
                    sqlCmd.Parameters.Add("@Qty", SqlDbType.Decimal).Value = DBNull.Value
                Else
                    sqlCmd.Parameters.Add("@Qty", SqlDbType.Decimal).Value = decQty
                End If
                ' SqlDbType.DateTime maps to SQL Server datetime, which covers only the years 1753
                ' through 9999. For example, Date.MinValue (year 1) makes the call fail and comes
                ' back as the wrapped ApplicationException. Times are also rounded to the type's
                ' steps of about 3 milliseconds.
                If dtDateCreated Is Nothing Then
                    sqlCmd.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    sqlCmd.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = dtDateCreated
                End If

                ' The affected-row count is discarded. Errors such as a constraint violation raise
                ' an exception here, which the generic Catch wraps.
                sqlCmd.ExecuteNonQuery()

            End Using ' sqlCmd

            ' This line runs only on success; when something throws, End Using still closes and
            ' disposes the connection.
            sqlConnection.Close()

        End Using ' sqlConnection

        Catch thrown As Threading.ThreadAbortException
            ' A thread abort is rethrown unchanged so it is not disguised as an
            ' ApplicationException. This Catch must stay ahead of the general one, which would
            ' otherwise take it first.
            Throw
        Catch ex As Exception
            ' The message names the method and table and appends the original text. ex is kept as
            ' InnerException, so callers can still reach the underlying exception, such as a
            ' SqlException and its error number.
            Throw New ApplicationException("clsDbWOServiceDetails.Insert: Error inserting record to table ""WOServiceDetails"": " & ex.Message, ex)
        End Try

        Return guidID

    End Function

    ''' <summary>
    ''' Insert New Database Record
    ''' </summary>
    ''' <param name="guidID"></param>
    ''' <param name="guidWOServiceID"></param>
    ''' <param name="guidItemID"></param>
    ''' <param name="strItemNumber"></param>
    ''' <param name="strItemDescription"></param>
    ''' <param name="decQty"></param>
    ''' <param name="dtDateCreated"></param>
    ''' <remarks></remarks>
    Friend Shared Sub Insert(ByVal guidID As Guid, _
                             ByVal guidWOServiceID As Guid?, _
                             ByVal guidItemID As Guid?, _
                             ByVal strItemNumber As String, _
                             ByVal strItemDescription As String, _
                             ByVal decQty As Decimal?, _
                             ByVal dtDateCreated As Date?)

        ' Same statement and NULL handling as the first Insert, but the key comes from guidID.
        ' Nothing here checks whether that ID already exists, so any clash the table rejects
        ' surfaces only as a wrapped database error.
        Dim strSQL As String

        Try

        strSQL = "INSERT INTO [WOServiceDetails] ([ID], [WOServiceID], [ItemID], [ItemNumber], [ItemDescription], [Qty], [DateCreated]) VALUES (@ID, @WOServiceID, @ItemID, @ItemNumber, @ItemDescription, @Qty, @DateCreated)"

        ' As in the first overload, each call opens and releases its own connection; the overloads
        ' that take scConnection avoid that when many rows are written together.
        Using sqlConnection As New SqlClient.SqlConnection(g_strConnectionString)

            sqlConnection.Open()

            Using sqlCmd As New SqlClient.SqlCommand(strSQL, sqlConnection)

                ' Primary Key
                sqlCmd.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID

                If guidWOServiceID Is Nothing Then
                    sqlCmd.Parameters.Add("@WOServiceID", SqlDbType.UniqueIdentifier).Value = DBNull.Value
                Else
                    sqlCmd.Parameters.Add("@WOServiceID", SqlDbType.UniqueIdentifier).Value = guidWOServiceID
                End If
                If guidItemID Is Nothing Then
                    sqlCmd.Parameters.Add("@ItemID", SqlDbType.UniqueIdentifier).Value = DBNull.Value
                Else
                    sqlCmd.Parameters.Add("@ItemID", SqlDbType.UniqueIdentifier).Value = guidItemID
                End If
                If strItemNumber Is Nothing Then
                    sqlCmd.Parameters.Add("@ItemNumber", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlCmd.Parameters.Add("@ItemNumber", SqlDbType.NVarChar).Value = strItemNumber
                End If
                If strItemDescription Is Nothing Then
                    sqlCmd.Parameters.Add("@ItemDescription", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlCmd.Parameters.Add("@ItemDescription", SqlDbType.NVarChar).Value = strItemDescription
                End If
                If decQty Is Nothing Then
                    sqlCmd.Parameters.Add("@Qty", SqlDbType.Decimal).Value = DBNull.Value
                Else
                    sqlCmd.Parameters.Add("@Qty", SqlDbType.Decimal).Value = decQty
                End If
                If dtDateCreated Is Nothing Then
                    sqlCmd.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    sqlCmd.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = dtDateCreated
                End If

                ' Because the caller already knows guidID, this overload returns nothing; success
                ' is signalled only by the absence of an exception.
                sqlCmd.ExecuteNonQuery()

            End Using ' sqlCmd

            sqlConnection.Close()

        End Using ' sqlConnection

        Catch thrown As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbWOServiceDetails.Insert: Error inserting record to table ""WOServiceDetails"": " & ex.Message, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Insert New Database Record
    ''' </summary>
    ''' <param name="scConnection"></param>
    ''' <param name="guidWOServiceID"></param>
    ''' <param name="guidItemID"></param>
    ''' <param name="strItemNumber"></param>
    ''' <param name="strItemDescription"></param>
    ''' <param name="decQty"></param>
    ''' <param name="dtDateCreated"></param>
    ''' <returns>The Guid of the new record</returns>
    ''' <remarks></remarks>
    Friend Shared Function Insert(ByVal scConnection As SqlClient.SqlConnection, _
                                  ByVal guidWOServiceID As Guid?, _
                                  ByVal guidItemID As Guid?, _
                                  ByVal strItemNumber As String, _
                                  ByVal strItemDescription As String, _
                                  ByVal decQty As Decimal?, _
                                  ByVal dtDateCreated As Date?) As Guid

        ' Works on the caller's connection rather than opening one, so many rows can be written
        ' over a single open connection.
        Dim strSQL As String
        Dim guidID As Guid

        Try

        strSQL = "INSERT INTO [WOServiceDetails] ([ID], [WOServiceID], [ItemID], [ItemNumber], [ItemDescription], [Qty], [DateCreated]) VALUES (@ID, @WOServiceID, @ItemID, @ItemNumber, @ItemDescription, @Qty, @DateCreated)"

        ' The key is generated before the command is built and returned only after the insert
        ' succeeds, as in the first overload.
        guidID = Guid.NewGuid

        ' scConnection is used as it is and must already be open, because ExecuteNonQuery throws
        ' on a closed connection. It must also have no pending local transaction, since SqlClient
        ' refuses a command without its Transaction set on such a connection; use the
        ' stTransaction overload then.
        Using sqlCmd As New SqlClient.SqlCommand(strSQL, scConnection)

            ' Primary Key
            sqlCmd.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID

            If guidWOServiceID Is Nothing Then
                sqlCmd.Parameters.Add("@WOServiceID", SqlDbType.UniqueIdentifier).Value = DBNull.Value
            Else
                sqlCmd.Parameters.Add("@WOServiceID", SqlDbType.UniqueIdentifier).Value = guidWOServiceID
            End If
            If guidItemID Is Nothing Then
                sqlCmd.Parameters.Add("@ItemID", SqlDbType.UniqueIdentifier).Value = DBNull.Value
            Else
                sqlCmd.Parameters.Add("@ItemID", SqlDbType.UniqueIdentifier).Value = guidItemID
            End If
            If strItemNumber Is Nothing Then
                sqlCmd.Parameters.Add("@ItemNumber", SqlDbType.NVarChar).Value = DBNull.Value
            Else
                sqlCmd.Parameters.Add("@ItemNumber", SqlDbType.NVarChar).Value = strItemNumber
            End If
            If strItemDescription Is Nothing Then
                sqlCmd.Parameters.Add("@ItemDescription", SqlDbType.NVarChar).Value = DBNull.Value
            Else
                sqlCmd.Parameters.Add("@ItemDescription", SqlDbType.NVarChar).Value = strItemDescription
            End If
            If decQty Is Nothing Then
                sqlCmd.Parameters.Add("@Qty", SqlDbType.Decimal).Value = DBNull.Value
            Else
                sqlCmd.Parameters.Add("@Qty", SqlDbType.Decimal).Value = decQty
            End If
            If dtDateCreated Is Nothing Then
                sqlCmd.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = DBNull.Value
            Else
                sqlCmd.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = dtDateCreated
            End If

            ' No Close follows: the connection belongs to the caller and is not closed here,
            ' whether this method returns or throws.
            sqlCmd.ExecuteNonQuery()

        End Using ' sqlCmd

        Catch thrown As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            ' Nothing here closes or resets scConnection on failure; its cleanup stays with the
            ' caller.
            Throw New ApplicationException("clsDbWOServiceDetails.Insert: Error inserting record to table ""WOServiceDetails"": " & ex.Message, ex)
        End Try

        Return guidID

    End Function

    ''' <summary>
    ''' Insert New Database Record
    ''' </summary>
    ''' <param name="scConnection"></param>
    ''' <param name="guidID"></param>
    ''' <param name="guidWOServiceID"></param>
    ''' <param name="guidItemID"></param>
    ''' <param name="strItemNumber"></param>
    ''' <param name="strItemDescription"></param>
    ''' <param name="decQty"></param>
    ''' <param name="dtDateCreated"></param>
    ''' <remarks></remarks>
    Friend Shared Sub Insert(ByVal scConnection As SqlClient.SqlConnection, _
                             ByVal guidID As Guid, _
                             ByVal guidWOServiceID As Guid?, _
                             ByVal guidItemID As Guid?, _
                             ByVal strItemNumber As String, _
                             ByVal strItemDescription As String, _
                             ByVal decQty As Decimal?, _
                             ByVal dtDateCreated As Date?)

        ' Combines the caller's connection with the caller's key: nothing is opened, closed or
        ' generated here, so the statement runs with exactly what was supplied.
        Dim strSQL As String

        Try

        strSQL = "INSERT INTO [WOServiceDetails] ([ID], [WOServiceID], [ItemID], [ItemNumber], [ItemDescription], [Qty], [DateCreated]) VALUES (@ID, @WOServiceID, @ItemID, @ItemNumber, @ItemDescription, @Qty, @DateCreated)"

        ' Same preconditions on scConnection as the previous overload: it must be open and must
        ' have no pending local transaction.
        Using sqlCmd As New SqlClient.SqlCommand(strSQL, scConnection)

            ' Primary Key
            sqlCmd.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID

            If guidWOServiceID Is Nothing Then
                sqlCmd.Parameters.Add("@WOServiceID", SqlDbType.UniqueIdentifier).Value = DBNull.Value
            Else
                sqlCmd.Parameters.Add("@WOServiceID", SqlDbType.UniqueIdentifier).Value = guidWOServiceID
            End If
            If guidItemID Is Nothing Then
                sqlCmd.Parameters.Add("@ItemID", SqlDbType.UniqueIdentifier).Value = DBNull.Value
            Else
                sqlCmd.Parameters.Add("@ItemID", SqlDbType.UniqueIdentifier).Value = guidItemID
            End If
            If strItemNumber Is Nothing Then
                sqlCmd.Parameters.Add("@ItemNumber", SqlDbType.NVarChar).Value = DBNull.Value
            Else
                sqlCmd.Parameters.Add("@ItemNumber", SqlDbType.NVarChar).Value = strItemNumber
            End If
            If strItemDescription Is Nothing Then
                sqlCmd.Parameters.Add("@ItemDescription", SqlDbType.NVarChar).Value = DBNull.Value
            Else
                sqlCmd.Parameters.Add("@ItemDescription", SqlDbType.NVarChar).Value = strItemDescription
            End If
            If decQty Is Nothing Then
                sqlCmd.Parameters.Add("@Qty", SqlDbType.Decimal).Value = DBNull.Value
            Else
                sqlCmd.Parameters.Add("@Qty", SqlDbType.Decimal).Value = decQty
            End If
            If dtDateCreated Is Nothing Then
                sqlCmd.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = DBNull.Value
            Else
                sqlCmd.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = dtDateCreated
            End If

            ' No value is returned, so completing without an exception is the only sign that the
            ' row was written.
            sqlCmd.ExecuteNonQuery()

        End Using ' sqlCmd

        Catch thrown As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbWOServiceDetails.Insert: Error inserting record to table ""WOServiceDetails"": " & ex.Message, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Insert New Database Record
    ''' </summary>
    ''' <param name="scConnection"></param>
    ''' <param name="stTransaction"></param>
    ''' <param name="guidWOServiceID"></param>
    ''' <param name="guidItemID"></param>
    ''' <param name="strItemNumber"></param>
    ''' <param name="strItemDescription"></param>
    ''' <param name="decQty"></param>
    ''' <param name="dtDateCreated"></param>
    ''' <returns>The Guid of the new record</returns>
    ''' <remarks></remarks>
    Friend Shared Function Insert(ByVal scConnection As SqlClient.SqlConnection, _
                                  ByVal stTransaction As SqlClient.SqlTransaction, _
                                  ByVal guidWOServiceID As Guid?, _
                                  ByVal guidItemID As Guid?, _
                                  ByVal strItemNumber As String, _
                                  ByVal strItemDescription As String, _
                                  ByVal decQty As Decimal?, _
                                  ByVal dtDateCreated As Date?) As Guid

        ' Adds stTransaction to the caller-connection form so that this insert commits or rolls
        ' back together with the caller's other work in that transaction.
        Dim strSQL As String
        Dim guidID As Guid

        Try

        strSQL = "INSERT INTO [WOServiceDetails] ([ID], [WOServiceID], [ItemID], [ItemNumber], [ItemDescription], [Qty], [DateCreated]) VALUES (@ID, @WOServiceID, @ItemID, @ItemNumber, @ItemDescription, @Qty, @DateCreated)"

        ' The key is returned even though the row is not yet committed. If the caller later rolls
        ' back, the row is gone but the Guid is still held, so it must be discarded on rollback.
        guidID = Guid.NewGuid

        ' The three-argument constructor sets the command's Transaction. stTransaction must belong
        ' to scConnection, otherwise SqlClient throws when the command runs.
        Using sqlCmd As New SqlClient.SqlCommand(strSQL, scConnection, stTransaction)

            ' Primary Key
            sqlCmd.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID

            If guidWOServiceID Is Nothing Then
                sqlCmd.Parameters.Add("@WOServiceID", SqlDbType.UniqueIdentifier).Value = DBNull.Value
            Else
                sqlCmd.Parameters.Add("@WOServiceID", SqlDbType.UniqueIdentifier).Value = guidWOServiceID
            End If
            If guidItemID Is Nothing Then
                sqlCmd.Parameters.Add("@ItemID", SqlDbType.UniqueIdentifier).Value = DBNull.Value
            Else
                sqlCmd.Parameters.Add("@ItemID", SqlDbType.UniqueIdentifier).Value = guidItemID
            End If
            If strItemNumber Is Nothing Then
                sqlCmd.Parameters.Add("@ItemNumber", SqlDbType.NVarChar).Value = DBNull.Value
            Else
                sqlCmd.Parameters.Add("@ItemNumber", SqlDbType.NVarChar).Value = strItemNumber
            End If
            If strItemDescription Is Nothing Then
                sqlCmd.Parameters.Add("@ItemDescription", SqlDbType.NVarChar).Value = DBNull.Value
            Else
                sqlCmd.Parameters.Add("@ItemDescription", SqlDbType.NVarChar).Value = strItemDescription
            End If
            If decQty Is Nothing Then
                sqlCmd.Parameters.Add("@Qty", SqlDbType.Decimal).Value = DBNull.Value
            Else
                sqlCmd.Parameters.Add("@Qty", SqlDbType.Decimal).Value = decQty
            End If
            If dtDateCreated Is Nothing Then
                sqlCmd.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = DBNull.Value
            Else
                sqlCmd.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = dtDateCreated
            End If

            ' The insert runs inside the transaction; nothing is committed here.
            sqlCmd.ExecuteNonQuery()

        End Using ' sqlCmd

        Catch thrown As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            ' A failure is wrapped, but the transaction is neither committed nor rolled back here;
            ' that decision stays with the caller holding stTransaction.
            Throw New ApplicationException("clsDbWOServiceDetails.Insert: Error inserting record to table ""WOServiceDetails"": " & ex.Message, ex)
        End Try

        Return guidID

    End Function

    ''' <summary>
    ''' Insert New Database Record
    ''' </summary>
    ''' <param name="scConnection"></param>
    ''' <param name="stTransaction"></param>
    ''' <param name="guidID"></param>
    ''' <param name="guidWOServiceID"></param>
    ''' <param name="guidItemID"></param>
    ''' <param name="strItemNumber"></param>
    ''' <param name="strItemDescription"></param>
    ''' <param name="decQty"></param>
    ''' <param name="dtDateCreated"></param>
    ''' <remarks></remarks>
    Friend Shared Sub Insert(ByVal scConnection As SqlClient.SqlConnection, _
                             ByVal stTransaction As SqlClient.SqlTransaction, _
                             ByVal guidID As Guid, _
                             ByVal guidWOServiceID As Guid?, _
                             ByVal guidItemID As Guid?, _
                             ByVal strItemNumber As String, _
                             ByVal strItemDescription As String, _
                             ByVal decQty As Decimal?, _
                             ByVal dtDateCreated As Date?)

        ' The fullest form: the caller supplies the connection, the transaction and the key, so
        ' this method only builds the parameters and runs the insert.
        Dim strSQL As String

        Try

        strSQL = "INSERT INTO [WOServiceDetails] ([ID], [WOServiceID], [ItemID], [ItemNumber], [ItemDescription], [Qty], [DateCreated]) VALUES (@ID, @WOServiceID, @ItemID, @ItemNumber, @ItemDescription, @Qty, @DateCreated)"

        ' Enlisted in stTransaction as in the previous overload, with the same rule that the
        ' transaction must belong to scConnection.
        Using sqlCmd As New SqlClient.SqlCommand(strSQL, scConnection, stTransaction)

            ' Primary Key
            sqlCmd.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID

            If guidWOServiceID Is Nothing Then
                sqlCmd.Parameters.Add("@WOServiceID", SqlDbType.UniqueIdentifier).Value = DBNull.Value
            Else
                sqlCmd.Parameters.Add("@WOServiceID", SqlDbType.UniqueIdentifier).Value = guidWOServiceID
            End If
            If guidItemID Is Nothing Then
                sqlCmd.Parameters.Add("@ItemID", SqlDbType.UniqueIdentifier).Value = DBNull.Value
            Else
                sqlCmd.Parameters.Add("@ItemID", SqlDbType.UniqueIdentifier).Value = guidItemID
            End If
            If strItemNumber Is Nothing Then
                sqlCmd.Parameters.Add("@ItemNumber", SqlDbType.NVarChar).Value = DBNull.Value
            Else
                sqlCmd.Parameters.Add("@ItemNumber", SqlDbType.NVarChar).Value = strItemNumber
            End If
            If strItemDescription Is Nothing Then
                sqlCmd.Parameters.Add("@ItemDescription", SqlDbType.NVarChar).Value = DBNull.Value
            Else
                sqlCmd.Parameters.Add("@ItemDescription", SqlDbType.NVarChar).Value = strItemDescription
            End If
            If decQty Is Nothing Then
                sqlCmd.Parameters.Add("@Qty", SqlDbType.Decimal).Value = DBNull.Value
            Else
                sqlCmd.Parameters.Add("@Qty", SqlDbType.Decimal).Value = decQty
            End If
            If dtDateCreated Is Nothing Then
                sqlCmd.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = DBNull.Value
            Else
                sqlCmd.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = dtDateCreated
            End If

            ' The row becomes permanent only when the caller commits stTransaction.
            sqlCmd.ExecuteNonQuery()

        End Using ' sqlCmd

        Catch thrown As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbWOServiceDetails.Insert: Error inserting record to table ""WOServiceDetails"": " & ex.Message, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Update Database Record
    ''' </summary>
    ''' <param name="guidID">The Guid of the record to update</param>
    ''' <param name="guidWOServiceID"></param>
    ''' <param name="guidItemID"></param>
    ''' <param name="strItemNumber"></param>
    ''' <param name="strItemDescription"></param>
    ''' <param name="decQty"></param>
    ''' <param name="dtDateCreated"></param>
    ''' <remarks></remarks>
    Friend Shared Sub Update(ByVal guidID As Guid, _
                             ByVal guidWOServiceID As Guid?, _
                             ByVal guidItemID As Guid?, _
                             ByVal strItemNumber As String, _
                             ByVal strItemDescription As String, _
                             ByVal decQty As Decimal?, _
                             ByVal dtDateCreated As Date?)

        ' Overwrites all six data columns of the row whose [ID] equals guidID. It opens and
        ' disposes its own connection, like the first Insert.
        Dim strSQL As String

        Try

        ' Every column is always written, so an argument left as Nothing sets that column to NULL
        ' instead of keeping its old value. For example, passing Nothing for strItemDescription
        ' clears the stored description. DateCreated is overwritten too, so the caller must pass
        ' the original date to keep it. The ParamArray overload changes only the columns it is
        ' given.
        strSQL = "UPDATE [WOServiceDetails] SET [WOServiceID] = @WOServiceID, [ItemID] = @ItemID, [ItemNumber] = @ItemNumber, [ItemDescription] = @ItemDescription, [Qty] = @Qty, [DateCreated] = @DateCreated WHERE [ID] = @ID"

        Using sqlConnection As New SqlClient.SqlConnection(g_strConnectionString)

            sqlConnection.Open()

            Using sqlCmd As New SqlClient.SqlCommand(strSQL, sqlConnection)

                ' Primary Key
                sqlCmd.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID

                If guidWOServiceID Is Nothing Then
                    sqlCmd.Parameters.Add("@WOServiceID", SqlDbType.UniqueIdentifier).Value = DBNull.Value
                Else
                    sqlCmd.Parameters.Add("@WOServiceID", SqlDbType.UniqueIdentifier).Value = guidWOServiceID
                End If
                If guidItemID Is Nothing Then
                    sqlCmd.Parameters.Add("@ItemID", SqlDbType.UniqueIdentifier).Value = DBNull.Value
                Else
                    sqlCmd.Parameters.Add("@ItemID", SqlDbType.UniqueIdentifier).Value = guidItemID
                End If
                If strItemNumber Is Nothing Then
                    sqlCmd.Parameters.Add("@ItemNumber", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlCmd.Parameters.Add("@ItemNumber", SqlDbType.NVarChar).Value = strItemNumber
                End If
                If strItemDescription Is Nothing Then
                    sqlCmd.Parameters.Add("@ItemDescription", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlCmd.Parameters.Add("@ItemDescription", SqlDbType.NVarChar).Value = strItemDescription
                End If
                If decQty Is Nothing Then
                    sqlCmd.Parameters.Add("@Qty", SqlDbType.Decimal).Value = DBNull.Value
                Else
                    sqlCmd.Parameters.Add("@Qty", SqlDbType.Decimal).Value = decQty
                End If
                If dtDateCreated Is Nothing Then
                    sqlCmd.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    sqlCmd.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = dtDateCreated
                End If

                ' When no row has that ID, the statement affects zero rows and raises no error.
                ' Since the count is discarded, the caller is not told that nothing changed.
                sqlCmd.ExecuteNonQuery()

            End Using ' sqlCmd

            sqlConnection.Close()

        End Using ' sqlConnection

        Catch thrown As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            ' Wrapped the same way as in Insert, but the message names Update so the failing
            ' operation can be told apart.
            Throw New ApplicationException("clsDbWOServiceDetails.Update: Error updating record in table ""WOServiceDetails"": " & ex.Message, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Update Database Record
    ''' </summary>
    ''' <param name="guidID">The Guid of the record to update</param>
    ''' <param name="aspParams">The set of parameters to be used for update</param>
    ''' <remarks></remarks>
    ''' <example>
    ''' UpdateDbRecord(guidID, 
    ''' New SqlClient.SqlParameter("@ordinal", SqlDbType.Int) With {.Value = 123},
    ''' New SqlClient.SqlParameter("@commandtext", SqlDbType.NVarChar) With {.Value = "something"}
    ''' New SqlClient.SqlParameter("@isnull", SqlDbType.Boolean) With {.Value = DBNull.Value}
    ''' )
    ''' </example>
    Friend Shared Sub Update(ByVal guidID As Guid, ByVal ParamArray aspParams() As SqlClient.SqlParameter)

        Dim strSQL As String
        ' asSetList gathers one assignment per caller parameter, in the order the parameters were
        ' passed.
        Dim asSetList As New List(Of String)

        Try

        ' Each parameter's name doubles as the column name. For parameters @Qty and @ItemNumber
        ' the loop yields "[Qty] = @Qty" and "[ItemNumber] = @ItemNumber", and the statement
        ' becomes UPDATE [WOServiceDetails] SET [Qty] = @Qty, [ItemNumber] = @ItemNumber WHERE
        ' [ID] = @ID, leaving every other column untouched.
        For Each sqlParam As SqlClient.SqlParameter In aspParams
            ' The check runs before any connection is opened. Its ApplicationException is thrown
            ' inside the Try, so it reaches the caller wrapped once more in the Update message
            ' below.
            If Not sqlParam.ParameterName.StartsWith("@") Then
                Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & sqlParam.ParameterName)
            End If
            ' TrimStart removes the leading @ to form the bracketed column name. A name that is
            ' not a column of the table passes this loop and is rejected by the server when the
            ' statement runs.
            asSetList.Add("[" & sqlParam.ParameterName.TrimStart("@"c) & "] = " & sqlParam.ParameterName)
        Next

        ' With no parameters the SET list is empty and the text reads "SET  WHERE". The server
        ' rejects this as invalid syntax, which again surfaces as the wrapped
        ' ApplicationException.
        strSQL = "UPDATE [WOServiceDetails] SET " & String.Join(", ", asSetList.ToArray) & " WHERE [ID] = @ID"

        Using sqlConnection As New SqlClient.SqlConnection(g_strConnectionString)

            sqlConnection.Open()

            ' The caller's parameter objects are added to this command as they are, with their own
            ' types and values. A SqlParameter can belong to only one command's collection, so the
            ' same instances cannot be passed to a second call. A caller parameter named @ID would
            ' declare @ID a second time beside the key and be rejected.
            Using sqlCmd As New SqlClient.SqlCommand(strSQL, sqlConnection)

                ' Primary Key
                sqlCmd.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID

                ' Other Parameters
                sqlCmd.Parameters.AddRange(aspParams)

                ' As in the full Update, zero matching rows is not treated as an error.
                sqlCmd.ExecuteNonQuery()

            End Using ' sqlCmd

            sqlConnection.Close()

        End Using ' sqlConnection

        Catch thrown As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbWOServiceDetails.Update: Error updating record in table ""WOServiceDetails"": " & ex.Message, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Update Database Record
    ''' </summary>
    ''' <param name="scConnection"></param>
    ''' <param name="guidID">The Guid of the record to update</param>
    ''' <param name="guidWOServiceID"></param>
    ''' <param name="guidItemID"></param>
    ''' <param name="strItemNumber"></param>
    ''' <param name="strItemDescription"></param>
    ''' <param name="decQty"></param>
    ''' <param name="dtDateCreated"></param>
    ''' <remarks></remarks>
    Friend Shared Sub Update(ByVal scConnection As SqlClient.SqlConnection, _
                             ByVal guidID As Guid, _
                             ByVal guidWOServiceID As Guid?, _
                             ByVal guidItemID As Guid?, _
                             ByVal strItemNumber As String, _
                             ByVal strItemDescription As String, _
                             ByVal decQty As Decimal?, _
                             ByVal dtDateCreated As Date?)

        ' Same full overwrite as the first Update, but on the caller's open connection; Nothing
        ' arguments still clear their columns to NULL.
        Dim strSQL As String

        Try

        strSQL = "UPDATE [WOServiceDetails] SET [WOServiceID] = @WOServiceID, [ItemID] = @ItemID, [ItemNumber] = @ItemNumber, [ItemDescription] = @ItemDescription, [Qty] = @Qty, [DateCreated] = @DateCreated WHERE [ID] = @ID"

        ' No Transaction is set on the command, so scConnection must not carry a pending local
        ' transaction, or SqlClient refuses to execute.
        Using sqlCmd As New SqlClient.SqlCommand(strSQL, scConnection)

            ' Primary Key
            sqlCmd.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID

            If guidWOServiceID Is Nothing Then
                sqlCmd.Parameters.Add("@WOServiceID", SqlDbType.UniqueIdentifier).Value = DBNull.Value
            Else
                sqlCmd.Parameters.Add("@WOServiceID", SqlDbType.UniqueIdentifier).Value = guidWOServiceID
            End If
            If guidItemID Is Nothing Then
                sqlCmd.Parameters.Add("@ItemID", SqlDbType.UniqueIdentifier).Value = DBNull.Value
            Else
                sqlCmd.Parameters.Add("@ItemID", SqlDbType.UniqueIdentifier).Value = guidItemID
            End If
            If strItemNumber Is Nothing Then
                sqlCmd.Parameters.Add("@ItemNumber", SqlDbType.NVarChar).Value = DBNull.Value
            Else
                sqlCmd.Parameters.Add("@ItemNumber", SqlDbType.NVarChar).Value = strItemNumber
            End If
            If strItemDescription Is Nothing Then
                sqlCmd.Parameters.Add("@ItemDescription", SqlDbType.NVarChar).Value = DBNull.Value
            Else
                sqlCmd.Parameters.Add("@ItemDescription", SqlDbType.NVarChar).Value = strItemDescription
            End If
            If decQty Is Nothing Then
                sqlCmd.Parameters.Add("@Qty", SqlDbType.Decimal).Value = DBNull.Value
            Else
                sqlCmd.Parameters.Add("@Qty", SqlDbType.Decimal).Value = decQty
            End If
            If dtDateCreated Is Nothing Then
                sqlCmd.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = DBNull.Value
            Else
                sqlCmd.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = dtDateCreated
            End If

            ' The connection is not closed here; closing it is the caller's job, on success and on
            ' failure.
            sqlCmd.ExecuteNonQuery()

        End Using ' sqlCmd

        Catch thrown As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbWOServiceDetails.Update: Error updating record in table ""WOServiceDetails"": " & ex.Message, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Update Database Record
    ''' </summary>
    ''' <param name="scConnection"></param>
    ''' <param name="guidID">The Guid of the record to update</param>
    ''' <param name="aspParams">The set of parameters to be used for update</param>
    ''' <remarks></remarks>
    ''' <example>
    ''' UpdateDbRecord(guidID, 
    ''' New SqlClient.SqlParameter("@ordinal", SqlDbType.Int) With {.Value = 123},
    ''' New SqlClient.SqlParameter("@commandtext", SqlDbType.NVarChar) With {.Value = "something"}
    ''' New SqlClient.SqlParameter("@isnull", SqlDbType.Boolean) With {.Value = DBNull.Value}
    ''' )
    ''' </example>
    Friend Shared Sub Update(ByVal scConnection As SqlClient.SqlConnection, _
                             ByVal guidID As Guid, _
                             ByVal ParamArray aspParams() As SqlClient.SqlParameter)

        ' Partial update over the caller's connection. The SET list is built exactly as in the
        ' ParamArray Update that opens its own connection.
        Dim strSQL As String
        Dim asSetList As New List(Of String)

        Try

        ' A name without the leading @ aborts the loop before the command is created, so
        ' scConnection is never used for that call.
        For Each sqlParam As SqlClient.SqlParameter In aspParams
            If Not sqlParam.ParameterName.StartsWith("@") Then
                Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & sqlParam.ParameterName)
            End If
            asSetList.Add("[" & sqlParam.ParameterName.TrimStart("@"c) & "] = " & sqlParam.ParameterName)
        Next

        ' A single parameter @Qty, for example, gives UPDATE [WOServiceDetails] SET [Qty] = @Qty
        ' WHERE [ID] = @ID.
        strSQL = "UPDATE [WOServiceDetails] SET " & String.Join(", ", asSetList.ToArray) & " WHERE [ID] = @ID"

        ' The caller's parameter instances join this command, so the one-collection rule applies
        ' here too. scConnection must be open and must have no pending local transaction.
        Using sqlCmd As New SqlClient.SqlCommand(strSQL, scConnection)

            ' Primary Key
            sqlCmd.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID

            ' Other Parameters
            sqlCmd.Parameters.AddRange(aspParams)

            sqlCmd.ExecuteNonQuery()

        End Using ' sqlCmd

        Catch thrown As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            ' The failure is wrapped with the Update message; scConnection is left for the caller
            ' to close.
            Throw New ApplicationException("clsDbWOServiceDetails.Update: Error updating record in table ""WOServiceDetails"": " & ex.Message, ex)
        End Try

    End Sub

End Class
