' SQL Server stand-in (stubs/SqlServer), T-SQL engine: the database. Opens or creates the SQLite file, runs the
' schema script on a new file, and keeps the declared T-SQL types of each table and the stored procedures.
' Part of the test stand-in, not the real product.
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite
Imports Microsoft.SqlServer.TransactSql.ScriptDom

''' <summary>A stored procedure created by CREATE PROCEDURE.</summary>
Public Class Procedimiento
    Public Nombre As String
    Public Parametros As IList(Of ProcedureParameter)
    Public Cuerpo As IList(Of TSqlStatement)
    Public Texto As String
End Class

Public Class Motor
    Public ReadOnly ArchivoBd As String
    Private ReadOnly tablas As New Dictionary(Of String, TablaInfo)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly procedimientos As New Dictionary(Of String, Procedimiento)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly candado As New Object()
    ''' <summary>Seconds a statement waits for a lock held by another connection.</summary>
    Public Property EsperaBloqueo As Integer = 20

    Public Sub New(archivoBd As String, archivoEsquema As String)
        Me.ArchivoBd = Path.GetFullPath(archivoBd)
        Dim dir = Path.GetDirectoryName(Me.ArchivoBd)
        If dir <> "" Then Directory.CreateDirectory(dir)
        Using cn = AbrirConexion()
            Using cmd = cn.CreateCommand()
                cmd.CommandText = "PRAGMA journal_mode=WAL"
                cmd.ExecuteNonQuery()
                cmd.CommandText = "CREATE TABLE IF NOT EXISTS __procedimientos (nombre TEXT PRIMARY KEY COLLATE NOCASE, texto TEXT)"
                cmd.ExecuteNonQuery()
                cmd.CommandText = "SELECT count(*) FROM sqlite_master WHERE type = 'table' AND name NOT LIKE '\_\_%' ESCAPE '\' AND name NOT LIKE 'sqlite%'"
                Dim n = CLng(cmd.ExecuteScalar())
                If n > 0 Then
                    CargarMetadatos(cn)
                    Return
                End If
            End Using
        End Using
        If archivoEsquema IsNot Nothing AndAlso File.Exists(archivoEsquema) Then
            EjecutarScript(File.ReadAllText(archivoEsquema))
        End If
    End Sub

    ''' <summary>Runs a T-SQL script made of batches separated by GO lines (schema, seed data).</summary>
    Public Sub EjecutarScript(texto As String)
        Dim s As New Sesion(Me)
        Try
            Dim n = 0
            For Each lote In DividirLotes(texto)
                n += 1
                If lote.Trim() = "" Then Continue For
                Try
                    s.EjecutarLote(lote, Nothing)
                Catch ex As ErrorSql
                    Throw New ErrorSql(ex.Numero, "Schema script, batch " & n & ": " & ex.Message)
                End Try
            Next
        Finally
            s.Cerrar()
        End Try
    End Sub

    Public Shared Function DividirLotes(texto As String) As List(Of String)
        Dim lotes As New List(Of String)
        Dim actual As New StringBuilder()
        For Each linea In texto.Replace(vbCrLf, vbLf).Split(ChrW(10))
            If Regex.IsMatch(linea, "^\s*GO\s*(--.*)?$", RegexOptions.IgnoreCase) Then
                lotes.Add(actual.ToString())
                actual.Clear()
            Else
                actual.Append(linea).Append(vbLf)
            End If
        Next
        lotes.Add(actual.ToString())
        Return lotes
    End Function

    ''' <summary>A new SQLite connection to the file with the T-SQL functions and collation registered.</summary>
    Public Function AbrirConexion() As SqliteConnection
        Dim csb As New SqliteConnectionStringBuilder With {
            .DataSource = ArchivoBd, .Pooling = False, .DefaultTimeout = EsperaBloqueo, .Mode = SqliteOpenMode.ReadWriteCreate}
        Dim cn As New SqliteConnection(csb.ToString())
        RegistrarFunciones(cn)
        cn.Open()
        Using cmd = cn.CreateCommand()
            cmd.CommandText = "PRAGMA busy_timeout=" & (EsperaBloqueo * 1000) & "; PRAGMA recursive_triggers=OFF; PRAGMA case_sensitive_like=OFF"
            cmd.ExecuteNonQuery()
        End Using
        Return cn
    End Function

    Private Sub CargarMetadatos(cn As SqliteConnection)
        Dim nombres As New List(Of String)
        Using cmd = cn.CreateCommand()
            cmd.CommandText = "SELECT name FROM sqlite_master WHERE type IN ('table','view') AND name NOT LIKE '\_\_%' ESCAPE '\' AND name NOT LIKE 'sqlite%'"
            Using r = cmd.ExecuteReader()
                While r.Read()
                    nombres.Add(r.GetString(0))
                End While
            End Using
            For Each n In nombres
                Dim info As New TablaInfo With {.Nombre = n}
                cmd.CommandText = "PRAGMA table_info(" & Traductor.Corchete(n) & ")"
                Using r = cmd.ExecuteReader()
                    While r.Read()
                        Dim decl = If(r.IsDBNull(2), "", r.GetString(2))
                        Dim t = TipoSql.DesdeDeclaracion(decl)
                        If t Is Nothing AndAlso String.Equals(decl, "INTEGER", StringComparison.OrdinalIgnoreCase) Then t = New TipoSql("INT")
                        If t Is Nothing Then t = New TipoSql("NVARCHAR", 4000)
                        info.Columnas.Add(New ColumnaTabla With {.Nombre = r.GetString(1), .Tipo = t,
                                          .Identidad = String.Equals(decl, "INTEGER", StringComparison.OrdinalIgnoreCase) AndAlso r.GetInt64(5) = 1})
                    End While
                End Using
                tablas(n) = info
            Next
            cmd.CommandText = "SELECT texto FROM __procedimientos"
            Dim textos As New List(Of String)
            Using r = cmd.ExecuteReader()
                While r.Read()
                    textos.Add(r.GetString(0))
                End While
            End Using
            For Each t In textos
                Dim frag = Analizar(t)
                For Each b In CType(frag, TSqlScript).Batches
                    For Each st In b.Statements
                        Dim body = TryCast(st, ProcedureStatementBody)
                        If body IsNot Nothing Then RegistrarProcedimiento(body, t, Nothing)
                    Next
                Next
            Next
        End Using
    End Sub

    ''' <summary>Parses T-SQL; throws ErrorSql 102 on a syntax error.</summary>
    Public Shared Function Analizar(sql As String) As TSqlFragment
        Dim parser As New TSql160Parser(False)
        Dim errores As IList(Of ParseError) = Nothing
        Dim frag As TSqlFragment
        Using sr As New StringReader(sql)
            frag = parser.Parse(sr, errores)
        End Using
        If errores IsNot Nothing AndAlso errores.Count > 0 Then
            Dim e = errores(0)
            Dim m = e.Message
            Throw New ErrorSql(102, m & " (line " & e.Line & ", column " & e.Column & ")")
        End If
        Return frag
    End Function

    ' ------------------------------------------------------------------ tables

    Public Function Tabla(nombre As String) As TablaInfo
        SyncLock candado
            Dim t As TablaInfo = Nothing
            tablas.TryGetValue(nombre, t)
            Return t
        End SyncLock
    End Function

    Friend Sub RegistrarTabla(info As TablaInfo)
        SyncLock candado
            tablas(info.Nombre) = info
        End SyncLock
    End Sub

    Friend Sub QuitarTabla(nombre As String)
        SyncLock candado
            tablas.Remove(nombre)
        End SyncLock
    End Sub

    ''' <summary>SQLite statements that create a table from a T-SQL CREATE TABLE / DECLARE @t TABLE definition:
    ''' the CREATE TABLE with typed columns (see TipoSql.DeclaracionSqlite) and the triggers that convert the values
    ''' written into datetime, char, numeric and bit columns as SQL Server would.</summary>
    Friend Shared Function SqlCrearTabla(info As TablaInfo, def As TableDefinition, temporal As Boolean, tr As Traductor) As List(Of String)
        Dim sentencias As New List(Of String)
        Dim nombre = Traductor.Corchete(info.Nombre)
        Dim cols As New List(Of String)
        Dim pk As List(Of String) = Nothing
        Dim unicas As New List(Of List(Of String))
        Dim identidad As ColumnDefinition = Nothing
        For Each c In def.ColumnDefinitions
            If c.IdentityOptions IsNot Nothing Then identidad = c
        Next
        ' table-level keys
        For Each k In def.TableConstraints
            Dim u = TryCast(k, UniqueConstraintDefinition)
            If u Is Nothing Then Continue For
            Dim l = u.Columns.Select(Function(x) x.Column.MultiPartIdentifier.Identifiers.Last().Value).ToList()
            If u.IsPrimaryKey Then pk = l Else unicas.Add(l)
        Next
        For Each c In def.ColumnDefinitions
            For Each k In c.Constraints
                Dim u = TryCast(k, UniqueConstraintDefinition)
                If u Is Nothing Then Continue For
                If u.IsPrimaryKey Then pk = New List(Of String) From {c.ColumnIdentifier.Value} Else unicas.Add(New List(Of String) From {c.ColumnIdentifier.Value})
            Next
        Next
        Dim identidadEsPk = identidad IsNot Nothing
        If identidad IsNot Nothing AndAlso pk IsNot Nothing AndAlso Not (pk.Count = 1 AndAlso String.Equals(pk(0), identidad.ColumnIdentifier.Value, StringComparison.OrdinalIgnoreCase)) Then
            unicas.Add(pk)
        End If
        If identidad IsNot Nothing Then pk = Nothing
        Dim normas As New List(Of String)
        For Each c In def.ColumnDefinitions
            Dim t As TipoSql
            If c.DataType Is Nothing Then
                t = New TipoSql("NVARCHAR", 4000) ' computed column: not supported, keep as text
            Else
                t = TipoSql.Desde(c.DataType)
            End If
            Dim col As New ColumnaTabla With {.Nombre = c.ColumnIdentifier.Value, .Tipo = t, .Identidad = c Is identidad}
            info.Columnas.Add(col)
            Dim sb As New StringBuilder(Traductor.Corchete(col.Nombre))
            If c Is identidad Then
                sb.Append(" INTEGER PRIMARY KEY AUTOINCREMENT")
            Else
                sb.Append(" ").Append(t.DeclaracionSqlite())
                Dim noNulo = False
                For Each k In c.Constraints
                    Dim nn = TryCast(k, NullableConstraintDefinition)
                    If nn IsNot Nothing AndAlso Not nn.Nullable Then noNulo = True
                Next
                If pk IsNot Nothing AndAlso pk.Any(Function(x) String.Equals(x, col.Nombre, StringComparison.OrdinalIgnoreCase)) Then noNulo = True
                If noNulo Then sb.Append(" NOT NULL")
                If c.DefaultConstraint IsNot Nothing AndAlso tr IsNot Nothing Then
                    sb.Append(" DEFAULT (").Append(tr.Emitir(c.DefaultConstraint.Expression)).Append(")")
                End If
                If t.Clase = ClaseTipo.Texto Then sb.Append(" COLLATE TSQL")
            End If
            cols.Add(sb.ToString())
            Dim c2 = Traductor.Corchete(col.Nombre)
            Select Case t.Clase
                Case ClaseTipo.Fecha : normas.Add(c2 & " = NORM_FECHA(" & c2 & ", '" & t.Nombre & "')")
                Case ClaseTipo.Texto
                    If t.Longitud >= 0 AndAlso t.Longitud <> Integer.MaxValue Then
                        normas.Add(c2 & " = NORM_CHAR(" & c2 & ", " & t.Longitud & ", " & If(t.EsCharFijo, 1, 0) & ", '" & col.Nombre.Replace("'", "''") & "')")
                    End If
                Case ClaseTipo.Entero, ClaseTipo.EnteroLargo
                    If c IsNot identidad Then normas.Add(c2 & " = NORM_ENTERO(" & c2 & ")")
                Case ClaseTipo.Decimal : normas.Add(c2 & " = NORM_DECIMAL(" & c2 & ", " & t.Escala & ")")
                Case ClaseTipo.Real : normas.Add(c2 & " = NORM_REAL(" & c2 & ")")
                Case ClaseTipo.Logico : normas.Add(c2 & " = NORM_BIT(" & c2 & ")")
            End Select
        Next
        If pk IsNot Nothing Then cols.Add("PRIMARY KEY (" & String.Join(", ", pk.Select(AddressOf Traductor.Corchete)) & ")")
        For Each u In unicas
            cols.Add("UNIQUE (" & String.Join(", ", u.Select(AddressOf Traductor.Corchete)) & ")")
        Next
        sentencias.Add("CREATE " & If(temporal, "TEMP ", "") & "TABLE " & nombre & " (" & String.Join(", ", cols) & ")")
        If identidad IsNot Nothing Then
            Dim semilla = 1L
            If identidad.IdentityOptions.IdentitySeed IsNot Nothing Then Long.TryParse(tr.TextoOriginal(identidad.IdentityOptions.IdentitySeed).Trim(), semilla)
            If semilla <> 1 Then sentencias.Add("INSERT INTO " & If(temporal, "temp.", "") & "sqlite_sequence (name, seq) VALUES ('" & info.Nombre.Replace("'", "''") & "', " & (semilla - 1) & ")")
        End If
        If normas.Count > 0 Then
            Dim cuerpo = "UPDATE " & nombre & " SET " & String.Join(", ", normas) & " WHERE rowid = NEW.rowid; "
            Dim pref = Traductor.Corchete("__norm_" & info.Nombre)
            pref = pref.Substring(0, pref.Length - 1)
            sentencias.Add("CREATE " & If(temporal, "TEMP ", "") & "TRIGGER " & pref & "_i] AFTER INSERT ON " & nombre & " BEGIN " & cuerpo & "END")
            sentencias.Add("CREATE " & If(temporal, "TEMP ", "") & "TRIGGER " & pref & "_u] AFTER UPDATE ON " & nombre & " BEGIN " & cuerpo & "END")
        End If
        Return sentencias
    End Function

    ' ------------------------------------------------------------------ procedures

    Public Function Procedimiento(nombre As String) As Procedimiento
        SyncLock candado
            Dim p As Procedimiento = Nothing
            procedimientos.TryGetValue(nombre, p)
            Return p
        End SyncLock
    End Function

    ''' <summary>Keeps a procedure; when cn is given it is also stored in the file (so a reopened database has it).</summary>
    Friend Sub RegistrarProcedimiento(body As ProcedureStatementBody, texto As String, cn As SqliteConnection)
        Dim nombre = body.ProcedureReference.Name.BaseIdentifier.Value
        Dim p As New Procedimiento With {.Nombre = nombre, .Parametros = body.Parameters, .Texto = texto,
            .Cuerpo = If(body.StatementList Is Nothing, New List(Of TSqlStatement), body.StatementList.Statements)}
        SyncLock candado
            procedimientos(nombre) = p
        End SyncLock
        If cn IsNot Nothing Then
            Using cmd = cn.CreateCommand()
                cmd.CommandText = "INSERT OR REPLACE INTO __procedimientos (nombre, texto) VALUES (@n, @t)"
                cmd.Parameters.AddWithValue("@n", nombre)
                cmd.Parameters.AddWithValue("@t", texto)
                cmd.ExecuteNonQuery()
            End Using
        End If
    End Sub

    Friend Sub QuitarProcedimiento(nombre As String, cn As SqliteConnection)
        SyncLock candado
            procedimientos.Remove(nombre)
        End SyncLock
        Using cmd = cn.CreateCommand()
            cmd.CommandText = "DELETE FROM __procedimientos WHERE nombre = @n"
            cmd.Parameters.AddWithValue("@n", nombre)
            cmd.ExecuteNonQuery()
        End Using
    End Sub
End Class
