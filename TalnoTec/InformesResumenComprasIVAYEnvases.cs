/*
 * Builds three report DataSets from SQL Server queries: a purchase VAT summary, a container
 * balance per client and a line-by-line listing of container returns. Each method loads the report
 * layout from the XML at direccion, which must define the tables Detalle and Cabecera, then opens
 * sqlc through ser.Abrir. It copies each query row into Detalle and then adds one Cabecera row
 * with empDescripcion and the filter labels the caller passed. Filters arrive as SQL text pasted
 * into the WHERE clauses. Exceptions raised inside the try blocks are shown in a MessageBox and
 * the DataSet is still returned. The methods share the class members cmd, dr, row and sqlc, and
 * the envase methods also share ds, so calls must not overlap.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Windows.Forms;

namespace TalnoTec
{
   public partial class Informes
    {

        /// <summary>
        /// Resumen de Compras IVA
        /// </summary>
        public DataSet infResumenComprasIVA(string desdeSucursal, string hastaSucursal, 
            string desdeProveedor, string hastaProveedor, 
            string desdeFecha, string hastaFecha, string desdeMoneda,string hastaMoneda, long codMoneda,
            string MonedaInforme,string desMonedaInforme, decimal CotizacionMonedaInf, int decimalMonedaInf,
            string condiciones,string desdeComprobante,string hastaComprobante, byte compra)
        {
            // A local DataSet is used here instead of the shared ds, so each call returns a new
            // object. ReadXml and ser.Abrir run before the try block, so a failure in either one
            // reaches the caller instead of the MessageBox.
            DataSet ds4;
            ds4 = new DataSet();
            ds4.ReadXml(direccion);
            ser.Abrir(ref sqlc);

            // condiciones is pasted into the WHERE clause of all three branches after a space. It
            // must therefore be empty or begin with AND, and it may only use the aliases that
            // every branch defines: C, S, PR, TC, M and I.
            sql = "";
            // Branch one takes purchases with ESTADO = 5 joined to MAGICIVA, one row per tax line,
            // so a purchase with 5% and 10% lines appears twice with the header totals repeated.
            // Branch two takes non-import purchases with a NULL ESTADO, one row per detail line,
            // and derives VAT from cost. For example, COSTOBRUTO 110, CANTIDADCOMPRA 2,
            // COHEFICIENTE 1.1 and PORCENTAJEIVA 10 give 220 / 1.1 * 10 / 100 = 20 in IVA10.
            // Branch three, for imports, selects only header columns with DISTINCT, giving one row
            // per purchase with all of TOTALIVA in IVA10.
            sql = " /*COMPRAS DEL SISTEMA DE PROVEEDORES*/ "
                    + " SELECT  C.CODCOMPRA AS CODCOMPRA, RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, "
                    + " RTRIM(PR.NUMPROVEEDOR) AS NUMPROVEEDOR, LTRIM(RTRIM(PR.APELLIDO) + ' ' + RTRIM(PR.NOMBRE)) AS PROVEEDOR, "
                    + " CONVERT(VARCHAR(10), C.FECHACOMPRA, 103) AS FECHACOMPRA, "
                    + " CAST(C.FECHACOMPRA AS DATETIME) AS FECHAORDEN, "
                    + " M.CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, C.COTIZACION1 AS COTIZACION, "
                    + " RTRIM(TC.NUMTIPOCOMPRO) AS NUMCOMPROBANTE, RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTE, RTRIM(C.NUMCOMPRA) AS NUMERO, "
                    + " C.TOTALEXENTA, C.TOTALGRAVADA, "
                    + " ISNULL((CASE WHEN I.PORCENTAJEIVA = 5 THEN MI.IMPUESTO END), 0) AS IVA5, "
                    + " ISNULL((CASE WHEN I.PORCENTAJEIVA = 10 THEN MI.IMPUESTO END), 0) AS IVA10, "
                    + " C.TOTALIVA, TOTALCOMPRA AS TOTALFACTURA "
                + " FROM COMPRAS C INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL "
                    + " INNER JOIN PROVEEDOR PR ON C.CODPROVEEDOR = PR.CODPROVEEDOR "
                    + " INNER JOIN TIPOCOMPROBANTE TC ON C.CODCOMPROBANTE = TC.CODCOMPROBANTE "
                    + " INNER JOIN MONEDA M ON C.CODMONEDA = M.CODMONEDA "
                    + " INNER JOIN MAGICIVA MI ON C.CODCOMPRA = MI.CODCOMPRA "
                    + " INNER JOIN IVA I ON MI.CODIVA = I.CODIVA "
                + " WHERE C.ESTADO = 5 "
                +"  AND C.CODEMPRESA = " + empCodigo + " " + condiciones
                + " UNION ALL "
                + " /*COMPRAS DEL SISTEMA DE STOCK*/ "
                + " SELECT  C.CODCOMPRA AS CODCOMPRA, RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, "
                + " RTRIM(PR.NUMPROVEEDOR) AS NUMPROVEEDOR, LTRIM(RTRIM(PR.APELLIDO) + ' ' + RTRIM(PR.NOMBRE)) AS PROVEEDOR, "
                + " CONVERT(VARCHAR(10), C.FECHACOMPRA, 103) AS FECHACOMPRA, "
                + " CAST(C.FECHACOMPRA AS DATETIME) AS FECHAORDEN, "
                + " M.CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, C.COTIZACION1 AS COTIZACION, "
                + " RTRIM(TC.NUMTIPOCOMPRO) AS NUMCOMPROBANTE, RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTE, RTRIM(C.NUMCOMPRA) AS NUMERO, "
                + " C.TOTALEXENTA, C.TOTALGRAVADA, "
                + " ISNULL((CASE WHEN I.PORCENTAJEIVA = 5 THEN (CD.COSTOBRUTO * CD.CANTIDADCOMPRA / I.COHEFICIENTE * I.PORCENTAJEIVA / 100) END), 0) AS IVA5, "
                + " ISNULL((CASE WHEN I.PORCENTAJEIVA = 10 THEN (CD.COSTOBRUTO * CD.CANTIDADCOMPRA / I.COHEFICIENTE * I.PORCENTAJEIVA / 100) END), 0) AS IVA10, "
                    + " C.TOTALIVA, TOTALCOMPRA AS TOTALFACTURA "
                + " FROM COMPRAS C INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL "
                    + " INNER JOIN PROVEEDOR PR ON C.CODPROVEEDOR = PR.CODPROVEEDOR "
                    + " INNER JOIN TIPOCOMPROBANTE TC ON C.CODCOMPROBANTE = TC.CODCOMPROBANTE "
                    + " INNER JOIN MONEDA M ON C.CODMONEDA = M.CODMONEDA "
                    + " INNER JOIN COMPRASDETALLE CD ON C.CODCOMPRA = CD.CODCOMPRA "
                    + " INNER JOIN PRODUCTOS P ON CD.CODPRODUCTO = P.CODPRODUCTO "
                    + " INNER JOIN IVA I ON CD.IVA = I.PORCENTAJEIVA "
                + " WHERE C.ESTADO IS NULL "
                + " AND C.IMPORTACION = 0 "
                + " AND C.CODEMPRESA = " + empCodigo + " " + condiciones
                + " UNION ALL "
                + " /*COMPRAS DEL SISTEMA DE STOCK -  IMPORTACIONES */ "
                + " SELECT DISTINCT C.CODCOMPRA AS CODCOMPRA, RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, "
                + " RTRIM(PR.NUMPROVEEDOR) AS NUMPROVEEDOR, LTRIM(RTRIM(PR.APELLIDO) + ' ' + RTRIM(PR.NOMBRE)) AS PROVEEDOR, "
                + " CONVERT(VARCHAR(10), C.FECHACOMPRA, 103) AS FECHACOMPRA, "
                + " CAST(C.FECHACOMPRA AS DATETIME) AS FECHAORDEN, "
                + " M.CODMONEDA,RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, C.COTIZACION1 AS COTIZACION, "
                + " RTRIM(TC.NUMTIPOCOMPRO) AS NUMCOMPROBANTE, RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTE, RTRIM(C.NUMCOMPRA) AS NUMERO, "
                + " C.TOTALEXENTA, C.TOTALGRAVADA, "
                + " 0 AS IVA5, "
                + " C.TOTALIVA AS IVA10, "
                + " C.TOTALIVA, C.TOTALCOMPRA AS TOTALFACTURA "
                + " FROM COMPRAS C INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL "
                + " INNER JOIN PROVEEDOR PR ON C.CODPROVEEDOR = PR.CODPROVEEDOR "
                    + " INNER JOIN TIPOCOMPROBANTE TC ON C.CODCOMPROBANTE = TC.CODCOMPROBANTE "
                    + " INNER JOIN MONEDA M ON C.CODMONEDA = M.CODMONEDA "
                    + " INNER JOIN COMPRASDETALLE CD ON C.CODCOMPRA = CD.CODCOMPRA "
                    + " INNER JOIN IVA I ON CD.IVA = I.PORCENTAJEIVA "
                    + " INNER JOIN PRODUCTOS P ON CD.CODPRODUCTO = P.CODPRODUCTO "
                + " WHERE C.ESTADO IS NULL AND C.IMPORTACION = 1 "
                + " AND C.CODEMPRESA = " + empCodigo + " " + condiciones
                + " ORDER BY NUMCOMPROBANTE, NUMPROVEEDOR, FECHAORDEN, NUMERO ";
 
            try
            {
                // FECHACOMPRA comes back as dd/mm/yyyy text (style 103) for display. FECHAORDEN
                // keeps the datetime, so the final ORDER BY, which applies to the whole UNION,
                // sorts dates chronologically within each comprobante type and provider.
                cmd = new SqlCommand(sql, sqlc);
                dr = cmd.ExecuteReader();
                while (dr.Read())
                {
                    // Each result row becomes its own Detalle row, including the repeated rows of
                    // a purchase with several lines. Campo7 carries CODCOMPRA, the column that
                    // identifies which rows belong to the same purchase.
                    row = ds4.Tables["Detalle"].NewRow();
                    row["Campo1"] = dr["NUMSUCURSAL"];
                    row["Campo2"] = dr["DESSUCURSAL"];
                    row["Campo3"] = dr["NUMPROVEEDOR"];
                    row["Campo4"] = dr["PROVEEDOR"];
                    row["Campo7"] = dr["CODCOMPRA"];
                    row["Campo8"] = dr["NUMCOMPROBANTE"] + " - " + dr["DESCOMPROBANTE"];
                    row["Campo9"] = dr["NUMERO"];
                    row["Campo10"] = dr["FECHACOMPRA"];
                    // Amounts are copied as stored when the purchase currency equals codMoneda;
                    // otherwise they are converted in the else branch.
                    if (codMoneda == Convert.ToInt64(dr["CODMONEDA"]))
                    {
                        row["Numero1"] = dr["TOTALEXENTA"];
                        row["Numero2"] = dr["TOTALGRAVADA"];
                        row["Numero3"] = dr["IVA5"];
                        row["Numero4"] = dr["IVA10"];
                        row["Numero5"] = dr["TOTALIVA"];
                        row["Numero6"] = dr["TOTALFACTURA"];
                    }
                    else
                    {
                        // Conversion uses the purchase's own rate: amount * COTIZACION /
                        // CotizacionMonedaInf, rounded to decimalMonedaInf places (0 to 28) with
                        // Math.Round's default to-even rule. For example, TOTALFACTURA 700000,
                        // COTIZACION 1, CotizacionMonedaInf 7000 and 2 decimals give 100.00. A
                        // zero CotizacionMonedaInf throws DivideByZeroException, which is caught
                        // below, and Detalle keeps only the rows added before it.
                        row["Numero1"] = Math.Round((Convert.ToDecimal(dr["TOTALEXENTA"]) * Convert.ToDecimal(dr["COTIZACION"])) / CotizacionMonedaInf, decimalMonedaInf);
                        row["Numero2"] = Math.Round((Convert.ToDecimal(dr["TOTALGRAVADA"]) * Convert.ToDecimal(dr["COTIZACION"])) / CotizacionMonedaInf, decimalMonedaInf);
                        row["Numero3"] = Math.Round((Convert.ToDecimal(dr["IVA5"]) * Convert.ToDecimal(dr["COTIZACION"])) / CotizacionMonedaInf, decimalMonedaInf);
                        row["Numero4"] = Math.Round((Convert.ToDecimal(dr["IVA10"]) * Convert.ToDecimal(dr["COTIZACION"])) / CotizacionMonedaInf, decimalMonedaInf);
                        row["Numero5"] = Math.Round((Convert.ToDecimal(dr["TOTALIVA"]) * Convert.ToDecimal(dr["COTIZACION"])) / CotizacionMonedaInf, decimalMonedaInf);
                        row["Numero6"] = Math.Round((Convert.ToDecimal(dr["TOTALFACTURA"]) * Convert.ToDecimal(dr["COTIZACION"])) / CotizacionMonedaInf, decimalMonedaInf);
                    }
                    ds4.Tables["Detalle"].Rows.Add(row);
                }
                // The single Cabecera row is built only after the read loop finishes, so an error
                // partway through the loop leaves the DataSet without a header row.
                row = ds4.Tables["Cabecera"].NewRow();
                row["Campo1"] = empDescripcion;
                row["Campo2"] = desdeSucursal;
                row["Campo3"] = hastaSucursal;
                row["Campo4"] = desdeFecha;
                row["Campo5"] = hastaFecha;
                row["Campo6"] = desdeComprobante;
                row["Campo7"] = hastaComprobante;
                row["Campo8"] = desdeProveedor;
                row["Campo9"] = hastaProveedor;
                row["Campo10"] = desdeMoneda;
                row["Campo11"] = hastaMoneda;
                row["Campo12"] = desMonedaInforme;
                switch (compra)
                {
                    case 0:
                        row["Campo14"] = "TODOS";
                        break;
                    case 1:
                        row["Campo14"] = "CONTADO";
                        break;
                    case 2:
                        row["Campo14"] = "CRÉDITO";
                        break;
                }
                ds4.Tables["Cabecera"].Rows.Add(row);
            }
            catch (Exception ex)
            {
                // The exception is shown, not rethrown, so the caller receives ds4 whether or not
                // the read succeeded.
                MessageBox.Show(ex.ToString());
            }
            finally
            {
                // This runs on success and on failure: it closes dr if it is set, then hands sqlc
                // to ser.Cerrar.
                if (dr != null)
                    dr.Close();
                ser.Cerrar(ref sqlc);
            }
            return ds4;

        }

        /// <summary>
        /// Resumen Cliente Envase
        /// </summary>
        public DataSet infResumenClienteEnvase(string desdeCliente, string hastaCliente, 
            string desdeEnvase, string hastaEnvase,
            string desdeFecha, string hastaFecha,
            string condicionesVenta, string condicionesDevolucion)
        {

            // Clearing the shared ds removes rows left by an earlier report on this instance
            // before ReadXml reloads the layout.
            ds.Clear();
            sql="";
            // The sales branch sums VENTASENVASE quantities per client and envase, for sales with
            // ESTADO = 0 and CONTROLARSTOCK = 1, and tags them ORDEN 0. VENTASENVASE is matched to
            // VENTASDETALLE on sale, product and line number. condicionesVenta must be empty or
            // begin with AND, and it may use V, CL, VD, VE and E. MAX lets the name columns sit
            // beside a GROUP BY on the codes.
            sql = " SELECT MAX(RTRIM(CL.NUMCLIENTE)) AS NUMCLIENTE, "
                + " MAX(RTRIM(CL.APELLIDO) + ' ' + RTRIM(CL.NOMBRE)) AS CLIENTE, "
                + " MAX(RTRIM(E.NUMENVASE)) AS NUMENVASE, MAX(RTRIM(E.DESENVASE)) AS ENVASE, "
                + " SUM(VE.CANTIDAD) AS CANTIDAD, 0 AS ORDEN "
                + " FROM VENTAS V INNER JOIN CLIENTES CL ON CL.CODCLIENTE = V.CODCLIENTE "
                + " INNER JOIN VENTASDETALLE VD ON VD.CODVENTA = V.CODVENTA "
                + " INNER JOIN VENTASENVASE VE ON VE.CODVENTA = VD.CODVENTA "
                + " AND VE.CODPRODUCTO = VD.CODPRODUCTO "
                + " AND VE.LINEANUMERO = VD.LINEANUMERO "
                + " INNER JOIN ENVASE E ON E.CODENVASE = VE.CODENVASE "
                + " WHERE V.CODEMPRESA = " + empCodigo + " "
                + " AND V.ESTADO = 0 "
                + " AND VE.CONTROLARSTOCK = 1 " + condicionesVenta;
            // The returns branch sums DEVOLUCIONENVASEDETALLE per client and envase and tags the
            // rows ORDEN 1. condicionesDevolucion is appended directly after empCodigo with no
            // space, so if it is not empty it must begin with a space. It may use D, CL, DD and E.
            sql += " GROUP BY V.CODCLIENTE, VE.CODENVASE "
                + " UNION ALL "
                + " SELECT MAX(RTRIM(CL.NUMCLIENTE)) AS NUMCLIENTE, "
                + " MAX(RTRIM(CL.APELLIDO) + ' ' + RTRIM(CL.NOMBRE)) AS CLIENTE, "
                + " MAX(RTRIM(E.NUMENVASE)) AS NUMENVASE, MAX(RTRIM(E.DESENVASE)) AS ENVASE, "
                + " SUM(DD.CANTIDAD) AS CANTIDAD, 1 AS ORDEN "
                + " FROM DEVOLUCIONENVASE D INNER JOIN CLIENTES CL ON CL.CODCLIENTE = D.CODCLIENTE "
                + " INNER JOIN DEVOLUCIONENVASEDETALLE DD ON DD.CODDEVOLUCION = D.CODDEVOLUCION "
                + " INNER JOIN ENVASE E ON E.CODENVASE = DD.CODENVASE "
                + " WHERE D.CODEMPRESA = " + empCodigo + condicionesDevolucion;
            // Sorting by NUMCLIENTE, NUMENVASE and then ORDEN puts a client's sales total for an
            // envase just before its returns total. For example, 12 delivered and 5 returned of
            // one envase give two rows: the first with Numero1 12, the second with Numero2 5.
            sql += " GROUP BY D.CODCLIENTE, DD.CODENVASE " 
                + " ORDER BY NUMCLIENTE, NUMENVASE, ORDEN ";
            try
            {
                // ReadXml and ser.Abrir sit inside the outer try here, so their failures go to the
                // outer catch, which also calls ser.Cerrar.
                ds.ReadXml(direccion);
                ser.Abrir(ref sqlc);

                // cmd is the shared command object; only its connection and text are set here.
                cmd.Connection=sqlc;
                cmd.CommandText = sql;

                dr = cmd.ExecuteReader();

                try
                {
                    while (dr.Read())
                    {
                        row = ds.Tables["Detalle"].NewRow();
                        row["Campo1"] = dr["NUMCLIENTE"];
                        row["Campo2"] = dr["CLIENTE"];
                        row["Campo3"] = dr["NUMENVASE"];
                        row["Campo4"] = dr["ENVASE"];
                        // ORDEN chooses the target column: 0 puts CANTIDAD in Numero1 and 1 puts
                        // it in Numero2. The other column stays null, so each Detalle row holds
                        // only one of the two.
                        if (Convert.ToInt32(dr["ORDEN"]) == 0)
                            row["Numero1"] = dr["CANTIDAD"];
                        else
                        {
                            row["Numero2"] = dr["CANTIDAD"];
                        }
                        ds.Tables["Detalle"].Rows.Add(row);
                    }
                    // The header row is added only after every result row has been read.
                    row = ds.Tables["Cabecera"].NewRow();
                    row["Campo1"] = empDescripcion;
                    row["Campo2"] = desdeCliente;
                    row["Campo3"] = hastaCliente;
                    row["Campo4"] = desdeEnvase;
                    row["Campo5"] = hastaEnvase;
                    row["Campo6"] = desdeFecha;
                    row["Campo7"] = hastaFecha;
                    ds.Tables["Cabecera"].Rows.Add(row);
                }
                catch (SqlException ex)
                {
                    // Only SqlException is handled here. Any other exception in the loop still
                    // runs the inner finally, then reaches the outer catch, so ser.Cerrar can run
                    // twice for one failure.
                    MessageBox.Show(ex.ToString());
                }
                finally
                {
                    ser.Cerrar(ref sqlc);
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.ToString());
                ser.Cerrar(ref sqlc);
            }
            // The method returns the shared ds itself, so a later call to any method that clears
            // ds empties the object the caller holds.
            return ds;
        }

        /// <summary>
        /// Informe de Control de Carga y Devolución de Envase
        /// </summary>
        public DataSet infControlCargaDevolucionEnvase(string codigo_desde, string cod_descripcion_desde, string codigo_hasta, string cod_descripcion_hasta, string comprobante_desde, string comprobante_descripcion_desde, string comprobante_hasta, string comprobante_descripcion_hasta, string fecha_desde, string fecha_hasta, string condiciones, byte titulo)
        {
            // The method lists each return line rather than totals: one Detalle row per
            // DEVOLUCIONENVASEDETALLE row. condiciones must be empty or begin with AND, and it may
            // use D, DD, T, CL and E.
            ds.Clear();
            sql = "";
            // NUMTIPOCOMPROORDEN and NUMDEVOLUCIONORDEN are left-padded with zeros to 5 and 10
            // characters so that text order matches numeric order. For example, '25' becomes
            // '0000000025', which sorts after '0000000003'. A value longer than its width makes
            // the REPLICATE count negative, which yields NULL, so its sort key is NULL.
            sql = " SELECT CONVERT(VARCHAR(10),D.FECHADEVOLUCION,103) AS FECHADEVOLUCION, "
	                + " RTRIM(T.DESCOMPROBANTE) AS TIPOCOMPROBANTE, " 
	                + " RTRIM (D.NUMDEVOLUCION) AS NUMDEVOLUCION, "
	                + " RTRIM(RTRIM(CL.APELLIDO)+', '+RTRIM(CL.NOMBRE)) AS CLIENTE, " 
	                + " D.CODDEVOLUCION AS CODDEVOLUCION, "
	                + " REPLICATE('0',5-LEN(T.NUMTIPOCOMPRO))+LTRIM(RTRIM(T.NUMTIPOCOMPRO)) AS NUMTIPOCOMPROORDEN, "
	                + " REPLICATE('0',10-LEN(D.NUMDEVOLUCION))+LTRIM(RTRIM(D.NUMDEVOLUCION)) AS NUMDEVOLUCIONORDEN, "
	                + " RTRIM(E.NUMENVASE) AS NUMENVASE, "
	                + " RTRIM(E.DESENVASE) AS DESENVASE, "
	                + " DD.CANTIDAD AS CANTIDAD "
                + " FROM DEVOLUCIONENVASE D INNER JOIN DEVOLUCIONENVASEDETALLE DD ON D.CODDEVOLUCION = DD.CODDEVOLUCION " 
	                + " INNER JOIN TIPOCOMPROBANTE T ON D.CODCOMPROBANTE = T.CODCOMPROBANTE "
	                + " INNER JOIN CLIENTES CL ON D.CODCLIENTE = CL.CODCLIENTE " 
	                + " INNER JOIN ENVASE E ON DD.CODENVASE = E.CODENVASE "
                + " WHERE D.CODEMPRESA = " + empCodigo + " " + condiciones;
             // The final sort groups lines by comprobante type, then by return number, then by
             // envase.
             sql = sql + " ORDER BY  NUMTIPOCOMPROORDEN,NUMDEVOLUCIONORDEN, E.NUMENVASE ";
             try
             {
                 ds.ReadXml(direccion);
                 ser.Abrir(ref sqlc);

                 cmd.Connection = sqlc;
                 cmd.CommandText = sql;

                 dr = cmd.ExecuteReader();

                 try
                 {
                     while (dr.Read())
                     {
                         row = ds.Tables["Detalle"].NewRow();
                         // Campo1, Campo6 and Numero1 to Numero4 of Detalle are left empty; the
                         // quantity goes to Numero5.
                         row["Campo3"] = dr["TIPOCOMPROBANTE"];
                         row["Campo4"] = dr["NUMDEVOLUCION"];
                         row["Campo2"] = dr["FECHADEVOLUCION"];
                         row["Campo5"] = dr["CLIENTE"];
                         row["Campo7"] = dr["NUMENVASE"];
                         row["Campo8"] = dr["DESENVASE"];
                         row["Numero5"] = dr["CANTIDAD"];
                         ds.Tables["Detalle"].Rows.Add(row);
                     }
                     row = ds.Tables["Cabecera"].NewRow();
                     // titulo is stored as a number in Numero1. The header gets the description
                     // labels of each range, not the codes.
                     row["Numero1"] = titulo;
                     row["Campo1"] = empDescripcion;
                     row["Campo18"] = cod_descripcion_desde;
                     row["Campo19"] = cod_descripcion_hasta;
                     row["Campo24"] = comprobante_descripcion_desde;
                     row["Campo25"] = comprobante_descripcion_hasta;
                     row["Campo14"] = fecha_desde;
                     row["Campo15"] = fecha_hasta;
                     ds.Tables["Cabecera"].Rows.Add(row);
                 }
                 catch (SqlException ex)
                 {
                     // The SqlException is shown here and ser.Cerrar runs in the finally. Other
                     // exceptions pass to the outer catch after that finally.
                     MessageBox.Show(ex.ToString());
                 }
                 finally
                 {
                     ser.Cerrar(ref sqlc);
                 }
             }
             catch (Exception ex)
             {
                 // This catches layout, connection and non-SQL loop errors and closes the
                 // connection again.
                 MessageBox.Show(ex.ToString());
                 ser.Cerrar(ref sqlc);
             }
             // The shared ds is returned, as in infResumenClienteEnvase.
             return ds;
        }
   }
}
