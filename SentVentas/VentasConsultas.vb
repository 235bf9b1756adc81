Imports BD 'Para la conexion con el servidor
Imports System.Data.SqlClient
Partial Public Class Ventas

#Region " Metodos Public "

#Region " Transacciones Ventas "

    ''' <summary>
    ''' ser is not created here, so an earlier call that sets ser must run first.
    ''' </summary>
    Public Function DsRecorrerCodigoSursalPertenece(ByVal codigo_empresa As Int64, ByVal tipoprecio As Integer, ByVal codSucPertenece As String, Optional ByVal con_presupuesto As String = "N") As DataSet
        ' Returns a DataSet whose first table has one codventa column, with one row for each sale
        ' of the company in the branch codSucPertenece whose ESTADO is not 5. cnn, da, sql and ds
        ' are fields shared by every method of the class, so each call overwrites them. ds is
        ' given a new DataSet here, so a DataSet returned by an earlier call keeps its own rows.
        ' Methods that run ser = New ABD, such as DsRecorrerDescripcion or drDetalle, leave ser
        ' set for this method. The New SqlConnection is replaced at once by the connection
        ' ser.Abrir returns.
        cnn = New SqlConnection

        cnn = ser.Abrir

        da = New SqlDataAdapter
        sql = ""
        ' The company code goes into the text as a numeric literal, while the branch goes in
        ' through the @CODSUCURSAL parameter, so its string value is bound rather than parsed. In
        ' SQL a NULL ESTADO fails the <> 5 test, so such sales are left out too.
        sql = "SELECT codventa FROM ventas V WHERE V.codempresa = " & codigo_empresa & vbNewLine _
                & " AND codsucursal = @CODSUCURSAL AND V.ESTADO <> 5 "
        da = New SqlDataAdapter(sql, cnn)
        da.SelectCommand.Parameters.AddWithValue("@CODSUCURSAL", codSucPertenece)
        ds = New DataSet
        ' There is no Try here, so an error from Fill goes to the caller.
        da.Fill(ds)
        ser.Cerrar(cnn)
        Return ds
    End Function

    ''' <summary>
    ''' Works like DsRecorrerCodigoSursalPertenece and has the same need for ser to be set. It also
    ''' drops sales in state 1 and keeps only those whose ENTREGADO equals the given value. For
    ''' example, entregado = 0 appends "V.ENTREGADO = 0". NOT IN (1,5) also leaves out rows whose
    ''' ESTADO is NULL.
    ''' </summary>
    Public Function DsRecorrerCodigoSursalPerteneceEntregado(ByVal codigo_empresa As Int64, ByVal tipoprecio As Integer, _
                                                            ByVal codSucPertenece As String, ByVal entregado As Int16, _
                                                            Optional ByVal con_presupuesto As String = "N") As DataSet
        cnn = New SqlConnection

        cnn = ser.Abrir

        da = New SqlDataAdapter
        sql = ""
        sql = "SELECT codventa FROM ventas V WHERE V.codempresa = " & codigo_empresa & vbNewLine _
                & " AND codsucursal = @CODSUCURSAL AND V.ESTADO NOT IN(1,5) AND V.ENTREGADO = " & entregado
        da = New SqlDataAdapter(sql, cnn)
        da.SelectCommand.Parameters.AddWithValue("@CODSUCURSAL", codSucPertenece)
        ds = New DataSet
        da.Fill(ds)
        ser.Cerrar(cnn)

        Return ds
    End Function

    ''' <summary>
    ''' Builds a fresh ABD, so no earlier call is needed. Afterwards ser points to this new instance
    ''' for later methods that depend on it. The result is the header of a single sale joined to the
    ''' display text of its related records.
    ''' </summary>
    Public Function DsRecorrerDescripcion(ByVal codigo_de_busqueda As Int64, ByVal codigo_empresa As Int64) As DataSet
        ser = New ABD
        cnn = New SqlConnection

        cnn = ser.Abrir

        da = New SqlDataAdapter
        sql = ""

        ' The inner joins mean a sale with no matching client, currency, seller, branch, voucher
        ' type, payment condition, price list or user row returns an empty table. Driver, route,
        ' order and the order's voucher type are outer joins. Route columns fall back to 0 and a
        ' blank, CODPEDIDO falls back to 0, and the driver columns stay NULL. Style 103 formats
        ' FECHAVENTA as dd/mm/yyyy text. With no order, 'PEDIDO ' + NULL is NULL, so NUMPEDIDO
        ' becomes 'SIN PEDIDO'. With type A and number 12 it reads 'PEDIDO A - Nº 12'.
        sql = "SELECT V.CODVENTA, V.CODCLIENTE, V.CODMONEDA, V.CODCOMPROBANTE, V.CODSUCURSAL, ISNULL(V.CODCLIENTEPROFESIONAL,0) AS CODCLIENTEPROFESIONAL, V.COMISIONPROFESIONAL, " & vbNewLine _
        & "CONVERT(VARCHAR(10), V.FECHAVENTA, 103) AS FECHAVENTA, V.TOTALEXENTA, V.TOTALGRAVADA, V.TOTALIVA, V.TOTALDESCUENTO, V.COTIZACION1, " & vbNewLine _
        & "V.COTIZACION2, V.NUMVENTA, V.FECGRA, V.TIPOVENTA, V.MODALIDADPAGO, V.CODVENDEDOR, RTRIM(U.DESUSUARIO) AS USUARIO, " & vbNewLine _
        & "ISNULL(R.CODRUTA,0) AS CODRUTA, ISNULL(RTRIM(R.DESRUTA), ' ') AS DESRUTA, ISNULL(RTRIM(R.NUMRUTA),' ') AS NUMRUTA, " & vbNewLine _
        & "RTRIM(VD.NUMVENDEDOR) AS NUMVENDEDOR, RTRIM(VD.DESVENDEDOR) AS DESVENDEDOR, " & vbNewLine _
        & "RTRIM(C.NUMCLIENTE) AS NUMCLIENTE, RTRIM(C.NOMBRE) AS NOMBRECLIENTE, C.MAYORISTA, " & vbNewLine _
        & "ISNULL((SELECT RTRIM(CL.NUMCLIENTE) FROM CLIENTES CL WHERE V.CODCLIENTEPROFESIONAL=CL.CODCLIENTE), '') AS NUMCLIENTEPROFESIONAL, " & vbNewLine _
        & "ISNULL((SELECT (RTRIM(CL.NOMBRE)) FROM CLIENTES CL WHERE V.CODCLIENTEPROFESIONAL=CL.CODCLIENTE), '') AS NOMBRECLIENTEPROFESIONAL, " & vbNewLine _
        & "RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, " & vbNewLine _
        & "RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, " & vbNewLine _
        & "RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTE, V.PORCENTAJEDESCUENTO, V.ESTADO, V.TIPOPRECIO, V.DIRENVIO, " & vbNewLine & vbNewLine _
        & "RTRIM(CP.NUMCONDICION) AS NUMCONDICION, V.CODCONDICION, " & vbNewLine _
        & "RTRIM(CP.DESCONDICION) AS DESCONDICION, " & vbNewLine & vbNewLine _
        & "RTRIM(TL.NUMLISTA) AS NUMLISTA, V.CODLISTA, " & vbNewLine _
        & "RTRIM(TL.DESLISTA) AS DESLISTA, " & vbNewLine & vbNewLine _
        & "RTRIM(CH.NUMCHOFER) AS NUMCHOFER, V.CODCHOFER, " & vbNewLine _
        & "RTRIM(CH.DESCHOFER) AS DESCHOFER, " & vbNewLine & vbNewLine _
        & "ISNULL(PD.CODPEDIDO, 0) AS CODPEDIDO, V.ENTREGADO, " & vbNewLine _
        & "ISNULL('PEDIDO ' + (RTRIM(TCP.NUMTIPOCOMPRO) + ' - Nº ' + RTRIM(PD.NUMPEDIDO)), 'SIN PEDIDO') AS NUMPEDIDO, " & vbNewLine _
        & "V.CUOTAS " & vbNewLine _
        & "FROM VENTAS V INNER JOIN CLIENTES C ON V.CODCLIENTE = C.CODCLIENTE " & vbNewLine _
        & "INNER JOIN MONEDA M ON V.CODMONEDA = M.CODMONEDA " & vbNewLine _
        & "INNER JOIN VENDEDOR VD ON V.CODVENDEDOR = VD.CODVENDEDOR " & vbNewLine _
        & "INNER JOIN SUCURSAL S ON V.CODSUCURSAL = S.CODSUCURSAL " & vbNewLine _
        & "INNER JOIN TIPOCOMPROBANTE TC ON V.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbNewLine _
        & "INNER JOIN CONDICIONPAGO CP ON V.CODCONDICION = CP.CODCONDICION " & vbNewLine _
        & "INNER JOIN TIPOLISTA TL ON V.CODLISTA = TL.CODLISTA " & vbNewLine _
        & "LEFT OUTER JOIN CHOFERES CH ON V.CODCHOFER = CH.CODCHOFER " & vbNewLine _
        & "LEFT OUTER JOIN RUTAS R ON V.CODRUTA = R.CODRUTA " & vbNewLine _
        & "INNER JOIN USUARIO U ON U.CODUSUARIO = V.CODUSUARIO " & vbNewLine _
        & "LEFT OUTER JOIN PEDIDO PD ON PD.CODPEDIDO = V.CODPEDIDO " & vbNewLine _
        & "LEFT OUTER JOIN TIPOCOMPROBANTE TCP ON TCP.CODCOMPROBANTE = PD.CODCOMPROBANTE " & vbNewLine _
        & "WHERE V.CODVENTA = " & codigo_de_busqueda & " AND V.ESTADO <> 5 "
        da = New SqlDataAdapter(sql, cnn)
        ds = New DataSet
        da.Fill(ds)
        ser.Cerrar(cnn)
        Return ds
    End Function

    Public Function DsRecorrerDescripcionNARCISO(ByVal codigoAjuste As Int64, ByVal codigo_empresa As Int64) As DataTable
        ' Reads an adjustment header (table AJUSTE), not a sale. ser must already be set. This
        ' overload works on the shared sqlc connection rather than cnn.
        ser.Abrir(sqlc)
        ' dtDescripcion is reused, so every call empties the table returned by the previous call;
        ' callers holding that table see it change. sqlc, cmd and dtDescripcion must already exist
        ' before this method runs.
        dtDescripcion.Rows.Clear()
        sql = ""
        ' All five joins are inner, so an adjustment missing its branch, voucher type, concept,
        ' currency or user gives no rows. The ESTADOSTOCK condition sits inside an SQL comment, so
        ' adjustments in any stock state are returned, with a NULL ESTADOSTOCK shown as 0.
        sql = " SELECT S.CODSUCURSAL, RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, " & _
            " TC.CODCOMPROBANTE, RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTE, " & _
            " A.NUMAJUSTE, CONVERT(VARCHAR(10), A.FECHAAJUSTE, 103) AS FECHAAJUSTE, " & _
            " C.CODCONCEPTO, RTRIM(C.NUMCONCEPTO) AS NUMCONCEPTO, RTRIM(C.DESCONCEPTO) AS DESCONCEPTO, " & _
            " A.TIPOAJUSTE, A.COTIZACION1, A.COTIZACION2, " & _
            " M.CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, " & _
            " RTRIM(U.DESUSUARIO) AS USUARIO,ISNULL(A.ESTADOSTOCK,0) AS ESTADOSTOCK " & _
            " FROM AJUSTE A INNER JOIN SUCURSAL S ON A.CODSUCURSAL = S.CODSUCURSAL " & _
            " INNER JOIN TIPOCOMPROBANTE TC ON A.CODCOMPROBANTE = TC.CODCOMPROBANTE " & _
            " INNER JOIN CONCEPTO C ON A.CODCONCEPTO = C.CODCONCEPTO " & _
            " INNER JOIN MONEDA M ON A.CODMONEDA = M.CODMONEDA " & _
            " INNER JOIN USUARIO U ON A.CODUSUARIO = U.CODUSUARIO " & _
            " WHERE CODAJUSTE = " & codigoAjuste & " /*and ESTADOSTOCK = 0*/"

        Try
            ' cmd is the shared command field. Its connection and text are replaced here instead
            ' of a new command being built.
            cmd.Connection = sqlc
            cmd.CommandText = sql
            ' Any error is shown, and a failed query returns the table as cleared above, with no
            ' rows.
            da = New SqlDataAdapter(cmd)
            da.Fill(dtDescripcion)
        Catch ex As Exception
            MsgBox(ex.ToString)

        Finally
            ' Finally closes sqlc whether Fill succeeded or failed.
            ser.Cerrar(sqlc)
        End Try
        Return dtDescripcion
    End Function

    'Recorrer detalle de ventas
    Public Function drDetalle(ByVal codigo_venta As Int64) As SqlDataReader
        ser = New ABD
        cnn = ser.Abrir
        sql = ""
        ' The result has one row per line of the sale, ordered by LINEANUMERO. Inner joins to
        ' PRODUCTOS and IVA drop any line whose product or IVA code has no match. DESC is
        ' bracketed because it is an SQL keyword. Its value is returned twice, as DESC and as
        ' DESCUENTOLINEA. A NULL LINEAPEDIDO reads as 0, and a missing order number reads as an
        ' empty string.
        sql = "SELECT V.CODVENTA, V.CODPRODUCTO, V.CANTIDADVENTA, ISNULL(V.COSTOPROMEDIO,0) AS COSTOPROMEDIO, " & vbNewLine & vbNewLine _
        & "V.PRECIOVENTABRUTO, V.PRECIOVENTANETO, V.PRECIOVENTALISTA, V.COSTOULTIMO, V.IVA, V.[DESC], V.PORCENCOMI, " & vbNewLine & vbNewLine _
        & "RTRIM(P.CODIGOBARRA) AS CODIGOBARRA, ISNULL(RTRIM(P.DESPRODUCTO),'') AS DESPRODUCTO, V.NROROLLO AS NROROLLO, " & vbNewLine & vbNewLine _
        & "P.CODMONEDA, P.GARANTIA, P.CODIVA, I.COHEFICIENTE, V.[DESC] AS DESCUENTOLINEA, ISNULL(V.LINEAPEDIDO, 0) AS LINEAPEDIDO,ISNULL(RTRIM(V.NUMORDENFABRICACION),'') AS ORDENFABRICACION " & vbNewLine & vbNewLine _
        & "FROM VENTASDETALLE V " & vbNewLine & vbNewLine _
        & "INNER JOIN PRODUCTOS P ON V.CODPRODUCTO = P.CODPRODUCTO " & vbNewLine & vbNewLine _
        & "INNER JOIN IVA I ON I.CODIVA = P.CODIVA " & vbNewLine & vbNewLine _
        & "WHERE V.CODVENTA = " & codigo_venta & " order by v.LINEANUMERO"
        Try
            ' On success the connection is not closed here. It stays open until the caller closes
            ' the returned reader.
            cmd = New SqlCommand(sql, cnn)
            ' The timeout is in seconds, so 5000 allows over 80 minutes.
            cmd.CommandTimeout = 5000
            ' dr is a shared field, and a later call to any reader method reassigns it. The reader
            ' already returned to a caller is a separate object and stays usable.
            dr = cmd.ExecuteReader
            Return dr
        Catch ex As Exception
            ' On error a message box is shown, the connection is closed and Nothing is returned,
            ' so callers must check for Nothing before reading.
            MsgBox(ex.ToString)
            ser.Cerrar(cnn)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Reads the lines of an adjustment, despite the parameter name codigo_venta, and builds its
    ''' own ABD. Only lines whose estadostock is 1 are returned. A NULL estadostock counts as 0 and
    ''' is excluded. The comma joins with WHERE conditions act as inner joins on product and IVA.
    ''' </summary>
    Public Function drDetalleNARCISO(ByVal codigo_venta As Int64) As SqlDataReader
        ser = New ABD
        cnn = ser.Abrir
        sql = ""
        ' Adjustment lines are returned under the same column names as drDetalle so the same
        ' reading code can use them. Prices are fixed at 1, IVA at 10, discounts and commission at
        ' 0. ORDENFABRICACION here is the integer 0, not the string drDetalle returns. CODLINEA,
        ' CODESTADOPRODUCTO and CODMARCA exist only in this result.
        sql = "SELECT V.CODAJUSTE, V.CODPRODUCTO, V.CANTIDADAJUSTE AS CANTIDADVENTA, ISNULL(V.COSTOPROMEDIO,0) AS COSTOPROMEDIO, " & _
            "V.COSTOULTIMO, 1 AS PRECIOVENTABRUTO, 1 AS PRECIOVENTANETO, 1 AS PRECIOVENTALISTA, 10 AS  IVA, 0 AS [DESC], 0 AS PORCENCOMI, " & _
            "RTRIM(P.CODIGOBARRA) AS CODIGOBARRA, ISNULL(RTRIM(P.DESPRODUCTO),'') AS DESPRODUCTO, P.CODMONEDA, P.GARANTIA," & _
            "P.CODIVA,I.COHEFICIENTE, 0 AS DESCUENTOLINEA,  0 AS LINEAPEDIDO,0 AS ORDENFABRICACION," & _
            "P.CODLINEA AS CODLINEA, V.NROROLLO, P.CODESTADOPRODUCTO, P.CODMARCA " & _
            "FROM AJUSTEDETALLE V, PRODUCTOS P, IVA I " & _
            "WHERE V.CODAJUSTE = " & codigo_venta & " AND V.CODPRODUCTO = P.CODPRODUCTO AND I.CODIVA = P.CODIVA and ISNULL(v.estadostock,0) = 1 ORDER BY LINEANUMERO"
        ' Error handling matches drDetalle. A failure shows the message, closes cnn and returns
        ' Nothing. Success leaves cnn open for the reader.
        Try
            cmd = New SqlCommand(sql, cnn)
            cmd.CommandTimeout = 5000
            dr = cmd.ExecuteReader
            Return dr
        Catch ex As Exception
            MsgBox(ex.ToString)
            ser.Cerrar(cnn)
        Finally

        End Try
    End Function

    'Buscar productos
    Public Function Productos_Datos(ByVal codigo_de_producto As Int64, ByVal codigo_empresa As Int64, ByVal codigo_sucursal As Int64, ByVal codigo_tipolista As Int64, ByVal codigo_moneda As Int64) As DataSet
        cnn = New SqlConnection
        da = New SqlDataAdapter
        cnn = ser.Abrir
        ' ser must already be set. Each code-to-text lookup is a correlated subquery limited to
        ' the company. It is cast to VARCHAR(40), so longer text is cut at 40 characters, and a
        ' missing match gives '' or 0. PRECIOVENTA comes only from the price whose priority has
        ' ORDEN = 1 for the given branch, list and currency, and defaults to 0. If two such prices
        ' exist, the scalar subquery raises an error.
        sql = ""
        ' The values are copied into NUMERIC(9) variables. A code above 999999999 makes the SET
        ' fail with an arithmetic overflow.
        sql = "DECLARE @EMPRE NUMERIC(9), @SUCU NUMERIC(9), @TIPOLI NUMERIC(9), @MONEDAVENTA NUMERIC(9) " & vbNewLine _
        & "SET @EMPRE = " & codigo_empresa & " SET @SUCU = " & codigo_sucursal & " " & vbNewLine _
        & "SET @TIPOLI = " & codigo_tipolista & " SET @MONEDAVENTA = " & codigo_moneda & " " & vbNewLine _
        & "SELECT P.CODPRODUCTO, RTRIM(P.DESPRODUCTO) AS DESPRODUCTO, P.CODFAMILIA, P.CODLINEA, P.CODRUBRO, " & vbNewLine _
        & "P.CODIVA, P.CODMEDIDA, P.CODMONEDA, P.CODESTADOPRODUCTO, ISNULL(P.CUENTAMERCADERIA,0)AS CODCUENTAMERCADERIA , " & vbNewLine _
        & "ISNULL(P.CUENTAVENTA,0) AS CODCUENTAVENTA, ISNULL(P.CUENTACOSTO,0) AS CODCUENTACOSTO, " & vbNewLine _
        & "RTRIM(P.CODIGOBARRA) AS CODIGOBARRA, P.COSTOANTERIOR, ISNULL(P.STOCKMINIMO,0) AS STOCKMINIMO, " & vbNewLine _
        & "ISNULL(P.STOCKMAXIMO,0) AS STOCKMAXIMO , P.FECHAINGRESO, ISNULL(RTRIM(P.CODIGOORIGINAL),'') AS CODIGOORIGINAL, " & vbNewLine _
        & "ISNULL(P.PORCENCOMI,0) AS PORCENCOMI, ISNULL(P.ULTIMOCOSTO,0) AS ULTIMOCOSTO, P.PRODUCTOACTIVO, ISNULL(P.COSTOPP,0) AS COSTOPP, " & vbNewLine _
        & "ISNULL(TL.CODLISTA,0) AS CODLISTA, ISNULL(RTRIM(TL.NUMLISTA),'') AS NUMLISTA, ISNULL(RTRIM(TL.DESLISTA),'') DESLISTA, " & vbNewLine _
        & "ISNULL(RTRIM(CAST((SELECT RTRIM(F.NUMFAMILIA) AS NUMFAMILIA FROM FAMILIA F WHERE P.CODFAMILIA = F.CODFAMILIA AND F.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMFAMILIA, " & vbNewLine _
        & "ISNULL(RTRIM(CAST((SELECT RTRIM(F.DESFAMILIA) AS DESFAMILIA FROM FAMILIA F WHERE P.CODFAMILIA = F.CODFAMILIA AND F.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESFAMILIA, " & vbNewLine _
        & "ISNULL(RTRIM(CAST((SELECT RTRIM(L.NUMLINEA) AS NUMLINEA FROM LINEA L WHERE P.CODLINEA = L.CODLINEA AND L.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMLINEA, " & vbNewLine _
        & "ISNULL(RTRIM(CAST((SELECT RTRIM(L.DESLINEA) AS DESLINEA FROM LINEA L WHERE P.CODLINEA = L.CODLINEA AND L.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESLINEA, " & vbNewLine _
        & "ISNULL(RTRIM(CAST((SELECT RTRIM(R.NUMRUBRO) AS NUMRUBRO FROM RUBRO R WHERE P.CODRUBRO = R.CODRUBRO AND R.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMRUBRO, " & vbNewLine _
        & "ISNULL(RTRIM(CAST((SELECT RTRIM(R.DESRUBRO) AS DESRUBRO FROM RUBRO R WHERE P.CODRUBRO = R.CODRUBRO AND R.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESRUBRO, " & vbNewLine _
        & "ISNULL(RTRIM(CAST((SELECT RTRIM(I.NUMIVA) AS NUMIVA FROM IVA I WHERE P.CODIVA = I.CODIVA AND I.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMIVA, " & vbNewLine _
        & "ISNULL(RTRIM(CAST((SELECT RTRIM(I.DESIVA) AS DESIVA FROM IVA I WHERE P.CODIVA = I.CODIVA AND I.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESIVA, " & vbNewLine _
        & "ISNULL((SELECT ISNULL(I.PORCENTAJEIVA,0) AS PORCENTAJEIVA FROM IVA I WHERE P.CODIVA = I.CODIVA AND I.CODEMPRESA = @EMPRE),0) AS PORCENTAJEIVA, " & vbNewLine _
        & "ISNULL((SELECT ISNULL(I.COHEFICIENTE,0) AS COHEFICIENTEIVA FROM IVA I WHERE P.CODIVA = I.CODIVA AND I.CODEMPRESA = @EMPRE),0) AS COHEFICIENTEIVA, " & vbNewLine _
        & "ISNULL(RTRIM(CAST((SELECT RTRIM(M.NUMMONEDA) AS NUMMONEDA FROM MONEDA M WHERE P.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMMONEDA, " & vbNewLine _
        & "ISNULL(RTRIM(CAST((SELECT RTRIM(M.DESMONEDA) AS DESMONEDA FROM MONEDA M WHERE P.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESMONEDA, " & vbNewLine _
        & "ISNULL(RTRIM(CAST((SELECT RTRIM(U.NUMMEDIDA) AS NUMMEDIDA FROM UNIDADMEDIDA U WHERE P.CODMEDIDA = U.CODMEDIDA AND U.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMMEDIDA, " & vbNewLine _
        & "ISNULL(RTRIM(CAST((SELECT RTRIM(U.DESMEDIDA) AS DESMEDIDA FROM UNIDADMEDIDA U WHERE P.CODMEDIDA = U.CODMEDIDA AND U.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESMEDIDA, " & vbNewLine _
        & "ISNULL(RTRIM(CAST((SELECT RTRIM(E.NUMESTADOPRODUCTO) AS NUMESTADPRODUCTO FROM ESTADOPRODUCTO E WHERE P.CODESTADOPRODUCTO = E.CODESTADOPRODUCTO AND E.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMESTADOPRODUCTO, " & vbNewLine _
        & "ISNULL(RTRIM(CAST((SELECT RTRIM(E.DESESTADOPRODUCTO) AS DESESTADPRODUCTO FROM ESTADOPRODUCTO E WHERE P.CODESTADOPRODUCTO = E.CODESTADOPRODUCTO AND E.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESESTADOPRODUCTO, " & vbNewLine _
        & "ISNULL(RTRIM(CAST((SELECT RTRIM(D.NUMDESCUENTO) AS NUMDESCUENTO FROM DESCUENTOPRODUCTO D WHERE P.CODDESCUENTO = D.CODDESCUENTO AND D.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMDESCUENTO, " & vbNewLine _
        & "ISNULL((SELECT ISNULL(D.PORCENTAJEDESCUENTO,0) AS PORCENTAJEDESCUENTO FROM DESCUENTOPRODUCTO D WHERE P.CODDESCUENTO = D.CODDESCUENTO AND D.CODEMPRESA = @EMPRE),0) AS PORCENTAJEDESCUENTO, " & vbNewLine _
        & "ISNULL(RTRIM(CAST((SELECT RTRIM(PLA.NUMPLANCUENTA) AS CUENTA1 FROM PLANCUENTAS PLA WHERE P.CUENTAMERCADERIA = PLA.CODPLANCUENTA AND PLA.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMCTAMER, " & vbNewLine _
        & "ISNULL(RTRIM(CAST((SELECT RTRIM(PLA.DESPLANCUENTA) AS DESCUENTA1 FROM PLANCUENTAS PLA WHERE P.CUENTAMERCADERIA = PLA.CODPLANCUENTA AND PLA.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESCTAMER, " & vbNewLine _
        & "ISNULL(RTRIM(CAST((SELECT RTRIM(PLA.NUMPLANCUENTA) AS CUENTA2 FROM PLANCUENTAS PLA WHERE P.CUENTAVENTA = PLA.CODPLANCUENTA AND PLA.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMCTAVTA, " & vbNewLine _
        & "ISNULL(RTRIM(CAST((SELECT RTRIM(PLA.DESPLANCUENTA) AS DESCUENTA2 FROM PLANCUENTAS PLA WHERE P.CUENTAVENTA = PLA.CODPLANCUENTA AND PLA.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESCTAVTA, " & vbNewLine _
        & "ISNULL(RTRIM(CAST((SELECT RTRIM(PLA.NUMPLANCUENTA) AS CUENTA3 FROM PLANCUENTAS PLA WHERE P.CUENTACOSTO = PLA.CODPLANCUENTA AND PLA.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMCTACOSTO, " & vbNewLine _
        & "ISNULL(RTRIM(CAST((SELECT RTRIM(PLA.DESPLANCUENTA) AS DESCUENTA3 FROM PLANCUENTAS PLA WHERE P.CUENTACOSTO = PLA.CODPLANCUENTA AND PLA.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESCTACOSTO, " & vbNewLine _
        & "ISNULL((SELECT ISNULL(PR.PRECIOVENTA,0) AS PRECIOVENTA FROM PRECIO PR, PRECIOPRIORIDAD PP WHERE P.CODPRODUCTO = PR.CODPRODUCTO AND PR.CODEMPRESA = @EMPRE " & vbNewLine _
        & "AND PR.CODSUCURSAL = @SUCU AND PR.CODLISTA = @TIPOLI AND PR.CODMONEDA = @MONEDAVENTA " & vbNewLine _
        & "AND PR.CODPRIORIDAD = PP.CODPRIORIDAD AND PP.ORDEN = 1),0) AS PRECIOVENTA " & vbNewLine _
        & "FROM PRODUCTOS P " & vbNewLine _
        & "LEFT OUTER JOIN PRECIO PR ON PR.CODPRODUCTO = P.CODPRODUCTO AND PR.CODEMPRESA = @EMPRE AND PR.CODSUCURSAL = @SUCU " & vbNewLine _
        & "AND PR.CODLISTA = @TIPOLI AND PR.CODMONEDA = @MONEDAVENTA " & vbNewLine _
        & "LEFT OUTER JOIN TIPOLISTA TL ON PR.CODLISTA = TL.CODLISTA " & vbNewLine _
        & "WHERE P.CODPRODUCTO = " & codigo_de_producto & " AND P.CODEMPRESA = " & codigo_empresa & ""
        ' The outer join to PRECIO has no priority filter, so the product appears once for each
        ' matching price row, or once with list 0 when none exists. For example, prices at
        ' priorities 1 and 2 give two rows that share the same PRECIOVENTA. Errors from Fill reach
        ' the caller.
        da = New SqlDataAdapter(sql, cnn)
        ds = New DataSet
        da.Fill(ds)
        ser.Cerrar(cnn)
        Return ds
    End Function

    ''' <summary>
    ''' Builds a fresh ABD and leaves ser pointing at it. The connection is the shared cnn field, so
    ''' the next reader method replaces that field while this reader may still be open.
    ''' </summary>
    Public Function BuscarConfiguracion(ByVal Codigo_Empresa As Int64) As SqlDataReader
        ser = New ABD
        cnn = ser.Abrir
        sql = ""
        ' NULL settings come back as 0, so a missing value reads the same as a stored 0. A company
        ' with no VENTASCONFIG row gives a reader with no rows.
        sql = "SELECT V.CODCONFIG, V.CODEMPRESA, " & vbNewLine _
        & "isnull(V.VENCIMIENTOFACTURA, 0) as VENCIMIENTOFACTURA,  " & vbNewLine _
        & "isnull(V.PORCIENTODESCUENTO, 0) as PORCIENTODESCUENTO,  " & vbNewLine _
        & "isnull(V.CONTROLLIMITE, 0) as CONTROLLIMITE,  " & vbNewLine _
        & "isnull(V.MODIFICAPRECIO, 0) as MODIFICAPRECIO,  " & vbNewLine _
        & "isnull(V.STOCKNEGATIVO, 0) as STOCKNEGATIVO,  " & vbNewLine _
         & "isnull(V.PORCINTERESCRED, 0) as PORCINTERESCRED, " & vbNewLine _
         & "isnull(V.CLIENTE, 0) as CLIENTE " & vbNewLine _
        & "FROM VENTASCONFIG V WHERE V.CODEMPRESA = " & Codigo_Empresa & ""
        Try
            cmd = New SqlCommand(sql, cnn)
            ' On error the Catch shows it, closes the connection and returns Nothing. Otherwise the
            ' caller owns the reader and must close it to release the connection.
            dr = cmd.ExecuteReader
            Return dr
        Catch ex As Exception
            MsgBox(ex.ToString)
            ser.Cerrar(cnn)
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Returns the installments recorded in facturacobrar for one sale, renamed to cuota, importe
    ''' and vencimiento. There is no ORDER BY, so callers cannot rely on installment order. A sale
    ''' without installments gives a reader with no rows.
    ''' </summary>
    Public Function drfaccob(ByVal codigo_venta As Int64) As SqlDataReader
        ser = New ABD
        cnn = ser.Abrir
        sql = ""
        sql = "select f.codventa, f.codnumerocuota as cuota, f.importecuota as importe, " & vbNewLine _
        & "f.fechavcto as vencimiento, f.fecgra " & vbNewLine _
        & "from facturacobrar f " & vbNewLine _
        & "where f.codventa = " & codigo_venta & " "
        Try
            cmd = New SqlCommand(sql, cnn)
            ' With no Catch, errors reach the caller. On success the connection stays open until
            ' the reader is closed.
            dr = cmd.ExecuteReader
            Return dr
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Only stock rows whose branch exists in SUCURSAL are returned. No roll number filter is
    ''' applied, so every PRODUCTOSUCURSAL row for the product and branch comes back with its own
    ''' CANTIDAD, and nothing is summed. A caller that reads only the first row sees one of them.
    ''' </summary>
    Public Function Producto_Sucursal(ByVal codigo_de_producto As Int64, ByVal codigo_sucursal As Int64) As SqlDataReader
        ser = New ABD
        cnn = ser.Abrir

        sql = ""

        ' ISNULL covers only a NULL quantity. When the product has no row for the branch, the
        ' reader has no rows, and callers must treat a False Read as no stock.
        sql = "SELECT ISNULL(PS.CANTIDAD,0) AS CANTIDAD " & vbNewLine _
        & "FROM PRODUCTOSUCURSAL PS, SUCURSAL S WHERE PS.CODPRODUCTO = " & codigo_de_producto & " " & vbNewLine _
        & "AND PS.CODSUCURSAL = " & codigo_sucursal & " " & vbNewLine _
        & "AND PS.CODSUCURSAL = S.CODSUCURSAL "

        Try
            cmd = New SqlCommand(sql, cnn)
            dr = cmd.ExecuteReader
            Return dr
        Catch ex As Exception
            MsgBox(ex.ToString)
            ser.Cerrar(cnn)
        Finally

        End Try
    End Function

    Public Function Producto_Sucursal25(ByVal codigo_de_producto As Int64, ByVal codigo_sucursal As Int64, ByVal NumeroRollo As String) As SqlDataReader
        ser = New ABD
        cnn = ser.Abrir

        sql = ""

        sql = "SELECT ISNULL(PS.CANTIDAD,0) AS CANTIDAD " & vbNewLine _
        & "FROM PRODUCTOSUCURSAL PS, SUCURSAL S WHERE PS.CODPRODUCTO = " & codigo_de_producto & " " & vbNewLine _
        & "AND PS.CODSUCURSAL = " & codigo_sucursal & " " & vbNewLine _
        & "AND PS.NROROLLO = @NROROLLO " & vbNewLine _
        & "AND PS.CODSUCURSAL = S.CODSUCURSAL "

        Try
            cmd = New SqlCommand(sql, cnn)
            ' The parameter is added after the command is built but before ExecuteReader, which is
            ' the point at which SqlCommand sends it.
            cmd.Parameters.AddWithValue("@NROROLLO", NumeroRollo)
            dr = cmd.ExecuteReader
            Return dr
        Catch ex As Exception
            MsgBox(ex.ToString)
            ser.Cerrar(cnn)
        Finally

        End Try
    End Function

#End Region
#End Region
End Class
