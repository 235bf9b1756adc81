' Crystal Reports stand-in (stubs/CrystalDecisions): a stand-in for the Crystal Reports runtime, not the
' real product. Types the report classes only name: they hold nothing.

Namespace Global.CrystalDecisions.[Shared]

    ''' <summary>Export settings of a report; the report classes only name this type (toolbox bitmap lookup).</summary>
    Public Class ExportOptions
    End Class

    ''' <summary>The request a cached report is asked for; the report sources never read it.</summary>
    Public Class RequestContext
    End Class

End Namespace
