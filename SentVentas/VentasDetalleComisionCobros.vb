' Reads sale, quote, order, product, price, installment and receipt-payment data into DataTables,
' and records commission changes on a sale inside a transaction with an audit entry. Most readers
' follow the same path: they call ser.Abrir, clear a shared named table, build SQL by
' concatenating the numeric key, fill the table through the shared cmd and da, and call ser.Cerrar
' in Finally. The shared tables are created once in New and refilled in place. A caller that keeps
' an earlier result therefore sees its rows replaced by the next call to any method using the same
' table. Read errors are usually shown with MsgBox, and the method returns whatever rows were
' filled, often none. The two update methods open a named transaction, write their rows, log an
' audit movement through the same command, and then commit, or roll back and return False.
Imports System.Data.SqlClient

Partial Public Class Ventas

    ''' <summary>
    ''' Supplies the connection for every method here through Abrir and closes it through Cerrar in
    ''' each Finally block.
    ''' </summary>
    Dim ser As New BD.ABD
    Dim ser2 As New BD.ABD

    '//FUNCION
    Private max As New Funcion.Funcion
    ''' <summary>
    ''' Its Descripcion_Tabla lookups turn branch, voucher type, currency and client codes into the
    ''' text sent to the audit log.
    ''' </summary>
    Private sentFuncion As New Funcion.Funcion
    Private sentFuncion2 As New Funcion.Cadenas
    Private sentdetpc As New SentRangoComprobanteDetalle.SentRangoComprobanteDetalle
    ''' <summary>
    ''' Paraguayan Spanish culture, used only when ModificarComision parses the recording timestamp.
    ''' </summary>
    Private formato As New System.Globalization.CultureInfo("es-PY", True)

    ''' <summary>
    ''' A tipo of 0 reads the lines of sale codigo, and any other value reads the lines of quote
    ''' codigo, both in LINEANUMERO order. Because of the inner joins, a line whose product, IVA
    ''' rate, header or client row is missing is left out.
    ''' </summary>
    Public Function DsRecorrerDetalle(codigo As Long, Optional tipo As Integer = 0) As DataTable
        ser.Abrir(sqlc)
        ' Only rows are cleared, not columns. Fill adds columns it lacks but never removes any.
        ' After a quote read, a later sale read keeps MONEDAPRESUPUESTO and COTIZACION with DBNull
        ' in the new rows, and RecorrerDetallePedido adds CANTIDADPEDIDO to this same table.
        dtDetalle.Rows.Clear()
        sql = ""
        If tipo = 0 Then

            sql = "SELECT V.CODVENTA, V.CODPRODUCTO, " & vbCrLf &
                    "V.CANTIDADVENTA AS CANTIDAD, ISNULL(V.COSTOPROMEDIO,0) AS COSTOPROMEDIO, " & vbCrLf &
                    "V.PRECIOVENTABRUTO, V.PRECIOVENTANETO, V.PRECIOVENTALISTA, V.COSTOULTIMO, V.IVA, V.[DESC], V.PORCENCOMI, " & vbCrLf &
                    "RTRIM(P.CODIGOBARRA) AS CODIGOBARRA, ISNULL(RTRIM(P.DESPRODUCTO),'') AS DESPRODUCTO, " & vbCrLf &
                    "VE.CODMONEDA, P.CODIVA, I.COHEFICIENTE, VE.CODSUCURSAL AS CODSUCURSAL, ISNULL(CL.CLIENTEEXENTO,0) AS CLIENTEEXENTO " & vbCrLf &
                    "FROM VENTASDETALLE V INNER JOIN PRODUCTOS P ON V.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf &
                    "INNER JOIN IVA I ON P.CODIVA = I.CODIVA " & vbCrLf &
                    "INNER JOIN VENTAS VE ON V.CODVENTA = VE.CODVENTA " & vbCrLf &
                    "INNER JOIN CLIENTES CL ON VE.CODCLIENTE = CL.CODCLIENTE " & vbCrLf &
                    "WHERE V.CODVENTA = " & CStr(codigo) & " ORDER BY V.LINEANUMERO"
        Else
            ' Aliases CANTIDAD and DESC so quote rows carry the same names as sale rows. The quote
            ' branch returns a fixed 0.0 COSTOPROMEDIO, takes CODMONEDA from the product instead
            ' of the header, and has no CODSUCURSAL column.
            sql = "SELECT PRE.CODPRESUPUESTO, PRE.CODPRODUCTO, PRE.CANTIDAD AS CANTIDAD, 0.0 AS COSTOPROMEDIO, " & vbCrLf &
                  "PRE.PRECIOVENTABRUTO, PRE.PRECIOVENTANETO, PRE.PRECIOVENTALISTA, PRE.COSTOULTIMO, " & vbCrLf &
                  "PRE.IVA, PRE.DESCUENTO AS 'DESC', PRE.PORCENCOMI, PREV.CODMONEDA AS MONEDAPRESUPUESTO, PREV.COTIZACION1 AS COTIZACION, " & vbCrLf &
                  "RTRIM(P.CODIGOBARRA) AS CODIGOBARRA, ISNULL(RTRIM(P.DESPRODUCTO),'') AS DESPRODUCTO, " & vbCrLf &
                  "P.CODMONEDA, P.CODIVA, I.COHEFICIENTE, ISNULL(CL.CLIENTEEXENTO,0) AS CLIENTEEXENTO " & vbCrLf &
                  "FROM PRESUPUESTOVENTASDETALLE PRE INNER JOIN PRODUCTOS P ON PRE.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf &
                  "INNER JOIN IVA I ON P.CODIVA = I.CODIVA " & vbCrLf &
                  "INNER JOIN PRESUPUESTOVENTAS PREV ON PRE.CODPRESUPUESTO = PREV.CODPRESUPUESTO " & vbCrLf &
                  "INNER JOIN CLIENTES CL ON PREV.CODCLIENTE = CL.CODCLIENTE " & vbCrLf &
                  "WHERE PRE.CODPRESUPUESTO = " & CStr(codigo) & " ORDER BY PRE.LINEANUMERO"

        End If

        Try

            cmd.CommandText = sql
            cmd.Connection = sqlc
            da = New SqlDataAdapter(cmd)
            da.Fill(dtDetalle)

        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        ' Returns the shared dtDetalle instance, not a copy.
        Return dtDetalle
    End Function

    ''' <summary>
    ''' Returns the installment rows of one sale in a new table on every call, so earlier results
    ''' are not overwritten. No ORDER BY is given, so row order is whatever the server returns.
    ''' </summary>
    Public Function DsRecorrerCuotas(ByVal codigo_venta As Long) As DataTable
        Dim dt As New DataTable("COBRANZA")
        ser.Abrir(sqlc)
        sql = ""

        sql = "SELECT F.CODVENTA, F.CODNUMEROCUOTA AS CUOTA, F.IMPORTECUOTA AS IMPORTE, " & vbCrLf &
              "F.FECHAVCTO AS VENCIMIENTO, F.FECGRA " & vbCrLf &
              "FROM FACTURACOBRAR F " & vbCrLf &
              "WHERE F.CODVENTA = " & codigo_venta & " "

        ' With no Catch here, a query error reaches the caller after the connection is closed,
        ' unlike the other readers, which show the error.
        Try

            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dt)

        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' The inner join with DESCUENTOPRODUCTO means a product with no matching discount row comes
    ''' back as an empty table. Errors are shown and also give an empty table.
    ''' </summary>
    Public Function ProductoDatos(codigoProducto As Long) As DataTable

        ser.Abrir(sqlc)
        dtProducto.Rows.Clear()
        sql = ""

        ' A NULL COSTOPP is returned as 0, while COSTOANTERIOR and ULTIMOCOSTO can still come back
        ' as DBNull.
        sql = "SELECT RTRIM(DESPRODUCTO) AS DESPRODUCTO, CODMONEDA, PORCENTAJEDESCUENTO, " & vbCrLf &
              "COSTOANTERIOR, ULTIMOCOSTO, ISNULL(COSTOPP, 0) AS COSTOPP, I.PORCENTAJEIVA, I.COHEFICIENTE " & vbCrLf &
              "FROM PRODUCTOS P INNER JOIN IVA I ON P.CODIVA = I.CODIVA " & vbCrLf &
              "INNER JOIN DESCUENTOPRODUCTO D ON P.CODDESCUENTO = D.CODDESCUENTO " & vbCrLf &
              "WHERE CODPRODUCTO = " & codigoProducto & " "

        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtProducto)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtProducto
    End Function


    ''' <summary>
    ''' Returns one row per PRECIO entry for the product within the company, so callers choose among
    ''' client types, priorities and currencies. Both branches filter on product and company only,
    ''' and a NULL price is returned as 0.
    ''' </summary>
    Public Function ProductoPrecio(codigo_de_producto As Long, codigo_empresa As Long, codigo_sucursal As Long) As DataTable
        ser.Abrir(sqlc)
        dtPrecio.Rows.Clear()
        sql = ""
        If codigo_sucursal <> 0 Then

            sql = "DECLARE @EMPRE NUMERIC(9), " & vbCrLf &
                  "@SUCU NUMERIC(9) " & vbCrLf &
                  "SET @EMPRE = " & codigo_empresa & " " & vbCrLf &
                  "SET @SUCU = " & codigo_sucursal & " " & vbCrLf &
                  "SELECT PR.CODPRODUCTO, PR.CODTIPOCLIENTE, PR.CODPRIORIDAD, PR.CODMONEDA, " & vbCrLf &
                  "ISNULL(PR.PRECIOVENTA,0) AS PRECIOVENTA FROM PRECIO PR " & vbCrLf &
                  "WHERE PR.CODPRODUCTO = " & codigo_de_producto & " AND PR.CODEMPRESA = @EMPRE "
        Else

            sql = "SELECT PR.CODPRODUCTO, PR.CODTIPOCLIENTE, PR.CODPRIORIDAD, PR.CODMONEDA, " & vbCrLf &
                  "ISNULL(PR.PRECIOVENTA,0) AS PRECIOVENTA FROM PRECIO PR " & vbCrLf &
                  "WHERE PR.CODPRODUCTO = " & codigo_de_producto & " AND PR.CODEMPRESA = " & codigo_empresa & " "
        End If

        Try


            cmd.CommandText = sql
            cmd.Connection = sqlc
            da = New SqlDataAdapter(cmd)
            da.Fill(dtPrecio)

        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtPrecio
    End Function


    ''' <summary>
    ''' Creates the named tables, the command and the connection that the reading methods reuse, so
    ''' these must exist before any of them is called.
    ''' </summary>
    Public Sub New()
        ser = New BD.ABD
        dtCodigo = New DataTable("CODIGO")
        dtDescripcion = New DataTable("DESCRIPCION")
        dtDetalle = New DataTable("DETALLE")
        dtProducto = New DataTable("PRODUCTO")
        dtPrioridad = New DataTable("PRIORIDAD")
        dtFormaCobro = New DataTable("FORMACOBRO")
        dtCheque = New DataTable("CHEQUE")
        dtTarjeta = New DataTable("TARJETA")
        dtNotaCredito = New DataTable("NOTACREDITO")
        dt = New DataTable
        cmd = New SqlCommand
        sqlc = New SqlClient.SqlConnection
    End Sub

    ''' <summary>
    ''' Receives the command that carries the open transaction, so the audit call is issued within
    ''' each update method's transaction.
    ''' </summary>
    Dim auditoria As New SentAuditoria.Auditoria
    ''' <summary>
    ''' Stores importes as PROMEDIOCOMISION on one sale and logs the change. It returns True only
    ''' after the commit, and False on any error it catches.
    ''' </summary>
    Public Function ActualizaPromedioComision(cod_venta As Long,
                                                codigo_sucursal As Long,
                                                detalles As DataTable,
                                                detcobranza As DataTable,
                                                codcomprobante As Long,
                                                codempresa As Long,
                                                numero As String,
                                                codmoneda As Long,
                                                cotizacion1 As String,
                                                cotizacion2 As String,
                                                fecha As String,
                                                codCliente As Long,
                                                clientes As String,
                                                importes As String,
                                                codusuario As Long
                                                ) As Boolean

        ser.Abrir(sqlc)
        Dim transaction As SqlTransaction
        ' The name given here must match the one passed to Rollback below.
        transaction = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "ActualizaPromedioComision")
        cmd.Connection = sqlc
        ' cmd is the class-wide command, so it keeps this transaction set after the method
        ' returns.
        cmd.Transaction = transaction

        Try

            ' Turns es-PY text into a dot-decimal number. For example, "1.234,56" loses its
            ' thousands dots to give "1234,56", then its comma becomes a dot to give "1234.56".
            ' The value is sent as a string parameter, so this text is what the server converts
            ' for the column.
            importes = importes.Replace(".", "")
            importes = importes.Replace(",", ".")

            sql = ""
            sql = "UPDATE VENTAS SET PROMEDIOCOMISION = @PROMEDIOCOMISION " & vbCrLf &
            "WHERE CODVENTA = " & cod_venta & " "

            cmd.CommandText = sql
            ' The shared command may still hold parameters from an earlier call, so they are
            ' cleared before adding @PROMEDIOCOMISION.
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@PROMEDIOCOMISION", importes)
            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()

            ' Any exception from the lookups or the audit insert reaches the Catch, which rolls
            ' back the VENTAS update already issued.
            auditoria.InsertarMovimiento(
            "Ventas",
            sentFuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codigo_sucursal, codempresa),
            sentFuncion.Descripcion_Tabla("DESCOMPROBANTE", "TIPOCOMPROBANTE", "CODCOMPROBANTE", codcomprobante, codempresa) & " ACTUALIZA PROMEDIO COMISION. ",
            numero,
            sentFuncion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", codmoneda, codempresa),
            cotizacion1,
            cotizacion2,
            fecha,
            Now.ToShortDateString,
            "ACTUALIZA PROMEDIO COMISION : " & "",
            importes,
            CStr(detalles.Rows.Count),
           0, 0, 0, codusuario, codempresa, cmd)

            transaction.Commit()

            Return True
        Catch ex As Exception

            ' A rollback failure raised as SqlException still ends in False. An exception of
            ' another type from Rollback leaves the method uncaught.
            Try
                transaction.Rollback("ActualizaPromedioComision")
            Catch exx As SqlException
                If transaction.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            Return False

        Finally
            ser.Cerrar(sqlc)
        End Try

    End Function

    ''' <summary>
    ''' Writes each detail row's PORCENCOMI onto the sale lines with the same product, then logs one
    ''' audit movement. Everything is committed together or rolled back together, and the result is
    ''' True or False accordingly.
    ''' </summary>
    Public Function ModificarComision(cod_venta As Long, codMoneda As Long, codUsuario As Long, codEmpresa As Long,
                                    codSucursal As Integer, codCliente As Long, codComprobante As Integer, numVenta As String,
                                    fechaVenta As Date, cotizacion1 As String, cotizacion2 As String, total_exenta As String,
                                    total_gravada As String, total_iva As String, total_descuento As String, porcendescuento As String,
                                    codvendedor As Integer, estado As Integer, tipoVenta As String, detalles As DataTable,
                                    detcobranza As DataTable, modalidad As String, codigo_ip As String, tipoprecio As Integer,
                                  direnvio As String,
                                    codigo_ip2 As String, codCompro As Integer, comisionprofesional As String,
                                    codClienteprofesional As String, codruta As Long, codcondicion As Long, codlista As Long,
                                    codchofer As Long, numSucursal As Integer, promedioComision As String,
                                    numSucursalPertenece As String, Optional codpresupuesto As Long = 0) As Boolean

        cnn = New SqlConnection
        cnn = ser.Abrir

        ' This local cmd hides the shared field, so the class-wide command used by the readers is
        ' left untouched.
        Dim cmd As SqlCommand = cnn.CreateCommand
        Dim transaction As SqlTransaction

        transaction = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "Comisionventas")

        cmd.Connection = cnn
        cmd.Transaction = transaction

        ' Now is converted to text and parsed back with the es-PY culture. The shared
        ' fechaGrabacion and strFecha fields are updated but not used further in this method.
        fechaGrabacion = Date.Parse(Now, formato)
        strFecha = CStr(fechaGrabacion)

        Try
            Dim i As Integer

            Dim auxporcencomi As String

            ' Runs one UPDATE per detail row, keyed by sale and product. If two rows share a
            ' product, each one updates every line of that product, so the value from the later
            ' row is what remains.
            For i = 0 To detalles.Rows.Count - 1
                ' A DBNull here fails the conversion to String, which rolls back all earlier
                ' updates and returns False. The value is expected as es-PY text, for example
                ' "2,5" becomes "2.5".
                auxporcencomi = detalles.Rows(i).Item("porcencomi")
                auxporcencomi = auxporcencomi.Replace(".", "")
                auxporcencomi = auxporcencomi.Replace(",", ".")


                sql = ""
                sql = "UPDATE VENTASDETALLE SET PORCENCOMI = @PORCENCOMI " & vbCrLf &
                      "WHERE CODVENTA = " & cod_venta & " AND CODPRODUCTO = @CODPRODUCTO  "

                cmd.CommandText = sql
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@PORCENCOMI", auxporcencomi)
                ' DataRow lookup by name ignores case, so "Codproducto" finds the CODPRODUCTO
                ' column.
                cmd.Parameters.AddWithValue("@CODPRODUCTO", detalles.Rows(i).Item("Codproducto"))
                cmd.ExecuteNonQuery()

            Next
            cmd.Parameters.Clear()

            ' Logs an amount of "0" with the number of detail rows. The client name lookup runs
            ' inside the same try, so its failure also triggers the rollback.
            auditoria.InsertarMovimiento(
            "Ventas - Actualización de Comisión",
            sentFuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codSucursal, codEmpresa),
            sentFuncion.Descripcion_Tabla("DESCOMPROBANTE", "TIPOCOMPROBANTE", "CODCOMPROBANTE", codComprobante, codEmpresa) & "  ",
            numVenta,
            sentFuncion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", codMoneda, codEmpresa),
            cotizacion1,
            cotizacion2,
            fechaVenta,
            Now.ToShortDateString,
            "CLIENTE : " & sentFuncion.Descripcion_Tabla("RTRIM(NOMBRE)", "CLIENTES", "CODCLIENTE", codCliente, codEmpresa),
            CStr(0),
            CStr(detalles.Rows.Count),
            0, 1, 0, codUsuario, codEmpresa, cmd)

            transaction.Commit()

            Return True
        Catch ex As Exception

            Try
                transaction.Rollback("Comisionventas")
            Catch exx As SqlException
                If transaction.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            Return False

        Finally
            ser.Cerrar(cnn)
        End Try


    End Function

    ''' <summary>
    ''' Loads the header of one order with descriptive text for its client, currency, seller,
    ''' branch, voucher type, payment condition, list and user. The joins are all inner joins, so
    ''' one missing related row yields an empty table.
    ''' </summary>
    Public Function RecorrerDescripcionPedido(codPedido As Long) As DataTable

        ser.Abrir(sqlc)
        dtDescripcion.Rows.Clear()
        sql = ""

        ' Style 103 formats FECHAPEDIDO as dd/mm/yyyy text, not as a date value.
        sql = "SELECT P.CODPEDIDO, P.CODCLIENTE, P.CODMONEDA, P.CODCOMPROBANTE, P.CODSUCURSAL, " & vbCrLf &
              "CONVERT(VARCHAR(10), P.FECHAPEDIDO, 103) AS FECHAPEDIDO, " & vbCrLf &
              "P.TOTALEXENTA, P.TOTALGRAVADA, P.TOTALIVA, P.TOTALDESCUENTO, P.COTIZACION1, " & vbCrLf &
              "P.COTIZACION2, P.NUMPEDIDO, P.FECGRA, P.TIPOPEDIDO, P.MODALIDADPAGO, P.CODVENDEDOR, RTRIM(U.DESUSUARIO) AS USUARIO, " & vbCrLf &
              "RTRIM(VD.NUMVENDEDOR) AS NUMVENDEDOR, RTRIM(VD.DESVENDEDOR) AS DESVENDEDOR, " & vbCrLf &
              "RTRIM(C.NUMCLIENTE) AS NUMCLIENTE, RTRIM(C.NOMBRE) AS NOMBRECLIENTE, " & vbCrLf &
              "RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, " & vbCrLf &
              "RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, " & vbCrLf &
              "RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTE, P.PORCENTAJEDESCUENTO, P.ESTADO, P.TIPOPRECIO, P.DIRENVIO, " & vbCrLf &
              "RTRIM(CP.NUMCONDICION) AS NUMCONDICION, P.CODCONDICION, " & vbCrLf &
              "RTRIM(CP.DESCONDICION) AS DESCONDICION, " & vbCrLf &
              "RTRIM(TL.NUMLISTA) AS NUMLISTA, P.CODLISTA, " & vbCrLf &
              "RTRIM(TL.DESLISTA) AS DESLISTA " & vbCrLf &
              "FROM PEDIDO P " & vbCrLf &
              "INNER JOIN CLIENTES C ON P.CODCLIENTE = C.CODCLIENTE " & vbCrLf &
              "INNER JOIN MONEDA M ON P.CODMONEDA = M.CODMONEDA " & vbCrLf &
              "INNER JOIN VENDEDOR VD ON P.CODVENDEDOR = VD.CODVENDEDOR " & vbCrLf &
              "INNER JOIN SUCURSAL S ON P.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf &
              "INNER JOIN TIPOCOMPROBANTE TC ON P.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbCrLf &
              "INNER JOIN CONDICIONPAGO CP ON P.CODCONDICION = CP.CODCONDICION " & vbCrLf &
              "INNER JOIN TIPOLISTA TL ON P.CODLISTA = TL.CODLISTA " & vbCrLf &
              "INNER JOIN USUARIO U ON U.CODUSUARIO = P.CODUSUARIO " & vbCrLf &
              "WHERE P.CODPEDIDO = " & codPedido

        Try

            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtDescripcion)

        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtDescripcion
    End Function


    ''' <summary>
    ''' Fills the same dtDetalle as DsRecorrerDetalle, so calling either one replaces the rows the
    ''' other returned.
    ''' </summary>
    Public Function RecorrerDetallePedido(codPedido As Long) As DataTable
        ser.Abrir(sqlc)
        dtDetalle.Rows.Clear()
        sql = ""
        ' The line discount is returned twice, as DESC and as DESCUENTOLINEA.
        sql = "SELECT V.CODPEDIDO, V.CODPRODUCTO, V.CANTIDADPEDIDO, ISNULL(V.COSTOPROMEDIO,0) AS COSTOPROMEDIO, " & vbCrLf &
              "V.PRECIOVENTABRUTO, V.PRECIOVENTANETO, V.PRECIOVENTALISTA, V.COSTOULTIMO, V.IVA, V.[DESC], V.PORCENCOMI, " & vbCrLf &
              "RTRIM(P.CODIGOBARRA) AS CODIGOBARRA, ISNULL(RTRIM(P.DESPRODUCTO),'') AS DESPRODUCTO, " & vbCrLf &
              "P.CODMONEDA, P.CODIVA, I.COHEFICIENTE, V.[DESC] AS DESCUENTOLINEA, V.LINEANUMERO, I.PORCENTAJEIVA " & vbCrLf &
              "FROM PEDIDODETALLE V " & vbCrLf &
              "INNER JOIN PRODUCTOS P ON V.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf &
              "INNER JOIN IVA I ON I.CODIVA = P.CODIVA " & vbCrLf &
              "WHERE V.CODPEDIDO = " & codPedido &
              " ORDER BY V.LINEANUMERO"
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql

            da = New SqlDataAdapter(cmd)
            da.Fill(dtDetalle)

        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtDetalle
    End Function

    ''' <summary>
    ''' Card, cheque, credit-note and payment-form readers all take the same receipt code and expose
    ''' CODFORMACOBRO as LINEA. Their rows can therefore be matched to the payment-form rows of
    ''' DsRecorrerFormasCobro by LINEA.
    ''' </summary>
    Public Function DsRecorrerTarjeta(CodigoIngreso As Long) As DataTable
        cnn = New SqlClient.SqlConnection
        ' Uses the connection returned by Abrir rather than the shared sqlc, and closes that same
        ' connection in Finally.
        cnn = ser.Abrir()
        dtTarjeta.Rows.Clear()
        sql = ""
        ' NUMTARJETA is trimmed on both sides, while the card type is only right-trimmed.
        sql = " SELECT CT.CODFORMACOBRO AS LINEA, CT.CODTARJETA AS CODTARJETA, " & vbCrLf &
              " RTRIM(T.NUMTIPOTARJE) AS TIPOTARJETA, RTRIM(LTRIM(CT.NUMTARJETA)) AS NUMERO " & vbCrLf &
              " FROM CAJATARJETAS CT INNER JOIN TIPOTARJETA T ON CT.CODTARJETA = T.CODTARJETA " & vbCrLf &
              " WHERE CT.CODINGRESO = " & CodigoIngreso & " ORDER BY CODFORMACOBRO"
        Try
            cmd.Connection = cnn
            cmd.CommandText = sql

            da = New SqlDataAdapter(cmd)
            da.Fill(dtTarjeta)

        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(cnn)
        End Try
        Return dtTarjeta
    End Function


    Public Function DsRecorrerCheque(CodigoIngreso As Long) As DataTable
        cnn = New SqlClient.SqlConnection
        cnn = ser.Abrir()
        dtCheque.Rows.Clear()
        sql = ""
        ' The left join keeps cheques whose state is missing, with NULL state columns, while a
        ' cheque with no matching bank is dropped.
        sql = " SELECT C.CODFORMACOBRO AS LINEA, " & vbCrLf &
              " C.CODBANCO AS CODBANCO,  RTRIM(B.DESBANCO)AS BANCO, " & vbCrLf &
              " RTRIM(C.NUMCHEQUE) AS NUMERO, " & vbCrLf &
              " C.CODESTADO AS CODESTADO, CHE.NUMESTADO AS NUMESTADO, CHE.DESESTADO AS DESESTADO, " & vbCrLf &
              " RTRIM(C.LIBRADOR) AS LIBRADOR, " & vbCrLf &
              " CONVERT(VARCHAR(10), C.FECHAVCTO, 103) AS VENCIMIENTO " & vbCrLf &
              " FROM CAJACHEQUESRECIBIDOS C " & vbCrLf &
              " INNER JOIN BANCO B ON C.CODBANCO = B.CODBANCO " & vbCrLf &
              " LEFT OUTER JOIN ESTADOCHEQUE CHE ON CHE.CODESTADO = C.CODESTADO " & vbCrLf &
              "WHERE C.CODINGRESO = " & CodigoIngreso & " ORDER BY CODFORMACOBRO "
        Try
            cmd.Connection = cnn
            cmd.CommandText = sql

            da = New SqlDataAdapter(cmd)
            da.Fill(dtCheque)

        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(cnn)
        End Try
        Return dtCheque
    End Function


    Public Function DsRecorrerNotaCredito(CodigoIngreso As Long) As DataTable
        cnn = New SqlClient.SqlConnection
        cnn = ser.Abrir()
        dtNotaCredito.Rows.Clear()
        sql = ""
        ' Reads CAJANOTACREDITO alone, so every credit note of the receipt is returned with no
        ' lookup that could filter it out.
        sql = "SELECT NC.CODFORMACOBRO AS LINEA, NC.NUMNOTACREDITO AS NUMERO " & vbCrLf &
              "FROM CAJANOTACREDITO NC " & vbCrLf &
             "WHERE CODINGRESO = " & CodigoIngreso & " ORDER BY CODFORMACOBRO"
        Try
            cmd.Connection = cnn
            cmd.CommandText = sql

            da = New SqlDataAdapter(cmd)
            da.Fill(dtNotaCredito)

        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(cnn)
        End Try
        Return dtNotaCredito
    End Function

    Public Function DsRecorrerFormasCobro(CodigoIngreso As Long) As DataTable
        ser.Abrir(sqlc)
        dtFormaCobro.Rows.Clear()
        sql = ""
        ' Payment type and currency are inner-joined, so a form without them is dropped. The
        ' cash-register joins are outer, so NUMCAJA can be NULL while NUMEROCAJA falls back to an
        ' empty string.
        sql = "SELECT FC.CODFORMACOBRO AS LINEA, FC.CODFORCOBRO AS CODFORCOBRO, " & vbCrLf &
              " RTRIM(TF.NUMFORCOBRO) AS NUMFORCOBRO, " & vbCrLf &
              " FC.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, " & vbCrLf &
              " FC.COTIZACION1 AS COTIZACION1, FC.COTIZACION2 AS COTIZACION2, FC.IMPORTE AS IMPORTE, CI.NUMCAJA AS NUMCAJA , ISNULL( C.NUMEROCAJA,'') AS NUMEROCAJA" & vbCrLf &
              " FROM CAJAFORMACOBRO FC " & vbCrLf &
              " INNER JOIN TIPOFORMACOBRO TF ON FC.CODFORCOBRO = TF.CODFORCOBRO " & vbCrLf &
              " INNER JOIN MONEDA M ON FC.CODMONEDA = M.CODMONEDA " & vbCrLf &
              " LEFT OUTER JOIN CAJAINGRESOS CI ON CI.CODINGRESO = FC.CODINGRESO " & vbCrLf &
              " LEFT OUTER JOIN CAJA C ON C.NUMCAJA = CI.NUMCAJA " & vbCrLf &
              " WHERE FC.CODINGRESO = " & CodigoIngreso & " ORDER BY CODFORMACOBRO "
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql

            da = New SqlDataAdapter(cmd)
            da.Fill(dtFormaCobro)

        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtFormaCobro
    End Function

End Class
