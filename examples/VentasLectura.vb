Partial Module Ejemplos

    ''' <summary>Reads back a stored sale as the sales screen does: its lines (with the sale's branch and the
    ''' client's exemption), its instalments and its currency.</summary>
    Public Sub VentasLectura()
        Ejecutar("INSERT INTO CLIENTES (CODCLIENTE, CODEMPRESA, NUMCLIENTE, NOMBRE, CLIENTEEXENTO) VALUES (71, 1, 'C71', 'ROSA DIAZ', 0)")
        Ejecutar("INSERT INTO IVA (CODIVA, NUMIVA, DESIVA, PORCENTAJEIVA, COHEFICIENTE, CODEMPRESA) VALUES (71, '10', 'IVA 10', 10, 11, 1)")
        Ejecutar("INSERT INTO PRODUCTOS (CODPRODUCTO, CODEMPRESA, CODIGOBARRA, DESPRODUCTO, CODMONEDA, CODIVA) VALUES (710, 1, '7790710', 'REMERA ROJA', 1, 71), (711, 1, '7790711', 'PANTALON', 1, 71)")
        Ejecutar("INSERT INTO VENTAS (CODVENTA, CODEMPRESA, CODSUCURSAL, CODCLIENTE, CODMONEDA, NUMVENTA, FECHAVENTA, ESTADO) VALUES (7100, 1, 3, 71, 1, '0030010000001', '2024-03-15', 0)")
        Ejecutar("INSERT INTO VENTASDETALLE (CODVENTA, LINEANUMERO, CODPRODUCTO, CODMONEDA, CANTIDADVENTA, PRECIOVENTABRUTO, PRECIOVENTANETO, PRECIOVENTALISTA, COSTOPROMEDIO, COSTOULTIMO, IVA, [DESC], PORCENCOMI) VALUES " &
                 "(7100, 1, 710, 1, 2.5, 50000, 50000, 50000, 42000.75, 45000, 10, 0, 3), (7100, 2, 711, 1, 1, 90000, 85500, 90000, NULL, 90000, 10, 5, 2)")
        Ejecutar("INSERT INTO FACTURACOBRAR (CODVENTA, CODNUMEROCUOTA, IMPORTECUOTA, FECHAVCTO) VALUES (7100, 1, 110000, '2024-04-15'), (7100, 2, 110000, '2024-05-15')")

        Dim v As New SentVentas.Ventas
        Console.WriteLine("lineas (CODPRODUCTO, DESPRODUCTO, CANTIDAD, COSTOPROMEDIO, [DESC], CODSUCURSAL, CLIENTEEXENTO):")
        For Each f As DataRow In v.DsRecorrerDetalle(7100).Rows
            Console.WriteLine("  " & String.Join(" | ", f!CODPRODUCTO, f!DESPRODUCTO, f!CANTIDAD, f!COSTOPROMEDIO, f!DESC, f!CODSUCURSAL, f!CLIENTEEXENTO))
        Next
        Console.WriteLine("cuotas (CODVENTA, CUOTA, IMPORTE, VENCIMIENTO, FECGRA):")
        Imprimir(v.DsRecorrerCuotas(7100))
        Console.WriteLine("moneda " & v.DevuelveMoneda(7100))
    End Sub

End Module
