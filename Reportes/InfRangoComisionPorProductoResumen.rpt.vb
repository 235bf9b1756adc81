' Wraps the embedded InfRangoComisionPorProductoResumen.rpt as a typed Crystal Reports document
' and supplies a factory that can cache it. InfRangoComisionPorProductoResumen tells the base
' ReportClass which manifest resource to load. It also exposes the loaded layout's seven sections
' by position. CachedInfRangoComisionPorProductoResumen implements ICachedReport, so a report
' source can ask it whether to cache, for how long, and for a fresh report built through
' CreateReport.
Imports System.ComponentModel
Imports CrystalDecisions
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Public Class InfRangoComisionPorProductoResumen
    Inherits ReportClass
    
    ''' <summary>
    ''' Only defers to ReportClass; the layout comes from the resource named below, not from
    ''' anything built here.
    ''' </summary>
    Public Sub New()
        MyBase.New
    End Sub
    
    Public Overrides Property ResourceName() As String
        Get
            ' The setter discards assignments, so the short name always stays the embedded file
            ' name.
            Return "InfRangoComisionPorProductoResumen.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
    
    Public Overrides Property NewGenerator() As Boolean
        Get
            ' Fixed at True; the empty setter makes assignments have no effect.
            Return true
        End Get
        Set
            ' Do nothing
        End Set
    End Property
    
    Public Overrides Property FullResourceName() As String
        Get
            ' The Reportes prefix must match the manifest name the .rpt is embedded under, so
            ' moving or renaming the file means changing this string too.
            Return "Reportes.InfRangoComisionPorProductoResumen.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
    
    ''' <summary>
    ''' These accessors are hidden from the property grid and left out of designer-generated code.
    ''' Each one returns ReportDefinition.Sections at a fixed position.
    ''' </summary>
    <Browsable(false),  _
     DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property Section1() As Section
        Get
            Return Me.ReportDefinition.Sections(0)
        End Get
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property Section2() As Section
        Get
            Return Me.ReportDefinition.Sections(1)
        End Get
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property Section6() As Section
        Get
            ' Names do not follow position: Section6 sits at index 2 and Section3 at index 3, so
            ' go by the index in each getter rather than the number in the name.
            Return Me.ReportDefinition.Sections(2)
        End Get
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property Section3() As Section
        Get
            Return Me.ReportDefinition.Sections(3)
        End Get
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property Section7() As Section
        Get
            Return Me.ReportDefinition.Sections(4)
        End Get
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property Section4() As Section
        Get
            Return Me.ReportDefinition.Sections(5)
        End Get
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property Section5() As Section
        Get
            ' Index 6 is the seventh and last position used; if the layout loses sections, this is
            ' the first accessor whose index falls outside the collection.
            Return Me.ReportDefinition.Sections(6)
        End Get
    End Property
End Class

''' <summary>
''' A report source consults this factory through ICachedReport; every setter discards its value, so
''' the caching policy is fixed in the getters.
''' </summary>
<System.Drawing.ToolboxBitmapAttribute(GetType(ExportOptions), "report.bmp")>  _
Public Class CachedInfRangoComisionPorProductoResumen
    Inherits Component
    Implements ICachedReport
    
    <ComponentModel.Browsable(false),  _
     ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>  _
    Public Overridable Overloads Property IsCacheable() As Boolean Implements CrystalDecisions.ReportSource.ICachedReport.IsCacheable
        Get
            ' Returns True, so a caller honouring ICachedReport may keep and reuse built reports.
            Return true
        End Get
        Set
            
        End Set
    End Property
    
    <ComponentModel.Browsable(false),  _
     ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>  _
    Public Overridable Overloads Property ShareDBLogonInfo() As Boolean Implements CrystalDecisions.ReportSource.ICachedReport.ShareDBLogonInfo
        Get
            Return false
        End Get
        Set
            
        End Set
    End Property
    
    <ComponentModel.Browsable(false),  _
     ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>  _
    Public Overridable Overloads Property CacheTimeOut() As TimeSpan Implements CrystalDecisions.ReportSource.ICachedReport.CacheTimeOut
        Get
            ' Uses the library's default span rather than a report-specific one.
            Return CachedReportConstants.DEFAULT_TIMEOUT
        End Get
        Set
            
        End Set
    End Property
    
    Public Overridable Overloads Function CreateReport() As ReportDocument Implements CrystalDecisions.ReportSource.ICachedReport.CreateReport
        Dim rpt As InfRangoComisionPorProductoResumen = New InfRangoComisionPorProductoResumen
        ' Copies this component's Site, so the new report sits in the same container as the
        ' factory that made it.
        rpt.Site = Me.Site
        Return rpt
    End Function
    
    Public Overridable Overloads Function GetCustomizedCacheKey(ByVal request As RequestContext) As String Implements CrystalDecisions.ReportSource.ICachedReport.GetCustomizedCacheKey
        Dim key As String = nothing
        ' Returning Nothing supplies no request-specific key.
        Return key
    End Function
End Class
