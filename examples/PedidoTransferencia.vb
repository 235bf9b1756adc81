Partial Module Ejemplos

    ''' <summary>Records a stock adjustment by roll (number 150 is taken, so 151 is stored) and prints
    ''' its header, its lines and the stock of the roll.</summary>
    Public Sub PedidoTransferencia()
        Ejecutar("INSERT INTO SUCURSAL (CODSUCURSAL, NUMSUCURSAL, DESSUCURSAL, CODEMPRESA) VALUES (1, '01', 'Central', 1)")
        Ejecutar("INSERT INTO USUARIO (CODUSUARIO, DESUSUARIO, CODEMPRESA) VALUES (4, 'ANA', 1)")
        Ejecutar("INSERT INTO TIPOCOMPROBANTE (CODCOMPROBANTE, NUMTIPOCOMPRO, DESCOMPROBANTE, CODEMPRESA) VALUES (5, 'AJ', 'AJUSTE POR ROLLO', 1)")
        Ejecutar("INSERT INTO MONEDA (CODMONEDA, NUMMONEDA, DESMONEDA, CODEMPRESA) VALUES (1, 'GS', 'GUARANIES', 1)")
        Ejecutar("INSERT INTO CONCEPTO (CODCONCEPTO, NUMCONCEPTO, DESCONCEPTO) VALUES (3, 'TR', 'TRANSFERENCIA')")
        Ejecutar("INSERT INTO DETPC (IP, CODEMPRESA, CODSUCURSAL, CODCOMPROBANTE, ULTIMO) VALUES ('127.0.0.1', 1, 1, 5, 149)")
        Ejecutar("INSERT INTO PRODUCTOS (CODPRODUCTO, CODEMPRESA, CODIGOBARRA, DESPRODUCTO, CODMONEDA, CODIVA, CODLINEA) VALUES (10, 1, '7790010', 'JERSEY ALGODON', 1, 2, 6)")
        Ejecutar("INSERT INTO AJUSTE (CODAJUSTE, CODEMPRESA, CODCOMPROBANTE, NUMAJUSTE) VALUES (1, 1, 5, 150)")
        Ejecutar("INSERT INTO PRODUCTOSUCURSAL (CODPRODUCTO, CODSUCURSAL, NROROLLO, CANTIDAD) VALUES (10, 1, 7, 100)")

        Dim lineas As New DataTable
        For Each c In {"Codproducto", "codigo", "Descripcion", "Cantidad", "Costo", "costopromedio", "Nrorollo"}
            lineas.Columns.Add(c)
        Next
        lineas.Rows.Add(10, "7790010", "JERSEY ALGODON", "1.234,5", "9.500", "9.500", 7)

        Dim pt As New SentPedidotransferencia.PedidoTransferencia
        Dim codigo As Long = pt.Insertar(1, 1, 4, 1, 1, 5, "150", "15/03/2024", "1", "1", 3, 1, "11727750", lineas, "127.0.0.1")
        Console.WriteLine("CODAJUSTE " & codigo)
        Imprimir(pt.DsRecorrerDescripcion(codigo))
        Imprimir(pt.DsRecorrerDetalle(codigo))
        Console.WriteLine("stock " & pt.ProductoSucursal(10, 1))
    End Sub

End Module
