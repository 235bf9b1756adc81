' SQL Server stand-in (stubs/SqlServer), T-SQL engine: value conversions (dates read day first as a Spanish login does,
' numbers, text) and the functions registered on each SQLite connection with T-SQL names and semantics.
' Part of the test stand-in, not the real product.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

''' <summary>
''' Converts values between .NET, SQLite storage and T-SQL types, and registers on a SQLite
''' connection a TSQL collation and functions named and behaving like T-SQL built-ins. Dates are
''' stored in SQLite as fixed 23-character ISO text written by FechaIso; EsTextoIso recognises that
''' text, so the date-aware functions can tell stored dates apart from other strings. AFecha,
''' IntentarFecha, ADoble, ALargo and TextoDe read values back into .NET. ConvertirA applies
''' assignment rules and throws ErrorSql objects built by ErrorEnFuncion, while ValorResultado maps
''' raw results to column kinds without throwing. RegistrarFunciones has to run on each new
''' connection before any query uses these function names or the TSQL collation.
''' </summary>
Public Module MotorFunciones
    Public ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    Public Const FormatoIso As String = "yyyy-MM-dd HH:mm:ss.fff"
    Private ReadOnly ReIso As New Regex("^\d{4}-\d{2}-\d{2} \d{2}:\d{2}:\d{2}\.\d{3}$", RegexOptions.Compiled)
    Private Const ReHora As String = "(?<h>\d{1,2}):(?<mi>\d{1,2})(?::(?<s>\d{1,2})(?:[.,:](?<f>\d{1,7}))?)?\s*(?<ap>[ap]\.?\s?m\.?)?"
    Private ReadOnly ReFechaIso As New Regex("^(?<y>\d{4})-(?<m>\d{1,2})-(?<d>\d{1,2})(?:(?:\s+|T)" & ReHora & ")?$", RegexOptions.Compiled Or RegexOptions.IgnoreCase)
    Private ReadOnly ReFechaCompacta As New Regex("^(?<y>\d{4})(?<m>\d{2})(?<d>\d{2})(?:\s+" & ReHora & ")?$", RegexOptions.Compiled Or RegexOptions.IgnoreCase)
    Private ReadOnly ReFechaDmy As New Regex("^(?<a>\d{1,2})[/.-](?<b>\d{1,2})[/.-](?<y>\d{2}|\d{4})(?:\s+" & ReHora & ")?$", RegexOptions.Compiled Or RegexOptions.IgnoreCase)
    Private ReadOnly ReSoloHora As New Regex("^" & ReHora & "$", RegexOptions.Compiled Or RegexOptions.IgnoreCase)
    Private ReadOnly ReFechaMes As New Regex("^(?<mes>[a-z]{3})[a-z]*\s+(?<d>\d{1,2}),?\s+(?<y>\d{4})(?:\s+" & ReHora & ")?$", RegexOptions.Compiled Or RegexOptions.IgnoreCase)
    Private ReadOnly MesesIngles As String() = {"JAN", "FEB", "MAR", "APR", "MAY", "JUN", "JUL", "AUG", "SEP", "OCT", "NOV", "DEC"}
    Private ReadOnly MesesEspanol As String() = {"ENE", "FEB", "MAR", "ABR", "MAY", "JUN", "JUL", "AGO", "SEP", "OCT", "NOV", "DIC"}
    Private ReadOnly Espanol As CompareInfo = ObtenerComparador()

    Private Function ObtenerComparador() As CompareInfo
        Try
            Return CultureInfo.GetCultureInfo("es-ES").CompareInfo
        Catch
            Return CultureInfo.InvariantCulture.CompareInfo
        End Try
    End Function

    ' ---------------------------------------------------------------- errors raised from inside SQLite functions

    ''' <summary>Raised inside a SQLite function; the number travels in the message and Sesion turns it back into ErrorSql.</summary>
    Public Function ErrorEnFuncion(numero As Integer, mensaje As String) As Exception
        Return New ErrorSql(numero, "#TSQL" & numero & "#" & mensaje)
    End Function

    ' ---------------------------------------------------------------- dates

    Public Function EsTextoIso(v As Object) As Boolean
        Dim s = TryCast(v, String)
        Return s IsNot Nothing AndAlso s.Length = 23 AndAlso ReIso.IsMatch(s)
    End Function

    Public Function FechaIso(d As Date) As String
        Return d.ToString(FormatoIso, Inv)
    End Function

    Private Function Hora(m As Match, ByRef h As Integer, ByRef mi As Integer, ByRef s As Integer, ByRef ms As Integer) As Boolean
        h = 0 : mi = 0 : s = 0 : ms = 0
        If Not m.Groups("h").Success Then Return True
        h = CInt(m.Groups("h").Value) : mi = CInt(m.Groups("mi").Value)
        If m.Groups("s").Success Then s = CInt(m.Groups("s").Value)
        If m.Groups("f").Success Then ms = CInt(Math.Round(Double.Parse("0." & m.Groups("f").Value, Inv) * 1000))
        If ms >= 1000 Then ms = 999
        If m.Groups("ap").Success Then
            Dim pm = m.Groups("ap").Value.ToLowerInvariant().StartsWith("p")
            If h < 1 OrElse h > 12 Then Return False
            If pm AndAlso h < 12 Then h += 12
            If Not pm AndAlso h = 12 Then h = 0
        End If
        Return h < 24 AndAlso mi < 60 AndAlso s < 60
    End Function

    Private Function Armar(y As Integer, mo As Integer, d As Integer, m As Match, ByRef r As Date) As Boolean
        Dim h, mi, s, ms As Integer
        If Not Hora(m, h, mi, s, ms) Then Return False
        If y < 1753 OrElse y > 9999 OrElse mo < 1 OrElse mo > 12 OrElse d < 1 OrElse d > Date.DaysInMonth(y, mo) Then Return False
        r = New Date(y, mo, d, h, mi, s, ms)
        Return True
    End Function

    ''' <summary>Reads date text the way a Spanish (dmy) login does; estilo 101 reads month first.</summary>
    Public Function IntentarFecha(texto As String, estilo As Integer, ByRef r As Date) As Boolean
        If texto Is Nothing Then Return False
        Dim s = texto.Trim().Replace(ChrW(160), " "c)
        ' Text in yyyy-mm-dd form is always read here as year-month-day. SQL Server's datetime
        ' under a dmy setting reads that form, when it has no T, as year-day-month. So
        ' '2020-01-13' converts here but fails there.
        Dim m = ReFechaIso.Match(s)
        If m.Success Then Return Armar(CInt(m.Groups("y").Value), CInt(m.Groups("m").Value), CInt(m.Groups("d").Value), m, r)
        m = ReFechaCompacta.Match(s)
        If m.Success Then Return Armar(CInt(m.Groups("y").Value), CInt(m.Groups("m").Value), CInt(m.Groups("d").Value), m, r)
        m = ReFechaDmy.Match(s)
        If m.Success Then
            Dim y = CInt(m.Groups("y").Value)
            If m.Groups("y").Value.Length = 2 Then y += If(y < 50, 2000, 1900)
            Dim a = CInt(m.Groups("a").Value), b = CInt(m.Groups("b").Value)
            If estilo = 101 OrElse estilo = 1 OrElse estilo = 110 OrElse estilo = 10 Then Return Armar(y, a, b, m, r)
            Return Armar(y, b, a, m, r)
        End If
        m = ReFechaMes.Match(s)
        If m.Success Then
            Dim mes = m.Groups("mes").Value.ToUpperInvariant()
            Dim i = Array.IndexOf(MesesIngles, mes)
            If i < 0 Then i = Array.IndexOf(MesesEspanol, mes)
            If i < 0 Then Return False
            Return Armar(CInt(m.Groups("y").Value), i + 1, CInt(m.Groups("d").Value), m, r)
        End If
        m = ReSoloHora.Match(s)
        If m.Success Then Return Armar(1900, 1, 1, m, r)
        Return False
    End Function

    ''' <summary>Any value to a Date as an implicit or explicit conversion to datetime does; throws error 241.</summary>
    Public Function AFecha(v As Object, Optional estilo As Integer = 0) As Date
        If TypeOf v Is Date Then Return CDate(v)
        If TypeOf v Is Long OrElse TypeOf v Is Integer OrElse TypeOf v Is Double OrElse TypeOf v Is Decimal Then
            Return New Date(1900, 1, 1).AddDays(Convert.ToDouble(v))
        End If
        If TypeOf v Is DateTimeOffset Then Return CType(v, DateTimeOffset).DateTime
        Dim r As Date
        If IntentarFecha(Convert.ToString(v, Inv), estilo, r) Then Return r
        Throw ErrorEnFuncion(241, "Conversion failed when converting date and/or time from character string.")
    End Function

    Public Function FormatearFecha(d As Date, estilo As Integer) As String
        Select Case estilo
            Case 1 : Return d.ToString("MM/dd/yy", Inv)
            Case 101 : Return d.ToString("MM/dd/yyyy", Inv)
            Case 2 : Return d.ToString("yy.MM.dd", Inv)
            Case 102 : Return d.ToString("yyyy.MM.dd", Inv)
            Case 3 : Return d.ToString("dd/MM/yy", Inv)
            Case 103 : Return d.ToString("dd/MM/yyyy", Inv)
            Case 4 : Return d.ToString("dd.MM.yy", Inv)
            Case 104 : Return d.ToString("dd.MM.yyyy", Inv)
            Case 5 : Return d.ToString("dd-MM-yy", Inv)
            Case 105 : Return d.ToString("dd-MM-yyyy", Inv)
            Case 10 : Return d.ToString("MM-dd-yy", Inv)
            Case 110 : Return d.ToString("MM-dd-yyyy", Inv)
            Case 11 : Return d.ToString("yy/MM/dd", Inv)
            Case 111 : Return d.ToString("yyyy/MM/dd", Inv)
            Case 12 : Return d.ToString("yyMMdd", Inv)
            Case 112 : Return d.ToString("yyyyMMdd", Inv)
            Case 8, 108 : Return d.ToString("HH:mm:ss", Inv)
            Case 14, 114 : Return d.ToString("HH:mm:ss:fff", Inv)
            Case 20, 120 : Return d.ToString("yyyy-MM-dd HH:mm:ss", Inv)
            Case 21, 121, 25 : Return d.ToString("yyyy-MM-dd HH:mm:ss.fff", Inv)
            Case 23 : Return d.ToString("yyyy-MM-dd", Inv)
            Case 126, 127 : Return d.ToString("yyyy-MM-ddTHH:mm:ss.fff", Inv)
            Case 13, 113 : Return d.ToString("dd MMM yyyy HH:mm:ss:fff", Inv)
            Case 9, 109 : Return MesIngles(d) & " " & d.Day.ToString().PadLeft(2) & " " & d.Year & " " & HoraAmPm(d, True)
            Case Else ' 0, 100 and unknown
                Return MesIngles(d) & " " & d.Day.ToString().PadLeft(2) & " " & d.Year & " " & HoraAmPm(d, False)
        End Select
    End Function

    Private Function MesIngles(d As Date) As String
        Dim m = MesesIngles(d.Month - 1)
        Return m.Substring(0, 1) & m.Substring(1).ToLowerInvariant()
    End Function

    Private Function HoraAmPm(d As Date, largo As Boolean) As String
        Dim h = d.Hour Mod 12
        If h = 0 Then h = 12
        Dim s = h.ToString().PadLeft(2) & ":" & d.ToString("mm", Inv)
        If largo Then s &= ":" & d.ToString("ss", Inv) & ":" & d.ToString("fff", Inv)
        Return s & If(d.Hour < 12, "AM", "PM")
    End Function

    ' ---------------------------------------------------------------- numbers and text

    Public Function EsNulo(v As Object) As Boolean
        Return v Is Nothing OrElse TypeOf v Is DBNull
    End Function

    Public Function EsNumero(v As Object) As Boolean
        Return TypeOf v Is Long OrElse TypeOf v Is Double OrElse TypeOf v Is Integer OrElse TypeOf v Is Decimal OrElse TypeOf v Is Short OrElse TypeOf v Is Byte OrElse TypeOf v Is Single OrElse TypeOf v Is Boolean
    End Function

    ''' <summary>Text to a number (Long or Double) as T-SQL reads numeric text; Nothing when it is not a number.</summary>
    Public Function NumeroDeTexto(s As String) As Object
        If s Is Nothing Then Return Nothing
        Dim t = s.Trim()
        If t = "" Then Return Nothing
        Dim l As Long
        If Long.TryParse(t, NumberStyles.AllowLeadingSign, Inv, l) Then Return l
        Dim d As Double
        If Double.TryParse(t, NumberStyles.AllowLeadingSign Or NumberStyles.AllowDecimalPoint Or NumberStyles.AllowExponent, Inv, d) Then Return d
        If t.StartsWith("$") Then Return NumeroDeTexto(t.Substring(1))
        Return Nothing
    End Function

    Public Function ADoble(v As Object) As Double
        If TypeOf v Is String Then
            Dim n = NumeroDeTexto(CStr(v))
            If n Is Nothing Then Throw ErrorEnFuncion(8114, "Error converting data type varchar to numeric.")
            Return Convert.ToDouble(n, Inv)
        End If
        If TypeOf v Is Date Then Return (CDate(v) - New Date(1900, 1, 1)).TotalDays
        Return Convert.ToDouble(v, Inv)
    End Function

    Public Function ALargo(v As Object) As Long
        If TypeOf v Is String Then
            Dim s = CStr(v).Trim()
            If s = "" Then Return 0
            Dim l As Long
            If Long.TryParse(s, NumberStyles.AllowLeadingSign, Inv, l) Then Return l
            Throw ErrorEnFuncion(245, "Conversion failed when converting the varchar value '" & CStr(v) & "' to data type int.")
        End If
        If TypeOf v Is Double OrElse TypeOf v Is Single Then Return CLng(Math.Truncate(CDbl(v)))
        If TypeOf v Is Decimal Then Return CLng(Decimal.Truncate(CDec(v)))
        If TypeOf v Is Boolean Then Return If(CBool(v), 1L, 0L)
        Return Convert.ToInt64(v, Inv)
    End Function

    ''' <summary>Text of a value as CONVERT(varchar, x) gives it (escala: digits after the point for a decimal source, -1 unknown).</summary>
    Public Function TextoDe(v As Object, Optional escala As Integer = -1) As String
        If EsNulo(v) Then Return Nothing
        If TypeOf v Is String Then Return CStr(v)
        If TypeOf v Is Date Then Return FormatearFecha(CDate(v), 0)
        If TypeOf v Is Boolean Then Return If(CBool(v), "1", "0")
        ' With no escala, a float is written in fixed notation with up to 14 decimals, so
        ' 1234567.0 gives '1234567'. SQL Server's CONVERT(varchar, float) with style 0 keeps at
        ' most 6 significant digits and switches to scientific notation, giving '1.23457e+006'.
        If TypeOf v Is Double OrElse TypeOf v Is Single Then
            Dim d = CDbl(v)
            If escala >= 0 Then Return Math.Round(CDec(d), Math.Min(escala, 28), MidpointRounding.AwayFromZero).ToString("F" & escala, Inv)
            If d = Math.Truncate(d) AndAlso Math.Abs(d) < 1.0E+15 Then Return d.ToString("0", Inv)
            Return d.ToString("0.##############", Inv)
        End If
        If TypeOf v Is Decimal Then
            If escala >= 0 Then Return Math.Round(CDec(v), escala, MidpointRounding.AwayFromZero).ToString("F" & escala, Inv)
            Return CDec(v).ToString(Inv)
        End If
        If TypeOf v Is Byte() Then Return Encoding.Unicode.GetString(CType(v, Byte()))
        Return Convert.ToString(v, Inv)
    End Function

    ''' <summary>.NET value to the value bound to SQLite (dates as ISO text, decimals as REAL, scale 0 as INTEGER).</summary>
    Public Function ValorSqlite(v As Object, Optional tipo As TipoSql = Nothing) As Object
        If EsNulo(v) Then Return DBNull.Value
        Select Case Type.GetTypeCode(v.GetType())
            Case TypeCode.Int16, TypeCode.Int32, TypeCode.Int64, TypeCode.Byte, TypeCode.SByte, TypeCode.UInt16, TypeCode.UInt32
                Return Convert.ToInt64(v)
            Case TypeCode.UInt64 : Return CDbl(CULng(v))
            Case TypeCode.Decimal
                Dim d = CDec(v)
                If tipo IsNot Nothing AndAlso tipo.Clase = ClaseTipo.Decimal AndAlso tipo.Escala = 0 AndAlso d = Decimal.Truncate(d) AndAlso Math.Abs(d) < 9.0E+18D Then Return CLng(d)
                Return CDbl(d)
            Case TypeCode.Double, TypeCode.Single : Return Convert.ToDouble(v)
            Case TypeCode.Boolean : Return If(CBool(v), 1L, 0L)
            Case TypeCode.DateTime : Return FechaIso(CDate(v))
            Case TypeCode.String : Return CStr(v)
            Case TypeCode.Char : Return CStr(v)
        End Select
        If TypeOf v Is Byte() Then Return v
        If TypeOf v Is DateTimeOffset Then Return FechaIso(CType(v, DateTimeOffset).DateTime)
        If TypeOf v Is TimeSpan Then Return CType(v, TimeSpan).ToString("hh\:mm\:ss", Inv)
        Return Convert.ToString(v, Inv)
    End Function

    ''' <summary>Converts a value (raw SQLite or .NET) to the .NET value of a T-SQL type, as assignment to a variable
    ''' of that type does. Throws ErrorSql when SQL Server would.</summary>
    Public Function ConvertirA(v As Object, tipo As TipoSql) As Object
        If EsNulo(v) Then Return DBNull.Value
        If tipo Is Nothing Then Return v
        Select Case tipo.Clase
            Case ClaseTipo.Entero
                If TypeOf v Is Date Then Throw ErrorEnFuncion(257, "Implicit conversion from data type datetime to int is not allowed.")
                Dim l = ALargo(v)
                If l > Integer.MaxValue OrElse l < Integer.MinValue Then Throw ErrorEnFuncion(8115, "Arithmetic overflow error converting expression to data type int.")
                Return CInt(l)
            Case ClaseTipo.EnteroLargo
                Return ALargo(v)
            Case ClaseTipo.Decimal
                Dim d As Decimal
                If TypeOf v Is Decimal Then
                    d = CDec(v)
                ElseIf TypeOf v Is Long OrElse TypeOf v Is Integer Then
                    d = Convert.ToDecimal(v)
                ElseIf TypeOf v Is Boolean Then
                    d = If(CBool(v), 1D, 0D)
                Else
                    Dim x = ADoble(v)
                    If Double.IsNaN(x) OrElse Double.IsInfinity(x) OrElse Math.Abs(x) > 7.9E+28 Then Throw ErrorEnFuncion(8115, "Arithmetic overflow error converting to data type numeric.")
                    d = CDec(x)
                End If
                Dim esc = If(tipo.Escala < 0, 0, tipo.Escala)
                d = Math.Round(d, Math.Min(esc, 28), MidpointRounding.AwayFromZero)
                If tipo.Precision - esc <= 28 AndAlso Math.Abs(d) >= CDec(Math.Pow(10, tipo.Precision - esc)) Then Throw ErrorEnFuncion(8115, "Arithmetic overflow error converting numeric to data type numeric.")
                Return d
            Case ClaseTipo.Real
                Return ADoble(v)
            Case ClaseTipo.Logico
                If TypeOf v Is String Then
                    Dim s = CStr(v).Trim().ToUpperInvariant()
                    If s = "TRUE" Then Return True
                    If s = "FALSE" Then Return False
                End If
                Return ADoble(v) <> 0
            Case ClaseTipo.Fecha
                Dim f = AFecha(v)
                If tipo.Nombre = "DATE" Then f = f.Date
                If tipo.Nombre = "SMALLDATETIME" Then f = New Date(f.Year, f.Month, f.Day, f.Hour, f.Minute, 0).AddMinutes(If(f.Second >= 30, 1, 0))
                Return f
            Case ClaseTipo.Texto
                Dim s As String
                If EsTextoIso(v) Then
                    s = FormatearFecha(AFecha(v), 0)
                ElseIf TypeOf v Is Decimal Then
                    s = TextoDe(v, (Decimal.GetBits(CDec(v))(3) >> 16) And &HFF)
                Else
                    s = TextoDe(v)
                End If
                If tipo.Longitud >= 0 AndAlso tipo.Longitud <> Integer.MaxValue Then
                    If s.Length > tipo.Longitud Then s = s.Substring(0, tipo.Longitud)
                    If tipo.EsCharFijo Then s = s.PadRight(tipo.Longitud)
                End If
                Return s
            Case ClaseTipo.Binario
                If TypeOf v Is Byte() Then Return v
                Return Encoding.Unicode.GetBytes(TextoDe(v))
        End Select
        Return v
    End Function

    ''' <summary>Raw SQLite value to the .NET value of a result column of the given kind (lenient: never throws).</summary>
    Public Function ValorResultado(v As Object, clase As ClaseTipo, escala As Integer) As Object
        If EsNulo(v) Then Return DBNull.Value
        Try
            Select Case clase
                Case ClaseTipo.Entero
                    If TypeOf v Is Double Then Return CInt(Math.Truncate(CDbl(v)))
                    If TypeOf v Is String Then
                        Dim n = NumeroDeTexto(CStr(v))
                        If n Is Nothing Then Return 0
                        Return CInt(Math.Truncate(Convert.ToDouble(n)))
                    End If
                    Return Convert.ToInt32(v)
                Case ClaseTipo.EnteroLargo
                    If TypeOf v Is Double Then Return CLng(Math.Truncate(CDbl(v)))
                    If TypeOf v Is String Then
                        Dim n = NumeroDeTexto(CStr(v))
                        If n Is Nothing Then Return 0L
                        Return CLng(Math.Truncate(Convert.ToDouble(n)))
                    End If
                    Return Convert.ToInt64(v)
                Case ClaseTipo.Decimal
                    Dim d As Decimal
                    If TypeOf v Is Long Then
                        d = CLng(v)
                    ElseIf TypeOf v Is String Then
                        Dim n = NumeroDeTexto(CStr(v))
                        d = If(n Is Nothing, 0D, Convert.ToDecimal(n, Inv))
                    Else
                        d = Convert.ToDecimal(v, Inv)
                    End If
                    If escala >= 0 Then
                        d = Math.Round(d, Math.Min(escala, 28), MidpointRounding.AwayFromZero)
                        ' carry the scale (e.g. 5 -> 5.00) so the TDS side can send it as is
                        d = Decimal.Add(d, New Decimal(0, 0, 0, False, CByte(Math.Min(escala, 28))))
                    End If
                    Return d
                Case ClaseTipo.Real
                    If TypeOf v Is String Then
                        Dim n = NumeroDeTexto(CStr(v))
                        Return If(n Is Nothing, 0.0, Convert.ToDouble(n))
                    End If
                    Return Convert.ToDouble(v, Inv)
                Case ClaseTipo.Logico
                    If TypeOf v Is String Then Return CStr(v).Trim() = "1" OrElse CStr(v).Trim().ToUpperInvariant() = "TRUE"
                    Return Convert.ToDouble(v) <> 0
                Case ClaseTipo.Fecha
                    Dim r As Date
                    If TypeOf v Is String AndAlso IntentarFecha(CStr(v), 0, r) Then Return r
                    If EsNumero(v) Then Return New Date(1900, 1, 1).AddDays(Convert.ToDouble(v))
                    Return v
                Case ClaseTipo.Texto
                    If TypeOf v Is String Then Return v
                    Return TextoDe(v, escala)
                Case ClaseTipo.Binario
                    If TypeOf v Is Byte() Then Return v
                    Return Encoding.Unicode.GetBytes(TextoDe(v))
            End Select
        Catch
        End Try
        Return v
    End Function

    ' ---------------------------------------------------------------- collation

    ''' <summary>Default SQL Server collation (case insensitive, accent sensitive, trailing blanks ignored).</summary>
    Public Function CompararTexto(a As String, b As String) As Integer
        Return Espanol.Compare(a.TrimEnd(" "c), b.TrimEnd(" "c), CompareOptions.IgnoreCase Or CompareOptions.IgnoreWidth Or CompareOptions.IgnoreKanaType)
    End Function

    ' ---------------------------------------------------------------- SQLite functions

    Private Function Arg(a As Object(), i As Integer) As Object
        If a Is Nothing OrElse i >= a.Length Then Return Nothing
        Dim v = a(i)
        If TypeOf v Is DBNull Then Return Nothing
        Return v
    End Function

    Private Function Nulo() As Object
        Return DBNull.Value
    End Function

    Private Sub Registrar(cn As SqliteConnection, nombre As String, f As Func(Of Object(), Object), Optional determinista As Boolean = True)
        cn.CreateFunction(Of Object)(nombre, f, determinista)
    End Sub

    ''' <summary>Registers the collation and the T-SQL functions on a new SQLite connection.</summary>
    Public Sub RegistrarFunciones(cn As SqliteConnection)
        cn.CreateCollation("TSQL", Function(x As String, y As String) CompararTexto(x, y))
        Registrar(cn, "GETDATE", Function(a) FechaIso(Date.Now), False)
        ' SYSDATETIME goes through FechaIso just as GETDATE does, so it keeps only milliseconds.
        ' SQL Server returns a datetime2(7), which has 100-nanosecond precision.
        Registrar(cn, "SYSDATETIME", Function(a) FechaIso(Date.Now), False)
        Registrar(cn, "GETUTCDATE", Function(a) FechaIso(Date.UtcNow), False)
        Registrar(cn, "FECHA_ISO", AddressOf FnFechaIso)
        Registrar(cn, "CONVERTIR", AddressOf FnConvertir)
        Registrar(cn, "SUMAR", AddressOf FnSumar)
        Registrar(cn, "RESTAR", AddressOf FnRestar)
        Registrar(cn, "A_TEXTO", Function(a) If(EsNulo(Arg(a, 0)), Nulo(), TextoDe(Arg(a, 0), If(a.Length > 1 AndAlso Not EsNulo(a(1)), CInt(a(1)), -1))))
        Registrar(cn, "LEN", Function(a) If(EsNulo(Arg(a, 0)), Nulo(), CLng(TextoDe(Arg(a, 0)).TrimEnd(" "c).Length)))
        ' This counts the characters of the value's text form. SQL Server counts storage bytes:
        ' twice the character count for nvarchar, and 4 for an int whatever its digits.
        Registrar(cn, "DATALENGTH", Function(a) If(EsNulo(Arg(a, 0)), Nulo(), CLng(TextoDe(Arg(a, 0)).Length)))
        Registrar(cn, "RTRIM", Function(a) If(EsNulo(Arg(a, 0)), Nulo(), TextoDe(Arg(a, 0)).TrimEnd(" "c)))
        Registrar(cn, "LTRIM", Function(a) If(EsNulo(Arg(a, 0)), Nulo(), TextoDe(Arg(a, 0)).TrimStart(" "c)))
        Registrar(cn, "TRIM", Function(a) If(EsNulo(Arg(a, 0)), Nulo(), TextoDe(Arg(a, 0)).Trim(" "c)))
        Registrar(cn, "UPPER", Function(a) If(EsNulo(Arg(a, 0)), Nulo(), TextoDe(Arg(a, 0)).ToUpperInvariant()))
        Registrar(cn, "LOWER", Function(a) If(EsNulo(Arg(a, 0)), Nulo(), TextoDe(Arg(a, 0)).ToLowerInvariant()))
        Registrar(cn, "REPLICATE", AddressOf FnReplicate)
        Registrar(cn, "SPACE", Function(a) If(EsNulo(Arg(a, 0)) OrElse ALargo(a(0)) < 0, Nulo(), New String(" "c, CInt(ALargo(a(0))))))
        Registrar(cn, "SUBSTRING", AddressOf FnSubstring)
        Registrar(cn, "TLEFT", AddressOf FnLeft)
        Registrar(cn, "TRIGHT", AddressOf FnRight)
        Registrar(cn, "CHARINDEX", AddressOf FnCharIndex)
        Registrar(cn, "REVERSE", Function(a) If(EsNulo(Arg(a, 0)), Nulo(), StrReverse(TextoDe(Arg(a, 0)))))
        Registrar(cn, "STR", AddressOf FnStr)
        Registrar(cn, "ISNUMERIC", Function(a) If(Not EsNulo(Arg(a, 0)) AndAlso (EsNumero(a(0)) OrElse NumeroDeTexto(TextoDe(a(0))) IsNot Nothing), 1L, 0L))
        Registrar(cn, "ISDATE", Function(a)
                                    Dim r As Date
                                    Return If(Not EsNulo(Arg(a, 0)) AndAlso IntentarFecha(TextoDe(a(0)), 0, r), 1L, 0L)
                                End Function)
        Registrar(cn, "YEAR", Function(a) If(EsNulo(Arg(a, 0)), Nulo(), CLng(AFecha(a(0)).Year)))
        Registrar(cn, "MONTH", Function(a) If(EsNulo(Arg(a, 0)), Nulo(), CLng(AFecha(a(0)).Month)))
        Registrar(cn, "DAY", Function(a) If(EsNulo(Arg(a, 0)), Nulo(), CLng(AFecha(a(0)).Day)))
        Registrar(cn, "DATEPART", Function(a) If(EsNulo(Arg(a, 1)), Nulo(), ParteFecha(CStr(a(0)), AFecha(a(1)))))
        Registrar(cn, "DATENAME", Function(a) If(EsNulo(Arg(a, 1)), Nulo(), NombreParteFecha(CStr(a(0)), AFecha(a(1)))))
        Registrar(cn, "DATEADD", AddressOf FnDateAdd)
        Registrar(cn, "DATEDIFF", AddressOf FnDateDiff)
        Registrar(cn, "EOMONTH", Function(a)
                                     If EsNulo(Arg(a, 0)) Then Return Nulo()
                                     Dim d = AFecha(a(0))
                                     Return FechaIso(New Date(d.Year, d.Month, Date.DaysInMonth(d.Year, d.Month)))
                                 End Function)
        Registrar(cn, "ROUND", AddressOf FnRound)
        Registrar(cn, "CEILING", Function(a) If(EsNulo(Arg(a, 0)), Nulo(), MismoTipo(a(0), Math.Ceiling(ADoble(a(0))))))
        Registrar(cn, "FLOOR", Function(a) If(EsNulo(Arg(a, 0)), Nulo(), MismoTipo(a(0), Math.Floor(ADoble(a(0))))))
        Registrar(cn, "POWER", Function(a) If(EsNulo(Arg(a, 0)) OrElse EsNulo(Arg(a, 1)), Nulo(), MismoTipo(a(0), Math.Pow(ADoble(a(0)), ADoble(a(1))))))
        Registrar(cn, "SQRT", Function(a) If(EsNulo(Arg(a, 0)), Nulo(), Math.Sqrt(ADoble(a(0)))))
        Registrar(cn, "SIGN", Function(a) If(EsNulo(Arg(a, 0)), Nulo(), CLng(Math.Sign(ADoble(a(0))))))
        Registrar(cn, "ASCII", Function(a) If(EsNulo(Arg(a, 0)) OrElse TextoDe(a(0)) = "", Nulo(), CLng(AscW(TextoDe(a(0))(0)))))
        Registrar(cn, "UNICODE", Function(a) If(EsNulo(Arg(a, 0)) OrElse TextoDe(a(0)) = "", Nulo(), CLng(AscW(TextoDe(a(0))(0)))))
        Registrar(cn, "NCHAR", Function(a) If(EsNulo(Arg(a, 0)), Nulo(), CStr(ChrW(CInt(ALargo(a(0)))))))
        Registrar(cn, "TCHAR", Function(a) If(EsNulo(Arg(a, 0)), Nulo(), CStr(ChrW(CInt(ALargo(a(0)))))))
        Registrar(cn, "NEWID", Function(a) Guid.NewGuid().ToString().ToUpperInvariant(), False)
        Registrar(cn, "TREPLACE", AddressOf FnReplace)
        ' normalisation of values written into typed columns (used by the triggers of each table)
        Registrar(cn, "NORM_FECHA", Function(a) If(EsNulo(Arg(a, 0)), Nulo(), FechaIso(CDate(ConvertirA(a(0), New TipoSql(CStr(a(1))))))))
        Registrar(cn, "NORM_CHAR", AddressOf FnNormChar)
        Registrar(cn, "NORM_ENTERO", Function(a)
                                         If EsNulo(Arg(a, 0)) Then Return Nulo()
                                         If TypeOf a(0) Is Long Then Return a(0)
                                         If TypeOf a(0) Is String AndAlso NumeroDeTexto(CStr(a(0))) IsNot Nothing Then Return ALargo(NumeroDeTexto(CStr(a(0))))
                                         Return ALargo(a(0))
                                     End Function)
        Registrar(cn, "NORM_DECIMAL", AddressOf FnNormDecimal)
        Registrar(cn, "NORM_REAL", Function(a) If(EsNulo(Arg(a, 0)), Nulo(), ADoble(a(0))))
        Registrar(cn, "NORM_BIT", Function(a) If(EsNulo(Arg(a, 0)), Nulo(), If(CBool(ConvertirA(a(0), New TipoSql("BIT"))), 1L, 0L)))
    End Sub

    Private Function MismoTipo(original As Object, r As Double) As Object
        If TypeOf original Is Long AndAlso Math.Abs(r) < 9.0E+18 Then Return CLng(r)
        Return r
    End Function

    Private Function FnFechaIso(a As Object()) As Object
        Dim v = Arg(a, 0)
        If EsNulo(v) Then Return Nulo()
        If EsTextoIso(v) Then Return v
        Dim estilo = If(EsNulo(Arg(a, 1)), 0, CInt(ALargo(a(1))))
        Return FechaIso(AFecha(v, estilo))
    End Function

    ''' <summary>CONVERTIR(valor, tipo, longitud, precision, escala, estilo, escalaOrigen): CAST/CONVERT.</summary>
    Private Function FnConvertir(a As Object()) As Object
        Dim v = Arg(a, 0)
        If EsNulo(v) Then Return Nulo()
        Dim tipo As New TipoSql(CStr(a(1)), CInt(ALargo(If(Arg(a, 2), -1L))), CInt(ALargo(If(Arg(a, 3), -1L))), CInt(ALargo(If(Arg(a, 4), -1L))))
        Dim estilo = If(EsNulo(Arg(a, 5)), -1, CInt(ALargo(a(5))))
        Dim escalaOrigen = If(EsNulo(Arg(a, 6)), -1, CInt(ALargo(a(6))))
        Select Case tipo.Clase
            Case ClaseTipo.Texto
                Dim s As String
                If EsTextoIso(v) Then
                    s = FormatearFecha(AFecha(v), If(estilo < 0, 0, estilo))
                Else
                    s = TextoDe(v, escalaOrigen)
                End If
                Dim largo = tipo.Longitud
                If largo < 0 Then largo = 30
                If largo <> Integer.MaxValue Then
                    If s.Length > largo Then s = s.Substring(0, largo)
                    If tipo.EsCharFijo Then s = s.PadRight(largo)
                End If
                Return s
            Case ClaseTipo.Fecha
                If EsTextoIso(v) AndAlso tipo.Nombre <> "DATE" Then Return v
                Dim f As Date = AFecha(v, If(estilo < 0, 0, estilo))
                Return FechaIso(CDate(ConvertirA(f, tipo)))
            Case ClaseTipo.Entero, ClaseTipo.EnteroLargo
                If TypeOf v Is String Then
                    Dim n = NumeroDeTexto(CStr(v))
                    If CStr(v).Trim() = "" Then Return 0L
                    If n Is Nothing OrElse TypeOf n Is Double Then Throw ErrorEnFuncion(245, "Conversion failed when converting the varchar value '" & CStr(v) & "' to data type int.")
                    Return n
                End If
                Return ALargo(v)
            Case ClaseTipo.Decimal
                Dim d = CDec(ConvertirA(v, tipo))
                If tipo.Escala = 0 AndAlso Math.Abs(d) < 9.0E+18D Then Return CLng(d)
                Return CDbl(d)
            Case ClaseTipo.Real
                Return ADoble(v)
            Case ClaseTipo.Logico
                Return If(CBool(ConvertirA(v, tipo)), 1L, 0L)
            Case ClaseTipo.Binario
                Return ConvertirA(v, tipo)
        End Select
        Return v
    End Function

    Private Function FnSumar(a As Object()) As Object
        Dim x = Arg(a, 0), y = Arg(a, 1)
        If EsNulo(x) OrElse EsNulo(y) Then Return Nulo()
        If TypeOf x Is String AndAlso TypeOf y Is String Then Return CStr(x) & CStr(y)
        If TypeOf x Is Byte() AndAlso TypeOf y Is Byte() Then
            Dim bx = CType(x, Byte()), by = CType(y, Byte())
            Dim r(bx.Length + by.Length - 1) As Byte
            bx.CopyTo(r, 0) : by.CopyTo(r, bx.Length)
            Return r
        End If
        ' a date plus a number adds days
        If EsTextoIso(x) AndAlso EsNumero(y) Then Return FechaIso(AFecha(x).AddDays(Convert.ToDouble(y)))
        If EsTextoIso(y) AndAlso EsNumero(x) Then Return FechaIso(AFecha(y).AddDays(Convert.ToDouble(x)))
        Dim nx = ANumeroSuma(x), ny = ANumeroSuma(y)
        If TypeOf nx Is Long AndAlso TypeOf ny Is Long Then
            Try
                Return checked_add(CLng(nx), CLng(ny))
            Catch ex As OverflowException
                ' When the bigint sum overflows, this falls back to float addition. SQL Server
                ' raises arithmetic overflow error 8115 instead.
                Return CDbl(nx) + CDbl(ny)
            End Try
        End If
        Return Convert.ToDouble(nx) + Convert.ToDouble(ny)
    End Function

    Private Function checked_add(a As Long, b As Long) As Long
        Return a + b ' VB checks overflow by default
    End Function

    Private Function ANumeroSuma(v As Object) As Object
        If TypeOf v Is Long OrElse TypeOf v Is Double Then Return v
        ' Text such as '1.5' becomes a Double here, so '1.5' + 1 gives 2.5. SQL Server converts
        ' the text to int by type precedence and raises error 245.
        If TypeOf v Is String Then
            Dim n = NumeroDeTexto(CStr(v))
            If n Is Nothing Then
                If CStr(v).Trim() = "" Then Return 0L
                Throw ErrorEnFuncion(245, "Conversion failed when converting the varchar value '" & CStr(v) & "' to data type int.")
            End If
            Return n
        End If
        Return Convert.ToDouble(v)
    End Function

    Private Function FnRestar(a As Object()) As Object
        Dim x = Arg(a, 0), y = Arg(a, 1)
        If EsNulo(x) OrElse EsNulo(y) Then Return Nulo()
        If EsTextoIso(x) Then
            If EsTextoIso(y) Then Return FechaIso(New Date(1900, 1, 1).Add(AFecha(x) - AFecha(y)))
            Return FechaIso(AFecha(x).AddDays(-ADoble(y)))
        End If
        Dim nx = ANumeroSuma(x), ny = ANumeroSuma(y)
        If TypeOf nx Is Long AndAlso TypeOf ny Is Long Then Return CLng(nx) - CLng(ny)
        Return Convert.ToDouble(nx) - Convert.ToDouble(ny)
    End Function

    Private Function FnReplicate(a As Object()) As Object
        If EsNulo(Arg(a, 0)) OrElse EsNulo(Arg(a, 1)) Then Return Nulo()
        Dim n = ALargo(a(1))
        If n < 0 Then Return Nulo()
        Dim s = TextoDe(a(0))
        Dim sb As New StringBuilder()
        For i = 1 To n
            sb.Append(s)
            ' Appending stops only once the text has passed 8000 characters, so the result can
            ' exceed 8000 by up to one copy of the input. SQL Server cuts a non-max result at 8000
            ' bytes.
            If sb.Length > 8000 Then Exit For
        Next
        Return sb.ToString()
    End Function

    Private Function FnSubstring(a As Object()) As Object
        If EsNulo(Arg(a, 0)) OrElse EsNulo(Arg(a, 1)) OrElse EsNulo(Arg(a, 2)) Then Return Nulo()
        Dim s = TextoDe(a(0))
        Dim ini = ALargo(a(1)), largo = ALargo(a(2))
        If largo < 0 Then Throw ErrorEnFuncion(537, "Invalid length parameter passed to the LEFT or SUBSTRING function.")
        Dim fin = ini + largo ' exclusive, 1-based
        If ini < 1 Then ini = 1
        If fin > s.Length + 1 Then fin = s.Length + 1
        If fin <= ini Then Return ""
        Return s.Substring(CInt(ini - 1), CInt(fin - ini))
    End Function

    Private Function FnLeft(a As Object()) As Object
        If EsNulo(Arg(a, 0)) OrElse EsNulo(Arg(a, 1)) Then Return Nulo()
        Dim s = TextoDe(a(0)), n = ALargo(a(1))
        If n < 0 Then Throw ErrorEnFuncion(537, "Invalid length parameter passed to the left function.")
        Return If(n >= s.Length, s, s.Substring(0, CInt(n)))
    End Function

    Private Function FnRight(a As Object()) As Object
        If EsNulo(Arg(a, 0)) OrElse EsNulo(Arg(a, 1)) Then Return Nulo()
        Dim s = TextoDe(a(0)), n = ALargo(a(1))
        If n < 0 Then Throw ErrorEnFuncion(537, "Invalid length parameter passed to the right function.")
        Return If(n >= s.Length, s, s.Substring(s.Length - CInt(n)))
    End Function

    Private Function FnCharIndex(a As Object()) As Object
        If EsNulo(Arg(a, 0)) OrElse EsNulo(Arg(a, 1)) Then Return Nulo()
        Dim buscar = TextoDe(a(0)), s = TextoDe(a(1))
        Dim ini = If(EsNulo(Arg(a, 2)), 1L, Math.Max(1L, ALargo(a(2))))
        If buscar = "" OrElse ini > s.Length Then Return 0L
        Return CLng(s.IndexOf(buscar, CInt(ini - 1), StringComparison.OrdinalIgnoreCase) + 1)
    End Function

    Private Function FnReplace(a As Object()) As Object
        If EsNulo(Arg(a, 0)) OrElse EsNulo(Arg(a, 1)) OrElse EsNulo(Arg(a, 2)) Then Return Nulo()
        Dim s = TextoDe(a(0)), b = TextoDe(a(1))
        If b = "" Then Return s
        Return s.Replace(b, TextoDe(a(2)), StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function FnStr(a As Object()) As Object
        If EsNulo(Arg(a, 0)) Then Return Nulo()
        Dim largo = If(EsNulo(Arg(a, 1)), 10, CInt(ALargo(a(1))))
        Dim dec = If(EsNulo(Arg(a, 2)), 0, CInt(ALargo(a(2))))
        Dim s = Math.Round(ADoble(a(0)), dec, MidpointRounding.AwayFromZero).ToString("F" & dec, Inv)
        If s.Length > largo Then Return New String("*"c, largo)
        Return s.PadLeft(largo)
    End Function

    Private Function FnRound(a As Object()) As Object
        If EsNulo(Arg(a, 0)) OrElse EsNulo(Arg(a, 1)) Then Return Nulo()
        Dim n = CInt(ALargo(a(1)))
        Dim truncar = Not EsNulo(Arg(a, 2)) AndAlso ALargo(a(2)) <> 0
        If TypeOf a(0) Is Long Then
            Dim l = CLng(a(0))
            If n >= 0 Then Return l
            Dim f = CLng(Math.Pow(10, -n))
            If truncar Then Return (l \ f) * f
            Return CLng(Math.Round(CDec(l) / f, MidpointRounding.AwayFromZero)) * f
        End If
        Dim d = CDec(ADoble(a(0)))
        If n >= 0 Then
            If truncar Then
                Dim f = CDec(Math.Pow(10, n))
                Return CDbl(Decimal.Truncate(d * f) / f)
            End If
            Return CDbl(Math.Round(d, Math.Min(n, 28), MidpointRounding.AwayFromZero))
        End If
        Dim g = CDec(Math.Pow(10, -n))
        If truncar Then Return CDbl(Decimal.Truncate(d / g) * g)
        Return CDbl(Math.Round(d / g, MidpointRounding.AwayFromZero) * g)
    End Function

    Private Function NormalizarParte(p As String) As String
        Select Case p.Trim().ToUpperInvariant()
            Case "YEAR", "YY", "YYYY" : Return "Y"
            Case "QUARTER", "QQ", "Q" : Return "Q"
            Case "MONTH", "MM", "M" : Return "M"
            Case "DAYOFYEAR", "DY", "Y" : Return "DY"
            Case "DAY", "DD", "D" : Return "D"
            Case "WEEK", "WK", "WW" : Return "WK"
            Case "WEEKDAY", "DW", "W" : Return "DW"
            Case "HOUR", "HH" : Return "H"
            Case "MINUTE", "MI", "N" : Return "MI"
            Case "SECOND", "SS", "S" : Return "S"
            Case "MILLISECOND", "MS" : Return "MS"
        End Select
        Throw ErrorEnFuncion(155, "'" & p & "' is not a recognized datepart option.")
    End Function

    Private Function ParteFecha(p As String, d As Date) As Object
        Select Case NormalizarParte(p)
            Case "Y" : Return CLng(d.Year)
            Case "Q" : Return CLng((d.Month - 1) \ 3 + 1)
            Case "M" : Return CLng(d.Month)
            Case "DY" : Return CLng(d.DayOfYear)
            Case "D" : Return CLng(d.Day)
            ' Weeks here start on Sunday, because the formula uses .NET DayOfWeek of 1 January
            ' with Sunday = 0. DATEPART(week) in SQL Server follows DATEFIRST, which DW below
            ' takes as 1 (Monday). Example: Sunday 2024-01-07 gives (7 + 1 - 1) \ 7 + 1 = 2 here,
            ' while SQL Server under DATEFIRST 1 gives 1.
            Case "WK" : Return CLng((d.DayOfYear + CInt(New Date(d.Year, 1, 1).DayOfWeek) - 1) \ 7 + 1)
            Case "DW" : Return CLng((CInt(d.DayOfWeek) + 6) Mod 7 + 1) ' Spanish login: DATEFIRST 1 (Monday = 1)
            Case "H" : Return CLng(d.Hour)
            Case "MI" : Return CLng(d.Minute)
            Case "S" : Return CLng(d.Second)
            Case "MS" : Return CLng(d.Millisecond)
        End Select
        Return Nulo()
    End Function

    Private Function NombreParteFecha(p As String, d As Date) As Object
        Dim es = CultureInfo.GetCultureInfo("es-ES")
        Select Case NormalizarParte(p)
            Case "M" : Return es.DateTimeFormat.GetMonthName(d.Month)
            Case "DW" : Return es.DateTimeFormat.GetDayName(d.DayOfWeek)
        End Select
        Return TextoDe(ParteFecha(p, d))
    End Function

    Private Function FnDateAdd(a As Object()) As Object
        If EsNulo(Arg(a, 1)) OrElse EsNulo(Arg(a, 2)) Then Return Nulo()
        Dim d = AFecha(a(2))
        Dim n = ALargo(a(1))
        Select Case NormalizarParte(CStr(a(0)))
            Case "Y" : d = d.AddYears(CInt(n))
            Case "Q" : d = d.AddMonths(CInt(n * 3))
            Case "M" : d = d.AddMonths(CInt(n))
            Case "DY", "D", "DW" : d = d.AddDays(n)
            Case "WK" : d = d.AddDays(n * 7)
            Case "H" : d = d.AddHours(n)
            Case "MI" : d = d.AddMinutes(n)
            Case "S" : d = d.AddSeconds(n)
            Case "MS" : d = d.AddMilliseconds(n)
        End Select
        Return FechaIso(d)
    End Function

    Private Function FnDateDiff(a As Object()) As Object
        If EsNulo(Arg(a, 1)) OrElse EsNulo(Arg(a, 2)) Then Return Nulo()
        Dim x = AFecha(a(1)), y = AFecha(a(2))
        Select Case NormalizarParte(CStr(a(0)))
            Case "Y" : Return CLng(y.Year - x.Year)
            Case "Q" : Return CLng((y.Year * 4 + (y.Month - 1) \ 3) - (x.Year * 4 + (x.Month - 1) \ 3))
            Case "M" : Return CLng((y.Year * 12 + y.Month) - (x.Year * 12 + x.Month))
            Case "DY", "D", "DW" : Return CLng((y.Date - x.Date).TotalDays)
            Case "WK" : Return CLng(Math.Floor((y.Date.AddDays(-CInt(y.DayOfWeek)) - x.Date.AddDays(-CInt(x.DayOfWeek))).TotalDays / 7))
            Case "H" : Return CLng(Math.Floor((New Date(y.Year, y.Month, y.Day, y.Hour, 0, 0) - New Date(x.Year, x.Month, x.Day, x.Hour, 0, 0)).TotalHours))
            Case "MI" : Return CLng(Math.Floor((New Date(y.Year, y.Month, y.Day, y.Hour, y.Minute, 0) - New Date(x.Year, x.Month, x.Day, x.Hour, x.Minute, 0)).TotalMinutes))
            Case "S" : Return CLng(Math.Floor((New Date(y.Year, y.Month, y.Day, y.Hour, y.Minute, y.Second) - New Date(x.Year, x.Month, x.Day, x.Hour, x.Minute, x.Second)).TotalSeconds))
            Case "MS" : Return CLng((y - x).TotalMilliseconds)
        End Select
        Return Nulo()
    End Function

    ''' <summary>NORM_CHAR(valor, longitud, fijo, columna): char(n) pads, (n)varchar(n) raises 8152 when too long.</summary>
    Private Function FnNormChar(a As Object()) As Object
        Dim v = Arg(a, 0)
        If EsNulo(v) Then Return Nulo()
        Dim s As String = If(TypeOf v Is String, CStr(v), TextoDe(v))
        Dim n = CInt(ALargo(a(1)))
        Dim fijo = ALargo(a(2)) <> 0
        If s.Length > n Then
            If s.TrimEnd(" "c).Length > n Then Throw ErrorEnFuncion(8152, "String or binary data would be truncated in column '" & CStr(Arg(a, 3)) & "'.")
            s = s.Substring(0, n)
        End If
        If fijo AndAlso s.Length < n Then s = s.PadRight(n)
        Return s
    End Function

    Private Function FnNormDecimal(a As Object()) As Object
        Dim v = Arg(a, 0)
        If EsNulo(v) Then Return Nulo()
        Dim esc = CInt(ALargo(a(1)))
        Dim d = CDec(ConvertirA(v, New TipoSql("DECIMAL", , 38, esc)))
        If esc = 0 AndAlso Math.Abs(d) < 9.0E+18D Then Return CLng(d)
        Return CDbl(d)
    End Function
End Module
