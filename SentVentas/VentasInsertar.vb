Imports System.Data.SqlClient
Imports BD.ABD
Imports Funcion.clsFunciones
Imports SentRangoComprobanteDetalle.RangoComprobanteDetalle
Imports SentAuditoria.clsAuditoria
Partial Public Class Ventas

    ''' <summary>
    ''' Records a new sale and everything tied to it inside one transaction on a connection opened
    ''' through ser. The steps write the header with a freshly numbered receipt, one detail row per
    ''' item, stock taken from each roll, and installments for credit sales. When a budget code is
    ''' given, the sale code is written back to that budget. When payment rows exist, a cash receipt
    ''' with its cheques, cards and credit notes is also written. The header batch returns the new
    ''' sale code, which every later insert reuses, and an audit entry goes through the same command
    ''' before the commit. The method returns that code, or 0 when the stock check stops the sale or
    ''' a SqlException occurs.
    ''' </summary>
    Public Function insertar(ByVal codMoneda As Long, ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal codSucursal As Integer, ByVal codCliente As Long, ByVal codComprobante As Integer, ByVal numVenta As String, ByVal fechaVenta As Date, ByVal cotizacion1 As String, ByVal cotizacion2 As String, ByVal total_exenta As String, ByVal total_gravada As String, ByVal total_iva As String, ByVal total_descuento As String, ByVal porcendescuento As String, ByVal codvendedor As Integer, ByVal estado As Integer, ByVal tipoVenta As String, ByVal detalles As DataTable, ByVal detcobranza As DataTable, ByVal modalidad As String, ByVal codigo_ip As String, ByVal tipoprecio As Integer, ByVal direnvio As String, ByVal codigo_ip2 As String, ByVal codCompro As Integer, ByVal comisionprofesional As String, ByVal codClienteprofesional As String, ByVal codruta As String, ByVal codcondicion As Long, ByVal codlista As Long, ByVal codchofer As String, ByVal numSucursal As String, ByVal promedioComision As String, ByVal numSucursalPertenece As String, ByVal PuntoExpedicion2 As String, ByVal numCaja As Long, ByVal vuelto As String, ByRef dtFormaCobro As DataTable, ByRef dtCheque As DataTable, ByVal dtTarjeta As DataTable, ByVal dtNotaCredito As DataTable, ByVal codCobrador As String, ByVal stocknegativo As String, ByVal _NroTimbrado As String, ByVal codApertura As Long, Optional ByVal codPedido As String = "0", Optional ByVal codpresupuesto As Long = 0, Optional ByVal entregado As Long = 0, Optional ByVal cuotas As String = "0") As Long
        Dim retorno As Long
        Dim numVenta2 As String
        Dim codfc As Long
        Dim codigoCabeceraRecibo As Long
        Dim tot_importe As String
        Dim rowFormaCobro As DataRow
        Dim codigo As Integer
        Dim i As Integer


        ' A code of "0" means none: it is replaced by the text "NULL" before being passed to
        ' ValorONulo for its parameter, and codchofer and codruta below get the same treatment.
        If codPedido = "0" Then
            codPedido = "NULL"
        End If


        'DEVOLVEMOS CHOFERES
        If codchofer = "0" Then
            codchofer = "NULL"
        End If

        If codruta = "0" Then
            codruta = "NULL"
        End If

        ' cmd is local here, unlike the command used by eliminar and Anular. ser and cnn are
        ' shared fields, and cnn is closed in Finally on every path.
        Dim cmd As New SqlCommand
        ser = New BD.ABD
        cnn = New SqlClient.SqlConnection
        cnn = ser.Abrir

        costo_promedio = 0

        ' codClienteprofesional is a string compared with the number 0, so "0" becomes "NULL" like
        ' the codes above.
        If codClienteprofesional = 0 Then
            codClienteprofesional = "NULL"
        End If

        Dim fechaSistema As Date = Date.Parse(Now, formato)
        strFecha = CStr(fechaSistema)

        ' Every command in this method runs on this transaction, including the audit insert, and
        ' the rollback below refers to it by the name "Comprobanteventas".
        Dim transaction As SqlTransaction = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "Comprobanteventas")
        cmd.Connection = cnn
        cmd.Transaction = transaction

        'FORMATEO LA COMISION PROMEDIO
        promedioComision = promedioComision.Replace(".", "")
        ' With the line above, a commission of "2,5" becomes "2.5" and "1.250,75" becomes
        ' "1250.75" before it is bound as @PROMEDIOCOMISION.
        promedioComision = promedioComision.Replace(",", ".")

        Try
            ' The batch below reserves the sale code and the receipt number, inserts the header,
            ' advances the per-terminal counter in DETPC and returns CODIGO and NUMERO in one
            ' round trip.
            sql = ""
            
            ' @CODVENTA is MAX + 1 read WITH (UPDLOCK, HOLDLOCK), which keeps the range locked
            ' until the transaction ends, so two concurrent sales cannot take the same code.
            ' @NUMORDEN starts at DETPC.ULTIMO + 1 for this company, branch, IP and codCompro, or
            ' at 1 when there is no row. The loop joins branch, expedition point and the order
            ' padded to seven digits, for example "001" + "002" + "0000045", and adds 1 until no
            ' sale of this branch, codComprobante and timbrado has that NUMVENTA.
            sql = "DECLARE @EXISTE NUMERIC(18), " & vbCrLf & vbCrLf & _
                  "@CODVENTA NUMERIC(9), " & vbCrLf & _
                  "@CONDICION INTEGER, " & vbCrLf & vbCrLf & _
                  "@NUMEROCOMPROBANTE VARCHAR(20), " & vbCrLf & vbCrLf & _
                  "@NUMEROCOMPROBANTE1 AS VARCHAR(20), " & vbCrLf & vbCrLf & _
                  "@NUMORDEN NUMERIC(18), " & vbCrLf & vbCrLf & _
                  "@NUMSUCURSAL AS CHAR(3), " & vbCrLf & vbCrLf & _
                  "@NROTIMBRADO AS CHAR(3) " & vbCrLf & vbCrLf & _
                  "SET @NUMSUCURSAL = @NUMSUCURSALPERTENECE " & vbCrLf & vbCrLf & _
                  "SET @CODVENTA = (SELECT ISNULL(MAX(CODVENTA),0)+1 FROM VENTAS WITH (UPDLOCK, HOLDLOCK)) " & vbCrLf & _
                  "SET @CONDICION = 10 " & vbCrLf & vbCrLf & _
                  "SET @NROTIMBRADO = @PUNTOEXPEDICION " & vbCrLf & vbCrLf & _
                  "SET @NUMORDEN = ISNULL((SELECT D.ULTIMO + 1 AS ULTIMO FROM DETPC D " & vbCrLf & vbCrLf & _
                  "WHERE D.CODEMPRESA = " & codEmpresa & " " & vbCrLf & vbCrLf & _
                  "AND D.CODSUCURSAL = " & codSucursal & " " & vbCrLf & vbCrLf & _
                  "AND D.IP = @IP " & vbCrLf & vbCrLf & _
                  "AND D.CODCOMPROBANTE = " & codCompro & "), 1) " & vbCrLf & vbCrLf & _
                  "WHILE @CONDICION = 10 " & vbCrLf & vbCrLf & _
                  "	BEGIN " & vbCrLf & vbCrLf & _
                  "       SET @NUMEROCOMPROBANTE1 = @NUMSUCURSAL + @NROTIMBRADO + REPLICATE('0', 7 - LEN(@NUMORDEN)) + RTRIM(@NUMORDEN) " & vbCrLf & vbCrLf & _
                  "		SELECT @EXISTE=ISNULL(MAX(CODVENTA),0) FROM VENTAS " & vbCrLf & vbCrLf & _
                  "       WHERE NUMVENTA = @NUMEROCOMPROBANTE1  " & vbCrLf & vbCrLf & _
                  "       AND CODSUCURSAL = " & codSucursal & " " & vbCrLf & vbCrLf & _
                  "       AND CODCOMPROBANTE = " & codComprobante & " " & vbCrLf & vbCrLf & _
                  "       AND NROTIMBRADO = @TIMBRADO " & vbCrLf & vbCrLf & _
                  "		IF @EXISTE = 0 " & vbCrLf & vbCrLf & _
                  "			BEGIN " & vbCrLf & vbCrLf & _
                  "				SET @NUMEROCOMPROBANTE = @NUMEROCOMPROBANTE1 " & vbCrLf & vbCrLf & _
                  "				SET @CONDICION = 20 " & vbCrLf & vbCrLf & _
                  "			END " & vbCrLf & vbCrLf & _
                  "		ELSE " & vbCrLf & vbCrLf & _
                  "			BEGIN " & vbCrLf & vbCrLf & _
                  "				SET @NUMORDEN = @NUMORDEN + 1 " & vbCrLf & vbCrLf & _
                  "			END " & vbCrLf & vbCrLf & _
                  "	END " & vbCrLf & vbCrLf & _
                  "INSERT INTO VENTAS(CODVENTA, CODMONEDA, CODUSUARIO, CODEMPRESA, CODSUCURSAL, " & vbCrLf & _
                  "CODCLIENTE, CODCOMPROBANTE, NUMVENTA, NUMVENTATIMBRADO, FECHAVENTA, PORCENTAJEDESCUENTO, CODVENDEDOR, TIPOVENTA, " & vbCrLf & _
                  "COTIZACION1, COTIZACION2, MODALIDADPAGO, " & vbCrLf & _
                  "TOTALEXENTA, TOTALGRAVADA, TOTALIVA, TOTALDESCUENTO, ESTADO, FECGRA, TIPOPRECIO, DIRENVIO, " & vbCrLf & _
                  "COMISIONPROFESIONAL, CODCLIENTEPROFESIONAL, CODRUTA, CODCONDICION, CODLISTA, CODCHOFER, PROMEDIOCOMISION, CODPEDIDO, ENTREGADO, CUOTAS,NROTIMBRADO, CODAPERTURA) " & vbCrLf & _
                  " VALUES (@CODVENTA, " & codMoneda & ", " & codUsuario & ", " & vbCrLf & _
                  "" & codEmpresa & ", " & codSucursal & ", " & codCliente & ", " & vbCrLf & _
                  "" & codComprobante & ", @NUMEROCOMPROBANTE1, @NUMORDEN, @FECHAVENTA, " & vbCrLf & _
                  "@PORCENDESCUENTO, " & codvendedor & ", @TIPOVENTA, " & vbCrLf & _
                  "@COTIZACION1, @COTIZACION2, @MODALIDAD, " & vbCrLf & _
                  "@TOTALEXENTA, @TOTALGRAVADA, " & vbCrLf & _
                  "@TOTALIVA, " & vbCrLf & _
                  "@TOTALDESCUENTO, " & estado & ", GETDATE(), " & vbCrLf & _
                  "" & tipoprecio & ", @DIRENVIO, @COMISIONPROFESIONAL, @CODCLIENTEPROFESIONAL, @CODRUTA, " & codcondicion & ", " & codlista & ", @CODCHOFER, @PROMEDIOCOMISION, @CODPEDIDO, " & entregado & ", @CUOTAS, @TIMBRADO," & codApertura & ") " & vbCrLf & _
                  "UPDATE DETPC SET ULTIMO =  @NUMORDEN " & vbCrLf & _
                  "WHERE IP = @IP AND CODEMPRESA = " & codEmpresa & " " & vbCrLf & _
                  "AND CODSUCURSAL = " & codSucursal & " AND CODCOMPROBANTE = " & codCompro & " " & vbCrLf & _
                  "IF @@ROWCOUNT = 0 INSERT INTO DETPC(IP, CODEMPRESA, CODSUCURSAL, CODCOMPROBANTE, ULTIMO) VALUES (@IP, " & codEmpresa & ", " & codSucursal & ", " & codCompro & ", @NUMORDEN) " & vbCrLf & _
                  "SELECT @CODVENTA AS CODIGO, @NUMEROCOMPROBANTE AS NUMERO "

            ' NUMVENTA receives the composed number and NUMVENTATIMBRADO only @NUMORDEN, for
            ' example 45. The closing UPDATE stores that same number as DETPC.ULTIMO, inserting
            ' the DETPC row when @@ROWCOUNT shows none matched, so the next sale on this IP starts
            ' from 46.
            cmd.CommandText = sql
            ' If(x, "") swaps Nothing for an empty string, because SqlClient does not send a
            ' parameter whose value is Nothing and the batch would then fail for a missing
            ' parameter.
            cmd.Parameters.AddWithValue("@DIRENVIO", If(direnvio, ""))
            cmd.Parameters.AddWithValue("@NUMSUCURSALPERTENECE", If(numSucursalPertenece, ""))
            cmd.Parameters.AddWithValue("@PUNTOEXPEDICION", If(PuntoExpedicion2, ""))
            cmd.Parameters.AddWithValue("@IP", If(codigo_ip, ""))
            cmd.Parameters.AddWithValue("@MODALIDAD", If(modalidad, ""))
            cmd.Parameters.AddWithValue("@TIMBRADO", If(_NroTimbrado, ""))
            cmd.Parameters.AddWithValue("@FECHAVENTA", fechaVenta)
            cmd.Parameters.AddWithValue("@PORCENDESCUENTO", porcendescuento)
            cmd.Parameters.AddWithValue("@TIPOVENTA", tipoVenta)
            cmd.Parameters.AddWithValue("@COTIZACION1", cotizacion1)
            cmd.Parameters.AddWithValue("@COTIZACION2", cotizacion2)
            cmd.Parameters.AddWithValue("@TOTALEXENTA", total_exenta)
            cmd.Parameters.AddWithValue("@TOTALGRAVADA", total_gravada)
            cmd.Parameters.AddWithValue("@TOTALIVA", total_iva)
            cmd.Parameters.AddWithValue("@TOTALDESCUENTO", total_descuento)
            cmd.Parameters.AddWithValue("@COMISIONPROFESIONAL", comisionprofesional)
            cmd.Parameters.AddWithValue("@CODCLIENTEPROFESIONAL", ValorONulo(codClienteprofesional))
            cmd.Parameters.AddWithValue("@CODRUTA", ValorONulo(codruta))
            cmd.Parameters.AddWithValue("@CODCHOFER", ValorONulo(codchofer))
            cmd.Parameters.AddWithValue("@PROMEDIOCOMISION", promedioComision)
            cmd.Parameters.AddWithValue("@CODPEDIDO", ValorONulo(codPedido))
            cmd.Parameters.AddWithValue("@CUOTAS", cuotas)
            ' Only the final SELECT produces a result set: SELECT @EXISTE = ... assigns a
            ' variable, and the INSERT and UPDATE statements return none. The reader's first row
            ' therefore holds CODIGO and NUMERO.
            dr = cmd.ExecuteReader
            ' Clearing now lets the detail loop add its own parameters to the same command without
            ' clashing with the header's names.
            cmd.Parameters.Clear()
            If dr.HasRows Then
                dr.Read()
                ' codfc is the new sale code. Every detail, installment, budget and receipt row
                ' below is written with it, and it becomes the return value once the commit
                ' succeeds.
                codfc = CLng(dr.Item("CODIGO"))
                numVenta2 = CStr(dr.Item("NUMERO"))
                ' The reader has to be closed before cmd runs again, since a connection allows one
                ' open reader at a time unless MARS is enabled.
                dr.Close()
            End If

            'VARIABLES
            Dim tot_ancho As String
            Dim calctot_ancho As Double
            Dim tot_precioVentaBruto As String
            Dim tot_precioVentaNeto As String
            Dim tot_precioVentaLista As String
            Dim tot_costoPromedio As String
            Dim tot_ultimoCosto As String
            Dim tot_porc_iva As String
            Dim tot_porc_desc As String
            Dim tot_porc_comi As String
            Dim tot_codproducto As String
            Dim tot_descripcion As String
            Dim tot_estadoProducto As String
            Dim detalle As String
            Dim tot_marca As String

            detalle = ""

            ' Each detail row becomes one VENTASDETALLE row, and "ancho" is the sold quantity
            ' throughout this method. Every price, cost and percentage goes through the same
            ' dot-then-comma conversion, so "15.000" becomes "15000" and "10,5" becomes "10.5".
            For i = 0 To detalles.Rows.Count - 1
                Dim tot_ancho1 As String = detalles.Rows(i).Item("ancho")
                tot_ancho1 = tot_ancho1.Replace(".", "")
                tot_ancho1 = tot_ancho1.Replace(",", ".")

                Dim calctotPrecioVentaBrutoTotal As Double = detalles.Rows(i).Item("precioventabruto")

                ' These two Doubles only build the audit line's Precio Item, so a price of 15000
                ' and a quantity of 2 give 30000. The inserted values come from the converted
                ' strings instead.
                calctot_ancho = detalles.Rows(i).Item("Ancho")
                Dim calctot_Descripcion As String = detalles.Rows(i).Item("Descripcion")
                ' Single quotes are stripped both here for the audit text and in tot_descripcion
                ' for the stored DESCRIPCIONPRODUCTO, so O'Neil is saved as ONeil.
                calctot_Descripcion = calctot_Descripcion.Replace("'", "")

                detalle = detalle & "Codigo de Barra: " & detalles.Rows(i).Item("codigo") & " | "
                detalle = detalle & "Descripcion del Producto: " & calctot_Descripcion & " | "
                detalle = detalle & "Precio de Venta: " & detalles.Rows(i).Item("precioventabruto") & " | "
                detalle = detalle & "Cantidad de Venta: " & detalles.Rows(i).Item("ancho") & " | "
                detalle = detalle & "Precio Item: " & calctotPrecioVentaBrutoTotal * calctot_ancho

                tot_precioVentaBruto = detalles.Rows(i).Item("precioventabruto")
                tot_precioVentaBruto = tot_precioVentaBruto.Replace(".", "")
                tot_precioVentaBruto = tot_precioVentaBruto.Replace(",", ".")

                tot_precioVentaNeto = detalles.Rows(i).Item("precioventaneto")
                tot_precioVentaNeto = tot_precioVentaNeto.Replace(".", "")
                tot_precioVentaNeto = tot_precioVentaNeto.Replace(",", ".")

                tot_precioVentaLista = detalles.Rows(i).Item("precioventalista")
                tot_precioVentaLista = tot_precioVentaLista.Replace(".", "")
                tot_precioVentaLista = tot_precioVentaLista.Replace(",", ".")

                tot_costoPromedio = detalles.Rows(i).Item("costopromedio")
                tot_costoPromedio = tot_costoPromedio.Replace(".", "")
                tot_costoPromedio = tot_costoPromedio.Replace(",", ".")

                tot_ultimoCosto = detalles.Rows(i).Item("ultimocosto")
                tot_ultimoCosto = tot_ultimoCosto.Replace(".", "")
                tot_ultimoCosto = tot_ultimoCosto.Replace(",", ".")

                tot_porc_iva = detalles.Rows(i).Item("poriva")
                tot_porc_iva = tot_porc_iva.Replace(".", "")
                tot_porc_iva = tot_porc_iva.Replace(",", ".")

                tot_porc_desc = detalles.Rows(i).Item("pordesc")
                tot_porc_desc = tot_porc_desc.Replace(".", "")
                tot_porc_desc = tot_porc_desc.Replace(",", ".")

                tot_porc_comi = detalles.Rows(i).Item("porcencomi")
                tot_porc_comi = tot_porc_comi.Replace(".", "")
                tot_porc_comi = tot_porc_comi.Replace(",", ".")

                tot_codproducto = detalles.Rows(i).Item("Codigo")
                tot_descripcion = detalles.Rows(i).Item("Descripcion")
                tot_descripcion = tot_descripcion.Replace("'", "")
                tot_estadoProducto = detalles.Rows(i).Item("estado")

                tot_marca = detalles.Rows(i).Item("marca")

                sql = ""
                ' LINEANUMERO is the text i + 1, so the first row gets 1 and the third gets 3.
                ' CODVENTA is codfc from the header batch.
                sql = "INSERT INTO VENTASDETALLE(CODPRODUCTO, CODVENTA, CODMONEDA, CANTIDADVENTA, " & vbCrLf & _
                      "PRECIOVENTABRUTO, PRECIOVENTANETO, PRECIOVENTALISTA, COSTOPROMEDIO, " & vbCrLf & _
                      "COSTOULTIMO, IVA, [DESC], PORCENCOMI, LINEANUMERO, LINEAPEDIDO,DESCRIPCIONPRODUCTO,NUMORDENFABRICACION, NROROLLO, CODMARCA, CODESTADOPRODUCTO) " & vbCrLf & _
                      "VALUES (@CODPRODUCTO, " & codfc & ", " & vbCrLf & _
                      "@CODMONEDA, " & vbCrLf & _
                      "@CANTIDADVENTA, " & vbCrLf & _
                      "@PRECIOVENTABRUTO, " & vbCrLf & _
                      "@PRECIOVENTANETO, " & vbCrLf & _
                      "@PRECIOVENTALISTA, " & vbCrLf & _
                      "@COSTOPROMEDIO, " & vbCrLf & _
                      "@COSTOULTIMO, " & vbCrLf & _
                      "@IVA, " & vbCrLf & _
                      "@DESC, " & vbCrLf & _
                      "@PORCENCOMI, " & i & " + 1, @LINEAPEDIDO, " & vbCrLf & _
                      "@DESCRIPCIONPRODUCTO, @ORDENFABRICACION, @NROROLLO, @CODMARCA, @CODESTADOPRODUCTO) "

                cmd.CommandText = sql
                cmd.Parameters.AddWithValue("@CODPRODUCTO", detalles.Rows(i).Item("Codproducto"))
                ' The currency of each item comes from its own detail row, not from the header's
                ' codMoneda.
                cmd.Parameters.AddWithValue("@CODMONEDA", detalles.Rows(i).Item("codmoneda"))
                cmd.Parameters.AddWithValue("@CANTIDADVENTA", tot_ancho1)
                cmd.Parameters.AddWithValue("@PRECIOVENTABRUTO", tot_precioVentaBruto)
                cmd.Parameters.AddWithValue("@PRECIOVENTANETO", tot_precioVentaNeto)
                cmd.Parameters.AddWithValue("@PRECIOVENTALISTA", tot_precioVentaLista)
                cmd.Parameters.AddWithValue("@COSTOPROMEDIO", tot_costoPromedio)
                cmd.Parameters.AddWithValue("@COSTOULTIMO", tot_ultimoCosto)
                cmd.Parameters.AddWithValue("@IVA", tot_porc_iva)
                cmd.Parameters.AddWithValue("@DESC", tot_porc_desc)
                cmd.Parameters.AddWithValue("@PORCENCOMI", tot_porc_comi)
                ' Convert.ToString turns DBNull into an empty string before ValorONulo sees it.
                ' ORDENFABRICACION below uses "" & for the same effect, so a missing value is
                ' stored as an empty string.
                cmd.Parameters.AddWithValue("@LINEAPEDIDO", ValorONulo(Convert.ToString(detalles.Rows(i).Item("LINEAPEDIDO"))))
                cmd.Parameters.AddWithValue("@DESCRIPCIONPRODUCTO", tot_descripcion)
                cmd.Parameters.AddWithValue("@ORDENFABRICACION", "" & detalles.Rows(i).Item("ORDENFABRICACION"))
                cmd.Parameters.AddWithValue("@NROROLLO", detalles.Rows(i).Item("NROROLLO"))
                cmd.Parameters.AddWithValue("@CODMARCA", tot_marca)
                cmd.Parameters.AddWithValue("@CODESTADOPRODUCTO", tot_estadoProducto)
                cmd.ExecuteNonQuery()
                ' This clear is needed because the next row adds the same parameter names again.
                cmd.Parameters.Clear()
            Next

            ' Stock is handled in a second pass, after all detail rows are inserted. A shortage
            ' found here therefore abandons a sale whose header and details are already written
            ' inside the open transaction.
            For i = 0 To detalles.Rows.Count - 1
                sql = ""
                ' A product and roll with no PRODUCTOSUCURSAL row return no row at all, and the
                ' Try below handles that case.
                sql = "SELECT ISNULL(CODPRODUCTO,0) AS EXISTE, CANTIDAD AS EXISTENCIA FROM PRODUCTOSUCURSAL WHERE " & vbCrLf & _
                      "CODSUCURSAL = " & codSucursal & " AND CODPRODUCTO = @CODPRODUCTO AND NROROLLO = @NROROLLO"
                cmd.CommandText = sql
                cmd.Parameters.AddWithValue("@CODPRODUCTO", detalles.Rows(i).Item("CODPRODUCTO"))
                cmd.Parameters.AddWithValue("@NROROLLO", detalles.Rows(i).Item("NroRollo"))
                ' @CODPRODUCTO and @NROROLLO stay on cmd after this query and are reused by the
                ' INSERT or UPDATE below. Only @CANTIDAD and @FECHAVENTA are added there, and all
                ' four are cleared at the end of the row.
                dr = cmd.ExecuteReader

                Dim tot_existe As Integer = 0
                Dim tot_stock As Decimal = 0
                ' When no row exists, Read returns False and reading dr.Item throws. The empty
                ' Catch swallows that, leaving tot_existe and tot_stock at 0, and Finally closes
                ' the reader before cmd is reused.
                Try
                    dr.Read()
                    If dr.Item("existe") = 0 Then
                        tot_existe = 0
                    Else
                        tot_existe = 1
                        tot_stock = CDec(dr.Item("EXISTENCIA"))
                    End If
                Catch
                Finally
                    dr.Close()
                End Try

                ' The comparison converts ancho directly, without the dot-then-comma step, while
                ' the amount deducted below uses the converted tot_ancho.
                Dim tot_cantventas1 As Decimal = detalles.Rows(i).Item("ancho")

                ' The check applies only when stocknegativo is "0". With a stock of 3 and a
                ' quantity of 5 the sale stops; with stocknegativo "1" it goes on and the roll
                ' ends at -2. Earlier rows are already deducted, so two rows of 3 on the same roll
                ' with a stock of 5 pass the first check and fail the second.
                If tot_cantventas1 > tot_stock And stocknegativo = "0" Then
                    codfc = 0
                    MsgBox("El producto: " + detalles.Rows(i).Item("CODIGO") + " " + detalles.Rows(i).Item("DESCRIPCION") + " no tiene suficiente stock!!!...", MsgBoxStyle.Critical, "ADVERTENCIA !!!")
                    ' GoTo salir leaves through Finally, which closes the connection without a
                    ' commit, so nothing written so far is kept. retorno was never set, so the
                    ' method returns 0.
                    GoTo salir
                End If

                tot_ancho = detalles.Rows(i).Item("ancho")
                tot_ancho = tot_ancho.Replace(".", "")
                tot_ancho = tot_ancho.Replace(",", ".")

                ' A missing stock row is created with CANTIDAD = -quantity, STOCKINICIAL 0 and the
                ' sale date as ULTIMOINVENTARIO. A positive quantity reaches this path only when
                ' negative stock is allowed, since tot_stock 0 otherwise fails the check above.
                If tot_existe = 0 Then
                    sql = ""
                    sql = "INSERT INTO PRODUCTOSUCURSAL(CODPRODUCTO, CODSUCURSAL, NROROLLO, CANTIDAD, STOCKINICIAL, ULTIMOINVENTARIO, FECGRA) " & vbCrLf & _
                          "VALUES (@CODPRODUCTO, " & codSucursal & ", @NROROLLO, " & _
                          "@CANTIDAD *-1, 0, @FECHAVENTA, GETDATE())"
                Else
                    sql = ""
                    sql = "UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD - @CANTIDAD " & vbCrLf & _
                          "WHERE CODSUCURSAL = " & codSucursal & " AND CODPRODUCTO = @CODPRODUCTO AND NROROLLO = @NROROLLO"
                End If

                cmd.CommandText = sql
                ' The quantity is parsed from the converted string with the invariant culture, so
                ' a row value of "2,5" is deducted as 2.5.
                cmd.Parameters.AddWithValue("@CANTIDAD", Decimal.Parse(tot_ancho, Globalization.CultureInfo.InvariantCulture))
                cmd.Parameters.AddWithValue("@FECHAVENTA", fechaVenta)
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()
            Next

            ' Every AJUSTEDETALLE row of the sold product and roll gets ESTADOSTOCK = 0, matched
            ' by product and roll only.
            For i = 0 To detalles.Rows.Count - 1
                sql = "UPDATE AJUSTEDETALLE SET ESTADOSTOCK = 0 " & vbCrLf & _
                      "WHERE  CODPRODUCTO = @CODPRODUCTO AND NROROLLO = @NROROLLO"
                cmd.CommandText = sql
                cmd.Parameters.AddWithValue("@CODPRODUCTO", detalles.Rows(i).Item("Codproducto"))
                cmd.Parameters.AddWithValue("@NROROLLO", detalles.Rows(i).Item("NroRollo"))
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()
            Next

            ' Installments are written only when estado is 0 and Val(modalidad) is 1: Val("1")
            ' gives 1, while "" and "2" give other values. Each cobranza row becomes one
            ' FACTURACOBRAR installment whose SALDOCUOTA starts equal to IMPORTECUOTA, and
            ' eliminar and Anular delete these rows by CODVENTA.
            If estado = 0 And Val(modalidad) = 1 Then
                For i = 0 To detcobranza.Rows.Count - 1
                    ' After the loop tot_importe holds the converted amount of the last
                    ' installment, and that is the amount the audit entry receives.
                    tot_importe = detcobranza.Rows(i).Item("importe")
                    tot_importe = tot_importe.Replace(".", "")
                    tot_importe = tot_importe.Replace(",", ".")


                    sql = ""
                    sql = "INSERT INTO FACTURACOBRAR(CODVENTA, CODNUMEROCUOTA, CODUSUARIO, CODEMPRESA, " & vbCrLf & _
                          "FECHAVCTO, IMPORTECUOTA, SALDOCUOTA, FECGRA) " & vbCrLf & _
                          "VALUES (" & codfc & ", @CUOTA, " & codUsuario & ", " & vbCrLf & _
                          "" & codEmpresa & ", @FECHAVCTO, " & vbCrLf & _
                          "@IMPORTE, @IMPORTE, " & vbCrLf & _
                          "GETDATE())"
                    cmd.CommandText = sql
                    cmd.Parameters.AddWithValue("@CUOTA", detcobranza.Rows(i).Item("cuota"))
                    cmd.Parameters.AddWithValue("@IMPORTE", tot_importe)
                    cmd.Parameters.AddWithValue("@FECHAVCTO", "" & detcobranza.Rows(i).Item("vencimiento"))
                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()

                Next
            End If

            ' A sale made from a budget writes its new code into PRESUPUESTOVENTAS.CODVENTAS. The
            ' default of 0 skips this.
            If codpresupuesto > 0 Then
                sql = ""
                sql = "UPDATE PRESUPUESTOVENTAS SET CODVENTAS = " & codfc & " " & vbCrLf & _
                      "WHERE CODPRESUPUESTO = " & codpresupuesto & " "
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            End If

            Dim tot_cotizacion1 As String
            Dim tot_cotizacion2 As String
            Dim importeCobro As String


            ' The cash receipt, with its cheques, cards and credit notes, is written only when at
            ' least one payment row exists. Otherwise the sale has no CAJAINGRESOS entry.
            If dtFormaCobro.Rows.Count > 0 Then

                vuelto = vuelto.Replace(".", "")
                vuelto = vuelto.Replace(",", ".")

                sql = ""
                ' CODINGRESO is reserved the same way as CODVENTA, as MAX + 1 under UPDLOCK and
                ' HOLDLOCK. The same batch links it to the sale in CAJAFACTURASCOBRADAS, which is
                ' the link Anular reads to find the receipt it clears.
                sql = "DECLARE @CODIGO NUMERIC(18) " & vbCrLf & _
                     "SET @CODIGO = (SELECT ISNULL(MAX(CODINGRESO),0) + 1 FROM CAJAINGRESOS WITH (UPDLOCK, HOLDLOCK))" & vbCrLf & vbCrLf & _
                      "INSERT INTO CAJAINGRESOS(CODINGRESO, TIPOINGRESO, CODUSUARIO, CODEMPRESA, " & vbCrLf & _
                       "NUMCAJA, CODMONEDA, COTIZACION1, COTIZACION2, VUELTO, FECINGRESO, FECGRA, OBSERVACION, CODCOBRADOR, CODAPERTURA) " & vbCrLf & _
                       "VALUES(@CODIGO, 0, " & codUsuario & ", " & codEmpresa & ", " & vbCrLf & _
                       "" & numCaja & ", " & codMoneda & ", @COTIZACION1, @COTIZACION2, @VUELTO, " & vbCrLf & _
                       "@FECHAVENTA, GETDATE(), '', @CODCOBRADOR," & codApertura & ") " & vbCrLf & vbCrLf & _
                       "INSERT INTO CAJAFACTURASCOBRADAS(CODINGRESO, CODVENTA) " & vbCrLf & _
                       "VALUES(@CODIGO, " & codfc & ") " & vbCrLf & _
                       "SELECT @CODIGO AS CODIGO "
                cmd.CommandText = sql
                cmd.Parameters.AddWithValue("@COTIZACION1", cotizacion1)
                cmd.Parameters.AddWithValue("@COTIZACION2", cotizacion2)
                cmd.Parameters.AddWithValue("@VUELTO", vuelto)
                cmd.Parameters.AddWithValue("@FECHAVENTA", fechaVenta)
                cmd.Parameters.AddWithValue("@CODCOBRADOR", ValorONulo(codCobrador))
                ' The two INSERTs return no result set, so the reader's first row is the final
                ' SELECT of @CODIGO.
                dr = cmd.ExecuteReader
                cmd.Parameters.Clear()

                If dr.HasRows Then
                    dr.Read()
                    ' codigoCabeceraRecibo ties every payment, cheque, card and credit note row
                    ' below to this receipt.
                    codigoCabeceraRecibo = CLng(dr.Item("CODIGO"))
                    dr.Close()
                End If

                sql = ""

                ' Each payment row is stored with its Linea as CODFORMACOBRO, so cheque, card and
                ' credit note rows carrying the same Linea point back to it.
                For i = 0 To dtFormaCobro.Rows.Count - 1

                    tot_cotizacion1 = dtFormaCobro.Rows(i).Item("Cotizacion1")
                    tot_cotizacion2 = dtFormaCobro.Rows(i).Item("Cotizacion2")
                    importeCobro = dtFormaCobro.Rows(i).Item("Importe")
                    tot_cotizacion1 = tot_cotizacion1.Replace(".", "")
                    tot_cotizacion1 = tot_cotizacion1.Replace(",", ".")
                    tot_cotizacion2 = tot_cotizacion2.Replace(".", "")
                    tot_cotizacion2 = tot_cotizacion2.Replace(",", ".")
                    importeCobro = importeCobro.Replace(".", "")
                    importeCobro = importeCobro.Replace(",", ".")


                    sql = ""
                    sql = "INSERT INTO CAJAFORMACOBRO(CODFORMACOBRO, CODINGRESO, CODFORCOBRO, " & vbCrLf & _
                         "CODMONEDA, COTIZACION1, COTIZACION2, IMPORTE) " & vbCrLf & _
                          "VALUES(@LINEA, " & codigoCabeceraRecibo & ", @CODFORCOBRO, " & vbCrLf & _
                          "@CODMONEDA, @COTIZACION1, @COTIZACION2, " & vbCrLf & _
                          "@IMPORTE)"
                    cmd.CommandText = sql
                    cmd.Parameters.AddWithValue("@LINEA", dtFormaCobro.Rows(i).Item("Linea"))
                    cmd.Parameters.AddWithValue("@CODFORCOBRO", dtFormaCobro.Rows(i).Item("CodForCobro"))
                    cmd.Parameters.AddWithValue("@CODMONEDA", dtFormaCobro.Rows(i).Item("CodMoneda"))
                    cmd.Parameters.AddWithValue("@COTIZACION1", tot_cotizacion1)
                    cmd.Parameters.AddWithValue("@COTIZACION2", tot_cotizacion2)
                    cmd.Parameters.AddWithValue("@IMPORTE", importeCobro)
                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()

                Next

                sql = ""
                For i = 0 To dtCheque.Rows.Count - 1
                    codigo = CInt(dtCheque.Rows(i).Item("Linea"))
                    ' Rows.Find searches dtFormaCobro by its primary key, so that table needs a
                    ' key whose values match Linea. The cheque's amount, currency and both rates
                    ' come from the matching payment row, not from dtCheque.
                    rowFormaCobro = dtFormaCobro.Rows.Find(codigo)
                    tot_cotizacion1 = rowFormaCobro.Item("Cotizacion1")
                    tot_cotizacion2 = rowFormaCobro.Item("Cotizacion2")
                    importeCobro = rowFormaCobro.Item("Importe")
                    tot_cotizacion1 = tot_cotizacion1.Replace(".", "")
                    tot_cotizacion1 = tot_cotizacion1.Replace(",", ".")
                    tot_cotizacion2 = tot_cotizacion2.Replace(".", "")
                    tot_cotizacion2 = tot_cotizacion2.Replace(",", ".")
                    importeCobro = importeCobro.Replace(".", "")
                    importeCobro = importeCobro.Replace(",", ".")


                    sql = ""

                    sql = "INSERT INTO CAJACHEQUESRECIBIDOS(CODFORMACOBRO, CODINGRESO, CODBANCO, NUMCHEQUE, CODMONEDA, CODSUCURSAL, " & vbCrLf & _
                       "CODESTADO, CODUSUARIO, CODEMPRESA, FECHAVCTO, IMPORTE, COTIZACION1, COTIZACION2, FECGRA, LIBRADOR) " & vbCrLf & _
                       "VALUES(" & codigo & ", " & codigoCabeceraRecibo & ", @CODBANCO, @NUMCHEQUE, " & vbCrLf & _
                       "@CODMONEDA, " & codSucursal & ", @CODESTADO, " & codUsuario & ", " & codEmpresa & ", " & vbCrLf & _
                       "@FECHAVCTO, @IMPORTE, @COTIZACION1, @COTIZACION2, GETDATE(), @LIBRADOR)"
                    cmd.CommandText = sql
                    cmd.Parameters.AddWithValue("@CODBANCO", dtCheque.Rows(i).Item("CodBanco"))
                    cmd.Parameters.AddWithValue("@CODMONEDA", rowFormaCobro.Item("CodMoneda"))
                    cmd.Parameters.AddWithValue("@CODESTADO", dtCheque.Rows(i).Item("CodEstado"))
                    cmd.Parameters.AddWithValue("@IMPORTE", importeCobro)
                    cmd.Parameters.AddWithValue("@COTIZACION1", tot_cotizacion1)
                    cmd.Parameters.AddWithValue("@COTIZACION2", tot_cotizacion2)
                    cmd.Parameters.AddWithValue("@NUMCHEQUE", "" & dtCheque.Rows(i).Item("Numero"))
                    cmd.Parameters.AddWithValue("@FECHAVCTO", "" & dtCheque.Rows(i).Item("Vencimiento"))
                    cmd.Parameters.AddWithValue("@LIBRADOR", "" & dtCheque.Rows(i).Item("Librador"))
                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()
                Next

                sql = ""
                ' Cards follow the cheque pattern: the payment row found by Linea supplies amount,
                ' currency and rates, and each card is stored with ESTADO 0.
                For i = 0 To dtTarjeta.Rows.Count - 1
                    codigo = CInt(dtTarjeta.Rows(i).Item("Linea"))
                    rowFormaCobro = dtFormaCobro.Rows.Find(codigo)
                    tot_cotizacion1 = rowFormaCobro.Item("Cotizacion1")
                    tot_cotizacion2 = rowFormaCobro.Item("Cotizacion2")
                    importeCobro = rowFormaCobro.Item("Importe")
                    tot_cotizacion1 = tot_cotizacion1.Replace(".", "")
                    tot_cotizacion1 = tot_cotizacion1.Replace(",", ".")
                    tot_cotizacion2 = tot_cotizacion2.Replace(".", "")
                    tot_cotizacion2 = tot_cotizacion2.Replace(",", ".")
                    importeCobro = importeCobro.Replace(".", "")
                    importeCobro = importeCobro.Replace(",", ".")

                    sql = ""                    
                    sql = "INSERT CAJATARJETAS(CODFORMACOBRO, CODINGRESO, CODTARJETA, NUMTARJETA, " & vbCrLf & _
                       "IMPORTE, ESTADO, CODMONEDA, COTIZACION1, COTIZACION2) " & vbCrLf & _
                        "VALUES(" & codigo & ", " & codigoCabeceraRecibo & ", @CODTARJETA, " & vbCrLf & _
                       "@NUMTARJETA, @IMPORTE, 0, @CODMONEDA, " & vbCrLf & _
                       "@COTIZACION1, @COTIZACION2)"
                    cmd.CommandText = sql
                    cmd.Parameters.AddWithValue("@CODTARJETA", dtTarjeta.Rows(i).Item("CodTarjeta"))
                    cmd.Parameters.AddWithValue("@NUMTARJETA", "" & dtTarjeta.Rows(i).Item("Numero"))
                    cmd.Parameters.AddWithValue("@IMPORTE", importeCobro)
                    cmd.Parameters.AddWithValue("@CODMONEDA", rowFormaCobro.Item("CodMoneda"))
                    cmd.Parameters.AddWithValue("@COTIZACION1", tot_cotizacion1)
                    cmd.Parameters.AddWithValue("@COTIZACION2", tot_cotizacion2)
                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()
                Next

                Dim codNCredito As Long
                ' If this lookup returns 0, the first credit note's payment row supplies
                ' CODFORCOBRO. Because codNCredito is then no longer 0, that value is kept for
                ' every later note: a lookup of 0 and a first CODFORCOBRO of 7 give 7 for all
                ' rows.
                codNCredito = sentFuncion.Validar_Tabla("CODCOMPROBANTE", "TIPOCOMPROBANTE", "NCREDITO", 1, codEmpresa)

                For i = 0 To dtNotaCredito.Rows.Count - 1
                    codigo = CInt(dtNotaCredito.Rows(i).Item("Linea"))
                    rowFormaCobro = dtFormaCobro.Rows.Find(codigo)
                    If codNCredito = 0 Then
                        codNCredito = rowFormaCobro.Item("CODFORCOBRO")
                    End If
                    tot_cotizacion1 = rowFormaCobro.Item("Cotizacion1")
                    tot_cotizacion2 = rowFormaCobro.Item("Cotizacion2")
                    importeCobro = rowFormaCobro.Item("Importe")
                    tot_cotizacion1 = tot_cotizacion1.Replace(".", "")
                    tot_cotizacion1 = tot_cotizacion1.Replace(",", ".")
                    tot_cotizacion2 = tot_cotizacion2.Replace(".", "")
                    tot_cotizacion2 = tot_cotizacion2.Replace(",", ".")
                    importeCobro = importeCobro.Replace(".", "")
                    importeCobro = importeCobro.Replace(",", ".")
                    sql = ""

                    ' All credit notes of this sale share codNCredito as CODCOMPROBANTE and start
                    ' with ESTADO 0.
                    sql = "INSERT CAJANOTACREDITO(CODFORMACOBRO, CODINGRESO, CODCOMPROBANTE, NUMNOTACREDITO, " & vbCrLf & _
                       "IMPORTE, ESTADO, CODMONEDA, COTIZACION1, COTIZACION2) " & vbCrLf & _
                        "VALUES(" & codigo & ", " & codigoCabeceraRecibo & ", " & codNCredito & ", " & vbCrLf & _
                       "@NUMNOTACREDITO, @IMPORTE, 0, @CODMONEDA, " & vbCrLf & _
                       "@COTIZACION1, @COTIZACION2)"
                    cmd.CommandText = sql
                    cmd.Parameters.AddWithValue("@NUMNOTACREDITO", "" & dtNotaCredito.Rows(i).Item("Numero"))
                    cmd.Parameters.AddWithValue("@IMPORTE", importeCobro)
                    cmd.Parameters.AddWithValue("@CODMONEDA", rowFormaCobro.Item("CodMoneda"))
                    cmd.Parameters.AddWithValue("@COTIZACION1", tot_cotizacion1)
                    cmd.Parameters.AddWithValue("@COTIZACION2", tot_cotizacion2)
                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()
                Next

            End If

            ' The audit text is the customer name followed by the per-item detail built in the
            ' first loop.
            Dim detalle_auditoria As String = "CLIENTE :  " & sentFuncion.Descripcion_Tabla("RTRIM(NOMBRE)", "CLIENTES", "CODCLIENTE", codCliente, codEmpresa) & " | Detalle de Venta: | " & detalle


            ' The audit row goes through cmd, so it belongs to this transaction and is kept only
            ' if the commit below runs. The flags passed here are 1, 0, 0, whereas eliminar and
            ' Anular pass 0, 0, 1.
            auditoria.InsertarMovimiento("Ventas", sentFuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codSucursal, codEmpresa), sentFuncion.Descripcion_Tabla("DESCOMPROBANTE", "TIPOCOMPROBANTE", "CODCOMPROBANTE", codComprobante, codEmpresa) & "  ", numVenta2, sentFuncion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", codMoneda, codEmpresa), cotizacion1, cotizacion2, fechaVenta, Date.Now.ToShortDateString, detalle_auditoria, tot_importe, detalles.Rows.Count, 1, 0, 0, codUsuario, codEmpresa, cmd)

            ' The commit comes after the audit insert, and codfc is returned only after it
            ' succeeds.
            transaction.Commit()
            retorno = codfc

        Catch ex As SqlException
            MsgBox("Error" & vbCrLf & ex.Message)

            Try
                ' The rollback uses the name given to BeginTransaction. If it fails while the
                ' connection is still open, the user sees the second message and the method
                ' returns 0 through salir.
                transaction.Rollback("Comprobanteventas")
            Catch excr As SqlException
                If Not transaction.Connection Is Nothing Then
                    MsgBox("Error" & vbCrLf & excr.Message)
                    retorno = 0
                    GoTo salir
                End If
            End Try
            retorno = 0
        Finally
            ser.Cerrar(cnn)
        End Try
' salir is reached by normal flow, by the stock shortage and by a failed rollback. retorno holds
' the new sale code after a commit and 0 on the other paths that arrive here.
salir:
        Return retorno
    End Function

End Class
