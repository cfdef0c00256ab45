' Maps rows of the [Config] table, each a string key with a nullable string value, to objects, and
' writes changes back to SQL Server through ADO.NET. Single records are read through CreateSelect
' and the reader-based constructor. They are saved with a parameterised INSERT or UPDATE, chosen
' by the new and dirty flags. List operations copy records with SqlBulkCopy into a session-scoped
' #Source temp table, run one MERGE or joined DELETE against it, and drop the table in a Finally
' block, so every step must share the same connection and transaction. Each synchronous operation
' has an Async counterpart that follows the same flow.
Imports System.Data.SqlClient
Imports System.ComponentModel

Friend Class SMSConfig
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Passed to CommandTimeout and BulkCopyTimeout, which both count in seconds.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30000

    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private m_strfldConfigKey As String
    Private m_strfldConfigValue As String
    ''' <summary>
    ''' True until Save or a bulk merge has written the record. Records built from a reader start
    ''' False, so Save updates them instead of inserting.
    ''' </summary>
    Private m_blnIsNew As Boolean
    ''' <summary>
    ''' Only the fldConfigValue setter sets this. A change to the key alone leaves it False, so Save
    ''' on a loaded record then sends nothing.
    ''' </summary>
    Private m_blnIsDirty As Boolean

    Public Property fldConfigKey As String
        Get
            Return m_strfldConfigKey
        End Get
        Set(value As String)
            ' Object.Equals treats two Nothing values as equal, so assigning the current value,
            ' including Nothing again, raises no event.
            If Not Object.Equals(m_strfldConfigKey, value) Then
                m_strfldConfigKey = value
                RaisePropertyChanged("fldConfigKey")
            End If
        End Set
    End Property

    Public Property fldConfigValue As String
        Get
            Return m_strfldConfigValue
        End Get
        Set(value As String)
            ' Only a real change marks the record dirty, so reassigning the current value keeps
            ' Save from issuing an UPDATE.
            If Not Object.Equals(m_strfldConfigValue, value) Then
                m_strfldConfigValue = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldConfigValue")
            End If
        End Set
    End Property

    ''' <summary>
    ''' A record created in code counts as new, so its first Save inserts it.
    ''' </summary>
    Public Sub New()
        m_blnIsNew = True
    End Sub

    ''' <summary>
    ''' Reads column 0 as the key and column 1 as the value, the order CreateSelect produces. Both
    ''' flags stay False, so the record counts as loaded and unchanged.
    ''' </summary>
    Protected Sub New(drReader As SqlClient.SqlDataReader)
        m_strfldConfigKey = drReader(0)
        m_strfldConfigValue = IIf(drReader.IsDBNull(1), Nothing, drReader(1))
    End Sub

    Protected Sub RaisePropertyChanged(strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
    End Sub

    Protected Sub SetParamsInsert(scCommand As SqlCommand)
        scCommand.Parameters(0).Value = m_strfldConfigKey
        scCommand.Parameters(1).Value = IIf(m_strfldConfigValue Is Nothing, DBNull.Value, CObj(m_strfldConfigValue))
    End Sub

    ''' <summary>
    ''' Uses the same positional layout as CreateUpdate, where the key drives the WHERE clause and
    ''' only the value is written.
    ''' </summary>
    Protected Sub SetParamsUpdate(scCommand As SqlCommand)
        scCommand.Parameters(0).Value = m_strfldConfigKey
        scCommand.Parameters(1).Value = IIf(m_strfldConfigValue Is Nothing, DBNull.Value, CObj(m_strfldConfigValue))
    End Sub

    ''' <summary>
    ''' Index 0 is the only parameter CreateDelete adds.
    ''' </summary>
    Protected Sub SetParamsDelete(scCommand As SqlCommand)
        scCommand.Parameters(0).Value = m_strfldConfigKey
    End Sub

    ''' <summary>
    ''' Column positions follow CreateBulkMergeTable, with the key at 0 and the value at 1. Nothing
    ''' becomes DBNull so the merge sees SQL NULL.
    ''' </summary>
    Protected Sub SetRowMerge(drRow As DataRow)
        drRow(0) = m_strfldConfigKey
        drRow(1) = IIf(m_strfldConfigValue Is Nothing, DBNull.Value, CObj(m_strfldConfigValue))
    End Sub

    Protected Sub SetRowDelete(drRow As DataRow)
        drRow(0) = m_strfldConfigKey
    End Sub

    ''' <summary>
    ''' With no conditions and no sort, the SELECT has no ORDER BY, so row order is whatever the
    ''' server returns.
    ''' </summary>
    Public Shared Function LoadAll(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As List(Of SMSConfig)
        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return LoadFromCommandList(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' Returns the first matching row, or Nothing when the key is not found.
    ''' </summary>
    Public Shared Function LoadByID(strfldConfigKey As String, _
                                    scConnection As SqlConnection, _
                                    Optional stTransaction As SqlTransaction = Nothing) As SMSConfig
        Using scCommand As SqlCommand = CreateSelect(New String() { "[fldConfigKey] = @fldConfigKey" }, _
                                                     New SqlParameter() { CreateParam("@fldConfigKey", SqlDbType.NVarChar, strfldConfigKey) }, _
                                                     Nothing, scConnection, stTransaction)
            Return LoadFromCommand(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' New records are inserted, and loaded records are updated only when their value changed;
    ''' otherwise nothing is sent. The flags are cleared only after the command runs without
    ''' throwing, so a failed write leaves the record to be retried.
    ''' </summary>
    Public Sub Save(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)
        If m_blnIsNew Then
            Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
                SetParamsInsert(scCommand)
                scCommand.ExecuteNonQuery()
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        ElseIf m_blnIsDirty Then
            Using scCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)
                SetParamsUpdate(scCommand)
                scCommand.ExecuteNonQuery()
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        End If
    End Sub

    ''' <summary>
    ''' A record never saved has no row, so nothing is sent. The flags are left as they are.
    ''' </summary>
    Public Sub Delete(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)
        If Not m_blnIsNew Then
            Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
                SetParamsDelete(scCommand)
                scCommand.ExecuteNonQuery()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Sends only new or dirty records through a merge that inserts missing keys and updates
    ''' changed values but deletes nothing. Because the merge matches by key, a new record whose key
    ''' already exists is updated instead. Example: one new key not yet in the table plus one loaded
    ''' record whose value changed gives Inserted 1, Updated 1, Total 2.
    ''' </summary>
    Public Shared Function Save(lstRecords As List(Of SMSConfig), scConnection As SqlConnection, _
                                  Optional stTransaction As SqlTransaction = Nothing) As Changes
        Dim lnkSave As New LinkedList(Of SMSConfig)

        For Each tItem In lstRecords
            If tItem.m_blnIsNew OrElse tItem.m_blnIsDirty Then
                lnkSave.AddLast(tItem)
            End If
        Next

        Return BulkMerge(lnkSave.ToArray(), True, True, False, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Merges every record, changed or not, with deletion turned on. Any [Config] row whose key is
    ''' absent from the list is removed, so an empty list deletes every row in the table.
    ''' </summary>
    Public Shared Function Sync(lstRecords As List(Of SMSConfig), scConnection As SqlConnection, _
                             Optional stTransaction As SqlTransaction = Nothing) As Changes
        Return BulkMerge(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Deletes by key in one statement and returns how many table rows were removed. Keys that are
    ''' not in the table simply match nothing.
    ''' </summary>
    Public Shared Function Delete(lstRecords As List(Of SMSConfig), scConnection As SqlConnection, _
                              Optional stTransaction As SqlTransaction = Nothing) As Integer
        Return BulkDelete(lstRecords.ToArray(), scConnection, stTransaction)
    End Function

    Private Shared Function BulkMerge(atRecords As SMSConfig(), blnInsert As Boolean, blnUpdate As Boolean, _
                                      blnDelete As Boolean, scConnection As SqlConnection, _
                                      stTransaction As SqlTransaction) As Changes
        ' The temp table is created before the Try, so a failed CREATE leaves nothing to drop. The
        ' Finally drops it even when the upload or MERGE throws, which frees the #Source name for
        ' the next bulk call on this connection.
        CreateMergeSourceTempTable(scConnection, stTransaction)
        Try
            UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)
            Using scCommand As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
                BulkMerge = ProcessMerge(atRecords, scCommand, scConnection, stTransaction)
            End Using
        Finally
            DropSourceTempTable(scConnection, stTransaction)
        End Try

        ' Reached only when the merge succeeded. Every passed record is then marked saved and
        ' clean, including records the merge left untouched because their value already matched.
        For Each tRecord As SMSConfig In atRecords
            tRecord.m_blnIsNew = False
            tRecord.m_blnIsDirty = False
        Next
    End Function

    ''' <summary>
    ''' Follows the same create, upload, run and drop order as BulkMerge, but with a key-only temp
    ''' table. The records' flags are not changed.
    ''' </summary>
    Private Shared Function BulkDelete(atRecords As SMSConfig(), scConnection As SqlConnection, _
                                       stTransaction As SqlTransaction) As Integer
        CreateDeleteSourceTempTable(scConnection, stTransaction)
        Try
            Dim drRow As DataRow

            Using dtSource As DataTable = CreateBulkDeleteTable()
                For Each tRecord As SMSConfig In atRecords
                    drRow = dtSource.NewRow()
                    tRecord.SetRowDelete(drRow)
                    dtSource.Rows.Add(drRow)
                Next

                ' The bulk copy must use the same connection and transaction, because the local
                ' temp table is visible only inside this session.
                Using scBulk As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                    scBulk.DestinationTableName = "#Source"
                    For Each tColumn As DataColumn In dtSource.Columns
                        scBulk.ColumnMappings.Add(New SqlBulkCopyColumnMapping(tColumn.ColumnName, tColumn.ColumnName))
                    Next
                    scBulk.WriteToServer(dtSource)
                End Using
            End Using

            Using scCommand As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
                ' The count comes from the joined DELETE, so it counts [Config] rows removed
                ' rather than records passed.
                BulkDelete = scCommand.ExecuteNonQuery()
            End Using
        Finally
            DropSourceTempTable(scConnection, stTransaction)
        End Try
    End Function

    Private Shared Function ProcessMerge(atRecords As SMSConfig(), scMerge As SqlCommand, _
                                         scConnection As SqlConnection, stTransaction As SqlTransaction) As Changes
        Dim intInserted, intUpdated, intDeleted As Integer

        Using drReader As SqlDataReader = scMerge.ExecuteReader
            Try
                While drReader.Read
                    ' $action yields upper-case INSERT, UPDATE or DELETE, so the text is lowered
                    ' before matching; any other text is ignored.
                    Select Case CStr(drReader(0)).ToLower()
                        Case "insert" : intInserted += 1
                        Case "update" : intUpdated += 1
                        Case "delete" : intDeleted += 1
                    End Select
                End While
            Finally
                drReader.Close()
            End Try
        End Using

        ProcessMerge = New Changes(intInserted, intUpdated, intDeleted)
    End Function

    ''' <summary>
    ''' Column mappings are by name, so __RecordIndex__ is not copied and the identity in #Source
    ''' numbers the rows from 0 as they arrive.
    ''' </summary>
    Private Shared Sub UploadMergeRecordsToTemp(atRecords As SMSConfig(), scConnection As SqlConnection, stTransaction As SqlTransaction)

        Using dtSource As DataTable = CreateBulkMergeTable()
            With dtSource
                For Each tRecord As SMSConfig In atRecords
                    Dim drRow As DataRow = .NewRow()

                    tRecord.SetRowMerge(drRow)
                    .Rows.Add(drRow)
                Next

            End With

            Using scBulk As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                scBulk.DestinationTableName = "#Source"
                scBulk.BulkCopyTimeout = SQLTIMEOUT
                For Each tColumn As DataColumn In dtSource.Columns
                    scBulk.ColumnMappings.Add(New SqlBulkCopyColumnMapping(tColumn.ColumnName, tColumn.ColumnName))
                Next
                scBulk.WriteToServer(dtSource)
            End Using
        End Using
    End Sub

    Protected Shared Sub CreateMergeSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
        ' NVARCHAR(MAX) columns accept any key or value length. __RecordIndex__ is an identity
        ' that starts at 0 and is written to the merge output.
        Dim strSQL As String = <![CDATA[CREATE TABLE [#Source] ([fldConfigKey] NVARCHAR(MAX), [fldConfigValue] NVARCHAR(MAX), [__RecordIndex__] BIGINT IDENTITY(0, 1))]]>.Value

        Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            scCommand.ExecuteNonQuery()
        End Using
    End Sub

    Protected Shared Sub CreateDeleteSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
        ' Holds only keys, which is all the joined DELETE needs.
        Dim strSQL As String = <![CDATA[CREATE TABLE [#Source] ([fldConfigKey] NVARCHAR(MAX))]]>.Value

        Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            scCommand.ExecuteNonQuery()
        End Using
    End Sub

    Protected Shared Sub DropSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
        ' Runs at the end of every bulk operation. #Source lives for the session, so a second
        ' CREATE on the same connection would fail while it still exists.
        Dim strSQL As String = <![CDATA[DROP TABLE [#Source]]]>.Value

        Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            scCommand.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Column names must match the #Source columns, because the bulk copies map columns by name.
    ''' </summary>
    Private Shared Function CreateBulkMergeTable() As DataTable
        CreateBulkMergeTable = New DataTable("Config")
        CreateBulkMergeTable.Columns.Add("fldConfigKey", GetType(String))
        CreateBulkMergeTable.Columns.Add("fldConfigValue", GetType(String))
    End Function

    Private Shared Function CreateBulkDeleteTable() As DataTable
        CreateBulkDeleteTable = New DataTable("Config")
        CreateBulkDeleteTable.Columns.Add("fldConfigKey", GetType(String))
    End Function

    ''' <summary>
    ''' Reads at most one row; any further rows from the command are discarded when the reader
    ''' closes.
    ''' </summary>
    Protected Shared Function LoadFromCommand(scCommand As SqlCommand) As SMSConfig
        LoadFromCommand = Nothing

        Using drReader As SqlDataReader = scCommand.ExecuteReader()
            Try
                If drReader.Read Then
                    LoadFromCommand = New SMSConfig(drReader)
                End If
            Finally
                drReader.Close()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Builds one record per row. An empty result gives an empty list, not Nothing.
    ''' </summary>
    Protected Shared Function LoadFromCommandList(scCommand As SqlCommand) As List(Of SMSConfig)
        LoadFromCommandList = New List(Of SMSConfig)

        Using drReader As SqlDataReader = scCommand.ExecuteReader()
            Try
                While drReader.Read
                    LoadFromCommandList.Add(New SMSConfig(drReader))
                End While
            Finally
                drReader.Close()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' The value is assigned as given, with no DBNull conversion here.
    ''' </summary>
    Protected Shared Function CreateParam(strName As String, _
                                          sdtType As SqlDbType, _
                                          objValue As Object) As SqlParameter
        Return New SqlParameter(strName, sdtType) With { _
            .Value = objValue _
        }
    End Function

    Protected Shared Function CreateSelect(astrWhere As String(), aspParams As SqlParameter(), astrSort As String(), scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim strSQL As String = "SELECT [fldConfigKey], [fldConfigValue]" & vbNewLine & _
                               "FROM [Config]"

        If Not astrWhere Is Nothing AndAlso astrWhere.Length > 0 Then
            strSQL += vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
        End If

        If Not astrSort Is Nothing AndAlso astrSort.Length > 0 Then
            strSQL += vbNewLine & "ORDER BY " & String.Join(", ", astrSort)
        End If

        CreateSelect = New SqlCommand(strSQL, scConnection, stTransaction)
        CreateSelect.CommandTimeout = SQLTIMEOUT

        If Not aspParams Is Nothing AndAlso aspParams.Length > 0 Then
            CreateSelect.Parameters.AddRange(aspParams)
        End If
    End Function

    ''' <summary>
    ''' Parameters are added without values. SetParamsInsert fills them by index, so the Add order
    ''' must stay key then value.
    ''' </summary>
    Private Shared Function CreateInsert(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim strSQL As String = "INSERT INTO [Config] ([fldConfigKey], [fldConfigValue])" & vbNewLine & _
                               "VALUES (@fldConfigKey, @fldConfigValue)"

        CreateInsert = New SqlCommand(strSQL, scConnection, stTransaction) With { _
            .CommandTimeout = SQLTIMEOUT _
        }
        CreateInsert.Parameters.Add("@fldConfigKey", SqlDbType.NVarChar)
        CreateInsert.Parameters.Add("@fldConfigValue", SqlDbType.NVarChar)
    End Function

    ''' <summary>
    ''' The key only locates the row; SetParamsUpdate depends on this parameter order.
    ''' </summary>
    Private Shared Function CreateUpdate(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim strSQL As String = "UPDATE [Config]" & vbNewLine & _
                               "SET [fldConfigValue] = @fldConfigValue" & vbNewLine & _
                               "WHERE ([fldConfigKey] = @fldConfigKey)"

        CreateUpdate = New SqlCommand(strSQL, scConnection, stTransaction) With { _
            .CommandTimeout = SQLTIMEOUT _
        }
        CreateUpdate.Parameters.Add("@fldConfigKey", SqlDbType.NVarChar)
        CreateUpdate.Parameters.Add("@fldConfigValue", SqlDbType.NVarChar)
    End Function

    Private Shared Function CreateDelete(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim strSQL As String = "DELETE FROM [Config]" & vbNewLine & _
                               "WHERE [fldConfigKey] = @fldConfigKey"

        CreateDelete = New SqlCommand(strSQL, scConnection, stTransaction) With { _
            .CommandTimeout = SQLTIMEOUT _
        }
        CreateDelete.Parameters.Add("@fldConfigKey", SqlDbType.NVarChar)
    End Function

    ''' <summary>
    ''' Builds one batch: a MERGE from #Source into [Config], matched on the key. The batch records
    ''' the merge's actions in a table variable and then selects that table as the result set
    ''' ProcessMerge reads.
    ''' </summary>
    Private Shared Function CreateBulkMerge(blnInsert As Boolean, blnUpdate As Boolean, _
                                            blnDelete As Boolean, strPartitionFields As String(), _
                                            scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        ' COLLATE DATABASE_DEFAULT makes the temp column, which is created under tempdb's
        ' collation, compare under the database collation, so mismatched collations do not raise a
        ' conflict error.
        Dim strSQL As String = "DECLARE @Output TABLE([__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbNewLine & _
                               "MERGE INTO [Config] AS d" & vbNewLine & _
                               "USING [#Source] AS s" & vbNewLine & _
                               "ON (d.[fldConfigKey] = s.[fldConfigKey] COLLATE DATABASE_DEFAULT)" & vbNewLine

        ' When partition field names are given, rows must also agree on each of them to match.
        ' BulkMerge and BulkMergeAsync pass Nothing, so matching uses the key alone.
        If Not strPartitionFields Is Nothing AndAlso strPartitionFields.Length > 0 Then
            strSQL &= "AND (" & String.Join(") AND (", strPartitionFields.Select(Function(strField) "d.[" & strField & "] = s.[" & strField & "]").ToArray()) & ")" & vbNewLine
        End If

        If blnInsert Then
            strSQL &= "WHEN NOT MATCHED BY TARGET" & vbNewLine
            strSQL &= "    THEN INSERT ([fldConfigKey], [fldConfigValue])" & vbNewLine
            strSQL &= "    VALUES (s.[fldConfigKey], s.[fldConfigValue])" & vbNewLine
        End If

        If blnDelete Then
            If Not strPartitionFields Is Nothing AndAlso strPartitionFields.Length > 0 Then
                ' With partition fields, deletion is limited to target rows whose fields equal
                ' parameters named @ plus each field name. The caller of the returned command
                ' would have to supply those parameters.
                strSQL &= "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (", strPartitionFields.Select(Function(strField) "d.[" & strField & "] = @" & strField).ToArray()) & ")" & vbNewLine
            Else
                strSQL &= "WHEN NOT MATCHED BY SOURCE" & vbNewLine
            End If

            strSQL &= "    THEN DELETE" & vbNewLine
        End If

        If blnUpdate Then
            ' Updates only when the value really differs, treating NULL as a value. A stored NULL
            ' against an incoming 'x' fails both tests and is updated. NULL against NULL, or 'a'
            ' against 'a', passes one test and is left alone, producing no output row.
            strSQL &= "WHEN MATCHED AND ((NOT ((d.[fldConfigValue] IS NOT NULL AND s.[fldConfigValue] IS NOT NULL AND d.[fldConfigValue] COLLATE DATABASE_DEFAULT = s.[fldConfigValue] COLLATE DATABASE_DEFAULT) OR (d.[fldConfigValue] IS NULL AND s.[fldConfigValue] IS NULL))))" & vbNewLine

            strSQL &= "    THEN UPDATE SET d.[fldConfigValue] = s.[fldConfigValue]" & vbNewLine
        End If

        ' Each affected row records its action and source index. Rows deleted as not matched by
        ' source have no source row, so their index is NULL.
        strSQL &= "OUTPUT $action, s.[__RecordIndex__] INTO @Output;" & vbNewLine

        strSQL &= "SELECT * FROM @Output"

        Return New SqlCommand(strSQL, scConnection, stTransaction) With { _
            .CommandTimeout = SQLTIMEOUT _
        }
    End Function

    ''' <summary>
    ''' The inner join deletes only rows whose key appears in #Source, and the same comparison uses
    ''' the database collation as in the merge.
    ''' </summary>
    Private Shared Function CreateBulkDelete(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim strSQL As String = "DELETE d" & vbNewLine & _
                               "FROM [Config] d" & vbNewLine & _
                               "INNER JOIN [#Source] s ON d.[fldConfigKey] = s.[fldConfigKey] COLLATE DATABASE_DEFAULT"

        Return New SqlCommand(strSQL, scConnection, stTransaction) With { _
            .CommandTimeout = SQLTIMEOUT _
        }
    End Function

    ''' <summary>
    ''' Column positions of the SELECT that CreateSelect builds. The private constructor prevents
    ''' instances.
    ''' </summary>
    Protected NotInheritable Class Ordinals
        Public Const fldConfigKey As Integer = 0
        Public Const fldConfigValue As Integer = 1

        Private Sub New()

        End Sub

    End Class

    ''' <summary>
    ''' Totals the result rows of one merge. Total is the sum of the other three; for example, 2
    ''' inserts, 1 update and 0 deletes give 3.
    ''' </summary>
    Public Structure Changes

        Public Total As Integer
        Public Inserted As Integer
        Public Updated As Integer
        Public Deleted As Integer

        Public Sub New(intInserted As Integer, intUpdated As Integer, intDeleted As Integer)
            Total = intInserted + intUpdated + intDeleted
            Inserted = intInserted
            Updated = intUpdated
            Deleted = intDeleted
        End Sub

    End Structure

    ''' <summary>
    ''' The Async methods below follow the same steps and flag handling as the synchronous methods
    ''' above.
    ''' </summary>
    Public Shared Async Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of SMSConfig))
        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandListAsync(scCommand)
        End Using
    End Function

    Public Shared Async Function LoadByIDAsync(strfldConfigKey As String, _
                                    scConnection As SqlConnection, _
                                    Optional stTransaction As SqlTransaction = Nothing) As Task(Of SMSConfig)
        Using scCommand As SqlCommand = CreateSelect(New String() { "[fldConfigKey] = @fldConfigKey" }, _
                                                     New SqlParameter() { CreateParam("@fldConfigKey", SqlDbType.NVarChar, strfldConfigKey) }, _
                                                     Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandAsync(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' Makes the same choice as Save: insert when new, update when dirty. The flags are cleared
    ''' after the awaited command completes.
    ''' </summary>
    Public Async Function SaveAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task
        If m_blnIsNew Then
            Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
                SetParamsInsert(scCommand)
                Await scCommand.ExecuteNonQueryAsync()
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        ElseIf m_blnIsDirty Then
            Using scCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)
                SetParamsUpdate(scCommand)
                Await scCommand.ExecuteNonQueryAsync()
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        End If
    End Function

    Public Async Function DeleteAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task
        If Not m_blnIsNew Then
            Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
                SetParamsDelete(scCommand)
                Await scCommand.ExecuteNonQueryAsync()
            End Using
        End If
    End Function

    ''' <summary>
    ''' Filters to new or dirty records exactly as Save does, before merging without deletion.
    ''' </summary>
    Public Shared Async Function SaveAsync(lstRecords As List(Of SMSConfig), scConnection As SqlConnection, _
                                  Optional stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
        Dim lnkSave As New LinkedList(Of SMSConfig)

        For Each tItem In lstRecords
            If tItem.m_blnIsNew OrElse tItem.m_blnIsDirty Then
                lnkSave.AddLast(tItem)
            End If
        Next

        Return Await BulkMergeAsync(lnkSave.ToArray(), True, True, False, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Has the same deletion effect as Sync: table rows whose keys are missing from the list are
    ''' removed.
    ''' </summary>
    Public Shared Async Function SyncAsync(lstRecords As List(Of SMSConfig), scConnection As SqlConnection, _
                             Optional stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
        Return Await BulkMergeAsync(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)
    End Function

    Public Shared Async Function DeleteAsync(lstRecords As List(Of SMSConfig), scConnection As SqlConnection, _
                              Optional stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
        Return Await BulkDeleteAsync(lstRecords.ToArray(), scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Awaits table creation and the MERGE, but the bulk upload and the drop in the Finally run
    ''' synchronously on the calling thread.
    ''' </summary>
    Private Shared Async Function BulkMergeAsync(atRecords As SMSConfig(), blnInsert As Boolean, blnUpdate As Boolean, _
                                      blnDelete As Boolean, scConnection As SqlConnection, _
                                      stTransaction As SqlTransaction) As Task(Of Changes)
        Dim tChanges As Changes

        Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)
        Try
            UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)
            Using scCommand As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
                tChanges = Await ProcessMergeAsync(atRecords, scCommand, scConnection, stTransaction)
            End Using
        Finally
            DropSourceTempTable(scConnection, stTransaction)
        End Try

        ' As in BulkMerge, the flags are reset only after the merge and drop finish without
        ' throwing.
        For Each tRecord As SMSConfig In atRecords
            tRecord.m_blnIsNew = False
            tRecord.m_blnIsDirty = False
        Next

        Return tChanges
    End Function

    ''' <summary>
    ''' Only the CREATE and the DELETE are awaited; the bulk copy and the drop run synchronously.
    ''' </summary>
    Private Shared Async Function BulkDeleteAsync(atRecords As SMSConfig(), scConnection As SqlConnection, _
                                       stTransaction As SqlTransaction) As Task(Of Integer)
        Dim intResult As Integer

        Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)
        Try
            Dim drRow As DataRow

            Using dtSource As DataTable = CreateBulkDeleteTable()
                For Each tRecord As SMSConfig In atRecords
                    drRow = dtSource.NewRow()
                    tRecord.SetRowDelete(drRow)
                    dtSource.Rows.Add(drRow)
                Next

                Using scBulk As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                    scBulk.DestinationTableName = "#Source"
                    For Each tColumn As DataColumn In dtSource.Columns
                        scBulk.ColumnMappings.Add(New SqlBulkCopyColumnMapping(tColumn.ColumnName, tColumn.ColumnName))
                    Next
                    scBulk.WriteToServer(dtSource)
                End Using
            End Using

            Using scCommand As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
                intResult = Await scCommand.ExecuteNonQueryAsync()
            End Using
        Finally
            DropSourceTempTable(scConnection, stTransaction)
        End Try

        Return intResult
    End Function

    ''' <summary>
    ''' Counts actions the same way as ProcessMerge, reading rows asynchronously.
    ''' </summary>
    Private Shared Async Function ProcessMergeAsync(atRecords As SMSConfig(), scMerge As SqlCommand, _
                                         scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Changes)
        Dim intInserted, intUpdated, intDeleted As Integer

        Using drReader As SqlDataReader = Await scMerge.ExecuteReaderAsync
            Try
                While Await drReader.ReadAsync
                    Select Case CStr(drReader(0)).ToLower()
                        Case "insert" : intInserted += 1
                        Case "update" : intUpdated += 1
                        Case "delete" : intDeleted += 1
                    End Select
                End While
            Finally
                drReader.Close()
            End Try
        End Using

        Return New Changes(intInserted, intUpdated, intDeleted)
    End Function

    Protected Shared Async Function CreateMergeSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
        Dim strSQL As String = <![CDATA[CREATE TABLE [#Source] ([fldConfigKey] NVARCHAR(MAX), [fldConfigValue] NVARCHAR(MAX), [__RecordIndex__] BIGINT IDENTITY(0, 1))]]>.Value

        Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            Await scCommand.ExecuteNonQueryAsync()
        End Using
    End Function

    Protected Shared Async Function CreateDeleteSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
        Dim strSQL As String = <![CDATA[CREATE TABLE [#Source] ([fldConfigKey] NVARCHAR(MAX))]]>.Value

        Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            Await scCommand.ExecuteNonQueryAsync()
        End Using
    End Function

    ''' <summary>
    ''' Asynchronous form of DropSourceTempTable, with the same session-scoped effect.
    ''' </summary>
    Protected Shared Async Function DropSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
        Dim strSQL As String = <![CDATA[DROP TABLE [#Source]]]>.Value

        Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            Await scCommand.ExecuteNonQueryAsync()
        End Using
    End Function

    ''' <summary>
    ''' Returns Nothing when the command yields no row.
    ''' </summary>
    Protected Shared Async Function LoadFromCommandAsync(scCommand As SqlCommand) As Task(Of SMSConfig)
        Dim tResult As SMSConfig = Nothing

        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
            Try
                If Await drReader.ReadAsync Then
                    tResult = New SMSConfig(drReader)
                End If
            Finally
                drReader.Close()
            End Try
        End Using

        Return tResult
    End Function

    ''' <summary>
    ''' Returns an empty list, not Nothing, when no rows come back.
    ''' </summary>
    Protected Shared Async Function LoadFromCommandListAsync(scCommand As SqlCommand) As Task(Of List(Of SMSConfig))
        Dim lstResult As New List(Of SMSConfig)

        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
            Try
                While Await drReader.ReadAsync
                    lstResult.Add(New SMSConfig(drReader))
                End While
            Finally
                drReader.Close()
            End Try
        End Using

        Return lstResult
    End Function

End Class
