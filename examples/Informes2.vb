Partial Module Ejemplos

    ''' <summary>Writes two sales of March 2024 and prints the ranking of the products sold most, in guaraníes.</summary>
    Public Sub Informes2()
        ' Catalog rows for company 3: a branch, the family, line, rubro and unit each product
        ' refers to, and two products coded P001 and P002.
        Ejecutar("INSERT INTO SUCURSAL (CODSUCURSAL, NUMSUCURSAL, DESSUCURSAL, CODEMPRESA) VALUES (31, '1', 'CASA CENTRAL', 3)
INSERT INTO FAMILIA (CODFAMILIA, NUMFAMILIA, DESFAMILIA) VALUES (31, '1', 'ROPA')
INSERT INTO LINEA (CODLINEA, NUMLINEA, DESLINEA) VALUES (31, '1', 'VERANO')
INSERT INTO RUBRO (CODRUBRO, NUMRUBRO, DESRUBRO) VALUES (31, '1', 'CONFECCION')
INSERT INTO UNIDADMEDIDA (CODMEDIDA, DESMEDIDA) VALUES (31, 'UNIDAD')
INSERT INTO PRODUCTOS (CODPRODUCTO, CODEMPRESA, CODIGOBARRA, DESPRODUCTO, CODFAMILIA, CODLINEA, CODRUBRO, CODMEDIDA)
 VALUES (31, 3, 'P001', 'CAMISA', 31, 31, 31, 31), (32, 3, 'P002', 'PANTALON', 31, 31, 31, 31)")
        ' Two sales of company 3 at the same moment, both with ESTADO 0 and COTIZACION1 1; @p1
        ' fills both FECHAVENTA and FECGRA.
        Ejecutar("INSERT INTO VENTAS (CODVENTA, CODEMPRESA, CODSUCURSAL, NUMVENTA, FECHAVENTA, FECGRA, ESTADO, COTIZACION1)
 VALUES (@p0, 3, 31, '001-0001', @p1, @p1, 0, 1), (@p2, 3, 31, '001-0002', @p1, @p1, 0, 1)", 31, New Date(2024, 3, 5, 9, 15, 0), 32)
        ' Product 31 sells 2 plus 3, so 5 units, net 500000 and gross 550000; product 32 sells 1
        ' unit, net 50000 and gross 52500.
        Ejecutar("INSERT INTO VENTASDETALLE (CODVENTA, LINEANUMERO, CODPRODUCTO, CANTIDADVENTA, PRECIOVENTABRUTO, PRECIOVENTANETO,
 CANTIDADMINIMA, CANTIDADENVASE) VALUES (31, 1, 31, 2, 110000, 100000, 0, 0), (31, 2, 32, 1, 52500, 50000, 0, 0),
 (32, 1, 31, 3, 110000, 100000, 0, 0)")

        ' empCodigo 3 matches the company of the rows written above.
        Dim informes As New TalnoTec.Informes With {.empCodigo = 3, .empDescripcion = "TALNOTEC SA"}
        ' The last argument is filter text starting with AND that keeps the sales inside the month
        ' written above.
        Dim ds As DataSet = informes.infRankingVentaCantidad("1", "1", "1", "1", "1", "1", "1", "1", "P001", "P002",
            "01/03/2024", "31/03/2024", 1, "GUARANIES", 0, 1D, 10, "DESC", "", "", "", "", "", "", "", "", "",
            " AND V.FECHAVENTA BETWEEN '01/03/2024' AND '31/03/2024'")
        Console.WriteLine("Detalle (producto | unidad | cantidad | neto | bruto | bolsa):")
        ' Only the listed columns are copied, in caption order, before printing.
        Imprimir(ds.Tables("Detalle").DefaultView.ToTable(False, "Campo1", "Campo2", "Numero1", "Numero2", "Numero3", "Numero4"))
        Console.WriteLine("Cabecera (empresa | moneda | título | cantidad total):")
        Imprimir(ds.Tables("Cabecera").DefaultView.ToTable(False, "Campo1", "campo17", "campo18", "Numero1"))
    End Sub

End Module
