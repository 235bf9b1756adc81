Imports SentVentas

Partial Module Ejemplos

    ''' <summary>Records a credit sale of 2,5 m from roll 5 with two instalments and prints the sale, the instalments and the stock left.</summary>
    Public Sub VentasEscritura()
        Ejecutar("INSERT INTO SUCURSAL (CODSUCURSAL, NUMSUCURSAL, DESSUCURSAL, CODEMPRESA) VALUES (41, '001', 'Casa central', 4)")
        Ejecutar("INSERT INTO TIPOCOMPROBANTE (CODCOMPROBANTE, DESCOMPROBANTE, NCREDITO, CODEMPRESA) VALUES (41, 'Factura', 0, 4)")
        Ejecutar("INSERT INTO MONEDA (CODMONEDA, DESMONEDA, CODEMPRESA) VALUES (41, 'Guaraníes', 4)")
        Ejecutar("INSERT INTO CLIENTES (CODCLIENTE, CODEMPRESA, NOMBRE) VALUES (41, 4, 'Ana Benítez')")
        Ejecutar("INSERT INTO DETPC (IP, CODEMPRESA, CODSUCURSAL, CODCOMPROBANTE, ULTIMO) VALUES ('127.0.0.1', 4, 41, 41, 41)")
        Ejecutar("INSERT INTO PRODUCTOSUCURSAL (CODPRODUCTO, CODSUCURSAL, NROROLLO, CANTIDAD) VALUES (410, 41, 5, 20)")

        Dim lineas As New DataTable
        For Each c In {"Codproducto", "codigo", "Descripcion", "ancho", "precioventabruto", "precioventaneto", "precioventalista", "costopromedio",
                       "ultimocosto", "poriva", "pordesc", "porcencomi", "codmoneda", "estado", "marca", "NroRollo", "ORDENFABRICACION", "LINEAPEDIDO"}
            lineas.Columns.Add(c)
        Next
        lineas.Rows.Add("410", "B10", "Tela 10", "2,5", "40.000", "40.000", "40.000", "1.000", "1.000", "10", "0", "5", "41", "1", "1", "5", "OF-7", "NULL")
        Dim cuotas As New DataTable
        For Each c In {"importe", "cuota", "vencimiento"}
            cuotas.Columns.Add(c)
        Next
        cuotas.Rows.Add("50.000", "1", "01/09/2025")
        cuotas.Rows.Add("50.000", "2", "01/10/2025")
        Dim formas As New DataTable
        formas.Columns.Add("Linea", GetType(Integer))
        formas.PrimaryKey = {formas.Columns(0)}

        Dim cod = New Ventas().insertar(41, 1, 4, 41, 41, 41, "", #8/1/2025#, "1", "1", "0", "100000", "0", "0", "0", 1, 0, "1", lineas, cuotas,
                                        "1", "127.0.0.1", 1, "", "", 41, "0", "0", "0", 1, 1, "0", "001", "0", "001", "002", 1, "0",
                                        formas, New DataTable, New DataTable, New DataTable, "NULL", "0", "12345678", 1)
        Console.WriteLine("CODVENTA " & cod)
        Imprimir(LeerVentasEscritura("SELECT CODVENTA, NUMVENTA, FECHAVENTA, TOTALGRAVADA FROM VENTAS WHERE CODVENTA = " & cod))
        Imprimir(LeerVentasEscritura("SELECT CODNUMEROCUOTA, FECHAVCTO, IMPORTECUOTA FROM FACTURACOBRAR WHERE CODVENTA = " & cod & " ORDER BY CODNUMEROCUOTA"))
        Imprimir(LeerVentasEscritura("SELECT CODPRODUCTO, NROROLLO, CANTIDAD FROM PRODUCTOSUCURSAL WHERE CODPRODUCTO = 410"))
    End Sub

    Private Function LeerVentasEscritura(sql As String) As DataTable
        Dim ser As New BD.ABD
        Dim cn As SqlConnection = ser.Abrir()
        Try
            Dim dt As New DataTable
            dt.Load(New SqlCommand(sql, cn).ExecuteReader())
            Return dt
        Finally
            ser.Cerrar(cn)
        End Try
    End Function

End Module
