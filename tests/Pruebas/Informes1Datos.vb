' Sample data of Informes1Pruebas (TalnoTec.Informes: Informes.cs, InformesControlCarga*.cs, InformesEstadisticoVentas*.cs,
' InformesFacturasEmitidas*.cs, InformesMovimientoOrdenTransferenciaVenta.cs, InformesStockValorizado.cs): company 1 with two branches,
' guaraníes (rate 1) and dólares (rate 7000), and in January-February 2024 one transfer, one purchase order,
' two purchases, two sales (a third one voided), two returns and an adjustment.
Public Module Informes1Datos

    ''' <summary>The range of every report: January and February 2024, as the front end writes it.</summary>
    Public Function Periodo(campo As String) As String
        ' For campo "V.FECHAVENTA" this gives " AND V.FECHAVENTA >= '01/01/2024' AND V.FECHAVENTA
        ' <= '29/02/2024' ", with the dates day first and 29/02 as the last day because 2024 is a
        ' leap year. The column name goes into the SQL unquoted.
        Return " AND " & campo & " >= '01/01/2024' AND " & campo & " <= '29/02/2024' "
    End Function

    ''' <summary>Writes the data once per database.</summary>
    Public Sub Cargar(s As Servidor)
        ' Any row in EMPRESA counts as already loaded, and EMPRESA is inserted first. Every later
        ' statement therefore runs only while EMPRESA was empty at the check, and a second call on
        ' the same Servidor writes nothing.
        If CInt(s.Valor("SELECT COUNT(*) FROM EMPRESA")) > 0 Then Return
        s.Ejecutar("INSERT INTO EMPRESA (CODEMPRESA, DIRECCION) VALUES (1, 'MCAL. LOPEZ 100')")
        s.Ejecutar("INSERT INTO SUCURSAL (CODSUCURSAL, NUMSUCURSAL, DESSUCURSAL, CODEMPRESA) VALUES (1, '1', 'CENTRAL', 1), (2, '2', 'DEPOSITO', 1)")
        s.Ejecutar("INSERT INTO MONEDA (CODMONEDA, NUMMONEDA, DESMONEDA, CODEMPRESA) VALUES (1, '1', 'GUARANIES', 1), (2, '2', 'DOLARES', 1)")
        ' The rate of each currency from 01/01/2024 is 1 for guaraníes and 7000 for dólares, so
        ' 1.5 dólares is worth 1.5 × 7000 = 10500 guaraníes.
        s.Ejecutar("INSERT INTO COTIZACION (CODEMPRESA, CODMONEDA, FECHAMOVIMIENTO, FACTORVENTA) VALUES (1, 1, '20240101', 1), (1, 2, '20240101', 7000)")
        s.Ejecutar("INSERT INTO TIPOCOMPROBANTE (CODCOMPROBANTE, NUMTIPOCOMPRO, DESCOMPROBANTE, CODEMPRESA) VALUES " &
                   "(1, '1', 'FACTURA CONTADO', 1), (2, '2', 'FACTURA CREDITO', 1), (3, '3', 'NOTA DE CREDITO', 1), " &
                   "(4, '4', 'TRANSFERENCIA', 1), (5, '5', 'ORDEN DE COMPRA', 1), (6, '6', 'COMPRA', 1)")
        s.Ejecutar("INSERT INTO TIPOCLIENTE (CODTIPOCLIENTE, NUMTIPOCLIENTE, DESTIPOCLIENTE) VALUES (1, '1', 'MINORISTA'), (2, '2', 'MAYORISTA')")
        s.Ejecutar("INSERT INTO ZONA (CODZONA, DESZONA) VALUES (1, 'NORTE')")
        ' Client 1 is MINORISTA in zone NORTE with limit 0. Client 2 is MAYORISTA with a NULL zone
        ' and a credit limit of 500.
        s.Ejecutar("INSERT INTO CLIENTES (CODCLIENTE, CODEMPRESA, NUMCLIENTE, APELLIDO, NOMBRE, CODTIPOCLIENTE, CODZONA, LIMCREDITO) VALUES " &
                   "(1, 1, '10', 'GOMEZ', 'ANA', 1, 1, 0), (2, 1, '20', 'RUIZ', 'LUIS', 2, NULL, 500)")
        s.Ejecutar("INSERT INTO VENDEDOR (CODVENDEDOR, NUMVENDEDOR, DESVENDEDOR) VALUES (1, '7', 'CARLOS')")
        s.Ejecutar("INSERT INTO USUARIO (CODUSUARIO, DESUSUARIO, CODEMPRESA) VALUES (1, 'ADMIN', 1)")
        s.Ejecutar("INSERT INTO PROVEEDOR (CODPROVEEDOR, NUMPROVEEDOR, APELLIDO, NOMBRE) VALUES (1, '100', 'PEREZ', 'JUAN')")
        s.Ejecutar("INSERT INTO FAMILIA (CODFAMILIA, NUMFAMILIA, DESFAMILIA, CODEMPRESA) VALUES (1, '1', 'ROPA', 1)")
        s.Ejecutar("INSERT INTO LINEA (CODLINEA, NUMLINEA, DESLINEA, CODEMPRESA) VALUES (1, '1', 'CABALLERO', 1)")
        s.Ejecutar("INSERT INTO RUBRO (CODRUBRO, NUMRUBRO, DESRUBRO, CODEMPRESA) VALUES (1, '1', 'VESTIR', 1)")
        s.Ejecutar("INSERT INTO UNIDADMEDIDA (CODMEDIDA, NUMMEDIDA, DESMEDIDA, CODEMPRESA) VALUES (1, '1', 'UNIDAD', 1)")
        s.Ejecutar("INSERT INTO PLANCUENTAS (CODPLANCUENTA, NUMPLANCUENTA, DESPLANCUENTA, CODEMPRESA) VALUES (1, '1.1.4', 'MERCADERIAS', 1)")
        ' Status 3 belongs to company 2, not to the company of the reports. The numbers are
        ' strings, so as text '10' sorts before '2'.
        s.Ejecutar("INSERT INTO ESTADOPRODUCTO (CODESTADOPRODUCTO, NUMESTADOPRODUCTO, DESESTADOPRODUCTO, CODEMPRESA) VALUES (1, '2', 'NUEVO', 1), (2, '10', 'USADO', 1), (3, '1', 'OTRA EMPRESA', 2)")
        ' A001 in guaraníes (average cost 1000), B002 in dólares (average cost 1.5)
        s.Ejecutar("INSERT INTO PRODUCTOS (CODPRODUCTO, CODEMPRESA, CODIGOBARRA, DESPRODUCTO, CODFAMILIA, CODLINEA, CODRUBRO, CODMEDIDA, CODMONEDA, " &
                   "CUENTAMERCADERIA, ULTIMOCOSTO, COSTOPP, FECHAPP, ACTUALIZARSTOCK) VALUES " &
                   "(1, 1, 'A001', 'CAMISA', 1, 1, 1, 1, 1, 1, 1200, 1000, '20240101', 1), (2, 1, 'B002', 'PANTALON', 1, 1, 1, 1, 2, 1, 2, 1.5, '20240101', 1)")
        ' Stock today; since the inventory of 01/01/2024 it moved as the documents below say
        s.Ejecutar("INSERT INTO PRODUCTOSUCURSAL (CODPRODUCTO, CODSUCURSAL, CANTIDAD, STOCKINICIAL, COSTOPPALCIERRE, ULTIMOINVENTARIO) VALUES " &
                   "(1, 1, 5, 0, 0, '20240101'), (2, 1, 17, 0, 0, '20240101'), (1, 2, 2, 0, 0, '20240101'), (2, 2, 2, 0, 0, '20240101')")

        ' Transfer 0001 from CENTRAL to DEPOSITO on 10/01/2024
        s.Ejecutar("INSERT INTO TRANFERENCIA (CODTRANSFERENCIA, CODEMPRESA, CODSUCURSAL, SUCURSALDESTINO, CODCOMPROBANTE, CODMONEDA, NUMTRANSFERENCIA, FECHATRANSFERENCIA, COTIZACION1) " &
                   "VALUES (1, 1, 1, 2, 4, 1, '0001', '20240110', 1)")
        ' The costs are in guaraníes (rate 1). For B002, 10500 and 14000 are its average cost 1.5
        ' and last cost 2 in dólares, each times 7000.
        s.Ejecutar("INSERT INTO TRANSFERENCIASDETALLE (CODTRANSFERENCIA, CODPRODUCTO, CANTIDADTRANFERENCIA, COSTOPROMEDIO, COSTOULTIMO, LINEANUMERO) VALUES " &
                   "(1, 1, 3, 1000, 1200, 1), (1, 2, 2, 10500, 14000, 2)")
        ' Transfer 2, saved without a number, on 05/03/2024 (after the period of the reports)
        s.Ejecutar("INSERT INTO TRANFERENCIA (CODTRANSFERENCIA, CODEMPRESA, CODSUCURSAL, SUCURSALDESTINO, CODCOMPROBANTE, CODMONEDA, NUMTRANSFERENCIA, FECHATRANSFERENCIA, COTIZACION1) " &
                   "VALUES (2, 1, 1, 2, 4, 1, NULL, '20240305', 1)")
        s.Ejecutar("INSERT INTO TRANSFERENCIASDETALLE (CODTRANSFERENCIA, CODPRODUCTO, CANTIDADTRANFERENCIA, COSTOPROMEDIO, COSTOULTIMO, LINEANUMERO) VALUES (2, 1, 1, 1000, 1200, 1)")
        ' Adjustment: one A001 less in DEPOSITO on 01/02/2024
        s.Ejecutar("INSERT INTO AJUSTE (CODAJUSTE, CODEMPRESA, CODSUCURSAL, FECHAAJUSTE, TIPOAJUSTE) VALUES (1, 1, 2, '20240201', 0)")
        ' The stock in DEPOSITO today follows from this: A001 gets +3 from transfer 0001 and −1
        ' from this adjustment, which is 2, and B002 gets +2, which is 2. Both match the
        ' PRODUCTOSUCURSAL rows for branch 2.
        s.Ejecutar("INSERT INTO AJUSTEDETALLE (CODAJUSTE, CODPRODUCTO, CANTIDADAJUSTE, LINEANUMERO) VALUES (1, 1, 1, 1)")

        ' Purchase order 0005 in dólares at 7000 on 12/01/2024
        s.Ejecutar("INSERT INTO ORDENCOMPRA (CODORDENCOMPRA, CODEMPRESA, CODSUCURSAL, CODCOMPROBANTE, CODPROVEEDOR, CODMONEDA, NUMORDENCOMPRA, FECHAORDEN, PLAZOENTREGA, COTIZACION1, COTIZACION2) " &
                   "VALUES (1, 1, 1, 5, 1, 2, '0005', '20240112', '30 DIAS', 7000, 1)")
        ' CANTIDADAUTORI is NULL on the B002 line and 8 of 10 on the A001 line. The costs are in
        ' dólares, so the order totals 4 × 3 + 10 × 2.5 = 37 dólares, or 259000 guaraníes at 7000.
        s.Ejecutar("INSERT INTO ORDENCOMPRADETALLE (CODORDENCOMPRA, CODPRODUCTO, LINEANUMERO, CANTIDAD, COSTO, CANTIDADAUTORI) VALUES " &
                   "(1, 2, 1, 4, 3, NULL), (1, 1, 2, 10, 2.5, 8)")

        ' Purchases: 0000501 in guaraníes on credit, 0000502 in dólares cash
        s.Ejecutar("INSERT INTO COMPRAS (CODCOMPRA, CODEMPRESA, CODSUCURSAL, CODCOMPROBANTE, CODPROVEEDOR, CODMONEDA, NUMCOMPRA, FECHACOMPRA, FECGRA, MODALIDADPAGO, " &
                   "COTIZACION1, COTIZACION2, TOTALEXENTA, TOTALGRAVADA, TOTALIVA, TOTALDESCUENTO, TOTALCOMPRA) VALUES " &
                   "(1, 1, 1, 6, 1, 1, '0000501', '20240105', '20240105', 1, 1, 1, 0, 220000, 22000, 0, 242000), " &
                   "(2, 1, 1, 6, 1, 2, '0000502', '20240106', '20240106', 0, 7000, 1, 0, 30, 3, 0, 33)")
        ' The lines agree with the headers. For 0000501, 10 × 22000 gross = 220000 = TOTALGRAVADA,
        ' and with IVA 22000 that gives 242000. For 0000502, 20 × 1.5 = 30, and with IVA 3 that
        ' gives 33.
        s.Ejecutar("INSERT INTO COMPRASDETALLE (CODCOMPRA, CODPRODUCTO, CANTIDADCOMPRA, COSTOUNITARIO, COSTOBRUTO, COSTOPROMEDIO, FACTORPROMEDIO) VALUES " &
                   "(1, 1, 10, 20000, 22000, 21000, 500), (2, 2, 20, 1.5, 1.5, 1.5, 0)")

        ' Sales: 0000101 in guaraníes cash on 15/02/2024 (5% discount), 0000102 in dólares on credit on 18/01/2024; 0000103 voided
        s.Ejecutar("INSERT INTO VENTAS (CODVENTA, CODEMPRESA, CODSUCURSAL, CODCOMPROBANTE, CODCLIENTE, CODVENDEDOR, CODUSUARIO, CODMONEDA, NUMVENTA, FECHAVENTA, " &
                   "MODALIDADPAGO, ESTADO, COTIZACION1, COTIZACION2, PORCENTAJEDESCUENTO, TOTALEXENTA, TOTALGRAVADA, TOTALIVA, TOTALDESCUENTO) VALUES " &
                   "(1, 1, 1, 1, 1, 1, 1, 1, '0000101', '20240215', 0, 0, 1, 1, 5, 0, 100000, 10000, 5000), " &
                   "(2, 1, 1, 2, 2, 1, 1, 2, '0000102', '20240118', 1, 0, 7000, 1, 0, 0, 20, 2, 0), " &
                   "(3, 1, 1, 1, 1, 1, 1, 1, '0000103', '20240120', 0, 1, 1, 1, 0, 0, 999, 99, 0)")
        ' The lines agree with the headers. For 0000101, 2 × 50000 = 100000 = TOTALGRAVADA, and
        ' the 5% DESC gives a net of 47500 and a TOTALDESCUENTO of 2 × 2500 = 5000. For 0000102, 1
        ' × 10 + 2 × 5 = 20. The voided 0000103 (ESTADO 1) has 9 × 111 = 999.
        s.Ejecutar("INSERT INTO VENTASDETALLE (CODVENTA, LINEANUMERO, CODPRODUCTO, CANTIDADVENTA, PRECIOVENTABRUTO, PRECIOVENTANETO, COSTOPROMEDIO, COSTOULTIMO, [DESC], PORCENCOMI) VALUES " &
                   "(1, 1, 1, 2, 50000, 47500, 25000, 30000, 5, 3), " &
                   "(2, 1, 1, 1, 10, 10, 3.5, 4, 0, NULL), (2, 2, 2, 2, 5, 5, 1.5, 1.5, 0, NULL), " &
                   "(3, 1, 1, 9, 111, 111, 1, 1, 0, NULL)")

        ' Returns: one A001 of 0000101 on 20/02/2024 (guaraníes), one B002 of 0000102 on 28/01/2024 (dólares)
        s.Ejecutar("INSERT INTO DEVOLUCION (CODDEVOLUCION, CODEMPRESA, CODSUCURSAL, CODCOMPROBANTE, CODCLIENTE, CODVENDEDOR, CODMONEDA, CODVENTA, NUMDEVOLUCION, " &
                   "FECHADEVOLUCION, FECGRA, ESTADO, COTIZACION1, PORCENTAJEDESCUENTO, TOTALEXENTA, TOTALGRAVADA, TOTALIVA, TOTALDESCUENTO) VALUES " &
                   "(1, 1, 1, 3, 1, 1, 1, 1, '0000301', '20240220', '20240220', 0, 1, 5, 0, 50000, 5000, 2500), " &
                   "(2, 1, 1, 3, 2, 1, 2, 2, '0000302', '20240128', '20240128', 0, 7000, 0, 0, 5, 0.5, 0)")
        ' Each return line equals its header: 1 × 50000 = 50000 with discount 2500, and 1 × 5 = 5.
        ' The stock in CENTRAL today follows from all the documents, leaving out the voided sale:
        ' A001 is 10 − 3 − 2 − 1 + 1 = 5, and B002 is 20 − 2 − 2 + 1 = 17.
        s.Ejecutar("INSERT INTO DEVOLUCIONDETALLE (CODDEVOLUCION, CODPRODUCTO, LINEANUMERO, CANTIDADDEVUELTA, PRECIOBRUTO, PRECIONETO, COSTOULTIMO) VALUES " &
                   "(1, 1, 1, 1, 50000, 47500, 30000), (2, 2, 1, 1, 5, 5, 1.5)")
    End Sub

    ''' <summary>The report class as the front end sets it up.</summary>
    Public Function NuevoInforme() As TalnoTec.Informes
        Dim inf As New TalnoTec.Informes
        ' Company 1 matches every row Cargar writes with a CODEMPRESA, except status 3 of
        ' ESTADOPRODUCTO.
        inf.empCodigo = 1
        ' The name is set only here, because the EMPRESA row Cargar writes has just a code and an
        ' address.
        inf.empDescripcion = "TALNO SA"
        Return inf
    End Function

    ''' <summary>A Numero column as a decimal.</summary>
    Public Function N(fila As DataRow, columna As String) As Decimal
        ' Convert.ToDecimal throws on DBNull, so a NULL cell makes the test fail instead of
        ' reading as zero.
        Return Convert.ToDecimal(fila(columna))
    End Function

End Module
