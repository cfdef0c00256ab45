' Defines the typed in-memory form of the Stores table that the query methods of clsDbStores fill
' and return. clsDtStores builds four columns (ID, Name, EntityCode and RivetCode) and keeps a
' field for each. clsDrStores reads and writes those columns through its owning table's fields.
' SqlDataAdapter.Fill matches the SELECT's column names to these columns, and the table's row
' factory makes every new row a clsDrStores, so the CType casts to clsDrStores in the query
' methods succeed. Row change and delete notifications are re-raised as typed events that carry
' clsDtStoresRowChangeEventArgs.
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Runtime.Serialization

Partial Friend NotInheritable Class clsDbStores

#Region "clsDtStores (\Typed Table\datatable) Class"

    ''' <summary>
    ''' TypedTableBase class for the "Stores" table.
    ''' </summary>
    Friend Class clsDtStores
        Inherits TypedTableBase(Of clsDrStores)

#Region "Column Variables"
        ''' <summary>
        ''' These cached column references are set by InitClass on construction, or by InitVars
        ''' after deserialization or cloning; the accessors of clsDrStores return them without
        ''' further lookup.
        ''' </summary>
        Private m_dcID As DataColumn
        Private m_dcName As DataColumn
        Private m_dcEntityCode As DataColumn
        Private m_dcRivetCode As DataColumn
#End Region

#Region "Costructors"
        ''' <summary>
        ''' BeginInit and EndInit bracket the column setup so the table applies its initialisation
        ''' as one unit once all four columns exist.
        ''' </summary>
        Public Sub New()
            MyBase.New()

            Me.TableName = "Stores"
            Me.BeginInit()
            InitClass()
            Me.EndInit()

        End Sub

        ''' <summary>
        ''' Class initialiser
        ''' </summary>
        Friend Sub New(ByVal table As DataTable)
            ' Copies settings from another table but adds no columns. It reads table.DataSet, so
            ' the source table must belong to a DataSet. Case sensitivity, locale and namespace
            ' are copied only when they differ from that DataSet's values.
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
        ''' Class deserialisation constructor
        ''' </summary>
        Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            ' The base constructor restores the serialized columns, so InitVars only has to look
            ' them up by name again and rebind the cached fields.
            MyBase.New(info, context)

            InitVars()

        End Sub

#End Region

#Region "Column Properties"

        Public ReadOnly Property IDColumn() As DataColumn
            Get
                Return m_dcID
            End Get
        End Property

        Public ReadOnly Property NameColumn() As DataColumn
            Get
                Return m_dcName
            End Get
        End Property

        Public ReadOnly Property EntityCodeColumn() As DataColumn
            Get
                Return m_dcEntityCode
            End Get
        End Property

        Public ReadOnly Property RivetCodeColumn() As DataColumn
            Get
                Return m_dcRivetCode
            End Get
        End Property

#End Region

#Region "Indexers"

        Public ReadOnly Property Count() As Integer
            Get
                Return Me.Rows.Count
            End Get
        End Property

        ''' <summary>
        ''' Casts the row at the given position to the typed row; an index outside 0 to Count - 1
        ''' fails inside Rows, not here.
        ''' </summary>
        Public Default ReadOnly Property Item(ByVal index As Integer) As clsDrStores
            Get
                Return CType(Rows(index), clsDrStores)
            End Get
        End Property

#End Region

#Region "Row Events"

        ''' <summary>
        ''' Raised from the OnRow overrides below, and only when at least one handler is attached.
        ''' </summary>
        Public Event StoresRowChanging As StoresRowChangeEventHandler
        Public Event StoresRowChanged As StoresRowChangeEventHandler
        Public Event StoresRowDeleting As StoresRowChangeEventHandler
        Public Event StoresRowDeleted As StoresRowChangeEventHandler

#End Region

