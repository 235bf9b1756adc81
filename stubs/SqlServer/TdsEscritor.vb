' SQL Server stand-in (stubs/SqlServer): part of the stand-in that speaks TDS on 127.0.0.1 so the libraries'
' SqlClient can be tested without SQL Server. Not the real product.
' This file: building the token stream of a reply (ENVCHANGE, LOGINACK, ERROR, DONE, RETURNSTATUS, raw values).
Imports System.IO
Imports System.Text

Namespace Tds

''' <summary>Accumulates the tokens of one reply; CanalTds.Enviar then splits it in packets.</summary>
Public Class EscritorTds
    Private ReadOnly ms As New MemoryStream()

    Public Function ABytes() As Byte()
        Return ms.ToArray()
    End Function

    Public ReadOnly Property Largo As Long
        Get
            Return ms.Length
        End Get
    End Property

    Public Sub Byte1(b As Byte)
        ms.WriteByte(b)
    End Sub

    Public Sub Bytes(b As Byte())
        ms.Write(b, 0, b.Length)
    End Sub

    Public Sub UShort2(v As Integer)
        ms.WriteByte(CByte(v And &HFF))
        ms.WriteByte(CByte((v >> 8) And &HFF))
    End Sub

    Public Sub Int4(v As Integer)
        Bytes(BitConverter.GetBytes(v))
    End Sub

    Public Sub UInt4(v As UInteger)
        Bytes(BitConverter.GetBytes(v))
    End Sub

    Public Sub Int8(v As Long)
        Bytes(BitConverter.GetBytes(v))
    End Sub

    Public Sub Texto(s As String)
        Bytes(Encoding.Unicode.GetBytes(s))
    End Sub

    Public Sub BVarchar(s As String)
        If s Is Nothing Then s = ""
        If s.Length > 255 Then s = s.Substring(0, 255)
        Byte1(CByte(s.Length))
        Texto(s)
    End Sub

    Public Sub UsVarchar(s As String)
        If s Is Nothing Then s = ""
        If s.Length > 65535 Then s = s.Substring(0, 65535)
        UShort2(s.Length)
        Texto(s)
    End Sub

    ''' <summary>A token with a 2-byte length: the body is built separately so its length is known.</summary>
    Private Sub TokenConLargo(token As Byte, cuerpo As EscritorTds)
        Dim b = cuerpo.ABytes()
        Byte1(token)
        UShort2(b.Length)
        Bytes(b)
    End Sub

    ''' <summary>ENVCHANGE with B_VARCHAR values (database, language, packet size).</summary>
    Public Sub EnvCambioTexto(tipo As Byte, nuevo As String, anterior As String)
        Dim c As New EscritorTds()
        c.Byte1(tipo)
        c.BVarchar(nuevo)
        c.BVarchar(anterior)
        TokenConLargo(TokenEnvChange, c)
    End Sub

    ''' <summary>ENVCHANGE with B_VARBYTE values (collation, transaction descriptors); Nothing = empty.</summary>
    Public Sub EnvCambioBytes(tipo As Byte, nuevo As Byte(), anterior As Byte())
        Dim c As New EscritorTds()
        c.Byte1(tipo)
        If nuevo Is Nothing Then c.Byte1(0) Else c.Byte1(CByte(nuevo.Length)) : c.Bytes(nuevo)
        If anterior Is Nothing Then c.Byte1(0) Else c.Byte1(CByte(anterior.Length)) : c.Bytes(anterior)
        TokenConLargo(TokenEnvChange, c)
    End Sub

    ''' <summary>LOGINACK: interface SQL, TDS version (sent big-endian), program name and version.</summary>
    Public Sub LoginAck(versionTds As UInteger)
        Dim c As New EscritorTds()
        c.Byte1(1)
        c.Byte1(CByte((versionTds >> 24) And &HFF))
        c.Byte1(CByte((versionTds >> 16) And &HFF))
        c.Byte1(CByte((versionTds >> 8) And &HFF))
        c.Byte1(CByte(versionTds And &HFF))
        c.BVarchar("Microsoft SQL Server")
        c.Byte1(16) : c.Byte1(0) : c.Byte1(&H7) : c.Byte1(&HD0)
        TokenConLargo(TokenLoginAck, c)
    End Sub

    ''' <summary>ERROR (or INFO) token: number, state, class, message, server, procedure, line.</summary>
    Public Sub ErrorToken(numero As Integer, clase As Byte, mensaje As String, servidor As String, procedimiento As String, linea As Integer, Optional token As Byte = TokenError)
        If mensaje Is Nothing Then mensaje = ""
        If mensaje.Length > 8000 Then mensaje = mensaje.Substring(0, 8000)
        Dim c As New EscritorTds()
        c.Int4(numero)
        c.Byte1(1)
        c.Byte1(clase)
        c.UsVarchar(mensaje)
        c.BVarchar(servidor)
        c.BVarchar(procedimiento)
        c.Int4(linea)
        TokenConLargo(token, c)
    End Sub

    ''' <summary>DONE, DONEPROC or DONEINPROC with a 64-bit row count (TDS 7.2+).</summary>
    Public Sub Done(token As Byte, estado As UShort, comando As UShort, filas As Long)
        Byte1(token)
        UShort2(estado)
        UShort2(comando)
        Int8(filas)
    End Sub

    Public Sub RetornoEstado(valor As Integer)
        Byte1(TokenRetornoEstado)
        Int4(valor)
    End Sub
End Class

End Namespace
