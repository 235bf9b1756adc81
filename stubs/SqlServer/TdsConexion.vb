' SQL Server stand-in (stubs/SqlServer): part of the stand-in that speaks TDS on 127.0.0.1 so the libraries'
' SqlClient can be tested without SQL Server. Not the real product.
' This file: one client connection — PRELOGIN, LOGIN7, SQL batches, RPC, transaction manager requests, attention.
Imports System.Collections.Generic
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading

Namespace Tds

''' <summary>
''' Serves one client connection. Atender reads TDS messages through CanalTds and dispatches
''' PRELOGIN, LOGIN7, attention, batches, RPC and transaction-manager requests, and each request
''' gets one reply built in an EscritorTds. Engine work goes through the per-connection Sesion.
''' After each call, SincronizarTransaccion compares the session's transaction state with
''' descriptorActual to emit begin, commit or rollback ENVCHANGE tokens. Spid and transaction
''' descriptors come from shared counters bumped with Interlocked, because every accepted connection
''' runs on its own thread.
''' </summary>
Public Class ConexionTds
    Private Shared siguienteSpid As Integer = 50
    Private Shared siguienteDescriptor As Long = &H100000000L

    Private ReadOnly cliente As TcpClient
    Private ReadOnly canal As CanalTds
    Private ReadOnly sesion As Sesion
    Private ReadOnly nombreServidor As String = "SQLSTUB"
    Private versionTds As UInteger = &H74000004UI
    Private baseDatos As String = "master"
    ' Descriptor of the transaction open on this connection as told to the client (0 = none).
    Private descriptorActual As Long = 0

    Public Sub New(cliente As TcpClient, motor As Motor)
        Me.cliente = cliente
        cliente.NoDelay = True
        canal = New CanalTds(cliente.GetStream())
        canal.Spid = Interlocked.Increment(siguienteSpid)
        sesion = New Sesion(motor)
    End Sub

    ''' <summary>Serves the connection until the client goes away; then closes the engine session.</summary>
    Public Sub Atender()
        Try
            Do
                Dim m = canal.LeerMensaje()
                If m Is Nothing Then Exit Do
                If (m.Estado And EstadoIgnorar) <> 0 Then Continue Do
                Select Case m.Tipo
                    Case PaquetePrelogin : Prelogin(m)
                    Case PaqueteLogin7 : Login(m)
                    Case PaqueteAtencion : Atencion()
                    Case PaqueteLote, PaqueteRpc, PaqueteTransaccion
                        Peticion(m)
                    Case Else
                        Dim e As New EscritorTds()
                        e.ErrorToken(50000, 16, "TDS: tipo de paquete no soportado " & m.Tipo, nombreServidor, "", 1)
                        e.Done(TokenDone, DoneError, 0, 0)
                        canal.Enviar(e.ABytes())
                End Select
            Loop
        Catch ex As IOException
        Catch ex As SocketException
        Catch ex As ObjectDisposedException
        Catch ex As Exception
            Console.Error.WriteLine("conexión " & canal.Spid & ": " & ex.ToString())
        Finally
            Try
                sesion.Cerrar()
            Catch ex As Exception
                Console.Error.WriteLine("al cerrar la sesión: " & ex.Message)
            End Try
            Try
                cliente.Close()
            Catch
            End Try
        End Try
    End Sub

    ' ---------------------------------------------------------------- PRELOGIN / LOGIN7

    Private Sub Prelogin(m As MensajeTds)
        ' Options the client sent (token, offset, length), answered one by one.
        Dim opciones As New List(Of Byte)
        Dim i = 0
        While i < m.Datos.Length AndAlso m.Datos(i) <> &HFF
            opciones.Add(m.Datos(i))
            i += 5
        End While
        If Not opciones.Contains(0) Then opciones.Insert(0, 0)
        Dim valores As New List(Of KeyValuePair(Of Byte, Byte()))
        For Each o In opciones
            Select Case o
                Case 0 : valores.Add(New KeyValuePair(Of Byte, Byte())(0, New Byte() {16, 0, &H7, &HD0, 0, 0}))  ' VERSION 16.0.2000
                ' Encryption is always answered as not supported, so no TLS handshake ever
                ' follows, whereas SQL Server can negotiate TLS.
                Case 1 : valores.Add(New KeyValuePair(Of Byte, Byte())(1, New Byte() {2}))                       ' ENCRYPT_NOT_SUP
                Case 2 : valores.Add(New KeyValuePair(Of Byte, Byte())(2, New Byte() {0}))                       ' INSTOPT: instance ok
                Case 3 : valores.Add(New KeyValuePair(Of Byte, Byte())(3, New Byte() {}))                        ' THREADID: empty from server
                ' MARS is always reported off, whereas SQL Server can enable it when the client
                ' asks.
                Case 4 : valores.Add(New KeyValuePair(Of Byte, Byte())(4, New Byte() {0}))                       ' MARS off
                Case 6 : valores.Add(New KeyValuePair(Of Byte, Byte())(6, New Byte() {0}))                       ' FEDAUTHREQUIRED no
                Case Else ' TRACEID, NONCE...: not answered
            End Select
        Next
        Dim e As New EscritorTds()
        Dim desplazamiento = valores.Count * 5 + 1
        For Each v In valores
            e.Byte1(v.Key)
            e.Byte1(CByte(desplazamiento >> 8)) : e.Byte1(CByte(desplazamiento And &HFF))
            e.Byte1(CByte(v.Value.Length >> 8)) : e.Byte1(CByte(v.Value.Length And &HFF))
            desplazamiento += v.Value.Length
        Next
        e.Byte1(&HFF)
        For Each v In valores
            e.Bytes(v.Value)
        Next
        canal.Enviar(e.ABytes())
    End Sub

    ''' <summary>
    ''' Any login is accepted: the user name and password are never read, whereas SQL Server checks
    ''' credentials and answers a bad login with an error.
    ''' </summary>
    Private Sub Login(m As MensajeTds)
        Dim l As New LectorTds(m.Datos)
        Dim d = m.Datos
        Dim versionCliente = BitConverter.ToUInt32(d, 4)
        Dim tamPedido = BitConverter.ToInt32(d, 8)
        Select Case versionCliente >> 24
            Case &H72, &H73, &H74 : versionTds = If(versionCliente > &H74000004UI, &H74000004UI, versionCliente)
            Case Else : versionTds = &H74000004UI
        End Select
        Dim catalogo As String = ""
        If d.Length >= 72 Then
            Dim ib = BitConverter.ToUInt16(d, 68)
            Dim cch = BitConverter.ToUInt16(d, 70)
            If cch > 0 AndAlso ib + cch * 2 <= d.Length Then catalogo = Encoding.Unicode.GetString(d, ib, cch * 2)
        End If
        If catalogo = "" Then catalogo = "master"
        baseDatos = catalogo
        Dim tamAnterior = canal.TamPaquete
        Dim tam = If(tamPedido <= 0, 4096, Math.Min(32767, Math.Max(512, tamPedido)))

        Dim e As New EscritorTds()
        e.EnvCambioTexto(EnvBaseDatos, catalogo, "master")
        e.EnvCambioBytes(EnvIntercalacion, IntercalacionPredeterminada, Nothing)
        ' The language is always us_english, whatever the login asked for, whereas SQL Server uses
        ' the requested or default language of the login.
        e.EnvCambioTexto(EnvIdioma, "us_english", "")
        e.LoginAck(versionTds)
        e.EnvCambioTexto(EnvTamPaquete, tam.ToString(), tamAnterior.ToString())
        e.Done(TokenDone, DoneFinal, 0, 0)
        canal.Enviar(e.ABytes())
        canal.TamPaquete = tam
    End Sub

    Private Sub Atencion()
        Dim e As New EscritorTds()
        e.Done(TokenDone, DoneAtencion, 0, 0)
        canal.Enviar(e.ABytes())
    End Sub

    ' ---------------------------------------------------------------- requests

    Private Sub Peticion(m As MensajeTds)
        Dim e As New EscritorTds()
        If (m.Estado And (EstadoReiniciarConexion Or EstadoReiniciarSinTransaccion)) <> 0 Then
            Try
                sesion.Reiniciar()
            Catch ex As Exception
                Console.Error.WriteLine("al reiniciar la sesión: " & ex.Message)
            End Try
            ' The client forgets its transaction on reset; so do we.
            descriptorActual = 0
        End If
        Dim l As New LectorTds(m.Datos)
        Select Case m.Tipo
            Case PaqueteLote : Lote(l, e)
            Case PaqueteRpc : Rpc(l, e)
            Case PaqueteTransaccion : Transaccion(l, e)
        End Select
        canal.Enviar(e.ABytes())
    End Sub

    ''' <summary>ERROR token for an exception from the engine (or from decoding the request).</summary>
    Private Sub EscribirError(e As EscritorTds, ex As Exception, procedimiento As String)
        Dim numero = 50000
        Dim es = TryCast(ex, ErrorSql)
        If es IsNot Nothing Then numero = es.Numero
        e.ErrorToken(numero, 16, ex.Message, nombreServidor, procedimiento, 1)
    End Sub

    ''' <summary>The results of one engine call, each closed by DONE or DONEINPROC (always with the MORE bit).</summary>
    Private Sub EscribirResultados(e As EscritorTds, resultados As List(Of Resultado), tokenDone As Byte)
        If resultados Is Nothing Then Return
        For Each r In resultados
            If r Is Nothing Then Continue For
            If r.Columnas IsNot Nothing Then
                EscribirFilas(e, r)
                Dim n As Long = If(r.FilasAfectadas >= 0, r.FilasAfectadas, r.Filas.Count)
                e.Done(tokenDone, DoneMas Or DoneCuenta, CmdSelect, n)
            ElseIf r.FilasAfectadas >= 0 Then
                e.Done(tokenDone, DoneMas Or DoneCuenta, CmdOtro, r.FilasAfectadas)
            Else
                e.Done(tokenDone, DoneMas, CmdOtro, 0)
            End If
        Next
    End Sub

    ''' <summary>Runs an engine call; its results (or its error) go to e. False when it failed.</summary>
    Private Function Ejecutar(e As EscritorTds, tokenDone As Byte, procedimiento As String, textoSql As String, llamada As Func(Of List(Of Resultado))) As Boolean
        Dim ok As Boolean
        Dim parcial As New EscritorTds()
        Try
            Dim resultados = llamada()
            EscribirResultados(parcial, resultados, tokenDone)
            e.Bytes(parcial.ABytes())
            ok = True
        Catch ex As Exception
            EscribirError(e, ex, procedimiento)
            ok = False
        End Try
        SincronizarTransaccion(e, textoSql, Not ok)
        Return ok
    End Function

    ''' <summary>A batch or procedure may have begun or ended a transaction in T-SQL: tell the client with ENVCHANGE.</summary>
    Private Sub SincronizarTransaccion(e As EscritorTds, textoSql As String, fallo As Boolean)
        Dim enTran As Boolean
        Try
            enTran = sesion.EnTransaccion
        Catch
            Return
        End Try
        If enTran AndAlso descriptorActual = 0 Then
            descriptorActual = Interlocked.Increment(siguienteDescriptor)
            e.EnvCambioBytes(EnvComenzarTran, BitConverter.GetBytes(descriptorActual), Nothing)
        ElseIf Not enTran AndAlso descriptorActual <> 0 Then
            Dim tipo = EnvConfirmarTran
            ' This stub guesses commit versus rollback from a failed call or the word ROLLBACK
            ' anywhere in the batch text. SQL Server reports the actual outcome of the
            ' transaction.
            If fallo OrElse (textoSql IsNot Nothing AndAlso textoSql.IndexOf("ROLLBACK", StringComparison.OrdinalIgnoreCase) >= 0) Then tipo = EnvDeshacerTran
            e.EnvCambioBytes(tipo, Nothing, BitConverter.GetBytes(descriptorActual))
            descriptorActual = 0
        End If
    End Sub

    Private Sub Lote(l As LectorTds, e As EscritorTds)
        Dim texto As String
        Try
            l.SaltarCabeceras()
            texto = l.Texto(l.Restantes \ 2)
        Catch ex As Exception
            EscribirError(e, ex, "")
            e.Done(TokenDone, DoneError, 0, 0)
            Return
        End Try
        Dim ok = Ejecutar(e, TokenDone, "", texto, Function() sesion.EjecutarLote(texto, New List(Of Parametro)()))
        e.Done(TokenDone, If(ok, DoneFinal, DoneError), 0, 0)
    End Sub

    ' ---------------------------------------------------------------- RPC

    Private Shared Function NombreSimple(nombre As String) As String
        Dim partes = nombre.Split("."c)
        Return partes(partes.Length - 1).Trim().Trim("["c, "]"c).ToLowerInvariant()
    End Function

    Private Class LlamadaRpc
        Public Nombre As String
        Public IdProc As Integer = -1
        Public Parametros As New List(Of Parametro)
        Public Tipos As New List(Of InfoTipo)
        Public Estados As New List(Of Byte)
    End Class

    Private Function LeerLlamada(l As LectorTds) As LlamadaRpc
        Dim c As New LlamadaRpc()
        Dim largoNombre = l.UShort2()
        If largoNombre = &HFFFF Then
            c.IdProc = l.UShort2()
            c.Nombre = If(c.IdProc = 10, "sp_executesql", "#" & c.IdProc)
        Else
            c.Nombre = l.Texto(largoNombre)
        End If
        l.UShort2() ' option flags
        While l.Restantes > 0
            Dim b = l.Mirar()
            If b = &H80 OrElse b = &HFF OrElse b = &HFE Then Exit While ' next RPC in the batch
            Dim nombre = l.BVarchar()
            Dim estado = l.Byte1() ' status flags: 0x01 by-ref (OUTPUT), 0x02 default value
            Dim t = LeerInfoTipo(l)
            Dim v = LeerValor(l, t)
            c.Parametros.Add(New Parametro(nombre, v))
            c.Tipos.Add(t)
            c.Estados.Add(estado)
        End While
        Return c
    End Function

    Private Sub Rpc(l As LectorTds, e As EscritorTds)
        Try
            l.SaltarCabeceras()
        Catch ex As Exception
            EscribirError(e, ex, "")
            e.Done(TokenDone, DoneError, 0, 0)
            Return
        End Try
        Do
            Dim llamada As LlamadaRpc
            Try
                llamada = LeerLlamada(l)
            Catch ex As Exception
                EscribirError(e, ex, "")
                e.Done(TokenDoneProc, DoneError, 0, 0)
                Return
            End Try
            Dim hayMas = False
            If l.Restantes > 0 Then
                l.Byte1()
                hayMas = l.Restantes > 0
            End If
            Dim masBit As UShort = If(hayMas, DoneMas, DoneFinal)
            Dim simple = NombreSimple(llamada.Nombre)
            If simple = "sp_executesql" Then
                SpExecuteSql(llamada, e, masBit)
            ElseIf llamada.IdProc >= 0 Then
                ' Every system procedure other than sp_executesql that is called by ProcID gets an
                ' error here, whereas SQL Server also serves ones such as sp_prepare and
                ' sp_execute.
                e.ErrorToken(50000, 16, "procedimiento del sistema no soportado por el sustituto: ProcID " & llamada.IdProc, nombreServidor, "", 1)
                e.Done(TokenDoneProc, masBit Or DoneError, 0, 0)
            Else
                Dim retorno As Integer = 0
                Dim ok = Ejecutar(e, TokenDoneInProc, llamada.Nombre, Nothing,
                                  Function() sesion.EjecutarProcedimiento(llamada.Nombre, llamada.Parametros, retorno))
                If ok Then
                    e.RetornoEstado(retorno)
                    ValoresDeSalida(e, llamada, llamada.Parametros, 0)
                    e.Done(TokenDoneProc, masBit, 0, 0)
                Else
                    e.Done(TokenDoneProc, masBit Or DoneError, 0, 0)
                End If
            End If
            If Not hayMas Then Exit Do
        Loop
    End Sub

    Private Sub SpExecuteSql(llamada As LlamadaRpc, e As EscritorTds, masBit As UShort)
        Dim ps = llamada.Parametros
        If ps.Count = 0 OrElse Not TypeOf ps(0).Valor Is String Then
            e.ErrorToken(50000, 16, "sp_executesql sin instrucción", nombreServidor, "sp_executesql", 1)
            e.Done(TokenDoneProc, masBit Or DoneError, 0, 0)
            Return
        End If
        Dim sentencia = CStr(ps(0).Valor)
        Dim declarados As New List(Of String)
        If ps.Count > 1 AndAlso TypeOf ps(1).Valor Is String Then
            ' Only parameter names are taken from the definition string; declared types are never
            ' checked against the values, whereas SQL Server parses and validates the definitions.
            For Each mt As Match In Regex.Matches(CStr(ps(1).Valor), "@[\w@#$]+")
                declarados.Add(mt.Value)
            Next
        End If
        Dim valores As New List(Of Parametro)
        For i = 2 To ps.Count - 1
            Dim p = ps(i)
            Dim nombre = p.Nombre
            If String.IsNullOrEmpty(nombre) Then
                nombre = If(i - 2 < declarados.Count, declarados(i - 2), "@P" & (i - 1))
            ElseIf Not nombre.StartsWith("@") Then
                nombre = "@" & nombre
            End If
            valores.Add(New Parametro(nombre, p.Valor))
        Next
        Dim ok = Ejecutar(e, TokenDoneInProc, "", sentencia, Function() sesion.EjecutarLote(sentencia, valores))
        If ok Then
            e.RetornoEstado(0)
            ValoresDeSalida(e, llamada, valores, 2)
            e.Done(TokenDoneProc, masBit, 0, 0)
        Else
            e.Done(TokenDoneProc, masBit Or DoneError, 0, 0)
        End If
    End Sub

    ''' <summary>RETURNVALUE tokens for the OUTPUT parameters, with the value the engine left in Parametro.Valor
    ''' (the value sent when it left it alone), in the type the client declared.</summary>
    Private Sub ValoresDeSalida(e As EscritorTds, llamada As LlamadaRpc, valores As List(Of Parametro), desde As Integer)
        For i = desde To llamada.Parametros.Count - 1
            If (llamada.Estados(i) And 1) = 0 OrElse i - desde >= valores.Count Then Continue For
            Dim p = valores(i - desde)
            Dim nombre = If(String.IsNullOrEmpty(llamada.Parametros(i).Nombre), p.Nombre, llamada.Parametros(i).Nombre)
            Dim parcial As New EscritorTds()
            Try
                If Not EscribirValorDeSalida(parcial, i, nombre, llamada.Tipos(i), p.Valor) Then Continue For
            Catch ex As Exception
                Console.Error.WriteLine("valor de salida " & nombre & ": " & ex.Message)
                Continue For
            End Try
            e.Bytes(parcial.ABytes())
        Next
    End Sub

    ' ---------------------------------------------------------------- transaction manager

    Private Sub Transaccion(l As LectorTds, e As EscritorTds)
        Dim ok = True
        Try
            l.SaltarCabeceras()
            Dim tipo = l.UShort2()
            Select Case tipo
                Case 5 ' TM_BEGIN_XACT
                    l.Byte1() ' isolation level: ignored
                    Dim nombre = NombreTransaccion(l)
                    Comenzar(e, nombre)
                Case 7, 8 ' TM_COMMIT_XACT, TM_ROLLBACK_XACT
                    Dim nombre = NombreTransaccion(l)
                    Dim comenzarOtra = l.Restantes > 0 AndAlso l.Byte1() <> 0
                    Dim anterior = descriptorActual
                    If tipo = 7 Then sesion.Confirmar(nombre) Else sesion.Deshacer(nombre)
                    If Not sesion.EnTransaccion AndAlso anterior <> 0 Then
                        e.EnvCambioBytes(If(tipo = 7, EnvConfirmarTran, EnvDeshacerTran), Nothing, BitConverter.GetBytes(anterior))
                        descriptorActual = 0
                    End If
                    If comenzarOtra Then
                        l.Byte1()
                        Dim otro = NombreTransaccion(l)
                        Comenzar(e, otro)
                    End If
                Case 9 ' TM_SAVE_XACT
                    Dim nombre = NombreTransaccion(l)
                    sesion.EjecutarLote("SAVE TRANSACTION [" & nombre.Replace("]", "]]") & "]", New List(Of Parametro)())
                ' Other transaction-manager requests, such as getting the DTC address or promoting
                ' or propagating a transaction, fail here, whereas SQL Server serves them.
                Case Else
                    Throw New ErrorSql(50000, "petición de transacción no soportada por el sustituto: " & tipo)
            End Select
        Catch ex As Exception
            EscribirError(e, ex, "")
            SincronizarTransaccion(e, Nothing, True)
            ok = False
        End Try
        e.Done(TokenDone, If(ok, DoneFinal, DoneError), 0, 0)
    End Sub

    ''' <summary>Transaction name in a TM request: a length byte counting BYTES (B_VARBYTE), then UTF-16LE.</summary>
    Private Shared Function NombreTransaccion(l As LectorTds) As String
        If l.Restantes <= 0 Then Return ""
        Dim n As Integer = l.Byte1()
        Return Encoding.Unicode.GetString(l.Bytes(n))
    End Function

    Private Sub Comenzar(e As EscritorTds, nombre As String)
        sesion.Comenzar(nombre)
        If descriptorActual = 0 Then descriptorActual = Interlocked.Increment(siguienteDescriptor)
        e.EnvCambioBytes(EnvComenzarTran, BitConverter.GetBytes(descriptorActual), Nothing)
    End Sub
End Class

End Namespace
