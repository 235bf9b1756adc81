' Tests of Reportes over the Crystal Reports stand-in (stubs/CrystalDecisions): each typed report
' opens its placeholder layout embedded in Reportes and each Cached class builds its report.
Imports System.ComponentModel
Imports System.Reflection
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared

Public Class ReportesPruebas

    ''' <summary>
    ''' The Reportes assembly is found through one of its known types.
    ''' </summary>
    Private Shared ReadOnly Ensamblado As Assembly = GetType(Reportes.CachedinfRangoProducto).Assembly

    ''' <summary>
    ''' Each match becomes a one-item argument array holding the type's full name, the row shape
    ''' MemberData feeds to a Theory. Sorting by name keeps the cases in a stable order.
    ''' </summary>
    Private Shared Function Clases(base As Type) As IEnumerable(Of Object())
        Return Ensamblado.GetTypes().
            Where(Function(t) t.IsClass AndAlso Not t.IsAbstract AndAlso base.IsAssignableFrom(t)).
            OrderBy(Function(t) t.Name).
            Select(Function(t) New Object() {t.FullName})
    End Function

    Public Shared Function Informes() As IEnumerable(Of Object())
        Return Clases(GetType(ReportClass))
    End Function

    Public Shared Function InformesEnCache() As IEnumerable(Of Object())
        Return Clases(GetType(ICachedReport))
    End Function

    <Fact>
    Public Sub Hay19InformesY19ClasesCached()
        ' Both counts are fixed, so adding or removing a report or Cached class needs this number
        ' changed.
        Assert.Equal(19, Informes().Count())
        Assert.Equal(19, InformesEnCache().Count())
    End Sub

    <Theory>
    <MemberData(NameOf(Informes))>
    Public Sub CadaSeccionNLlegaALaSeccionDeEseNombre(clase As String)
        Dim informe = DirectCast(Activator.CreateInstance(Ensamblado.GetType(clase, True)), ReportClass)
        ' FullResourceName must be the ResourceName with the "Reportes." namespace in front.
        Assert.Equal("Reportes." & informe.ResourceName, informe.FullResourceName)

        ' Every Section-typed property must be named SectionN and return the section of that name.
        ' The property count must equal the definition's section count.
        Dim propiedades = informe.GetType().GetProperties().Where(Function(p) p.PropertyType Is GetType(Section)).ToList()
        Assert.NotEmpty(propiedades)
        Assert.Equal(propiedades.Count, informe.ReportDefinition.Sections.Count)
        For Each p In propiedades
            Assert.Matches("^Section\d+$", p.Name)
            Assert.Equal(p.Name, DirectCast(p.GetValue(informe), Section).Name)
        Next
    End Sub

    <Theory>
    <MemberData(NameOf(InformesEnCache))>
    Public Sub CadaCachedCreaSuInformeEnSuSitioConAjustesFijos(clase As String)
        Dim tipo = Ensamblado.GetType(clase, True)
        Dim cache = DirectCast(Activator.CreateInstance(tipo), ICachedReport)
        Using contenedor As New Container()
            ' Adding the Cached object to a Container gives it a Site, and CreateReport must pass
            ' that Site on to the report it builds.
            contenedor.Add(DirectCast(cache, IComponent))
            Dim sitio = DirectCast(cache, IComponent).Site
            Assert.NotNull(sitio)

            Dim informe = cache.CreateReport()
            Assert.Equal("Cached" & informe.GetType().Name, tipo.Name)
            Assert.Same(sitio, informe.Site)
            Assert.NotEmpty(informe.ReportDefinition.Sections)
            ' CreateReport builds a new report on each call rather than handing back a kept one.
            Assert.NotSame(informe, cache.CreateReport())

            ' The setters ignore what is assigned.
            cache.IsCacheable = False
            cache.ShareDBLogonInfo = True
            cache.CacheTimeOut = TimeSpan.FromSeconds(1)
            Assert.True(cache.IsCacheable)
            Assert.False(cache.ShareDBLogonInfo)
            Assert.Equal(CachedReportConstants.DEFAULT_TIMEOUT, cache.CacheTimeOut)
            ' The custom cache key is Nothing for any request context, including Nothing itself.
            Assert.Null(cache.GetCustomizedCacheKey(New RequestContext()))
            Assert.Null(cache.GetCustomizedCacheKey(Nothing))
        End Using
    End Sub

End Class
