''' <summary>
''' Sample data of OrdenfabricacionPruebas: reference rows (company 1, branches 1 and 2, voucher type 5,
''' currency 1, concept 3, user 7, products 101 and 102 with stock 20 and 8 in branch 1, 103 without, size curve 1) and
''' adjustment 10 (type 1, "en más": product 101 x 5 and 102 x 2,5), and the grids the front end passes.
''' </summary>
Friend NotInheritable Class OrdenfabricacionDatos

    ''' <summary>
    ''' Cargar first empties every listed table, then inserts the fixture rows. Because the test
    ''' class constructor calls it, rows written by an earlier test never leak into the next one.
    ''' </summary>
    Shared Sub Cargar(s As Servidor)
        For Each t In {"ORDENFABRICACION", "ORDENFABRICACIONDETALLE", "CURVA_TALLE", "AJUSTE", "AJUSTEDETALLE",
                       "PRODUCTOSUCURSAL", "PRODUCTOS", "SUCURSAL", "TIPOCOMPROBANTE", "MONEDA", "CONCEPTO", "USUARIO",
                       "EMPRESA", "AUDITORIAMOVIMIENTO"}
            s.Ejecutar("DELETE FROM " & t)
        Next
        s.Ejecutar("INSERT INTO EMPRESA (CODEMPRESA, DIRECCION) VALUES (1, 'Asunción')")
        ' Several descriptions carry trailing spaces ('CASA CENTRAL  ', 'AJ ', 'INVENTARIO ', 'ANA
        ' ', 'REMERA AZUL  '). The reads in the tests expect them trimmed, while the audit row
        ' keeps some trailing spaces.
        s.Ejecutar("INSERT INTO SUCURSAL (CODSUCURSAL, NUMSUCURSAL, DESSUCURSAL, CODSUCURSALPERTENECE, CODEMPRESA) VALUES (1, '001', 'CASA CENTRAL  ', 1, 1)")
        s.Ejecutar("INSERT INTO SUCURSAL (CODSUCURSAL, NUMSUCURSAL, DESSUCURSAL, CODSUCURSALPERTENECE, CODEMPRESA) VALUES (2, '002', 'DEPOSITO', 1, 1)")
        s.Ejecutar("INSERT INTO TIPOCOMPROBANTE (CODCOMPROBANTE, NUMTIPOCOMPRO, DESCOMPROBANTE, NCREDITO, CODEMPRESA) VALUES (5, 'AJ ', 'AJUSTE DE STOCK', 0, 1)")
        s.Ejecutar("INSERT INTO MONEDA (CODMONEDA, NUMMONEDA, DESMONEDA, CODEMPRESA) VALUES (1, 'GS', 'GUARANIES', 1)")
        s.Ejecutar("INSERT INTO CONCEPTO (CODCONCEPTO, NUMCONCEPTO, DESCONCEPTO) VALUES (3, 'C3', 'INVENTARIO ')")
        s.Ejecutar("INSERT INTO USUARIO (CODUSUARIO, DESUSUARIO, CODEMPRESA) VALUES (7, 'ANA ', 1)")
        s.Ejecutar("INSERT INTO PRODUCTOS (CODPRODUCTO, CODEMPRESA, CODIGOBARRA, DESPRODUCTO, CODLINEA, CODMONEDA, CODIVA, COSTOANTERIOR, ULTIMOCOSTO, COSTOPP) " &
                   "VALUES (101, 1, '7840001 ', 'REMERA AZUL  ', 4, 1, 10, 1000, 1200, 1100)")
        ' Product 102 has NULL COSTOANTERIOR and COSTOPP. ProductoDatos returns the first as
        ' DBNull and the second as 0.
        s.Ejecutar("INSERT INTO PRODUCTOS (CODPRODUCTO, CODEMPRESA, CODIGOBARRA, DESPRODUCTO, CODLINEA, CODMONEDA, CODIVA, COSTOANTERIOR, ULTIMOCOSTO, COSTOPP) " &
                   "VALUES (102, 1, '7840002', 'PANTALON', 5, 1, 10, NULL, 800, NULL)")
        ' Product 103 gets no PRODUCTOSUCURSAL row, so Modificar must create its stock row when
        ' the product is added.
        s.Ejecutar("INSERT INTO PRODUCTOS (CODPRODUCTO, CODEMPRESA, CODIGOBARRA, DESPRODUCTO, CODLINEA, CODMONEDA, CODIVA) VALUES (103, 1, '7840003', 'MEDIA', 5, 1, 10)")
        s.Ejecutar("INSERT INTO PRODUCTOSUCURSAL (CODPRODUCTO, CODSUCURSAL, CANTIDAD, STOCKINICIAL, FECGRA) VALUES (101, 1, 20, 0, GETDATE())")
        s.Ejecutar("INSERT INTO PRODUCTOSUCURSAL (CODPRODUCTO, CODSUCURSAL, CANTIDAD, STOCKINICIAL, FECGRA) VALUES (102, 1, 8, 0, GETDATE())")
        ' Only T1 to T3 are labelled ('L ' keeps its space). T4 is empty and T5 is NULL, so order
        ' lines are written only for sizes S, M and L.
        s.Ejecutar("INSERT INTO CURVA_TALLE (CODCURVATALLE, NUMCURVATALLE, DESCRIPCION, T1, T2, T3, T4, T5, CODUSUARIO, CODEMPRESA, FECGRA) " &
                   "VALUES (1, 'C01', 'ADULTO  ', 'S', 'M', 'L ', '', NULL, 7, 1, GETDATE())")
        ' The date is given as day-first text and is read back as 15 March 2024. TOTALCOSTOAJUSTE
        ' 7500 equals 5 × 1100 + 2.5 × 800.
        s.Ejecutar("INSERT INTO AJUSTE (CODAJUSTE, CODMONEDA, CODUSUARIO, CODEMPRESA, CODSUCURSAL, CODCOMPROBANTE, NUMAJUSTE, FECHAAJUSTE, CODCONCEPTO, TIPOAJUSTE, COTIZACION1, COTIZACION2, TOTALCOSTOAJUSTE, FECGRA) " &
                   "VALUES (10, 1, 7, 1, 1, 5, 150, '15/03/2024', 3, 1, 1, 1, 7500, GETDATE())")
        s.Ejecutar("INSERT INTO AJUSTEDETALLE (CODAJUSTE, CODPRODUCTO, CANTIDADAJUSTE, COSTOPROMEDIO, COSTOULTIMO, LINEANUMERO) VALUES (10, 102, 2.5, NULL, 800, 1)")
        s.Ejecutar("INSERT INTO AJUSTEDETALLE (CODAJUSTE, CODPRODUCTO, CANTIDADAJUSTE, COSTOPROMEDIO, COSTOULTIMO, LINEANUMERO) VALUES (10, 101, 5, 1100, 1200, 0)")
    End Sub

    ''' <summary>The order grid: one row per colour, (COLOR, TAGTELA, TALLE1..TALLE15 values, Nothing = empty cell).</summary>
    Shared Function Colores(ParamArray filas()() As Object) As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("COLOR", GetType(String))
        dt.Columns.Add("TAGTELA", GetType(String))
        ' The fifteen size columns are all text, so a test can pass values such as "12 u".
        For n As Integer = 1 To 15
            dt.Columns.Add("TALLE" & n, GetType(String))
        Next
        For Each f In filas
            Dim r = dt.NewRow()
            ' Cells are filled by position from COLOR onwards. Columns past the end of the array
            ' keep the new row's DBNull.
            For c As Integer = 0 To f.Length - 1
                ' Nothing becomes DBNull, which stands for an empty grid cell.
                r(c) = If(f(c), DBNull.Value)
            Next
            dt.Rows.Add(r)
        Next
        Return dt
    End Function

    ''' <summary>The adjustment grid: rows (Codproducto, codigo, Descripcion, Cantidad, Costo, costopromedio) as the form shows them (es text).</summary>
    Shared Function Lineas(ParamArray filas()() As Object) As DataTable
        Dim dt As New DataTable
        For Each c In {"Codproducto", "codigo", "Descripcion", "Cantidad", "Costo", "costopromedio"}
            ' Codproducto is Object so a test can pass unreadable text such as "REMERA".
            ' Quantities and costs stay text in es format, for example "1.200,5".
            dt.Columns.Add(c, If(c = "Codproducto", GetType(Object), GetType(String)))
        Next
        For Each f In filas
            dt.Rows.Add(f)
        Next
        Return dt
    End Function

    ''' <summary>Insertar as the order form calls it: sizes 1..3 requested 10 each, metres as (Actual1, Utilizado1, Actual2...).</summary>
    Shared Function Insertar(o As SentOrdenfabricacion.Ordenfabricacion, detalles As DataTable, curva As DataTable, cantidad As Decimal, ParamArray metros() As Decimal) As Long
        ' This holds 30 values, two per size; entries a test leaves out stay 0.
        Dim m(29) As Decimal
        metros.CopyTo(m, 0)
        ' The order is for curve 1, with sizes 1 to 3 requested as "10" and the rest given as ""
        ' or "0", which are stored as 0. "1.35" becomes CONSUMOPROMEDIO1. Each size gets an
        ' (actual, used, 0) metre triple.
        Return o.Insertar("15/03/2024", 2, 4, "POLO", cantidad, "urgente", 1, "OF-0001", "1", "10", "10", "10", "", "0", "", "", "", "", "", "", "", "", "", "",
                          detalles, Nothing, curva, "1.35",
                          m(0), m(1), 0, m(2), m(3), 0, m(4), m(5), 0, m(6), m(7), 0, m(8), m(9), 0, m(10), m(11), 0, m(12), m(13), 0,
                          m(14), m(15), 0, m(16), m(17), 0, m(18), m(19), 0, m(20), m(21), 0, m(22), m(23), 0, m(24), m(25), 0,
                          m(26), m(27), 0, m(28), m(29), 0)
    End Function

End Class
