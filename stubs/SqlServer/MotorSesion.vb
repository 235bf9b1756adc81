' SQL Server stand-in (stubs/SqlServer), T-SQL engine: one client connection. Runs T-SQL batches statement by
' statement (variables, IF/WHILE, cursors, table variables, procedures, transactions); queries and data changes go to
' SQLite as text produced by Traductor. Part of the test stand-in, not the real product.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite
Imports Microsoft.SqlServer.TransactSql.ScriptDom

Public Class Sesion
    Implements IContextoTraduccion

    Private Class Variable
        Public Tipo As TipoSql
        Public Valor As Object = DBNull.Value
    End Class

    Private Class Cursor
        Public Nombre As String
        Public Consulta As SelectStatement
        Public Filas As List(Of Object())
        Public Posicion As Integer = -1
        Public Abierto As Boolean
    End Class

    ''' <summary>What a batch or a procedure call sees: its variables, table variables, local cursors, results.</summary>
    Private Class Ambito
        Public ReadOnly Variables As New Dictionary(Of String, Variable)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly TablasVariables As New Dictionary(Of String, TablaInfo)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly Cursores As New Dictionary(Of String, Cursor)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly Traducciones As New Dictionary(Of TSqlFragment, Tuple(Of String, String()))(ReferenceEqualityComparer.Instance)
        Public Resultados As New List(Of Resultado)
        Public Retorno As Integer
        Public Profundidad As Integer
    End Class

    Private Enum Flujo
        Normal
        Romper
        Continuar
        Volver
    End Enum

    Private ReadOnly motor As Motor
    Private cn As SqliteConnection
    Private nivelTx As Integer
    Private ReadOnly cursoresGlobales As New Dictionary(Of String, Cursor)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly tablasTemporales As New Dictionary(Of String, TablaInfo)(StringComparer.OrdinalIgnoreCase)
    Private sinCuenta As Boolean
    Private filasUltimas As Long
    Private estadoFetch As Integer = -1
    Private identidad As Object = DBNull.Value
    Private amb As Ambito
    Private contadorTablas As Integer

    Public Sub New(motor As Motor)
        Me.motor = motor
        cn = motor.AbrirConexion()
    End Sub

    Public ReadOnly Property EnTransaccion As Boolean
        Get
            Return nivelTx > 0
        End Get
    End Property

    ' ================================================================== contract

    Public Function EjecutarLote(sql As String, parametros As IList(Of Parametro)) As List(Of Resultado)
        Dim frag = Motor.Analizar(sql)
        Dim resultados As New List(Of Resultado)
        For Each lote In CType(frag, TSqlScript).Batches
            Dim a As New Ambito()
            If parametros IsNot Nothing Then
                For Each p In parametros
                    Dim n = NombreVariable(p.Nombre)
                    a.Variables(n) = New Variable With {.Tipo = TipoSql.DeValor(p.Valor), .Valor = If(p.Valor, DBNull.Value)}
                Next
            End If
            ComprobarDeclaraciones(lote, a)
            Try
                resultados.AddRange(EjecutarEnAmbito(a, lote.Statements))
            Finally
                ' the values the batch left in its parameters (OUTPUT parameters of sp_executesql)
                If parametros IsNot Nothing Then
                    For Each p In parametros
                        Dim v As Variable = Nothing
                        If a.Variables.TryGetValue(NombreVariable(p.Nombre), v) Then p.Valor = v.Valor
                    Next
                End If
            End Try
        Next
        Return resultados
    End Function

    Public Function EjecutarProcedimiento(nombre As String, parametros As IList(Of Parametro), ByRef retorno As Integer) As List(Of Resultado)
        Dim p = motor.Procedimiento(QuitarEsquema(nombre))
        If p Is Nothing Then Throw New ErrorSql(2812, "Could not find stored procedure '" & nombre & "'.")
        Dim valores As New List(Of KeyValuePair(Of String, Object))
        If parametros IsNot Nothing Then
            For Each x In parametros
                valores.Add(New KeyValuePair(Of String, Object)(If(x.Nombre, ""), x.Valor))
            Next
        End If
        Dim salida As New Dictionary(Of Integer, Object)
        Try
            Return LlamarProcedimiento(p, valores, retorno, 0, salida)
        Finally
            ' OUTPUT parameters get the value the procedure left in them
            For Each kv In salida
                parametros(kv.Key).Valor = kv.Value
            Next
        End Try
    End Function

    Public Sub Comenzar(nombre As String)
        If nivelTx = 0 Then Sql("BEGIN IMMEDIATE")
        nivelTx += 1
    End Sub

    Public Sub Confirmar(nombre As String)
        If nivelTx = 0 Then Throw New ErrorSql(3902, "The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.")
        If nivelTx = 1 Then
            Sql("COMMIT")
            puntosGuardado.Clear()
        End If
        nivelTx -= 1
    End Sub

    Public Sub Deshacer(nombre As String)
        If nivelTx = 0 Then Throw New ErrorSql(3903, "The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION.")
        ' A name that matches no savepoint rolls back the whole transaction here. SQL Server does
        ' a full rollback only for no name or the outermost transaction's name, and raises error
        ' 6401 for any other name.
        If Not String.IsNullOrEmpty(nombre) AndAlso puntosGuardado.Contains(nombre) Then
            ' rollback to a savepoint: the transaction stays open
            Sql("ROLLBACK TO " & Traductor.Corchete("sp_" & nombre))
            Return
        End If
        Sql("ROLLBACK")
        nivelTx = 0
        puntosGuardado.Clear()
    End Sub

    Private ReadOnly puntosGuardado As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    Private Sub Guardar(nombre As String)
        If nivelTx = 0 Then Throw New ErrorSql(628, "Cannot issue SAVE TRANSACTION when there is no active transaction.")
        Sql("SAVEPOINT " & Traductor.Corchete("sp_" & nombre))
        puntosGuardado.Add(nombre)
    End Sub

    Public Sub Reiniciar()
        If nivelTx > 0 Then
            Try
                Sql("ROLLBACK")
            Catch
            End Try
            nivelTx = 0
        End If
        puntosGuardado.Clear()
        cursoresGlobales.Clear()
        For Each t In tablasTemporales.Values.ToList()
            Try
                Sql("DROP TABLE IF EXISTS temp." & Traductor.Corchete(t.Nombre))
            Catch
            End Try
        Next
        tablasTemporales.Clear()
        sinCuenta = False
        filasUltimas = 0
        estadoFetch = -1
        identidad = DBNull.Value
    End Sub

    Public Sub Cerrar()
        If cn Is Nothing Then Return
        Reiniciar()
        cn.Dispose()
        cn = Nothing
    End Sub

    ' ================================================================== context for Traductor

    Private Function TipoVariable(nombre As String) As TipoSql Implements IContextoTraduccion.TipoVariable
        Dim v As Variable = Nothing
        If amb IsNot Nothing AndAlso amb.Variables.TryGetValue(nombre, v) Then Return v.Tipo
        Select Case nombre
            Case "@@ROWCOUNT", "@@FETCH_STATUS", "@@TRANCOUNT", "@@ERROR", "@@SPID" : Return New TipoSql("INT")
            Case "@@IDENTITY" : Return New TipoSql("NUMERIC", , 38, 0)
        End Select
        Return Nothing
    End Function

    Private Function TablaDeVariable(nombre As String) As TablaInfo Implements IContextoTraduccion.TablaDeVariable
        Dim t As TablaInfo = Nothing
        If amb IsNot Nothing AndAlso amb.TablasVariables.TryGetValue(nombre, t) Then Return t
        Return Nothing
    End Function

    Private Function Tabla(nombre As String) As TablaInfo Implements IContextoTraduccion.Tabla
        Dim t As TablaInfo = Nothing
        If nombre.StartsWith("#") AndAlso tablasTemporales.TryGetValue(nombre, t) Then Return t
        Return motor.Tabla(nombre)
    End Function

    ' ================================================================== running

    Private Shared Function NombreVariable(n As String) As String
        n = n.Trim()
        If Not n.StartsWith("@") Then n = "@" & n
        Return n.ToUpperInvariant()
    End Function

    Private Shared Function QuitarEsquema(n As String) As String
        Dim partes = n.Split("."c)
        Return partes(partes.Length - 1).Trim("["c, "]"c)
    End Function

    ''' <summary>Error 134 for a variable declared twice in a batch (or declared with the name of a client parameter).</summary>
    Private Sub ComprobarDeclaraciones(lote As TSqlFragment, a As Ambito)
        Dim v As New Declaraciones()
        lote.Accept(v)
        Dim vistos As New HashSet(Of String)(a.Variables.Keys, StringComparer.OrdinalIgnoreCase)
        For Each n In v.Nombres
            If Not vistos.Add(n) Then
                Throw New ErrorSql(134, "The variable name '" & n & "' has already been declared. Variable names must be unique within a query batch or stored procedure.")
            End If
        Next
    End Sub

    Private Class Declaraciones
        Inherits TSqlFragmentVisitor
        Public ReadOnly Nombres As New List(Of String)
        Public Overrides Sub Visit(node As DeclareVariableElement)
            Nombres.Add(node.VariableName.Value.ToUpperInvariant())
        End Sub
        Public Overrides Sub Visit(node As DeclareTableVariableBody)
            Nombres.Add(node.VariableName.Value.ToUpperInvariant())
        End Sub
        Public Overrides Sub ExplicitVisit(node As CreateProcedureStatement)
            ' a procedure's own variables are not the batch's
        End Sub
    End Class

    Private Function EjecutarEnAmbito(a As Ambito, sentencias As IList(Of TSqlStatement)) As List(Of Resultado)
        Dim anterior = amb
        amb = a
        Try
            EjecutarLista(sentencias)
            Return a.Resultados
        Catch ex As ErrorSql
            Throw Limpiar(ex)
        Catch ex As SqliteException
            Throw TraducirError(ex, Nothing)
        Finally
            For Each t In a.TablasVariables.Values
                Try
                    Sql("DROP TABLE IF EXISTS temp." & Traductor.Corchete(t.Nombre))
                Catch
                End Try
            Next
            amb = anterior
        End Try
    End Function

    Private Function EjecutarLista(sentencias As IList(Of TSqlStatement)) As Flujo
        For Each st In sentencias
            Dim f = Ejecutar(st)
            If f <> Flujo.Normal Then Return f
        Next
        Return Flujo.Normal
    End Function

    Private Function Ejecutar(st As TSqlStatement) As Flujo
        Select Case True
            Case TypeOf st Is SelectStatement : EjecutarSelect(CType(st, SelectStatement))
            Case TypeOf st Is InsertStatement, TypeOf st Is UpdateStatement, TypeOf st Is DeleteStatement : EjecutarModificacion(st)
            Case TypeOf st Is DeclareVariableStatement
                For Each d In CType(st, DeclareVariableStatement).Declarations
                    Dim n = d.VariableName.Value.ToUpperInvariant()
                    Dim tipo = TipoSql.Desde(d.DataType)
                    Dim v As Variable = Nothing
                    If Not amb.Variables.TryGetValue(n, v) Then
                        v = New Variable With {.Tipo = tipo}
                        amb.Variables(n) = v
                    End If
                    If d.Value IsNot Nothing Then v.Valor = ConvertirA(Evaluar(d.Value), tipo)
                Next
            Case TypeOf st Is DeclareTableVariableStatement : DeclararTabla(CType(st, DeclareTableVariableStatement).Body)
            Case TypeOf st Is SetVariableStatement : EjecutarSet(CType(st, SetVariableStatement))
            Case TypeOf st Is IfStatement
                Dim s = CType(st, IfStatement)
                If EvaluarCondicion(s.Predicate) Then
                    Return Ejecutar(s.ThenStatement)
                ElseIf s.ElseStatement IsNot Nothing Then
                    Return Ejecutar(s.ElseStatement)
                End If
            Case TypeOf st Is WhileStatement
                Dim s = CType(st, WhileStatement)
                Dim vueltas = 0L
                While EvaluarCondicion(s.Predicate)
                    vueltas += 1
                    If vueltas > 10000000 Then Throw New ErrorSql(50000, "WHILE loop ran more than 10,000,000 times (stand-in safety limit).")
                    Dim f = Ejecutar(s.Statement)
                    If f = Flujo.Romper Then Exit While
                    If f = Flujo.Volver Then Return f
                End While
            Case TypeOf st Is BeginEndBlockStatement
                Return EjecutarLista(CType(st, BeginEndBlockStatement).StatementList.Statements)
            Case TypeOf st Is BreakStatement : Return Flujo.Romper
            Case TypeOf st Is ContinueStatement : Return Flujo.Continuar
            Case TypeOf st Is ReturnStatement
                Dim r = CType(st, ReturnStatement)
                If r.Expression IsNot Nothing Then
                    Dim v = Evaluar(r.Expression)
                    amb.Retorno = If(EsNulo(v), 0, CInt(ConvertirA(v, New TipoSql("INT"))))
                End If
                Return Flujo.Volver
            Case TypeOf st Is DeclareCursorStatement
                Dim s = CType(st, DeclareCursorStatement)
                Dim local = s.CursorDefinition.Options.Any(Function(o) o.OptionKind = CursorOptionKind.Local)
                Dim c As New Cursor With {.Nombre = s.Name.Value, .Consulta = s.CursorDefinition.Select}
                Dim destino = If(local, amb.Cursores, cursoresGlobales)
                If destino.ContainsKey(c.Nombre) Then Throw New ErrorSql(16915, "A cursor with the name '" & c.Nombre & "' already exists.")
                destino(c.Nombre) = c
            Case TypeOf st Is OpenCursorStatement
                Dim c = BuscarCursor(CType(st, OpenCursorStatement).Cursor)
                If c.Abierto Then Throw New ErrorSql(16905, "The cursor is already open.")
                ' The rows are read once at OPEN and kept, so later changes to the tables are
                ' never seen through the cursor. A SQL Server cursor declared without STATIC or
                ' INSENSITIVE is dynamic by default and can see such changes.
                c.Filas = Consultar(c.Consulta.QueryExpression, c.Consulta)
                c.Posicion = -1
                c.Abierto = True
                filasUltimas = c.Filas.Count
            Case TypeOf st Is FetchCursorStatement : EjecutarFetch(CType(st, FetchCursorStatement))
            Case TypeOf st Is CloseCursorStatement
                Dim c = BuscarCursor(CType(st, CloseCursorStatement).Cursor)
                If Not c.Abierto Then Throw New ErrorSql(16917, "Cursor is not open.")
                c.Abierto = False
                c.Filas = Nothing
            Case TypeOf st Is DeallocateCursorStatement
                Dim id = CType(st, DeallocateCursorStatement).Cursor
                Dim c = BuscarCursor(id)
                If amb.Cursores.ContainsKey(c.Nombre) AndAlso amb.Cursores(c.Nombre) Is c Then amb.Cursores.Remove(c.Nombre) Else cursoresGlobales.Remove(c.Nombre)
            Case TypeOf st Is ExecuteStatement : EjecutarExec(CType(st, ExecuteStatement))
            Case TypeOf st Is BeginTransactionStatement : Comenzar(Nothing)
            Case TypeOf st Is CommitTransactionStatement : Confirmar(Nothing)
            Case TypeOf st Is RollbackTransactionStatement : Deshacer(NombreTransaccion(CType(st, TransactionStatement)))
            Case TypeOf st Is SaveTransactionStatement : Guardar(NombreTransaccion(CType(st, TransactionStatement)))
            Case TypeOf st Is PredicateSetStatement
                Dim s = CType(st, PredicateSetStatement)
                If (s.Options And SetOptions.NoCount) = SetOptions.NoCount Then sinCuenta = s.IsOn
            ' SET ROWCOUNT limits nothing and SET IDENTITY_INSERT changes nothing here. In SQL
            ' Server the first caps the rows later statements return or affect, and the second is
            ' required before explicit values go into an identity column.
            Case TypeOf st Is SetCommandStatement, TypeOf st Is SetTransactionIsolationLevelStatement, TypeOf st Is UseStatement,
                 TypeOf st Is SetRowCountStatement, TypeOf st Is SetIdentityInsertStatement, TypeOf st Is SetOnOffStatement
                ' session settings: ignored
            Case TypeOf st Is PrintStatement
            Case TypeOf st Is RaiseErrorStatement
                Dim s = CType(st, RaiseErrorStatement)
                ' The message is used exactly as evaluated: no %s or %d substitution from further
                ' arguments, and no sys.messages lookup when it is a number. Severity 10 or lower
                ' yields nothing here, while SQL Server returns it to the client as an
                ' informational message.
                Dim msg = TextoDe(Evaluar(s.FirstParameter))
                Dim sev = CInt(ALargo(Evaluar(s.SecondParameter)))
                If sev >= 11 Then Throw New ErrorSql(50000, msg)
            Case TypeOf st Is ThrowStatement
                Dim s = CType(st, ThrowStatement)
                ' A bare THROW fails here even inside a CATCH block, where SQL Server rethrows the
                ' error that was caught.
                If s.ErrorNumber Is Nothing Then Throw New ErrorSql(50000, "THROW without parameters outside CATCH is not supported by the stand-in.")
                ' The number is taken as given. SQL Server's THROW rejects error numbers below
                ' 50000.
                Throw New ErrorSql(CInt(ALargo(Evaluar(s.ErrorNumber))), TextoDe(Evaluar(s.Message)))
            Case TypeOf st Is TryCatchStatement
                Dim s = CType(st, TryCatchStatement)
                ' The caught exception is not kept anywhere in the session, and @@ERROR always
                ' reads 0, so the CATCH block cannot learn which error occurred. SQL Server
                ' exposes the error's number and message there.
                Try
                    Return EjecutarLista(s.TryStatements.Statements)
                Catch ex As ErrorSql
                    Return EjecutarLista(s.CatchStatements.Statements)
                Catch ex As SqliteException
                    Return EjecutarLista(s.CatchStatements.Statements)
                End Try
            Case TypeOf st Is CreateTableStatement : CrearTabla(CType(st, CreateTableStatement))
            ' Nothing checks that this statement opens its batch, which SQL Server requires of
            ' CREATE PROCEDURE and CREATE VIEW (error 111).
            Case TypeOf st Is CreateProcedureStatement, TypeOf st Is AlterProcedureStatement, TypeOf st Is CreateOrAlterProcedureStatement
                Dim body = CType(st, ProcedureStatementBody)
                motor.RegistrarProcedimiento(body, TextoFragmento(st), cn)
            Case TypeOf st Is DropProcedureStatement
                For Each o In CType(st, DropProcedureStatement).Objects
                    motor.QuitarProcedimiento(o.BaseIdentifier.Value, cn)
                Next
            Case TypeOf st Is DropTableStatement
                Dim s = CType(st, DropTableStatement)
                For Each o In s.Objects
                    Dim n = o.BaseIdentifier.Value
                    If Tabla(n) Is Nothing Then
                        If s.IsIfExists Then Continue For
                        Throw New ErrorSql(3701, "Cannot drop the table '" & n & "', because it does not exist or you do not have permission.")
                    End If
                    Sql("DROP TABLE " & If(n.StartsWith("#"), "temp.", "") & Traductor.Corchete(n))
                    If n.StartsWith("#") Then tablasTemporales.Remove(n) Else motor.QuitarTabla(n)
                Next
            Case TypeOf st Is CreateIndexStatement
                Dim s = CType(st, CreateIndexStatement)
                Dim tabla = s.OnName.BaseIdentifier.Value
                ' Only the key columns and their order are passed to SQLite; INCLUDE columns and a
                ' filter predicate are dropped. A filtered UNIQUE index is therefore enforced on
                ' every row here, not only on the filtered ones as in SQL Server.
                Sql("CREATE " & If(s.Unique, "UNIQUE ", "") & "INDEX " & Traductor.Corchete(tabla & "_" & s.Name.Value) & " ON " & Traductor.Corchete(tabla) & " (" &
                    String.Join(", ", s.Columns.Select(Function(c) Traductor.Corchete(c.Column.MultiPartIdentifier.Identifiers.Last().Value) & If(c.SortOrder = SortOrder.Descending, " DESC", ""))) & ")")
            Case TypeOf st Is CreateViewStatement
                Dim s = CType(st, CreateViewStatement)
                Dim tr As New Traductor(Me, st)
                Dim n = s.SchemaObjectName.BaseIdentifier.Value
                Sql("CREATE VIEW " & Traductor.Corchete(n) & " AS " & tr.Emitir(s.SelectStatement.QueryExpression))
                ' columns of a view: take the types SQLite reports for it
                RegistrarVista(n)
            Case TypeOf st Is TruncateTableStatement
                ' Emptying is a plain DELETE, and nothing here resets the identity seed as SQL
                ' Server's TRUNCATE TABLE does.
                Sql("DELETE FROM " & Traductor.Corchete(CType(st, TruncateTableStatement).TableName.BaseIdentifier.Value))
            Case TypeOf st Is AlterTableAddTableElementStatement, TypeOf st Is AlterTableConstraintModificationStatement
                ' constraints added later (FOREIGN KEY, CHECK): not enforced by the stand-in
            Case TypeOf st Is WaitForStatement
            Case st.GetType().Name.StartsWith("Set") AndAlso st.GetType().Name.EndsWith("Statement")
                ' other session SET options (TEXTSIZE, LANGUAGE, DATEFORMAT, ...): ignored
            Case Else
                Throw New ErrorSql(50000, "Statement not supported by the SQL Server stand-in: " & st.GetType().Name)
        End Select
        Return Flujo.Normal
    End Function

    Private Function NombreTransaccion(t As TransactionStatement) As String
        If t.Name Is Nothing Then Return Nothing
        If t.Name.Identifier IsNot Nothing Then Return t.Name.Identifier.Value
        Return TextoDe(Evaluar(t.Name.ValueExpression))
    End Function

    Private Shared Function TextoFragmento(f As TSqlFragment) As String
        Dim sb As New System.Text.StringBuilder()
        For i = f.FirstTokenIndex To f.LastTokenIndex
            sb.Append(f.ScriptTokenStream(i).Text)
        Next
        Return sb.ToString()
    End Function

    ' ------------------------------------------------------------------ SQLite access

    Private Sub Sql(texto As String)
        Using cmd = cn.CreateCommand()
            cmd.CommandText = texto
            cmd.CommandTimeout = motor.EsperaBloqueo
            Try
                cmd.ExecuteNonQuery()
            Catch ex As SqliteException
                Throw TraducirError(ex, texto)
            End Try
        End Using
    End Sub

    Private Function Comando(texto As String, parametros As IEnumerable(Of String)) As SqliteCommand
        Dim cmd = cn.CreateCommand()
        cmd.CommandText = texto
        cmd.CommandTimeout = motor.EsperaBloqueo
        For Each p In parametros
            cmd.Parameters.AddWithValue(p, ValorParametro(p))
        Next
        Return cmd
    End Function

    Private Function ValorParametro(nombre As String) As Object
        If nombre.StartsWith("@__") Then
            Select Case nombre.Substring(3).ToUpperInvariant()
                ' Only SELECT, data changes, INSERT ... EXEC and OPEN update filasUltimas. In SQL
                ' Server, statements such as SET @x = ... or IF also reset @@ROWCOUNT, so after
                ' them the value here is older than SQL Server's.
                Case "ROWCOUNT" : Return filasUltimas
                Case "FETCH_STATUS" : Return CLng(estadoFetch)
                Case "IDENTITY" : Return identidad
                Case "TRANCOUNT" : Return CLng(nivelTx)
                ' @@ERROR is always 0 here, even right after an error caught by TRY...CATCH. SQL
                ' Server gives the number of the last statement's error.
                Case "ERROR" : Return 0L
                ' Every session reports the same @@SPID, whereas SQL Server gives each connection
                ' its own session id.
                Case "SPID" : Return 51L
                Case "SERVERNAME", "SERVICENAME" : Return "localhost"
                Case "VERSION" : Return "Microsoft SQL Server 2019 (stand-in on SQLite)"
                ' These values are fixed. SET LANGUAGE and SET DATEFIRST fall into the ignored SET
                ' statements, so @@LANGUAGE and @@DATEFIRST do not follow them as they would in
                ' SQL Server.
                Case "LANGID" : Return 5L
                Case "LANGUAGE" : Return "Español"
                Case "DATEFIRST" : Return 1L
            End Select
            Throw New ErrorSql(137, "Must declare the scalar variable ""@@" & nombre.Substring(3) & """.")
        End If
        Dim v As Variable = Nothing
        If Not amb.Variables.TryGetValue(nombre, v) Then Throw New ErrorSql(137, "Must declare the scalar variable """ & nombre & """.")
        Return ValorSqlite(v.Valor, v.Tipo)
    End Function

    ''' <summary>Translation of a fragment, cached per batch (loops run the same statements many times).</summary>
    Private Function Traducir(f As TSqlFragment, raiz As TSqlFragment, generar As Func(Of Traductor, String)) As Tuple(Of String, String())
        Dim t As Tuple(Of String, String()) = Nothing
        If amb.Traducciones.TryGetValue(f, t) Then Return t
        Dim tr As New Traductor(Me, raiz)
        Dim texto = generar(tr)
        t = Tuple.Create(texto, tr.Parametros.ToArray())
        amb.Traducciones(f) = t
        Return t
    End Function

    ''' <summary>Value of an expression (one SQLite SELECT unless it is a literal or a variable).</summary>
    Private Function Evaluar(e As ScalarExpression) As Object
        If e Is Nothing Then Return DBNull.Value
        Select Case True
            Case TypeOf e Is NullLiteral : Return DBNull.Value
            Case TypeOf e Is IntegerLiteral
                Dim l As Long
                If Long.TryParse(CType(e, IntegerLiteral).Value, l) Then Return l
            Case TypeOf e Is StringLiteral : Return CType(e, StringLiteral).Value
            Case TypeOf e Is VariableReference
                Dim v As Variable = Nothing
                Dim n = CType(e, VariableReference).Name.ToUpperInvariant()
                If Not amb.Variables.TryGetValue(n, v) Then Throw New ErrorSql(137, "Must declare the scalar variable """ & n & """.")
                Return v.Valor
        End Select
        Dim t = Traducir(e, e, Function(tr) "SELECT " & tr.Emitir(e))
        Return Escalar(t)
    End Function

    Private Function Escalar(t As Tuple(Of String, String())) As Object
        Using cmd = Comando(t.Item1, t.Item2)
            Try
                Using r = cmd.ExecuteReader()
                    If r.Read() Then Return r.GetValue(0)
                    Return DBNull.Value
                End Using
            Catch ex As SqliteException
                Throw TraducirError(ex, t.Item1)
            End Try
        End Using
    End Function

    Private Function EvaluarCondicion(p As BooleanExpression) As Boolean
        Dim t = Traducir(p, p, Function(tr) "SELECT CASE WHEN " & tr.Emitir(p) & " THEN 1 ELSE 0 END")
        Dim v = Escalar(t)
        Return Not EsNulo(v) AndAlso Convert.ToInt64(v) = 1
    End Function

    ''' <summary>All rows of a query, raw SQLite values.</summary>
    Private Function Consultar(q As QueryExpression, raiz As TSqlFragment) As List(Of Object())
        Dim t = Traducir(q, raiz, Function(tr) tr.Emitir(q))
        Dim filas As New List(Of Object())
        Using cmd = Comando(t.Item1, t.Item2)
            Try
                Using r = cmd.ExecuteReader()
                    While r.Read()
                        Dim fila(r.FieldCount - 1) As Object
                        r.GetValues(fila)
                        filas.Add(fila)
                    End While
                End Using
            Catch ex As SqliteException
                Throw TraducirError(ex, t.Item1)
            End Try
        End Using
        Return filas
    End Function

    ' ------------------------------------------------------------------ statements

    Private Sub Asignar(v As VariableReference, valor As Object, tipoAsignacion As AssignmentKind)
        Dim n = v.Name.ToUpperInvariant()
        Dim x As Variable = Nothing
        If Not amb.Variables.TryGetValue(n, x) Then Throw New ErrorSql(137, "Must declare the scalar variable """ & n & """.")
        If tipoAsignacion <> AssignmentKind.Equals Then
            Dim actual = ValorSqlite(x.Valor, x.Tipo)
            Dim nuevo = ValorSqlite(valor)
            If EsNulo(actual) OrElse EsNulo(nuevo) Then
                valor = DBNull.Value
            Else
                Select Case tipoAsignacion
                    Case AssignmentKind.AddEquals
                        ' Compound assignment on numbers goes through Double before being
                        ' converted to the variable's type. SQL Server uses exact integer and
                        ' decimal arithmetic, so large bigint or decimal values can lose digits
                        ' here.
                        If TypeOf actual Is String AndAlso TypeOf nuevo Is String Then valor = CStr(actual) & CStr(nuevo) Else valor = ADoble(actual) + ADoble(nuevo)
                    Case AssignmentKind.SubtractEquals : valor = ADoble(actual) - ADoble(nuevo)
                    Case AssignmentKind.MultiplyEquals : valor = ADoble(actual) * ADoble(nuevo)
                    Case AssignmentKind.DivideEquals : valor = ADoble(actual) / ADoble(nuevo)
                    Case Else : Throw New ErrorSql(50000, "Compound assignment not supported by the stand-in.")
                End Select
            End If
        End If
        x.Valor = ConvertirA(valor, x.Tipo)
    End Sub

    Private Sub EjecutarSet(s As SetVariableStatement)
        If s.CursorDefinition IsNot Nothing Then Throw New ErrorSql(50000, "Cursor variables are not supported by the stand-in.")
        If s.Variable Is Nothing Then Throw New ErrorSql(50000, "SET form not supported by the stand-in.")
        Dim valor = Evaluar(s.Expression)
        Asignar(s.Variable, valor, s.AssignmentKind)
    End Sub

    Private Sub DeclararTabla(b As DeclareTableVariableBody)
        Dim n = b.VariableName.Value.ToUpperInvariant()
        contadorTablas += 1
        Dim info As New TablaInfo With {.Nombre = "__tv" & contadorTablas & "_" & n.Substring(1)}
        Dim tr As New Traductor(Me, b)
        For Each s In Motor.SqlCrearTabla(info, b.Definition, True, tr)
            Sql(s)
        Next
        amb.TablasVariables(n) = info
    End Sub

    Private Sub CrearTabla(s As CreateTableStatement)
        If s.Definition Is Nothing Then Throw New ErrorSql(50000, "CREATE TABLE form not supported by the stand-in.")
        Dim n = s.SchemaObjectName.BaseIdentifier.Value
        Dim temporal = n.StartsWith("#")
        If Tabla(n) IsNot Nothing Then Throw New ErrorSql(2714, "There is already an object named '" & n & "' in the database.")
        Dim info As New TablaInfo With {.Nombre = n}
        Dim tr As New Traductor(Me, s)
        For Each x In Motor.SqlCrearTabla(info, s.Definition, temporal, tr)
            Sql(x)
        Next
        If temporal Then tablasTemporales(n) = info Else motor.RegistrarTabla(info)
    End Sub

    Private Sub RegistrarVista(n As String)
        Dim info As New TablaInfo With {.Nombre = n}
        Using cmd = cn.CreateCommand()
            cmd.CommandText = "PRAGMA table_info(" & Traductor.Corchete(n) & ")"
            Using r = cmd.ExecuteReader()
                While r.Read()
                    Dim t = TipoSql.DesdeDeclaracion(If(r.IsDBNull(2), "", r.GetString(2)))
                    info.Columnas.Add(New ColumnaTabla With {.Nombre = r.GetString(1), .Tipo = If(t, New TipoSql("NVARCHAR", 4000))})
                End While
            End Using
        End Using
        motor.RegistrarTabla(info)
    End Sub

    Private Function BuscarCursor(id As CursorId) As Cursor
        Dim n = If(id.Name.Identifier IsNot Nothing, id.Name.Identifier.Value, id.Name.Value)
        Dim c As Cursor = Nothing
        If Not id.IsGlobal AndAlso amb.Cursores.TryGetValue(n, c) Then Return c
        If cursoresGlobales.TryGetValue(n, c) Then Return c
        Throw New ErrorSql(16916, "A cursor with the name '" & n & "' does not exist.")
    End Function

    Private Sub EjecutarFetch(s As FetchCursorStatement)
        Dim c = BuscarCursor(s.Cursor)
        If Not c.Abierto Then Throw New ErrorSql(16917, "Cursor is not open.")
        Dim orientacion = If(s.FetchType Is Nothing, FetchOrientation.Next, s.FetchType.Orientation)
        ' PRIOR, FIRST, LAST, ABSOLUTE and RELATIVE are accepted on any cursor. SQL Server refuses
        ' them on a cursor that was not declared SCROLL.
        Select Case orientacion
            Case FetchOrientation.None, FetchOrientation.Next : c.Posicion += 1
            Case FetchOrientation.Prior : c.Posicion -= 1
            Case FetchOrientation.First : c.Posicion = 0
            Case FetchOrientation.Last : c.Posicion = c.Filas.Count - 1
            Case FetchOrientation.Absolute
                Dim n = CInt(ALargo(Evaluar(s.FetchType.RowOffset)))
                c.Posicion = If(n >= 0, n - 1, c.Filas.Count + n)
            Case FetchOrientation.Relative : c.Posicion += CInt(ALargo(Evaluar(s.FetchType.RowOffset)))
        End Select
        If c.Posicion < 0 OrElse c.Posicion >= c.Filas.Count Then
            c.Posicion = If(c.Posicion < 0, -1, c.Filas.Count)
            estadoFetch = -1
            Return
        End If
        estadoFetch = 0
        Dim fila = c.Filas(c.Posicion)
        If s.IntoVariables IsNot Nothing AndAlso s.IntoVariables.Count > 0 Then
            If s.IntoVariables.Count <> fila.Length Then Throw New ErrorSql(16924, "Cursorfetch: The number of variables declared in the INTO list must match that of selected columns.")
            For i = 0 To fila.Length - 1
                Asignar(s.IntoVariables(i), fila(i), AssignmentKind.Equals)
            Next
        Else
            ' FETCH without INTO returns the row as a result set
            Dim res As New Resultado With {.Columnas = New List(Of Columna)}
            For i = 0 To fila.Length - 1
                ' Columns of a FETCH without INTO come out unnamed and typed as text. SQL Server
                ' returns them with the cursor query's column names and types.
                res.Columnas.Add(New Columna With {.Nombre = "", .Tipo = GetType(String)})
            Next
            res.Filas.Add(fila.Select(Function(x) ValorResultado(x, ClaseTipo.Texto, -1)).ToArray())
            amb.Resultados.Add(res)
        End If
    End Sub

    ' ------------------------------------------------------------------ SELECT

    Private Sub EjecutarSelect(s As SelectStatement)
        If s.Into IsNot Nothing Then Throw New ErrorSql(50000, "SELECT ... INTO is not supported by the stand-in.")
        Dim q = TryCast(s.QueryExpression, QuerySpecification)
        If q IsNot Nothing AndAlso q.SelectElements.Any(Function(e) TypeOf e Is SelectSetVariable) Then
            If Not q.SelectElements.All(Function(e) TypeOf e Is SelectSetVariable) Then
                Throw New ErrorSql(141, "A SELECT statement that assigns a value to a variable must not be combined with data-retrieval operations.")
            End If
            Dim asignaciones = q.SelectElements.Cast(Of SelectSetVariable)().ToList()
            Dim t = Traducir(s, s, Function(tr) PrefijoCte(tr, s) & tr.EmitirConsulta(q, asignaciones.Select(Function(a) tr.Emitir(a.Expression))))
            Dim n = 0L
            Using cmd = Comando(t.Item1, t.Item2)
                Try
                    Using r = cmd.ExecuteReader()
                        While r.Read()
                            n += 1
                            For i = 0 To asignaciones.Count - 1
                                Asignar(asignaciones(i).Variable, r.GetValue(i), asignaciones(i).AssignmentKind)
                            Next
                        End While
                    End Using
                Catch ex As SqliteException
                    Throw TraducirError(ex, t.Item1)
                End Try
            End Using
            filasUltimas = n
            Return
        End If
        amb.Resultados.Add(Seleccionar(s))
    End Sub

    Private Function PrefijoCte(tr As Traductor, s As StatementWithCtesAndXmlNamespaces) As String
        If s.WithCtesAndXmlNamespaces Is Nothing OrElse s.WithCtesAndXmlNamespaces.CommonTableExpressions.Count = 0 Then Return ""
        Return "WITH " & String.Join(", ", s.WithCtesAndXmlNamespaces.CommonTableExpressions.Select(
            Function(c) Traductor.Corchete(c.ExpressionName.Value) &
                If(c.Columns.Count > 0, " (" & String.Join(", ", c.Columns.Select(Function(x) Traductor.Corchete(x.Value))) & ")", "") &
                " AS (" & tr.Emitir(c.QueryExpression) & ")")) & " "
    End Function

    ''' <summary>Runs a query and builds the typed result set.</summary>
    Private Function Seleccionar(s As SelectStatement) As Resultado
        Dim tr As New Traductor(Me, s)
        Dim texto = PrefijoCte(tr, s) & tr.Emitir(s.QueryExpression)
        ' what the parse tree says about each column (when the select list has no *)
        Dim q = Traductor.PrimeraConsulta(s.QueryExpression)
        Dim nombres As List(Of String) = Nothing
        Dim tipos As List(Of TipoSql) = Nothing
        If q IsNot Nothing AndAlso q.SelectElements.All(Function(e) TypeOf e Is SelectScalarExpression) Then
            nombres = New List(Of String)
            tipos = New List(Of TipoSql)
            For Each e In q.SelectElements.Cast(Of SelectScalarExpression)()
                nombres.Add(Traductor.NombreColumnaResultado(e))
                tipos.Add(tr.TipoDe(e.Expression))
            Next
            ' a compound query: the branches decide the type together
            If Not TypeOf s.QueryExpression Is QuerySpecification Then UnirTiposCompuestos(tr, s.QueryExpression, tipos)
        End If
        Dim res As New Resultado With {.Columnas = New List(Of Columna)}
        Dim declarados As New List(Of TipoSql)
        Dim crudas As New List(Of Object())
        Using cmd = Comando(texto, tr.Parametros)
            Try
                Using r = cmd.ExecuteReader()
                    For i = 0 To r.FieldCount - 1
                        Dim d As TipoSql = Nothing
                        Try
                            d = TipoSql.DesdeDeclaracion(r.GetDataTypeName(i))
                        Catch
                        End Try
                        declarados.Add(d)
                        Dim nombre = If(nombres IsNot Nothing AndAlso i < nombres.Count, nombres(i), r.GetName(i))
                        res.Columnas.Add(New Columna With {.Nombre = nombre})
                    Next
                    While r.Read()
                        Dim fila(r.FieldCount - 1) As Object
                        r.GetValues(fila)
                        crudas.Add(fila)
                    End While
                End Using
            Catch ex As SqliteException
                Throw TraducirError(ex, texto)
            End Try
        End Using
        For i = 0 To res.Columnas.Count - 1
            Dim t As TipoSql = declarados(i)
            If tipos IsNot Nothing AndAlso i < tipos.Count AndAlso tipos(i) IsNot Nothing Then
                ' the tree knows better for expressions; a plain column keeps its declared type
                If t Is Nothing OrElse Not TypeOf q.SelectElements(i) Is SelectScalarExpression OrElse
                   Not TypeOf CType(q.SelectElements(i), SelectScalarExpression).Expression Is ColumnReferenceExpression Then
                    If t Is Nothing Then t = tipos(i)
                End If
            End If
            Dim col = res.Columnas(i)
            Dim clase As ClaseTipo
            Dim escala = -1
            If t IsNot Nothing AndAlso t.Clase <> ClaseTipo.Desconocido Then
                clase = t.Clase
                If clase = ClaseTipo.Decimal Then escala = If(t.Escala >= 0, t.Escala, -1)
            Else
                clase = ClasePorValores(crudas, i)
            End If
            ' an int column whose values do not fit becomes bigint
            If clase = ClaseTipo.Entero AndAlso crudas.Any(Function(f) TypeOf f(i) Is Long AndAlso (CLng(f(i)) > Integer.MaxValue OrElse CLng(f(i)) < Integer.MinValue)) Then clase = ClaseTipo.EnteroLargo
            ' a datetime expression whose values are not dates (e.g. ISNULL(fecha, '')) is sent as text
            If clase = ClaseTipo.Fecha AndAlso crudas.Any(Function(f) TypeOf f(i) Is String AndAlso Not EsTextoIso(f(i))) Then
                Dim r As Date
                If crudas.Any(Function(f) TypeOf f(i) Is String AndAlso Not IntentarFecha(CStr(f(i)), 0, r)) Then clase = ClaseTipo.Texto
            End If
            col.Tipo = TipoSql.TipoDeClase(clase)
            col.Escala = escala
            For Each f In crudas
                f(i) = ValorResultado(f(i), clase, escala)
            Next
        Next
        res.Filas.AddRange(crudas)
        filasUltimas = crudas.Count
        Return res
    End Function

    Private Sub UnirTiposCompuestos(tr As Traductor, q As QueryExpression, tipos As List(Of TipoSql))
        Dim ramas As New List(Of QuerySpecification)
        Dim pila As New Stack(Of QueryExpression)
        pila.Push(q)
        While pila.Count > 0
            Dim x = pila.Pop()
            If TypeOf x Is BinaryQueryExpression Then
                pila.Push(CType(x, BinaryQueryExpression).FirstQueryExpression)
                pila.Push(CType(x, BinaryQueryExpression).SecondQueryExpression)
            ElseIf TypeOf x Is QueryParenthesisExpression Then
                pila.Push(CType(x, QueryParenthesisExpression).QueryExpression)
            ElseIf TypeOf x Is QuerySpecification Then
                ramas.Add(CType(x, QuerySpecification))
            End If
        End While
        For i = 0 To tipos.Count - 1
            Dim mejor = tipos(i)
            For Each rama In ramas
                If i >= rama.SelectElements.Count Then Continue For
                Dim e = TryCast(rama.SelectElements(i), SelectScalarExpression)
                If e Is Nothing Then Continue For
                Dim t = tr.TipoDe(e.Expression)
                If t Is Nothing Then Continue For
                If mejor Is Nothing OrElse Traductor.Precedencia(t) > Traductor.Precedencia(mejor) Then
                    mejor = t
                ElseIf t.Clase = ClaseTipo.Decimal AndAlso mejor.Clase = ClaseTipo.Decimal AndAlso t.Escala > mejor.Escala Then
                    mejor = t
                End If
            Next
            tipos(i) = mejor
        Next
    End Sub

    Private Shared Function ClasePorValores(filas As List(Of Object()), i As Integer) As ClaseTipo
        Dim hay = False, todosEnteros = True, todosFecha = True, todosNumeros = True, binario = False
        For Each f In filas
            Dim v = f(i)
            If EsNulo(v) Then Continue For
            hay = True
            If TypeOf v Is Byte() Then binario = True
            If Not TypeOf v Is Long Then todosEnteros = False
            If Not EsNumero(v) Then todosNumeros = False
            If Not EsTextoIso(v) Then todosFecha = False
        Next
        If Not hay Then Return ClaseTipo.Entero
        If binario Then Return ClaseTipo.Binario
        If todosEnteros Then Return ClaseTipo.Entero
        If todosNumeros Then Return ClaseTipo.Decimal
        If todosFecha Then Return ClaseTipo.Fecha
        Return ClaseTipo.Texto
    End Function

    ' ------------------------------------------------------------------ INSERT / UPDATE / DELETE

    Private Function NombreDestino(tr As Traductor, t As TableReference, ByRef info As TablaInfo) As String
        If TypeOf t Is NamedTableReference Then
            Dim n = CType(t, NamedTableReference).SchemaObject.BaseIdentifier.Value
            info = Tabla(n)
            If info Is Nothing Then Throw New ErrorSql(208, "Invalid object name '" & n & "'.")
            Return If(n.StartsWith("#"), "temp.", "") & Traductor.Corchete(n)
        End If
        If TypeOf t Is VariableTableReference Then
            Dim n = CType(t, VariableTableReference).Variable.Name.ToUpperInvariant()
            info = TablaDeVariable(n)
            If info Is Nothing Then Throw New ErrorSql(1087, "Must declare the table variable """ & n & """.")
            Return "temp." & Traductor.Corchete(info.Nombre)
        End If
        Throw New ErrorSql(50000, "Target not supported by the stand-in: " & t.GetType().Name)
    End Function

    Private Function AliasDestino(t As TableReference) As String
        Dim a = TryCast(t, TableReferenceWithAlias)
        If a IsNot Nothing AndAlso a.Alias IsNot Nothing Then Return " AS " & Traductor.Corchete(a.Alias.Value)
        Return ""
    End Function

    Private Sub EjecutarModificacion(st As TSqlStatement)
        Dim ins = TryCast(st, InsertStatement)
        If ins IsNot Nothing AndAlso TypeOf ins.InsertSpecification.InsertSource Is ExecuteInsertSource Then
            InsertarDesdeExec(ins)
            Return
        End If
        Dim info As TablaInfo = Nothing
        Dim t = Traducir(st, st, Function(tr) TextoModificacion(tr, st, info))
        Dim n As Integer
        Using cmd = Comando(t.Item1, t.Item2)
            Try
                n = cmd.ExecuteNonQuery()
            Catch ex As SqliteException
                Throw TraducirError(ex, t.Item1)
            End Try
        End Using
        filasUltimas = n
        ' last_insert_rowid gives the rowid of the inserted row even when the table has no
        ' identity column. In that case SQL Server sets @@IDENTITY to NULL.
        If ins IsNot Nothing AndAlso n > 0 Then
            Using cmd = cn.CreateCommand()
                cmd.CommandText = "SELECT last_insert_rowid()"
                identidad = cmd.ExecuteScalar()
            End Using
        End If
        If Not sinCuenta Then amb.Resultados.Add(New Resultado With {.FilasAfectadas = n})
    End Sub

    Private Function TextoModificacion(tr As Traductor, st As TSqlStatement, ByRef info As TablaInfo) As String
        If TypeOf st Is InsertStatement Then
            Dim s = CType(st, InsertStatement).InsertSpecification
            If s.OutputClause IsNot Nothing OrElse s.OutputIntoClause IsNot Nothing Then Throw New ErrorSql(50000, "OUTPUT is not supported by the stand-in.")
            Dim destino = NombreDestino(tr, s.Target, info)
            Dim texto = "INSERT INTO " & destino
            If s.Columns.Count > 0 Then
                texto &= " (" & String.Join(", ", s.Columns.Select(Function(c) Traductor.Corchete(c.MultiPartIdentifier.Identifiers.Last().Value))) & ")"
            End If
            Dim v = TryCast(s.InsertSource, ValuesInsertSource)
            If v IsNot Nothing Then
                If v.IsDefaultValues Then Return texto & " DEFAULT VALUES"
                Return texto & " VALUES " & String.Join(", ", v.RowValues.Select(Function(rv) "(" & String.Join(", ", rv.ColumnValues.Select(Function(x) tr.Emitir(x))) & ")"))
            End If
            Dim sel = TryCast(s.InsertSource, SelectInsertSource)
            Return texto & " " & PrefijoCte(tr, CType(st, InsertStatement)) & tr.Emitir(sel.Select)
        End If
        If TypeOf st Is UpdateStatement Then
            Dim s = CType(st, UpdateStatement).UpdateSpecification
            If s.OutputClause IsNot Nothing OrElse s.OutputIntoClause IsNot Nothing Then Throw New ErrorSql(50000, "OUTPUT is not supported by the stand-in.")
            If s.WhereClause IsNot Nothing AndAlso s.WhereClause.Cursor IsNot Nothing Then Throw New ErrorSql(50000, "WHERE CURRENT OF is not supported by the stand-in.")
            Dim destino = NombreDestino(tr, s.Target, info)
            Dim sets As New List(Of String)
            For Each c In s.SetClauses
                Dim a = TryCast(c, AssignmentSetClause)
                If a Is Nothing OrElse a.Column Is Nothing OrElse a.Variable IsNot Nothing Then Throw New ErrorSql(50000, "SET clause not supported by the stand-in.")
                Dim col = Traductor.Corchete(a.Column.MultiPartIdentifier.Identifiers.Last().Value)
                Dim valor = tr.Emitir(a.NewValue)
                Select Case a.AssignmentKind
                    Case AssignmentKind.Equals
                    Case AssignmentKind.AddEquals : valor = "SUMAR(" & col & ", " & valor & ")"
                    Case AssignmentKind.SubtractEquals : valor = "(" & col & " - " & valor & ")"
                    Case AssignmentKind.MultiplyEquals : valor = "(" & col & " * " & valor & ")"
                    Case AssignmentKind.DivideEquals : valor = "(" & col & " / " & valor & ")"
                End Select
                sets.Add(col & " = " & valor)
            Next
            Dim texto = "UPDATE " & destino & AliasDestino(s.Target) & " SET " & String.Join(", ", sets)
            If s.FromClause IsNot Nothing Then texto &= " " & TextoFromUpdate(tr, s)
            If s.WhereClause IsNot Nothing Then texto &= " " & tr.Emitir(s.WhereClause)
            Return texto
        End If
        Dim d = CType(st, DeleteStatement).DeleteSpecification
        If d.OutputClause IsNot Nothing OrElse d.OutputIntoClause IsNot Nothing Then Throw New ErrorSql(50000, "OUTPUT is not supported by the stand-in.")
        If d.FromClause IsNot Nothing Then Throw New ErrorSql(50000, "DELETE ... FROM ... JOIN is not supported by the stand-in.")
        Dim texto2 = "DELETE FROM " & NombreDestino(tr, d.Target, info) & AliasDestino(d.Target)
        If d.WhereClause IsNot Nothing Then texto2 &= " " & tr.Emitir(d.WhereClause)
        Return texto2
    End Function

    ''' <summary>UPDATE ... FROM: SQLite's UPDATE FROM must not name the target again; only the simple form is taken.</summary>
    Private Function TextoFromUpdate(tr As Traductor, s As UpdateSpecification) As String
        Dim destino = TryCast(s.Target, NamedTableReference)
        If destino IsNot Nothing AndAlso destino.Alias Is Nothing Then
            For Each r In s.FromClause.TableReferences
                Dim n = TryCast(r, NamedTableReference)
                If n IsNot Nothing AndAlso (String.Equals(n.SchemaObject.BaseIdentifier.Value, destino.SchemaObject.BaseIdentifier.Value, StringComparison.OrdinalIgnoreCase) OrElse
                    (n.Alias IsNot Nothing AndAlso String.Equals(n.Alias.Value, destino.SchemaObject.BaseIdentifier.Value, StringComparison.OrdinalIgnoreCase))) Then
                    Throw New ErrorSql(50000, "UPDATE ... FROM that repeats the target table is not supported by the stand-in.")
                End If
            Next
        End If
        Return tr.Emitir(s.FromClause)
    End Function

    Private Sub InsertarDesdeExec(ins As InsertStatement)
        Dim s = ins.InsertSpecification
        Dim info As TablaInfo = Nothing
        Dim tr As New Traductor(Me, ins)
        Dim destino = NombreDestino(tr, s.Target, info)
        Dim res = EjecutarExec(CType(s.InsertSource, ExecuteInsertSource).Execute, False)
        ' Only the last result set of the procedure is inserted. SQL Server's INSERT ... EXEC
        ' inserts the rows of every result set the procedure returns.
        Dim conjunto = res.LastOrDefault(Function(r) r.Columnas IsNot Nothing)
        Dim n = 0
        If conjunto IsNot Nothing Then
            Dim cols = If(s.Columns.Count > 0, s.Columns.Select(Function(c) c.MultiPartIdentifier.Identifiers.Last().Value).ToList(), info.Columnas.Where(Function(c) Not c.Identidad).Select(Function(c) c.Nombre).ToList())
            Dim texto = "INSERT INTO " & destino & " (" & String.Join(", ", cols.Select(AddressOf Traductor.Corchete)) & ") VALUES (" & String.Join(", ", Enumerable.Range(0, cols.Count).Select(Function(i) "@p" & i)) & ")"
            For Each fila In conjunto.Filas
                Using cmd = cn.CreateCommand()
                    cmd.CommandText = texto
                    For i = 0 To cols.Count - 1
                        cmd.Parameters.AddWithValue("@p" & i, ValorSqlite(If(i < fila.Length, fila(i), DBNull.Value)))
                    Next
                    Try
                        n += cmd.ExecuteNonQuery()
                    Catch ex As SqliteException
                        Throw TraducirError(ex, texto)
                    End Try
                End Using
            Next
        End If
        filasUltimas = n
        If Not sinCuenta Then amb.Resultados.Add(New Resultado With {.FilasAfectadas = n})
    End Sub

    ' ------------------------------------------------------------------ EXEC and procedures

    Private Sub EjecutarExec(s As ExecuteStatement)
        amb.Resultados.AddRange(EjecutarExec(s.ExecuteSpecification, True))
    End Sub

    Private Function EjecutarExec(e As ExecuteSpecification, asignarRetorno As Boolean) As List(Of Resultado)
        Dim cadenas = TryCast(e.ExecutableEntity, ExecutableStringList)
        If cadenas IsNot Nothing Then
            ' EXEC('...'): dynamic SQL runs as its own batch
            Dim texto = String.Concat(cadenas.Strings.Select(Function(x) TextoDe(Evaluar(x))))
            Dim anterior = amb
            Try
                Return EjecutarLote(texto, Nothing)
            Finally
                amb = anterior
            End Try
        End If
        Dim pr = TryCast(e.ExecutableEntity, ExecutableProcedureReference)
        If pr Is Nothing OrElse pr.ProcedureReference Is Nothing OrElse pr.ProcedureReference.ProcedureReference Is Nothing Then
            Throw New ErrorSql(50000, "EXEC form not supported by the stand-in.")
        End If
        Dim nombre = pr.ProcedureReference.ProcedureReference.Name.BaseIdentifier.Value
        Dim p = motor.Procedimiento(nombre)
        If p Is Nothing Then Throw New ErrorSql(2812, "Could not find stored procedure '" & nombre & "'.")
        Dim valores As New List(Of KeyValuePair(Of String, Object))
        Dim vueltas As New Dictionary(Of Integer, VariableReference)
        For Each x In pr.Parameters
            If x.IsOutput AndAlso TypeOf x.ParameterValue Is VariableReference Then vueltas(valores.Count) = CType(x.ParameterValue, VariableReference)
            Dim v As Object
            If TypeOf x.ParameterValue Is ColumnReferenceExpression AndAlso String.Equals(CType(x.ParameterValue, ColumnReferenceExpression).MultiPartIdentifier?.Identifiers.Last().Value, "DEFAULT", StringComparison.OrdinalIgnoreCase) Then
                Continue For
            End If
            v = Evaluar(x.ParameterValue)
            valores.Add(New KeyValuePair(Of String, Object)(If(x.Variable Is Nothing, "", x.Variable.Name), v))
        Next
        Dim retorno As Integer
        Dim salida As New Dictionary(Of Integer, Object)
        Dim res = LlamarProcedimiento(p, valores, retorno, amb.Profundidad + 1, salida)
        For Each kv In salida
            Dim destino As VariableReference = Nothing
            If vueltas.TryGetValue(kv.Key, destino) Then Asignar(destino, kv.Value, AssignmentKind.Equals)
        Next
        If asignarRetorno AndAlso e.Variable IsNot Nothing Then Asignar(e.Variable, CLng(retorno), AssignmentKind.Equals)
        Return res
    End Function

    ''' <summary>Runs a procedure; salida receives, by index in valores, the final value of each OUTPUT parameter.</summary>
    Private Function LlamarProcedimiento(p As Procedimiento, valores As List(Of KeyValuePair(Of String, Object)), ByRef retorno As Integer, profundidad As Integer,
                                         Optional salida As Dictionary(Of Integer, Object) = Nothing) As List(Of Resultado)
        If profundidad > 32 Then Throw New ErrorSql(217, "Maximum stored procedure, function, trigger, or view nesting level exceeded (limit 32).")
        Dim a As New Ambito With {.Profundidad = profundidad}
        Dim posicion = 0
        Dim asignados As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim destinos As New Dictionary(Of Integer, String)
        Dim anterior = amb
        amb = a
        Try
            ' parameters: by name when named, otherwise by position
            For Each par In p.Parametros
                a.Variables(par.VariableName.Value.ToUpperInvariant()) = New Variable With {.Tipo = TipoSql.Desde(par.DataType)}
            Next
            For indice = 0 To valores.Count - 1
                Dim kv = valores(indice)
                Dim destino As ProcedureParameter = Nothing
                If kv.Key <> "" AndAlso Not kv.Key.StartsWith("@RETURN", StringComparison.OrdinalIgnoreCase) Then
                    Dim n = NombreVariable(kv.Key)
                    destino = p.Parametros.FirstOrDefault(Function(x) String.Equals(x.VariableName.Value, n, StringComparison.OrdinalIgnoreCase))
                    If destino Is Nothing Then Throw New ErrorSql(8145, n & " is not a parameter for procedure " & p.Nombre & ".")
                ElseIf kv.Key = "" Then
                    If posicion >= p.Parametros.Count Then Throw New ErrorSql(8144, "Procedure or function " & p.Nombre & " has too many arguments specified.")
                    destino = p.Parametros(posicion)
                    posicion += 1
                Else
                    Continue For
                End If
                Dim v = a.Variables(destino.VariableName.Value.ToUpperInvariant())
                v.Valor = ConvertirA(If(kv.Value, DBNull.Value), v.Tipo)
                asignados.Add(destino.VariableName.Value)
                If destino.Modifier = ParameterModifier.Output Then destinos(indice) = destino.VariableName.Value.ToUpperInvariant()
            Next
            For Each par In p.Parametros
                If asignados.Contains(par.VariableName.Value) Then Continue For
                If par.Value Is Nothing Then
                    ' An OUTPUT parameter with no default may be left out here. SQL Server still
                    ' raises error 201 for any parameter without a default that the caller does
                    ' not supply.
                    If par.Modifier = ParameterModifier.Output Then Continue For
                    Throw New ErrorSql(201, "Procedure or function '" & p.Nombre & "' expects parameter '" & par.VariableName.Value & "', which was not supplied.")
                End If
                Dim v = a.Variables(par.VariableName.Value.ToUpperInvariant())
                v.Valor = ConvertirA(Evaluar(par.Value), v.Tipo)
            Next
        Finally
            amb = anterior
        End Try
        Dim guardaCuenta = sinCuenta
        Try
            Dim res = EjecutarEnAmbito(a, p.Cuerpo)
            retorno = a.Retorno
            Return res
        Finally
            sinCuenta = guardaCuenta
            If salida IsNot Nothing Then
                For Each kv In destinos
                    salida(kv.Key) = a.Variables(kv.Value).Valor
                Next
            End If
        End Try
    End Function

    ' ------------------------------------------------------------------ errors

    Private Shared ReadOnly ReMarca As New Regex("#TSQL(\d+)#(.*?)('?\.?)$", RegexOptions.Singleline)

    Private Function Limpiar(ex As ErrorSql) As ErrorSql
        Dim m = ReMarca.Match(ex.Message)
        If m.Success Then Return New ErrorSql(CInt(m.Groups(1).Value), m.Groups(2).Value.TrimEnd("'"c))
        Return ex
    End Function

    ''' <summary>A SQLite error as the ErrorSql SQL Server would have raised.</summary>
    Private Function TraducirError(ex As SqliteException, texto As String) As ErrorSql
        Dim msg = ex.Message
        Dim m = Regex.Match(msg, "#TSQL(\d+)#(.*)", RegexOptions.Singleline)
        If m.Success Then
            Dim t = m.Groups(2).Value
            t = Regex.Replace(t, "'\.?\s*$", "")
            Return New ErrorSql(CInt(m.Groups(1).Value), t)
        End If
        Dim detalle = Regex.Replace(msg, "^SQLite Error \d+: '(.*)'\.?$", "$1", RegexOptions.Singleline)
        Select Case ex.SqliteErrorCode
            Case 19 ' constraint
                Dim t = Regex.Match(detalle, "failed: ([^.\s,]+)\.")
                Dim tabla = If(t.Success, t.Groups(1).Value, "?")
                Select Case ex.SqliteExtendedErrorCode
                    Case 1555, 2067
                        Dim clave = If(ex.SqliteExtendedErrorCode = 1555, "PRIMARY KEY", "UNIQUE KEY")
                        ' The constraint name is always built as PK_ plus the table name, even for
                        ' a UNIQUE constraint, and both cases give 2627. SQL Server reports the
                        ' real constraint name and raises 2601 for a duplicate in a unique index.
                        Return New ErrorSql(If(ex.SqliteExtendedErrorCode = 1555, 2627, 2627), "Violation of " & clave & " constraint 'PK_" & tabla & "'. Cannot insert duplicate key in object 'dbo." & tabla & "'.")
                    Case 1299
                        Dim c = Regex.Match(detalle, "failed: ([^.\s]+)\.(\S+)")
                        ' The text always ends in "INSERT fails." and names schema dbo, also for
                        ' an UPDATE, where SQL Server says "UPDATE fails."
                        Return New ErrorSql(515, "Cannot insert the value NULL into column '" & If(c.Success, c.Groups(2).Value, "?") & "', table 'dbo." & If(c.Success, c.Groups(1).Value, "?") & "'; column does not allow nulls. INSERT fails.")
                    Case Else
                        Return New ErrorSql(547, "The statement conflicted with a constraint: " & detalle)
                End Select
            Case 5, 6
                Return New ErrorSql(1222, "Lock request time out period exceeded.")
        End Select
        Dim x = Regex.Match(detalle, "no such table: (?:\w+\.)?(\S+)")
        If x.Success Then Return New ErrorSql(208, "Invalid object name '" & x.Groups(1).Value.Trim("["c, "]"c) & "'.")
        x = Regex.Match(detalle, "no such column: (\S+)")
        If x.Success Then
            Dim c = x.Groups(1).Value
            If c.Contains(".") Then c = c.Substring(c.LastIndexOf("."c) + 1)
            If c.StartsWith("@") Then Return New ErrorSql(137, "Must declare the scalar variable """ & c & """.")
            Return New ErrorSql(207, "Invalid column name '" & c.Trim("["c, "]"c) & "'.")
        End If
        x = Regex.Match(detalle, "no such function: (\S+)")
        If x.Success Then Return New ErrorSql(195, "'" & x.Groups(1).Value & "' is not a recognized built-in function name.")
        x = Regex.Match(detalle, "ambiguous column name: (\S+)")
        If x.Success Then Return New ErrorSql(209, "Ambiguous column name '" & x.Groups(1).Value & "'.")
        x = Regex.Match(detalle, "table (\S+) has no column named (\S+)")
        If x.Success Then Return New ErrorSql(207, "Invalid column name '" & x.Groups(2).Value & "'.")
        x = Regex.Match(detalle, "(\d+) values for (\d+) columns")
        ' Error 110 is returned whichever side has more items. SQL Server raises 109 when there
        ' are more columns than values and 110 only when there are fewer.
        If x.Success Then Return New ErrorSql(110, "There are fewer columns in the INSERT statement than values specified in the VALUES clause. The number of values in the VALUES clause must match the number of columns specified in the INSERT statement.")
        If detalle.Contains("syntax error") Then Return New ErrorSql(102, "Incorrect syntax (stand-in could not run it on SQLite: " & detalle & ")" & If(texto Is Nothing, "", " in: " & texto))
        Return New ErrorSql(50000, detalle & If(texto Is Nothing, "", " [SQLite text: " & texto & "]"))
    End Function
End Class
