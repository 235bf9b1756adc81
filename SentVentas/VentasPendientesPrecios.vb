Option Strict Off
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.SqlClient.SqlConnection
Imports BD.ABD
Imports SentAuditoria.Auditoria
Imports SentRangoComprobanteDetalle.clsRangoComprobanteDetalle
Imports System.Globalization

Partial Public Class Ventas
    ''' <summary>
    ''' Returns the PRECIO rows of the product for the company as a DataSet, with PRECIOVENTA turned
    ''' from NULL to 0. It uses the ser field as it finds it and creates no BD.ABD, so ser must
    ''' already be set. On an error the message is shown, the connection closed and Nothing
    ''' returned.
    ''' </summary>
    Public Function Producto_Precio(ByVal codigo_de_producto As Long, ByVal codigo_empresa As Long, ByVal codigo_sucursal As Long) As DataSet
        cnn = New SqlConnection
        cnn = ser.Abrir
        da = New SqlDataAdapter
        sql = ""
        ' CODLISTA is selected twice under one name, raw and through ISNULL; Fill names a repeated
        ' column with a number suffix, so the zero-for-NULL value lands in CODLISTA1.
        sql = "DECLARE @empre numeric(9), @sucu numeric(9) " & vbCrLf & _
              "set @empre = " & codigo_empresa & " set @sucu = " & codigo_sucursal & " " & vbCrLf & _
              "SELECT PR.CODPRODUCTO, PR.CODLISTA, PR.CODPRIORIDAD, PR.CODMONEDA, " & vbCrLf & _
              "ISNULL(PR.CODLISTA,0) AS CODLISTA, " & vbCrLf & _
              "ISNULL(PR.PRECIOVENTA,0) AS PRECIOVENTA FROM PRECIO PR " & vbCrLf & _
              "WHERE PR.CODPRODUCTO = " & codigo_de_producto & " AND PR.CODEMPRESA = @EMPRE "
        Try
            da = New SqlDataAdapter(sql, cnn)
            ds = New DataSet
            da.Fill(ds)
            ser.Cerrar(cnn)
            Return ds
        Catch ex As Exception
            MsgBox(ex.ToString)
            ser.Cerrar(cnn)
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Reads the caller-named code, number and description columns of the caller-named table for
    ''' the company's rows whose ORDEN is 1, with number and description trimmed under their own
    ''' names. There is no Try, so a bad table or column name raises its SqlException straight to
    ''' the caller. Like Producto_Precio, it relies on ser already being set.
    ''' </summary>
    Public Function OrdenPrioridad(ByVal campo_Cod As String, ByVal campo_Num As String, ByVal campo_Des As String, ByVal nombre_tabla As String, ByVal valor_empresa As Long) As DataSet
        cnn = New SqlConnection
        cnn = ser.Abrir
        da = New SqlDataAdapter
        sql = ""
        sql = "SELECT " & vbCrLf & _
              " " & campo_Cod & " ," & vbCrLf & _
              " rtrim(" & campo_Num & ") as " & campo_Num & " ," & vbCrLf & _
              " rtrim(" & campo_Des & ") as  " & campo_Des & " " & vbCrLf & _
              " FROM " & nombre_tabla & " " & vbCrLf & _
              " WHERE CODEMPRESA = " & valor_empresa & " " & vbCrLf & _
              " AND ORDEN = 1"
        da = New SqlDataAdapter(sql, cnn)
        ds = New DataSet
        da.Fill(ds)
        ser.Cerrar(cnn)
        Return ds
    End Function
    ''' <summary>
    ''' Opens a reader over the company's sales with ESTADO 9, each joined to its client, currency,
    ''' branch, voucher type and seller. The comma joins with equality tests drop any sale lacking a
    ''' match in one of those tables. Unlike most methods here, it replaces ser with a new BD.ABD.
    ''' The reader comes back while the connection is still open, and the caller must close it after
    ''' reading.
    ''' </summary>
    Public Function CargarComprobantes(ByVal codigo_empresa As Long, ByVal condicion As String) As SqlDataReader
        ser = New BD.ABD
        cnn = ser.Abrir()
        sql = ""
        sql = "SELECT V.CODVENTA, V.CODCLIENTE, V.CODMONEDA, V.CODCOMPROBANTE, V.CODSUCURSAL, V.FECHAVENTA, " & vbCrLf & _
              "ISNULL(V.TOTALEXENTA, 0) AS TOTALEXENTA, ISNULL(V.TOTALGRAVADA, 0) AS TOTALGRAVADA, ISNULL(V.TOTALIVA, 0) AS TOTALIVA, " & vbCrLf & _
              "ISNULL(V.TOTALDESCUENTO, 0) AS TOTALDESCUENTO, ISNULL(V.COTIZACION1, 0) AS COTIZACION1, " & vbCrLf & _
              "ISNULL(V.COTIZACION2, 0) AS COTIZACION2, V.NUMVENTA, V.FECGRA, ISNULL(V.TIPOVENTA, 0) AS TIPOVENTA, V.MODALIDADPAGO, V.CODVENDEDOR, " & vbCrLf & _
              "RTRIM(VD.NUMVENDEDOR) AS NUMVENDEDOR, RTRIM(VD.DESVENDEDOR) AS DESVENDEDOR, " & vbCrLf & _
              "RTRIM(C.NUMCLIENTE) AS NUMCLIENTE, RTRIM(C.NOMBRE) AS NOMBRECLIENTE, ISNULL(C.DIASVENCIMIENTO, 0) AS DIASVENCIMIENTO, " & vbCrLf & _
              "RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, " & vbCrLf & _
              "RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, " & vbCrLf & _
              "RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTE, ISNULL(V.PORCENTAJEDESCUENTO, 0) AS PORCENTAJEDESCUENTO, V.ESTADO " & vbCrLf & _
              "FROM VENTAS V, CLIENTES C, MONEDA M, SUCURSAL S, TIPOCOMPROBANTE TC, VENDEDOR VD " & vbCrLf & _
              "WHERE V.CODEMPRESA = " & codigo_empresa & " AND V.CODCLIENTE = C.CODCLIENTE " & vbCrLf & _
              "AND V.CODMONEDA = M.CODMONEDA AND V.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbCrLf & _
              "AND V.CODSUCURSAL = S.CODSUCURSAL AND V.CODVENDEDOR = VD.CODVENDEDOR " & vbCrLf & _
              "AND V.ESTADO = 9 "
        ' condicion is pasted right after the ESTADO test, so it must start with its own keyword,
        ' such as " AND V.FECHAVENTA >= ..." or an ORDER BY; an empty string keeps the base query.
        sql = sql & condicion
        Try
            cmd = New SqlCommand(sql, cnn)
            cmd.CommandTimeout = 5000
            dr = cmd.ExecuteReader
            Return dr
        Finally

        End Try
    End Function
    ''' <summary>
    ''' For each row of dtGenerar whose autorizado is true, sets the sale's ESTADO to 0 with the
    ''' user and time, then writes its installments into FACTURACOBRAR. Rows with a null or false
    ''' autorizado are skipped. Every statement runs on one command in one transaction, so any error
    ''' undoes all rows. Marked rows must carry codventa, NumeroCuotas, DiasVencimiento,
    ''' CantDecimales, PrimerVencimiento and TotalFactura.
    ''' </summary>
    Public Function ModificaEstado(ByVal dtGenerar As DataTable, ByVal usuCodigo As Long, ByVal empCodigo As Long) As Boolean
        cnn = New SqlConnection
        cnn = ser.Abrir()
        Dim cmd2 As SqlCommand = cnn.CreateCommand
        ' The transaction is named ComprobanteDesmarca, the name the Rollback in Catch passes
        ' back.
        Dim myTrans As SqlTransaction = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "ComprobanteDesmarca")
        cmd2.Connection = cnn
        cmd2.Transaction = myTrans
        fechaGrabacion = Date.Parse(Now, formato)
        strFecha = fechaGrabacion
        Try
            Dim i As Integer
            'recorro la grilla
            For i = 0 To dtGenerar.Rows.Count - 1
                'pregunto si esta marcado el checkbox
                If Not IsDBNull(dtGenerar.Rows(i).Item("autorizado")) Then
                    If CBool(dtGenerar.Rows(i).Item("autorizado")) = True Then

                        sql = ""
                        sql = "UPDATE VENTAS SET ESTADO = 0, CODUSUARIO = " & usuCodigo & ", " & vbCrLf & _
                              "FECGRA = @FECGRA " & vbCrLf & _
                              "WHERE CODVENTA = " & dtGenerar.Rows(i).Item("codventa") & " "
                        cmd2.CommandText = sql
                        ' cmd2 is reused for every statement of the call, so the previous
                        ' statement's parameter is cleared before the new one is added.
                        cmd2.Parameters.Clear()
                        cmd2.Parameters.AddWithValue("@FECGRA", fechaGrabacion)
                        cmd2.ExecuteNonQuery()

                        Dim codigo_fecha As Integer = 0 'corresponde al codigo de la fecha
                        Dim ifor As Integer = 0 'corresponde al numero de fecha por el cual se recorre el for
                        Dim i_cantidad_cuotas As Integer = 0 'se iguala al numero de cuotas del comprobante
                        Dim i_dias_vencimiento As Integer = 0 'se iguala al numero de dias en el que un
                        ''cliente puede desc. un pago
                        Dim i_cantidad_decimales As Integer = 0 'el numero de decimales a procesar
                        Dim cuota_total As Decimal = 0.0 'se suman las cuotas para verificar que sean igual
                        ''al total de la venta 
                        Dim cantidad_total As Decimal = 0.0 'se iguala al totalfactura del parametro
                        Dim cantidad_cuota As Decimal = 0.0 'se iguala a la cuota de cada vencimiento

                        codigo_fecha = 0


                        ' Option Strict Off lets these cells convert implicitly; a null in any of
                        ' them throws, lands in Catch and rolls back every sale already processed.
                        i_cantidad_cuotas = dtGenerar.Rows(i).Item("NumeroCuotas")
                        i_dias_vencimiento = dtGenerar.Rows(i).Item("DiasVencimiento")
                        i_cantidad_decimales = dtGenerar.Rows(i).Item("CantDecimales")
                        fecha = dtGenerar.Rows(i).Item("PrimerVencimiento")
                        cantidad_total = dtGenerar.Rows(i).Item("TotalFactura")


                        ' Each installment is the total split evenly and rounded to CantDecimales
                        ' places with Decimal.Round, which rounds halves to even; 100 in 3 at 2
                        ' decimals gives 33.33. A NumeroCuotas of 0 throws DivideByZeroException
                        ' and rolls back the whole call.
                        cantidad_cuota = Decimal.Round((cantidad_total / i_cantidad_cuotas), i_cantidad_decimales)

                        For ifor = 1 To i_cantidad_cuotas Step 1

                            ' The days are added before the insert, so the first installment falls
                            ' due DiasVencimiento days after PrimerVencimiento, not on it; with 30
                            ' days the dates are +30, +60, +90.
                            fecha = fecha.AddDays(i_dias_vencimiento)
                            cuota_total = cuota_total + cantidad_cuota


                            ' Only the last installment absorbs the rounding gap so the
                            ' installments sum to TotalFactura: 100 in 3 sums to 99.99, so the
                            ' last becomes 33.34; 200 in 3 at 0 decimals gives 67 each, sum 201,
                            ' so the last becomes 66.
                            If ifor = i_cantidad_cuotas Then

                                Select Case cuota_total

                                    Case Is < cantidad_total

                                        cantidad_cuota = cantidad_cuota + (cantidad_total - cuota_total)

                                    Case Is > cantidad_total

                                        cantidad_cuota = cantidad_cuota - (cuota_total - cantidad_total)

                                End Select

                            End If

                            Dim str_cantidad_cuota As String = ""
                            ' The amount enters the SQL text as a literal; with a formato writing
                            ' 1234.5 as 1.234,50, dropping dots and turning the comma into a dot
                            ' gives 1234.50.
                            str_cantidad_cuota = cantidad_cuota.ToString(formato)
                            str_cantidad_cuota = str_cantidad_cuota.Replace(".", "")
                            str_cantidad_cuota = str_cantidad_cuota.Replace(",", ".")

                            ' A single-installment sale is stored with installment number 0;
                            ' otherwise installments are numbered 1 to NumeroCuotas.
                            If i_cantidad_cuotas = 1 Then
                                codigo_fecha = 0
                            Else
                                codigo_fecha = ifor
                            End If
                            sql = ""

                            ' Balance and amount both start at the installment value, the due date
                            ' goes in as @FECHAVCTO, and FECGRA takes the server's GETDATE()
                            ' rather than fechaGrabacion.
                            sql = "INSERT INTO FACTURACOBRAR(CODNUMEROCUOTA, CODUSUARIO, CODEMPRESA, CODVENTA, " & vbCrLf & _
                                  "FECHAVCTO, SALDOCUOTA,IMPORTECUOTA, FECGRA)" & vbCrLf & _
                                  "VALUES(" & codigo_fecha & ", " & usuCodigo & ", " & empCodigo & ", " & _
                                    dtGenerar.Rows(i).Item("codventa") & ", " & vbCrLf & _
                                  "@FECHAVCTO, " & str_cantidad_cuota & ", " & str_cantidad_cuota & ", GETDATE())"
                            cmd2.CommandText = sql
                            cmd2.Parameters.Clear()
                            cmd2.Parameters.AddWithValue("@FECHAVCTO", fecha)
                            cmd2.ExecuteNonQuery()
                        Next

                    End If
                End If
            Next
            ' The commit waits until every row is processed, so a failure on a later sale also
            ' undoes the UPDATE and installments of earlier ones.
            myTrans.Commit()
            Return True
        Catch ex As Exception
            MsgBox(ex.ToString)
            Try
                ' The name given is the transaction's own, so the whole transaction is undone; a
                ' SqlException here still ends in False.
                myTrans.Rollback("ComprobanteDesmarca")
            Catch ex2 As SqlException
                If Not myTrans.Connection Is Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function
    ''' <summary>
    ''' Returns the CODMONEDA of the sale from the first row read. With no such sale, or after an
    ''' error's message, the function ends without a Return and yields 0, the default Long. The
    ''' Return inside the loop still runs Finally, which closes the reader and the connection.
    ''' </summary>
    Public Function DevuelveMoneda(ByVal codVenta As Long) As Long
        Dim cmd As New SqlCommand
        ser = New BD.ABD
        cnn = New SqlConnection
        Dim dr As SqlDataReader
        cnn = ser.Abrir()
        sql = ""
        sql = "SELECT CODMONEDA FROM VENTAS WHERE CODVENTA = " & codVenta & ""
        cmd.Connection = cnn
        cmd.CommandText = sql
        Try
            dr = cmd.ExecuteReader
            While dr.Read
                Return CLng(dr.Item("CODMONEDA"))
            End While
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            If dr IsNot Nothing Then dr.Close()
            ser.Cerrar(cnn)
        End Try
    End Function
    ''' <summary>
    ''' Opens a reader over a budget's lines in LINEANUMERO order, each joined to its product; a
    ''' missing description comes back as an empty string. The caller reads and closes the reader.
    ''' On an error the message is shown, the connection closed and Nothing returned.
    ''' </summary>
    Public Function drDetallePresupuesto(ByVal codigo_presupuesto As Long) As SqlDataReader
        ser = New BD.ABD
        cnn = ser.Abrir()
        sql = ""
        sql = "SELECT V.CODPRESUPUESTO, V.CODPRODUCTO, V.CANTIDAD AS CANTIDADVENTA, " & vbCrLf & _
                "V.PRECIOVENTABRUTO, V.PRECIOVENTANETO, V.PRECIOVENTALISTA, V.COSTOULTIMO, V.IVA, V.[DESCUENTO] as [DESC], V.PORCENCOMI, " & vbCrLf & _
                "RTRIM(P.CODIGOBARRA) AS CODIGOBARRA, ISNULL(RTRIM(P.DESPRODUCTO),'') AS DESPRODUCTO, " & vbCrLf & _
                "P.CODMONEDA, P.CODIVA " & vbCrLf & _
                "FROM PRESUPUESTOVENTASDETALLE V INNER JOIN PRODUCTOS P ON V.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                "WHERE V.CODPRESUPUESTO = " & codigo_presupuesto & " ORDER BY V.LINEANUMERO "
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
    ''' <summary>
    ''' Tells in which ESTADO a record with campo_buscado equal to variable_ingresada exists for the
    ''' company: the CASE tests ESTADO 1, 2, then 3 and returns the first whose MAX(nombre_campo)
    ''' exceeds 0, so a match in both 2 and 3 gives 2. With no match CASE yields NULL, CLng fails,
    ''' and the inner Catch returns 0.
    ''' </summary>
    Public Function Validar_Presupuesto(ByVal nombre_campo As String, ByVal nombre_tabla As String, ByVal campo_buscado As String, ByVal variable_ingresada As String, ByVal codigo_empresa As String) As Long
        ser = New BD.ABD
        cnn = ser.Abrir()
        sql = ""
        sql = "select case " & vbCrLf & _
              "when (SELECT MAX(" & nombre_campo & ") AS maximo FROM " & nombre_tabla & " where " & campo_buscado & " = @variable_ingresada and codempresa = @codigo_empresa AND ESTADO=1) > 0  then 1 " & vbCrLf & _
              "when (SELECT MAX(" & nombre_campo & ") AS maximo FROM " & nombre_tabla & " where " & campo_buscado & " = @variable_ingresada and codempresa = @codigo_empresa AND ESTADO=2) > 0  then 2 " & vbCrLf & _
              "when (SELECT MAX(" & nombre_campo & ") AS maximo FROM " & nombre_tabla & " where " & campo_buscado & " = @variable_ingresada and codempresa = @codigo_empresa AND ESTADO=3) > 0  then 3 " & vbCrLf & _
              "end as Existe"
        Try
            cmd = New SqlCommand(sql, cnn)
            ' If(...,"") sends an empty string when an argument is Nothing, so each parameter
            ' carries a value.
            cmd.Parameters.AddWithValue("@variable_ingresada", If(variable_ingresada, ""))
            cmd.Parameters.AddWithValue("@codigo_empresa", If(codigo_empresa, ""))
            dr = cmd.ExecuteReader
            Try
                dr.Read()
                Validar_Presupuesto = CLng(dr("existe"))
                Exit Function
            Catch ex As Exception
                Validar_Presupuesto = 0
            Finally
                dr.Close()
                ser.Cerrar(cnn)
            End Try
        Finally
        End Try
    End Function
    Public Function Existencia_total_Producto(ByVal codigo_de_producto As Long, ByVal codigo_empresa As Long) As DataSet
        cnn = New SqlConnection
        cnn = ser.Abrir
        da = New SqlDataAdapter
        sql = ""
        sql = "SELECT RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, S.DESSUCURSAL, ISNULL(PS.CANTIDAD,0) AS CANTIDAD, ISNULL(PS.UBICACION,'') AS UBICACION " & vbCrLf & _
              "FROM PRODUCTOSUCURSAL PS, SUCURSAL S WHERE PS.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
              "AND PS.CODPRODUCTO = " & codigo_de_producto & " AND PS.CANTIDAD<>0 "
        Try
            da = New SqlDataAdapter(sql, cnn)
            ds = New DataSet
            da.Fill(ds)
            Return ds
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function
    ''' <summary>
    ''' Inserts one MAGICIVA row per row of detalleMIVA through the caller's cmd, so the inserts
    ''' join whatever transaction that command carries; nothing here commits or rolls back. It
    ''' returns False at the first failing row, leaving the undo to the caller.
    ''' </summary>
    Private Function InsertardetalleMIVA(ByVal detalleMIVA As DataTable, ByVal myTrans As SqlTransaction, ByVal cnn As SqlConnection, _
                                 ByVal cmd As SqlCommand, Optional ByVal Codigo_ConCompras As String = "", _
                                 Optional ByVal Codigo_ConVentas As String = "", Optional ByVal Codigo_Ventas As String = "") As Boolean
        Try
            Dim j As Integer
            Dim i_imponible As String
            Dim i_impuesto As String
            For j = 0 To detalleMIVA.Rows.Count - 1

                ' Text such as 1.500,75 becomes 1500.75, the form the SQL literal needs.
                i_imponible = detalleMIVA.Rows(j).Item("Importe")
                i_imponible = i_imponible.Replace(".", "")
                i_imponible = i_imponible.Replace(",", ".")

                i_impuesto = detalleMIVA.Rows(j).Item("Impuesto")
                i_impuesto = i_impuesto.Replace(".", "")
                i_impuesto = i_impuesto.Replace(",", ".")

                sql = ""
                ' If more than one code is given, each later test overwrites sql, so Codigo_Ventas
                ' wins over Codigo_ConVentas, which wins over Codigo_ConCompras. With all three
                ' empty, sql stays empty, ExecuteNonQuery throws, and False comes back.
                If Not Codigo_ConCompras = "" Then
                    sql = "INSERT INTO MAGICIVA (codiva, importe, impuesto, codconcompra) VALUES ( " & vbCrLf & _
                          " " & detalleMIVA.Rows(j).Item("Codigo") & ", " & _
                               i_imponible & ", " & _
                               i_impuesto & ", " & _
                               Codigo_ConCompras & ")"
                End If

                If Not Codigo_ConVentas = "" Then
                    sql = "INSERT INTO MAGICIVA ( codiva, importe, impuesto, codconventas) VALUES ( " & vbCrLf & _
                        " " & detalleMIVA.Rows(j).Item("Codigo") & ", " & _
                              i_imponible & ", " & _
                              i_impuesto & ", " & _
                              Codigo_ConVentas & ")"
                End If
                If Not Codigo_Ventas = "" Then
                    sql = "INSERT INTO MAGICIVA ( codiva, importe, impuesto, codventa) VALUES ( " & vbCrLf & _
                        " " & detalleMIVA.Rows(j).Item("Codigo") & ", " & _
                              i_imponible & ", " & _
                              i_impuesto & ", " & _
                              Codigo_Ventas & ")"
                End If

                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            Next
        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        Finally
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Returns the company's IVA rates with their coefficients plus an IMPORTE column of 0.00 in
    ''' each row. It works on ser2 and cnn2, leaving cnn untouched, and ser2 must already be set.
    ''' </summary>
    Public Function DsIva(ByVal cod_empresa As Long) As DataSet
        cnn2 = New SqlConnection
        cnn2 = ser2.Abrir
        da = New SqlDataAdapter
        da = New SqlDataAdapter("SELECT PORCENTAJEIVA, COHEFICIENTE, 0.00 as IMPORTE FROM IVA WHERE CODEMPRESA = " & cod_empresa & "", cnn2)
        ds = New DataSet
        da.Fill(ds)
        ser2.Cerrar(cnn2)
        Return ds
    End Function
    ''' <summary>
    ''' Same pattern as DsIva, for the company's discount percentages.
    ''' </summary>
    Public Function DsDescuento(ByVal cod_empresa As Long) As DataSet
        cnn2 = New SqlConnection
        cnn2 = ser2.Abrir
        da = New SqlDataAdapter
        da = New SqlDataAdapter("SELECT PORCENTAJEDESCUENTO, 0.00 as IMPORTE FROM DESCUENTOPRODUCTO WHERE CODEMPRESA = " & cod_empresa & "", cnn2)
        ds = New DataSet
        da.Fill(ds)
        ser2.Cerrar(cnn2)
        Return ds
    End Function
    ''' <summary>
    ''' Runs the stored procedure paVentasEli for the sale, user and action inside a transaction and
    ''' commits only when its return value is 0. For 10 or any other value nothing is committed and
    ''' the result is False; cnn.Close in Finally then rolls the pending transaction back.
    ''' </summary>
    Public Function InsertarAuditoria(ByVal codventa As Long, ByVal codusuario As Long, ByVal accion As Long) As Boolean
        ser = New BD.ABD
        cnn = New SqlConnection
        Dim cmd As New SqlCommand
        cnn = ser.Abrir()
        Dim myTrans As SqlTransaction = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarAuditoria")
        cmd.Connection = cnn
        cmd.Transaction = myTrans
        Try
            cmd.CommandText = "paVentasEli"
            cmd.CommandType = CommandType.StoredProcedure
            Dim RetValor As SqlParameter
            RetValor = cmd.Parameters.Add("RetValor", SqlDbType.Int)
            RetValor.Direction = ParameterDirection.ReturnValue
            Dim prmCodigo As SqlParameter
            prmCodigo = cmd.Parameters.Add("@CODIGO", SqlDbType.Int)
            prmCodigo.Direction = ParameterDirection.Input
            Dim prmusuario As SqlParameter
            prmusuario = cmd.Parameters.Add("@USUARIOELIMINACION", SqlDbType.Int)
            prmusuario.Direction = ParameterDirection.Input
            Dim prmaccion As SqlParameter
            prmaccion = cmd.Parameters.Add("@ACCION", SqlDbType.Int)
            prmaccion.Direction = ParameterDirection.Input
            prmCodigo.Value = codventa
            prmusuario.Value = codusuario
            prmaccion.Value = accion
            Try
                cmd.ExecuteNonQuery()
                If RetValor.Value = 0 Then
                    myTrans.Commit()
                    Return True
                ElseIf RetValor.Value = 10 Then
                    Return False
                End If
            Catch ex As Exception
                MsgBox(ex.ToString)
                Return False
            End Try
        Catch ex As Exception
            Try
                myTrans.Rollback("InsertarAuditoria")
            Catch ex2 As SqlException
                If Not myTrans.Connection Is Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            cnn.Close()
        End Try
    End Function
End Class
