Imports System.Configuration

''' <summary>
''' Opens and closes the connections to the server. The connection string is the setting "BD" of the
''' host program's .config; the environment variable BD_CONEXION, when set, takes its place.
''' </summary>
Public Class ABD

    Private Function CadenaConexion() As String
        Dim cadena As String = Environment.GetEnvironmentVariable("BD_CONEXION")
        If String.IsNullOrEmpty(cadena) AndAlso ConfigurationManager.ConnectionStrings("BD") IsNot Nothing Then
            cadena = ConfigurationManager.ConnectionStrings("BD").ConnectionString
        End If
        If String.IsNullOrEmpty(cadena) Then
            Throw New ConfigurationErrorsException("Falta la cadena de conexión: setting BD del .config o variable BD_CONEXION.")
        End If
        Return cadena
    End Function

    ''' <summary>Gives the connection its connection string and opens it.</summary>
    Public Sub Abrir(ByRef cn As SqlConnection)
        If cn Is Nothing Then cn = New SqlConnection()
        If cn.State <> ConnectionState.Closed Then cn.Close()
        cn.ConnectionString = CadenaConexion()
        cn.Open()
    End Sub

    ''' <summary>Returns a new open connection.</summary>
    Public Function Abrir() As SqlConnection
        Dim cn As New SqlConnection()
        Abrir(cn)
        Return cn
    End Function

    ''' <summary>Closes the connection (a pending transaction is rolled back); harmless on a closed one.</summary>
    Public Sub Cerrar(ByRef cn As SqlConnection)
        If cn IsNot Nothing AndAlso cn.State <> ConnectionState.Closed Then cn.Close()
    End Sub

End Class
