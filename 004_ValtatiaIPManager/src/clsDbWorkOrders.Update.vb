' Writes and reads rows of the WorkOrders table through parameterised ADO.NET commands. Insert and
' the fixed-column Update overloads bind every column, turning Nothing strings and empty nullables
' into database NULL. The ParamArray Update overloads instead build the SET list from the names of
' the caller's SqlParameter objects, so only those columns change. Each Update form exists three
' ways: on its own connection from g_strConnectionString, on a caller's open connection, or on a
' caller's connection and transaction. GetDataRow reads the table and returns its first row as a
' typed clsDrWorkOrders. Each method lets ThreadAbortException pass and wraps any other failure in
' an ApplicationException that names the method and keeps the original as InnerException.
Imports System.Data.SqlClient

Partial Friend NotInheritable Class clsDbWorkOrders

#Region "INSERT"
    ''' <summary>
    ''' Insert a record to table "WorkOrders" using INSERT
    ''' </summary>
    ''' <param name="scConnection">SQL connection to use</param>
    ''' <param name="stTransaction">SQL transaction to use</param>
    ''' <param name="guidID">Value of column "ID"</param>
    ''' <param name="lngAutoID">Value of column "AutoID"</param>
    ''' <param name="strPurchaseOrderNo">Value of column "PurchaseOrderNo"</param>
    ''' <param name="strWorkOrderNo">Value of column "WorkOrderNo"</param>
    ''' <param name="strAssetCode">Value of column "AssetCode"</param>
    ''' <param name="strEntityCode">Value of column "EntityCode"</param>
    ''' <param name="strBayName">Value of column "BayName"</param>
    ''' <param name="blnIsUploaded">Value of column "IsUploaded"</param>
    ''' <param name="blnIsExported">Value of column "IsExported"</param>
    ''' <param name="blnIsActive">Value of column "IsActive"</param>
    ''' <param name="dtDateInvoiced">Value of column "DateInvoiced"</param>
    ''' <param name="dtDateCreated">Value of column "DateCreated"</param>
    ''' <param name="dtDateUploaded">Value of column "DateUploaded"</param>
    ''' <param name="dtDateExported">Value of column "DateExported"</param>
    Friend Shared Sub Insert(scConnection As SqlConnection, _
                             stTransaction As SqlTransaction, _
                             guidID As Guid, _
                             lngAutoID As Long, _
                             strPurchaseOrderNo As String, _
                             strWorkOrderNo As String, _
                             strAssetCode As String, _
                             strEntityCode As String, _
                             strBayName As String, _
                             blnIsUploaded As Boolean?, _
                             blnIsExported As Boolean?, _
                             blnIsActive As Boolean?, _
                             dtDateInvoiced As Date?, _
                             dtDateCreated As Date?, _
                             dtDateUploaded As Date?, _
                             dtDateExported As Date?)
        ' The caller owns both the connection and the transaction. The connection must already be
        ' open and must be the one the transaction was started on. Nothing here commits, rolls
        ' back or closes them, so the new row only persists once the caller commits.
        Try
            ' All fourteen columns are listed, so the caller supplies the ID and AutoID values;
            ' nothing here generates a key or reads back a server-assigned value.
            Const cSQL As String = "INSERT INTO [WorkOrders] ([ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported]) VALUES (@ID, @AutoID, @PurchaseOrderNo, @WorkOrderNo, @AssetCode, @EntityCode, @BayName, @IsUploaded, @IsExported, @IsActive, @DateInvoiced, @DateCreated, @DateUploaded, @DateExported)"
            ' Passing stTransaction enlists the command in the caller's transaction; ADO.NET
            ' refuses to run a command without its transaction on a connection that has a pending
            ' local transaction.
            Using cmdToExecute As SqlCommand = New SqlCommand(cSQL, scConnection, stTransaction)
                ' ID and AutoID take non-nullable arguments, so they are always bound to a real
                ' value and are never written as NULL; AutoID goes in as BigInt, so the whole Long
                ' range passes through.
                cmdToExecute.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID
                cmdToExecute.Parameters.Add("@AutoID", SqlDbType.BigInt).Value = lngAutoID
                ' A Nothing string is sent as DBNull.Value, because a parameter whose Value is
                ' Nothing counts as not supplied and the command would fail. Any string that is
                ' not Nothing is written exactly as given.
                If strPurchaseOrderNo Is Nothing Then
                    ' No Size is set on the NVarChar parameters, so the provider sizes each one
                    ' from the length of the value it carries.
                    cmdToExecute.Parameters.Add("@PurchaseOrderNo", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    cmdToExecute.Parameters.Add("@PurchaseOrderNo", SqlDbType.NVarChar).Value = strPurchaseOrderNo
                End If
                If strWorkOrderNo Is Nothing Then
                    cmdToExecute.Parameters.Add("@WorkOrderNo", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    cmdToExecute.Parameters.Add("@WorkOrderNo", SqlDbType.NVarChar).Value = strWorkOrderNo
                End If
                If strAssetCode Is Nothing Then
                    cmdToExecute.Parameters.Add("@AssetCode", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    cmdToExecute.Parameters.Add("@AssetCode", SqlDbType.NVarChar).Value = strAssetCode
                End If
                If strEntityCode Is Nothing Then
                    cmdToExecute.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    cmdToExecute.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = strEntityCode
                End If
                If strBayName Is Nothing Then
                    cmdToExecute.Parameters.Add("@BayName", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    cmdToExecute.Parameters.Add("@BayName", SqlDbType.NVarChar).Value = strBayName
                End If
                ' For the Boolean? columns, HasValue chooses between NULL and a bit: Nothing gives
                ' NULL, True gives 1 and False gives 0.
                If Not blnIsUploaded.HasValue Then
                    cmdToExecute.Parameters.Add("@IsUploaded", SqlDbType.Bit).Value = DBNull.Value
                Else
                    ' HasValue was checked just before, so assigning the nullable to Value boxes
                    ' its underlying Boolean.
                    cmdToExecute.Parameters.Add("@IsUploaded", SqlDbType.Bit).Value = blnIsUploaded
                End If
                If Not blnIsExported.HasValue Then
                    cmdToExecute.Parameters.Add("@IsExported", SqlDbType.Bit).Value = DBNull.Value
                Else
                    cmdToExecute.Parameters.Add("@IsExported", SqlDbType.Bit).Value = blnIsExported
                End If
                If Not blnIsActive.HasValue Then
                    cmdToExecute.Parameters.Add("@IsActive", SqlDbType.Bit).Value = DBNull.Value
                Else
                    cmdToExecute.Parameters.Add("@IsActive", SqlDbType.Bit).Value = blnIsActive
                End If
                ' The date columns follow the same NULL rule. SqlDbType.DateTime accepts only
                ' dates from 1753 onward, so a value such as Date.MinValue fails at execution and
                ' reaches the caller through the wrapped exception below.
                If Not dtDateInvoiced.HasValue Then
                    cmdToExecute.Parameters.Add("@DateInvoiced", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    cmdToExecute.Parameters.Add("@DateInvoiced", SqlDbType.DateTime).Value = dtDateInvoiced
                End If
                If Not dtDateCreated.HasValue Then
                    cmdToExecute.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    cmdToExecute.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = dtDateCreated
                End If
                If Not dtDateUploaded.HasValue Then
                    cmdToExecute.Parameters.Add("@DateUploaded", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    cmdToExecute.Parameters.Add("@DateUploaded", SqlDbType.DateTime).Value = dtDateUploaded
                End If
                If Not dtDateExported.HasValue Then
                    cmdToExecute.Parameters.Add("@DateExported", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    cmdToExecute.Parameters.Add("@DateExported", SqlDbType.DateTime).Value = dtDateExported
                End If
                ' The affected-row count is discarded; a failed insert, such as a constraint
                ' violation, surfaces only as an exception.
                cmdToExecute.ExecuteNonQuery()
            End Using
        Catch ex As System.Threading.ThreadAbortException
            ' ThreadAbortException is rethrown as is so the general handler below does not wrap
            ' it; the runtime would raise it again at the end of the Catch anyway.
            Throw
        Catch ex As Exception
            ' Every other error is wrapped with the method name and the provider's message, and
            ' the original is kept as InnerException so callers can still inspect the
            ' SqlException.
            Throw New ApplicationException("clsDbWorkOrders.Insert: Error inserting record to table ""WorkOrders"": " & ex.Message, ex)
        End Try
    End Sub
#End Region

#Region "UPDATE"
    ''' <summary>
    ''' Update a record in table "WorkOrders" using UPDATE
    ''' </summary>
    ''' <param name="guidID">Value of column "ID"</param>
    ''' <param name="lngAutoID">Value of column "AutoID"</param>
    ''' <param name="strPurchaseOrderNo">Value of column "PurchaseOrderNo"</param>
    ''' <param name="strWorkOrderNo">Value of column "WorkOrderNo"</param>
    ''' <param name="strAssetCode">Value of column "AssetCode"</param>
    ''' <param name="strEntityCode">Value of column "EntityCode"</param>
    ''' <param name="strBayName">Value of column "BayName"</param>
    ''' <param name="blnIsUploaded">Value of column "IsUploaded"</param>
    ''' <param name="blnIsExported">Value of column "IsExported"</param>
    ''' <param name="blnIsActive">Value of column "IsActive"</param>
    ''' <param name="dtDateInvoiced">Value of column "DateInvoiced"</param>
    ''' <param name="dtDateCreated">Value of column "DateCreated"</param>
    ''' <param name="dtDateUploaded">Value of column "DateUploaded"</param>
    ''' <param name="dtDateExported">Value of column "DateExported"</param>
    Friend Shared Sub Update(guidID As Guid, _
                             lngAutoID As Long, _
                             strPurchaseOrderNo As String, _
                             strWorkOrderNo As String, _
                             strAssetCode As String, _
                             strEntityCode As String, _
                             strBayName As String, _
                             blnIsUploaded As Boolean?, _
                             blnIsExported As Boolean?, _
                             blnIsActive As Boolean?, _
                             dtDateInvoiced As Date?, _
                             dtDateCreated As Date?, _
                             dtDateUploaded As Date?, _
                             dtDateExported As Date?)
        ' This overload manages its own connection, so it runs outside any caller transaction and
        ' the change commits as soon as the statement completes.
        Try
            ' Every column except ID is overwritten, so a Nothing argument clears that column to
            ' NULL rather than leaving it unchanged; to change only some columns, use a ParamArray
            ' overload. ID appears only in the WHERE clause, so the key itself cannot be changed
            ' here.
            Const cSQL As String = "UPDATE [WorkOrders] SET [AutoID] = @AutoID, [PurchaseOrderNo] = @PurchaseOrderNo, [WorkOrderNo] = @WorkOrderNo, [AssetCode] = @AssetCode, [EntityCode] = @EntityCode, [BayName] = @BayName, [IsUploaded] = @IsUploaded, [IsExported] = @IsExported, [IsActive] = @IsActive, [DateInvoiced] = @DateInvoiced, [DateCreated] = @DateCreated, [DateUploaded] = @DateUploaded, [DateExported] = @DateExported WHERE [ID] = @ID"
            ' The Using blocks dispose the command and the connection even when execution throws.
            Using scConnection As SqlConnection = New SqlConnection(g_strConnectionString)
                scConnection.Open()
                Using cmdToExecute As SqlCommand = New SqlCommand(cSQL, scConnection)
                    ' @ID feeds only the WHERE clause. SqlClient matches the other parameters to
                    ' the SET list by name, so the order in which they are added does not matter.
                    cmdToExecute.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID
                    cmdToExecute.Parameters.Add("@AutoID", SqlDbType.BigInt).Value = lngAutoID
                    ' NULL mapping matches Insert: Nothing strings and nullables without a value
                    ' become DBNull.Value, and everything else is bound as given.
                    If strPurchaseOrderNo Is Nothing Then
                        cmdToExecute.Parameters.Add("@PurchaseOrderNo", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        cmdToExecute.Parameters.Add("@PurchaseOrderNo", SqlDbType.NVarChar).Value = strPurchaseOrderNo
                    End If
                    If strWorkOrderNo Is Nothing Then
                        cmdToExecute.Parameters.Add("@WorkOrderNo", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        cmdToExecute.Parameters.Add("@WorkOrderNo", SqlDbType.NVarChar).Value = strWorkOrderNo
                    End If
                    If strAssetCode Is Nothing Then
                        cmdToExecute.Parameters.Add("@AssetCode", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        cmdToExecute.Parameters.Add("@AssetCode", SqlDbType.NVarChar).Value = strAssetCode
                    End If
                    If strEntityCode Is Nothing Then
                        cmdToExecute.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        cmdToExecute.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = strEntityCode
                    End If
                    If strBayName Is Nothing Then
                        cmdToExecute.Parameters.Add("@BayName", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        cmdToExecute.Parameters.Add("@BayName", SqlDbType.NVarChar).Value = strBayName
                    End If
                    If Not blnIsUploaded.HasValue Then
                        cmdToExecute.Parameters.Add("@IsUploaded", SqlDbType.Bit).Value = DBNull.Value
                    Else
                        cmdToExecute.Parameters.Add("@IsUploaded", SqlDbType.Bit).Value = blnIsUploaded
                    End If
                    If Not blnIsExported.HasValue Then
                        cmdToExecute.Parameters.Add("@IsExported", SqlDbType.Bit).Value = DBNull.Value
                    Else
                        cmdToExecute.Parameters.Add("@IsExported", SqlDbType.Bit).Value = blnIsExported
                    End If
                    If Not blnIsActive.HasValue Then
                        cmdToExecute.Parameters.Add("@IsActive", SqlDbType.Bit).Value = DBNull.Value
                    Else
                        cmdToExecute.Parameters.Add("@IsActive", SqlDbType.Bit).Value = blnIsActive
                    End If
                    If Not dtDateInvoiced.HasValue Then
                        cmdToExecute.Parameters.Add("@DateInvoiced", SqlDbType.DateTime).Value = DBNull.Value
                    Else
                        cmdToExecute.Parameters.Add("@DateInvoiced", SqlDbType.DateTime).Value = dtDateInvoiced
                    End If
                    If Not dtDateCreated.HasValue Then
                        cmdToExecute.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = DBNull.Value
                    Else
                        cmdToExecute.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = dtDateCreated
                    End If
                    If Not dtDateUploaded.HasValue Then
                        cmdToExecute.Parameters.Add("@DateUploaded", SqlDbType.DateTime).Value = DBNull.Value
                    Else
                        cmdToExecute.Parameters.Add("@DateUploaded", SqlDbType.DateTime).Value = dtDateUploaded
                    End If
                    If Not dtDateExported.HasValue Then
                        cmdToExecute.Parameters.Add("@DateExported", SqlDbType.DateTime).Value = DBNull.Value
                    Else
                        cmdToExecute.Parameters.Add("@DateExported", SqlDbType.DateTime).Value = dtDateExported
                    End If
                    ' The count of affected rows is ignored, so an ID with no matching row changes
                    ' nothing and raises no error.
                    cmdToExecute.ExecuteNonQuery()
                End Using
                ' Close runs only on success; disposal by the enclosing Using also closes the
                ' connection, which covers the path where an exception skips this line.
                scConnection.Close()
            End Using
        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            ' All six Update overloads use this same message prefix, so the InnerException and
            ' stack trace are what tell them apart.
            Throw New ApplicationException("clsDbWorkOrders.Update: Error updating record in table ""WorkOrders"": " & ex.Message, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Update a record in table "WorkOrders" using dynamic SQL
    ''' </summary>
    ''' <param name="guidID">Value of column "ID"</param>
    ''' <param name="aspParams">Array of "SqlParameter"</param>
    Friend Shared Sub Update(guidID As Guid, _
                             ByVal ParamArray aspParams As SqlParameter())
        ' cSQL is built at run time, unlike the constant statements of the fixed-column overloads,
        ' because the SET list depends on which parameters the caller passes.
        Dim cSQL As String
        ' Holds one "[Column] = @Column" fragment per parameter, in the order the parameters were
        ' passed.
        Dim oListOfSetters As List(Of String) = New List(Of String)
        Try
            ' Columns to be updated.
            For Each spParam As SqlParameter In aspParams
                ' The column name is derived from the parameter name, so a name without '@' is
                ' rejected before any connection is opened. This ApplicationException is raised
                ' inside the Try, so the Catch below wraps it again with the method prefix.
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                End If
                ' For example, a parameter named "@IsExported" yields "[IsExported] =
                ' @IsExported". Each parameter name must therefore equal a WorkOrders column name
                ' apart from the '@'. A name that matches no column is caught only when the server
                ' parses the statement.
                oListOfSetters.Add("[" & spParam.ParameterName.TrimStart("@"c) & "] = " & spParam.ParameterName)
            Next
            ' With parameters @IsExported and @DateExported, the statement becomes "UPDATE
            ' [WorkOrders] SET [IsExported] = @IsExported, [DateExported] = @DateExported WHERE
            ' [ID] = @ID". With no parameters the SET list is empty and the server rejects the
            ' statement.
            cSQL = "UPDATE [WorkOrders] SET " & (String.Join(", ", oListOfSetters.ToArray())) & " WHERE [ID] = @ID"
            ' Like the self-connecting fixed-column overload, this one opens its own connection
            ' from g_strConnectionString and so runs outside any caller transaction.
            Using scConnection As SqlConnection = New SqlConnection(g_strConnectionString)
                scConnection.Open()
                ' The caller's SqlParameter objects are added as they are, keeping their own
                ' SqlDbType, Size and Value, so writing NULL needs DBNull.Value rather than
                ' Nothing. A SqlParameter can belong to only one collection at a time, so each
                ' call needs fresh parameter objects.
                Using cmdToExecute As SqlCommand = New SqlCommand(cSQL, scConnection)
                    ' Primary Key(s).
                    cmdToExecute.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID
                    ' Columns to be updated.
                    cmdToExecute.Parameters.AddRange(aspParams)
                    ' Only the listed columns change; every other column of the row whose ID
                    ' matches guidID keeps its current value.
                    cmdToExecute.ExecuteNonQuery()
                End Using
                ' Disposal by the Using block would also close the connection if an exception
                ' skipped this line.
                scConnection.Close()
            End Using
        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            ' Errors from the '@' check, from opening the connection and from execution all arrive
            ' here with the same message prefix.
            Throw New ApplicationException("clsDbWorkOrders.Update: Error updating record in table ""WorkOrders"": " & ex.Message, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Update a record in table "WorkOrders" using UPDATE
    ''' </summary>
    ''' <param name="scConnection">SQL connection to use</param>
    ''' <param name="guidID">Value of column "ID"</param>
    ''' <param name="lngAutoID">Value of column "AutoID"</param>
    ''' <param name="strPurchaseOrderNo">Value of column "PurchaseOrderNo"</param>
    ''' <param name="strWorkOrderNo">Value of column "WorkOrderNo"</param>
    ''' <param name="strAssetCode">Value of column "AssetCode"</param>
    ''' <param name="strEntityCode">Value of column "EntityCode"</param>
    ''' <param name="strBayName">Value of column "BayName"</param>
    ''' <param name="blnIsUploaded">Value of column "IsUploaded"</param>
    ''' <param name="blnIsExported">Value of column "IsExported"</param>
    ''' <param name="blnIsActive">Value of column "IsActive"</param>
    ''' <param name="dtDateInvoiced">Value of column "DateInvoiced"</param>
    ''' <param name="dtDateCreated">Value of column "DateCreated"</param>
    ''' <param name="dtDateUploaded">Value of column "DateUploaded"</param>
    ''' <param name="dtDateExported">Value of column "DateExported"</param>
    Friend Shared Sub Update(scConnection As SqlConnection, _
                             guidID As Guid, _
                             lngAutoID As Long, _
                             strPurchaseOrderNo As String, _
                             strWorkOrderNo As String, _
                             strAssetCode As String, _
                             strEntityCode As String, _
                             strBayName As String, _
                             blnIsUploaded As Boolean?, _
                             blnIsExported As Boolean?, _
                             blnIsActive As Boolean?, _
                             dtDateInvoiced As Date?, _
                             dtDateCreated As Date?, _
                             dtDateUploaded As Date?, _
                             dtDateExported As Date?)
        ' This overload uses the caller's connection without a transaction. The connection must
        ' already be open, and it stays open afterwards because nothing here opens or closes it.
        ' If the connection has a pending local transaction, use the transaction overload, because
        ' ADO.NET rejects a command without its transaction on such a connection.
        Try
            ' This is the same full-row statement as the self-connecting overload, so Nothing
            ' arguments clear their columns to NULL here too.
            Const cSQL As String = "UPDATE [WorkOrders] SET [AutoID] = @AutoID, [PurchaseOrderNo] = @PurchaseOrderNo, [WorkOrderNo] = @WorkOrderNo, [AssetCode] = @AssetCode, [EntityCode] = @EntityCode, [BayName] = @BayName, [IsUploaded] = @IsUploaded, [IsExported] = @IsExported, [IsActive] = @IsActive, [DateInvoiced] = @DateInvoiced, [DateCreated] = @DateCreated, [DateUploaded] = @DateUploaded, [DateExported] = @DateExported WHERE [ID] = @ID"
            ' The Using block disposes only the command; the connection it was given is not
            ' disposed, so its lifetime stays with the caller.
            Using cmdToExecute As SqlCommand = New SqlCommand(cSQL, scConnection)
                cmdToExecute.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID
                cmdToExecute.Parameters.Add("@AutoID", SqlDbType.BigInt).Value = lngAutoID
                If strPurchaseOrderNo Is Nothing Then
                    cmdToExecute.Parameters.Add("@PurchaseOrderNo", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    cmdToExecute.Parameters.Add("@PurchaseOrderNo", SqlDbType.NVarChar).Value = strPurchaseOrderNo
                End If
                If strWorkOrderNo Is Nothing Then
                    cmdToExecute.Parameters.Add("@WorkOrderNo", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    cmdToExecute.Parameters.Add("@WorkOrderNo", SqlDbType.NVarChar).Value = strWorkOrderNo
                End If
                If strAssetCode Is Nothing Then
                    cmdToExecute.Parameters.Add("@AssetCode", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    cmdToExecute.Parameters.Add("@AssetCode", SqlDbType.NVarChar).Value = strAssetCode
                End If
                If strEntityCode Is Nothing Then
                    cmdToExecute.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    cmdToExecute.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = strEntityCode
                End If
                If strBayName Is Nothing Then
                    cmdToExecute.Parameters.Add("@BayName", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    cmdToExecute.Parameters.Add("@BayName", SqlDbType.NVarChar).Value = strBayName
                End If
                If Not blnIsUploaded.HasValue Then
                    cmdToExecute.Parameters.Add("@IsUploaded", SqlDbType.Bit).Value = DBNull.Value
                Else
                    cmdToExecute.Parameters.Add("@IsUploaded", SqlDbType.Bit).Value = blnIsUploaded
                End If
                If Not blnIsExported.HasValue Then
                    cmdToExecute.Parameters.Add("@IsExported", SqlDbType.Bit).Value = DBNull.Value
                Else
                    cmdToExecute.Parameters.Add("@IsExported", SqlDbType.Bit).Value = blnIsExported
                End If
                If Not blnIsActive.HasValue Then
                    cmdToExecute.Parameters.Add("@IsActive", SqlDbType.Bit).Value = DBNull.Value
                Else
                    cmdToExecute.Parameters.Add("@IsActive", SqlDbType.Bit).Value = blnIsActive
                End If
                If Not dtDateInvoiced.HasValue Then
                    cmdToExecute.Parameters.Add("@DateInvoiced", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    cmdToExecute.Parameters.Add("@DateInvoiced", SqlDbType.DateTime).Value = dtDateInvoiced
                End If
                If Not dtDateCreated.HasValue Then
                    cmdToExecute.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    cmdToExecute.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = dtDateCreated
                End If
                If Not dtDateUploaded.HasValue Then
                    cmdToExecute.Parameters.Add("@DateUploaded", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    cmdToExecute.Parameters.Add("@DateUploaded", SqlDbType.DateTime).Value = dtDateUploaded
                End If
                If Not dtDateExported.HasValue Then
                    cmdToExecute.Parameters.Add("@DateExported", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    cmdToExecute.Parameters.Add("@DateExported", SqlDbType.DateTime).Value = dtDateExported
                End If
                ' As in the other overloads, the affected-row count is discarded, so a missing ID
                ' goes unreported.
                cmdToExecute.ExecuteNonQuery()
            End Using
        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            ' The caller's connection stays open after this exception, so the caller is still
            ' responsible for closing it.
            Throw New ApplicationException("clsDbWorkOrders.Update: Error updating record in table ""WorkOrders"": " & ex.Message, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Update a record in table "WorkOrders" using dynamic SQL
    ''' </summary>
    ''' <param name="scConnection">SQL connection to use</param>
    ''' <param name="guidID">Value of column "ID"</param>
    ''' <param name="aspParams">Array of "SqlParameter"</param>
    Friend Shared Sub Update(scConnection As SqlConnection, _
                             guidID As Guid, _
                             ByVal ParamArray aspParams As SqlParameter())
        ' The SET list is built the same way as in the self-connecting dynamic overload, but the
        ' statement runs on the caller's open connection.
        Dim cSQL As String
        Dim oListOfSetters As List(Of String) = New List(Of String)
        Try
            ' Columns to be updated.
            For Each spParam As SqlParameter In aspParams
                ' The '@' check runs before a command is created, so a bad name throws without
                ' sending anything over the caller's connection.
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                End If
                ' TrimStart removes only leading '@' characters, so the rest of the name,
                ' including its letter case, becomes the bracketed column identifier.
                oListOfSetters.Add("[" & spParam.ParameterName.TrimStart("@"c) & "] = " & spParam.ParameterName)
            Next
            ' The @ID placeholder in the WHERE clause is bound from guidID below, not from
            ' aspParams.
            cSQL = "UPDATE [WorkOrders] SET " & (String.Join(", ", oListOfSetters.ToArray())) & " WHERE [ID] = @ID"
            ' No transaction is attached, so the rule about pending local transactions on the
            ' caller's connection applies here as well.
            Using cmdToExecute As SqlCommand = New SqlCommand(cSQL, scConnection)
                ' Primary Key(s).
                cmdToExecute.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID
                ' Columns to be updated.
                cmdToExecute.Parameters.AddRange(aspParams)
                ' Only the named columns change, and the row is matched by guidID alone.
                cmdToExecute.ExecuteNonQuery()
            End Using
        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            ' The caller's connection is left open whether or not this exception is raised.
            Throw New ApplicationException("clsDbWorkOrders.Update: Error updating record in table ""WorkOrders"": " & ex.Message, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Update a record in table "WorkOrders" using UPDATE
    ''' </summary>
    ''' <param name="scConnection">SQL connection to use</param>
    ''' <param name="stTransaction">SQL transaction to use</param>
    ''' <param name="guidID">Value of column "ID"</param>
    ''' <param name="lngAutoID">Value of column "AutoID"</param>
    ''' <param name="strPurchaseOrderNo">Value of column "PurchaseOrderNo"</param>
    ''' <param name="strWorkOrderNo">Value of column "WorkOrderNo"</param>
    ''' <param name="strAssetCode">Value of column "AssetCode"</param>
    ''' <param name="strEntityCode">Value of column "EntityCode"</param>
    ''' <param name="strBayName">Value of column "BayName"</param>
    ''' <param name="blnIsUploaded">Value of column "IsUploaded"</param>
    ''' <param name="blnIsExported">Value of column "IsExported"</param>
    ''' <param name="blnIsActive">Value of column "IsActive"</param>
    ''' <param name="dtDateInvoiced">Value of column "DateInvoiced"</param>
    ''' <param name="dtDateCreated">Value of column "DateCreated"</param>
    ''' <param name="dtDateUploaded">Value of column "DateUploaded"</param>
    ''' <param name="dtDateExported">Value of column "DateExported"</param>
    Friend Shared Sub Update(scConnection As SqlConnection, _
                             stTransaction As SqlTransaction, _
                             guidID As Guid, _
                             lngAutoID As Long, _
                             strPurchaseOrderNo As String, _
                             strWorkOrderNo As String, _
                             strAssetCode As String, _
                             strEntityCode As String, _
                             strBayName As String, _
                             blnIsUploaded As Boolean?, _
                             blnIsExported As Boolean?, _
                             blnIsActive As Boolean?, _
                             dtDateInvoiced As Date?, _
                             dtDateCreated As Date?, _
                             dtDateUploaded As Date?, _
                             dtDateExported As Date?)
        ' The caller owns both the connection and the transaction, as in Insert, so the caller can
        ' still roll back a change made here until it commits.
        Try
            Const cSQL As String = "UPDATE [WorkOrders] SET [AutoID] = @AutoID, [PurchaseOrderNo] = @PurchaseOrderNo, [WorkOrderNo] = @WorkOrderNo, [AssetCode] = @AssetCode, [EntityCode] = @EntityCode, [BayName] = @BayName, [IsUploaded] = @IsUploaded, [IsExported] = @IsExported, [IsActive] = @IsActive, [DateInvoiced] = @DateInvoiced, [DateCreated] = @DateCreated, [DateUploaded] = @DateUploaded, [DateExported] = @DateExported WHERE [ID] = @ID"
            ' Binding stTransaction lets this update and an Insert on the same transaction be
            ' committed or rolled back together.
            Using cmdToExecute As SqlCommand = New SqlCommand(cSQL, scConnection, stTransaction)
                cmdToExecute.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID
                cmdToExecute.Parameters.Add("@AutoID", SqlDbType.BigInt).Value = lngAutoID
                If strPurchaseOrderNo Is Nothing Then
                    cmdToExecute.Parameters.Add("@PurchaseOrderNo", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    cmdToExecute.Parameters.Add("@PurchaseOrderNo", SqlDbType.NVarChar).Value = strPurchaseOrderNo
                End If
                If strWorkOrderNo Is Nothing Then
                    cmdToExecute.Parameters.Add("@WorkOrderNo", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    cmdToExecute.Parameters.Add("@WorkOrderNo", SqlDbType.NVarChar).Value = strWorkOrderNo
                End If
                If strAssetCode Is Nothing Then
                    cmdToExecute.Parameters.Add("@AssetCode", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    cmdToExecute.Parameters.Add("@AssetCode", SqlDbType.NVarChar).Value = strAssetCode
                End If
                If strEntityCode Is Nothing Then
                    cmdToExecute.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    cmdToExecute.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = strEntityCode
                End If
                If strBayName Is Nothing Then
                    cmdToExecute.Parameters.Add("@BayName", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    cmdToExecute.Parameters.Add("@BayName", SqlDbType.NVarChar).Value = strBayName
                End If
                If Not blnIsUploaded.HasValue Then
                    cmdToExecute.Parameters.Add("@IsUploaded", SqlDbType.Bit).Value = DBNull.Value
                Else
                    cmdToExecute.Parameters.Add("@IsUploaded", SqlDbType.Bit).Value = blnIsUploaded
                End If
                If Not blnIsExported.HasValue Then
                    cmdToExecute.Parameters.Add("@IsExported", SqlDbType.Bit).Value = DBNull.Value
                Else
                    cmdToExecute.Parameters.Add("@IsExported", SqlDbType.Bit).Value = blnIsExported
                End If
                If Not blnIsActive.HasValue Then
                    cmdToExecute.Parameters.Add("@IsActive", SqlDbType.Bit).Value = DBNull.Value
                Else
                    cmdToExecute.Parameters.Add("@IsActive", SqlDbType.Bit).Value = blnIsActive
                End If
                If Not dtDateInvoiced.HasValue Then
                    cmdToExecute.Parameters.Add("@DateInvoiced", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    cmdToExecute.Parameters.Add("@DateInvoiced", SqlDbType.DateTime).Value = dtDateInvoiced
                End If
                If Not dtDateCreated.HasValue Then
                    cmdToExecute.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    cmdToExecute.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = dtDateCreated
                End If
                If Not dtDateUploaded.HasValue Then
                    cmdToExecute.Parameters.Add("@DateUploaded", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    cmdToExecute.Parameters.Add("@DateUploaded", SqlDbType.DateTime).Value = dtDateUploaded
                End If
                If Not dtDateExported.HasValue Then
                    cmdToExecute.Parameters.Add("@DateExported", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    cmdToExecute.Parameters.Add("@DateExported", SqlDbType.DateTime).Value = dtDateExported
                End If
                ' Inside the transaction, the locks the update takes on the row are held until the
                ' caller commits or rolls back.
                cmdToExecute.ExecuteNonQuery()
            End Using
        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            ' The wrapped exception does not roll back the transaction; that is left to the caller
            ' who owns it.
            Throw New ApplicationException("clsDbWorkOrders.Update: Error updating record in table ""WorkOrders"": " & ex.Message, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Update a record in table "WorkOrders" using dynamic SQL
    ''' </summary>
    ''' <param name="scConnection">SQL connection to use</param>
    ''' <param name="stTransaction">SQL transaction to use</param>
    ''' <param name="guidID">Value of column "ID"</param>
    ''' <param name="aspParams">Array of "SqlParameter"</param>
    Friend Shared Sub Update(scConnection As SqlConnection, _
                             stTransaction As SqlTransaction, _
                             guidID As Guid, _
                             ByVal ParamArray aspParams As SqlParameter())
        ' This overload combines the dynamic SET list with the caller's transaction, so a partial
        ' update can be grouped with other statements into one unit of work.
        Dim cSQL As String
        Dim oListOfSetters As List(Of String) = New List(Of String)
        Try
            ' Columns to be updated.
            For Each spParam As SqlParameter In aspParams
                ' A bad name throws before any command is sent, so nothing reaches the
                ' transaction, and the caller still decides whether to roll back.
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                End If
                oListOfSetters.Add("[" & spParam.ParameterName.TrimStart("@"c) & "] = " & spParam.ParameterName)
            Next
            cSQL = "UPDATE [WorkOrders] SET " & (String.Join(", ", oListOfSetters.ToArray())) & " WHERE [ID] = @ID"
            ' The connection and transaction must belong together and be open, as in the
            ' fixed-column transaction overload.
            Using cmdToExecute As SqlCommand = New SqlCommand(cSQL, scConnection, stTransaction)
                ' Primary Key(s).
                cmdToExecute.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID
                ' Columns to be updated.
                cmdToExecute.Parameters.AddRange(aspParams)
                ' Only the columns named by aspParams change, and they stay uncommitted until the
                ' caller commits the transaction.
                cmdToExecute.ExecuteNonQuery()
            End Using
        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            ' Nothing here rolls back the transaction when this exception is raised.
            Throw New ApplicationException("clsDbWorkOrders.Update: Error updating record in table ""WorkOrders"": " & ex.Message, ex)
        End Try
    End Sub
#End Region

#Region "GET DATA ROW"
    ''' <summary>
    ''' Get a single object for this data row of table "WorkOrders" using SELECT
    ''' </summary>
    ''' <returns>Object of class "clsDrWorkOrders"</returns>
    Friend Shared Function GetDataRow() As clsDrWorkOrders
        ' The result stays Nothing unless the query returns a row, so callers must handle Nothing
        ' when the table is empty.
        Dim drResult As clsDrWorkOrders = Nothing
        Try
            ' The SELECT has no WHERE or ORDER BY, so it reads the whole table and the server
            ' decides which row comes first.
            Const cSQL As String = "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported] FROM [WorkOrders]"
            ' Create the ADO.NET objects.
            Using scConnection As SqlConnection = New SqlConnection(g_strConnectionString)
                scConnection.Open()
                Using cmdToExecute As SqlCommand = New SqlCommand(cSQL, scConnection)
                    ' The adapter uses the command as its SelectCommand; Fill works on the already
                    ' open connection and leaves it open.
                    Using daToExecute As SqlDataAdapter = New SqlDataAdapter(cmdToExecute)
                        ' Execute the SQL query.
                        Using dtResults As clsDtWorkOrders = New clsDtWorkOrders
                            ' Fill loads every returned row into the typed table clsDtWorkOrders,
                            ' even though only the first is kept.
                            daToExecute.Fill(dtResults)
                            ' Check if we got a row.
                            If dtResults.Rows.Count > 0 Then
                                ' The cast relies on clsDtWorkOrders creating its rows as
                                ' clsDrWorkOrders; Rows(0) is the first row Fill added.
                                drResult = CType(dtResults.Rows(0), clsDrWorkOrders)
                            End If
                        End Using
                    End Using
                End Using
                ' Disposal by the Using block would also close the connection if an exception
                ' skipped this line.
                scConnection.Close()
            End Using
        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            ' Connection and query errors are wrapped with the GetDataRow prefix, so an empty
            ' table is the only way to get Nothing back instead of an exception.
            Throw New ApplicationException("clsDbWorkOrders.GetDataRow: Error retrieving data from table ""WorkOrders"": " & ex.Message, ex)
        End Try
        ' The value is returned after the Try, so the found row and the Nothing case leave through
        ' the same exit.
        Return drResult
    End Function
#End Region

End Class