#Region "Row Methods"

        Public Overloads Sub AddStoresRow(ByVal row As clsDrStores)
            Rows.Add(row)
        End Sub

        ''' <summary>
        ''' The array order must match the column order set in InitClass: ID, Name, EntityCode,
        ''' RivetCode. For example, a new Guid with "North", "E01" and "R07" fills the four columns
        ''' in that order.
        ''' </summary>
        Public Overloads Function AddStoresRow( _
                        ID As Guid, _
                        Name As String, _
                        EntityCode As String, _
                        RivetCode As String _
                        ) As clsDrStores
            Dim drStores As clsDrStores = CType(NewRow, clsDrStores)
            Dim columnValuesArray As Object() = New Object() { _
                  ID _
                , Name _
                , EntityCode _
                , RivetCode _
                }
            ' Assigning ItemArray sets all columns in one step; the row is added to the table only
            ' on the next line.
            drStores.ItemArray = columnValuesArray
            Me.Rows.Add(drStores)
            Return drStores
        End Function

        ''' <summary>
        ''' After the base clone, InitVars points the cached fields at the clone's own columns, so
        ''' the clone's accessors never read the original's columns.
        ''' </summary>
        Public Overrides Function Clone() As DataTable
            Dim dtClone As clsDtStores = CType(MyBase.Clone, clsDtStores)
            dtClone.InitVars()
            Return dtClone
        End Function

        Protected Overrides Function CreateInstance() As DataTable
            Return New clsDtStores
        End Function

        ''' <summary>
        ''' Looks up each column by its exact name; a missing name leaves that field Nothing.
        ''' </summary>
        Friend Sub InitVars()

            m_dcID = Columns("ID")
            m_dcName = Columns("Name")
            m_dcEntityCode = Columns("EntityCode")
            m_dcRivetCode = Columns("RivetCode")

        End Sub

        ''' <summary>
        ''' Only ID rejects DBNull. The three string columns accept it, which matches the Insert and
        ''' Update methods that send DBNull.Value for a Nothing argument.
        ''' </summary>
        Private Sub InitClass()

            m_dcID = New DataColumn("ID", GetType(Guid), Nothing, MappingType.Element)
            m_dcID.AllowDBNull = False
            Me.Columns.Add(m_dcID)

            m_dcName = New DataColumn("Name", GetType(String), Nothing, MappingType.Element)
            m_dcName.AllowDBNull = True
            Me.Columns.Add(m_dcName)

            m_dcEntityCode = New DataColumn("EntityCode", GetType(String), Nothing, MappingType.Element)
            m_dcEntityCode.AllowDBNull = True
            Me.Columns.Add(m_dcEntityCode)

            m_dcRivetCode = New DataColumn("RivetCode", GetType(String), Nothing, MappingType.Element)
            m_dcRivetCode.AllowDBNull = True
            Me.Columns.Add(m_dcRivetCode)

        End Sub

        Public Function NewStoresRow() As clsDrStores
            Return CType(NewRow, clsDrStores)
        End Function

        ''' <summary>
        ''' Makes NewRow and adapter fills create clsDrStores instances instead of plain DataRow
        ''' objects.
        ''' </summary>
        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New clsDrStores(builder)
        End Function

        Protected Overrides Function GetRowType() As System.Type
            Return GetType(clsDrStores)
        End Function

        Protected Overrides Sub OnRowChanged(ByVal e As DataRowChangeEventArgs)
            MyBase.OnRowChanged(e)
            ' StoresRowChangedEvent is the hidden backing field Visual Basic generates for the
            ' event; testing it skips building the event arguments when nobody listens.
            If (Not StoresRowChangedEvent Is Nothing) Then
                RaiseEvent StoresRowChanged(Me, New clsDtStoresRowChangeEventArgs(CType(e.Row, clsDrStores), e.Action))
            End If
        End Sub

        Protected Overrides Sub OnRowChanging(ByVal e As DataRowChangeEventArgs)
            MyBase.OnRowChanging(e)
            If (Not StoresRowChangingEvent Is Nothing) Then
                RaiseEvent StoresRowChanging(Me, New clsDtStoresRowChangeEventArgs(CType(e.Row, clsDrStores), e.Action))
            End If
        End Sub

        Protected Overrides Sub OnRowDeleted(ByVal e As DataRowChangeEventArgs)
            MyBase.OnRowDeleted(e)
            If (Not StoresRowDeletedEvent Is Nothing) Then
                RaiseEvent StoresRowDeleted(Me, New clsDtStoresRowChangeEventArgs(CType(e.Row, clsDrStores), e.Action))
            End If
        End Sub

        Protected Overrides Sub OnRowDeleting(ByVal e As DataRowChangeEventArgs)
            MyBase.OnRowDeleting(e)
            If (Not StoresRowDeletingEvent Is Nothing) Then
                RaiseEvent StoresRowDeleting(Me, New clsDtStoresRowChangeEventArgs(CType(e.Row, clsDrStores), e.Action))
            End If
        End Sub

        Public Sub RemoveStoresRow(ByVal row As clsDrStores)
            Rows.Remove(row)
        End Sub

        Public Delegate Sub StoresRowChangeEventHandler(ByVal sender As Object, ByVal e As clsDtStoresRowChangeEventArgs)

