' SQL Server stand-in (stubs/SqlServer): part of the stand-in that speaks TDS on 127.0.0.1 so the libraries'
' SqlClient can be tested without SQL Server. Not the real product.
' This file: entry point — opens the engine and serves each TDS connection on its own thread.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports SqlServer.Tds

Module Program
    ''' <summary>args: database file, port, schema script path.</summary>
    Function Main(args As String()) As Integer
        If args.Length < 3 Then
            Console.Error.WriteLine("uso: SqlServer <archivo.db> <puerto> <esquema.sql>")
            Return 2
        End If
        Dim archivoBd = args(0)
        Dim puerto = Integer.Parse(args(1))
        Dim archivoEsquema = args(2)

        Dim motor As New Motor(archivoBd, archivoEsquema)
        Dim oyente As New TcpListener(IPAddress.Loopback, puerto)
        oyente.Start()
        Console.WriteLine("escuchando en 127.0.0.1:" & puerto)
        Console.Out.Flush()

        Do
            Dim cliente = oyente.AcceptTcpClient()
            Dim hilo As New Thread(
                Sub()
                    Dim conexion As ConexionTds
                    Try
                        conexion = New ConexionTds(cliente, motor)
                    Catch ex As Exception
                        Console.Error.WriteLine("no se pudo abrir la sesión: " & ex.Message)
                        cliente.Close()
                        Return
                    End Try
                    conexion.Atender()
                End Sub)
            hilo.IsBackground = True
            hilo.Start()
        Loop
    End Function
End Module
