' Makes infRangoProveedor available as a Crystal Reports cached report. The component reports
' itself as cacheable with the default timeout and unshared logon info, and it produces a new
' report document whenever CreateReport is called. The three settings are fixed in their getters,
' so only an override can change them.
Option Strict On
Option Explicit On

<Global.System.Drawing.ToolboxBitmapAttribute(GetType(Global.CrystalDecisions.Shared.ExportOptions), "report.bmp")>  _
Public Class CachedinfRangoProveedor
       Inherits Global.System.ComponentModel.Component
       Implements Global.CrystalDecisions.ReportSource.ICachedReport

       ''' <summary>
       ''' Returns True in every case, and the setter body is empty.
       ''' </summary>
       Public Overridable Property IsCacheable() As Boolean Implements Global.CrystalDecisions.ReportSource.ICachedReport.IsCacheable
           Get
               Return True
           End Get
           Set(ByVal Value As Boolean)
           End Set
       End Property

       Public Overridable Property ShareDBLogonInfo() As Boolean Implements Global.CrystalDecisions.ReportSource.ICachedReport.ShareDBLogonInfo
           Get
               Return False
           End Get
           Set(ByVal Value As Boolean)
           End Set
       End Property

       Public Overridable Property CacheTimeOut() As Global.System.TimeSpan Implements Global.CrystalDecisions.ReportSource.ICachedReport.CacheTimeOut
           Get
               Return Global.CrystalDecisions.ReportSource.CachedReportConstants.DEFAULT_TIMEOUT
           End Get
           Set(ByVal Value As Global.System.TimeSpan)
           End Set
       End Property

       Public Overridable Function CreateReport() As Global.CrystalDecisions.CrystalReports.Engine.ReportDocument Implements Global.CrystalDecisions.ReportSource.ICachedReport.CreateReport
           ' A fresh instance is made per call, and Site is copied so the report is hosted by the
           ' same container as this component.
           Dim rpt As infRangoProveedor = New infRangoProveedor
           rpt.Site = Me.Site
           Return rpt
       End Function

       Public Overridable Function GetCustomizedCacheKey(ByVal request As Global.CrystalDecisions.Shared.RequestContext) As String Implements Global.CrystalDecisions.ReportSource.ICachedReport.GetCustomizedCacheKey
           ' Left as Nothing, so no per-request key is produced and the request parameter goes
           ' unread.
           Dim key As String = Nothing

           Return key
       End Function
   End Class
