Option Explicit On
Option Strict On

Imports System.ComponentModel
Imports System.Data.SqlClient

''' <summary>
''' Each instance is one row of EmailQueueAttachments. m_blnIsNew chooses between INSERT and
''' UPDATE, and m_blnIsDirty decides whether an existing row needs writing.
''' </summary>
Friend Class EmailQueueAttachments
    Implements INotifyPropertyChanged

#Region "Properties"

    Public Event PropertyChanged As PropertyChangedEventHandler _
        Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' CommandTimeout is measured in seconds, so 30000 lets each command run for up to about 8
    ''' hours 20 minutes. SqlBulkCopy keeps its own BulkCopyTimeout, which the merge upload sets to this value.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30000 'A longer timeout because of the sheer volume of work that must be done on save.

    Private m_gEmailQueueAttachmentID As Guid
    Private m_gEmailQueueID As Guid
    Private m_strEmailQueueAttachmentContentID As String
    Private m_strEmailQueueAttachmentFileName As String
    Private m_strEmailQueueAttachmentMimeType As String
    Private m_abytEmailQueueAttachmentContent As Byte()

    Private m_blnIsNew As Boolean
    Private m_blnIsDirty As Boolean

    Public Property EmailQueueAttachmentID() As Guid
        Get
            Return m_gEmailQueueAttachmentID
        End Get
        Set(value As Guid)
            ' Unlike the other setters, this one leaves m_blnIsDirty alone. Changing only the
            ' ID never makes Save issue an UPDATE, and for an existing record the UPDATE
            ' matches on the new ID.
            If Not Object.Equals(m_gEmailQueueAttachmentID, value) Then
                m_gEmailQueueAttachmentID = value
                RaisePropertyChanged("EmailQueueAttachmentID")
            End If
        End Set
    End Property

    Public Property EmailQueueID() As Guid
        Get
            Return m_gEmailQueueID
        End Get
        Set(value As Guid)
            If Not Object.Equals(m_gEmailQueueID, value) Then
                m_gEmailQueueID = value
                m_blnIsDirty = True
                RaisePropertyChanged("EmailQueueID")
            End If
        End Set
    End Property

    Public Property EmailQueueAttachmentContentID() As String
        Get
            Return m_strEmailQueueAttachmentContentID
        End Get
        Set(value As String)
            If Not Object.Equals(m_strEmailQueueAttachmentContentID, value) Then
                m_strEmailQueueAttachmentContentID = value
                m_blnIsDirty = True
                RaisePropertyChanged("EmailQueueAttachmentContentID")
            End If
        End Set
    End Property

    Public Property EmailQueueAttachmentFileName() As String
        Get
            Return m_strEmailQueueAttachmentFileName
        End Get
        Set(value As String)
            If Not Object.Equals(m_strEmailQueueAttachmentFileName, value) Then
                m_strEmailQueueAttachmentFileName = value
                m_blnIsDirty = True
                RaisePropertyChanged("EmailQueueAttachmentFileName")
            End If
        End Set
    End Property

    Public Property EmailQueueAttachmentMimeType() As String
        Get
            Return m_strEmailQueueAttachmentMimeType
        End Get
        Set(value As String)
            If Not Object.Equals(m_strEmailQueueAttachmentMimeType, value) Then
                m_strEmailQueueAttachmentMimeType = value
                m_blnIsDirty = True
                RaisePropertyChanged("EmailQueueAttachmentMimeType")
            End If
        End Set
    End Property

    Public Property EmailQueueAttachmentContent() As Byte()
        Get
            Return m_abytEmailQueueAttachmentContent
        End Get
        Set(value As Byte())
            ' Unlike the other setters, this one has no equality check. Assigning any array,
            ' even the current one, marks the record dirty and raises PropertyChanged.
            m_abytEmailQueueAttachmentContent = value
            m_blnIsDirty = True
            RaisePropertyChanged("EmailQueueAttachmentContent")
        End Set
    End Property

#End Region 'Properties

#Region "DAL"

#Region "Constructors"

    Public Sub New() 'Default constructor.
        ' The key is generated on the client, so the ID is known before the INSERT runs. A
        ' record built this way is always inserted on its first Save.
        m_gEmailQueueAttachmentID = Guid.NewGuid
        m_blnIsNew = True
    End Sub 'New

    ''' <summary>
    ''' Creates a new instance from a database record.
    ''' </summary>
    ''' <param name="drReader">The <see cref="SqlClient.SqlDataReader"/> reading a result set containing a row of data.</param>
    ''' <remarks>Does NOT advance the <paramref name="drReader"/> to the next record. It merely reads the current record.</remarks>
    Protected Sub New(ByVal drReader As SqlClient.SqlDataReader)
        ' The reader is addressed by position, so the column list in CreateSelect must stay in
        ' the same order as Ordinals.
        m_gEmailQueueAttachmentID = CType(drReader(EmailQueueAttachments.Ordinals.EmailQueueAttachmentID), Guid)
        m_gEmailQueueID = CType(drReader(EmailQueueAttachments.Ordinals.EmailQueueID), Guid)
        ' A NULL ContentID or FileName becomes Nothing, and SetParamsInsert, SetParamsUpdate
        ' and SetRowMerge turn Nothing back into DBNull.
        m_strEmailQueueAttachmentContentID = CStr(If(drReader.IsDBNull(EmailQueueAttachments.Ordinals.EmailQueueAttachmentContentID), Nothing, drReader(EmailQueueAttachments.Ordinals.EmailQueueAttachmentContentID)))
        m_strEmailQueueAttachmentFileName = CStr(If(drReader.IsDBNull(EmailQueueAttachments.Ordinals.EmailQueueAttachmentFileName), Nothing, drReader(EmailQueueAttachments.Ordinals.EmailQueueAttachmentFileName)))
        ' MimeType and Content are read without a DBNull check, so a NULL in either column
        ' throws an InvalidCastException here.
        m_strEmailQueueAttachmentMimeType = CStr(drReader(EmailQueueAttachments.Ordinals.EmailQueueAttachmentMimeType))
        m_abytEmailQueueAttachmentContent = CType(drReader(EmailQueueAttachments.Ordinals.EmailQueueAttachmentContent), Byte())
    End Sub 'New

#End Region 'Constructors

