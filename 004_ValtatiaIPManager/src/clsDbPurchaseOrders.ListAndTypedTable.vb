' Reads, deletes and lists rows of the PurchaseOrders SQL table, and defines the typed table and
' row classes that hold them. GetRecordLike builds a WHERE clause from caller-supplied parameters
' and fills a clsDsPurchaseOrders under the caller's connection and transaction. The Delete
' overloads either open their own connection or run on one the caller owns, and
' GetPurchaseOrderList opens its own connection and returns an untyped DataTable.
' clsDtPurchaseOrders caches its columns in fields that clsDrPurchaseOrders reads through, so row
' accessors depend on InitClass or InitVars having run.
Imports System.Data.SqlClient
Imports System.Math
Imports Valtatia.Logging
Imports Valtatia.IP.Manager.clsDbPurchaseOrders
Imports Infragistics.Win.UltraWinGrid

Partial Friend NotInheritable Class clsDbPurchaseOrders

#Region "  Retrieval  "

    Friend Shared Function GetRecordLike(scConnection As SqlConnection, stTransaction As SqlTransaction, ParamArray aspParams() As SqlParameter) As clsDsPurchaseOrders
        Try
            Dim sSQL As String
            Dim splCurrentParam As SqlParameter
            Dim liParams As New List(Of String)

            sSQL = "SELECT [ID], [PurchaseOrderNo], [EntityCode], [DailyLimit], [Comment], [IsOverSpendApproved], [IsHidden], [IsActive], [DateCreated], [DateApproved] FROM [PurchaseOrders]"
            ' String values are matched with LIKE, so the caller supplies any wildcards. Other
            ' values use equality. For example, @EntityCode = "AB%" with @IsActive = True yields
            ' "WHERE [EntityCode] LIKE @EntityCode AND [IsActive] = @IsActive".
            For Each splCurrentParam In aspParams
                ' The name is spliced into the SQL text as a column, so a name without '@' is
                ' rejected before any SQL is built.
                If Not splCurrentParam.ParameterName.StartsWith("@") Then Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & splCurrentParam.ParameterName)
                If TypeOf splCurrentParam.Value Is String Then
                    ' Trim removes '@' from both ends of the name, not only from the start.
                    liParams.Add("[" & splCurrentParam.ParameterName.Trim("@") & "] LIKE " & splCurrentParam.ParameterName)
                Else
                    liParams.Add("[" & splCurrentParam.ParameterName.Trim("@") & "] = " & splCurrentParam.ParameterName)
                End If
            Next
            ' With no parameters there is no WHERE clause and every row of the table is returned.
            If liParams.Count > 0 Then sSQL = sSQL & " WHERE " & Join(liParams.ToArray, " AND ")

            Using scmGetRecordLike As New SqlCommand(sSQL, scConnection, stTransaction)
                ' A SqlParameter can belong to only one command's collection, so the same
                ' parameter objects cannot be passed to a second command while this one still
                ' holds them.
                scmGetRecordLike.Parameters.AddRange(aspParams)
                Using sdaGetRecordLike As New SqlDataAdapter(scmGetRecordLike)
                    GetRecordLike = New clsDsPurchaseOrders
                    ' Rows go into the dataset table named "PurchaseOrders", so the dataset's
                    ' table mapping depends on that name.
                    sdaGetRecordLike.Fill(GetRecordLike, "PurchaseOrders")
                End Using
            End Using
        Catch ex As System.Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException("clsDbPurchaseOrders.GetRecord: Error retrieving data from table ""PurchaseOrders"": " & ex.Message, ex)

        End Try
    End Function

