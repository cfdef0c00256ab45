' Wraps a table of service detail lines in strongly typed ADO.NET classes: a table, its row type,
' a row-change event argument type and a dataset holding that table. The table creates seven
' columns, keeps them in fields, builds typed rows through NewRowFromBuilder, and re-raises the
' base row events as typed events. Rows reach their values through the owning table's columns,
' turning DBNull casts into StrongTypingException and pairing each nullable column with Is...Null
' and Set...Null members. The dataset holds one table named WOServiceDetails, rebuilds it when
' read from XML or deserialized, and rebinds its table field through InitVars after each clone,
' read or table removal.
Imports System.ComponentModel

Partial Friend NotInheritable Class clsDbWOServiceDetails

    Partial Friend Class clsDtWOServiceDetails
        Inherits TypedTableBase(Of clsDrWOServiceDetails)

        ''' <summary>
        ''' Cached column references used by the row accessors; InitClass fills them when it creates
        ''' the columns and InitVars refills them by name on tables built another way, such as
        ''' clones.
        ''' </summary>
        Private m_dcID As DataColumn
        Private m_dcWOServiceID As DataColumn
        Private m_dcItemID As DataColumn
        Private m_dcItemNumber As DataColumn
        Private m_dcItemDescription As DataColumn
        Private m_dcQty As DataColumn
        Private m_dcDateCreated As DataColumn

        ''' <summary>
        ''' Typed versions of the base row events; each is raised only when at least one handler is
        ''' attached, after the base class has raised its own untyped event.
        ''' </summary>
        Public Event WOServiceDetailsRowChanging As WOServiceDetailsRowChangeEventHandler
        Public Event WOServiceDetailsRowChanged As WOServiceDetailsRowChangeEventHandler
        Public Event WOServiceDetailsRowDeleting As WOServiceDetailsRowChangeEventHandler
        Public Event WOServiceDetailsRowDeleted As WOServiceDetailsRowChangeEventHandler

        ''' <summary>
        ''' Creates a typed row, fills every column at once and appends it to the table, so
        ''' constraints such as ID rejecting DBNull and uniqueness rules are checked at Rows.Add,
        ''' not when ItemArray is set.
        ''' </summary>
        Public Overloads Function AddWOServiceDetailsRow( _
                    ByVal ID As System.Guid, _
                    ByVal WOServiceID As System.Guid, _
                    ByVal ItemID As System.Guid, _
                    ByVal ItemNumber As String, _
                    ByVal ItemDescription As String, _
                    ByVal Qty As Decimal, _
                    ByVal DateCreated As DateTime) As clsDrWOServiceDetails

            Dim rowWOServiceDetailsRow As clsDrWOServiceDetails = CType(Me.NewRow, clsDrWOServiceDetails)
            ' ItemArray assigns values by column position, so this array order must match the
            ' order InitClass adds the columns; adding or reordering a column there without
            ' changing this line puts values in the wrong columns or fails the type conversion.
            Dim columnValuesArray() As Object = New Object() {ID, WOServiceID, ItemID, ItemNumber, ItemDescription, Qty, DateCreated}
            rowWOServiceDetailsRow.ItemArray = columnValuesArray
            Me.Rows.Add(rowWOServiceDetailsRow)
            Return rowWOServiceDetailsRow

        End Function

        ''' <summary>
        ''' The base Clone copies the schema into a new instance obtained through CreateInstance,
        ''' but that copy's column fields start unset, so InitVars rebinds them by name before the
        ''' clone is returned.
        ''' </summary>
        Public Overrides Function Clone() As DataTable
            Dim cln As clsDtWOServiceDetails = CType(MyBase.Clone, clsDtWOServiceDetails)
            cln.InitVars()
            Return cln
        End Function

        ''' <summary>
        ''' Lets base-class copy operations produce this typed table rather than a plain DataTable,
        ''' so the CType in Clone succeeds.
        ''' </summary>
        Protected Overrides Function CreateInstance() As DataTable
            Return New clsDtWOServiceDetails()
        End Function

        ''' <summary>
        ''' Looks columns up by name, so it works on any table whose schema already has these seven
        ''' names; a missing name leaves that field as Nothing and the matching row accessor then
        ''' fails.
        ''' </summary>
        Friend Sub InitVars()

            m_dcID = Columns("ID")
            m_dcWOServiceID = Columns("WOServiceID")
            m_dcItemID = Columns("ItemID")
            m_dcItemNumber = Columns("ItemNumber")
            m_dcItemDescription = Columns("ItemDescription")
            m_dcQty = Columns("Qty")
            m_dcDateCreated = Columns("DateCreated")

        End Sub

        ''' <summary>
        ''' Builds the schema from scratch in the same order used by AddWOServiceDetailsRow. ID is
        ''' the only column that refuses DBNull; the other six accept it, which is why their row
        ''' accessors come with null checks.
        ''' </summary>
        Private Sub InitClass()

            m_dcID = New DataColumn("ID", GetType(System.Guid), Nothing, MappingType.Element)
            m_dcID.AllowDBNull = False
            Columns.Add(m_dcID)

            m_dcWOServiceID = New DataColumn("WOServiceID", GetType(System.Guid), Nothing, MappingType.Element)
            m_dcWOServiceID.AllowDBNull = True
            Columns.Add(m_dcWOServiceID)

            m_dcItemID = New DataColumn("ItemID", GetType(System.Guid), Nothing, MappingType.Element)
            m_dcItemID.AllowDBNull = True
            Columns.Add(m_dcItemID)

            m_dcItemNumber = New DataColumn("ItemNumber", GetType(String), Nothing, MappingType.Element)
            m_dcItemNumber.AllowDBNull = True
            Columns.Add(m_dcItemNumber)

            m_dcItemDescription = New DataColumn("ItemDescription", GetType(String), Nothing, MappingType.Element)
            m_dcItemDescription.AllowDBNull = True
            Columns.Add(m_dcItemDescription)

            m_dcQty = New DataColumn("Qty", GetType(Decimal), Nothing, MappingType.Element)
            m_dcQty.AllowDBNull = True
            Columns.Add(m_dcQty)

            m_dcDateCreated = New DataColumn("DateCreated", GetType(Date), Nothing, MappingType.Element)
            m_dcDateCreated.AllowDBNull = True
            Columns.Add(m_dcDateCreated)

        End Sub

        ''' <summary>
        ''' Returns a detached row with default values that is not yet in the table; the caller sets
        ''' its fields and then adds it through Rows.Add.
        ''' </summary>
        Public Function NewWOServiceDetailsRow() As clsDrWOServiceDetails
            Return CType(NewRow, clsDrWOServiceDetails)
        End Function

        ''' <summary>
        ''' The base NewRow path calls this, so every row of this table is a clsDrWOServiceDetails
        ''' and the CType casts in NewWOServiceDetailsRow and the event overrides hold.
        ''' </summary>
        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New clsDrWOServiceDetails(builder)
        End Function

        Protected Overrides Function GetRowType() As System.Type
            Return GetType(clsDrWOServiceDetails)
        End Function

        ''' <summary>
        ''' Calls the base first so untyped RowChanged handlers run before the typed event; the null
        ''' check skips building event arguments when nobody listens.
        ''' </summary>
        Protected Overrides Sub OnRowChanged(ByVal e As DataRowChangeEventArgs)
            MyBase.OnRowChanged(e)
            If Not (Me.WOServiceDetailsRowChangedEvent Is Nothing) Then
                RaiseEvent WOServiceDetailsRowChanged(Me, New clsDtWOServiceDetailsRowChangeEventArgs(CType(e.Row, clsDrWOServiceDetails), e.Action))
            End If
        End Sub

        ''' <summary>
        ''' Raised before a change is committed; an exception thrown by a handler of either the base
        ''' or typed event cancels the change.
        ''' </summary>
        Protected Overrides Sub OnRowChanging(ByVal e As DataRowChangeEventArgs)
            MyBase.OnRowChanging(e)
            If Not (Me.WOServiceDetailsRowChangingEvent Is Nothing) Then
                RaiseEvent WOServiceDetailsRowChanging(Me, New clsDtWOServiceDetailsRowChangeEventArgs(CType(e.Row, clsDrWOServiceDetails), e.Action))
            End If
        End Sub

        ''' <summary>
        ''' By this point the row is already marked deleted, so handlers reading its current values
        ''' will get an exception; original values remain available until AcceptChanges.
        ''' </summary>
        Protected Overrides Sub OnRowDeleted(ByVal e As DataRowChangeEventArgs)
            MyBase.OnRowDeleted(e)
            If Not (Me.WOServiceDetailsRowDeletedEvent Is Nothing) Then
                RaiseEvent WOServiceDetailsRowDeleted(Me, New clsDtWOServiceDetailsRowChangeEventArgs(CType(e.Row, clsDrWOServiceDetails), e.Action))
            End If
        End Sub

        ''' <summary>
        ''' Raised before deletion, while the row's current values can still be read.
        ''' </summary>
        Protected Overrides Sub OnRowDeleting(ByVal e As DataRowChangeEventArgs)
            MyBase.OnRowDeleting(e)
            If Not (Me.WOServiceDetailsRowDeletingEvent Is Nothing) Then
                RaiseEvent WOServiceDetailsRowDeleting(Me, New clsDtWOServiceDetailsRowChangeEventArgs(CType(e.Row, clsDrWOServiceDetails), e.Action))
            End If
        End Sub

        ''' <summary>
        ''' Rows.Remove deletes the row from the collection outright rather than marking it Deleted,
        ''' so no deleted-row entry is left for an adapter to send to the database.
        ''' </summary>
        Public Sub RemoveWOServiceDetailsRow(ByVal row As clsDrWOServiceDetails)
            Me.Rows.Remove(row)
        End Sub

        Public Delegate Sub WOServiceDetailsRowChangeEventHandler(ByVal sender As Object, ByVal e As clsDtWOServiceDetailsRowChangeEventArgs)

    End Class

    ''' <summary>
    ''' Each property reads and writes through the owning table's cached column fields, so a row
    ''' only works while it belongs to a clsDtWOServiceDetails whose fields are bound.
    ''' </summary>
    Friend Class clsDrWOServiceDetails
        Inherits DataRow

        Private m_dtWOServiceDetails As clsDtWOServiceDetails

        Friend Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
            ' Caches the owning table once; the builder always comes from that table's
            ' NewRowFromBuilder, so the cast cannot point at another table type.
            m_dtWOServiceDetails = CType(Me.Table, clsDtWOServiceDetails)
        End Sub

        Public Property ID() As System.Guid
            Get
                ' No DBNull wrapping here because the column rejects DBNull once the row is in the
                ' table; a detached row whose ID was never set gives a plain InvalidCastException
                ' instead.
                Return CType(Me(m_dtWOServiceDetails.IDColumn), System.Guid)
            End Get
            Set(ByVal value As System.Guid)
                Me(m_dtWOServiceDetails.IDColumn) = value
            End Set
        End Property

        Public Property WOServiceID() As System.Guid
            Get
                ' CType from DBNull to Guid throws InvalidCastException, which is rethrown as
                ' StrongTypingException with the original as inner exception; callers should test
                ' IsWOServiceIDNull before reading.
                Try
                    Return CType(Me(m_dtWOServiceDetails.WOServiceIDColumn), System.Guid)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'WOServiceID' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As System.Guid)
                Me(m_dtWOServiceDetails.WOServiceIDColumn) = value
            End Set
        End Property

        Public Function IsWOServiceIDNull() As Boolean
            Return Me.IsNull(m_dtWOServiceDetails.WOServiceIDColumn)
        End Function

        ''' <summary>
        ''' Stores DBNull, which this column accepts because InitClass sets AllowDBNull to True; the
        ''' getter throws afterwards until a Guid is written.
        ''' </summary>
        Public Sub SetWOServiceIDNull()
            Me(m_dtWOServiceDetails.WOServiceIDColumn) = Convert.DBNull
        End Sub

        Public Property ItemID() As System.Guid
            Get
                ' Same pattern as WOServiceID: a DBNull value surfaces as StrongTypingException,
                ' so check IsItemIDNull first.
                Try
                    Return CType(Me(m_dtWOServiceDetails.ItemIDColumn), System.Guid)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'ItemID' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As System.Guid)
                Me(m_dtWOServiceDetails.ItemIDColumn) = value
            End Set
        End Property

        Public Function IsItemIDNull() As Boolean
            Return Me.IsNull(m_dtWOServiceDetails.ItemIDColumn)
        End Function

        Public Sub SetItemIDNull()
            Me(m_dtWOServiceDetails.ItemIDColumn) = Convert.DBNull
        End Sub

        Public Property ItemNumber() As String
            Get
                ' CType from DBNull to String also throws InvalidCastException, so a null item
                ' number is never returned as Nothing or an empty string; use IsItemNumberNull to
                ' tell the cases apart.
                Try
                    Return CType(Me(m_dtWOServiceDetails.ItemNumberColumn), String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'ItemNumber' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As String)
                ' Assigning Nothing through this setter is converted by the DataRow indexer to
                ' DBNull, after which IsItemNumberNull returns True.
                Me(m_dtWOServiceDetails.ItemNumberColumn) = value
            End Set
        End Property

        Public Function IsItemNumberNull() As Boolean
            Return Me.IsNull(m_dtWOServiceDetails.ItemNumberColumn)
        End Function

        Public Sub SetItemNumberNull()
            Me(m_dtWOServiceDetails.ItemNumberColumn) = Convert.DBNull
        End Sub

        Public Property ItemDescription() As String
            Get
                ' Same DBNull handling as ItemNumber; a stored empty string reads back normally
                ' while DBNull throws.
                Try
                    Return CType(Me(m_dtWOServiceDetails.ItemDescriptionColumn), String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'ItemDescription' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As String)
                Me(m_dtWOServiceDetails.ItemDescriptionColumn) = value
            End Set
        End Property

        Public Function IsItemDescriptionNull() As Boolean
            Return Me.IsNull(m_dtWOServiceDetails.ItemDescriptionColumn)
        End Function

        Public Sub SetItemDescriptionNull()
            Me(m_dtWOServiceDetails.ItemDescriptionColumn) = Convert.DBNull
        End Sub

        Public Property Qty() As Decimal
            Get
                ' A null quantity is not read as 0; it throws StrongTypingException, so sums over
                ' rows must skip rows where IsQtyNull is True.
                Try
                    Return CType(Me(m_dtWOServiceDetails.QtyColumn), Decimal)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'Qty' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As Decimal)
                Me(m_dtWOServiceDetails.QtyColumn) = value
            End Set
        End Property

        Public Function IsQtyNull() As Boolean
            Return Me.IsNull(m_dtWOServiceDetails.QtyColumn)
        End Function

        Public Sub SetQtyNull()
            Me(m_dtWOServiceDetails.QtyColumn) = Convert.DBNull
        End Sub

        Public Property DateCreated() As Date
            Get
                ' DateCreated is never filled automatically here; a row without one holds DBNull
                ' and this getter throws until a date is assigned.
                Try
                    Return CType(Me(m_dtWOServiceDetails.DateCreatedColumn), Date)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'DateCreated' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As Date)
                Me(m_dtWOServiceDetails.DateCreatedColumn) = value
            End Set
        End Property

        Public Function IsDateCreatedNull() As Boolean
            Return Me.IsNull(m_dtWOServiceDetails.DateCreatedColumn)
        End Function

        Public Sub SetDateCreatedNull()
            Me(m_dtWOServiceDetails.DateCreatedColumn) = Convert.DBNull
        End Sub

    End Class

    ''' <summary>
    ''' Carries the typed row and the DataRowAction, for example Add, Change or Delete, from the
    ''' table's overrides to the typed event handlers; both values are fixed at construction.
    ''' </summary>
    Friend Class clsDtWOServiceDetailsRowChangeEventArgs
        Inherits EventArgs

        Private eventRow As clsDrWOServiceDetails
        Private eventAction As DataRowAction

        Public Sub New(ByVal row As clsDrWOServiceDetails, ByVal action As DataRowAction)
            MyBase.New()
            eventRow = row
            eventAction = action
        End Sub

        Public ReadOnly Property Row() As clsDrWOServiceDetails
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

