' SQL Server stand-in (stubs/SqlServer), T-SQL engine: turns a parsed T-SQL fragment into SQLite text. The text is
' emitted from the fragment's own tokens; the nodes where T-SQL and SQLite differ are replaced by rewritten text
' (recursively). It also infers the T-SQL type of expressions. Part of the test stand-in, not the real product.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text
Imports Microsoft.SqlServer.TransactSql.ScriptDom

''' <summary>What the translator needs from the running session.</summary>
Public Interface IContextoTraduccion
    ''' <summary>Declared type of a variable (name upper case with @), Nothing when unknown.</summary>
    Function TipoVariable(nombre As String) As TipoSql
    ''' <summary>The temp table behind a table variable (name upper case with @), Nothing when not declared.</summary>
    Function TablaDeVariable(nombre As String) As TablaInfo
    ''' <summary>A table of the schema, Nothing when unknown.</summary>
    Function Tabla(nombre As String) As TablaInfo
End Interface

Public Class Traductor
    Private ReadOnly ctx As IContextoTraduccion
    Private ReadOnly tokens As IList(Of TSqlParserToken)
    Private ReadOnly candidatos As New Dictionary(Of Integer, List(Of TSqlFragment))
    Private ReadOnly orden As New Dictionary(Of TSqlFragment, Integer)(ReferenceEqualityComparer.Instance)
    Private ReadOnly enProceso As New HashSet(Of TSqlFragment)(ReferenceEqualityComparer.Instance)
    Private ReadOnly padres As New Dictionary(Of TSqlFragment, TSqlFragment)(ReferenceEqualityComparer.Instance)
    ''' <summary>Names (upper case, with @) of the parameters the emitted text uses.</summary>
    Public ReadOnly Parametros As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    ' tables of the statement: alias or name -> table (derived tables get a made-up TablaInfo)
    Private ReadOnly aliasTablas As New Dictionary(Of String, TablaInfo)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly tablasEnOrden As New List(Of TablaInfo)
    Private ReadOnly derivadas As New List(Of QueryDerivedTable)
    Private ReadOnly consultas As New List(Of QuerySpecification)
    Private derivadasResueltas As Boolean

    ' SQLite keywords that T-SQL lets through as plain identifiers; emitted in brackets
    Private Shared ReadOnly ClavesSqlite As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "ABORT", "ACTION", "AFTER", "ALWAYS", "ANALYZE", "ATTACH", "AUTOINCREMENT", "BEFORE", "CONFLICT", "DEFERRABLE",
        "DEFERRED", "DETACH", "DO", "EACH", "EXCLUDE", "EXCLUSIVE", "FAIL", "FILTER", "FIRST", "FOLLOWING", "GENERATED",
        "GLOB", "GROUPS", "IGNORE", "IMMEDIATE", "INDEXED", "INITIALLY", "INSTEAD", "ISNULL", "LAST", "LIMIT", "MATCH",
        "MATERIALIZED", "NOTHING", "NOTNULL", "NULLS", "OFFSET", "OTHERS", "PARTITION", "PRAGMA", "PRECEDING", "QUERY",
        "RAISE", "RANGE", "RECURSIVE", "REGEXP", "REINDEX", "RELEASE", "RENAME", "REPLACE", "RETURNING", "ROW", "ROWS",
        "TEMP", "TEMPORARY", "TIES", "UNBOUNDED", "VACUUM", "VIRTUAL", "WINDOW", "WITHOUT", "CURRENT_DATE", "CURRENT_TIME"}

    Public Sub New(ctx As IContextoTraduccion, raiz As TSqlFragment)
        Me.ctx = ctx
        Me.tokens = raiz.ScriptTokenStream
        Dim v As New Recolector(Me)
        raiz.Accept(v)
    End Sub

    ' ------------------------------------------------------------------ collecting

    Private Class Recolector
        Inherits TSqlFragmentVisitor
        Private ReadOnly t As Traductor
        Private ReadOnly pila As New Stack(Of TSqlFragment)
        Public Sub New(t As Traductor)
            Me.t = t
        End Sub
        Public Overrides Sub Visit(node As TSqlFragment)
            t.orden(node) = t.orden.Count
            If t.NecesitaReescritura(node) Then
                Dim l As List(Of TSqlFragment) = Nothing
                If Not t.candidatos.TryGetValue(node.FirstTokenIndex, l) Then
                    l = New List(Of TSqlFragment)
                    t.candidatos(node.FirstTokenIndex) = l
                End If
                l.Add(node)
            End If
            Dim nt = TryCast(node, NamedTableReference)
            If nt IsNot Nothing Then
                Dim info = t.ctx.Tabla(nt.SchemaObject.BaseIdentifier.Value)
                If info IsNot Nothing Then
                    t.tablasEnOrden.Add(info)
                    t.aliasTablas(nt.SchemaObject.BaseIdentifier.Value) = info
                    If nt.Alias IsNot Nothing Then t.aliasTablas(nt.Alias.Value) = info
                End If
            End If
            Dim vt = TryCast(node, VariableTableReference)
            If vt IsNot Nothing Then
                Dim info = t.ctx.TablaDeVariable(vt.Variable.Name.ToUpperInvariant())
                If info IsNot Nothing Then
                    t.tablasEnOrden.Add(info)
                    t.aliasTablas(vt.Variable.Name) = info
                    If vt.Alias IsNot Nothing Then t.aliasTablas(vt.Alias.Value) = info
                End If
            End If
            Dim qd = TryCast(node, QueryDerivedTable)
            If qd IsNot Nothing AndAlso qd.Alias IsNot Nothing Then t.derivadas.Add(qd)
            If TypeOf node Is QuerySpecification Then t.consultas.Add(CType(node, QuerySpecification))
        End Sub
    End Class

    Private Function NecesitaReescritura(f As TSqlFragment) As Boolean
        If TypeOf f Is QuerySpecification OrElse TypeOf f Is OrderByClause OrElse TypeOf f Is GroupByClause Then Return True
        If TypeOf f Is QueryParenthesisExpression Then Return True
        If TypeOf f Is BinaryQueryExpression Then Return CType(f, BinaryQueryExpression).OrderByClause IsNot Nothing
        If TypeOf f Is SelectScalarExpression Then Return CType(f, SelectScalarExpression).ColumnName IsNot Nothing
        If TypeOf f Is NamedTableReference OrElse TypeOf f Is VariableTableReference Then Return True
        If TypeOf f Is FunctionCall OrElse TypeOf f Is ConvertCall OrElse TypeOf f Is CastCall OrElse TypeOf f Is TryCastCall OrElse TypeOf f Is TryConvertCall Then Return True
        If TypeOf f Is LeftFunctionCall OrElse TypeOf f Is RightFunctionCall OrElse TypeOf f Is ParameterlessCall OrElse TypeOf f Is IIfCall Then Return True
        If TypeOf f Is BinaryExpression OrElse TypeOf f Is BooleanComparisonExpression OrElse TypeOf f Is BooleanTernaryExpression Then Return True
        If TypeOf f Is VariableReference OrElse TypeOf f Is GlobalVariableExpression Then Return True
        If TypeOf f Is ColumnReferenceExpression Then Return CType(f, ColumnReferenceExpression).MultiPartIdentifier IsNot Nothing AndAlso CType(f, ColumnReferenceExpression).MultiPartIdentifier.Count > 2
        If TypeOf f Is MoneyLiteral Then Return True
        Return False
    End Function

    ' ------------------------------------------------------------------ emitting

    ''' <summary>SQLite text for a fragment of the statement given to the constructor.</summary>
    Public Function Emitir(f As TSqlFragment) As String
        If f Is Nothing Then Return ""
        If Not enProceso.Contains(f) Then
            Dim l As List(Of TSqlFragment) = Nothing
            If candidatos.TryGetValue(f.FirstTokenIndex, l) AndAlso l.Contains(f) Then Return Reescribir(f)
        End If
        Return EmitirTokens(f)
    End Function

    Private Function EmitirTokens(f As TSqlFragment) As String
        Dim sb As New StringBuilder()
        Dim i = f.FirstTokenIndex
        While i <= f.LastTokenIndex
            Dim c = CandidatoEn(i, f)
            If c IsNot Nothing Then
                sb.Append(" ").Append(Reescribir(c)).Append(" ")
                i = c.LastTokenIndex + 1
                Continue While
            End If
            sb.Append(TextoToken(i))
            i += 1
        End While
        Return sb.ToString()
    End Function

    Private Function CandidatoEn(i As Integer, dentroDe As TSqlFragment) As TSqlFragment
        Dim l As List(Of TSqlFragment) = Nothing
        If Not candidatos.TryGetValue(i, l) Then Return Nothing
        Dim mejor As TSqlFragment = Nothing
        For Each c In l
            If c Is dentroDe OrElse enProceso.Contains(c) Then Continue For
            If c.LastTokenIndex > dentroDe.LastTokenIndex Then Continue For
            ' a node with the same span as dentroDe must be its descendant (visited later)
            If c.FirstTokenIndex = dentroDe.FirstTokenIndex AndAlso c.LastTokenIndex = dentroDe.LastTokenIndex Then
                Dim oc As Integer, od As Integer
                If orden.TryGetValue(c, oc) AndAlso orden.TryGetValue(dentroDe, od) AndAlso oc < od Then Continue For
            End If
            If mejor Is Nothing OrElse c.LastTokenIndex > mejor.LastTokenIndex OrElse
               (c.LastTokenIndex = mejor.LastTokenIndex AndAlso orden(c) < orden(mejor)) Then mejor = c
        Next
        Return mejor
    End Function

    Private Function TextoToken(i As Integer) As String
        Dim tk = tokens(i)
        Select Case tk.TokenType
            Case TSqlTokenType.SingleLineComment, TSqlTokenType.MultilineComment : Return " "
            Case TSqlTokenType.Semicolon : Return " "
            Case TSqlTokenType.UnicodeStringLiteral
                Return tk.Text.Substring(1)
            Case TSqlTokenType.AsciiStringOrQuotedIdentifier
                ' "text" with QUOTED_IDENTIFIER off is a string
                Return "'" & tk.Text.Substring(1, tk.Text.Length - 2).Replace("""""", """").Replace("'", "''") & "'"
            Case TSqlTokenType.Variable
                Dim n = tk.Text.ToUpperInvariant()
                If n.StartsWith("@@") Then n = "@__" & n.Substring(2)
                Parametros.Add(n)
                Return n
            Case TSqlTokenType.Identifier
                If ClavesSqlite.Contains(tk.Text) AndAlso Not SigueParentesis(i) Then Return "[" & tk.Text & "]"
                If tk.Text.StartsWith("#") Then Return "[" & tk.Text & "]"
                Return tk.Text
            Case TSqlTokenType.QuotedIdentifier
                If tk.Text.StartsWith("""") Then Return "[" & tk.Text.Substring(1, tk.Text.Length - 2).Replace("""""", """") & "]"
                Return tk.Text
        End Select
        Return tk.Text
    End Function

    Private Function SigueParentesis(i As Integer) As Boolean
        For j = i + 1 To tokens.Count - 1
            Select Case tokens(j).TokenType
                Case TSqlTokenType.WhiteSpace, TSqlTokenType.SingleLineComment, TSqlTokenType.MultilineComment : Continue For
                Case TSqlTokenType.LeftParenthesis : Return True
                Case Else : Return False
            End Select
        Next
        Return False
    End Function

    Public Shared Function Corchete(nombre As String) As String
        Return "[" & nombre.Replace("]", "]]") & "]"
    End Function

    Private Function Reescribir(f As TSqlFragment) As String
        enProceso.Add(f)
        Try
            Return ReescribirNodo(f)
        Finally
            enProceso.Remove(f)
        End Try
    End Function

    Private Function ReescribirNodo(f As TSqlFragment) As String
        Select Case True
            Case TypeOf f Is QuerySpecification : Return EmitirConsulta(CType(f, QuerySpecification), Nothing)
            Case TypeOf f Is OrderByClause
                Dim o = CType(f, OrderByClause)
                Return " ORDER BY " & String.Join(", ", o.OrderByElements.Select(Function(e) EmitirOrden(e)))
            Case TypeOf f Is GroupByClause
                Dim g = CType(f, GroupByClause)
                Return " GROUP BY " & String.Join(", ", g.GroupingSpecifications.Select(Function(e) EmitirAgrupacion(e)))
            Case TypeOf f Is QueryParenthesisExpression
                Return Emitir(CType(f, QueryParenthesisExpression).QueryExpression)
            Case TypeOf f Is BinaryQueryExpression
                ' compound with ORDER BY: SQLite only orders by result columns, so order the compound as a subquery
                Dim b = CType(f, BinaryQueryExpression)
                Return "SELECT * FROM (" & Emitir(b.FirstQueryExpression) & " " & OperadorCompuesto(b) & " " & Emitir(b.SecondQueryExpression) & ") " & Emitir(b.OrderByClause)
            Case TypeOf f Is SelectScalarExpression
                Dim s = CType(f, SelectScalarExpression)
                Return Emitir(s.Expression) & " AS " & Corchete(NombreAlias(s.ColumnName))
            Case TypeOf f Is NamedTableReference
                Dim n = CType(f, NamedTableReference)
                Return NombreTabla(n.SchemaObject) & If(n.Alias IsNot Nothing, " AS " & Corchete(n.Alias.Value), "")
            Case TypeOf f Is VariableTableReference
                Dim v = CType(f, VariableTableReference)
                Return TablaVariable(v.Variable.Name) & If(v.Alias IsNot Nothing, " AS " & Corchete(v.Alias.Value), " AS " & Corchete(v.Variable.Name))
            Case TypeOf f Is VariableReference
                Dim n = CType(f, VariableReference).Name.ToUpperInvariant()
                Parametros.Add(n)
                Return n
            Case TypeOf f Is GlobalVariableExpression
                Dim n = "@__" & CType(f, GlobalVariableExpression).Name.Substring(2).ToUpperInvariant()
                Parametros.Add(n)
                Return n
            Case TypeOf f Is ColumnReferenceExpression
                Dim ids = CType(f, ColumnReferenceExpression).MultiPartIdentifier.Identifiers
                ' A column reference with three or more parts keeps only its last two (table and
                ' column) in this stub, so database and schema qualifiers are ignored; SQL Server
                ' resolves them.
                Return String.Join(".", ids.Skip(ids.Count - 2).Select(Function(x) Corchete(x.Value)))
            Case TypeOf f Is MoneyLiteral
                Return CType(f, MoneyLiteral).Value.Replace("$", "")
            Case TypeOf f Is FunctionCall : Return EmitirFuncion(CType(f, FunctionCall))
            Case TypeOf f Is ConvertCall
                Dim c = CType(f, ConvertCall)
                Return EmitirConversion(c.Parameter, c.DataType, c.Style)
            Case TypeOf f Is TryConvertCall
                Dim c = CType(f, TryConvertCall)
                Return EmitirConversion(c.Parameter, c.DataType, c.Style)
            Case TypeOf f Is CastCall
                Dim c = CType(f, CastCall)
                Return EmitirConversion(c.Parameter, c.DataType, Nothing)
            Case TypeOf f Is TryCastCall
                Dim c = CType(f, TryCastCall)
                Return EmitirConversion(c.Parameter, c.DataType, Nothing)
            Case TypeOf f Is LeftFunctionCall
                Return "TLEFT(" & String.Join(", ", CType(f, LeftFunctionCall).Parameters.Select(Function(p, i) If(i = 0, EmitirComoTexto(p), Emitir(p)))) & ")"
            Case TypeOf f Is RightFunctionCall
                Return "TRIGHT(" & String.Join(", ", CType(f, RightFunctionCall).Parameters.Select(Function(p, i) If(i = 0, EmitirComoTexto(p), Emitir(p)))) & ")"
            Case TypeOf f Is ParameterlessCall
                Select Case CType(f, ParameterlessCall).ParameterlessCallType
                    Case ParameterlessCallType.CurrentTimestamp : Return "GETDATE()"
                    ' CURRENT_USER, SESSION_USER, USER and SYSTEM_USER written without parentheses
                    ' always give 'dbo' in this stub; SQL Server returns the name of the current
                    ' user or login.
                    Case Else : Return "'dbo'"
                End Select
            Case TypeOf f Is IIfCall
                Dim c = CType(f, IIfCall)
                Return "(CASE WHEN " & Emitir(c.Predicate) & " THEN " & Emitir(c.ThenExpression) & " ELSE " & Emitir(c.ElseExpression) & " END)"
            Case TypeOf f Is BinaryExpression : Return EmitirBinaria(CType(f, BinaryExpression))
            Case TypeOf f Is BooleanComparisonExpression : Return EmitirComparacion(CType(f, BooleanComparisonExpression))
            Case TypeOf f Is BooleanTernaryExpression
                Dim b = CType(f, BooleanTernaryExpression)
                Dim a = Emitir(b.FirstExpression), x = Emitir(b.SecondExpression), y = Emitir(b.ThirdExpression)
                If EsFecha(b.FirstExpression) Then
                    If Not EsFecha(b.SecondExpression) Then x = "FECHA_ISO(" & x & ")"
                    If Not EsFecha(b.ThirdExpression) Then y = "FECHA_ISO(" & y & ")"
                End If
                Dim op = If(b.TernaryExpressionType = BooleanTernaryExpressionType.NotBetween, " NOT BETWEEN ", " BETWEEN ")
                Return "(" & a & op & x & " AND " & y & ")"
        End Select
        Return EmitirTokens(f)
    End Function

    Private Shared Function OperadorCompuesto(b As BinaryQueryExpression) As String
        Select Case b.BinaryQueryExpressionType
            Case BinaryQueryExpressionType.Except : Return "EXCEPT"
            Case BinaryQueryExpressionType.Intersect : Return "INTERSECT"
            Case Else : Return If(b.All, "UNION ALL", "UNION")
        End Select
    End Function

    Public Shared Function NombreAlias(c As IdentifierOrValueExpression) As String
        If c.Identifier IsNot Nothing Then Return c.Identifier.Value
        If c.ValueExpression IsNot Nothing AndAlso TypeOf c.ValueExpression Is StringLiteral Then Return CType(c.ValueExpression, StringLiteral).Value
        Return c.Value
    End Function

    Private Function NombreTabla(s As SchemaObjectName) As String
        ' Only the base name is kept, so schema, database and server parts are dropped in this
        ' stub and dbo.T and other.T name the same SQLite table; SQL Server keeps such tables
        ' apart.
        Return Corchete(s.BaseIdentifier.Value)
    End Function

    Private Function TablaVariable(nombre As String) As String
        Dim info = ctx.TablaDeVariable(nombre.ToUpperInvariant())
        If info Is Nothing Then Throw New ErrorSql(1087, "Must declare the table variable """ & nombre & """.")
        Return "temp." & Corchete(info.Nombre)
    End Function

    Private Function EmitirOrden(e As ExpressionWithSortOrder) As String
        Dim s = Emitir(e.Expression)
        If Not TypeOf e.Expression Is IntegerLiteral Then s &= " COLLATE TSQL"
        If e.SortOrder = SortOrder.Descending Then s &= " DESC"
        Return s
    End Function

    Private Function EmitirAgrupacion(g As GroupingSpecification) As String
        Dim eg = TryCast(g, ExpressionGroupingSpecification)
        ' ROLLUP, CUBE and GROUPING SETS raise error 50000 in this stub, while SQL Server supports
        ' them.
        If eg Is Nothing Then Throw New ErrorSql(50000, "GROUP BY option not supported by the stand-in: " & TextoOriginal(g))
        Dim t = TipoDe(eg.Expression)
        If t IsNot Nothing AndAlso t.Clase <> ClaseTipo.Texto Then Return Emitir(eg.Expression)
        Return Emitir(eg.Expression) & " COLLATE TSQL"
    End Function

    Public Function TextoOriginal(f As TSqlFragment) As String
        Dim sb As New StringBuilder()
        For i = f.FirstTokenIndex To f.LastTokenIndex
            sb.Append(tokens(i).Text)
        Next
        Return sb.ToString()
    End Function

    ''' <summary>SELECT text of a query specification; elementos replaces the select list when given (assignment SELECT).</summary>
    Public Function EmitirConsulta(q As QuerySpecification, elementos As IEnumerable(Of String)) As String
        Dim sb As New StringBuilder("SELECT ")
        If q.UniqueRowFilter = UniqueRowFilter.Distinct Then sb.Append("DISTINCT ")
        If elementos Is Nothing Then elementos = q.SelectElements.Select(Function(e) EmitirElemento(e))
        sb.Append(String.Join(", ", elementos))
        If q.FromClause IsNot Nothing Then sb.Append(" ").Append(Emitir(q.FromClause))
        If q.WhereClause IsNot Nothing Then sb.Append(" ").Append(Emitir(q.WhereClause))
        If q.GroupByClause IsNot Nothing Then sb.Append(" ").Append(Emitir(q.GroupByClause))
        If q.HavingClause IsNot Nothing Then sb.Append(" ").Append(Emitir(q.HavingClause))
        If q.OrderByClause IsNot Nothing Then sb.Append(" ").Append(Emitir(q.OrderByClause))
        If q.TopRowFilter IsNot Nothing Then
            ' TOP ... PERCENT raises error 50000 here, where SQL Server returns that share of the
            ' rows; TOP ... WITH TIES is not checked either, so LIMIT cuts at the count, while SQL
            ' Server also returns rows tied with the last one.
            If q.TopRowFilter.Percent Then Throw New ErrorSql(50000, "TOP ... PERCENT is not supported by the stand-in.")
            sb.Append(" LIMIT ").Append(Emitir(q.TopRowFilter.Expression))
        End If
        If q.OffsetClause IsNot Nothing Then
            If q.TopRowFilter Is Nothing Then sb.Append(" LIMIT -1")
            sb.Append(" OFFSET ").Append(Emitir(q.OffsetClause.OffsetExpression))
        End If
        Return sb.ToString()
    End Function

    Private Function EmitirElemento(e As SelectElement) As String
        If TypeOf e Is SelectSetVariable Then
            Throw New ErrorSql(141, "A SELECT statement that assigns a value to a variable must not be combined with data-retrieval operations.")
        End If
        Return Emitir(e)
    End Function

    Private Function EmitirConversion(valor As ScalarExpression, dt As DataTypeReference, estilo As ScalarExpression) As String
        Dim t = TipoSql.Desde(dt)
        Dim origen = TipoDe(valor)
        Dim escalaOrigen = If(origen IsNot Nothing AndAlso origen.Clase = ClaseTipo.Decimal, origen.Escala, -1)
        Return "CONVERTIR(" & Emitir(valor) & ", '" & t.Nombre & "', " & t.Longitud & ", " & t.Precision & ", " & t.Escala & ", " &
            If(estilo Is Nothing, "NULL", Emitir(estilo)) & ", " & escalaOrigen & ")"
    End Function

    Private Function EmitirFuncion(f As FunctionCall) As String
        ' A call with a target, such as dbo.f(x) or a method on a value, always raises 4121 in
        ' this stub; SQL Server calls the function or method when it exists.
        If f.CallTarget IsNot Nothing Then Throw New ErrorSql(4121, "Cannot find either column or the user-defined function or aggregate """ & TextoOriginal(f) & """.")
        Dim nombre = f.FunctionName.Value.ToUpperInvariant()
        Dim ps = f.Parameters
        Dim args As Func(Of String) = Function() String.Join(", ", ps.Select(Function(p) Emitir(p)))
        Dim resto = If(f.OverClause IsNot Nothing, " " & Emitir(f.OverClause), "")
        Select Case nombre
            Case "ISNULL"
                If ps.Count <> 2 Then Throw New ErrorSql(174, "The isnull function requires 2 argument(s).")
                Dim t = TipoDe(ps(0))
                If t IsNot Nothing AndAlso t.Clase = ClaseTipo.Fecha AndAlso Not EsFecha(ps(1)) Then
                    Return "IFNULL(" & Emitir(ps(0)) & ", FECHA_ISO(" & Emitir(ps(1)) & "))"
                End If
                Return "IFNULL(" & Emitir(ps(0)) & ", " & Emitir(ps(1)) & ")"
            Case "GETDATE", "SYSDATETIME", "CURRENT_TIMESTAMP", "GETUTCDATE"
                ' SYSDATETIME and CURRENT_TIMESTAMP both become GETDATE() here, and SYSDATETIME is
                ' typed DATETIME below; in SQL Server SYSDATETIME returns datetime2(7), with more
                ' fractional precision than datetime.
                Return If(nombre = "GETUTCDATE", "GETUTCDATE()", "GETDATE()")
            Case "DATEPART", "DATEADD", "DATEDIFF", "DATENAME"
                Dim partes As New List(Of String)
                For i = 0 To ps.Count - 1
                    If i = 0 AndAlso TypeOf ps(0) Is ColumnReferenceExpression Then
                        partes.Add("'" & CType(ps(0), ColumnReferenceExpression).MultiPartIdentifier.Identifiers.Last().Value & "'")
                    ElseIf i = 0 AndAlso TypeOf ps(0) Is IdentifierLiteral Then
                        partes.Add("'" & CType(ps(0), IdentifierLiteral).Value & "'")
                    Else
                        partes.Add(Emitir(ps(i)))
                    End If
                Next
                Return nombre & "(" & String.Join(", ", partes) & ")"
            Case "SCOPE_IDENTITY"
                Parametros.Add("@__IDENTITY")
                Return "@__IDENTITY"
            Case "REPLACE" : Return "TREPLACE(" & args() & ")"
            Case "CHAR" : Return "TCHAR(" & args() & ")"
            ' These always give 'sa' in this stub, whatever the session, and any argument (such as
            ' the id given to USER_NAME) is not emitted; SQL Server returns the current login or
            ' user name, or looks up the given id.
            Case "SUSER_SNAME", "USER_NAME", "SUSER_NAME", "SYSTEM_USER", "ORIGINAL_LOGIN" : Return "'sa'"
            ' HOST_NAME is a fixed 'localhost' here; SQL Server returns the workstation name the
            ' client sent when connecting.
            Case "HOST_NAME" : Return "'localhost'"
            ' APP_NAME is fixed in this stub; SQL Server returns the application name given in the
            ' connection.
            Case "APP_NAME" : Return "''"
            ' DB_NAME is always 'master' here and its optional database id argument is ignored;
            ' SQL Server returns the current database's name, or the name for the given id.
            Case "DB_NAME" : Return "'master'"
            Case "OBJECT_ID"
                ' Only table and view rows of sqlite_master are searched, the optional second
                ' argument (object type) is not emitted, and the result is the SQLite rowid; SQL
                ' Server also finds procedures, functions and other objects and returns its own
                ' object id.
                Return "(SELECT rowid FROM sqlite_master WHERE type IN ('table','view') AND name = TREPLACE(TREPLACE(TREPLACE(" & Emitir(ps(0)) & ",'dbo.',''),'[',''),']','') COLLATE NOCASE)"
            Case "COUNT_BIG" : Return "COUNT(" & If(f.UniqueRowFilter = UniqueRowFilter.Distinct, "DISTINCT ", "") & args() & ")" & resto
            Case "MAX", "MIN", "SUM", "AVG", "COUNT"
                ' an aggregate in a subquery's WHERE aggregates the outer query's columns; SQLite takes it so as a scalar SELECT
                If f.OverClause Is Nothing AndAlso EnWhere(f) Then Return "(SELECT " & nombre & "(" & If(f.UniqueRowFilter = UniqueRowFilter.Distinct, "DISTINCT ", "") & args() & "))"
            Case "RTRIM", "LTRIM", "TRIM", "LEN", "UPPER", "LOWER", "SUBSTRING", "REPLICATE", "REVERSE", "DATALENGTH", "CHARINDEX"
                ' a decimal turned into text keeps its scale (10.50, not 10.5)
                Dim primero = If(nombre = "CHARINDEX", 1, 0)
                Return nombre & "(" & String.Join(", ", ps.Select(Function(p, i) If(i = primero, EmitirComoTexto(p), Emitir(p)))) & ")"
        End Select
        Return nombre & "(" & If(f.UniqueRowFilter = UniqueRowFilter.Distinct, "DISTINCT ", "") & args() & ")" & resto
    End Function

    ''' <summary>Whether f is in the WHERE clause of the innermost query that holds it.</summary>
    Private Function EnWhere(f As TSqlFragment) As Boolean
        Dim q = consultas.Where(Function(c) c.FirstTokenIndex <= f.FirstTokenIndex AndAlso c.LastTokenIndex >= f.LastTokenIndex).
            OrderBy(Function(c) c.LastTokenIndex - c.FirstTokenIndex).FirstOrDefault()
        Return q IsNot Nothing AndAlso q.WhereClause IsNot Nothing AndAlso
            q.WhereClause.FirstTokenIndex <= f.FirstTokenIndex AndAlso q.WhereClause.LastTokenIndex >= f.LastTokenIndex
    End Function

    ''' <summary>An expression used as text: a decimal with a known scale goes through A_TEXTO so it keeps its decimals.</summary>
    Private Function EmitirComoTexto(e As ScalarExpression) As String
        Dim t = TipoDe(e)
        If t IsNot Nothing AndAlso t.Clase = ClaseTipo.Decimal AndAlso t.Escala > 0 Then Return "A_TEXTO(" & Emitir(e) & ", " & t.Escala & ")"
        Return Emitir(e)
    End Function

    Private Function EmitirBinaria(b As BinaryExpression) As String
        Dim a = Emitir(b.FirstExpression), c = Emitir(b.SecondExpression)
        Dim ta = TipoDe(b.FirstExpression), tc = TipoDe(b.SecondExpression)
        Select Case b.BinaryExpressionType
            Case BinaryExpressionType.Add
                If ta IsNot Nothing AndAlso tc IsNot Nothing AndAlso EsNumericoPuro(ta) AndAlso EsNumericoPuro(tc) Then Return "(" & a & " + " & c & ")"
                Return "SUMAR(" & a & ", " & c & ")"
            Case BinaryExpressionType.Subtract
                If (ta IsNot Nothing AndAlso ta.Clase = ClaseTipo.Fecha) OrElse ta Is Nothing OrElse ta.Clase = ClaseTipo.Texto Then Return "RESTAR(" & a & ", " & c & ")"
                Return "(" & a & " - " & c & ")"
            Case BinaryExpressionType.Multiply : Return "(" & a & " * " & c & ")"
            Case BinaryExpressionType.Divide
                If EsDecimalOReal(ta) OrElse EsDecimalOReal(tc) Then Return "((1.0 * " & a & ") / " & c & ")"
                Return "(" & a & " / " & c & ")"
            Case BinaryExpressionType.Modulo : Return "(" & a & " % " & c & ")"
            Case BinaryExpressionType.BitwiseAnd : Return "(" & a & " & " & c & ")"
            Case BinaryExpressionType.BitwiseOr : Return "(" & a & " | " & c & ")"
            Case BinaryExpressionType.BitwiseXor : Return "((" & a & " | " & c & ") - (" & a & " & " & c & "))"
        End Select
        Return EmitirTokens(b)
    End Function

    Private Shared Function EsNumericoPuro(t As TipoSql) As Boolean
        Return t.EsNumerico
    End Function

    Private Shared Function EsDecimalOReal(t As TipoSql) As Boolean
        Return t IsNot Nothing AndAlso (t.Clase = ClaseTipo.Decimal OrElse t.Clase = ClaseTipo.Real)
    End Function

    Private Function EmitirComparacion(b As BooleanComparisonExpression) As String
        Dim op As String
        Select Case b.ComparisonType
            Case BooleanComparisonType.Equals : op = "="
            Case BooleanComparisonType.GreaterThan : op = ">"
            Case BooleanComparisonType.LessThan : op = "<"
            Case BooleanComparisonType.GreaterThanOrEqualTo, BooleanComparisonType.NotLessThan : op = ">="
            Case BooleanComparisonType.LessThanOrEqualTo, BooleanComparisonType.NotGreaterThan : op = "<="
            Case BooleanComparisonType.NotEqualToBrackets, BooleanComparisonType.NotEqualToExclamation : op = "<>"
            Case Else : Throw New ErrorSql(4147, "The query uses non-ANSI outer join operators (""*="" or ""=*"").")
        End Select
        Dim a = Emitir(b.FirstExpression), c = Emitir(b.SecondExpression)
        Dim ta = TipoDe(b.FirstExpression), tc = TipoDe(b.SecondExpression)
        Dim fa = ta IsNot Nothing AndAlso ta.Clase = ClaseTipo.Fecha, fc = tc IsNot Nothing AndAlso tc.Clase = ClaseTipo.Fecha
        If fa OrElse fc Then
            If Not fa Then a = "FECHA_ISO(" & a & ")"
            If Not fc Then c = "FECHA_ISO(" & c & ")"
            Return "(" & a & " " & op & " " & c & ")"
        End If
        Dim na = ta IsNot Nothing AndAlso ta.EsNumerico, nc = tc IsNot Nothing AndAlso tc.EsNumerico
        If na AndAlso nc Then Return "(" & a & " " & op & " " & c & ")"
        ' a number against text that is not a column: T-SQL converts the text to the number
        If na AndAlso tc IsNot Nothing AndAlso tc.Clase = ClaseTipo.Texto AndAlso Not EsColumna(b.SecondExpression) Then Return "(" & a & " " & op & " " & TextoANumero(c, ta) & ")"
        If nc AndAlso ta IsNot Nothing AndAlso ta.Clase = ClaseTipo.Texto AndAlso Not EsColumna(b.FirstExpression) Then Return "(" & TextoANumero(a, tc) & " " & op & " " & c & ")"
        If na OrElse nc Then Return "(" & a & " " & op & " " & c & ")"
        Return "(" & a & " " & op & " (" & c & ") COLLATE TSQL)"
    End Function

    ''' <summary>Text turned into the number type it is compared with: an error when it is no number of that type
    ''' ('' and 'abc' fail for numeric/decimal (8114); '' is 0 and '1.5' fails for int (245)).</summary>
    Private Shared Function TextoANumero(texto As String, tipo As TipoSql) As String
        Select Case tipo.Clase
            Case ClaseTipo.Decimal : Return "NORM_REAL(" & texto & ")"
            Case ClaseTipo.Entero, ClaseTipo.EnteroLargo : Return "CONVERTIR(" & texto & ", 'BIGINT', -1, -1, -1, NULL, -1)"
        End Select
        Return "CAST(" & texto & " AS NUMERIC)"
    End Function

    Private Shared Function EsColumna(e As ScalarExpression) As Boolean
        Do While TypeOf e Is ParenthesisExpression
            e = CType(e, ParenthesisExpression).Expression
        Loop
        Return TypeOf e Is ColumnReferenceExpression
    End Function

    ' ------------------------------------------------------------------ types

    Public Function EsFecha(e As ScalarExpression) As Boolean
        Dim t = TipoDe(e)
        Return t IsNot Nothing AndAlso t.Clase = ClaseTipo.Fecha
    End Function

    Private Sub ResolverDerivadas()
        If derivadasResueltas Then Return
        derivadasResueltas = True
        For Each d In derivadas
            Dim info As New TablaInfo With {.Nombre = d.Alias.Value}
            Dim q = PrimeraConsulta(d.QueryExpression)
            If q IsNot Nothing Then
                For Each el In q.SelectElements
                    Dim s = TryCast(el, SelectScalarExpression)
                    If s Is Nothing Then Continue For
                    Dim nombre = NombreColumnaResultado(s)
                    If nombre <> "" Then info.Columnas.Add(New ColumnaTabla With {.Nombre = nombre, .Tipo = TipoDe(s.Expression)})
                Next
            End If
            aliasTablas(d.Alias.Value) = info
            tablasEnOrden.Add(info)
        Next
    End Sub

    Public Shared Function PrimeraConsulta(q As QueryExpression) As QuerySpecification
        Do
            If TypeOf q Is QuerySpecification Then Return CType(q, QuerySpecification)
            If TypeOf q Is QueryParenthesisExpression Then
                q = CType(q, QueryParenthesisExpression).QueryExpression
            ElseIf TypeOf q Is BinaryQueryExpression Then
                q = CType(q, BinaryQueryExpression).FirstQueryExpression
            Else
                Return Nothing
            End If
        Loop
    End Function

    ''' <summary>Name SQL Server gives a select-list column: its alias, the column name, or "" for an expression.</summary>
    Public Shared Function NombreColumnaResultado(s As SelectScalarExpression) As String
        If s.ColumnName IsNot Nothing Then Return NombreAlias(s.ColumnName)
        Dim c = TryCast(s.Expression, ColumnReferenceExpression)
        If c IsNot Nothing AndAlso c.MultiPartIdentifier IsNot Nothing Then Return c.MultiPartIdentifier.Identifiers.Last().Value
        Return ""
    End Function

    Public Function Columna(c As ColumnReferenceExpression) As ColumnaTabla
        If c.MultiPartIdentifier Is Nothing Then Return Nothing
        Dim ids = c.MultiPartIdentifier.Identifiers
        Dim nombre = ids(ids.Count - 1).Value
        Dim info As TablaInfo = Nothing
        If ids.Count >= 2 Then
            If Not aliasTablas.TryGetValue(ids(ids.Count - 2).Value, info) Then
                ResolverDerivadas()
                If Not aliasTablas.TryGetValue(ids(ids.Count - 2).Value, info) Then Return Nothing
            End If
            Return info.Columna(nombre)
        End If
        For Each t In tablasEnOrden
            Dim col = t.Columna(nombre)
            If col IsNot Nothing Then Return col
        Next
        ResolverDerivadas()
        For Each t In tablasEnOrden
            Dim col = t.Columna(nombre)
            If col IsNot Nothing Then Return col
        Next
        Return Nothing
    End Function

    ''' <summary>T-SQL type of an expression, Nothing when it cannot be told from the tree.</summary>
    Public Function TipoDe(e As ScalarExpression) As TipoSql
        If e Is Nothing Then Return Nothing
        Select Case True
            Case TypeOf e Is ColumnReferenceExpression
                Dim c = Columna(CType(e, ColumnReferenceExpression))
                Return If(c Is Nothing, Nothing, c.Tipo)
            Case TypeOf e Is ParenthesisExpression : Return TipoDe(CType(e, ParenthesisExpression).Expression)
            Case TypeOf e Is UnaryExpression : Return TipoDe(CType(e, UnaryExpression).Expression)
            Case TypeOf e Is IntegerLiteral
                Dim v As Long
                ' An integer literal outside the int range is typed NUMERIC(19,0) in this stub;
                ' SQL Server gives it a decimal precision equal to its digit count, so 3000000000
                ' is numeric(10,0).
                If Long.TryParse(CType(e, IntegerLiteral).Value, v) AndAlso (v > Integer.MaxValue OrElse v < Integer.MinValue) Then Return New TipoSql("NUMERIC", , 19, 0)
                Return New TipoSql("INT")
            Case TypeOf e Is NumericLiteral
                Dim s = CType(e, NumericLiteral).Value
                If s.ToUpperInvariant().Contains("E") Then Return New TipoSql("FLOAT")
                Dim p = s.IndexOf("."c)
                Return New TipoSql("NUMERIC", , 38, If(p < 0, 0, s.Length - p - 1))
            Case TypeOf e Is MoneyLiteral : Return New TipoSql("MONEY")
            ' Every string literal is typed VARCHAR here, N'...' included; SQL Server types N'...'
            ' literals as nvarchar.
            Case TypeOf e Is StringLiteral : Return New TipoSql("VARCHAR", Math.Max(1, CType(e, StringLiteral).Value.Length))
            Case TypeOf e Is NullLiteral : Return Nothing
            Case TypeOf e Is VariableReference : Return ctx.TipoVariable(CType(e, VariableReference).Name.ToUpperInvariant())
            ' Every @@ variable is typed INT in this stub; in SQL Server some, such as @@VERSION
            ' and @@SERVERNAME, are nvarchar.
            Case TypeOf e Is GlobalVariableExpression : Return New TipoSql("INT")
            Case TypeOf e Is ConvertCall : Return TipoSql.Desde(CType(e, ConvertCall).DataType)
            Case TypeOf e Is CastCall : Return TipoSql.Desde(CType(e, CastCall).DataType)
            Case TypeOf e Is TryConvertCall : Return TipoSql.Desde(CType(e, TryConvertCall).DataType)
            Case TypeOf e Is TryCastCall : Return TipoSql.Desde(CType(e, TryCastCall).DataType)
            Case TypeOf e Is LeftFunctionCall, TypeOf e Is RightFunctionCall : Return New TipoSql("VARCHAR", 8000)
            Case TypeOf e Is ParameterlessCall
                If CType(e, ParameterlessCall).ParameterlessCallType = ParameterlessCallType.CurrentTimestamp Then Return New TipoSql("DATETIME")
                Return New TipoSql("NVARCHAR", 128)
            Case TypeOf e Is ScalarSubquery
                Dim q = PrimeraConsulta(CType(e, ScalarSubquery).QueryExpression)
                If q Is Nothing OrElse q.SelectElements.Count = 0 Then Return Nothing
                Dim s = TryCast(q.SelectElements(0), SelectScalarExpression)
                Return If(s Is Nothing, Nothing, TipoDe(s.Expression))
            Case TypeOf e Is SearchedCaseExpression
                Dim c = CType(e, SearchedCaseExpression)
                Return Dominante(c.WhenClauses.Select(Function(w) w.ThenExpression).Concat({c.ElseExpression}))
            Case TypeOf e Is SimpleCaseExpression
                Dim c = CType(e, SimpleCaseExpression)
                Return Dominante(c.WhenClauses.Select(Function(w) w.ThenExpression).Concat({c.ElseExpression}))
            Case TypeOf e Is IIfCall
                Dim c = CType(e, IIfCall)
                Return Dominante({c.ThenExpression, c.ElseExpression})
            Case TypeOf e Is CoalesceExpression : Return Dominante(CType(e, CoalesceExpression).Expressions)
            Case TypeOf e Is NullIfExpression : Return TipoDe(CType(e, NullIfExpression).FirstExpression)
            Case TypeOf e Is BinaryExpression : Return TipoBinaria(CType(e, BinaryExpression))
            Case TypeOf e Is FunctionCall : Return TipoFuncion(CType(e, FunctionCall))
        End Select
        Return Nothing
    End Function

    Friend Shared Function Precedencia(t As TipoSql) As Integer
        Select Case t.Clase
            Case ClaseTipo.Fecha : Return 8
            Case ClaseTipo.Real : Return 7
            Case ClaseTipo.Decimal : Return 6
            Case ClaseTipo.EnteroLargo : Return 5
            Case ClaseTipo.Entero : Return 4
            Case ClaseTipo.Logico : Return 3
            Case ClaseTipo.Texto : Return 2
            Case ClaseTipo.Binario : Return 1
        End Select
        Return 0
    End Function

    ''' <summary>The type T-SQL gives a set of result expressions (CASE, COALESCE): highest precedence, largest scale.</summary>
    Private Function Dominante(es As IEnumerable(Of ScalarExpression)) As TipoSql
        Dim mejor As TipoSql = Nothing
        Dim escala = -1
        For Each x In es
            If x Is Nothing Then Continue For
            Dim t = TipoDe(x)
            If t Is Nothing Then Continue For
            If t.Clase = ClaseTipo.Decimal Then escala = If(escala = -2 OrElse t.Escala = -2, -2, Math.Max(escala, t.Escala)) ' -2: a division's scale
            If mejor Is Nothing OrElse Precedencia(t) > Precedencia(mejor) Then mejor = t
        Next
        If mejor IsNot Nothing AndAlso mejor.Clase = ClaseTipo.Decimal AndAlso escala <> mejor.Escala Then
            mejor = New TipoSql("NUMERIC", , 38, escala)
        End If
        Return mejor
    End Function

    Private Function TipoBinaria(b As BinaryExpression) As TipoSql
        Dim ta = TipoDe(b.FirstExpression), tc = TipoDe(b.SecondExpression)
        If ta Is Nothing Then Return tc
        If tc Is Nothing Then Return ta
        If ta.Clase = ClaseTipo.Texto AndAlso tc.Clase = ClaseTipo.Texto Then
            Return New TipoSql("VARCHAR", If(ta.Longitud < 0 OrElse tc.Longitud < 0, 8000, Math.Min(8000, ta.Longitud + tc.Longitud)))
        End If
        Dim mayor = If(Precedencia(ta) >= Precedencia(tc), ta, tc)
        If mayor.Clase = ClaseTipo.Decimal Then
            Dim ea = If(ta.Clase = ClaseTipo.Decimal, ta.Escala, 0), ec = If(tc.Clase = ClaseTipo.Decimal, tc.Escala, 0)
            Select Case b.BinaryExpressionType
                Case BinaryExpressionType.Add, BinaryExpressionType.Subtract, BinaryExpressionType.Modulo
                    Return New TipoSql("NUMERIC", , 38, Math.Max(ea, ec))
                Case BinaryExpressionType.Multiply
                    Return New TipoSql("NUMERIC", , 38, Math.Min(ea + ec, 38))
                Case Else
                    ' Decimal results here always have precision 38, and a division's scale is
                    ' left as -2 (unknown); SQL Server derives the precision and scale from both
                    ' operands, for a division a scale of max(6, s1 + p2 + 1) before its 38-digit
                    ' cap.
                    Return New TipoSql("NUMERIC", , 38, -2) ' division: scale unknown
            End Select
        End If
        If mayor.Clase = ClaseTipo.Logico Then Return New TipoSql("INT")
        Return mayor
    End Function

    Private Function TipoFuncion(f As FunctionCall) As TipoSql
        Dim ps = f.Parameters
        Dim t0 = If(ps.Count > 0, TipoDe(ps(0)), Nothing)
        Select Case f.FunctionName.Value.ToUpperInvariant()
            Case "COUNT", "LEN", "CHARINDEX", "DATEPART", "DATEDIFF", "YEAR", "MONTH", "DAY", "ISNUMERIC", "ISDATE", "ASCII", "UNICODE", "SIGN", "DATALENGTH", "ROW_NUMBER", "RANK", "DENSE_RANK", "NTILE", "OBJECT_ID"
                Return New TipoSql("INT")
            Case "COUNT_BIG" : Return New TipoSql("BIGINT")
            Case "SUM"
                If t0 Is Nothing Then Return Nothing
                Select Case t0.Clase
                    Case ClaseTipo.Decimal : Return New TipoSql("NUMERIC", , 38, t0.Escala)
                    ' SUM of a bit value is typed INT here (AVG likewise below); SQL Server
                    ' rejects bit as the operand of SUM and AVG with an error.
                    Case ClaseTipo.Entero, ClaseTipo.Logico : Return New TipoSql("INT")
                End Select
                Return t0
            Case "AVG"
                If t0 Is Nothing Then Return Nothing
                Select Case t0.Clase
                    Case ClaseTipo.Decimal : Return New TipoSql("NUMERIC", , 38, Math.Max(6, t0.Escala))
                    Case ClaseTipo.Logico : Return New TipoSql("INT")
                End Select
                Return t0
            Case "MAX", "MIN", "ABS", "CEILING", "FLOOR", "ROUND", "NULLIF" : Return t0
            Case "ISNULL"
                If t0 IsNot Nothing Then Return t0
                Return If(ps.Count > 1, TipoDe(ps(1)), Nothing)
            Case "COALESCE" : Return Dominante(ps)
            Case "POWER"
                If t0 IsNot Nothing AndAlso (t0.Clase = ClaseTipo.Entero OrElse t0.Clase = ClaseTipo.EnteroLargo) Then Return t0
                Return New TipoSql("FLOAT")
            Case "SQRT", "RAND", "PI", "LOG", "EXP" : Return New TipoSql("FLOAT")
            Case "GETDATE", "SYSDATETIME", "GETUTCDATE", "DATEADD", "EOMONTH" : Return New TipoSql("DATETIME")
            Case "RTRIM", "LTRIM", "TRIM", "UPPER", "LOWER", "REPLICATE", "SUBSTRING", "REPLACE", "STR", "SPACE", "REVERSE", "CHAR", "NCHAR", "DATENAME", "SUSER_SNAME", "USER_NAME", "HOST_NAME", "APP_NAME", "DB_NAME", "NEWID", "CONCAT", "STUFF", "FORMAT"
                Return New TipoSql("VARCHAR", 8000)
            Case "SCOPE_IDENTITY" : Return New TipoSql("NUMERIC", , 38, 0)
        End Select
        Return Nothing
    End Function
End Class
