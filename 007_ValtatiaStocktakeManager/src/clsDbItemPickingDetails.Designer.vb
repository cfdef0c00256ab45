Partial Class clsDbItemPickingDetails
    Partial Friend Class clsDtItemPickingDetails
        Inherits System.Data.TypedTableBase(Of clsDrItemPickingDetails)

        Private m_dcID As System.Data.DataColumn

        Private m_dcItemPickingID As System.Data.DataColumn

        Private m_dcItemCode As System.Data.DataColumn

        Private m_dcItemBarcode As System.Data.DataColumn

        Private m_dcItemSerialNo As System.Data.DataColumn

        Private m_dcQty As System.Data.DataColumn

        Private m_dcDateCreated As System.Data.DataColumn

        Public Sub New()
            MyBase.New()
            Me.TableName = "ItemPickingDetails"
            Me.BeginInit()
            Me.InitClass()
            Me.EndInit()
        End Sub

        Friend Sub New(ByVal table As System.Data.DataTable)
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

        Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
            Me.InitVars()
        End Sub

        Public ReadOnly Property IDColumn() As System.Data.DataColumn
            Get
                Return Me.m_dcID
            End Get
        End Property

        Public ReadOnly Property ItemPickingIDColumn() As System.Data.DataColumn
            Get
                Return Me.m_dcItemPickingID
            End Get
        End Property

        Public ReadOnly Property ItemCodeColumn() As System.Data.DataColumn
            Get
                Return Me.m_dcItemCode
            End Get
        End Property

        Public ReadOnly Property ItemBarcodeColumn() As System.Data.DataColumn
            Get
                Return Me.m_dcItemBarcode
            End Get
        End Property

        Public ReadOnly Property ItemSerialNoColumn() As System.Data.DataColumn
            Get
                Return Me.m_dcItemSerialNo
            End Get
        End Property

        Public ReadOnly Property QtyColumn() As System.Data.DataColumn
            Get
                Return Me.m_dcQty
            End Get
        End Property

        Public ReadOnly Property DateCreatedColumn() As System.Data.DataColumn
            Get
                Return Me.m_dcDateCreated
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return Me.Rows.Count()
            End Get
        End Property

        Public Default ReadOnly Property Item(ByVal index As Integer) As clsDrItemPickingDetails
            Get
                Return CType(Me.Rows(index), clsDrItemPickingDetails)
            End Get
        End Property

        Public Event ItemPickingDetailsRowChanging As ItemPickingDetailsRowChangeEventHandler

        Public Event ItemPickingDetailsRowChanged As ItemPickingDetailsRowChangeEventHandler

        Public Event ItemPickingDetailsRowDeleting As ItemPickingDetailsRowChangeEventHandler

    End Class

End Class
