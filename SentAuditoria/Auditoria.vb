''' <summary>
''' Audit entries. Each is written through the caller's command, so it joins the caller's open
''' transaction, and the command's Parameters are left empty afterwards for the caller to reuse.
''' </summary>
Public Class Auditoria

    Private Sub Ejecutar(cmd As SqlCommand, sql As String, ParamArray valores() As Object)
        cmd.CommandText = sql
        cmd.Parameters.Clear()
        Try
            For i As Integer = 0 To valores.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, If(valores(i), DBNull.Value))
            Next
            cmd.ExecuteNonQuery()
        Finally
            cmd.Parameters.Clear()
        End Try
    End Sub

    ''' <summary>Records an add, change or delete of a row of a master table.</summary>
    Public Sub InsertarTabla(tabla As String, codigo As String, descripcion As String, alta As Byte, modifica As Byte, baja As Byte, codUsuario As Long, codEmpresa As Long, cmd As SqlCommand)
        Ejecutar(cmd, "INSERT INTO AUDITORIATABLA (TABLA, CODIGO, DESCRIPCION, ALTA, MODIFICA, BAJA, CODUSUARIO, CODEMPRESA, FECHA) " &
                 "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8)",
                 tabla, codigo, descripcion, alta, modifica, baja, codUsuario, codEmpresa, Now)
    End Sub

    ''' <summary>Records an add, change or delete of a voucher (sale, adjustment...).</summary>
    Public Sub InsertarMovimiento(formulario As String, sucursal As String, comprobante As String, numero As String, moneda As String,
                                  cotizacion1 As String, cotizacion2 As String, fechaDocumento As String, fechaSistema As String,
                                  detalle As String, importe As String, cantidadItems As String, alta As Byte, modifica As Byte, baja As Byte,
                                  codUsuario As Long, codEmpresa As Long, cmd As SqlCommand)
        Ejecutar(cmd, "INSERT INTO AUDITORIAMOVIMIENTO (FORMULARIO, SUCURSAL, COMPROBANTE, NUMERO, MONEDA, COTIZACION1, COTIZACION2, " &
                 "FECHADOCUMENTO, FECHASISTEMA, DETALLE, IMPORTE, CANTIDADITEMS, ALTA, MODIFICA, BAJA, CODUSUARIO, CODEMPRESA) " &
                 "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, @p14, @p15, @p16)",
                 formulario, sucursal, comprobante, numero, moneda, cotizacion1, cotizacion2, fechaDocumento, fechaSistema,
                 detalle, importe, cantidadItems, alta, modifica, baja, codUsuario, codEmpresa)
    End Sub

End Class
