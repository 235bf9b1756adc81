Partial Module Ejemplos

    ''' <summary>Writes two sales of March 2024 and prints the ranking of the products sold most, in guaraníes.</summary>
    Public Sub Informes2()
        Ejecutar("INSERT INTO SUCURSAL (CODSUCURSAL, NUMSUCURSAL, DESSUCURSAL, CODEMPRESA) VALUES (1, '1', 'CASA CENTRAL', 1)
INSERT INTO FAMILIA (CODFAMILIA, NUMFAMILIA, DESFAMILIA) VALUES (1, '1', 'ROPA')
INSERT INTO LINEA (CODLINEA, NUMLINEA, DESLINEA) VALUES (1, '1', 'VERANO')
INSERT INTO RUBRO (CODRUBRO, NUMRUBRO, DESRUBRO) VALUES (1, '1', 'CONFECCION')
INSERT INTO UNIDADMEDIDA (CODMEDIDA, DESMEDIDA) VALUES (1, 'UNIDAD')
INSERT INTO PRODUCTOS (CODPRODUCTO, CODEMPRESA, CODIGOBARRA, DESPRODUCTO, CODFAMILIA, CODLINEA, CODRUBRO, CODMEDIDA)
 VALUES (1, 1, 'P001', 'CAMISA', 1, 1, 1, 1), (2, 1, 'P002', 'PANTALON', 1, 1, 1, 1)")
        Ejecutar("INSERT INTO VENTAS (CODVENTA, CODEMPRESA, CODSUCURSAL, NUMVENTA, FECHAVENTA, FECGRA, ESTADO, COTIZACION1)
 VALUES (@p0, 1, 1, '001-0001', @p1, @p1, 0, 1), (@p2, 1, 1, '001-0002', @p1, @p1, 0, 1)", 1, New Date(2024, 3, 5, 9, 15, 0), 2)
        Ejecutar("INSERT INTO VENTASDETALLE (CODVENTA, LINEANUMERO, CODPRODUCTO, CANTIDADVENTA, PRECIOVENTABRUTO, PRECIOVENTANETO,
 CANTIDADMINIMA, CANTIDADENVASE) VALUES (1, 1, 1, 2, 110000, 100000, 0, 0), (1, 2, 2, 1, 52500, 50000, 0, 0),
 (2, 1, 1, 3, 110000, 100000, 0, 0)")

        Dim informes As New TalnoTec.Informes With {.empCodigo = 1, .empDescripcion = "TALNOTEC SA"}
        Dim ds As DataSet = informes.infRankingVentaCantidad("1", "1", "1", "1", "1", "1", "1", "1", "P001", "P002",
            "01/03/2024", "31/03/2024", 1, "GUARANIES", 0, 1D, 10, "DESC", "", "", "", "", "", "", "", "", "",
            " AND V.FECHAVENTA BETWEEN '01/03/2024' AND '31/03/2024'")
        Console.WriteLine("Detalle (producto | unidad | cantidad | neto | bruto | bolsa):")
        Imprimir(ds.Tables("Detalle").DefaultView.ToTable(False, "Campo1", "Campo2", "Numero1", "Numero2", "Numero3", "Numero4"))
        Console.WriteLine("Cabecera (empresa | moneda | título | cantidad total):")
        Imprimir(ds.Tables("Cabecera").DefaultView.ToTable(False, "Campo1", "campo17", "campo18", "Numero1"))
    End Sub

End Module
