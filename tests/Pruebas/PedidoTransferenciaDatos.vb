' Shared setup of PedidoTransferenciaPruebas: the reference rows an adjustment by roll needs and the
' grid of lines the form hands to Insertar, Modificar and Eliminar.
Public Module PedidoTransferenciaDatos

    Public Const Ip As String = "127.0.0.1"

    ''' <summary>Company 1 with branches 1 (Central) and 2 (Depósito), user 4, voucher type 5, currency 1,
    ''' concept 3, DETPC numbering of type 5 for branch 1, products 10, 11 and 12. Written once per database.</summary>
    Public Sub Preparar(s As Servidor)
        If CInt(s.Valor("SELECT COUNT(*) FROM EMPRESA")) > 0 Then Return
        s.Ejecutar("INSERT INTO EMPRESA (CODEMPRESA, DIRECCION) VALUES (1, 'Mcal. López 100')")
        s.Ejecutar("INSERT INTO SUCURSAL (CODSUCURSAL, NUMSUCURSAL, DESSUCURSAL, CODEMPRESA) VALUES (1, '01', 'Central   ', 1), (2, '02', 'Depósito', 1)")
        s.Ejecutar("INSERT INTO USUARIO (CODUSUARIO, DESUSUARIO, CODEMPRESA) VALUES (4, 'ANA  ', 1)")
        s.Ejecutar("INSERT INTO TIPOCOMPROBANTE (CODCOMPROBANTE, NUMTIPOCOMPRO, DESCOMPROBANTE, CODEMPRESA) VALUES (5, 'AJ', 'AJUSTE POR ROLLO', 1)")
        s.Ejecutar("INSERT INTO MONEDA (CODMONEDA, NUMMONEDA, DESMONEDA, CODEMPRESA) VALUES (1, 'GS', 'GUARANIES', 1)")
        s.Ejecutar("INSERT INTO CONCEPTO (CODCONCEPTO, NUMCONCEPTO, DESCONCEPTO) VALUES (3, 'TR', 'TRANSFERENCIA')")
        s.Ejecutar("INSERT INTO DETPC (IP, CODEMPRESA, CODSUCURSAL, CODCOMPROBANTE, ULTIMO) VALUES (@p0, 1, 1, 5, 0)", Ip)
        s.Ejecutar("INSERT INTO PRODUCTOS (CODPRODUCTO, CODEMPRESA, CODIGOBARRA, DESPRODUCTO, CODMONEDA, CODIVA, CODLINEA, COSTOANTERIOR, ULTIMOCOSTO, COSTOPP) VALUES " &
                   "(10, 1, '7790010', 'JERSEY ALGODON', 1, 2, 6, 9000, 9500, 9250.5), (11, 1, '7790011', 'RIB NEGRO', 1, 2, 6, NULL, 12000, NULL), " &
                   "(12, 1, '7790012', 'FRISA GRIS', 1, 2, 7, 15000, 15000, 15000)")
    End Sub

    ''' <summary>The form's grid: one line per (product, roll, quantity, cost) with quantities and costs
    ''' as the user types them (es-PY text).</summary>
    Public Function Lineas(ParamArray filas()() As Object) As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("Codproducto", GetType(Long))
        dt.Columns.Add("codigo", GetType(String))
        dt.Columns.Add("Descripcion", GetType(String))
        dt.Columns.Add("Cantidad", GetType(String))
        dt.Columns.Add("Costo", GetType(String))
        dt.Columns.Add("costopromedio", GetType(String))
        dt.Columns.Add("Nrorollo", GetType(Long))
        For Each f In filas
            dt.Rows.Add(f(0), "77900" & f(0), "PRODUCTO " & f(0), f(2), f(3), f(3), f(1))
        Next
        Return dt
    End Function

    ''' <summary>Stock of a product's roll in a branch (0 when the row is missing).</summary>
    Public Function Stock(s As Servidor, producto As Long, rollo As Long, sucursal As Long) As Decimal
        Dim v = s.Valor("SELECT CANTIDAD FROM PRODUCTOSUCURSAL WHERE CODPRODUCTO = @p0 AND NROROLLO = @p1 AND CODSUCURSAL = @p2", producto, rollo, sucursal)
        Return If(v Is Nothing, 0D, CDec(v))
    End Function

End Module
