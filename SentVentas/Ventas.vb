' Records a sale against SQL Server inside one named transaction on one connection. A batch
' inserts the VENTAS header with a freshly numbered receipt. Then come one VENTASDETALLE row per
' detail line, a stock adjustment in PRODUCTOSUCURSAL per line, optional FACTURACOBRAR
' installments, an optional link from a quote and an audit entry. One SqlCommand carries every
' statement, and its parameters are cleared between steps because several statements reuse names
' such as @P_CODPRODUCTO. The new CODVENTA is returned on success; a SqlException or a line short
' of stock gives 0.
Imports System.Data.SqlClient
Imports BD.ABD
Imports Funcion.Funcion
Imports Funcion.Cadenas
Imports SentRangoComprobanteDetalle.SentRangoComprobanteDetalle
Imports SentAuditoria.Auditoria

Partial Public Class Ventas

    ''' <summary>
    ''' The method below declares its own local cmd and myTrans, which hide the fields of those
    ''' names; of these fields it uses sql for the statement text, dr for reading results and cnn
    ''' for the connection.
    ''' </summary>
    Private sql As String
    Private cmd As SqlCommand
    Private dr As SqlDataReader
    Private da As SqlDataAdapter
    Private cnn As SqlConnection
    Private cnn2 As SqlConnection

    Public mIVA As DataTable
    Private dtCodigo As DataTable
    Private dtDescripcion As DataTable
    Private dtDetalle As DataTable
    Private dtProducto As DataTable
    Private dtPrioridad As DataTable
    Private dtPrecio As New DataTable
    Private dtFormaCobro As DataTable
    Private dtCheque As DataTable
    Private dtTarjeta As DataTable
    Private dtNotaCredito As DataTable
    Private dtPresupuestoVenta As DataTable
    Private dtEnvase As DataTable
    Private dt As DataTable
    Dim sqlc As SqlConnection
    Private codA As Long
    Private costo_promedio As Decimal


    Private ds As DataSet
    Private myTrans As SqlTransaction

    Private strFecha As String
    Private fecha, fechaGrabacion As Date

    ''' <summary>
    ''' Sends the marker string "NULL", or Nothing, as DBNull.Value so the column gets SQL NULL; any
    ''' other string, including "0" or an empty one, is passed through as text.
    ''' </summary>
    Private Shared Function ValorONulo(ByVal valor As String) As Object
        If valor Is Nothing OrElse valor = "NULL" Then
            Return DBNull.Value
        End If
        Return valor
    End Function

    ''' <summary>
    ''' The detalles rows must have the columns cantidad, precioventabruto, precioventaneto,
    ''' precioventalista, costopromedio, ultimocosto, poriva, pordesc, porcencomi, Codproducto,
    ''' codmoneda, LINEAPEDIDO, CODIGO and DESCRIPCION; detcobranza needs importe, cuota and
    ''' vencimiento when installments are written.
    ''' </summary>
    Function insertar_ANTES(ByVal codMoneda As Long, ByVal codUsuario As Long, ByVal codEmpresa As Long, _
                      ByVal codSucursal As Integer, ByVal codCliente As Long, ByVal codComprobante As Integer, _
                      ByVal numVenta As String, ByVal fechaVenta As Date, ByVal cotizacion1 As String, ByVal cotizacion2 As String, _
                      ByVal total_exenta As String, _
                      ByVal total_gravada As String, ByVal total_iva As String, ByVal total_descuento As String, _
                      ByVal porcendescuento As String, _
                      ByVal codvendedor As Integer, ByVal estado As Integer, ByVal tipoVenta As String, ByVal detalles As DataTable, _
                      ByVal detcobranza As DataTable, ByVal modalidad As String, ByVal codigo_ip As String, ByVal tipoprecio As Integer, _
                      ByVal direnvio As String, ByVal codigo_ip2 As String, ByVal codCompro As Integer, ByVal comisionprofesional As String, ByVal codClienteprofesional As String, ByVal codruta As Long, _
                      ByVal codcondicion As Long, ByVal codlista As Long, ByVal codchofer As Long, ByVal numSucursal As String, ByVal promedioComision As String, _
                      ByVal numSucursalPertenece As String, ByVal NroTimbrado As String, _
                        ByVal Optional codPedido As String = "0", Optional ByVal codpresupuesto As Long = 0, _
                        Optional ByVal entregado As Long = 0, Optional ByVal cuotas As String = "0") As Long
        ' The default "0" means no order; turning it into "NULL" makes ValorONulo send DBNull for
        ' CODPEDIDO.
        If codPedido = "0" Then
            codPedido = "NULL"
        End If

        Dim cmd As New SqlCommand
        Dim codVentas As Long
        Dim numVentas As String
        Dim importeCuota As String
        ser = New BD.ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        costo_promedio = 0
        ' codClienteprofesional is a string compared with the number 0, so Visual Basic converts
        ' it to a number first; "0" becomes "NULL" and reaches the table as NULL, and text that is
        ' not numeric throws here, before the Try.
        If codClienteprofesional = 0 Then
            codClienteprofesional = "NULL"
        End If
        ' Now is turned into text and parsed back with formato; strFecha keeps the result as text.
        fechaGrabacion = Date.Parse(Now, formato)
        strFecha = fechaGrabacion
        ' The transaction is named "Comprobanteventas" so the rollback in the Catch can name it.
        ' The UPDLOCK, HOLDLOCK hint in the batch keeps the locks taken on VENTAS until this
        ' transaction commits or rolls back, even though the isolation level is ReadCommitted.
        Dim myTrans As SqlTransaction = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "Comprobanteventas")
        cmd.Connection = cnn
        cmd.Transaction = myTrans

        ' Turns "1.234,56" into "1234.56": dots, the thousands separators, are removed first, then
        ' the comma becomes the decimal point. Swapping the two steps would strip the decimal
        ' point as well.
        promedioComision = promedioComision.Replace(".", "")
        promedioComision = promedioComision.Replace(",", ".")
        Try
            sql = ""
            ' Builds the receipt number as branch + stamp + order number padded to six digits. For
            ' example "001", "002" and order 42 give "001002000042". Starting from DETPC.ULTIMO +
            ' 1, the loop raises the order number until no sale of this branch and receipt type
            ' uses it. ULTIMO is then set to the order number actually used, so the next sale goes
            ' on from there. With no DETPC row the order number starts at 1 and the row is created.
            ' The DETPC lookup uses codCompro, while the duplicate check and the insert use
            ' codComprobante.
            sql = "DECLARE @EXISTE NUMERIC(18), " & vbNewLine & vbNewLine & _
                  "@CODVENTA NUMERIC(9), " & vbNewLine & _
                  "@CONDICION INTEGER, " & vbNewLine & vbNewLine & _
                  "@NUMEROCOMPROBANTE VARCHAR(20), " & vbNewLine & vbNewLine & _
                  "@NUMEROCOMPROBANTE1 AS VARCHAR(20), " & vbNewLine & vbNewLine & _
                  "@NUMORDEN NUMERIC(18), " & vbNewLine & vbNewLine & _
                  "@NUMSUCURSAL AS CHAR(3), " & vbNewLine & vbNewLine & _
                  "@NROTIMBRADO AS CHAR(3) " & vbNewLine & vbNewLine & _
                  "SET @NUMSUCURSAL = @P_NUMSUCURSAL " & vbNewLine & vbNewLine & _
                  "SET @CODVENTA = (SELECT ISNULL(MAX(CODVENTA),0)+1 FROM VENTAS WITH (UPDLOCK, HOLDLOCK)) " & vbNewLine & _
                  "SET @CONDICION = 10 " & vbNewLine & vbNewLine & _
                  "SET @NROTIMBRADO = @P_NROTIMBRADO " & vbNewLine & _
                  vbNewLine & "SET @NUMORDEN = ISNULL((SELECT D.ULTIMO + 1 AS ULTIMO FROM DETPC D " & vbNewLine & vbNewLine & _
                  "WHERE D.CODEMPRESA = " & codEmpresa & " " & vbNewLine & vbNewLine & _
                  "AND D.CODSUCURSAL = " & codSucursal & " " & vbNewLine & vbNewLine & _
                  "AND D.IP = @P_IP " & vbNewLine & vbNewLine & _
                  "AND D.CODCOMPROBANTE = " & codCompro & "), 1) " & vbNewLine & vbNewLine & _
                  "WHILE @CONDICION = 10 " & vbNewLine & vbNewLine & _
                  "	BEGIN " & vbNewLine & vbNewLine & _
                  "       SET @NUMEROCOMPROBANTE1 = @NUMSUCURSAL + @NROTIMBRADO + REPLICATE('0', 6 - LEN(@NUMORDEN)) + RTRIM(@NUMORDEN) " & vbNewLine & vbNewLine & _
                  "		SELECT @EXISTE=ISNULL(MAX(CODVENTA),0) FROM VENTAS " & vbNewLine & vbNewLine & _
                  "       WHERE NUMVENTA = @NUMEROCOMPROBANTE1  " & vbNewLine & vbNewLine & _
                  "       AND CODSUCURSAL = " & codSucursal & " " & vbNewLine & vbNewLine & _
                  "       AND CODCOMPROBANTE = " & codComprobante & " " & vbNewLine & vbNewLine & _
                  "		IF @EXISTE = 0 " & vbNewLine & vbNewLine & _
                  "			BEGIN " & vbNewLine & vbNewLine & _
                  "				SET @NUMEROCOMPROBANTE = @NUMEROCOMPROBANTE1 " & vbNewLine & vbNewLine & _
                  "				SET @CONDICION = 20 " & vbNewLine & vbNewLine & _
                  "			END " & vbNewLine & vbNewLine & _
                  "		ELSE " & vbNewLine & vbNewLine & _
                  "			BEGIN " & vbNewLine & vbNewLine & _
                  "				SET @NUMORDEN = @NUMORDEN + 1 " & vbNewLine & vbNewLine & _
                  "			END " & vbNewLine & vbNewLine & _
                  "	END " & vbNewLine & vbNewLine & _
                  "INSERT INTO VENTAS(CODVENTA, CODMONEDA, CODUSUARIO, CODEMPRESA, CODSUCURSAL, " & vbNewLine & _
                  "CODCLIENTE, CODCOMPROBANTE, NUMVENTA, NUMVENTATIMBRADO, FECHAVENTA, PORCENTAJEDESCUENTO, CODVENDEDOR, TIPOVENTA, " & vbNewLine & _
                  "COTIZACION1, COTIZACION2, MODALIDADPAGO, " & vbNewLine & _
                  "TOTALEXENTA, TOTALGRAVADA, TOTALIVA, TOTALDESCUENTO, ESTADO, FECGRA, TIPOPRECIO, DIRENVIO, " & vbNewLine & _
                  "COMISIONPROFESIONAL, CODCLIENTEPROFESIONAL, CODRUTA, CODCONDICION, CODLISTA, CODCHOFER, PROMEDIOCOMISION, CODPEDIDO, ENTREGADO, CUOTAS) " & vbNewLine & _
                  " VALUES (@CODVENTA, " & codMoneda & ", " & codUsuario & ", " & vbNewLine & _
                  "" & codEmpresa & ", " & codSucursal & ", " & codCliente & ", " & vbNewLine & _
                  "" & codComprobante & ", @NUMEROCOMPROBANTE1, @NUMORDEN, @P_FECHAVENTA, " & vbNewLine & _
                  "@P_PORCENDESCUENTO, " & codvendedor & ", @P_TIPOVENTA, " & vbNewLine & _
                  "@P_COTIZACION1, @P_COTIZACION2, @P_MODALIDAD, " & vbNewLine & _
                  "@P_TOTALEXENTA, @P_TOTALGRAVADA, " & vbNewLine & _
                  "@P_TOTALIVA, " & vbNewLine & _
                  "@P_TOTALDESCUENTO, " & estado & ", GETDATE(), " & vbNewLine & _
                  "" & tipoprecio & ", @P_DIRENVIO, @P_COMISIONPROFESIONAL, @P_CODCLIENTEPROFESIONAL, " & _
                  "" & codruta & ", " & codcondicion & ", " & codlista & ", " & codchofer & ", @P_PROMEDIOCOMISION, @P_CODPEDIDO, " & entregado & ", @P_CUOTAS) " & vbNewLine & _
                  "UPDATE DETPC SET ULTIMO =  @NUMORDEN " & vbNewLine & _
                  "WHERE IP = @P_IP AND CODEMPRESA = " & codEmpresa & " " & vbNewLine & _
                  "AND CODSUCURSAL = " & codSucursal & " AND CODCOMPROBANTE = " & codCompro & " " & vbNewLine & _
                  "IF @@ROWCOUNT = 0 INSERT INTO DETPC(IP, CODEMPRESA, CODSUCURSAL, CODCOMPROBANTE, ULTIMO) VALUES (@P_IP, " & codEmpresa & ", " & codSucursal & ", " & codCompro & ", @NUMORDEN) " & vbNewLine & _
                  "SELECT @CODVENTA AS CODIGO, @NUMEROCOMPROBANTE AS NUMERO "
            ' The batch takes the new CODVENTA as the current maximum plus 1 and stores the bare
            ' order number in NUMVENTATIMBRADO. It ends with one SELECT, the only statement that
            ' returns a result set, so the reader's first row holds the code and the full receipt
            ' number.
            cmd.CommandText = sql
            ' If(x, "") sends an empty string rather than NULL when an argument is Nothing, so a
            ' missing IP still matches, or creates, the DETPC row whose IP is empty.
            cmd.Parameters.AddWithValue("@P_NUMSUCURSAL", If(numSucursalPertenece, ""))
            cmd.Parameters.AddWithValue("@P_NROTIMBRADO", If(NroTimbrado, ""))
            cmd.Parameters.AddWithValue("@P_IP", If(codigo_ip, ""))
            cmd.Parameters.AddWithValue("@P_MODALIDAD", If(modalidad, ""))
            cmd.Parameters.AddWithValue("@P_DIRENVIO", If(direnvio, ""))
            ' These amounts and rates go out as the strings the caller passed, without the
            ' dot/comma conversion, and SQL Server converts them to the column types.
            cmd.Parameters.AddWithValue("@P_PORCENDESCUENTO", porcendescuento)
            cmd.Parameters.AddWithValue("@P_TIPOVENTA", tipoVenta)
            cmd.Parameters.AddWithValue("@P_COTIZACION1", cotizacion1)
            cmd.Parameters.AddWithValue("@P_COTIZACION2", cotizacion2)
            cmd.Parameters.AddWithValue("@P_TOTALEXENTA", total_exenta)
            cmd.Parameters.AddWithValue("@P_TOTALGRAVADA", total_gravada)
            cmd.Parameters.AddWithValue("@P_TOTALIVA", total_iva)
            cmd.Parameters.AddWithValue("@P_TOTALDESCUENTO", total_descuento)
            cmd.Parameters.AddWithValue("@P_COMISIONPROFESIONAL", comisionprofesional)
            cmd.Parameters.AddWithValue("@P_CODCLIENTEPROFESIONAL", ValorONulo(codClienteprofesional))
            cmd.Parameters.AddWithValue("@P_PROMEDIOCOMISION", promedioComision)
            cmd.Parameters.AddWithValue("@P_CODPEDIDO", ValorONulo(codPedido))
            cmd.Parameters.AddWithValue("@P_CUOTAS", cuotas)
            cmd.Parameters.AddWithValue("@P_FECHAVENTA", fechaVenta)
            ' numVentas is read here only to be handed to the audit entry near the end.
            dr = cmd.ExecuteReader
            If dr.HasRows Then
                dr.Read()
                codVentas = dr("CODIGO")
                numVentas = dr("NUMERO")
                dr.Close()
            End If
            cmd.Parameters.Clear()

            Dim i As Integer
            Dim precio As String
            Dim precioneto As String
            Dim listap As String
            Dim costop As String
            Dim ultimocosto As String
            Dim cantidad As String
            Dim iva As String
            Dim descuento As String
            Dim pcomi As String
            ' Every numeric column of a line goes through the same dot/comma conversion as
            ' promedioComision and is sent as text; for example cantidad "2,5" becomes "2.5".
            For i = 0 To detalles.Rows.Count - 1
                cantidad = detalles.Rows(i)("cantidad")
                cantidad = cantidad.Replace(".", "")
                cantidad = cantidad.Replace(",", ".")

                precio = detalles.Rows(i)("precioventabruto")
                precio = precio.Replace(".", "")
                precio = precio.Replace(",", ".")

                precioneto = detalles.Rows(i)("precioventaneto")
                precioneto = precioneto.Replace(".", "")
                precioneto = precioneto.Replace(",", ".")

                listap = detalles.Rows(i)("precioventalista")
                listap = listap.Replace(".", "")
                listap = listap.Replace(",", ".")

                costop = detalles.Rows(i)("costopromedio")
                costop = costop.Replace(".", "")
                costop = costop.Replace(",", ".")

                ultimocosto = detalles.Rows(i)("ultimocosto")
                ultimocosto = ultimocosto.Replace(".", "")
                ultimocosto = ultimocosto.Replace(",", ".")

                iva = detalles.Rows(i)("poriva")
                iva = iva.Replace(".", "")
                iva = iva.Replace(",", ".")

                descuento = detalles.Rows(i)("pordesc")
                descuento = descuento.Replace(".", "")
                descuento = descuento.Replace(",", ".")

                pcomi = detalles.Rows(i)("porcencomi")
                pcomi = pcomi.Replace(".", "")
                pcomi = pcomi.Replace(",", ".")

                sql = ""
                ' LINEANUMERO is written as the text "i + 1", so SQL Server computes it: the row
                ' at i = 0 gets 1, the next gets 2. LINEAPEDIDO is copied from the row unchanged.
                sql = "INSERT INTO VENTASDETALLE(CODPRODUCTO, CODVENTA, CODMONEDA, CANTIDADVENTA, " & vbNewLine & _
                      "PRECIOVENTABRUTO, PRECIOVENTANETO, PRECIOVENTALISTA, COSTOPROMEDIO, " & vbNewLine & _
                      "COSTOULTIMO, IVA, [DESC], PORCENCOMI, LINEANUMERO, LINEAPEDIDO) " & vbNewLine & _
                      "VALUES (@P_CODPRODUCTO, " & _
                      "" & codVentas & ", " & vbNewLine & _
                      "@P_CODMONEDA, " & vbNewLine & _
                      "@P_CANTIDAD, " & vbNewLine & _
                      "@P_PRECIO, " & vbNewLine & _
                      "@P_PRECIONETO, " & vbNewLine & _
                      "@P_LISTAP, " & vbNewLine & _
                      "@P_COSTOP, " & vbNewLine & _
                      "@P_ULTIMOCOSTO, " & vbNewLine & _
                      "@P_IVA, " & vbNewLine & _
                      "@P_DESCUENTO, " & vbNewLine & _
                      "@P_PCOMI, " & _
                      "" & i & " + 1, @P_LINEAPEDIDO) "
                cmd.CommandText = sql
                ' Cleared on each pass because the same names are added again for every row, and a
                ' name declared twice in one command makes the statement fail.
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@P_CODPRODUCTO", detalles.Rows(i)("Codproducto"))
                cmd.Parameters.AddWithValue("@P_CODMONEDA", detalles.Rows(i)("codmoneda"))
                cmd.Parameters.AddWithValue("@P_CANTIDAD", cantidad)
                cmd.Parameters.AddWithValue("@P_PRECIO", precio)
                cmd.Parameters.AddWithValue("@P_PRECIONETO", precioneto)
                cmd.Parameters.AddWithValue("@P_LISTAP", listap)
                cmd.Parameters.AddWithValue("@P_COSTOP", costop)
                cmd.Parameters.AddWithValue("@P_ULTIMOCOSTO", ultimocosto)
                cmd.Parameters.AddWithValue("@P_IVA", iva)
                cmd.Parameters.AddWithValue("@P_DESCUENTO", descuento)
                cmd.Parameters.AddWithValue("@P_PCOMI", pcomi)
                cmd.Parameters.AddWithValue("@P_LINEAPEDIDO", detalles.Rows(i)("LINEAPEDIDO"))
                cmd.ExecuteNonQuery()
            Next
            ' Second pass, run only after all detail rows are inserted: it checks and moves stock
            ' line by line, so a shortage in a later line stops the method after earlier lines
            ' were already decremented inside the still-open transaction.
            For i = 0 To detalles.Rows.Count - 1
                sql = ""
                sql = "SELECT ISNULL(CODPRODUCTO,0) AS EXISTE, CANTIDAD AS EXISTENCIA FROM PRODUCTOSUCURSAL WHERE " & vbNewLine & _
                      "CODSUCURSAL = " & codSucursal & " AND CODPRODUCTO = @P_CODPRODUCTO"
                cmd.CommandText = sql
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@P_CODPRODUCTO", detalles.Rows(i)("CODPRODUCTO"))
                dr = cmd.ExecuteReader
                ' existe records whether the branch has a row for the product, and existencia
                ' holds its stock. If no row exists, Read returns False, reading the column throws,
                ' and the empty Catch leaves existe = 0 and existencia = 0.
                Dim existe As Integer = 0
                Dim existencia As Decimal = 0
                Try
                    dr.Read()
                    If (dr("existe") = 0) Then
                        existe = 0
                    Else
                        existe = 1
                        existencia = dr("EXISTENCIA")
                    End If
                Catch
                Finally
                    dr.Close()
                End Try
                Dim cantidadDescontar As Decimal
                ' Compared using the raw cantidad value of the row, converted by Visual Basic's
                ' implicit conversion, not the dot/comma-converted string that the update below
                ' uses.
                cantidadDescontar = detalles.Rows(i)("cantidad")
                ' With existencia = 0 for a missing row, only a quantity of zero or less gets past
                ' this check.
                If ((cantidadDescontar > existencia)) Then
                    ' codVentas is local, and Exit Function returns the function's own unassigned
                    ' result, 0. The transaction is neither committed nor rolled back on this
                    ' path; the Finally block still calls ser.Cerrar.
                    codVentas = 0
                    MsgBox("El producto: " + detalles.Rows(i)("CODIGO") + " " + detalles.Rows(i)("DESCRIPCION") + " no tiene suficiente stock!!!...", MsgBoxStyle.Critical, "ADVERTENCIA !!!")
                    Exit Function
                End If
                cantidad = detalles.Rows(i)("cantidad")
                cantidad = cantidad.Replace(".", "")
                cantidad = cantidad.Replace(",", ".")
                If (existe = 0) Then
                    sql = ""
                    ' A missing branch row is created with stock equal to minus the quantity,
                    ' STOCKINICIAL 0 and ULTIMOINVENTARIO set to the sale date.
                    sql = "INSERT INTO PRODUCTOSUCURSAL(CODPRODUCTO, CODSUCURSAL, CANTIDAD, STOCKINICIAL, ULTIMOINVENTARIO, FECGRA) " & vbNewLine & _
                          "VALUES (@P_CODPRODUCTO, " & _
                          "" & codSucursal & ", " & _
                          "@P_CANTIDAD *-1, 0, @P_FECHAVENTA, GETDATE())"
                Else
                    sql = ""
                    ' An existing row is decreased in place, CANTIDAD minus the quantity, rather
                    ' than overwritten with a value computed here.
                    sql = "UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD - @P_CANTIDAD " & vbNewLine & _
                          "WHERE CODSUCURSAL = " & codSucursal & " AND CODPRODUCTO = @P_CODPRODUCTO"
                End If
                cmd.CommandText = sql
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@P_CODPRODUCTO", detalles.Rows(i)("Codproducto"))
                ' Parsed with the invariant culture because the string now uses a dot as the
                ' decimal separator: "1.234,5" becomes "1234.5" and then 1234.5.
                cmd.Parameters.AddWithValue("@P_CANTIDAD", Decimal.Parse(cantidad, Globalization.CultureInfo.InvariantCulture))
                cmd.Parameters.AddWithValue("@P_FECHAVENTA", fechaVenta)
                cmd.ExecuteNonQuery()
            Next

            ' Installments are written only for estado 0 and a modalidad whose Val is 1; Val
            ' returns 0 for text that does not start with a number, so such a modalidad skips this
            ' block.
            If (estado = 0 And Val(modalidad) = 1) Then
                For i = 0 To detcobranza.Rows.Count - 1
                    ' importeCuota keeps the last installment's amount after the loop, or stays
                    ' Nothing when the block is skipped, and that value is what the audit entry
                    ' receives.
                    importeCuota = detcobranza.Rows(i)("importe")
                    importeCuota = importeCuota.Replace(".", "")
                    importeCuota = importeCuota.Replace(",", ".")
                    sql = ""
                    ' IMPORTECUOTA and SALDOCUOTA both get the installment amount, so each
                    ' installment starts with its whole amount outstanding; CODNUMEROCUOTA comes
                    ' from the row's cuota column.
                    sql = "INSERT INTO FACTURACOBRAR(CODVENTA, CODNUMEROCUOTA, CODUSUARIO, CODEMPRESA, " & vbNewLine & _
                        "FECHAVCTO, IMPORTECUOTA, SALDOCUOTA, FECGRA) " & vbNewLine & _
                        "VALUES (" & codVentas & ", @P_CUOTA, " & codUsuario & ", " & vbNewLine & _
                        "" & codEmpresa & ", @P_VENCIMIENTO, " & vbNewLine & _
                        "@P_IMPORTECUOTA, @P_IMPORTECUOTA, " & vbNewLine & "GETDATE())"
                    cmd.CommandText = sql
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@P_CUOTA", detcobranza.Rows(i)("cuota"))
                    ' vencimiento is sent as text through CStr, so SQL Server converts it into the
                    ' date column according to the session's date settings.
                    cmd.Parameters.AddWithValue("@P_VENCIMIENTO", CStr(detcobranza.Rows(i)("vencimiento")))
                    cmd.Parameters.AddWithValue("@P_IMPORTECUOTA", importeCuota)
                    cmd.ExecuteNonQuery()
                Next
            End If
            ' A positive codpresupuesto stores the new CODVENTA in that quote. The command still
            ' holds the parameters of the last loop; this statement uses none of them, and they
            ' are cleared right after.
            If codpresupuesto > 0 Then
                sql = ""
                sql = "UPDATE PRESUPUESTOVENTAS SET CODVENTAS = " & codVentas & " " & vbNewLine & _
                      "WHERE CODPRESUPUESTO = " & codpresupuesto & " "
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            End If
            cmd.Parameters.Clear()

            ' The audit call receives cmd, which carries the open connection and transaction, so
            ' its work can run in them before the commit. It also gets the receipt number, the
            ' count of detail lines and importeCuota.
            auditoria.InsertarMovimiento("Ventas", sentFuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codSucursal, codEmpresa), sentFuncion.Descripcion_Tabla("DESCOMPROBANTE", "TIPOCOMPROBANTE", "CODCOMPROBANTE", codComprobante, codEmpresa) & "  ", numVentas, sentFuncion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", codMoneda, codEmpresa), cotizacion1, cotizacion2, fechaVenta, Now.ToShortDateString, "CLIENTE : " & sentFuncion.Descripcion_Tabla("RTRIM(NOMBRE)", "CLIENTES", "CODCLIENTE", codCliente, codEmpresa), importeCuota, detalles.Rows.Count, 1, 0, 0, codUsuario, codEmpresa, cmd)

            ' Reached only after every insert, update and the audit call have succeeded; a
            ' SqlException from any of them goes to the Catch before this line.
            myTrans.Commit()
            Return codVentas
        Catch ex As SqlException
            MsgBox("Error" & vbNewLine & ex.Message)
            Try
                myTrans.Rollback("Comprobanteventas")
            Catch ex2 As SqlException
                If myTrans.Connection Is Nothing Then

                Else
                    MsgBox("Error" & vbNewLine & ex2.Message)
                    Return 0
                End If
            End Try
            Return 0
        Finally
            ' Runs on every exit, including the stock-shortage Exit Function and the Return inside
            ' the Try.
            ser.Cerrar(cnn)
        End Try
    End Function

End Class
