' Rewrites a stored sale, records the guarantees of a delivered sale and lists sale codes, all
' through SQL Server commands on a connection from ser. Modificar runs in one named transaction:
' it saves the old detail lines, returns their quantities to branch stock, deletes them, rewrites
' the VENTAS header, inserts the new lines, takes their quantities out of stock and, when estado
' is 0, rebuilds the installments in FACTURACOBRAR. GenerarGarantia sets ENTREGADO on the sale and
' replaces its VENTASGARANTIA rows, and DsRecorrerCodigoEntregado filters on that same flag. cnn,
' sql, dr, da, ds and fechaGrabacion are members of Ventas rather than locals, so every call
' overwrites them and calls on one instance must not overlap.
Imports System.Data
Imports System.Data.SqlClient
Imports System.DateTime
Imports Funcion.Cadenas
Imports Funcion.FormatNumero
Imports System.Globalization
Imports SentComisionProfesional
Imports SentClienteProfesional
Imports SentConcepto
Imports System.Math
Partial Public Class Ventas

#Region "Atributos"
#End Region


#Region "Funciones y Procedimientos"
    ''' <summary>
    ''' Returns True only when every step committed. Any exception rolls the whole edit back and
    ''' yields False without rethrowing, so the caller learns of a failure only through the result.
    ''' The line values, installment amounts and promedioComision arrive with dots for thousands and
    ''' a comma for decimals, and are turned into dot-decimal text before they reach SQL.
    ''' </summary>
    Public Function Modificar(ByVal cod_venta As Long, ByVal codMoneda As Long, ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal codSucursal As Integer, ByVal codCliente As Long, ByVal codComprobante As Integer, ByVal numVenta As String, ByVal fechaVenta As Date, ByVal cotizacion1 As String, ByVal cotizacion2 As String, ByVal total_exenta As String, ByVal total_gravada As String, ByVal total_iva As String, ByVal total_descuento As String, ByVal porcendescuento As String, ByVal codvendedor As Integer, ByVal estado As Integer, ByVal tipoVenta As String, ByVal detalles As DataTable, ByVal detcobranza As DataTable, ByVal modalidad As String, ByVal codigo_ip As String, ByVal tipoprecio As Integer, ByVal direnvio As String, ByVal codigo_ip2 As String, ByVal codCompro As Integer, ByVal comisionprofesional As String, ByVal codClienteprofesional As String, ByVal codruta As Long, ByVal codcondicion As Long, ByVal codlista As Long, ByVal codchofer As Long, ByVal numSucursal As Integer, ByVal promedioComision As String, ByVal numSucursalPertenece As String, Optional ByVal codpresupuesto As Long = 0) As Boolean
        cnn = New SqlConnection
        cnn = ser.Abrir()
        Dim cmd As SqlCommand = cnn.CreateCommand
        ' The transaction is named so that the Rollback in the Catch can name it. Every command
        ' below runs through cmd, which carries it, so stock, header, lines and installments
        ' commit or roll back together.
        Dim tr As SqlTransaction = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "Comprobanteventas")
        cmd.Connection = cnn
        cmd.Transaction = tr
        ' Takes the current time as a Date through the culture in formato. fechaGrabacion is the
        ' time this call writes to FECGRA (the sale and new stock rows); strFecha keeps it as
        ' text.
        fechaGrabacion = Date.Parse(CStr(Now), formato)
        strFecha = fechaGrabacion
        Try
            sql = ""
            ' Reads the detail lines as they stand before the edit. They must be captured now
            ' because the DELETE further down removes them, and their quantities are still needed
            ' to give stock back.
            sql = "select * from ventasdetalle where codventa = " & cod_venta & ""
            cmd.CommandText = sql
            dr = cmd.ExecuteReader
            ' dtant holds one row per old line, with Lin numbering them from 1. Cantidad is kept
            ' as text so the stock update below can hand it to Reemplazar in the same way as the
            ' quotations.
            Dim dtant As New DataTable("detanterior")
            Dim lin As New DataColumn("Lin", GetType(Long))
            Dim codprod As New DataColumn("CodProducto", GetType(Long))
            Dim cant As New DataColumn("Cantidad", GetType(String))

            dtant.Columns.Add(lin)
            dtant.Columns.Add(cant)
            dtant.Columns.Add(codprod)
            dtant.Columns.Add("NroRollo")
            Dim fila As DataRow
            Dim i As Integer
            Dim nPos As Integer
            While dr.Read
                ' The row is added first and then filled through Rows(i - 1), which is the row
                ' just added. For example, with two rows already read, i is 3 and the new row sits
                ' at index 2.
                i = dtant.Rows.Count + 1
                fila = dtant.NewRow
                fila("Lin") = i
                dtant.Rows.Add(fila)
                dtant.Rows(i - 1)("Codproducto") = dr.Item("Codproducto")
                dtant.Rows(i - 1)("Cantidad") = dr.Item("Cantidadventa")
                dtant.Rows(i - 1)("NroRollo") = dr.Item("NroRollo")
            End While
            ' The reader must be closed before cmd runs any other statement on this connection,
            ' since a connection allows one open reader unless multiple active result sets are
            ' enabled.
            dr.Close()
            nPos = dtant.Rows.Count - 1
            For i = 0 To nPos
                sql = ""
                ' Adds each old quantity back to its roll in the branch given by codSucursal. This
                ' undoes the stock movement of the lines about to be deleted.
                sql = "UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD + @CANTIDAD " & vbCrLf &
                "WHERE CODSUCURSAL = " & codSucursal & " AND CODPRODUCTO = @CODPRODUCTO AND NROROLLO = @NROROLLO"
                cmd.CommandText = sql
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@CANTIDAD", Reemplazar(dtant.Rows(i)("Cantidad"), ",", "."))
                cmd.Parameters.AddWithValue("@CODPRODUCTO", dtant.Rows(i)("Codproducto"))
                cmd.Parameters.AddWithValue("@NROROLLO", dtant.Rows(i)("NroRollo"))
                cmd.ExecuteNonQuery()
            Next
            cmd.Parameters.Clear()
            sql = ""
            ' The old lines are dropped only after every old quantity is back in stock. The new
            ' lines are then inserted fresh, so line numbers are rebuilt rather than matched.
            sql = "DELETE FROM ventasdetalle WHERE codventa = " & cod_venta & ""
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            ' Turns grouped-decimal text into dot-decimal text: "1.234,5" loses the thousands dot
            ' to give "1234,5", and then the comma becomes a dot, giving "1234.5". A value already
            ' written as "12.5" would become "125", so the input must use the comma form.
            promedioComision = promedioComision.Replace(".", "")
            promedioComision = promedioComision.Replace(",", ".")

            sql = ""
            sql = "UPDATE VENTAS SET CODMONEDA = " & codMoneda & ", CODUSUARIO = " & codUsuario & ", " & vbCrLf &
            "CODSUCURSAL = " & codSucursal & ", CODCLIENTE = " & codCliente & ", " & vbCrLf &
            "CODCOMPROBANTE = " & codComprobante & ", NUMVENTA = @NUMVENTA, " & vbCrLf &
            "PORCENTAJEDESCUENTO = @PORCENTAJEDESCUENTO, " & vbCrLf &
            "FECHAVENTA = @FECHAVENTA, TIPOVENTA = @TIPOVENTA, " & vbCrLf &
            "COTIZACION1 = @COTIZACION1, " & vbCrLf &
            "COTIZACION2 = @COTIZACION2, " & vbCrLf &
            "MODALIDADPAGO = @MODALIDADPAGO, ESTADO = " & estado & ", " & vbCrLf &
            "TOTALEXENTA = @TOTALEXENTA, TOTALGRAVADA = @TOTALGRAVADA, " & vbCrLf &
            "TOTALIVA = @TOTALIVA, CODRUTA = " & codruta & ", " & vbCrLf &
            "TOTALDESCUENTO = @TOTALDESCUENTO, FECGRA = @FECGRA, PROMEDIOCOMISION = @PROMEDIOCOMISION " & vbCrLf &
            "WHERE CODVENTA = " & cod_venta & ""
            cmd.CommandText = sql
            ' If(x, "") sends an empty string when numVenta, tipoVenta or modalidad is Nothing, so
            ' those columns are not set to NULL here.
            cmd.Parameters.AddWithValue("@NUMVENTA", If(numVenta, ""))
            cmd.Parameters.AddWithValue("@FECHAVENTA", fechaVenta)
            cmd.Parameters.AddWithValue("@FECGRA", fechaGrabacion)
            cmd.Parameters.AddWithValue("@TIPOVENTA", If(tipoVenta, ""))
            cmd.Parameters.AddWithValue("@MODALIDADPAGO", If(modalidad, ""))
            cmd.Parameters.AddWithValue("@PORCENTAJEDESCUENTO", porcendescuento)
            cmd.Parameters.AddWithValue("@COTIZACION1", Reemplazar(cotizacion1, ",", "."))
            cmd.Parameters.AddWithValue("@COTIZACION2", Reemplazar(cotizacion2, ",", "."))
            cmd.Parameters.AddWithValue("@TOTALEXENTA", total_exenta)
            cmd.Parameters.AddWithValue("@TOTALGRAVADA", total_gravada)
            cmd.Parameters.AddWithValue("@TOTALIVA", total_iva)
            cmd.Parameters.AddWithValue("@TOTALDESCUENTO", total_descuento)
            cmd.Parameters.AddWithValue("@PROMEDIOCOMISION", promedioComision)
            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()

            nPos = detalles.Rows.Count - 1
            Dim cantidad As String
            Dim precioventabruto As String
            Dim precioventaneto As String
            Dim precioventalista As String
            Dim costopromedio As String
            Dim ultimocosto As String
            Dim iva As String
            Dim [desc] As String
            Dim porcento As String


            For i = 0 To nPos
                ' Each row of detalles must have the columns cantidad, precioventabruto,
                ' precioventaneto, precioventalista, costopromedio, ultimocosto, poriva, pordesc,
                ' porcencomi, Codproducto, codmoneda and NroRollo. Every numeric one goes through
                ' the same dot-then-comma conversion as promedioComision; for example, a cantidad
                ' of "2,5" is stored as "2.5".
                cantidad = detalles.Rows(i).Item("cantidad")
                cantidad = cantidad.Replace(".", "")
                cantidad = cantidad.Replace(",", ".")

                precioventabruto = detalles.Rows(i).Item("precioventabruto")
                precioventabruto = precioventabruto.Replace(".", "")
                precioventabruto = precioventabruto.Replace(",", ".")

                precioventaneto = detalles.Rows(i).Item("precioventaneto")
                precioventaneto = precioventaneto.Replace(".", "")
                precioventaneto = precioventaneto.Replace(",", ".")

                precioventalista = detalles.Rows(i).Item("precioventalista")
                precioventalista = precioventalista.Replace(".", "")
                precioventalista = precioventalista.Replace(",", ".")

                costopromedio = detalles.Rows(i).Item("costopromedio")
                costopromedio = costopromedio.Replace(".", "")
                costopromedio = costopromedio.Replace(",", ".")

                ultimocosto = detalles.Rows(i).Item("ultimocosto")
                ultimocosto = ultimocosto.Replace(".", "")
                ultimocosto = ultimocosto.Replace(",", ".")

                iva = detalles.Rows(i).Item("poriva")
                iva = iva.Replace(".", "")
                iva = iva.Replace(",", ".")

                [desc] = detalles.Rows(i).Item("pordesc")
                [desc] = [desc].Replace(".", "")
                [desc] = [desc].Replace(",", ".")

                porcento = detalles.Rows(i).Item("porcencomi")
                porcento = porcento.Replace(".", "")
                porcento = porcento.Replace(",", ".")

                sql = ""
                ' LINEANUMERO is built inside the SQL text as the loop index plus one, so the
                ' first row of detalles gets "0 + 1", which SQL evaluates to 1, and the lines keep
                ' the order of detalles. CODVENTA is the sale being edited, not a new one.
                sql = "INSERT INTO VENTASDETALLE(CODPRODUCTO, CODVENTA, CODMONEDA, CANTIDADVENTA, " & vbCrLf &
                "PRECIOVENTABRUTO, PRECIOVENTANETO, PRECIOVENTALISTA, COSTOPROMEDIO, " & vbCrLf &
                "COSTOULTIMO, IVA, [DESC], PORCENCOMI, NROROLLO, LINEANUMERO) " & vbCrLf &
                "VALUES (@CODPRODUCTO, " & cod_venta & ", " & vbCrLf &
                "@CODMONEDA, " & vbCrLf &
                "@CANTIDADVENTA, " & vbCrLf &
                "@PRECIOVENTABRUTO, " & vbCrLf &
                "@PRECIOVENTANETO, " & vbCrLf &
                "@PRECIOVENTALISTA, " & vbCrLf &
                "@COSTOPROMEDIO, " & vbCrLf &
                "@COSTOULTIMO, " & vbCrLf &
                "@IVA, " & vbCrLf &
                "@DESC, " & vbCrLf &
                "@PORCENCOMI, @NROROLLO, " & i & " + 1) "
                cmd.CommandText = sql
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@CODPRODUCTO", detalles.Rows(i).Item("Codproducto"))
                cmd.Parameters.AddWithValue("@CODMONEDA", detalles.Rows(i).Item("codmoneda"))
                cmd.Parameters.AddWithValue("@CANTIDADVENTA", cantidad)
                cmd.Parameters.AddWithValue("@PRECIOVENTABRUTO", precioventabruto)
                cmd.Parameters.AddWithValue("@PRECIOVENTANETO", precioventaneto)
                cmd.Parameters.AddWithValue("@PRECIOVENTALISTA", precioventalista)
                cmd.Parameters.AddWithValue("@COSTOPROMEDIO", costopromedio)
                cmd.Parameters.AddWithValue("@COSTOULTIMO", ultimocosto)
                cmd.Parameters.AddWithValue("@IVA", iva)
                cmd.Parameters.AddWithValue("@DESC", [desc])
                cmd.Parameters.AddWithValue("@PORCENCOMI", porcento)
                cmd.Parameters.AddWithValue("@NROROLLO", detalles.Rows(i).Item("NroRollo"))
                cmd.ExecuteNonQuery()
            Next
            cmd.Parameters.Clear()

            ' Stock is taken out whatever the state, as insertar does: the old quantities were
            ' returned above whatever the state, and confirming a pending sale takes no stock.
                nPos = detalles.Rows.Count - 1
                For i = 0 To nPos
                    sql = ""
                    ' isnull(codproducto,0) yields a value only when the roll already has a row in
                    ' this branch. When none exists the query returns no row, Read returns False
                    ' and reading existe throws. The empty Catch then leaves existepr at 0, so the
                    ' roll is inserted instead of updated.
                    sql = "select isnull(codproducto,0) as existe from productosucursal where codsucursal = " & codSucursal & " and codproducto = @CODPRODUCTO And nrorollo = @NROROLLO"
                    cmd.CommandText = sql
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@CODPRODUCTO", detalles.Rows(i).Item("Codproducto"))
                    cmd.Parameters.AddWithValue("@NROROLLO", detalles.Rows(i).Item("nrorollo"))
                    ' @CANTIDAD, @FECHAVENTA and @FECGRA are not used by this SELECT. They are
                    ' added now because the parameters stay on cmd and serve the INSERT or UPDATE
                    ' that runs at the end of this same pass. The quantity is parsed to Decimal
                    ' with the invariant culture, so "1.234,5" becomes 1234.5.
                    cmd.Parameters.AddWithValue("@CANTIDAD", Decimal.Parse(Reemplazar(Reemplazar(detalles.Rows(i).Item("Cantidad"), ".", ""), ",", "."), CultureInfo.InvariantCulture))
                    cmd.Parameters.AddWithValue("@FECHAVENTA", fechaVenta)
                    cmd.Parameters.AddWithValue("@FECGRA", fechaGrabacion)
                    dr = cmd.ExecuteReader
                    Dim existepr As Integer = 0
                    Try
                        dr.Read()
                        If dr("existe") = 0 Then
                            existepr = 0
                        Else
                            existepr = 1
                        End If
                    Catch
                    Finally
                        ' Closing the reader in Finally frees the connection for the write below,
                        ' even when Read found nothing and reading existe threw.
                        dr.Close()
                    End Try

                    If existepr = 0 Then
                        sql = ""
                        ' A roll with no stock row in this branch starts with a negative
                        ' quantity, minus the quantity sold. STOCKINICIAL starts at 0.
                        sql = "INSERT INTO PRODUCTOSUCURSAL(CODPRODUCTO, CODSUCURSAL, NROROLLO, CANTIDAD, STOCKINICIAL, ULTIMOINVENTARIO, FECGRA) " & vbCrLf &
                    "VALUES (@CODPRODUCTO, " & codSucursal & ", @NROROLLO, @CANTIDAD *-1, 0, @FECHAVENTA, @FECGRA)"

                    Else
                        sql = ""
                        ' Subtracts the sold quantity from an existing roll. For example, a roll
                        ' holding 10 with "2,5" sold ends at 7.5.
                        sql = "UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD - @CANTIDAD " & vbCrLf &
                        "WHERE CODSUCURSAL = " & codSucursal & " AND CODPRODUCTO = @CODPRODUCTO AND NROROLLO = @NROROLLO"
                    End If
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()
                Next
                cmd.Parameters.Clear()


            sql = ""
            ' The installments are deleted whatever the state, so for any estado other than 0 the
            ' sale ends with no rows in FACTURACOBRAR.
            sql = "DELETE FROM FACTURACOBRAR WHERE CODVENTA = " & cod_venta & ""
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            ' estado is an Integer compared with the text "0", which Visual Basic converts for the
            ' comparison, so this branch runs only when estado is 0.
            If estado = "0" Then
                nPos = detcobranza.Rows.Count - 1
                For i = 0 To nPos
                    Dim importe As String = detcobranza.Rows(i).Item("importe")
                    importe = importe.Replace(".", "")
                    importe = importe.Replace(",", ".")

                    sql = ""
                    ' Each installment row starts with SALDOCUOTA equal to IMPORTECUOTA, both
                    ' taken from @IMPORTE, so a rebuilt installment shows its full amount unpaid.
                    ' detcobranza must supply cuota, vencimiento and importe, and the due date is
                    ' sent as text for SQL Server to convert.
                    sql = "INSERT INTO FACTURACOBRAR(CODVENTA, CODNUMEROCUOTA, CODUSUARIO, CODEMPRESA, " & vbCrLf &
                    "FECHAVCTO, IMPORTECUOTA, SALDOCUOTA, FECGRA) " & vbCrLf &
                    "VALUES (" & cod_venta & ", @CODNUMEROCUOTA, " & codUsuario & ", " & vbCrLf &
                    "" & codEmpresa & ", @FECHAVCTO, " & vbCrLf &
                    "@IMPORTE, @IMPORTE, " & vbCrLf &
                    "@FECGRA)"
                    cmd.CommandText = sql
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@CODNUMEROCUOTA", detcobranza.Rows(i).Item("cuota"))
                    cmd.Parameters.AddWithValue("@FECHAVCTO", Convert.ToString(detcobranza.Rows(i).Item("vencimiento")))
                    cmd.Parameters.AddWithValue("@IMPORTE", importe)
                    cmd.Parameters.AddWithValue("@FECGRA", fechaGrabacion)
                    cmd.ExecuteNonQuery()
                Next
                cmd.Parameters.Clear()
            End If


            ' Commit is reached only after every statement succeeded. Returning inside Try still
            ' runs the Finally that closes the connection.
            tr.Commit()
            Return True
        Catch ex As Exception
            ' Rollback names the transaction begun above. If it raises a SqlException the method
            ' still returns False, whether or not the transaction still has a connection.
            Try
                tr.Rollback("Comprobanteventas")
            Catch ex2 As SqlException
                If tr.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ' ser.Cerrar runs on every exit, including the Return statements inside Try and Catch.
            ser.Cerrar(cnn)
        End Try
    End Function

    ''' <summary>
    ''' Marks a sale delivered, replaces its guarantee rows with one row per row of dtVentaGarantia
    ''' and then writes an audit entry, all in one transaction. Returns True on commit and False
    ''' after rollback. The error is shown in a message box unless the rollback itself fails with a
    ''' SqlException while the transaction still has its connection.
    ''' </summary>
    Public Function GenerarGarantia(ByVal cod_venta As Long, ByVal codClienteFinal As String, ByVal codClienteMayorista As String, ByVal codigo_empresa As Long, ByVal codUsuario As Long, ByVal dtVentaGarantia As DataTable) As Boolean
        cnn = New SqlConnection
        cnn = ser.Abrir()
        Dim cmd As SqlCommand = cnn.CreateCommand
        Dim tr As SqlTransaction = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "Comprobanteventas")
        cmd.Connection = cnn
        cmd.Transaction = tr
        Dim fechaini As String, fechafin As String

        ' A client code of "0" means no client. It becomes Nothing here and is sent as DBNull
        ' below, so CODCLIENTEFINAL or CODCLIENTEMAYORISTA is stored as NULL.
        If codClienteFinal = "0" Then codClienteFinal = Nothing
        If codClienteMayorista = "0" Then codClienteMayorista = Nothing

        Try
            sql = ""
            ' ENTREGADO = 1 is the flag DsRecorrerCodigoEntregado filters on. FECGRA takes the
            ' server's clock here, not the client-side time that Modificar writes.
            sql = "UPDATE VENTAS SET ENTREGADO = 1, FECGRA = GETDATE() " & vbCrLf &
            "WHERE CODVENTA = " & cod_venta & ""
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = ""
            ' Deleting first makes the call repeatable: running it twice for the same sale leaves
            ' only the second set of guarantee rows, and an empty dtVentaGarantia leaves the sale
            ' with none.
            sql = "DELETE FROM VENTASGARANTIA WHERE CODVENTA = " & cod_venta
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            For j As Integer = 0 To dtVentaGarantia.Rows.Count - 1
                fechaini = Convert.ToString(dtVentaGarantia.Rows(j).Item("FECINIGARANTIA"))
                fechafin = Convert.ToString(dtVentaGarantia.Rows(j).Item("FECFINGARANTIA"))
                ' An empty start or end date becomes Nothing and is then sent as DBNull. Any other
                ' text is sent as a string for SQL Server to convert.
                If dtVentaGarantia.Rows(j).Item("FECINIGARANTIA") = "" Then fechaini = Nothing
                If dtVentaGarantia.Rows(j).Item("FECFINGARANTIA") = "" Then fechafin = Nothing

                sql = ""
                ' The next CODVTAGARANTIA is the table's largest plus one, so 41 gives 42, and an
                ' empty table gives ISNULL(NULL, 0) + 1 = 1. UPDLOCK with HOLDLOCK keeps that
                ' range locked until the transaction ends, so another transaction computing the
                ' same MAX waits instead of taking the same number.
                sql = "DECLARE @CODVTAGARANTIA NUMERIC(18) " & vbCrLf & vbCrLf &
                "SET @CODVTAGARANTIA = (SELECT ISNULL(MAX(CODVTAGARANTIA), 0) + 1 FROM VENTASGARANTIA WITH (UPDLOCK, HOLDLOCK))" & vbCrLf & vbCrLf &
                "INSERT INTO VENTASGARANTIA(CODVTAGARANTIA, CODVENTA, CODPRODUCTO, CODEMPRESA, " & vbCrLf & vbCrLf &
                "SERIE, GARANTIA, TIPOGARANTIA, FECINIGARANTIA, FECFINGARANTIA, CODUSUARIO, " & vbCrLf & vbCrLf &
                "FECGRA, CODCLIENTEMAYORISTA, CODCLIENTEFINAL)" & vbCrLf & vbCrLf &
                "VALUES(@CODVTAGARANTIA, " & cod_venta & ", " & vbCrLf & vbCrLf &
                "@CODPRODUCTO, " & codigo_empresa & ", " & vbCrLf & vbCrLf &
                "@SERIE, @GARANTIA, " & vbCrLf & vbCrLf &
                "@TIPOGARANTIA, " & vbCrLf & vbCrLf &
                "@FECINIGARANTIA, " & vbCrLf & vbCrLf &
                "@FECFINGARANTIA, " & vbCrLf & vbCrLf &
                "" & codUsuario & ", GETDATE(), @CODCLIENTEMAYORISTA, @CODCLIENTEFINAL)"
                cmd.CommandText = sql
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@CODPRODUCTO", dtVentaGarantia.Rows(j).Item("CODPRODUCTO"))
                cmd.Parameters.AddWithValue("@SERIE", Convert.ToString(dtVentaGarantia.Rows(j).Item("SERIE")))
                cmd.Parameters.AddWithValue("@GARANTIA", dtVentaGarantia.Rows(j).Item("GARANTIA"))
                cmd.Parameters.AddWithValue("@TIPOGARANTIA", Convert.ToString(dtVentaGarantia.Rows(j).Item("TIPOGARANTIA")))
                cmd.Parameters.AddWithValue("@FECINIGARANTIA", If(fechaini Is Nothing, CObj(DBNull.Value), fechaini))
                cmd.Parameters.AddWithValue("@FECFINGARANTIA", If(fechafin Is Nothing, CObj(DBNull.Value), fechafin))
                cmd.Parameters.AddWithValue("@CODCLIENTEMAYORISTA", If(codClienteMayorista Is Nothing, CObj(DBNull.Value), codClienteMayorista))
                cmd.Parameters.AddWithValue("@CODCLIENTEFINAL", If(codClienteFinal Is Nothing, CObj(DBNull.Value), codClienteFinal))
                cmd.ExecuteNonQuery()
            Next
            cmd.Parameters.Clear()
            ' The audit entry is written after every guarantee row and is given cmd, which still
            ' carries this transaction.
            auditoria.InsertarTabla("Ventas Garantía", cod_venta, "Generación de Garantía.", 1, 0, 0, codUsuario, codigo_empresa, cmd)


            tr.Commit()
            Return True

        Catch ex As Exception
            Try
                tr.Rollback("Comprobanteventas")
            Catch ex2 As SqlClient.SqlException
                If tr.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            ' Reached after a successful rollback, or when the rollback's SqlException came while
            ' the transaction had no connection.
            MsgBox("Error" & vbCrLf & ex.Message)
            Return False

        Finally
            ser.Cerrar(cnn)
        End Try

    End Function

    ''' <summary>
    ''' Returns a DataSet whose one table lists codventa for each sale of the company whose ESTADO
    ''' is not 5. There is no ORDER BY, so callers get the rows in whatever order the server returns
    ''' them.
    ''' </summary>
    Public Function DsRecorrerCodigo(ByVal codigo_empresa As Long, ByVal tipoprecio As Integer, Optional ByVal con_presupuesto As String = "N") As DataSet
        cnn = New SqlConnection
        cnn = ser.Abrir()
        da = New SqlClient.SqlDataAdapter
        sql = ""
        sql = "select codventa from ventas V where V.codempresa = " & codigo_empresa & " and V.ESTADO <> 5 "
        da = New SqlClient.SqlDataAdapter(sql, cnn)
        ds = New DataSet
        da.Fill(ds)
        ser.Cerrar(cnn)
        Return ds
    End Function

    ''' <summary>
    ''' Gives the same listing but also leaves out ESTADO 1, and keeps only sales whose ENTREGADO
    ''' equals entregado. Passing 1 lists the sales that GenerarGarantia has marked delivered.
    ''' </summary>
    Public Function DsRecorrerCodigoEntregado(ByVal codigo_empresa As Long, ByVal tipoprecio As Integer, ByVal entregado As Short, Optional ByVal con_presupuesto As String = "N") As DataSet
        cnn = New SqlConnection
        cnn = ser.Abrir()
        da = New SqlClient.SqlDataAdapter
        sql = ""
        sql = "select codventa from ventas V where V.codempresa = " & codigo_empresa & " and V.ESTADO NOT IN(1,5) AND V.ENTREGADO = " & entregado
        da = New SqlClient.SqlDataAdapter(sql, cnn)
        ds = New DataSet
        da.Fill(ds)
        ser.Cerrar(cnn)
        Return ds
    End Function
#End Region

End Class
