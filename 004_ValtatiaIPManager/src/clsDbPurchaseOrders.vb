' Six Insert overloads each write one row to the PurchaseOrders table with the same parameterized
' INSERT statement. They differ only in where the connection and the row key come from. The first
' pair builds and closes its own connection from g_strConnectionString. The second pair uses a
' connection the caller has already opened, and the third pair also enlists the command in a
' transaction the caller supplies. In each pair the Function makes a new Guid key and returns it,
' while the Sub writes the key the caller passes. A Nothing or empty-Nullable argument is sent as
' DBNull so its column receives SQL NULL. Any failure other than a thread abort is rethrown as an
' ApplicationException, with the original kept as the inner exception.
Option Explicit On
Option Strict On

Imports System.Data.SqlClient

Partial Friend NotInheritable Class clsDbPurchaseOrders

    ''' <summary>
    ''' Inserts a new record to table "PurchaseOrders".
    ''' </summary>
    ''' <returns>ID of the inserted record.</returns>
    Friend Shared Function Insert(ByVal strPurchaseOrderNo As String, ByVal strEntityCode As String, ByVal decDailyLimit As System.Nullable(Of Decimal), ByVal strComment As String, ByVal blnIsOverSpendApproved As System.Nullable(Of Boolean), ByVal blnIsHidden As System.Nullable(Of Boolean), ByVal blnIsActive As System.Nullable(Of Boolean), ByVal dtDateCreated As System.Nullable(Of DateTime), ByVal dtDateApproved As System.Nullable(Of DateTime)) As Guid

        ' The other five overloads repeat this identical statement and parameter binding, so
        ' adding or renaming a column means changing all six.
        Dim strSQL As String
        ' Declared outside the Try so that it is still in scope at the Return after End Try.
        Dim guidID As Guid

        ' One Try covers connecting, binding and executing, so a failure in any of them reaches
        ' the same two handlers.
        Try

            ' Columns and VALUES placeholders pair up by position. Each of the ten placeholders
            ' needs exactly one matching parameter below, or the server rejects the statement for
            ' an undeclared variable.
            strSQL = "INSERT INTO [PurchaseOrders] ([ID], [PurchaseOrderNo], [EntityCode], [DailyLimit], [Comment], [IsOverSpendApproved], [IsHidden], [IsActive], [DateCreated], [DateApproved]) VALUES (@ID, @PurchaseOrderNo, @EntityCode, @DailyLimit, @Comment, @IsOverSpendApproved, @IsHidden, @IsActive, @DateCreated, @DateApproved)"

            ' The key is created on the client before any database work, so the caller learns the
            ' ID without a second query. Each call gets a fresh Guid, so repeated calls with
            ' identical arguments still produce different keys.
            guidID = Guid.NewGuid

            ' This overload owns its connection: Using disposes it even when the insert throws.
            Using scConnection As New SqlConnection(g_strConnectionString)

                ' The command below needs an open connection. A bad connection string or an
                ' unreachable server fails here and is wrapped by the general Catch.
                scConnection.Open()

                ' The command is disposed at its End Using, before the connection is closed.
                Using scCommand As New SqlCommand(strSQL, scConnection)

                    ' ID
                    scCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID

                    ' PurchaseOrderNo
                    If strPurchaseOrderNo Is Nothing Then
                        ' A Nothing string becomes DBNull because SqlClient treats a parameter
                        ' whose Value is Nothing as not supplied, and the statement would fail. An
                        ' empty string is not Nothing, so it is stored as an empty string, not as
                        ' NULL.
                        scCommand.Parameters.Add("@PurchaseOrderNo", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        ' No size is given, so SqlClient sizes the NVarChar parameter from the
                        ' length of the string passed.
                        scCommand.Parameters.Add("@PurchaseOrderNo", SqlDbType.NVarChar).Value = strPurchaseOrderNo
                    End If

                    ' EntityCode
                    If strEntityCode Is Nothing Then
                        ' Only Nothing is mapped to NULL, so whitespace or the literal text NULL
                        ' is stored exactly as passed.
                        scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = strEntityCode
                    End If

                    ' DailyLimit
                    If decDailyLimit Is Nothing Then
                        ' A Nullable with HasValue False compares as Nothing here, so a missing
                        ' limit is stored as SQL NULL rather than 0.
                        scCommand.Parameters.Add("@DailyLimit", SqlDbType.Decimal).Value = DBNull.Value
                    Else
                        ' Assigning the Nullable boxes its underlying Decimal. No precision or
                        ' scale is set, so SqlClient infers them from the value; for example,
                        ' 1250.75 is sent with scale 2.
                        scCommand.Parameters.Add("@DailyLimit", SqlDbType.Decimal).Value = decDailyLimit
                    End If

                    ' Comment
                    If strComment Is Nothing Then
                        scCommand.Parameters.Add("@Comment", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@Comment", SqlDbType.NVarChar).Value = strComment
                    End If

                    ' IsOverSpendApproved
                    If blnIsOverSpendApproved Is Nothing Then
                        ' A missing flag stays NULL rather than defaulting to False, so callers
                        ' must pass an explicit False when they mean no.
                        scCommand.Parameters.Add("@IsOverSpendApproved", SqlDbType.Bit).Value = DBNull.Value
                    Else
                        ' Bit stores True as 1 and False as 0.
                        scCommand.Parameters.Add("@IsOverSpendApproved", SqlDbType.Bit).Value = blnIsOverSpendApproved
                    End If

                    ' IsHidden
                    If blnIsHidden Is Nothing Then
                        scCommand.Parameters.Add("@IsHidden", SqlDbType.Bit).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@IsHidden", SqlDbType.Bit).Value = blnIsHidden
                    End If

                    ' IsActive
                    If blnIsActive Is Nothing Then
                        scCommand.Parameters.Add("@IsActive", SqlDbType.Bit).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@IsActive", SqlDbType.Bit).Value = blnIsActive
                    End If

                    ' DateCreated
                    If dtDateCreated Is Nothing Then
                        ' A missing creation date is written as NULL, because this method does not
                        ' stamp the current time itself.
                        scCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = DBNull.Value
                    Else
                        ' SqlDbType.DateTime holds only the years 1753 through 9999, with about 3
                        ' ms precision. DateTime.MinValue therefore makes the insert throw, and
                        ' that surfaces as the wrapped ApplicationException. A time of
                        ' 10:00:00.001 is stored as 10:00:00.000.
                        scCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = dtDateCreated
                    End If

                    ' DateApproved
                    If dtDateApproved Is Nothing Then
                        ' DateApproved is bound independently of IsOverSpendApproved; nothing here
                        ' requires the two to agree.
                        scCommand.Parameters.Add("@DateApproved", SqlDbType.DateTime).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@DateApproved", SqlDbType.DateTime).Value = dtDateApproved
                    End If

                    ' Run insert statement
                    scCommand.ExecuteNonQuery()

                End Using

                ' Releases the connection as soon as the insert finishes. If an exception skips
                ' this line, End Using still disposes the connection.
                scConnection.Close()

            End Using

        Catch ex As Threading.ThreadAbortException
            ' A thread abort is passed on unwrapped, so it is not reported as a database error,
            ' which the general Catch below would otherwise do.
            Throw

        Catch ex As Exception
            ' Every other failure, whether from Open, parameter conversion or the server, becomes
            ' an ApplicationException whose message is this fixed prefix followed by the original
            ' text. For example, a server message X yields the prefix then X, and the original
            ' exception stays available as InnerException.
            Throw New ApplicationException("clsDbPurchaseOrders.Insert: Error inserting record to table ""PurchaseOrders"": " & ex.Message, ex)

        End Try

        ' Reached only if no exception occurred, so a caller never receives an ID from a failed
        ' insert.
        Return guidID

    End Function

    ''' <summary>
    ''' Inserts a new record to table "PurchaseOrders".
    ''' </summary>
    Friend Shared Sub Insert(ByVal guidID As Guid, ByVal strPurchaseOrderNo As String, ByVal strEntityCode As String, ByVal decDailyLimit As System.Nullable(Of Decimal), ByVal strComment As String, ByVal blnIsOverSpendApproved As System.Nullable(Of Boolean), ByVal blnIsHidden As System.Nullable(Of Boolean), ByVal blnIsActive As System.Nullable(Of Boolean), ByVal dtDateCreated As System.Nullable(Of DateTime), ByVal dtDateApproved As System.Nullable(Of DateTime))

        ' Same statement as the Guid-generating overload, but the key comes from the caller, so
        ' nothing is returned.
        Dim strSQL As String

        Try

            strSQL = "INSERT INTO [PurchaseOrders] ([ID], [PurchaseOrderNo], [EntityCode], [DailyLimit], [Comment], [IsOverSpendApproved], [IsHidden], [IsActive], [DateCreated], [DateApproved]) VALUES (@ID, @PurchaseOrderNo, @EntityCode, @DailyLimit, @Comment, @IsOverSpendApproved, @IsHidden, @IsActive, @DateCreated, @DateApproved)"

            ' Like the first overload, this one opens, closes and disposes its own connection;
            ' only the source of the ID differs.
            Using scConnection As New SqlConnection(g_strConnectionString)

                scConnection.Open()

                ' guidID is bound exactly as passed. This method does no check of its own for a
                ' key that is already in use.
                Using scCommand As New SqlCommand(strSQL, scConnection)

                    ' ID
                    scCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID

                    ' PurchaseOrderNo
                    If strPurchaseOrderNo Is Nothing Then
                        scCommand.Parameters.Add("@PurchaseOrderNo", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@PurchaseOrderNo", SqlDbType.NVarChar).Value = strPurchaseOrderNo
                    End If

                    ' EntityCode
                    If strEntityCode Is Nothing Then
                        scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = strEntityCode
                    End If

                    ' DailyLimit
                    If decDailyLimit Is Nothing Then
                        scCommand.Parameters.Add("@DailyLimit", SqlDbType.Decimal).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@DailyLimit", SqlDbType.Decimal).Value = decDailyLimit
                    End If

                    ' Comment
                    If strComment Is Nothing Then
                        scCommand.Parameters.Add("@Comment", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@Comment", SqlDbType.NVarChar).Value = strComment
                    End If

                    ' IsOverSpendApproved
                    If blnIsOverSpendApproved Is Nothing Then
                        scCommand.Parameters.Add("@IsOverSpendApproved", SqlDbType.Bit).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@IsOverSpendApproved", SqlDbType.Bit).Value = blnIsOverSpendApproved
                    End If

                    ' IsHidden
                    If blnIsHidden Is Nothing Then
                        scCommand.Parameters.Add("@IsHidden", SqlDbType.Bit).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@IsHidden", SqlDbType.Bit).Value = blnIsHidden
                    End If

                    ' IsActive
                    If blnIsActive Is Nothing Then
                        scCommand.Parameters.Add("@IsActive", SqlDbType.Bit).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@IsActive", SqlDbType.Bit).Value = blnIsActive
                    End If

                    ' DateCreated
                    If dtDateCreated Is Nothing Then
                        scCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = dtDateCreated
                    End If

                    ' DateApproved
                    If dtDateApproved Is Nothing Then
                        scCommand.Parameters.Add("@DateApproved", SqlDbType.DateTime).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@DateApproved", SqlDbType.DateTime).Value = dtDateApproved
                    End If

                    ' Run insert statement
                    scCommand.ExecuteNonQuery()

                End Using

                ' Closed here as in the first overload; this connection is never handed out to
                ' callers.
                scConnection.Close()

            End Using

        Catch ex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            ' The message text is identical in all six overloads, so it does not tell callers
            ' which overload failed.
            Throw New ApplicationException("clsDbPurchaseOrders.Insert: Error inserting record to table ""PurchaseOrders"": " & ex.Message, ex)

        End Try

    End Sub

    ''' <summary>
    ''' Inserts a new record to table "PurchaseOrders".
    ''' </summary>
    ''' <returns>ID of the inserted record.</returns>
    Friend Shared Function Insert(ByVal scConnection As SqlConnection, ByVal strPurchaseOrderNo As String, ByVal strEntityCode As String, ByVal decDailyLimit As System.Nullable(Of Decimal), ByVal strComment As String, ByVal blnIsOverSpendApproved As System.Nullable(Of Boolean), ByVal blnIsHidden As System.Nullable(Of Boolean), ByVal blnIsActive As System.Nullable(Of Boolean), ByVal dtDateCreated As System.Nullable(Of DateTime), ByVal dtDateApproved As System.Nullable(Of DateTime)) As Guid

        ' This overload borrows the caller's connection and never opens, closes or disposes it.
        ' The caller must pass it already open and keeps ownership afterwards.
        Dim strSQL As String
        Dim guidID As Guid

        Try

            strSQL = "INSERT INTO [PurchaseOrders] ([ID], [PurchaseOrderNo], [EntityCode], [DailyLimit], [Comment], [IsOverSpendApproved], [IsHidden], [IsActive], [DateCreated], [DateApproved]) VALUES (@ID, @PurchaseOrderNo, @EntityCode, @DailyLimit, @Comment, @IsOverSpendApproved, @IsHidden, @IsActive, @DateCreated, @DateApproved)"

            ' As in the first overload, the key is made here and returned after the insert.
            guidID = Guid.NewGuid

            ' No transaction is given to the command. If the caller has begun a local transaction
            ' on this connection, SqlClient rejects ExecuteNonQuery, so such callers must use the
            ' transaction overloads.
            Using scCommand As New SqlCommand(strSQL, scConnection)

                ' ID
                scCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID

                ' PurchaseOrderNo
                If strPurchaseOrderNo Is Nothing Then
                    scCommand.Parameters.Add("@PurchaseOrderNo", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@PurchaseOrderNo", SqlDbType.NVarChar).Value = strPurchaseOrderNo
                End If

                ' EntityCode
                If strEntityCode Is Nothing Then
                    scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = strEntityCode
                End If

                ' DailyLimit
                If decDailyLimit Is Nothing Then
                    scCommand.Parameters.Add("@DailyLimit", SqlDbType.Decimal).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@DailyLimit", SqlDbType.Decimal).Value = decDailyLimit
                End If

                ' Comment
                If strComment Is Nothing Then
                    scCommand.Parameters.Add("@Comment", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@Comment", SqlDbType.NVarChar).Value = strComment
                End If

                ' IsOverSpendApproved
                If blnIsOverSpendApproved Is Nothing Then
                    scCommand.Parameters.Add("@IsOverSpendApproved", SqlDbType.Bit).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@IsOverSpendApproved", SqlDbType.Bit).Value = blnIsOverSpendApproved
                End If

                ' IsHidden
                If blnIsHidden Is Nothing Then
                    scCommand.Parameters.Add("@IsHidden", SqlDbType.Bit).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@IsHidden", SqlDbType.Bit).Value = blnIsHidden
                End If

                ' IsActive
                If blnIsActive Is Nothing Then
                    scCommand.Parameters.Add("@IsActive", SqlDbType.Bit).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@IsActive", SqlDbType.Bit).Value = blnIsActive
                End If

                ' DateCreated
                If dtDateCreated Is Nothing Then
                    scCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = dtDateCreated
                End If

                ' DateApproved
                If dtDateApproved Is Nothing Then
                    scCommand.Parameters.Add("@DateApproved", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@DateApproved", SqlDbType.DateTime).Value = dtDateApproved
                End If

                ' Run insert statement
                scCommand.ExecuteNonQuery()

            End Using

        Catch ex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            ' A connection that is Nothing or closed is not checked above, so it only fails at
            ' ExecuteNonQuery and is reported through this wrapper.
            Throw New ApplicationException("clsDbPurchaseOrders.Insert: Error inserting record to table ""PurchaseOrders"": " & ex.Message, ex)

        End Try

        ' The caller's connection is still open here and can be reused for further commands.
        Return guidID

    End Function

    ''' <summary>
    ''' Inserts a new record to table "PurchaseOrders".
    ''' </summary>
    Friend Shared Sub Insert(ByVal scConnection As SqlConnection, ByVal guidID As Guid, ByVal strPurchaseOrderNo As String, ByVal strEntityCode As String, ByVal decDailyLimit As System.Nullable(Of Decimal), ByVal strComment As String, ByVal blnIsOverSpendApproved As System.Nullable(Of Boolean), ByVal blnIsHidden As System.Nullable(Of Boolean), ByVal blnIsActive As System.Nullable(Of Boolean), ByVal dtDateCreated As System.Nullable(Of DateTime), ByVal dtDateApproved As System.Nullable(Of DateTime))

        ' Combines a caller-owned connection with a caller-supplied key. Nothing is returned, and
        ' the connection is left open.
        Dim strSQL As String

        Try

            strSQL = "INSERT INTO [PurchaseOrders] ([ID], [PurchaseOrderNo], [EntityCode], [DailyLimit], [Comment], [IsOverSpendApproved], [IsHidden], [IsActive], [DateCreated], [DateApproved]) VALUES (@ID, @PurchaseOrderNo, @EntityCode, @DailyLimit, @Comment, @IsOverSpendApproved, @IsHidden, @IsActive, @DateCreated, @DateApproved)"

            ' The same rule applies as in the other borrowed-connection overload: the connection
            ' must be open and free of a pending local transaction.
            Using scCommand As New SqlCommand(strSQL, scConnection)

                ' ID
                scCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID

                ' PurchaseOrderNo
                If strPurchaseOrderNo Is Nothing Then
                    scCommand.Parameters.Add("@PurchaseOrderNo", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@PurchaseOrderNo", SqlDbType.NVarChar).Value = strPurchaseOrderNo
                End If

                ' EntityCode
                If strEntityCode Is Nothing Then
                    scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = strEntityCode
                End If

                ' DailyLimit
                If decDailyLimit Is Nothing Then
                    scCommand.Parameters.Add("@DailyLimit", SqlDbType.Decimal).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@DailyLimit", SqlDbType.Decimal).Value = decDailyLimit
                End If

                ' Comment
                If strComment Is Nothing Then
                    scCommand.Parameters.Add("@Comment", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@Comment", SqlDbType.NVarChar).Value = strComment
                End If

                ' IsOverSpendApproved
                If blnIsOverSpendApproved Is Nothing Then
                    scCommand.Parameters.Add("@IsOverSpendApproved", SqlDbType.Bit).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@IsOverSpendApproved", SqlDbType.Bit).Value = blnIsOverSpendApproved
                End If

                ' IsHidden
                If blnIsHidden Is Nothing Then
                    scCommand.Parameters.Add("@IsHidden", SqlDbType.Bit).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@IsHidden", SqlDbType.Bit).Value = blnIsHidden
                End If

                ' IsActive
                If blnIsActive Is Nothing Then
                    scCommand.Parameters.Add("@IsActive", SqlDbType.Bit).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@IsActive", SqlDbType.Bit).Value = blnIsActive
                End If

                ' DateCreated
                If dtDateCreated Is Nothing Then
                    scCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = dtDateCreated
                End If

                ' DateApproved
                If dtDateApproved Is Nothing Then
                    scCommand.Parameters.Add("@DateApproved", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@DateApproved", SqlDbType.DateTime).Value = dtDateApproved
                End If

                ' Run insert statement
                scCommand.ExecuteNonQuery()

            End Using

        Catch ex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbPurchaseOrders.Insert: Error inserting record to table ""PurchaseOrders"": " & ex.Message, ex)

        End Try

    End Sub

    ''' <summary>
    ''' Inserts a new record to table "PurchaseOrders".
    ''' </summary>
    ''' <returns>ID of the inserted record.</returns>
    Friend Shared Function Insert(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal strPurchaseOrderNo As String, ByVal strEntityCode As String, ByVal decDailyLimit As System.Nullable(Of Decimal), ByVal strComment As String, ByVal blnIsOverSpendApproved As System.Nullable(Of Boolean), ByVal blnIsHidden As System.Nullable(Of Boolean), ByVal blnIsActive As System.Nullable(Of Boolean), ByVal dtDateCreated As System.Nullable(Of DateTime), ByVal dtDateApproved As System.Nullable(Of DateTime)) As Guid

        ' Used when the insert must commit or roll back together with the caller's other commands.
        ' The command joins stTransaction, and this method neither commits nor rolls back.
        Dim strSQL As String
        Dim guidID As Guid

        Try

            strSQL = "INSERT INTO [PurchaseOrders] ([ID], [PurchaseOrderNo], [EntityCode], [DailyLimit], [Comment], [IsOverSpendApproved], [IsHidden], [IsActive], [DateCreated], [DateApproved]) VALUES (@ID, @PurchaseOrderNo, @EntityCode, @DailyLimit, @Comment, @IsOverSpendApproved, @IsHidden, @IsActive, @DateCreated, @DateApproved)"

            ' The key is returned even though the row is not yet committed. It becomes permanent
            ' only if the caller commits stTransaction; after a rollback, the ID refers to no row.
            guidID = Guid.NewGuid

            ' stTransaction must belong to scConnection and still be active, or SqlClient rejects
            ' the command when it runs.
            Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)

                ' ID
                scCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID

                ' PurchaseOrderNo
                If strPurchaseOrderNo Is Nothing Then
                    scCommand.Parameters.Add("@PurchaseOrderNo", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@PurchaseOrderNo", SqlDbType.NVarChar).Value = strPurchaseOrderNo
                End If

                ' EntityCode
                If strEntityCode Is Nothing Then
                    scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = strEntityCode
                End If

                ' DailyLimit
                If decDailyLimit Is Nothing Then
                    scCommand.Parameters.Add("@DailyLimit", SqlDbType.Decimal).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@DailyLimit", SqlDbType.Decimal).Value = decDailyLimit
                End If

                ' Comment
                If strComment Is Nothing Then
                    scCommand.Parameters.Add("@Comment", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@Comment", SqlDbType.NVarChar).Value = strComment
                End If

                ' IsOverSpendApproved
                If blnIsOverSpendApproved Is Nothing Then
                    scCommand.Parameters.Add("@IsOverSpendApproved", SqlDbType.Bit).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@IsOverSpendApproved", SqlDbType.Bit).Value = blnIsOverSpendApproved
                End If

                ' IsHidden
                If blnIsHidden Is Nothing Then
                    scCommand.Parameters.Add("@IsHidden", SqlDbType.Bit).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@IsHidden", SqlDbType.Bit).Value = blnIsHidden
                End If

                ' IsActive
                If blnIsActive Is Nothing Then
                    scCommand.Parameters.Add("@IsActive", SqlDbType.Bit).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@IsActive", SqlDbType.Bit).Value = blnIsActive
                End If

                ' DateCreated
                If dtDateCreated Is Nothing Then
                    scCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = dtDateCreated
                End If

                ' DateApproved
                If dtDateApproved Is Nothing Then
                    scCommand.Parameters.Add("@DateApproved", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@DateApproved", SqlDbType.DateTime).Value = dtDateApproved
                End If

                ' Run insert statement
                scCommand.ExecuteNonQuery()

            End Using

        Catch ex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            ' No rollback is attempted on failure, so the caller must decide what to do with
            ' stTransaction.
            Throw New ApplicationException("clsDbPurchaseOrders.Insert: Error inserting record to table ""PurchaseOrders"": " & ex.Message, ex)

        End Try

        Return guidID

    End Function

    ''' <summary>
    ''' Inserts a new record to table "PurchaseOrders".
    ''' </summary>
    Friend Shared Sub Insert(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal guidID As Guid, ByVal strPurchaseOrderNo As String, ByVal strEntityCode As String, ByVal decDailyLimit As System.Nullable(Of Decimal), ByVal strComment As String, ByVal blnIsOverSpendApproved As System.Nullable(Of Boolean), ByVal blnIsHidden As System.Nullable(Of Boolean), ByVal blnIsActive As System.Nullable(Of Boolean), ByVal dtDateCreated As System.Nullable(Of DateTime), ByVal dtDateApproved As System.Nullable(Of DateTime))

        ' The caller supplies the connection, the transaction and the key, so every resource and
        ' the ID stay under the caller's control.
        Dim strSQL As String

        Try

            strSQL = "INSERT INTO [PurchaseOrders] ([ID], [PurchaseOrderNo], [EntityCode], [DailyLimit], [Comment], [IsOverSpendApproved], [IsHidden], [IsActive], [DateCreated], [DateApproved]) VALUES (@ID, @PurchaseOrderNo, @EntityCode, @DailyLimit, @Comment, @IsOverSpendApproved, @IsHidden, @IsActive, @DateCreated, @DateApproved)"

            ' Binding the command to stTransaction lets it run on a connection with a pending
            ' transaction. Passing Nothing works only when the connection has no transaction open.
            Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)

                ' ID
                scCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID

                ' PurchaseOrderNo
                If strPurchaseOrderNo Is Nothing Then
                    scCommand.Parameters.Add("@PurchaseOrderNo", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@PurchaseOrderNo", SqlDbType.NVarChar).Value = strPurchaseOrderNo
                End If

                ' EntityCode
                If strEntityCode Is Nothing Then
                    scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = strEntityCode
                End If

                ' DailyLimit
                If decDailyLimit Is Nothing Then
                    scCommand.Parameters.Add("@DailyLimit", SqlDbType.Decimal).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@DailyLimit", SqlDbType.Decimal).Value = decDailyLimit
                End If

                ' Comment
                If strComment Is Nothing Then
                    scCommand.Parameters.Add("@Comment", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@Comment", SqlDbType.NVarChar).Value = strComment
                End If

                ' IsOverSpendApproved
                If blnIsOverSpendApproved Is Nothing Then
                    scCommand.Parameters.Add("@IsOverSpendApproved", SqlDbType.Bit).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@IsOverSpendApproved", SqlDbType.Bit).Value = blnIsOverSpendApproved
                End If

                ' IsHidden
                If blnIsHidden Is Nothing Then
                    scCommand.Parameters.Add("@IsHidden", SqlDbType.Bit).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@IsHidden", SqlDbType.Bit).Value = blnIsHidden
                End If

                ' IsActive
                If blnIsActive Is Nothing Then
                    scCommand.Parameters.Add("@IsActive", SqlDbType.Bit).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@IsActive", SqlDbType.Bit).Value = blnIsActive
                End If

                ' DateCreated
                If dtDateCreated Is Nothing Then
                    scCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = dtDateCreated
                End If

                ' DateApproved
                If dtDateApproved Is Nothing Then
                    scCommand.Parameters.Add("@DateApproved", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@DateApproved", SqlDbType.DateTime).Value = dtDateApproved
                End If

                ' Run insert statement
                scCommand.ExecuteNonQuery()

            End Using

        Catch ex As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            ' Wrapped with the same message as the other overloads; the transaction's outcome
            ' remains with the caller.
            Throw New ApplicationException("clsDbPurchaseOrders.Insert: Error inserting record to table ""PurchaseOrders"": " & ex.Message, ex)

        End Try

    End Sub

End Class
