' SQL Server stand-in (stubs/SqlServer): part of the stand-in that speaks TDS on 127.0.0.1 so the libraries'
' SqlClient can be tested without SQL Server. Not the real product.
' This file: reading the payload of a client message (little-endian integers, TDS strings, ALL_HEADERS).
Imports System.Text

Namespace Tds

''' <summary>Cursor over the payload of one client message.</summary>
Public Class LectorTds
    Public ReadOnly Datos As Byte()
    Public Posicion As Integer

    Public Sub New(datos As Byte(), Optional posicion As Integer = 0)
        Me.Datos = datos
        Me.Posicion = posicion
    End Sub

    Public ReadOnly Property Restantes As Integer
        Get
            Return Datos.Length - Posicion
        End Get
    End Property

    Private Sub Exigir(cuantos As Integer)
        If cuantos < 0 OrElse Posicion + cuantos > Datos.Length Then
            Throw New ErrorSql(50000, "TDS: mensaje truncado")
        End If
    End Sub

    Public Function Byte1() As Byte
        Exigir(1)
        Dim b = Datos(Posicion)
        Posicion += 1
        Return b
    End Function

    Public Function Mirar() As Byte
        Exigir(1)
        Return Datos(Posicion)
    End Function

    Public Function UShort2() As UShort
        Exigir(2)
        Dim v = BitConverter.ToUInt16(Datos, Posicion)
        Posicion += 2
        Return v
    End Function

    Public Function Int2() As Short
        Exigir(2)
        Dim v = BitConverter.ToInt16(Datos, Posicion)
        Posicion += 2
        Return v
    End Function

    Public Function Int4() As Integer
        Exigir(4)
        Dim v = BitConverter.ToInt32(Datos, Posicion)
        Posicion += 4
        Return v
    End Function

    Public Function UInt4() As UInteger
        Exigir(4)
        Dim v = BitConverter.ToUInt32(Datos, Posicion)
        Posicion += 4
        Return v
    End Function

    Public Function Int8() As Long
        Exigir(8)
        Dim v = BitConverter.ToInt64(Datos, Posicion)
        Posicion += 8
        Return v
    End Function

    Public Function ULong8() As ULong
        Exigir(8)
        Dim v = BitConverter.ToUInt64(Datos, Posicion)
        Posicion += 8
        Return v
    End Function

    Public Function Bytes(cuantos As Integer) As Byte()
        Exigir(cuantos)
        Dim r(cuantos - 1) As Byte
        Buffer.BlockCopy(Datos, Posicion, r, 0, cuantos)
        Posicion += cuantos
        Return r
    End Function

    Public Sub Saltar(cuantos As Integer)
        Exigir(cuantos)
        Posicion += cuantos
    End Sub

    ''' <summary>UTF-16LE text of a number of characters.</summary>
    Public Function Texto(caracteres As Integer) As String
        Exigir(caracteres * 2)
        Dim s = Encoding.Unicode.GetString(Datos, Posicion, caracteres * 2)
        Posicion += caracteres * 2
        Return s
    End Function

    ''' <summary>B_VARCHAR: 1-byte character count, UTF-16LE.</summary>
    Public Function BVarchar() As String
        Return Texto(Byte1())
    End Function

    ''' <summary>US_VARCHAR: 2-byte character count, UTF-16LE.</summary>
    Public Function UsVarchar() As String
        Return Texto(UShort2())
    End Function

    ''' <summary>Skips ALL_HEADERS (TDS 7.2+) and gives back the transaction descriptor it carried (0 when none).</summary>
    Public Function SaltarCabeceras() As Long
        Dim descriptor As Long = 0
        If Restantes < 4 Then Return 0
        Dim inicio = Posicion
        Dim total = BitConverter.ToInt32(Datos, Posicion)
        ' A payload without ALL_HEADERS (older clients) starts straight with text: a total this small or large can't be headers.
        If total < 4 OrElse total > Restantes Then Return 0
        Posicion += 4
        While Posicion < inicio + total
            Dim largo = Int4()
            Dim finCabecera = Posicion - 4 + largo
            Dim tipo = UShort2()
            If tipo = 2 AndAlso largo >= 14 Then descriptor = Int8()
            Posicion = finCabecera
        End While
        Posicion = inicio + total
        Return descriptor
    End Function
End Class

End Namespace
