''' <summary>
''' Typed data set holding one table, Stores, reachable through the Stores property.
''' </summary>
Friend Class clsDsStores
    Inherits DataSet

    ''' <summary>
    ''' Typed reference to the Stores table in Tables. InitClass sets it, and InitVars re-reads it
    ''' from Tables after deserialization, cloning, XML reads and removals, so the Stores property
    ''' follows the collection.
    ''' </summary>
    Private dtStores As clsDbStores.clsDtStores

    ''' <summary>
    ''' Backing value for the overridden SchemaSerializationMode. It starts as IncludeSchema, so a
    ''' new set writes its schema with its data unless a caller changes the mode.
    ''' </summary>
    Private _schemaSerializationMode As System.Data.SchemaSerializationMode = System.Data.SchemaSerializationMode.IncludeSchema

    <System.Diagnostics.DebuggerStepThrough()> _
    Public Sub New()
        MyBase.New()

        ' InitClass builds the fixed schema between BeginInit and EndInit, so the set is set up in
        ' one step before any handler is attached.
        Me.BeginInit()
        Me.InitClass()
        ' SchemaChanged acts only on removals; one handler serves both Tables and Relations.
        Dim schemaChangedHandler As System.ComponentModel.CollectionChangeEventHandler = AddressOf Me.SchemaChanged
        AddHandler MyBase.Tables.CollectionChanged, schemaChangedHandler
        AddHandler MyBase.Relations.CollectionChanged, schemaChangedHandler
        Me.EndInit()

    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        ' False tells the base constructor not to build the schema itself; the branches below do
        ' that.
        MyBase.New(info, context, False)
        ' With binary remoting the base has already restored tables and rows, so only the dtStores
        ' field is rebound. False skips the table's own InitVars.
        If (Me.IsBinarySerialized(info, context) = True) Then
            Me.InitVars(False)
            Dim schemaChangedHandler1 As System.ComponentModel.CollectionChangeEventHandler = AddressOf Me.SchemaChanged
            AddHandler Me.Tables.CollectionChanged, schemaChangedHandler1
            AddHandler Me.Relations.CollectionChanged, schemaChangedHandler1
            Return
        End If
        ' The schema arrives as XML text stored under the "XmlSchema" key.
        Dim strSchema As System.String = CType(info.GetValue("XmlSchema", GetType(System.String)), System.String)
        ' The schema is first read into a plain DataSet. The Stores table is then wrapped
        ' in the typed table so its rows are clsDrStores, and Merge with
        ' MissingSchemaAction.Add brings in any other tables.
        If (Me.DetermineSchemaSerializationMode(info, context) = System.Data.SchemaSerializationMode.IncludeSchema) Then
            Dim ds As New DataSet()
            ds.ReadXmlSchema(New System.Xml.XmlTextReader(New System.IO.StringReader(strSchema)))
            If (Not (ds.Tables("Stores")) Is Nothing) Then
                MyBase.Tables.Add(New clsDbStores.clsDtStores(ds.Tables("Stores")))
            End If
            ' Set-level settings are copied from the read schema before the merge, so the merged
            ' content keeps the same name, namespace, locale and constraint rule.
            Me.DataSetName = ds.DataSetName
            Me.Prefix = ds.Prefix
            Me.Namespace = ds.Namespace
            Me.Locale = ds.Locale
            Me.CaseSensitive = ds.CaseSensitive
            Me.EnforceConstraints = ds.EnforceConstraints
            Me.Merge(ds, False, System.Data.MissingSchemaAction.Add)
            ' Binds dtStores to the typed table added above and runs that table's InitVars.
            Me.InitVars()
        Else
            ' Without an included schema, the XML schema text is read straight into this set.
            Me.ReadXmlSchema(New System.Xml.XmlTextReader(New System.IO.StringReader(strSchema)))
        End If
        ' Rows are restored from info only now, after a schema exists to hold them.
        Me.GetSerializationData(info, context)
        ' As in the default constructor, later removals of tables or relations rebind dtStores.
        Dim schemaChangedHandler As System.ComponentModel.CollectionChangeEventHandler = AddressOf Me.SchemaChanged
        AddHandler MyBase.Tables.CollectionChanged, schemaChangedHandler
        AddHandler Me.Relations.CollectionChanged, schemaChangedHandler
    End Sub


