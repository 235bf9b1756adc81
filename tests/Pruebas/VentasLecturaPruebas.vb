' Tests of the reads of SentVentas (class Ventas) on the SQL Server stand-in: sales, what a sale is
' made from, a receipt's payments, products/prices/stock and settings. Data from VentasLecturaDatos.
Public Class VentasLecturaPruebas
    Implements IClassFixture(Of Servidor)

    ''' <summary>
    ''' The one Servidor instance that xUnit builds for this class through IClassFixture and shares
    ''' among all of its tests.
    ''' </summary>
    Private ReadOnly s As Servidor

    ''' <summary>
    ''' xUnit makes a new instance of the test class for each test, so PrepararLecturas runs with
    ''' the shared server before every test.
    ''' </summary>
    Sub New(s As Servidor)
        Me.s = s
        PrepararLecturas(s)
    End Sub

    <Fact>
    Public Sub LeeLasVentasSusLineasYCuotas()
        Dim v As New SentVentas.Ventas
        ' The codes are sorted before comparing, so the order the rows come back in is not
        ' checked. Sale 102 is missing for company 1.
        Assert.Equal({100D, 101D, 103D, 104D}, Columna(v.DsRecorrerCodigo(1, 0).Tables(0), "codventa").Cast(Of Decimal).OrderBy(Function(x) x))
        ' With the delivered filter at 0, the same listing narrows to sales 100 and 104.
        Assert.Equal({100D, 104D}, Columna(v.DsRecorrerCodigoEntregado(1, 0, 0).Tables(0), "codventa").Cast(Of Decimal).OrderBy(Function(x) x))
        Assert.Equal({101D, 103D}, Columna(v.DsRecorrerCodigoSursalPertenece(1, 0, "2").Tables(0), "codventa").Cast(Of Decimal).OrderBy(Function(x) x))
        ' Branch "2" with delivered 1 keeps only 103. That is the one code in the branch "2" list
        ' that is not in the delivered-0 list.
        Assert.Equal({103D}, Columna(v.DsRecorrerCodigoSursalPerteneceEntregado(1, 0, "2", 1).Tables(0), "codventa").Cast(Of Decimal))

        Dim c = v.DsRecorrerDescripcion(100, 1).Tables(0)
        Assert.Equal(1, c.Rows.Count)
        Dim f = c.Rows(0)
        ' Dates come back as dd/MM/yyyy text. NUMPEDIDO is built from the order's type and number:
        ' order 300 has type "PD" and number "45" (see the pedido test), which gives "PEDIDO PD -
        ' Nº 45".
        Assert.Equal({"15/03/2024", "0010010000001", "ANA", "C01", "ROSA DIAZ", "P02", "DR. PAZ", "GS", "CENTRAL", "FC", "CONTADO", "MINORISTA", "LUIS", "RUTA UNO", "V6", "PEDIDO PD - Nº 45"},
                     {f!FECHAVENTA, f!NUMVENTA, f!USUARIO, f!NUMCLIENTE, f!NOMBRECLIENTE, f!NUMCLIENTEPROFESIONAL, f!NOMBRECLIENTEPROFESIONAL, f!NUMMONEDA, f!DESSUCURSAL,
                      f!NUMTIPOCOMPRO, f!DESCONDICION, f!DESLISTA, f!DESCHOFER, f!DESRUTA, f!NUMVENDEDOR, f!NUMPEDIDO})
        ' Boxed values compare equal only when their types match. The D suffixes therefore also
        ' check that these columns are Decimal.
        Assert.Equal({2D, 300D, 180000D, 2000D}, {f!CODCLIENTEPROFESIONAL, f!CODPEDIDO, f!TOTALGRAVADA, f!TOTALDESCUENTO})
        ' CInt makes the check pass whatever numeric type CUOTAS has. Its value of 2 agrees with
        ' the two installments read below.
        Assert.Equal(2, CInt(f!CUOTAS))

        Dim d = v.DsRecorrerDetalle(100)
        Igual(d, "CODPRODUCTO", 10D, 20D)
        Igual(d, "CANTIDAD", 2.5D, 1D)
        ' Product 20's line carries an average cost of 0.
        Igual(d, "COSTOPROMEDIO", 42000D, 0D)
        Igual(d, "DESC", 0D, 5D)
        Igual(d, "DESPRODUCTO", "REMERA ROJA", "PANTALON")
        Igual(d, "CODSUCURSAL", 1D, 1D)
        ' An Integer literal is used here, unlike the Decimal columns above.
        Igual(d, "CLIENTEEXENTO", 1, 1)

        Dim r = Leer(v.drDetalle(100))
        Igual(r, "CODPRODUCTO", 10D, 20D)
        ' Only product 10's line has a roll, 501. The other line reads DBNull rather than 0.
        Igual(r, "NROROLLO", 501D, DBNull.Value)
        Igual(r, "LINEAPEDIDO", 1, 0)
        ' A line without a production order reads an empty string, not DBNull.
        Igual(r, "ORDENFABRICACION", "OF-7", "")
        Igual(r, "GARANTIA", 6, 0)
        Igual(r, "COHEFICIENTE", 11D, 0D)

        Dim cuotas = v.DsRecorrerCuotas(100)
        Assert.Equal("COBRANZA", cuotas.TableName)
        Assert.Equal({1, 2}, Columna(cuotas, "CUOTA").Cast(Of Integer).OrderBy(Function(x) x))
        ' Two installments of 98000 each, 196000 in all.
        Igual(cuotas, "IMPORTE", 98000D, 98000D)
        Dim fc = Leer(v.drfaccob(100))
        ' The due dates fall exactly one month apart, 15 April and 15 May.
        Assert.Equal({New Date(2024, 4, 15), New Date(2024, 5, 15)}, Columna(fc, "vencimiento").Cast(Of Date).OrderBy(Function(x) x))

        Assert.Equal(2L, v.DevuelveMoneda(101))
        ' An unknown sale gives currency 0 rather than failing.
        Assert.Equal(0L, v.DevuelveMoneda(999))
    End Sub

    <Fact>
    Public Sub LeeElPedidoElPresupuestoYElAjusteDeLosQueSaleUnaVenta()
        Dim v As New SentVentas.Ventas
        Dim p = Leer(v.drDetallePresupuesto(400)).Rows(0)
        Assert.Equal({400D, 10D, 3D, 10D, 6.3D}, {p!CODPRESUPUESTO, p!CODPRODUCTO, p!CANTIDADVENTA, p!DESC, p!PRECIOVENTANETO})
        Assert.Equal("REMERA ROJA", p!DESPRODUCTO)
        ' Table and column names are passed as text. Number "7" for company "1" gives state 2.
        Assert.Equal(2L, v.Validar_Presupuesto("CODPRESUPUESTO", "PRESUPUESTOVENTAS", "NUMPRESUPUESTO", "7", "1"))

        Dim c = v.RecorrerDescripcionPedido(300).Rows(0)
        Assert.Equal({"10/03/2024", "45", "ROSA DIAZ", "PD", "CENTRAL", "CONTADO", "MINORISTA", "ANA"},
                     {c!FECHAPEDIDO, c!NUMPEDIDO, c!NOMBRECLIENTE, c!NUMTIPOCOMPRO, c!DESSUCURSAL, c!DESCONDICION, c!DESLISTA, c!USUARIO})
        Dim d = v.RecorrerDetallePedido(300)
        Igual(d, "CODPRODUCTO", 10D, 20D)
        Igual(d, "CANTIDADPEDIDO", 2D, 1D)
        Igual(d, "COSTOPROMEDIO", 0D, 85000D)
        Igual(d, "DESCUENTOLINEA", 5D, 0D)
        Igual(d, "PORCENTAJEIVA", 10D, 0D)

        ' For the adjustment, NUMAJUSTE is Decimal (12D) while ESTADOSTOCK is Integer (0).
        Dim a = v.DsRecorrerDescripcionNARCISO(500, 1).Rows(0)
        Assert.Equal({"01/03/2024", "AJ", "INVENTARIO", "GS", "ANA"}, {a!FECHAAJUSTE, a!NUMTIPOCOMPRO, a!DESCONCEPTO, a!NUMMONEDA, a!USUARIO})
        Assert.Equal(12D, a!NUMAJUSTE)
        Assert.Equal(0, a!ESTADOSTOCK)
        Dim l = Leer(v.drDetalleNARCISO(500))
        Assert.Equal(1, l.Rows.Count)
        Assert.Equal({10D, 4D, 501D, 42000D}, {l.Rows(0)!CODPRODUCTO, l.Rows(0)!CANTIDADVENTA, l.Rows(0)!NROROLLO, l.Rows(0)!COSTOPROMEDIO})
    End Sub

    <Fact>
    Public Sub LeeLasFormasDeCobroChequesTarjetasYNotasDeCreditoDeUnRecibo()
        Dim v As New SentVentas.Ventas
        Dim fc = v.DsRecorrerFormasCobro(700)
        ' One row per payment line, in order: cash, cheque, card and credit note.
        Igual(fc, "LINEA", 1, 2, 3, 4)
        Igual(fc, "NUMFORCOBRO", "EF", "CH", "TC", "NC")
        Igual(fc, "IMPORTE", 20000.5D, 60000D, 30000D, 10000D)
        ' NUMEROCAJA is text while NUMCAJA is a Decimal code, both on the first row.
        Assert.Equal({"CAJA-01", 1D, "GS"}, {fc.Rows(0)!NUMEROCAJA, fc.Rows(0)!NUMCAJA, fc.Rows(0)!NUMMONEDA})

        Dim ch = v.DsRecorrerCheque(700).Rows.Cast(Of DataRow).Single()
        ' Single() proves receipt 700 has exactly one cheque. Its LINEA 2 is the "CH" line of the
        ' payment forms.
        Assert.Equal({2, 1D, "BANCO UNO", "CH-0099", "AL DIA", "ROSA DIAZ", "01/04/2024"}, {ch!LINEA, ch!CODBANCO, ch!BANCO, ch!NUMERO, ch!DESESTADO, ch!LIBRADOR, ch!VENCIMIENTO})
        Dim t = v.DsRecorrerTarjeta(700).Rows.Cast(Of DataRow).Single()
        ' ItemArray fixes both the columns and their order: line, card code, card name, number.
        ' LINEA 3 is the "TC" line.
        Assert.Equal({3, 1D, "VISA", "4111"}, t.ItemArray)
        Dim nc = v.DsRecorrerNotaCredito(700).Rows.Cast(Of DataRow).Single()
        ' LINEA 4 ties the credit note to the "NC" payment line.
        Assert.Equal({4, "NC-5"}, nc.ItemArray)
    End Sub

    <Fact>
    Public Sub LeeProductosPreciosYStock()
        Dim v As New SentVentas.Ventas
        Dim p = v.ProductoDatos(10).Rows.Cast(Of DataRow).Single()
        ' Eight columns in a fixed order, compared through ItemArray.
        Assert.Equal({"REMERA ROJA", 1D, 5D, 40000D, 45000D, 42000D, 10D, 11D}, p.ItemArray)

        Dim t = v.Productos_Datos(10, 1, 1, 1, 1).Tables(0)
        Assert.Equal(2, t.Rows.Count)
        Dim f = t.Rows(0)
        Assert.Equal({"REMERA ROJA", "MINORISTA", "REMERAS", "IVA 10", "GUARANIES", "D5"}, {f!DESPRODUCTO, f!DESLISTA, f!DESFAMILIA, f!DESIVA, f!DESMONEDA, f!NUMDESCUENTO})
        ' A missing line or sales account reads as an empty string.
        Assert.Equal({"", ""}, {f!DESLINEA, f!NUMCTAVTA})
        ' Both rows of Productos_Datos carry 50000, while ProductoPrecio below returns the two
        ' distinct prices 50000 and 45000.
        Assert.Equal({10D, 11D, 5D, 50000D, 50000D}, {f!PORCENTAJEIVA, f!COHEFICIENTEIVA, f!PORCENTAJEDESCUENTO, f!PRECIOVENTA, t.Rows(1)!PRECIOVENTA})

        Dim pr = v.ProductoPrecio(10, 1, 1)
        Assert.Equal({50000D, 45000D}, Columna(pr, "PRECIOVENTA").Cast(Of Decimal).OrderByDescending(Function(x) x))
        Dim pp = v.Producto_Precio(20, 1, 1).Tables(0).Rows.Cast(Of DataRow).Single()
        Assert.Equal({20D, 1D, 1D, 1D, 1D, 0D}, pp.ItemArray)

        ' Column and table names are passed in. The row holds code, number and description.
        Dim o = v.OrdenPrioridad("CODPRIORIDAD", "NUMPRIORIDAD", "DESPRIORIDAD", "PRECIOPRIORIDAD", 1).Tables(0).Rows.Cast(Of DataRow).Single()
        Assert.Equal({1D, "P1", "PRINCIPAL"}, o.ItemArray)

        Assert.Equal({7.5D, 3D}, Columna(Leer(v.Producto_Sucursal(10, 1)), "CANTIDAD").Cast(Of Decimal).OrderByDescending(Function(x) x))
        ' Passing "502" narrows product 10's stock rows to the single quantity 3.
        Igual(Leer(v.Producto_Sucursal25(10, 1, "502")), "CANTIDAD", 3D)
        Dim e = v.Existencia_total_Producto(10, 1).Tables(0)
        ' Rows are grouped by NUMSUCURSAL, the quantities are summed per group, and groups are
        ' ordered by key. The first branch totals 10.5 and the second 4.
        Assert.Equal({10.5D, 4D}, e.Rows.Cast(Of DataRow).GroupBy(Function(x) CStr(x!NUMSUCURSAL)).OrderBy(Function(g) g.Key).Select(Function(g) g.Sum(Function(x) CDec(x!CANTIDAD))))
        ' A product with no stock gives an empty table, not an error.
        Assert.Equal(0, v.Existencia_total_Producto(20, 1).Tables(0).Rows.Count)
    End Sub

    <Fact>
    Public Sub LeeLaConfiguracionLosIvaYLosDescuentosDeLaEmpresa()
        Dim v As New SentVentas.Ventas
        Dim c = Leer(v.BuscarConfiguracion(1)).Rows.Cast(Of DataRow).Single()
        Assert.Equal({30, 5D, 1, 0, 1, 2.5D, 0D}, {c!VENCIMIENTOFACTURA, c!PORCIENTODESCUENTO, c!CONTROLLIMITE, c!MODIFICAPRECIO, c!STOCKNEGATIVO, c!PORCINTERESCRED, c!CLIENTE})
        Dim iva = v.DsIva(1).Tables(0)
        Assert.Equal({10D, 0D}, Columna(iva, "PORCENTAJEIVA").Cast(Of Decimal).OrderByDescending(Function(x) x))
        Igual(iva, "IMPORTE", 0D, 0D)
        Igual(v.DsDescuento(1).Tables(0), "PORCENTAJEDESCUENTO", 5D)
        ' Company 2 has no IVA rows.
        Assert.Equal(0, v.DsIva(2).Tables(0).Rows.Count)
    End Sub

    <Fact>
    Public Sub CadaReciboTraeSoloSusCheques()
        Dim v As New SentVentas.Ventas
        ' Receipt 701 also has a cheque, yet receipt 700 still reads only its own.
        Assert.Equal("CH-0099", v.DsRecorrerCheque(700).Rows.Cast(Of DataRow).Single()!NUMERO)
        Dim ch = v.DsRecorrerCheque(701).Rows.Cast(Of DataRow).Single()
        ' A cheque with no state reads DBNull in DESESTADO.
        Assert.Equal({1, "CH-0100", DBNull.Value, "02/05/2024"}, {ch!LINEA, ch!NUMERO, ch!DESESTADO, ch!VENCIMIENTO})
        Assert.Equal(0, v.DsRecorrerTarjeta(701).Rows.Count)
    End Sub

    <Fact>
    Public Sub UnaVentaSinProfesionalNiPedidoLosDejaEnBlancoYUnaOcultaNoSeLee()
        Dim v As New SentVentas.Ventas
        Dim f = v.DsRecorrerDescripcion(104, 1).Tables(0).Rows(0)
        ' With no professional and no order, codes read 0, names read "", NUMPEDIDO reads "SIN
        ' PEDIDO", DESRUTA is a single space and DESCHOFER is DBNull.
        Assert.Equal({0D, "", "", 0D, "SIN PEDIDO", 0D, " ", DBNull.Value}, {f!CODCLIENTEPROFESIONAL, f!NUMCLIENTEPROFESIONAL, f!NOMBRECLIENTEPROFESIONAL, f!CODPEDIDO, f!NUMPEDIDO, f!CODRUTA, f!DESRUTA, f!DESCHOFER})
        ' Sale 102, also absent from the listings above, gives no description row.
        Assert.Equal(0, v.DsRecorrerDescripcion(102, 1).Tables(0).Rows.Count)
        ' Branch "001" includes sale 104 among codes above 103.
        Assert.Equal({104D}, v.DsRecorrerCodigoSursalPertenece(1, 0, "001").Tables(0).Rows.Cast(Of DataRow).Select(Function(x) CDec(x(0))).Where(Function(x) x > 103))
    End Sub

    <Fact>
    Public Sub ElDetalleDeUnPresupuestoTraeSuMonedaYNoRedondeaElCostoDeLaVentaLeidaDespues()
        Dim v As New SentVentas.Ventas
        Dim f = v.DsRecorrerDetalle(400, 1).Rows.Cast(Of DataRow).Single()
        ' The overload with a second argument of 1 reads the quote's lines, with quote currency 2
        ' and exchange rate 7300.
        Assert.Equal({400D, 3D, 0D, 10D, 2D, 7300D, 1D, 1}, {f!CODPRESUPUESTO, f!CANTIDAD, f!COSTOPROMEDIO, f!DESC, f!MONEDAPRESUPUESTO, f!COTIZACION, f!CODMONEDA, f!CLIENTEEXENTO})
        Dim d = v.DsRecorrerDetalle(104).Rows.Cast(Of DataRow).Single()
        ' The cost stays 42000.75, neither rounded to 42001 nor cut to 42000.
        Assert.Equal({104D, 42000.75D, 1D}, {d!CODVENTA, d!COSTOPROMEDIO, d!CODSUCURSAL})
    End Sub

    <Fact>
    Public Sub ValidarPresupuestoDaElPrimerEstadoDelNumeroOCero()
        Dim v As New SentVentas.Ventas
        ' Number "8" gives state 3. An unknown number or another company gives 0.
        Assert.Equal(3L, v.Validar_Presupuesto("CODPRESUPUESTO", "PRESUPUESTOVENTAS", "NUMPRESUPUESTO", "8", "1"))
        Assert.Equal(0L, v.Validar_Presupuesto("CODPRESUPUESTO", "PRESUPUESTOVENTAS", "NUMPRESUPUESTO", "99", "1"))
        Assert.Equal(0L, v.Validar_Presupuesto("CODPRESUPUESTO", "PRESUPUESTOVENTAS", "NUMPRESUPUESTO", "7", "2"))
    End Sub

    <Fact>
    Public Sub LosPreciosSinSucursalSonLosMismosYCadaLecturaReemplazaLaAnterior()
        Dim v As New SentVentas.Ventas
        Dim pr = v.ProductoPrecio(10, 1, 0)
        Assert.Equal(2, pr.Rows.Count)
        ' The same DataTable object comes back on the next call. Its rows are replaced, so pr now
        ' holds product 20's single row.
        Assert.Same(pr, v.ProductoPrecio(20, 1, 0))
        Assert.Equal({20D, 1D, 1D, 1D, 0D}, pr.Rows.Cast(Of DataRow).Single().ItemArray)
        ' With an unknown product, the reused table ends empty.
        Assert.Equal(0, v.ProductoPrecio(30, 1, 1).Rows.Count)
    End Sub

    <Fact>
    Public Sub UnCodigoDeEmpresaDemasiadoLargoMuestraElErrorYNoDaPrecios()
        Dim v As New SentVentas.Ventas
        Dim mostrado As Boolean
        ' CerrandoMensaje runs the call and sets mostrado when a message was shown. 80012345678
        ' exceeds Int32's 2,147,483,647 maximum.
        Dim ds = Servidor.CerrandoMensaje(Function() v.Producto_Precio(10, 80012345678L, 1), mostrado)
        Assert.True(mostrado)
        Assert.Null(ds)
        Dim dt = Servidor.CerrandoMensaje(Function() v.ProductoPrecio(10, 80012345678L, 1), mostrado)
        Assert.True(mostrado)
        ' Unlike Producto_Precio, which gives Nothing, ProductoPrecio still returns a table, here
        ' with no rows.
        Assert.Equal(0, dt.Rows.Count)
    End Sub

End Class
