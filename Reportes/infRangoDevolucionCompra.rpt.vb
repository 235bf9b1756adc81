' Maps the embedded infRangoDevolucionCompra.rpt onto a typed Crystal Reports class and offers an
' ICachedReport factory for it. The report class gives the base ReportClass a fixed resource name
' to load. Each of its accessors reads ReportDefinition.Sections at a constant index, with names
' that do not match positions. CachedinfRangoDevolucionCompra answers the caching questions with
' constants and builds each report with its own Site passed on.
Imports System.ComponentModel
Imports CrystalDecisions
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
''' <summary>
''' Typed wrapper over the embedded infRangoDevolucionCompra.rpt, with
''' fourteen sections reached by index.
''' </summary>
Public Class infRangoDevolucionCompra
    Inherits ReportClass
    
    ''' <summary>
    ''' Only the base constructor runs; the layout is loaded from the resource named by
    ''' FullResourceName.
    ''' </summary>
    Public Sub New()
        MyBase.New
    End Sub
    
    Public Overrides Property ResourceName() As String
        Get
            ' The empty setter keeps this name fixed at the embedded file.
            Return "infRangoDevolucionCompra.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
    
    Public Overrides Property NewGenerator() As Boolean
        Get
            ' Always True, since the setter discards any value.
            Return true
        End Get
        Set
            ' Do nothing
        End Set
    End Property
    
    Public Overrides Property FullResourceName() As String
        Get
            ' The string must track the manifest name, including the Reportes prefix. Renaming or
            ' moving the .rpt without updating it leaves the base class looking for a resource
            ' that is not there.
            Return "Reportes.infRangoDevolucionCompra.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
    
    ''' <summary>
    ''' The accessors below are hidden from the property grid and skipped by designer serialization.
    ''' They are meant for code that needs a particular section of the loaded layout.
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
            ' Section8 at index 3 and Section10 at index 4 show that numbers skip, so always check
            ' the getter's index.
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
    Public ReadOnly Property Section12() As Section
        Get
            ' Section12 is at index 5, directly before Section3 at index 6.
            Return Me.ReportDefinition.Sections(5)
        End Get
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property Section3() As Section
        Get
            Return Me.ReportDefinition.Sections(6)
        End Get
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property Section14() As Section
        Get
            ' Section14 carries the highest number yet sits at index 7, mid-collection; Section11
            ' and Section13 follow it at 8 and 9.
            Return Me.ReportDefinition.Sections(7)
        End Get
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property Section11() As Section
        Get
            Return Me.ReportDefinition.Sections(8)
        End Get
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property Section13() As Section
        Get
            Return Me.ReportDefinition.Sections(9)
        End Get
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property Section9() As Section
        Get
            ' Section9 at index 10 and Section7 at index 11 continue the out-of-order run.
            Return Me.ReportDefinition.Sections(10)
        End Get
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property Section7() As Section
        Get
            Return Me.ReportDefinition.Sections(11)
        End Get
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property Section4() As Section
        Get
            Return Me.ReportDefinition.Sections(12)
        End Get
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property Section5() As Section
        Get
            ' Index 13 is the fourteenth and final position. Inserting a section in the .rpt would
            ' shift every index after the insertion point, so these getters would need
            ' renumbering.
            Return Me.ReportDefinition.Sections(13)
        End Get
    End Property
End Class

''' <summary>
''' Cache-aware factory for infRangoDevolucionCompra. Every setter is empty, so the returned values
''' are the whole policy.
''' </summary>
<System.Drawing.ToolboxBitmapAttribute(GetType(ExportOptions), "report.bmp")>  _
Public Class CachedinfRangoDevolucionCompra
    Inherits Component
    Implements ICachedReport
    
    <ComponentModel.Browsable(false),  _
     ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>  _
    Public Overridable Overloads Property IsCacheable() As Boolean Implements CrystalDecisions.ReportSource.ICachedReport.IsCacheable
        Get
            ' True, so a report source may keep built reports for reuse.
            Return true
        End Get
        Set
            
        End Set
    End Property
    
    <ComponentModel.Browsable(false),  _
     ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>  _
    Public Overridable Overloads Property ShareDBLogonInfo() As Boolean Implements CrystalDecisions.ReportSource.ICachedReport.ShareDBLogonInfo
        Get
            ' Fixed at False; no logon sharing is flagged.
            Return false
        End Get
        Set
            
        End Set
    End Property
    
    <ComponentModel.Browsable(false),  _
     ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>  _
    Public Overridable Overloads Property CacheTimeOut() As TimeSpan Implements CrystalDecisions.ReportSource.ICachedReport.CacheTimeOut
        Get
            ' Defers to the shared default timeout from CachedReportConstants.
            Return CachedReportConstants.DEFAULT_TIMEOUT
        End Get
        Set
            
        End Set
    End Property
    
    Public Overridable Overloads Function CreateReport() As ReportDocument Implements CrystalDecisions.ReportSource.ICachedReport.CreateReport
        Dim rpt As infRangoDevolucionCompra = New infRangoDevolucionCompra
        ' Passing the Site on places the new report in the same container as this component.
        rpt.Site = Me.Site
        Return rpt
    End Function
    
    Public Overridable Overloads Function GetCustomizedCacheKey(ByVal request As RequestContext) As String Implements CrystalDecisions.ReportSource.ICachedReport.GetCustomizedCacheKey
        Dim key As String = nothing
        ' No customized key is produced; every request gets Nothing.
        Return key
    End Function
End Class
