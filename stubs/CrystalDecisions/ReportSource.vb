' Crystal Reports stand-in (stubs/CrystalDecisions): a stand-in for the Crystal Reports runtime, not the
' real product. The caching contract of a report source, with no cache behind it.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Namespace Global.CrystalDecisions.ReportSource

    ''' <summary>A source that can build a report on demand and tells a cache how to keep it.</summary>
    Public Interface ICachedReport
        Property IsCacheable As Boolean
        Property ShareDBLogonInfo As Boolean
        Property CacheTimeOut As TimeSpan
        Function CreateReport() As ReportDocument
        Function GetCustomizedCacheKey(request As RequestContext) As String
    End Interface

    ''' <summary>Cache settings shared by every report source.</summary>
    Public NotInheritable Class CachedReportConstants
        Private Sub New()
        End Sub

        ''' <summary>Default time a cached report is kept: ten minutes (this stand-in's own choice).</summary>
        Public Shared ReadOnly DEFAULT_TIMEOUT As TimeSpan = TimeSpan.FromMinutes(10)
    End Class

End Namespace
