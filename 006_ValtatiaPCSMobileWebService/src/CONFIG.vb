' Maps rows of the SQL Server CONFIG table, keyed by fldConfigKey, to in-memory objects and writes
' changes back. The first partial block holds the synchronous members and the second holds Async
' twins of most of them. Single records load through CreateSelect and the reader constructor, then
' save through an INSERT or an UPDATE chosen by the new and dirty flags. Lists take a bulk path:
' rows are copied into a session temp table #Source, a MERGE or a joined DELETE runs against
' CONFIG, and #Source is dropped in a Finally block. The temp-table create, upload, command and
' drop must share one connection and transaction, because #Source exists only in that connection's
' session.
Imports System.ComponentModel
Imports System.Web
Imports System.Data.SqlClient
#Region "CONFIG Base Class"
Partial Friend Class CONFIG
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' Assigned to both CommandTimeout and BulkCopyTimeout, which ADO.NET reads in seconds.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30000
    ''' <summary>
    ''' Raised by the property setters only when a value actually changes, so listeners get no event
    ''' when the same value is assigned again.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
#Region "Properties"

    ''' <summary>
    ''' The table key; every UPDATE, DELETE and MERGE below matches on it.
    ''' </summary>
    Private m_strfldConfigKey As String
    Public Property fldConfigKey() As String
        Get
            Return m_strfldConfigKey
        End Get
        Set(ByVal value As String)
            ' Object.Equals compares strings by value and treats two Nothing values as equal, so
            ' reassigning the same text raises no event. Unlike the other two setters, this one
            ' leaves the dirty flag as it was. A loaded record whose only change is its key is
            ' therefore not written by Save.
            If Not Object.Equals(m_strfldConfigKey, value) Then
                m_strfldConfigKey = value
                Me.RaisePropertyChanged("fldConfigKey")
            End If
        End Set
    End Property

    Private m_strfldConfigValue As String
    Public Property fldConfigValue() As String
        Get
            Return m_strfldConfigValue
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(m_strfldConfigValue, value) Then
                m_strfldConfigValue = value
                ' Marks a loaded record for UPDATE on the next Save, and makes the list overload
                ' of Save include it in the bulk merge.
                Me.m_blnIsDirty = True
                Me.RaisePropertyChanged("fldConfigValue")
            End If
        End Set
    End Property

    Private m_strConfigDescription As String
    Public Property ConfigDescription() As String
        Get
            Return m_strConfigDescription
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(m_strConfigDescription, value) Then
                m_strConfigDescription = value
                Me.m_blnIsDirty = True
                Me.RaisePropertyChanged("ConfigDescription")
            End If
        End Set
    End Property
    ''' <summary>
    ''' True only for records built with the public constructor and not yet saved. Save chooses
    ''' INSERT from it, and Delete skips the database while it is set.
    ''' </summary>
    Private m_blnIsNew As Boolean
    ''' <summary>
    ''' Set by the value and description setters and cleared by each successful Save or bulk merge.
    ''' Save reads it only when the record is not new.
    ''' </summary>
    Private m_blnIsDirty As Boolean
#End Region

#Region "Constructors"
    ''' <summary>
    ''' A record built here counts as not yet stored, so its first Save issues an INSERT whatever
    ''' its key is.
    ''' </summary>
    Public Sub New()
        m_blnIsNew = True
    End Sub

    ''' <summary>
    ''' Builds a record from the reader's current row, whose columns must come in the SELECT order:
    ''' key, value, description (see Ordinals). Both flags keep their default of False, so the
    ''' record counts as stored and unchanged until a setter runs.
    ''' </summary>
    Protected Sub New(ByVal drReader As SqlDataReader)

        ' The key is converted without a DBNull check; CStr on a DBNull value raises an
        ' InvalidCastException.
        m_strfldConfigKey = CStr(drReader.Item(0))
        ' Nullable columns map DBNull to Nothing. The writers below turn Nothing back into DBNull,
        ' so NULLs round-trip unchanged.
        m_strfldConfigValue = If(drReader.IsDBNull(1), Nothing, CStr(drReader.Item(1)))
        m_strConfigDescription = If(drReader.IsDBNull(2), Nothing, CStr(drReader.Item(2)))
    End Sub
#End Region

#Region "RaisePropertyChanged"
    ''' <summary>
    ''' The name is passed as a plain string, so it must match the property name exactly for binding
    ''' listeners to react.
    ''' </summary>
    Protected Sub RaisePropertyChanged(ByVal strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
    End Sub
#End Region

#Region "Set Insert Parameters"
    ''' <summary>
    ''' Fills parameters by position, so the order must match the Add calls in CreateInsert: key,
    ''' value, description.
    ''' </summary>
    Protected Sub SetParamsInsert(ByVal scCommand As SqlCommand)
        scCommand.Parameters(0).Value = m_strfldConfigKey
        ' If(x, DBNull.Value) sends SQL NULL for Nothing. A parameter whose Value is Nothing would
        ' count as not supplied when the command runs.
        scCommand.Parameters(1).Value = If(m_strfldConfigValue, DBNull.Value)
        scCommand.Parameters(2).Value = If(m_strConfigDescription, DBNull.Value)
    End Sub
#End Region

#Region "Set Update Parameters"
    ''' <summary>
    ''' Writes the same three values as SetParamsInsert, in the positions where CreateUpdate adds
    ''' them.
    ''' </summary>
    Protected Sub SetParamsUpdate(ByVal scCommand As SqlCommand)
        scCommand.Parameters(0).Value = m_strfldConfigKey
        scCommand.Parameters(1).Value = If(m_strfldConfigValue, DBNull.Value)
        scCommand.Parameters(2).Value = If(m_strConfigDescription, DBNull.Value)
    End Sub
#End Region

#Region "Set Delete Parameters"
    ''' <summary>
    ''' Only the key is needed, because the DELETE matches on it alone.
    ''' </summary>
    Protected Sub SetParamsDelete(ByVal scCommand As SqlCommand)
        scCommand.Parameters(0).Value = m_strfldConfigKey
    End Sub
