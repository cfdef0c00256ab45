' Wraps the invoice report as a cacheable Crystal Reports component. Its fixed property answers
' tell the report cache how to treat it, and CreateReport builds a fresh report instance when the
' cache asks for one.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Imports System
Imports System.ComponentModel
Imports System.Drawing

<ToolboxBitmap(GetType(ExportOptions), "report.bmp")> _
Public Class CachedrptInvoice
    Inherits Component
    Implements ICachedReport
    
    ''' <summary>
    ''' Every setter in this class discards its value, so these getters always give the same answer
    ''' whatever is assigned.
    ''' </summary>
    Public Overridable Property IsCacheable() As Boolean Implements ICachedReport.IsCacheable
        Get
            Return True
        End Get
        Set
        End Set
    End Property
    
    Public Overridable Property ShareDBLogonInfo() As Boolean Implements ICachedReport.ShareDBLogonInfo
        Get
            Return False
        End Get
        Set
        End Set
    End Property
    
    Public Overridable Property CacheTimeOut() As TimeSpan Implements ICachedReport.CacheTimeOut
        Get
            Return CachedReportConstants.DEFAULT_TIMEOUT
        End Get
        Set
        End Set
    End Property
    
    Public Overridable Function CreateReport() As ReportDocument Implements ICachedReport.CreateReport
        ' Each call yields a new rptInvoice, and this component's Site is handed on to it.
        Dim rptDoc As rptInvoice = New rptInvoice()
        rptDoc.Site = Me.Site
        Return rptDoc
    End Function
    
    ''' <summary>
    ''' Nothing is returned for every request, so no request-specific cache key is supplied.
    ''' </summary>
    Public Overridable Function GetCustomizedCacheKey(ByVal request As RequestContext) As String Implements ICachedReport.GetCustomizedCacheKey
        Return Nothing
    End Function
End Class
