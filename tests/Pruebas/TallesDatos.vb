' Shared data of the tests of SentCurvatalle and SentTalle: rows written straight into the
' database before a job runs, and the audit rows read back.
Public Module TallesDatos

    ''' <summary>A size curve row: internal key, number, company and its first size labels.</summary>
    Public Sub Curva(s As Servidor, cod As Integer, num As String, emp As Integer, descripcion As String, ParamArray talles() As String)
        s.Ejecutar("INSERT INTO CURVA_TALLE (CODCURVATALLE, NUMCURVATALLE, DESCRIPCION, T1, T2, T3, CODUSUARIO, CODEMPRESA) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, 1, @p6)",
                   cod, num, descripcion, talles(0), talles(1), talles(2), emp)
    End Sub

    ''' <summary>A size row of a company.</summary>
    Public Sub Talle(s As Servidor, num As String, emp As Integer, descripcion As String, tipo As Integer)
        s.Ejecutar("INSERT INTO TALLE (NUMTALLE, CODEMPRESA, DESTALLE, CODUSUARIO, TIPO) VALUES (@p0, @p1, @p2, 1, @p3)", num, emp, descripcion, tipo)
    End Sub

    ''' <summary>The audit rows of a master table in a company (adds, changes, deletes), as "codigo|descripcion|alta modifica baja|usuario|empresa".</summary>
    Public Function Auditorias(s As Servidor, tabla As String, emp As Integer) As String()
        Return s.Tabla("SELECT CODIGO, DESCRIPCION, ALTA, MODIFICA, BAJA, CODUSUARIO, CODEMPRESA FROM AUDITORIATABLA WHERE TABLA = @p0 AND CODEMPRESA = @p1 ORDER BY ALTA DESC, MODIFICA DESC, FECHA", tabla, emp).
            Rows.Cast(Of DataRow)().
            Select(Function(f) String.Format("{0}|{1}|{2}{3}{4}|{5}|{6}", f(0), f(1), f(2), f(3), f(4), f(5), f(6))).ToArray()
    End Function

End Module
