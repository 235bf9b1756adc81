' Test of the report layout of TalnoTec (Informes.xml, beside the TalnoTec assembly) as
' Informes.ImpTransferencia fills it: one Cabecera row and the Detalle lines of a transfer.
Imports TalnoTec

Public Class LayoutPruebas
    Implements IClassFixture(Of Servidor)

    Private ReadOnly s As Servidor

    Public Sub New(s As Servidor)
        Me.s = s
    End Sub

    <Fact>
    Public Sub ImpTransferenciaDaUnaCabeceraYUnDetallePorLinea()
        s.Ejecutar("INSERT INTO SUCURSAL (CODSUCURSAL, NUMSUCURSAL, DESSUCURSAL, CODEMPRESA) VALUES (1, '01', 'Casa central ', 1), (2, '02', 'Depósito', 1)")
        s.Ejecutar("INSERT INTO TIPOCOMPROBANTE (CODCOMPROBANTE, NUMTIPOCOMPRO, DESCOMPROBANTE, CODEMPRESA) VALUES (3, 'TR', 'Transferencia', 1)")
        s.Ejecutar("INSERT INTO PRODUCTOS (CODPRODUCTO, CODEMPRESA, CODIGOBARRA, DESPRODUCTO) VALUES (10, 1, '7840001', 'Remera'), (11, 1, '7840002 ', 'Pantalón')")
        s.Ejecutar("INSERT INTO TRANFERENCIA (CODTRANSFERENCIA, CODEMPRESA, CODSUCURSAL, SUCURSALDESTINO, CODCOMPROBANTE, CODMONEDA, NUMTRANSFERENCIA, FECHATRANSFERENCIA, COTIZACION1) VALUES (5, 1, 1, 2, 3, 1, 'T-0005 ', @p0, 1)", New Date(2024, 3, 15))
        ' stored out of line order; the second line has no average cost
        s.Ejecutar("INSERT INTO TRANSFERENCIASDETALLE (CODTRANSFERENCIA, CODPRODUCTO, CANTIDADTRANFERENCIA, COSTOPROMEDIO, COSTOULTIMO, LINEANUMERO) VALUES (5, 11, 3, NULL, 1.3333, 1), (5, 10, 4, 10, 12.5, 0)")

        Dim inf As New Informes()
        inf.empCodigo = 1
        inf.empDescripcion = "Confecciones SA"
        Dim ds = inf.ImpTransferencia(5, 2)

        Dim c = Assert.Single(ds.Tables("Cabecera").Rows.Cast(Of DataRow)())
        Assert.Equal({"Confecciones SA", "15/03/2024", "Casa central", "Depósito", "Transferencia", "T-0005"},
                     {c("Campo1"), c("Campo3"), c("Campo4"), c("Campo5"), c("Campo6"), c("Numero7")})

        Dim d = ds.Tables("Detalle").Rows
        Assert.Equal(2, d.Count)
        ' barcode, description, quantity, last cost, last cost x quantity rounded to 2 decimals
        Assert.Equal(New Object() {"7840001", "Remera", 4D, 12.5D, 50D}, {d(0)("Campo8"), d(0)("Campo9"), d(0)("Numero2"), d(0)("Numero3"), d(0)("Numero5")})
        Assert.Equal(New Object() {"7840002", "Pantalón", 3D, 1.3333D, 4D}, {d(1)("Campo8"), d(1)("Campo9"), d(1)("Numero2"), d(1)("Numero3"), d(1)("Numero5")})
    End Sub

End Class