#End Region
#Region "  Deletion  "

    ''' <summary>
    ''' Opens and closes its own connection, so it runs outside any caller transaction. The row
    ''' count from ExecuteNonQuery is ignored, so an ID with no matching row is not reported.
    ''' </summary>
    Friend Shared Sub Delete(guidID As Guid)
        Try
            Dim sSQL As String

            sSQL = "DELETE FROM [PurchaseOrders] WHERE [ID] = @ID"

            Using scConnection As New SqlConnection(g_strConnectionString)
                scConnection.Open()

                Using scmDelete As New SqlCommand(sSQL, scConnection)
                    scmDelete.Parameters.AddWithValue("@ID", guidID)
                    scmDelete.ExecuteNonQuery()
                End Using
                scConnection.Close()
            End Using

        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbPurchaseOrders.Delete: Error deleting data from table ""PurchaseOrders"": " & ex.Message, ex)

        End Try
    End Sub
    ''' <summary>
    ''' Runs on the caller's connection, which must already be open. The command has no transaction,
    ''' so on a connection that has an open transaction the call fails and surfaces as an
    ''' ApplicationException.
    ''' </summary>
    Friend Shared Sub Delete(scConnection As SqlConnection, guidID As Guid)
        Try
            Dim sSQL As String

            sSQL = "DELETE FROM [PurchaseOrders] WHERE [ID] = @ID"

            Using scmDelete As New SqlCommand(sSQL, scConnection)
                scmDelete.Parameters.AddWithValue("@ID", guidID)
                scmDelete.ExecuteNonQuery()
            End Using

        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbPurchaseOrders.Delete: Error deleting data from table ""PurchaseOrders"": " & ex.Message, ex)

        End Try
    End Sub
    ''' <summary>
    ''' Enlists in the caller's transaction, so the delete commits or rolls back with the other work
    ''' in it.
    ''' </summary>
    Friend Shared Sub Delete(scConnection As SqlConnection, stTransaction As SqlTransaction, guidID As Guid)
        Try
            Dim sSQL As String

            sSQL = "DELETE FROM [PurchaseOrders] WHERE [ID] = @ID"

            Using scmDelete As New SqlCommand(sSQL, scConnection, stTransaction)
                scmDelete.Parameters.AddWithValue("@ID", guidID)
                scmDelete.ExecuteNonQuery()
            End Using

        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbPurchaseOrders.Delete: Error deleting data from table ""PurchaseOrders"": " & ex.Message, ex)

        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Returns only rows where IsActive is 1, newest DateCreated first. strEntityCode and strPONo
    ''' must not be Nothing, because ToUpper and Length are called on them, and the resulting
    ''' exception is wrapped as an ApplicationException.
    ''' </summary>
    Friend Shared Function GetPurchaseOrderList(dtFromDate As Date?, dtToDate As Date?, strEntityCode As String, strPONo As String, Optional blnIncludeHiddenPO As Boolean = False) As DataTable
        Dim sSQL As String

        ' The SQL text and the parameter list are built under the same conditions, so both blocks
        ' must change together or the command will reference parameters that were never added.
        Try
            sSQL = "SELECT [ID], [EntityCode], [PurchaseOrderNo], [DailyLimit], [Comment], [IsHidden], [IsOverSpendApproved], [DateApproved], [DateCreated] "
            sSQL = sSQL & " FROM [PurchaseOrders]"
            sSQL = sSQL & " WHERE [IsActive]=1"
            ' A NULL IsHidden counts as not hidden, so such rows stay in the list unless they are
            ' filtered some other way.
            If Not blnIncludeHiddenPO Then
                sSQL = sSQL & " AND ([IsHidden]=0 OR [IsHidden] IS NULL)"
            End If
            ' Only dtFromDate decides whether the date filter applies, and dtToDate is then
            ' used as the upper bound, which is left out. A ToDate at midnight therefore
            ' excludes every order created that day.
            If dtFromDate IsNot Nothing Then sSQL = sSQL & " AND ([DateCreated] >= @FromDate AND [DateCreated] < @ToDate )"
            ' "ALL" is compared case-insensitively, so "all" or "All" also turn off the entity
            ' filter.
            If strEntityCode.ToUpper <> "ALL" Then sSQL = sSQL & " AND [EntityCode] = @EntityCode"
            ' An empty strPONo turns off the number filter.
            If strPONo.Length > 0 Then sSQL = sSQL & " AND [PurchaseOrderNo] LIKE @PurchaseOrderNo"
            sSQL = sSQL & " ORDER BY [DateCreated] DESC"

            Using scConnection As New SqlConnection(g_strConnectionString)
                scConnection.Open()
                Using scmSelectRecords As New SqlCommand(sSQL, scConnection)
                    If dtFromDate IsNot Nothing Then
                        scmSelectRecords.Parameters.Add(New SqlParameter("@FromDate", dtFromDate))
                        scmSelectRecords.Parameters.Add(New SqlParameter("@ToDate", dtToDate))
                    End If

                    If strEntityCode.ToUpper <> "ALL" Then scmSelectRecords.Parameters.Add(New SqlParameter("@EntityCode", strEntityCode))
                    ' The number is wrapped in wildcards for a substring match. For example, "123"
                    ' becomes "%123%", which matches "PO-1234".
                    If strPONo.Length > 0 Then scmSelectRecords.Parameters.Add(New SqlParameter("@PurchaseOrderNo", "%" & strPONo & "%"))

                    Using sdaSelectRecords As New SqlDataAdapter(scmSelectRecords)
                        ' The returned table is untyped, so callers read columns by name rather
                        ' than through clsDtPurchaseOrders.
                        GetPurchaseOrderList = New DataTable("WorkOrders")
                        sdaSelectRecords.Fill(GetPurchaseOrderList)
                    End Using
                End Using
                scConnection.Close()
            End Using

        Catch ex As Exception
            Throw New ApplicationException("clsDbPurchaseOrders.GetPurchaseOrderList: Error retrieving data from table ""WorkOrders"": " & ex.Message, ex)

        End Try
    End Function

