' Tests of TalnoTec.Informes, Informes.cs, InformesControlCarga*.cs, InformesEstadisticoVentas*.cs, InformesFacturasEmitidas*.cs,
' InformesMovimientoOrdenTransferenciaVenta.cs and InformesStockValorizado.cs (issue 12): each report called as the front end does,
' with the filters in condiciones, on the data of Informes1Datos; Cabecera and Detalle as computed from that data.
Public Class Informes1Pruebas
    Implements IClassFixture(Of Servidor)

    ''' <summary>
    ''' Fixture shared by the whole class; it is read only in the constructor, which loads the
    ''' report data into it.
    ''' </summary>
    Private ReadOnly s As Servidor

    ''' <summary>
    ''' xUnit builds a new instance of the class for every test while handing each one the same
    ''' Servidor, so Informes1Datos.Cargar runs before every test; the expected numbers below are
    ''' worked out from that data.
    ''' </summary>
    Public Sub New(servidor As Servidor)
        s = servidor
        Informes1Datos.Cargar(s)
    End Sub

    ''' <summary>
    ''' Transfers valued in dollars and one purchase order seen both by product and in line order;
    ''' each call gets matching code and description ranges and a period built by Periodo on the
    ''' date column its report filters.
    ''' </summary>
    <Fact>
    Public Sub TransferenciasYOrdenesDeCompraPorLineaValorizadas()
        Dim inf = NuevoInforme()
        ' The currency pair 2 and "DOLARES" with rate "7000" comes back in the header as Campo28
        ' and Campo29, and the deposit range 2 to 2 comes back as Campo13.
        Dim ds = inf.InfMovimientoTransferencias(2, "DOLARES", "7000", 2, "1", "CENTRAL", "1", "CENTRAL", "2", "DEPOSITO", "2", "DEPOSITO",
                                                 "A001", "CAMISA", "B002", "PANTALON", "01/01/2024", "29/02/2024", Periodo("T.FECHATRANSFERENCIA"), 1)
        Dim d = ds.Tables("Detalle")
        ' Two lines are expected, one for each product between A001 and B002.
        Assert.Equal(2, d.Rows.Count)
        Assert.Equal({"1", "CENTRAL", "2", "DEPOSITO", "10/01/2024", "4", "0001", "GUARANIES", "A001"},
                     {d.Rows(0)("Campo1"), d.Rows(0)("Campo15"), d.Rows(0)("Campo14"), d.Rows(0)("Campo16"), d.Rows(0)("Campo2"),
                      d.Rows(0)("Campo3"), d.Rows(0)("Campo4"), d.Rows(0)("Campo6"), d.Rows(0)("Campo7")})
        ' cost in guaraníes: quantity x average cost, and in dólares at 7000
        Assert.Equal({3D, 1000D, 3000D, 0.43D}, {N(d.Rows(0), "Numero5"), N(d.Rows(0), "Numero6"), N(d.Rows(0), "Numero7"), N(d.Rows(0), "Numero8")})
        ' Worked numbers for the dollar column: A001 gives 3 x 1000 = 3000 Gs, and 3000 / 7000 =
        ' 0.4285... is expected as 0.43; B002 gives 21000 Gs, and 21000 / 7000 = 3 exactly.
        Assert.Equal({"B002", "PANTALON"}, {d.Rows(1)("Campo7"), d.Rows(1)("Campo8")})
        Assert.Equal({21000D, 3D}, {N(d.Rows(1), "Numero7"), N(d.Rows(1), "Numero8")})
        ' Single throws unless the header table has exactly one row, so this line also checks that
        ' one header was written.
        Dim c = ds.Tables("Cabecera").Rows.Cast(Of DataRow).Single()
        Assert.Equal({"TALNO SA", "DOLARES", "7000", "DEPOSITO"}, {c("Campo1"), c("Campo28"), c("Campo29"), c("Campo13")})

        ' purchase order in dólares at 7000, by product, in guaraníes
        ds = inf.InfMovimientoOrden(1, "GUARANIES", 1D, 0, "1", "CENTRAL", "1", "CENTRAL", "100", "PEREZ JUAN", "100", "PEREZ JUAN",
                                    "5", "ORDEN DE COMPRA", "5", "ORDEN DE COMPRA", "A001", "CAMISA", "B002", "PANTALON",
                                    "2", "DOLARES", "2", "DOLARES", "01/01/2024", "29/02/2024", Periodo("OC.FECHAORDEN"), 1)
        d = ds.Tables("Detalle")
        Assert.Equal(2, d.Rows.Count)
        Assert.Equal({"CENTRAL", "12/01/2024", "5", "0005", "PEREZ JUAN", "DOLARES", "2", "A001"},
                     {d.Rows(0)("Campo1"), d.Rows(0)("Campo2"), d.Rows(0)("Campo3"), d.Rows(0)("Campo4"), d.Rows(0)("Campo5"),
                      d.Rows(0)("Campo6"), d.Rows(0)("Campo9"), d.Rows(0)("Campo7")})
        ' The report is asked for in guaraníes at rate 1, yet the order's own rate 7000 sits in
        ' Numero4, and Numero8 is Numero7 times it: 25 x 7000 = 175000 here, and 12 x 7000 = 84000
        ' for B002 on the next line.
        Assert.Equal({7000D, 10D, 8D, 25D, 175000D}, {N(d.Rows(0), "Numero4"), N(d.Rows(0), "Numero5"), N(d.Rows(0), "Numero6"), N(d.Rows(0), "Numero7"), N(d.Rows(0), "Numero8")})
        ' B002 carries 0 in Numero6, where A001 has 8.
        Assert.Equal({0D, 12D, 84000D}, {N(d.Rows(1), "Numero6"), N(d.Rows(1), "Numero7"), N(d.Rows(1), "Numero8")})
        ' The description of the provider range is echoed as Campo18 of the header.
        Assert.Equal("PEREZ JUAN", ds.Tables("Cabecera").Rows(0)("Campo18"))

        ' the same order in line order
        ds = inf.infControlCargaOrden(1, "GUARANIES", 1D, 0, "1", "CENTRAL", "1", "CENTRAL", "100", "PEREZ JUAN", "100", "PEREZ JUAN",
                                      "5", "ORDEN DE COMPRA", "5", "ORDEN DE COMPRA", "2", "DOLARES", "2", "DOLARES",
                                      "01/01/2024", "29/02/2024", Periodo("OC.FECHAORDEN"), 1)
        d = ds.Tables("Detalle")
        ' In line order B002 comes first and A001 second, the reverse of the by-product report
        ' above.
        Assert.Equal({"B002", "A001"}, d.Rows.Cast(Of DataRow).Select(Function(f) f("Campo7")))
        Assert.Equal({"ORDEN DE COMPRA", "0005", "PEREZ JUAN", "DOLARES"}, {d.Rows(0)("Campo3"), d.Rows(0)("Campo4"), d.Rows(0)("Campo5"), d.Rows(0)("Campo6")})
        ' For B002, Numero7 and Numero10 repeat the 12 and 84000 that the by-product report showed
        ' in Numero7 and Numero8.
        Assert.Equal({4D, 3D, 12D, 0D, 84000D}, {N(d.Rows(0), "Numero5"), N(d.Rows(0), "Numero6"), N(d.Rows(0), "Numero7"), N(d.Rows(0), "Numero8"), N(d.Rows(0), "Numero10")})
        ' For A001, the 8 and 175000 are the Numero6 and Numero8 of the by-product report.
        Assert.Equal({8D, 175000D}, {N(d.Rows(1), "Numero8"), N(d.Rows(1), "Numero10")})
        Assert.Single(ds.Tables("Cabecera").Rows)
    End Sub

    ''' <summary>
    ''' Sale reports over the same two months, all starting from the periodo condition on
    ''' V.FECHAVENTA, some with further clauses appended to it.
    ''' </summary>
    <Fact>
    Public Sub VentasFacturasMovimientosYEstadisticos()
        Dim inf = NuevoInforme()
        ' Built once and reused; later calls append " AND ..." clauses to it, so it has to stay a
        ' condition fragment that more text can follow.
        Dim periodo = Informes1Datos.Periodo("V.FECHAVENTA")
        ' one row per invoice and product; the voided sale is left out
        Dim ds = inf.InfFacturasEmitidas("01/01/2024", "29/02/2024", "1", "1", "0000101", "0000103", 1, "GUARANIES", "1", "2", 1D,
                                         "CENTRAL", "CENTRAL", "FACTURA CONTADO", "FACTURA CREDITO", 0, periodo, 1)
        Dim d = ds.Tables("Detalle")
        ' Invoice 0000102, dated 18/01/2024, comes first with one line per product, ahead of
        ' 0000101 of 15/02/2024.
        Assert.Equal({"0000102", "0000102", "0000101"}, d.Rows.Cast(Of DataRow).Select(Function(f) f("Campo6")))
        Assert.Equal({"18/01/2024", "2", "FACTURA CREDITO", "RUIZ, LUIS", "CENTRAL", "20"},
                     {d.Rows(0)("Campo2"), d.Rows(0)("Campo3"), d.Rows(0)("Campo4"), d.Rows(0)("Campo5"), d.Rows(0)("Campo7"), d.Rows(0)("Campo8")})
        ' dólares at 7000: gravada 20, IVA 2, total 22; average cost of each product line
        Assert.Equal({140000D, 14000D, 154000D, 140000D}, {N(d.Rows(0), "Numero2"), N(d.Rows(0), "Numero3"), N(d.Rows(0), "Numero4"), N(d.Rows(0), "Numero14")})
        ' OrderBy makes the check independent of which of the two lines of invoice 0000102 the
        ' report puts first.
        Assert.Equal({21000D, 24500D}, {N(d.Rows(0), "Numero16"), N(d.Rows(1), "Numero16")}.OrderBy(Function(x) x))
        ' Invoice 0000101 in guaraníes: Numero4 105000 = 100000 + 10000 - 5000 and Numero14 95000
        ' = 100000 - 5000, so the 5000 of Numero9 comes off both.
        Assert.Equal({5D, 100000D, 10000D, 105000D, 5000D, 100000D, 95000D, 50000D},
                     {"Numero7", "Numero2", "Numero3", "Numero4", "Numero9", "Numero13", "Numero14", "Numero16"}.Select(Function(x) N(d.Rows(2), x)))
        ' Campo2 joins the branch code and description with a space; Campo11 is the end of the
        ' date range.
        Assert.Equal({"TALNO SA", "1 CENTRAL", "GUARANIES", "29/02/2024"},
                     {ds.Tables("Cabecera").Rows(0)("Campo1"), ds.Tables("Cabecera").Rows(0)("Campo2"), ds.Tables("Cabecera").Rows(0)("Campo9"), ds.Tables("Cabecera").Rows(0)("Campo11")})

        ' one row per invoice with its seller, in dólares
        ds = inf.InfFacturasEmitidasPorTipo("01/01/2024", "29/02/2024", "1", "1", "0000101", "0000103", 2, "DOLARES", "1", "2", 7000D,
                                            "CENTRAL", "CENTRAL", "FACTURA CONTADO", "FACTURA CREDITO", "7", "7", "1", "2", 2, "", 1, 1,
                                            periodo & " AND TCL.NUMTIPOCLIENTE IN ('1', '2') ")
        d = ds.Tables("Detalle")
        ' Grouped by invoice, with 0000102 again ahead of 0000101.
        Assert.Equal({"0000102", "0000101"}, d.Rows.Cast(Of DataRow).Select(Function(f) f("Campo6")))
        Assert.Equal({"7", "CARLOS"}, {d.Rows(1)("Campo9"), d.Rows(1)("Campo10")})
        ' Totals in dollars at 7000: 154000 / 7000 = 22 and 105000 / 7000 = 15.
        Assert.Equal({22D, 15D}, {N(d.Rows(0), "Numero4"), N(d.Rows(1), "Numero4")})
        Assert.Equal("1", ds.Tables("Cabecera").Rows(0)("Campo15"))

        ' invoices by date and seller, in guaraníes
        ds = inf.infFacturasEmitidasSimple_ANTES(1, "GUARANIES", "1", 0, "1", "CENTRAL", "1", "CENTRAL", "10", "GOMEZ ANA", "20", "RUIZ LUIS",
                                                 "1", "FACTURA CONTADO", "2", "FACTURA CREDITO", "0000101", "0000103", "1", "GUARANIES", "2", "DOLARES",
                                                 "01/01/2024", "29/02/2024", periodo & " AND V.ESTADO = 0 ", 1, 1, 0, "ADMIN", 0, "NUMVENDEDORORDEN", 0)
        d = ds.Tables("Detalle")
        ' Two rows, one per invoice of the period that passes V.ESTADO = 0.
        Assert.Equal(2, d.Rows.Count)
        ' Campo17 joins the seller code and name with " - ", and Campo20 labels the grouping
        ' picked by the order argument "NUMVENDEDORORDEN" (compare the grouped test below).
        Assert.Equal({"18/01/2024", "7", "7 - CARLOS", "Vendedor", "0000102", "20", "RUIZ LUIS", "CRÉDITO"},
                     {"Campo2", "Campo3", "Campo17", "Campo20", "Campo18", "Campo8", "Campo9", "Campo4"}.Select(Function(x) d.Rows(0)(x)))
        ' Numero5 = Numero2 + Numero6: 140000 + 14000 = 154000, the same guaraníes total the first
        ' report gave for 0000102.
        Assert.Equal({140000D, 0D, 0D, 14000D, 154000D}, {"Numero2", "Numero3", "Numero4", "Numero6", "Numero5"}.Select(Function(x) N(d.Rows(0), x)))
        Assert.Equal({"CONTADO", "15/02/2024"}, {d.Rows(1)("Campo4"), d.Rows(1)("Campo2")})
        ' 5000 and 105000 are the figures of invoice 0000101 from the first report.
        Assert.Equal({5000D, 105000D}, {N(d.Rows(1), "Numero4"), N(d.Rows(1), "Numero5")})
        Dim c = ds.Tables("Cabecera").Rows(0)
        ' Campo4 is the user argument "ADMIN" with "por " in front, and Campo30 names the date
        ' grouping.
        Assert.Equal({"Minoristas", "por ADMIN", "Fecha", "1", "GUARANIES"}, {c("Campo3"), c("Campo4"), c("Campo30"), c("Numero2"), c("Campo2")})

        ' sale lines by product, currency and date, in guaraníes
        ds = inf.InfMovimientoVenta(1, "GUARANIES", "1", 0, "1", "CENTRAL", "1", "CENTRAL", "10", "GOMEZ ANA", "20", "RUIZ LUIS",
                                    "7", "CARLOS", "7", "CARLOS", "A001", "CAMISA", "B002", "PANTALON", "01/01/2024", "29/02/2024", periodo, 1, 2, 0)
        d = ds.Tables("Detalle")
        ' Here the lines run with 0000101 first, unlike in the invoice reports above.
        Assert.Equal({"0000101", "0000102", "0000102"}, d.Rows.Cast(Of DataRow).Select(Function(f) f("Campo4")))
        Assert.Equal({"A001", "CAMISA", "GOMEZ ANA", "CARLOS", "15/02/2024", "1", "CENTRAL", "CONTADO"},
                     {"Campo10", "Campo6", "Campo5", "Campo7", "Campo2", "Campo8", "Campo11", "Campo12"}.Select(Function(x) d.Rows(0)(x)))
        ' Numero4 100000 = 2 x 50000, and Numero3 47500 = (100000 - 5000) / 2, the unit price once
        ' the 5000 is spread over both units.
        Assert.Equal({2D, 50000D, 47500D, 100000D, 5000D, 100000D, 5000D, 3D},
                     {"Numero1", "Numero2", "Numero3", "Numero4", "Numero5", "Numero6", "Numero7", "Numero8"}.Select(Function(x) N(d.Rows(0), x)))
        ' The dollar sale: Numero6 70000 = 10 x 7000.
        Assert.Equal({10D, 70000D, 0D, 0D}, {N(d.Rows(1), "Numero4"), N(d.Rows(1), "Numero6"), N(d.Rows(1), "Numero7"), N(d.Rows(1), "Numero8")})
        Assert.Equal({"B002", "CRÉDITO"}, {d.Rows(2)("Campo10"), d.Rows(2)("Campo12")})
        Assert.Equal(70000D, N(d.Rows(2), "Numero6"))
        Assert.Equal({"Mayorista", "TODOS", "1"}, {ds.Tables("Cabecera").Rows(0)("Campo3"), ds.Tables("Cabecera").Rows(0)("Campo4"), ds.Tables("Cabecera").Rows(0)("Numero2")})

        ' statistics by product: sales, average cost, returns, profit; returns totals in the header
        ds = inf.InfEstadisticoVentas(1, "TALNO SA", "01/01/2024", "29/02/2024", "1", "1", "Familia", "1", "1", "Linea", "1", "1", "Rubro", "1", "1",
                                      "A001", "B002", "GUARANIES", 1D, "CENTRAL", "CENTRAL", "ROPA", "ROPA", "CABALLERO", "CABALLERO", "VESTIR", "VESTIR",
                                      "CAMISA", "PANTALON", "", "", "", "", "", "", 0, 0, ", CODIGOBARRAORDEN", "", "Código", 0,
                                      periodo, Informes1Datos.Periodo("D.FECHADEVOLUCION"), 0)
        d = ds.Tables("Detalle")
        ' One row per product.
        Assert.Equal({"A001", "B002"}, d.Rows.Cast(Of DataRow).Select(Function(f) f("Campo7")))
        Assert.Equal({"1", "ROPA", "CAMISA", "Familia"}, {d.Rows(0)("Campo1"), d.Rows(0)("Campo4"), d.Rows(0)("Campo8"), d.Rows(0)("Campo10")})
        Dim columnas = Enumerable.Range(1, 12).Select(Function(i) "Numero" & i)
        ' Relations shown on A001 that also hold for B002: Numero8 = Numero1 - Numero5 (3 - 1 =
        ' 2), Numero9 = Numero8 x Numero7 (2 x 21000 = 42000), Numero10 = Numero2 - Numero6
        ' (165000 - 47500 = 117500), and Numero11 = Numero2 - Numero4 (165000 - 63000 = 102000).
        Assert.Equal({3D, 165000D, 1D, 63000D, 1D, 47500D, 21000D, 2D, 42000D, 117500D, 102000D, 59500D}, columnas.Select(Function(x) N(d.Rows(0), x)))
        ' Numero13 is Numero12 as a percentage of Numero10: 59500 / 117500 = 50.638..., hence the
        ' rounding; B002 gives 24500 / 35000 = 70 exactly.
        Assert.Equal(50.64D, Math.Round(N(d.Rows(0), "Numero13"), 2))
        Assert.Equal({2D, 70000D, 1D, 21000D, 1D, 35000D, 10500D, 1D, 10500D, 35000D, 49000D, 24500D}, columnas.Select(Function(x) N(d.Rows(1), x)))
        Assert.Equal(70D, N(d.Rows(1), "Numero13"))
        c = ds.Tables("Cabecera").Rows(0)
        ' Header totals of the returns: Numero1 2 = 1 + 1 from Numero5 of both rows, and Numero2
        ' 82500 = 47500 + 35000 from Numero6.
        Assert.Equal({2D, 82500D, 40500D, 0D, 1D}, {"Numero1", "Numero2", "Numero3", "Numero4", "Numero5"}.Select(Function(x) N(c, x)))
        ' Campo2 and Campo11 join code and description with three spaces.
        Assert.Equal({"1   CENTRAL", "A001   CAMISA", "Código"}, {c("Campo2"), c("Campo11"), c("Campo14")})

        ' quantities by branch, product and month
        ds = inf.infEstadisticoVentasCantidad("1", "1", "Familia", "1", "1", "Linea", "1", "1", "Rubro", "1", "1", "A001", "B002",
                                              "", "", "", "", "", "", "01/01/2024", "29/02/2024", 0, periodo, 1, 0)
        d = ds.Tables("Detalle")
        ' CAMISA has two rows, one for each month it sold in, and PANTALON has one.
        Assert.Equal({"CAMISA", "CAMISA", "PANTALON"}, d.Rows.Cast(Of DataRow).Select(Function(f) f("Campo10")))
        Assert.Equal({"1", "CENTRAL", "1", "ROPA", "A001"}, {d.Rows(0)("Campo1"), d.Rows(0)("Campo2"), d.Rows(0)("Campo3"), d.Rows(0)("Campo4"), d.Rows(0)("Campo9")})
        ' Numero1 to Numero12 are the months, so January's 1 sits in Numero1; Numero14 equals it,
        ' being the row's only month with a quantity.
        Assert.Equal({1D, 0D, 0D, 1D}, {N(d.Rows(0), "Numero1"), N(d.Rows(0), "Numero2"), N(d.Rows(0), "Numero12"), N(d.Rows(0), "Numero14")})
        Assert.Equal({0D, 2D, 2D}, {N(d.Rows(1), "Numero1"), N(d.Rows(1), "Numero2"), N(d.Rows(1), "Numero14")})
        ' Numero13 spreads the total over twelve months: 2 / 12 for PANTALON.
        Assert.Equal(2D / 12D, N(d.Rows(2), "Numero13"))
        ' Campo16 is the end date and Campo13 the first product of the range.
        Assert.Equal({"29/02/2024", "A001"}, {ds.Tables("Cabecera").Rows(0)("Campo16"), ds.Tables("Cabecera").Rows(0)("Campo13")})

        ' gross amounts by month in dólares at 7000
        ds = inf.infEstadisticoVentasImporte("1", "1", "Familia", "1", "1", "Linea", "1", "1", "Rubro", "1", "1", "A001", "B002",
                                             "", "", "", "", "", "", "01/01/2024", "29/02/2024", "DOLARES", "7000", 2, periodo, 1, 1, 1)
        d = ds.Tables("Detalle")
        Assert.Equal({"A001", "A001", "B002"}, d.Rows.Cast(Of DataRow).Select(Function(f) f("Campo9")))
        ' The first A001 row holds 10 dollars in January, the 70000 Gs dollar sale at 7000.
        Assert.Equal({10D, 0D, 10D}, {N(d.Rows(0), "Numero1"), N(d.Rows(0), "Numero2"), N(d.Rows(0), "Numero14")})
        ' February's 100000 Gs for A001 becomes 100000 / 7000 = 14.2857..., hence the rounding to
        ' four places.
        Assert.Equal({0D, 14.2857D}, {N(d.Rows(1), "Numero1"), Math.Round(N(d.Rows(1), "Numero2"), 4)})
        Assert.Equal(10D, N(d.Rows(2), "Numero1"))
        c = ds.Tables("Cabecera").Rows(0)
        ' Campo19 " Bruto" starts with a space.
        Assert.Equal({"DOLARES", "7000", " Bruto"}, {c("Campo17"), c("Campo18"), c("Campo19")})
    End Sub

    <Fact>
    Public Sub FacturasEmitidasAgrupadasPorMesComprobanteOTipoDeCliente()
        Dim inf = NuevoInforme()
        ' The code and description filters are left empty and only the order argument changes;
        ' each row is reduced to four fields joined by "|" so a list compares both order and
        ' content.
        Dim agrupado = Function(orden As String) inf.infFacturasEmitidasSimple_ANTES(1, "GUARANIES", "1", 0, "", "", "", "", "", "", "", "",
                                                 "", "", "", "", "", "", "", "", "", "", "01/01/2024", "29/02/2024",
                                                 Periodo("V.FECHAVENTA") & " AND V.ESTADO = 0 ", 1, 0, 0, "", 1, orden, 1).Tables("Detalle").Rows.Cast(Of DataRow).
                                                 Select(Function(f) String.Join("|", f("Campo2"), f("Campo3"), f("Campo17"), f("Campo20"))).ToList()
        ' With an order argument set, Campo2 holds the month name instead of a date, Campo3 the
        ' group code, Campo17 its description and Campo20 the grouping label.
        Assert.Equal({"ENERO|2|FACTURA CREDITO|Comprobante", "FEBRERO|1|FACTURA CONTADO|Comprobante"}, agrupado("DESCOMPROBANTE"))
        ' Same two months grouped by client type instead, so the 2 and 1 are now client type
        ' codes.
        Assert.Equal({"ENERO|2|MAYORISTA|Tipo Cliente", "FEBRERO|1|MINORISTA|Tipo Cliente"}, agrupado("NUMTIPOCLIENTE"))
    End Sub

    <Fact>
    Public Sub DevolucionesPorLineaYNotasDeCreditoPorDocumento()
        Dim inf = NuevoInforme()
        ' the return of 28/01/2024 comes before the one of 20/02/2024
        Dim ds = inf.infControlCargaDevolucion(1, "GUARANIES", "1", 0, "1", "CENTRAL", "1", "CENTRAL", "10", "GOMEZ ANA", "20", "RUIZ LUIS",
                                               "7", "CARLOS", "7", "CARLOS", "3", "NOTA DE CREDITO", "3", "NOTA DE CREDITO", "0000301", "0000302",
                                               "", "", "", "", "1", "GUARANIES", "2", "DOLARES", "01/01/2024", "29/02/2024",
                                               Periodo("D.FECHADEVOLUCION"), 1)
        Dim d = ds.Tables("Detalle")
        Assert.Equal({"28/01/2024", "20/02/2024"}, d.Rows.Cast(Of DataRow).Select(Function(f) f("Campo2")))
        Assert.Equal({"1", "3", "0000302", "RUIZ LUIS", "CARLOS", "DOLARES", "B002", "", "20", "CENTRAL", "NOTA DE CREDITO", "NORMAL"},
                     {"Campo1", "Campo3", "Campo4", "Campo5", "Campo6", "Campo7", "Campo8", "Campo12", "Campo14", "Campo15", "Campo17", "Campo13"}.Select(Function(x) d.Rows(0)(x)))
        ' dólares at 7000: the line 1 x 5, the document 5 + 0.5 IVA
        Assert.Equal({7000D, 1D, 5D, 5D, 35000D, 5D, 0.5D, 5.5D, 38500D, 5D},
                     {"Numero1", "Numero2", "Numero3", "Numero4", "Numero5", "Numero7", "Numero8", "Numero10", "Numero12", "Numero13"}.Select(Function(x) N(d.Rows(0), x)))
        ' The second return has "NORTE" in Campo12, where the first has it empty.
        Assert.Equal("NORTE", d.Rows(1)("Campo12"))
        ' This return is in guaraníes, so Numero10 and Numero12 agree at 52500 = 50000 x 1.05; for
        ' the dollar return above, Numero12 38500 = 5.5 x 7000 and Numero5 35000 = 5 x 7000.
        Assert.Equal({47500D, 52500D, 52500D, 50000D, 5D}, {"Numero5", "Numero10", "Numero12", "Numero13", "Numero11"}.Select(Function(x) N(d.Rows(1), x)))
        Dim c = ds.Tables("Cabecera").Rows(0)
        ' Campo25 is the end of the document number range and Campo15 the end date.
        Assert.Equal({"GUARANIES", "1", "29/02/2024", "0000302"}, {c("Campo2"), c("Numero2"), c("Campo15"), c("Campo25")})

        ' one row per credit note: gravada without IVA, total gravada + exenta - descuento
        ds = inf.infControlCargaNotaCredito(1, "GUARANIES", "1", 0, "1", "CENTRAL", "1", "CENTRAL", "10", "GOMEZ ANA", "20", "RUIZ LUIS",
                                            "3", "NOTA DE CREDITO", "3", "NOTA DE CREDITO", "0000301", "0000302", "1", "GUARANIES", "2", "DOLARES",
                                            "01/01/2024", "29/02/2024", Periodo("D.FECHADEVOLUCION"), 1)
        d = ds.Tables("Detalle")
        ' Notes follow the date order of their returns: 0000302 of 28/01/2024 comes before
        ' 0000301.
        Assert.Equal({"0000302", "0000301"}, d.Rows.Cast(Of DataRow).Select(Function(f) f("Campo18")))
        Assert.Equal({"28/01/2024", "CENTRAL", "NOTA DE CREDITO", "20", "RUIZ LUIS"}, {"Campo2", "Campo15", "Campo17", "Campo8", "Campo9"}.Select(Function(x) d.Rows(0)(x)))
        ' Numero5 = Numero2 + Numero6 + Numero3 - Numero4: 31500 + 3500 = 35000, that is 4.5 + 0.5
        ' = 5 dollars at 7000.
        Assert.Equal({31500D, 0D, 0D, 3500D, 35000D}, {"Numero2", "Numero3", "Numero4", "Numero6", "Numero5"}.Select(Function(x) N(d.Rows(0), x)))
        ' 45000 + 5000 + 0 - 2500 = 47500.
        Assert.Equal({45000D, 0D, 2500D, 5000D, 47500D}, {"Numero2", "Numero3", "Numero4", "Numero6", "Numero5"}.Select(Function(x) N(d.Rows(1), x)))
        Assert.Equal("1", ds.Tables("Cabecera").Rows(0)("Numero2"))
    End Sub

    <Fact>
    Public Sub ComprasPorLineaConCostosYTotalEnLaMonedaDelInforme()
        Dim ds = NuevoInforme().infControlCargaComprasSinCosto(1, "GUARANIES", 1D, 0, "1", "CENTRAL", "1", "CENTRAL", "100", "PEREZ JUAN", "100", "PEREZ JUAN",
                                                              "6", "COMPRA", "6", "COMPRA", "1", "GUARANIES", "2", "DOLARES", "01/01/2024", "29/02/2024",
                                                              Periodo("C.FECHACOMPRA"), 1, 0, 0, 0)
        ' Sorting by document number makes the check independent of the report's row order.
        Dim d = ds.Tables("Detalle").Rows.Cast(Of DataRow).OrderBy(Function(f) f("Campo4")).ToList()
        Assert.Equal(2, d.Count)
        ' Campo5 joins the provider's name parts with a comma, while the header's Campo18 keeps
        ' the description as passed.
        Assert.Equal({"CENTRAL", "05/01/2024", "COMPRA", "0000501", "PEREZ, JUAN", "GUARANIES", "A001", "CAMISA", "Crédito", "MERCADERIAS", "1"},
                     {"Campo1", "Campo2", "Campo3", "Campo4", "Campo5", "Campo6", "Campo7", "Campo8", "Campo12", "Campo13", "Campo20"}.Select(Function(x) d(0)(x)))
        ' gross cost x quantity, final cost = unit cost + average factor
        Assert.Equal({220000D, 22000D, 1D, 10D, 22000D, 220000D, 242000D, 242000D, 20500D},
                     {"Numero2", "Numero3", "Numero4", "Numero5", "Numero6", "Numero7", "Numero9", "Numero10", "Numero12"}.Select(Function(x) N(d(0), x)))
        ' the purchase in dólares: total 33 at 7000
        Assert.Equal({"Contado", "DOLARES", "2"}, {d(1)("Campo12"), d(1)("Campo6"), d(1)("Campo20")})
        ' 33 x 7000 = 231000 in Numero10; for the guaraníes purchase above, Numero9 and Numero10
        ' agree at 242000 = 220000 x 1.1.
        Assert.Equal({30D, 33D, 231000D, 0D}, {"Numero7", "Numero9", "Numero10", "Numero12"}.Select(Function(x) N(d(1), x)))
        Dim c = ds.Tables("Cabecera").Rows(0)
        Assert.Equal({"Promedio", "GUARANIES", "PEREZ JUAN"}, {c("Campo2"), c("Campo28"), c("Campo18")})
    End Sub

    <Fact>
    Public Sub StockValorizadoALaFechaYEstadosDeProducto()
        Dim inf = NuevoInforme()
        ' Valued up to 29/02/2024, without zero-stock lines.
        Dim ds = Stock(inf, "29/02/2024", False)
        Dim d = ds.Tables("Detalle")
        ' Rows are ordered by branch (Campo12) and then by product, across the two branches that
        ' the Stock helper's condition lets through.
        Assert.Equal({"1|A001", "1|B002", "2|A001", "2|B002"}, d.Rows.Cast(Of DataRow).Select(Function(f) f("Campo12") & "|" & f("Campo7")))
        Assert.Equal({"1", "ROPA", "CAMISA", "1.1.4", "MERCADERIAS", "UNIDAD", "CENTRAL"},
                     {"Campo1", "Campo4", "Campo8", "Campo9", "Campo10", "Campo11", "Campo13"}.Select(Function(x) d.Rows(0)(x)))
        ' stock since the inventory: purchases, sales, returns, transfers and adjustments; cost in guaraníes
        Assert.Equal({5D, 5D, 1000D, 5000D}, {"Numero1", "Numero2", "Numero3", "Numero4"}.Select(Function(x) N(d.Rows(0), x)))
        ' B002 in branch 1: 17 x 10500 = 178500, as A001 above gives 5 x 1000 = 5000.
        Assert.Equal({17D, 10500D, 178500D}, {"Numero2", "Numero3", "Numero4"}.Select(Function(x) N(d.Rows(1), x)))
        ' Branch 2 values A001 at 2 x 1000 = 2000 and, on the next line, B002 at 2 x 10500 =
        ' 21000, the same unit costs as branch 1.
        Assert.Equal({2D, 2000D}, {"Numero2", "Numero4"}.Select(Function(x) N(d.Rows(2), x)))
        Assert.Equal({2D, 21000D}, {"Numero2", "Numero4"}.Select(Function(x) N(d.Rows(3), x)))
        Dim c = ds.Tables("Cabecera").Rows(0)
        ' Campo10 is the cut-off date passed to the helper.
        Assert.Equal({"TALNO SA", "29/02/2024", "0", "1", "CENTRAL"}, {c("Campo1"), c("Campo10"), c("Campo2"), c("Numero2"), c("Campo3")})

        ' product states of the company, by padded number and by code
        Dim estados = Function(tipo As Byte) inf.infEstadoProducto(tipo).Tables("Detalle").Rows.Cast(Of DataRow).Select(Function(f) f("Campo1") & " " & f("Campo2")).ToList()
        ' With 1 the states sort as numbers, 2 before 10; with 0, on the next line, "10" comes
        ' before "2" as text.
        Assert.Equal({"2 NUEVO", "10 USADO"}, estados(1))
        Assert.Equal({"10 USADO", "2 NUEVO"}, estados(0))
        Assert.Equal("TALNO SA", inf.infEstadoProducto(0).Tables("Cabecera").Rows(0)("Campo1"))
    End Sub

    <Fact>
    Public Sub StockEnCeroSoloSiSePideYValorizadoConElStockALaFecha()
        ' on 31/01/2024 A001 had 6 in CENTRAL, today 5
        Dim d = Stock(NuevoInforme(), "31/01/2024", False).Tables("Detalle")
        ' Numero2 is the stock at the cut-off and Numero1 the current one; Numero4 6000 = 6 x 1000
        ' is valued with the former.
        Assert.Equal({6D, 5D, 6000D}, {"Numero2", "Numero1", "Numero4"}.Select(Function(x) N(d.Rows(0), x)))
        ' before the first purchase everything is 0: no line unless asked for
        Dim ds = Stock(NuevoInforme(), "04/01/2024", False)
        ' The detail is empty, yet the header is still written.
        Assert.Empty(ds.Tables("Detalle").Rows)
        Assert.Single(ds.Tables("Cabecera").Rows)
        ' Asking for zero lines brings back the four branch and product lines of the previous
        ' test, each with Numero2 and Numero4 at 0.
        d = Stock(NuevoInforme(), "04/01/2024", True).Tables("Detalle")
        Assert.Equal(4, d.Rows.Count)
        Assert.All(d.Rows.Cast(Of DataRow), Sub(f) Assert.Equal({0D, 0D}, {N(f, "Numero2"), N(f, "Numero4")}))
    End Sub

    <Fact>
    Public Sub FechaMalEscritaEnLosFiltrosDaMensajeEInformeVacio()
        Dim mostrado As Boolean
        ' The condition holds 31/02/2024, a date that does not exist.
        Dim ds = Servidor.CerrandoMensaje(Function() NuevoInforme().InfMovimientoTransferencias(1, "GUARANIES", "1", 0, "", "", "", "", "", "", "", "",
                                              "", "", "", "", "01/01/2024", "31/02/2024", " AND T.FECHATRANSFERENCIA <= '31/02/2024' ", 1), mostrado)
        ' The flag coming back True shows the error was reported rather than swallowed.
        Assert.True(mostrado)
        ' Both tables still exist after the failure; Tables(name) gives Nothing for a missing
        ' table, and .Rows would then throw.
        Assert.Empty(ds.Tables("Detalle").Rows)
        Assert.Empty(ds.Tables("Cabecera").Rows)
    End Sub

    <Fact>
    Public Sub TransferenciaImpresaQueNoSePuedeLeerMuestraElError()
        ' the transfer without a number can't be read into the header: the error is shown, not dropped
        Dim mostrado As Boolean
        Dim ds = Servidor.CerrandoMensaje(Function() NuevoInforme().ImpTransferencia(2, 0), mostrado)
        Assert.True(mostrado)
        ' The header stays empty; the detail is not checked here.
        Assert.Empty(ds.Tables("Cabecera").Rows)
    End Sub

    ''' <summary>
    ''' Only the cut-off date and the zero-lines switch vary; the condition " AND PS.CODSUCURSAL IN
    ''' (1, 2) " lets through both branches seen in the results.
    ''' </summary>
    Private Shared Function Stock(inf As TalnoTec.Informes, hasta As String, mostrarCero As Boolean) As DataSet
        Return inf.InfStockValorizadoConOpciones(hasta, "CENTRAL", "DEPOSITO", "ROPA", "ROPA", "CABALLERO", "CABALLERO", "VESTIR", "VESTIR",
                                                 "CAMISA", "PANTALON", "UNIDAD", "UNIDAD", "MERCADERIAS", "MERCADERIAS", "", "", "", "", "", "",
                                                 "GUARANIES", "1", 1, 0, mostrarCero, 0D, "", "", "", "", " AND PS.CODSUCURSAL IN (1, 2) ",
                                                 ", CODIGOBARRAORDEN", True, False, 1, 0, 0, 0)
    End Function

End Class
