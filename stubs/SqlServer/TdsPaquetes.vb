' SQL Server stand-in (stubs/SqlServer): part of the stand-in that speaks TDS on 127.0.0.1 so the libraries'
' SqlClient can be tested without SQL Server. Not the real product.
' This file: reading TDS messages (packets joined until EOM) and writing replies split in packets.
Imports System.IO
Imports System.Net.Sockets

Namespace Tds

''' <summary>Packet types and header status bits of TDS (MS-TDS 2.2.3.1).</summary>
Public Module TdsConstantes
    Public Const PaqueteLote As Byte = &H1
    Public Const PaqueteRpc As Byte = &H3
    Public Const PaqueteRespuesta As Byte = &H4
    Public Const PaqueteAtencion As Byte = &H6
    Public Const PaqueteCargaMasiva As Byte = &H7
    Public Const PaqueteTransaccion As Byte = &HE
    Public Const PaqueteLogin7 As Byte = &H10
    Public Const PaqueteSspi As Byte = &H11
    Public Const PaquetePrelogin As Byte = &H12

    Public Const EstadoFinMensaje As Byte = &H1
    Public Const EstadoIgnorar As Byte = &H2
    Public Const EstadoReiniciarConexion As Byte = &H8
    Public Const EstadoReiniciarSinTransaccion As Byte = &H10

    ' Tokens
    Public Const TokenColMetadata As Byte = &H81
    Public Const TokenFila As Byte = &HD1
    Public Const TokenDone As Byte = &HFD
    Public Const TokenDoneProc As Byte = &HFE
    Public Const TokenDoneInProc As Byte = &HFF
    Public Const TokenError As Byte = &HAA
    Public Const TokenInfo As Byte = &HAB
    Public Const TokenLoginAck As Byte = &HAD
    Public Const TokenEnvChange As Byte = &HE3
    Public Const TokenRetornoEstado As Byte = &H79

    ' DONE status bits
    Public Const DoneFinal As UShort = &H0
    Public Const DoneMas As UShort = &H1
    Public Const DoneError As UShort = &H2
    Public Const DoneEnTransaccion As UShort = &H4
    Public Const DoneCuenta As UShort = &H10
    Public Const DoneAtencion As UShort = &H20

    ' DONE CurCmd values (only SELECT matters to SqlClient: its count is not added to RecordsAffected)
    Public Const CmdSelect As UShort = &HC1
    Public Const CmdOtro As UShort = &HC3

    ' ENVCHANGE types
    Public Const EnvBaseDatos As Byte = 1
    Public Const EnvIdioma As Byte = 2
    Public Const EnvTamPaquete As Byte = 4
    Public Const EnvIntercalacion As Byte = 7
    Public Const EnvComenzarTran As Byte = 8
    Public Const EnvConfirmarTran As Byte = 9
    Public Const EnvDeshacerTran As Byte = 10

    ''' <summary>SQL_Latin1_General_CP1_CI_AS, as 5 bytes of a TDS COLLATION.</summary>
    Public ReadOnly IntercalacionPredeterminada As Byte() = {&H9, &H4, &HD0, &H0, &H34}
End Module

''' <summary>A whole client message: its packet type, the status of its first packet and the joined payload.</summary>
Public Class MensajeTds
    Public Tipo As Byte
    Public Estado As Byte
    Public Datos As Byte()
End Class

''' <summary>Reads and writes TDS packets on one connection's stream.</summary>
Public Class CanalTds
    Private ReadOnly flujo As Stream
    Private ReadOnly cabecera(7) As Byte
    Private numeroPaquete As Byte = 1
    Public TamPaquete As Integer = 4096
    Public Spid As Integer = 51

    Public Sub New(flujo As Stream)
        Me.flujo = flujo
    End Sub

    ''' <summary>Next message from the client, or Nothing when the connection closed.</summary>
    Public Function LeerMensaje() As MensajeTds
        Dim mensaje As MensajeTds = Nothing
        Dim datos As New MemoryStream()
        Do
            If Not LeerExacto(cabecera, 8) Then Return Nothing
            Dim largo As Integer = (CInt(cabecera(2)) << 8) Or cabecera(3)
            If largo < 8 Then Throw New IOException("paquete TDS con largo inválido " & largo)
            If mensaje Is Nothing Then
                mensaje = New MensajeTds With {.Tipo = cabecera(0), .Estado = cabecera(1)}
            End If
            Dim cuerpo(largo - 9) As Byte
            If largo > 8 AndAlso Not LeerExacto(cuerpo, largo - 8) Then Return Nothing
            datos.Write(cuerpo, 0, largo - 8)
            If (cabecera(1) And EstadoFinMensaje) <> 0 Then
                ' A message the client abandoned (ignore bit) is dropped together with its data.
                If (cabecera(1) And EstadoIgnorar) <> 0 Then mensaje.Estado = mensaje.Estado Or EstadoIgnorar
                Exit Do
            End If
        Loop
        mensaje.Datos = datos.ToArray()
        Return mensaje
    End Function

    Private Function LeerExacto(buffer As Byte(), cuantos As Integer) As Boolean
        Dim leidos = 0
        While leidos < cuantos
            Dim n = flujo.Read(buffer, leidos, cuantos - leidos)
            If n <= 0 Then Return False
            leidos += n
        End While
        Return True
    End Function

    ''' <summary>Sends a reply (packet type 4) split into packets of the negotiated size.</summary>
    Public Sub Enviar(datos As Byte(), Optional tipo As Byte = PaqueteRespuesta)
        Dim capacidad = Math.Max(512, TamPaquete) - 8
        Dim posicion = 0
        Do
            Dim cuantos = Math.Min(capacidad, datos.Length - posicion)
            Dim ultimo = posicion + cuantos >= datos.Length
            Dim paquete(cuantos + 7) As Byte
            paquete(0) = tipo
            paquete(1) = If(ultimo, EstadoFinMensaje, CByte(0))
            paquete(2) = CByte(((cuantos + 8) >> 8) And &HFF)
            paquete(3) = CByte((cuantos + 8) And &HFF)
            paquete(4) = CByte((Spid >> 8) And &HFF)
            paquete(5) = CByte(Spid And &HFF)
            paquete(6) = numeroPaquete
            paquete(7) = 0
            numeroPaquete = CByte((numeroPaquete + 1) And &HFF)
            Buffer.BlockCopy(datos, posicion, paquete, 8, cuantos)
            flujo.Write(paquete, 0, paquete.Length)
            posicion += cuantos
            If ultimo Then Exit Do
        Loop
        flujo.Flush()
    End Sub
End Class

End Namespace
