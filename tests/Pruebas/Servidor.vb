Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Windows.Forms

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Fixture of every test class: starts the SQL Server stand-in (stubs/SqlServer) on a new database
''' file and a free port of 127.0.0.1, points BD.ABD's setting at it and stops it afterwards.
''' </summary>
Public Class Servidor
    Implements IDisposable

    ''' <summary>
    ''' The server's child process; Dispose kills it if it is still running.
    ''' </summary>
    Private ReadOnly proceso As Process
    ''' <summary>
    ''' A fresh database file per fixture, so each test class starts from an empty schema and
    ''' Dispose can delete the file.
    ''' </summary>
    Private ReadOnly archivo As String

    Public Sub New()
        Dim raiz As String = AppDomain.CurrentDomain.BaseDirectory
        ' The search climbs from the test output folder to the folder holding
        ' Directory.Build.props, which the stubs and db paths below are relative to.
        Do Until File.Exists(Path.Combine(raiz, "Directory.Build.props"))
            raiz = Path.GetDirectoryName(raiz.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        ' Binding to port 0 lets the system pick a free port, and stopping the listener frees it
        ' for the server to bind.
        Dim libre As New TcpListener(IPAddress.Loopback, 0)
        libre.Start()
        Dim puerto As Integer = CType(libre.LocalEndpoint, IPEndPoint).Port
        libre.Stop()
        archivo = Path.Combine(Path.GetTempPath(), "pruebas-" & Guid.NewGuid().ToString("N") & ".db")
        Dim inicio As New ProcessStartInfo("dotnet", String.Format("""{0}"" ""{1}"" {2} ""{3}""",
            Path.Combine(raiz, "stubs", "SqlServer", "bin", "Debug", "net10.0", "SqlServer.dll"), archivo, puerto,
            Path.Combine(raiz, "db", "schema.sql")))
        inicio.UseShellExecute = False
        ' Standard output is redirected so the constructor can wait for the "escuchando" line. A
        ' Nothing line means the output ended before the server was ready.
        inicio.RedirectStandardOutput = True
        proceso = Process.Start(inicio)
        Dim linea As String
        Do
            linea = proceso.StandardOutput.ReadLine()
            If linea Is Nothing Then Throw New InvalidOperationException("El servidor de pruebas no arrancó.")
        Loop Until linea.StartsWith("escuchando")
        ' The connection string is set only after the server has answered. It is the setting
        ' BD.ABD reads, both here in Tabla and in the code under test.
        Environment.SetEnvironmentVariable("BD_CONEXION", "Data Source=127.0.0.1," & puerto & ";Initial Catalog=Sent;User ID=sa;Password=sa;Encrypt=False")
    End Sub

    ''' <summary>Runs a statement whose values are @p0, @p1...</summary>
    Public Sub Ejecutar(sql As String, ParamArray valores() As Object)
        Tabla(sql, valores)
    End Sub

    ''' <summary>The first column of the first row, Nothing when there is no row.</summary>
    Public Function Valor(sql As String, ParamArray valores() As Object) As Object
        Dim dt As DataTable = Tabla(sql, valores)
        Return If(dt.Rows.Count = 0, Nothing, dt.Rows(0)(0))
    End Function

    Public Function Tabla(sql As String, ParamArray valores() As Object) As DataTable
        Dim ser As New BD.ABD
        Dim cn As SqlConnection = ser.Abrir()
        Try
            Dim cmd As New SqlCommand(sql, cn)
            For i As Integer = 0 To valores.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, valores(i))
            Next
            Dim dt As New DataTable
            dt.Load(cmd.ExecuteReader())
            Return dt
        Finally
            ser.Cerrar(cn)
        End Try
    End Function

    ''' <summary>
    ''' Runs accion, closing the message box it shows as the user would (from a helper thread);
    ''' mostrado tells whether one was shown.
    ''' </summary>
    Public Shared Function CerrandoMensaje(Of T)(accion As Func(Of T), ByRef mostrado As Boolean) As T
        ' These flags are shared with the helper thread: hecho stops its loop and visto records
        ' that a form was closed.
        Dim hecho As Boolean = False
        Dim visto As Boolean = False
        Dim ayudante As New Thread(
            Sub()
                ' Every 100 ms the helper closes the first open form on that form's own thread
                ' through Invoke. Any exception, such as the form closing between the check and
                ' the Invoke, is ignored and polling goes on.
                Do Until hecho
                    Thread.Sleep(100)
                    Try
                        If Application.OpenForms.Count > 0 Then
                            Dim caja As Form = Application.OpenForms(0)
                            caja.Invoke(New MethodInvoker(AddressOf caja.Close))
                            visto = True
                        End If
                    Catch ex As Exception
                    End Try
                Loop
            End Sub)
        ' A background thread cannot keep the test process alive if it is left running.
        ayudante.IsBackground = True
        ayudante.Start()
        Try
            ' The action runs on the test thread, where its message box blocks until the helper
            ' closes it.
            Return accion()
        Finally
            ' hecho is set even when the action throws. mostrado is read only after Join, so it
            ' includes the helper's last poll.
            hecho = True
            ayudante.Join()
            mostrado = visto
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Pooled connections are cleared first so none stay open on the server. WaitForExit
        ' ensures the file is released before it is deleted, and an IOException on delete is
        ' ignored.
        SqlConnection.ClearAllPools()
        If Not proceso.HasExited Then proceso.Kill()
        proceso.WaitForExit()
        Try
            File.Delete(archivo)
        Catch ex As IOException
        End Try
    End Sub
End Class
