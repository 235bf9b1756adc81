' Saves manufacturing orders and stock adjustments to SQL Server, and reads the lookup rows their
' screens need. Insertar writes an order header and its per-color, per-size lines in one
' transaction. Eliminar and Modificar undo or rewrite an adjustment and its effect on
' PRODUCTOSUCURSAL stock, then log an audit movement through the same command before they commit.
' The DsRecorrer*, ProductoDatos and ProductoSucursal functions fill or read shared results. Every
' method uses the same connection, command, transaction and DataTable fields, and each opens the
' connection with ser.Abrir and closes it with ser.Cerrar. One instance must therefore run one
' call at a time, and a returned table is changed by the next call that fills it.
Imports System.Data.SqlClient
Imports System.Globalization
Public Class Ordenfabricacion

#Region "Definición de Variables"
    ''' <summary>
    ''' Used only to look up descriptions through Descripcion_Tabla, which feed the audit text in
    ''' Eliminar and Modificar.
    ''' </summary>
    Private funcion As New Funcion.Funcion
    ''' <summary>
    ''' InsertarMovimiento is handed the shared cmd, which at that moment still carries the open
    ''' transaction of the calling method.
    ''' </summary>
    Private auditoria As New SentAuditoria.Auditoria
    ''' <summary>
    ''' Opens sqlc at the start of each public method and closes it in that method's Finally block.
    ''' </summary>
    Private ser As New BD.ABD
    ''' <summary>
    ''' sqlc, cmd and myTrans are shared by all methods. Because of that, parameters and the
    ''' transaction set by one call stay on cmd until another call clears or replaces them.
    ''' </summary>
    Private sqlc As New SqlConnection
    Private cmd As New SqlCommand
    Private myTrans As SqlTransaction
    Private sql As String
    ''' <summary>
    ''' Used only by ProductoSucursal, and closed in its Finally block.
    ''' </summary>
    Private dr As SqlDataReader
    Private da As SqlDataAdapter
    ''' <summary>
    ''' cantidad, costopromedio and costo hold a grid number as text while its separators are
    ''' swapped before Decimal.Parse. For example, "1.234,5" becomes "1234.5" and then 1234.5.
    ''' </summary>
    Private cantidad As String
    Private costopromedio As String
    Private costo As String
    ''' <summary>
    ''' These tables are returned by reference, so a caller's table is cleared and refilled by the
    ''' next call that uses the same field.
    ''' </summary>
    Private dtCodigo As New DataTable("CODIGO")
    ''' <summary>
    ''' Shared by DsRecorrerDescripcion, DsRecorrerDescripcion_ANTES and DsRecorrerCodigoCurvaTalle.
    ''' Rows.Clear keeps the columns and Fill adds any missing ones, so after both kinds of query
    ''' the table carries both column sets, and columns not in the latest query are DBNull.
    ''' </summary>
    Private dtDescripcion As New DataTable("DESCRIPCION")
    Private dtProducto As New DataTable("PRODUCTO")
    Private dtDetalle As New DataTable("DETALLE")
#End Region

#Region "Funciones Publicas"
    ''' <summary>
    ''' Creates one manufacturing order and returns its new code, or 0 on any failure. Each detalles
    ''' row must have COLOR, TAGTELA and TALLE1 to TALLE15 columns, and row 0 of dtCurvaTalle must
    ''' supply the size labels T1 to T15. The METRAJEACT and UTILIZADO values come from Actual1 to
    ''' Actual15 and Utilizado1 to Utilizado15 and are the same on every detail line.
    ''' </summary>
    Public Function Insertar(ByVal Fecha As String, ByVal CodRubro As Long, ByVal CodLinea As Long, _
                      ByVal Modelo As String, _
                      ByVal Cantidad As Decimal, ByVal Observacion As String, _
                      ByVal CodEmpresa As Long, ByVal NumOrden As String, _
                      ByVal Codcurvatalle As String, ByVal Cantidad1 As String, ByVal Cantidad2 As String, _
                      ByVal Cantidad3 As String, ByVal Cantidad4 As String, _
                      ByVal Cantidad5 As String, ByVal Cantidad6 As String, _
                      ByVal Cantidad7 As String, ByVal Cantidad8 As String, _
                      ByVal Cantidad9 As String, ByVal Cantidad10 As String, _
                      ByVal Cantidad11 As String, ByVal Cantidad12 As String, _
                      ByVal Cantidad13 As String, ByVal Cantidad14 As String, ByVal Cantidad15 As String, _
                      ByVal detalles As DataTable, ByVal detalleShop As DataTable, ByVal dtCurvaTalle As DataTable, _
                       ByVal ConsumoPromedio1 As String, _
                      ByVal Actual1 As Decimal, ByVal Utilizado1 As Decimal, ByVal Actua1 As Decimal, _
                      ByVal Actual2 As Decimal, ByVal Utilizado2 As Decimal, ByVal Actua2 As Decimal, _
                      ByVal Actual3 As Decimal, ByVal Utilizado3 As Decimal, ByVal Actua3 As Decimal, _
                      ByVal Actual4 As Decimal, ByVal Utilizado4 As Decimal, ByVal Actua4 As Decimal, _
                      ByVal Actual5 As Decimal, ByVal Utilizado5 As Decimal, ByVal Actua5 As Decimal, _
                      ByVal Actual6 As Decimal, ByVal Utilizado6 As Decimal, ByVal Actua6 As Decimal, _
                      ByVal Actual7 As Decimal, ByVal Utilizado7 As Decimal, ByVal Actua7 As Decimal, _
                      ByVal Actual8 As Decimal, ByVal Utilizado8 As Decimal, ByVal Actua8 As Decimal, _
                      ByVal Actual9 As Decimal, ByVal Utilizado9 As Decimal, ByVal Actua9 As Decimal, _
                      ByVal Actual10 As Decimal, ByVal Utilizado10 As Decimal, ByVal Actua10 As Decimal, _
                      ByVal Actual11 As Decimal, ByVal Utilizado11 As Decimal, ByVal Actua11 As Decimal, _
                      ByVal Actual12 As Decimal, ByVal Utilizado12 As Decimal, ByVal Actua12 As Decimal, _
                      ByVal Actual13 As Decimal, ByVal Utilizado13 As Decimal, ByVal Actua13 As Decimal, _
                      ByVal Actual14 As Decimal, ByVal Utilizado14 As Decimal, ByVal Actua14 As Decimal, _
                      ByVal Actual15 As Decimal, ByVal Utilizado15 As Decimal, ByVal Actua15 As Decimal) As Long
        ' Turns a blank size quantity into "0" before it is bound. In VB a Nothing string compares
        ' equal to "", so Nothing also becomes "0", while "0" is left unchanged.
        If Cantidad1 = "0" Or Cantidad1 = "" Then
            Cantidad1 = "0"
        End If
        If Cantidad2 = "0" Or Cantidad2 = "" Then
            Cantidad2 = "0"
        End If
        If Cantidad3 = "0" Or Cantidad3 = "" Then
            Cantidad3 = "0"
        End If
        If Cantidad4 = "0" Or Cantidad4 = "" Then
            Cantidad4 = "0"
        End If
        If Cantidad5 = "0" Or Cantidad5 = "" Then
            Cantidad5 = "0"
        End If
        If Cantidad6 = "0" Or Cantidad6 = "" Then
            Cantidad6 = "0"
        End If
        If Cantidad7 = "0" Or Cantidad7 = "" Then
            Cantidad7 = "0"
        End If
        If Cantidad8 = "0" Or Cantidad8 = "" Then
            Cantidad8 = "0"
        End If
        If Cantidad9 = "0" Or Cantidad9 = "" Then
            Cantidad9 = "0"
        End If
        If Cantidad10 = "0" Or Cantidad10 = "" Then
            Cantidad10 = "0"
        End If
        If Cantidad11 = "0" Or Cantidad11 = "" Then
            Cantidad11 = "0"
        End If
        If Cantidad12 = "0" Or Cantidad12 = "" Then
            Cantidad12 = "0"
        End If
        If Cantidad13 = "0" Or Cantidad13 = "" Then
            Cantidad13 = "0"
        End If
        If Cantidad14 = "0" Or Cantidad14 = "" Then
            Cantidad14 = "0"
        End If
        If Cantidad15 = "0" Or Cantidad15 = "" Then
            Cantidad15 = "0"
        End If

        ' Stays 0 unless the MAX query runs, and it is returned only after a successful commit.
        ' Because generated codes start at 1, callers can read 0 as failure.
        Dim codigo_orden As Long = 0
        ser.Abrir(sqlc)
        ' The transaction starts before the MAX query, so the code read and both inserts commit or
        ' roll back together; its lock hints make a second order wait for this one's commit.
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarOrdenFabricacion")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try
            'GENERAR CODIGO MAXIMO DE ORDEN DE FABRICACION
            Dim campos As String = ""
            ' ISNULL gives 1 for an empty table; if the highest existing code is 41, the new order
            ' gets 42.
            campos = "SELECT ISNULL(MAX(CODORDENFABRICACION),0)+1 FROM ORDENFABRICACION WITH (UPDLOCK, HOLDLOCK)"
            cmd.CommandText = campos
            ' ExecuteScalar returns an Object, which is converted to Long implicitly.
            codigo_orden = cmd.ExecuteScalar
            'INSERTAR EN TABLA ORDENFABRICACION
            campos = ""
            ' cmd is shared, so parameters left from an earlier call are removed before this
            ' command's named parameters are added.
            cmd.Parameters.Clear()
            ' If(x, "") binds an empty string instead of Nothing for these four text values. The
            ' size quantities were already made non-empty above.
            cmd.Parameters.AddWithValue("@FECHA", If(Fecha, ""))
            cmd.Parameters.AddWithValue("@MODELO", If(Modelo, ""))
            cmd.Parameters.AddWithValue("@OBSERVACION", If(Observacion, ""))
            cmd.Parameters.AddWithValue("@NUMORDEN", If(NumOrden, ""))
            cmd.Parameters.AddWithValue("@CODCURVATALLE", Codcurvatalle)
            cmd.Parameters.AddWithValue("@CANTIDAD1", Cantidad1)
            cmd.Parameters.AddWithValue("@CANTIDAD2", Cantidad2)
            cmd.Parameters.AddWithValue("@CANTIDAD3", Cantidad3)
            cmd.Parameters.AddWithValue("@CANTIDAD4", Cantidad4)
            cmd.Parameters.AddWithValue("@CANTIDAD5", Cantidad5)
            cmd.Parameters.AddWithValue("@CANTIDAD6", Cantidad6)
            cmd.Parameters.AddWithValue("@CANTIDAD7", Cantidad7)
            cmd.Parameters.AddWithValue("@CANTIDAD8", Cantidad8)
            cmd.Parameters.AddWithValue("@CANTIDAD9", Cantidad9)
            cmd.Parameters.AddWithValue("@CANTIDAD10", Cantidad10)
            cmd.Parameters.AddWithValue("@CANTIDAD11", Cantidad11)
            cmd.Parameters.AddWithValue("@CANTIDAD12", Cantidad12)
            cmd.Parameters.AddWithValue("@CANTIDAD13", Cantidad13)
            cmd.Parameters.AddWithValue("@CANTIDAD14", Cantidad14)
            cmd.Parameters.AddWithValue("@CANTIDAD15", Cantidad15)
            cmd.Parameters.AddWithValue("@CONSUMOPROMEDIO1", ConsumoPromedio1)
            ' Formats decimals with "." as the decimal point whatever the thread culture is. For
            ' example, 12.5 becomes "12.5" and not "12,5", which would split into two values
            ' inside the VALUES list.
            Dim inv As Func(Of Decimal, String) = Function(d) d.ToString(CultureInfo.InvariantCulture)
            ' The numeric codes are joined straight into the SQL text. ESTADO is fixed at 1,
            ' FECGRA takes the server time, and CANTIDADSOLICITADA comes from Cantidad through
            ' inv.
            campos = "INSERT INTO ORDENFABRICACION " & _
                     "(CODORDENFABRICACION, FECHA, CODRUBRO, CODLINEA, MODELO, CANTIDADSOLICITADA, OBSERVACION, ESTADO, FECGRA, NUMORDENFABRICACION, CODEMPRESA," & _
                     "CODCURVATALLE, CANTIDAD1, CANTIDAD2, CANTIDAD3," & _
                     "CANTIDAD4,CANTIDAD5,CANTIDAD6,CANTIDAD7,CANTIDAD8,CANTIDAD9, " & _
                     "CANTIDAD10, CANTIDAD11,CANTIDAD12,CANTIDAD13,CANTIDAD14,CANTIDAD15, " & _
                     "CONSUMOPROMEDIO1) " & _
                     "VALUES(" & codigo_orden & ", @FECHA, " & CodRubro & ", " & CodLinea & ", @MODELO" & _
                     ", " & inv(Cantidad) & ", @OBSERVACION, 1, GETDATE(), @NUMORDEN, " & CodEmpresa & " , @CODCURVATALLE" & _
                     ", @CANTIDAD1, @CANTIDAD2, @CANTIDAD3,@CANTIDAD4, @CANTIDAD5" & _
                     ", @CANTIDAD6, @CANTIDAD7, @CANTIDAD8, @CANTIDAD9, @CANTIDAD10" & _
                     ", @CANTIDAD11, @CANTIDAD12, @CANTIDAD13, @CANTIDAD14, @CANTIDAD15 , @CONSUMOPROMEDIO1)"

            cmd.CommandText = campos
            cmd.ExecuteNonQuery()
            campos = ""
            'INSERTAR EN DETALLE DE ORDEN DE FABRICACION
            Dim cantidadTotal = 0
            ' Every qualifying color row adds up to 15 INSERT statements to one batch in campos,
            ' which runs once after the loop.
            For i = 0 To detalles.Rows.Count - 1
                Dim numcolor As String = detalles.Rows(i).Item("COLOR")
                Dim detalle_tagtela As String = detalles.Rows(i).Item("TAGTELA")
                Dim proveedor_pedido As Decimal = 0
                Dim producion_total As Decimal = 0
                Dim cantidad_total As Decimal = 0
                ' Rows whose COLOR is "0" or empty add no lines. Parameter names carry the row
                ' index, so row 2 binds @NUMCOLOR2 and @TAGTELA2, and the names stay unique across
                ' the batch.
                If numcolor <> "0" And numcolor <> "" Then
                    cmd.Parameters.AddWithValue("@NUMCOLOR" & i, numcolor)
                    cmd.Parameters.AddWithValue("@TAGTELA" & i, detalle_tagtela)

                    ' A line is written for size n only when the curve label Tn is not blank and
                    ' the row's TALLEn cell is not DBNull. A quantity of 0 still produces a line.
                    For numtalle As Integer = 1 To 15
                        Dim descripcionTalle As String = ""
                        Dim cantidadTalle As Decimal = 0
                        ' Only the first curve row is read, so dtCurvaTalle must have at least one
                        ' row whenever some detail row has a color. A DBNull label leaves
                        ' descripcionTalle as "", and that size is skipped.
                        If IsDBNull(dtCurvaTalle.Rows(0)("T" & numtalle)) Then
                        Else
                            descripcionTalle = dtCurvaTalle.Rows(0)("T" & numtalle).ToString.Trim()
                        End If
                        If descripcionTalle <> "" Then
                            If IsDBNull(detalles.Rows(i)("TALLE" & numtalle)) Then

                            Else
                                ' Val reads the leading number with "." as the decimal mark: "12"
                                ' gives 12, "3.5" gives 3.5, and text with no leading digits gives
                                ' 0.
                                cantidadTalle = Val(detalles.Rows(i)("TALLE" & numtalle))
                                ' The label for size n is the same for every color row, so one
                                ' @NUMTALLEn is shared across rows. The Contains check stops a
                                ' second row from adding the same parameter name again.
                                If Not cmd.Parameters.Contains("@NUMTALLE" & numtalle) Then
                                    cmd.Parameters.AddWithValue("@NUMTALLE" & numtalle, descripcionTalle)
                                End If
                                ' ORDENGRILLA is fixed at 1, LINEA is the row index i, and
                                ' CODPRODUCTO takes the row's TAGTELA value.
                                campos += "INSERT INTO ORDENFABRICACIONDETALLE (CODORDENFABRICACION, CODEMPRESA, NUMCOLOR, NUMTALLE, CANTIDADTOTAL, FECGRA,ORDENGRILLA,LINEA,CODPRODUCTO,METRAJEACT1,UTILIZADO1,METRAJEACT2,UTILIZADO2," & vbCrLf & _
                                      "                                      METRAJEACT3,UTILIZADO3,METRAJEACT4,UTILIZADO4,METRAJEACT5,UTILIZADO5,METRAJEACT6,UTILIZADO6,METRAJEACT7,UTILIZADO7,METRAJEACT8,UTILIZADO8,METRAJEACT9,UTILIZADO9,METRAJEACT10,UTILIZADO10," & vbCrLf & _
                                      "                                      METRAJEACT11,UTILIZADO11,METRAJEACT12,UTILIZADO12,METRAJEACT13,UTILIZADO13,METRAJEACT14,UTILIZADO14,METRAJEACT15,UTILIZADO15) VALUES (" & codigo_orden & ", " & CodEmpresa & ", @NUMCOLOR" & i & ", @NUMTALLE" & numtalle & ", " & inv(cantidadTalle) & ", GETDATE(),1," & i & ",@TAGTELA" & i & "," & inv(Actual1) & ", " & inv(Utilizado1) & ", " & inv(Actual2) & ", " & inv(Utilizado2) & "," & inv(Actual3) & ", " & inv(Utilizado3) & "," & vbCrLf & _
                                      "                                      " & inv(Actual4) & ", " & inv(Utilizado4) & "," & inv(Actual5) & ", " & inv(Utilizado5) & "," & inv(Actual6) & ", " & inv(Utilizado6) & "," & inv(Actual7) & ", " & inv(Utilizado7) & "," & inv(Actual8) & ", " & inv(Utilizado8) & "," & vbCrLf & _
                                      "                                      " & inv(Actual9) & ", " & inv(Utilizado9) & "," & inv(Actual10) & "," & inv(Utilizado10) & "," & inv(Actual11) & ", " & inv(Utilizado11) & "," & inv(Actual12) & ", " & inv(Utilizado12) & "," & inv(Actual13) & ", " & inv(Utilizado13) & "," & inv(Actual14) & ", " & inv(Utilizado14) & "," & vbCrLf & _
                                      "                                      " & inv(Actual15) & ", " & inv(Utilizado15) & ") "


                            End If
                        End If
                    Next

                End If


            Next
            ' If no row produced a line, campos is empty and ExecuteNonQuery throws. The catch
            ' then rolls back the header too, so an order is saved only with at least one detail
            ' line.
            cmd.CommandText = campos
            cmd.ExecuteNonQuery()
            myTrans.Commit()
            Return codigo_orden
        Catch ex As Exception
            ' The rollback sits in its own Try, so a rollback failure such as a broken connection
            ' does not replace the original error shown below.
            Try
                myTrans.Rollback("InsertarOrdenFabricacion")
            Catch ex2 As Exception
            End Try
            MsgBox(ex.Message)
            Return 0
        Finally
            ' Runs on both the success and the failure path, leaving cmd without parameters and
            ' the connection closed for the next call.
            cmd.Parameters.Clear()
            ser.Cerrar(sqlc)
        End Try
    End Function

    ''' <summary>
    ''' Deletes an adjustment in one transaction. For each line it reverses the stock change at
    ''' codigoSucursal, then deletes the detail and header rows and writes the audit movement. It
    ''' returns True after the commit and False after any error. detalles needs the columns
    ''' Cantidad, Costo, codigo, Descripcion and Codproducto.
    ''' </summary>
    Public Function Eliminar(ByVal codigoAjuste As Long, ByVal codigoSucursal As Long, ByVal detalles As DataTable, _
    ByVal tipoAjuste As Integer, ByVal codEmpresa As Long, _
    ByVal codigoComprobante As Long, _
    ByVal cotizacion1 As String, ByVal cotizacion2 As String, _
    ByVal totalcosto As String, ByVal fechaAjuste As String, _
    ByVal codigoMoneda As Long, ByVal codigoUsuario As Long, ByVal numero As String) As Boolean

        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarAjustes")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Dim titulo As String = ""

        Try

            Dim costo As Double
            Dim can As Double
            Dim estado, sDetalle As String
            For i As Long = 0 To detalles.Rows.Count - 1 'Obtiene los detalles del Ajuste
                ' Expects "," as the decimal mark, and every "." is dropped as a thousands
                ' separator. For example, "1.250,75" becomes "1250.75", which is bound as 1250.75.
                cantidad = detalles.Rows(i).Item("Cantidad")
                cantidad = cantidad.Replace(".", "")
                cantidad = cantidad.Replace(",", ".")

                ' costo and can are Doubles converted implicitly from the cells. They are used
                ' only for the "Costo Item" figure in the audit text.
                costo = detalles.Rows(i).Item("Costo")
                can = detalles.Rows(i).Item("Cantidad")
                'CREO EL DETALLE DE LA DESCRIPCION PARA LA AUDITORIA
                titulo = titulo & " Codigo de Barra: " & detalles.Rows(i).Item("codigo") & " | "
                titulo = titulo & "Descripcion del Producto: " & detalles.Rows(i).Item("Descripcion") & " | "
                titulo = titulo & "Costo de Ajuste: " & detalles.Rows(i).Item("Costo") & " | "
                titulo = titulo & "Cantidad de Ajuste: " & detalles.Rows(i).Item("Cantidad") & " | "
                titulo = titulo & "Costo Item: " & (costo * can)
                ' Type 1 is the "AJUSTE EN MAS" case below, which raised stock, so deleting it
                ' subtracts the quantity. Every other type is added back.
                If tipoAjuste = 1 Then
                    sql = ""
                    sql = "UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD - @CANTIDAD WHERE CODSUCURSAL = " & codigoSucursal & " AND CODPRODUCTO = @CODPRODUCTO"
                Else
                    sql = ""
                    sql = "UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD + @CANTIDAD WHERE CODSUCURSAL = " & codigoSucursal & " AND CODPRODUCTO = @CODPRODUCTO"
                End If
                ' Cleared on every pass because each statement reuses the names @CANTIDAD and
                ' @CODPRODUCTO.
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@CANTIDAD", Decimal.Parse(cantidad, CultureInfo.InvariantCulture))
                cmd.Parameters.AddWithValue("@CODPRODUCTO", detalles.Rows(i).Item("Codproducto"))
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            Next
            cmd.Parameters.Clear()

            sql = ""
            ' Detail rows are removed before the header, so no line is left pointing to a deleted
            ' adjustment.
            sql = "DELETE FROM AJUSTEDETALLE WHERE CODAJUSTE = " & codigoAjuste & ""
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            sql = ""
            sql = "DELETE FROM AJUSTE WHERE CODAJUSTE = " & codigoAjuste & ""
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()


            If tipoAjuste = 1 Then
                estado = "AJUSTE EN MAS"
            Else
                estado = "AJUSTE EN MENOS"
            End If

            'ARMO LA CADENA DE STRING PARA EL DETALLE DEL GRID EN LA AUDITORIA
            sDetalle = "Sucursal :  " & funcion.Descripcion_Tabla("RTRIM(DESSUCURSAL)", "SUCURSAL", "CODSUCURSAL", codigoSucursal, codEmpresa) & " | Detalle de Ajuste: | " & titulo
            'AUDITORIA
            auditoria.InsertarMovimiento("Ajustes", funcion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codigoSucursal, codEmpresa), funcion.Descripcion_Tabla("DESCOMPROBANTE", "TIPOCOMPROBANTE", "CODCOMPROBANTE", codigoComprobante, codEmpresa) & " " & estado & " ", numero & " ", funcion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", codigoMoneda, codEmpresa), cotizacion1, cotizacion2, fechaAjuste, Now.ToShortDateString, sDetalle, totalcosto, CStr(detalles.Rows.Count), 0, 0, 1, codigoUsuario, codEmpresa, cmd)

            myTrans.Commit()
            Return True

        Catch ex As Exception
            Try
                ' Every path through this catch returns False, whether or not the rollback
                ' succeeds.
                myTrans.Rollback("EliminarAjustes")
            Catch ex2 As SqlException
                If Not myTrans.Connection Is Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            cmd.Parameters.Clear()
            ser.Cerrar(sqlc)
        End Try
    End Function

    ''' <summary>
    ''' Replaces an adjustment in one transaction. It undoes the stored stock effect, deletes the
    ''' old lines, updates the header, inserts the new lines, applies their stock effect at
    ''' codigo_sucursal using the new tipoAJUSTE, and writes the audit movement. It returns True on
    ''' commit and False on any error. The detalles columns are those used by Eliminar plus
    ''' costopromedio.
    ''' </summary>
    Public Function Modificar(ByVal cod_Ajuste As Long, ByVal codigo_moneda As Long, _
    ByVal codigo_usuario As Long, ByVal codigo_empresa As Long, ByVal codigo_sucursal As Long, _
    ByVal codigo_comprobante As Long, ByVal numero_AJUSTE As String, ByVal fecha_AJUSTE As String, _
    ByVal cotizacion1 As String, ByVal cotizacion2 As String, ByVal codconcepto As Long, ByVal tipoAJUSTE As Integer, _
    ByVal totalcosto As String, ByVal detalles As DataTable) As Boolean

        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "ModificarAjuste")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try
            Dim titulo As String = ""
            'ELIMINAR DETALLES
            sql = ""
            ' The cursor takes TIPOAJUSTE and CODSUCURSAL from the stored AJUSTE row, not the new ones, so
            ' the old stock effect is undone where and the way it was applied: type 1 lines are subtracted,
            ' others added back. This must run before the DELETE below, which removes the lines it
            ' reads.
            sql = "DECLARE @CODAJUSTE NUMERIC(18) " & _
            "DECLARE @CODPRODUCTO NUMERIC(18) " & _
            "DECLARE @CODSUCURSAL NUMERIC(18) " & _
            "DECLARE @CANTIDAD NUMERIC(18,5) " & _
            "DECLARE @TIPOAJUSTE INTEGER " & _
            "SET @CODSUCURSAL = " & codigo_sucursal & " " & _
            "SET @CODAJUSTE = " & cod_Ajuste & " " & _
            "DECLARE CURSOR_DETALLE CURSOR FOR " & _
            "SELECT AD.CODPRODUCTO,AD.CANTIDADAJUSTE,A.TIPOAJUSTE,A.CODSUCURSAL FROM AJUSTEDETALLE AD, AJUSTE A " & _
            "WHERE AD.CODAJUSTE = @CODAJUSTE " & _
            "AND AD.CODAJUSTE = A.CODAJUSTE " & _
            "OPEN CURSOR_DETALLE " & _
            "FETCH NEXT FROM CURSOR_DETALLE INTO @CODPRODUCTO,@CANTIDAD,@TIPOAJUSTE,@CODSUCURSAL " & _
            "WHILE @@FETCH_STATUS = 0 " & _
            "BEGIN " & _
            "        IF @TIPOAJUSTE = 1 " & _
            "		BEGIN " & _
            "			UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD - @CANTIDAD " & _
            "			WHERE CODPRODUCTO = @CODPRODUCTO AND CODSUCURSAL = @CODSUCURSAL" & _
            "        END " & _
            "	ELSE " & _
            "		BEGIN " & _
            "			UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD + @CANTIDAD " & _
            "			WHERE CODPRODUCTO = @CODPRODUCTO AND CODSUCURSAL = @CODSUCURSAL" & _
            "		        END " & _
            "	FETCH NEXT FROM CURSOR_DETALLE INTO @CODPRODUCTO,@CANTIDAD,@TIPOAJUSTE,@CODSUCURSAL " & _
            "END " & _
            "DEALLOCATE CURSOR_DETALLE "

            ' This batch has no parameters, so anything left on cmd from an earlier call does not
            ' affect it. The Clear further down comes after it.
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = ""
            ' Must run after the cursor batch, which reads these same rows to know what to undo.
            sql = "DELETE FROM AJUSTEDETALLE WHERE CODAJUSTE = " & cod_Ajuste & ""
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            sql = ""
            'ACTUALIZAR TABLA AJUSTE
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@NUMAJUSTE", If(numero_AJUSTE, ""))
            cmd.Parameters.AddWithValue("@FECHAAJUSTE", If(fecha_AJUSTE, ""))
            cmd.Parameters.AddWithValue("@COTIZACION1", cotizacion1)
            cmd.Parameters.AddWithValue("@COTIZACION2", cotizacion2)
            cmd.Parameters.AddWithValue("@TOTALCOSTO", totalcosto)
            ' The new sucursal and TIPOAJUSTE replace the stored ones here, after the cursor has
            ' already used the old values.
            sql = "UPDATE AJUSTE SET " & _
            "CODMONEDA = " & codigo_moneda & ", CODUSUARIO = " & codigo_usuario & ", " & _
            "CODSUCURSAL = " & codigo_sucursal & ", CODCONCEPTO = " & codconcepto & ", " & _
            "CODCOMPROBANTE = " & codigo_comprobante & ", NUMAJUSTE = @NUMAJUSTE, FECHAAJUSTE = @FECHAAJUSTE, " & _
            "TIPOAJUSTE = " & tipoAJUSTE & ", COTIZACION1 = @COTIZACION1, COTIZACION2 = @COTIZACION2, TOTALCOSTOAJUSTE = @TOTALCOSTO, " & _
            "FECGRA = GETDATE() " & _
            "WHERE CODAJUSTE = " & cod_Ajuste & ""

            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            'INSERTAR EN TABLA DETALLE AJUSTE

            'SE INSERTA UNA NUEVO AJUSTEDETALLE
            sql = ""
            Dim costoItem As Double
            Dim can As Double
            Dim estado, sDetalle As String
            ' Builds one INSERT batch with parameter names suffixed by the row index. For example,
            ' row 0 binds @PRODUCTO0 and @CANTIDADAJUSTE0, and the stock loop below refers to
            ' those same names.
            For i As Integer = 0 To detalles.Rows.Count - 1
                cantidad = detalles.Rows(i).Item("Cantidad")
                cantidad = cantidad.Replace(".", "")
                cantidad = cantidad.Replace(",", ".")

                ' Uses the same separator swap as the quantity: "15,5" becomes "15.5", which
                ' parses as 15.5.
                costopromedio = detalles.Rows(i).Item("costopromedio")
                costopromedio = costopromedio.Replace(".", "")
                costopromedio = costopromedio.Replace(",", ".")

                costoItem = detalles.Rows(i).Item("Costo")
                can = detalles.Rows(i).Item("Cantidad")
                titulo = titulo & " Codigo de Barra: " & detalles.Rows(i).Item("codigo") & " | "
                titulo = titulo & "Descripcion del Producto: " & detalles.Rows(i).Item("Descripcion") & " | "
                titulo = titulo & "Costo de Ajuste: " & detalles.Rows(i).Item("Costo") & " | "
                titulo = titulo & "Cantidad de Ajuste: " & detalles.Rows(i).Item("Cantidad") & " | "
                ' costoItem and can are implicit Double conversions used only for the audit text.
                ' The bound cost comes from the string costo, parsed below.
                titulo = titulo & "Costo Item: " & (costoItem * can)

                costo = detalles.Rows(i).Item("Costo")
                costo = costo.Replace(".", "")
                costo = costo.Replace(",", ".")


                sql = sql & "INSERT INTO AJUSTEDETALLE" & _
                "(CODPRODUCTO, CODAJUSTE, CANTIDADAJUSTE, COSTOPROMEDIO, COSTOULTIMO) " & _
                "VALUES (@PRODUCTO" & i & ", " & cod_Ajuste & ", " & _
                "@CANTIDADAJUSTE" & i & ", @COSTOPROMEDIO" & i & ", @COSTOULTIMO" & i & ") " & vbCrLf
                cmd.Parameters.AddWithValue("@PRODUCTO" & i, detalles.Rows(i).Item("Codproducto"))
                cmd.Parameters.AddWithValue("@CANTIDADAJUSTE" & i, Decimal.Parse(cantidad, CultureInfo.InvariantCulture))
                cmd.Parameters.AddWithValue("@COSTOPROMEDIO" & i, Decimal.Parse(costopromedio, CultureInfo.InvariantCulture))
                cmd.Parameters.AddWithValue("@COSTOULTIMO" & i, Decimal.Parse(costo, CultureInfo.InvariantCulture))


            Next
            ' An empty detalles leaves sql empty, so this call throws and the catch rolls back the
            ' whole change. The adjustment must therefore keep at least one line.
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            'CHEQUEO DE DETALLES NUEVAMENTE
            For i As Long = 0 To detalles.Rows.Count - 1 'Obtiene los detalles del ajuste
                cantidad = detalles.Rows(i).Item("Cantidad")
                cantidad = cantidad.Replace(".", "")
                cantidad = cantidad.Replace(",", ".")
                sql = ""
                ' If the branch has no stock row for the product, one is created with STOCKINICIAL
                ' 0 and a signed quantity. For example, type 2 with quantity 3 gives CANTIDAD -3.
                ' Otherwise type 1 adds the quantity and other types subtract it, which mirrors
                ' the reversal done by the cursor.
                sql = "DECLARE @CODPRODUCTO NUMERIC(18) " & _
                 "DECLARE @CODSUCURSAL NUMERIC(18) " & _
                 "DECLARE @TIPOAJUSTE INTEGER " & _
                 "SET @TIPOAJUSTE = " & tipoAJUSTE & " " & _
                 "SET @CODPRODUCTO = @PRODUCTO" & i & " " & _
                 "SET @CODSUCURSAL = " & codigo_sucursal & " " & _
                 "IF NOT EXISTS(SELECT CODPRODUCTO FROM PRODUCTOSUCURSAL " & _
                 "WHERE CODPRODUCTO = @CODPRODUCTO AND CODSUCURSAL = @CODSUCURSAL ) " & _
                 "BEGIN " & _
                 "     IF @TIPOAJUSTE = 1 " & _
                 "         BEGIN " & _
                 "             INSERT INTO PRODUCTOSUCURSAL(CODPRODUCTO,CODSUCURSAL,CANTIDAD,STOCKINICIAL, ULTIMOINVENTARIO,FECGRA )" & _
                 "             VALUES(@CODPRODUCTO,@CODSUCURSAL,@CANTIDADAJUSTE" & i & ",0,@FECHAAJUSTE,GETDATE() ) " & _
                 "         END " & _
                 "     ELSE " & _
                 "         BEGIN " & _
                 "             INSERT INTO PRODUCTOSUCURSAL(CODPRODUCTO,CODSUCURSAL,CANTIDAD,STOCKINICIAL, ULTIMOINVENTARIO,FECGRA )" & _
                 "             VALUES(@CODPRODUCTO,@CODSUCURSAL,-@CANTIDADAJUSTE" & i & ",0,@FECHAAJUSTE,GETDATE() ) " & _
                 "         END " & _
                 "END " & _
                 "ELSE " & _
                 "BEGIN " & _
                 "     IF @TIPOAJUSTE = 1 " & _
                 "         BEGIN " & _
                 "             UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD + @CANTIDADAJUSTE" & i & " " & _
                 "             WHERE CODPRODUCTO = @CODPRODUCTO AND CODSUCURSAL = @CODSUCURSAL " & _
                 "         END " & _
                 "     ELSE " & _
                 "         BEGIN " & _
                 "              UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD - @CANTIDADAJUSTE" & i & " " & _
                 "              WHERE CODPRODUCTO = @CODPRODUCTO AND CODSUCURSAL = @CODSUCURSAL " & _
                 "         END " & _
                 "END " & _
                 "" 'UPDATE DE STOCK DEL PRODUCTO DE ACUERDO A LA SUCURSAL
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            Next
            ' The @...i parameters are no longer needed after this loop.
            cmd.Parameters.Clear()

            If tipoAJUSTE = 1 Then
                estado = "AJUSTE EN MAS"
            Else
                estado = "AJUSTE EN MENOS"
            End If

            'ARMO LA CADENA DE STRING PARA EL DETALLE DEL GRID EN LA AUDITORIA
            sDetalle = "Sucursal :  " & funcion.Descripcion_Tabla("RTRIM(DESSUCURSAL)", "SUCURSAL", "CODSUCURSAL", codigo_sucursal, codigo_empresa) & " | Detalle de Venta: | " & titulo
            'AUDITORIA
            auditoria.InsertarMovimiento("Ajustes", funcion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codigo_sucursal, codigo_empresa), funcion.Descripcion_Tabla("DESCOMPROBANTE", "TIPOCOMPROBANTE", "CODCOMPROBANTE", codigo_comprobante, codigo_empresa) & " " & estado & " ", numero_AJUSTE & " ", funcion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", codigo_moneda, codigo_empresa), cotizacion1, cotizacion2, fecha_AJUSTE, Now.ToShortDateString, sDetalle, totalcosto, CStr(detalles.Rows.Count), 0, 1, 0, codigo_usuario, codigo_empresa, cmd)
            myTrans.Commit()
            Return True
        Catch ex As Exception
            ' Shows the full exception, including its stack trace, before trying the rollback.
            MsgBox(ex.ToString)
            Try
                myTrans.Rollback("ModificarAjuste")
            Catch ex2 As SqlException
                ' Every path through this catch ends by returning False. This message only reports
                ' a rollback that itself failed.
                MsgBox(ex2.ToString)
                If Not myTrans.Connection Is Nothing Then
                    Return False
                End If
            End Try

            Return False
        Finally
            cmd.Parameters.Clear()
            sqlc.Close()
            ser.Cerrar(sqlc)
        End Try
    End Function

    ''' <summary>
    ''' Returns the company's adjustment codes in the shared dtCodigo. An error is shown in a message,
    ''' leaving the table empty or partly filled.
    ''' </summary>
    Public Function DsRecorrerCodigo(ByVal codigo_empresa As Long) As DataTable
        ser.Abrir(sqlc)
        dtCodigo.Rows.Clear()
        sql = ""
        sql = "SELECT CODAJUSTE FROM AJUSTE WHERE CODEMPRESA = " & codigo_empresa & ""
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtCodigo)
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtCodigo
    End Function

    ''' <summary>
    ''' Same as DsRecorrerCodigo, but limited to one branch. The branch code is bound as a string
    ''' parameter, and SQL Server converts it to the column's type when comparing.
    ''' </summary>
    Public Function DsRecorrerCodigoSucursalPertenece(ByVal codigo_empresa As Long, ByVal codSucursalPertenece As String) As DataTable
        ser.Abrir(sqlc)
        dtCodigo.Rows.Clear()
        sql = ""
        sql = "SELECT codajuste FROM ajuste WHERE codempresa = " & codigo_empresa & " AND codsucursal = @CODSUCURSALPERTENECE"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@CODSUCURSALPERTENECE", codSucursalPertenece)
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtCodigo)
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            cmd.Parameters.Clear()
            ser.Cerrar(sqlc)
        End Try
        Return dtCodigo
    End Function


    ''' <summary>
    ''' Runs the same query as DsRecorrerDescripcion and fills the same dtDescripcion table.
    ''' </summary>
    Public Function DsRecorrerDescripcion_ANTES(ByVal codigoAjuste As Long) As DataTable
        ser.Abrir(sqlc)
        dtDescripcion.Rows.Clear()
        sql = ""
        sql = " SELECT S.CODSUCURSAL, RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS DESSUCURSAL,  TC.CODCOMPROBANTE, RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTE, " & _
        " A.NUMAJUSTE, CONVERT(VARCHAR(10), A.FECHAAJUSTE, 103) AS FECHAAJUSTE, " & _
        " C.CODCONCEPTO, RTRIM(C.NUMCONCEPTO) AS NUMCONCEPTO, RTRIM(C.DESCONCEPTO) AS DESCONCEPTO, " & _
        " A.TIPOAJUSTE, A.COTIZACION1, A.COTIZACION2, " & _
        " M.CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, " & _
        " RTRIM(U.DESUSUARIO) AS USUARIO " & _
        " FROM AJUSTE A INNER JOIN SUCURSAL S ON A.CODSUCURSAL = S.CODSUCURSAL " & _
        " INNER JOIN TIPOCOMPROBANTE TC ON A.CODCOMPROBANTE = TC.CODCOMPROBANTE " & _
        " INNER JOIN CONCEPTO C ON A.CODCONCEPTO = C.CODCONCEPTO " & _
        " INNER JOIN MONEDA M ON A.CODMONEDA = M.CODMONEDA " & _
        " INNER JOIN USUARIO U ON A.CODUSUARIO = U.CODUSUARIO " & _
        " WHERE CODAJUSTE = " & codigoAjuste & ""
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtDescripcion)
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtDescripcion
    End Function

    ''' <summary>
    ''' Returns the header of one adjustment with its branch, voucher type, concept, currency and
    ''' user descriptions. FECHAAJUSTE comes back as dd/mm/yyyy text from style 103. Because the
    ''' joins are inner joins, a missing related row gives an empty table.
    ''' </summary>
    Public Function DsRecorrerDescripcion(ByVal codigoAjuste As Long) As DataTable
        ser.Abrir(sqlc)
        dtDescripcion.Rows.Clear()
        sql = ""
        sql = " SELECT S.CODSUCURSAL, RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS DESSUCURSAL,  TC.CODCOMPROBANTE, RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTE, " & _
        " A.NUMAJUSTE, CONVERT(VARCHAR(10), A.FECHAAJUSTE, 103) AS FECHAAJUSTE, " & _
        " C.CODCONCEPTO, RTRIM(C.NUMCONCEPTO) AS NUMCONCEPTO, RTRIM(C.DESCONCEPTO) AS DESCONCEPTO, " & _
        " A.TIPOAJUSTE, A.COTIZACION1, A.COTIZACION2, " & _
        " M.CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, " & _
        " RTRIM(U.DESUSUARIO) AS USUARIO " & _
        " FROM AJUSTE A INNER JOIN SUCURSAL S ON A.CODSUCURSAL = S.CODSUCURSAL " & _
        " INNER JOIN TIPOCOMPROBANTE TC ON A.CODCOMPROBANTE = TC.CODCOMPROBANTE " & _
        " INNER JOIN CONCEPTO C ON A.CODCONCEPTO = C.CODCONCEPTO " & _
        " INNER JOIN MONEDA M ON A.CODMONEDA = M.CODMONEDA " & _
        " INNER JOIN USUARIO U ON A.CODUSUARIO = U.CODUSUARIO " & _
        " WHERE CODAJUSTE = " & codigoAjuste & ""
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtDescripcion)
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtDescripcion
    End Function

    Public Function DsRecorrerDetalle(ByVal codigoAjuste As Long) As DataTable
        ser.Abrir(sqlc)
        dtDetalle.Rows.Clear()
        sql = ""
        ' Lines come back in LINEANUMERO order. A null COSTOPROMEDIO reads as 0 and a null
        ' DESPRODUCTO reads as an empty string. The join to PRODUCTOS leaves out lines whose
        ' product is missing.
        sql = "SELECT V.CODAJUSTE, V.CODPRODUCTO, V.CANTIDADAJUSTE, ISNULL(V.COSTOPROMEDIO,0) AS COSTOPROMEDIO, V.COSTOULTIMO, " & _
        "RTRIM(P.CODIGOBARRA) AS CODIGOBARRA, ISNULL(RTRIM(P.DESPRODUCTO),'') AS DESPRODUCTO, " & _
        "P.CODMONEDA, P.CODIVA,P.CODLINEA AS CODLINEA " & _
         "FROM AJUSTEDETALLE V, PRODUCTOS P " & _
        "WHERE V.CODAJUSTE = " & codigoAjuste & " " & _
        "AND V.CODPRODUCTO = P.CODPRODUCTO " & _
        "ORDER BY LINEANUMERO"
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtDetalle)
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtDetalle
    End Function

    Public Function ProductoDatos(ByVal codigoProducto As Long) As DataTable
        ser.Abrir(sqlc)
        dtProducto.Rows.Clear()
        sql = ""
        ' COSTOPP is read as 0 when it is null. An unknown product code gives an empty table.
        sql = "SELECT RTRIM(DESPRODUCTO) AS DESPRODUCTO, CODMONEDA, COSTOANTERIOR, ULTIMOCOSTO, ISNULL(COSTOPP, 0) AS COSTOPP FROM PRODUCTOS WHERE CODPRODUCTO = " & codigoProducto & " "
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtProducto)
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtProducto
    End Function

    ''' <summary>
    ''' Returns the stock quantity for the product at the branch. It returns 0 when no row exists or
    ''' when any error occurs, and no message is shown.
    ''' </summary>
    Public Function ProductoSucursal(ByVal codigoProducto As Long, ByVal codigoSucursal As Long) As Decimal
        ser.Abrir(sqlc)
        sql = ""
        sql = "SELECT PS.CANTIDAD FROM PRODUCTOSUCURSAL PS " & _
        "WHERE PS.CODPRODUCTO = " & codigoProducto & " " & _
        "AND PS.CODSUCURSAL = " & codigoSucursal & " "
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            dr = cmd.ExecuteReader
            If dr.HasRows Then
                dr.Read()
                ' A Return inside Try still runs Finally, so the reader is closed and the
                ' connection released before the value reaches the caller.
                Return dr("CANTIDAD")
            Else
                Return CDec(0)
            End If
        Catch ex As Exception
            Return CDec(0)
        Finally
            If dr IsNot Nothing Then dr.Close()
            ser.Cerrar(sqlc)
        End Try
    End Function
    ''' <summary>
    ''' Reads one size curve by code, even though the argument is named codigo_color. The T1 to T15
    ''' columns it returns are the labels Insertar reads from row 0 of dtCurvaTalle. The result goes
    ''' into the shared dtDescripcion.
    ''' </summary>
    Public Function DsRecorrerCodigoCurvaTalle(ByVal codigo_color As String) As DataTable
        dtDescripcion.Rows.Clear()
        ser.Abrir(sqlc)
        sql = ""

        sql = "SELECT NUMCURVATALLE AS NUMCURVATALLE,RTRIM(DESCRIPCION) AS DESCRIPCION,T1,T2,T3,T4,T5,T6,T7,T8,T9,T10,T11,T12,T13,T14,T15 FROM CURVA_TALLE WHERE CODCURVATALLE = @CODCURVATALLE "
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@CODCURVATALLE", codigo_color)

        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtDescripcion)
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            cmd.Parameters.Clear()
            ser.Cerrar(sqlc)
        End Try
        Return dtDescripcion
    End Function

#End Region

End Class
