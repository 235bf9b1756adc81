' Tests of the writes of SentVentas (class Ventas): record, change, delete or void a sale, confirm
' pending sales and their warranties, on data each test writes first (VentasEscrituraDatos).
Imports SentVentas

''' <summary>
''' As a class fixture, one Servidor and its database serve every test here, so rows written by one
''' test remain for the next. That is why each test uses its own product codes and reads the counter
''' relatively (Orden() + 1) instead of expecting fixed numbers.
''' </summary>
Public Class VentasEscrituraPruebas
    Inherits VentasEscrituraDatos
    Implements IClassFixture(Of Servidor)

    Private ReadOnly s As Servidor

    Sub New(s As Servidor)
        Me.s = s
        ' xUnit builds a new instance for each test, so Preparar runs every time and relies on its
        ' EMPRESA check to seed only once.
        Preparar(s)
    End Sub

    ''' <summary>Compares as objects (a Decimal column equals its value whatever its scale).</summary>
    Private Shared Sub Igual(esperado As Object, real As Object)
        ' Expected literals carry the type the query returns, e.g. 10D for a numeric column and a
        ' plain 2 for a COUNT, because a Long and an Integer of the same value do not compare
        ' equal as objects.
        Assert.Equal(esperado, real)
    End Sub

    Private Shared Function Fila(ParamArray valores() As Object) As Object()
        ' Returns its arguments as an Object array so that an expected row can be compared with a
        ' DataRow's ItemArray.
        Return valores
    End Function

    Private Function Orden() As Long
        ' Last number used for voucher 1 on this Ip; a test reads Orden() + 1 before inserting and
        ' expects the insert to use that number.
        Return s.Valor("SELECT ULTIMO FROM DETPC WHERE IP = @p0 AND CODCOMPROBANTE = 1", Ip)
    End Function

    <Fact>
    Public Sub InsertarRegistraVentaCuotasStockPorRolloYCobroConChequeTarjetaYNota()
        Producto(s, 10, 5, 20)
        Producto(s, 11, 6, 8)
        ' Read before the insert, because earlier tests have already moved the counter.
        Dim siguiente = Orden() + 1
        Dim lineas = VentasEscrituraDatos.Lineas()
        ' "2,5" is 2.5 units at 40.000, i.e. 100000. With 3 × 16.666,67 ≈ 50000 for the second
        ' line, the sale comes to the default total of 150000.
        Linea(lineas, 10, 5, "2,5", "40.000")
        Linea(lineas, 11, 6, "3", "16.666,67")
        Dim formas = VentasEscrituraDatos.Formas()
        ' The four forms add up to 150000: 50.000 cash, 30.000 cheque, 40.000 card and 30.000
        ' credit note. That is the sum later checked on CAJAFORMACOBRO.
        Forma(formas, 1, 1, "50.000")
        Forma(formas, 2, 2, "30.000")
        Forma(formas, 3, 3, "40.000")
        Forma(formas, 4, 4, "30.000")
        Dim cheques = VentasEscrituraDatos.Cheques()
        cheques.Rows.Add("2", "3", "1", "778899", "15/08/2025", "Juan Pérez")
        Dim tarjetas = VentasEscrituraDatos.Tarjetas()
        tarjetas.Rows.Add("3", "1", "4111")
        Dim notas = NotasCredito()
        notas.Rows.Add("4", "1501")

        ' Modalidad "1" with two instalments of 75.000, due 1 September and 1 October.
        Dim cod = Insertar(New Ventas, lineas, Cuotas({"75.000", "1", "01/09/2025"}, {"75.000", "2", "01/10/2025"}), 0, "1",
                           formas, cheques, tarjetas, notas)

        Dim venta = s.Tabla("SELECT * FROM VENTAS WHERE CODVENTA = @p0", cod).Rows(0)
        ' The number is branch "001" & stamp point "002" & the counter in seven digits, e.g. 42
        ' gives "0010020000042". NUMVENTATIMBRADO holds the counter alone, and DETPC is left at
        ' it.
        Igual("001002" & siguiente.ToString("0000000"), venta("NUMVENTA"))
        Igual(CDec(siguiente), venta("NUMVENTATIMBRADO"))
        Igual(siguiente, Orden())
        Igual(12345678D, venta("NROTIMBRADO"))
        Igual(#8/1/2025#, venta("FECHAVENTA"))
        Igual(150000D, venta("TOTALGRAVADA"))
        Igual(2.5D, venta("PROMEDIOCOMISION"))
        Igual("Mcal. López 123", venta("DIRENVIO"))
        Assert.True(IsDBNull(venta("CODCHOFER")) AndAlso IsDBNull(venta("CODCLIENTEPROFESIONAL")) AndAlso IsDBNull(venta("CODPEDIDO")))
        Dim det = s.Tabla("SELECT LINEANUMERO, CODPRODUCTO, CANTIDADVENTA, PRECIOVENTABRUTO, NROROLLO, DESCRIPCIONPRODUCTO, NUMORDENFABRICACION FROM VENTASDETALLE WHERE CODVENTA = @p0 ORDER BY LINEANUMERO", cod)
        Igual(Fila(1, 10D, 2.5D, 40000D, 5D, "Tela 10", "OF-7"), det.Rows(0).ItemArray)
        Igual(16666.67D, det.Rows(1)("PRECIOVENTABRUTO"))
        ' Each roll loses what was sold: 20 - 2.5 = 17.5 and 8 - 3 = 5. The ESTADOSTOCK of both
        ' adjustment lines drops to 0.
        Igual(17.5D, Stock(s, 10))
        Igual(5D, Stock(s, 11))
        Igual(0, s.Valor("SELECT SUM(ESTADOSTOCK) FROM AJUSTEDETALLE WHERE CODPRODUCTO IN (10, 11)"))
        Dim fc = s.Tabla("SELECT CODNUMEROCUOTA, FECHAVCTO, IMPORTECUOTA, SALDOCUOTA FROM FACTURACOBRAR WHERE CODVENTA = @p0 ORDER BY CODNUMEROCUOTA", cod)
        ' The second instalment keeps its number and its due date read as dd/MM, and its balance
        ' equals its amount.
        Igual(Fila(2, #10/1/2025#, 75000D, 75000D), fc.Rows(1).ItemArray)
        Igual(2, fc.Rows.Count)

        ' The collection hangs off one CAJAINGRESOS row, whose id links the form, cheque, card and
        ' note rows.
        Dim ingreso = s.Valor("SELECT CODINGRESO FROM CAJAFACTURASCOBRADAS WHERE CODVENTA = @p0", cod)
        Igual(Fila(1D, 1D), s.Tabla("SELECT CODCOBRADOR, CODAPERTURA FROM CAJAINGRESOS WHERE CODINGRESO = @p0", ingreso).Rows(0).ItemArray)
        Igual(150000D, s.Valor("SELECT SUM(IMPORTE) FROM CAJAFORMACOBRO WHERE CODINGRESO = @p0", ingreso))
        Igual(Fila("778899", #8/15/2025#, 30000D, "Juan Pérez"), s.Tabla("SELECT NUMCHEQUE, FECHAVCTO, IMPORTE, LIBRADOR FROM CAJACHEQUESRECIBIDOS WHERE CODINGRESO = @p0", ingreso).Rows(0).ItemArray)
        Igual(Fila("4111", 40000D), s.Tabla("SELECT NUMTARJETA, IMPORTE FROM CAJATARJETAS WHERE CODINGRESO = @p0", ingreso).Rows(0).ItemArray)
        ' The note is stored with voucher code 2 and with its number as given.
        Igual(Fila(2D, "1501", 30000D), s.Tabla("SELECT CODCOMPROBANTE, NUMNOTACREDITO, IMPORTE FROM CAJANOTACREDITO WHERE CODINGRESO = @p0", ingreso).Rows(0).ItemArray)

        ' Audit row of the new sale, found by its number with ALTA 1. IMPORTE is stored as text,
        ' and DETALLE starts with the client's name and the first barcode.
        Dim audit = s.Tabla("SELECT SUCURSAL, MONEDA, IMPORTE, CANTIDADITEMS, DETALLE FROM AUDITORIAMOVIMIENTO WHERE NUMERO = @p0 AND ALTA = 1", venta("NUMVENTA")).Rows(0)
        Igual(Fila("Casa central", "Guaraníes", "75000", 2), audit.ItemArray.Take(4).ToArray())
        Assert.StartsWith("CLIENTE :  Ana Benítez | Detalle de Venta: | Codigo de Barra: B10", audit("DETALLE"))
    End Sub

    <Fact>
    Public Sub LasVersionesAnterioresNumeranConSieteYSeisCifrasSaltandoNumerosUsados()
        ' The two older inserts share voucher 1's counter with insertar. _15022013 pads it to
        ' seven digits under stamp point "003", and _ANTES to six digits under "004".
        Producto(s, 20, 1, 10)
        Dim lineas = VentasEscrituraDatos.Lineas()
        Linea(lineas, 20, 1, "2", "45.000")
        Dim formas = VentasEscrituraDatos.Formas()
        ' 60.000 in cash plus 30.000 by credit note make the fixed 90000 of Insertar15022013, i.e.
        ' 2 × 45.000.
        Forma(formas, 1, 1, "60.000")
        Forma(formas, 2, 4, "30.000")
        Dim notas = NotasCredito()
        notas.Rows.Add("2", "1502")
        Dim siguiente = Orden() + 1

        Dim cod = Insertar15022013(New Ventas, lineas, formas, notas)

        ' e.g. a counter of 50 gives "0010030000050".
        Igual("001003" & siguiente.ToString("0000000"), s.Valor("SELECT NUMVENTA FROM VENTAS WHERE CODVENTA = @p0", cod))
        Igual(8D, Stock(s, 20))
        Dim ingreso = s.Valor("SELECT CODINGRESO FROM CAJAFACTURASCOBRADAS WHERE CODVENTA = @p0", cod)
        ' The note row records form code 4 and the note number as typed.
        Igual(Fila(4D, "1502", 30000D), s.Tabla("SELECT CODFORCOBRO, NUMNOTACREDITO, IMPORTE FROM CAJANOTACREDITO WHERE CODINGRESO = @p0", ingreso).Rows(0).ItemArray)
        Igual(90000D, s.Valor("SELECT SUM(IMPORTE) FROM CAJAFORMACOBRO WHERE CODINGRESO = @p0", ingreso))

        ' The number insertar_ANTES would take next is already used: it goes on to the one after.
        Dim usado = Orden() + 1
        ' Takes the next number ahead of time with a bare VENTAS row (code 900), in the six-digit
        ' form that insertar_ANTES builds.
        s.Ejecutar("INSERT INTO VENTAS (CODVENTA, CODSUCURSAL, CODCOMPROBANTE, NUMVENTA) VALUES (900, 1, 1, @p0)", "001004" & usado.ToString("000000"))
        ' The older inserts read cantidad, so this time one unit is sold.
        lineas.Rows(0)("cantidad") = "1"
        lineas.Rows(0)("LINEAPEDIDO") = DBNull.Value
        ' One instalment, numbered 0, for the whole 45.000.
        cod = InsertarAntes(New Ventas, lineas, Cuotas({"45.000", "0", "01/09/2025"}))

        ' The used number is skipped: the sale takes usado + 1, and the counter is left there.
        Igual("001004" & (usado + 1).ToString("000000"), s.Valor("SELECT NUMVENTA FROM VENTAS WHERE CODVENTA = @p0", cod))
        Igual(usado + 1, Orden())
        ' 8 - 1 = 7.
        Igual(7D, Stock(s, 20))
        Igual(Fila(0, 45000D), s.Tabla("SELECT CODNUMEROCUOTA, IMPORTECUOTA FROM FACTURACOBRAR WHERE CODVENTA = @p0", cod).Rows(0).ItemArray)
        Igual(1, s.Valor("SELECT COUNT(*) FROM AUDITORIAMOVIMIENTO WHERE NUMERO = @p0 AND ALTA = 1", "001004" & (usado + 1).ToString("000000")))
    End Sub

    <Fact>
    Public Sub ConPocoStockLosTresInsertarAvisanYDevuelvenCeroSalvoConStockNegativo()
        ' One unit in stock against a line asking for two.
        Producto(s, 30, 1, 1)
        Dim lineas = VentasEscrituraDatos.Lineas()
        Linea(lineas, 30, 1, "2", "10.000")
        Dim ventas = s.Valor("SELECT COUNT(*) FROM VENTAS")
        Dim antes = Orden()
        Dim mostrado As Boolean

        ' For each of the three versions the test expects a message to be shown and 0 to be
        ' returned.
        Igual(0L, Servidor.CerrandoMensaje(Function() Insertar(New Ventas, lineas), mostrado))
        Assert.True(mostrado)
        Igual(0L, Servidor.CerrandoMensaje(Function() Insertar15022013(New Ventas, lineas, Formas(), NotasCredito()), mostrado))
        Assert.True(mostrado)
        Igual(0L, Servidor.CerrandoMensaje(Function() InsertarAntes(New Ventas, lineas, Cuotas()), mostrado))
        Assert.True(mostrado)
        ' A refusal writes nothing: the number of sales, the counter and the stock all stay as
        ' they were.
        Igual(ventas, s.Valor("SELECT COUNT(*) FROM VENTAS"))
        Igual(antes, Orden())
        Igual(1D, Stock(s, 30))

        ' With stocknegativo "1" the same sale goes through without a message, and the roll goes
        ' below zero: 1 - 2 = -1.
        Dim cod = Servidor.CerrandoMensaje(Function() Insertar(New Ventas, lineas, stocknegativo:="1"), mostrado)
        Assert.False(mostrado)
        Assert.True(cod > 0)
        Igual(-1D, Stock(s, 30))
    End Sub

    <Fact>
    Public Sub ModificarReescribeLineasStockYCuotasYLasComisionesSeActualizan()
        Producto(s, 40, 1, 10)
        Producto(s, 41, 1, 10)
        Dim lineas = VentasEscrituraDatos.Lineas()
        Linea(lineas, 40, 1, "2", "10.000")
        ' 2 × 10.000 on credit in one instalment, leaving 10 - 2 = 8 in stock.
        Dim cod = Insertar(New Ventas, lineas, Cuotas({"20.000", "0", "01/09/2025"}), 0, "1", total:="20000")
        Igual(8D, Stock(s, 40))

        Dim nuevas = VentasEscrituraDatos.Lineas()
        Linea(nuevas, 40, 1, "1", "10.000")
        ' Product 40 drops to 1 unit, and product 41 is added with 3 at 5.000 and a 7% commission.
        ' The total is 10000 + 15000 = 25000, in two instalments of 12.500.
        Linea(nuevas, 41, 1, "3", "5.000", "7")
        Dim v As New Ventas
        Assert.True(Modificar(v, cod, nuevas, Cuotas({"12.500", "1", "01/09/2025"}, {"12.500", "2", "01/10/2025"}), 0, "25000"))

        ' The difference is settled per product: 40 gets one unit back (8 → 9) and 41 loses three
        ' (10 → 7).
        Igual(9D, Stock(s, 40))
        Igual(7D, Stock(s, 41))
        Igual(Fila(2D, 25000D, 3.5D, #8/2/2025#), s.Tabla("SELECT CODCLIENTE, TOTALGRAVADA, PROMEDIOCOMISION, FECHAVENTA FROM VENTAS WHERE CODVENTA = @p0", cod).Rows(0).ItemArray)
        Dim det = s.Tabla("SELECT CODPRODUCTO, CANTIDADVENTA, PORCENCOMI FROM VENTASDETALLE WHERE CODVENTA = @p0 ORDER BY LINEANUMERO", cod)
        Igual(Fila(41D, 3D, 7D), det.Rows(1).ItemArray)
        Igual(2, det.Rows.Count)
        ' The old single instalment is replaced by the two new ones.
        Igual(Fila(2, 25000D), s.Tabla("SELECT COUNT(*), SUM(IMPORTECUOTA) FROM FACTURACOBRAR WHERE CODVENTA = @p0", cod).Rows(0).ItemArray)

        ' Only the second line's commission changes; ModificarComision takes the same header
        ' arguments as Modificar.
        nuevas.Rows(1)("porcencomi") = "8,5"
        Assert.True(v.ModificarComision(cod, 1, 1, 1, 1, 2, 1, "0010020000042", #8/2/2025#, "1", "1", "0", "25000", "0", "0", "0", 1, 0, "1",
                                        nuevas, Cuotas(), "1", Ip, 1, "", "", 1, "0", "0", 0, 1, 1, 0, 1, "3,5", "001"))
        Igual(8.5D, s.Valor("SELECT PORCENCOMI FROM VENTASDETALLE WHERE CODVENTA = @p0 AND CODPRODUCTO = 41", cod))
        ' The audit row carries the form name and the name of client 2, the client the sale now
        ' has.
        Igual(1, s.Valor("SELECT COUNT(*) FROM AUDITORIAMOVIMIENTO WHERE FORMULARIO = 'Ventas - Actualización de Comisión' AND MODIFICA = 1 AND DETALLE = 'CLIENTE : Tienda Sur'"))

        ' "6,25" ends up as 6.25 on the sale. Its audit row holds "6.25" as text and 2 items, one
        ' per grid line.
        Assert.True(v.ActualizaPromedioComision(cod, 1, nuevas, Cuotas(), 1, 1, "0010020000042", 1, "1", "1", "02/08/2025", 2, "Tienda Sur", "6,25", 1))
        Igual(6.25D, s.Valor("SELECT PROMEDIOCOMISION FROM VENTAS WHERE CODVENTA = @p0", cod))
        Igual(Fila("6.25", 2), s.Tabla("SELECT IMPORTE, CANTIDADITEMS FROM AUDITORIAMOVIMIENTO WHERE COMPROBANTE LIKE '%ACTUALIZA PROMEDIO COMISION%'").Rows(0).ItemArray)
    End Sub

    <Fact>
    Public Sub ElCobroGuardaLosNumerosDeTarjetaYNotaComoSeEscribenYLaFechaConDiaMayorADoce()
        Producto(s, 25, 1, 10)
        Dim lineas = VentasEscrituraDatos.Lineas()
        Linea(lineas, 25, 1, "1", "30.000")
        Dim formas = VentasEscrituraDatos.Formas()
        ' A card payment of 20.000 and a note of 10.000 make the 30000 total that insertar
        ' receives.
        Forma(formas, 1, 3, "20.000")
        Forma(formas, 2, 4, "10.000")
        Dim tarjetas = VentasEscrituraDatos.Tarjetas()
        ' The leading zero here and the dash in the note number only survive if both numbers are
        ' kept as text rather than parsed.
        tarjetas.Rows.Add("1", "1", "0411")
        Dim notas = NotasCredito()
        notas.Rows.Add("2", "001-0042")
        Dim ingreso = Function(cod As Long) s.Valor("SELECT CODINGRESO FROM CAJAFACTURASCOBRADAS WHERE CODVENTA = @p0", cod)

        ' The 15th is a day above 12, so it cannot be read as a month, and the time 10:30 has to
        ' be kept as well.
        Dim cods = {Insertar(New Ventas, lineas, formas:=formas, tarjetas:=tarjetas, notas:=notas, total:="30000", fecha:=#8/15/2025 10:30:00#),
                    Insertar15022013(New Ventas, lineas, formas, notas, tarjetas)}
        For Each cod In cods
            Igual("0411", s.Valor("SELECT NUMTARJETA FROM CAJATARJETAS WHERE CODINGRESO = @p0", ingreso(cod)))
            Igual("001-0042", s.Valor("SELECT NUMNOTACREDITO FROM CAJANOTACREDITO WHERE CODINGRESO = @p0", ingreso(cod)))
        Next
        Dim primera = cods(0)
        ' Only the insertar sale is checked for the time; its collection gets the same date and
        ' time.
        Igual(#8/15/2025 10:30:00#, s.Valor("SELECT FECHAVENTA FROM VENTAS WHERE CODVENTA = @p0", primera))
        Igual(#8/15/2025 10:30:00#, s.Valor("SELECT FECINGRESO FROM CAJAINGRESOS WHERE CODINGRESO = @p0", ingreso(primera)))
    End Sub

    <Fact>
    Public Sub SinFilaDeContadorLosTresInsertarNumeranDesdeUnoYCreanElContador()
        ' Vouchers 7, 8 and 9 have no DETPC row, so each insert starts at 1 and leaves a row
        ' holding the number it used.
        Producto(s, 35, 1, 10)
        Dim lineas = VentasEscrituraDatos.Lineas()
        Linea(lineas, 35, 1, "1", "10.000")
        Dim contador = Function(compro As Integer) s.Valor("SELECT ULTIMO FROM DETPC WHERE IP = @p0 AND CODCOMPROBANTE = @p1", Ip, compro)
        Dim numero = Function(cod As Long) s.Valor("SELECT NUMVENTA FROM VENTAS WHERE CODVENTA = @p0", cod)

        Igual("0010020000001", numero(Insertar(New Ventas, lineas, total:="10000", compro:=7)))
        ' The second insert reads the row the first one created, so it gets 2, not 1 again.
        Igual("0010020000002", numero(Insertar(New Ventas, lineas, total:="10000", compro:=7)))
        Igual(2D, contador(7))
        Igual("0010030000001", numero(Insertar15022013(New Ventas, lineas, Formas(), NotasCredito(), compro:=8)))
        Igual(1D, contador(8))
        lineas.Rows(0)("LINEAPEDIDO") = DBNull.Value
        ' _ANTES pads to six digits: "001004000001".
        Igual("001004000001", numero(InsertarAntes(New Ventas, lineas, Cuotas(), compro:=9)))
        Igual(1D, contador(9))
    End Sub

    <Fact>
    Public Sub ModificarAUnaVentaPendienteLeDejaSuStockTomadoSinCuotas()
        Producto(s, 45, 1, 10)
        Dim lineas = VentasEscrituraDatos.Lineas()
        Linea(lineas, 45, 1, "4", "10.000")
        ' The four units are taken at insert: 10 - 4 = 6.
        Dim cod = Insertar(New Ventas, lineas, Cuotas({"40.000", "0", "01/09/2025"}), 0, "1", total:="40000")
        Igual(6D, Stock(s, 45))

        ' Changed twice while pending, the second time to 3: its stock stays taken, as insertar takes it for a pending sale.
        Assert.True(Modificar(New Ventas, cod, lineas, Cuotas({"40.000", "0", "01/09/2025"}), 9, "40000"))
        Igual(6D, Stock(s, 45))
        lineas.Rows(0)("cantidad") = "3"
        Assert.True(Modificar(New Ventas, cod, lineas, Cuotas(), 9, "30000"))

        ' Stock then matches the new quantity: 10 - 3 = 7. The sale stays pending (9) and has no
        ' instalments, even though the first call passed one.
        Igual(7D, Stock(s, 45))
        Igual(9, s.Valor("SELECT ESTADO FROM VENTAS WHERE CODVENTA = @p0", cod))
        Igual(0, s.Valor("SELECT COUNT(*) FROM FACTURACOBRAR WHERE CODVENTA = @p0", cod))
    End Sub

    <Fact>
    Public Sub AnularDevuelveStockYQuitaElCobroYEliminarBorraLaVenta()
        Producto(s, 50, 1, 10)
        Dim lineas = VentasEscrituraDatos.Lineas()
        Linea(lineas, 50, 1, "4", "10.000")
        Dim formas = VentasEscrituraDatos.Formas()
        Forma(formas, 1, 1, "20.000")
        Forma(formas, 2, 2, "20.000")
        Dim cheques = VentasEscrituraDatos.Cheques()
        cheques.Rows.Add("2", "3", "1", "5566", "20/08/2025", "Juan Pérez")
        Dim anulada = Insertar(New Ventas, lineas, formas:=formas, cheques:=cheques, total:="40000")
        Dim ingreso = s.Valor("SELECT CODINGRESO FROM CAJAFACTURASCOBRADAS WHERE CODVENTA = @p0", anulada)
        Dim numero As String = s.Valor("SELECT NUMVENTA FROM VENTAS WHERE CODVENTA = @p0", anulada)
        Igual(6D, Stock(s, 50))

        ' paVentasEli archives the lines, then the sale is voided and later deleted, on the same instance.
        Dim v As New Ventas
        Assert.True(v.InsertarAuditoria(anulada, 1, 2))
        ' One archived line, with action 2 as passed.
        Igual(Fila(1, 2), s.Tabla("SELECT COUNT(*), MAX(ACCION) FROM VENTASDETALLE_ELI WHERE CODVENTA = @p0", anulada).Rows(0).ItemArray)
        Dim mostrado As Boolean
        ' Anular is expected to succeed without showing anything.
        Assert.True(Servidor.CerrandoMensaje(Function() v.Anular(anulada, 1, lineas, Cuotas(), 1, 1, numero, 1, "1", "1", "01/08/2025", 1, "Ana Benítez", "40.000", 1), mostrado))
        Assert.False(mostrado)

        ' ESTADO 1 marks the sale voided. Its four units go back (6 → 10), and its collection rows
        ' are removed from all four cash tables.
        Igual(1, s.Valor("SELECT ESTADO FROM VENTAS WHERE CODVENTA = @p0", anulada))
        Igual(10D, Stock(s, 50))
        For Each tabla In {"CAJAINGRESOS", "CAJAFACTURASCOBRADAS", "CAJAFORMACOBRO", "CAJACHEQUESRECIBIDOS"}
            Igual(0, s.Valor("SELECT COUNT(*) FROM " & tabla & " WHERE CODINGRESO = @p0", ingreso))
        Next
        Igual(Fila("Factura ANULACIÓN DE FACTURAS. ", "ANULACIÓN DE FACTURAS DEL CLIENTE : Ana Benítez", "40.000"),
                     s.Tabla("SELECT COMPROBANTE, DETALLE, IMPORTE FROM AUDITORIAMOVIMIENTO WHERE NUMERO = @p0 AND BAJA = 1", numero).Rows(0).ItemArray)

        ' Already voided (anulado 1): deleting it does not give the stock back a second time.
        Assert.True(v.eliminar(anulada, 1, lineas, Cuotas(), 1, 1, numero, 1, 1, 1, "40.000", "1", "1", 1, "01/08/2025"))
        ' The sale row is gone, and the stock stays at 10.
        Igual(0, s.Valor("SELECT COUNT(*) FROM VENTAS WHERE CODVENTA = @p0", anulada))
        Igual(10D, Stock(s, 50))

        ' A credit sale that is deleted without being voided first (anulado 0).
        Dim credito = Insertar(New Ventas, lineas, Cuotas({"40.000", "0", "01/09/2025"}), 0, "1", total:="40000")
        Igual(6D, Stock(s, 50))
        Dim fc = Cuotas({"40.000", "0", "01/09/2025"})
        ' This time eliminar gives back the four units (6 → 10) and removes the sale, its lines
        ' and its instalment.
        Assert.True(v.eliminar(credito, 1, lineas, fc, 1, 1, "x", 1, 1, 1, "40.000", "1", "1", 0, "01/08/2025"))
        Igual(10D, Stock(s, 50))
        For Each tabla In {"VENTAS", "VENTASDETALLE", "FACTURACOBRAR"}
            Igual(0, s.Valor("SELECT COUNT(*) FROM " & tabla & " WHERE CODVENTA = @p0", credito))
        Next
        ' The audit row is found by the number "x" that was passed to eliminar.
        Dim baja = s.Tabla("SELECT IMPORTE, CANTIDADITEMS, DETALLE FROM AUDITORIAMOVIMIENTO WHERE NUMERO = 'x' AND BAJA = 1").Rows(0)
        Igual(Fila("40000", 1), baja.ItemArray.Take(2).ToArray())
        ' Amounts appear in the text as the grid had them: price 10.000, quantity 4 and item total
        ' 40000.
        Igual("CLIENTE :  Ana Benítez | Detalle de Venta: | Codigo de Barra: B50 | Descripcion del Producto: Tela 50 | Precio de Venta: 10.000 | Cantidad de Venta: 4 | Precio Item: 40000", baja("DETALLE"))
    End Sub

    <Fact>
    Public Sub AnularYModificarMuevenSoloElRolloDeCadaLinea()
        ' Product 58 has two rolls: roll 1 with 2500 and roll 2 with 4.
        Producto(s, 58, 1, 2500)
        s.Ejecutar("INSERT INTO PRODUCTOSUCURSAL (CODPRODUCTO, CODSUCURSAL, NROROLLO, CANTIDAD) VALUES (58, 1, 2, 4)")
        ' Quantity of each roll, roll 1 first.
        Dim rollos = Function() s.Tabla("SELECT CANTIDAD FROM PRODUCTOSUCURSAL WHERE CODPRODUCTO = 58 ORDER BY NROROLLO").Rows.Cast(Of DataRow)().Select(Function(r) r(0)).ToArray()
        Dim lineas = VentasEscrituraDatos.Lineas()
        Linea(lineas, 58, 1, "2", "10.000")
        Dim anulada = Insertar(New Ventas, lineas, total:="20000")
        Dim mostrado As Boolean
        ' Two units are sold from roll 1 and then voided: roll 1 is back at 2500, and roll 2 is
        ' never touched.
        Assert.True(Servidor.CerrandoMensaje(Function() New Ventas().Anular(anulada, 1, lineas, Cuotas(), 1, 1, "", 1, "1", "1", "01/08/2025", 1, "", "20.000", 1), mostrado))
        Igual(Fila(2500D, 4D), rollos())

        ' Changed twice, the second time to a quantity the grid shows with a thousands separator
        Dim cod = Insertar(New Ventas, lineas, total:="30000")
        lineas.Rows(0)("cantidad") = "5"
        Assert.True(Modificar(New Ventas, cod, lineas, Cuotas(), 0, "50000"))
        Igual(Fila(2495D, 4D), rollos())
        ' "1.200" is 1200 in es-PY, so roll 1 holds 2500 - 1200 = 1300, and the line records 1200
        ' on roll 1.
        lineas.Rows(0)("cantidad") = "1.200"
        Assert.True(Modificar(New Ventas, cod, lineas, Cuotas(), 0, "12000000"))
        Igual(Fila(1300D, 4D), rollos())
        Igual(Fila(1200D, 1D), s.Tabla("SELECT CANTIDADVENTA, NROROLLO FROM VENTASDETALLE WHERE CODVENTA = @p0", cod).Rows(0).ItemArray)
    End Sub

    <Fact>
    Public Sub AnularSinLineasYArchivarUnaVentaInexistenteNoHacenNada()
        Producto(s, 55, 1, 10)
        Dim lineas = VentasEscrituraDatos.Lineas()
        Linea(lineas, 55, 1, "1", "10.000")
        Dim cod = Insertar(New Ventas, lineas, total:="10000")
        Dim mostrado As Boolean

        ' With an empty grid, Anular is expected to show a message and return False, and the sale
        ' stays at ESTADO 0.
        Assert.False(Servidor.CerrandoMensaje(Function() New Ventas().Anular(cod, 1, VentasEscrituraDatos.Lineas(), Cuotas(), 1, 1, "", 1, "1", "1", "01/08/2025", 1, "", "0", 1), mostrado))
        Assert.True(mostrado)
        Igual(0, s.Valor("SELECT ESTADO FROM VENTAS WHERE CODVENTA = @p0", cod))

        ' Archiving a sale that does not exist returns False with no message and writes nothing.
        Assert.False(Servidor.CerrandoMensaje(Function() New Ventas().InsertarAuditoria(99999, 1, 1), mostrado))
        Assert.False(mostrado)
        Igual(0, s.Valor("SELECT COUNT(*) FROM VENTASDETALLE_ELI WHERE CODVENTA = 99999"))
    End Sub

    ''' <summary>
    ''' Input of ModificaEstado: one row per pending sale. autorizado marks the sales to confirm;
    ''' the other columns give each sale's instalment count, days per instalment, decimals, starting
    ''' date and total.
    ''' </summary>
    Private Function Generar() As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("autorizado", GetType(Boolean))
        dt.Columns.Add("codventa", GetType(Long))
        dt.Columns.Add("NumeroCuotas", GetType(Integer))
        dt.Columns.Add("DiasVencimiento", GetType(Integer))
        dt.Columns.Add("CantDecimales", GetType(Integer))
        dt.Columns.Add("PrimerVencimiento", GetType(Date))
        dt.Columns.Add("TotalFactura", GetType(Decimal))
        Return dt
    End Function

    <Fact>
    Public Sub SeConfirmanLasVentasPendientesConSusCuotasYSeDaLaGarantia()
        Producto(s, 60, 1, 10)
        Dim lineas = VentasEscrituraDatos.Lineas()
        Linea(lineas, 60, 1, "1", "100.000")
        ' Two pending sales (estado 9) of 100.000 each.
        Dim pendiente = Insertar(New Ventas, lineas, estado:=9, modalidad:="1", total:="100000")
        Dim otra = Insertar(New Ventas, lineas, estado:=9, modalidad:="1", total:="100000")

        Dim v As New Ventas
        Dim dt = Generar()
        ' The fragment is appended to the query, narrowing it to the two sales in code order.
        Using dr = v.CargarComprobantes(1, " AND V.CODVENTA IN (" & pendiente & ", " & otra & ") ORDER BY V.CODVENTA")
            Do While dr.Read()
                Igual("Ana Benítez", dr("NOMBRECLIENTE"))
                ' Only pendiente is marked as authorized. Each row asks for 3 instalments with no
                ' decimals, the client's 30 days, the sale date and the taxed plus exempt total.
                dt.Rows.Add(dr("CODVENTA") = pendiente, dr("CODVENTA"), 3, dr("DIASVENCIMIENTO"), 0, dr("FECHAVENTA"),
                            dr("TOTALGRAVADA") + dr("TOTALEXENTA"))
            Loop
        End Using
        Igual(2, dt.Rows.Count)

        Assert.True(v.ModificaEstado(dt, 1, 1))

        ' The authorized sale becomes 0, while the other stays pending and gets no instalments.
        Igual(Fila(0, 9), {s.Valor("SELECT ESTADO FROM VENTAS WHERE CODVENTA = @p0", pendiente), s.Valor("SELECT ESTADO FROM VENTAS WHERE CODVENTA = @p0", otra)})
        Dim fc = s.Tabla("SELECT CODNUMEROCUOTA, FECHAVCTO, IMPORTECUOTA FROM FACTURACOBRAR WHERE CODVENTA = @p0 ORDER BY CODNUMEROCUOTA", pendiente)
        ' 100000 / 3 with no decimals gives 33333 for the first instalment and the remainder,
        ' 33334, for the last. The due dates are 1 August + 30 days = 31 August for the first, and
        ' + 90 days = 30 October for the third.
        Igual(Fila(1, #8/31/2025#, 33333D), fc.Rows(0).ItemArray)
        Igual(Fila(3, #10/30/2025#, 33334D), fc.Rows(2).ItemArray)
        Igual(0, s.Valor("SELECT COUNT(*) FROM FACTURACOBRAR WHERE CODVENTA = @p0", otra))

        Dim garantias As New DataTable
        For Each c In {"CODPRODUCTO", "SERIE", "GARANTIA", "TIPOGARANTIA", "FECINIGARANTIA", "FECFINGARANTIA"}
            garantias.Columns.Add(c, GetType(String))
        Next
        ' Product 60 with a serial number and 12 months of warranty from 1 August, with no end
        ' date.
        garantias.Rows.Add("60", "SN-001", "12", "MESES", "01/08/2025", "")
        Assert.True(v.GenerarGarantia(pendiente, "0", "2", 1, 1, garantias))

        ' Giving the warranty also marks the sale as delivered.
        Igual(1, s.Valor("SELECT ENTREGADO FROM VENTAS WHERE CODVENTA = @p0", pendiente))
        Dim g = s.Tabla("SELECT CODPRODUCTO, SERIE, GARANTIA, FECINIGARANTIA, FECFINGARANTIA, CODCLIENTEMAYORISTA, CODCLIENTEFINAL FROM VENTASGARANTIA WHERE CODVENTA = @p0", pendiente)
        ' The empty end date is stored as NULL. The test expects client 2 as the wholesale client
        ' and no final client.
        Igual(Fila(60D, "SN-001", 12, #8/1/2025#, DBNull.Value, 2D, DBNull.Value), g.Rows(0).ItemArray)
        Igual(1, s.Valor("SELECT COUNT(*) FROM AUDITORIATABLA WHERE TABLA = 'Ventas Garantía' AND CODIGO = @p0 AND ALTA = 1", CStr(pendiente)))
    End Sub

    <Fact>
    Public Sub ConfirmarConPuntoDecimalEnLaConfiguracionGuardaLasCuotasConSusDecimales()
        Producto(s, 62, 1, 10)
        Dim lineas = VentasEscrituraDatos.Lineas()
        Linea(lineas, 62, 1, "1", "100.000")
        Dim cod = Insertar(New Ventas, lineas, estado:=9, modalidad:="1", total:="100000")
        Dim dt = Generar()
        ' Three instalments of 100000 with 2 decimals.
        dt.Rows.Add(True, cod, 3, 30, 2, #8/1/2025#, 100000D)
        Dim hilo = Threading.Thread.CurrentThread
        Dim cultura = hilo.CurrentCulture
        ' A clone of the current culture with '.' for decimals and ',' for thousands, so only this
        ' thread changes and the original can be put back.
        Dim punto = CType(cultura.Clone(), Globalization.CultureInfo)
        punto.NumberFormat.NumberDecimalSeparator = "."
        punto.NumberFormat.NumberGroupSeparator = ","
        hilo.CurrentCulture = punto
        ' The Finally block restores the culture even when the call throws, because the same
        ' thread goes on to run other tests.
        Try
            Assert.True(New Ventas().ModificaEstado(dt, 1, 1))
        Finally
            hilo.CurrentCulture = cultura
        End Try

        Dim fc = s.Tabla("SELECT IMPORTECUOTA FROM FACTURACOBRAR WHERE CODVENTA = @p0 ORDER BY CODNUMEROCUOTA", cod)
        ' 100000 / 3 = 33333.33 for the first two instalments, and the last takes the remainder,
        ' 33333.34; all three keep their decimals.
        Igual({33333.33D, 33333.33D, 33333.34D}, fc.Rows.Cast(Of DataRow)().Select(Function(r) r(0)).ToArray())
    End Sub

    <Fact>
    Public Sub ConfirmarConCeroCuotasMuestraElErrorYNoConfirmaNada()
        Producto(s, 65, 1, 10)
        Dim lineas = VentasEscrituraDatos.Lineas()
        Linea(lineas, 65, 1, "1", "50.000")
        Dim cod = Insertar(New Ventas, lineas, estado:=9, modalidad:="1", total:="50000")
        Dim dt = Generar()
        ' Zero instalments for the sale.
        dt.Rows.Add(True, cod, 0, 30, 0, #8/1/2025#, 50000D)
        Dim mostrado As Boolean

        ' The test expects a message and False, and the sale left pending at 9.
        Assert.False(Servidor.CerrandoMensaje(Function() New Ventas().ModificaEstado(dt, 1, 1), mostrado))

        Assert.True(mostrado)
        Igual(9, s.Valor("SELECT ESTADO FROM VENTAS WHERE CODVENTA = @p0", cod))
    End Sub

End Class
