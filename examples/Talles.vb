Partial Module Ejemplos

    ''' <summary>Creates a size curve and a size (each audited), then reads them back as the front end's forms would.</summary>
    Public Sub Talles()
        Ejecutar("DELETE FROM CURVA_TALLE WHERE CODEMPRESA = 1")
        Ejecutar("DELETE FROM TALLE WHERE CODEMPRESA = 1")
        Dim curva As New SentCurvatalle.Curvatalle()
        Console.WriteLine("Curvatalle.Insertar: " & curva.Insertar("C01", "Adulto", "P", "M", "G", "GG", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, "1", "1"))
        Imprimir(curva.DsRecorrerDescripcion(CStr(New Funcion.Funcion().Validar_Tabla("CODCURVATALLE", "CURVA_TALLE", "NUMCURVATALLE", "C01", 1)), 1))
        Dim talle As New SentTalle.Talle()
        Console.WriteLine("Talle.Insertar: " & talle.Insertar("M", "Mediano", "Talle", 1, 1, 1))
        Imprimir(talle.Listar(1))
    End Sub

End Module
