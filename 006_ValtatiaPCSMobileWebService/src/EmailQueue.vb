' Maps rows of the EmailQueue SQL table to objects and writes them back, either one row at a time
' with parameterized INSERT, UPDATE and DELETE, or in bulk by copying records into a #Source temp
' table and running a MERGE or a joined DELETE. Each instance tracks two flags, new and dirty:
' property setters set dirty and raise PropertyChanged, Save uses the flags to choose insert,
' update or nothing, and the bulk paths clear them after success. Rows are read back through
' CreateSelect and a reader constructor that reads by fixed ordinal. The SELECT column order,
' Ordinals, the parameter indexes and the DataTable column positions must therefore stay aligned.
' The bulk paths create, fill and drop the fixed-name #Source table on the caller's connection and
' transaction, so two bulk operations cannot overlap on one connection. Each synchronous entry
' point has an Async twin that follows the same steps.
Imports System
Imports System.ComponentModel
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Threading.Tasks

Friend Class EmailQueue
    Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Used as both SqlCommand.CommandTimeout and SqlBulkCopy.BulkCopyTimeout, which ADO.NET
    ''' measures in seconds, so each command may run for up to 30000 seconds.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30000

    ''' <summary>
    ''' Counts of MERGE actions read back from the OUTPUT rows; for example 2 inserts, 1 update and
    ''' 0 deletes gives Total 3.
    ''' </summary>
    Public Structure Changes
        Public Total As Integer
        Public Inserted As Integer
        Public Updated As Integer
        Public Deleted As Integer

        ''' <summary>
        ''' Total is computed once here, so assigning the public fields afterwards does not keep it
        ''' in step.
        ''' </summary>
        Public Sub New(intInserted As Integer, intUpdated As Integer, intDeleted As Integer)
            Me.Total = intInserted + intUpdated + intDeleted
            Me.Inserted = intInserted
            Me.Updated = intUpdated
            Me.Deleted = intDeleted
        End Sub
    End Structure

    ''' <summary>
    ''' Zero-based column positions in the SELECT list built by CreateSelect; the reader constructor
    ''' reads by these, so reordering that SELECT means renumbering them.
    ''' </summary>
    Protected NotInheritable Class Ordinals
        Public Const EmailQueueID As Integer = 0
        Public Const EmailQueueFrom As Integer = 1
        Public Const EmailQueueTo As Integer = 2
        Public Const EmailQueueSubject As Integer = 3
        Public Const EmailQueueBody As Integer = 4
        Public Const EmailQueueSubmitedUtc As Integer = 5
        Public Const EmailQueueReadyToSend As Integer = 6
        Public Const EmailQueueSendTries As Integer = 7
        Public Const EmailQueueSentUtc As Integer = 8
        Public Const EmailQueueError As Integer = 9

        ''' <summary>
        ''' The private constructor keeps this holder of constants from being instantiated.
        ''' </summary>
        Private Sub New()
        End Sub
    End Class

    Private m_gEmailQueueID As Guid
    Public Property EmailQueueID As Guid
        Get
            Return m_gEmailQueueID
        End Get

        Set(value As Guid)
            ' Unlike the other setters, this one does not set the dirty flag, so changing only the
            ' key does not make Save issue an UPDATE.
            If (Not Object.Equals(m_gEmailQueueID, value)) Then
                m_gEmailQueueID = value
                RaisePropertyChanged("EmailQueueID")
            End If
        End Set
    End Property

    Private m_strEmailQueueFrom As String
    Public Property EmailQueueFrom As String
        Get
            Return m_strEmailQueueFrom
        End Get

        Set(value As String)
            ' Object.Equals compares strings by value and treats two Nothings as equal, so
            ' assigning an unchanged value neither marks the row dirty nor raises PropertyChanged.
            If (Not Object.Equals(m_strEmailQueueFrom, value)) Then
                m_strEmailQueueFrom = value
                m_blnIsDirty = True
                RaisePropertyChanged("EmailQueueFrom")
            End If
        End Set
    End Property

    Private m_strEmailQueueTo As String
    Public Property EmailQueueTo As String
        Get
            Return m_strEmailQueueTo
        End Get

        Set(value As String)
            If (Not Object.Equals(m_strEmailQueueTo, value)) Then
                m_strEmailQueueTo = value
                m_blnIsDirty = True
                RaisePropertyChanged("EmailQueueTo")
            End If
        End Set
    End Property

    Private m_strEmailQueueSubject As String
    Public Property EmailQueueSubject As String
        Get
            Return m_strEmailQueueSubject
        End Get

        Set(value As String)
            If (Not Object.Equals(m_strEmailQueueSubject, value)) Then
                m_strEmailQueueSubject = value
                m_blnIsDirty = True
                RaisePropertyChanged("EmailQueueSubject")
            End If
        End Set
    End Property

    Private m_strEmailQueueBody As String
    Public Property EmailQueueBody As String
        Get
            Return m_strEmailQueueBody
        End Get

        Set(value As String)
            If (Not Object.Equals(m_strEmailQueueBody, value)) Then
                m_strEmailQueueBody = value
                m_blnIsDirty = True
                RaisePropertyChanged("EmailQueueBody")
            End If
        End Set
    End Property

    Private m_dEmailQueueSubmitedUtc As Date
    Public Property EmailQueueSubmitedUtc As Date
        Get
            Return m_dEmailQueueSubmitedUtc
        End Get

        Set(value As Date)
            ' Date is a value type, so Object.Equals boxes both sides and compares the dates by
            ' value.
            If (Not Object.Equals(m_dEmailQueueSubmitedUtc, value)) Then
                m_dEmailQueueSubmitedUtc = value
                m_blnIsDirty = True
                RaisePropertyChanged("EmailQueueSubmitedUtc")
            End If
        End Set
    End Property

    Private m_blnEmailQueueReadyToSend As Boolean
    Public Property EmailQueueReadyToSend As Boolean
        Get
            Return m_blnEmailQueueReadyToSend
        End Get

        Set(value As Boolean)
            If (Not Object.Equals(m_blnEmailQueueReadyToSend, value)) Then
                m_blnEmailQueueReadyToSend = value
                m_blnIsDirty = True
                RaisePropertyChanged("EmailQueueReadyToSend")
            End If
        End Set
    End Property

    Private m_intEmailQueueSendTries As Integer
    Public Property EmailQueueSendTries As Integer
        Get
            Return m_intEmailQueueSendTries
        End Get

        Set(value As Integer)
            If (Not Object.Equals(m_intEmailQueueSendTries, value)) Then
                m_intEmailQueueSendTries = value
                m_blnIsDirty = True
                RaisePropertyChanged("EmailQueueSendTries")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Nullable so that a SQL NULL can round-trip: Nothing is sent as DBNull by SetParamsInsert,
    ''' SetParamsUpdate and SetRowMerge, and the reader constructor maps NULL back to an empty
    ''' Date?.
    ''' </summary>
    Private m_dEmailQueueSentUtc As Date?
    Public Property EmailQueueSentUtc As Date?
        Get
            Return m_dEmailQueueSentUtc
        End Get

        Set(value As Date?)
            If (Not Object.Equals(m_dEmailQueueSentUtc, value)) Then
                m_dEmailQueueSentUtc = value
                m_blnIsDirty = True
                RaisePropertyChanged("EmailQueueSentUtc")
            End If
        End Set
    End Property

    Private m_strEmailQueueError As String
    Public Property EmailQueueError As String
        Get
            Return m_strEmailQueueError
        End Get

        Set(value As String)
            If (Not Object.Equals(m_strEmailQueueError, value)) Then
                m_strEmailQueueError = value
                m_blnIsDirty = True
                RaisePropertyChanged("EmailQueueError")
            End If
        End Set
    End Property

    ' True if this row is not yet persisted
    Private m_blnIsNew As Boolean

    ' True if this row has unpersisted changes
    Private m_blnIsDirty As Boolean

    ''' <summary>
    ''' The key is generated on the client, so it is known before any insert and can be used to
    ''' match the row in a later MERGE.
    ''' </summary>
    Public Sub New()
        m_gEmailQueueID = Guid.NewGuid()

        ' Will have to be saved
        m_blnIsNew = True
    End Sub

    ''' <summary>
    ''' Both flags stay False here, so a freshly loaded record is skipped by Save and by the bulk
    ''' Save filter until a property setter marks it dirty.
    ''' </summary>
    Protected Sub New(drReader As SqlDataReader)
        m_gEmailQueueID = If(drReader(Ordinals.EmailQueueID), New Guid())
        ' These columns are read with a plain cast and no IsDBNull check, so they must be non-null
        ' in the table; a NULL would make the cast throw.
        m_strEmailQueueFrom = CType(drReader(Ordinals.EmailQueueFrom), String)
        m_strEmailQueueTo = CType(drReader(Ordinals.EmailQueueTo), String)
        m_strEmailQueueSubject = CType(drReader(Ordinals.EmailQueueSubject), String)
        m_strEmailQueueBody = CType(drReader(Ordinals.EmailQueueBody), String)
        m_dEmailQueueSubmitedUtc = CType(drReader(Ordinals.EmailQueueSubmitedUtc), Date)
        m_blnEmailQueueReadyToSend = CType(drReader(Ordinals.EmailQueueReadyToSend), Boolean)
        m_intEmailQueueSendTries = CType(drReader(Ordinals.EmailQueueSendTries), Integer)
        ' A NULL sent date becomes an empty Date? rather than throwing in the cast.
        m_dEmailQueueSentUtc = If(drReader.IsDBNull(Ordinals.EmailQueueSentUtc), New Date?(), CType(drReader(Ordinals.EmailQueueSentUtc), Date))
        ' A NULL error column is stored as Nothing, which SetParamsInsert and SetRowMerge turn
        ' back into DBNull.
        m_strEmailQueueError = CType(If(drReader.IsDBNull(Ordinals.EmailQueueError), Nothing, drReader(Ordinals.EmailQueueError)), String)
    End Sub

    Protected Sub RaisePropertyChanged(strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
    End Sub

    ''' <summary>
    ''' Parameter indexes follow the order in which CreateInsert adds them, so both methods must
    ''' change together.
    ''' </summary>
    Protected Sub SetParamsInsert(scCommand As SqlCommand)
        scCommand.Parameters(0).Value = m_gEmailQueueID
        scCommand.Parameters(1).Value = m_strEmailQueueFrom
        scCommand.Parameters(2).Value = m_strEmailQueueTo
        scCommand.Parameters(3).Value = m_strEmailQueueSubject
        scCommand.Parameters(4).Value = m_strEmailQueueBody
        scCommand.Parameters(5).Value = m_dEmailQueueSubmitedUtc
        scCommand.Parameters(6).Value = m_blnEmailQueueReadyToSend
        scCommand.Parameters(7).Value = m_intEmailQueueSendTries
        ' A missing date is sent as DBNull.Value so that the column receives SQL NULL; both
        ' branches of If become Object here.
        scCommand.Parameters(8).Value = If(m_dEmailQueueSentUtc.HasValue, m_dEmailQueueSentUtc.GetValueOrDefault(), DBNull.Value)
        ' If(x, y) yields DBNull.Value only when the error text is Nothing; an empty string is
        ' stored as an empty string.
        scCommand.Parameters(9).Value = If(m_strEmailQueueError, DBNull.Value)
    End Sub

    ''' <summary>
    ''' Same index layout as insert because CreateUpdate adds the key first even though the SQL uses
    ''' it last in the WHERE clause; SqlClient binds these parameters by name, not by position in
    ''' the text.
    ''' </summary>
    Protected Sub SetParamsUpdate(scCommand As SqlCommand)
        scCommand.Parameters(0).Value = m_gEmailQueueID
        scCommand.Parameters(1).Value = m_strEmailQueueFrom
        scCommand.Parameters(2).Value = m_strEmailQueueTo
        scCommand.Parameters(3).Value = m_strEmailQueueSubject
        scCommand.Parameters(4).Value = m_strEmailQueueBody
        scCommand.Parameters(5).Value = m_dEmailQueueSubmitedUtc
        scCommand.Parameters(6).Value = m_blnEmailQueueReadyToSend
        scCommand.Parameters(7).Value = m_intEmailQueueSendTries
        scCommand.Parameters(8).Value = If(m_dEmailQueueSentUtc.HasValue, m_dEmailQueueSentUtc.GetValueOrDefault(), DBNull.Value)
        scCommand.Parameters(9).Value = If(m_strEmailQueueError, DBNull.Value)
    End Sub

    Protected Sub SetParamsDelete(scCommand As SqlCommand)
        scCommand.Parameters(0).Value = m_gEmailQueueID
    End Sub

    ''' <summary>
    ''' Positions match the columns of CreateBulkMergeTable. __RecordIndex__ is not in the
    ''' DataTable; the server fills it from the identity column of #Source.
    ''' </summary>
    Protected Sub SetRowMerge(drRow As DataRow)
        drRow(0) = m_gEmailQueueID
        drRow(1) = m_strEmailQueueFrom
        drRow(2) = m_strEmailQueueTo
        drRow(3) = m_strEmailQueueSubject
        drRow(4) = m_strEmailQueueBody
        drRow(5) = m_dEmailQueueSubmitedUtc
        drRow(6) = m_blnEmailQueueReadyToSend
        drRow(7) = m_intEmailQueueSendTries
        drRow(8) = If(m_dEmailQueueSentUtc.HasValue, m_dEmailQueueSentUtc.GetValueOrDefault(), DBNull.Value)
        drRow(9) = If(m_strEmailQueueError, DBNull.Value)
    End Sub

    Protected Sub SetRowDelete(drRow As DataRow)
        drRow(0) = m_gEmailQueueID
    End Sub

    ''' <summary>
    ''' No WHERE and no ORDER BY, so every row is returned in whatever order the server produces.
    ''' </summary>
    Public Shared Function LoadAll(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As List(Of EmailQueue)
        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return LoadFromCommandList(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' Returns Nothing when no row has the key; only the first row is read.
    ''' </summary>
    Public Shared Function LoadByID(gEmailQueueID As Guid, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As EmailQueue
        Using scCommand As SqlCommand = CreateSelect({"[EmailQueueID] = @EmailQueueID"}, {CreateParam("@EmailQueueID", SqlDbType.UniqueIdentifier, gEmailQueueID)}, Nothing, scConnection, stTransaction)
            Return LoadFromCommand(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' A new record is inserted and an existing dirty record is updated; a clean existing record
    ''' causes no database call. The flags are cleared only after ExecuteNonQuery returns, so a
    ''' failed statement leaves them set and a retry repeats the same statement. They are not
    ''' restored if the surrounding transaction is later rolled back.
    ''' </summary>
    Public Sub Save(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)
        If (m_blnIsNew) Then
            Using scInsert As SqlCommand = CreateInsert(scConnection, stTransaction)
                SetParamsInsert(scInsert)
                scInsert.ExecuteNonQuery()
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        ElseIf (m_blnIsDirty) Then
            Using scUpdate As SqlCommand = CreateUpdate(scConnection, stTransaction)
                SetParamsUpdate(scUpdate)
                scUpdate.ExecuteNonQuery()
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        End If
    End Sub

    ''' <summary>
    ''' A record never saved is skipped without touching the database. The flags are left as they
    ''' are after the DELETE.
    ''' </summary>
    Public Sub Delete(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)
        If (Not m_blnIsNew) Then
            Using scDelete As SqlCommand = CreateDelete(scConnection, stTransaction)
                SetParamsDelete(scDelete)
                scDelete.ExecuteNonQuery()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Only new or dirty records are sent, and the merge runs with inserts and updates enabled and
    ''' deletes disabled, so rows not in the list are untouched. An empty or all-clean list still
    ''' creates and drops #Source and returns zero counts.
    ''' </summary>
    Public Shared Function Save(lstRecords As List(Of EmailQueue), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Changes
        Dim lstChanges As New LinkedList(Of EmailQueue)(), tChange As EmailQueue

        For Each tChange In lstRecords
            If (tChange.m_blnIsNew OrElse tChange.m_blnIsDirty) Then lstChanges.AddLast(tChange)
        Next

        Return BulkMerge(lstChanges.ToArray(), True, True, False, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Every record is sent and the merge runs with deletes enabled and no partition fields, so any
    ''' EmailQueue row whose ID is not in the list is deleted. For example, if the table holds A, B
    ''' and C and the list holds a changed A and a new D, the result is Changes(1, 1, 2) with Total
    ''' 4. An empty list deletes every row.
    ''' </summary>
    Public Shared Function Sync(lstRecords As List(Of EmailQueue), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Changes
        Return BulkMerge(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Returns the number of rows the joined DELETE removed; IDs not present in the table add
    ''' nothing to it, and the record flags are not changed.
    ''' </summary>
    Public Shared Function [Delete](lstRecords As List(Of EmailQueue), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Integer
        Return BulkDelete(lstRecords.ToArray(), scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Shared by Save and Sync, which differ only in the records passed and the delete switch.
    ''' </summary>
    Private Shared Function BulkMerge(atRecords() As EmailQueue, blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, scConnection As SqlConnection, stTransaction As SqlTransaction) As Changes
        Dim tRecord As EmailQueue, cChanges As Changes

        ' Created before the Try, so if creation fails there is no table to drop; once it exists,
        ' Finally drops it even when the upload or the merge throws.
        CreateMergeSourceTempTable(scConnection, stTransaction)
        Try
            UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)
            ' Passing Nothing for partition fields means the MERGE matches on EmailQueueID alone.
            Using scMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
                cChanges = ProcessMerge(atRecords, scMerge, scConnection, stTransaction)
            End Using
        Finally
            DropSourceTempTable(scConnection, stTransaction)
        End Try

        ' Runs only after the whole merge succeeded, and clears the flags of every record passed
        ' in, including ones the merge left unchanged because their values already matched.
        For Each tRecord In atRecords
            tRecord.m_blnIsNew = False
            tRecord.m_blnIsDirty = False
        Next

        Return cChanges
    End Function

    ''' <summary>
    ''' Follows the same create, upload, execute, drop order as BulkMerge, but #Source holds only
    ''' the key column.
    ''' </summary>
    Private Shared Function BulkDelete(atRecords() As EmailQueue, scConnection As SqlConnection, stTransaction As SqlTransaction) As Integer
        Dim drRow As DataRow

        CreateDeleteSourceTempTable(scConnection, stTransaction)
        Try
            Using dtRecords As DataTable = CreateBulkDeleteTable()
                For Each tRecord As EmailQueue In atRecords
                    drRow = dtRecords.NewRow()

                    tRecord.SetRowDelete(drRow)

                    dtRecords.Rows.Add(drRow)
                Next

                ' No BulkCopyTimeout is set here, so the SqlBulkCopy default applies, unlike the
                ' merge upload.
                Using bcCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                    bcCopy.DestinationTableName = "#Source"
                    For Each scColumn As DataColumn In dtRecords.Columns
                        ' Mapping by column name means the DataTable column order does not have to
                        ' match #Source.
                        bcCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(scColumn.ColumnName, scColumn.ColumnName))
                    Next
                    bcCopy.WriteToServer(dtRecords)
                End Using
            End Using

            Using scDelete As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
                ' The Return happens inside Try, so Finally drops #Source after the delete count
                ' has been obtained.
                Return scDelete.ExecuteNonQuery()
            End Using
        Finally
            DropSourceTempTable(scConnection, stTransaction)
        End Try
    End Function

    ''' <summary>
    ''' Reads the rows produced by the final SELECT of the merge batch, one row per action taken.
    ''' The first column holds $action, which SQL Server reports as INSERT, UPDATE or DELETE.
    ''' </summary>
    Private Shared Function ProcessMerge(atRecords() As EmailQueue, scMerge As SqlCommand, scConnection As SqlConnection, stTransaction As SqlTransaction) As Changes
        Dim intInserted As Integer, intUpdated As Integer, intDeleted As Integer

        Using drChanges As SqlDataReader = scMerge.ExecuteReader()
            Try
                While drChanges.Read()
                    ' ToLower normalizes the action text so that the uppercase values match these
                    ' cases; the second column, the record index, is ignored.
                    Select Case CType(drChanges(0), String).ToLower()
                        Case "insert"
                            intInserted += 1
                        Case "update"
                            intUpdated += 1
                        Case "delete"
                            intDeleted += 1
                    End Select
                End While
            Finally
                drChanges.Close()
            End Try
        End Using

        Return New Changes(intInserted, intUpdated, intDeleted)
    End Function

    ''' <summary>
    ''' Uploads one #Source row per record in array order; the server numbers __RecordIndex__ from 0
    ''' because the identity column starts at 0 and steps by 1, and Default options do not keep
    ''' client identity values.
    ''' </summary>
    Private Shared Sub UploadMergeRecordsToTemp(atRecords() As EmailQueue, scConnection As SqlConnection, stTransaction As SqlTransaction)
        Dim drRow As DataRow

        Using dtRecords As DataTable = CreateBulkMergeTable()
            For Each tRecord As EmailQueue In atRecords
                drRow = dtRecords.NewRow()

                tRecord.SetRowMerge(drRow)

                dtRecords.Rows.Add(drRow)
            Next

            Using bcCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                bcCopy.DestinationTableName = "#Source"
                ' Applies the same seconds-based timeout used for the commands.
                bcCopy.BulkCopyTimeout = SQLTIMEOUT
                For Each scColumn As DataColumn In dtRecords.Columns
                    bcCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(scColumn.ColumnName, scColumn.ColumnName))
                Next
                bcCopy.WriteToServer(dtRecords)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' A single # prefix makes this a local temp table, visible only to this connection's session
    ''' and kept until dropped or until the session ends. Its column types mirror the parameters
    ''' used for single-row writes, plus the identity index that OUTPUT reports.
    ''' </summary>
    Protected Shared Sub CreateMergeSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
        Dim strSql As String

        strSql = "CREATE TABLE [#Source] ([EmailQueueID] UNIQUEIDENTIFIER, [EmailQueueFrom] NVARCHAR(MAX), [EmailQueueTo] NVARCHAR(MAX), [EmailQueueSubject] NVARCHAR(MAX), [EmailQueueBody] NVARCHAR(MAX), [EmailQueueSubmitedUtc] DATETIME2(7), [EmailQueueReadyToSend] BIT, [EmailQueueSendTries] INT, [EmailQueueSentUtc] DATETIME2(7), [EmailQueueError] NVARCHAR(MAX), [__RecordIndex__] BIGINT IDENTITY(0, 1))"

        Using scCreate As New SqlCommand(strSql, scConnection, stTransaction)
            scCreate.CommandTimeout = SQLTIMEOUT
            scCreate.ExecuteNonQuery()
        End Using
    End Sub

    Protected Shared Sub CreateDeleteSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
        Dim strSql As String

        ' Only the key is needed because CreateBulkDelete joins on EmailQueueID alone.
        strSql = "CREATE TABLE [#Source] ([EmailQueueID] UNIQUEIDENTIFIER)"

        Using scCreate As New SqlCommand(strSql, scConnection, stTransaction)
            scCreate.CommandTimeout = SQLTIMEOUT
            scCreate.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Called from Finally blocks; the fixed name means the table must exist on this same
    ''' connection, or the DROP throws.
    ''' </summary>
    Protected Shared Sub DropSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
        Dim strSql As String

        strSql = "DROP TABLE [#Source]"

        Using scDrop As New SqlCommand(strSql, scConnection, stTransaction)
            scDrop.CommandTimeout = SQLTIMEOUT
            scDrop.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Column names must equal the #Source column names, because UploadMergeRecordsToTemp maps
    ''' columns by name.
    ''' </summary>
    Private Shared Function CreateBulkMergeTable() As DataTable
        Dim dtTable As New DataTable("EmailQueue")

        dtTable.Columns.Add("EmailQueueID", GetType(Guid))
        dtTable.Columns.Add("EmailQueueFrom", GetType(String))
        dtTable.Columns.Add("EmailQueueTo", GetType(String))
        dtTable.Columns.Add("EmailQueueSubject", GetType(String))
        dtTable.Columns.Add("EmailQueueBody", GetType(String))
        dtTable.Columns.Add("EmailQueueSubmitedUtc", GetType(Date))
        dtTable.Columns.Add("EmailQueueReadyToSend", GetType(Boolean))
        dtTable.Columns.Add("EmailQueueSendTries", GetType(Integer))
        ' The DataTable column accepts DBNull, which SetRowMerge stores for an unsent record.
        dtTable.Columns.Add("EmailQueueSentUtc", GetType(Date))
        dtTable.Columns.Add("EmailQueueError", GetType(String))

        Return dtTable
    End Function

    Private Shared Function CreateBulkDeleteTable() As DataTable
        Dim dtTable As New DataTable("EmailQueue")

        dtTable.Columns.Add("EmailQueueID", GetType(Guid))

        Return dtTable
    End Function

    ''' <summary>
    ''' Builds at most one record from the first row; any further rows are ignored, and Nothing is
    ''' returned when there are none.
    ''' </summary>
    Protected Shared Function LoadFromCommand(scCommand As SqlCommand) As EmailQueue
        Dim tRecord As EmailQueue = Nothing

        Using drReader As SqlDataReader = scCommand.ExecuteReader()
            Try
                If (drReader.Read()) Then
                    tRecord = New EmailQueue(drReader)
                End If
            Finally
                drReader.Close()
            End Try
        End Using

        Return tRecord
    End Function

    ''' <summary>
    ''' Builds one record per row in reader order; an empty result gives an empty list, never
    ''' Nothing.
    ''' </summary>
    Protected Shared Function LoadFromCommandList(scCommand As SqlCommand) As List(Of EmailQueue)
        Dim lstRecords As New List(Of EmailQueue)()

        Using drReader As SqlDataReader = scCommand.ExecuteReader()
            Try
                While (drReader.Read())
                    lstRecords.Add(New EmailQueue(drReader))
                End While
            Finally
                drReader.Close()
            End Try
        End Using

        Return lstRecords
    End Function

    Protected Shared Function CreateParam(strName As String, sdtType As SqlDbType, objValue As Object) As SqlParameter
        Return New SqlParameter(strName, sdtType) With {
            .Value = objValue
        }
    End Function

    ''' <summary>
    ''' Each WHERE fragment is wrapped in parentheses and joined with AND on separate lines, so {"a
    ''' = 1", "b = 2 OR c = 3"} becomes WHERE (a = 1) AND (b = 2 OR c = 3). The fragments and sort
    ''' terms are pasted in as raw SQL, so values belong in aspParams. The caller owns and disposes
    ''' the returned command.
    ''' </summary>
    Protected Shared Function CreateSelect(astrWhere() As String, aspParams() As SqlParameter, astrSort() As String, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim scSelect As SqlCommand, strSql As String

        ' The column order here defines the Ordinals constants read by the reader constructor.
        strSql = "SELECT [EmailQueueID], [EmailQueueFrom], [EmailQueueTo], [EmailQueueSubject], [EmailQueueBody], [EmailQueueSubmitedUtc], [EmailQueueReadyToSend], [EmailQueueSendTries], [EmailQueueSentUtc], [EmailQueueError]" & vbNewLine &
                "FROM [EmailQueue]"

        If (Not astrWhere Is Nothing AndAlso astrWhere.Length > 0) Then
            strSql &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
        End If

        If (Not astrSort Is Nothing AndAlso astrSort.Length > 0) Then
            strSql &= vbNewLine & "ORDER BY " & String.Join(", ", astrSort)
        End If

        scSelect = New SqlCommand(strSql, scConnection, stTransaction)
        scSelect.CommandTimeout = SQLTIMEOUT

        ' Nothing or an empty array adds no parameters, which is how LoadAll calls it.
        If (Not aspParams Is Nothing AndAlso aspParams.Length > 0) Then scSelect.Parameters.AddRange(aspParams)

        Return scSelect
    End Function

    ''' <summary>
    ''' The order of the Parameters.Add calls defines the indexes SetParamsInsert writes to.
    ''' </summary>
    Private Shared Function CreateInsert(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim scInsert As SqlCommand, strSql As String

        strSql = "INSERT INTO [EmailQueue] ([EmailQueueID], [EmailQueueFrom], [EmailQueueTo], [EmailQueueSubject], [EmailQueueBody], [EmailQueueSubmitedUtc], [EmailQueueReadyToSend], [EmailQueueSendTries], [EmailQueueSentUtc], [EmailQueueError])" & vbNewLine &
                "VALUES (@EmailQueueID, @EmailQueueFrom, @EmailQueueTo, @EmailQueueSubject, @EmailQueueBody, @EmailQueueSubmitedUtc, @EmailQueueReadyToSend, @EmailQueueSendTries, @EmailQueueSentUtc, @EmailQueueError)"

        scInsert = New SqlCommand(strSql, scConnection, stTransaction) With {
            .CommandTimeout = SQLTIMEOUT
        }
        ' NVarChar parameters are added without a size, so SqlClient derives the size from each
        ' value when the command runs.
        scInsert.Parameters.Add("@" & "EmailQueueID", SqlDbType.UniqueIdentifier)
        scInsert.Parameters.Add("@" & "EmailQueueFrom", SqlDbType.NVarChar)
        scInsert.Parameters.Add("@" & "EmailQueueTo", SqlDbType.NVarChar)
        scInsert.Parameters.Add("@" & "EmailQueueSubject", SqlDbType.NVarChar)
        scInsert.Parameters.Add("@" & "EmailQueueBody", SqlDbType.NVarChar)
        scInsert.Parameters.Add("@" & "EmailQueueSubmitedUtc", SqlDbType.DateTime2)
        scInsert.Parameters.Add("@" & "EmailQueueReadyToSend", SqlDbType.Bit)
        scInsert.Parameters.Add("@" & "EmailQueueSendTries", SqlDbType.Int)
        scInsert.Parameters.Add("@" & "EmailQueueSentUtc", SqlDbType.DateTime2)
        scInsert.Parameters.Add("@" & "EmailQueueError", SqlDbType.NVarChar)

        Return scInsert
    End Function

    Private Shared Function CreateUpdate(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim scUpdate As SqlCommand, strSql As String

        ' Every non-key column is overwritten, so the update sends the full row, not just the
        ' properties that changed.
        strSql = "UPDATE [EmailQueue]" & vbNewLine &
                "SET [EmailQueueFrom] = @EmailQueueFrom, [EmailQueueTo] = @EmailQueueTo, [EmailQueueSubject] = @EmailQueueSubject, [EmailQueueBody] = @EmailQueueBody, [EmailQueueSubmitedUtc] = @EmailQueueSubmitedUtc, [EmailQueueReadyToSend] = @EmailQueueReadyToSend, [EmailQueueSendTries] = @EmailQueueSendTries, [EmailQueueSentUtc] = @EmailQueueSentUtc, [EmailQueueError] = @EmailQueueError" & vbNewLine &
                "WHERE ([EmailQueueID] = @EmailQueueID)"

        scUpdate = New SqlCommand(strSql, scConnection, stTransaction) With {
            .CommandTimeout = SQLTIMEOUT
        }
        ' Added first so SetParamsUpdate can share the layout of SetParamsInsert; binding by name
        ' puts it into the WHERE clause.
        scUpdate.Parameters.Add("@" & "EmailQueueID", SqlDbType.UniqueIdentifier)
        scUpdate.Parameters.Add("@" & "EmailQueueFrom", SqlDbType.NVarChar)
        scUpdate.Parameters.Add("@" & "EmailQueueTo", SqlDbType.NVarChar)
        scUpdate.Parameters.Add("@" & "EmailQueueSubject", SqlDbType.NVarChar)
        scUpdate.Parameters.Add("@" & "EmailQueueBody", SqlDbType.NVarChar)
        scUpdate.Parameters.Add("@" & "EmailQueueSubmitedUtc", SqlDbType.DateTime2)
        scUpdate.Parameters.Add("@" & "EmailQueueReadyToSend", SqlDbType.Bit)
        scUpdate.Parameters.Add("@" & "EmailQueueSendTries", SqlDbType.Int)
        scUpdate.Parameters.Add("@" & "EmailQueueSentUtc", SqlDbType.DateTime2)
        scUpdate.Parameters.Add("@" & "EmailQueueError", SqlDbType.NVarChar)

        Return scUpdate
    End Function

    Private Shared Function CreateDelete(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim scDelete As SqlCommand, strSql As String

        strSql = "DELETE FROM [EmailQueue]" & vbNewLine &
                "WHERE [EmailQueueID] = @EmailQueueID"

        scDelete = New SqlCommand(strSql, scConnection, stTransaction) With {
            .CommandTimeout = SQLTIMEOUT
        }
        scDelete.Parameters.Add("@" & "EmailQueueID", SqlDbType.UniqueIdentifier)

        Return scDelete
    End Function

    ''' <summary>
    ''' Builds one batch: declare a table variable, MERGE #Source into EmailQueue on the key, record
    ''' each action, then SELECT the recorded actions. The three switches decide which WHEN clauses
    ''' are present.
    ''' </summary>
    Private Shared Function CreateBulkMerge(blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, astrPartitionFields() As String, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim scMerge As SqlCommand, strSql As String

        strSql = "DECLARE @Output TABLE([__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbNewLine &
                "MERGE INTO [EmailQueue] AS d" & vbNewLine &
                "USING [#Source] AS s" & vbNewLine &
                "ON (d.[EmailQueueID] = s.[EmailQueueID])" & vbNewLine

        ' Partition fields add equality conditions to the match, so a source row matches only a
        ' target row with the same key and the same partition values.
        If (Not astrPartitionFields Is Nothing AndAlso astrPartitionFields.Length > 0) Then strSql &= "AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField As String) ("d.[" & strField & "] = s.[" & strField & "]")).ToArray()) & ")" & vbNewLine

        If (blnInsert) Then
            strSql &= "WHEN NOT MATCHED BY TARGET" & vbNewLine
            strSql &= "    THEN INSERT ([EmailQueueID], [EmailQueueFrom], [EmailQueueTo], [EmailQueueSubject], [EmailQueueBody], [EmailQueueSubmitedUtc], [EmailQueueReadyToSend], [EmailQueueSendTries], [EmailQueueSentUtc], [EmailQueueError])" & vbNewLine
            strSql &= "    VALUES (s.[EmailQueueID], s.[EmailQueueFrom], s.[EmailQueueTo], s.[EmailQueueSubject], s.[EmailQueueBody], s.[EmailQueueSubmitedUtc], s.[EmailQueueReadyToSend], s.[EmailQueueSendTries], s.[EmailQueueSentUtc], s.[EmailQueueError])" & vbNewLine
        End If

        If (blnDelete) Then
            If (Not astrPartitionFields Is Nothing AndAlso astrPartitionFields.Length > 0) Then
                ' With partition fields, deletion is limited to target rows whose field equals a
                ' parameter named after it; this method adds no parameters, so any caller passing
                ' partition fields must add them to the command.
                strSql &= "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField As String) ("d.[" & strField & "] = @" & strField)).ToArray()) & ")" & vbNewLine
            Else
                ' Without partition fields, every target row absent from #Source is deleted, which
                ' is what makes Sync mirror the list exactly.
                strSql &= "WHEN NOT MATCHED BY SOURCE" & vbNewLine
            End If

            strSql &= "    THEN DELETE" & vbNewLine
        End If

        If (blnUpdate) Then
            ' For each column the test is true only when the two values differ in a null-safe way:
            ' not (both non-null and equal, or both null). For example, a NULL target error with
            ' source 'x' counts as a difference and fires the update, while two NULLs do not. The
            ' update runs only if at least one column differs, so unchanged rows produce no OUTPUT
            ' row. COLLATE DATABASE_DEFAULT avoids collation conflicts between the temp table in
            ' tempdb and the target table. String differences are judged under that collation, so
            ' under a case-insensitive default a change of letter case alone does not trigger an
            ' update.
            strSql &= "WHEN MATCHED AND ((NOT ((d.[EmailQueueFrom] IS NOT NULL AND s.[EmailQueueFrom] IS NOT NULL AND d.[EmailQueueFrom] COLLATE DATABASE_DEFAULT = s.[EmailQueueFrom] COLLATE DATABASE_DEFAULT) OR (d.[EmailQueueFrom] IS NULL AND s.[EmailQueueFrom] IS NULL))) OR (NOT ((d.[EmailQueueTo] IS NOT NULL AND s.[EmailQueueTo] IS NOT NULL AND d.[EmailQueueTo] COLLATE DATABASE_DEFAULT = s.[EmailQueueTo] COLLATE DATABASE_DEFAULT) OR (d.[EmailQueueTo] IS NULL AND s.[EmailQueueTo] IS NULL))) OR (NOT ((d.[EmailQueueSubject] IS NOT NULL AND s.[EmailQueueSubject] IS NOT NULL AND d.[EmailQueueSubject] COLLATE DATABASE_DEFAULT = s.[EmailQueueSubject] COLLATE DATABASE_DEFAULT) OR (d.[EmailQueueSubject] IS NULL AND s.[EmailQueueSubject] IS NULL))) OR (NOT ((d.[EmailQueueBody] IS NOT NULL AND s.[EmailQueueBody] IS NOT NULL AND d.[EmailQueueBody] COLLATE DATABASE_DEFAULT = s.[EmailQueueBody] COLLATE DATABASE_DEFAULT) OR (d.[EmailQueueBody] IS NULL AND s.[EmailQueueBody] IS NULL))) OR (NOT ((d.[EmailQueueSubmitedUtc] IS NOT NULL AND s.[EmailQueueSubmitedUtc] IS NOT NULL AND d.[EmailQueueSubmitedUtc] = s.[EmailQueueSubmitedUtc]) OR (d.[EmailQueueSubmitedUtc] IS NULL AND s.[EmailQueueSubmitedUtc] IS NULL))) OR (NOT ((d.[EmailQueueReadyToSend] IS NOT NULL AND s.[EmailQueueReadyToSend] IS NOT NULL AND d.[EmailQueueReadyToSend] = s.[EmailQueueReadyToSend]) OR (d.[EmailQueueReadyToSend] IS NULL AND s.[EmailQueueReadyToSend] IS NULL))) OR (NOT ((d.[EmailQueueSendTries] IS NOT NULL AND s.[EmailQueueSendTries] IS NOT NULL AND d.[EmailQueueSendTries] = s.[EmailQueueSendTries]) OR (d.[EmailQueueSendTries] IS NULL AND s.[EmailQueueSendTries] IS NULL))) OR (NOT ((d.[EmailQueueSentUtc] IS NOT NULL AND s.[EmailQueueSentUtc] IS NOT NULL AND d.[EmailQueueSentUtc] = s.[EmailQueueSentUtc]) OR (d.[EmailQueueSentUtc] IS NULL AND s.[EmailQueueSentUtc] IS NULL))) OR (NOT ((d.[EmailQueueError] IS NOT NULL AND s.[EmailQueueError] IS NOT NULL AND d.[EmailQueueError] COLLATE DATABASE_DEFAULT = s.[EmailQueueError] COLLATE DATABASE_DEFAULT) OR (d.[EmailQueueError] IS NULL AND s.[EmailQueueError] IS NULL))))" & vbNewLine
            ' The key is not in the SET list because it is the match column.
            strSql &= "    THEN UPDATE SET d.[EmailQueueFrom] = s.[EmailQueueFrom], d.[EmailQueueTo] = s.[EmailQueueTo], d.[EmailQueueSubject] = s.[EmailQueueSubject], d.[EmailQueueBody] = s.[EmailQueueBody], d.[EmailQueueSubmitedUtc] = s.[EmailQueueSubmitedUtc], d.[EmailQueueReadyToSend] = s.[EmailQueueReadyToSend], d.[EmailQueueSendTries] = s.[EmailQueueSendTries], d.[EmailQueueSentUtc] = s.[EmailQueueSentUtc], d.[EmailQueueError] = s.[EmailQueueError]" & vbNewLine
        End If

        ' Routing OUTPUT into a table variable keeps the statement valid even if the target table
        ' has enabled triggers, which SQL Server forbids for an OUTPUT clause returned directly to
        ' the client. For deleted rows there is no source row, so the record index is NULL.
        strSql &= "OUTPUT $action, s.[__RecordIndex__] INTO @Output;" & vbNewLine
        ' This SELECT is the result set that ProcessMerge reads.
        strSql &= "SELECT * FROM @Output"

        scMerge = New SqlCommand(strSql, scConnection, stTransaction) With {
            .CommandTimeout = SQLTIMEOUT
        }

        Return scMerge
    End Function

    ''' <summary>
    ''' An inner join on the key deletes each matching target row once, even if its ID appears
    ''' several times in #Source; IDs with no target row delete nothing.
    ''' </summary>
    Private Shared Function CreateBulkDelete(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim scDelete As SqlCommand, strSql As String

        strSql = "DELETE d" & vbNewLine &
                "FROM [EmailQueue] d" & vbNewLine &
                "INNER JOIN [#Source] s" &
                " ON d.[EmailQueueID] = s.[EmailQueueID]"

        scDelete = New SqlCommand(strSql, scConnection, stTransaction) With {
            .CommandTimeout = SQLTIMEOUT
        }

        Return scDelete
    End Function

    ''' <summary>
    ''' Same query as LoadAll, with the reader run asynchronously.
    ''' </summary>
    Public Shared Async Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of EmailQueue))
        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandListAsync(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' Same query as LoadByID; the result is Nothing when no row has the key.
    ''' </summary>
    Public Shared Async Function LoadByIDAsync(gEmailQueueID As Guid, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of EmailQueue)
        Using scCommand As SqlCommand = CreateSelect({"[EmailQueueID] = @EmailQueueID"}, {CreateParam("@EmailQueueID", SqlDbType.UniqueIdentifier, gEmailQueueID)}, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandAsync(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' Same flag rules as Save: the flags are cleared only after the awaited statement completes
    ''' without an exception.
    ''' </summary>
    Public Async Function SaveAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task
        If (m_blnIsNew) Then
            Using scInsert As SqlCommand = CreateInsert(scConnection, stTransaction)
                SetParamsInsert(scInsert)
                Await scInsert.ExecuteNonQueryAsync()
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        ElseIf (m_blnIsDirty) Then
            Using scUpdate As SqlCommand = CreateUpdate(scConnection, stTransaction)
                SetParamsUpdate(scUpdate)
                Await scUpdate.ExecuteNonQueryAsync()
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        End If
    End Function

    ''' <summary>
    ''' Same as Delete: a never-saved record makes no database call.
    ''' </summary>
    Public Async Function DeleteAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task
        If (Not m_blnIsNew) Then
            Using scDelete As SqlCommand = CreateDelete(scConnection, stTransaction)
                SetParamsDelete(scDelete)
                Await scDelete.ExecuteNonQueryAsync()
            End Using
        End If
    End Function

    ''' <summary>
    ''' Same filter as Save: only new or dirty records are merged, with deletes disabled.
    ''' </summary>
    Public Shared Async Function SaveAsync(lstRecords As List(Of EmailQueue), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
        Dim lstChanges As New LinkedList(Of EmailQueue)(), tChange As EmailQueue

        For Each tChange In lstRecords
            If (tChange.m_blnIsNew OrElse tChange.m_blnIsDirty) Then lstChanges.AddLast(tChange)
        Next

        Return Await BulkMergeAsync(lstChanges.ToArray(), True, True, False, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Same as Sync: rows not in the list are deleted, and an empty list deletes every row.
    ''' </summary>
    Public Shared Async Function SyncAsync(lstRecords As List(Of EmailQueue), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
        Return Await BulkMergeAsync(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Same as the synchronous bulk Delete; the result is the number of rows the join removed.
    ''' </summary>
    Public Shared Async Function DeleteAsync(lstRecords As List(Of EmailQueue), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
        Return Await BulkDeleteAsync(lstRecords.ToArray(), scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Same order as BulkMerge: the temp table is created before the Try and dropped in Finally.
    ''' The upload and the drop here use the synchronous helpers.
    ''' </summary>
    Private Shared Async Function BulkMergeAsync(atRecords() As EmailQueue, blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Changes)
        Dim tRecord As EmailQueue, cChanges As Changes

        Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)
        Try
            UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)
            Using scMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
                cChanges = Await ProcessMergeAsync(atRecords, scMerge, scConnection, stTransaction)
            End Using
        Finally
            DropSourceTempTable(scConnection, stTransaction)
        End Try

        ' Reached only when the merge completed, matching BulkMerge.
        For Each tRecord In atRecords
            tRecord.m_blnIsNew = False
            tRecord.m_blnIsDirty = False
        Next

        Return cChanges
    End Function

    ''' <summary>
    ''' Same steps as BulkDelete; the bulk copy and the drop run through synchronous calls.
    ''' </summary>
    Private Shared Async Function BulkDeleteAsync(atRecords() As EmailQueue, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Integer)
        Dim drRow As DataRow

        Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)
        Try
            Using dtRecords As DataTable = CreateBulkDeleteTable()
                For Each tRecord As EmailQueue In atRecords
                    drRow = dtRecords.NewRow()

                    tRecord.SetRowDelete(drRow)

                    dtRecords.Rows.Add(drRow)
                Next

                Using bcCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                    bcCopy.DestinationTableName = "#Source"
                    For Each scColumn As DataColumn In dtRecords.Columns
                        bcCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(scColumn.ColumnName, scColumn.ColumnName))
                    Next
                    bcCopy.WriteToServer(dtRecords)
                End Using
            End Using

            Using scDelete As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
                ' Await completes inside the Try, so Finally drops #Source only after the delete
                ' count arrives.
                Return Await scDelete.ExecuteNonQueryAsync()
            End Using
        Finally
            DropSourceTempTable(scConnection, stTransaction)
        End Try
    End Function

    ''' <summary>
    ''' Counts actions the same way as ProcessMerge, reading the OUTPUT rows with ReadAsync.
    ''' </summary>
    Private Shared Async Function ProcessMergeAsync(atRecords() As EmailQueue, scMerge As SqlCommand, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Changes)
        Dim intInserted As Integer, intUpdated As Integer, intDeleted As Integer

        Using drChanges As SqlDataReader = Await scMerge.ExecuteReaderAsync()
            Try
                While Await drChanges.ReadAsync()
                    Select Case CType(drChanges(0), String).ToLower()
                        Case "insert"
                            intInserted += 1
                        Case "update"
                            intUpdated += 1
                        Case "delete"
                            intDeleted += 1
                    End Select
                End While
            Finally
                drChanges.Close()
            End Try
        End Using

        Return New Changes(intInserted, intUpdated, intDeleted)
    End Function

    ''' <summary>
    ''' Same temp table definition as CreateMergeSourceTempTable; the two must stay identical to the
    ''' columns of CreateBulkMergeTable.
    ''' </summary>
    Protected Shared Async Function CreateMergeSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
        Dim strSql As String

        strSql = "CREATE TABLE [#Source] ([EmailQueueID] UNIQUEIDENTIFIER, [EmailQueueFrom] NVARCHAR(MAX), [EmailQueueTo] NVARCHAR(MAX), [EmailQueueSubject] NVARCHAR(MAX), [EmailQueueBody] NVARCHAR(MAX), [EmailQueueSubmitedUtc] DATETIME2(7), [EmailQueueReadyToSend] BIT, [EmailQueueSendTries] INT, [EmailQueueSentUtc] DATETIME2(7), [EmailQueueError] NVARCHAR(MAX), [__RecordIndex__] BIGINT IDENTITY(0, 1))"

        Using scCreate As New SqlCommand(strSql, scConnection, stTransaction)
            scCreate.CommandTimeout = SQLTIMEOUT
            Await scCreate.ExecuteNonQueryAsync()
        End Using
    End Function

    ''' <summary>
    ''' Same single-key table as CreateDeleteSourceTempTable.
    ''' </summary>
    Protected Shared Async Function CreateDeleteSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
        Dim strSql As String

        strSql = "CREATE TABLE [#Source] ([EmailQueueID] UNIQUEIDENTIFIER)"

        Using scCreate As New SqlCommand(strSql, scConnection, stTransaction)
            scCreate.CommandTimeout = SQLTIMEOUT
            Await scCreate.ExecuteNonQueryAsync()
        End Using
    End Function

    ''' <summary>
    ''' Same DROP as DropSourceTempTable, executed with ExecuteNonQueryAsync.
    ''' </summary>
    Protected Shared Async Function DropSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
        Dim strSql As String

        strSql = "DROP TABLE [#Source]"

        Using scDrop As New SqlCommand(strSql, scConnection, stTransaction)
            scDrop.CommandTimeout = SQLTIMEOUT
            Await scDrop.ExecuteNonQueryAsync()
        End Using
    End Function

    ''' <summary>
    ''' Same first-row-only behaviour as LoadFromCommand.
    ''' </summary>
    Protected Shared Async Function LoadFromCommandAsync(scCommand As SqlCommand) As Task(Of EmailQueue)
        Dim tRecord As EmailQueue = Nothing

        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
            Try
                If (Await drReader.ReadAsync()) Then
                    tRecord = New EmailQueue(drReader)
                End If
            Finally
                drReader.Close()
            End Try
        End Using

        Return tRecord
    End Function

    ''' <summary>
    ''' Same as LoadFromCommandList; an empty result gives an empty list.
    ''' </summary>
    Protected Shared Async Function LoadFromCommandListAsync(scCommand As SqlCommand) As Task(Of List(Of EmailQueue))
        Dim lstRecords As New List(Of EmailQueue)()

        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
            Try
                While (Await drReader.ReadAsync())
                    lstRecords.Add(New EmailQueue(drReader))
                End While
            Finally
                drReader.Close()
            End Try
        End Using

        Return lstRecords
    End Function

End Class
