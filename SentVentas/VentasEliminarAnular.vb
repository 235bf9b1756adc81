' Reverses a sale inside one SQL Server transaction, either by deleting it (eliminar) or by
' voiding it (Anular). Anular, and eliminar when anulado is 0, add the sold quantities back to
' each product roll in PRODUCTOSUCURSAL and drop the sale's FACTURACOBRAR rows when collection
' rows exist. Both then remove the VENTASPRESUPUESTO link, write an audit movement through the
' same command and commit, returning True. Any exception shows a message box, rolls back and
' returns False. Both methods use the class's ser, cmd and sql members and close the connection in
' Finally.
Imports BD
Imports System.Data
Imports System.Data.SqlClient
Imports Funcion
Imports SentRangoComprobanteDetalle.RangoComprobanteDetalle
Imports SentAuditoria.Auditoria


Imports System.Globalization

Partial Public Class Ventas

    ''' <summary>
    ''' Returns True only after Commit. detalles must have codigo, Descripcion, precioventabruto,
    ''' ancho, Codproducto and NroRollo columns; only the row count of detcobranza is read.
    ''' </summary>
    Public Function eliminar(ByVal cod_venta As Long, ByVal codigo_sucursal As Long, ByVal detalles As DataTable, ByVal detcobranza As DataTable _
                             , ByVal Usucodigo As Long, ByVal codempresa As Long, ByVal numero As String, ByVal codcomprobante As Long, _
                              ByVal codmoneda As Long, ByVal codcliente As Long, ByVal importes As String, ByVal cotizacion1 As String, ByVal cotizacion2 As String, ByVal anulado As Long, ByVal fechaventa As String) As Boolean

        ' Converts a comma-decimal amount to invariant form for the audit: "1.234,56" loses its
        ' thousands dots to become "1234,56", then the comma turns into a point, giving "1234.56".
        importes = importes.Replace(".", "")
        importes = importes.Replace(",", ".")

        ser = New ABD
        cnn = New SqlConnection
        cmd = New SqlCommand
        ' BeginTransaction is called on this connection right away, so ser.Abrir must hand it back
        ' open; it replaces the SqlConnection created just above.
        cnn = ser.Abrir
        Dim tran As SqlTransaction
        ' The Catch block rolls back by this name. Every command below runs inside the
        ' transaction, so a failure part way through leaves no stock change or deleted row behind.
        tran = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "Comprobanteventas")
        cmd.Connection = cnn
        cmd.Transaction = tran
        Dim detalle As String = ""
        Try

            ' Anular already returns the stock and deletes FACTURACOBRAR. With anulado other than
            ' 0, eliminar skips both steps and only removes the rows below.
            If anulado = 0 Then
                Dim i As Integer
                Dim cant As String
                Dim precio As Double
                Dim cantidad_vendida As Double
                For i = 0 To detalles.Rows.Count - 1

                    ' ancho holds the sold quantity here. The same dot and comma swap turns "2,5"
                    ' into "2.5" for Decimal.Parse with the invariant culture.
                    cant = detalles.Rows(i).Item("ancho")
                    cant = cant.Replace(".", "")
                    cant = cant.Replace(",", ".")

                    precio = detalles.Rows(i).Item("precioventabruto")
                    cantidad_vendida = detalles.Rows(i).Item("ancho")
                    'MODIFICO EL DETALLE
                    detalle = detalle & "Codigo de Barra: " & detalles.Rows(i).Item("codigo") & " | "
                    detalle = detalle & "Descripcion del Producto: " & detalles.Rows(i).Item("Descripcion") & " | "
                    detalle = detalle & "Precio de Venta: " & detalles.Rows(i).Item("precioventabruto") & " | "
                    detalle = detalle & "Cantidad de Venta: " & detalles.Rows(i).Item("ancho") & " | "
                    ' With price 10 and quantity 2.5 this appends "Precio Item: 25". No separator
                    ' follows this last field, so the next item's text runs straight on.
                    detalle = detalle & "Precio Item: " & precio * cantidad_vendida

                    sql = ""
                    ' Adding the quantity back credits the exact roll (NROROLLO) in this branch. A
                    ' row that matches no roll updates nothing and raises no error.
                    sql = "UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD + @cant " & vbNewLine & _
                    "WHERE CODSUCURSAL = @codsucursal AND CODPRODUCTO = @codproducto AND NROROLLO = @nrorollo "
                    cmd.CommandText = sql
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@cant", Decimal.Parse(cant, CultureInfo.InvariantCulture))
                    cmd.Parameters.AddWithValue("@codsucursal", codigo_sucursal)
                    cmd.Parameters.AddWithValue("@codproducto", detalles.Rows(i).Item("Codproducto"))
                    cmd.Parameters.AddWithValue("@nrorollo", detalles.Rows(i).Item("NroRollo"))
                    cmd.ExecuteNonQuery()

                Next

                ' The delete is keyed on the sale. detcobranza only decides whether it runs, not
                ' which rows go.
                If detcobranza.Rows.Count > 0 Then
                    sql = ""
                    sql = "DELETE FROM FACTURACOBRAR WHERE CODVENTA = @codventa"
                    cmd.CommandText = sql
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@codventa", cod_venta)
                    cmd.ExecuteNonQuery()
                End If
            End If

            ' Rows that refer to the sale by CODVENTA are deleted before the ventas header row.
            sql = ""
            sql = "DELETE FROM VENTASPRESUPUESTO WHERE CODVENTA = @codventa"
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@codventa", cod_venta)
            cmd.ExecuteNonQuery()

            sql = ""
            sql = "DELETE FROM ventasdetalle WHERE CODVENTA = @codventa"
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@codventa", cod_venta)
            cmd.ExecuteNonQuery()

            sql = ""
            sql = "DELETE FROM ventas WHERE codventa = @codventa"
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@codventa", cod_venta)
            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()
            Dim detalle_auditoria As String = ""
            ' The audit text starts with the client's trimmed name, followed by the item text
            ' built in the loop.
            detalle_auditoria = "CLIENTE :  " & sentFuncion.Descripcion_Tabla("RTRIM(NOMBRE)", "CLIENTES", "CODCLIENTE", codcliente, codempresa) & " | Detalle de Venta: | " & detalle

            ' The movement gets cmd, which still carries the open transaction, so the audit write
            ' commits or rolls back with the deletes. fechaventa is the sale date and
            ' Now.ToShortDateString() is today's date.
            auditoria.InsertarMovimiento("Ventas", sentFuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codigo_sucursal, codempresa), _
                                                    sentFuncion.Descripcion_Tabla("DESCOMPROBANTE", "TIPOCOMPROBANTE", "CODCOMPROBANTE", codcomprobante, codempresa) & "  ", numero, _
                                                    sentFuncion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", codmoneda, codempresa), cotizacion1, cotizacion2, fechaventa, Now.ToShortDateString(), _
                                                    detalle_auditoria, importes, detalles.Rows.Count, 0, 0, 1, Usucodigo, codempresa, cmd)

            tran.Commit()
            eliminar = True
        Catch ex As Exception
            ' The full exception text is shown to the user before the rollback.
            MsgBox(ex.ToString)
            Try
                ' Rolling back to the name given at BeginTransaction undoes the stock updates and
                ' deletes made so far.
                tran.Rollback("Comprobanteventas")
                sql = ""
                sql = "DELETE FROM VENTASDETALLE_ELI WHERE CODVENTA = @codventa " & vbNewLine
                cmd.CommandText = sql
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@codventa", cod_venta)
                cmd.ExecuteNonQuery()
            Catch ex2 As SqlException
                If tran.Connection IsNot Nothing Then
                    eliminar = False
                End If
            End Try

            ' Any failure, including one inside the rollback, ends with False.
            eliminar = False
        Finally
            ' Runs on success and on failure, so the connection is handed back through ser.Cerrar
            ' either way.
            ser.Cerrar(cnn)

        End Try

    End Function

    ''' <summary>
    ''' Voids a sale without deleting it. The sale rows stay, marked with ESTADO 1, while stock,
    ''' cash-desk rows and receivables are reversed. detalles must carry cantidad, Codproducto and
    ''' NroRollo columns. clientes is used only as audit text.
    ''' </summary>
    Public Function Anular(ByVal cod_venta As Long, ByVal codigo_sucursal As Long, ByVal detalles As DataTable, ByVal detcobranza As DataTable _
                           , ByVal codcomprobante As Long, ByVal codempresa As Long, ByVal numero As String, ByVal codmoneda As Long, _
                           ByVal cotizacion1 As String, ByVal cotizacion2 As String, ByVal fecha As String, ByVal codCliente As Long, ByVal clientes As String, ByVal importes As String, ByVal codusuario As Long) As Boolean

        Dim tran As SqlTransaction
        ' Unlike eliminar, this opens the sqlc connection through ser.Abrir(sqlc) and reuses the
        ' existing ser and cmd members.
        ser.Abrir(sqlc)
        tran = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "AnularVentas")
        cmd.Connection = sqlc
        cmd.Transaction = tran
        Try
            ' Gets the CODINGRESO linked to this sale. The CAJA tables keyed by it are cleared in
            ' order, with CAJAINGRESOS last.
            Dim cod_ingreso As Long = sentFuncion.Validar_Tabla_Sin_Empresa("CODINGRESO", "CAJAFACTURASCOBRADAS", "CODVENTA", cod_venta)
            sql = ""
            sql = "DELETE FROM CAJACHEQUESRECIBIDOS WHERE CODINGRESO = @codingreso "
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@codingreso", cod_ingreso)
            cmd.ExecuteNonQuery()
            ' Parameters are not cleared between these deletes, so the @codingreso set above
            ' serves all six statements.
            sql = ""
            sql = "DELETE FROM CAJANOTACREDITO WHERE CODINGRESO = @codingreso "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            sql = ""
            sql = "DELETE FROM CAJATARJETAS WHERE CODINGRESO = @codingreso "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            sql = ""
            sql = "DELETE FROM CAJAFORMACOBRO WHERE CODINGRESO = @codingreso "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            sql = ""
            sql = "DELETE FROM CAJAFACTURASCOBRADAS WHERE CODINGRESO = @codingreso "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            sql = ""
            sql = "DELETE FROM CAJAINGRESOS WHERE CODINGRESO = @codingreso "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = ""
            ' All stock updates go in one batch with numbered parameters. For two rows the batch
            ' uses @cant0, @codproducto0, @nrorollo0, @cant1, @codproducto1 and @nrorollo1, and all
            ' of them share @codsucursal. Each row gives its quantity back to its own roll. SQL
            ' Server accepts at most 2100 parameters, which caps this at 699 rows. An empty
            ' detalles leaves CommandText empty, so ExecuteNonQuery throws and the transaction
            ' rolls back.
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@codsucursal", codigo_sucursal)
            Dim i As Integer
            Dim cant As String
            For i = 0 To detalles.Rows.Count - 1
                ' Anular reads the quantity from the cantidad column, where eliminar reads ancho.
                ' The same dot and comma swap applies: "3,75" becomes "3.75".
                cant = detalles.Rows(i).Item("cantidad")
                cant = cant.Replace(".", "")
                cant = cant.Replace(",", ".")
                sql = sql & " " & vbNewLine & _
                "UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD + @cant" & i & " " & vbNewLine & _
                "WHERE CODSUCURSAL = @codsucursal " & vbNewLine & _
                "AND CODPRODUCTO = @codproducto" & i & " AND NROROLLO = @nrorollo" & i & " " & vbNewLine
                cmd.Parameters.AddWithValue("@cant" & i, Decimal.Parse(cant, CultureInfo.InvariantCulture))
                cmd.Parameters.AddWithValue("@codproducto" & i, detalles.Rows(i).Item("Codproducto"))
                cmd.Parameters.AddWithValue("@nrorollo" & i, detalles.Rows(i).Item("NroRollo"))
            Next
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = ""

            ' As in eliminar, the receivable delete runs only when the caller passes collection
            ' rows.
            If detcobranza.Rows.Count > 0 Then
                sql = ""

                sql = "DELETE FROM FACTURACOBRAR WHERE CODVENTA = @codventa"
                cmd.CommandText = sql
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@codventa", cod_venta)
                cmd.ExecuteNonQuery()
            End If

            sql = ""
            sql = "DELETE FROM VENTASPRESUPUESTO WHERE CODVENTA = @codventa"
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@codventa", cod_venta)
            cmd.ExecuteNonQuery()


            ' Setting ESTADO to 1 keeps the ventas and ventasdetalle rows. eliminar can remove
            ' them later; called with anulado other than 0, it does not add the stock back a
            ' second time.
            sql = ""
            sql = "UPDATE VENTAS SET ESTADO = 1 " & vbNewLine & _
            "WHERE CODVENTA = @codventa "
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@codventa", cod_venta)
            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()

            ' The audit entry appends " ANULACIÓN DE FACTURAS. " to the voucher type, names the
            ' client from clientes and records detalles.Rows.Count as the item count.
            auditoria.InsertarMovimiento("Ventas", sentFuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codigo_sucursal, codempresa), _
                                                    sentFuncion.Descripcion_Tabla("DESCOMPROBANTE", "TIPOCOMPROBANTE", "CODCOMPROBANTE", codcomprobante, codempresa) & " ANULACIÓN DE FACTURAS. ", numero, _
                                                    sentFuncion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", codmoneda, codempresa), cotizacion1, cotizacion2, fecha, Now.ToShortDateString(), _
                                                    "ANULACIÓN DE FACTURAS DEL CLIENTE : " & clientes, importes, detalles.Rows.Count, 0, 0, 1, codusuario, codempresa, cmd)

            tran.Commit()
            Return True

        Catch ex As Exception

            ' The exception text is shown before the rollback, as in eliminar.
            MsgBox(ex.ToString)
            Try
                ' Rolls back by the name used at BeginTransaction. If the rollback throws a
                ' SqlException, the method still returns False.
                tran.Rollback("AnularVentas")
            Catch ex2 As SqlException
                If tran.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ' Closes sqlc through ser.Cerrar after either outcome.
            ser.Cerrar(sqlc)
        End Try
    End Function


End Class
