Partial Module Ejemplos

    ''' <summary>Writes two invoices of January 2024 of company 2, one in dólares, and prints the issued invoices
    ''' report with its seller, totals in guaraníes.</summary>
    Public Sub Informes1()
        ' Reference rows for company 2 that the sales below point at: branch, voucher type, client
        ' type, client and seller, each keyed 21.
        Ejecutar("INSERT INTO SUCURSAL (CODSUCURSAL, NUMSUCURSAL, DESSUCURSAL, CODEMPRESA) VALUES (21, '1', 'CENTRAL', 2)
INSERT INTO TIPOCOMPROBANTE (CODCOMPROBANTE, NUMTIPOCOMPRO, DESCOMPROBANTE, CODEMPRESA) VALUES (21, '1', 'FACTURA CONTADO', 2)
INSERT INTO TIPOCLIENTE (CODTIPOCLIENTE, NUMTIPOCLIENTE, DESTIPOCLIENTE) VALUES (21, '1', 'MINORISTA')
INSERT INTO CLIENTES (CODCLIENTE, CODEMPRESA, NUMCLIENTE, APELLIDO, NOMBRE, CODTIPOCLIENTE) VALUES (21, 2, '10', 'GOMEZ', 'ANA', 21)
INSERT INTO VENDEDOR (CODVENDEDOR, NUMVENDEDOR, DESVENDEDOR) VALUES (21, '7', 'CARLOS')")
        ' 0000101 in guaraníes (moneda 1), 0000102 in dólares (moneda 2) at 7000
        Ejecutar("INSERT INTO VENTAS (CODVENTA, CODEMPRESA, CODSUCURSAL, CODCOMPROBANTE, CODCLIENTE, CODVENDEDOR, CODMONEDA, NUMVENTA, FECHAVENTA,
 MODALIDADPAGO, ESTADO, COTIZACION1, PORCENTAJEDESCUENTO, TOTALEXENTA, TOTALGRAVADA, TOTALIVA, TOTALDESCUENTO)
 VALUES (21, 2, 21, 21, 21, 21, 1, '0000101', @p0, 0, 0, 1, 5, 0, 100000, 10000, 5000), (22, 2, 21, 21, 21, 21, 2, '0000102', @p1, 0, 0, 7000, 0, 0, 20, 2, 0)",
                 New Date(2024, 1, 15), New Date(2024, 1, 18))

        ' empCodigo 2 matches the CODEMPRESA of the rows written above.
        Dim informes As New TalnoTec.Informes With {.empCodigo = 2, .empDescripcion = "TALNOTEC SA"}
        ' The last argument is SQL filter text starting with AND, limiting the report to the month
        ' of the two sales and to seller number 7.
        Dim ds As DataSet = informes.InfFacturasEmitidasPorTipo("01/01/2024", "31/01/2024", "1", "1", "", "", 1, "GUARANIES", "1", "1", 1D,
            "CENTRAL", "CENTRAL", "FACTURA CONTADO", "FACTURA CONTADO", "7", "7", "1", "1", 0, "", 2, 1,
            " AND V.FECHAVENTA >= '01/01/2024' AND V.FECHAVENTA <= '31/01/2024' AND VD.NUMVENDEDOR = '7' ")
        Console.WriteLine("Detalle (fecha | factura | cliente | vendedor | total en guaraníes):")
        ' DefaultView.ToTable(False, ...) copies only the named columns, in that order, so each
        ' printed line follows the caption above it.
        Imprimir(ds.Tables("Detalle").DefaultView.ToTable(False, "Campo2", "Campo6", "Campo5", "Campo10", "Numero4"))
        Console.WriteLine("Cabecera (empresa | sucursal | moneda | desde | hasta):")
        ' The Cabecera table is projected the same way, with the columns its caption lists.
        Imprimir(ds.Tables("Cabecera").DefaultView.ToTable(False, "Campo1", "Campo2", "Campo9", "Campo8", "Campo11"))
    End Sub

End Module
