Imports System.Data.SqlClient
Imports BD.ABD
Imports Funcion.clsFunciones
Imports SentRangoComprobanteDetalle.RangoComprobanteDetalle
Imports SentAuditoria.clsAuditoria
Partial Public Class Ventas

    Public Function insertar(ByVal codMoneda As Long, ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal codSucursal As Integer, ByVal codCliente As Long, ByVal codComprobante As Integer, ByVal numVenta As String, ByVal fechaVenta As Date, ByVal cotizacion1 As String, ByVal cotizacion2 As String, ByVal total_exenta As String, ByVal total_gravada As String, ByVal total_iva As String, ByVal total_descuento As String, ByVal porcendescuento As String, ByVal codvendedor As Integer, ByVal estado As Integer, ByVal tipoVenta As String, ByVal detalles As DataTable, ByVal detcobranza As DataTable, ByVal modalidad As String, ByVal codigo_ip As String, ByVal tipoprecio As Integer, ByVal direnvio As String, ByVal codigo_ip2 As String, ByVal codCompro As Integer, ByVal comisionprofesional As String, ByVal codClienteprofesional As String, ByVal codruta As String, ByVal codcondicion As Long, ByVal codlista As Long, ByVal codchofer As String, ByVal numSucursal As String, ByVal promedioComision As String, ByVal numSucursalPertenece As String, ByVal PuntoExpedicion2 As String, ByVal numCaja As Long, ByVal vuelto As String, ByRef dtFormaCobro As DataTable, ByRef dtCheque As DataTable, ByVal dtTarjeta As DataTable, ByVal dtNotaCredito As DataTable, ByVal codCobrador As String, ByVal stocknegativo As String, ByVal _NroTimbrado As String, ByVal codApertura As Long, Optional ByVal codPedido As String = "0", Optional ByVal codpresupuesto As Long = 0, Optional ByVal entregado As Long = 0, Optional ByVal cuotas As String = "0") As Long
        Dim retorno As Long
        Dim numVenta2 As String
        Dim codfc As Long
        Dim codigoCabeceraRecibo As Long
        Dim tot_importe As String
        Dim rowFormaCobro As DataRow
        Dim codigo As Integer
        Dim i As Integer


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

        Dim cmd As New SqlCommand
        ser = New BD.ABD
        cnn = New SqlClient.SqlConnection
        cnn = ser.Abrir

        costo_promedio = 0

        If codClienteprofesional = 0 Then
            codClienteprofesional = "NULL"
        End If

        Dim fechaSistema As Date = Date.Parse(Now, formato)
        strFecha = CStr(fechaSistema)

        Dim transaction As SqlTransaction = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "Comprobanteventas")
        cmd.Connection = cnn
        cmd.Transaction = transaction

        'FORMATEO LA COMISION PROMEDIO
        promedioComision = promedioComision.Replace(".", "")
        promedioComision = promedioComision.Replace(",", ".")

        Try
            sql = ""
            
            sql = "DECLARE @EXISTE NUMERIC(18), " & vbCrLf & vbCrLf & _
                  "@CODVENTA NUMERIC(9), " & vbCrLf & _
                  "@CONDICION INTEGER, " & vbCrLf & vbCrLf & _
                  "@NUMEROCOMPROBANTE VARCHAR(20), " & vbCrLf & vbCrLf & _
                  "@NUMEROCOMPROBANTE1 AS VARCHAR(20), " & vbCrLf & vbCrLf & _
                  "@NUMORDEN NUMERIC(18), " & vbCrLf & vbCrLf & _
                  "@NUMSUCURSAL AS CHAR(3), " & vbCrLf & vbCrLf & _
                  "@NROTIMBRADO AS CHAR(3) " & vbCrLf & vbCrLf & _
                  "SET @NUMSUCURSAL = @NUMSUCURSALPERTENECE " & vbCrLf & vbCrLf & _
                  "SET @CODVENTA = (SELECT ISNULL(MAX(CODVENTA),0)+1 FROM VENTAS) " & vbCrLf & _
                  "SET @CONDICION = 10 " & vbCrLf & vbCrLf & _
                  "SET @NROTIMBRADO = @PUNTOEXPEDICION " & vbCrLf & vbCrLf & _
                  "SET @NUMORDEN = (SELECT ISNULL(D.ULTIMO + 1,1) AS ULTIMO FROM DETPC D " & vbCrLf & vbCrLf & _
                  "WHERE D.CODEMPRESA = " & codEmpresa & " " & vbCrLf & vbCrLf & _
                  "AND D.CODSUCURSAL = " & codSucursal & " " & vbCrLf & vbCrLf & _
                  "AND D.IP = @IP " & vbCrLf & vbCrLf & _
                  "AND D.CODCOMPROBANTE = " & codCompro & ") " & vbCrLf & vbCrLf & _
                  "WHILE @CONDICION = 10 " & vbCrLf & vbCrLf & _
                  "	BEGIN " & vbCrLf & vbCrLf & _
                  "       SET @NUMEROCOMPROBANTE1 = @NUMSUCURSAL + @NROTIMBRADO + REPLICATE('0', 7 - LEN(@NUMORDEN)) + RTRIM(@NUMORDEN) " & vbCrLf & vbCrLf & _
                  "		SELECT @EXISTE=ISNULL(MAX(CODVENTA),0) FROM VENTAS " & vbCrLf & vbCrLf & _
                  "       WHERE NUMVENTA = @NUMEROCOMPROBANTE1  " & vbCrLf & vbCrLf & _
                  "       AND CODSUCURSAL = " & codSucursal & " " & vbCrLf & vbCrLf & _
                  "       AND CODCOMPROBANTE = " & codComprobante & " " & vbCrLf & vbCrLf & _
                  "       AND NROTIMBRADO = " & _NroTimbrado & " " & vbCrLf & vbCrLf & _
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
                  "" & codComprobante & ", @NUMEROCOMPROBANTE1, @NUMORDEN, '" & fechaVenta & "', " & vbCrLf & _
                  "" & porcendescuento & ", " & codvendedor & ", " & tipoVenta & ", " & vbCrLf & _
                  "" & cotizacion1 & ", " & cotizacion2 & ", @MODALIDAD, " & vbCrLf & _
                  "" & total_exenta & ", " & total_gravada & ", " & vbCrLf & _
                  "" & total_iva & ", " & vbCrLf & _
                  "" & total_descuento & ", " & estado & ", GETDATE(), " & vbCrLf & _
                  "" & tipoprecio & ", @DIRENVIO, " & comisionprofesional & ", " & codClienteprofesional & ", " & codruta & ", " & codcondicion & ", " & codlista & ", " & codchofer & ", " & promedioComision & ", " & codPedido & ", " & entregado & ", " & cuotas & ", " & _NroTimbrado & "," & codApertura & ") " & vbCrLf & _
                  "UPDATE DETPC SET ULTIMO =  @NUMORDEN " & vbCrLf & _
                  "WHERE IP = @IP AND CODEMPRESA = " & codEmpresa & " " & vbCrLf & _
                  "AND CODSUCURSAL = " & codSucursal & " AND CODCOMPROBANTE = " & codCompro & " " & vbCrLf & _
                  "SELECT @CODVENTA AS CODIGO, @NUMEROCOMPROBANTE AS NUMERO "

            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("@DIRENVIO", If(direnvio, ""))
            cmd.Parameters.AddWithValue("@NUMSUCURSALPERTENECE", If(numSucursalPertenece, ""))
            cmd.Parameters.AddWithValue("@PUNTOEXPEDICION", If(PuntoExpedicion2, ""))
            cmd.Parameters.AddWithValue("@IP", If(codigo_ip, ""))
            cmd.Parameters.AddWithValue("@MODALIDAD", If(modalidad, ""))
            dr = cmd.ExecuteReader
            cmd.Parameters.Clear()
            If dr.HasRows Then
                dr.Read()
                codfc = CLng(dr.Item("CODIGO"))
                numVenta2 = CStr(dr.Item("NUMERO"))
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
            Dim tot_marcaProducto As String
            Dim tot_marca As String

            tot_marcaProducto = ""

            For i = 0 To detalles.Rows.Count - 1
                Dim tot_ancho1 As String = detalles.Rows(i).Item("ancho")
                tot_ancho1 = tot_ancho1.Replace(".", "")
                tot_ancho1 = tot_ancho1.Replace(",", ".")

                Dim calctotPrecioVentaBrutoTotal As Double = detalles.Rows(i).Item("precioventabruto")

                calctot_ancho = detalles.Rows(i).Item("Ancho")
                Dim calctot_Descripcion As String = detalles.Rows(i).Item("Descripcion")
                calctot_Descripcion = calctot_Descripcion.Replace("'", "")

                tot_marcaProducto = tot_marcaProducto & "Codigo de Barra: " & detalles.Rows(i).Item("codigo") & " | "
                tot_marcaProducto = tot_marcaProducto & "Descripcion del Producto: " & calctot_Descripcion & " | "
                tot_marcaProducto = tot_marcaProducto & "Precio de Venta: " & detalles.Rows(i).Item("precioventabruto") & " | "
                tot_marcaProducto = tot_marcaProducto & "Cantidad de Venta: " & detalles.Rows(i).Item("ancho") & " | "
                tot_marcaProducto = tot_marcaProducto & "Precio Item: " & calctotPrecioVentaBrutoTotal * calctot_ancho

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
                sql = "INSERT INTO VENTASDETALLE(CODPRODUCTO, CODVENTA, CODMONEDA, CANTIDADVENTA, " & vbCrLf & _
                      "PRECIOVENTABRUTO, PRECIOVENTANETO, PRECIOVENTALISTA, COSTOPROMEDIO, " & vbCrLf & _
                      "COSTOULTIMO, IVA, [DESC], PORCENCOMI, LINEANUMERO, LINEAPEDIDO,DESCRIPCIONPRODUCTO,NUMORDENFABRICACION, NROROLLO, CODMARCA, CODESTADOPRODUCTO) " & vbCrLf & _
                      "VALUES (" & detalles.Rows(i).Item("Codproducto") & ", " & codfc & ", " & vbCrLf & _
                      "" & detalles.Rows(i).Item("codmoneda") & ", " & vbCrLf & _
                      "" & tot_ancho1 & ", " & vbCrLf & _
                      "" & tot_precioVentaBruto & ", " & vbCrLf & _
                      "" & tot_precioVentaNeto & ", " & vbCrLf & _
                      "" & tot_precioVentaLista & ", " & vbCrLf & _
                      "" & tot_costoPromedio & ", " & vbCrLf & _
                      "" & tot_ultimoCosto & ", " & vbCrLf & _
                      "" & tot_porc_iva & ", " & vbCrLf & _
                      "" & tot_porc_desc & ", " & vbCrLf & _
                      "" & tot_porc_comi & ", " & i & " + 1, " & detalles.Rows(i).Item("LINEAPEDIDO") & ", " & vbCrLf & _
                      "'" & tot_descripcion & "', @ORDENFABRICACION," & detalles.Rows(i).Item("NROROLLO") & "," & tot_marca & "," & tot_estadoProducto & ") "

                cmd.CommandText = sql
                cmd.Parameters.AddWithValue("@ORDENFABRICACION", "" & detalles.Rows(i).Item("ORDENFABRICACION"))
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()
            Next

            For i = 0 To detalles.Rows.Count - 1
                sql = ""
                sql = "SELECT ISNULL(CODPRODUCTO,0) AS EXISTE, CANTIDAD AS EXISTENCIA FROM PRODUCTOSUCURSAL WHERE " & vbCrLf & _
                      "CODSUCURSAL = " & codSucursal & " AND CODPRODUCTO = " & detalles.Rows(i).Item("CODPRODUCTO") & " AND NROROLLO = " & detalles.Rows(i).Item("NroRollo") & ""
                cmd.CommandText = sql
                dr = cmd.ExecuteReader

                Dim tot_existe As Integer = 0
                Dim tot_stock As Decimal = 0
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

                Dim tot_cantventas1 As Decimal = detalles.Rows(i).Item("ancho")

                If tot_cantventas1 > tot_stock And stocknegativo = "0" Then
                    codfc = 0
                    MsgBox("El producto: " + detalles.Rows(i).Item("CODIGO") + " " + detalles.Rows(i).Item("DESCRIPCION") + " no tiene suficiente stock!!!...", MsgBoxStyle.Critical, "ADVERTENCIA !!!")
                    GoTo salir
                End If

                tot_ancho = detalles.Rows(i).Item("ancho")
                tot_ancho = tot_ancho.Replace(".", "")
                tot_ancho = tot_ancho.Replace(",", ".")

                If tot_existe = 0 Then
                    sql = ""
                    sql = "INSERT INTO PRODUCTOSUCURSAL(CODPRODUCTO, CODSUCURSAL, NROROLLO, CANTIDAD, STOCKINICIAL, ULTIMOINVENTARIO, FECGRA) " & vbCrLf & _
                          "VALUES (" & detalles.Rows(i).Item("Codproducto") & ", " & codSucursal & ", " & detalles.Rows(i).Item("NroRollo") & ", " & _
                          "" & tot_ancho & " *-1, 0, '" & fechaVenta & "', GETDATE())"
                Else
                    sql = ""
                    sql = "UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD - " & tot_ancho & " " & vbCrLf & _
                          "WHERE CODSUCURSAL = " & codSucursal & " AND CODPRODUCTO = " & detalles.Rows(i).Item("Codproducto") & " AND NROROLLO = " & detalles.Rows(i).Item("NroRollo") & ""
                End If

                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            Next

            For i = 0 To detalles.Rows.Count - 1
                sql = "UPDATE AJUSTEDETALLE SET ESTADOSTOCK = 0 " & vbCrLf & _
                      "WHERE  CODPRODUCTO = " & detalles.Rows(i).Item("Codproducto") & " AND NROROLLO = " & detalles.Rows(i).Item("NroRollo") & ""
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            Next

            If estado = 0 And Val(modalidad) = 1 Then
                For i = 0 To detcobranza.Rows.Count - 1
                    tot_importe = detcobranza.Rows(i).Item("importe")
                    tot_importe = tot_importe.Replace(".", "")
                    tot_importe = tot_importe.Replace(",", ".")


                    sql = ""
                    sql = "INSERT INTO FACTURACOBRAR(CODVENTA, CODNUMEROCUOTA, CODUSUARIO, CODEMPRESA, " & vbCrLf & _
                          "FECHAVCTO, IMPORTECUOTA, SALDOCUOTA, FECGRA) " & vbCrLf & _
                          "VALUES (" & codfc & ", " & detcobranza.Rows(i).Item("cuota") & ", " & codUsuario & ", " & vbCrLf & _
                          "" & codEmpresa & ", @FECHAVCTO, " & vbCrLf & _
                          "" & tot_importe & ", " & tot_importe & ", " & vbCrLf & _
                          "GETDATE())"
                    cmd.CommandText = sql
                    cmd.Parameters.AddWithValue("@FECHAVCTO", "" & detcobranza.Rows(i).Item("vencimiento"))
                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()

                Next
            End If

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


            If dtFormaCobro.Rows.Count > 0 Then

                vuelto = vuelto.Replace(".", "")
                vuelto = vuelto.Replace(",", ".")

                sql = ""
                sql = "DECLARE @CODIGO NUMERIC(18) " & vbCrLf & _
                     "SET @CODIGO = (SELECT ISNULL(MAX(CODINGRESO),0) + 1 FROM CAJAINGRESOS )" & vbCrLf & vbCrLf & _
                      "INSERT INTO CAJAINGRESOS(CODINGRESO, TIPOINGRESO, CODUSUARIO, CODEMPRESA, " & vbCrLf & _
                       "NUMCAJA, CODMONEDA, COTIZACION1, COTIZACION2, VUELTO, FECINGRESO, FECGRA, OBSERVACION, CODCOBRADOR, CODAPERTURA) " & vbCrLf & _
                       "VALUES(@CODIGO, 0, " & codUsuario & ", " & codEmpresa & ", " & vbCrLf & _
                       "" & numCaja & ", " & codMoneda & ", " & cotizacion1 & ", " & cotizacion2 & ", " & vuelto & ", " & vbCrLf & _
                       "'" & fechaVenta & "', GETDATE(), '', " & codCobrador & "," & codApertura & ") " & vbCrLf & vbCrLf & _
                       "INSERT INTO CAJAFACTURASCOBRADAS(CODINGRESO, CODVENTA) " & vbCrLf & _
                       "VALUES(@CODIGO, " & codfc & ") " & vbCrLf & _
                       "SELECT @CODIGO AS CODIGO "
                cmd.CommandText = sql
                dr = cmd.ExecuteReader

                If dr.HasRows Then
                    dr.Read()
                    codigoCabeceraRecibo = CLng(dr.Item("CODIGO"))
                    dr.Close()
                End If

                sql = ""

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
                          "VALUES(" & dtFormaCobro.Rows(i).Item("Linea") & ", " & codigoCabeceraRecibo & ", " & dtFormaCobro.Rows(i).Item("CodForCobro") & ", " & vbCrLf & _
                          "" & dtFormaCobro.Rows(i).Item("CodMoneda") & ", " & tot_cotizacion1 & ", " & tot_cotizacion2 & ", " & vbCrLf & _
                          "" & importeCobro & ")"
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()

                Next

                sql = ""
                For i = 0 To dtCheque.Rows.Count - 1
                    codigo = CInt(dtCheque.Rows(i).Item("Linea"))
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
                       "VALUES(" & codigo & ", " & codigoCabeceraRecibo & ", " & dtCheque.Rows(i).Item("CodBanco") & ", @NUMCHEQUE, " & vbCrLf & _
                       "" & rowFormaCobro.Item("CodMoneda") & ", " & codSucursal & ", " & dtCheque.Rows(i).Item("CodEstado") & ", " & codUsuario & ", " & codEmpresa & ", " & vbCrLf & _
                       "@FECHAVCTO, " & importeCobro & ", " & tot_cotizacion1 & ", " & tot_cotizacion2 & ", GETDATE(), @LIBRADOR)"
                    cmd.CommandText = sql
                    cmd.Parameters.AddWithValue("@NUMCHEQUE", "" & dtCheque.Rows(i).Item("Numero"))
                    cmd.Parameters.AddWithValue("@FECHAVCTO", "" & dtCheque.Rows(i).Item("Vencimiento"))
                    cmd.Parameters.AddWithValue("@LIBRADOR", "" & dtCheque.Rows(i).Item("Librador"))
                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()
                Next

                sql = ""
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
                        "VALUES(" & codigo & ", " & codigoCabeceraRecibo & ", " & dtTarjeta.Rows(i).Item("CodTarjeta") & ", " & vbCrLf & _
                       "" & dtTarjeta.Rows(i).Item("Numero") & ", " & importeCobro & ", 0, " & rowFormaCobro.Item("CodMoneda") & ", " & vbCrLf & _
                       "" & tot_cotizacion1 & ", " & tot_cotizacion2 & ")"
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()
                Next

                Dim codNCredito As Long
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

                    sql = "INSERT CAJANOTACREDITO(CODFORMACOBRO, CODINGRESO, CODCOMPROBANTE, NUMNOTACREDITO, " & vbCrLf & _
                       "IMPORTE, ESTADO, CODMONEDA, COTIZACION1, COTIZACION2) " & vbCrLf & _
                        "VALUES(" & codigo & ", " & codigoCabeceraRecibo & ", " & codNCredito & ", " & vbCrLf & _
                       "" & dtNotaCredito.Rows(i).Item("Numero") & ", " & importeCobro & ", 0, " & rowFormaCobro.Item("CodMoneda") & ", " & vbCrLf & _
                       "" & tot_cotizacion1 & ", " & tot_cotizacion2 & ")"
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()
                Next

            End If

            Dim compromarcaproducto As String = "CLIENTE :  " & sentFuncion.Descripcion_Tabla("RTRIM(NOMBRE)", "CLIENTES", "CODCLIENTE", codCliente, codEmpresa) & " | Detalle de Venta: | " & tot_marcaProducto


            auditoria.InsertarMovimiento("Ventas", sentFuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codSucursal, codEmpresa), sentFuncion.Descripcion_Tabla("DESCOMPROBANTE", "TIPOCOMPROBANTE", "CODCOMPROBANTE", codComprobante, codEmpresa) & "  ", numVenta2, sentFuncion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", codMoneda, codEmpresa), cotizacion1, cotizacion2, fechaVenta, Date.Now.ToShortDateString, compromarcaproducto, tot_importe, detalles.Rows.Count, 1, 0, 0, codUsuario, codEmpresa, cmd)

            transaction.Commit()
            retorno = codfc

        Catch ex As SqlException
            MsgBox("Error" & vbCrLf & ex.Message)

            Try
                transaction.Rollback("Comprobanteventas")
            Catch excr As SqlException
                If Not transaction.Connection Is Nothing Then
                    MsgBox("Error" & vbCrLf & excr.Message)
                    retorno = 0
                    GoTo salir
                End If
            End Try
            MsgBox("Error" & vbCrLf & ex.Message)
            retorno = 0
        Finally
            ser.Cerrar(cnn)
        End Try
salir:
        Return retorno
    End Function

End Class
