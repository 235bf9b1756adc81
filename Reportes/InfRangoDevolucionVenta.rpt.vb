' Binds InfRangoDevolucionVenta.rpt, embedded under the Reportes prefix, to a typed ReportClass
' subclass and pairs it with an ICachedReport factory. The report class supplies only fixed
' resource names and twelve accessors into ReportDefinition.Sections. The base class does the
' loading. The factory hands each request a new InfRangoDevolucionVenta sited in its own
' container, with fixed answers for cacheability, logon sharing and timeout.
Imports System.ComponentModel
Imports CrystalDecisions
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Public Class InfRangoDevolucionVenta
    Inherits ReportClass
    
    ''' <summary>
    ''' No setup beyond the base constructor; the resource name properties below drive what gets
    ''' loaded.
    ''' </summary>
    Public Sub New()
        MyBase.New
    End Sub
    
    Public Overrides Property ResourceName() As String
        Get
            ' Read-only in practice, because the setter ignores the value it receives.
            Return "InfRangoDevolucionVenta.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
    
    Public Overrides Property NewGenerator() As Boolean
        Get
            ' Always reports True, whatever a caller assigns.
            Return true
        End Get
        Set
            ' Do nothing
        End Set
    End Property
    
    Public Overrides Property FullResourceName() As String
        Get
            ' Must equal the manifest resource name of the embedded .rpt, so it changes whenever
            ' the file's folder or name does.
            Return "Reportes.InfRangoDevolucionVenta.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
    
    ''' <summary>
    ''' The accessors from here on are positional: each one indexes ReportDefinition.Sections
    ''' directly, and none of them is shown in or serialized by the designer.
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
            Return Me.ReportDefinition.Sections(2)
        End Get
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property Section8() As Section
        Get
            ' Numbering jumps here, with Section8 at index 3 and Section10 at index 4, so a
            ' section's number tells nothing about its place.
            Return Me.ReportDefinition.Sections(3)
        End Get
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property Section10() As Section
        Get
            Return Me.ReportDefinition.Sections(4)
        End Get
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property Section3() As Section
        Get
            ' Section3 is the sixth section, at index 5, after Section8 and Section10.
            Return Me.ReportDefinition.Sections(5)
        End Get
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property Section11() As Section
        Get
            Return Me.ReportDefinition.Sections(6)
        End Get
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property Section13() As Section
        Get
            ' Section13 at index 7 comes before Section9 at index 8 and Section7 at index 9, so
            ' the numbers run out of order in this stretch.
            Return Me.ReportDefinition.Sections(7)
        End Get
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property Section9() As Section
        Get
            Return Me.ReportDefinition.Sections(8)
        End Get
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property Section7() As Section
        Get
            Return Me.ReportDefinition.Sections(9)
        End Get
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property Section4() As Section
        Get
            Return Me.ReportDefinition.Sections(10)
        End Get
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property Section5() As Section
        Get
            ' Index 11 is the twelfth and last section reached; adding or removing sections in the
            ' .rpt shifts what every later index returns.
            Return Me.ReportDefinition.Sections(11)
        End Get
    End Property
End Class

''' <summary>
''' Factory component for InfRangoDevolucionVenta. Every property setter is empty, so callers can
''' read the caching settings but cannot change them.
''' </summary>
<System.Drawing.ToolboxBitmapAttribute(GetType(ExportOptions), "report.bmp")>  _
Public Class CachedInfRangoDevolucionVenta
    Inherits Component
    Implements ICachedReport
    
    <ComponentModel.Browsable(false),  _
     ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>  _
    Public Overridable Overloads Property IsCacheable() As Boolean Implements CrystalDecisions.ReportSource.ICachedReport.IsCacheable
        Get
            ' True lets a report source keep reports built by CreateReport.
            Return true
        End Get
        Set
            
        End Set
    End Property
    
    <ComponentModel.Browsable(false),  _
     ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>  _
    Public Overridable Overloads Property ShareDBLogonInfo() As Boolean Implements CrystalDecisions.ReportSource.ICachedReport.ShareDBLogonInfo
        Get
            ' Returns False whatever is assigned.
            Return false
        End Get
        Set
            
        End Set
    End Property
    
    <ComponentModel.Browsable(false),  _
     ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>  _
    Public Overridable Overloads Property CacheTimeOut() As TimeSpan Implements CrystalDecisions.ReportSource.ICachedReport.CacheTimeOut
        Get
            ' Falls back to the shared default in CachedReportConstants.
            Return CachedReportConstants.DEFAULT_TIMEOUT
        End Get
        Set
            
        End Set
    End Property
    
    Public Overridable Overloads Function CreateReport() As ReportDocument Implements CrystalDecisions.ReportSource.ICachedReport.CreateReport
        Dim rpt As InfRangoDevolucionVenta = New InfRangoDevolucionVenta
        ' Each call builds a separate instance. Passing on Site ties it to the factory's
        ' container.
        rpt.Site = Me.Site
        Return rpt
    End Function
    
    Public Overridable Overloads Function GetCustomizedCacheKey(ByVal request As RequestContext) As String Implements CrystalDecisions.ReportSource.ICachedReport.GetCustomizedCacheKey
        Dim key As String = nothing
        ' Nothing is returned for every request, so no per-request key is offered.
        Return key
    End Function
End Class