End Class

Friend Class clsDsWOServiceDetails
    Inherits DataSet

    ''' <summary>
    ''' Typed handle on the single WOServiceDetails table; it is rebound by InitVars after
    ''' deserialization, Clone, XML reads and table removal so it never keeps pointing at a table
    ''' the dataset no longer holds.
    ''' </summary>
    Private dtWOServiceDetails As clsDbWOServiceDetails.clsDtWOServiceDetails
    ''' <summary>
    ''' Backing value for the overridden SchemaSerializationMode, defaulting to IncludeSchema so
    ''' serialized data carries its schema.
    ''' </summary>
    Private _schemaSerializationMode As SchemaSerializationMode = SchemaSerializationMode.IncludeSchema

    <System.Diagnostics.DebuggerStepThrough()> _
    Public Sub New()
        MyBase.New()
        ' BeginInit and EndInit bracket schema setup so the dataset is marked as initializing
        ' while InitClass adds the table; the collection handlers are attached before EndInit and
        ' stay attached for the object's life.
        BeginInit()
        InitClass()
        Dim schemaChangedHandler As CollectionChangeEventHandler = AddressOf SchemaChanged
        AddHandler Tables.CollectionChanged, schemaChangedHandler
        AddHandler Relations.CollectionChanged, schemaChangedHandler
        EndInit()
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        ' Passing False stops the base constructor from reading schema and data itself, leaving
        ' this constructor to pick between the binary and the XML schema paths below.
        MyBase.New(info, context, False)
        If (Me.IsBinarySerialized(info, context) = True) Then
            ' In binary form the base has already restored the tables, so only the dataset field
            ' is rebound; InitVars(False) skips rebinding the table's own column fields.
            Me.InitVars(False)
            Dim schemaChangedHandler1 As CollectionChangeEventHandler = AddressOf Me.SchemaChanged
            AddHandler Me.Tables.CollectionChanged, schemaChangedHandler1
            AddHandler Me.Relations.CollectionChanged, schemaChangedHandler1
            Return
        End If
        ' The XML path reads the schema stored under XmlSchema; the row data is loaded afterwards
        ' by GetSerializationData.
        Dim strSchema As String = CType(info.GetValue("XmlSchema", GetType(System.String)), String)
        If (Me.DetermineSchemaSerializationMode(info, context) = SchemaSerializationMode.IncludeSchema) Then
            Dim ds As DataSet = New DataSet()
            ' Reads the schema into a plain dataset first, so the WOServiceDetails table can be
            ' wrapped in the typed class before merging; a schema without that table adds no typed
            ' table here.
            ds.ReadXmlSchema(New System.Xml.XmlTextReader(New System.IO.StringReader(strSchema)))
            If (Not (ds.Tables("WOServiceDetails")) Is Nothing) Then
                MyBase.Tables.Add(New clsDbWOServiceDetails.clsDtWOServiceDetails(ds.Tables("WOServiceDetails")))
            End If
            Me.DataSetName = ds.DataSetName
            Me.Prefix = ds.Prefix
            Me.Namespace = ds.Namespace
            Me.Locale = ds.Locale
            Me.CaseSensitive = ds.CaseSensitive
            Me.EnforceConstraints = ds.EnforceConstraints
            ' MissingSchemaAction.Add lets any other tables or columns in the stored schema be
            ' added instead of rejected, and InitVars then rebinds the typed fields to the merged
            ' result.
            Me.Merge(ds, False, System.Data.MissingSchemaAction.Add)
            Me.InitVars()
        Else
            Me.ReadXmlSchema(New System.Xml.XmlTextReader(New System.IO.StringReader(strSchema)))
        End If
        Me.GetSerializationData(info, context)
        Dim schemaChangedHandler As CollectionChangeEventHandler = AddressOf Me.SchemaChanged
        AddHandler MyBase.Tables.CollectionChanged, schemaChangedHandler
        AddHandler Me.Relations.CollectionChanged, schemaChangedHandler
    End Sub

    ''' <summary>
    ''' Hidden from the property grid; the table is reached through this typed property rather than
    ''' the Tables collection.
    ''' </summary>
    <Browsable(False), _
     DesignerSerializationVisibility(DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property WOServiceDetails() As clsDbWOServiceDetails.clsDtWOServiceDetails
        Get
            Return Me.dtWOServiceDetails
        End Get
    End Property

    <BrowsableAttribute(True), _
     DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Visible)> _
    Public Overrides Property SchemaSerializationMode() As SchemaSerializationMode
        Get
            Return Me._schemaSerializationMode
        End Get
        Set(ByVal value As SchemaSerializationMode)
            Me._schemaSerializationMode = value
        End Set
    End Property

    ''' <summary>
    ''' Shadows only to attach the Hidden designer attribute; it returns the same collection as the
    ''' base property.
    ''' </summary>
    <DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)> _
    Public Shadows ReadOnly Property Tables() As DataTableCollection
        Get
            Return MyBase.Tables
        End Get
    End Property

    <DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)> _
    Public Shadows ReadOnly Property Relations() As DataRelationCollection
        Get
            Return MyBase.Relations
        End Get
    End Property

    <System.Diagnostics.DebuggerStepThrough()> _
    Protected Overrides Sub InitializeDerivedDataSet()
        Me.BeginInit()
        Me.InitClass()
        Me.EndInit()
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Public Overrides Function Clone() As DataSet
        ' The base Clone copies the schema into a new instance, so the clone's typed field must be
        ' rebound and the serialization mode copied because it lives in a private field the base
        ' cannot see.
        Dim cln As clsDsWOServiceDetails = CType(MyBase.Clone, clsDsWOServiceDetails)
        cln.InitVars()
        cln.SchemaSerializationMode = Me.SchemaSerializationMode
        Return cln
    End Function

    <System.Diagnostics.DebuggerStepThrough()> _
    Protected Overrides Function ShouldSerializeTables() As Boolean
        Return False
    End Function

    <System.Diagnostics.DebuggerStepThrough()> _
    Protected Overrides Function ShouldSerializeRelations() As Boolean
        Return False
    End Function

    <System.Diagnostics.DebuggerStepThrough()> _
    Protected Overrides Sub ReadXmlSerializable(ByVal reader As System.Xml.XmlReader)
        ' With an embedded schema the dataset is first cleared by Reset, then rebuilt from a plain
        ' dataset read from the reader, using the same wrap, copy and merge steps as the XML
        ' deserialization constructor.
        If (Me.DetermineSchemaSerializationMode(reader) = SchemaSerializationMode.IncludeSchema) Then
            Me.Reset()
            Dim ds As DataSet = New DataSet()
            ds.ReadXml(reader)
            If (Not (ds.Tables("WOServiceDetails")) Is Nothing) Then
                MyBase.Tables.Add(New clsDbWOServiceDetails.clsDtWOServiceDetails(ds.Tables("WOServiceDetails")))
            End If
            Me.DataSetName = ds.DataSetName
            Me.Prefix = ds.Prefix
            Me.Namespace = ds.Namespace
            Me.Locale = ds.Locale
            Me.CaseSensitive = ds.CaseSensitive
            Me.EnforceConstraints = ds.EnforceConstraints
            Me.Merge(ds, False, System.Data.MissingSchemaAction.Add)
            Me.InitVars()
        Else
            ' Without an embedded schema the data is read straight into the existing typed schema,
            ' then the fields are rebound.
            Me.ReadXml(reader)
            Me.InitVars()
        End If
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Protected Overrides Function GetSchemaSerializable() As System.Xml.Schema.XmlSchema
        Dim stream As System.IO.MemoryStream = New System.IO.MemoryStream()
        ' Writes the schema to memory and reads it back as an XmlSchema object; Position is reset
        ' to 0 first, because the writer leaves it at the end and reading from there would find no
        ' schema.
        Me.WriteXmlSchema(New System.Xml.XmlTextWriter(stream, Nothing))
        stream.Position = 0
        Return System.Xml.Schema.XmlSchema.Read(New System.Xml.XmlTextReader(stream), Nothing)
    End Function

    <System.Diagnostics.DebuggerStepThrough()> _
    Friend Sub InitVars()
        ' The default overload rebinds both the dataset's table field and the table's own column
        ' fields.
        InitVars(True)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Friend Sub InitVars(ByVal initTable As Boolean)
        ' Looks the table up by name, so after the table is removed the field becomes Nothing and
        ' the check below skips the column rebinding.
        Me.dtWOServiceDetails = CType(MyBase.Tables("WOServiceDetails"), clsDbWOServiceDetails.clsDtWOServiceDetails)
        If (initTable = True) Then
            If (Not (Me.dtWOServiceDetails) Is Nothing) Then
                Me.dtWOServiceDetails.InitVars()
            End If
        End If
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitClass()
        Me.DataSetName = "WOServiceDetails"
        Me.Prefix = ""
        Me.Namespace = "http://tempuri.org/WOServiceDetails.xsd"
        Me.EnforceConstraints = True
        ' Namespace and SchemaSerializationMode set here are the values GetTypedDataSetSchema
        ' reads from a freshly constructed instance.
        Me.SchemaSerializationMode = SchemaSerializationMode.IncludeSchema
        Me.dtWOServiceDetails = New clsDbWOServiceDetails.clsDtWOServiceDetails()
        MyBase.Tables.Add(Me.dtWOServiceDetails)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Function ShouldSerializeWOServiceDetails() As Boolean
        Return False
    End Function

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub SchemaChanged(ByVal sender As Object, ByVal e As System.ComponentModel.CollectionChangeEventArgs)
        ' Only removals trigger a rebind, because an added table does not change which table the
        ' field should point to unless the old one was first removed.
        If (e.Action = ComponentModel.CollectionChangeAction.Remove) Then
            Me.InitVars()
        End If
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Public Shared Function GetTypedDataSetSchema(ByVal xs As System.Xml.Schema.XmlSchemaSet) As System.Xml.Schema.XmlSchemaComplexType
        Dim ds As clsDsWOServiceDetails = New clsDsWOServiceDetails()
        Dim type As System.Xml.Schema.XmlSchemaComplexType = New System.Xml.Schema.XmlSchemaComplexType()
        Dim sequence As System.Xml.Schema.XmlSchemaSequence = New System.Xml.Schema.XmlSchemaSequence()
        Dim any As System.Xml.Schema.XmlSchemaAny = New System.Xml.Schema.XmlSchemaAny()
        any.Namespace = ds.Namespace
        sequence.Items.Add(any)
        type.Particle = sequence
        Dim dsSchema As System.Xml.Schema.XmlSchema = ds.GetSchemaSerializable
        If xs.Contains(dsSchema.TargetNamespace) Then
            Dim s1 As System.IO.MemoryStream = New System.IO.MemoryStream()
            Dim s2 As System.IO.MemoryStream = New System.IO.MemoryStream()
            Try
                Dim schema As System.Xml.Schema.XmlSchema = Nothing
                dsSchema.Write(s1)
                Dim schemas As System.Collections.IEnumerator = xs.Schemas(dsSchema.TargetNamespace).GetEnumerator
                Do While schemas.MoveNext
                    schema = CType(schemas.Current, System.Xml.Schema.XmlSchema)
                    s2.SetLength(0)
                    schema.Write(s2)
                    ' Schemas of different lengths cannot match, so bytes are compared only when
                    ' lengths are equal: with two 800-byte streams the loop stops at the first
                    ' differing byte, and only if Position reaches 800 are they identical and the
                    ' type is returned without adding a copy.
                    If (s1.Length = s2.Length) Then
                        s1.Position = 0
                        s2.Position = 0

                        Do While ((s1.Position <> s1.Length) _
                                    AndAlso (s1.ReadByte = s2.ReadByte))


                        Loop
                        If (s1.Position = s1.Length) Then
                            Return type
                        End If
                    End If

                Loop
            Finally
                If (Not (s1) Is Nothing) Then
                    s1.Close()
                End If
                If (Not (s2) Is Nothing) Then
                    s2.Close()
                End If
            End Try
        End If
        ' Reached when no identical schema was found, including when the set already has a
        ' different schema under the same target namespace; both are then held in the set.
        xs.Add(dsSchema)
        Return type
    End Function

    Public Delegate Sub WOServiceDetailsRowChangeEventHandler(ByVal sender As Object, ByVal e As clsDbWOServiceDetails.clsDtWOServiceDetailsRowChangeEventArgs)

End Class
