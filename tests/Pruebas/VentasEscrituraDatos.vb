' Shared setup of VentasEscrituraPruebas (its base class, so these names come before other modules'): the reference rows a sale needs, products with stock by
' roll, the grid tables the front end hands to Ventas and the long calls of the insert methods.
Imports SentVentas

Public MustInherit Class VentasEscrituraDatos

    ''' <summary>
    ''' Key of the DETPC counter row. Every insert helper passes it, so the numbering the tests read
    ''' back through DETPC comes from the row Preparar seeds under this value.
    ''' </summary>
    Public Const Ip As String = "127.0.0.1"
    ''' <summary>
    ''' Sale date of the two older inserts and of Modificar, which passes it one day later (2
    ''' August); that is the date the Modificar test reads back.
    ''' </summary>
    Public Shared ReadOnly FechaVenta As Date = #8/1/2025#

    ''' <summary>Company 1, branch 1 ("001"), invoice (1), credit note (2), currency, client, seller, payment forms, DETPC at 41.</summary>
    Public Shared Sub Preparar(s As Servidor)
        ' Runs before every test against a database kept between them. An existing EMPRESA row
        ' means all the rows below are already there, so nothing is inserted twice.
        If s.Valor("SELECT COUNT(*) FROM EMPRESA") <> 0 Then Return
        s.Ejecutar("INSERT INTO EMPRESA (CODEMPRESA) VALUES (1)")
        s.Ejecutar("INSERT INTO SUCURSAL (CODSUCURSAL, NUMSUCURSAL, DESSUCURSAL, CODEMPRESA) VALUES (1, '001', 'Casa central', 1)")
        s.Ejecutar("INSERT INTO USUARIO (CODUSUARIO, DESUSUARIO, CODEMPRESA) VALUES (1, 'caja1', 1)")
        ' Code 1 is the voucher each insert helper uses unless compro says otherwise; code 2 is
        ' the one with NCREDITO = 1.
        s.Ejecutar("INSERT INTO TIPOCOMPROBANTE (CODCOMPROBANTE, NUMTIPOCOMPRO, DESCOMPROBANTE, NCREDITO, CODEMPRESA) VALUES (1, 'FC', 'Factura', 0, 1), (2, 'NC', 'Nota de crédito', 1, 1)")
        s.Ejecutar("INSERT INTO MONEDA (CODMONEDA, NUMMONEDA, DESMONEDA, CODEMPRESA) VALUES (1, 'GS', 'Guaraníes', 1)")
        ' Client 1 is the one the inserts use, and its name is what the audit details start with.
        ' Modificar moves a sale to client 2. The 30 days come back from CargarComprobantes as
        ' DIASVENCIMIENTO in the confirmation test.
        s.Ejecutar("INSERT INTO CLIENTES (CODCLIENTE, CODEMPRESA, NUMCLIENTE, NOMBRE, DIASVENCIMIENTO) VALUES (1, 1, 'C1', 'Ana Benítez', 30), (2, 1, 'C2', 'Tienda Sur', 30)")
        s.Ejecutar("INSERT INTO VENDEDOR (CODVENDEDOR, NUMVENDEDOR, DESVENDEDOR) VALUES (1, 'V1', 'Luis')")
        ' These codes are what Forma receives as forma; the tests pair 2 with a cheque row, 3 with
        ' a card row and 4 with a credit note row.
        s.Ejecutar("INSERT INTO TIPOFORMACOBRO (CODFORCOBRO, NUMFORCOBRO) VALUES (1, 'EF'), (2, 'CH'), (3, 'TC'), (4, 'NC')")
        ' ULTIMO is the last number used for voucher 1 on this Ip, so the first insertar on a
        ' fresh database gets 42, e.g. "001" & "002" & "0000042" = "0010020000042", the number
        ' Modificar passes.
        s.Ejecutar("INSERT INTO DETPC (IP, CODEMPRESA, CODSUCURSAL, CODCOMPROBANTE, ULTIMO) VALUES (@p0, 1, 1, 1, 41)", Ip)
    End Sub

    ''' <summary>A product with stock in branch 1 on one roll, and the adjustment line that brought the roll in.</summary>
    Public Shared Sub Producto(s As Servidor, codigo As Integer, rollo As Integer, cantidad As Decimal)
        ' Barcode "B" & code and description "Tela " & code are what the tests find again in
        ' VENTASDETALLE and in the audit text, e.g. B10 and Tela 10.
        s.Ejecutar("INSERT INTO PRODUCTOS (CODPRODUCTO, CODEMPRESA, CODIGOBARRA, DESPRODUCTO, CODMONEDA) VALUES (@p0, 1, @p1, @p2, 1)", codigo, "B" & codigo, "Tela " & codigo)
        ' One row per product and roll; a second roll of the same product needs its own row, which
        ' the roll test inserts by hand.
        s.Ejecutar("INSERT INTO PRODUCTOSUCURSAL (CODPRODUCTO, CODSUCURSAL, NROROLLO, CANTIDAD) VALUES (@p0, 1, @p1, @p2)", codigo, rollo, cantidad)
        ' Every product added here goes under adjustment 1 with ESTADOSTOCK 1; the first test
        ' expects a sale to bring the sum for its products to 0.
        s.Ejecutar("INSERT INTO AJUSTEDETALLE (CODAJUSTE, CODPRODUCTO, CANTIDADAJUSTE, NROROLLO, ESTADOSTOCK) VALUES (1, @p0, @p1, @p2, 1)", codigo, cantidad, rollo)
    End Sub

    Public Shared Function Stock(s As Servidor, codigo As Integer) As Decimal
        ' Adds up all the rolls in branch 1, so a sale from one roll shows here, e.g. 20 - 2.5 =
        ' 17.5.
        Return s.Valor("SELECT SUM(CANTIDAD) FROM PRODUCTOSUCURSAL WHERE CODPRODUCTO = @p0 AND CODSUCURSAL = 1", codigo)
    End Function

    ''' <summary>
    ''' Every column is String because the grid cells reach Ventas as text formatted for es-PY, such
    ''' as "16.666,67".
    ''' </summary>
    Private Shared Function Tabla(ParamArray columnas() As String) As DataTable
        Dim dt As New DataTable
        For Each c As String In columnas
            dt.Columns.Add(c, GetType(String))
        Next
        Return dt
    End Function

    ''' <summary>The sale grid: quantity as ancho (insertar, eliminar) and as cantidad (the older inserts, Modificar, Anular).</summary>
    Public Shared Function Lineas() As DataTable
        ' Linea writes the same value into ancho and cantidad, so one table serves both kinds of
        ' insert; tests that change the quantity afterwards write cantidad.
        Dim dt = Tabla("Codproducto", "codigo", "Descripcion", "ancho", "cantidad", "precioventabruto", "precioventaneto", "precioventalista",
                       "costopromedio", "ultimocosto", "poriva", "pordesc", "porcencomi", "codmoneda", "estado", "marca", "NroRollo", "ORDENFABRICACION")
        ' Typed Object rather than String so a test can put DBNull in it, as the tests do before
        ' insertar_ANTES; Linea fills it with the text "NULL".
        dt.Columns.Add("LINEAPEDIDO", GetType(Object))
        Return dt
    End Function

    ''' <summary>Adds a line; amounts in es-PY text as the grid shows them.</summary>
    Public Shared Sub Linea(dt As DataTable, producto As Integer, rollo As Integer, cantidad As String, precio As String, Optional comision As String = "5")
        ' Values go in column order: average and last cost 1.000, VAT 10, discount 0, the
        ' commission, currency, estado and marca 1, the roll, order OF-7, then "NULL" for
        ' LINEAPEDIDO. The Integer roll is stored as text by its String column.
        dt.Rows.Add(producto, "B" & producto, "Tela " & producto, cantidad, cantidad, precio, precio, precio, "1.000", "1.000", "10", "0", comision, "1",
                    "1", "1", rollo, "OF-7", "NULL")
    End Sub

    ''' <summary>Instalments: importe (es-PY), cuota, vencimiento (dd/MM/yyyy).</summary>
    Public Shared Function Cuotas(ParamArray filas()() As String) As DataTable
        ' Each argument is one row of three strings in column order; with no arguments it returns
        ' the empty table that the cash sales pass.
        Dim dt = Tabla("importe", "cuota", "vencimiento")
        For Each f In filas
            dt.Rows.Add(f)
        Next
        Return dt
    End Function

    ''' <summary>Payment forms (Linea is the key the cheque, card and credit note rows point at).</summary>
    Public Shared Function Formas() As DataTable
        ' Linea is Integer and the primary key, so adding two forms with the same line number
        ' throws a ConstraintException instead of leaving two rows under one key.
        Dim dt As New DataTable
        dt.Columns.Add("Linea", GetType(Integer))
        For Each c In {"CodForCobro", "CodMoneda", "Cotizacion1", "Cotizacion2", "Importe", "ImporteFormaCobro"}
            dt.Columns.Add(c, GetType(String))
        Next
        dt.PrimaryKey = {dt.Columns("Linea")}
        Return dt
    End Function

    Public Shared Sub Forma(dt As DataTable, linea As Integer, forma As Integer, importe As String)
        ' Currency 1 with both rates and the unit value at 1, so Importe and ImporteFormaCobro
        ' carry the same amount.
        dt.Rows.Add(linea, forma, "1", "1", "1", importe, importe)
    End Sub

    Public Shared Function Cheques() As DataTable
        ' The tests add the rows. Linea holds a Formas line number as text, and Vencimiento is
        ' dd/MM/yyyy, e.g. "15/08/2025" read back as 15 August.
        Return Tabla("Linea", "CodBanco", "CodEstado", "Numero", "Vencimiento", "Librador")
    End Function

    Public Shared Function Tarjetas() As DataTable
        Return Tabla("Linea", "CodTarjeta", "Numero")
    End Function

    Public Shared Function NotasCredito() As DataTable
        Return Tabla("Linea", "Numero")
    End Function

    ''' <summary>insertar (the current version) for client 1 in branch 1, stamp 001-002, timbrado 12345678.</summary>
    Public Shared Function Insertar(v As Ventas, detalles As DataTable, Optional detcobranza As DataTable = Nothing, Optional estado As Integer = 0,
                             Optional modalidad As String = "0", Optional formas As DataTable = Nothing, Optional cheques As DataTable = Nothing,
                             Optional tarjetas As DataTable = Nothing, Optional notas As DataTable = Nothing, Optional stocknegativo As String = "0",
                             Optional total As String = "150000", Optional fecha As Date = #8/1/2025#, Optional compro As Integer = 1) As Long
        ' Optional parameters cannot default to a new DataTable, so Nothing stands for none and a
        ' fresh empty table is built on each call.
        formas = If(formas, VentasEscrituraDatos.Formas())
        cheques = If(cheques, VentasEscrituraDatos.Cheques())
        ' Among the positional arguments are the branch and stamp point "001" and "002" that begin
        ' NUMVENTA, and the timbrado. "2,5" is read back as PROMEDIOCOMISION 2.5, and the address
        ' as DIRENVIO. The total is read back as TOTALGRAVADA.
        Return v.insertar(1, 1, 1, 1, 1, 1, "", fecha, "1", "1", "0", total, "0", "0", "0", 1, estado, "1",
                          detalles, If(detcobranza, Cuotas()), modalidad, Ip, 1, "Mcal. López 123", "", compro, "0", "0", "0", 1, 1, "0", "001", "2,5",
                          "001", "002", 1, "0", formas, cheques, If(tarjetas, VentasEscrituraDatos.Tarjetas()), If(notas, NotasCredito()),
                          "1", stocknegativo, "12345678", 1, cuotas:="2")
    End Function

    ''' <summary>
    ''' Stamp point "003" and a fixed total of 90000, so the forms a test passes should add up to
    ''' it, e.g. 60.000 in cash and 30.000 by credit note.
    ''' </summary>
    Public Shared Function Insertar15022013(v As Ventas, detalles As DataTable, formas As DataTable, notas As DataTable,
                                            Optional tarjetas As DataTable = Nothing, Optional compro As Integer = 1) As Long
        ' This helper always passes an empty cheque table, so no cheque goes through this version
        ' in the tests.
        Dim cheques = VentasEscrituraDatos.Cheques()
        Return v.insertar_15022013(1, 1, 1, 1, 1, 1, "", FechaVenta, "1", "1", "0", "90000", "0", "0", "0", 1, 0, "1",
                                   detalles, Cuotas(), "0", Ip, 1, "", "", compro, "0", "0", 0, 1, 1, 0, "001", "0", "001", "003",
                                   1, "0", formas, cheques, If(tarjetas, VentasEscrituraDatos.Tarjetas()), notas)
    End Function

    ''' <summary>
    ''' Stamp point "004", total 45000 and modalidad "1"; this version takes no payment tables, only
    ''' the instalments.
    ''' </summary>
    Public Shared Function InsertarAntes(v As Ventas, detalles As DataTable, detcobranza As DataTable, Optional compro As Integer = 1) As Long
        Return v.insertar_ANTES(1, 1, 1, 1, 1, 1, "", FechaVenta, "1", "1", "0", "45000", "0", "0", "0", 1, 0, "1",
                                detalles, detcobranza, "1", Ip, 1, "", "", compro, "0", "0", 0, 1, 1, 0, "001", "0", "001", "004")
    End Function

    ''' <summary>Modificar / ModificarComision with the same header as the inserts (they take the same head).</summary>
    Public Shared Function Modificar(v As Ventas, codventa As Long, detalles As DataTable, detcobranza As DataTable, estado As Integer, total As String) As Boolean
        ' Client 2, the fixed number "0010020000042", the day after FechaVenta and "3,5" are what
        ' the Modificar test reads back as CODCLIENTE, FECHAVENTA and PROMEDIOCOMISION 3.5.
        Return v.Modificar(codventa, 1, 1, 1, 1, 2, 1, "0010020000042", FechaVenta.AddDays(1), "1", "1", "0", total, "0", "0", "0", 1, estado, "1",
                           detalles, detcobranza, "1", Ip, 1, "", "", 1, "0", "0", 0, 1, 1, 0, 1, "3,5", "001")
    End Function

End Class
