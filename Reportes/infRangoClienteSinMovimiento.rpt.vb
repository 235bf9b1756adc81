' Ties the embedded infRangoClienteSinMovimiento.rpt to a typed ReportClass and an ICachedReport
' factory. The report class fixes the resource names the base class loads from. It also indexes
' the layout's five sections. The factory creates a new report per call, carries its Site over,
' and answers the caching questions with constant values.
Imports System.ComponentModel
Imports CrystalDecisions
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
''' <summary>
''' Adds nothing to ReportClass beyond fixed names and five positional section accessors.
''' </summary>
Public Class infRangoClienteSinMovimiento
    Inherits ReportClass
    
    ''' <summary>
    ''' The base constructor does all the setup; loading uses FullResourceName below.
    ''' </summary>
    Public Sub New()
        MyBase.New
    End Sub
    
    Public Overrides Property ResourceName() As String
        Get
            ' The setter is a no-op, so this name cannot be redirected at run time.
            Return "infRangoClienteSinMovimiento.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
    
    Public Overrides Property NewGenerator() As Boolean
        Get
            ' Constant True regardless of assignment.
            Return true
        End Get
        Set
            ' Do nothing
        End Set
    End Property
    
    Public Overrides Property FullResourceName() As String
        Get
            ' Has to stay in step with the embedded resource's folder and file name.
            Return "Reportes.infRangoClienteSinMovimiento.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property Section1() As Section
        Get
            ' Here the names follow index order, Section1 through Section5 at 0 through 4. That is
            ' unlike most other reports here, so this ordering should not be assumed elsewhere.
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
    Public ReadOnly Property Section3() As Section
        Get
            Return Me.ReportDefinition.Sections(2)
        End Get
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property Section4() As Section
        Get
            Return Me.ReportDefinition.Sections(3)
        End Get
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property Section5() As Section
        Get
            ' Index 4 is the last position, so this report expects exactly five sections or more.
            Return Me.ReportDefinition.Sections(4)
        End Get
    End Property
End Class

''' <summary>
''' Factory a report source queries through ICachedReport. Its setters are empty, so the getters
''' alone define behaviour.
''' </summary>
<System.Drawing.ToolboxBitmapAttribute(GetType(ExportOptions), "report.bmp")>  _
Public Class CachedinfRangoClienteSinMovimiento
    Inherits Component
    Implements ICachedReport
    
    <ComponentModel.Browsable(false),  _
     ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>  _
    Public Overridable Overloads Property IsCacheable() As Boolean Implements CrystalDecisions.ReportSource.ICachedReport.IsCacheable
        Get
            ' True permits a caller to cache the reports this factory builds.
            Return true
        End Get
        Set
            
        End Set
    End Property
    
    <ComponentModel.Browsable(false),  _
     ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>  _
    Public Overridable Overloads Property ShareDBLogonInfo() As Boolean Implements CrystalDecisions.ReportSource.ICachedReport.ShareDBLogonInfo
        Get
            ' Always False.
            Return false
        End Get
        Set
            
        End Set
    End Property
    
    <ComponentModel.Browsable(false),  _
     ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>  _
    Public Overridable Overloads Property CacheTimeOut() As TimeSpan Implements CrystalDecisions.ReportSource.ICachedReport.CacheTimeOut
        Get
            ' The library's shared default timeout.
            Return CachedReportConstants.DEFAULT_TIMEOUT
        End Get
        Set
            
        End Set
    End Property
    
    Public Overridable Overloads Function CreateReport() As ReportDocument Implements CrystalDecisions.ReportSource.ICachedReport.CreateReport
        Dim rpt As infRangoClienteSinMovimiento = New infRangoClienteSinMovimiento
        ' Gives the fresh report this component's Site, so both live in one container.
        rpt.Site = Me.Site
        Return rpt
    End Function
    
    Public Overridable Overloads Function GetCustomizedCacheKey(ByVal request As RequestContext) As String Implements CrystalDecisions.ReportSource.ICachedReport.GetCustomizedCacheKey
        Dim key As String = nothing
        ' Returns Nothing, so requests get no customized key.
        Return key
    End Function
End Class
