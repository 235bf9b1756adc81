' Tests of TalnoTec.Informes, InformesCompras.cs, InformesRankingVentas.cs, InformesResumenComprasIVAYEnvases.cs,
' InformesDevolucionEnvaseClientesYOrdenProduccion.cs, InformesOrdenEIngresoProduccion.cs, InformesProduccionPolloYVentasIVADiario.cs,
' InformesVentasIVAMensualYGastosImportacion.cs, InformesIngresoProduccionMensual.cs, InformesComisionPorProducto.cs and
' InformesDevolucionCompras.cs (issue 13): each report run as the front end
' would, with condiciones built as it builds them (" AND alias.COLUMNA ... 'dd/mm/yyyy'"), on Informes2Datos.
Public Class Informes2Pruebas
    Implements IClassFixture(Of Servidor)

    ''' <summary>
    ''' A condition in the shape the front end builds, shared by the ranking, hour, sales VAT and
    ''' container reports that filter V.FECHAVENTA.
    ''' </summary>
    Private Const MarzoAbril As String = " AND V.FECHAVENTA BETWEEN '01/03/2024' AND '30/04/2024'"

    ''' <summary>
    ''' Loads Informes2Datos before every test, since xUnit makes a new instance per test; nothing
    ''' of the fixture is kept.
    ''' </summary>
    Public Sub New(s As Servidor)
        Informes2Datos.Cargar(s)
    End Sub

    ''' <summary>
    ''' A fresh report object per call, for company 1; tests on company 2 build theirs inline with
    ''' the same two properties.
    ''' </summary>
    Private Shared Function Nuevo() As TalnoTec.Informes
        Return New TalnoTec.Informes With {.empCodigo = 1, .empDescripcion = "TALNOTEC SA"}
    End Function

    <Fact>
    Public Sub RankingPorCantidadYPorImporteEnDolares()
        Dim ds = Nuevo().infRankingVentaCantidad("1", "1", "1", "1", "1", "1", "1", "1", "P001", "P006", "01/03/2024", "30/04/2024",
            2, "DOLARES", 2, 5000D, 10, "DESC", "", "", "", "", "", "", "", "", "", MarzoAbril)
        ' 66 = 60 x 1.1 for CAMISA and 10.5 = 10 x 1.05 for PANTALON.
        Assert.Equal({"CAMISA|UNIDAD|3|60|66|0", "PANTALON|UNIDAD|1|10|10.5|0"},
                     Filas(ds, "Detalle", "Campo1", "Campo2", "Numero1", "Numero2", "Numero3", "Numero4"))
        ' Campo18 is built from the count and the direction, and Numero1 totals the quantities: 3
        ' + 1 = 4.
        Assert.Equal({"TALNOTEC SA|DOLARES|Los 10 más vendidos|4"}, Filas(ds, "Cabecera", "Campo1", "Campo17", "Campo18", "Numero1"))

        ds = Nuevo().infRankingVentaImporte("1", "1", "1", "1", "1", "1", "1", "1", "P001", "P006", "01/03/2024", "30/04/2024",
            2, "DOLARES", 2, 5000D, 1, "ASC", "", "", "", "", "", "", "", "", "", MarzoAbril)
        ' With count 1 and "ASC", only the least sold product remains.
        Assert.Equal({"PANTALON|1|10|10.5"}, Filas(ds, "Detalle", "Campo1", "Numero1", "Numero2", "Numero3"))
        ' Here the header total is the amount 10.5, not a quantity.
        Assert.Equal({"Los 1 menos vendidos|10.5"}, Filas(ds, "Cabecera", "Campo18", "Numero1"))
    End Sub

    <Fact>
    Public Sub MejorHoraDeVenta()
        Dim ds = Nuevo().infRankingMejorHoraVenta("1", "1", "1", "1", "1", "1", "1", "1", "P001", "P006", "01/03/2024", "30/04/2024",
            1, "GUARANIES", 0, 1D, "", "", "", "", "", "", "", "", "", MarzoAbril)
        ' Take(2) checks only the first two hour bands.
        Assert.Equal({"De 9 a 10|272500", "De 15 a 16|110000"}, Filas(ds, "Detalle", "Campo1", "Numero1").Take(2))
        ' 272500 + 110000 = 382500, the header total; Campo15 and Campo16 echo the date range.
        Assert.Equal({"01/03/2024|30/04/2024|382500"}, Filas(ds, "Cabecera", "Campo15", "Campo16", "Numero1"))
    End Sub

    <Fact>
    Public Sub LibroIvaVentasDiarioPorVendedorYMensualPorCuentaEnDolares()
        Dim ds = Nuevo().infResumenVentasIVADiario("1", "1", "C1", "C4", "01/03/2024", "30/04/2024", "GS", "USD", 1, "GS", "GUARANIES",
            1D, 0, MarzoAbril, "FC", "FCR", 0, 1, "", "", "P001", "P006", 0)
        ' The 5 percent amounts sit in Numero2 to Numero4 and the 10 percent ones in Numero5 to
        ' Numero7: 52500 = 50000 + 2500 and 220000 = 200000 + 20000.
        Assert.Equal({"05/03/2024|CONTADO|1|JUAN PEREZ|P001|0|0|0|0|220000|200000|20000",
                      "05/03/2024|CONTADO|1|JUAN PEREZ|P002|0|52500|50000|2500|0|0|0",
                      "10/04/2024|CREDITO|1|JUAN PEREZ|P001|0|0|0|0|110000|100000|10000"},
                     Filas(ds, "Detalle", "Campo1", "Campo2", "Campo3", "Campo4", "Campo5",
                           "Numero1", "Numero2", "Numero3", "Numero4", "Numero5", "Numero6", "Numero7"))
        Assert.Equal({"TODOS|Vendedor|GUARANIES|1"}, Filas(ds, "Cabecera", "Campo14", "Campo20", "Campo12", "Numero1"))

        ' The monthly book holds the same lines (the client of the dollar sale has no zone), by account, in dollars
        ds = Nuevo().infResumenVentasIVAMensual("1", "1", "C1", "C4", "01/03/2024", "30/04/2024", "GS", "USD", 2, "USD", "DOLARES",
            5000D, 2, MarzoAbril, "FC", "FCR", 2, 0, "", "", "P001", "P006", 1)
        ' In dollars at 5000: 220000 / 5000 = 44, 200000 / 5000 = 40, 20000 / 5000 = 4, and for
        ' April 110000 / 5000 = 22; the product without an account goes under "0" with "SIN CUENTA
        ' - " before its description.
        Assert.Equal({"marzo|0|SIN CUENTA - PANTALON|0|10.5|10|0.5|0|0|0",
                      "marzo|4.1.1|VENTAS|0|0|0|0|44|40|4",
                      "abril|4.1.1|VENTAS|0|0|0|0|22|20|2"},
                     Filas(ds, "Detalle", "Campo1", "Campo3", "Campo4",
                           "Numero1", "Numero2", "Numero3", "Numero4", "Numero5", "Numero6", "Numero7"))
        Assert.Equal({"CRÉDITO|Cuenta Contable"}, Filas(ds, "Cabecera", "Campo14", "Campo20"))
    End Sub

    <Fact>
    Public Sub LibroIvaVentasMensualConUnImporteQueNoSeDivideExacto()
        ' Sale 7: 20 USD at 7000 = 140000 Gs at 10%, taxed 140000 / 1.1 = 127272.7..., VAT 12727.2...
        Dim informes As New TalnoTec.Informes With {.empCodigo = 2, .empDescripcion = "OTRA EMPRESA"}
        Dim ds = informes.infResumenVentasIVAMensual("1", "1", "C3", "C3", "01/06/2024", "30/06/2024", "GS", "USD", 1, "GS", "GUARANIES",
            1D, 0, " AND V.FECHAVENTA BETWEEN '01/06/2024' AND '30/06/2024'", "FC", "FCR", 1, 0, "", "", "P001", "P006", 1)
        ' Each part is rounded to whole guaraníes, 127272.7 to 127273 and 12727.2 to 12727, and
        ' the two still add up to 140000.
        Assert.Equal({"junio|4.1.1|VENTAS|140000|127273|12727"},
                     Filas(ds, "Detalle", "Campo1", "Campo3", "Campo4", "Numero5", "Numero6", "Numero7"))
    End Sub

    <Fact>
    Public Sub LibroIvaVentasConUnClienteExentoLlevaSusLineasAExentas()
        ' Sale 8 of company 2: the exempt client's items at 10% and 5% are exempt amounts, not lost
        Dim informes As New TalnoTec.Informes With {.empCodigo = 2, .empDescripcion = "OTRA EMPRESA"}
        Const Julio As String = " AND V.FECHAVENTA BETWEEN '01/07/2024' AND '31/07/2024'"
        Dim ds = informes.infResumenVentasIVADiario("1", "1", "C5", "C5", "01/07/2024", "31/07/2024", "GS", "GS", 1, "GS", "GUARANIES",
            1D, 0, Julio, "FCR", "FCR", 2, 0, "", "", "P001", "P006", 2)
        Dim columnas = {"Numero1", "Numero2", "Numero3", "Numero4", "Numero5", "Numero6", "Numero7"}
        ' Numero1 carries the full line amounts, 110000 and 52500, while Numero2 to Numero7 are 0.
        Assert.Equal({"10/07/2024|C5|P001|110000|0|0|0|0|0|0", "10/07/2024|C5|P002|52500|0|0|0|0|0|0"},
                     Filas(ds, "Detalle", {"Campo1", "Campo3", "Campo5"}.Concat(columnas).ToArray()))
        ds = informes.infResumenVentasIVAMensual("1", "1", "C5", "C5", "01/07/2024", "31/07/2024", "GS", "GS", 1, "GS", "GUARANIES",
            1D, 0, Julio, "FCR", "FCR", 2, 0, "", "", "P001", "P006", 1)
        ' The monthly book groups the same two lines by account: "0" for P002's 52500 and 4.1.1
        ' for P001's 110000.
        Assert.Equal({"julio|0|52500|0|0|0|0|0|0", "julio|4.1.1|110000|0|0|0|0|0|0"},
                     Filas(ds, "Detalle", {"Campo1", "Campo3"}.Concat(columnas).ToArray()))
    End Sub

    <Fact>
    Public Sub LibroIvaDiarioConUnaFechaMalEscritaMuestraElErrorYCierraLaConexion()
        Dim informes = Nuevo()
        Dim mostrado As Boolean
        Dim ds = Servidor.CerrandoMensaje(
            Function() informes.infResumenVentasIVADiario("1", "1", "C1", "C4", "01/03/2024", "30/04/2024", "GS", "USD", 1, "GS", "GUARANIES",
                1D, 0, " AND V.FECHAVENTA BETWEEN '31/02/2024' AND '30/04/2024'", "FC", "FCR", 0, 1, "", "", "P001", "P006", 0), mostrado)
        Assert.True(mostrado)
        Assert.Empty(ds.Tables("Detalle").Rows)
        Assert.Empty(ds.Tables("Cabecera").Rows)
        ' Reads the private SqlConnection field sqlc by reflection, so renaming that field or
        ' changing its type breaks this test.
        Dim conexion = GetType(TalnoTec.Informes).GetField("sqlc", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        ' The connection has to be Closed after the failed report.
        Assert.Equal(ConnectionState.Closed, CType(conexion.GetValue(informes), SqlConnection).State)
    End Sub

    <Fact>
    Public Sub LibroIvaComprasDeLasTresFuentes()
        Dim ds = Nuevo().infResumenComprasIVA("1", "1", "PR1", "PR2", "01/03/2024", "30/04/2024", "GS", "USD", 1, "GS", "GUARANIES",
            1D, 0, " AND C.FECHACOMPRA BETWEEN '01/03/2024' AND '30/04/2024'", "FCO", "FCO", 2)
        Dim lineas = Filas(ds, "Detalle", "Campo7", "Campo3", "Campo8", "Campo9", "Campo10",
                           "Numero1", "Numero2", "Numero3", "Numero4", "Numero5", "Numero6")
        ' Sorted ordinally because the report's order is not checked; purchase 2 comes as two
        ' lines that repeat the document totals, and Numero6 = Numero2 + Numero5 throughout, e.g.
        ' 120000 + 11000 = 131000 with 11000 = 10000 + 1000.
        Assert.Equal({"1|PR1|FCO - FACTURA COMPRA|100|08/03/2024|0|100000|0|10000|10000|110000",
                      "2|PR1|FCO - FACTURA COMPRA|101|12/03/2024|0|120000|0|10000|11000|131000",
                      "2|PR1|FCO - FACTURA COMPRA|101|12/03/2024|0|120000|1000|0|11000|131000",
                      "3|PR2|FCO - FACTURA COMPRA|102|03/04/2024|0|5000000|0|500000|500000|5500000"},
                     lineas.OrderBy(Function(f) f, StringComparer.Ordinal))
        Assert.Equal({"TALNOTEC SA|CRÉDITO|GUARANIES"}, Filas(ds, "Cabecera", "Campo1", "Campo14", "Campo12"))
    End Sub

    <Fact>
    Public Sub GastosDeImportacionEnLaMonedaDelInforme()
        Dim ds = Nuevo().infControlCargaComprasGastosImportacion(2, "DOLARES", 5000D, 2, "1", "CASA CENTRAL", "1", "CASA CENTRAL",
            "PR1", "TEXTIL SA", "PR2", "IMPORT SRL", "FCO", "FACTURA COMPRA", "FCO", "FACTURA COMPRA", "GS", "GUARANIES", "USD", "DOLARES",
            "01/04/2024", "30/04/2024", " AND C.FECHACOMPRA BETWEEN '01/04/2024' AND '30/04/2024'", 1, 0, 0)
        ' In the dollar report at 5000, the dollar freight stays 200 while the 300000 Gs customs
        ' cost becomes 300000 / 5000 = 60.
        Assert.Equal({"3|102|IMPORT SRL|Crédito|G1|FLETE|Si|DOLARES|1100|1100|200|200|200",
                      "3|102|IMPORT SRL|Crédito|G2|DESPACHO|No|GUARANIES|1100|1100|300000|60|60"},
                     Filas(ds, "Detalle", "Campo18", "Campo4", "Campo5", "Campo12", "Campo7", "Campo8", "Campo13", "Campo14",
                           "Numero9", "Numero10", "Numero7", "Numero12", "Numero13"))
        ' The header echoes the currency and the rate as text.
        Assert.Equal({"1|DOLARES|5000"}, Filas(ds, "Cabecera", "Numero1", "Campo28", "Campo29"))
    End Sub

    <Fact>
    Public Sub EstadisticoDeComprasPorMesEnCantidadEImporte()
        Const Filtro As String = " AND C.CODEMPRESA = 1 AND C.FECHACOMPRA BETWEEN '01/03/2024' AND '30/04/2024'"
        Dim ds = Nuevo().infEstadisticoComprasCantidad("1", "1", "ROPA", "1", "1", "VERANO", "1", "1", "CONFECCION", "1", "1",
            "P001", "P006", "", "", "", "", "", "", "01/03/2024", "30/04/2024", 0, Filtro, 1, 0)
        ' For this range the months are March in Numero3 and April in Numero4, with Numero14 the
        ' row total.
        Assert.Equal({"CAMISA|10|0|10", "CAMISA|0|5|5", "PANTALON|2|0|2", "TELA|0|5|5"},
                     Filas(ds, "Detalle", "Campo10", "Numero3", "Numero4", "Numero14"))
        ' Numero13 spreads the total over twelve months, 10 / 12, compared to ten decimal places.
        Assert.Equal(10D / 12D, CDec(ds.Tables("Detalle").Rows(0)("Numero13")), 10)

        ds = Nuevo().infEstadisticoComprasImporte("1", "1", "ROPA", "1", "1", "VERANO", "1", "1", "CONFECCION", "1", "1",
            "P001", "P006", "", "", "", "", "", "", "01/03/2024", "30/04/2024", "DOLARES", "5000", 2, Filtro, 1, 1, 1)
        ' The same rows, by product code, with the amounts in dollars at the rate "5000" passed as
        ' text.
        Assert.Equal({"P001|22|0|22", "P001|0|550|550", "P002|4.2|0|4.2", "P003|0|550|550"},
                     Filas(ds, "Detalle", "Campo9", "Numero3", "Numero4", "Numero14"))
        Assert.Equal({"DOLARES|5000| Bruto"}, Filas(ds, "Cabecera", "Campo17", "Campo18", "Campo19"))
    End Sub

    <Fact>
    Public Sub DevolucionesAProveedoresPorFechaYPorProducto()
        Const Filtro As String = " AND D.FECHADEVOLUCION BETWEEN '01/03/2024' AND '30/04/2024'"
        Dim ds = Nuevo().infControlCargaDevolucionCompras(1, "GUARANIES", "1", 0, "1", "CASA CENTRAL", "1", "CASA CENTRAL",
            "PR1", "TEXTIL SA", "PR2", "IMPORT SRL", "DC", "DEVOLUCION COMPRA", "DC", "DEVOLUCION COMPRA", "1", "99",
            "", "", "", "", "GS", "GUARANIES", "USD", "DOLARES", "01/03/2024", "30/04/2024", Filtro, 1)
        ' The guaraníes line gives 2 x 11000 = 22000 and 2 x 10000 = 20000; the dollar line gives
        ' Numero5 495000 = 99 x 5000, and its Campo12 is "-".
        Assert.Equal({"20/03/2024|10|TEXTIL SA|ASUNCION|GUARANIES|P001|2|11000|10000|22000|20000|22000",
                      "02/04/2024|11|IMPORT SRL|-|DOLARES|P001|1|110|99|99|495000|495000"},
                     Filas(ds, "Detalle", "Campo2", "Campo4", "Campo5", "Campo12", "Campo7", "Campo8",
                           "Numero2", "Numero3", "Numero4", "Numero10", "Numero5", "Numero12"))
        Assert.Equal({"GUARANIES|1|30/04/2024"}, Filas(ds, "Cabecera", "Campo2", "Numero2", "Campo15"))

        ds = Nuevo().InfMovimientoDevolucionCompra(1, "GUARANIES", "1", 0, "1", "CASA CENTRAL", "1", "CASA CENTRAL",
            "PR1", "TEXTIL SA", "PR2", "IMPORT SRL", "P001", "CAMISA", "P006", "BALANCEADO", "01/03/2024", "30/04/2024", Filtro, 1)
        ' The dollar return converts at 5000 (110 x 5000 = 550000 in Numero6, 11 x 5000 = 55000 in
        ' Numero7), while Numero4 is quantity times Numero3: 2 x 10000 = 20000 and 1 x 99 = 99.
        Assert.Equal({"GS|10|TEXTIL SA|2|11000|10000|20000|0|22000|0",
                      "USD|11|IMPORT SRL|1|110|99|99|11|550000|55000"},
                     Filas(ds, "Detalle", "Campo8", "Campo4", "Campo5", "Numero1", "Numero2", "Numero3", "Numero4",
                           "Numero5", "Numero6", "Numero7"))
        Assert.Equal({"GUARANIES|CAMISA|BALANCEADO"}, Filas(ds, "Cabecera", "Campo14", "Campo22", "Campo23"))
    End Sub

    <Fact>
    Public Sub OrdenDeProduccionConSusMateriasPrimasEIngreso()
        Dim ds = Nuevo().infControlCargaOrdenProduccion("1", "1", "OP", "OP", "1", "99", "PR1", "PR1", "01/03/2024", "31/03/2024",
            1, "GUARANIES", "1", 0, " AND OP.FECHAOP BETWEEN '01/03/2024' AND '31/03/2024'")
        ' Each raw material line repeats its product's quantity, price and total (10 x 30000 =
        ' 300000) next to its own (15 x 10000 = 150000, 2 x 5000 = 10000).
        Dim esperadas = {"10/03/2024|OP ORDEN PRODUCCION|50|1|CAMISA|TELA|10|30000|300000|15|10000|150000",
                         "10/03/2024|OP ORDEN PRODUCCION|50|1|CAMISA|HILO|10|30000|300000|2|5000|10000",
                         "10/03/2024|OP ORDEN PRODUCCION|50|1|PANTALON|TELA|5|40000|200000|10|10000|100000"}
        Dim columnas = {"Campo3", "Campo5", "Campo6", "Campo7", "Campo10", "Campo16",
                        "Numero1", "Numero2", "Numero3", "Numero6", "Numero7", "Numero8"}
        Assert.Equal(esperadas, Filas(ds, "Detalle", columnas))
        ' Entry 70 of 25/03/2024 is joined to each of the three lines, with Numero9 equal to the
        ' product total.
        Assert.Equal({"IP INGRESO PRODUCCION|70|25/03/2024|300000", "IP INGRESO PRODUCCION|70|25/03/2024|300000",
                      "IP INGRESO PRODUCCION|70|25/03/2024|200000"}, Filas(ds, "Detalle", "Campo20", "Campo21", "Campo22", "Numero9"))
        Assert.Equal({"TALNOTEC SA|OP|GUARANIES"}, Filas(ds, "Cabecera", "Campo1", "Campo7", "Campo18"))

        ' The printed order: the same lines, without the entry
        ds = Nuevo().ImpOrdenProduccion(1, 0)
        ' The printed order carries the type description without the code in front.
        Assert.Equal(esperadas.Select(Function(f) f.Replace("OP ORDEN PRODUCCION", "ORDEN PRODUCCION")), Filas(ds, "Detalle", columnas))
    End Sub

    <Fact>
    Public Sub ConsumoDeMateriaPrimaEnDolares()
        Dim ds = Nuevo().InfMovimientoProduccion(2, "DOLARES", "5000", 2, "1", "1", "OP", "OP", "PR1", "PR1", "P003", "P004",
            "01/03/2024", "31/03/2024", " AND OP.FECHAOP BETWEEN '01/03/2024' AND '31/03/2024'")
        ' Dollar column at 5000: 100000 / 5000 = 20, 150000 / 5000 = 30 and 10000 / 5000 = 2; the
        ' rows are sorted because their order is not checked.
        Assert.Equal({"P003|TELA|10|10000|100000|20", "P003|TELA|15|10000|150000|30", "P004|HILO|2|5000|10000|2"},
                     Filas(ds, "Detalle", "Campo7", "Campo8", "Numero5", "Numero6", "Numero7", "Numero8").OrderBy(Function(f) f))
        Assert.Equal({"Materia Prima|DOLARES"}, Filas(ds, "Cabecera", "Campo6", "Campo28"))
    End Sub

    <Fact>
    Public Sub IngresosDeProduccionImpresoYPorMes()
        Dim ds = Nuevo().ImpIngresoProducto(1, 0)
        ' 10 x 31000 = 310000 and 5 x 41000 = 205000; Campo14 joins the order's type and number
        ' with " - ".
        Assert.Equal({"INGRESO PRODUCCION|70|OP - 50|P001|10|31000|310000", "INGRESO PRODUCCION|70|OP - 50|P002|5|41000|205000"},
                     Filas(ds, "Detalle", "Campo5", "Campo6", "Campo14", "Campo15", "Numero6", "Numero7", "Numero8").OrderBy(Function(f) f))

        Const Filtro As String = " AND IP.FECHACOMPROBANTE BETWEEN '01/03/2024' AND '30/04/2024'"
        ds = Nuevo().infResumenIngresoProduccionMensual("1", "1", "01/03/2024", "30/04/2024", "GS", "USD", 1, "GS", "GUARANIES",
            1D, 0, Filtro, "IP", "IP", 0, "", "", "P001", "P006")
        ' P002 has no account and goes under "0" with "SIN CUENTA - "; the April entry adds 4
        ' units for 120000.
        Assert.Equal({"marzo|0|SIN CUENTA - PANTALON|5|205000", "marzo|1.1.4|MERCADERIAS|10|310000", "abril|1.1.4|MERCADERIAS|4|120000"},
                     Filas(ds, "Detalle", "Campo1", "Campo3", "Campo4", "Numero1", "Numero2"))

        ds = Nuevo().infIngresoMensualBalanceado("1", "1", "01/03/2024", "30/04/2024", "GS", "USD", 1, "GS", "GUARANIES",
            1D, 0, Filtro, "IP", "IP", 1, "P001", "P006")
        ' Numero3 = Numero2 / Numero1: 310000 / 10 = 31000, 205000 / 5 = 41000 and 120000 / 4 =
        ' 30000.
        Assert.Equal({"marzo|IP - 70|25/03/2024|P001|10|310000|31000", "marzo|IP - 70|25/03/2024|P002|5|205000|41000",
                      "abril|IP - 71|15/04/2024|P001|4|120000|30000"},
                     Filas(ds, "Detalle", "Campo1", "Campo2", "Campo3", "Campo5", "Numero1", "Numero2", "Numero3"))
        Assert.Equal({"GUARANIES|1"}, Filas(ds, "Cabecera", "Campo12", "Numero1"))
    End Sub

    <Fact>
    Public Sub LoteDePollosFinalizadoConSuCosto()
        Dim ds = Nuevo().infProduccionFinalizadaPollo(5, " AND P.FECHAFIN BETWEEN '01/01/2024' AND '31/03/2024'")
        Assert.Equal({"10/01/2024|01/03/2024|3|GALPON A|P005|GUARANIES|1|2|GRANJA NORTE|1000|315000"},
                     Filas(ds, "Detalle", "Campo1", "Campo14", "Campo2", "Campo3", "Campo4", "Campo6", "Campo7", "Campo8", "Campo9",
                           "Numero1", "Numero3"))
    End Sub

    <Fact>
    Public Sub ClientesSinMovimientoEnMayo()
        Dim ds = Nuevo().infRangoClienteSinMovimiento("C1", "C4", "1", "1", "1", "1", "1", "1", "01/05/2024", "31/05/2024",
            " AND CL.CODEMPRESA = 1", "NUMCLIENTE")
        ' C3 lies inside the range but is not listed, and C4's Campo6 is empty.
        Assert.Equal({"C1|GOMEZ ANA|MCAL. LOPEZ 10|021555|05/03/2024|20/03/2024|SI",
                      "C2|BENITEZ LUIS|ESPAÑA 20|021777|10/04/2024|25/04/2024|NO",
                      "C4|ROJAS MARIA|PALMA 4|0982|20/04/2024||SI"},
                     Filas(ds, "Detalle", "Campo1", "Campo2", "Campo3", "Campo4", "Campo5", "Campo6", "Campo7"))
        ' Campo2 and Campo5 echo the client range, Campo4 and Campo7 the dates.
        Assert.Equal({"C1|C4|01/05/2024|31/05/2024"}, Filas(ds, "Cabecera", "Campo2", "Campo5", "Campo4", "Campo7"))
    End Sub

    <Fact>
    Public Sub EnvasesEntregadosYDevueltos()
        Dim ds = Nuevo().infResumenClienteEnvase("C1", "C4", "E1", "E2", "01/03/2024", "30/04/2024", MarzoAbril,
            " AND D.FECHADEVOLUCION BETWEEN '01/03/2024' AND '30/04/2024'")
        ' A row holds either a delivered quantity (Numero1) or a returned one (Numero2), the other
        ' side shown as "-": C2 received 3 of E1 and gave back 2 of E1 and 1 of E2.
        Assert.Equal({"C2|BENITEZ LUIS|E1|CAJON|3|-", "C2|BENITEZ LUIS|E1|CAJON|-|2", "C2|BENITEZ LUIS|E2|BIDON|-|1"},
                     Filas(ds, "Detalle", "Campo1", "Campo2", "Campo3", "Campo4", "Numero1", "Numero2"))

        ds = Nuevo().infControlCargaDevolucionEnvase("C1", "GOMEZ ANA", "C4", "ROJAS MARIA", "DE", "DEVOLUCION ENVASE", "DE",
            "DEVOLUCION ENVASE", "01/03/2024", "30/04/2024", " AND D.FECHADEVOLUCION BETWEEN '01/03/2024' AND '30/04/2024'", 1)
        ' One row per container on the voucher; Campo5 joins the name parts with a comma.
        Assert.Equal({"20/04/2024|DEVOLUCION ENVASE|15|BENITEZ, LUIS|E1|CAJON|2", "20/04/2024|DEVOLUCION ENVASE|15|BENITEZ, LUIS|E2|BIDON|1"},
                     Filas(ds, "Detalle", "Campo2", "Campo3", "Campo4", "Campo5", "Campo7", "Campo8", "Numero5"))

        ' The printed voucher: its lines, blank lines up to 15 and the footer with the total
        ds = Nuevo().ImpDevolucionEnvase(1)
        Dim lineas = Filas(ds, "Detalle", "Campo1", "Campo2", "Campo3", "Campo4", "Campo5", "Campo6", "Campo7", "Campo8", "Campo9",
                           "Campo10", "Numero1", "Numero9")
        ' 16 = the voucher's lines padded with blank lines up to 15, plus the footer.
        Assert.Equal(16, lineas.Length)
        Assert.Equal("1|( 15 )|E1|AVDA. ESPAÑA 1020|20 DE ABRIL DE 2024|BENITEZ LUIS ( C2 )|1234567|CAJON|CREDITO|( OPERADOR :OPERADOR1 )|2|-",
                     lineas(0))
        Assert.StartsWith("1|( 15 )|E2|", lineas(1))
        Assert.EndsWith("|BIDON|CREDITO|( OPERADOR :OPERADOR1 )|1|-", lineas(1))
        ' Blank lines are "-" except in Campo8, which is empty.
        Assert.Equal("1|-|-|-|-|-|-||-|-|-|-", lineas(2))
        ' The footer is marked "PIE" in Campo8, with Numero9 3 = 2 + 1, the containers on the
        ' voucher.
        Assert.Equal("1|-|-|-|-|-|-|PIE|-|-|-|3", lineas(15))
    End Sub

    <Fact>
    Public Sub ComisionDeVendedoresCobradasYPendientes()
        Dim ds = Comision(2)
        ' Commission Numero5 is Numero8 percent of Numero6 (104000 x 3% = 3120, 240000 x 5% =
        ' 12000, 50000 x 5% = 2500), with Numero6 = Numero3 - Numero2 - Numero4 + Numero7, e.g.
        ' 272500 - 22500 - 11000 + 1000 = 240000; collected invoices (C) come before pending ones
        ' (P).
        Assert.Equal({"1|JUAN PEREZ|C|FACTURA CREDITO|001-0002|10/04/2024|C2 - BENITEZ LUIS|3|114400|10400|0|0|104000|3120",
                      "1|JUAN PEREZ|C|FACTURA CONTADO|001-0001|05/03/2024|C1 - GOMEZ ANA|5|272500|22500|11000|1000|240000|12000",
                      "1|JUAN PEREZ|P|FACTURA CREDITO|001-0006|20/04/2024|C4 - ROJAS MARIA|5|55000|5000|0|0|50000|2500"},
                     Filas(ds, "Detalle", "Campo1", "Campo15", "Campo5", "Campo3", "Campo18", "Campo4", "Campo9",
                           "Numero8", "Numero3", "Numero2", "Numero4", "Numero7", "Numero6", "Numero5"))
        Assert.Equal({"1|GUARANIES|1|01/03/2024|30/04/2024"}, Filas(ds, "Cabecera", "Numero1", "Campo2", "Numero2", "Campo14", "Campo15"))
    End Sub

    <Fact>
    Public Sub ComisionTipoCeroSoloCobradasYTipoUnoSoloPendientes()
        ' Type 0 keeps the two "C" invoices, and type 1 keeps the "P" one.
        Assert.Equal({"001-0002|C", "001-0001|C"}, Filas(Comision(0), "Detalle", "Campo18", "Campo5"))
        Assert.Equal({"001-0006|P"}, Filas(Comision(1), "Detalle", "Campo18", "Campo5"))
    End Sub

    <Fact>
    Public Sub ComisionDeUnaFacturaCreditoConUnaCuotaPendienteNoEsCobrada()
        ' Sale 8 of company 2: one of its two instalments is paid, so it is pending, not collected
        Dim informes As New TalnoTec.Informes With {.empCodigo = 2, .empDescripcion = "OTRA EMPRESA"}
        Dim ds = informes.InfComisionPorProductoResumen_ANTES(1, "GUARANIES", "1", 0, "1", "CASA CENTRAL", "1", "CASA CENTRAL",
            "C5", "EXENTA ONG", "C5", "EXENTA ONG", "FCR", "FACTURA CREDITO", "FCR", "FACTURA CREDITO", "1", "999",
            "GS", "GUARANIES", "GS", "GUARANIES", "01/07/2024", "31/07/2024", " AND S.CODSUCURSAL = 1", 1, 2, "GS")
        Assert.Equal({"001-0008|P"}, Filas(ds, "Detalle", "Campo18", "Campo5"))
    End Sub

    ''' <summary>
    ''' Only the type varies; clients C1 to C4 and the cash and credit invoice types over March and
    ''' April.
    ''' </summary>
    Private Shared Function Comision(tipo As Byte) As DataSet
        Return Nuevo().InfComisionPorProductoResumen_ANTES(1, "GUARANIES", "1", 0, "1", "CASA CENTRAL", "1", "CASA CENTRAL",
            "C1", "GOMEZ ANA", "C4", "ROJAS MARIA", "FC", "FACTURA CONTADO", "FCR", "FACTURA CREDITO", "1", "999",
            "GS", "GUARANIES", "USD", "DOLARES", "01/03/2024", "30/04/2024", " AND S.CODSUCURSAL = 1", 1, tipo, "GS")
    End Function

    <Fact>
    Public Sub UnFiltroConUnaColumnaQueNoExisteMuestraElErrorYDevuelveElInformeVacio()
        Dim mostrado As Boolean
        ' V.NOEXISTE names a column the query does not have, so the condition fails on the server.
        Dim ds = Servidor.CerrandoMensaje(
            Function() Nuevo().infRankingVentaCantidad("1", "1", "1", "1", "1", "1", "1", "1", "P001", "P006", "01/03/2024", "30/04/2024",
                1, "GUARANIES", 0, 1D, 10, "DESC", "", "", "", "", "", "", "", "", "", " AND V.NOEXISTE = 1"), mostrado)
        Assert.True(mostrado)
        Assert.Empty(ds.Tables("Detalle").Rows)
        Assert.Empty(ds.Tables("Cabecera").Rows)
    End Sub

    <Fact>
    Public Sub UnaFechaMalEscritaEnUnObjetoNuevoMuestraElErrorYDevuelveElInformeVacio()
        Const Fecha As String = " BETWEEN '31/02/2024' AND '30/04/2024'"
        ' Three reports on fresh objects with the date 31/02/2024; the first gets it only as its
        ' start argument, the other two inside the condition.
        Dim informes As New List(Of Func(Of DataSet)) From {
            Function() Nuevo().infRangoClienteSinMovimiento("C1", "C4", "1", "1", "1", "1", "1", "1", "31/02/2024", "31/05/2024",
                " AND CL.CODEMPRESA = 1", "NUMCLIENTE"),
            Function() Nuevo().infControlCargaOrdenProduccion("1", "1", "OP", "OP", "1", "99", "PR1", "PR1", "01/03/2024", "31/03/2024",
                1, "GUARANIES", "1", 0, " AND OP.FECHAOP" & Fecha),
            Function() Nuevo().InfMovimientoProduccion(2, "DOLARES", "5000", 2, "1", "1", "OP", "OP", "PR1", "PR1", "P003", "P004",
                "01/03/2024", "31/03/2024", " AND OP.FECHAOP" & Fecha)}
        ' Each report has to show the message and return both tables empty.
        For Each informe In informes
            Dim mostrado As Boolean
            Dim ds = Servidor.CerrandoMensaje(informe, mostrado)
            Assert.True(mostrado)
            Assert.Empty(ds.Tables("Detalle").Rows)
            Assert.Empty(ds.Tables("Cabecera").Rows)
        Next
    End Sub

End Class
