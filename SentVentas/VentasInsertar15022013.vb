Imports BD.ABD
Imports System.Data.SqlClient
Imports SentAuditoria
Imports Funcion


Partial Public Class Ventas


#Region " ProcInsertarCabecera "

    ''' <summary>
    ''' Records one complete sale inside a single SQL transaction on the connection from ser.Abrir
    ''' and returns the new CODVENTA, or 0 when it fails. The header batch runs first because it
    ''' yields the sale code and voucher number that later steps embed: detail lines, per-branch
    ''' stock deductions, receivable installments, the quote link and, when payment rows exist, a
    ''' cash-register intake with its payment forms, cheques, cards and credit notes. Amount strings
    ''' arrive with "." grouping and "," decimals and are rewritten to "." decimals before binding.
    ''' Cheque, card and credit-note rows join to dtFormaCobro through its Linea key, and an audit
    ''' entry is written just before the commit.
    ''' </summary>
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

        ' The sentinel "0", meaning no order, becomes the text NULL before it is passed through
        ' ValorONulo for @pCodPedido.
        If codPedido = "0" Then
            codPedido = "NULL"
        End If

        ' One command object is reused for every statement below, so each step resets CommandText
        ' and clears the parameter list to keep parameter names from colliding between steps.
        Dim cmd As New SqlCommand
        ' Stays 0 unless the header query returns a row; 0 is also the value callers receive on
        ' failure.
        Dim codigo As Long
        Dim codigoFormaCobro As Long

        Dim numero As String
        Dim importecuota As String
        ser = New BD.ABD

        cnn = New SqlClient.SqlConnection

        ' ser, cnn, dr, sql and the date fields are class-level fields; the connection created
        ' just above is replaced by the one ser.Abrir returns, which must already be open because
        ' BeginTransaction needs an open connection.
        cnn = ser.Abrir

        costo_promedio = 0
        ' codClienteprofesional is a String compared with 0, so VB converts it to a number; a
        ' value of "0" becomes the text NULL, which later goes through ValorONulo for
        ' @pCodClienteProfesional.
        If codClienteprofesional = 0 Then codClienteprofesional = "NULL"

        ' Now is turned into text and parsed back with the formato provider, and the result is
        ' stored in the class fields fecha and strFecha.
        fecha = Date.Parse(Now, formato)
        strFecha = fecha


        ' Every statement below runs in transaction t, whose name "Comprobanteventas" is reused by
        ' the Rollback call in the catch. ReadCommitted alone would let two callers read the same
        ' MAX(CODVENTA); the UPDLOCK, HOLDLOCK hints in the SQL keep that range locked until
        ' commit, so concurrent sales queue.
        Dim t As SqlTransaction = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "Comprobanteventas")
        cmd.Connection = cnn

        cmd.Transaction = t
        ' This is the normalization applied to every amount: drop "." group separators, then turn
        ' "," into the decimal point, e.g. "1.234,56" → "1234,56" → "1234.56". Text already
        ' written as "1234.56" becomes "123456".
        promedioComision = promedioComision.Replace(".", "")
        promedioComision = promedioComision.Replace(",", ".")


        ' Only SqlException is caught below; any other exception leaves the method through Finally
        ' without Commit or the Rollback call.
        Try
            Dim i As Integer
            Dim linea As Integer
            Dim precioventabruto, precioventaneto, PrecioLista, costopromedio, ultimocosto, porcenIva, pordesc, porcencomi, codigoProducto, descripcion As String
            sql = ""
            ' The batch allocates both identifiers on the server. CODVENTA is MAX+1 under range
            ' locks, and @NUMORDEN is DETPC.ULTIMO+1 for this IP, company, branch and codCompro,
            ' or 1 when no counter row exists. The loop joins the branch, the stamp (CHAR(3) keeps
            ' only three characters) and the order zero-padded to seven digits, e.g.
            ' "001","001",45 → "0010010000045". It bumps the order until no sale with that
            ' NUMVENTA exists for this branch and codComprobante. The chosen order is written back
            ' to DETPC, and the counter row is inserted when the UPDATE touched none.
            sql = "DECLARE @EXISTE NUMERIC(18), " & vbCrLf & vbCrLf & _
            "@CODVENTA NUMERIC(9), " & vbCrLf & _
            "@CONDICION INTEGER, " & vbCrLf & vbCrLf & _
            "@NUMEROCOMPROBANTE VARCHAR(20), " & vbCrLf & vbCrLf & _
             "@NUMEROCOMPROBANTE1 AS VARCHAR(20), " & vbCrLf & vbCrLf & _
             "@NUMORDEN NUMERIC(18), " & vbCrLf & vbCrLf & _
             "@NUMSUCURSAL AS CHAR(3), " & vbCrLf & vbCrLf & _
             "@NROTIMBRADO AS CHAR(3) " & vbCrLf & vbCrLf & _
             "SET @NUMSUCURSAL = @pNumSucursal " & vbCrLf & vbCrLf & _
              "SET @CODVENTA = (SELECT ISNULL(MAX(CODVENTA),0)+1 FROM VENTAS WITH (UPDLOCK, HOLDLOCK)) " & vbCrLf & _
             "SET @CONDICION = 10 " & vbCrLf & vbCrLf & _
             "SET @NROTIMBRADO = @pNroTimbrado " & vbCrLf & vbCrLf & _
           "SET @NUMORDEN = ISNULL((SELECT D.ULTIMO + 1 AS ULTIMO FROM DETPC D " & vbCrLf & vbCrLf & _
           "WHERE D.CODEMPRESA = " & codEmpresa & " " & vbCrLf & vbCrLf & _
           "AND D.CODSUCURSAL = " & codSucursal & " " & vbCrLf & vbCrLf & _
           "AND D.IP = @pIp " & vbCrLf & vbCrLf & _
           "AND D.CODCOMPROBANTE = " & codCompro & "), 1) " & vbCrLf & vbCrLf & _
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
             "" & codComprobante & ", @NUMEROCOMPROBANTE1, @NUMORDEN, @pFechaVenta, " & vbCrLf & _
             "@pPorcenDescuento, " & codvendedor & ", @pTipoVenta, " & vbCrLf & _
              "@pCotizacion1, @pCotizacion2, @pModalidad, " & vbCrLf & _
             "@pTotalExenta, @pTotalGravada, " & vbCrLf & _
        "@pTotalIva, " & vbCrLf & _
        "@pTotalDescuento, " & estado & ", GETDATE(), " & vbCrLf & _
        "" & tipoprecio & ", @pDirEnvio, @pComisionProfesional, @pCodClienteProfesional, " & codruta & ", " & codcondicion & ", " & codlista & ", " & codchofer & ", @pPromedioComision, @pCodPedido, " & entregado & ", @pCuotas) " & vbCrLf & _
        "UPDATE DETPC SET ULTIMO =  @NUMORDEN " & vbCrLf & _
          "WHERE IP = @pIp AND CODEMPRESA = " & codEmpresa & " " & vbCrLf & _
          "AND CODSUCURSAL = " & codSucursal & " AND CODCOMPROBANTE = " & codCompro & " " & vbCrLf & _
          "IF @@ROWCOUNT = 0 INSERT INTO DETPC(IP, CODEMPRESA, CODSUCURSAL, CODCOMPROBANTE, ULTIMO) VALUES (@pIp, " & codEmpresa & ", " & codSucursal & ", " & codCompro & ", @NUMORDEN) " & vbCrLf & _
          "SELECT @CODVENTA AS CODIGO, @NUMEROCOMPROBANTE AS NUMERO "


            ' The batch ends with a SELECT of CODIGO and NUMERO, so it runs with ExecuteReader.
            ' Text values are bound as parameters, while numeric codes are concatenated into the
            ' SQL.
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@pNumSucursal", numSucursalPertenece)
            cmd.Parameters.AddWithValue("@pNroTimbrado", NroTimbrado)
            cmd.Parameters.AddWithValue("@pIp", codigo_ip)
            cmd.Parameters.AddWithValue("@pModalidad", modalidad)
            cmd.Parameters.AddWithValue("@pDirEnvio", direnvio)
            cmd.Parameters.AddWithValue("@pFechaVenta", fechaVenta)
            cmd.Parameters.AddWithValue("@pPorcenDescuento", porcendescuento)
            cmd.Parameters.AddWithValue("@pTipoVenta", tipoVenta)
            cmd.Parameters.AddWithValue("@pCotizacion1", cotizacion1)
            cmd.Parameters.AddWithValue("@pCotizacion2", cotizacion2)
            cmd.Parameters.AddWithValue("@pTotalExenta", total_exenta)
            cmd.Parameters.AddWithValue("@pTotalGravada", total_gravada)
            cmd.Parameters.AddWithValue("@pTotalIva", total_iva)
            cmd.Parameters.AddWithValue("@pTotalDescuento", total_descuento)
            cmd.Parameters.AddWithValue("@pComisionProfesional", comisionprofesional)
            cmd.Parameters.AddWithValue("@pCodClienteProfesional", ValorONulo(codClienteprofesional))
            cmd.Parameters.AddWithValue("@pPromedioComision", promedioComision)
            cmd.Parameters.AddWithValue("@pCodPedido", ValorONulo(codPedido))
            cmd.Parameters.AddWithValue("@pCuotas", cuotas)
            ' dr must be closed before cmd runs again, because by default a SqlConnection allows
            ' only one open reader at a time.
            dr = cmd.ExecuteReader

            If dr.HasRows Then
                dr.Read()
                ' The new sale code is the key that every detail, stock, installment, quote and
                ' cash row below refers to; numero is used only for the audit entry.
                codigo = dr.Item("CODIGO")
                numero = dr.Item("NUMERO")
                dr.Close()
            End If
            cmd.Parameters.Clear()


            ' The first pass writes every detail row before any stock is checked, so a shortage
            ' found in the second pass comes after these inserts have already run in the
            ' transaction.
            For i = 0 To detalles.Rows.Count - 1

                ' The quantity and each price, cost and percentage column are read as text and
                ' normalized to "." decimals; a missing column in detalles makes Item throw.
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
                ' LINEANUMERO is the text "i + 1", which SQL Server evaluates, so rows are
                ' numbered 1, 2, 3 in DataTable order.
                sql = "INSERT INTO VENTASDETALLE(CODPRODUCTO, CODVENTA, CODMONEDA, CANTIDADVENTA, " & vbCrLf & _
                "PRECIOVENTABRUTO, PRECIOVENTANETO, PRECIOVENTALISTA, COSTOPROMEDIO, " & vbCrLf & _
                "COSTOULTIMO, IVA, [DESC], PORCENCOMI, LINEANUMERO, LINEAPEDIDO,DESCRIPCIONPRODUCTO) " & vbCrLf & _
                "VALUES (@pCodProducto, " & codigo & ", " & vbCrLf & _
            "@pCodMoneda, " & vbCrLf & "@pCantidad, " & vbCrLf & _
              "@pPrecioVentaBruto, " & vbCrLf & _
        "@pPrecioVentaNeto, " & vbCrLf & _
        "@pPrecioLista, " & vbCrLf & _
         "@pCostoPromedio, " & vbCrLf & _
         "@pUltimoCosto, " & vbCrLf & _
         "@pPorcenIva, " & vbCrLf & _
         "@pPorDesc, " & vbCrLf & _
         "@pPorcenComi, " & i & " + 1, @pLineaPedido, " & vbCrLf & "@pDescripcion) "

                '---------------------------------------------------------------------------------------------------------------------------------------------------------
                'ANALISIS PARA DESCUENTO DE EXISTENCIA DE DEPOSITO
                '---------------------------------------------------------------------------------------------------------------------------------------------------------
                cmd.CommandText = sql
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@pDescripcion", descripcion)
                ' The product key bound here comes from the Codproducto column; the Codigo and
                ' Descripcion columns are used for the stored description and the shortage
                ' message.
                cmd.Parameters.AddWithValue("@pCodProducto", detalles.Rows(i).Item("Codproducto"))
                cmd.Parameters.AddWithValue("@pCodMoneda", detalles.Rows(i).Item("codmoneda"))
                cmd.Parameters.AddWithValue("@pCantidad", cantidad)
                cmd.Parameters.AddWithValue("@pPrecioVentaBruto", precioventabruto)
                cmd.Parameters.AddWithValue("@pPrecioVentaNeto", precioventaneto)
                cmd.Parameters.AddWithValue("@pPrecioLista", PrecioLista)
                cmd.Parameters.AddWithValue("@pCostoPromedio", costopromedio)
                cmd.Parameters.AddWithValue("@pUltimoCosto", ultimocosto)
                cmd.Parameters.AddWithValue("@pPorcenIva", porcenIva)
                cmd.Parameters.AddWithValue("@pPorDesc", pordesc)
                cmd.Parameters.AddWithValue("@pPorcenComi", porcencomi)
                ' Convert.ToString turns a DBNull LINEAPEDIDO into an empty string before
                ' ValorONulo receives it.
                cmd.Parameters.AddWithValue("@pLineaPedido", ValorONulo(Convert.ToString(detalles.Rows(i).Item("LINEAPEDIDO"))))
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()


            Next

            ' The second pass reads the branch stock for each line, stops the whole sale if the
            ' line asks for more than is on hand, and otherwise deducts the quantity.
            For i = 0 To detalles.Rows.Count - 1
                Dim cantidad As String
                'TRAE LA CANTIDAD DE PRODUCTOS EXISTENTE DE CADA DEPOSITO
                sql = ""
                ' ISNULL cannot flag a missing product, because a missing product returns no row
                ' at all. In that case dr.Item throws inside the Try below, and the empty Catch
                ' leaves existe and existencia at 0.
                sql = "SELECT ISNULL(CODPRODUCTO,0) AS EXISTE, CANTIDAD AS EXISTENCIA FROM PRODUCTOSUCURSAL WHERE " & vbCrLf & _
                 "CODSUCURSAL = " & codSucursal & " AND CODPRODUCTO = @pCodProducto"

                cmd.CommandText = sql
                ' The parameter list was cleared at the end of the previous step, so this is the
                ' only parameter now; the stock write later in this iteration adds @pCantidad and
                ' @pFechaVenta to the same list.
                cmd.Parameters.AddWithValue("@pCodProducto", detalles.Rows(i).Item("CODPRODUCTO"))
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
                ' This conversion from the raw column follows VB's culture-dependent rules, while
                ' the amount sent to SQL is parsed from normalized text with InvariantCulture.
                ' Both give the same number only when the current culture reads "," as the decimal
                ' mark and "." as grouping.
                cantidadDescontar = detalles.Rows(i).Item("cantidad")

                ' With no PRODUCTOSUCURSAL row existencia is 0, so any positive quantity lands
                ' here. For example, 5 requested with 3 on hand sets codigo to 0 and jumps to
                ' sigo, skipping the remaining lines, payments, audit and Commit.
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
                    ' A product never stocked at this branch gets a row whose CANTIDAD is the
                    ' negated quantity and whose STOCKINICIAL is 0; because of the check above,
                    ' only quantities of zero or less reach this branch.
                    sql = ""
                    sql = "INSERT INTO PRODUCTOSUCURSAL(CODPRODUCTO, CODSUCURSAL, CANTIDAD, STOCKINICIAL, ULTIMOINVENTARIO, FECGRA) " & vbCrLf & _
                    "VALUES (@pCodProducto, " & codSucursal & ", " & _
                     "@pCantidad *-1, 0, @pFechaVenta, GETDATE())"

                Else
                    sql = ""
                    ' Existing rows are decremented inside SQL, so the stock value read above is
                    ' never written back from the client.
                    sql = "UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD - @pCantidad " & vbCrLf & _
                "WHERE CODSUCURSAL = " & codSucursal & " AND CODPRODUCTO = @pCodProducto"

                End If
                cmd.CommandText = sql
                ' Decimal.Parse throws FormatException on text that is not a number after
                ' normalization, and that exception is not caught as a SqlException.
                cmd.Parameters.AddWithValue("@pCantidad", Decimal.Parse(cantidad, Globalization.CultureInfo.InvariantCulture))
                cmd.Parameters.AddWithValue("@pFechaVenta", fechaVenta)
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()
            Next

            ' Installments are written only for estado 0 and a modalidad whose leading digits read
            ' as 1; Val reads leading digits, so "1" and "1x" both qualify.
            If estado = 0 And Val(modalidad) = 1 Then
                For i = 0 To detcobranza.Rows.Count - 1
                    importecuota = detcobranza.Rows(i).Item("importe")
                    importecuota = importecuota.Replace(".", "")
                    importecuota = importecuota.Replace(",", ".")

                    sql = ""
                    ' IMPORTECUOTA and SALDOCUOTA receive the same parameter, so each installment
                    ' starts with its full amount outstanding.
                    sql = "INSERT INTO FACTURACOBRAR(CODVENTA, CODNUMEROCUOTA, CODUSUARIO, CODEMPRESA, " & vbCrLf & _
                    "FECHAVCTO, IMPORTECUOTA, SALDOCUOTA, FECGRA) " & vbCrLf & _
                    "VALUES (" & codigo & ", @pCuota, " & codUsuario & ", " & vbCrLf & _
                    "" & codEmpresa & ", @pVencimiento, " & vbCrLf & _
                     "@pImporteCuota, @pImporteCuota, " & vbCrLf & _
                     "" & "GETDATE())"
                    cmd.CommandText = sql
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@pCuota", detcobranza.Rows(i).Item("cuota"))
                    cmd.Parameters.AddWithValue("@pImporteCuota", importecuota)
                    cmd.Parameters.AddWithValue("@pVencimiento", detcobranza.Rows(i).Item("vencimiento"))
                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()



                Next

            End If

            ' A positive quote code is stamped with the new sale code; the parameter list is
            ' already empty, so this statement carries only concatenated values.
            If codpresupuesto > 0 Then

                sql = ""
                sql = "UPDATE PRESUPUESTOVENTAS SET CODVENTAS = " & codigo & " " & vbCrLf & _
                  "WHERE CODPRESUPUESTO = " & codpresupuesto & " "
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()

            End If

            ' The cash-register part runs only when payment-form rows exist; without them no
            ' intake, cheque, card or credit-note row is written, even if those tables have rows.
            If dtFormaCobro.Rows.Count > 0 Then

                vuelto = vuelto.Replace(".", "")
                vuelto = vuelto.Replace(",", ".")

                sql = ""
                ' CODINGRESO is allocated like CODVENTA, as MAX+1 under range locks, and the same
                ' batch links it to the sale in CAJAFACTURASCOBRADAS before returning it.
                sql = "DECLARE @CODIGO NUMERIC(18) " & vbCrLf & _
                "SET @CODIGO = (SELECT ISNULL(MAX(CODINGRESO),0) + 1 FROM CAJAINGRESOS WITH (UPDLOCK, HOLDLOCK))" & vbCrLf & vbCrLf & _
                "INSERT INTO CAJAINGRESOS(CODINGRESO, TIPOINGRESO, CODUSUARIO, CODEMPRESA, " & vbCrLf & _
                "NUMCAJA, CODMONEDA, COTIZACION1, COTIZACION2, VUELTO, FECINGRESO, FECGRA, OBSERVACION) " & vbCrLf & _
                "VALUES(@CODIGO, 0, " & codUsuario & ", " & codEmpresa & ", " & vbCrLf & _
                "" & numCaja & ", " & codMoneda & ", @pCotizacion1, @pCotizacion2, @pVuelto, " & vbCrLf & _
                "@pFechaVenta, GETDATE(), '') " & vbCrLf & vbCrLf & _
                "INSERT INTO CAJAFACTURASCOBRADAS(CODINGRESO, CODVENTA) " & vbCrLf & _
                "VALUES(@CODIGO, " & codigo & ") " & vbCrLf & _
                "SELECT @CODIGO AS CODIGO "

                cmd.CommandText = sql
                cmd.Parameters.AddWithValue("@pCotizacion1", cotizacion1)
                cmd.Parameters.AddWithValue("@pCotizacion2", cotizacion2)
                cmd.Parameters.AddWithValue("@pVuelto", vuelto)
                cmd.Parameters.AddWithValue("@pFechaVenta", fechaVenta)
                dr = cmd.ExecuteReader
                ' Clearing parameters right after ExecuteReader does not affect the open reader,
                ' because the values have already been sent.
                cmd.Parameters.Clear()

                If dr.HasRows Then
                    dr.Read()
                    ' codigoFormaCobro stays 0 if no row came back, and every payment detail row
                    ' below would then carry 0 as CODINGRESO.
                    codigoFormaCobro = dr.Item("CODIGO")
                    dr.Close()
                End If
                Dim cot1 As String
                Dim cot2 As String
                Dim importe As String
                Dim filaCobro As DataRow
                sql = ""

                ' Each payment row is stored under the shared intake code with its own Linea as
                ' CODFORMACOBRO, so Linea values must be unique within dtFormaCobro.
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
                    "VALUES(@pLinea, " & _
                   "" & codigoFormaCobro & ", " & _
                     "@pCodForCobro, " & vbCrLf & _
                    "@pCodMoneda, " & _
                    "@pCot1, @pCot2, " & vbCrLf & _
                    "@pImporte)"

                    cmd.CommandText = sql
                    cmd.Parameters.AddWithValue("@pLinea", dtFormaCobro.Rows(i).Item("Linea"))
                    cmd.Parameters.AddWithValue("@pCodForCobro", dtFormaCobro.Rows(i).Item("CodForCobro"))
                    cmd.Parameters.AddWithValue("@pCodMoneda", dtFormaCobro.Rows(i).Item("CodMoneda"))
                    cmd.Parameters.AddWithValue("@pCot1", cot1)
                    cmd.Parameters.AddWithValue("@pCot2", cot2)
                    cmd.Parameters.AddWithValue("@pImporte", importe)
                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()


                Next


                sql = ""
                ' Cheques, cards and credit notes are details of a payment form: each carries the
                ' Linea of its dtFormaCobro row and takes its rates, amount and currency from that
                ' row, not from its own table.
                For i = 0 To dtCheque.Rows.Count - 1

                    linea = dtCheque.Rows(i).Item("Linea")
                    ' Rows.Find needs a primary key on dtFormaCobro, or it throws
                    ' MissingPrimaryKeyException; an unmatched Linea returns Nothing, so the next
                    ' line throws NullReferenceException.
                    filaCobro = dtFormaCobro.Rows.Find(linea)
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
                    "VALUES(" & linea & ", " & codigoFormaCobro & ", " & _
                    "@pCodBanco, @pNumCheque, " & vbCrLf & _
                    "@pCodMoneda, " & codSucursal & ", " & _
                    "@pCodEstado, " & _
                    "" & codUsuario & ", " & _
                    "" & codEmpresa & ", " & vbCrLf & _
                    "@pVencimiento, " & _
                     "@pImporte, " & _
                     "@pCot1, " & _
                    "@pCot2, " & _
                    "GETDATE(), " & _
                    "@pLibrador)"

                    cmd.CommandText = sql
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@pNumCheque", dtCheque.Rows(i).Item("Numero"))
                    cmd.Parameters.AddWithValue("@pVencimiento", dtCheque.Rows(i).Item("Vencimiento"))
                    cmd.Parameters.AddWithValue("@pLibrador", dtCheque.Rows(i).Item("Librador"))
                    cmd.Parameters.AddWithValue("@pCodBanco", dtCheque.Rows(i).Item("CodBanco"))
                    cmd.Parameters.AddWithValue("@pCodMoneda", filaCobro.Item("CodMoneda"))
                    cmd.Parameters.AddWithValue("@pCodEstado", dtCheque.Rows(i).Item("CodEstado"))
                    cmd.Parameters.AddWithValue("@pImporte", importe)
                    cmd.Parameters.AddWithValue("@pCot1", cot1)
                    cmd.Parameters.AddWithValue("@pCot2", cot2)
                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()
                Next
                sql = ""
                ' Card rows follow the cheque pattern; ESTADO is written as 0 for every card.
                For i = 0 To dtTarjeta.Rows.Count - 1

                    linea = dtTarjeta.Rows(i).Item("Linea")
                    filaCobro = dtFormaCobro.Rows.Find(linea)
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
                    "VALUES(" & linea & ", " & codigoFormaCobro & ", " & _
                    "@pCodTarjeta, " & vbCrLf & _
                    "@pNumTarjeta, " & _
                    "@pImporte, " & _
                    "0, @pCodMoneda, " & vbCrLf & _
                    "@pCot1, " & _
                    "@pCot2)"
                    cmd.CommandText = sql
                    cmd.Parameters.AddWithValue("@pCodTarjeta", dtTarjeta.Rows(i).Item("CodTarjeta"))
                    ' Prefixing "" turns a DBNull card number into an empty string instead of
                    ' binding DBNull.
                    cmd.Parameters.AddWithValue("@pNumTarjeta", "" & dtTarjeta.Rows(i).Item("Numero"))
                    cmd.Parameters.AddWithValue("@pImporte", importe)
                    cmd.Parameters.AddWithValue("@pCodMoneda", filaCobro.Item("CodMoneda"))
                    cmd.Parameters.AddWithValue("@pCot1", cot1)
                    cmd.Parameters.AddWithValue("@pCot2", cot2)
                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()
                Next


                Dim codigoComprobante As Long
                codigoComprobante = sentFuncion.Validar_Tabla("CODCOMPROBANTE", "TIPOCOMPROBANTE", "NCREDITO", 1, codEmpresa)

                sql = ""

                ' Credit notes follow the same pattern, except that CODFORCOBRO is copied from the
                ' matched payment row and ESTADO is written as 0.
                For i = 0 To dtNotaCredito.Rows.Count - 1

                    linea = dtNotaCredito.Rows(i).Item("Linea")
                    filaCobro = dtFormaCobro.Rows.Find(linea)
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
                    "VALUES(" & linea & ", " & codigoFormaCobro & ", " & _
                   "@pCodForCobro, " & vbCrLf & _
                    "@pNumNotaCredito, " & _
                    "@pImporte, " & _
                    "0, @pCodMoneda, " & vbCrLf & _
                    "@pCot1, " & _
                    "@pCot2)"
                    cmd.CommandText = sql
                    cmd.Parameters.AddWithValue("@pCodForCobro", filaCobro.Item("CodForCobro"))
                    cmd.Parameters.AddWithValue("@pNumNotaCredito", "" & dtNotaCredito.Rows(i).Item("Numero"))
                    cmd.Parameters.AddWithValue("@pImporte", importe)
                    cmd.Parameters.AddWithValue("@pCodMoneda", filaCobro.Item("CodMoneda"))
                    cmd.Parameters.AddWithValue("@pCot1", cot1)
                    cmd.Parameters.AddWithValue("@pCot2", cot2)
                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()
                Next

            End If
            ' The audit call receives cmd, which is still bound to cnn and t, plus the voucher
            ' number from the header batch. importecuota holds only the last installment amount,
            ' or Nothing when no installment was written.
            auditoria.InsertarMovimiento("Ventas", sentFuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codSucursal, codEmpresa), _
              sentFuncion.Descripcion_Tabla("DESCOMPROBANTE", "TIPOCOMPROBANTE", "CODCOMPROBANTE", codComprobante, codEmpresa) & "  ", numero, _
              sentFuncion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", codMoneda, codEmpresa), cotizacion1, cotizacion2, fechaVenta, Now.ToShortDateString, _
              "CLIENTE : " & sentFuncion.Descripcion_Tabla("RTRIM(NOMBRE)", "CLIENTES", "CODCLIENTE", codCliente, codEmpresa), importecuota, detalles.Rows.Count, 1, _
               0, 0, _
                codUsuario, codEmpresa, cmd)


            ' Commit is reached only when every step succeeded, and the code returned is the one
            ' the header batch produced.
            t.Commit()
            Return codigo
' sigo is reached only by the shortage jump. Control then leaves the Try through Finally and the
' function ends without a Return, so callers receive 0 and Commit has not run.
sigo:
        Catch ex As SqlClient.SqlException
            ' The SQL error is shown to the user before the rollback is attempted.
            MsgBox("Error" & vbNewLine & ex.Message)
            Try
                ' Rolling back by the transaction's own name undoes every statement run since
                ' BeginTransaction.
                t.Rollback("Comprobanteventas")
            Catch ex1 As SqlClient.SqlException
                ' If the rollback itself fails, its message is shown only while the transaction
                ' still has a connection; the result is 0 in every branch.
                If t.Connection IsNot Nothing Then
                    MsgBox("Error" & vbNewLine & ex1.Message)
                    Return 0
                End If
            End Try
            Return 0
        Finally
            ' This runs on every exit, including the return of codigo and the jump to sigo, and
            ' hands the connection to ser.Cerrar.
            ser.Cerrar(cnn)
        End Try
    End Function

#End Region

End Class
