' Maps rows of the xDebugLog SQL Server table to objects that track whether they are new or
' changed, and moves them between memory and the database either one record at a time or in bulk.
' Reads go through CreateSelect and the reader constructor, whose column positions come from
' Ordinals. Single saves choose an INSERT or UPDATE command from the new and dirty flags and fill
' its parameters by position. Bulk saves, syncs and deletes follow a fixed order on the caller's
' open connection: create a #Source temp table, bulk-copy the records into it, run a MERGE or
' joined DELETE against it, then drop it. Each public operation also has an Async counterpart that
' follows the same steps.
Imports System.ComponentModel

''' <summary>
''' Raises PropertyChanged from the setters, so bound views see edits; the same setters feed the
''' dirty flag that Save and the bulk Save read.
''' </summary>
Friend Class xDebugLog
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Assigned to CommandTimeout and BulkCopyTimeout, which both count seconds, so 30000 lets one
    ''' command run for about 8.3 hours before it times out.
    ''' </summary>
    Public Const SQLTIMEOUT = 30000

    Private m_gDebugLogID As Guid
    ''' <summary>
    ''' Nullable so a missing date can travel to and from DBNull; Nothing becomes DBNull in the
    ''' parameter and row setters.
    ''' </summary>
    Private m_dDebugLogDate As Date?
    Private m_strDebugLogForm As String
    Private m_strDebugLogFunction As String
    Private m_strDebugLogErrorMessage As String
    Private m_strDebugLogMachineName As String


    ''' <summary>
    ''' True only for objects made by the public constructor. It picks INSERT over UPDATE in Save,
    ''' stops Delete from issuing a command, and is cleared once an insert or bulk merge succeeds.
    ''' </summary>
    Private m_blnIsNew As Boolean
    ''' <summary>
    ''' Set by every setter except DebugLogID and cleared after a successful save. A loaded record
    ''' with this flag False is skipped by both Save overloads.
    ''' </summary>
    Private m_blnIsDirty As Boolean

    Public Event PropertyChanged As PropertyChangedEventHandler _
     Implements INotifyPropertyChanged.PropertyChanged

    Public Property DebugLogID() As Guid
        Get
            Return m_gDebugLogID
        End Get
        Set(ByVal value As Guid)
            ' Object.Equals compares strings by value and treats two Nothing values as equal, so
            ' assigning the current value raises no event.
            If Object.Equals(m_gDebugLogID, value) = False Then
                ' Unlike the other setters, this one does not set the dirty flag, so changing only
                ' the ID does not make Save issue an UPDATE.
                m_gDebugLogID = value
                RaisePropertyChanged("DebugLogID")
            End If
        End Set
    End Property

    Public Property DebugLogDate() As Date?
        Get
            Return m_dDebugLogDate
        End Get
        Set(value As Date?)
            ' Boxed Date? values compare by their dates. Going from Nothing to a date, or back,
            ' counts as a change and marks the record dirty.
            If Object.Equals(m_dDebugLogDate, value) = False Then
                m_dDebugLogDate = value
                m_blnIsDirty = True
                RaisePropertyChanged("DebugLogDate")
            End If
        End Set
    End Property

    Public Property DebugLogForm() As String
        Get
            Return m_strDebugLogForm
        End Get
        Set(value As String)
            If Object.Equals(m_strDebugLogForm, value) = False Then
                m_strDebugLogForm = value
                m_blnIsDirty = True
                RaisePropertyChanged("DebugLogForm")
            End If
        End Set
    End Property

    Public Property DebugLogFunction() As String
        Get
            Return m_strDebugLogFunction
        End Get
        Set(value As String)
            If Object.Equals(m_strDebugLogFunction, value) = False Then
                m_strDebugLogFunction = value
                m_blnIsDirty = True
                RaisePropertyChanged("DebugLogFunction")
            End If
        End Set
    End Property

    Public Property DebugLogErrorMessage() As String
        Get
            Return m_strDebugLogErrorMessage
        End Get
        Set(value As String)
            If Object.Equals(m_strDebugLogErrorMessage, value) = False Then
                m_strDebugLogErrorMessage = value
                m_blnIsDirty = True
                RaisePropertyChanged("DebugLogErrorMessage")
            End If
        End Set
    End Property

    Public Property DebugLogMachineName() As String
        Get
            Return m_strDebugLogMachineName
        End Get
        Set(value As String)
            If Object.Equals(m_strDebugLogMachineName, value) = False Then
                m_strDebugLogMachineName = value
                m_blnIsDirty = True
                RaisePropertyChanged("DebugLogMachineName")
            End If
        End Set
    End Property


    ''' <summary>
    ''' A fresh GUID gives the record its key before it reaches the database, and the new flag makes
    ''' the first Save insert it. Every other field starts as Nothing and is written as NULL.
    ''' </summary>
    Public Sub New()
        m_gDebugLogID = Guid.NewGuid

        m_blnIsNew = True
    End Sub

    ''' <summary>
    ''' Used only for rows read from the database, so both flags stay False and a later Save updates
    ''' the record only if a setter changes a field. The reader must be positioned on a row whose
    ''' columns follow the Ordinals positions.
    ''' </summary>
    Protected Sub New(ByVal drReader As SqlClient.SqlDataReader)
        m_gDebugLogID = CType(drReader(Ordinals.DebugLogID), Guid)
        ' The typed CType(Nothing, Date?) makes the If expression a Date?. Without it, If would
        ' infer Date and turn a NULL column into Date.MinValue instead of Nothing.
        m_dDebugLogDate = If(drReader.IsDBNull(Ordinals.DebugLogDate), CType(Nothing, Date?), CType(drReader(Ordinals.DebugLogDate), Date))
        ' DBNull becomes Nothing so the string fields never hold DBNull.Value. The same pattern
        ' repeats for the next three columns.
        m_strDebugLogForm = CType(If(drReader.IsDBNull(Ordinals.DebugLogForm), Nothing, drReader(Ordinals.DebugLogForm)), String)
        m_strDebugLogFunction = CType(If(drReader.IsDBNull(Ordinals.DebugLogFunction), Nothing, drReader(Ordinals.DebugLogFunction)), String)
        m_strDebugLogErrorMessage = CType(If(drReader.IsDBNull(Ordinals.DebugLogErrorMessage), Nothing, drReader(Ordinals.DebugLogErrorMessage)), String)
        m_strDebugLogMachineName = CType(If(drReader.IsDBNull(Ordinals.DebugLogMachineName), Nothing, drReader(Ordinals.DebugLogMachineName)), String)
    End Sub

    Protected Sub RaisePropertyChanged(ByVal strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
    End Sub

    ''' <summary>
    ''' Parameters are filled by index, so the order must match the order CreateInsert adds them:
    ''' ID, date, form, function, error message, machine name.
    ''' </summary>
    Protected Sub SetParamsInsert(ByVal scCommand As SqlClient.SqlCommand)
        scCommand.Parameters(0).Value = m_gDebugLogID
        scCommand.Parameters(1).Value = If(m_dDebugLogDate, DBNull.Value)
        scCommand.Parameters(2).Value = If(m_strDebugLogForm, DBNull.Value)
        scCommand.Parameters(3).Value = If(m_strDebugLogFunction, DBNull.Value)
        scCommand.Parameters(4).Value = If(m_strDebugLogErrorMessage, DBNull.Value)
        scCommand.Parameters(5).Value = If(m_strDebugLogMachineName, DBNull.Value)
    End Sub

    Protected Sub SetParamsUpdate(ByVal scCommand As SqlClient.SqlCommand)
        scCommand.Parameters(0).Value = m_gDebugLogID
        scCommand.Parameters(1).Value = If(m_dDebugLogDate, DBNull.Value)
        scCommand.Parameters(2).Value = If(m_strDebugLogForm, DBNull.Value)
        scCommand.Parameters(3).Value = If(m_strDebugLogFunction, DBNull.Value)
        scCommand.Parameters(4).Value = If(m_strDebugLogErrorMessage, DBNull.Value)
        scCommand.Parameters(5).Value = If(m_strDebugLogMachineName, DBNull.Value)
    End Sub

    Protected Sub SetParamsDelete(ByVal scCommand As SqlClient.SqlCommand)
        scCommand.Parameters(0).Value = m_gDebugLogID
    End Sub

    ''' <summary>
    ''' Column indexes follow the order in CreateBulkMergeTable. __RecordIndex__ is not part of the
    ''' row, so the temp table's identity fills it during the bulk copy.
    ''' </summary>
    Protected Sub SetRowMerge(ByVal drRow As DataRow)
        drRow(0) = m_gDebugLogID
        drRow(1) = If(m_dDebugLogDate, DBNull.Value)
        drRow(2) = If(m_strDebugLogForm, DBNull.Value)
        drRow(3) = If(m_strDebugLogFunction, DBNull.Value)
        drRow(4) = If(m_strDebugLogErrorMessage, DBNull.Value)
        drRow(5) = If(m_strDebugLogMachineName, DBNull.Value)
    End Sub

    ''' <summary>
    ''' Writes only the key into the single column of the table from CreateBulkDeleteTable.
    ''' </summary>
    Protected Sub SetRowDelete(ByVal drRow As DataRow)
        drRow(0) = m_gDebugLogID
    End Sub

    ''' <summary>
    ''' Passing Nothing for the filters, parameters and sort yields a plain SELECT of every row, in
    ''' whatever order the server returns them.
    ''' </summary>
    Public Shared Function LoadAll(ByVal scConnection As SqlClient.SqlConnection, Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing) As List(Of xDebugLog)
        Using scCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return LoadFromCommandList(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' Returns Nothing when no row has that ID. When rows are found, only the first one is read.
    ''' </summary>
    Public Shared Function LoadByID(ByVal gDebugLogID As Guid, ByVal scConnection As SqlClient.SqlConnection, Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing) As xDebugLog
        Using scCommand = CreateSelect({"[DebugLogID] = @DebugLogID"},
         {CreateParam("@DebugLogID", SqlDbType.UniqueIdentifier, gDebugLogID)},
         Nothing, scConnection, stTransaction)
            Return LoadFromCommand(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' An object that is neither new nor dirty causes no database call. Both commands take their
    ''' values from the fields at the moment of the call.
    ''' </summary>
    Public Sub Save(ByVal scConnection As SqlClient.SqlConnection, Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing)
        If m_blnIsNew = True Then
            Using scCommand = CreateInsert(scConnection, stTransaction)
                SetParamsInsert(scCommand)
                scCommand.ExecuteNonQuery()

                ' The flags are cleared only after ExecuteNonQuery returns. If it throws, the
                ' record keeps its flags and a retry repeats the same INSERT or UPDATE.
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        ElseIf m_blnIsDirty = True Then
            Using scCommand = CreateUpdate(scConnection, stTransaction)
                SetParamsUpdate(scCommand)
                scCommand.ExecuteNonQuery()

                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        End If
    End Sub

    ''' <summary>
    ''' A record that was never inserted has nothing to delete, so no command runs. The flags are
    ''' left as they are, so a later Save on this object updates rather than inserts.
    ''' </summary>
    Public Sub Delete(ByVal scConnection As SqlClient.SqlConnection, Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing)
        If m_blnIsNew = False Then
            Using scCommand = CreateDelete(scConnection, stTransaction)
                SetParamsDelete(scCommand)
                scCommand.ExecuteNonQuery()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Only new or dirty records go to the server. For example, with 10 loaded records and 2 edited
    ''' ones, only the 2 are uploaded.
    ''' </summary>
    Public Shared Function Save(ByVal lstRecords As List(Of xDebugLog), ByVal scConnection As SqlClient.SqlConnection, Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing) As Changes
        Dim lstChanged As New LinkedList(Of xDebugLog)
        For Each trRecord In lstRecords
            If trRecord.m_blnIsNew = True OrElse trRecord.m_blnIsDirty = True Then
                lstChanged.AddLast(trRecord)
            End If
        Next
        ' Insert and update are enabled but delete is not, so rows in the table that are absent
        ' from the list are left alone. An empty filtered list gives Changes with all counts zero.
        Return BulkMerge(lstChanged.ToArray, True, True, False, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Sends every record, with delete enabled. Table rows whose IDs are not in the list are
    ''' deleted: with rows A, B, C in the table and a list of A and D, D is inserted, A is updated
    ''' if it differs, and B and C are deleted. An empty list deletes every row.
    ''' </summary>
    Public Shared Function Sync(ByVal lstRecords As List(Of xDebugLog), ByVal scConnection As SqlClient.SqlConnection, Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing) As Changes
        Return BulkMerge(lstRecords.ToArray, True, True, True, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' The returned count is the number of table rows the joined DELETE removed, which can be lower
    ''' than the list size when some IDs are not in the table.
    ''' </summary>
    Public Shared Function Delete(ByVal lstRecords As List(Of xDebugLog), ByVal scConnection As SqlClient.SqlConnection, Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing) As Integer
        Return BulkDelete(lstRecords.ToArray, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' The temp table is created before the Try, so a failed CREATE is not followed by a DROP for a
    ''' table that does not exist. After it exists, the Finally drops it whatever the upload or
    ''' merge does.
    ''' </summary>
    Private Shared Function BulkMerge(ByVal atRecords() As xDebugLog, ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As Changes
        CreateMergeSourceTempTable(scConnection, stTransaction)
        Dim tdChanges As Changes
        Try
            UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)
            Using scMerge = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
                tdChanges = ProcessMerge(atRecords, scMerge, scConnection, stTransaction)
            End Using
        Finally
            ' #Source is a session temp table, so leaving it behind would make the next CREATE on
            ' this connection fail.
            DropSourceTempTable(scConnection, stTransaction)
        End Try

        ' Reached only when the merge succeeded. An exception skips this loop, so every record
        ' keeps its flags.
        For Each trRecord In atRecords
            trRecord.m_blnIsNew = False
            trRecord.m_blnIsDirty = False
        Next

        Return tdChanges
    End Function

    ''' <summary>
    ''' Same create, fill, execute and drop order as BulkMerge, but the temp table holds only the
    ''' key column and the command is a joined DELETE.
    ''' </summary>
    Private Shared Function BulkDelete(ByVal atRecords() As xDebugLog, ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As Integer
        CreateDeleteSourceTempTable(scConnection, stTransaction)
        Try
            Dim tblChanged = CreateBulkDeleteTable()
            Try
                For Each trRecord In atRecords
                    Dim drRow = tblChanged.NewRow
                    trRecord.SetRowDelete(drRow)
                    tblChanged.Rows.Add(drRow)
                Next

                ' Passing the transaction makes the bulk copy join it, so rolling back the
                ' caller's transaction also removes the uploaded keys. That matters when #Source
                ' is used inside it.
                Using sbcMerge As New SqlClient.SqlBulkCopy(scConnection, SqlClient.SqlBulkCopyOptions.Default, stTransaction)
                    sbcMerge.DestinationTableName = "#Source"

                    ' Columns are mapped by name rather than by position, so #Source's column
                    ' order does not have to match the DataTable.
                    For Each drColumn As DataColumn In tblChanged.Columns
                        sbcMerge.ColumnMappings.Add(New SqlClient.SqlBulkCopyColumnMapping(drColumn.ColumnName, drColumn.ColumnName))
                    Next

                    sbcMerge.WriteToServer(tblChanged)
                End Using
            Finally
                tblChanged?.Dispose()
            End Try

            Using scMerge = CreateBulkDelete(scConnection, stTransaction)
                ' ExecuteNonQuery returns the rows deleted by the join. The Finally still drops
                ' #Source after this Return.
                Return scMerge.ExecuteNonQuery
            End Using
        Finally
            DropSourceTempTable(scConnection, stTransaction)
        End Try
    End Function

    ''' <summary>
    ''' Reads the result set that CreateBulkMerge ends with: one row per action taken, with the
    ''' action name in column 0.
    ''' </summary>
    Private Shared Function ProcessMerge(ByVal atRecords() As xDebugLog, ByVal scMerge As SqlClient.SqlCommand, ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As Changes
        Using srMerge = scMerge.ExecuteReader
            Try
                Dim intInserted As Integer
                Dim intUpdated As Integer
                Dim intDeleted As Integer

                While srMerge.Read
                    ' MERGE reports $action as INSERT, UPDATE or DELETE. Lower-casing the text
                    ' lets the cases match those values, and any other value is ignored.
                    Select Case CStr(srMerge(0)).ToLower
                        Case "insert"
                            intInserted += 1

                        Case "update"
                            intUpdated += 1

                        Case "delete"
                            intDeleted += 1
                    End Select
                End While

                ' For example, output rows INSERT, INSERT, UPDATE give Changes(2, 1, 0) with a
                ' Total of 3.
                Return New Changes(intInserted, intUpdated, intDeleted)
            Finally
                srMerge.Close()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Builds an in-memory table with one row per record and streams it into #Source in one bulk
    ''' copy. The DataTable is disposed when the Using block ends.
    ''' </summary>
    Private Shared Sub UploadMergeRecordsToTemp(ByVal atRecords() As xDebugLog, ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction)
        Using tblChanged = CreateBulkMergeTable()
            For Each trRecord In atRecords
                Dim drRow = tblChanged.NewRow
                trRecord.SetRowMerge(drRow)
                tblChanged.Rows.Add(drRow)
            Next

            Using sbcMerge As New SqlClient.SqlBulkCopy(scConnection, SqlClient.SqlBulkCopyOptions.Default, stTransaction)
                sbcMerge.DestinationTableName = "#Source"
                ' Unlike the bulk delete path, this copy sets a timeout; without it, SqlBulkCopy
                ' uses its own default.
                sbcMerge.BulkCopyTimeout = SQLTIMEOUT

                For Each drColumn As DataColumn In tblChanged.Columns
                    ' __RecordIndex__ has no source column, so mapping by name leaves it to the
                    ' identity column.
                    sbcMerge.ColumnMappings.Add(New SqlClient.SqlBulkCopyColumnMapping(drColumn.ColumnName, drColumn.ColumnName))
                Next

                sbcMerge.WriteToServer(tblChanged)
            End Using
        End Using
    End Sub

    Protected Shared Sub CreateMergeSourceTempTable(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction)
        ' __RecordIndex__ numbers uploaded rows 0, 1, 2 and so on in upload order, and the MERGE's
        ' OUTPUT clause returns it with each action. String columns are NVARCHAR(MAX) so no value
        ' is truncated on upload.
        Const MERGESOURCECREATE = "CREATE TABLE [#Source] ([DebugLogID] UNIQUEIDENTIFIER, [DebugLogDate] DATETIME, [DebugLogForm] NVARCHAR(MAX), [DebugLogFunction] NVARCHAR(MAX), [DebugLogErrorMessage] NVARCHAR(MAX), [DebugLogMachineName] NVARCHAR(MAX), [__RecordIndex__] BIGINT IDENTITY(0, 1))"
        Using scCreate As New SqlClient.SqlCommand(MERGESOURCECREATE, scConnection, stTransaction)
            scCreate.CommandTimeout = SQLTIMEOUT
            scCreate.ExecuteNonQuery()
        End Using
    End Sub

    Protected Shared Sub CreateDeleteSourceTempTable(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction)
        ' Holds only keys, which the bulk delete joins against.
        Const DELETESOURCECREATE = "CREATE TABLE [#Source] ([DebugLogID] UNIQUEIDENTIFIER)"
        Using scCreate As New SqlClient.SqlCommand(DELETESOURCECREATE, scConnection, stTransaction)
            scCreate.CommandTimeout = SQLTIMEOUT
            scCreate.ExecuteNonQuery()
        End Using
    End Sub

    Protected Shared Sub DropSourceTempTable(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction)
        ' Both the merge and delete paths name the temp table #Source, so one drop serves both.
        Const SOURCEDROP = "DROP TABLE [#Source]"
        Using scDrop As New SqlClient.SqlCommand(SOURCEDROP, scConnection, stTransaction)
            scDrop.CommandTimeout = SQLTIMEOUT
            scDrop.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Column order defines the indexes SetRowMerge writes, and column names must match #Source for
    ''' the name-based mapping.
    ''' </summary>
    Private Shared Function CreateBulkMergeTable() As DataTable
        Dim tblMerge As New DataTable("xDebugLog")
        With tblMerge.Columns
            .Add("DebugLogID", GetType(Guid))
            .Add("DebugLogDate", GetType(Date))
            .Add("DebugLogForm", GetType(String))
            .Add("DebugLogFunction", GetType(String))
            .Add("DebugLogErrorMessage", GetType(String))
            .Add("DebugLogMachineName", GetType(String))
        End With
        Return tblMerge
    End Function

    ''' <summary>
    ''' The single column lines up with SetRowDelete's index 0 and the DebugLogID column of #Source.
    ''' </summary>
    Private Shared Function CreateBulkDeleteTable() As DataTable
        Dim tblDelete As New DataTable("xDebugLog")
        tblDelete.Columns.Add("DebugLogID", GetType(Guid))
        Return tblDelete
    End Function

    ''' <summary>
    ''' Builds at most one object from the first row; Nothing means the query returned no rows.
    ''' </summary>
    Protected Shared Function LoadFromCommand(ByVal scCommand As SqlClient.SqlCommand) As xDebugLog
        Dim trRecord As xDebugLog = Nothing

        Using srReader = scCommand.ExecuteReader()
            Try
                If srReader.Read() = True Then
                    trRecord = New xDebugLog(srReader)
                End If
            Finally

                ' Closes the reader even if the constructor throws, so the connection can run its
                ' next command.
                srReader.Close()
            End Try
        End Using

        Return trRecord
    End Function

    ''' <summary>
    ''' Reads every row in the order the query returns them. A query with no rows yields an empty
    ''' list, never Nothing.
    ''' </summary>
    Protected Shared Function LoadFromCommandList(ByVal scCommand As SqlClient.SqlCommand) As List(Of xDebugLog)
        Dim trRecord As xDebugLog
        Dim lstRecords As New List(Of xDebugLog)
        Using srReader = scCommand.ExecuteReader()
            Try
                While srReader.Read = True
                    trRecord = New xDebugLog(srReader)
                    lstRecords.Add(trRecord)
                End While

            Finally
                srReader.Close()
            End Try
        End Using
        Return lstRecords
    End Function

    ''' <summary>
    ''' Column positions of the SELECT in CreateSelect, read by the reader constructor. Reordering
    ''' the SELECT columns requires the same change here. The private constructor prevents
    ''' instances.
    ''' </summary>
    Protected NotInheritable Class Ordinals
        Public Const DebugLogID As Integer = 0
        Public Const DebugLogDate As Integer = 1
        Public Const DebugLogForm As Integer = 2
        Public Const DebugLogFunction As Integer = 3
        Public Const DebugLogErrorMessage As Integer = 4
        Public Const DebugLogMachineName As Integer = 5
        Private Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' Result of a bulk merge: counts of rows inserted, updated and deleted, plus their sum.
    ''' </summary>
    Public Structure Changes
        Public Total As Integer
        Public Inserted As Integer
        Public Updated As Integer
        Public Deleted As Integer
        Public Sub New(ByVal intInserted As Integer, ByVal intUpdated As Integer, intDeleted As Integer)
            ' Total is computed once here; changing a count field later does not update it.
            Total = intInserted + intUpdated + intDeleted
            Inserted = intInserted
            Updated = intUpdated
            Deleted = intDeleted
        End Sub
    End Structure

    ''' <summary>
    ''' Used so callers can supply typed parameters alongside the filter clauses they pass to
    ''' CreateSelect.
    ''' </summary>
    Protected Shared Function CreateParam(ByVal strName As String, ByVal sdtType As SqlDbType, ByVal objValue As Object) As SqlClient.SqlParameter
        Return New SqlClient.SqlParameter(strName, sdtType) With {.Value = objValue}
    End Function

    ''' <summary>
    ''' Clauses are inserted as SQL text and values bind through aspParams, so a clause should name
    ''' its parameters rather than embed values. The caller owns the returned command and must
    ''' dispose it.
    ''' </summary>
    Protected Shared Function CreateSelect(ByVal astrWhere As String(), ByVal aspParams As SqlClient.SqlParameter(), ByVal astrSort As String(),
     ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand
        Const SQLSELECT = "SELECT [DebugLogID], [DebugLogDate], [DebugLogForm], [DebugLogFunction], [DebugLogErrorMessage], [DebugLogMachineName]" & vbCrLf &
            "FROM [xDebugLog]"

        Dim strSelect As String = SQLSELECT
        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
            ' Each clause is parenthesised and ANDed: {"A = 1", "B = 2"} gives WHERE (A = 1) on
            ' one line and AND (B = 2) on the next.
            strSelect &= vbCrLf & "WHERE (" & Join(astrWhere, ")" & vbCrLf & "AND (") & ")"
        End If
        If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then
            ' Sort terms are joined with commas, so {"[DebugLogDate] DESC", "[DebugLogForm]"}
            ' gives ORDER BY [DebugLogDate] DESC, [DebugLogForm].
            strSelect &= vbCrLf & "ORDER BY " & Join(astrSort, ", ")
        End If

        Dim scSelect As New SqlClient.SqlCommand(strSelect, scConnection, stTransaction)
        scSelect.CommandTimeout = SQLTIMEOUT
        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then
            scSelect.Parameters.AddRange(aspParams)
        End If
        Return scSelect
    End Function

    ''' <summary>
    ''' Parameters are declared without values or sizes; SetParamsInsert fills the values by index
    ''' before execution.
    ''' </summary>
    Private Shared Function CreateInsert(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand
        Const SQLINSERT = "INSERT INTO [xDebugLog] ([DebugLogID], [DebugLogDate], [DebugLogForm], [DebugLogFunction], [DebugLogErrorMessage], [DebugLogMachineName])" & vbCrLf &
            "VALUES (@DebugLogID, @DebugLogDate, @DebugLogForm, @DebugLogFunction, @DebugLogErrorMessage, @DebugLogMachineName)"
        Dim scInsert As New SqlClient.SqlCommand(SQLINSERT, scConnection, stTransaction) With {
         .CommandTimeout = SQLTIMEOUT}
        With scInsert.Parameters
            .Add("@DebugLogID", SqlDbType.UniqueIdentifier)
            .Add("@DebugLogDate", SqlDbType.DateTime)
            .Add("@DebugLogForm", SqlDbType.NVarChar)
            .Add("@DebugLogFunction", SqlDbType.NVarChar)
            .Add("@DebugLogErrorMessage", SqlDbType.NVarChar)
            .Add("@DebugLogMachineName", SqlDbType.NVarChar)
        End With
        Return scInsert
    End Function

    ''' <summary>
    ''' Rewrites every non-key column of the row whose ID matches, whether or not that column
    ''' changed.
    ''' </summary>
    Private Shared Function CreateUpdate(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand
        Const SQLUPDATE = "UPDATE [xDebugLog]" & vbCrLf &
            "SET [DebugLogDate] = @DebugLogDate, [DebugLogForm] = @DebugLogForm, [DebugLogFunction] = @DebugLogFunction, [DebugLogErrorMessage] = @DebugLogErrorMessage, [DebugLogMachineName] = @DebugLogMachineName" & vbCrLf &
            "WHERE ([DebugLogID] = @DebugLogID)"
        Dim scUpdate As New SqlClient.SqlCommand(SQLUPDATE, scConnection, stTransaction) With {
         .CommandTimeout = SQLTIMEOUT}
        With scUpdate.Parameters
            .Add("@DebugLogID", SqlDbType.UniqueIdentifier)
            .Add("@DebugLogDate", SqlDbType.DateTime)
            .Add("@DebugLogForm", SqlDbType.NVarChar)
            .Add("@DebugLogFunction", SqlDbType.NVarChar)
            .Add("@DebugLogErrorMessage", SqlDbType.NVarChar)
            .Add("@DebugLogMachineName", SqlDbType.NVarChar)
        End With
        Return scUpdate
    End Function

    ''' <summary>
    ''' Declares only the key parameter, which SetParamsDelete fills at index 0.
    ''' </summary>
    Private Shared Function CreateDelete(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand
        Const SQLDELETE = "DELETE FROM [xDebugLog]" & vbCrLf &
            "WHERE [DebugLogID] = @DebugLogID"
        Dim scDelete As New SqlClient.SqlCommand(SQLDELETE, scConnection, stTransaction) With {
         .CommandTimeout = SQLTIMEOUT}
        scDelete.Parameters.Add("@DebugLogID", SqlDbType.UniqueIdentifier)
        Return scDelete
    End Function

    ''' <summary>
    ''' Builds one batch that merges #Source into xDebugLog, captures each action into a table
    ''' variable, and selects it back so ProcessMerge can count the actions.
    ''' </summary>
    Private Shared Function CreateBulkMerge(ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal astrPartitionFields() As String, ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand
        ' The table variable gathers the OUTPUT rows so the final SELECT can return them as a
        ' normal result set.
        Dim strMerge = "DECLARE @Output TABLE([__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbCrLf &
            "MERGE INTO [xDebugLog] AS d" & vbCrLf &
            "USING [#Source] AS s" & vbCrLf &
            "ON (d.[DebugLogID] = s.[DebugLogID])" & vbCrLf

        ' Partition fields narrow the match by extra equal columns: for {"A"} the ON clause gains
        ' AND (d.[A] = s.[A]).
        If astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0 Then
            strMerge &= "AND (" & Join((From strField In astrPartitionFields
             Select "d.[" & strField & "] = s.[" & strField & "]").ToArray, ") AND (") & ")" & vbCrLf
        End If

        If blnInsert = True Then
            ' A #Source row with no matching ID in the table becomes a new row carrying all six
            ' values.
            strMerge &= "WHEN NOT MATCHED BY TARGET" & vbCrLf
            strMerge &= "    THEN INSERT ([DebugLogID], [DebugLogDate], [DebugLogForm], [DebugLogFunction], [DebugLogErrorMessage], [DebugLogMachineName])" & vbCrLf
            strMerge &= "    VALUES (s.[DebugLogID], s.[DebugLogDate], s.[DebugLogForm], s.[DebugLogFunction], s.[DebugLogErrorMessage], s.[DebugLogMachineName])" & vbCrLf
        End If

        If blnDelete = True Then
            If astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0 Then
                strMerge &= "WHEN NOT MATCHED BY SOURCE AND (" & Join((From strField In astrPartitionFields
                 Select "d.[" & strField & "] = @" & strField).ToArray, ") AND (") & ")" & vbCrLf
            Else
                ' Without partition fields, every table row whose ID is absent from #Source is
                ' removed.
                strMerge &= "WHEN NOT MATCHED BY SOURCE" & vbCrLf
            End If

            strMerge &= "    THEN DELETE" & vbCrLf
        End If

        If blnUpdate = True Then
            ' Each column is compared null-safely: a pair counts as equal when both values are
            ' NULL, or both are non-NULL and equal. Otherwise the row is updated. For example,
            ' NULL against 'x' fails both tests, so the row updates, while NULL against NULL does
            ' not. COLLATE DATABASE_DEFAULT avoids a collation conflict between the table and the
            ' temp table.
            strMerge &= "WHEN MATCHED AND ((NOT ((d.[DebugLogDate] IS NOT NULL AND s.[DebugLogDate] IS NOT NULL AND d.[DebugLogDate] = s.[DebugLogDate]) OR (d.[DebugLogDate] IS NULL AND s.[DebugLogDate] IS NULL))) OR (NOT ((d.[DebugLogForm] IS NOT NULL AND s.[DebugLogForm] IS NOT NULL AND d.[DebugLogForm] COLLATE DATABASE_DEFAULT = s.[DebugLogForm] COLLATE DATABASE_DEFAULT) OR (d.[DebugLogForm] IS NULL AND s.[DebugLogForm] IS NULL))) OR (NOT ((d.[DebugLogFunction] IS NOT NULL AND s.[DebugLogFunction] IS NOT NULL AND d.[DebugLogFunction] COLLATE DATABASE_DEFAULT = s.[DebugLogFunction] COLLATE DATABASE_DEFAULT) OR (d.[DebugLogFunction] IS NULL AND s.[DebugLogFunction] IS NULL))) OR (NOT ((d.[DebugLogErrorMessage] IS NOT NULL AND s.[DebugLogErrorMessage] IS NOT NULL AND d.[DebugLogErrorMessage] COLLATE DATABASE_DEFAULT = s.[DebugLogErrorMessage] COLLATE DATABASE_DEFAULT) OR (d.[DebugLogErrorMessage] IS NULL AND s.[DebugLogErrorMessage] IS NULL))) OR (NOT ((d.[DebugLogMachineName] IS NOT NULL AND s.[DebugLogMachineName] IS NOT NULL AND d.[DebugLogMachineName] COLLATE DATABASE_DEFAULT = s.[DebugLogMachineName] COLLATE DATABASE_DEFAULT) OR (d.[DebugLogMachineName] IS NULL AND s.[DebugLogMachineName] IS NULL))))" & vbCrLf
            ' Updates are applied only to rows that passed the difference test, so identical rows
            ' produce no UPDATE action and are not counted.
            strMerge &= "    THEN UPDATE SET d.[DebugLogDate] = s.[DebugLogDate], d.[DebugLogForm] = s.[DebugLogForm], d.[DebugLogFunction] = s.[DebugLogFunction], d.[DebugLogErrorMessage] = s.[DebugLogErrorMessage], d.[DebugLogMachineName] = s.[DebugLogMachineName]" & vbCrLf
        End If

        ' For deleted rows there is no source row, so their __RecordIndex__ is NULL; only the
        ' action text is used for counting.
        strMerge &= "OUTPUT $action, s.[__RecordIndex__] INTO @Output;" & vbCrLf
        strMerge &= "SELECT * FROM @Output"

        Return New SqlClient.SqlCommand(strMerge, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
    End Function

    ''' <summary>
    ''' Removes every table row whose ID appears in #Source; IDs with no table row are ignored.
    ''' </summary>
    Private Shared Function CreateBulkDelete(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand
        Const SQLBULKDELETE = "DELETE d" & vbCrLf &
            "FROM [xDebugLog] d" & vbCrLf &
            "INNER JOIN [#Source] s ON d.[DebugLogID] = s.[DebugLogID]"
        Return New SqlClient.SqlCommand(SQLBULKDELETE, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
    End Function


    ''' <summary>
    ''' Async twin of LoadAll; the command is disposed after the list is fully read.
    ''' </summary>
    Public Shared Async Function LoadAllAsync(ByVal scConnection As SqlClient.SqlConnection, Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of List(Of xDebugLog))
        Using scCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandListAsync(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' Async twin of LoadByID; completes with Nothing when no row has that ID.
    ''' </summary>
    Public Shared Async Function LoadByIDAsync(ByVal gDebugLogID As Guid, ByVal scConnection As SqlClient.SqlConnection, Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of xDebugLog)
        Using scCommand = CreateSelect({"[DebugLogID] = @DebugLogID"},
         {CreateParam("@DebugLogID", SqlDbType.UniqueIdentifier, gDebugLogID)},
         Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandAsync(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' Same branching as Save. The flags are cleared only after the awaited command completes
    ''' without error.
    ''' </summary>
    Public Async Function SaveAsync(ByVal scConnection As SqlClient.SqlConnection, Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing) As Task
        If m_blnIsNew = True Then
            Using scCommand = CreateInsert(scConnection, stTransaction)
                SetParamsInsert(scCommand)
                Await scCommand.ExecuteNonQueryAsync()

                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        ElseIf m_blnIsDirty = True Then
            Using scCommand = CreateUpdate(scConnection, stTransaction)
                SetParamsUpdate(scCommand)
                Await scCommand.ExecuteNonQueryAsync()

                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        End If
    End Function

    ''' <summary>
    ''' Same rule as Delete: records never inserted cause no command.
    ''' </summary>
    Public Async Function DeleteAsync(ByVal scConnection As SqlClient.SqlConnection, Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing) As Task
        If m_blnIsNew = False Then
            Using scCommand = CreateDelete(scConnection, stTransaction)
                SetParamsDelete(scCommand)
                Await scCommand.ExecuteNonQueryAsync()
            End Using
        End If
    End Function

    ''' <summary>
    ''' Same filter as the synchronous Save, so only new or dirty records are merged, with delete
    ''' disabled.
    ''' </summary>
    Public Shared Async Function SaveAsync(ByVal lstRecords As List(Of xDebugLog), ByVal scConnection As SqlClient.SqlConnection, Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of Changes)
        Dim lstChanged As New LinkedList(Of xDebugLog)
        For Each trRecord In lstRecords
            If trRecord.m_blnIsNew = True OrElse trRecord.m_blnIsDirty = True Then
                lstChanged.AddLast(trRecord)
            End If
        Next
        Return Await BulkMergeAsync(lstChanged.ToArray, True, True, False, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Deletes table rows missing from the list, exactly as Sync does.
    ''' </summary>
    Public Shared Async Function SyncAsync(ByVal lstRecords As List(Of xDebugLog), ByVal scConnection As SqlClient.SqlConnection, Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of Changes)
        Return Await BulkMergeAsync(lstRecords.ToArray, True, True, True, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Completes with the number of table rows removed by the joined DELETE.
    ''' </summary>
    Public Shared Async Function DeleteAsync(ByVal lstRecords As List(Of xDebugLog), ByVal scConnection As SqlClient.SqlConnection, Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of Integer)
        Return Await BulkDeleteAsync(lstRecords.ToArray, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Only the table creation and merge are awaited. The upload and the drop in the Finally run
    ''' synchronously on the same connection, and the order of steps matches BulkMerge.
    ''' </summary>
    Private Shared Async Function BulkMergeAsync(ByVal atRecords() As xDebugLog, ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As Task(Of Changes)
        Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)
        Dim tdChanges As Changes
        Try
            UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)
            Using scMerge = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
                tdChanges = Await ProcessMergeAsync(atRecords, scMerge, scConnection, stTransaction)
            End Using
        Finally
            DropSourceTempTable(scConnection, stTransaction)
        End Try

        ' As in BulkMerge, flags are reset only after the merge and drop both succeed.
        For Each trRecord In atRecords
            trRecord.m_blnIsNew = False
            trRecord.m_blnIsDirty = False
        Next

        Return tdChanges
    End Function

    ''' <summary>
    ''' Same steps as BulkDelete: the keys are copied synchronously and the DELETE is awaited.
    ''' </summary>
    Private Shared Async Function BulkDeleteAsync(ByVal atRecords() As xDebugLog, ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As Task(Of Integer)
        Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)
        Try
            Dim tblChanged = CreateBulkDeleteTable()
            Try
                For Each trRecord In atRecords
                    Dim drRow = tblChanged.NewRow
                    trRecord.SetRowDelete(drRow)
                    tblChanged.Rows.Add(drRow)
                Next

                Using sbcMerge As New SqlClient.SqlBulkCopy(scConnection, SqlClient.SqlBulkCopyOptions.Default, stTransaction)
                    sbcMerge.DestinationTableName = "#Source"

                    For Each drColumn As DataColumn In tblChanged.Columns
                        sbcMerge.ColumnMappings.Add(New SqlClient.SqlBulkCopyColumnMapping(drColumn.ColumnName, drColumn.ColumnName))
                    Next

                    sbcMerge.WriteToServer(tblChanged)
                End Using
            Finally
                tblChanged?.Dispose()
            End Try

            Using scMerge = CreateBulkDelete(scConnection, stTransaction)
                ' The awaited count is returned after the Finally drops #Source.
                Return Await scMerge.ExecuteNonQueryAsync
            End Using
        Finally
            DropSourceTempTable(scConnection, stTransaction)
        End Try
    End Function

    ''' <summary>
    ''' Counts actions like ProcessMerge, but reads rows asynchronously.
    ''' </summary>
    Private Shared Async Function ProcessMergeAsync(ByVal atRecords() As xDebugLog, ByVal scMerge As SqlClient.SqlCommand, ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As Task(Of Changes)
        Using srMerge = Await scMerge.ExecuteReaderAsync()
            Try
                Dim intInserted As Integer
                Dim intUpdated As Integer
                Dim intDeleted As Integer

                While Await srMerge.ReadAsync()
                    Select Case CStr(srMerge(0)).ToLower
                        Case "insert"
                            intInserted += 1

                        Case "update"
                            intUpdated += 1

                        Case "delete"
                            intDeleted += 1
                    End Select
                End While

                ' Total in the returned Changes equals the number of action rows recognised.
                Return New Changes(intInserted, intUpdated, intDeleted)
            Finally
                srMerge.Close()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Same table definition as CreateMergeSourceTempTable, so both bulk merge paths upload into
    ''' identical columns.
    ''' </summary>
    Protected Shared Async Function CreateMergeSourceTempTableAsync(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As Task
        Const MERGESOURCECREATE = "CREATE TABLE [#Source] ([DebugLogID] UNIQUEIDENTIFIER, [DebugLogDate] DATETIME, [DebugLogForm] NVARCHAR(MAX), [DebugLogFunction] NVARCHAR(MAX), [DebugLogErrorMessage] NVARCHAR(MAX), [DebugLogMachineName] NVARCHAR(MAX), [__RecordIndex__] BIGINT IDENTITY(0, 1))"
        Using scCreate As New SqlClient.SqlCommand(MERGESOURCECREATE, scConnection, stTransaction)
            scCreate.CommandTimeout = SQLTIMEOUT
            Await scCreate.ExecuteNonQueryAsync()
        End Using
    End Function

    ''' <summary>
    ''' Creates the key-only table used by BulkDeleteAsync.
    ''' </summary>
    Protected Shared Async Function CreateDeleteSourceTempTableAsync(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As Task
        Const DELETESOURCECREATE = "CREATE TABLE [#Source] ([DebugLogID] UNIQUEIDENTIFIER)"
        Using scCreate As New SqlClient.SqlCommand(DELETESOURCECREATE, scConnection, stTransaction)
            scCreate.CommandTimeout = SQLTIMEOUT
            Await scCreate.ExecuteNonQueryAsync()
        End Using
    End Function

    ''' <summary>
    ''' Same statement as DropSourceTempTable, executed with an awaited call.
    ''' </summary>
    Protected Shared Async Function DropSourceTempTableAsync(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As Task
        Const SOURCEDROP = "DROP TABLE [#Source]"
        Using scDrop As New SqlClient.SqlCommand(SOURCEDROP, scConnection, stTransaction)
            scDrop.CommandTimeout = SQLTIMEOUT
            Await scDrop.ExecuteNonQueryAsync()
        End Using
    End Function

    ''' <summary>
    ''' Returns Nothing when the query has no rows; extra rows are ignored.
    ''' </summary>
    Protected Shared Async Function LoadFromCommandAsync(ByVal scCommand As SqlClient.SqlCommand) As Task(Of xDebugLog)
        Dim trRecord As xDebugLog = Nothing

        Using srReader = Await scCommand.ExecuteReaderAsync()
            Try
                If Await srReader.ReadAsync() = True Then
                    trRecord = New xDebugLog(srReader)
                End If
            Finally

                srReader.Close()
            End Try
        End Using

        Return trRecord
    End Function

    ''' <summary>
    ''' Builds one object per row. The Finally closes the reader even if a row fails to convert, and
    ''' an empty result gives an empty list.
    ''' </summary>
    Protected Shared Async Function LoadFromCommandListAsync(ByVal scCommand As SqlClient.SqlCommand) As Task(Of List(Of xDebugLog))
        Dim trRecord As xDebugLog
        Dim lstRecords As New List(Of xDebugLog)

        Using srReader = Await scCommand.ExecuteReaderAsync()
            Try
                While Await srReader.ReadAsync() = True
                    trRecord = New xDebugLog(srReader)
                    lstRecords.Add(trRecord)
                End While

            Finally
                srReader.Close()
            End Try
        End Using

        Return lstRecords
    End Function

End Class
