' Tests of SentPedidotransferencia: stock adjustments by roll through PedidoTransferencia, on the
' SQL Server stand-in. Reference rows and the lines grid come from PedidoTransferenciaDatos.
Public Class PedidoTransferenciaPruebas
    Implements IClassFixture(Of Servidor)

    ''' <summary>
    ''' The fixture that xUnit shares across every test of this class, so all tests here write into
    ''' one database and pick their own adjustment keys, numbers and rolls.
    ''' </summary>
    Private ReadOnly s As Servidor

    ''' <summary>
    ''' xUnit builds a new instance for each test, so Preparar runs each time, but it returns at
    ''' once when EMPRESA already has a row. The reference rows are therefore written only by the
    ''' first test that runs.
    ''' </summary>
    Sub New(s As Servidor)
        Me.s = s
        Preparar(s)
    End Sub

    ''' <summary>
    ''' Assert.Equal(1, ...) fails on zero rows and on duplicates, so each test must use its own
    ''' number. NUMERO is matched as the exact text the tests pass, trailing space included.
    ''' </summary>
    Private Function Auditoria(alta As Integer, modifica As Integer, baja As Integer, numero As String) As DataRow
        Dim dt = s.Tabla("SELECT * FROM AUDITORIAMOVIMIENTO WHERE ALTA = @p0 AND MODIFICA = @p1 AND BAJA = @p2 AND NUMERO = @p3", alta, modifica, baja, numero)
        Assert.Equal(1, dt.Rows.Count)
        Return dt.Rows(0)
    End Function

    <Fact>
    Public Sub Insertar_NumeraSaltandoLosUsadosGrabaLineasMueveStockPorRolloYAudita()
        ' NUMAJUSTE 150 and 151 are taken for voucher type 5, and 152 only for type 6. Insertar
        ' asks for "150", skips the two taken numbers and settles on 152, so only numbers of the
        ' same voucher type count as used.
        s.Ejecutar("INSERT INTO AJUSTE (CODAJUSTE, CODEMPRESA, CODCOMPROBANTE, NUMAJUSTE) VALUES (900, 1, 5, 150), (901, 1, 5, 151), (902, 1, 6, 152)")
        ' Roll 7 gets the line's 1234.5: 100 + 1234.5 = 1334.5. Roll 9 of the same product stays
        ' at 50, which shows that stock moves by roll and not by product.
        s.Ejecutar("INSERT INTO PRODUCTOSUCURSAL (CODPRODUCTO, CODSUCURSAL, NROROLLO, CANTIDAD, STOCKINICIAL) VALUES (10, 1, 7, 100, 100), (10, 1, 9, 50, 50)")
        ' The expected key is worked out before the call from the whole table, which holds rows
        ' from other tests, because the new key follows the highest CODAJUSTE of any company.
        Dim esperado = CLng(s.Valor("SELECT MAX(CODAJUSTE) FROM AJUSTE")) + 1

        ' The header and the grid arrive as typed text. The date is read day first (15 March), the
        ' rate uses a dot ("7300.5"), and grid numbers use es-PY separators: "1.234,5" becomes
        ' 1234.5 and "12.000,25" becomes 12000.25.
        Dim codigo = New SentPedidotransferencia.PedidoTransferencia().Insertar(1, 1, 4, 1, 1, 5, "150", "15/03/2024", "1", "7300.5", 3, 1, "11751750.5",
            Lineas({10L, 7L, "1.234,5", "9.500"}, {11L, 8L, "2", "12.000,25"}), Ip)

        Assert.Equal(esperado, codigo)
        Dim a = s.Tabla("SELECT * FROM AJUSTE WHERE CODAJUSTE = @p0", codigo).Rows(0)
        Assert.Equal(152D, CDec(a!NUMAJUSTE))
        Assert.Equal(New Date(2024, 3, 15), CDate(a!FECHAAJUSTE))
        Assert.Equal({1D, 4D, 1D, 1D, 5D, 3D}, {a!CODMONEDA, a!CODUSUARIO, a!CODEMPRESA, a!CODSUCURSAL, a!CODCOMPROBANTE, a!CODCONCEPTO})
        Assert.Equal(1, CInt(a!TIPOAJUSTE))
        Assert.Equal(7300.5D, CDec(a!COTIZACION2))
        Assert.Equal(11751750.5D, CDec(a!TOTALCOSTOAJUSTE))
        Dim d = s.Tabla("SELECT CODPRODUCTO, CANTIDADAJUSTE, COSTOPROMEDIO, COSTOULTIMO, NROROLLO FROM AJUSTEDETALLE WHERE CODAJUSTE = @p0 ORDER BY LINEANUMERO", codigo)
        ' COSTOPROMEDIO and COSTOULTIMO both hold 9500 because Lineas writes the same text into
        ' Costo and costopromedio.
        Assert.Equal({10D, 1234.5D, 9500D, 9500D, 7D}, d.Rows(0).ItemArray)
        Assert.Equal({11D, 2D, 12000.25D, 12000.25D, 8D}, d.Rows(1).ItemArray)
        Assert.Equal(1334.5D, Stock(s, 10, 7, 1))
        Assert.Equal(50D, Stock(s, 10, 9, 1))
        ' Product 11 had no row for roll 8 in branch 1, so a new row is created with the quantity
        ' 2, STOCKINICIAL 0 and ULTIMOINVENTARIO set to the adjustment date.
        Dim nuevo = s.Tabla("SELECT CANTIDAD, STOCKINICIAL, ULTIMOINVENTARIO FROM PRODUCTOSUCURSAL WHERE CODPRODUCTO = 11 AND NROROLLO = 8 AND CODSUCURSAL = 1").Rows(0)
        Assert.Equal({2D, 0D, New Date(2024, 3, 15)}, nuevo.ItemArray)
        ' DETPC.ULTIMO for this IP, branch and voucher type moves to the number actually used
        ' (152), not to the one that was asked for.
        Assert.Equal(152D, CDec(s.Valor("SELECT ULTIMO FROM DETPC WHERE IP = @p0 AND CODSUCURSAL = 1 AND CODCOMPROBANTE = 5", Ip)))
        Dim m = Auditoria(1, 0, 0, "152 ")
        ' COMPROBANTE joins the voucher description with "AJUSTE EN MAS " for TIPOAJUSTE 1.
        ' SUCURSAL keeps the stored trailing spaces, while DETALLE below shows the branch name
        ' trimmed.
        Assert.Equal({"Ajustes", "Central   ", "AJUSTE POR ROLLO AJUSTE EN MAS ", "GUARANIES", "7300.5", "11751750.5"},
                     {m!FORMULARIO, m!SUCURSAL, m!COMPROBANTE, m!MONEDA, m!COTIZACION2, m!IMPORTE})
        Assert.Equal(2, CInt(m!CANTIDADITEMS))
        Assert.StartsWith("Sucursal :  Central | Detalle de Ajuste: |  Codigo de Barra: 7790010 |", CStr(m!DETALLE))
        ' Each item's cost is quantity times cost: 1234.5 × 9500 = 11727750, and the next item's
        ' text follows straight after it. Adding 2 × 12000.25 = 24000.5 gives the header total
        ' 11751750.5.
        Assert.Contains("Costo Item: 11727750 Codigo de Barra: 7790011", CStr(m!DETALLE))
    End Sub

    <Fact>
    Public Sub Eliminar_DevuelveElStockDeSuRolloBorraElAjusteYAudita()
        ' TIPOAJUSTE 2 is an adjustment in minus, so removing it must give its quantity back to
        ' the roll.
        s.Ejecutar("INSERT INTO AJUSTE (CODAJUSTE, CODEMPRESA, CODSUCURSAL, CODCOMPROBANTE, NUMAJUSTE, TIPOAJUSTE) VALUES (810, 1, 1, 5, 310, 2)")
        s.Ejecutar("INSERT INTO AJUSTEDETALLE (CODAJUSTE, CODPRODUCTO, CANTIDADAJUSTE, LINEANUMERO, NROROLLO) VALUES (810, 12, 5, 0, 3)")
        s.Ejecutar("INSERT INTO PRODUCTOSUCURSAL (CODPRODUCTO, CODSUCURSAL, NROROLLO, CANTIDAD) VALUES (12, 1, 3, 35), (12, 1, 4, 40)")

        ' Roll 3 goes from 35 to 40 (35 + 5). Roll 4 of the same product stays at 40 because only
        ' the line's own roll is touched.
        Assert.True(New SentPedidotransferencia.PedidoTransferencia().Eliminar(810, 1, Lineas({12L, 3L, "5", "15.000"}), 2, 1, 5, "1", "1", "75000", "16/03/2024", 1, 4, "310"))

        Assert.Equal(40D, Stock(s, 12, 3, 1))
        Assert.Equal(40D, Stock(s, 12, 4, 1))
        Assert.Equal(0, CInt(s.Valor("SELECT COUNT(*) FROM AJUSTE WHERE CODAJUSTE = 810")))
        Assert.Equal(0, CInt(s.Valor("SELECT COUNT(*) FROM AJUSTEDETALLE WHERE CODAJUSTE = 810")))
        ' The deletion is audited with BAJA 1 and "AJUSTE EN MENOS " for type 2, using the date
        ' passed to Eliminar, since the stored header has none.
        Dim m = Auditoria(0, 0, 1, "310 ")
        Assert.Equal("AJUSTE POR ROLLO AJUSTE EN MENOS ", m!COMPROBANTE)
        Assert.Equal(New Date(2024, 3, 16), CDate(m!FECHADOCUMENTO))
    End Sub

    <Fact>
    Public Sub Modificar_DeshaceLasLineasGuardadasReescribeYAplicaLasNuevas()
        s.Ejecutar("INSERT INTO AJUSTE (CODAJUSTE, CODEMPRESA, CODSUCURSAL, CODCOMPROBANTE, NUMAJUSTE, TIPOAJUSTE) VALUES (820, 1, 1, 5, 320, 1)")
        s.Ejecutar("INSERT INTO AJUSTEDETALLE (CODAJUSTE, CODPRODUCTO, CANTIDADAJUSTE, LINEANUMERO, NROROLLO) VALUES (820, 12, 10, 0, 5), (820, 12, 2, 1, 7)")
        ' The old type-1 lines added 10 to roll 5 and 2 to roll 7; the stock rows reflect that.
        s.Ejecutar("INSERT INTO PRODUCTOSUCURSAL (CODPRODUCTO, CODSUCURSAL, NROROLLO, CANTIDAD) VALUES (12, 1, 5, 30), (12, 1, 7, 2)")

        ' The new type is 2 (minus). Roll 5: 30 − 10 (old plus undone) − 4 = 16. Roll 7: 2 − 2 =
        ' 0. Roll 6 has no row, so it is created at 0 − 1.5 = −1.5; stock may go negative.
        Assert.True(New SentPedidotransferencia.PedidoTransferencia().Modificar(820, 1, 4, 1, 1, 5, "321", "20/03/2024", "1", "1", 3, 2, "82500",
            Lineas({12L, 5L, "4", "15.000"}, {12L, 6L, "1,5", "15.000"})))

        Assert.Equal(16D, Stock(s, 12, 5, 1))
        Assert.Equal(0D, Stock(s, 12, 7, 1))
        Assert.Equal(-1.5D, Stock(s, 12, 6, 1))
        Dim a = s.Tabla("SELECT NUMAJUSTE, FECHAAJUSTE, TIPOAJUSTE, CODCONCEPTO, TOTALCOSTOAJUSTE FROM AJUSTE WHERE CODAJUSTE = 820").Rows(0)
        ' Unlike Insertar, Modificar stores the number it is given ("321") as it stands.
        Assert.Equal({321D, New Date(2024, 3, 20), 2, 3D, 82500D}, a.ItemArray)
        Dim d = s.Tabla("SELECT LINEANUMERO, NROROLLO, CANTIDADAJUSTE, COSTOULTIMO FROM AJUSTEDETALLE WHERE CODAJUSTE = 820 ORDER BY LINEANUMERO")
        ' The saved lines are replaced: the grid's two lines are written again with LINEANUMERO 0
        ' and 1 in grid order.
        Assert.Equal({0, 5D, 4D, 15000D}, d.Rows(0).ItemArray)
        Assert.Equal({1, 6D, 1.5D, 15000D}, d.Rows(1).ItemArray)
        ' 1.5 × 15000 = 22500 for the line on roll 6, logged as a change (MODIFICA 1).
        Assert.Contains("Nro rollo: 6 | Costo Item: 22500", CStr(Auditoria(0, 1, 0, "321 ")!DETALLE))
    End Sub

    <Fact>
    Public Sub Modificar_ConOtraSucursal_DeshaceEnLaSucursalGuardada()
        s.Ejecutar("INSERT INTO AJUSTE (CODAJUSTE, CODEMPRESA, CODSUCURSAL, CODCOMPROBANTE, NUMAJUSTE, TIPOAJUSTE) VALUES (830, 1, 1, 5, 330, 1)")
        s.Ejecutar("INSERT INTO AJUSTEDETALLE (CODAJUSTE, CODPRODUCTO, CANTIDADAJUSTE, LINEANUMERO, NROROLLO) VALUES (830, 10, 5, 0, 30)")
        s.Ejecutar("INSERT INTO PRODUCTOSUCURSAL (CODPRODUCTO, CODSUCURSAL, NROROLLO, CANTIDAD) VALUES (10, 1, 30, 5)")

        ' The call names branch 2, while the stored adjustment belongs to branch 1.
        Assert.True(New SentPedidotransferencia.PedidoTransferencia().Modificar(830, 1, 4, 1, 2, 5, "330", "21/03/2024", "1", "1", 3, 1, "47500",
            Lineas({10L, 30L, "5", "9.500"})))

        ' The old line is undone in branch 1, where it was saved (5 − 5 = 0). The new line is
        ' applied in branch 2, where roll 30 gets a new row of 5.
        Assert.Equal(0D, Stock(s, 10, 30, 1))
        Assert.Equal(5D, Stock(s, 10, 30, 2))
    End Sub

    <Fact>
    Public Sub SinLineasOConCantidadNoNumerica_NoGrabaNadaYDevuelveCeroOFalso()
        s.Ejecutar("INSERT INTO AJUSTE (CODAJUSTE, CODEMPRESA, CODSUCURSAL, CODCOMPROBANTE, NUMAJUSTE, TIPOAJUSTE) VALUES (840, 1, 1, 5, 340, 1)")
        s.Ejecutar("INSERT INTO AJUSTEDETALLE (CODAJUSTE, CODPRODUCTO, CANTIDADAJUSTE, LINEANUMERO, NROROLLO) VALUES (840, 11, 4, 0, 40)")
        s.Ejecutar("INSERT INTO PRODUCTOSUCURSAL (CODPRODUCTO, CODSUCURSAL, NROROLLO, CANTIDAD) VALUES (11, 1, 40, 4)")
        ' The counts are taken first, so the checks below prove that the failed calls left the
        ' table and the numbering as they were.
        Dim ajustes = CInt(s.Valor("SELECT COUNT(*) FROM AJUSTE"))
        Dim ultimo = CDec(s.Valor("SELECT ULTIMO FROM DETPC WHERE IP = @p0", Ip))
        Dim pt As New SentPedidotransferencia.PedidoTransferencia
        Dim mostrado As Boolean

        ' With an empty grid Insertar shows a message and returns 0. No header is written and
        ' DETPC.ULTIMO does not move, so no number is used up.
        Assert.Equal(0L, Servidor.CerrandoMensaje(Function() pt.Insertar(1, 1, 4, 1, 1, 5, "900", "22/03/2024", "1", "1", 3, 1, "0", Lineas(), Ip), mostrado))
        Assert.True(mostrado)
        Assert.Equal(ajustes, CInt(s.Valor("SELECT COUNT(*) FROM AJUSTE")))
        Assert.Equal(ultimo, CDec(s.Valor("SELECT ULTIMO FROM DETPC WHERE IP = @p0", Ip)))

        Assert.False(Servidor.CerrandoMensaje(Function() pt.Modificar(840, 1, 4, 1, 1, 5, "341", "22/03/2024", "1", "1", 3, 2, "0", Lineas()), mostrado))
        Assert.True(mostrado)
        ' A quantity of "dos" makes Eliminar return False without a message, and the stock, header
        ' and line stay exactly as inserted above.
        Assert.False(Servidor.CerrandoMensaje(Function() pt.Eliminar(840, 1, Lineas({11L, 40L, "dos", "12.000"}), 1, 1, 5, "1", "1", "0", "22/03/2024", 1, 4, "340"), mostrado))
        Assert.False(mostrado)
        Assert.Equal(4D, Stock(s, 11, 40, 1))
        Assert.Equal({340D, 1}, s.Tabla("SELECT NUMAJUSTE, TIPOAJUSTE FROM AJUSTE WHERE CODAJUSTE = 840").Rows(0).ItemArray)
        Assert.Equal(4D, CDec(s.Valor("SELECT CANTIDADAJUSTE FROM AJUSTEDETALLE WHERE CODAJUSTE = 840")))
    End Sub

    <Fact>
    Public Sub Lecturas_DevuelvenAjustesCabeceraDetalleProductoYStock()
        ' Dates are written as 'yyyyMMdd' text. Adjustment 701 is in branch 2, with TIPOAJUSTE 2
        ' and a fractional rate.
        s.Ejecutar("INSERT INTO AJUSTE (CODAJUSTE, CODMONEDA, CODUSUARIO, CODEMPRESA, CODSUCURSAL, CODCOMPROBANTE, NUMAJUSTE, FECHAAJUSTE, CODCONCEPTO, TIPOAJUSTE, COTIZACION1, COTIZACION2) VALUES " &
                   "(700, 1, 4, 7, 1, 5, 70, '20241205', 3, 1, 1, 7300), (701, 1, 4, 7, 2, 5, 71, '20241206', 3, 2, 1, 7310.5)")
        ' The lines are inserted out of order, and product 99 has no PRODUCTOS row.
        ' DsRecorrerDetalle returns only the two known products, ordered by LINEANUMERO.
        s.Ejecutar("INSERT INTO AJUSTEDETALLE (CODAJUSTE, CODPRODUCTO, CANTIDADAJUSTE, COSTOPROMEDIO, COSTOULTIMO, LINEANUMERO, NROROLLO) VALUES " &
                   "(701, 11, 3, NULL, 12000, 1, 22), (701, 10, 1.5, 9250, 9500, 0, 21), (701, 99, 1, 1, 1, 2, 23)")
        s.Ejecutar("INSERT INTO PRODUCTOSUCURSAL (CODPRODUCTO, CODSUCURSAL, NROROLLO, CANTIDAD) VALUES (11, 2, 22, 33.25)")
        Dim pt As New SentPedidotransferencia.PedidoTransferencia

        ' The order of DsRecorrerCodigo is not fixed, so the keys are sorted before comparing.
        Assert.Equal({700D, 701D}, pt.DsRecorrerCodigo(7).Rows.Cast(Of DataRow)().Select(Function(f) CDec(f(0))).OrderBy(Function(v) v))
        Assert.Equal({701D}, pt.DsRecorrerCodigoSucursalPertenece(7, "2").Rows.Cast(Of DataRow)().Select(Function(f) CDec(f(0))))
        For Each dt In {pt.DsRecorrerDescripcion(701), pt.DsRecorrerDescripcion_ANTES(701)}
            Assert.Equal(1, dt.Rows.Count)
            ' The date comes back as dd/MM/yyyy text. The user name loses the trailing spaces it
            ' was stored with.
            Assert.Equal({2D, "02", "Depósito", 5D, "AJ", "AJUSTE POR ROLLO", 71D, "06/12/2024", 3D, "TR", "TRANSFERENCIA", 2, 1D, 7310.5D, 1D, "GS", "GUARANIES", "ANA"},
                         dt.Rows(0).ItemArray)
        Next
        Dim d = pt.DsRecorrerDetalle(701)
        Assert.Equal(2, d.Rows.Count)
        Assert.Equal({701D, 10D, 1.5D, 9250D, 9500D, "7790010", "JERSEY ALGODON", 1D, 2D, 6D, 21D}, d.Rows(0).ItemArray)
        ' The NULL COSTOPROMEDIO of product 11 comes back as 0.
        Assert.Equal({701D, 11D, 3D, 0D, 12000D, "7790011", "RIB NEGRO", 1D, 2D, 6D, 22D}, d.Rows(1).ItemArray)
        ' Product 11 has two NULL costs: COSTOANTERIOR comes back as DBNull, while COSTOPP comes
        ' back as 0.
        Assert.Equal({"RIB NEGRO", 1D, DBNull.Value, 12000D, 0D}, pt.ProductoDatos(11).Rows(0).ItemArray)
        Assert.Equal(33.25D, pt.ProductoSucursal(11, 2))
        ' A branch with no stock row for the product gives 0 rather than failing.
        Assert.Equal(0D, pt.ProductoSucursal(11, 9))
    End Sub

End Class
