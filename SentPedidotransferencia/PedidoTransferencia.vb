' Records inventory adjustments in SQL Server and applies them to branch stock. It writes an
' AJUSTE header, AJUSTEDETALLE lines and quantities in PRODUCTOSUCURSAL, which is keyed by
' product, roll and branch. Insertar, Modificar and Eliminar each open the shared connection and
' start a named transaction on it. They bind the shared command to that transaction and send every
' statement and the audit entry through that one command, then commit, or roll back on any
' exception. The read methods reuse the same connection, command and class-level DataTables, so
' one instance must not run two calls at once. Quantities and costs arrive as text with "."
' grouping and "," decimals and are normalised before parsing.
Imports System.Data.SqlClient
Public Class PedidoTransferencia
    Dim funcion As Funcion.Funcion = New Funcion.Funcion
    Dim auditoria As SentAuditoria.Auditoria = New SentAuditoria.Auditoria
    ''' <summary>
    ''' ser.Abrir is called on sqlc before every transaction or query, and ser.Cerrar is called in
    ''' every Finally. The other two helpers supply description lookups and the audit write.
    ''' </summary>
    Dim ser As BD.ABD = New BD.ABD
    ''' <summary>
    ''' These ADO.NET objects are fields, not locals. Whatever one method leaves in cmd.Parameters
    ''' or dr is still there when the next method on this instance starts, which is why most methods
    ''' clear the parameters first.
    ''' </summary>
    Dim sqlc As SqlConnection
    Dim cmd As SqlCommand
    Dim myTrans As SqlClient.SqlTransaction
    Dim sql As String
    Dim dr As SqlDataReader
    Dim da As SqlDataAdapter
    ''' <summary>
    ''' These are scratch text buffers, overwritten for each detail row while its quantity and costs
    ''' are normalised.
    ''' </summary>
    Dim cantidad, costopromedio, costo As String
    ''' <summary>
    ''' Each read method clears and refills one of these tables and returns the same instance every
    ''' time. A caller holding an earlier result sees it replaced by the next call of that method.
    ''' </summary>
    Dim dtCodigo As DataTable = New DataTable("CODIGO")
    Dim dtDescripcion As DataTable = New DataTable("DESCRIPCION")
    Dim dtProducto As DataTable = New DataTable("PRODUCTO")
    Dim dtDetalle As DataTable = New DataTable("DETALLE")

    ''' <summary>
    ''' The connection is created without a connection string. It only becomes usable once ser.Abrir
    ''' has been given it.
    ''' </summary>
    Sub New()
        cmd = New SqlCommand
        sqlc = New SqlConnection
    End Sub

    Private Sub FijarParametro(ByVal nombre As String, ByVal valor As Object)
        If cmd.Parameters.Contains(nombre) Then cmd.Parameters.RemoveAt(nombre)
        cmd.Parameters.AddWithValue(nombre, valor)
    End Sub

    ''' <summary>
    ''' Callers have already removed "." and turned "," into ".", so the invariant culture reads "."
    ''' as the decimal point whatever the machine's culture. For example, "1.234,50" becomes
    ''' "1234,50", then "1234.50", then 1234.50. Empty or non-numeric text throws a FormatException,
    ''' which reaches the caller's Catch and rolls the whole transaction back.
    ''' </summary>
    Private Function ValorNumerico(ByVal texto As String) As Decimal
        Return Decimal.Parse(texto, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Saves a new adjustment in one transaction and returns its CODAJUSTE. The header batch runs
    ''' first, then a single batch for all lines, then one stock batch per line, then the audit,
    ''' then the commit. Any failure shows the exception in a message box, rolls back and returns 0.
    ''' </summary>
    Public Function Insertar(ByVal codSucursalPertenece As Long, _
                             ByVal codigoMoneda As Long, _
                             ByVal codigoUsuario As Long, _
                             ByVal codigoEmpresa As Long, _
                             ByVal codigoSucursal As Integer, _
                             ByVal codigoComprobante As Integer, _
                             ByVal numeroAjuste As String, _
                             ByVal fechaAjuste As String, _
                             ByVal cotizacion1 As String, _
                             ByVal cotizacion2 As String, _
                             ByVal codConcepto As Integer, _
                             ByVal tipoAjuste As Integer, _
                             ByVal totalCosto As String, _
                             ByVal detalles As DataTable, ByVal codigo_ip As String) As Long

        ' The connection must be open before BeginTransaction. The name "InsertarAjustes" is the
        ' one passed to Rollback in the Catch.
        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarAjustes")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Dim mensajeProducto As String = ""
        Try
            sql = ""
            ' The number passed in is only a starting point. While an AJUSTE row with the same
            ' NUMAJUSTE and CODCOMPROBANTE exists, it is raised by one. If 150 is requested and
            ' 150 and 151 are taken, 152 is stored and returned as NUMERO. The text must be
            ' numeric because it is assigned to an INTEGER, which drops leading zeros: "0150" is
            ' stored as 150. CODAJUSTE is MAX + 1, so it is 1 on an empty table, and its lock hints
            ' make a second adjustment wait for this one's commit. DETPC.ULTIMO is set for this IP
            ' and codSucursalPertenece, not for codigoSucursal.
            sql = "DECLARE @EXISTE INTEGER, @CONDICION INTEGER, @NUMEROCOMPROBANTE INTEGER, @NUMORDEN VARCHAR(20), @CODIGO AS NUMERIC(18) SET @CODIGO = (SELECT ISNULL(MAX(CODAJUSTE), 0) + 1 FROM AJUSTE WITH (UPDLOCK, HOLDLOCK)) SET @CONDICION = 10 SET @NUMORDEN = @NUMEROAJUSTE /* (SELECT ISNULL(D.ULTIMO+1,1) AS ULTIMO FROM DETPC D WHERE D.CODEMPRESA = " & codigoEmpresa & " AND D.CODSUCURSAL = " & codSucursalPertenece & " AND D.IP = @IP AND D.CODCOMPROBANTE = " & codigoComprobante & ")*/ WHILE @CONDICION = 10 " & "	BEGIN " & "		SELECT @EXISTE=ISNULL(MAX(CODAJUSTE),0) FROM AJUSTE " & _
                  "       WHERE NUMAJUSTE = @NUMORDEN AND CODCOMPROBANTE = " & codigoComprobante & " " & "		IF @EXISTE = 0 " & "			BEGIN " & "				SET @NUMEROCOMPROBANTE = @NUMORDEN " & "				SET @CONDICION=20 " & "			END " & "		ELSE " & "			BEGIN " & "				SET @NUMORDEN=@NUMORDEN + 1 " & "			END " & "		END " & _
                  "INSERT INTO AJUSTE(CODAJUSTE, CODMONEDA, CODUSUARIO, CODEMPRESA, CODSUCURSAL, CODCOMPROBANTE, NUMAJUSTE, FECHAAJUSTE, CODCONCEPTO, TIPOAJUSTE, COTIZACION1, COTIZACION2, TOTALCOSTOAJUSTE, FECGRA) " & _
                  " VALUES (@CODIGO," & codigoMoneda & ", " & codigoUsuario & ", " & codigoEmpresa & ", " & codigoSucursal & ", " & codigoComprobante & ",  @NUMEROCOMPROBANTE, @FECHAAJUSTE, " & codConcepto & ", " & tipoAjuste & ", @COTIZACION1, @COTIZACION2, @TOTALCOSTO, GETDATE()) " & _
                  "UPDATE DETPC SET ULTIMO =  @NUMEROCOMPROBANTE WHERE IP = @IP AND CODEMPRESA = " & codigoEmpresa & " AND CODSUCURSAL = " & codSucursalPertenece & " AND CODCOMPROBANTE = " & codigoComprobante & " SELECT @CODIGO AS CODIGO, @NUMEROCOMPROBANTE AS NUMERO "

            cmd.CommandText = sql
            ' This clears parameters left over from an earlier call on this instance. Null strings
            ' are sent as empty strings. The server converts these text values to the column
            ' types, so their format must be one the server accepts.
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@NUMEROAJUSTE", If(numeroAjuste, ""))
            cmd.Parameters.AddWithValue("@IP", If(codigo_ip, ""))
            cmd.Parameters.AddWithValue("@FECHAAJUSTE", If(fechaAjuste, ""))
            cmd.Parameters.AddWithValue("@COTIZACION1", If(cotizacion1, ""))
            cmd.Parameters.AddWithValue("@COTIZACION2", If(cotizacion2, ""))
            cmd.Parameters.AddWithValue("@TOTALCOSTO", If(totalCosto, ""))
            ' The whole header batch runs here, and the reader sees only its final SELECT. The
            ' reader is closed before the next command because this connection cannot run another
            ' command while a reader is open on it.
            dr = cmd.ExecuteReader()
            Dim codigoAjuste As Long
            Dim numeroAjusteGuardado As String
            If dr.HasRows Then
                dr.Read()
                codigoAjuste = dr.Item("CODIGO")
                numeroAjusteGuardado = dr.Item("NUMERO")
                dr.Close()
            End If
            sql = ""

            Dim i As Integer
            For i = 0 To detalles.Rows.Count - 1
                ' Quantity text is normalised for ValorNumerico: "1.250,5" becomes "1250,5" and
                ' then "1250.5".
                cantidad = detalles.Rows(i).Item("Cantidad")
                cantidad = cantidad.Replace(".", "")
                cantidad = cantidad.Replace(",", ".")
                costopromedio = detalles.Rows(i).Item("costopromedio")
                costopromedio = costopromedio.Replace(".", "")
                costopromedio = costopromedio.Replace(",", ".")
                ' These three values are converted by VB from the cell's own value using the
                ' current culture, not through ValorNumerico. The cost and quantity feed only the
                ' audit text, where "Costo Item" is their product, for example 2.5 × 4 = 10.
                Dim nrorollo As Double = detalles.Rows(i).Item("nrorollo")
                Dim costoitem As Double = detalles.Rows(i).Item("Costo")
                Dim cantidadItem As Double = detalles.Rows(i).Item("Cantidad")
                mensajeProducto = mensajeProducto & " Codigo de Barra: " & detalles.Rows(i).Item("codigo") & " | "
                mensajeProducto = mensajeProducto & "Descripcion del Producto: " & detalles.Rows(i).Item("Descripcion") & " | "
                mensajeProducto = mensajeProducto & "Costo de Ajuste: " & detalles.Rows(i).Item("Costo") & " | "
                mensajeProducto = mensajeProducto & "Cantidad de Ajuste: " & detalles.Rows(i).Item("Cantidad") & " | "
                mensajeProducto = mensajeProducto & "Costo Item: " & costoitem * cantidadItem
                costo = detalles.Rows(i).Item("Costo")
                costo = costo.Replace(".", "")
                costo = costo.Replace(",", ".")
                ' Each row adds one INSERT to a single batch. Its parameter names carry the row
                ' index so rows don't collide: row 0 uses @CANTIDADITEM0 and row 1 uses
                ' @CANTIDADITEM1. LINEANUMERO is the zero-based row index, which DsRecorrerDetalle
                ' orders by. codigoAjuste and nrorollo are written into the text as literals.
                sql = sql & "INSERT INTO AJUSTEDETALLE(CODPRODUCTO, CODAJUSTE, CANTIDADAJUSTE, COSTOPROMEDIO, COSTOULTIMO, LINEANUMERO,NROROLLO) VALUES (@CODPRODUCTOITEM" & i & ", " & _
                    codigoAjuste & ", " & _
                        "" & _
                        "@CANTIDADITEM" & i & ", " & _
                        "@COSTOPROMEDIOITEM" & i & ", " & _
                        "@COSTOITEM" & i & ", " & _
                        i & ", " & _
                        nrorollo & ") "
                ' The header's parameters were not cleared, so they stay bound alongside these.
                ' Each row adds four parameters to the same command, and SQL Server accepts at
                ' most 2100 parameters in one request.
                FijarParametro("@CODPRODUCTOITEM" & i, detalles.Rows(i).Item("Codproducto"))
                FijarParametro("@CANTIDADITEM" & i, ValorNumerico(cantidad))
                FijarParametro("@COSTOPROMEDIOITEM" & i, ValorNumerico(costopromedio))
                FijarParametro("@COSTOITEM" & i, ValorNumerico(costo))

            Next

            ' All line inserts run in one round trip. With an empty detalles the command text is
            ' empty, so SqlCommand throws, the transaction is rolled back and the method returns
            ' 0.
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            Dim j As Long
            ' Runs one batch per line to move branch stock. If no PRODUCTOSUCURSAL row exists for
            ' the product, roll and branch, it inserts one with STOCKINICIAL 0. Otherwise it adds
            ' or subtracts. A tipoAjuste of 1 adds and any other value subtracts. Example: stock
            ' 10 with a quantity of 3 gives 13 for type 1 and 7 for type 2. With no row, type 2
            ' creates a row holding -3.
            For j = 0 To detalles.Rows.Count - 1
                cantidad = detalles.Rows(j).Item("Cantidad")
                cantidad = cantidad.Replace(".", "")
                cantidad = cantidad.Replace(",", ".")
                Dim nrorollo As Double = detalles.Rows(j).Item("nrorollo")
                sql = ""
                ' @FECHAAJUSTE is not rebound in this loop. The CAST uses the value bound for the
                ' header, which is still in cmd.Parameters because nothing cleared it in between.
                sql = "DECLARE @CODPRODUCTO NUMERIC(18) DECLARE @CODSUCURSAL NUMERIC(18) " & _
                    "DECLARE @TIPOAJUSTE INTEGER DECLARE @NNrollo NUMERIC(18) " & _
                    "SET @TIPOAJUSTE = " & tipoAjuste & " SET @CODPRODUCTO = @CODPRODUCTOITEM " & _
                    "SET @NNrollo = @NROROLLOITEM " & _
                    "SET @CODSUCURSAL = " & codigoSucursal & " " & _
                    "IF Not EXISTS(SELECT CODPRODUCTO FROM PRODUCTOSUCURSAL " & _
                    "WHERE CODPRODUCTO = @CODPRODUCTO AND NROROLLO = @NNrollo AND CODSUCURSAL = @CODSUCURSAL ) " & _
                    "BEGIN " & _
                    "     IF @TIPOAJUSTE = 1 " & _
                    "         BEGIN " & _
                    "             INSERT INTO PRODUCTOSUCURSAL(CODPRODUCTO,CODSUCURSAL,CANTIDAD,STOCKINICIAL, ULTIMOINVENTARIO, FECGRA,nrorollo )" & _
                    "             VALUES(@CODPRODUCTO,@CODSUCURSAL,@CANTIDADITEM,0, CAST(@FECHAAJUSTE AS DATETIME), GETDATE(),@NNrollo ) " & _
                    "         END " & _
                    "     ELSE " & _
                    "         BEGIN " & _
                    "             INSERT INTO PRODUCTOSUCURSAL(CODPRODUCTO,CODSUCURSAL,CANTIDAD,STOCKINICIAL, ULTIMOINVENTARIO, FECGRA,nrorollo )" & _
                    "             VALUES(@CODPRODUCTO,@CODSUCURSAL,-@CANTIDADITEM,0, CAST(@FECHAAJUSTE AS DATETIME), GETDATE(),@NNrollo ) " & _
                    "         END " & _
                    "END " & _
                    "ELSE " & _
                    "BEGIN " & _
                    "     IF @TIPOAJUSTE = 1 " & _
                    "         BEGIN " & _
                    "             UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD + @CANTIDADITEM " & _
                    "             WHERE CODPRODUCTO = @CODPRODUCTO AND NROROLLO = @NNrollo AND CODSUCURSAL = @CODSUCURSAL " & _
                    "         END " & _
                    "     ELSE " & _
                    "         BEGIN " & _
                    "              UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD - @CANTIDADITEM " & _
                    "              WHERE CODPRODUCTO = @CODPRODUCTO AND NROROLLO = @NNrollo AND CODSUCURSAL = @CODSUCURSAL " & _
                    "         END " & _
                    "END "
                ' DataRow column lookup falls back to a case-insensitive match, so "CODPRODUCTO"
                ' finds the "Codproducto" column used earlier. Because FijarParametro replaces by
                ' name, each pass sends only the current row's values for these three unsuffixed
                ' names.
                FijarParametro("@CODPRODUCTOITEM", detalles.Rows(j).Item("CODPRODUCTO"))
                FijarParametro("@NROROLLOITEM", detalles.Rows(j).Item("NROROLLO"))
                FijarParametro("@CANTIDADITEM", ValorNumerico(cantidad))
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            Next
            ' Clearing here means cmd reaches the audit call with none of the parameters left from
            ' the header, line and stock steps.
            cmd.Parameters.Clear()
            Dim tipo, descrip As String

            ' The label follows the same test as the stock batches: 1 is labelled as an increase
            ' and every other value as a decrease.
            If tipoAjuste = 1 Then
                tipo = "AJUSTE EN MAS"
            Else
                tipo = "AJUSTE EN MENOS"
            End If
            descrip = "Sucursal :  " & funcion.Descripcion_Tabla("RTRIM(DESSUCURSAL)", "SUCURSAL", "CODSUCURSAL", codigoSucursal, codigoEmpresa) & " | Detalle de Ajuste: | " & mensajeProducto
            ' The audit call receives cmd, which still carries this transaction. Commit runs only
            ' after the call returns, so an exception in the audit rolls back the whole
            ' adjustment. The audit records numeroAjusteGuardado, which is the number actually stored.
            ' The three flags after the row count are 1,0,0 here, 0,1,0 in Modificar and 0,0,1 in
            ' Eliminar.
            auditoria.InsertarMovimiento("Ajustes", funcion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codigoSucursal, codigoEmpresa), funcion.Descripcion_Tabla("DESCOMPROBANTE", "TIPOCOMPROBANTE", "CODCOMPROBANTE", codigoComprobante, codigoEmpresa) & " " & tipo & " ", numeroAjusteGuardado & " ", funcion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", codigoMoneda, codigoEmpresa), cotizacion1, cotizacion2, fechaAjuste, Now.ToShortDateString(), descrip, totalCosto, detalles.Rows.Count, 1, 0, 0, codigoUsuario, codigoEmpresa, cmd)

            myTrans.Commit()
            Return codigoAjuste
        Catch ex As Exception
            MsgBox(ex.ToString())
            Try
                myTrans.Rollback("InsertarAjustes")
            Catch ex2 As SqlException
                MsgBox(ex2.ToString())
                If Not myTrans.Connection Is Nothing Then
                    Return 0
                End If
            End Try
            Return 0
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function

    ''' <summary>
    ''' Deletes an adjustment: it reverses the stock, deletes the lines, then deletes the header,
    ''' all in one transaction. Stock is reversed from the detalles (Insertar's columns, roll included) and tipoAjuste passed in, not
    ''' from the stored lines, so they must match what was saved or the branch stock drifts. On
    ''' failure it returns False without showing the error.
    ''' </summary>
    Public Function Eliminar(ByVal codigoAjuste As Long, _
                             ByVal codigoSucursal As Long, _
                             ByVal detalles As DataTable, _
                             ByVal tipoAjuste As Integer, _
                             ByVal codEmpresa As Long, _
                             ByVal codigoComprobante As Long, _
                             ByVal cotizacion1 As String, _
                             ByVal cotizacion2 As String, _
                             ByVal totalcosto As String, _
                             ByVal fechaAjuste As String, _
                             ByVal codigoMoneda As Long, _
                             ByVal codigoUsuario As Long, _
                             ByVal numero As String) As Boolean
        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarAjustes")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Dim mensajeProducto As String = ""
        Try
            ' This clears parameters left by an earlier call so only this loop's three names are
            ' bound.
            cmd.Parameters.Clear()
            Dim i As Long
            ' Each line is undone with the opposite sign of tipoAjuste: type 1 subtracts and any
            ' other type adds back. Example: a stored increase of 5 on a stock of 12 leaves 7.
            ' When no PRODUCTOSUCURSAL row matches the product, roll and branch, the UPDATE
            ' changes nothing and no row is created.
            For i = 0 To detalles.Rows.Count - 1
                cantidad = detalles.Rows(i).Item("Cantidad")
                cantidad = cantidad.Replace(".", "")
                cantidad = cantidad.Replace(",", ".")
                Dim costoitem As Double = detalles.Rows(i).Item("Costo")
                Dim cantidadItem As Double = detalles.Rows(i).Item("Cantidad")
                mensajeProducto = mensajeProducto & " Codigo de Barra: " & detalles.Rows(i).Item("codigo") & " | "
                mensajeProducto = mensajeProducto & "Descripcion del Producto: " & detalles.Rows(i).Item("Descripcion") & " | "
                mensajeProducto = mensajeProducto & "Costo de Ajuste: " & detalles.Rows(i).Item("Costo") & " | "
                mensajeProducto = mensajeProducto & "Cantidad de Ajuste: " & detalles.Rows(i).Item("Cantidad") & " | "
                mensajeProducto = mensajeProducto & "Costo Item: " & costoitem * cantidadItem
                If tipoAjuste = 1 Then
                    sql = ""
                    sql = "UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD - @CANTIDADITEM WHERE CODSUCURSAL = " & codigoSucursal & " AND CODPRODUCTO = @CODPRODUCTOITEM AND NROROLLO = @NROROLLOITEM"
                Else
                    sql = ""
                    sql = "UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD + @CANTIDADITEM WHERE CODSUCURSAL = " & codigoSucursal & " AND CODPRODUCTO = @CODPRODUCTOITEM AND NROROLLO = @NROROLLOITEM"
                End If
                FijarParametro("@CANTIDADITEM", ValorNumerico(cantidad))
                FijarParametro("@CODPRODUCTOITEM", detalles.Rows(i).Item("Codproducto"))
                FijarParametro("@NROROLLOITEM", detalles.Rows(i).Item("Nrorollo"))
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()

            Next
            ' Lines are deleted before the header, so at no point does an AJUSTEDETALLE row refer
            ' to a missing AJUSTE row. Both deletes use the literal codigoAjuste and need no
            ' parameters.
            cmd.Parameters.Clear()
            sql = ""
            sql = "DELETE FROM AJUSTEDETALLE WHERE CODAJUSTE = " & codigoAjuste & ""
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            sql = ""
            sql = "DELETE FROM AJUSTE WHERE CODAJUSTE = " & codigoAjuste & ""
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            Dim tipo, descrip As String
            If tipoAjuste = 1 Then
                tipo = "AJUSTE EN MAS"
            Else
                tipo = "AJUSTE EN MENOS"
            End If
            descrip = "Sucursal :  " & funcion.Descripcion_Tabla("RTRIM(DESSUCURSAL)", "SUCURSAL", "CODSUCURSAL", codigoSucursal, codEmpresa) & " | Detalle de Ajuste: | " & mensajeProducto
            auditoria.InsertarMovimiento("Ajustes", funcion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codigoSucursal, codEmpresa), funcion.Descripcion_Tabla("DESCOMPROBANTE", "TIPOCOMPROBANTE", "CODCOMPROBANTE", codigoComprobante, codEmpresa) & " " & tipo & " ", numero & " ", funcion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", codigoMoneda, codEmpresa), cotizacion1, cotizacion2, fechaAjuste, Now.ToShortDateString(), descrip, totalcosto, detalles.Rows.Count, 0, 0, 1, codigoUsuario, codEmpresa, cmd)

            myTrans.Commit()
            Return True
        Catch ex As Exception
            Try
                myTrans.Rollback("EliminarAjustes")
            Catch ex2 As SqlException
                If Not myTrans.Connection Is Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function

    ''' <summary>
    ''' Rewrites an existing adjustment in one transaction. It undoes the stored lines' stock effect
    ''' and deletes those lines. It then updates the header, inserts the new lines, applies their
    ''' stock effect and writes the audit. NUMAJUSTE is stored exactly as passed, with none of the
    ''' free-number search Insertar does. It returns True on commit, or False after showing the
    ''' error and rolling back.
    ''' </summary>
    Public Function Modificar(ByVal cod_Ajuste As Long, _
                               ByVal codigo_moneda As Long, _
                               ByVal codigo_usuario As Long, _
                               ByVal codigo_empresa As Long, _
                               ByVal codigo_sucursal As Long, _
                               ByVal codigo_comprobante As Long, _
                               ByVal numero_AJUSTE As String, _
                               ByVal fecha_AJUSTE As String, _
                               ByVal cotizacion1 As String, _
                               ByVal cotizacion2 As String, _
                               ByVal codconcepto As Long, _
                               ByVal tipoAJUSTE As Integer, _
                               ByVal totalcosto As String, _
                               ByVal detalles As DataTable) As Boolean

        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "ModificarAjuste")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans

        Dim mensajeProducto As String = ""

        Try
            sql = ""
            ' This reversal reads the lines and the TIPOAJUSTE still stored in the database. It
            ' must run before the lines are deleted and before the header UPDATE changes the type.
            ' It is applied to the stored CODSUCURSAL, which the header UPDATE may change.
            sql = "DECLARE @CODAJUSTE NUMERIC(18) " & _
                  "DECLARE @CODPRODUCTO NUMERIC(18) " & _
                  "DECLARE @CODSUCURSAL NUMERIC(18) " & _
                  "DECLARE @CANTIDAD NUMERIC(18,5) " & _
                  "DECLARE @TIPOAJUSTE INTEGER " & _
                  "DECLARE @NROROLLO INTEGER " & _
                  "SET @CODSUCURSAL = " & codigo_sucursal & " " & _
                  "SET @CODAJUSTE = " & cod_Ajuste & " " & _
                  "DECLARE CURSOR_DETALLE CURSOR FOR SELECT AD.CODPRODUCTO,AD.CANTIDADAJUSTE,A.TIPOAJUSTE, AD.NROROLLO, A.CODSUCURSAL " & _
                  "FROM AJUSTEDETALLE AD, AJUSTE A WHERE AD.CODAJUSTE = @CODAJUSTE AND AD.CODAJUSTE = A.CODAJUSTE " & _
                  "OPEN CURSOR_DETALLE " & _
                  "FETCH NEXT FROM CURSOR_DETALLE INTO @CODPRODUCTO,@CANTIDAD,@TIPOAJUSTE,@NROROLLO,@CODSUCURSAL " & _
                  "WHILE @@FETCH_STATUS = 0 " & _
                  "BEGIN     " & _
                  "    IF @TIPOAJUSTE = 1 " & _
                  "		BEGIN " & _
                  "			UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD - @CANTIDAD " & _
                  "			WHERE CODPRODUCTO = @CODPRODUCTO AND CODSUCURSAL = @CODSUCURSAL AND NROROLLO = @NROROLLO    " & _
                  "    END " & _
                  "	ELSE " & _
                  "		BEGIN " & _
                  "			UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD + @CANTIDAD " & _
                  "			WHERE CODPRODUCTO = @CODPRODUCTO AND CODSUCURSAL = @CODSUCURSAL AND NROROLLO = @NROROLLO    " & _
                  "    END " & _
                  "	FETCH NEXT FROM CURSOR_DETALLE INTO @CODPRODUCTO,@CANTIDAD,@TIPOAJUSTE,@NROROLLO,@CODSUCURSAL " & _
                  "END " & _
                  "DEALLOCATE CURSOR_DETALLE "

            ' The cursor walks the stored lines. Example: a stored line of 4 with type 1 takes 4
            ' off its product and roll, and with type 2 it adds 4 back. @CANTIDAD is
            ' NUMERIC(18,5), so stored quantities are read with five decimals. DEALLOCATE also
            ' closes the cursor.
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            sql = ""
            ' Old lines are removed only after the cursor has read them, because the reversal
            ' needs them.
            sql = "DELETE FROM AJUSTEDETALLE WHERE CODAJUSTE = " & cod_Ajuste & ""
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = ""
            ' Identifiers and tipoAJUSTE are written in as literals, and the text fields go in as
            ' parameters. Once this runs, the stored type and branch are the new ones, which is
            ' why the reversal had to run first.
            sql = "UPDATE AJUSTE SET " & _
                    "CODMONEDA = " & codigo_moneda & ", " & _
                    "CODUSUARIO = " & codigo_usuario & ", " & _
                    "CODSUCURSAL = " & codigo_sucursal & ", " & _
                    "CODCONCEPTO = " & codconcepto & ", " & _
                    "CODCOMPROBANTE = " & codigo_comprobante & ", " & _
                    "NUMAJUSTE = @NUMEROAJUSTE, " & _
                    "FECHAAJUSTE = @FECHAAJUSTE, " & _
                    "TIPOAJUSTE = " & tipoAJUSTE & ", " & _
                    "COTIZACION1 = @COTIZACION1, " & _
                    "COTIZACION2 = @COTIZACION2, " & _
                    "TOTALCOSTOAJUSTE = @TOTALCOSTO, " & _
                    "FECGRA = GETDATE() " & _
                  "WHERE CODAJUSTE = " & cod_Ajuste & ""
            cmd.CommandText = sql
            ' The parameters are cleared after CommandText is set but before execution, so only
            ' the five parameters bound below reach this statement.
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@NUMEROAJUSTE", If(numero_AJUSTE, ""))
            cmd.Parameters.AddWithValue("@FECHAAJUSTE", If(fecha_AJUSTE, ""))
            cmd.Parameters.AddWithValue("@COTIZACION1", If(cotizacion1, ""))
            cmd.Parameters.AddWithValue("@COTIZACION2", If(cotizacion2, ""))
            cmd.Parameters.AddWithValue("@TOTALCOSTO", If(totalcosto, ""))
            cmd.ExecuteNonQuery()
            sql = ""

            Dim i As Integer
            ' The lines are inserted as in Insertar: one batch, parameter names suffixed with the
            ' row index, and LINEANUMERO running from 0. Statements are separated by vbNewLine,
            ' and the roll number is written in as a literal. The audit text here also includes
            ' the roll number.
            For i = 0 To detalles.Rows.Count - 1
                Dim rollonumero As Double = detalles.Rows(i).Item("Nrorollo")
                cantidad = detalles.Rows(i).Item("Cantidad")
                cantidad = cantidad.Replace(".", "")
                cantidad = cantidad.Replace(",", ".")
                costopromedio = detalles.Rows(i).Item("costopromedio")
                costopromedio = costopromedio.Replace(".", "")
                costopromedio = costopromedio.Replace(",", ".")
                Dim costoitem As Double = detalles.Rows(i).Item("Costo")
                Dim cantidadItem As Double = detalles.Rows(i).Item("Cantidad")
                mensajeProducto = mensajeProducto & " Codigo de Barra: " & detalles.Rows(i).Item("codigo") & " | "
                mensajeProducto = mensajeProducto & "Descripcion del Producto: " & detalles.Rows(i).Item("Descripcion") & " | "
                mensajeProducto = mensajeProducto & "Costo de Ajuste: " & detalles.Rows(i).Item("Costo") & " | "
                mensajeProducto = mensajeProducto & "Cantidad de Ajuste: " & detalles.Rows(i).Item("Cantidad") & " | "
                mensajeProducto = mensajeProducto & "Nro rollo: " & detalles.Rows(i).Item("Nrorollo") & " | "
                mensajeProducto = mensajeProducto & "Costo Item: " & costoitem * cantidadItem
                costo = detalles.Rows(i).Item("Costo")
                costo = costo.Replace(".", "")
                costo = costo.Replace(",", ".")
                sql = sql & "INSERT INTO AJUSTEDETALLE(CODPRODUCTO, CODAJUSTE, CANTIDADAJUSTE, COSTOPROMEDIO, COSTOULTIMO,LINEANUMERO, NROROLLO) VALUES (@CODPRODUCTOITEM" & i & ", " & _
                                                      cod_Ajuste & ", " & _
                                                      "" & _
                                                      "@CANTIDADITEM" & i & ", " & _
                                                      "@COSTOPROMEDIOITEM" & i & ", " & _
                                                      "@COSTOITEM" & i & "," & _
                                                      i & ", " & _
                                                      rollonumero & ") " & vbNewLine
                FijarParametro("@CODPRODUCTOITEM" & i, detalles.Rows(i).Item("Codproducto"))
                FijarParametro("@CANTIDADITEM" & i, ValorNumerico(cantidad))
                FijarParametro("@COSTOPROMEDIOITEM" & i, ValorNumerico(costopromedio))
                FijarParametro("@COSTOITEM" & i, ValorNumerico(costo))
            Next

            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            Dim j As Long
            ' The stock is applied as in Insertar, using the new type and branch. The roll number
            ' is written in as a literal rather than a parameter. @FECHAAJUSTE goes into
            ' ULTIMOINVENTARIO without a CAST and still comes from the header UPDATE's binding,
            ' which is never cleared before this loop.
            For j = 0 To detalles.Rows.Count - 1
                Dim rollonumero As Double = detalles.Rows(j).Item("Nrorollo")
                cantidad = detalles.Rows(j).Item("Cantidad")
                cantidad = cantidad.Replace(".", "")
                cantidad = cantidad.Replace(",", ".")
                sql = ""
                sql = "DECLARE @CODPRODUCTO NUMERIC(18) " & _
                  "DECLARE @CODSUCURSAL NUMERIC(18) " & _
                  "DECLARE @TIPOAJUSTE INTEGER " & _
                  "SET @TIPOAJUSTE = " & tipoAJUSTE & " " & _
                  "SET @CODPRODUCTO = @CODPRODUCTOITEM " & _
                  "SET @CODSUCURSAL = " & codigo_sucursal & " " & _
                  "IF NOT EXISTS(SELECT CODPRODUCTO FROM PRODUCTOSUCURSAL " & _
                  "WHERE CODPRODUCTO = @CODPRODUCTO AND NROROLLO = " & rollonumero & " AND CODSUCURSAL = @CODSUCURSAL ) " & _
                  "BEGIN " & _
                  "     IF @TIPOAJUSTE = 1 " & _
                  "         BEGIN " & _
                  "             INSERT INTO PRODUCTOSUCURSAL(CODPRODUCTO,CODSUCURSAL,CANTIDAD,STOCKINICIAL, ULTIMOINVENTARIO,FECGRA,nrorollo )" & _
                  "             VALUES(@CODPRODUCTO,@CODSUCURSAL,@CANTIDADITEM,0,@FECHAAJUSTE,GETDATE()," & rollonumero & " ) " & _
                  "         END " & _
                  "     ELSE " & _
                  "         BEGIN " & _
                  "             INSERT INTO PRODUCTOSUCURSAL(CODPRODUCTO,CODSUCURSAL,CANTIDAD,STOCKINICIAL, ULTIMOINVENTARIO,FECGRA,nrorollo )" & _
                  "             VALUES(@CODPRODUCTO,@CODSUCURSAL,-@CANTIDADITEM,0,@FECHAAJUSTE,GETDATE()," & rollonumero & " ) " & _
                  "         END " & _
                  "END " & _
                  "ELSE " & _
                  "BEGIN " & _
                  "     IF @TIPOAJUSTE = 1 " & _
                  "         BEGIN " & _
                  "             UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD + @CANTIDADITEM " & _
                  "             WHERE CODPRODUCTO = @CODPRODUCTO AND NROROLLO = " & rollonumero & " AND CODSUCURSAL = @CODSUCURSAL " & _
                  "         END " & _
                  "     ELSE " & _
                  "         BEGIN " & _
                  "              UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD - @CANTIDADITEM " & _
                  "              WHERE CODPRODUCTO = @CODPRODUCTO AND NROROLLO = " & rollonumero & " AND CODSUCURSAL = @CODSUCURSAL " & _
                  "         END " & _
                  "END "
                FijarParametro("@CODPRODUCTOITEM", detalles.Rows(j).Item("CODPRODUCTO"))
                FijarParametro("@CANTIDADITEM", ValorNumerico(cantidad))
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()

            Next
            ' This clears parameters so none of the header, line or stock parameters travel with
            ' cmd into the audit call.
            cmd.Parameters.Clear()
            Dim tipo, descrip As String

            If tipoAJUSTE = 1 Then
                tipo = "AJUSTE EN MAS"
            Else
                tipo = "AJUSTE EN MENOS"
            End If
            descrip = "Sucursal :  " & funcion.Descripcion_Tabla("RTRIM(DESSUCURSAL)", "SUCURSAL", "CODSUCURSAL", codigo_sucursal, codigo_empresa) & " | Detalle de Venta: | " & mensajeProducto
            auditoria.InsertarMovimiento("Ajustes", funcion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codigo_sucursal, codigo_empresa), funcion.Descripcion_Tabla("DESCOMPROBANTE", "TIPOCOMPROBANTE", "CODCOMPROBANTE", codigo_comprobante, codigo_empresa) & " " & tipo & " ", numero_AJUSTE & " ", funcion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", codigo_moneda, codigo_empresa), cotizacion1, cotizacion2, fecha_AJUSTE, Now.ToShortDateString(), descrip, totalcosto, detalles.Rows.Count, 0, 1, 0, codigo_usuario, codigo_empresa, cmd)

            myTrans.Commit()
            Return True
        Catch ex As Exception
            MsgBox(ex.ToString())
            Try
                myTrans.Rollback("ModificarAjuste")
            Catch ex2 As SqlException
                MsgBox(ex2.ToString())
                If Not myTrans.Connection Is Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ' sqlc is closed directly before ser.Cerrar. Calling Close on a SqlConnection that is
            ' already closed raises no error.
            sqlc.Close()
            ser.Cerrar(sqlc)
        End Try
    End Function

    ''' <summary>
    ''' Returns every CODAJUSTE of the given company in dtCodigo. Errors are swallowed, so a failed
    ''' query returns the table with whatever rows were filled before the failure, possibly none.
    ''' </summary>
    Public Function DsRecorrerCodigo(ByVal codigo_empresa As Long) As DataTable

        ser.Abrir(sqlc)
        dtCodigo.Rows.Clear()
        sql = ""
        sql = "SELECT CODAJUSTE " & _
                "FROM AJUSTE " & _
                "WHERE CODEMPRESA = " & codigo_empresa & ""
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            ' The connection is already open, so Fill uses it as is. The rows from the previous
            ' call were removed just above, so results don't accumulate.
            da = New SqlDataAdapter(cmd)
            da.Fill(dtCodigo)
        Catch e As Exception
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtCodigo
    End Function
    ''' <summary>
    ''' Same as DsRecorrerCodigo but limited to one branch. The branch arrives as text and is sent
    ''' as a parameter that the server compares with codsucursal, and null becomes an empty string.
    ''' Parameters are cleared before and after, so nothing leaks into later calls.
    ''' </summary>
    Public Function DsRecorrerCodigoSucursalPertenece(ByVal codigo_empresa As Long, ByVal codSucursalPertenece As String) As DataTable

        ser.Abrir(sqlc)
        dtCodigo.Rows.Clear()
        sql = ""
        sql = "SELECT codajuste FROM ajuste WHERE codempresa = " & codigo_empresa & " AND codsucursal = @CODSUCURSALPERTENECE"
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@CODSUCURSALPERTENECE", If(codSucursalPertenece, ""))
            da = New SqlDataAdapter(cmd)
            da.Fill(dtCodigo)
        Catch e As Exception
        Finally
            cmd.Parameters.Clear()
            ser.Cerrar(sqlc)
        End Try
        Return dtCodigo
    End Function

    ''' <summary>
    ''' Builds the same query as DsRecorrerDescripcion and fills the same dtDescripcion, so the two
    ''' return identical results. Style 103 formats FECHAAJUSTE as dd/mm/yyyy. All five joins are
    ''' inner joins, so an adjustment missing any of its branch, comprobante, concept, currency or
    ''' user rows yields no row.
    ''' </summary>
    Public Function DsRecorrerDescripcion_ANTES(ByVal codigoAjuste As Long) As DataTable

        ser.Abrir(sqlc)
        dtDescripcion.Rows.Clear()
        sql = ""
        sql = " SELECT S.CODSUCURSAL, RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, " & _
              " TC.CODCOMPROBANTE, RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTE, " & _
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
        Catch e As Exception
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtDescripcion
    End Function
    ''' <summary>
    ''' Returns the adjustment's header with text descriptions, at most one row per CODAJUSTE if the
    ''' joined tables have one row per key. An error or an unknown code returns an empty table.
    ''' </summary>
    Public Function DsRecorrerDescripcion(ByVal codigoAjuste As Long) As DataTable

        ser.Abrir(sqlc)
        dtDescripcion.Rows.Clear()
        sql = ""
        sql = " SELECT S.CODSUCURSAL, RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, " & _
              " TC.CODCOMPROBANTE, RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTE, " & _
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
        Catch e As Exception
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtDescripcion
    End Function
    ''' <summary>
    ''' Returns the lines in LINEANUMERO order, which is the order Insertar and Modificar saved them
    ''' in. A null COSTOPROMEDIO comes back as 0. Because of the join, a line whose product is
    ''' missing from PRODUCTOS is left out.
    ''' </summary>
    Public Function DsRecorrerDetalle(ByVal codigoAjuste As Long) As DataTable

        ser.Abrir(sqlc)
        dtDetalle.Rows.Clear()
        sql = ""
        sql = "SELECT V.CODAJUSTE, V.CODPRODUCTO, V.CANTIDADAJUSTE, ISNULL(V.COSTOPROMEDIO,0) AS COSTOPROMEDIO, V.COSTOULTIMO, " & _
             "RTRIM(P.CODIGOBARRA) AS CODIGOBARRA, ISNULL(RTRIM(P.DESPRODUCTO),'') AS DESPRODUCTO, " & _
              "P.CODMONEDA, P.CODIVA,P.CODLINEA AS CODLINEA, " & _
              "V.NROROLLO " & _
              "FROM AJUSTEDETALLE V, PRODUCTOS P " & _
              "WHERE V.CODAJUSTE = " & codigoAjuste & " AND V.CODPRODUCTO = P.CODPRODUCTO ORDER BY LINEANUMERO"
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtDetalle)
        Catch e As Exception
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtDetalle
    End Function

    ''' <summary>
    ''' Returns one product's description, currency and costs, with a null COSTOPP reported as 0. On
    ''' error the table comes back empty.
    ''' </summary>
    Public Function ProductoDatos(ByVal codigoProducto As Long) As DataTable

        ser.Abrir(sqlc)
        dtProducto.Rows.Clear()
        sql = ""
        sql = "SELECT RTRIM(DESPRODUCTO) AS DESPRODUCTO, CODMONEDA, COSTOANTERIOR, ULTIMOCOSTO, " & _
              "ISNULL(COSTOPP, 0) AS COSTOPP " & _
              "FROM PRODUCTOS WHERE CODPRODUCTO = " & codigoProducto & " "
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtProducto)
        Catch e As Exception
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtProducto
    End Function
    ''' <summary>
    ''' Reads CANTIDAD for the product and branch across all rolls. If several rolls exist, the
    ''' first row the server returns is used. Return Nothing on a Decimal gives 0, so no row, a
    ''' failed query or a null CANTIDAD (which fails the conversion and is caught) all return 0.
    ''' Finally closes the reader even after Return. If ExecuteReader fails, dr still holds an
    ''' earlier reader, and closing it again raises no error.
    ''' </summary>
    Public Function ProductoSucursal(ByVal codigoProducto As Long, ByVal codigoSucursal As Long) As Decimal
        ser.Abrir(sqlc)
        sql = ""
        sql = "SELECT PS.CANTIDAD FROM PRODUCTOSUCURSAL PS WHERE PS.CODPRODUCTO = " & codigoProducto & " AND PS.CODSUCURSAL = " & codigoSucursal & " "
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            dr = cmd.ExecuteReader
            If dr.HasRows Then
                dr.Read()
                Return dr.Item("CANTIDAD")
            Else
                Return Nothing
            End If
        Catch
            Return Nothing
        Finally
            If dr IsNot Nothing Then dr.Close()
            ser.Cerrar(sqlc)
        End Try

    End Function

End Class
