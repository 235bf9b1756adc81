' Tests of SentOrdenfabricacion (class Ordenfabricacion): production orders, stock adjustments and
' their reads, on the data of OrdenfabricacionDatos (rewritten before every test).
Imports SentOrdenfabricacion

''' <summary>
''' xUnit builds a new instance of this class for each test but shares one Servidor among them all.
''' As a result, the constructor reloads the data before every test.
''' </summary>
Public Class OrdenfabricacionPruebas
    Implements IClassFixture(Of Servidor)

    Private ReadOnly s As Servidor
    ''' <summary>
    ''' This object is fresh for each test. Only the Eliminar failure test goes on to reuse it after
    ''' a failed call.
    ''' </summary>
    Private ReadOnly o As New Ordenfabricacion

    Sub New(s As Servidor)
        Me.s = s
        OrdenfabricacionDatos.Cargar(s)
    End Sub

    Private Function Stock(producto As Integer, Optional sucursal As Integer = 1) As Decimal
        ' The quantity is read for branch 1 unless another branch is given.
        Return s.Valor("SELECT CANTIDAD FROM PRODUCTOSUCURSAL WHERE CODPRODUCTO = @p0 AND CODSUCURSAL = @p1", producto, sucursal)
    End Function

    ''' <summary>Runs a call that should show no message box (one shown is closed, and fails the test).</summary>
    Private Function SinMensaje(Of T)(accion As Func(Of T)) As T
        Dim mostrado As Boolean
        ' CerrandoMensaje runs the action and sets mostrado if a message box appeared. The result
        ' is returned only after asserting that none did.
        Dim r = Servidor.CerrandoMensaje(accion, mostrado)
        Assert.False(mostrado, "Se mostró un mensaje.")
        Return r
    End Function

    Private Function Auditoria() As DataRow
        Dim dt = s.Tabla("SELECT * FROM AUDITORIAMOVIMIENTO")
        ' Exactly one audit row is expected, since Cargar empties AUDITORIAMOVIMIENTO and each
        ' operation writes one row.
        Assert.Equal(1, dt.Rows.Count)
        Return dt.Rows(0)
    End Function

    ' --- Insertar: production order with its colour x size lines ---

    <Fact>
    Public Sub Insertar_CreaCabeceraYUnaLineaPorColorYTalleRotulado()
        Dim curva = o.DsRecorrerCodigoCurvaTalle("1")
        ' ROJO gives S 4 and M 6. Its empty TALLE3 is skipped, and its TALLE4 "3" is ignored
        ' because the curve has no T4 label. The row whose colour is "0" gives nothing. AZUL gives
        ' S 2, M 12 (read from "12 u") and L 0.
        Dim detalles = OrdenfabricacionDatos.Colores({"ROJO", "TELA-9", "4", "6", Nothing, "3"},
                               {"0", "TELA-9", "5", "5", "5"},
                               {"AZUL", "TELA-7", "2", "12 u", "0"})

        ' The new order gets code 1.
        Assert.Equal(1L, SinMensaje(Function() OrdenfabricacionDatos.Insertar(o, detalles, curva, 30.5D, 12.5D, 3.25D, 8D)))

        Dim c = s.Tabla("SELECT * FROM ORDENFABRICACION").Rows(0)
        Assert.Equal(New Date(2024, 3, 15), c("FECHA"))
        Assert.Equal({2D, 4D, 1D, 1D}, {c("CODRUBRO"), c("CODLINEA"), c("CODEMPRESA"), c("CODCURVATALLE")})
        Assert.Equal({"POLO", "urgente", "OF-0001"}, {c("MODELO"), c("OBSERVACION"), c("NUMORDENFABRICACION")})
        Assert.Equal({30.5D, 10D, 10D, 10D, 0D, 0D, 1.35D}, {c("CANTIDADSOLICITADA"), c("CANTIDAD1"), c("CANTIDAD2"), c("CANTIDAD3"), c("CANTIDAD4"), c("CANTIDAD15"), c("CONSUMOPROMEDIO1")})
        Assert.Equal(1, c("ESTADO"))

        ' Ordering by NUMTALLE descending within each line yields S, M, L. LINEA is the grid row
        ' index: ROJO is 0 and AZUL is 2.
        Dim d = s.Tabla("SELECT NUMCOLOR, NUMTALLE, CANTIDADTOTAL, LINEA, CODPRODUCTO, ORDENGRILLA, CODEMPRESA, METRAJEACT1, UTILIZADO1, METRAJEACT2, UTILIZADO15 " &
                        "FROM ORDENFABRICACIONDETALLE WHERE CODORDENFABRICACION = 1 ORDER BY LINEA, NUMTALLE DESC")
        ' The format "0.##" renders a stored 4.00 as "4".
        Assert.Equal({"ROJO S 4 0 TELA-9", "ROJO M 6 0 TELA-9", "AZUL S 2 2 TELA-7", "AZUL M 12 2 TELA-7", "AZUL L 0 2 TELA-7"},
                     d.Rows.Cast(Of DataRow).Select(Function(r) String.Format(Globalization.CultureInfo.InvariantCulture, "{0} {1} {2:0.##} {3} {4}", r(0), r(1), r(2), r(3), r(4))))
        For Each r As DataRow In d.Rows
            ' Every line carries the same metre values passed to Insertar.
            Assert.Equal({1, 1D, 12.5D, 3.25D, 8D, 0D}, {r("ORDENGRILLA"), r("CODEMPRESA"), r("METRAJEACT1"), r("UTILIZADO1"), r("METRAJEACT2"), r("UTILIZADO15")})
        Next
    End Sub

    <Fact>
    Public Sub Insertar_SinNingunaLineaAvisaDeshaceLaCabeceraYDevuelveCero()
        Dim curva = o.DsRecorrerCodigoCurvaTalle("1")
        Dim mostrado As Boolean
        ' Both rows have colour "0" or "", so no line is written. The test expects a message, a
        ' return value of 0 and no header row left behind.
        Dim codigo = Servidor.CerrandoMensaje(Function() OrdenfabricacionDatos.Insertar(o, OrdenfabricacionDatos.Colores({"0", "TELA-9", "4"}, {"", "TELA-9", "4"}), curva, 8D), mostrado)

        Assert.True(mostrado)
        Assert.Equal(0L, codigo)
        Assert.Equal(0, s.Valor("SELECT COUNT(*) FROM ORDENFABRICACION"))
    End Sub

    ' --- Eliminar: delete an adjustment giving its stock back ---

    <Fact>
    Public Sub Eliminar_DevuelveElStockBorraElAjusteYAudita()
        ' Costs and quantities use es text: "1.200,5" means 1200.5 and "2,5" means 2.5.
        Dim lineas = OrdenfabricacionDatos.Lineas({101, "7840001", "REMERA AZUL", "5", "1.200,5", "1.100"},
                                                  {102, "7840002", "PANTALON", "2,5", "800", "0"})

        ' Deleting the type 1 ("en más") adjustment subtracts its quantities: 20 − 5 = 15 and 8 −
        ' 2.5 = 5.5.
        Assert.True(o.Eliminar(10, 1, lineas, 1, 1, 5, "1", "1", "7500", "15/03/2024", 1, 7, "150"))

        Assert.Equal(15D, Stock(101))
        Assert.Equal(5.5D, Stock(102))
        Assert.Equal(0, s.Valor("SELECT COUNT(*) FROM AJUSTE WHERE CODAJUSTE = 10"))
        Assert.Equal(0, s.Valor("SELECT COUNT(*) FROM AJUSTEDETALLE WHERE CODAJUSTE = 10"))
        Dim a = Auditoria()
        ' COMPROBANTE is the voucher description followed by " AJUSTE EN MAS ". CANTIDADITEMS
        ' counts the grid rows.
        Assert.Equal({"Ajustes", "AJUSTE DE STOCK AJUSTE EN MAS ", "150 ", "GUARANIES", "7500"}, {a("FORMULARIO"), a("COMPROBANTE"), a("NUMERO"), a("MONEDA"), a("IMPORTE")})
        Assert.Equal("CASA CENTRAL", CStr(a("SUCURSAL")).TrimEnd())
        Assert.Equal({0, 0, 1, 2}, {CInt(a("ALTA")), CInt(a("MODIFICA")), CInt(a("BAJA")), CInt(a("CANTIDADITEMS"))})
        Assert.Equal(New Date(2024, 3, 15), a("FECHADOCUMENTO"))
        ' Costo Item is taken from the grid's Costo column, not from costopromedio: 1200.5 × 5 =
        ' 6002,5.
        Assert.StartsWith("Sucursal :  CASA CENTRAL | Detalle de Ajuste: |  Codigo de Barra: 7840001 | Descripcion del Producto: REMERA AZUL | Costo de Ajuste: 1.200,5 | Cantidad de Ajuste: 5 | Costo Item: 6002,5 Codigo de Barra: 7840002", CStr(a("DETALLE")))
    End Sub

    <Fact>
    Public Sub Eliminar_AjusteEnMenosDevuelveSumandoConMilesConPunto()
        Dim lineas = OrdenfabricacionDatos.Lineas({101, "7840001", "REMERA AZUL", "1.234,5", "1", "1"})

        ' Type 2 is "en menos", so deleting it adds back the quantity. The quantity "1.234,5" is
        ' read as 1234.5, so the stock becomes 20 + 1234.5 = 1254.5.
        Assert.True(o.Eliminar(10, 1, lineas, 2, 1, 5, "1", "1", "1234,5", "15/03/2024", 1, 7, "150"))

        Assert.Equal(1254.5D, Stock(101))
        Assert.Equal("AJUSTE DE STOCK AJUSTE EN MENOS ", Auditoria()("COMPROBANTE"))
    End Sub

    <Fact>
    Public Sub Eliminar_ConProductoIlegibleDevuelveFalseSinTocarNadaYElObjetoSigueSirviendo()
        Dim lineas = OrdenfabricacionDatos.Lineas({101, "7840001", "REMERA AZUL", "5", "1", "1"}, {"REMERA", "x", "x", "1", "1", "1"})

        Dim mostrado As Boolean
        ' The second row's product "REMERA" cannot be read. Eliminar returns False without a
        ' message, and even the first line's stock is left unchanged.
        Assert.False(Servidor.CerrandoMensaje(Function() o.Eliminar(10, 1, lineas, 1, 1, 5, "1", "1", "0", "15/03/2024", 1, 7, "150"), mostrado))

        Assert.False(mostrado)
        Assert.Equal(20D, Stock(101))
        Assert.Equal(2, s.Valor("SELECT COUNT(*) FROM AJUSTEDETALLE WHERE CODAJUSTE = 10"))
        Assert.Equal(0, s.Valor("SELECT COUNT(*) FROM AUDITORIAMOVIMIENTO"))
        ' The same object, as the form keeps it, then modifies the adjustment.
        Assert.True(SinMensaje(Function() o.Modificar(10, 1, 7, 1, 1, 5, "150", "15/03/2024", "1", "1", 3, 1, "0", OrdenfabricacionDatos.Lineas({101, "7840001", "REMERA AZUL", "5", "1", "1"}))))
        ' Modificar subtracts the stored type 1 quantity (20 − 5) and then adds the new type 1
        ' line (+5), giving 20 again.
        Assert.Equal(20D, Stock(101))
    End Sub

    ' --- Modificar: undo the stored lines, rewrite header and lines, apply stock, audit ---

    <Fact>
    Public Sub Modificar_DeshaceLoGuardadoReescribeYAplicaElNuevoTipo()
        Dim lineas = OrdenfabricacionDatos.Lineas({101, "7840001", "REMERA AZUL", "3", "1.200", "1.100,5"},
                                                  {103, "7840003", "MEDIA", "4", "500", "450"})

        ' The twelfth argument sets TIPOAJUSTE to 2 ("en menos").
        Assert.True(SinMensaje(Function() o.Modificar(10, 1, 7, 1, 1, 5, "151", "20/03/2024", "1", "1", 3, 2, "5600", lineas)))

        ' Stored type 1 lines are subtracted (101: 20 - 5, 102: 8 - 2,5), then the new type 2 lines too.
        Assert.Equal({12D, 5.5D, -4D}, {Stock(101), Stock(102), Stock(103)})
        Assert.Equal({0D, New Date(2024, 3, 20)}, {s.Valor("SELECT STOCKINICIAL FROM PRODUCTOSUCURSAL WHERE CODPRODUCTO = 103"), s.Valor("SELECT ULTIMOINVENTARIO FROM PRODUCTOSUCURSAL WHERE CODPRODUCTO = 103")})
        Dim a = s.Tabla("SELECT NUMAJUSTE, FECHAAJUSTE, TIPOAJUSTE, TOTALCOSTOAJUSTE, CODCONCEPTO FROM AJUSTE WHERE CODAJUSTE = 10").Rows(0)
        ' TOTALCOSTOAJUSTE is the "5600" passed in, not a sum computed from the lines.
        Assert.Equal({151D, New Date(2024, 3, 20), 2, 5600D, 3D}, a.ItemArray)
        Dim d = s.Tabla("SELECT CODPRODUCTO, CANTIDADAJUSTE, COSTOPROMEDIO, COSTOULTIMO FROM AJUSTEDETALLE WHERE CODAJUSTE = 10 ORDER BY CODPRODUCTO")
        ' COSTOPROMEDIO comes from the costopromedio column ("1.100,5") and COSTOULTIMO from Costo
        ' ("1.200").
        Assert.Equal({101D, 3D, 1100.5D, 1200D}, d.Rows(0).ItemArray)
        Assert.Equal({103D, 4D, 450D, 500D}, d.Rows(1).ItemArray)
        Dim au = Auditoria()
        Assert.Equal({"AJUSTE DE STOCK AJUSTE EN MENOS ", "151 "}, {au("COMPROBANTE"), au("NUMERO")})
        Assert.Equal({0, 1, 0, 2}, {CInt(au("ALTA")), CInt(au("MODIFICA")), CInt(au("BAJA")), CInt(au("CANTIDADITEMS"))})
        ' This Costo Item belongs to product 101: 1200 × 3 = 3600.
        Assert.Contains("Costo Item: 3600 Codigo de Barra: 7840003", CStr(au("DETALLE")))
    End Sub

    <Fact>
    Public Sub Modificar_GuardadoEnMenosSeDevuelveSumandoYElNuevoEnMasSuma()
        ' With the stored type set to 2, undoing adds the old quantities back (101: 20 + 5, 102: 8
        ' + 2.5). The new type 1 lines then add 3 and 4.
        s.Ejecutar("UPDATE AJUSTE SET TIPOAJUSTE = 2 WHERE CODAJUSTE = 10")
        Dim lineas = OrdenfabricacionDatos.Lineas({101, "7840001", "REMERA AZUL", "3", "1", "1"}, {103, "7840003", "MEDIA", "4", "1", "1"})

        Assert.True(SinMensaje(Function() o.Modificar(10, 1, 7, 1, 1, 5, "150", "15/03/2024", "1", "1", 3, 1, "7", lineas)))

        Assert.Equal({28D, 10.5D, 4D}, {Stock(101), Stock(102), Stock(103)})
    End Sub

    <Fact>
    Public Sub Modificar_AOtraSucursalDeshaceEnLaSucursalGuardada()
        Dim lineas = OrdenfabricacionDatos.Lineas({101, "7840001", "REMERA AZUL", "5", "1", "1"})

        ' The fifth argument moves the adjustment to branch 2. The stored lines are undone in
        ' branch 1, and the new line creates stock 5 in branch 2.
        Assert.True(SinMensaje(Function() o.Modificar(10, 1, 7, 1, 2, 5, "150", "15/03/2024", "1", "1", 3, 1, "5", lineas)))

        Assert.Equal({15D, 5.5D, 5D}, {Stock(101), Stock(102), Stock(101, 2)})
    End Sub

    <Fact>
    Public Sub Modificar_SinColumnaCostoPromedioAvisaYNoCambiaNada()
        Dim lineas = OrdenfabricacionDatos.Lineas({101, "7840001", "REMERA AZUL", "3", "1", "1"})
        lineas.Columns.Remove("costopromedio")

        Dim mostrado As Boolean
        ' Without the costopromedio column, Modificar shows a message and returns False. The
        ' stock, the detail rows and NUMAJUSTE all stay as loaded.
        Assert.False(Servidor.CerrandoMensaje(Function() o.Modificar(10, 1, 7, 1, 1, 5, "151", "20/03/2024", "1", "1", 3, 2, "3", lineas), mostrado))

        Assert.True(mostrado)
        Assert.Equal({20D, 8D}, {Stock(101), Stock(102)})
        Assert.Equal(2, s.Valor("SELECT COUNT(*) FROM AJUSTEDETALLE WHERE CODAJUSTE = 10"))
        Assert.Equal(150D, s.Valor("SELECT NUMAJUSTE FROM AJUSTE WHERE CODAJUSTE = 10"))
    End Sub

    ' --- Reads ---

    <Fact>
    Public Sub LeeAjustes_CodigosPorEmpresaYSucursalCabeceraYDetalle()
        s.Ejecutar("INSERT INTO AJUSTE (CODAJUSTE, CODEMPRESA, CODSUCURSAL) VALUES (11, 1, 2)")
        ' Adjustment 11 belongs to company 1 in branch 2, and adjustment 12 to company 2.
        s.Ejecutar("INSERT INTO AJUSTE (CODAJUSTE, CODEMPRESA, CODSUCURSAL) VALUES (12, 2, 2)")

        ' Both of company 1's codes are returned whatever their branch. They are sorted here
        ' because the order is not asserted.
        Assert.Equal({10D, 11D}, o.DsRecorrerCodigo(1).Rows.Cast(Of DataRow).Select(Function(r) CDec(r(0))).OrderBy(Function(v) v))
        Assert.Equal({11D}, o.DsRecorrerCodigoSucursalPertenece(1, "2").Rows.Cast(Of DataRow).Select(Function(r) CDec(r(0))))

        Dim c = o.DsRecorrerDescripcion(10)
        Assert.Equal(1, c.Rows.Count)
        ' Text columns come back trimmed. FECHAAJUSTE comes back as day-first text, and USUARIO
        ' holds the user's description.
        Assert.Equal({1D, "001", "CASA CENTRAL", 5D, "AJ", "AJUSTE DE STOCK", 150D, "15/03/2024", 3D, "C3", "INVENTARIO", 1, 1D, 1D, 1D, "GS", "GUARANIES", "ANA"},
                     {c.Rows(0)("CODSUCURSAL"), c.Rows(0)("NUMSUCURSAL"), c.Rows(0)("DESSUCURSAL"), c.Rows(0)("CODCOMPROBANTE"), c.Rows(0)("NUMTIPOCOMPRO"), c.Rows(0)("DESCOMPROBANTE"),
                      c.Rows(0)("NUMAJUSTE"), c.Rows(0)("FECHAAJUSTE"), c.Rows(0)("CODCONCEPTO"), c.Rows(0)("NUMCONCEPTO"), c.Rows(0)("DESCONCEPTO"), c.Rows(0)("TIPOAJUSTE"),
                      c.Rows(0)("COTIZACION1"), c.Rows(0)("COTIZACION2"), c.Rows(0)("CODMONEDA"), c.Rows(0)("NUMMONEDA"), c.Rows(0)("DESMONEDA"), c.Rows(0)("USUARIO")})
        Dim fila = c.Rows(0).ItemArray
        ' The _ANTES variant is expected to return the identical header row.
        Assert.Equal(fila, o.DsRecorrerDescripcion_ANTES(10).Rows(0).ItemArray)

        Dim d = o.DsRecorrerDetalle(10)
        ' The columns are adjustment, product, quantity, average cost, last cost, barcode,
        ' description, currency, VAT code and line code. The NULL average cost of 102 reads as 0.
        Assert.Equal({10D, 101D, 5D, 1100D, 1200D, "7840001", "REMERA AZUL", 1D, 10D, 4D}, d.Rows(0).ItemArray)
        Assert.Equal({10D, 102D, 2.5D, 0D, 800D, "7840002", "PANTALON", 1D, 10D, 5D}, d.Rows(1).ItemArray)
    End Sub

    <Fact>
    Public Sub LeeAjustes_SinUsuarioLaCabeceraNoDevuelveFila()
        s.Ejecutar("DELETE FROM USUARIO")
        ' With no USUARIO row, the header read returns no row at all.
        Assert.Equal(0, o.DsRecorrerDescripcion(10).Rows.Count)
    End Sub

    <Fact>
    Public Sub LeeProducto_DatosYStockEnLaSucursal()
        ' The columns are the trimmed description, currency, previous cost, last cost and average
        ' cost.
        Assert.Equal({"REMERA AZUL", 1D, 1000D, 1200D, 1100D}, o.ProductoDatos(101).Rows(0).ItemArray)
        Assert.Equal(20D, o.ProductoSucursal(101, 1))
    End Sub

    <Fact>
    Public Sub LeeProducto_FaltantesDanCero()
        ' A NULL COSTOANTERIOR stays DBNull, but a NULL COSTOPP reads as 0.
        Assert.Equal({"PANTALON", 1D, DBNull.Value, 800D, 0D}, o.ProductoDatos(102).Rows(0).ItemArray)
        ' A missing stock row and a NULL CANTIDAD both read as 0.
        Assert.Equal(0D, o.ProductoSucursal(101, 2))
        s.Ejecutar("UPDATE PRODUCTOSUCURSAL SET CANTIDAD = NULL WHERE CODPRODUCTO = 102")
        Assert.Equal(0D, o.ProductoSucursal(102, 1))
    End Sub

    <Fact>
    Public Sub LeeCurvaTalle_RotulosDeLaCurva()
        Dim c = o.DsRecorrerCodigoCurvaTalle("1")
        Assert.Equal(1, c.Rows.Count)
        ' DESCRIPCION is trimmed but T3 keeps "L ". T5 and T15 read as DBNull, and an unknown
        ' curve code gives no rows.
        Assert.Equal({"C01", "ADULTO", "S", "M", "L ", "", DBNull.Value, DBNull.Value}, {c.Rows(0)("NUMCURVATALLE"), c.Rows(0)("DESCRIPCION"), c.Rows(0)("T1"), c.Rows(0)("T2"), c.Rows(0)("T3"), c.Rows(0)("T4"), c.Rows(0)("T5"), c.Rows(0)("T15")})
        Assert.Equal(0, o.DsRecorrerCodigoCurvaTalle("9").Rows.Count)
    End Sub

End Class
