' Tests of SentCurvatalle (Curvatalle: size curves) and SentTalle (Talle: sizes). Each test
' uses its own companies, so the tests of the class do not see each other's rows.
Imports SentCurvatalle
Imports SentTalle

Public Class TallesPruebas
    Implements IClassFixture(Of Servidor)

    Private ReadOnly s As Servidor

    ''' <summary>
    ''' No shared reference rows are needed; each test writes its own rows through TallesDatos.
    ''' </summary>
    Public Sub New(s As Servidor)
        Me.s = s
    End Sub

    ''' <summary>
    ''' The tests compare the first eight columns; FECGRA is only checked for being set.
    ''' </summary>
    Private Function CurvaFila(cod As Integer) As DataRow
        Return s.Tabla("SELECT NUMCURVATALLE, DESCRIPCION, T1, T4, T5, T15, CODUSUARIO, CODEMPRESA, FECGRA FROM CURVA_TALLE WHERE CODCURVATALLE = @p0", cod).Rows(0)
    End Function

    <Fact>
    Public Sub CurvaSeCreaModificaYEliminaConSuAuditoria()
        ' Curve 90 is the highest key any test in this class writes (the others use 11 to 21), so
        ' the new curve gets key 91 whatever order the tests run in.
        Curva(s, 90, "C90", 2, "Otra empresa", "S", "M", "L")
        Dim ct As New Curvatalle()

        ' the new key is the highest of the table (any company) plus one
        Assert.True(ct.Insertar("C01", "Adulto", "P", "M", "G", "GG", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, "3", "1"))
        Dim f = CurvaFila(91)
        ' Sizes passed as Nothing are stored as empty strings. The user "3" and company "1" are
        ' stored as numbers.
        Assert.Equal(New Object() {"C01", "Adulto", "P", "GG", "", "", 3D, 1D}, f.ItemArray.Take(8).ToArray())
        Assert.False(IsDBNull(f("FECGRA")))

        ' Modificar and Eliminar take the curve's key (CODCURVATALLE)
        Assert.True(ct.Modificar("91", "Adulto largo", "S", "M", "L", "XL", "XXL", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, "4", "1"))
        ' Modificar keeps NUMCURVATALLE "C01" and replaces the description, the sizes and the
        ' user.
        Assert.Equal(New Object() {"C01", "Adulto largo", "S", "XL", "XXL", "", 4D, 1D}, CurvaFila(91).ItemArray.Take(8).ToArray())

        ' The third argument is the table name written into the audit row.
        Assert.True(ct.Eliminar("91", "Adulto largo", "CurvaTalle", 4, 1))
        Assert.Equal(0, CInt(s.Valor("SELECT COUNT(*) FROM CURVA_TALLE WHERE CODCURVATALLE = 91")))
        ' Deleting by key removes only curve 91; the other company's curve 90 stays.
        Assert.Equal("Otra empresa", s.Valor("SELECT DESCRIPCION FROM CURVA_TALLE WHERE CODCURVATALLE = 90"))

        ' The insert is audited under its number "C01", while the change and the delete are
        ' audited under the key "91". The flags read 100, 010 and 001.
        Assert.Equal({"C01|Adulto|100|3|1", "91|Adulto largo|010|4|1", "91|Adulto largo|001|4|1"}, Auditorias(s, "CurvaTalle", 1))
    End Sub

    <Fact>
    Public Sub CurvasSeListanPorEmpresaYSeLeeUnaPorSuClave()
        ' The number and the description are stored with trailing spaces, to show which readers
        ' trim them.
        Curva(s, 11, "C11 ", 5, "Niño  ", "2", "4", "6")
        Curva(s, 12, "C12", 5, "Juvenil", "10", "12", "14")
        Curva(s, 13, "C13", 6, "Otra empresa", "S", "M", "L")
        Dim ct As New Curvatalle()

        ' DsRecorrerCodigo trims the numbers and leaves out company 6; its order is not fixed, so
        ' the result is sorted.
        Assert.Equal({"C11", "C12"}, ct.DsRecorrerCodigo(5).Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(0))).OrderBy(Function(x) x).ToArray())

        Dim d = ct.DsRecorrerDescripcion("11", 5)
        Assert.Equal(1, d.Rows.Count)
        ' The key comes back as a decimal, the number keeps its trailing space, and the
        ' description is trimmed.
        Assert.Equal(New Object() {11D, "C11 ", "Niño", "2", "4", "6", DBNull.Value}, d.Rows(0).ItemArray.Take(7).ToArray())
        ' a curve of another company is not read
        Assert.Equal(0, ct.DsRecorrerDescripcion("13", 5).Rows.Count)
    End Sub

    <Fact>
    Public Sub CurvaConUsuarioEnBlancoAvisaYNoSeGraba()
        Curva(s, 21, "C21", 7, "Bebé", "0", "3", "6")
        Dim ct As New Curvatalle()
        Dim mostrado As Boolean

        ' An empty user makes Insertar show a message and return False; company 7 still has only
        ' its one curve.
        Assert.False(Servidor.CerrandoMensaje(Function() ct.Insertar("C22", "Bebé 2", "0", "3", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, "", "7"), mostrado))
        Assert.True(mostrado)
        Assert.Equal(1, CInt(s.Valor("SELECT COUNT(*) FROM CURVA_TALLE WHERE CODEMPRESA = 7")))

        Assert.False(Servidor.CerrandoMensaje(Function() ct.Modificar("21", "Cambiada", "1", "2", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, "", "7"), mostrado))
        Assert.True(mostrado)
        ' The failed change left the stored description as it was.
        Assert.Equal("Bebé", s.Valor("SELECT DESCRIPCION FROM CURVA_TALLE WHERE CODCURVATALLE = 21"))

        ' no curve chosen: Eliminar fails without a message
        Assert.False(Servidor.CerrandoMensaje(Function() ct.Eliminar("", "", "CurvaTalle", 1, 7), mostrado))
        Assert.False(mostrado)
        ' None of the failed calls wrote an audit row for company 7.
        Assert.Empty(Auditorias(s, "CurvaTalle", 7))
    End Sub

    <Fact>
    Public Sub TalleSeCreaModificaYEliminaSoloEnSuEmpresa()
        Talle(s, "M", 2, "Mediano otra", 1)
        Dim t As New Talle()
        ' The lambda reads the row again on each call, so each check sees the current state of
        ' company 1's "M".
        Dim fila = Function() s.Tabla("SELECT DESTALLE, CODUSUARIO, TIPO, FECGRA FROM TALLE WHERE NUMTALLE = 'M' AND CODEMPRESA = 1").Rows(0)

        Assert.True(t.Insertar("M", "Mediano", "Talle", 3, 1, 1))
        ' The last argument sets TIPO, and the user is stored as a number.
        Assert.Equal(New Object() {"Mediano", 3D, 1}, fila().ItemArray.Take(3).ToArray())
        Assert.False(IsDBNull(fila()("FECGRA")))

        Assert.True(t.Modificar("M", "Mediano adulto", "Talle", 4, 1, 2))
        ' Modificar replaced the description, the user and TIPO (now 2).
        Assert.Equal(New Object() {"Mediano adulto", 4D, 2}, fila().ItemArray.Take(3).ToArray())

        Assert.True(t.Eliminar("M", "Mediano adulto", "Talle", 4, 1))
        Assert.Equal(0, CInt(s.Valor("SELECT COUNT(*) FROM TALLE WHERE CODEMPRESA = 1")))
        ' the same code in another company is neither changed nor deleted
        Assert.Equal("Mediano otra", s.Valor("SELECT DESTALLE FROM TALLE WHERE NUMTALLE = 'M' AND CODEMPRESA = 2"))

        ' For sizes, the audit code is the size number "M" for all three operations.
        Assert.Equal({"M|Mediano|100|3|1", "M|Mediano adulto|010|4|1", "M|Mediano adulto|001|4|1"}, Auditorias(s, "Talle", 1))
    End Sub

    <Fact>
    Public Sub TallesSeListanPorTipoYPorEmpresa()
        ' The number "S " and the description "Chico " are stored with trailing spaces.
        Talle(s, "S ", 5, "Chico ", 9)
        Talle(s, "XL", 5, "Extra grande", 8)
        Talle(s, "U", 6, "Único", 9)
        Dim t As New Talle()

        ' Listar: the sizes of a type, of every company
        Assert.Equal({"Chico ", "Único"}, t.Listar(9).Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("DESTALLE"))).OrderBy(Function(x) x).ToArray())
        Assert.Equal({"S", "XL"}, t.DsRecorrerCodigo(5).Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("NUMTALLE"))).OrderBy(Function(x) x).ToArray())

        Dim d = t.DsRecorrerDescripcion("S", 5)
        ' Looking up "S" finds the row stored as "S ", and the description comes back trimmed.
        Assert.Equal("Chico", Assert.Single(d.Rows.Cast(Of DataRow)())("DESTALLE"))
        Assert.Equal(0, t.DsRecorrerDescripcion("U", 5).Rows.Count)
    End Sub

    <Fact>
    Public Sub TalleQueNoSePuedeGrabarDevuelveFalseYNoDejaNada()
        Talle(s, "L", 8, "Grande", 1)
        Dim t As New Talle()
        Dim mostrado As Boolean

        ' a code the company already has: false, no message
        Assert.False(Servidor.CerrandoMensaje(Function() t.Insertar("L", "Largo", "Talle", 3, 8, 1), mostrado))
        Assert.False(mostrado)
        Assert.Equal("Grande", s.Valor("SELECT DESTALLE FROM TALLE WHERE NUMTALLE = 'L' AND CODEMPRESA = 8"))

        ' an audit row that cannot be written takes the new size back with it
        Assert.False(t.Insertar("XS", "Muy chico", New String("T"c, 51), 3, 8, 1))
        Assert.Equal(0, CInt(s.Valor("SELECT COUNT(*) FROM TALLE WHERE NUMTALLE = 'XS'")))

        ' a description longer than the column: the message, then false, the size unchanged
        Assert.False(Servidor.CerrandoMensaje(Function() t.Modificar("L", New String("x"c, 101), "Talle", 3, 8, 1), mostrado))
        Assert.True(mostrado)
        Assert.Equal("Grande", s.Valor("SELECT DESTALLE FROM TALLE WHERE NUMTALLE = 'L' AND CODEMPRESA = 8"))
        ' The duplicate, the rolled-back insert and the failed change together left no audit row
        ' for company 8.
        Assert.Empty(Auditorias(s, "Talle", 8))
    End Sub

End Class
