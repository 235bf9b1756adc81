''' <summary>
''' Hands the infVentasIVAMensual report to the Crystal Reports caching layer through ICachedReport.
''' Its properties are constants the cache reads to decide caching, key, logon sharing and timeout.
''' Whenever a report object is required, CreateReport builds a new one, so any behaviour change
''' belongs in these getters.
''' </summary>
<System.Drawing.ToolboxBitmap(GetType(CrystalDecisions.Shared.ExportOptions), "report.bmp")> _
Public Class CachedinfVentasIVAMensual
    Inherits System.ComponentModel.Component
    Implements CrystalDecisions.ReportSource.ICachedReport

    Public Overridable Function GetCustomizedCacheKey(ByVal request As CrystalDecisions.Shared.RequestContext) As String Implements CrystalDecisions.ReportSource.ICachedReport.GetCustomizedCacheKey

        ' Nothing is returned as the key, whatever the request holds. The caching layer therefore
        ' falls back on its own key instead of one built here.
        Dim key As String = Nothing

        Return key
    End Function

    Public Overridable Property IsCacheable() As Boolean Implements CrystalDecisions.ReportSource.ICachedReport.IsCacheable
        Get
            Return True
        End Get
        Set(ByVal isCacheable As Boolean)
            '  do nothing... always CACHEABLE
        End Set
    End Property

    Public Overridable Property ShareDBLogonInfo() As Boolean Implements CrystalDecisions.ReportSource.ICachedReport.ShareDBLogonInfo
        Get
            Return False
        End Get
        Set(ByVal share As Boolean)
            ' do nothing... never shared
        End Set
    End Property

    Public Overridable Property CacheTimeOut() As TimeSpan Implements CrystalDecisions.ReportSource.ICachedReport.CacheTimeOut
        Get
            Return CrystalDecisions.ReportSource.CachedReportConstants.DEFAULT_TIMEOUT
        End Get
        Set(ByVal cacheTimeOut As TimeSpan)
            ' do nothing
        End Set
    End Property

    Public Overridable Function CreateReport() As CrystalDecisions.CrystalReports.Engine.ReportDocument Implements CrystalDecisions.ReportSource.ICachedReport.CreateReport
        Dim rpt As infVentasIVAMensual = New infVentasIVAMensual

        ' The new report inherits this component's Site, which is Nothing if this component was
        ' never sited.
        rpt.Site = Me.Site

        Return rpt
    End Function

End Class
