Imports System.ComponentModel

''' <summary>
''' Same layout as rptInvoice, with identical section indices and parameter order; only the embedded
''' report file differs. Accessors read by position, so reordering sections or parameters in
''' rptInvoice_WGB.rpt changes what each property returns.
''' </summary>
Public Class rptInvoice_WGB
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass
    
    Public Overrides Property ResourceName() As String
        Get
            ' The setter discards assignments, so this name is fixed; it must stay in step with
            ' FullResourceName.
            Return "rptInvoice_WGB.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
    
    Public Overrides Property NewGenerator() As Boolean
        Get
            ' Always True; assignments are ignored.
            Return true
        End Get
        Set
            'Do nothing
        End Set
    End Property
    
    Public Overrides Property FullResourceName() As String
        Get
            ' Namespace plus ResourceName; keep this string in step with both the namespace and
            ' the report file name.
            Return "Valtatia.PCS.Mobile.WebService.rptInvoice_WGB.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
    
    '''<summary>
    '''Gets a reference to the "ReportHeader" section of the report.
    '''</summary>
    <Browsable(false)>  _
    <DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property ReportHeaderSection1() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            ' Section order is 0 report header, 1 page header, 2 and 3 detail, 4 and 5 report
            ' footer, 6 page footer.
            Return Me.ReportDefinition.Sections(0)
        End Get
    End Property
    
    '''<summary>
    '''Gets a reference to the "PageHeader" section of the report.
    '''</summary>
    <Browsable(false)>  _
    <DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property PageHeaderSection1() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Return Me.ReportDefinition.Sections(1)
        End Get
    End Property
    
    '''<summary>
    '''Gets a reference to the "DetailSection1" section of the report.
    '''</summary>
    <Browsable(false)>  _
    <DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property DetailSection1() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Return Me.ReportDefinition.Sections(2)
        End Get
    End Property
    
    '''<summary>
    '''Gets a reference to the "DetailSection3" section of the report.
    '''</summary>
    <Browsable(false)>  _
    <DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property DetailSection3() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Return Me.ReportDefinition.Sections(3)
        End Get
    End Property
    
    '''<summary>
    '''Gets a reference to the "ReportFooter" section of the report.
    '''</summary>
    <Browsable(false)>  _
    <DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property ReportFooterSection1() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Return Me.ReportDefinition.Sections(4)
        End Get
    End Property
    
    '''<summary>
    '''Gets a reference to the "ReportFooterSection2" section of the report.
    '''</summary>
    <Browsable(false)>  _
    <DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property ReportFooterSection2() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Return Me.ReportDefinition.Sections(5)
        End Get
    End Property
    
    '''<summary>
    '''Gets a reference to the "PageFooter" section of the report.
    '''</summary>
    <Browsable(false)>  _
    <DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property PageFooterSection1() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Return Me.ReportDefinition.Sections(6)
        End Get
    End Property
    
    ''' <summary>
    ''' Shadows hides any inherited member of the same name rather than overriding it. Parameters
    ''' sit at 0 tax value, 1 prefix, 2 discount, the same order as rptInvoice, so code filling them
    ''' by index serves both reports.
    ''' </summary>
    <Browsable(false)>  _
    <DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>  _
    Public Shadows ReadOnly Property Parameter_sngTaxValue() As CrystalDecisions.Shared.IParameterField
        Get
            Return Me.DataDefinition.ParameterFields(0)
        End Get
    End Property
    
    <Browsable(false)>  _
    <DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>  _
    Public Shadows ReadOnly Property Parameter_strPrefix() As CrystalDecisions.Shared.IParameterField
        Get
            Return Me.DataDefinition.ParameterFields(1)
        End Get
    End Property
    
    <Browsable(false)>  _
    <DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>  _
    Public Shadows ReadOnly Property Parameter_decDiscount() As CrystalDecisions.Shared.IParameterField
        Get
            Return Me.DataDefinition.ParameterFields(2)
        End Get
    End Property
    
End Class
