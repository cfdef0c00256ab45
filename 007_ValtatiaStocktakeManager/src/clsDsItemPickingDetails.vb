' A typed DataSet holding one table, ItemPickingDetails, of type
' clsDbItemPickingDetails.clsDtItemPickingDetails, with a field that caches a reference to it. The
' public constructor, deserialization, Clone and XML reading all end by adding or locating that
' table and calling InitVars, which reloads the field from the Tables collection. A handler on the
' Tables and Relations collections reruns InitVars whenever a member is removed, so the field does
' not keep pointing at a detached table. GetSchemaSerializable exports the schema, and
' GetTypedDataSetSchema uses it to register that schema in an XmlSchemaSet without adding a
' byte-identical duplicate.
Option Strict Off
Option Explicit On

Imports System
Imports System.Data
Imports System.Runtime.Serialization
Imports System.Xml


Friend Class clsDsItemPickingDetails
    Inherits DataSet

    ''' <summary>
    ''' Cached table reference; InitVars reloads it from Tables("ItemPickingDetails"), so it becomes
    ''' Nothing when no table of that name is present.
    ''' </summary>
    Private dtItemPickingDetails As clsDbItemPickingDetails.clsDtItemPickingDetails

    ''' <summary>
    ''' Backs the overridden SchemaSerializationMode property; InitClass also sets it to
    ''' IncludeSchema.
    ''' </summary>
    Private _schemaSerializationMode As SchemaSerializationMode = SchemaSerializationMode.IncludeSchema

    <System.Diagnostics.DebuggerStepThrough()> _
    Public Sub New()
        MyBase.New()
        ' BeginInit and EndInit bracket the table setup, and the handlers are attached only
        ' afterwards, so adding the table in InitClass does not raise SchemaChanged.
        Me.BeginInit()
        Me.InitClass()
        Dim schemaChangedHandler As System.ComponentModel.CollectionChangeEventHandler = AddressOf Me.SchemaChanged
        AddHandler MyBase.Tables.CollectionChanged, schemaChangedHandler
        AddHandler MyBase.Relations.CollectionChanged, schemaChangedHandler
        Me.EndInit()
    End Sub

    ''' <summary>
    ''' Deserialization constructor. In the binary form the base constructor has already restored
    ''' the tables, so InitVars(False) only reloads the field without calling the table's own
    ''' InitVars.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> _
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context, False)
        If (Me.IsBinarySerialized(info, context) = True) Then
            Me.InitVars(False)
            Dim schemaChangedHandler1 As System.ComponentModel.CollectionChangeEventHandler = AddressOf Me.SchemaChanged
            AddHandler Me.Tables.CollectionChanged, schemaChangedHandler1
            AddHandler Me.Relations.CollectionChanged, schemaChangedHandler1
            Return
        End If
        ' Otherwise the schema travels as an XML string stored under the "XmlSchema" key.
        Dim strSchema As String = CStr(info.GetValue("XmlSchema", GetType(String)))
        ' With IncludeSchema the schema goes into a plain DataSet first, so the typed table can be
        ' built from its ItemPickingDetails table before anything else is added.
        If (Me.DetermineSchemaSerializationMode(info, context) = SchemaSerializationMode.IncludeSchema) Then
            Dim ds As DataSet = New DataSet
            ds.ReadXmlSchema(New XmlTextReader(New System.IO.StringReader(strSchema)))
            If (Not (ds.Tables("ItemPickingDetails")) Is Nothing) Then
                MyBase.Tables.Add(New clsDbItemPickingDetails.clsDtItemPickingDetails(ds.Tables("ItemPickingDetails")))
            End If
            Me.DataSetName = ds.DataSetName
            Me.Prefix = ds.Prefix
            Me.Namespace = ds.Namespace
            Me.Locale = ds.Locale
            Me.CaseSensitive = ds.CaseSensitive
            Me.EnforceConstraints = ds.EnforceConstraints
            ' Merge runs after the typed table is added, so rows and columns go into that
            ' same-named table, while MissingSchemaAction.Add brings over any other tables from
            ' the schema.
            Me.Merge(ds, False, System.Data.MissingSchemaAction.Add)
            Me.InitVars()
        Else
            Me.ReadXmlSchema(New XmlTextReader(New System.IO.StringReader(strSchema)))
        End If
        ' Loads the row data from info into the tables prepared above.
        Me.GetSerializationData(info, context)
        Dim schemaChangedHandler As System.ComponentModel.CollectionChangeEventHandler = AddressOf Me.SchemaChanged
        AddHandler MyBase.Tables.CollectionChanged, schemaChangedHandler
        AddHandler Me.Relations.CollectionChanged, schemaChangedHandler
    End Sub

    ''' <summary>
    ''' Returns the cached field, which is Nothing after a load whose schema had no
    ''' ItemPickingDetails table.
    ''' </summary>
    <System.ComponentModel.Browsable(False), _
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property ItemPickingDetails() As clsDbItemPickingDetails.clsDtItemPickingDetails
        Get
            Return Me.dtItemPickingDetails
        End Get
    End Property

    <System.ComponentModel.BrowsableAttribute(True), _
     System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Visible)> _
    Public Overrides Property SchemaSerializationMode() As SchemaSerializationMode
        Get
            Return Me._schemaSerializationMode
        End Get
        Set(value As SchemaSerializationMode)
            Me._schemaSerializationMode = value
        End Set
    End Property

    ''' <summary>
    ''' Shadows only changes designer serialization to Hidden; it returns the same base collection.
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

    ''' <summary>
    ''' Gives a new instance the same setup as the public constructor, but attaches no SchemaChanged
    ''' handlers.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> _
    Protected Overrides Sub InitializeDerivedDataSet()
        Me.BeginInit()
        Me.InitClass()
        Me.EndInit()
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Public Overrides Function Clone() As DataSet
        ' The cloned instance must rebind its own field to the table in its own collection, and
        ' the mode is copied to it explicitly.
        Dim cln As clsDsItemPickingDetails = CType(MyBase.Clone, clsDsItemPickingDetails)
        cln.InitVars()
        cln.SchemaSerializationMode = Me.SchemaSerializationMode
        Return cln
    End Function

    ''' <summary>
    ''' Returning False here and in ShouldSerializeRelations keeps designer code serialization from
    ''' writing the tables and relations.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> _
    Protected Overrides Function ShouldSerializeTables() As Boolean
        Return False
    End Function

    <System.Diagnostics.DebuggerStepThrough()> _
    Protected Overrides Function ShouldSerializeRelations() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Reset clears the current tables first, so the XML replaces the existing contents rather than
    ''' adding to them; the IncludeSchema branch then follows the same steps as the deserialization
    ''' constructor.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> _
    Protected Overrides Sub ReadXmlSerializable(reader As XmlReader)
        If (Me.DetermineSchemaSerializationMode(reader) = SchemaSerializationMode.IncludeSchema) Then
            Me.Reset()
            Dim ds As DataSet = New DataSet
            ds.ReadXml(reader)
            If (Not (ds.Tables("ItemPickingDetails")) Is Nothing) Then
                MyBase.Tables.Add(New clsDbItemPickingDetails.clsDtItemPickingDetails(ds.Tables("ItemPickingDetails")))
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
            Me.InitVars()
        End If
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Protected Overrides Function GetSchemaSerializable() As System.Xml.Schema.XmlSchema
        ' The schema is written to memory and rewound to position 0, because XmlSchema.Read must
        ' start at the beginning of the stream.
        Dim stream As System.IO.MemoryStream = New System.IO.MemoryStream
        Me.WriteXmlSchema(New XmlTextWriter(stream, Nothing))
        stream.Position = 0
        Return System.Xml.Schema.XmlSchema.Read(New XmlTextReader(stream), Nothing)
    End Function

    <System.Diagnostics.DebuggerStepThrough()> _
    Friend Overloads Sub InitVars()
        Me.InitVars(True)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Friend Overloads Sub InitVars(ByVal initTable As Boolean)
        Me.dtItemPickingDetails = CType(MyBase.Tables("ItemPickingDetails"), clsDbItemPickingDetails.clsDtItemPickingDetails)
        ' With initTable False only the field is reloaded, as in the binary deserialization path.
        If (initTable = True) Then
            If (Not (Me.dtItemPickingDetails) Is Nothing) Then
                Me.dtItemPickingDetails.InitVars()
            End If
        End If
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitClass()
        Me.DataSetName = "ItemPickingDetails"
        Me.Prefix = ""
        Me.Namespace = "http://tempuri.org/ItemPickingDetails.xsd"
        Me.EnforceConstraints = True
        Me.SchemaSerializationMode = SchemaSerializationMode.IncludeSchema
        Me.dtItemPickingDetails = New clsDbItemPickingDetails.clsDtItemPickingDetails
        MyBase.Tables.Add(Me.dtItemPickingDetails)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Function ShouldSerializeItemPickingDetails() As Boolean
        Return False
    End Function

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub SchemaChanged(sender As Object, e As System.ComponentModel.CollectionChangeEventArgs)
        If (e.Action = System.ComponentModel.CollectionChangeAction.Remove) Then
            Me.InitVars()
        End If
    End Sub

    ''' <summary>
    ''' Returns a complex type made of a single xs:any in this DataSet's namespace, and adds this
    ''' schema to xs unless a schema that serializes to identical bytes is already registered under
    ''' the same target namespace.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> _
    Public Shared Function GetTypedDataSetSchema(xs As System.Xml.Schema.XmlSchemaSet) As System.Xml.Schema.XmlSchemaComplexType
        Dim ds As clsDsItemPickingDetails = New clsDsItemPickingDetails
        Dim type As System.Xml.Schema.XmlSchemaComplexType = New System.Xml.Schema.XmlSchemaComplexType
        Dim sequence As System.Xml.Schema.XmlSchemaSequence = New System.Xml.Schema.XmlSchemaSequence
        Dim any As System.Xml.Schema.XmlSchemaAny = New System.Xml.Schema.XmlSchemaAny
        any.Namespace = ds.Namespace
        sequence.Items.Add(any)
        type.Particle = sequence
        Dim dsSchema As System.Xml.Schema.XmlSchema = ds.GetSchemaSerializable
        If xs.Contains(dsSchema.TargetNamespace) Then
            Dim s1 As System.IO.MemoryStream = New System.IO.MemoryStream
            Dim s2 As System.IO.MemoryStream = New System.IO.MemoryStream
            Try
                Dim schema As System.Xml.Schema.XmlSchema = Nothing
                dsSchema.Write(s1)
                Dim schemas As System.Collections.IEnumerator = xs.Schemas(dsSchema.TargetNamespace).GetEnumerator
                Do While schemas.MoveNext
                    schema = CType(schemas.Current, System.Xml.Schema.XmlSchema)
                    s2.SetLength(0)
                    schema.Write(s2)
                    ' The lengths are compared first, then the bytes in step; the loop stops at
                    ' the first differing byte. If s1 reaches its end, both are identical, e.g.
                    ' two equal 500-byte outputs, so the type is returned without adding anything.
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
                ' Both memory streams are closed even when the method returns early from inside
                ' the loop.
                If (Not (s1) Is Nothing) Then
                    s1.Close()
                End If
                If (Not (s2) Is Nothing) Then
                    s2.Close()
                End If
            End Try
        End If
        ' Reached when the namespace was absent or no identical schema was found.
        xs.Add(dsSchema)
        Return type
    End Function

    ''' <summary>
    ''' Handler signature for row-change events, carrying the typed table's row event arguments.
    ''' </summary>
    Public Delegate Sub ItemPickingDetailsRowChangeEventHandler(ByVal sender As Object, ByVal e As clsDbItemPickingDetails.clsDtItemPickingDetailsRowChangeEventArgs)
End Class