#Region "Methods"

    Protected Sub RaisePropertyChanged(ByVal strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
    End Sub 'RaisePropertyChanged

    ''' <summary>
    ''' Sets the value of each parameter to what should be inserted on an INSERT db op.
    ''' </summary>
    ''' <param name="scCommand">The SqlCommand whose parameters need to have their values set.</param>
    Protected Sub SetParamsInsert(ByVal scCommand As SqlCommand)
        ' Parameters are addressed by index through Ordinals. The Parameters.Add calls in
        ' CreateInsert and CreateUpdate must keep that order, even though the UPDATE statement
        ' places the ID last.
        scCommand.Parameters(EmailQueueAttachments.Ordinals.EmailQueueAttachmentID).Value = m_gEmailQueueAttachmentID
        scCommand.Parameters(EmailQueueAttachments.Ordinals.EmailQueueID).Value = m_gEmailQueueID
        ' Nothing is swapped for DBNull.Value because SqlClient does not send a parameter
        ' whose Value is Nothing, and the command then fails for a missing parameter.
        scCommand.Parameters(EmailQueueAttachments.Ordinals.EmailQueueAttachmentContentID).Value = If(m_strEmailQueueAttachmentContentID Is Nothing, DBNull.Value, CObj(m_strEmailQueueAttachmentContentID))
        scCommand.Parameters(EmailQueueAttachments.Ordinals.EmailQueueAttachmentFileName).Value = If(m_strEmailQueueAttachmentFileName Is Nothing, DBNull.Value, CObj(m_strEmailQueueAttachmentFileName))
        scCommand.Parameters(EmailQueueAttachments.Ordinals.EmailQueueAttachmentMimeType).Value = m_strEmailQueueAttachmentMimeType
        scCommand.Parameters(EmailQueueAttachments.Ordinals.EmailQueueAttachmentContent).Value = m_abytEmailQueueAttachmentContent
    End Sub 'SetParamsInsert

    ''' <summary>
    ''' Sets the value of each parameter to what should be updated on an UPDATE db op.
    ''' </summary>
    ''' <param name="scCommand">The SqlCommand whose parameters need to have their values set.</param>
    Protected Sub SetParamsUpdate(ByVal scCommand As SqlCommand)
        scCommand.Parameters(EmailQueueAttachments.Ordinals.EmailQueueAttachmentID).Value = m_gEmailQueueAttachmentID
        scCommand.Parameters(EmailQueueAttachments.Ordinals.EmailQueueID).Value = m_gEmailQueueID
        scCommand.Parameters(EmailQueueAttachments.Ordinals.EmailQueueAttachmentContentID).Value = If(m_strEmailQueueAttachmentContentID Is Nothing, DBNull.Value, CObj(m_strEmailQueueAttachmentContentID))
        scCommand.Parameters(EmailQueueAttachments.Ordinals.EmailQueueAttachmentFileName).Value = If(m_strEmailQueueAttachmentFileName Is Nothing, DBNull.Value, CObj(m_strEmailQueueAttachmentFileName))
        scCommand.Parameters(EmailQueueAttachments.Ordinals.EmailQueueAttachmentMimeType).Value = m_strEmailQueueAttachmentMimeType
        scCommand.Parameters(EmailQueueAttachments.Ordinals.EmailQueueAttachmentContent).Value = m_abytEmailQueueAttachmentContent
    End Sub 'SetParamsUpdate

    ''' <summary>
    ''' Sets the value of each parameter to what should be updated on a DELETE db op.
    ''' </summary>
    ''' <param name="scCommand">The SqlCommand whose parameters need to have their values set.</param>
    Protected Sub SetParamsDelete(ByVal scCommand As SqlCommand)
        scCommand.Parameters(EmailQueueAttachments.Ordinals.EmailQueueAttachmentID).Value = m_gEmailQueueAttachmentID
    End Sub 'SetParamsDelete

    ''' <summary>
    ''' Sets the value of each column in a row to what should be upserted.
    ''' </summary>
    ''' <param name="drRow">The DataRow whose columns need to have their values set.</param>
    Protected Sub SetRowMerge(ByVal drRow As DataRow)
        ' These indexes must match the column order built in CreateBulkMergeTable.
        drRow(EmailQueueAttachments.Ordinals.EmailQueueAttachmentID) = m_gEmailQueueAttachmentID
        drRow(EmailQueueAttachments.Ordinals.EmailQueueID) = m_gEmailQueueID
        drRow(EmailQueueAttachments.Ordinals.EmailQueueAttachmentContentID) = If(m_strEmailQueueAttachmentContentID Is Nothing, DBNull.Value, CObj(m_strEmailQueueAttachmentContentID))
        drRow(EmailQueueAttachments.Ordinals.EmailQueueAttachmentFileName) = If(m_strEmailQueueAttachmentFileName Is Nothing, DBNull.Value, CObj(m_strEmailQueueAttachmentFileName))
        drRow(EmailQueueAttachments.Ordinals.EmailQueueAttachmentMimeType) = m_strEmailQueueAttachmentMimeType
        drRow(EmailQueueAttachments.Ordinals.EmailQueueAttachmentContent) = m_abytEmailQueueAttachmentContent
    End Sub 'SetRowMerge

    ''' <summary>
    ''' Sets the value of each column in a row to what should be the source for a delete.
    ''' </summary>
    ''' <param name="drRow">The DataRow whose columns need to have their values set.</param>
    Protected Sub SetRowDelete(ByVal drRow As DataRow)
        drRow(EmailQueueAttachments.Ordinals.EmailQueueAttachmentID) = m_gEmailQueueAttachmentID
    End Sub 'SetRowDelete

    ''' <summary>
    ''' Gets all records from the table.
    ''' </summary>
    ''' <param name="scConnection">A <see cref="SqlConnection"/> to run the operation against.</param>
    ''' <param name="stTransaction">An option <see cref="SqlTransaction"/> to run the operation within.</param>
    ''' <returns>A collection representing all of the records in the table.</returns>
    Public Shared Function LoadAll(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As List(Of EmailQueueAttachments)
        ' Every row is read, including each VARBINARY(MAX) Content, and the results are held
        ' in memory at once.
        Using scCommand As SqlCommand = EmailQueueAttachments.CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return EmailQueueAttachments.LoadFromCommandList(scCommand)
        End Using
    End Function 'LoadAll

    ''' <summary>
    ''' Gets records from the table by primary key values.
    ''' </summary>
    ''' <param name="gEmailQueueAttachmentID">The record's EmailQueueAttachmentID.</param>
    ''' <param name="scConnection">A <see cref="SqlConnection"/> to run the operation against.</param>
    ''' <param name="stTransaction">An option <see cref="SqlTransaction"/> to run the operation within.</param>
    ''' <returns>The matching record, or Nothing if there is none.</returns>
    Public Shared Function LoadByID(ByVal gEmailQueueAttachmentID As Guid, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As EmailQueueAttachments
        ' EmailQueueAttachmentID is the match key used by UPDATE, DELETE and the MERGE, so at
        ' most one row is expected here.
        Using scCommand As SqlCommand = EmailQueueAttachments.CreateSelect({
            "[EmailQueueAttachmentID] = @EmailQueueAttachmentID"
         }, {
            EmailQueueAttachments.CreateParam("@EmailQueueAttachmentID", SqlDbType.UniqueIdentifier, gEmailQueueAttachmentID)
         }, Nothing, scConnection, stTransaction)
            Return EmailQueueAttachments.LoadFromCommand(scCommand)
        End Using
    End Function 'LoadByID

    ''' <summary>
    ''' Creates a new record if it is new, else it updates the record in the table
    ''' to match the values assigned to the properties of the record class.
    ''' </summary>
    ''' <param name="scConnection">A <see cref="SqlConnection"/> to run the operation against.</param>
    ''' <param name="stTransaction">An option <see cref="SqlTransaction"/> to run the operation within.</param>
    Public Sub Save(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing)
        'Checks to see if this is a new record.
        If m_blnIsNew Then
            Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
                SetParamsInsert(scCommand)

                ' The flags are cleared only after the command returns. If it throws, the
                ' record keeps its state, and the next Save repeats the same INSERT or UPDATE.
                ' The affected-row count is not checked, so an UPDATE that matches no row
                ' passes silently.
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
    End Sub 'Save

    ''' <summary>
    ''' Deletes the underlying record.
    ''' </summary>
    ''' <param name="scConnection">A <see cref="SqlConnection"/> to run the operation against.</param>
    ''' <param name="stTransaction">An option <see cref="SqlTransaction"/> to run the operation within.</param>
    Public Sub Delete(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing)
        'Checks to see if this is a new record.
        If Not m_blnIsNew Then
            ' A record that is still new was never written, so it is skipped without any
            ' database call.
            Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
                SetParamsDelete(scCommand)

                scCommand.ExecuteNonQuery()
            End Using
        End If
    End Sub 'Delete

    ''' <summary>
    ''' Creates new records and updates existing records within the table
    ''' to match the values assigned to the properties of the record classes.
    ''' </summary>
    ''' <param name="lstRecords">A collection of the record classes whose underlying records need to be saved.</param>
    ''' <param name="scConnection">A <see cref="SqlConnection"/> to run the operation against.</param>
    ''' <param name="stTransaction">An option <see cref="SqlTransaction"/> to run the operation within.</param>
    Public Shared Function Save(lstRecords As List(Of EmailQueueAttachments), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As EmailQueueAttachments.Changes
        Dim llRecords As LinkedList(Of EmailQueueAttachments) = New LinkedList(Of EmailQueueAttachments)

        'For efficiency we're going to load a LinkedList only with records that have been changed.
        'That way if the list is predominantly unchanged records, we won't waste time or memory dealing with them.
        For Each erCurrent As EmailQueueAttachments In lstRecords
            ' Records that are neither new nor dirty are not passed on, so their flags are not
            ' touched by the merge.
            If erCurrent.m_blnIsNew OrElse erCurrent.m_blnIsDirty Then
                llRecords.AddLast(erCurrent)
            End If
        Next erCurrent

        ' With blnDelete False, rows missing from the list are left alone. If nothing is new
        ' or dirty, an empty array is still merged, and the result is a Changes with every
        ' count at 0.
        Return EmailQueueAttachments.BulkMerge(llRecords.ToArray, True, True, False, scConnection, stTransaction)
    End Function 'Save

    ''' <summary>
    ''' Creates new records, updates existing records and deletes missing records within the table
    ''' to match the values assigned to the properties of the record classes.
    ''' </summary>
    ''' <param name="lstRecords">A collection of the record classes whose underlying records need to be synced.</param>
    ''' <param name="scConnection">A <see cref="SqlConnection"/> to run the operation against.</param>
    ''' <param name="stTransaction">An option <see cref="SqlTransaction"/> to run the operation within.</param>
    Public Shared Function Sync(lstRecords As List(Of EmailQueueAttachments), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As EmailQueueAttachments.Changes
        ' Every record is sent, changed or not, because any row left out of #Source would be
        ' deleted by the MERGE. Passing an empty list deletes every row in the table.
        Return EmailQueueAttachments.BulkMerge(lstRecords.ToArray, True, True, True, scConnection, stTransaction)
    End Function 'Sync

    ''' <summary>
    ''' Deletes the underlying records.
    ''' </summary>
    ''' <param name="lstRecords">A collection of the record classes whose underlying records need to be deleted.</param>
    ''' <param name="scConnection">A <see cref="SqlConnection"/> to run the operation against.</param>
    ''' <param name="stTransaction">An option <see cref="SqlTransaction"/> to run the operation within.</param>
    ''' <returns>The number of records that were deleted.</returns>
    Public Shared Function Delete(lstRecords As List(Of EmailQueueAttachments), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Integer
        Return EmailQueueAttachments.BulkDelete(lstRecords.ToArray, scConnection, stTransaction)
    End Function 'Delete

    Private Shared Function BulkMerge(atRecords() As EmailQueueAttachments, ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As EmailQueueAttachments.Changes
        Dim c As EmailQueueAttachments.Changes
        ' The temp table is created before the Try on purpose. If CREATE fails, the Finally is
        ' never entered and no DROP is attempted on a table that does not exist. #Source is
        ' local to this connection's session, so a leftover #Source from an earlier failed
        ' drop makes this CREATE fail.
        EmailQueueAttachments.CreateMergeSourceTempTable(scConnection, stTransaction)

        Try
            ' Each EmailQueueAttachmentID should appear only once in the list. MERGE raises an
            ' error when two source rows match and change the same target row.
            EmailQueueAttachments.UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)

            Using scMerge As SqlCommand = EmailQueueAttachments.CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
                c = EmailQueueAttachments.ProcessMerge(atRecords, scMerge, scConnection, stTransaction)
            End Using
        Finally
            ' This drop runs after the merge reader has been disposed. On a connection without
            ' MARS, no other command can run while a reader is open. Dropping here lets the
            ' next bulk call on the same connection create #Source again.
            EmailQueueAttachments.DropSourceTempTable(scConnection, stTransaction)
        End Try

        'Mark all of the records that had been either inserted or updated as neither being new nor dirty anymore.
        For Each erCurrent As EmailQueueAttachments In atRecords
            ' This is reached only when the merge succeeded. After an exception, the flags
            ' stay set so a retry sends the same records again. Every record in the array is
            ' reset, including records that matched an unchanged row and produced no OUTPUT
            ' row.
            erCurrent.m_blnIsNew = False
            erCurrent.m_blnIsDirty = False
        Next erCurrent

        Return c
    End Function 'BulkMerge

    Private Shared Function BulkDelete(atRecords() As EmailQueueAttachments, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Integer
        ' The temp table is created before the Try for the same reason as in BulkMerge: a
        ' failed CREATE must not lead to a DROP.
        EmailQueueAttachments.CreateDeleteSourceTempTable(scConnection, stTransaction)

        Dim intDeleted As Integer

        Try
            Dim drRow As DataRow

            Using dtSource As DataTable = EmailQueueAttachments.CreateBulkDeleteTable()
                For Each erCurrent As EmailQueueAttachments In atRecords
                    drRow = dtSource.NewRow
                    erCurrent.SetRowDelete(drRow)
                    dtSource.Rows.Add(drRow)
                Next erCurrent

                ' The bulk copy must be given the same transaction as the other commands. On a
                ' connection with a pending local transaction, SqlClient rejects commands that
                ' are not enlisted in it.
                Using bcCopy As SqlBulkCopy = New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction) With {
                   .DestinationTableName = "#Source"
                }
                    For Each dcColumn As DataColumn In dtSource.Columns
                        ' Columns are mapped by name because #Source has the extra
                        ' __RecordIndex__ column. Without explicit mappings, bulk copy would
                        ' pair the columns by position.
                        bcCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                    Next dcColumn

                    bcCopy.WriteToServer(dtSource)
                End Using
            End Using

            Using scDelete As SqlCommand = EmailQueueAttachments.CreateBulkDelete(scConnection, stTransaction)
                ' The count covers only rows actually found. IDs not in the table add nothing,
                ' and an ID listed twice still removes and counts one row.
                intDeleted = scDelete.ExecuteNonQuery
            End Using
        Finally
            EmailQueueAttachments.DropSourceTempTable(scConnection, stTransaction)
        End Try

        ' Bulk delete leaves m_blnIsNew and m_blnIsDirty on the records as they were.
        Return intDeleted
    End Function 'BulkDelete

    Private Shared Function ProcessMerge(atRecords() As EmailQueueAttachments, scMerge As SqlCommand, scConnection As SqlConnection, stTransaction As SqlTransaction) As EmailQueueAttachments.Changes
        Dim intInserted, intUpdated, intDeleted As Integer

        Using drMerged As SqlDataReader = scMerge.ExecuteReader
            Try
                Do While drMerged.Read
                    ' $action yields INSERT, UPDATE or DELETE in upper case, so the value is
                    ' lower-cased before matching. Any other text is ignored. Only column 0 is
                    ' read, and __RecordIndex__ is not used for counting.
                    Select Case CStr(drMerged(0)).ToLower
                        Case "insert"
                            intInserted += 1
                        Case "update"
                            intUpdated += 1
                        Case "delete"
                            intDeleted += 1
                    End Select
                Loop
            Finally
                drMerged.Close()
            End Try
        End Using

        Return New EmailQueueAttachments.Changes(intInserted, intUpdated, intDeleted)
    End Function 'ProcessMerge

    Private Shared Sub UploadMergeRecordsToTemp(atRecords() As EmailQueueAttachments, scConnection As SqlConnection, stTransaction As SqlTransaction)
        Dim drRow As DataRow

        Using dtSource As DataTable = EmailQueueAttachments.CreateBulkMergeTable()
            For Each erCurrent As EmailQueueAttachments In atRecords
                drRow = dtSource.NewRow
                erCurrent.SetRowMerge(drRow)
                dtSource.Rows.Add(drRow)
            Next erCurrent

            ' Bulk copy runs under its own BulkCopyTimeout, which is set to SQLTIMEOUT here.
            Using bcCopy As SqlBulkCopy = New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction) With {
               .DestinationTableName = "#Source",
               .BulkCopyTimeout = EmailQueueAttachments.SQLTIMEOUT
            }
                For Each dcColumn As DataColumn In dtSource.Columns
                    bcCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                Next dcColumn

                bcCopy.WriteToServer(dtSource)
            End Using
        End Using
    End Sub 'UploadMergeRecordsToTemp

    Protected Shared Sub CreateMergeSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
        ' __RecordIndex__ is an IDENTITY starting at 0 that the server fills in upload order.
        ' The first uploaded record gets 0, the second gets 1, and so on. The DataTable has no
        ' such column, so bulk copy leaves it to the server.
        Dim strSQL As String = "CREATE TABLE [#Source] ([EmailQueueAttachmentID] UNIQUEIDENTIFIER, [EmailQueueID] UNIQUEIDENTIFIER, [EmailQueueAttachmentContentID] NVARCHAR(MAX), [EmailQueueAttachmentFileName] NVARCHAR(MAX), [EmailQueueAttachmentMimeType] NVARCHAR(MAX), [EmailQueueAttachmentContent] VARBINARY(MAX), [__RecordIndex__] BIGINT IDENTITY(0, 1))"

        Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction) With {
           .CommandTimeout = EmailQueueAttachments.SQLTIMEOUT
        }
            scCommand.ExecuteNonQuery()
        End Using
    End Sub 'CreateMergeSourceTempTable

    Protected Shared Sub CreateDeleteSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
        Dim strSQL As String = "CREATE TABLE [#Source] ([EmailQueueAttachmentID] UNIQUEIDENTIFIER)"

        Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction) With {
           .CommandTimeout = EmailQueueAttachments.SQLTIMEOUT
        }
            scCommand.ExecuteNonQuery()
        End Using
    End Sub 'CreateDeleteSourceTempTable

    Protected Shared Sub DropSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
        Dim strSQL As String = "DROP TABLE [#Source]"

        Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction) With {
           .CommandTimeout = EmailQueueAttachments.SQLTIMEOUT
        }
            scCommand.ExecuteNonQuery()
        End Using
    End Sub 'DropSourceTempTable

    Private Shared Function CreateBulkMergeTable() As DataTable
        Dim dtSource As DataTable = New DataTable("EmailQueueAttachments")

        dtSource.Columns.Add("EmailQueueAttachmentID", GetType(Guid))
        dtSource.Columns.Add("EmailQueueID", GetType(Guid))
        dtSource.Columns.Add("EmailQueueAttachmentContentID", GetType(String))
        dtSource.Columns.Add("EmailQueueAttachmentFileName", GetType(String))
        dtSource.Columns.Add("EmailQueueAttachmentMimeType", GetType(String))
        dtSource.Columns.Add("EmailQueueAttachmentContent", GetType(Byte()))

        Return dtSource
    End Function 'CreateBulkMergeTable

    Private Shared Function CreateBulkDeleteTable() As DataTable
        Dim dtSource As DataTable = New DataTable("EmailQueueAttachments")

        dtSource.Columns.Add("EmailQueueAttachmentID", GetType(Guid))

        Return dtSource
    End Function 'CreateBulkDeleteTable

    ''' <summary>
    ''' Runs a command and builds an object from the first <see cref="SqlDataReader"/> row.
    ''' </summary>
    ''' <returns>A EmailQueueAttachments object built from the first row.</returns>
    Protected Shared Function LoadFromCommand(ByVal scCommand As SqlCommand) As EmailQueueAttachments
        Dim erRecord As EmailQueueAttachments = Nothing

        Using drReader As SqlDataReader = scCommand.ExecuteReader
            Try
                ' Only the first row is used, and any further rows are ignored. When there is
                ' no row, the method returns Nothing.
                If drReader.Read Then
                    ' The constructor reads the current row only, so Read must already have
                    ' returned True.
                    erRecord = New EmailQueueAttachments(drReader)
                End If
            Finally
                drReader.Close()
            End Try
        End Using

        Return erRecord
    End Function 'LoadFromCommand

    ''' <summary>
    ''' Runs a command and builds a list of EmailQueueAttachments objects from all the <see cref="SqlDataReader"/> rows.
    ''' </summary>
    ''' <returns>A List of EmailQueueAttachments objects built from the result set.</returns>
    Protected Shared Function LoadFromCommandList(ByVal scCommand As SqlCommand) As List(Of EmailQueueAttachments)
        Dim lstRecords As List(Of EmailQueueAttachments) = New List(Of EmailQueueAttachments)

        Using drReader As SqlDataReader = scCommand.ExecuteReader
            Try
                Do While drReader.Read
                    lstRecords.Add(New EmailQueueAttachments(drReader))
                Loop
            Finally
                drReader.Close()
            End Try
        End Using

        Return lstRecords
    End Function 'LoadFromCommandList

    Protected Shared Function CreateParam(ByVal strName As String, ByVal sdtType As SqlDbType, ByVal objValue As Object) As SqlParameter
        Return New SqlParameter(strName, sdtType) With {
           .Value = objValue
        }
    End Function 'CreateParam

    Protected Shared Function CreateSelect(ByVal astrWhere As String(), ByVal aspParams As SqlParameter(), ByVal astrSort As String(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim strSQL As String = "SELECT [EmailQueueAttachmentID], [EmailQueueID], [EmailQueueAttachmentContentID], [EmailQueueAttachmentFileName], [EmailQueueAttachmentMimeType], [EmailQueueAttachmentContent]" & vbCrLf & _
           "FROM [EmailQueueAttachments]"

        If Not astrWhere Is Nothing AndAlso astrWhere.Length > 0 Then
            ' Each condition is wrapped in parentheses and joined with AND. For example, {"A =
            ' 1", "B = 2"} gives WHERE (A = 1) AND (B = 2) on two lines. The fragments and
            ' sort terms are pasted in as SQL text, so values must go through aspParams.
            strSQL += vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
        End If

        If Not astrSort Is Nothing AndAlso astrSort.Length > 0 Then
            strSQL += vbCrLf & "ORDER BY " & String.Join(", ", astrSort)
        End If

        Dim scCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction) With {
           .CommandTimeout = EmailQueueAttachments.SQLTIMEOUT
        }

        If Not aspParams Is Nothing AndAlso aspParams.Length > 0 Then
            ' A SqlParameter can belong to only one command's collection, so the same
            ' parameter array cannot be passed to a second CreateSelect call.
            scCommand.Parameters.AddRange(aspParams)
        End If

        Return scCommand
    End Function 'CreateSelect

    Private Shared Function CreateInsert(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim strSQL As String = "INSERT INTO [EmailQueueAttachments] ([EmailQueueAttachmentID], [EmailQueueID], [EmailQueueAttachmentContentID], [EmailQueueAttachmentFileName], [EmailQueueAttachmentMimeType], [EmailQueueAttachmentContent])" & vbCrLf & _
           "VALUES (@EmailQueueAttachmentID, @EmailQueueID, @EmailQueueAttachmentContentID, @EmailQueueAttachmentFileName, @EmailQueueAttachmentMimeType, @EmailQueueAttachmentContent)"

        Dim scCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction) With {
           .CommandTimeout = EmailQueueAttachments.SQLTIMEOUT
        }
        scCommand.Parameters.Add("@EmailQueueAttachmentID", SqlDbType.UniqueIdentifier)
        scCommand.Parameters.Add("@EmailQueueID", SqlDbType.UniqueIdentifier)
        scCommand.Parameters.Add("@EmailQueueAttachmentContentID", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@EmailQueueAttachmentFileName", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@EmailQueueAttachmentMimeType", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@EmailQueueAttachmentContent", SqlDbType.VarBinary)

        Return scCommand
    End Function 'CreateInsert

    Private Shared Function CreateUpdate(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim strSQL As String = "UPDATE [EmailQueueAttachments]" & vbCrLf & _
           "SET [EmailQueueID] = @EmailQueueID, [EmailQueueAttachmentContentID] = @EmailQueueAttachmentContentID, [EmailQueueAttachmentFileName] = @EmailQueueAttachmentFileName, [EmailQueueAttachmentMimeType] = @EmailQueueAttachmentMimeType, [EmailQueueAttachmentContent] = @EmailQueueAttachmentContent" & vbCrLf & _
           "WHERE ([EmailQueueAttachmentID] = @EmailQueueAttachmentID)"

        Dim scCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction) With {
           .CommandTimeout = EmailQueueAttachments.SQLTIMEOUT
        }
        scCommand.Parameters.Add("@EmailQueueAttachmentID", SqlDbType.UniqueIdentifier)
        scCommand.Parameters.Add("@EmailQueueID", SqlDbType.UniqueIdentifier)
        scCommand.Parameters.Add("@EmailQueueAttachmentContentID", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@EmailQueueAttachmentFileName", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@EmailQueueAttachmentMimeType", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@EmailQueueAttachmentContent", SqlDbType.VarBinary)

        Return scCommand
    End Function 'CreateUpdate

    Private Shared Function CreateDelete(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim strSQL As String = "DELETE FROM [EmailQueueAttachments]" & vbCrLf & _
           "WHERE [EmailQueueAttachmentID] = @EmailQueueAttachmentID"

        Dim scCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction) With {
           .CommandTimeout = EmailQueueAttachments.SQLTIMEOUT
        }
        scCommand.Parameters.Add("@EmailQueueAttachmentID", SqlDbType.UniqueIdentifier)

        Return scCommand
    End Function 'CreateDelete

    Private Shared Function CreateBulkMerge(ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal astrPartitionFields As String(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim strSQL As String = "DECLARE @Output TABLE([__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbCrLf & _
           "MERGE INTO [EmailQueueAttachments] AS d" & vbCrLf & _
           "USING [#Source] AS s" & vbCrLf & _
           "ON (d.[EmailQueueAttachmentID] = s.[EmailQueueAttachmentID])" & vbCrLf

        ' The partition fields narrow the match to rows that also agree on those columns.
        If Not astrPartitionFields Is Nothing AndAlso astrPartitionFields.Length > 0 Then
            strSQL += "AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField As String) "d.[" & strField & "] = s.[" & strField & "]").ToArray) & ")" & vbCrLf
        End If

        If blnInsert Then
            strSQL += "WHEN NOT MATCHED BY TARGET" & vbCrLf
            ' Any source row whose ID is not in the table is inserted, whether or not its
            ' record is flagged new.
            strSQL += "    THEN INSERT ([EmailQueueAttachmentID], [EmailQueueID], [EmailQueueAttachmentContentID], [EmailQueueAttachmentFileName], [EmailQueueAttachmentMimeType], [EmailQueueAttachmentContent])" & vbCrLf
            strSQL += "    VALUES (s.[EmailQueueAttachmentID], s.[EmailQueueID], s.[EmailQueueAttachmentContentID], s.[EmailQueueAttachmentFileName], s.[EmailQueueAttachmentMimeType], s.[EmailQueueAttachmentContent])" & vbCrLf
        End If

        If blnDelete Then
            If Not astrPartitionFields Is Nothing AndAlso astrPartitionFields.Length > 0 Then
                ' When partition fields are given, the delete is limited to rows whose
                ' partition columns equal parameters named @field. The caller must add those
                ' parameters to the returned command.
                strSQL += "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField As String) "d.[" & strField & "] = @" & strField).ToArray) & ")" & vbCrLf
            Else
                ' With no partition fields, every row in EmailQueueAttachments whose ID is
                ' missing from #Source is deleted, whatever its EmailQueueID. An empty record
                ' list therefore empties the whole table.
                strSQL += "WHEN NOT MATCHED BY SOURCE" & vbCrLf
            End If

            strSQL += "    THEN DELETE" & vbCrLf
        End If

        If blnUpdate Then
            ' Each column is compared in a NULL-safe way, so NULL to NULL counts as equal and
            ' NULL to a value counts as different. COLLATE DATABASE_DEFAULT on both sides
            ' stops a collation conflict between the tempdb columns and the target columns.
            ' Matched rows whose values are all equal are not updated and produce no OUTPUT
            ' row, so Updated counts only rows that really changed.
            strSQL += "WHEN MATCHED AND ((NOT ((d.[EmailQueueID] IS NOT NULL AND s.[EmailQueueID] IS NOT NULL AND d.[EmailQueueID] = s.[EmailQueueID]) OR (d.[EmailQueueID] IS NULL AND s.[EmailQueueID] IS NULL))) OR (NOT ((d.[EmailQueueAttachmentContentID] IS NOT NULL AND s.[EmailQueueAttachmentContentID] IS NOT NULL AND d.[EmailQueueAttachmentContentID] COLLATE DATABASE_DEFAULT = s.[EmailQueueAttachmentContentID] COLLATE DATABASE_DEFAULT) OR (d.[EmailQueueAttachmentContentID] IS NULL AND s.[EmailQueueAttachmentContentID] IS NULL))) OR (NOT ((d.[EmailQueueAttachmentFileName] IS NOT NULL AND s.[EmailQueueAttachmentFileName] IS NOT NULL AND d.[EmailQueueAttachmentFileName] COLLATE DATABASE_DEFAULT = s.[EmailQueueAttachmentFileName] COLLATE DATABASE_DEFAULT) OR (d.[EmailQueueAttachmentFileName] IS NULL AND s.[EmailQueueAttachmentFileName] IS NULL))) OR (NOT ((d.[EmailQueueAttachmentMimeType] IS NOT NULL AND s.[EmailQueueAttachmentMimeType] IS NOT NULL AND d.[EmailQueueAttachmentMimeType] COLLATE DATABASE_DEFAULT = s.[EmailQueueAttachmentMimeType] COLLATE DATABASE_DEFAULT) OR (d.[EmailQueueAttachmentMimeType] IS NULL AND s.[EmailQueueAttachmentMimeType] IS NULL))) OR (NOT ((d.[EmailQueueAttachmentContent] IS NOT NULL AND s.[EmailQueueAttachmentContent] IS NOT NULL AND d.[EmailQueueAttachmentContent] = s.[EmailQueueAttachmentContent]) OR (d.[EmailQueueAttachmentContent] IS NULL AND s.[EmailQueueAttachmentContent] IS NULL))))" & vbCrLf
            strSQL += "    THEN UPDATE SET d.[EmailQueueID] = s.[EmailQueueID], d.[EmailQueueAttachmentContentID] = s.[EmailQueueAttachmentContentID], d.[EmailQueueAttachmentFileName] = s.[EmailQueueAttachmentFileName], d.[EmailQueueAttachmentMimeType] = s.[EmailQueueAttachmentMimeType], d.[EmailQueueAttachmentContent] = s.[EmailQueueAttachmentContent]" & vbCrLf
        End If

        ' The output goes into a table variable and is then selected, because SQL Server
        ' rejects a bare OUTPUT clause on a target that has enabled triggers. The result has
        ' one row per affected row: the action text first, then the source row's
        ' __RecordIndex__.
        strSQL += "OUTPUT $action, s.[__RecordIndex__] INTO @Output;" & vbCrLf
        strSQL += "SELECT * FROM @Output"

        Return New SqlCommand(strSQL, scConnection, stTransaction) With {
           .CommandTimeout = EmailQueueAttachments.SQLTIMEOUT
        }
    End Function 'CreateBulkMerge

    Private Shared Function CreateBulkDelete(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim strSQL As String = "DELETE d" & vbCrLf & _
           "FROM [EmailQueueAttachments] d" & vbCrLf & _
           "INNER JOIN [#Source] s ON d.[EmailQueueAttachmentID] = s.[EmailQueueAttachmentID]"

        Return New SqlCommand(strSQL, scConnection, stTransaction) With {
           .CommandTimeout = EmailQueueAttachments.SQLTIMEOUT
        }
    End Function 'CreateBulkDelete

#End Region 'Methods

#Region "Ordinals"

    ''' <summary>
    ''' These positions tie together the SELECT column order, the parameter order in
    ''' CreateInsert and CreateUpdate, and the DataTable column order for the merge. All of them
    ''' must change together.
    ''' </summary>
    Protected NotInheritable Class Ordinals
        Public Const EmailQueueAttachmentID As Integer = 0
        Public Const EmailQueueID As Integer = 1
        Public Const EmailQueueAttachmentContentID As Integer = 2
        Public Const EmailQueueAttachmentFileName As Integer = 3
        Public Const EmailQueueAttachmentMimeType As Integer = 4
        Public Const EmailQueueAttachmentContent As Integer = 5

        'Prevents the unnecessary creation of a class instance.
        Private Sub New()
        End Sub 'New
    End Class 'Ordinals

#End Region 'Ordinals

#Region "Changes"

    ''' <summary>
    ''' This holds the row counts produced by a bulk merge.
    ''' </summary>
    Public Structure Changes
        Public Total, Inserted, Updated, Deleted As Integer

        Public Sub New(ByVal intInserted As Integer, ByVal intUpdated As Integer, ByVal intDeleted As Integer)
            ' Total is the sum of the three counts. For example, 3 inserted, 2 updated and 1
            ' deleted give a Total of 6.
            Total = intInserted + intUpdated + intDeleted
            Inserted = intInserted
            Updated = intUpdated
            Deleted = intDeleted
        End Sub 'New
    End Structure 'Changes

#End Region 'Changes

#Region "Async"

    ''' <summary>
    ''' Gets all records from the table.
    ''' </summary>
    ''' <param name="scConnection">A <see cref="SqlConnection"/> to run the operation against.</param>
    ''' <param name="stTransaction">An option <see cref="SqlTransaction"/> to run the operation within.</param>
    ''' <returns>A collection representing all of the records in the table.</returns>
    Public Shared Async Function LoadAllAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Threading.Tasks.Task(Of List(Of EmailQueueAttachments))
        Using scCommand As SqlCommand = EmailQueueAttachments.CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return Await EmailQueueAttachments.LoadFromCommandListAsync(scCommand)
        End Using
    End Function 'LoadAllAsync

    ''' <summary>
    ''' Gets records from the table by primary key values.
    ''' </summary>
    ''' <param name="gEmailQueueAttachmentID">The record's EmailQueueAttachmentID.</param>
    ''' <param name="scConnection">A <see cref="SqlConnection"/> to run the operation against.</param>
    ''' <param name="stTransaction">An option <see cref="SqlTransaction"/> to run the operation within.</param>
    ''' <returns>The matching record, or Nothing if there is none.</returns>
    Public Shared Async Function LoadByIDAsync(ByVal gEmailQueueAttachmentID As Guid, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Threading.Tasks.Task(Of EmailQueueAttachments)
        Using scCommand As SqlCommand = EmailQueueAttachments.CreateSelect({
            "[EmailQueueAttachmentID] = @EmailQueueAttachmentID"
         }, {
            EmailQueueAttachments.CreateParam("@EmailQueueAttachmentID", SqlDbType.UniqueIdentifier, gEmailQueueAttachmentID)
         }, Nothing, scConnection, stTransaction)
            Return Await EmailQueueAttachments.LoadFromCommandAsync(scCommand)
        End Using
    End Function 'LoadByIDAsync

    ''' <summary>
    ''' Creates a new record if it is new, else it updates the record in the table
    ''' to match the values assigned to the properties of the record class.
    ''' </summary>
    ''' <param name="scConnection">A <see cref="SqlConnection"/> to run the operation against.</param>
    ''' <param name="stTransaction">An option <see cref="SqlTransaction"/> to run the operation within.</param>
    Public Async Function SaveAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Threading.Tasks.Task
        'Checks to see if this is a new record.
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
    End Function 'SaveAsync

    ''' <summary>
    ''' Deletes the underlying record.
    ''' </summary>
    ''' <param name="scConnection">A <see cref="SqlConnection"/> to run the operation against.</param>
    ''' <param name="stTransaction">An option <see cref="SqlTransaction"/> to run the operation within.</param>
    Public Async Function DeleteAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Threading.Tasks.Task
        'Checks to see if this is a new record.
        If Not m_blnIsNew Then
            Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
                SetParamsDelete(scCommand)

                Await scCommand.ExecuteNonQueryAsync
            End Using
        End If
    End Function 'DeleteAsync

    ''' <summary>
    ''' Creates new records and updates existing records within the table
    ''' to match the values assigned to the properties of the record classes.
    ''' </summary>
    ''' <param name="lstRecords">A collection of the record classes whose underlying records need to be saved.</param>
    ''' <param name="scConnection">A <see cref="SqlConnection"/> to run the operation against.</param>
    ''' <param name="stTransaction">An option <see cref="SqlTransaction"/> to run the operation within.</param>
    Public Shared Async Function SaveAsync(lstRecords As List(Of EmailQueueAttachments), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Threading.Tasks.Task(Of EmailQueueAttachments.Changes)
        Dim llRecords As LinkedList(Of EmailQueueAttachments) = New LinkedList(Of EmailQueueAttachments)

        'For efficiency we're going to load a LinkedList only with records that have been changed.
        'That way if the list is predominantly unchanged records, we won't waste time or memory dealing with them.
        For Each erCurrent As EmailQueueAttachments In lstRecords
            If erCurrent.m_blnIsNew OrElse erCurrent.m_blnIsDirty Then
                llRecords.AddLast(erCurrent)
            End If
        Next erCurrent

        Return Await EmailQueueAttachments.BulkMergeAsync(llRecords.ToArray, True, True, False, scConnection, stTransaction)
    End Function 'SaveAsync

    ''' <summary>
    ''' Creates new records, updates existing records and deletes missing records within the table
    ''' to match the values assigned to the properties of the record classes.
    ''' </summary>
    ''' <param name="lstRecords">A collection of the record classes whose underlying records need to be synced.</param>
    ''' <param name="scConnection">A <see cref="SqlConnection"/> to run the operation against.</param>
    ''' <param name="stTransaction">An option <see cref="SqlTransaction"/> to run the operation within.</param>
    Public Shared Async Function SyncAsync(lstRecords As List(Of EmailQueueAttachments), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Threading.Tasks.Task(Of EmailQueueAttachments.Changes)
        Return Await EmailQueueAttachments.BulkMergeAsync(lstRecords.ToArray, True, True, True, scConnection, stTransaction)
    End Function 'SyncAsync

    ''' <summary>
    ''' Deletes the underlying records.
    ''' </summary>
    ''' <param name="lstRecords">A collection of the record classes whose underlying records need to be deleted.</param>
    ''' <param name="scConnection">A <see cref="SqlConnection"/> to run the operation against.</param>
    ''' <param name="stTransaction">An option <see cref="SqlTransaction"/> to run the operation within.</param>
    ''' <returns>The number of records that were deleted.</returns>
    Public Shared Async Function DeleteAsync(lstRecords As List(Of EmailQueueAttachments), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Threading.Tasks.Task(Of Integer)
        Return Await EmailQueueAttachments.BulkDeleteAsync(lstRecords.ToArray, scConnection, stTransaction)
    End Function 'DeleteAsync

    Private Shared Async Function BulkMergeAsync(atRecords() As EmailQueueAttachments, ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Threading.Tasks.Task(Of EmailQueueAttachments.Changes)
        Dim c As EmailQueueAttachments.Changes
        ' This follows the same order and rules as BulkMerge. The upload and the drop are
        ' synchronous calls even in this async path.
        Await EmailQueueAttachments.CreateMergeSourceTempTableAsync(scConnection, stTransaction)

        Try
            EmailQueueAttachments.UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)

            Using scMerge As SqlCommand = EmailQueueAttachments.CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
                c = Await EmailQueueAttachments.ProcessMergeAsync(atRecords, scMerge, scConnection, stTransaction)
            End Using
        Finally
            EmailQueueAttachments.DropSourceTempTable(scConnection, stTransaction)
        End Try

        'Mark all of the records that had been either inserted or updated as neither being new nor dirty anymore.
        For Each erCurrent As EmailQueueAttachments In atRecords
            erCurrent.m_blnIsNew = False
            erCurrent.m_blnIsDirty = False
        Next erCurrent

        Return c
    End Function 'BulkMergeAsync

    Private Shared Async Function BulkDeleteAsync(atRecords() As EmailQueueAttachments, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Threading.Tasks.Task(Of Integer)
        Await EmailQueueAttachments.CreateDeleteSourceTempTableAsync(scConnection, stTransaction)

        Dim intDeleted As Integer

        Try
            Dim drRow As DataRow

            Using dtSource As DataTable = EmailQueueAttachments.CreateBulkDeleteTable()
                For Each erCurrent As EmailQueueAttachments In atRecords
                    drRow = dtSource.NewRow
                    erCurrent.SetRowDelete(drRow)
                    dtSource.Rows.Add(drRow)
                Next erCurrent

                Using bcCopy As SqlBulkCopy = New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction) With {
                    .DestinationTableName = "#Source"
                 }
                    For Each dcColumn As DataColumn In dtSource.Columns
                        bcCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                    Next dcColumn

                    bcCopy.WriteToServer(dtSource)
                End Using
            End Using

            Using scDelete As SqlCommand = EmailQueueAttachments.CreateBulkDelete(scConnection, stTransaction)
                intDeleted = Await scDelete.ExecuteNonQueryAsync
            End Using
        Finally
            EmailQueueAttachments.DropSourceTempTable(scConnection, stTransaction)
        End Try

        Return intDeleted
    End Function 'BulkDeleteAsync

    Private Shared Async Function ProcessMergeAsync(atRecords() As EmailQueueAttachments, scMerge As SqlCommand, scConnection As SqlConnection, stTransaction As SqlTransaction) As Threading.Tasks.Task(Of EmailQueueAttachments.Changes)
        Dim intInserted, intUpdated, intDeleted As Integer

        ' The reader is disposed before the Finally in BulkMergeAsync drops #Source, which
        ' frees the connection for that command.
        Using drMerged As SqlDataReader = Await scMerge.ExecuteReaderAsync
            Try
                Do While Await drMerged.ReadAsync
                    Select Case CStr(drMerged(0)).ToLower
                        Case "insert"
                            intInserted += 1
                        Case "update"
                            intUpdated += 1
                        Case "delete"
                            intDeleted += 1
                    End Select
                Loop
            Finally
                drMerged.Close()
            End Try
        End Using

        Return New EmailQueueAttachments.Changes(intInserted, intUpdated, intDeleted)
    End Function 'ProcessMergeAsync

    Protected Shared Async Function CreateMergeSourceTempTableAsync(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Threading.Tasks.Task
        Dim strSQL As String = "CREATE TABLE [#Source] ([EmailQueueAttachmentID] UNIQUEIDENTIFIER, [EmailQueueID] UNIQUEIDENTIFIER, [EmailQueueAttachmentContentID] NVARCHAR(MAX), [EmailQueueAttachmentFileName] NVARCHAR(MAX), [EmailQueueAttachmentMimeType] NVARCHAR(MAX), [EmailQueueAttachmentContent] VARBINARY(MAX), [__RecordIndex__] BIGINT IDENTITY(0, 1))"

        Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction) With {
           .CommandTimeout = EmailQueueAttachments.SQLTIMEOUT
        }
            Await scCommand.ExecuteNonQueryAsync
        End Using
    End Function 'CreateMergeSourceTempTableAsync

    Protected Shared Async Function CreateDeleteSourceTempTableAsync(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Threading.Tasks.Task
        Dim strSQL As String = "CREATE TABLE [#Source] ([EmailQueueAttachmentID] UNIQUEIDENTIFIER)"

        Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction) With {
           .CommandTimeout = EmailQueueAttachments.SQLTIMEOUT
        }
            Await scCommand.ExecuteNonQueryAsync
        End Using
    End Function 'CreateDeleteSourceTempTableAsync

    Protected Shared Async Function DropSourceTempTableAsync(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Threading.Tasks.Task
        Dim strSQL As String = "DROP TABLE [#Source]"

        Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction) With {
           .CommandTimeout = EmailQueueAttachments.SQLTIMEOUT
        }
            Await scCommand.ExecuteNonQueryAsync
        End Using
    End Function 'DropSourceTempTableAsync

    ''' <summary>
    ''' Runs a command and builds an object from the first <see cref="SqlDataReader"/> row.
    ''' </summary>
    ''' <returns>A EmailQueueAttachments object built from the first row.</returns>
    Protected Shared Async Function LoadFromCommandAsync(ByVal scCommand As SqlCommand) As Threading.Tasks.Task(Of EmailQueueAttachments)
        Dim erRecord As EmailQueueAttachments = Nothing

        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync
            Try
                If Await drReader.ReadAsync Then
                    erRecord = New EmailQueueAttachments(drReader)
                End If
            Finally
                drReader.Close()
            End Try
        End Using

        Return erRecord
    End Function 'LoadFromCommandAsync

    ''' <summary>
    ''' Runs a command and builds a list of EmailQueueAttachments objects from all the <see cref="SqlDataReader"/> rows.
    ''' </summary>
    ''' <returns>A List of EmailQueueAttachments objects built from the result set.</returns>
    Protected Shared Async Function LoadFromCommandListAsync(ByVal scCommand As SqlCommand) As Threading.Tasks.Task(Of List(Of EmailQueueAttachments))
        Dim lstRecords As List(Of EmailQueueAttachments) = New List(Of EmailQueueAttachments)

        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync
            Try
                Do While Await drReader.ReadAsync
                    lstRecords.Add(New EmailQueueAttachments(drReader))
                Loop
            Finally
                drReader.Close()
            End Try
        End Using

        Return lstRecords
    End Function 'LoadFromCommandListAsync

#End Region 'Async

#End Region 'DAL

End Class 'EmailQueueAttachments