#End Region

#Region "Set Row Merge"
    ''' <summary>
    ''' Writes by position into a row from CreateBulkMergeTable, whose columns are key, value and
    ''' description in that order.
    ''' </summary>
    Protected Sub SetRowMerge(ByVal drRow As DataRow)
        drRow(0) = m_strfldConfigKey
        drRow(1) = If(m_strfldConfigValue, DBNull.Value)
        drRow(2) = If(m_strConfigDescription, DBNull.Value)
    End Sub
#End Region

#Region "Set Row Delete"
    ''' <summary>
    ''' Fills the one-column row from CreateBulkDeleteTable with the key that the bulk DELETE joins
    ''' on.
    ''' </summary>
    Protected Sub SetRowDelete(ByVal drRow As DataRow)
        drRow(0) = m_strfldConfigKey
    End Sub
#End Region

#Region "Load All"
    ''' <summary>
    ''' Returns every CONFIG row, unfiltered and unsorted, as records flagged stored and clean. An
    ''' empty table gives an empty list, not Nothing.
    ''' </summary>
    Public Shared Function LoadAll(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As List(Of CONFIG)
        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return LoadFromCommandList(scCommand)
        End Using
    End Function
#End Region

#Region "Load By ID"
    ''' <summary>
    ''' Looks up one record by key through a parameterised WHERE clause. Returns Nothing when no row
    ''' matches, and only the first row if several do.
    ''' </summary>
    Public Shared Function LoadByID(ByVal strfldConfigKey As String, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As CONFIG
        Using scCommand As SqlCommand = CreateSelect(New String() {"[fldConfigKey] = @fldConfigKey"}, New SqlParameter() {CreateParam("@fldConfigKey", SqlDbType.NVarChar, strfldConfigKey)}, Nothing, scConnection, stTransaction)
            Return LoadFromCommand(scCommand)
        End Using
    End Function
#End Region

#Region "Save"
    ''' <summary>
    ''' New records are inserted and dirty ones are updated; a stored, unchanged record makes no
    ''' database call. The flags are cleared only after ExecuteNonQuery returns, so a failed
    ''' statement leaves them set and a second call repeats the same action.
    ''' </summary>
    Public Sub Save(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing)
        If m_blnIsNew Then
            Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
                SetParamsInsert(scCommand)
                scCommand.ExecuteNonQuery()
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        ElseIf m_blnIsDirty Then
            ' The WHERE clause uses the key held now. If no row has that key, the statement
            ' affects nothing and the flags are still cleared.
            Using scCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)
                SetParamsUpdate(scCommand)
                scCommand.ExecuteNonQuery()
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        End If
    End Sub
#End Region

#Region "Delete"
    ''' <summary>
    ''' Does nothing for a record that was never saved. The flags stay as they are after the DELETE,
    ''' so a later Save on this object treats it as stored and issues an UPDATE only if it is dirty.
    ''' </summary>
    Public Sub Delete(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing)
        If Not m_blnIsNew Then
            Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
                SetParamsDelete(scCommand)
                scCommand.ExecuteNonQuery()
            End Using
        End If
    End Sub
#End Region

#Region "Save List"
    ''' <summary>
    ''' Sends only new or dirty records to a merge that inserts and updates but never deletes. The
    ''' MERGE's key match, not the flags, decides between insert and update, so a new record whose
    ''' key already exists is updated. Example: three records that are new, dirty and clean pass two
    ''' records to BulkMerge.
    ''' </summary>
    Public Shared Function Save(ByVal lstRecords As List(Of CONFIG), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Changes
        Dim llInsertedOrUpdated As New LinkedList(Of CONFIG)
        For Each crecRecord As CONFIG In lstRecords
            If crecRecord.m_blnIsNew OrElse crecRecord.m_blnIsDirty Then llInsertedOrUpdated.AddLast(crecRecord)
        Next
        Return BulkMerge(llInsertedOrUpdated.ToArray, True, True, False, scConnection, stTransaction)
    End Function
    ''' <summary>
    ''' Makes CONFIG match the list exactly. Missing keys are inserted, changed rows are updated,
    ''' and every table row whose key is not in the list is deleted, so passing an empty list
    ''' deletes all rows.
    ''' </summary>
    Public Shared Function Sync(ByVal lstRecords As List(Of CONFIG), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Changes
        Return BulkMerge(lstRecords.ToArray, True, True, True, scConnection, stTransaction)
    End Function
    ''' <summary>
    ''' Deletes the rows whose keys appear in the list, whatever the records' flags, and returns the
    ''' number of table rows removed.
    ''' </summary>
    Public Shared Function Delete(ByVal lstRecords As List(Of CONFIG), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Integer
        Return BulkDelete(lstRecords.ToArray, scConnection, stTransaction)
    End Function
    ''' <summary>
    ''' Order of steps: create #Source, upload, run the MERGE, read its output, then drop #Source in
    ''' Finally. Dropping it even on failure keeps a leftover table from making the next CREATE on
    ''' the same session fail.
    ''' </summary>
    Private Shared Function BulkMerge(ByVal atRecords() As CONFIG, ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Changes
        ' Runs before Try, so if the CREATE fails there is no table to drop.
        CreateMergeSourceTempTable(scConnection, stTransaction)
        Dim ctResult As Changes
        Try
            ' Must follow the CREATE on the same connection; otherwise the bulk copy finds no
            ' #Source.
            UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)
            Using scCommand As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
                ctResult = ProcessMerge(atRecords, scCommand, scConnection, stTransaction)
            End Using
        Finally
            DropSourceTempTable(scConnection, stTransaction)
        End Try
        ' Reached only when the merge succeeded. Every record passed in is marked stored and
        ' clean, including those the MERGE left untouched because nothing differed.
        For Each crecRecord As CONFIG In atRecords
            crecRecord.m_blnIsNew = False
            crecRecord.m_blnIsDirty = False
        Next
        Return ctResult
    End Function
    ''' <summary>
    ''' Follows the same create, upload and drop pattern as BulkMerge, using a one-column #Source.
    ''' The Return inside Try still runs the Finally drop before the count leaves the method.
    ''' </summary>
    Private Shared Function BulkDelete(ByVal atRecords() As CONFIG, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Integer
        CreateDeleteSourceTempTable(scConnection, stTransaction)
        Try
            Using tblBulk As DataTable = CreateBulkDeleteTable()
                For Each crecRecord As CONFIG In atRecords
                    Dim drRow As DataRow = tblBulk.NewRow
                    crecRecord.SetRowDelete(drRow)
                    tblBulk.Rows.Add(drRow)
                Next
                ' Passing the transaction makes the copy run inside the same transaction as the
                ' temp table and the later DELETE.
                Using scBulkCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                    scBulkCopy.DestinationTableName = "#Source"
                    For Each dcColumn As DataColumn In tblBulk.Columns
                        scBulkCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                    Next
                    scBulkCopy.WriteToServer(tblBulk)
                End Using
            End Using
            Using scCommand As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
                ' Returns the DELETE's affected-row count. Duplicate keys in the list still remove
                ' each table row only once.
                Return scCommand.ExecuteNonQuery
            End Using
        Finally
            DropSourceTempTable(scConnection, stTransaction)
        End Try
    End Function
    ''' <summary>
    ''' Reads the rows returned by the MERGE's closing SELECT, one per affected target row, and
    ''' tallies them by action.
    ''' </summary>
    Private Shared Function ProcessMerge(ByVal atRecords() As CONFIG, ByVal scMerge As SqlCommand, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Changes
        Dim intInserted As Integer
        Dim intUpdated As Integer
        Dim intDeleted As Integer
        Using drResults As SqlDataReader = scMerge.ExecuteReader
            Try
                Do While drResults.Read
                    ' $action yields INSERT, UPDATE or DELETE; ToLower lets these match the
                    ' lower-case cases. The record index in column 1 is not read.
                    Select Case CStr(drResults.Item(0)).ToLower
                        Case "insert"
                            intInserted += 1
                        Case "update"
                            intUpdated += 1
                        Case "delete"
                            intDeleted += 1
                    End Select
                Loop
            Finally
                drResults.Close()
            End Try
        End Using
        ' Example: two new keys and one changed row give Changes(2, 1, 0), with Total 3.
        Return New Changes(intInserted, intUpdated, intDeleted)
    End Function
#End Region

#Region "Upload To Temp"
    ''' <summary>
    ''' Builds an in-memory DataTable from the records and streams it into #Source in one bulk copy.
    ''' The DataTable has no __RecordIndex__ column, so the server's IDENTITY(0, 1) numbers the
    ''' uploaded rows from 0 upward.
    ''' </summary>
    Private Shared Sub UploadMergeRecordsToTemp(ByVal atRecords() As CONFIG, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
        Using tblBulk As DataTable = CreateBulkMergeTable()
            For Each crecRecord As CONFIG In atRecords
                Dim drRow As DataRow = tblBulk.NewRow
                crecRecord.SetRowMerge(drRow)
                tblBulk.Rows.Add(drRow)
            Next
            Using scBulkCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                scBulkCopy.DestinationTableName = "#Source"
                scBulkCopy.BulkCopyTimeout = SQLTIMEOUT
                ' Mapping by name sends each DataTable column to the #Source column of the same
                ' name and leaves __RecordIndex__ to its identity.
                For Each dcColumn As DataColumn In tblBulk.Columns
                    scBulkCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                Next
                scBulkCopy.WriteToServer(tblBulk)
            End Using
        End Using
    End Sub
#End Region

#Region "Create Temp Tables"
    ''' <summary>
    ''' NVARCHAR(MAX) columns accept a key or text of any length. The leading # makes this a local
    ''' temporary table visible only to this connection's session. A second CREATE on that session
    ''' before the drop fails because the name is already taken.
    ''' </summary>
    Protected Shared Sub CreateMergeSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
        Dim strSQL As String = "CREATE TABLE [#Source] ([fldConfigKey] NVARCHAR(MAX), [fldConfigValue] NVARCHAR(MAX), [ConfigDescription] NVARCHAR(MAX), [__RecordIndex__] BIGINT IDENTITY(0, 1))"
        Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            scCommand.ExecuteNonQuery()
        End Using
    End Sub
    ''' <summary>
    ''' Holds only the keys for BulkDelete and follows the same session rules as the merge table.
    ''' </summary>
    Protected Shared Sub CreateDeleteSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
        Dim strSQL As String = "CREATE TABLE [#Source] ([fldConfigKey] NVARCHAR(MAX))"
        Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            scCommand.ExecuteNonQuery()
        End Using
    End Sub
    ''' <summary>
    ''' The cleanup step shared by both synchronous bulk paths, called from their Finally blocks.
    ''' </summary>
    Protected Shared Sub DropSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
        Dim strSQL As String = "DROP TABLE [#Source]"
        Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            scCommand.ExecuteNonQuery()
        End Using
    End Sub
#End Region

#Region "Create Temp Table"
    ''' <summary>
    ''' Column names must equal the #Source column names because the bulk copy maps by name. The
    ''' copy does not use the DataTable's own name.
    ''' </summary>
    Private Shared Function CreateBulkMergeTable() As DataTable
        Dim tblBulk = New DataTable("CONFIG")
        tblBulk.Columns.Add("fldConfigKey", GetType(String))
        tblBulk.Columns.Add("fldConfigValue", GetType(String))
        tblBulk.Columns.Add("ConfigDescription", GetType(String))
        Return tblBulk
    End Function
    Private Shared Function CreateBulkDeleteTable() As DataTable
        Dim tblBulk = New DataTable("CONFIG")
        tblBulk.Columns.Add("fldConfigKey", GetType(String))
        Return tblBulk
    End Function
#End Region

#Region "Load From Command"
    ''' <summary>
    ''' Reads at most one row; with no rows it returns Nothing.
    ''' </summary>
    Protected Shared Function LoadFromCommand(ByVal scCommand As SqlCommand) As CONFIG
        Dim crecRecord As CONFIG = Nothing
        Using drReader As SqlDataReader = scCommand.ExecuteReader()
            Try
                If drReader.Read Then
                    crecRecord = New CONFIG(drReader)
                End If
            Finally
                drReader.Close()
            End Try
        End Using
        Return crecRecord
    End Function
    ''' <summary>
    ''' Builds one record per row in reader order, which is unspecified unless the SELECT has an
    ''' ORDER BY.
    ''' </summary>
    Protected Shared Function LoadFromCommandList(ByVal scCommand As SqlCommand) As List(Of CONFIG)
        Dim lstRecords As New List(Of CONFIG)
        Using drReader As SqlDataReader = scCommand.ExecuteReader()
            Try
                While drReader.Read()
                    lstRecords.Add(New CONFIG(drReader))
                End While
            Finally
                drReader.Close()
            End Try
        End Using
        Return lstRecords
    End Function
#End Region

#Region "CreateParam"
    ''' <summary>
    ''' Sets the parameter type explicitly instead of letting ADO.NET infer it from the value.
    ''' </summary>
    Protected Shared Function CreateParam(ByVal strName As String, ByVal sdtType As SqlDbType, ByVal objValue As Object) As SqlParameter
        Return New SqlParameter(strName, sdtType) With {.Value = objValue}
    End Function
#End Region

#Region "Create Select Command"
    Protected Shared Function CreateSelect(ByVal astrWhere() As String, ByVal aspParams() As SqlParameter, ByVal astrSort() As String, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim strSQL As String = "SELECT [fldConfigKey], [fldConfigValue], [ConfigDescription]" & vbCrLf &
                               "FROM [CONFIG]"
        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
            strSQL &= vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
        End If
        If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then
            strSQL &= vbCrLf & "ORDER BY " & String.Join(", ", astrSort)
        End If
        Dim scResult As New SqlCommand(strSQL, scConnection, stTransaction)
        scResult.CommandTimeout = SQLTIMEOUT
        ' An SqlParameter can belong to only one command's collection at a time, so callers build
        ' fresh parameters for each call, as LoadByID does.
        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then scResult.Parameters.AddRange(aspParams)
        Return scResult
    End Function
#End Region

#Region "Create Insert Command"
    ''' <summary>
    ''' The parameters are created without values; SetParamsInsert fills them by position before the
    ''' command runs.
    ''' </summary>
    Private Shared Function CreateInsert(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim strSQL As String = "INSERT INTO [CONFIG] ([fldConfigKey], [fldConfigValue], [ConfigDescription])" & vbCrLf &
                               "VALUES (@fldConfigKey, @fldConfigValue, @ConfigDescription)"
        Dim scResult As New SqlCommand(strSQL, scConnection, stTransaction)
        scResult.CommandTimeout = SQLTIMEOUT
        scResult.Parameters.Add("@fldConfigKey", SqlDbType.NVarChar)
        scResult.Parameters.Add("@fldConfigValue", SqlDbType.NVarChar)
        scResult.Parameters.Add("@ConfigDescription", SqlDbType.NVarChar)
        Return scResult
    End Function
#End Region

#Region "Create Update Command"
    ''' <summary>
    ''' Parameters are added as key, value, description, which is the order SetParamsUpdate assumes,
    ''' even though the key comes last in the SQL text. Binding to the SQL is by name, so only this
    ''' Add order matters.
    ''' </summary>
    Private Shared Function CreateUpdate(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim strSQL As String = "UPDATE [CONFIG]" & vbCrLf &
                               "SET [fldConfigValue] = @fldConfigValue, [ConfigDescription] = @ConfigDescription" & vbCrLf &
                               "WHERE ([fldConfigKey] = @fldConfigKey)"
        Dim scResult As New SqlCommand(strSQL, scConnection, stTransaction)
        scResult.CommandTimeout = SQLTIMEOUT
        scResult.Parameters.Add("@fldConfigKey", SqlDbType.NVarChar)
        scResult.Parameters.Add("@fldConfigValue", SqlDbType.NVarChar)
        scResult.Parameters.Add("@ConfigDescription", SqlDbType.NVarChar)
        Return scResult
    End Function
#End Region

#Region "Create Delete Command"
    ''' <summary>
    ''' Deletes every row whose key equals the parameter.
    ''' </summary>
    Private Shared Function CreateDelete(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim strSQL As String = "DELETE FROM [CONFIG]" & vbCrLf &
                               "WHERE [fldConfigKey] = @fldConfigKey"
        Dim scResult As New SqlCommand(strSQL, scConnection, stTransaction)
        scResult.CommandTimeout = SQLTIMEOUT
        scResult.Parameters.Add("@fldConfigKey", SqlDbType.NVarChar)
        Return scResult
    End Function
#End Region

#Region "Create Bulk Merge Command"
    ''' <summary>
    ''' Builds the MERGE text, including only the clauses whose flags are set: Save on a list omits
    ''' the delete branch and Sync includes it. Matching uses the key alone unless partition fields
    ''' are given, and every call in this class passes Nothing for them.
    ''' </summary>
    Private Shared Function CreateBulkMerge(ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal astrPartitionFields() As String, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        ' The MERGE's OUTPUT goes into a table variable that the closing SELECT returns, so the
        ' caller reads one row per action through a data reader. #Source columns take the tempdb
        ' default collation, so comparisons with CONFIG use COLLATE DATABASE_DEFAULT to avoid a
        ' collation conflict.
        Dim strSQL As String = "DECLARE @Output TABLE([__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbCrLf &
                               "MERGE INTO [CONFIG] AS d" & vbCrLf &
                               "USING [#Source] AS s" & vbCrLf &
                               "ON (d.[fldConfigKey] = s.[fldConfigKey] COLLATE DATABASE_DEFAULT)" & vbCrLf
        ' Each partition field adds a target-equals-source test to the ON clause. For example,
        ' {"Region"} adds AND (d.[Region] = s.[Region]). Field names are inserted as text.
        If astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0 Then
            strSQL &= "AND (" &
                      String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d.[" & strField & "] = s.[" & strField & "]").ToArray) &
                      ")" & vbCrLf
        End If
        ' Keys in #Source that have no CONFIG row are inserted with all three columns.
        If blnInsert Then
            strSQL &= "WHEN NOT MATCHED BY TARGET" & vbCrLf
            strSQL &= "    THEN INSERT ([fldConfigKey], [fldConfigValue], [ConfigDescription])" & vbCrLf
            strSQL &= "    VALUES (s.[fldConfigKey], s.[fldConfigValue], s.[ConfigDescription])" & vbCrLf
        End If
        ' Deletes CONFIG rows that have no matching source row. With partition fields, deletion is
        ' limited to target rows whose field equals a parameter named @ plus the field name;
        ' without them, any unmatched row in the whole table is deleted.
        If blnDelete Then
            If astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0 Then
                strSQL &= "WHEN NOT MATCHED BY SOURCE AND (" &
                          String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d.[" & strField & "] = @" & strField).ToArray) &
                          ")" & vbCrLf
            Else
                strSQL &= "WHEN NOT MATCHED BY SOURCE" & vbCrLf
            End If
            strSQL &= "    THEN DELETE" & vbCrLf
        End If
        If blnUpdate Then
            ' Updates only when the value or the description differs. Each test is a null-aware
            ' equality: two values are equal when both are non-NULL and equal, or when both are
            ' NULL. So NULL against 'x' counts as a change, NULL against NULL does not, and
            ' identical rows produce neither an UPDATE nor an output row.
            strSQL &= "WHEN MATCHED AND ((NOT ((d.[fldConfigValue] IS NOT NULL AND s.[fldConfigValue] IS NOT NULL AND d.[fldConfigValue] COLLATE DATABASE_DEFAULT = s.[fldConfigValue] COLLATE DATABASE_DEFAULT) OR (d.[fldConfigValue] IS NULL AND s.[fldConfigValue] IS NULL))) OR (NOT ((d.[ConfigDescription] IS NOT NULL AND s.[ConfigDescription] IS NOT NULL AND d.[ConfigDescription] COLLATE DATABASE_DEFAULT = s.[ConfigDescription] COLLATE DATABASE_DEFAULT) OR (d.[ConfigDescription] IS NULL AND s.[ConfigDescription] IS NULL))))" & vbCrLf
            strSQL &= "    THEN UPDATE SET d.[fldConfigValue] = s.[fldConfigValue], d.[ConfigDescription] = s.[ConfigDescription]" & vbCrLf
        End If
        ' The semicolon after OUTPUT ends the MERGE, which SQL Server requires. For deleted rows,
        ' s.[__RecordIndex__] is NULL because there is no source row.
        strSQL &= "OUTPUT $action, s.[__RecordIndex__] INTO @Output;" & vbCrLf
        strSQL &= "SELECT * FROM @Output"
        Return New SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
    End Function
#End Region

#Region "Create Bulk Delete Command"
    ''' <summary>
    ''' Joins CONFIG to #Source on the key with the same collation override as the merge, and
    ''' deletes each matched CONFIG row.
    ''' </summary>
    Private Shared Function CreateBulkDelete(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim strSQL As String = "DELETE d" & vbCrLf &
                               "FROM [CONFIG] d" & vbCrLf &
                               "INNER JOIN [#Source] s ON d.[fldConfigKey] = s.[fldConfigKey] COLLATE DATABASE_DEFAULT"
        Return New SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
    End Function
#End Region

#Region "Ordinals"
    ''' <summary>
    ''' Column positions of the SELECT list; the reader constructor and SetRowMerge use the same
    ''' positions as literals.
    ''' </summary>
    Protected NotInheritable Class Ordinals
        Public Const fldConfigKey As Integer = 0
        Public Const fldConfigValue As Integer = 1
        Public Const ConfigDescription As Integer = 2
        ''' <summary>
        ''' The private constructor keeps this holder of constants from being instantiated.
        ''' </summary>
        Private Sub New()
        End Sub
    End Class
#End Region

#Region "CHANGES"
    ''' <summary>
    ''' Counts returned by a bulk merge. Total is computed once in the constructor and does not
    ''' follow later changes to the public fields.
    ''' </summary>
    Public Structure Changes
        Public Total As Integer
        Public Inserted As Integer
        Public Updated As Integer
        Public Deleted As Integer
        Public Sub New(ByVal intInserted As Integer, ByVal intUpdated As Integer, ByVal intDeleted As Integer)
            Total = intInserted + intUpdated + intDeleted
            Inserted = intInserted
            Updated = intUpdated
            Deleted = intDeleted
        End Sub
    End Structure
#End Region

End Class
#End Region
#Region "CONFIG Partial Class"
Partial Friend Class CONFIG

#Region "Load All"
    ''' <summary>
    ''' Asynchronous LoadAll, which likewise returns an empty list for an empty table.
    ''' </summary>
    Public Shared Async Function LoadAllAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of List(Of CONFIG))
        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandListAsync(scCommand)
        End Using
    End Function
#End Region

#Region "Load By ID"
    ''' <summary>
    ''' Asynchronous LoadByID; the task result is Nothing when the key is not found.
    ''' </summary>
    Public Shared Async Function LoadByIDAsync(ByVal strfldConfigKey As String, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of CONFIG)
        Using scCommand As SqlCommand = CreateSelect(New String() {"[fldConfigKey] = @fldConfigKey"}, New SqlParameter() {CreateParam("@fldConfigKey", SqlDbType.NVarChar, strfldConfigKey)}, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandAsync(scCommand)
        End Using
    End Function
#End Region

#Region "Save"
    ''' <summary>
    ''' Uses the same branching and flag handling as Save; the flags change only after the awaited
    ''' statement completes without error.
    ''' </summary>
    Public Async Function SaveAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task
        If m_blnIsNew Then
            Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
                SetParamsInsert(scCommand)
                Await scCommand.ExecuteNonQueryAsync
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        ElseIf m_blnIsDirty Then
            Using scCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)
                SetParamsUpdate(scCommand)
                Await scCommand.ExecuteNonQueryAsync
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        End If
    End Function
#End Region

#Region "Delete"
    ''' <summary>
    ''' Asynchronous Delete, which also skips records that were never saved.
    ''' </summary>
    Public Async Function DeleteAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task
        If Not m_blnIsNew Then
            Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
                SetParamsDelete(scCommand)
                Await scCommand.ExecuteNonQueryAsync
            End Using
        End If
    End Function
#End Region

#Region "Save List"
    ''' <summary>
    ''' Asynchronous list Save: filters new or dirty records and merges them without deletion.
    ''' </summary>
    Public Shared Async Function SaveAsync(ByVal lstRecords As List(Of CONFIG), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
        Dim llInsertedOrUpdated As New LinkedList(Of CONFIG)
        For Each crecRecord As CONFIG In lstRecords
            If crecRecord.m_blnIsNew OrElse crecRecord.m_blnIsDirty Then llInsertedOrUpdated.AddLast(crecRecord)
        Next
        Return Await BulkMergeAsync(llInsertedOrUpdated.ToArray, True, True, False, scConnection, stTransaction)
    End Function
    ''' <summary>
    ''' Asynchronous Sync; an empty list here also deletes every CONFIG row.
    ''' </summary>
    Public Shared Async Function SyncAsync(ByVal lstRecords As List(Of CONFIG), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
        Return Await BulkMergeAsync(lstRecords.ToArray, True, True, True, scConnection, stTransaction)
    End Function
    Public Shared Async Function DeleteAsync(ByVal lstRecords As List(Of CONFIG), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
        Return Await BulkDeleteAsync(lstRecords.ToArray, scConnection, stTransaction)
    End Function
    ''' <summary>
    ''' Mirrors BulkMerge, awaiting the temp-table creation and the merge.
    ''' </summary>
    Private Shared Async Function BulkMergeAsync(ByVal atRecords() As CONFIG, ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task(Of Changes)
        Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)
        Dim ctResult As Changes
        Try
            ' The upload and the drop use the synchronous helpers, so those steps block the
            ' calling thread inside the async flow.
            UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)
            Using scCommand As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
                ctResult = Await ProcessMergeAsync(atRecords, scCommand, scConnection, stTransaction)
            End Using
        Finally
            DropSourceTempTable(scConnection, stTransaction)
        End Try
        For Each crecRecord As CONFIG In atRecords
            crecRecord.m_blnIsNew = False
            crecRecord.m_blnIsDirty = False
        Next
        Return ctResult
    End Function
    ''' <summary>
    ''' Mirrors BulkDelete: the CREATE and the DELETE are awaited, while the bulk copy and the drop
    ''' run synchronously.
    ''' </summary>
    Private Shared Async Function BulkDeleteAsync(ByVal atRecords() As CONFIG, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task(Of Integer)
        Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)
        Try
            Using tblBulk As DataTable = CreateBulkDeleteTable()
                For Each crecRecord As CONFIG In atRecords
                    Dim drRow As DataRow = tblBulk.NewRow
                    crecRecord.SetRowDelete(drRow)
                    tblBulk.Rows.Add(drRow)
                Next
                Using scBulkCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                    scBulkCopy.DestinationTableName = "#Source"
                    For Each dcColumn As DataColumn In tblBulk.Columns
                        scBulkCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                    Next
                    scBulkCopy.WriteToServer(tblBulk)
                End Using
            End Using
            Using scCommand As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
                Return Await scCommand.ExecuteNonQueryAsync
            End Using
        Finally
            DropSourceTempTable(scConnection, stTransaction)
        End Try
    End Function
    ''' <summary>
    ''' Awaited version of ProcessMerge, tallying rows by lowered action name in the same way.
    ''' </summary>
    Private Shared Async Function ProcessMergeAsync(ByVal atRecords() As CONFIG, ByVal scMerge As SqlCommand, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task(Of Changes)
        Dim intInserted As Integer
        Dim intUpdated As Integer
        Dim intDeleted As Integer
        Using drResults As SqlDataReader = Await scMerge.ExecuteReaderAsync
            Try
                Do While Await drResults.ReadAsync
                    Select Case CStr(drResults.Item(0)).ToLower
                        Case "insert"
                            intInserted += 1
                        Case "update"
                            intUpdated += 1
                        Case "delete"
                            intDeleted += 1
                    End Select
                Loop
            Finally
                drResults.Close()
            End Try
        End Using
        Return New Changes(intInserted, intUpdated, intDeleted)
    End Function
#End Region

#Region "Create Temp Tables"
    ''' <summary>
    ''' Awaited CREATE of the merge #Source with the same schema, so the IDENTITY column again
    ''' numbers rows from 0.
    ''' </summary>
    Protected Shared Async Function CreateMergeSourceTempTableAsync(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task
        Dim strSQL As String = "CREATE TABLE [#Source] ([fldConfigKey] NVARCHAR(MAX), [fldConfigValue] NVARCHAR(MAX), [ConfigDescription] NVARCHAR(MAX), [__RecordIndex__] BIGINT IDENTITY(0, 1))"
        Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            Await scCommand.ExecuteNonQueryAsync
        End Using
    End Function
    Protected Shared Async Function CreateDeleteSourceTempTableAsync(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task
        Dim strSQL As String = "CREATE TABLE [#Source] ([fldConfigKey] NVARCHAR(MAX))"
        Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            Await scCommand.ExecuteNonQueryAsync
        End Using
    End Function
    ''' <summary>
    ''' Awaited DROP of #Source, using the same statement as DropSourceTempTable.
    ''' </summary>
    Protected Shared Async Function DropSourceTempTableAsync(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task
        Dim strSQL As String = "DROP TABLE [#Source]"
        Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            Await scCommand.ExecuteNonQueryAsync
        End Using
    End Function
#End Region

#Region "Load From Command"
    ''' <summary>
    ''' Awaited LoadFromCommand: returns at most one record, and Nothing when there are no rows.
    ''' </summary>
    Protected Shared Async Function LoadFromCommandAsync(ByVal scCommand As SqlCommand) As Task(Of CONFIG)
        Dim crecRecord As CONFIG = Nothing
        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync
            Try
                If Await drReader.ReadAsync Then
                    crecRecord = New CONFIG(drReader)
                End If
            Finally
                drReader.Close()
            End Try
        End Using
        Return crecRecord
    End Function
    ''' <summary>
    ''' Awaited LoadFromCommandList; the list is empty, not Nothing, when no rows come back.
    ''' </summary>
    Protected Shared Async Function LoadFromCommandListAsync(ByVal scCommand As SqlCommand) As Task(Of List(Of CONFIG))
        Dim lstRecords As New List(Of CONFIG)
        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync
            Try
                Do While Await drReader.ReadAsync
                    lstRecords.Add(New CONFIG(drReader))
                Loop
            Finally
                drReader.Close()
            End Try
        End Using
        Return lstRecords
    End Function
#End Region

End Class
#End Region
