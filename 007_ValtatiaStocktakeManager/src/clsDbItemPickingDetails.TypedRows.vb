Option Strict Off
Option Explicit On

Imports System.Data

Partial Friend NotInheritable Class clsDbItemPickingDetails
    Partial Friend Class clsDtItemPickingDetails
        Inherits TypedTableBase(Of clsDrItemPickingDetails)

        Public Event ItemPickingDetailsRowDeleted As ItemPickingDetailsRowChangeEventHandler

        ''' <summary>
        ''' Adds a row the caller built beforehand, normally with NewItemPickingDetailsRow so that
        ''' it has this table's columns. Rows.Add throws if the row already belongs to a table or if
        ''' its ID is still DBNull.
        ''' </summary>
        Public Overloads Sub AddItemPickingDetailsRow(row As clsDrItemPickingDetails)
            Me.Rows.Add(row)
        End Sub

        ''' <summary>
        ''' ItemArray assigns by position, so the array order must match the column order in
        ''' InitClass. Qty goes to index 5 and DateCreated to index 6. ItemCode, ItemBarcode and
        ''' ItemSerialNo are all strings, so reordering those columns would swap their values
        ''' without any error.
        ''' </summary>
        Public Overloads Function AddItemPickingDetailsRow(ID As Guid, ItemPickingID As Guid, ItemCode As String, ItemBarcode As String, ItemSerialNo As String, Qty As Decimal, DateCreated As Date) As clsDrItemPickingDetails
            ' NewRow builds rows through NewRowFromBuilder, so this cast to the typed row always
            ' holds for this table.
            Dim rowItemPickingDetails As clsDrItemPickingDetails = CType(Me.NewRow, clsDrItemPickingDetails)
            ' A Nothing entry in an ItemArray means that no value was given, so a Nothing
            ' ItemCode, ItemBarcode or ItemSerialNo leaves that column at its default. InitClass
            ' sets no DefaultValue, so that default is DBNull.
            Dim columnValuesArray() As Object = New Object() {ID, ItemPickingID, ItemCode, ItemBarcode, ItemSerialNo, Qty, DateCreated}
            ' Assigning ItemArray converts each value to its column's type before the row is
            ' added. A value that can't be converted throws here, and the row is never added.
            rowItemPickingDetails.ItemArray = columnValuesArray
            ' Adding the row raises RowChanging and RowChanged with action Add. Both reach the
            ' typed events through the overrides below.
            Me.Rows.Add(rowItemPickingDetails)
            Return rowItemPickingDetails
        End Function

        ''' <summary>
        ''' MyBase.Clone copies the columns and constraints but no rows. It builds the new table
        ''' through CreateInstance.
        ''' </summary>
        Public Overrides Function Clone() As DataTable
            ' Rebinds the column fields by name to the clone's own columns, so the clone's rows do
            ' not read the source table's columns.
            Dim cln As clsDtItemPickingDetails = CType(MyBase.Clone, clsDtItemPickingDetails)
            cln.InitVars()
            Return cln
        End Function

        ''' <summary>
        ''' DataTable.Clone and Copy call this, so they produce this typed class and not a plain
        ''' DataTable. That is why the cast in Clone succeeds.
        ''' </summary>
        Protected Overrides Function CreateInstance() As DataTable
            Return New clsDtItemPickingDetails
        End Function

        ''' <summary>
        ''' The column fields must point at this table's own Columns entries, because every row
        ''' accessor reads columns through them. Any code path that replaces the columns under the
        ''' same names has to call this again, as Clone does.
        ''' </summary>
        Friend Sub InitVars()
            ' Columns(name) returns Nothing for an absent column, which leaves that field Nothing
            ' instead of failing here.
            Me.m_dcID = MyBase.Columns("ID")
            Me.m_dcItemPickingID = MyBase.Columns("ItemPickingID")
            Me.m_dcItemCode = MyBase.Columns("ItemCode")
            Me.m_dcItemBarcode = MyBase.Columns("ItemBarcode")
            Me.m_dcItemSerialNo = MyBase.Columns("ItemSerialNo")
            Me.m_dcQty = MyBase.Columns("Qty")
            Me.m_dcDateCreated = MyBase.Columns("DateCreated")
        End Sub

        ''' <summary>
        ''' The order set here is ID, ItemPickingID, ItemCode, ItemBarcode, ItemSerialNo, Qty,
        ''' DateCreated. This is the positional order that AddItemPickingDetailsRow fills through
        ''' ItemArray.
        ''' </summary>
        Private Sub InitClass()
            ' With MappingType.Element, each column is written as a child element, not as an
            ' attribute, when the table is serialized to XML.
            Me.m_dcID = New DataColumn("ID", GetType(System.Guid), Nothing, System.Data.MappingType.Element)
            ' ID is the only required column. Adding a row whose ID is DBNull throws
            ' NoNullAllowedException, but Guid.Empty is accepted.
            Me.m_dcID.AllowDBNull = False
            MyBase.Columns.Add(Me.m_dcID)
            Me.m_dcItemPickingID = New DataColumn("ItemPickingID", GetType(System.Guid), Nothing, System.Data.MappingType.Element)
            ' The remaining columns accept DBNull. Callers should test the matching Is...Null
            ' method before reading the typed property.
            Me.m_dcItemPickingID.AllowDBNull = True
            MyBase.Columns.Add(Me.m_dcItemPickingID)
            Me.m_dcItemCode = New DataColumn("ItemCode", GetType(System.String), Nothing, System.Data.MappingType.Element)
            Me.m_dcItemCode.AllowDBNull = True
            MyBase.Columns.Add(Me.m_dcItemCode)
            Me.m_dcItemBarcode = New DataColumn("ItemBarcode", GetType(System.String), Nothing, System.Data.MappingType.Element)
            Me.m_dcItemBarcode.AllowDBNull = True
            MyBase.Columns.Add(Me.m_dcItemBarcode)
            Me.m_dcItemSerialNo = New DataColumn("ItemSerialNo", GetType(System.String), Nothing, System.Data.MappingType.Element)
            Me.m_dcItemSerialNo.AllowDBNull = True
            MyBase.Columns.Add(Me.m_dcItemSerialNo)
            Me.m_dcQty = New DataColumn("Qty", GetType(System.Decimal), Nothing, System.Data.MappingType.Element)
            Me.m_dcQty.AllowDBNull = True
            MyBase.Columns.Add(Me.m_dcQty)
            Me.m_dcDateCreated = New DataColumn("DateCreated", GetType(System.DateTime), Nothing, System.Data.MappingType.Element)
            Me.m_dcDateCreated.AllowDBNull = True
            MyBase.Columns.Add(Me.m_dcDateCreated)
        End Sub

        ''' <summary>
        ''' Returns a detached row with every column at its default, which is DBNull for all of them
        ''' here. The caller must set ID before adding the row, or Rows.Add rejects it.
        ''' </summary>
        Public Function NewItemPickingDetailsRow() As clsDrItemPickingDetails
            Return CType(Me.NewRow, clsDrItemPickingDetails)
        End Function

        ''' <summary>
        ''' DataTable calls this whenever it creates a row, so every row of this table is a
        ''' clsDrItemPickingDetails. The casts in the event overrides and in
        ''' NewItemPickingDetailsRow depend on this.
        ''' </summary>
        Protected Overrides Function NewRowFromBuilder(builder As DataRowBuilder) As DataRow
            Return New clsDrItemPickingDetails(builder)
        End Function

        ''' <summary>
        ''' Reports the typed row class to the base DataTable. This keeps it consistent with
        ''' NewRowFromBuilder.
        ''' </summary>
        Protected Overrides Function GetRowType() As System.Type
            Return GetType(clsDrItemPickingDetails)
        End Function

        Protected Overrides Sub OnRowChanged(e As DataRowChangeEventArgs)
            ' The base handler runs first, then the typed event is raised with the same row and
            ' action.
            MyBase.OnRowChanged(e)
            RaiseEvent ItemPickingDetailsRowChanged(Me, New clsDtItemPickingDetailsRowChangeEventArgs(CType(e.Row, clsDrItemPickingDetails), e.Action))
        End Sub

        ''' <summary>
        ''' RowChanging fires before a change is committed. An exception thrown by a handler of the
        ''' typed Changing event propagates out of the call that made the change, so the change is
        ''' not applied.
        ''' </summary>
        Protected Overrides Sub OnRowChanging(e As DataRowChangeEventArgs)
            MyBase.OnRowChanging(e)
            RaiseEvent ItemPickingDetailsRowChanging(Me, New clsDtItemPickingDetailsRowChangeEventArgs(CType(e.Row, clsDrItemPickingDetails), e.Action))
        End Sub

        ''' <summary>
        ''' Delete has already run by the time this fires. A deleted row has no current version, so
        ''' reading its typed properties from the Deleted handler throws.
        ''' </summary>
        Protected Overrides Sub OnRowDeleted(e As DataRowChangeEventArgs)
            MyBase.OnRowDeleted(e)
            RaiseEvent ItemPickingDetailsRowDeleted(Me, New clsDtItemPickingDetailsRowChangeEventArgs(CType(e.Row, clsDrItemPickingDetails), e.Action))
        End Sub

        ''' <summary>
        ''' The row's values are still readable at this point. Handlers that need a deleted row's
        ''' data should use the typed Deleting event instead of Deleted.
        ''' </summary>
        Protected Overrides Sub OnRowDeleting(e As DataRowChangeEventArgs)
            MyBase.OnRowDeleting(e)
            RaiseEvent ItemPickingDetailsRowDeleting(Me, New clsDtItemPickingDetailsRowChangeEventArgs(CType(e.Row, clsDrItemPickingDetails), e.Action))
        End Sub

        ''' <summary>
        ''' Rows.Remove detaches the row entirely instead of marking it Deleted, so the row will not
        ''' appear among deleted changes.
        ''' </summary>
        Public Sub RemoveItemPickingDetailsRow(row As clsDrItemPickingDetails)
            Me.Rows.Remove(row)
        End Sub

        ''' <summary>
        ''' All four typed row events share this delegate, and the table itself is passed as the
        ''' sender.
        ''' </summary>
        Public Delegate Sub ItemPickingDetailsRowChangeEventHandler(ByVal sender As Object, ByVal e As clsDtItemPickingDetailsRowChangeEventArgs)
    End Class

    Friend Class clsDrItemPickingDetails
        Inherits DataRow

        ''' <summary>
        ''' Set once, in the constructor. Every property, Is...Null and Set...Null member reaches
        ''' its column object through this reference and not by column name.
        ''' </summary>
        Private m_dtItemPickingDetails As clsDtItemPickingDetails

        ''' <summary>
        ''' Only NewRowFromBuilder creates rows. The builder ties the row to its table, so Me.Table
        ''' is already this typed table when the cast runs.
        ''' </summary>
        Friend Sub New(rb As DataRowBuilder)
            MyBase.New(rb)
            ' Caches the owning typed table, whose column fields all property accessors use.
            Me.m_dtItemPickingDetails = CType(Me.Table, clsDtItemPickingDetails)
        End Sub

        Public Property ID As Guid
            Get
                ' This getter has no Try, unlike those of the nullable columns. A detached row
                ' whose ID was never set holds DBNull, and the cast then fails with a plain
                ' InvalidCastException instead of StrongTypingException.
                Dim value As Object = Me(Me.m_dtItemPickingDetails.IDColumn)
                If (value Is Nothing) Then
                    Return New Guid
                End If
                Return CType(value, System.Guid)
            End Get
            Set(value As Guid)
                ' Writing through the column indexer raises RowChanging and RowChanged with action
                ' Change when the row belongs to a table. On a detached row it just stores the
                ' value.
                Me(Me.m_dtItemPickingDetails.IDColumn) = value
            End Set
        End Property

        Public Property ItemPickingID As Guid
            Get
                Try
                    ' A DBNull value fails the cast with InvalidCastException, which is rethrown
                    ' as StrongTypingException. IsItemPickingIDNull avoids this.
                    Dim value As Object = Me(Me.m_dtItemPickingDetails.ItemPickingIDColumn)
                    If (value Is Nothing) Then
                        Return New Guid
                    End If
                    Return CType(value, System.Guid)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'ItemPickingID' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(value As Guid)
                ' Any Guid clears the null state, including Guid.Empty. After such a write,
                ' IsItemPickingIDNull returns False.
                Me(Me.m_dtItemPickingDetails.ItemPickingIDColumn) = value
            End Set
        End Property

        ''' <summary>
        ''' Checks the column directly and never casts, so it is the safe test to make before
        ''' reading ItemPickingID.
        ''' </summary>
        Public Function IsItemPickingIDNull() As Boolean
            Return Me.IsNull(Me.m_dtItemPickingDetails.ItemPickingIDColumn)
        End Function

        Public Sub SetItemPickingIDNull()
            ' DBNull, not Nothing, is what IsNull reports as a null column.
            Me(Me.m_dtItemPickingDetails.ItemPickingIDColumn) = System.Convert.DBNull
        End Sub

        Public Property ItemCode As String
            Get
                Try
                    ' Example: after SetItemCodeNull, IsItemCodeNull returns True. Reading
                    ' ItemCode then converts DBNull to String, which throws InvalidCastException,
                    ' and that is rethrown as StrongTypingException. An empty string, by contrast,
                    ' is a real value and reads back as empty.
                    Return CType(Me(Me.m_dtItemPickingDetails.ItemCodeColumn), System.String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'ItemCode' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(value As String)
                Me(Me.m_dtItemPickingDetails.ItemCodeColumn) = value
            End Set
        End Property

        Public Function IsItemCodeNull() As Boolean
            Return Me.IsNull(Me.m_dtItemPickingDetails.ItemCodeColumn)
        End Function

        Public Sub SetItemCodeNull()
            Me(Me.m_dtItemPickingDetails.ItemCodeColumn) = System.Convert.DBNull
        End Sub

        Public Property ItemBarcode As String
            Get
                Try
                    ' ItemBarcode and ItemSerialNo follow the same pattern as ItemCode. The three
                    ' string columns are independent, and no rule ties a barcode or serial number
                    ' to a code.
                    Return CType(Me(Me.m_dtItemPickingDetails.ItemBarcodeColumn), System.String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'ItemBarcode' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(value As String)
                Me(Me.m_dtItemPickingDetails.ItemBarcodeColumn) = value
            End Set
        End Property

        Public Function IsItemBarcodeNull() As Boolean
            Return Me.IsNull(Me.m_dtItemPickingDetails.ItemBarcodeColumn)
        End Function

        Public Sub SetItemBarcodeNull()
            Me(Me.m_dtItemPickingDetails.ItemBarcodeColumn) = System.Convert.DBNull
        End Sub

        Public Property ItemSerialNo As String
            Get
                Try
                    Return CType(Me(Me.m_dtItemPickingDetails.ItemSerialNoColumn), System.String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'ItemSerialNo' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(value As String)
                Me(Me.m_dtItemPickingDetails.ItemSerialNoColumn) = value
            End Set
        End Property

        Public Function IsItemSerialNoNull() As Boolean
            Return Me.IsNull(Me.m_dtItemPickingDetails.ItemSerialNoColumn)
        End Function

        Public Sub SetItemSerialNoNull()
            Me(Me.m_dtItemPickingDetails.ItemSerialNoColumn) = System.Convert.DBNull
        End Sub

        Public Property Qty As Decimal
            Get
                Try
                    ' An unset Qty is DBNull, not zero. Code that sums quantities should test
                    ' IsQtyNull first, or the read throws StrongTypingException.
                    Return CType(Me(Me.m_dtItemPickingDetails.QtyColumn), System.Decimal)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'Qty' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(value As Decimal)
                ' Qty is stored as Decimal with no range check. Zero and negative quantities are
                ' accepted.
                Me(Me.m_dtItemPickingDetails.QtyColumn) = value
            End Set
        End Property

        Public Function IsQtyNull() As Boolean
            Return Me.IsNull(Me.m_dtItemPickingDetails.QtyColumn)
        End Function

        Public Sub SetQtyNull()
            Me(Me.m_dtItemPickingDetails.QtyColumn) = System.Convert.DBNull
        End Sub

        Public Property DateCreated As Date
            Get
                Try
                    ' No default is assigned, so DateCreated stays DBNull unless the caller
                    ' supplies it. AddItemPickingDetailsRow always supplies it, because Date is a
                    ' value type.
                    Return CType(Me(Me.m_dtItemPickingDetails.DateCreatedColumn), System.DateTime)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'DateCreated' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(value As Date)
                ' The value is stored as given. The setter does no time-zone or DateTimeKind
                ' conversion.
                Me(Me.m_dtItemPickingDetails.DateCreatedColumn) = value
            End Set
        End Property

        Public Function IsDateCreatedNull() As Boolean
            Return Me.IsNull(Me.m_dtItemPickingDetails.DateCreatedColumn)
        End Function

        Public Sub SetDateCreatedNull()
            Me(Me.m_dtItemPickingDetails.DateCreatedColumn) = System.Convert.DBNull
        End Sub
    End Class

    ''' <summary>
    ''' Carries the typed row and the DataRowAction for the typed row events.
    ''' </summary>
    Friend Class clsDtItemPickingDetailsRowChangeEventArgs
        Inherits System.EventArgs

        ''' <summary>
        ''' The row and the action are set once, in the constructor, and exposed only through
        ''' read-only properties.
        ''' </summary>
        Private eventRow As clsDrItemPickingDetails

        Private eventAction As DataRowAction

        ''' <summary>
        ''' Each typed On... override builds one of these from its DataRowChangeEventArgs. For
        ''' example, a call to Delete produces action Delete for both the Deleting and Deleted
        ''' events, and Rows.Add produces action Add.
        ''' </summary>
        Public Sub New(row As clsDrItemPickingDetails, action As DataRowAction)
            MyBase.New()
            Me.eventRow = row
            Me.eventAction = action
        End Sub

        Public ReadOnly Property Row As clsDrItemPickingDetails
            Get
                Return Me.eventRow
            End Get
        End Property

        Public ReadOnly Property Action As DataRowAction
            Get
                Return Me.eventAction
            End Get
        End Property
    End Class
End Class
