Imports System.Globalization

''' <summary>
''' Reads of single values that the libraries share. Each read opens its own connection, so it can
''' run while the caller's transaction is open on another. Table and column names are the caller's
''' identifiers and are concatenated; values go as parameters.
''' </summary>
Public Class Funcion

    Private Function Leer(sql As String, ParamArray valores() As Object) As Object
        Dim ser As New BD.ABD
        Dim cn As SqlConnection = ser.Abrir()
        Try
            Using cmd As New SqlCommand(sql, cn)
                For i As Integer = 0 To valores.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, valores(i))
                Next
                Return cmd.ExecuteScalar()
            End Using
        Finally
            ser.Cerrar(cn)
        End Try
    End Function

    Private Function ALong(valor As Object) As Long
        If valor Is Nothing OrElse IsDBNull(valor) Then Return 0
        Return CLng(valor)
    End Function

    ''' <summary>The value of campo (a column or an expression) in the row of tabla whose campoCodigo is codigo, in the company.</summary>
    Public Function Descripcion_Tabla(campo As String, tabla As String, campoCodigo As String, codigo As String, codEmpresa As Long) As String
        Dim valor As Object = Leer("SELECT " & campo & " FROM " & tabla & " WHERE " & campoCodigo & " = @p0 AND CODEMPRESA = @p1", codigo, codEmpresa)
        If valor Is Nothing OrElse IsDBNull(valor) Then Return ""
        Return CStr(valor)
    End Function

    ''' <summary>The campo of the row of tabla, in the company, whose campoBusqueda is valor; 0 when there is none.</summary>
    Public Function Validar_Tabla(campo As String, tabla As String, campoBusqueda As String, valor As String, codEmpresa As Long) As Long
        Return ALong(Leer("SELECT " & campo & " FROM " & tabla & " WHERE " & campoBusqueda & " = @p0 AND CODEMPRESA = @p1", valor, codEmpresa))
    End Function

    ''' <summary>As Validar_Tabla, for a table that has no company.</summary>
    Public Function Validar_Tabla_Sin_Empresa(campo As String, tabla As String, campoBusqueda As String, valor As String) As Long
        Return ALong(Leer("SELECT " & campo & " FROM " & tabla & " WHERE " & campoBusqueda & " = @p0", valor))
    End Function

    ''' <summary>The current maximum of campo in tabla, 0 on an empty table.</summary>
    Public Function Maximo(campo As String, tabla As String) As Long
        Return ALong(Leer("SELECT MAX(" & campo & ") FROM " & tabla))
    End Function

    ''' <summary>The Spanish name of the month (1 to 12).</summary>
    Public Function textomes(ByRef mes As Integer) As String
        Return CultureInfo.GetCultureInfo("es-PY").DateTimeFormat.GetMonthName(mes)
    End Function

End Class

''' <summary>Text helpers.</summary>
Public Class Cadenas

    ''' <summary>texto with every buscar replaced by reemplazo ("" for a null value).</summary>
    Public Shared Function Reemplazar(texto As Object, buscar As String, reemplazo As String) As String
        If texto Is Nothing OrElse IsDBNull(texto) Then Return ""
        Return CStr(texto).Replace(buscar, reemplazo)
    End Function

End Class