#End Region

    End Class

#End Region

#Region "clsDrStores (\Typed Table\datarow) Class"
    ''' <summary>
    ''' DataRow class for the "Stores" table.
    ''' </summary>
    Friend Class clsDrStores
        Inherits DataRow

#Region "Column Variables"
        Private m_dtStores As clsDtStores
#End Region

#Region "Costructors"
        ''' <summary>
        ''' The DataRowBuilder is supplied by NewRowFromBuilder of clsDtStores, so the owning table
        ''' is always that type and the cast below holds.
        ''' </summary>
        Friend Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)

            ' Caching the owning table gives each property direct access to the column fields
            ' without a lookup by name.
            m_dtStores = CType(Me.Table, clsDtStores)

        End Sub
#End Region

#Region "Column Properties"

        ''' <summary>
        ''' No DBNull handling is needed here because the ID column disallows nulls.
        ''' </summary>
        Public Property ID() As Guid
            Get
                Return CType(Me(m_dtStores.IDColumn), Guid)
            End Get
            Set(ByVal value As Guid)
                Me(m_dtStores.IDColumn) = value
            End Set
        End Property

        Public Property Name() As String
            Get
                ' Casting DBNull to String throws InvalidCastException, which is rethrown as
                ' StrongTypingException with the original as inner exception. Callers that may
                ' meet a null Name should test IsNameNull first.
                Try
                    Return CType(Me(m_dtStores.NameColumn), String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'Name' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As String)
                Me(m_dtStores.NameColumn) = value
            End Set
        End Property

        ''' <summary>
        ''' Returns True for DBNull, which is what a Nothing Name passed to Insert or Update
        ''' produces in the database.
        ''' </summary>
        Public Function IsNameNull() As Boolean
            Return Me.IsNull(m_dtStores.NameColumn)
        End Function

        ''' <summary>
        ''' Stores DBNull rather than Nothing, so IsNameNull reports True afterwards.
        ''' </summary>
        Public Sub SetNameNull()
            Me(m_dtStores.NameColumn) = System.Convert.DBNull
        End Sub

        Public Property EntityCode() As String
            Get
                Try
                    Return CType(Me(m_dtStores.EntityCodeColumn), String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'EntityCode' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As String)
                Me(m_dtStores.EntityCodeColumn) = value
            End Set
        End Property

        Public Function IsEntityCodeNull() As Boolean
            Return Me.IsNull(m_dtStores.EntityCodeColumn)
        End Function

        Public Sub SetEntityCodeNull()
            Me(m_dtStores.EntityCodeColumn) = System.Convert.DBNull
        End Sub

        Public Property RivetCode() As String
            Get
                Try
                    Return CType(Me(m_dtStores.RivetCodeColumn), String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'RivetCode' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As String)
                Me(m_dtStores.RivetCodeColumn) = value
            End Set
        End Property

        Public Function IsRivetCodeNull() As Boolean
            Return Me.IsNull(m_dtStores.RivetCodeColumn)
        End Function

        Public Sub SetRivetCodeNull()
            Me(m_dtStores.RivetCodeColumn) = System.Convert.DBNull
        End Sub

#End Region

    End Class
#End Region

#Region "clsDtStoresRowChangeEventArgs Class"
    ''' <summary>
    ''' Carries the typed row and the DataRowAction into the Stores row events; both are fixed at
    ''' construction and exposed read-only.
    ''' </summary>
    Friend Class clsDtStoresRowChangeEventArgs
        Inherits EventArgs

        Private eventRow As clsDrStores
        Private eventAction As DataRowAction

        Public Sub New(ByVal row As clsDrStores, ByVal action As DataRowAction)
            MyBase.New()

            Me.eventRow = row
            Me.eventAction = action

        End Sub

        Public ReadOnly Property Row() As clsDrStores
            Get
                Return Me.eventRow
            End Get
        End Property

        Public ReadOnly Property Action() As DataRowAction
            Get
                Return Me.eventAction
            End Get
        End Property

    End Class
#End Region

End Class
