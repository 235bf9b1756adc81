' Exposes the embedded infRangoCliente.rpt as a typed Crystal Reports class and provides a
' matching ICachedReport factory. infRangoCliente names its resource so the base ReportClass can
' load the layout. It then hands out that layout's eight sections by position.
' CachedinfRangoCliente builds a new infRangoCliente on demand, passing on its Site, and fixes the
' caching answers in its getters.
Imports System.ComponentModel
Imports CrystalDecisions
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Public Class infRangoCliente
    Inherits ReportClass
    
    ''' <summary>
    ''' Leaves all loading to ReportClass; this class contributes only the names and accessors
    ''' below.
    ''' </summary>
    Public Sub New()
        MyBase.New
    End Sub
    
    Public Overrides Property ResourceName() As String
        Get
            ' Assignments are dropped by the empty setter.
            Return "infRangoCliente.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
    
    Public Overrides Property NewGenerator() As Boolean
        Get
            ' Stays True even after a caller assigns False.
            Return true
        End Get
        Set
            ' Do nothing
        End Set
    End Property
    
    Public Overrides Property FullResourceName() As String
        Get
            ' The Reportes prefix has to match where the .rpt is embedded for the base class to
            ' find it.
            Return "Reportes.infRangoCliente.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
    
    ''' <summary>
    ''' Every section accessor is hidden from the designer and returns ReportDefinition.Sections at
    ''' a fixed position.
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
    Public ReadOnly Property Section9() As Section
        Get
            ' Section9 is at index 2, ahead of Section6 and Section3, so names give no ordering.
            Return Me.ReportDefinition.Sections(2)
        End Get
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property Section6() As Section
        Get
            Return Me.ReportDefinition.Sections(3)
        End Get
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property Section3() As Section
        Get
            ' Section3 sits at index 4, the fifth position.
            Return Me.ReportDefinition.Sections(4)
        End Get
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property Section7() As Section
        Get
            Return Me.ReportDefinition.Sections(5)
        End Get
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property Section4() As Section
        Get
            Return Me.ReportDefinition.Sections(6)
        End Get
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property Section5() As Section
        Get
            ' Index 7 is the eighth and last section; a layout with fewer sections leaves this
            ' index out of range.
            Return Me.ReportDefinition.Sections(7)
        End Get
    End Property
End Class

''' <summary>
''' ICachedReport factory whose property setters do nothing, so callers can read its policy but not
''' override it.
''' </summary>
<System.Drawing.ToolboxBitmapAttribute(GetType(ExportOptions), "report.bmp")>  _
Public Class CachedinfRangoCliente
    Inherits Component
    Implements ICachedReport
    
    <ComponentModel.Browsable(false),  _
     ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>  _
    Public Overridable Overloads Property IsCacheable() As Boolean Implements CrystalDecisions.ReportSource.ICachedReport.IsCacheable
        Get
            ' Reports that built reports may be cached.
            Return true
        End Get
        Set
            
        End Set
    End Property
    
    <ComponentModel.Browsable(false),  _
     ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>  _
    Public Overridable Overloads Property ShareDBLogonInfo() As Boolean Implements CrystalDecisions.ReportSource.ICachedReport.ShareDBLogonInfo
        Get
            ' Fixed at False.
            Return false
        End Get
        Set
            
        End Set
    End Property
    
    <ComponentModel.Browsable(false),  _
     ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>  _
    Public Overridable Overloads Property CacheTimeOut() As TimeSpan Implements CrystalDecisions.ReportSource.ICachedReport.CacheTimeOut
        Get
            ' Takes the library default rather than a custom span.
            Return CachedReportConstants.DEFAULT_TIMEOUT
        End Get
        Set
            
        End Set
    End Property
    
    Public Overridable Overloads Function CreateReport() As ReportDocument Implements CrystalDecisions.ReportSource.ICachedReport.CreateReport
        Dim rpt As infRangoCliente = New infRangoCliente
        ' The new report shares the factory's Site, so it joins the same container.
        rpt.Site = Me.Site
        Return rpt
    End Function
    
    Public Overridable Overloads Function GetCustomizedCacheKey(ByVal request As RequestContext) As String Implements CrystalDecisions.ReportSource.ICachedReport.GetCustomizedCacheKey
        Dim key As String = nothing
        ' Nothing means the request contributes no custom cache key.
        Return key
    End Function
End Class