#Region " Properties "

    ''' <summary>
    ''' Hidden from the property grid. Content visibility has designer serialization write the
    ''' table's contents rather than the reference itself.
    ''' </summary>
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property Stores() As clsDbStores.clsDtStores
        Get
            Return Me.dtStores
        End Get
    End Property

    ''' <summary>
    ''' Shown in the property grid and written by the designer, unlike Tables and Relations.
    ''' </summary>
    <System.ComponentModel.BrowsableAttribute(True), System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Visible)> _
    Public Overrides Property SchemaSerializationMode() As System.Data.SchemaSerializationMode
        Get
            Return Me._schemaSerializationMode
        End Get
        Set(ByVal value As System.Data.SchemaSerializationMode)
            Me._schemaSerializationMode = value
        End Set
    End Property

    ''' <summary>
    ''' Shadows the base member only to mark it Hidden for designer serialization; it returns the
    ''' same collection.
    ''' </summary>
    <System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Shadows ReadOnly Property Tables() As DataTableCollection
        Get
            Return MyBase.Tables
        End Get
    End Property

    <System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Shadows ReadOnly Property Relations() As DataRelationCollection
        Get
            Return MyBase.Relations
        End Get
    End Property

#End Region


    ''' <summary>
    ''' Rebuilds the fixed schema through InitClass, as the default constructor does, when the base
    ''' DataSet calls it.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> _
    Protected Overrides Sub InitializeDerivedDataSet()
        Me.BeginInit()
        Me.InitClass()
        Me.EndInit()
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Public Overrides Function Clone() As DataSet
        ' The base Clone returns a new instance of this class with the schema copied. The clone's
        ' dtStores is rebound to its own table, and the mode is copied explicitly.
        Dim cln As clsDsStores = CType(MyBase.Clone, clsDsStores)
        cln.InitVars()
        cln.SchemaSerializationMode = Me.SchemaSerializationMode
        Return cln
    End Function

    ''' <summary>
    ''' With this and ShouldSerializeRelations returning False, designer serialization doesn't write
    ''' the collections; InitClass defines them instead.
    ''' </summary>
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
        ' IncludeSchema means the XML carries its own schema, so the set is rebuilt from it.
        ' Otherwise the XML holds data for the schema already present.
        If (Me.DetermineSchemaSerializationMode(reader) = System.Data.SchemaSerializationMode.IncludeSchema) Then
            ' Reset drops this set's tables, relations and rows, so the Stores table added below
            ' replaces the existing one instead of colliding with it.
            Me.Reset()
            Dim ds As New DataSet()
            ' ds reads schema and data together. The same wrap, copy and merge steps as the
            ' deserialization constructor then follow.
            ds.ReadXml(reader)
            If (Not (ds.Tables("Stores")) Is Nothing) Then
                MyBase.Tables.Add(New clsDbStores.clsDtStores(ds.Tables("Stores")))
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
            Me.ReadXml(reader)
            ' ReadXml can add tables, so dtStores is re-read afterwards.
            Me.InitVars()
        End If
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Protected Overrides Function GetSchemaSerializable() As System.Xml.Schema.XmlSchema
        ' The schema is written to memory and read back as an XmlSchema object. Setting the
        ' position to 0 rewinds the stream; otherwise the reader would start at the end and read
        ' nothing.
        Dim stream As New System.IO.MemoryStream()
        Me.WriteXmlSchema(New System.Xml.XmlTextWriter(stream, Nothing))
        stream.Position = 0
        Return System.Xml.Schema.XmlSchema.Read(New System.Xml.XmlTextReader(stream), Nothing)
    End Function

    <System.Diagnostics.DebuggerStepThrough()> _
    Friend Overloads Sub InitVars()
        ' True also runs the table's own InitVars. Only the binary deserialization path passes
        ' False.
        Me.InitVars(True)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Friend Overloads Sub InitVars(ByVal initTable As Boolean)
        ' Nothing when the set has no Stores table, as after a Remove; the null check
        ' below covers that case.
        Me.dtStores = CType(MyBase.Tables("Stores"), clsDbStores.clsDtStores)
        ' If a table named Stores exists but isn't a clsDbStores.clsDtStores, the cast above
        ' throws InvalidCastException instead of giving Nothing.
        If (initTable = True) Then
            If (Not (Me.dtStores) Is Nothing) Then
                Me.dtStores.InitVars()
            End If
        End If
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitClass()
        ' Sets the fixed schema: set name, namespace and constraint checking. dtStores and the
        ' Stores entry in Tables are one instance.
        Me.DataSetName = "Stores"
        Me.Prefix = ""
        Me.Namespace = "http://tempuri.org/Stores.xsd"
        Me.EnforceConstraints = True
        Me.SchemaSerializationMode = System.Data.SchemaSerializationMode.IncludeSchema
        Me.dtStores = New clsDbStores.clsDtStores()
        MyBase.Tables.Add(Me.dtStores)
    End Sub

    ''' <summary>
    ''' False keeps designer serialization from writing the Stores property.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Function ShouldSerializeStores() As Boolean
        Return False
    End Function

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub SchemaChanged(ByVal sender As Object, ByVal e As System.ComponentModel.CollectionChangeEventArgs)
        ' After a removal, InitVars leaves dtStores as Nothing if no Stores table remains, or
        ' rebinds it to the table now holding that name.
        If (e.Action = System.ComponentModel.CollectionChangeAction.Remove) Then
            Me.InitVars()
        End If
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Public Shared Function GetTypedDataSetSchema(ByVal xs As System.Xml.Schema.XmlSchemaSet) As System.Xml.Schema.XmlSchemaComplexType
        ' A fresh set supplies the namespace and schema; no instance data is involved.
        Dim ds As New clsDsStores()
        Dim type As New System.Xml.Schema.XmlSchemaComplexType()
        Dim sequence As New System.Xml.Schema.XmlSchemaSequence()
        ' The complex type is a single xs:any sequence in the set's namespace, so the described
        ' element accepts whatever that schema defines.
        Dim any As New System.Xml.Schema.XmlSchemaAny()
        any.Namespace = ds.Namespace
        sequence.Items.Add(any)
        type.Particle = sequence
        Dim dsSchema As System.Xml.Schema.XmlSchema = ds.GetSchemaSerializable
        ' The set's schema goes into xs unless a byte-identical schema already sits under the same
        ' target namespace. In that case type is returned and xs is left unchanged.
        If xs.Contains(dsSchema.TargetNamespace) Then
            Dim s1 As New System.IO.MemoryStream()
            Dim s2 As New System.IO.MemoryStream()
            Try
                Dim schema As System.Xml.Schema.XmlSchema = Nothing
                dsSchema.Write(s1)
                Dim schemas As System.Collections.IEnumerator = xs.Schemas(dsSchema.TargetNamespace).GetEnumerator
                Do While schemas.MoveNext
                    schema = CType(schemas.Current, System.Xml.Schema.XmlSchema)
                    s2.SetLength(0)
                    schema.Write(s2)
                    ' Lengths are compared first, then equal-length schemas are compared byte by
                    ' byte. For example, two 700-byte schemas that differ at byte 10 stop with
                    ' s1.Position at 11, not 700, so the next schema is tried. Reaching 700 means
                    ' they match.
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
                ' Both streams are closed however the loop ends, including the early Return.
                If (Not (s1) Is Nothing) Then
                    s1.Close()
                End If
                If (Not (s2) Is Nothing) Then
                    s2.Close()
                End If
            End Try
        End If
        ' Reached when no identical schema was found, or none exists under this namespace.
        xs.Add(dsSchema)
        Return type
    End Function

#Region " Row/Changed Events "

    ''' <summary>
    ''' Handler type for row-change events with clsDbStores.clsDtStoresRowChangeEventArgs; this
    ''' class declares no event that uses it.
    ''' </summary>
    Public Delegate Sub StoresRowChangeEventHandler(ByVal sender As Object, ByVal e As clsDbStores.clsDtStoresRowChangeEventArgs)

#End Region
End Class
