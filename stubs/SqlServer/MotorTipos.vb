' SQL Server stand-in (stubs/SqlServer), T-SQL engine: T-SQL data types and how they map to SQLite and .NET.
' Part of the test stand-in, not the real product.
Imports System.Collections.Generic
Imports System.Globalization
Imports Microsoft.SqlServer.TransactSql.ScriptDom

''' <summary>Kind of value a T-SQL type holds, which decides its SQLite affinity and .NET type.</summary>
Public Enum ClaseTipo
    Desconocido
    Entero        ' int, smallint, tinyint -> Integer
    EnteroLargo   ' bigint -> Long
    [Decimal]     ' numeric, decimal, money -> Decimal
    Real          ' float, real -> Double
    Texto         ' char, varchar, nchar, nvarchar, text -> String
    Fecha         ' datetime, date, smalldatetime -> Date (stored as ISO text)
    Logico        ' bit -> Boolean
    Binario       ' binary, varbinary, image -> Byte()
End Enum

''' <summary>A declared T-SQL type: name (upper case), length, precision and scale.</summary>
Public Class TipoSql
    Public Nombre As String
    Public Longitud As Integer = -1       ' char types; Integer.MaxValue for MAX
    Public Precision As Integer = -1
    Public Escala As Integer = -1

    Public Sub New(nombre As String, Optional longitud As Integer = -1, Optional precision As Integer = -1, Optional escala As Integer = -1)
        Me.Nombre = nombre.ToUpperInvariant()
        Me.Longitud = longitud
        Me.Precision = precision
        Me.Escala = escala
        Normalizar()
    End Sub

    Private Sub Normalizar()
        Select Case Nombre
            Case "INTEGER" : Nombre = "INT"
            Case "DEC" : Nombre = "DECIMAL"
            Case "DOUBLE" : Nombre = "FLOAT"
            Case "SYSNAME" : Nombre = "NVARCHAR" : Longitud = 128
        End Select
        Select Case Nombre
            Case "NUMERIC", "DECIMAL"
                If Precision < 0 Then Precision = 18
                If Escala = -1 Then Escala = 0 ' -2: scale not known (result of a division)
            Case "MONEY" : Precision = 19 : Escala = 4
            Case "SMALLMONEY" : Precision = 10 : Escala = 4
            Case "CHAR", "NCHAR", "BINARY"
                If Longitud < 0 Then Longitud = 1
        End Select
    End Sub

    Public ReadOnly Property Clase As ClaseTipo
        Get
            Select Case Nombre
                Case "INT", "SMALLINT", "TINYINT" : Return ClaseTipo.Entero
                Case "BIGINT" : Return ClaseTipo.EnteroLargo
                Case "NUMERIC", "DECIMAL", "MONEY", "SMALLMONEY" : Return ClaseTipo.Decimal
                Case "FLOAT", "REAL" : Return ClaseTipo.Real
                Case "CHAR", "NCHAR", "VARCHAR", "NVARCHAR", "TEXT", "NTEXT", "XML", "UNIQUEIDENTIFIER", "TIME" : Return ClaseTipo.Texto
                Case "DATETIME", "DATE", "SMALLDATETIME", "DATETIME2", "DATETIMEOFFSET" : Return ClaseTipo.Fecha
                Case "BIT" : Return ClaseTipo.Logico
                Case "BINARY", "VARBINARY", "IMAGE", "TIMESTAMP", "ROWVERSION" : Return ClaseTipo.Binario
                Case Else : Return ClaseTipo.Desconocido
            End Select
        End Get
    End Property

    Public ReadOnly Property EsCharFijo As Boolean
        Get
            Return Nombre = "CHAR" OrElse Nombre = "NCHAR"
        End Get
    End Property

    Public ReadOnly Property EsNumerico As Boolean
        Get
            Select Case Clase
                Case ClaseTipo.Entero, ClaseTipo.EnteroLargo, ClaseTipo.Decimal, ClaseTipo.Real, ClaseTipo.Logico : Return True
            End Select
            Return False
        End Get
    End Property

    ''' <summary>.NET type of values of this type (as the TDS side sends them).</summary>
    Public ReadOnly Property TipoNet As Type
        Get
            Return TipoDeClase(Clase)
        End Get
    End Property

    Public Shared Function TipoDeClase(c As ClaseTipo) As Type
        Select Case c
            Case ClaseTipo.Entero : Return GetType(Integer)
            Case ClaseTipo.EnteroLargo : Return GetType(Long)
            Case ClaseTipo.Decimal : Return GetType(Decimal)
            Case ClaseTipo.Real : Return GetType(Double)
            Case ClaseTipo.Fecha : Return GetType(Date)
            Case ClaseTipo.Logico : Return GetType(Boolean)
            Case ClaseTipo.Binario : Return GetType(Byte())
            Case Else : Return GetType(String)
        End Select
    End Function

    ''' <summary>SQLite affinity word for this type.</summary>
    Public ReadOnly Property Afinidad As String
        Get
            Select Case Clase
                Case ClaseTipo.Entero, ClaseTipo.EnteroLargo, ClaseTipo.Logico : Return "INT"
                Case ClaseTipo.Decimal : Return If(Escala = 0, "INT", "REAL")
                Case ClaseTipo.Real : Return "REAL"
                Case ClaseTipo.Binario : Return "BLOB"
                Case Else : Return "TEXT"
            End Select
        End Get
    End Property

    ''' <summary>Declared type written into SQLite: T-SQL name, length or precision and scale, then the affinity word,
    ''' joined by "_" (e.g. NUMERIC_18_2_REAL, VARCHAR_20_TEXT, DATETIME_TEXT). SQLite takes the affinity from the last
    ''' word and gives the whole name back as the column's declared type, so result columns keep their T-SQL type.</summary>
    Public Function DeclaracionSqlite() As String
        Dim p = ""
        Select Case Clase
            Case ClaseTipo.Decimal
                If Nombre <> "MONEY" AndAlso Nombre <> "SMALLMONEY" Then p = "_" & Precision & "_" & Escala
            Case ClaseTipo.Texto, ClaseTipo.Binario
                If Longitud = Integer.MaxValue Then
                    p = "_MAX"
                ElseIf Longitud >= 0 Then
                    p = "_" & Longitud
                End If
        End Select
        Return Nombre & p & "_" & Afinidad
    End Function

    Private Function Parametros() As String
        Select Case Clase
            Case ClaseTipo.Decimal
                If Nombre = "MONEY" OrElse Nombre = "SMALLMONEY" Then Return ""
                Return "(" & Precision & "," & Escala & ")"
            Case ClaseTipo.Texto, ClaseTipo.Binario
                If Longitud = Integer.MaxValue Then Return "(MAX)"
                If Longitud >= 0 Then Return "(" & Longitud & ")"
        End Select
        Return ""
    End Function

    Public Overrides Function ToString() As String
        Return Nombre & Parametros()
    End Function

    ''' <summary>Reads a declared type written by DeclaracionSqlite; Nothing when it is not one of ours.</summary>
    Public Shared Function DesdeDeclaracion(decl As String) As TipoSql
        If String.IsNullOrEmpty(decl) Then Return Nothing
        Dim m = System.Text.RegularExpressions.Regex.Match(decl.Trim(), "^([A-Za-z][A-Za-z0-9]*)(?:_(\d+|MAX))?(?:_(\d+))?_(INT|REAL|TEXT|BLOB)$", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        If Not m.Success Then
            Return Nothing
        End If
        Dim t = New TipoSql(m.Groups(1).Value)
        If m.Groups(2).Success Then
            Select Case t.Clase
                Case ClaseTipo.Decimal
                    t.Precision = CInt(m.Groups(2).Value)
                    t.Escala = If(m.Groups(3).Success, CInt(m.Groups(3).Value), 0)
                Case Else
                    If m.Groups(2).Value.ToUpperInvariant() = "MAX" Then t.Longitud = Integer.MaxValue Else t.Longitud = CInt(m.Groups(2).Value)
            End Select
        End If
        Return t
    End Function

    ''' <summary>Type of a ScriptDom data type reference (DECLARE, CREATE TABLE, CAST, CONVERT).</summary>
    Public Shared Function Desde(dt As DataTypeReference) As TipoSql
        If dt Is Nothing Then Return Nothing
        Dim nombre = dt.Name.BaseIdentifier.Value
        Dim t As New TipoSql(nombre)
        Dim p = TryCast(dt, ParameterizedDataTypeReference)
        If p IsNot Nothing AndAlso p.Parameters.Count > 0 Then
            Dim valores As New List(Of Integer)
            For Each lit In p.Parameters
                If TypeOf lit Is MaxLiteral OrElse String.Equals(lit.Value, "max", StringComparison.OrdinalIgnoreCase) Then
                    valores.Add(Integer.MaxValue)
                Else
                    valores.Add(Integer.Parse(lit.Value, CultureInfo.InvariantCulture))
                End If
            Next
            Select Case t.Clase
                Case ClaseTipo.Decimal
                    If t.Nombre = "NUMERIC" OrElse t.Nombre = "DECIMAL" Then
                        t.Precision = valores(0)
                        t.Escala = If(valores.Count > 1, valores(1), 0)
                    End If
                Case ClaseTipo.Real
                Case Else
                    t.Longitud = valores(0)
            End Select
        End If
        Return t
    End Function

    ''' <summary>Type SQL Server gives a client parameter from its .NET value (AddWithValue).</summary>
    Public Shared Function DeValor(v As Object) As TipoSql
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return New TipoSql("NVARCHAR", 4000)
        Select Case Type.GetTypeCode(v.GetType())
            Case TypeCode.Int32, TypeCode.Int16, TypeCode.Byte, TypeCode.SByte, TypeCode.UInt16 : Return New TipoSql("INT")
            Case TypeCode.Int64, TypeCode.UInt32, TypeCode.UInt64 : Return New TipoSql("BIGINT")
            Case TypeCode.Decimal
                Dim d = CDec(v)
                Dim esc = (Decimal.GetBits(d)(3) >> 16) And &HFF
                Return New TipoSql("DECIMAL", , 38, esc)
            Case TypeCode.Double, TypeCode.Single : Return New TipoSql("FLOAT")
            Case TypeCode.DateTime : Return New TipoSql("DATETIME")
            Case TypeCode.Boolean : Return New TipoSql("BIT")
            Case TypeCode.String, TypeCode.Char : Return New TipoSql("NVARCHAR", 4000)
        End Select
        If TypeOf v Is Byte() Then Return New TipoSql("VARBINARY", Integer.MaxValue)
        Return New TipoSql("NVARCHAR", 4000)
    End Function
End Class

''' <summary>A column of a table as declared in the schema.</summary>
Public Class ColumnaTabla
    Public Nombre As String
    Public Tipo As TipoSql
    Public Identidad As Boolean
End Class

''' <summary>A table as declared in the schema (or a table variable).</summary>
Public Class TablaInfo
    Public Nombre As String
    Public Columnas As New List(Of ColumnaTabla)
    Public Function Columna(nombre As String) As ColumnaTabla
        For Each c In Columnas
            If String.Equals(c.Nombre, nombre, StringComparison.OrdinalIgnoreCase) Then Return c
        Next
        Return Nothing
    End Function
End Class
