''' <summary>
''' Plays the missing front end: each routine creates one part's real class and runs one of its jobs
''' against the database that BD.ABD's setting (BD_CONEXION) points at, printing what comes back.
''' Each routine is a Public Sub of this module, one file a part. Run: Ejemplos.exe NAME [NAME...].
''' </summary>
Partial Module Ejemplos

    ''' <summary>Runs a statement on the database (sample data), values as @p0, @p1...</summary>
    Sub Ejecutar(sql As String, ParamArray valores() As Object)
        Dim ser As New BD.ABD
        Dim cn As SqlConnection = ser.Abrir()
        Try
            Dim cmd As New SqlCommand(sql, cn)
            For i As Integer = 0 To valores.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, valores(i))
            Next
            cmd.ExecuteNonQuery()
        Finally
            ser.Cerrar(cn)
        End Try
    End Sub

    Sub Imprimir(dt As DataTable)
        For Each fila As DataRow In dt.Rows
            Console.WriteLine("  " & String.Join(" | ", fila.ItemArray))
        Next
    End Sub

    Sub Main(args() As String)
        For Each nombre As String In args
            Console.WriteLine("== " & nombre)
            GetType(Ejemplos).GetMethod(nombre).Invoke(Nothing, Nothing)
        Next
    End Sub

End Module
