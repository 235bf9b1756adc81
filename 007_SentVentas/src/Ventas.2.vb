Imports BD.ABD
Imports System.Data.SqlClient
Imports SentAuditoria
Imports Funcion


Partial Public Class Ventas


#Region " ProcInsertarCabecera "

    Public Function insertar_15022013(ByVal codMoneda As Long, ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal codSucursal As Integer, ByVal codCliente As Long, _
      ByVal codComprobante As Integer, ByVal numVenta As String, ByVal fechaVenta As Date, ByVal cotizacion1 As String, _
      ByVal cotizacion2 As String, ByVal total_exenta As String, ByVal total_gravada As String, _
      ByVal total_iva As String, ByVal total_descuento As String, ByVal porcendescuento As String, ByVal codvendedor As Integer, ByVal estado As Integer, ByVal tipoVenta As String, ByVal detalles As DataTable, ByVal detcobranza As DataTable, _
      ByVal modalidad As String, ByVal codigo_ip As String, ByVal tipoprecio As Integer, _
      ByVal direnvio As String, ByVal codigo_ip2 As String, ByVal codCompro As Integer, ByVal comisionprofesional As String, ByVal codClienteprofesional As String, ByVal codruta As Long, ByVal codcondicion As Long, ByVal codlista As Long, ByVal codchofer As Long, ByVal numSucursal As String, ByVal promedioComision As String, ByVal numSucursalPertenece As String, ByVal NroTimbrado As String, _
      ByVal numCaja As Long, ByVal vuelto As String, ByRef dtFormaCobro As DataTable, ByRef dtCheque As DataTable, ByVal dtTarjeta As DataTable, _
      ByVal dtNotaCredito As DataTable, _
      Optional ByVal codPedido As String = "0", _
       Optional ByVal codpresupuesto As Long = 0, Optional ByVal entregado As Long = 0, _
       Optional ByVal cuotas As String = "0" _
    ) As Long

        If codPedido = "0" Then
            codPedido = "NULL"
        End If

        Dim cmd As New SqlCommand
        Dim codigo As Long
        Dim codigoFormaCobro As Long

        Dim numero As String
        Dim importecuota As String
        ser = New BD.ABD

        cnn = New SqlClient.SqlConnection

        cnn = ser.Abrir

        costo_promedio = 0
        If codClienteprofesional = 0 Then codClienteprofesional = "NULL"

        fecha = Date.Parse(Now, formato)
        strFecha = fecha


        Dim t As SqlTransaction = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "Comprobanteventas")
        cmd.Connection = cnn

        cmd.Transaction = t
        promedioComision = promedioComision.Replace(".", "")
        promedioComision = promedioComision.Replace(",", ".")


        Try
            Dim i As Integer
            Dim x As Integer
            Dim precioventabruto, precioventaneto, PrecioLista, costopromedio, ultimocosto, porcenIva, pordesc, porcencomi, codigoProducto, descripcion As String
            sql = ""
            sql = "DECLARE @EXISTE NUMERIC(18), " & vbCrLf & vbCrLf & _
            "@CODVENTA NUMERIC(9), " & vbCrLf & _
            "@CONDICION INTEGER, " & vbCrLf & vbCrLf & _
            "@NUMEROCOMPROBANTE VARCHAR(20), " & vbCrLf & vbCrLf & _
             "@NUMEROCOMPROBANTE1 AS VARCHAR(20), " & vbCrLf & vbCrLf & _
             "@NUMORDEN NUMERIC(18), " & vbCrLf & vbCrLf & _
             "@NUMSUCURSAL AS CHAR(3), " & vbCrLf & vbCrLf & _
             "@NROTIMBRADO AS CHAR(3) " & vbCrLf & vbCrLf & _
             "SET @NUMSUCURSAL = @pNumSucursal " & vbCrLf & vbCrLf & _
              "SET @CODVENTA = (SELECT ISNULL(MAX(CODVENTA),0)+1 FROM VENTAS) " & vbCrLf & _
             "SET @CONDICION = 10 " & vbCrLf & vbCrLf & _
             "SET @NROTIMBRADO = @pNroTimbrado " & vbCrLf & vbCrLf & _
           "SET @NUMORDEN = (SELECT ISNULL(D.ULTIMO + 1,1) AS ULTIMO FROM DETPC D " & vbCrLf & vbCrLf & _
           "WHERE D.CODEMPRESA = " & codEmpresa & " " & vbCrLf & vbCrLf & _
           "AND D.CODSUCURSAL = " & codSucursal & " " & vbCrLf & vbCrLf & _
           "AND D.IP = @pIp " & vbCrLf & vbCrLf & _
           "AND D.CODCOMPROBANTE = " & codCompro & ") " & vbCrLf & vbCrLf & _
            "WHILE @CONDICION = 10 " & vbCrLf & vbCrLf & _
            "	BEGIN " & vbCrLf & vbCrLf & _
            "       SET @NUMEROCOMPROBANTE1 = @NUMSUCURSAL + @NROTIMBRADO + REPLICATE('0', 7 - LEN(@NUMORDEN)) + RTRIM(@NUMORDEN) " & vbCrLf & vbCrLf & _
            "		SELECT @EXISTE=ISNULL(MAX(CODVENTA),0) FROM VENTAS " & vbCrLf & vbCrLf & _
            "       WHERE NUMVENTA = @NUMEROCOMPROBANTE1  " & vbCrLf & vbCrLf & _
           "       AND CODSUCURSAL = " & codSucursal & " " & vbCrLf & vbCrLf & _
           "       AND CODCOMPROBANTE = " & codComprobante & " " & vbCrLf & vbCrLf & _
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
             "COMISIONPROFESIONAL, CODCLIENTEPROFESIONAL, CODRUTA, CODCONDICION, CODLISTA, CODCHOFER, PROMEDIOCOMISION, CODPEDIDO, ENTREGADO, CUOTAS) " & vbCrLf & _
            " VALUES (@CODVENTA, " & codMoneda & ", " & codUsuario & ", " & vbCrLf & _
             "" & codEmpresa & ", " & codSucursal & ", " & codCliente & ", " & vbCrLf & _
             "" & codComprobante & ", @NUMEROCOMPROBANTE1, @NUMORDEN, '" & fechaVenta & "', " & vbCrLf & _
             "" & porcendescuento & ", " & codvendedor & ", " & tipoVenta & ", " & vbCrLf & _
              "" & cotizacion1 & ", " & cotizacion2 & ", @pModalidad, " & vbCrLf & _
             "" & total_exenta & ", " & total_gravada & ", " & vbCrLf & _
        "" & total_iva & ", " & vbCrLf & _
        "" & total_descuento & ", " & estado & ", GETDATE(), " & vbCrLf & _
        "" & tipoprecio & ", @pDirEnvio, " & comisionprofesional & ", " & codClienteprofesional & ", " & codruta & ", " & codcondicion & ", " & codlista & ", " & codchofer & ", " & promedioComision & ", " & codPedido & ", " & entregado & ", " & cuotas & ") " & vbCrLf & _
        "UPDATE DETPC SET ULTIMO =  @NUMORDEN " & vbCrLf & _
          "WHERE IP = @pIp AND CODEMPRESA = " & codEmpresa & " " & vbCrLf & _
          "AND CODSUCURSAL = " & codSucursal & " AND CODCOMPROBANTE = " & codCompro & " " & vbCrLf & _
          "SELECT @CODVENTA AS CODIGO, @NUMEROCOMPROBANTE AS NUMERO "


            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@pNumSucursal", numSucursalPertenece)
            cmd.Parameters.AddWithValue("@pNroTimbrado", NroTimbrado)
            cmd.Parameters.AddWithValue("@pIp", codigo_ip)
            cmd.Parameters.AddWithValue("@pModalidad", modalidad)
            cmd.Parameters.AddWithValue("@pDirEnvio", direnvio)
            dr = cmd.ExecuteReader

            If dr.HasRows Then
                dr.Read()
                codigo = dr.Item("CODIGO")
                numero = dr.Item("NUMERO")
                dr.Close()
            End If
            cmd.Parameters.Clear()


            For i = 0 To detalles.Rows.Count - 1

                Dim cantidad As String = detalles.Rows(i).Item("cantidad")
                cantidad = cantidad.Replace(".", "")
                cantidad = cantidad.Replace(",", ".")
                precioventabruto = detalles.Rows(i).Item("precioventabruto")
                precioventabruto = precioventabruto.Replace(".", "")
                precioventabruto = precioventabruto.Replace(",", ".")
                precioventaneto = detalles.Rows(i).Item("precioventaneto")
                precioventaneto = precioventaneto.Replace(".", "")
                precioventaneto = precioventaneto.Replace(",", ".")
                PrecioLista = detalles.Rows(i).Item("precioventalista")
                PrecioLista = PrecioLista.Replace(".", "")
                PrecioLista = PrecioLista.Replace(",", ".")
                costopromedio = detalles.Rows(i).Item("costopromedio")
                costopromedio = costopromedio.Replace(".", "")
                costopromedio = costopromedio.Replace(",", ".")
                ultimocosto = detalles.Rows(i).Item("ultimocosto")
                ultimocosto = ultimocosto.Replace(".", "")
                ultimocosto = ultimocosto.Replace(",", ".")

                porcenIva = detalles.Rows(i).Item("poriva")
                porcenIva = porcenIva.Replace(".", "")
                porcenIva = porcenIva.Replace(",", ".")
                pordesc = detalles.Rows(i).Item("pordesc")
                pordesc = pordesc.Replace(".", "")
                pordesc = pordesc.Replace(",", ".")
                porcencomi = detalles.Rows(i).Item("porcencomi")
                porcencomi = porcencomi.Replace(".", "")
                porcencomi = porcencomi.Replace(",", ".")
                codigoProducto = detalles.Rows(i).Item("Codigo")
                descripcion = detalles.Rows(i).Item("Descripcion")

                sql = ""
                sql = "INSERT INTO VENTASDETALLE(CODPRODUCTO, CODVENTA, CODMONEDA, CANTIDADVENTA, " & vbCrLf & _
                "PRECIOVENTABRUTO, PRECIOVENTANETO, PRECIOVENTALISTA, COSTOPROMEDIO, " & vbCrLf & _
                "COSTOULTIMO, IVA, [DESC], PORCENCOMI, LINEANUMERO, LINEAPEDIDO,DESCRIPCIONPRODUCTO) " & vbCrLf & _
                "VALUES (" & detalles.Rows(i).Item("Codproducto") & ", " & codigo & ", " & vbCrLf & _
            "" & detalles.Rows(i).Item("codmoneda") & ", " & vbCrLf & cantidad & ", " & vbCrLf & _
              precioventabruto & ", " & vbCrLf & _
        precioventaneto & ", " & vbCrLf & _
        PrecioLista & ", " & vbCrLf & _
         costopromedio & ", " & vbCrLf & _
         ultimocosto & ", " & vbCrLf & _
         porcenIva & ", " & vbCrLf & _
         pordesc & ", " & vbCrLf & _
         porcencomi & ", " & i & " + 1, " & detalles.Rows(i).Item("LINEAPEDIDO") & ", " & vbCrLf & "@pDescripcion) "

                '---------------------------------------------------------------------------------------------------------------------------------------------------------
                'ANALISIS PARA DESCUENTO DE EXISTENCIA DE DEPOSITO
                '---------------------------------------------------------------------------------------------------------------------------------------------------------
                cmd.CommandText = sql
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@pDescripcion", descripcion)
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()


            Next

            For i = 0 To detalles.Rows.Count - 1
                Dim cantidad As String
                Dim porcendescuentodeposito As String
                'TRAE LA CANTIDAD DE PRODUCTOS EXISTENTE DE CADA DEPOSITO
                sql = ""
                sql = "SELECT ISNULL(CODPRODUCTO,0) AS EXISTE, CANTIDAD AS EXISTENCIA FROM PRODUCTOSUCURSAL WHERE " & vbCrLf & _
                 "CODSUCURSAL = " & codSucursal & " AND CODPRODUCTO = " & detalles.Rows(i).Item("CODPRODUCTO") & ""

                cmd.CommandText = sql
                dr = cmd.ExecuteReader

                Dim existe As Integer = 0
                Dim existencia As Decimal = 0
                Try
                    dr.Read()

                    If dr.Item("existe") = 0 Then
                        existe = 0
                    Else
                        existe = 1
                        existencia = dr.Item("EXISTENCIA")
                    End If

                Catch
                Finally
                    dr.Close()

                End Try
                '--------------------------------------------------------------------------------------------------------
                'VERIFICA SI LA CANTIDAD ES SUPERIOR DE LO QUE EXISTE EN EL ALMACEN PARA MOSTRAR MENSAJE
                '--------------------------------------------------------------------------------------------------------
                Dim cantidadDescontar As Decimal
                cantidadDescontar = detalles.Rows(i).Item("cantidad")

                If cantidadDescontar > existencia Then
                    codigo = 0
                    MsgBox("El producto: " + detalles.Rows(i).Item("CODIGO") + " " + detalles.Rows(i).Item("DESCRIPCION") + " no tiene suficiente stock!!!...", MsgBoxStyle.Critical, "ADVERTENCIA !!!")
                    GoTo sigo
                End If

                cantidad = detalles.Rows(i).Item("cantidad")

                cantidad = cantidad.Replace(".", "")
                cantidad = cantidad.Replace(",", ".")
                '--------------------------------------------------------------------------------------------------------

                If existe = 0 Then
                    sql = ""
                    sql = "INSERT INTO PRODUCTOSUCURSAL(CODPRODUCTO, CODSUCURSAL, CANTIDAD, STOCKINICIAL, ULTIMOINVENTARIO, FECGRA) " & vbCrLf & _
                    "VALUES (" & detalles.Rows(i).Item("Codproducto") & ", " & codSucursal & ", " & _
                     cantidad & " *-1, 0, '" & fechaVenta & "', GETDATE())"

                Else
                    sql = ""
                    sql = "UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD - " & cantidad & " " & vbCrLf & _
                "WHERE CODSUCURSAL = " & codSucursal & " AND CODPRODUCTO = " & detalles.Rows(i).Item("Codproducto") & ""

                End If
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            Next

            If estado = 0 And Val(modalidad) = 1 Then
                For i = 0 To detcobranza.Rows.Count - 1
                    importecuota = detcobranza.Rows(i).Item("importe")
                    importecuota = importecuota.Replace(".", "")
                    importecuota = importecuota.Replace(",", ".")

                    sql = ""
                    sql = "INSERT INTO FACTURACOBRAR(CODVENTA, CODNUMEROCUOTA, CODUSUARIO, CODEMPRESA, " & vbCrLf & _
                    "FECHAVCTO, IMPORTECUOTA, SALDOCUOTA, FECGRA) " & vbCrLf & _
                    "VALUES (" & codigo & ", " & detcobranza.Rows(i).Item("cuota") & ", " & codUsuario & ", " & vbCrLf & _
                    "" & codEmpresa & ", @pVencimiento, " & vbCrLf & _
                     "" & importecuota & ", " & importecuota & ", " & vbCrLf & _
                     "" & "GETDATE())"
                    cmd.CommandText = sql
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@pVencimiento", detcobranza.Rows(i).Item("vencimiento"))
                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()



                Next

            End If

            If codpresupuesto > 0 Then

                sql = ""
                sql = "UPDATE PRESUPUESTOVENTAS SET CODVENTAS = " & codigo & " " & vbCrLf & _
                  "WHERE CODPRESUPUESTO = " & codpresupuesto & " "
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()

            End If

            If dtFormaCobro.Rows.Count > 0 Then

                vuelto = vuelto.Replace(".", "")
                vuelto = vuelto.Replace(",", ".")

                sql = ""
                sql = "DECLARE @CODIGO NUMERIC(18) " & vbCrLf & _
                "SET @CODIGO = (SELECT ISNULL(MAX(CODINGRESO),0) + 1 FROM CAJAINGRESOS )" & vbCrLf & vbCrLf & _
                "INSERT INTO CAJAINGRESOS(CODINGRESO, TIPOINGRESO, CODUSUARIO, CODEMPRESA, " & vbCrLf & _
                "NUMCAJA, CODMONEDA, COTIZACION1, COTIZACION2, VUELTO, FECINGRESO, FECGRA, OBSERVACION) " & vbCrLf & _
                "VALUES(@CODIGO, 0, " & codUsuario & ", " & codEmpresa & ", " & vbCrLf & _
                "" & numCaja & ", " & codMoneda & ", " & cotizacion1 & ", " & cotizacion2 & ", " & vuelto & ", " & vbCrLf & _
                "'" & fechaVenta & "', GETDATE(), '') " & vbCrLf & vbCrLf & _
                "INSERT INTO CAJAFACTURASCOBRADAS(CODINGRESO, CODVENTA) " & vbCrLf & _
                "VALUES(@CODIGO, " & codigo & ") " & vbCrLf & _
                "SELECT @CODIGO AS CODIGO "

                cmd.CommandText = sql
                dr = cmd.ExecuteReader

                If dr.HasRows Then
                    dr.Read()
                    codigoFormaCobro = dr.Item("CODIGO")
                    dr.Close()
                End If
                Dim cot1 As String
                Dim cot2 As String
                Dim importe As String
                Dim filaCobro As DataRow
                sql = ""

                For i = 0 To dtFormaCobro.Rows.Count - 1
                    cot1 = dtFormaCobro.Rows(i).Item("Cotizacion1")
                    cot2 = dtFormaCobro.Rows(i).Item("Cotizacion2")
                    importe = dtFormaCobro.Rows(i).Item("ImporteFormaCobro")

                    cot1 = cot1.Replace(".", "")
                    cot1 = cot1.Replace(",", ".")

                    cot2 = cot2.Replace(".", "")
                    cot2 = cot2.Replace(",", ".")

                    importe = importe.Replace(".", "")
                    importe = importe.Replace(",", ".")


                    sql = ""

                    sql = "INSERT INTO CAJAFORMACOBRO(CODFORMACOBRO, CODINGRESO, CODFORCOBRO, " & vbCrLf & _
                    "CODMONEDA, COTIZACION1, COTIZACION2, IMPORTE) " & vbCrLf & _
                    "VALUES(" & dtFormaCobro.Rows(i).Item("Linea") & ", " & _
                   "" & codigoFormaCobro & ", " & _
                     dtFormaCobro.Rows(i).Item("CodForCobro") & ", " & vbCrLf & _
                    "" & dtFormaCobro.Rows(i).Item("CodMoneda") & ", " & _
                    "" & cot1 & ", " & cot2 & ", " & vbCrLf & _
                    "" & importe & ")"

                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()


                Next


                sql = ""
                For i = 0 To dtCheque.Rows.Count - 1

                    x = dtCheque.Rows(i).Item("Linea")
                    filaCobro = dtFormaCobro.Rows.Find(x)
                    cot1 = filaCobro.Item("Cotizacion1")
                    cot2 = filaCobro.Item("Cotizacion2")
                    importe = filaCobro.Item("ImporteFormaCobro")

                    cot1 = cot1.Replace(".", "")
                    cot1 = cot1.Replace(",", ".")

                    cot2 = cot2.Replace(".", "")
                    cot2 = cot2.Replace(",", ".")

                    importe = importe.Replace(".", "")
                    importe = importe.Replace(",", ".")

                    sql = ""
                    sql = "INSERT INTO CAJACHEQUESRECIBIDOS(CODFORMACOBRO, CODINGRESO, CODBANCO, NUMCHEQUE, CODMONEDA, CODSUCURSAL, " & vbCrLf & _
                    "CODESTADO, CODUSUARIO, CODEMPRESA, FECHAVCTO, IMPORTE, COTIZACION1, COTIZACION2, FECGRA, LIBRADOR) " & vbCrLf & _
                    "VALUES(" & x & ", " & codigoFormaCobro & ", " & _
                    "" & dtCheque.Rows(i).Item("CodBanco") & ", @pNumCheque, " & vbCrLf & _
                    "" & filaCobro.Item("CodMoneda") & ", " & codSucursal & ", " & _
                    "" & dtCheque.Rows(i).Item("CodEstado") & ", " & _
                    "" & codUsuario & ", " & _
                    "" & codEmpresa & ", " & vbCrLf & _
                    "@pVencimiento, " & _
                     "" & importe & ", " & _
                     "" & cot1 & ", " & _
                    "" & cot2 & ", " & _
                    "GETDATE(), " & _
                    "@pLibrador)"

                    cmd.CommandText = sql
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@pNumCheque", dtCheque.Rows(i).Item("Numero"))
                    cmd.Parameters.AddWithValue("@pVencimiento", dtCheque.Rows(i).Item("Vencimiento"))
                    cmd.Parameters.AddWithValue("@pLibrador", dtCheque.Rows(i).Item("Librador"))
                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()
                Next
                sql = ""
                For i = 0 To dtTarjeta.Rows.Count - 1

                    x = dtTarjeta.Rows(i).Item("Linea")
                    filaCobro = dtFormaCobro.Rows.Find(x)
                    cot1 = filaCobro.Item("Cotizacion1")
                    cot2 = filaCobro.Item("Cotizacion2")
                    importe = filaCobro.Item("ImporteFormaCobro")

                    cot1 = cot1.Replace(".", "")
                    cot1 = cot1.Replace(",", ".")

                    cot2 = cot2.Replace(".", "")
                    cot2 = cot2.Replace(",", ".")

                    importe = importe.Replace(".", "")
                    importe = importe.Replace(",", ".")

                    sql = ""
                    sql = "INSERT CAJATARJETAS(CODFORMACOBRO, CODINGRESO, CODTARJETA, NUMTARJETA, " & vbCrLf & _
                    "IMPORTE, ESTADO, CODMONEDA, COTIZACION1, COTIZACION2) " & vbCrLf & _
                    "VALUES(" & x & ", " & codigoFormaCobro & ", " & _
                    "" & dtTarjeta.Rows(i).Item("CodTarjeta") & ", " & vbCrLf & _
                    "" & dtTarjeta.Rows(i).Item("Numero") & ", " & _
                    "" & importe & ", " & _
                    "0, " & filaCobro.Item("CodMoneda") & ", " & vbCrLf & _
                    "" & cot1 & ", " & _
                    "" & cot2 & ")"
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()
                Next


                Dim codigoComprobante As Long
                codigoComprobante = sentFuncion.Validar_Tabla("CODCOMPROBANTE", "TIPOCOMPROBANTE", "NCREDITO", 1, codEmpresa)

                sql = ""

                For i = 0 To dtNotaCredito.Rows.Count - 1

                    x = dtNotaCredito.Rows(i).Item("Linea")
                    filaCobro = dtFormaCobro.Rows.Find(x)
                    cot1 = filaCobro.Item("Cotizacion1")
                    cot2 = filaCobro.Item("Cotizacion2")
                    importe = filaCobro.Item("ImporteFormaCobro")

                    cot1 = cot1.Replace(".", "")
                    cot1 = cot1.Replace(",", ".")

                    cot2 = cot2.Replace(".", "")
                    cot2 = cot2.Replace(",", ".")

                    importe = importe.Replace(".", "")
                    importe = importe.Replace(",", ".")

                    sql = ""
                    sql = "INSERT CAJANOTACREDITO(CODFORMACOBRO, CODINGRESO, CODFORCOBRO, NUMNOTACREDITO, " & vbCrLf & _
                    "IMPORTE, ESTADO, CODMONEDA, COTIZACION1, COTIZACION2) " & vbCrLf & _
                    "VALUES(" & x & ", " & codigoFormaCobro & ", " & _
                   filaCobro.Item("CodForCobro") & ", " & vbCrLf & _
                    "" & dtNotaCredito.Rows(i).Item("Numero") & ", " & _
                    "" & importe & ", " & _
                    "0, " & filaCobro.Item("CodMoneda") & ", " & vbCrLf & _
                    "" & cot1 & ", " & _
                    "" & cot2 & ")"
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()
                Next

            End If
            auditoria.InsertarMovimiento("Ventas", sentFuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codSucursal, codEmpresa), _
              sentFuncion.Descripcion_Tabla("DESCOMPROBANTE", "TIPOCOMPROBANTE", "CODCOMPROBANTE", codComprobante, codEmpresa) & "  ", numero, _
              sentFuncion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", codMoneda, codEmpresa), cotizacion1, cotizacion2, fechaVenta, Now.ToShortDateString, _
              "CLIENTE : " & sentFuncion.Descripcion_Tabla("RTRIM(NOMBRE)", "CLIENTES", "CODCLIENTE", codCliente, codEmpresa), importecuota, detalles.Rows.Count, 1, _
               0, 0, _
                codUsuario, codEmpresa, cmd)


            t.Commit()
            Return codigo
sigo:
        Catch ex As SqlClient.SqlException
            MsgBox("Error" & vbNewLine & ex.Message)
            Try
                t.Rollback("Comprobanteventas")
            Catch ex1 As SqlClient.SqlException
                If t.Connection IsNot Nothing Then
                    MsgBox("Error" & vbNewLine & ex1.Message)
                    Return 0
                End If
            End Try
            MsgBox("Error" & vbNewLine & ex.Message)
            Return 0
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function

#End Region

End Class
