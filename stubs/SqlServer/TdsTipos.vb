' SQL Server stand-in (stubs/SqlServer): part of the stand-in that speaks TDS on 127.0.0.1 so the libraries'
' SqlClient can be tested without SQL Server. Not the real product.
' This file: TDS data types — reading typed RPC parameter values, writing COLMETADATA and ROW tokens.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Globalization
Imports System.Numerics
Imports System.Text

Namespace Tds

''' <summary>TYPE_INFO of a parameter as the client sent it.</summary>
Public Class InfoTipo
    Public Tipo As Byte
    Public Largo As Integer        ' max length (bytes) for variable types, -1 for none
    Public Precision As Byte
    Public Escala As Byte
    Public Intercalacion As Byte()
    Public EsPlp As Boolean
End Class

Public Module TiposTds
    ' Fixed-length types
    Public Const TipoNulo As Byte = &H1F
    Public Const TipoInt1 As Byte = &H30
    Public Const TipoBit As Byte = &H32
    Public Const TipoInt2 As Byte = &H34
    Public Const TipoInt4 As Byte = &H38
    Public Const TipoFecha4 As Byte = &H3A
    Public Const TipoFlt4 As Byte = &H3B
    Public Const TipoMoney As Byte = &H3C
    Public Const TipoFecha As Byte = &H3D
    Public Const TipoFlt8 As Byte = &H3E
    Public Const TipoMoney4 As Byte = &H7A
    Public Const TipoInt8 As Byte = &H7F
    ' Byte-length types
    Public Const TipoGuid As Byte = &H24
    Public Const TipoIntN As Byte = &H26
    Public Const TipoDecimal As Byte = &H37
    Public Const TipoNumeric As Byte = &H3F
    Public Const TipoBitN As Byte = &H68
    Public Const TipoDecimalN As Byte = &H6A
    Public Const TipoNumericN As Byte = &H6C
    Public Const TipoFltN As Byte = &H6D
    Public Const TipoMoneyN As Byte = &H6E
    Public Const TipoFechaN As Byte = &H6F
    Public Const TipoDateN As Byte = &H28
    Public Const TipoTimeN As Byte = &H29
    Public Const TipoDateTime2N As Byte = &H2A
    Public Const TipoDateTimeOffsetN As Byte = &H2B
    Public Const TipoChar As Byte = &H2F
    Public Const TipoVarchar As Byte = &H27
    Public Const TipoBinary As Byte = &H2D
    Public Const TipoVarBinary As Byte = &H25
    ' Two-byte-length types
    Public Const TipoBigVarBin As Byte = &HA5
    Public Const TipoBigVarChr As Byte = &HA7
    Public Const TipoBigBinary As Byte = &HAD
    Public Const TipoBigChar As Byte = &HAF
    Public Const TipoNVarchar As Byte = &HE7
    Public Const TipoNChar As Byte = &HEF
    ' Four-byte-length and others
    Public Const TipoTexto As Byte = &H23
    Public Const TipoNTexto As Byte = &H63
    Public Const TipoImagen As Byte = &H22
    Public Const TipoXml As Byte = &HF1
    Public Const TipoUdt As Byte = &HF0
    Public Const TipoVariant As Byte = &H62
    Public Const TipoTvp As Byte = &HF3

    Private ReadOnly Base1900 As New DateTime(1900, 1, 1)

    Private Function Ansi() As Encoding
        Static cod As Encoding = Nothing
        If cod Is Nothing Then
            Try
                Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
                cod = Encoding.GetEncoding(1252)
            Catch
                cod = Encoding.Latin1
            End Try
        End If
        Return cod
    End Function

    ' ---------------------------------------------------------------- reading

    Public Function LeerInfoTipo(l As LectorTds) As InfoTipo
        Dim t As New InfoTipo With {.Tipo = l.Byte1(), .Largo = -1}
        Select Case t.Tipo
            Case TipoNulo, TipoInt1, TipoBit, TipoInt2, TipoInt4, TipoFecha4, TipoFlt4, TipoMoney, TipoFecha, TipoFlt8, TipoMoney4, TipoInt8
                ' fixed length: nothing more
            Case TipoGuid, TipoIntN, TipoBitN, TipoFltN, TipoMoneyN, TipoFechaN, TipoChar, TipoVarchar, TipoBinary, TipoVarBinary
                t.Largo = l.Byte1()
            Case TipoDecimal, TipoNumeric, TipoDecimalN, TipoNumericN
                t.Largo = l.Byte1()
                t.Precision = l.Byte1()
                t.Escala = l.Byte1()
            Case TipoDateN
            Case TipoTimeN, TipoDateTime2N, TipoDateTimeOffsetN
                t.Escala = l.Byte1()
            Case TipoBigVarBin, TipoBigBinary
                t.Largo = l.UShort2()
                t.EsPlp = (t.Largo = &HFFFF)
            Case TipoBigVarChr, TipoBigChar, TipoNVarchar, TipoNChar
                t.Largo = l.UShort2()
                t.EsPlp = (t.Largo = &HFFFF)
                t.Intercalacion = l.Bytes(5)
            Case TipoTexto, TipoNTexto
                t.Largo = l.Int4()
                t.Intercalacion = l.Bytes(5)
            Case TipoImagen
                t.Largo = l.Int4()
            Case TipoXml
                t.EsPlp = True
                If l.Byte1() <> 0 Then
                    l.BVarchar() : l.BVarchar() : l.UsVarchar()
                End If
            Case TipoVariant
                t.Largo = l.Int4()
            Case Else
                ' Table-valued (0xF3) and UDT (0xF0) parameters end here with error 50000, and so
                ' does any code not listed above, while SQL Server accepts both of these kinds of
                ' parameter.
                Throw New ErrorSql(50000, "TDS: tipo de parámetro no soportado 0x" & t.Tipo.ToString("X2"))
        End Select
        Return t
    End Function

    Private Function LeerPlp(l As LectorTds) As Byte()
        Dim total = l.ULong8()
        If total = &HFFFFFFFFFFFFFFFFUL Then Return Nothing
        Dim ms As New IO.MemoryStream()
        Do
            Dim trozo = l.Int4()
            If trozo = 0 Then Exit Do
            ms.Write(l.Datos, l.Posicion, trozo)
            l.Saltar(trozo)
        Loop
        Return ms.ToArray()
    End Function

    Private Function EnteroSinSigno(b As Byte(), desde As Integer, cuantos As Integer) As Long
        Dim v As Long = 0
        For i = cuantos - 1 To 0 Step -1
            v = (v << 8) Or b(desde + i)
        Next
        Return v
    End Function

    ''' <summary>Reads a parameter value of the given type; DBNull.Value for NULL.</summary>
    Public Function LeerValor(l As LectorTds, t As InfoTipo) As Object
        Select Case t.Tipo
            Case TipoNulo : Return DBNull.Value
            Case TipoInt1 : Return CInt(l.Byte1())
            Case TipoBit : Return l.Byte1() <> 0
            Case TipoInt2 : Return CInt(l.Int2())
            Case TipoInt4 : Return l.Int4()
            Case TipoInt8 : Return l.Int8()
            Case TipoFlt4 : Return CDbl(BitConverter.ToSingle(l.Bytes(4), 0))
            Case TipoFlt8 : Return BitConverter.ToDouble(l.Bytes(8), 0)
            Case TipoMoney4 : Return CDec(l.Int4()) / 10000D
            Case TipoMoney : Return ValorMoney(l)
            Case TipoFecha : Return ValorFecha(l)
            Case TipoFecha4 : Return ValorFecha4(l)
            Case TipoXml
                Dim b = LeerPlp(l)
                If b Is Nothing Then Return DBNull.Value
                Return Encoding.Unicode.GetString(b)
            Case TipoBigVarBin, TipoBigBinary, TipoBigVarChr, TipoBigChar, TipoNVarchar, TipoNChar
                Dim b As Byte()
                If t.EsPlp Then
                    b = LeerPlp(l)
                Else
                    Dim n = l.UShort2()
                    b = If(n = &HFFFF, Nothing, l.Bytes(n))
                End If
                Return Bytes_A_Valor(t, b)
            Case TipoTexto, TipoNTexto, TipoImagen
                Dim n = l.Int4()
                Return Bytes_A_Valor(t, If(n = -1, Nothing, l.Bytes(n)))
            Case TipoVariant
                Dim n = l.Int4()
                If n = 0 Then Return DBNull.Value
                Dim interno As New LectorTds(l.Bytes(n))
                Return LeerVariante(interno, n)
        End Select

        ' Byte-length types: a length byte, 0 = NULL
        Dim largo As Integer = l.Byte1()
        If largo = 0 Then Return DBNull.Value
        Dim d = l.Bytes(largo)
        Dim sub_ As New LectorTds(d)
        Select Case t.Tipo
            Case TipoIntN
                Select Case largo
                    Case 1 : Return CInt(d(0))
                    Case 2 : Return CInt(BitConverter.ToInt16(d, 0))
                    Case 4 : Return BitConverter.ToInt32(d, 0)
                    Case Else : Return BitConverter.ToInt64(d, 0)
                End Select
            Case TipoBitN : Return d(0) <> 0
            Case TipoFltN
                If largo = 4 Then Return CDbl(BitConverter.ToSingle(d, 0))
                Return BitConverter.ToDouble(d, 0)
            Case TipoMoneyN
                If largo = 4 Then Return CDec(BitConverter.ToInt32(d, 0)) / 10000D
                Return ValorMoney(sub_)
            Case TipoFechaN
                If largo = 4 Then Return ValorFecha4(sub_)
                Return ValorFecha(sub_)
            Case TipoDecimal, TipoNumeric, TipoDecimalN, TipoNumericN
                Dim magnitud As New BigInteger(d.Skip(1).Concat(New Byte() {0}).ToArray())
                Dim valor = CDec(magnitud) / CDec(BigInteger.Pow(10, t.Escala))
                Return If(d(0) = 0, -valor, valor)
            Case TipoGuid
                Return New Guid(d).ToString().ToUpperInvariant()
            Case TipoDateN
                Return New DateTime(1, 1, 1).AddDays(EnteroSinSigno(d, 0, 3))
            Case TipoTimeN
                Return TimeSpan.FromTicks(Tiempo(d, 0, largo, t.Escala))
            Case TipoDateTime2N
                Dim nt = largo - 3
                Return New DateTime(1, 1, 1).AddDays(EnteroSinSigno(d, nt, 3)).AddTicks(Tiempo(d, 0, nt, t.Escala))
            Case TipoDateTimeOffsetN
                Dim nt = largo - 5
                Dim utc = New DateTime(1, 1, 1).AddDays(EnteroSinSigno(d, nt, 3)).AddTicks(Tiempo(d, 0, nt, t.Escala))
                Dim minutos = BitConverter.ToInt16(d, nt + 3)
                ' This gives a plain DateTime holding the local time, that is the stored UTC time
                ' plus the offset, and the offset itself is dropped, whereas SQL Server keeps a
                ' datetimeoffset value together with its offset.
                Return utc.AddMinutes(minutos)
            Case TipoChar, TipoVarchar
                Return Ansi().GetString(d)
            Case TipoBinary, TipoVarBinary
                Return d
        End Select
        Throw New ErrorSql(50000, "TDS: tipo de parámetro no soportado 0x" & t.Tipo.ToString("X2"))
    End Function

    Private Function Tiempo(d As Byte(), desde As Integer, cuantos As Integer, escala As Integer) As Long
        Dim v = EnteroSinSigno(d, desde, cuantos)
        For i = escala To 6
            v *= 10
        Next
        Return v
    End Function

    Private Function Bytes_A_Valor(t As InfoTipo, b As Byte()) As Object
        If b Is Nothing Then Return DBNull.Value
        Select Case t.Tipo
            Case TipoNVarchar, TipoNChar, TipoNTexto : Return Encoding.Unicode.GetString(b)
            Case TipoBigVarChr, TipoBigChar, TipoTexto
                If t.Intercalacion IsNot Nothing AndAlso (t.Intercalacion(3) And &H4) <> 0 Then Return Encoding.UTF8.GetString(b)
                ' The bytes are decoded as code page 1252, or Latin-1 if that cannot be loaded,
                ' whatever collation came with the value; the only exception is the case above
                ' that switches to UTF-8. SQL Server decodes varchar by the code page of the
                ' collation.
                Return Ansi().GetString(b)
            Case Else : Return b
        End Select
    End Function

    Private Function ValorMoney(l As LectorTds) As Decimal
        Dim alto = l.Int4()
        Dim bajo = l.UInt4()
        Return CDec((CLng(alto) << 32) Or bajo) / 10000D
    End Function

    Private Function ValorFecha(l As LectorTds) As DateTime
        Dim dias = l.Int4()
        Dim tercios = l.UInt4()
        Return Base1900.AddDays(dias).AddTicks(CLng(Math.Round(tercios * (TimeSpan.TicksPerSecond / 300.0))))
    End Function

    Private Function ValorFecha4(l As LectorTds) As DateTime
        Dim dias = l.UShort2()
        Dim minutos = l.UShort2()
        Return Base1900.AddDays(dias).AddMinutes(minutos)
    End Function

    Private Function LeerVariante(l As LectorTds, total As Integer) As Object
        Dim tipoBase = l.Byte1()
        Dim nProp = l.Byte1()
        Dim props = l.Bytes(nProp)
        Dim p As New LectorTds(props)
        Dim n = total - 2 - nProp
        Dim t As New InfoTipo With {.Tipo = tipoBase, .Largo = n}
        Select Case tipoBase
            Case TipoDecimalN, TipoNumericN
                t.Precision = p.Byte1() : t.Escala = p.Byte1()
            Case TipoTimeN, TipoDateTime2N, TipoDateTimeOffsetN
                t.Escala = p.Byte1()
            Case TipoBigVarChr, TipoBigChar, TipoNVarchar, TipoNChar
                t.Intercalacion = p.Bytes(5)
                Return Bytes_A_Valor(t, l.Bytes(n))
            Case TipoBigVarBin, TipoBigBinary
                Return l.Bytes(n)
        End Select
        Select Case tipoBase
            Case TipoInt1, TipoBit, TipoInt2, TipoInt4, TipoInt8, TipoFlt4, TipoFlt8, TipoMoney, TipoMoney4, TipoFecha, TipoFecha4
                Return LeerValor(l, t)
        End Select
        ' byte-length type without its length byte: rebuild it
        Dim d = l.Bytes(n)
        Dim conLargo = New Byte() {CByte(n)}.Concat(d).ToArray()
        If tipoBase = TipoIntN OrElse tipoBase = TipoGuid OrElse tipoBase = TipoDateN OrElse tipoBase = TipoTimeN OrElse
           tipoBase = TipoDateTime2N OrElse tipoBase = TipoDateTimeOffsetN OrElse tipoBase = TipoDecimalN OrElse tipoBase = TipoNumericN Then
            Return LeerValor(New LectorTds(conLargo), t)
        End If
        Throw New ErrorSql(50000, "TDS: sql_variant de tipo no soportado 0x" & tipoBase.ToString("X2"))
    End Function

    ' ---------------------------------------------------------------- writing

    Private Enum Clase
        Entero4
        Entero8
        Decimal_
        Doble
        Texto
        TextoMax
        Fecha
        Logico
        Binario
        BinarioMax
    End Enum

    ''' <summary>How one column goes on the wire, decided from its Columna and its values.</summary>
    Private Class ColumnaTds
        Public Nombre As String
        Public Clase As Clase
        Public Escala As Integer
    End Class

    Private Function EsNulo(v As Object) As Boolean
        Return v Is Nothing OrElse TypeOf v Is DBNull
    End Function

    Private Function ClaseDe(tipo As Type) As Clase
        If tipo Is GetType(Integer) OrElse tipo Is GetType(Short) OrElse tipo Is GetType(Byte) OrElse tipo Is GetType(SByte) OrElse tipo Is GetType(UShort) Then Return Clase.Entero4
        If tipo Is GetType(Long) OrElse tipo Is GetType(UInteger) OrElse tipo Is GetType(ULong) Then Return Clase.Entero8
        If tipo Is GetType(Decimal) Then Return Clase.Decimal_
        If tipo Is GetType(Double) OrElse tipo Is GetType(Single) Then Return Clase.Doble
        If tipo Is GetType(DateTime) Then Return Clase.Fecha
        If tipo Is GetType(Boolean) Then Return Clase.Logico
        If tipo Is GetType(Byte()) Then Return Clase.Binario
        Return Clase.Texto
    End Function

    Private Function Preparar(res As Resultado) As List(Of ColumnaTds)
        Dim lista As New List(Of ColumnaTds)
        For i = 0 To res.Columnas.Count - 1
            Dim c = res.Columnas(i)
            Dim tipo = c.Tipo
            If tipo Is Nothing OrElse tipo Is GetType(Object) Then
                tipo = GetType(String)
                For Each fila In res.Filas
                    If i < fila.Length AndAlso Not EsNulo(fila(i)) Then tipo = fila(i).GetType() : Exit For
                Next
            End If
            Dim ct As New ColumnaTds With {.Nombre = If(c.Nombre, ""), .Clase = ClaseDe(tipo), .Escala = c.Escala}
            Select Case ct.Clase
                Case Clase.Entero4
                    ' an Integer column holding a value beyond Int32 goes as bigint
                    For Each fila In res.Filas
                        If i < fila.Length AndAlso Not EsNulo(fila(i)) Then
                            Dim v = fila(i)
                            If TypeOf v Is Long OrElse TypeOf v Is Decimal OrElse TypeOf v Is Double Then
                                Dim d = Convert.ToDecimal(v)
                                If d > Integer.MaxValue OrElse d < Integer.MinValue Then ct.Clase = Clase.Entero8 : Exit For
                            End If
                        End If
                    Next
                Case Clase.Decimal_
                    If ct.Escala < 0 Then
                        ct.Escala = 0
                        For Each fila In res.Filas
                            If i < fila.Length AndAlso Not EsNulo(fila(i)) Then
                                Dim d As Decimal
                                Try
                                    d = Convert.ToDecimal(fila(i), CultureInfo.InvariantCulture)
                                Catch
                                    Continue For
                                End Try
                                ct.Escala = Math.Max(ct.Escala, (Decimal.GetBits(d)(3) >> 16) And &HFF)
                            End If
                        Next
                    End If
                    ct.Escala = Math.Min(Math.Max(ct.Escala, 0), 28)
                Case Clase.Texto
                    For Each fila In res.Filas
                        If i < fila.Length AndAlso Not EsNulo(fila(i)) Then
                            Dim v = fila(i)
                            Dim largo = If(TypeOf v Is String, CStr(v).Length, ATexto(v).Length)
                            If largo > 4000 Then ct.Clase = Clase.TextoMax : Exit For
                        End If
                    Next
                Case Clase.Binario
                    For Each fila In res.Filas
                        If i < fila.Length AndAlso TypeOf fila(i) Is Byte() AndAlso CType(fila(i), Byte()).Length > 8000 Then ct.Clase = Clase.BinarioMax : Exit For
                    Next
            End Select
            lista.Add(ct)
        Next
        Return lista
    End Function

    Private Function ATexto(v As Object) As String
        If TypeOf v Is String Then Return CStr(v)
        If TypeOf v Is DateTime Then Return CDate(v).ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
        If TypeOf v Is Byte() Then Return BitConverter.ToString(CType(v, Byte())).Replace("-", "")
        If TypeOf v Is IFormattable Then Return CType(v, IFormattable).ToString(Nothing, CultureInfo.InvariantCulture)
        Return v.ToString()
    End Function

    ''' <summary>COLMETADATA and the ROW tokens of one result set.</summary>
    Public Sub EscribirFilas(e As EscritorTds, res As Resultado)
        Dim cols = Preparar(res)
        e.Byte1(TokenColMetadata)
        e.UShort2(cols.Count)
        For Each c In cols
            e.Int4(0)            ' UserType
            e.UShort2(&H9)       ' nullable, updateable unknown
            ' SQL Server describes each column by its declared SQL type. Here the type comes from
            ' the .NET type of the column or of its first non-null value, so a smallint column
            ' goes out as int, a real column as float and any other value as nvarchar. Every
            ' column also gets the same flags 0x9, where SQL Server sets them column by column.
            Select Case c.Clase
                Case Clase.Entero4 : e.Byte1(TipoIntN) : e.Byte1(4)
                Case Clase.Entero8 : e.Byte1(TipoIntN) : e.Byte1(8)
                Case Clase.Decimal_ : e.Byte1(TipoDecimalN) : e.Byte1(17) : e.Byte1(38) : e.Byte1(CByte(c.Escala))
                Case Clase.Doble : e.Byte1(TipoFltN) : e.Byte1(8)
                Case Clase.Fecha : e.Byte1(TipoFechaN) : e.Byte1(8)
                Case Clase.Logico : e.Byte1(TipoBitN) : e.Byte1(1)
                Case Clase.Texto : e.Byte1(TipoNVarchar) : e.UShort2(8000) : e.Bytes(IntercalacionPredeterminada)
                Case Clase.TextoMax : e.Byte1(TipoNVarchar) : e.UShort2(&HFFFF) : e.Bytes(IntercalacionPredeterminada)
                Case Clase.Binario : e.Byte1(TipoBigVarBin) : e.UShort2(8000)
                Case Clase.BinarioMax : e.Byte1(TipoBigVarBin) : e.UShort2(&HFFFF)
            End Select
            e.BVarchar(c.Nombre)
        Next
        For Each fila In res.Filas
            e.Byte1(TokenFila)
            For i = 0 To cols.Count - 1
                EscribirValor(e, cols(i), If(i < fila.Length, fila(i), Nothing))
            Next
        Next
    End Sub

    Private Sub EscribirValor(e As EscritorTds, c As ColumnaTds, v As Object)
        Dim nulo = EsNulo(v)
        Select Case c.Clase
            Case Clase.Entero4
                If nulo Then e.Byte1(0) Else e.Byte1(4) : e.Int4(Convert.ToInt32(v, CultureInfo.InvariantCulture))
            Case Clase.Entero8
                If nulo Then e.Byte1(0) Else e.Byte1(8) : e.Int8(Convert.ToInt64(v, CultureInfo.InvariantCulture))
            Case Clase.Doble
                If nulo Then e.Byte1(0) Else e.Byte1(8) : e.Bytes(BitConverter.GetBytes(Convert.ToDouble(v, CultureInfo.InvariantCulture)))
            Case Clase.Logico
                If nulo Then e.Byte1(0) Else e.Byte1(1) : e.Byte1(If(ALogico(v), CByte(1), CByte(0)))
            Case Clase.Fecha
                If nulo Then
                    e.Byte1(0)
                Else
                    Dim f = AFecha(v)
                    Dim dias = CInt((f.Date - Base1900).TotalDays)
                    Dim tercios = CLng(Math.Round(f.TimeOfDay.Ticks / (TimeSpan.TicksPerSecond / 300.0)))
                    If tercios >= 300L * 86400L Then dias += 1 : tercios = 0
                    e.Byte1(8) : e.Int4(dias) : e.UInt4(CUInt(tercios))
                End If
            Case Clase.Decimal_
                If nulo Then
                    e.Byte1(0)
                Else
                    Dim d = Math.Round(Convert.ToDecimal(v, CultureInfo.InvariantCulture), c.Escala, MidpointRounding.AwayFromZero)
                    Dim bits = Decimal.GetBits(d)
                    Dim escala = (bits(3) >> 16) And &HFF
                    Dim m = (New BigInteger(CUInt(bits(2) And &HFFFFFFFFL)) << 64) Or (New BigInteger(CUInt(bits(1) And &HFFFFFFFFL)) << 32) Or New BigInteger(CUInt(bits(0) And &HFFFFFFFFL))
                    If escala < c.Escala Then m *= BigInteger.Pow(10, c.Escala - escala)
                    Dim b = m.ToByteArray()
                    Dim dieciseis(15) As Byte
                    Array.Copy(b, dieciseis, Math.Min(16, b.Length))
                    e.Byte1(17)
                    e.Byte1(If(d < 0, CByte(0), CByte(1)))
                    e.Bytes(dieciseis)
                End If
            Case Clase.Texto
                If nulo Then
                    e.UShort2(&HFFFF)
                Else
                    Dim b = Encoding.Unicode.GetBytes(ATexto(v))
                    e.UShort2(b.Length) : e.Bytes(b)
                End If
            Case Clase.Binario
                If nulo Then
                    e.UShort2(&HFFFF)
                Else
                    Dim b = ABinario(v)
                    e.UShort2(b.Length) : e.Bytes(b)
                End If
            Case Clase.TextoMax
                EscribirPlp(e, If(nulo, Nothing, Encoding.Unicode.GetBytes(ATexto(v))))
            Case Clase.BinarioMax
                EscribirPlp(e, If(nulo, Nothing, ABinario(v)))
        End Select
    End Sub

    Private Function ABinario(v As Object) As Byte()
        If TypeOf v Is Byte() Then Return CType(v, Byte())
        Return Encoding.UTF8.GetBytes(ATexto(v))
    End Function

    Private Function ALogico(v As Object) As Boolean
        If TypeOf v Is Boolean Then Return CBool(v)
        If TypeOf v Is String Then
            Dim s = CStr(v).Trim()
            If s = "1" OrElse s.Equals("true", StringComparison.OrdinalIgnoreCase) Then Return True
            Return False
        End If
        Return Convert.ToDecimal(v, CultureInfo.InvariantCulture) <> 0D
    End Function

    Private Function AFecha(v As Object) As DateTime
        If TypeOf v Is DateTime Then Return CDate(v)
        If TypeOf v Is DateTimeOffset Then Return CType(v, DateTimeOffset).DateTime
        If TypeOf v Is String Then
            Return DateTime.Parse(CStr(v), CultureInfo.InvariantCulture)
        End If
        Return Convert.ToDateTime(v, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>RETURNVALUE token (0xAC) of an OUTPUT parameter in the type the client declared; False when
    ''' that type is not handled here (the client then keeps the value it sent).</summary>
    Public Function EscribirValorDeSalida(e As EscritorTds, ordinal As Integer, nombre As String, t As InfoTipo, v As Object) As Boolean
        Dim c As New ColumnaTds With {.Nombre = nombre, .Escala = t.Escala}
        Select Case t.Tipo
            Case TipoIntN
                If t.Largo <> 8 AndAlso t.Largo <> 4 Then Return False
                c.Clase = If(t.Largo = 8, Clase.Entero8, Clase.Entero4)
            Case TipoBitN : c.Clase = Clase.Logico
            Case TipoFltN
                If t.Largo <> 8 Then Return False
                c.Clase = Clase.Doble
            Case TipoDecimalN, TipoNumericN : c.Clase = Clase.Decimal_
            Case TipoFechaN
                If t.Largo <> 8 Then Return False
                c.Clase = Clase.Fecha
            Case TipoNVarchar, TipoNChar : c.Clase = If(t.EsPlp, Clase.TextoMax, Clase.Texto)
            Case TipoBigVarBin, TipoBigBinary : c.Clase = If(t.EsPlp, Clase.BinarioMax, Clase.Binario)
            ' SQL Server sends a RETURNVALUE for every OUTPUT parameter of any type. Here nothing
            ' is written for other types, nor for intn, float or datetime of a length not checked
            ' above.
            Case Else : Return False
        End Select
        e.Byte1(&HAC)
        e.UShort2(ordinal)
        e.BVarchar(nombre)
        e.Byte1(1)      ' output parameter
        e.Int4(0)       ' UserType
        e.UShort2(&H9)  ' flags
        Select Case c.Clase
            Case Clase.Decimal_
                ' precision 38 whatever was declared, so any value the engine left fits
                e.Byte1(t.Tipo) : e.Byte1(17) : e.Byte1(38) : e.Byte1(t.Escala)
            Case Clase.Texto
                e.Byte1(t.Tipo) : e.UShort2(t.Largo) : e.Bytes(If(t.Intercalacion, IntercalacionPredeterminada))
            Case Clase.TextoMax
                e.Byte1(t.Tipo) : e.UShort2(&HFFFF) : e.Bytes(If(t.Intercalacion, IntercalacionPredeterminada))
            Case Clase.Binario
                e.Byte1(t.Tipo) : e.UShort2(t.Largo)
            Case Clase.BinarioMax
                e.Byte1(t.Tipo) : e.UShort2(&HFFFF)
            Case Else
                e.Byte1(t.Tipo) : e.Byte1(CByte(t.Largo))
        End Select
        EscribirValor(e, c, v)
        Return True
    End Function

    Private Sub EscribirPlp(e As EscritorTds, b As Byte())
        If b Is Nothing Then
            e.Int8(-1)
            Return
        End If
        e.Int8(b.Length)
        If b.Length > 0 Then
            e.Int4(b.Length)
            e.Bytes(b)
        End If
        e.Int4(0)
    End Sub
End Module

End Namespace
