Partial Module Ejemplos

    ''' <summary>Creates a report through its Cached class, as a viewer's cache would, and prints its sections.</summary>
    Public Sub Reportes()
        Dim cache As New Reportes.CachedinfRangoProducto
        Dim informe As CrystalDecisions.CrystalReports.Engine.ReportDocument = cache.CreateReport()
        Console.WriteLine(informe.GetType().Name & ", CacheTimeOut " & cache.CacheTimeOut.ToString())
        For Each seccion As CrystalDecisions.CrystalReports.Engine.Section In informe.ReportDefinition.Sections
            Console.WriteLine("  " & seccion.Name)
        Next
    End Sub

End Module