#Region "  Typed Table  "

    ''' <summary>
    ''' Typed table over the PurchaseOrders columns. Its column fields must point at this instance's
    ''' own columns, because every clsDrPurchaseOrders accessor indexes the row through them.
    ''' </summary>
    Friend Class clsDtPurchaseOrders
        Inherits TypedTableBase(Of clsDrPurchaseOrders)

        Private m_dcID As DataColumn
        Private m_dcPurchaseOrderNo As DataColumn
        Private m_dcEntityCode As DataColumn
        Private m_dcDailyLimit As DataColumn
        Private m_dcComment As DataColumn
        Private m_dcIsOverSpendApproved As DataColumn
        Private m_dcIsHidden As DataColumn
        Private m_dcIsActive As DataColumn
        Private m_dcDateCreated As DataColumn
        Private m_dcDateApproved As DataColumn

        Public Event PurchaseOrdersRowChanging As PurchaseOrdersRowChangeEventHandler
        Public Event PurchaseOrdersRowChanged As PurchaseOrdersRowChangeEventHandler
        Public Event PurchaseOrdersRowDeleting As PurchaseOrdersRowChangeEventHandler
        Public Event PurchaseOrdersRowDeleted As PurchaseOrdersRowChangeEventHandler

        Public Delegate Sub PurchaseOrdersRowChangeEventHandler(sender As Object, e As clsDtPurchaseOrdersRowChangeEventArgs)

        ''' <summary>
        ''' Builds the ten columns between BeginInit and EndInit, so the table is ready for use when
        ''' the constructor returns.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            Me.TableName = "PurchaseOrders"
            Me.BeginInit()
            Me.InitClass()
            Me.EndInit()
        End Sub

        ''' <summary>
        ''' Copies only name and settings from an existing table and creates no columns.
        ''' table.DataSet must not be Nothing, since its CaseSensitive, Locale and Namespace are
        ''' read. Settings are copied only where the table differs from its dataset.
        ''' </summary>
        Friend Sub New(table As DataTable)
            MyBase.New()
            Me.TableName = table.TableName
            If (table.CaseSensitive <> table.DataSet.CaseSensitive) Then
                Me.CaseSensitive = table.CaseSensitive
            End If
            If (table.Locale.ToString <> table.DataSet.Locale.ToString) Then
                Me.Locale = table.Locale
            End If
            If (table.Namespace <> table.DataSet.Namespace) Then
                Me.Namespace = table.Namespace
            End If
            Me.Prefix = table.Prefix
            Me.MinimumCapacity = table.MinimumCapacity
        End Sub

        ''' <summary>
        ''' The columns come from the serialized data, so InitVars is needed to rebind the cached
        ''' fields to them by name.
        ''' </summary>
        Protected Sub New(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
            Me.InitVars()
        End Sub

        Public ReadOnly Property IDColumn() As DataColumn
            Get
                Return m_dcID
            End Get
        End Property

        Public ReadOnly Property PurchaseOrderNoColumn() As DataColumn
            Get
                Return m_dcPurchaseOrderNo
            End Get
        End Property

        Public ReadOnly Property EntityCodeColumn() As DataColumn
            Get
                Return m_dcEntityCode
            End Get
        End Property

        Public ReadOnly Property DailyLimitColumn() As DataColumn
            Get
                Return m_dcDailyLimit
            End Get
        End Property

        Public ReadOnly Property CommentColumn() As DataColumn
            Get
                Return m_dcComment
            End Get
        End Property

        Public ReadOnly Property IsOverSpendApprovedColumn() As DataColumn
            Get
                Return m_dcIsOverSpendApproved
            End Get
        End Property

        Public ReadOnly Property IsHiddenColumn() As DataColumn
            Get
                Return m_dcIsHidden
            End Get
        End Property

        Public ReadOnly Property IsActiveColumn() As DataColumn
            Get
                Return m_dcIsActive
            End Get
        End Property

        Public ReadOnly Property DateCreatedColumn() As DataColumn
            Get
                Return m_dcDateCreated
            End Get
        End Property

        Public ReadOnly Property DateApprovedColumn() As DataColumn
            Get
                Return m_dcDateApproved
            End Get
        End Property

        ''' <summary>
        ''' Same as Rows.Count. It is provided so the typed table can be counted and indexed
        ''' directly.
        ''' </summary>
        Public ReadOnly Property Count() As Integer
            Get
                Return Me.Rows.Count
            End Get
        End Property

        Public Default ReadOnly Property Item(index As Integer) As clsDrPurchaseOrders
            Get
                ' The cast succeeds because NewRowFromBuilder makes every row in this table a
                ' clsDrPurchaseOrders.
                Return CType(Me.Rows(index), clsDrPurchaseOrders)
            End Get
        End Property

        Public Overloads Sub AddPurchaseOrdersRow(row As clsDrPurchaseOrders)
            Me.Rows.Add(row)
        End Sub

        ''' <summary>
        ''' Values are assigned through ItemArray by position, so their order must match the column
        ''' order in InitClass. DateApproved cannot be passed as null here; to store DBNull, set it
        ''' on the row after adding it.
        ''' </summary>
        Public Overloads Function AddPurchaseOrdersRow(ID As Guid, PurchaseOrderNo As String, EntityCode As String, DailyLimit As Decimal, Comment As String, IsOverSpendApproved As Boolean, IsHidden As Boolean, IsActive As Boolean, DateCreated As Date, DateApproved As Date) As clsDrPurchaseOrders
            Dim rowPurchaseOrders As clsDrPurchaseOrders = CType(Me.NewRow, clsDrPurchaseOrders)
            Dim aoColumnValues() As Object = New Object() {ID, PurchaseOrderNo, EntityCode, DailyLimit, Comment, IsOverSpendApproved, IsHidden, IsActive, DateCreated, DateApproved}
            rowPurchaseOrders.ItemArray = aoColumnValues
            Me.Rows.Add(rowPurchaseOrders)
            Return rowPurchaseOrders
        End Function

        Public Overrides Function Clone() As DataTable
            ' The base clone's column fields would still refer to the source table's columns until
            ' InitVars rebinds them to the clone's columns.
            Dim dtClone As clsDtPurchaseOrders = CType(MyBase.Clone, clsDtPurchaseOrders)
            dtClone.InitVars()
            Return dtClone
        End Function

        Protected Overrides Function CreateInstance() As DataTable
            Return New clsDtPurchaseOrders()
        End Function

        ''' <summary>
        ''' Looks up each column by name. A name that is absent leaves its field Nothing, and
        ''' accessors that use it then fail.
        ''' </summary>
        Friend Sub InitVars()
            m_dcID = Me.Columns("ID")
            m_dcPurchaseOrderNo = Me.Columns("PurchaseOrderNo")
            m_dcEntityCode = Me.Columns("EntityCode")
            m_dcDailyLimit = Me.Columns("DailyLimit")
            m_dcComment = Me.Columns("Comment")
            m_dcIsOverSpendApproved = Me.Columns("IsOverSpendApproved")
            m_dcIsHidden = Me.Columns("IsHidden")
            m_dcIsActive = Me.Columns("IsActive")
            m_dcDateCreated = Me.Columns("DateCreated")
            m_dcDateApproved = Me.Columns("DateApproved")
        End Sub

        Private Sub InitClass()
            ' ID is the only column that rejects DBNull, so adding a row without an ID raises
            ' NoNullAllowedException.
            m_dcID = New DataColumn("ID", GetType(Guid), Nothing, MappingType.Element)
            m_dcID.AllowDBNull = False
            Me.Columns.Add(m_dcID)
            m_dcPurchaseOrderNo = New DataColumn("PurchaseOrderNo", GetType(String), Nothing, MappingType.Element)
            m_dcPurchaseOrderNo.AllowDBNull = True
            Me.Columns.Add(m_dcPurchaseOrderNo)
            m_dcEntityCode = New DataColumn("EntityCode", GetType(String), Nothing, MappingType.Element)
            m_dcEntityCode.AllowDBNull = True
            Me.Columns.Add(m_dcEntityCode)
            m_dcDailyLimit = New DataColumn("DailyLimit", GetType(Decimal), Nothing, MappingType.Element)
            m_dcDailyLimit.AllowDBNull = True
            Me.Columns.Add(m_dcDailyLimit)
            m_dcComment = New DataColumn("Comment", GetType(String), Nothing, MappingType.Element)
            m_dcComment.AllowDBNull = True
            Me.Columns.Add(m_dcComment)
            m_dcIsOverSpendApproved = New DataColumn("IsOverSpendApproved", GetType(Boolean), Nothing, MappingType.Element)
            m_dcIsOverSpendApproved.AllowDBNull = True
            Me.Columns.Add(m_dcIsOverSpendApproved)
            m_dcIsHidden = New DataColumn("IsHidden", GetType(Boolean), Nothing, MappingType.Element)
            m_dcIsHidden.AllowDBNull = True
            Me.Columns.Add(m_dcIsHidden)
            m_dcIsActive = New DataColumn("IsActive", GetType(Boolean), Nothing, MappingType.Element)
            m_dcIsActive.AllowDBNull = True
            Me.Columns.Add(m_dcIsActive)
            m_dcDateCreated = New DataColumn("DateCreated", GetType(Date), Nothing, MappingType.Element)
            m_dcDateCreated.AllowDBNull = True
            Me.Columns.Add(m_dcDateCreated)
            m_dcDateApproved = New DataColumn("DateApproved", GetType(Date), Nothing, MappingType.Element)
            m_dcDateApproved.AllowDBNull = True
            Me.Columns.Add(m_dcDateApproved)
        End Sub

        Public Function NewPurchaseOrdersRow() As clsDrPurchaseOrders
            Return CType(Me.NewRow, clsDrPurchaseOrders)
        End Function

        ''' <summary>
        ''' Makes NewRow and the adapter's Fill produce clsDrPurchaseOrders, which the casts in Item
        ''' and the events rely on.
        ''' </summary>
        Protected Overrides Function NewRowFromBuilder(builder As DataRowBuilder) As DataRow
            Return New clsDrPurchaseOrders(builder)
        End Function

        Protected Overrides Function GetRowType() As Type
            Return GetType(clsDrPurchaseOrders)
        End Function

        ''' <summary>
        ''' The base handler runs first, so plain RowChanged subscribers are notified before the
        ''' typed PurchaseOrdersRowChanged event.
        ''' </summary>
        Protected Overrides Sub OnRowChanged(e As DataRowChangeEventArgs)
            MyBase.OnRowChanged(e)
            RaiseEvent PurchaseOrdersRowChanged(Me, New clsDtPurchaseOrdersRowChangeEventArgs(CType(e.Row, clsDrPurchaseOrders), e.Action))
        End Sub

        Protected Overrides Sub OnRowChanging(e As DataRowChangeEventArgs)
            MyBase.OnRowChanging(e)
            RaiseEvent PurchaseOrdersRowChanging(Me, New clsDtPurchaseOrdersRowChangeEventArgs(CType(e.Row, clsDrPurchaseOrders), e.Action))
        End Sub

        Protected Overrides Sub OnRowDeleted(e As DataRowChangeEventArgs)
            MyBase.OnRowDeleted(e)
            RaiseEvent PurchaseOrdersRowDeleted(Me, New clsDtPurchaseOrdersRowChangeEventArgs(CType(e.Row, clsDrPurchaseOrders), e.Action))
        End Sub

        ''' <summary>
        ''' The typed deleting event is raised after the base OnRowDeleting, so handlers see the row
        ''' before it is marked deleted.
        ''' </summary>
        Protected Overrides Sub OnRowDeleting(e As DataRowChangeEventArgs)
            MyBase.OnRowDeleting(e)
            RaiseEvent PurchaseOrdersRowDeleting(Me, New clsDtPurchaseOrdersRowChangeEventArgs(CType(e.Row, clsDrPurchaseOrders), e.Action))
        End Sub

        Public Sub RemovePurchaseOrdersRow(row As clsDrPurchaseOrders)
            Me.Rows.Remove(row)
        End Sub
    End Class

#End Region
#Region "  Typed Row  "

    Partial Friend Class clsDrPurchaseOrders
        Inherits DataRow

        ''' <summary>
        ''' Cached from Me.Table when the row is built, so accessors use the column objects of the
        ''' table that created the row.
        ''' </summary>
        Private m_dtPurchaseOrders As clsDtPurchaseOrders

        Friend Sub New(rb As DataRowBuilder)
            MyBase.New(rb)
            m_dtPurchaseOrders = CType(Me.Table, clsDtPurchaseOrders)
        End Sub

        ''' <summary>
        ''' ID has no null guard. Reading it while the ID is still DBNull throws
        ''' InvalidCastException directly rather than StrongTypingException.
        ''' </summary>
        Public Property ID() As Guid
            Get
                Return CType(Me(m_dtPurchaseOrders.IDColumn), Guid)
            End Get
            Set(value As Guid)
                Me(m_dtPurchaseOrders.IDColumn) = value
            End Set
        End Property

        Public Property PurchaseOrderNo() As String
            Get
                ' A DBNull value cannot be cast to String, so the InvalidCastException is rethrown
                ' as StrongTypingException. Call IsPurchaseOrderNoNull first when the column may
                ' be empty.
                Try
                    Return CType(Me(m_dtPurchaseOrders.PurchaseOrderNoColumn), String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'PurchaseOrderNo' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(value As String)
                Me(m_dtPurchaseOrders.PurchaseOrderNoColumn) = value
            End Set
        End Property

        Public Function IsPurchaseOrderNoNull() As Boolean
            Return Me.IsNull(m_dtPurchaseOrders.PurchaseOrderNoColumn)
        End Function

        Public Sub SetPurchaseOrderNoNull()
            ' Convert.DBNull is DBNull.Value, which IsPurchaseOrderNoNull then reports as True.
            Me(m_dtPurchaseOrders.PurchaseOrderNoColumn) = Convert.DBNull
        End Sub

        Public Property EntityCode() As String
            Get
                ' Same null handling as PurchaseOrderNo: a DBNull value turns into
                ' StrongTypingException, so check IsEntityCodeNull first.
                Try
                    Return CType(Me(m_dtPurchaseOrders.EntityCodeColumn), String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'EntityCode' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(value As String)
                Me(m_dtPurchaseOrders.EntityCodeColumn) = value
            End Set
        End Property

        Public Function IsEntityCodeNull() As Boolean
            Return Me.IsNull(m_dtPurchaseOrders.EntityCodeColumn)
        End Function

        Public Sub SetEntityCodeNull()
            Me(m_dtPurchaseOrders.EntityCodeColumn) = Convert.DBNull
        End Sub
    End Class

#End Region

End Class
