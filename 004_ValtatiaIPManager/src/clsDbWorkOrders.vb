' Writes one row into the SQL Server table WorkOrders through five Insert overloads. All five
' share the same fourteen-column INSERT text and the same parameter binding. They differ only in
' where the row's ID and the connection come from. Overloads without an ID argument create a new
' Guid, insert it and return it, while those given guidID store that value and return nothing. The
' first two open and close their own connection from g_strConnectionString, the next two run on a
' connection the caller supplies and never close it, and the last also enlists the command in the
' caller's SqlTransaction. Each overload turns a Nothing argument into SQL NULL and wraps any
' failure except ThreadAbortException in an ApplicationException that carries the original as its
' inner exception.
Imports System.Data.SqlClient

Partial Friend NotInheritable Class clsDbWorkOrders
    ' INSERT a record into table "WorkOrders"
    Friend Shared Function Insert(
        ByVal lngAutoID As Int64,
        ByVal strPurchaseOrderNo As String,
        ByVal strWorkOrderNo As String,
        ByVal strAssetCode As String,
        ByVal strEntityCode As String,
        ByVal strBayName As String,
        ByVal blnIsUploaded As Boolean?,
        ByVal blnIsExported As Boolean?,
        ByVal blnIsActive As Boolean?,
        ByVal dtDateInvoiced As Date?,
        ByVal dtDateCreated As Date?,
        ByVal dtDateUploaded As Date?,
        ByVal dtDateExported As Date?) As Guid

        ' This overload generates the row ID itself, opens a private connection for the single
        ' statement, and returns the ID only after the insert has run, so a caller never receives
        ' an ID for a row that was not written. Everything inside this Try, including creating and
        ' opening the connection, is covered by the two Catch blocks below.
        Try

            ' Prepare the command text
            Dim strCommandText As String = "INSERT INTO [WorkOrders] (" &
                "[ID], " &   ' 0
                "[AutoID], " &  ' 1
                "[PurchaseOrderNo], " &  ' 2
                "[WorkOrderNo], " &  ' 3
                "[AssetCode], " &  ' 4
                "[EntityCode], " &  ' 5
                "[BayName], " &  ' 6
                "[IsUploaded], " &  ' 7
                "[IsExported], " &  ' 8
                "[IsActive], " &  ' 9
                "[DateInvoiced], " & ' 10
                "[DateCreated], " & ' 11
                "[DateUploaded], " & ' 12
                "[DateExported]" &   ' 13
                ") VALUES (" &
                "@ID, " &      '  0
                "@AutoID, " &      '  1
                "@PurchaseOrderNo, " &      '  2
                "@WorkOrderNo, " &      '  3
                "@AssetCode, " &      '  4
                "@EntityCode, " &      '  5
                "@BayName, " &      '  6
                "@IsUploaded, " &      '  7
                "@IsExported, " &      '  8
                "@IsActive, " &      '  9
                "@DateInvoiced, " & '  10
                "@DateCreated, " & '  11
                "@DateUploaded, " & '  12
                "@DateExported" &   '  13
                ")"

            ' Prepare an UID for the new record
            Dim uidID As Guid = Guid.NewGuid

            ' Insert a new record into table "WorkOrders"
            Using scConnect As New SqlClient.SqlConnection(g_strConnectionString)
                ' ExecuteNonQuery needs an open connection, so this must come before the command
                ' runs. A failed open, for example an unreachable server, leaves the Using block,
                ' disposes the connection and surfaces as the wrapped exception below.
                scConnect.Open()

                ' SqlClient binds parameters by name, so the order of the Add calls below need not
                ' follow the column order. What must match is each @name in strCommandText against
                ' an Add here, or SQL Server rejects the statement for an undeclared variable.
                Using scCommand As New SqlClient.SqlCommand(strCommandText, scConnect)
                    ' The freshly made Guid goes in as a uniqueidentifier, so the value returned
                    ' to the caller is exactly the one stored in [ID].
                    scCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = uidID
                    ' AutoID is not generated here. The caller's Int64 is stored as passed in a
                    ' bigint, whose range matches Int64 exactly, so no value can overflow on the
                    ' way in.
                    scCommand.Parameters.Add("@AutoID", SqlDbType.BigInt).Value = lngAutoID
                    ' Strings are tested only for Nothing. A Nothing argument becomes DBNull.Value
                    ' because SqlClient treats a parameter whose Value is Nothing as not supplied
                    ' and fails the statement. A zero-length string passes the test and is stored
                    ' as a zero-length NVarChar, not as NULL.
                    If strPurchaseOrderNo Is Nothing Then
                        scCommand.Parameters.Add("@PurchaseOrderNo", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@PurchaseOrderNo", SqlDbType.NVarChar).Value = strPurchaseOrderNo
                    End If
                    ' Same Nothing-to-NULL rule as PurchaseOrderNo. WorkOrderNo, AssetCode,
                    ' EntityCode and BayName are all optional at this level, so any requirement
                    ' that they be present has to come from the table or from callers.
                    If strWorkOrderNo Is Nothing Then
                        scCommand.Parameters.Add("@WorkOrderNo", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@WorkOrderNo", SqlDbType.NVarChar).Value = strWorkOrderNo
                    End If
                    If strAssetCode Is Nothing Then
                        scCommand.Parameters.Add("@AssetCode", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@AssetCode", SqlDbType.NVarChar).Value = strAssetCode
                    End If
                    If strEntityCode Is Nothing Then
                        scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = strEntityCode
                    End If
                    If strBayName Is Nothing Then
                        scCommand.Parameters.Add("@BayName", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@BayName", SqlDbType.NVarChar).Value = strBayName
                    End If
                    ' For a Boolean? the Is Nothing test is true when it holds no value. Otherwise
                    ' boxing yields the plain Boolean, which SqlDbType.Bit stores as 1 for True
                    ' and 0 for False, giving three possible column states: NULL, 0 or 1.
                    If blnIsUploaded Is Nothing Then
                        scCommand.Parameters.Add("@IsUploaded", SqlDbType.Bit).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@IsUploaded", SqlDbType.Bit).Value = blnIsUploaded
                    End If
                    If blnIsExported Is Nothing Then
                        scCommand.Parameters.Add("@IsExported", SqlDbType.Bit).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@IsExported", SqlDbType.Bit).Value = blnIsExported
                    End If
                    If blnIsActive Is Nothing Then
                        scCommand.Parameters.Add("@IsActive", SqlDbType.Bit).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@IsActive", SqlDbType.Bit).Value = blnIsActive
                    End If
                    ' Dates travel as SqlDbType.DateTime, the SQL type that accepts only years
                    ' 1753 to 9999. A Date such as Date.MinValue (year 1) fails conversion when
                    ' the command executes and comes back as the ApplicationException below, so
                    ' "no date" must be passed as Nothing, which becomes NULL.
                    If dtDateInvoiced Is Nothing Then
                        scCommand.Parameters.Add("@DateInvoiced", SqlDbType.DateTime).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@DateInvoiced", SqlDbType.DateTime).Value = dtDateInvoiced
                    End If
                    ' DateCreated is taken from the caller like the other dates, and nothing here
                    ' stamps the current time. Because the column is named in the INSERT, a
                    ' Nothing argument stores NULL even if the table defines a default for it.
                    If dtDateCreated Is Nothing Then
                        scCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = dtDateCreated
                    End If
                    ' SQL datetime keeps time in steps of roughly 3 ms, rounding to .000, .003 or
                    ' .007 seconds. A Date of 10:15:30.001 is therefore read back as 10:15:30.000,
                    ' and an exact equality check against the original value can fail.
                    If dtDateUploaded Is Nothing Then
                        scCommand.Parameters.Add("@DateUploaded", SqlDbType.DateTime).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@DateUploaded", SqlDbType.DateTime).Value = dtDateUploaded
                    End If
                    If dtDateExported Is Nothing Then
                        scCommand.Parameters.Add("@DateExported", SqlDbType.DateTime).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@DateExported", SqlDbType.DateTime).Value = dtDateExported
                    End If

                    ' The affected-row count returned here is ignored, so success is judged only
                    ' by the absence of an exception. Any SqlException, such as a constraint
                    ' violation, falls through to the Catch blocks and the Return below is never
                    ' reached.
                    scCommand.ExecuteNonQuery()

                End Using

                ' Close hands the connection back on the success path. If an earlier step throws,
                ' this line is skipped and the End Using disposal closes it instead.
                scConnect.Close()
            End Using

            ' Reached only after ExecuteNonQuery returned, so the Guid handed back identifies a
            ' row that the statement inserted.
            Return uidID

        Catch ex As System.Threading.ThreadAbortException
            ' The thread was aborted because the application is shutting down, this
            ' behaviour is normal, do not treat it as an error and do not log it.
            Throw
        Catch ex As Exception
            ' Every other failure, from creating the connection through executing the insert, is
            ' rethrown as an ApplicationException. Its message puts the method and table name in
            ' front of the original message, and the original is kept as InnerException. All five
            ' overloads use this same text, so the message alone does not show which overload
            ' failed.
            Throw New ApplicationException("clsDbWorkOrders.Insert: Error inserting record to table ""WorkOrders"": " & ex.Message, ex)
        End Try

    End Function
    ''' <summary>
    ''' Same insert on a private connection, except that the row ID comes from the caller as guidID
    ''' and nothing is returned. The caller must supply an ID the table will accept; a rejection of
    ''' it, for example a repeated value under a key constraint, arrives as the wrapped exception.
    ''' </summary>
    Friend Shared Sub Insert(
        ByVal guidID As Guid,
        ByVal lngAutoID As Int64,
        ByVal strPurchaseOrderNo As String,
        ByVal strWorkOrderNo As String,
        ByVal strAssetCode As String,
        ByVal strEntityCode As String,
        ByVal strBayName As String,
        ByVal blnIsUploaded As Boolean?,
        ByVal blnIsExported As Boolean?,
        ByVal blnIsActive As Boolean?,
        ByVal dtDateInvoiced As Date?,
        ByVal dtDateCreated As Date?,
        ByVal dtDateUploaded As Date?,
        ByVal dtDateExported As Date?)

        ' No Guid is created in this overload. guidID is bound exactly as passed, with no check
        ' here for a default or repeated value.
        Try

            ' Prepare the command text
            Dim strCommandText As String = "INSERT INTO [WorkOrders] (" &
                "[ID], " &   ' 0
                "[AutoID], " &  ' 1
                "[PurchaseOrderNo], " &  ' 2
                "[WorkOrderNo], " &  ' 3
                "[AssetCode], " &  ' 4
                "[EntityCode], " &  ' 5
                "[BayName], " &  ' 6
                "[IsUploaded], " &  ' 7
                "[IsExported], " &  ' 8
                "[IsActive], " &  ' 9
                "[DateInvoiced], " & ' 10
                "[DateCreated], " & ' 11
                "[DateUploaded], " & ' 12
                "[DateExported]" &   ' 13
                ") VALUES (" &
                "@ID, " &      '  0
                "@AutoID, " &      '  1
                "@PurchaseOrderNo, " &      '  2
                "@WorkOrderNo, " &      '  3
                "@AssetCode, " &      '  4
                "@EntityCode, " &      '  5
                "@BayName, " &      '  6
                "@IsUploaded, " &      '  7
                "@IsExported, " &      '  8
                "@IsActive, " &      '  9
                "@DateInvoiced, " & '  10
                "@DateCreated, " & '  11
                "@DateUploaded, " & '  12
                "@DateExported" &   '  13
                ")"

            ' Insert a new record into table "WorkOrders"
            Using scConnect As New SqlClient.SqlConnection(g_strConnectionString)
                ' The connection is opened per call and closed before returning, with no
                ' transaction attached. The single INSERT therefore commits on its own as soon as
                ' it executes, independent of any other call.
                scConnect.Open()

                ' Binding mirrors the Guid-returning overload above. A change to a column or
                ' parameter name must be made in all five copies of the command text and binding,
                ' or the copies drift apart.
                Using scCommand As New SqlClient.SqlCommand(strCommandText, scConnect)
                    ' The caller's guidID is stored unchanged as a uniqueidentifier; the caller
                    ' keeps its own copy, since none is returned.
                    scCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID
                    scCommand.Parameters.Add("@AutoID", SqlDbType.BigInt).Value = lngAutoID
                    If strPurchaseOrderNo Is Nothing Then
                        scCommand.Parameters.Add("@PurchaseOrderNo", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@PurchaseOrderNo", SqlDbType.NVarChar).Value = strPurchaseOrderNo
                    End If
                    If strWorkOrderNo Is Nothing Then
                        scCommand.Parameters.Add("@WorkOrderNo", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@WorkOrderNo", SqlDbType.NVarChar).Value = strWorkOrderNo
                    End If
                    If strAssetCode Is Nothing Then
                        scCommand.Parameters.Add("@AssetCode", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@AssetCode", SqlDbType.NVarChar).Value = strAssetCode
                    End If
                    If strEntityCode Is Nothing Then
                        scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = strEntityCode
                    End If
                    If strBayName Is Nothing Then
                        scCommand.Parameters.Add("@BayName", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@BayName", SqlDbType.NVarChar).Value = strBayName
                    End If
                    If blnIsUploaded Is Nothing Then
                        scCommand.Parameters.Add("@IsUploaded", SqlDbType.Bit).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@IsUploaded", SqlDbType.Bit).Value = blnIsUploaded
                    End If
                    If blnIsExported Is Nothing Then
                        scCommand.Parameters.Add("@IsExported", SqlDbType.Bit).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@IsExported", SqlDbType.Bit).Value = blnIsExported
                    End If
                    If blnIsActive Is Nothing Then
                        scCommand.Parameters.Add("@IsActive", SqlDbType.Bit).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@IsActive", SqlDbType.Bit).Value = blnIsActive
                    End If
                    ' Out-of-range dates, such as years before 1753, fail here too, but only when
                    ' ExecuteNonQuery converts the parameter, not at this assignment.
                    If dtDateInvoiced Is Nothing Then
                        scCommand.Parameters.Add("@DateInvoiced", SqlDbType.DateTime).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@DateInvoiced", SqlDbType.DateTime).Value = dtDateInvoiced
                    End If
                    If dtDateCreated Is Nothing Then
                        scCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = dtDateCreated
                    End If
                    If dtDateUploaded Is Nothing Then
                        scCommand.Parameters.Add("@DateUploaded", SqlDbType.DateTime).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@DateUploaded", SqlDbType.DateTime).Value = dtDateUploaded
                    End If
                    If dtDateExported Is Nothing Then
                        scCommand.Parameters.Add("@DateExported", SqlDbType.DateTime).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@DateExported", SqlDbType.DateTime).Value = dtDateExported
                    End If

                    ' If this throws, the row is not written. Because no transaction spans other
                    ' statements, nothing else has to be undone.
                    scCommand.ExecuteNonQuery()

                End Using

                ' Runs only on success; otherwise End Using disposes the connection.
                scConnect.Close()
            End Using

        Catch ex As System.Threading.ThreadAbortException
            ' The thread was aborted because the application is shutting down, this
            ' behaviour is normal, do not treat it as an error and do not log it.
            Throw
        Catch ex As Exception
            ' Wrapped with the same message as the other overloads, and the original exception
            ' stays available as InnerException.
            Throw New ApplicationException("clsDbWorkOrders.Insert: Error inserting record to table ""WorkOrders"": " & ex.Message, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Runs the insert on a connection the caller owns. The connection must already be open, since
    ''' ExecuteNonQuery throws an InvalidOperationException on a closed one. This overload neither
    ''' opens nor closes it, so the connection is left available for the caller's further work. A
    ''' new Guid is generated and returned as in the first overload.
    ''' </summary>
    Friend Shared Function Insert(
        ByVal scConnection As SqlConnection,
        ByVal lngAutoID As Int64,
        ByVal strPurchaseOrderNo As String,
        ByVal strWorkOrderNo As String,
        ByVal strAssetCode As String,
        ByVal strEntityCode As String,
        ByVal strBayName As String,
        ByVal blnIsUploaded As Boolean?,
        ByVal blnIsExported As Boolean?,
        ByVal blnIsActive As Boolean?,
        ByVal dtDateInvoiced As Date?,
        ByVal dtDateCreated As Date?,
        ByVal dtDateUploaded As Date?,
        ByVal dtDateExported As Date?) As Guid

        ' If the caller's connection has a local transaction in progress, this command carries
        ' none and SqlClient refuses to run it. Callers inside a transaction must use the overload
        ' that takes stTransaction.
        Try

            ' Prepare the command text
            Dim strCommandText As String = "INSERT INTO [WorkOrders] (" &
                "[ID], " &   ' 0
                "[AutoID], " &  ' 1
                "[PurchaseOrderNo], " &  ' 2
                "[WorkOrderNo], " &  ' 3
                "[AssetCode], " &  ' 4
                "[EntityCode], " &  ' 5
                "[BayName], " &  ' 6
                "[IsUploaded], " &  ' 7
                "[IsExported], " &  ' 8
                "[IsActive], " &  ' 9
                "[DateInvoiced], " & ' 10
                "[DateCreated], " & ' 11
                "[DateUploaded], " & ' 12
                "[DateExported]" &   ' 13
                ") VALUES (" &
                "@ID, " &      '  0
                "@AutoID, " &      '  1
                "@PurchaseOrderNo, " &      '  2
                "@WorkOrderNo, " &      '  3
                "@AssetCode, " &      '  4
                "@EntityCode, " &      '  5
                "@BayName, " &      '  6
                "@IsUploaded, " &      '  7
                "@IsExported, " &      '  8
                "@IsActive, " &      '  9
                "@DateInvoiced, " & '  10
                "@DateCreated, " & '  11
                "@DateUploaded, " & '  12
                "@DateExported" &   '  13
                ")"

            ' Prepare an UID for the new record
            Dim uidID As Guid = Guid.NewGuid

            ' Insert a new record into table "WorkOrders"
            Using scCommand As New SqlClient.SqlCommand(strCommandText, scConnection)
                ' uidID is created before the command runs but is returned only after the command
                ' succeeds.
                scCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = uidID
                scCommand.Parameters.Add("@AutoID", SqlDbType.BigInt).Value = lngAutoID
                If strPurchaseOrderNo Is Nothing Then
                    scCommand.Parameters.Add("@PurchaseOrderNo", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@PurchaseOrderNo", SqlDbType.NVarChar).Value = strPurchaseOrderNo
                End If
                If strWorkOrderNo Is Nothing Then
                    scCommand.Parameters.Add("@WorkOrderNo", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@WorkOrderNo", SqlDbType.NVarChar).Value = strWorkOrderNo
                End If
                If strAssetCode Is Nothing Then
                    scCommand.Parameters.Add("@AssetCode", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@AssetCode", SqlDbType.NVarChar).Value = strAssetCode
                End If
                If strEntityCode Is Nothing Then
                    scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = strEntityCode
                End If
                If strBayName Is Nothing Then
                    scCommand.Parameters.Add("@BayName", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@BayName", SqlDbType.NVarChar).Value = strBayName
                End If
                If blnIsUploaded Is Nothing Then
                    scCommand.Parameters.Add("@IsUploaded", SqlDbType.Bit).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@IsUploaded", SqlDbType.Bit).Value = blnIsUploaded
                End If
                If blnIsExported Is Nothing Then
                    scCommand.Parameters.Add("@IsExported", SqlDbType.Bit).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@IsExported", SqlDbType.Bit).Value = blnIsExported
                End If
                If blnIsActive Is Nothing Then
                    scCommand.Parameters.Add("@IsActive", SqlDbType.Bit).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@IsActive", SqlDbType.Bit).Value = blnIsActive
                End If
                ' DateInvoiced follows the same DateTime range and rounding rules as the other
                ' three date columns.
                If dtDateInvoiced Is Nothing Then
                    scCommand.Parameters.Add("@DateInvoiced", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@DateInvoiced", SqlDbType.DateTime).Value = dtDateInvoiced
                End If
                If dtDateCreated Is Nothing Then
                    scCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = dtDateCreated
                End If
                If dtDateUploaded Is Nothing Then
                    scCommand.Parameters.Add("@DateUploaded", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@DateUploaded", SqlDbType.DateTime).Value = dtDateUploaded
                End If
                If dtDateExported Is Nothing Then
                    scCommand.Parameters.Add("@DateExported", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@DateExported", SqlDbType.DateTime).Value = dtDateExported
                End If

                ' A Nothing scConnection is not checked up front. ExecuteNonQuery then throws an
                ' InvalidOperationException, which is wrapped like any other failure.
                scCommand.ExecuteNonQuery()

            End Using


            ' Only the command is disposed on leaving the Using block; scConnection stays open and
            ' in the caller's hands.
            Return uidID

        Catch ex As System.Threading.ThreadAbortException
            ' The thread was aborted because the application is shutting down, this
            ' behaviour is normal, do not treat it as an error and do not log it.
            Throw
        Catch ex As Exception
            ' Same wrapper text as the private-connection overloads, so callers cannot tell from
            ' the message whether their own connection was in use.
            Throw New ApplicationException("clsDbWorkOrders.Insert: Error inserting record to table ""WorkOrders"": " & ex.Message, ex)
        End Try

    End Function
    ''' <summary>
    ''' Combines a caller-owned connection with a caller-chosen ID. Nothing is opened, closed,
    ''' generated or returned here, so the method is only the parameter binding plus one
    ''' ExecuteNonQuery on scConnection.
    ''' </summary>
    Friend Shared Sub Insert(
        ByVal scConnection As SqlConnection,
        ByVal guidID As Guid,
        ByVal lngAutoID As Int64,
        ByVal strPurchaseOrderNo As String,
        ByVal strWorkOrderNo As String,
        ByVal strAssetCode As String,
        ByVal strEntityCode As String,
        ByVal strBayName As String,
        ByVal blnIsUploaded As Boolean?,
        ByVal blnIsExported As Boolean?,
        ByVal blnIsActive As Boolean?,
        ByVal dtDateInvoiced As Date?,
        ByVal dtDateCreated As Date?,
        ByVal dtDateUploaded As Date?,
        ByVal dtDateExported As Date?)

        ' The preconditions of the previous overload hold here too: scConnection must be open and
        ' must not have a local transaction pending.
        Try

            ' Prepare the command text
            Dim strCommandText As String = "INSERT INTO [WorkOrders] (" &
                "[ID], " &   ' 0
                "[AutoID], " &  ' 1
                "[PurchaseOrderNo], " &  ' 2
                "[WorkOrderNo], " &  ' 3
                "[AssetCode], " &  ' 4
                "[EntityCode], " &  ' 5
                "[BayName], " &  ' 6
                "[IsUploaded], " &  ' 7
                "[IsExported], " &  ' 8
                "[IsActive], " &  ' 9
                "[DateInvoiced], " & ' 10
                "[DateCreated], " & ' 11
                "[DateUploaded], " & ' 12
                "[DateExported]" &   ' 13
                ") VALUES (" &
                "@ID, " &      '  0
                "@AutoID, " &      '  1
                "@PurchaseOrderNo, " &      '  2
                "@WorkOrderNo, " &      '  3
                "@AssetCode, " &      '  4
                "@EntityCode, " &      '  5
                "@BayName, " &      '  6
                "@IsUploaded, " &      '  7
                "@IsExported, " &      '  8
                "@IsActive, " &      '  9
                "@DateInvoiced, " & '  10
                "@DateCreated, " & '  11
                "@DateUploaded, " & '  12
                "@DateExported" &   '  13
                ")"

            ' Insert a new record into table "WorkOrders"
            Using scCommand As New SqlClient.SqlCommand(strCommandText, scConnection)
                ' guidID is stored unchanged, and any uniqueness it needs is the caller's to
                ' ensure.
                scCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID
                scCommand.Parameters.Add("@AutoID", SqlDbType.BigInt).Value = lngAutoID
                If strPurchaseOrderNo Is Nothing Then
                    scCommand.Parameters.Add("@PurchaseOrderNo", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@PurchaseOrderNo", SqlDbType.NVarChar).Value = strPurchaseOrderNo
                End If
                If strWorkOrderNo Is Nothing Then
                    scCommand.Parameters.Add("@WorkOrderNo", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@WorkOrderNo", SqlDbType.NVarChar).Value = strWorkOrderNo
                End If
                If strAssetCode Is Nothing Then
                    scCommand.Parameters.Add("@AssetCode", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@AssetCode", SqlDbType.NVarChar).Value = strAssetCode
                End If
                If strEntityCode Is Nothing Then
                    scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = strEntityCode
                End If
                If strBayName Is Nothing Then
                    scCommand.Parameters.Add("@BayName", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@BayName", SqlDbType.NVarChar).Value = strBayName
                End If
                ' As elsewhere, a Boolean? with no value becomes NULL, not False, so readers of
                ' the table must handle three states for each flag.
                If blnIsUploaded Is Nothing Then
                    scCommand.Parameters.Add("@IsUploaded", SqlDbType.Bit).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@IsUploaded", SqlDbType.Bit).Value = blnIsUploaded
                End If
                If blnIsExported Is Nothing Then
                    scCommand.Parameters.Add("@IsExported", SqlDbType.Bit).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@IsExported", SqlDbType.Bit).Value = blnIsExported
                End If
                If blnIsActive Is Nothing Then
                    scCommand.Parameters.Add("@IsActive", SqlDbType.Bit).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@IsActive", SqlDbType.Bit).Value = blnIsActive
                End If
                If dtDateInvoiced Is Nothing Then
                    scCommand.Parameters.Add("@DateInvoiced", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@DateInvoiced", SqlDbType.DateTime).Value = dtDateInvoiced
                End If
                If dtDateCreated Is Nothing Then
                    scCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = dtDateCreated
                End If
                If dtDateUploaded Is Nothing Then
                    scCommand.Parameters.Add("@DateUploaded", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@DateUploaded", SqlDbType.DateTime).Value = dtDateUploaded
                End If
                If dtDateExported Is Nothing Then
                    scCommand.Parameters.Add("@DateExported", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@DateExported", SqlDbType.DateTime).Value = dtDateExported
                End If

                ' Whether this succeeds or fails, the method does not close scConnection; its
                ' state afterwards is for the caller to check.
                scCommand.ExecuteNonQuery()

            End Using


        Catch ex As System.Threading.ThreadAbortException
            ' The thread was aborted because the application is shutting down, this
            ' behaviour is normal, do not treat it as an error and do not log it.
            Throw
        Catch ex As Exception
            ' Wrapped like the other overloads, with the original exception as InnerException.
            Throw New ApplicationException("clsDbWorkOrders.Insert: Error inserting record to table ""WorkOrders"": " & ex.Message, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Runs the insert inside the caller's SqlTransaction. stTransaction must belong to
    ''' scConnection, which must be open. The row becomes permanent only when the caller commits,
    ''' and a rollback removes it even though this method has already returned its new Guid.
    ''' </summary>
    Friend Shared Function Insert(
        ByVal scConnection As SqlConnection,
        ByVal stTransaction As SqlTransaction,
        ByVal lngAutoID As Int64,
        ByVal strPurchaseOrderNo As String,
        ByVal strWorkOrderNo As String,
        ByVal strAssetCode As String,
        ByVal strEntityCode As String,
        ByVal strBayName As String,
        ByVal blnIsUploaded As Boolean?,
        ByVal blnIsExported As Boolean?,
        ByVal blnIsActive As Boolean?,
        ByVal dtDateInvoiced As Date?,
        ByVal dtDateCreated As Date?,
        ByVal dtDateUploaded As Date?,
        ByVal dtDateExported As Date?) As Guid

        ' The command text is identical to the other four overloads; only the SqlCommand
        ' construction below differs, by passing stTransaction.
        Try

            ' Prepare the command text
            Dim strCommandText As String = "INSERT INTO [WorkOrders] (" &
                "[ID], " &   ' 0
                "[AutoID], " &  ' 1
                "[PurchaseOrderNo], " &  ' 2
                "[WorkOrderNo], " &  ' 3
                "[AssetCode], " &  ' 4
                "[EntityCode], " &  ' 5
                "[BayName], " &  ' 6
                "[IsUploaded], " &  ' 7
                "[IsExported], " &  ' 8
                "[IsActive], " &  ' 9
                "[DateInvoiced], " & ' 10
                "[DateCreated], " & ' 11
                "[DateUploaded], " & ' 12
                "[DateExported]" &   ' 13
                ") VALUES (" &
                "@ID, " &      '  0
                "@AutoID, " &      '  1
                "@PurchaseOrderNo, " &      '  2
                "@WorkOrderNo, " &      '  3
                "@AssetCode, " &      '  4
                "@EntityCode, " &      '  5
                "@BayName, " &      '  6
                "@IsUploaded, " &      '  7
                "@IsExported, " &      '  8
                "@IsActive, " &      '  9
                "@DateInvoiced, " & '  10
                "@DateCreated, " & '  11
                "@DateUploaded, " & '  12
                "@DateExported" &   '  13
                ")"

            ' Prepare an UID for the new record
            Dim uidID As Guid = Guid.NewGuid

            ' Insert a new record into table "WorkOrders"
            Using scCommand As New SqlClient.SqlCommand(strCommandText, scConnection, stTransaction)
                ' The Guid is bound as [ID] just as in the other generating overloads, and it is
                ' the value returned at the end of the method.
                scCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = uidID
                scCommand.Parameters.Add("@AutoID", SqlDbType.BigInt).Value = lngAutoID
                ' The Nothing-to-DBNull binding below is the same in all five overloads and must
                ' be kept in step when a column changes.
                If strPurchaseOrderNo Is Nothing Then
                    scCommand.Parameters.Add("@PurchaseOrderNo", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@PurchaseOrderNo", SqlDbType.NVarChar).Value = strPurchaseOrderNo
                End If
                If strWorkOrderNo Is Nothing Then
                    scCommand.Parameters.Add("@WorkOrderNo", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@WorkOrderNo", SqlDbType.NVarChar).Value = strWorkOrderNo
                End If
                If strAssetCode Is Nothing Then
                    scCommand.Parameters.Add("@AssetCode", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@AssetCode", SqlDbType.NVarChar).Value = strAssetCode
                End If
                If strEntityCode Is Nothing Then
                    scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = strEntityCode
                End If
                If strBayName Is Nothing Then
                    scCommand.Parameters.Add("@BayName", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@BayName", SqlDbType.NVarChar).Value = strBayName
                End If
                If blnIsUploaded Is Nothing Then
                    scCommand.Parameters.Add("@IsUploaded", SqlDbType.Bit).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@IsUploaded", SqlDbType.Bit).Value = blnIsUploaded
                End If
                If blnIsExported Is Nothing Then
                    scCommand.Parameters.Add("@IsExported", SqlDbType.Bit).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@IsExported", SqlDbType.Bit).Value = blnIsExported
                End If
                If blnIsActive Is Nothing Then
                    scCommand.Parameters.Add("@IsActive", SqlDbType.Bit).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@IsActive", SqlDbType.Bit).Value = blnIsActive
                End If
                If dtDateInvoiced Is Nothing Then
                    scCommand.Parameters.Add("@DateInvoiced", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@DateInvoiced", SqlDbType.DateTime).Value = dtDateInvoiced
                End If
                If dtDateCreated Is Nothing Then
                    scCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = dtDateCreated
                End If
                If dtDateUploaded Is Nothing Then
                    scCommand.Parameters.Add("@DateUploaded", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@DateUploaded", SqlDbType.DateTime).Value = dtDateUploaded
                End If
                If dtDateExported Is Nothing Then
                    scCommand.Parameters.Add("@DateExported", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@DateExported", SqlDbType.DateTime).Value = dtDateExported
                End If

                ' Passing stTransaction to the SqlCommand constructor enlists the command. With a
                ' transaction from a different connection, or one already committed or rolled
                ' back, SqlClient throws here and the wrapper below reports it.
                scCommand.ExecuteNonQuery()

            End Using


            ' The returned Guid refers to a row that will exist only if the caller later commits
            ' stTransaction.
            Return uidID

        Catch ex As System.Threading.ThreadAbortException
            ' The thread was aborted because the application is shutting down, this
            ' behaviour is normal, do not treat it as an error and do not log it.
            Throw
        Catch ex As Exception
            ' The transaction is not rolled back here, so after catching this the caller must
            ' still commit or roll back stTransaction.
            Throw New ApplicationException("clsDbWorkOrders.Insert: Error inserting record to table ""WorkOrders"": " & ex.Message, ex)
        End Try

    End Function

End Class
