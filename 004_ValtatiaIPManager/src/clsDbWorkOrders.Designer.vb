Partial Friend NotInheritable Class clsDbWorkOrders

    Partial Friend Class clsDtWorkOrders
        Inherits Global.System.Data.TypedTableBase(Of clsDrWorkOrders)

        Private m_dcID As Global.System.Data.DataColumn

        Private m_dcAutoID As Global.System.Data.DataColumn

        Private m_dcPurchaseOrderNo As Global.System.Data.DataColumn

        Private m_dcWorkOrderNo As Global.System.Data.DataColumn

        Private m_dcAssetCode As Global.System.Data.DataColumn

        Private m_dcEntityCode As Global.System.Data.DataColumn

        Private m_dcBayName As Global.System.Data.DataColumn

        Private m_dcIsUploaded As Global.System.Data.DataColumn

        Private m_dcIsExported As Global.System.Data.DataColumn

        Private m_dcIsActive As Global.System.Data.DataColumn

        Private m_dcDateInvoiced As Global.System.Data.DataColumn

        Private m_dcDateCreated As Global.System.Data.DataColumn

        Private m_dcDateUploaded As Global.System.Data.DataColumn

        Private m_dcDateExported As Global.System.Data.DataColumn

        Public Event WorkOrdersRowDeleting As WorkOrdersRowChangeEventHandler

        Public Event WorkOrdersRowDeleted As WorkOrdersRowChangeEventHandler

        Public Overloads Sub AddWorkOrdersRow(ByVal row As clsDrWorkOrders)
            Me.Rows.Add(row)
        End Sub

        Public Overloads Function AddWorkOrdersRow(ByVal ID As System.Guid, ByVal AutoID As Long, ByVal PurchaseOrderNo As String, ByVal WorkOrderNo As String, ByVal AssetCode As String, ByVal EntityCode As String, ByVal BayName As String, ByVal IsUploaded As Boolean, ByVal IsExported As Boolean, ByVal IsActive As Boolean, ByVal DateInvoiced As Date, ByVal DateCreated As Date, ByVal DateUploaded As Date, ByVal DateExported As Date) As clsDrWorkOrders
            Dim rowWorkOrdersRow As clsDrWorkOrders = CType(Me.NewRow, clsDrWorkOrders)
            Dim columnValuesArray() As Object = New Object() {ID, AutoID, PurchaseOrderNo, WorkOrderNo, AssetCode, EntityCode, BayName, IsUploaded, _
                        IsExported, IsActive, DateInvoiced, DateCreated, DateUploaded, DateExported}
            rowWorkOrdersRow.ItemArray = columnValuesArray
            Me.Rows.Add(rowWorkOrdersRow)
            Return rowWorkOrdersRow
        End Function

        Public Overrides Function Clone() As Global.System.Data.DataTable
            Dim cln As clsDtWorkOrders = CType(MyBase.Clone, clsDtWorkOrders)
            cln.InitVars()
            Return cln
        End Function

        Protected Overrides Function CreateInstance() As Global.System.Data.DataTable
            Return New clsDtWorkOrders()
        End Function

        Friend Sub InitVars()
            Me.m_dcID = MyBase.Columns("ID")
            Me.m_dcAutoID = MyBase.Columns("AutoID")
            Me.m_dcPurchaseOrderNo = MyBase.Columns("PurchaseOrderNo")
            Me.m_dcWorkOrderNo = MyBase.Columns("WorkOrderNo")
            Me.m_dcAssetCode = MyBase.Columns("AssetCode")
            Me.m_dcEntityCode = MyBase.Columns("EntityCode")
            Me.m_dcBayName = MyBase.Columns("BayName")
            Me.m_dcIsUploaded = MyBase.Columns("IsUploaded")
            Me.m_dcIsExported = MyBase.Columns("IsExported")
            Me.m_dcIsActive = MyBase.Columns("IsActive")
            Me.m_dcDateInvoiced = MyBase.Columns("DateInvoiced")
            Me.m_dcDateCreated = MyBase.Columns("DateCreated")
            Me.m_dcDateUploaded = MyBase.Columns("DateUploaded")
            Me.m_dcDateExported = MyBase.Columns("DateExported")
        End Sub

        Private Sub InitClass()
            Me.m_dcID = New Global.System.Data.DataColumn("ID", GetType(System.Guid), Nothing, Global.System.Data.MappingType.Element)
            Me.m_dcID.AllowDBNull = False
            MyBase.Columns.Add(Me.m_dcID)
            Me.m_dcAutoID = New Global.System.Data.DataColumn("AutoID", GetType(Long), Nothing, Global.System.Data.MappingType.Element)
            Me.m_dcAutoID.AllowDBNull = False
            MyBase.Columns.Add(Me.m_dcAutoID)
            Me.m_dcPurchaseOrderNo = New Global.System.Data.DataColumn("PurchaseOrderNo", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            Me.m_dcPurchaseOrderNo.AllowDBNull = True
            MyBase.Columns.Add(Me.m_dcPurchaseOrderNo)
            Me.m_dcWorkOrderNo = New Global.System.Data.DataColumn("WorkOrderNo", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            Me.m_dcWorkOrderNo.AllowDBNull = True
            MyBase.Columns.Add(Me.m_dcWorkOrderNo)
            Me.m_dcAssetCode = New Global.System.Data.DataColumn("AssetCode", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            Me.m_dcAssetCode.AllowDBNull = True
            MyBase.Columns.Add(Me.m_dcAssetCode)
            Me.m_dcEntityCode = New Global.System.Data.DataColumn("EntityCode", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            Me.m_dcEntityCode.AllowDBNull = True
            MyBase.Columns.Add(Me.m_dcEntityCode)
            Me.m_dcBayName = New Global.System.Data.DataColumn("BayName", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            Me.m_dcBayName.AllowDBNull = True
            MyBase.Columns.Add(Me.m_dcBayName)
            Me.m_dcIsUploaded = New Global.System.Data.DataColumn("IsUploaded", GetType(Boolean), Nothing, Global.System.Data.MappingType.Element)
            Me.m_dcIsUploaded.AllowDBNull = True
            MyBase.Columns.Add(Me.m_dcIsUploaded)
            Me.m_dcIsExported = New Global.System.Data.DataColumn("IsExported", GetType(Boolean), Nothing, Global.System.Data.MappingType.Element)
            Me.m_dcIsExported.AllowDBNull = True
            MyBase.Columns.Add(Me.m_dcIsExported)
            Me.m_dcIsActive = New Global.System.Data.DataColumn("IsActive", GetType(Boolean), Nothing, Global.System.Data.MappingType.Element)
            Me.m_dcIsActive.AllowDBNull = True
            MyBase.Columns.Add(Me.m_dcIsActive)
            Me.m_dcDateInvoiced = New Global.System.Data.DataColumn("DateInvoiced", GetType(Date), Nothing, Global.System.Data.MappingType.Element)
            Me.m_dcDateInvoiced.AllowDBNull = True
            MyBase.Columns.Add(Me.m_dcDateInvoiced)
            Me.m_dcDateCreated = New Global.System.Data.DataColumn("DateCreated", GetType(Date), Nothing, Global.System.Data.MappingType.Element)
            Me.m_dcDateCreated.AllowDBNull = True
            MyBase.Columns.Add(Me.m_dcDateCreated)
            Me.m_dcDateUploaded = New Global.System.Data.DataColumn("DateUploaded", GetType(Date), Nothing, Global.System.Data.MappingType.Element)
            Me.m_dcDateUploaded.AllowDBNull = True
            MyBase.Columns.Add(Me.m_dcDateUploaded)
            Me.m_dcDateExported = New Global.System.Data.DataColumn("DateExported", GetType(Date), Nothing, Global.System.Data.MappingType.Element)
            Me.m_dcDateExported.AllowDBNull = True
            MyBase.Columns.Add(Me.m_dcDateExported)
        End Sub

        Public Function NewWorkOrdersRow() As clsDrWorkOrders
            Return CType(Me.NewRow, clsDrWorkOrders)
        End Function

        Protected Overrides Function NewRowFromBuilder(ByVal builder As Global.System.Data.DataRowBuilder) As Global.System.Data.DataRow
            Return New clsDrWorkOrders(builder)
        End Function

        Protected Overrides Function GetRowType() As Global.System.Type
            Return GetType(clsDrWorkOrders)
        End Function

        Protected Overrides Sub OnRowChanged(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanged(e)
            If (Not (Me.WorkOrdersRowChangedEvent) Is Nothing) Then
                RaiseEvent WorkOrdersRowChanged(Me, New clsDtWorkOrdersRowChangeEventArgs(CType(e.Row, clsDrWorkOrders), e.Action))
            End If
        End Sub

        Protected Overrides Sub OnRowChanging(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanging(e)
            If (Not (Me.WorkOrdersRowChangingEvent) Is Nothing) Then
                RaiseEvent WorkOrdersRowChanging(Me, New clsDtWorkOrdersRowChangeEventArgs(CType(e.Row, clsDrWorkOrders), e.Action))
            End If
        End Sub

        Protected Overrides Sub OnRowDeleted(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleted(e)
            If (Not (Me.WorkOrdersRowDeletedEvent) Is Nothing) Then
                RaiseEvent WorkOrdersRowDeleted(Me, New clsDtWorkOrdersRowChangeEventArgs(CType(e.Row, clsDrWorkOrders), e.Action))
            End If
        End Sub

        Protected Overrides Sub OnRowDeleting(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleting(e)
            If (Not (Me.WorkOrdersRowDeletingEvent) Is Nothing) Then
                RaiseEvent WorkOrdersRowDeleting(Me, New clsDtWorkOrdersRowChangeEventArgs(CType(e.Row, clsDrWorkOrders), e.Action))
            End If
        End Sub

        Public Sub RemoveWorkOrdersRow(ByVal row As clsDrWorkOrders)
            Me.Rows.Remove(row)
        End Sub

        Public Delegate Sub WorkOrdersRowChangeEventHandler(ByVal sender As Object, ByVal e As clsDtWorkOrdersRowChangeEventArgs)

    End Class

    Friend Class clsDrWorkOrders
        Inherits Global.System.Data.DataRow

        Private m_dtWorkOrders As clsDtWorkOrders

        Friend Sub New(ByVal rb As Global.System.Data.DataRowBuilder)
            MyBase.New(rb)
            Me.m_dtWorkOrders = CType(Me.Table, clsDtWorkOrders)
        End Sub

        Public Property ID() As System.Guid
            Get
                Return CType(Me(Me.m_dtWorkOrders.IDColumn), Global.System.Guid)
            End Get
            Set(ByVal value As System.Guid)
                Me(Me.m_dtWorkOrders.IDColumn) = value
            End Set
        End Property

        Public Property AutoID() As Long
            Get
                Return CType(Me(Me.m_dtWorkOrders.AutoIDColumn), Long)
            End Get
            Set(ByVal value As Long)
                Me(Me.m_dtWorkOrders.AutoIDColumn) = value
            End Set
        End Property

        Public Property PurchaseOrderNo() As String
            Get
                Try
                    Return CType(Me(Me.m_dtWorkOrders.PurchaseOrderNoColumn), String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'PurchaseOrderNo' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As String)
                Me(Me.m_dtWorkOrders.PurchaseOrderNoColumn) = value
            End Set
        End Property

        Public Function IsPurchaseOrderNoNull() As Boolean
            Return Me.IsNull(Me.m_dtWorkOrders.PurchaseOrderNoColumn)
        End Function

        Public Sub SetPurchaseOrderNoNull()
            Me(Me.m_dtWorkOrders.PurchaseOrderNoColumn) = Global.System.Convert.DBNull
        End Sub

        Public Property WorkOrderNo() As String
            Get
                Try
                    Return CType(Me(Me.m_dtWorkOrders.WorkOrderNoColumn), String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'WorkOrderNo' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As String)
                Me(Me.m_dtWorkOrders.WorkOrderNoColumn) = value
            End Set
        End Property

        Public Function IsWorkOrderNoNull() As Boolean
            Return Me.IsNull(Me.m_dtWorkOrders.WorkOrderNoColumn)
        End Function

        Public Sub SetWorkOrderNoNull()
            Me(Me.m_dtWorkOrders.WorkOrderNoColumn) = Global.System.Convert.DBNull
        End Sub

        Public Property AssetCode() As String
            Get
                Try
                    Return CType(Me(Me.m_dtWorkOrders.AssetCodeColumn), String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'AssetCode' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As String)
                Me(Me.m_dtWorkOrders.AssetCodeColumn) = value
            End Set
        End Property

        Public Function IsAssetCodeNull() As Boolean
            Return Me.IsNull(Me.m_dtWorkOrders.AssetCodeColumn)
        End Function

        Public Sub SetAssetCodeNull()
            Me(Me.m_dtWorkOrders.AssetCodeColumn) = Global.System.Convert.DBNull
        End Sub

        Public Property EntityCode() As String
            Get
                Try
                    Return CType(Me(Me.m_dtWorkOrders.EntityCodeColumn), String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'EntityCode' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As String)
                Me(Me.m_dtWorkOrders.EntityCodeColumn) = value
            End Set
        End Property

        Public Function IsEntityCodeNull() As Boolean
            Return Me.IsNull(Me.m_dtWorkOrders.EntityCodeColumn)
        End Function

        Public Sub SetEntityCodeNull()
            Me(Me.m_dtWorkOrders.EntityCodeColumn) = Global.System.Convert.DBNull
        End Sub

        Public Property BayName() As String
            Get
                Try
                    Return CType(Me(Me.m_dtWorkOrders.BayNameColumn), String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'BayName' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As String)
                Me(Me.m_dtWorkOrders.BayNameColumn) = value
            End Set
        End Property

        Public Function IsBayNameNull() As Boolean
            Return Me.IsNull(Me.m_dtWorkOrders.BayNameColumn)
        End Function

        Public Sub SetBayNameNull()
            Me(Me.m_dtWorkOrders.BayNameColumn) = Global.System.Convert.DBNull
        End Sub

        Public Property IsUploaded() As Boolean
            Get
                Try
                    Return CType(Me(Me.m_dtWorkOrders.IsUploadedColumn), Boolean)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'IsUploaded' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As Boolean)
                Me(Me.m_dtWorkOrders.IsUploadedColumn) = value
            End Set
        End Property

        Public Function IsIsUploadedNull() As Boolean
            Return Me.IsNull(Me.m_dtWorkOrders.IsUploadedColumn)
        End Function

        Public Sub SetIsUploadedNull()
            Me(Me.m_dtWorkOrders.IsUploadedColumn) = Global.System.Convert.DBNull
        End Sub

        Public Property IsExported() As Boolean
            Get
                Try
                    Return CType(Me(Me.m_dtWorkOrders.IsExportedColumn), Boolean)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'IsExported' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As Boolean)
                Me(Me.m_dtWorkOrders.IsExportedColumn) = value
            End Set
        End Property

        Public Function IsIsExportedNull() As Boolean
            Return Me.IsNull(Me.m_dtWorkOrders.IsExportedColumn)
        End Function

        Public Sub SetIsExportedNull()
            Me(Me.m_dtWorkOrders.IsExportedColumn) = Global.System.Convert.DBNull
        End Sub

        Public Property IsActive() As Boolean
            Get
                Try
                    Return CType(Me(Me.m_dtWorkOrders.IsActiveColumn), Boolean)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'IsActive' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As Boolean)
                Me(Me.m_dtWorkOrders.IsActiveColumn) = value
            End Set
        End Property

        Public Function IsIsActiveNull() As Boolean
            Return Me.IsNull(Me.m_dtWorkOrders.IsActiveColumn)
        End Function

        Public Sub SetIsActiveNull()
            Me(Me.m_dtWorkOrders.IsActiveColumn) = Global.System.Convert.DBNull
        End Sub

        Public Property DateInvoiced() As Date
            Get
                Try
                    Return CType(Me(Me.m_dtWorkOrders.DateInvoicedColumn), Date)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'DateInvoiced' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As Date)
                Me(Me.m_dtWorkOrders.DateInvoicedColumn) = value
            End Set
        End Property

        Public Function IsDateInvoicedNull() As Boolean
            Return Me.IsNull(Me.m_dtWorkOrders.DateInvoicedColumn)
        End Function

        Public Sub SetDateInvoicedNull()
            Me(Me.m_dtWorkOrders.DateInvoicedColumn) = Global.System.Convert.DBNull
        End Sub

        Public Property DateCreated() As Date
            Get
                Try
                    Return CType(Me(Me.m_dtWorkOrders.DateCreatedColumn), Date)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'DateCreated' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As Date)
                Me(Me.m_dtWorkOrders.DateCreatedColumn) = value
            End Set
        End Property

        Public Function IsDateCreatedNull() As Boolean
            Return Me.IsNull(Me.m_dtWorkOrders.DateCreatedColumn)
        End Function

        Public Sub SetDateCreatedNull()
            Me(Me.m_dtWorkOrders.DateCreatedColumn) = Global.System.Convert.DBNull
        End Sub

        Public Property DateUploaded() As Date
            Get
                Try
                    Return CType(Me(Me.m_dtWorkOrders.DateUploadedColumn), Date)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'DateUploaded' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As Date)
                Me(Me.m_dtWorkOrders.DateUploadedColumn) = value
            End Set
        End Property

        Public Function IsDateUploadedNull() As Boolean
            Return Me.IsNull(Me.m_dtWorkOrders.DateUploadedColumn)
        End Function

        Public Sub SetDateUploadedNull()
            Me(Me.m_dtWorkOrders.DateUploadedColumn) = Global.System.Convert.DBNull
        End Sub

        Public Property DateExported() As Date
            Get
                Try
                    Return CType(Me(Me.m_dtWorkOrders.DateExportedColumn), Date)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'DateExported' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As Date)
                Me(Me.m_dtWorkOrders.DateExportedColumn) = value
            End Set
        End Property

        Public Function IsDateExportedNull() As Boolean
            Return Me.IsNull(Me.m_dtWorkOrders.DateExportedColumn)
        End Function

        Public Sub SetDateExportedNull()
            Me(Me.m_dtWorkOrders.DateExportedColumn) = Global.System.Convert.DBNull
        End Sub
    End Class

    Friend Class clsDtWorkOrdersRowChangeEventArgs
        Inherits Global.System.EventArgs
        Private eventRow As clsDrWorkOrders

        Private eventAction As Global.System.Data.DataRowAction

        Public Sub New(ByVal row As clsDrWorkOrders, ByVal action As Global.System.Data.DataRowAction)
            Me.eventRow = row
            Me.eventAction = action
        End Sub

        Public ReadOnly Property Row() As clsDrWorkOrders
            Get
                Return Me.eventRow
            End Get
        End Property

        Public ReadOnly Property Action() As Global.System.Data.DataRowAction
            Get
                Return Me.eventAction
            End Get
        End Property
    End Class
End Class
