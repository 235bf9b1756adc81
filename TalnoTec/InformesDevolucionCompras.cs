/*
 * Two purchase-return reports follow one path. Each clears the shared DataSet ds, builds a SELECT
 * over DEVOLUCIONCOMPRA joined to its detail lines and lookup tables, and loads the report layout
 * from the XML at direccion. It then runs the query on the connection that ser.Abrir places in
 * sqlc, copies each reader row into a new Detalle row, and finally adds one Cabecera row holding
 * the filter labels. Both methods use fields of Informes that every report shares (ds, sql, cmd,
 * dr, row, sqlc), so calls must not overlap. When a row's currency differs from codMoneda, its
 * amounts are scaled by the row's own rate and divided by the report rate cotizacion.
 */
using System;
using Microsoft.VisualBasic;
using System.Data;
using System.Data.SqlClient;

using BD;

namespace TalnoTec
{
	public partial class Informes
	{
		/// <summary>
		/// Builds the load-control listing of purchase returns, with one Detalle row per returned
		/// product line. condiciones is raw SQL placed right after the company filter inside WHERE.
		/// It must be empty or start with a connector such as AND, and it may use the aliases D, T,
		/// S, M, PR, Z, DD, P and C. Header values of a return, such as totals, discount and rate,
		/// repeat on every one of its detail lines because the join produces one row per line.
		/// </summary>
		public DataSet infControlCargaDevolucionCompras(long codMoneda, string moneda_informe, string cotizacion, 
            int candecimales, string sucursal_Desde, string sucursal_Descripcion_Desde, 
            string sucursal_Hasta, string sucursal_Descripcion_Hasta, string Proveedor_desde, 
            string Prov_descripcion_desde, string Proveedor_hasta, string Prov_descripcion_hasta, 
            string comprobanteDesde, string comprobanteDescripcionDesde, string comprobanteHasta,
            string comprobanteDescripcionHasta, string numeroDesde, string numeroHasta,
            string zona_desde, string zona_descripcion_desde, string zona_hasta, 
            string zona_descripcion_hasta, string monedaDesde, string monedaDescripciondesde, 
            string monedaHasta, string monedaDescripcionHasta, string fechaDesde, string fechaHasta,
            string condiciones, byte titulo)
		{
			// Removes the previous report's rows from the shared DataSet before the layout is read
			// again.
			ds.Clear();
            sql = "";
            // FECHAINGRESO and FECHADEVOLUCION come back as dd/mm/yyyy text (CONVERT style 103).
            // ORDER BY uses the qualified D.FECHADEVOLUCION, so rows sort by the real date rather
            // than the text. Zone is a LEFT join, so a supplier without a zone still appears with
            // a NULL ZONA. TOTALFACTURA is exempt + taxed + VAT − discount, e.g. 100 + 200 + 20 −
            // 10 = 310.
            sql = " SELECT D.CODDEVOLUCION AS CODDEVOLUCION, RTRIM (D.NUMDEVOLUCION) AS NUMERO, RTRIM(T.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, " + 
            " D.PORCENTAJEDESCUENTO AS DESCUENTO, D.COTIZACION1 AS COTIZACION, " + 
            " CONVERT(VARCHAR(10), D.FECGRA, 103) AS FECHAINGRESO, " + 
            " CONVERT(VARCHAR(10),D.FECHADEVOLUCION,103) AS FECHADEVOLUCION, " + 
            " D.TOTALEXENTA AS TOTALEXENTA, D.TOTALGRAVADA AS TOTALGRAVADA, " + 
            " D.TOTALIVA AS TOTALIVA, D.TOTALDESCUENTO AS MONTODESCUENTO, " + 
            " (D.TOTALEXENTA + D.TOTALGRAVADA + D.TOTALIVA - D.TOTALDESCUENTO) AS TOTALFACTURA, " + 
            " DD.CANTIDADDEVUELTA AS CANTIDAD, " + 
            " DD.COSTOBRUTO AS COSTOBRUTO, DD.COSTONETO AS COSTONETO, " +
            " DD.CANTIDADDEVUELTA * DD.COSTONETO AS TOTALNETO, " + 
            " DD.CANTIDADDEVUELTA * DD.COSTOBRUTO AS TOTALBRUTO, " + 
            " M.CODMONEDA, RTRIM(M.DESMONEDA) AS MONEDA, P.CODPRODUCTO AS CODPRODUCTO, " + 
            " RTRIM(T.DESCOMPROBANTE) AS TIPOCOMPROBANTE, " + 
            " RTRIM(P.CODIGOBARRA) AS CODIGO, RTRIM(P.DESPRODUCTO) AS DESCRIPCION, P.CODLINEA AS CODLINEA, " + 
            " RTRIM(Z.DESZONA) AS ZONA, RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS SUCURSAL, " + 
            " RTRIM(PR.APELLIDO) + ' ' + RTRIM(PR.NOMBRE) AS PROVEEDOR, " +
            " RTRIM(PR.NUMPROVEEDOR) AS NUMPROVEEDOR " +
            " FROM DEVOLUCIONCOMPRA D INNER JOIN TIPOCOMPROBANTE T ON D.CODCOMPROBANTE = T.CODCOMPROBANTE " + 
            " INNER JOIN SUCURSAL S ON D.CODSUCURSAL = S.CODSUCURSAL " + 
            " INNER JOIN MONEDA M ON D.CODMONEDA = M.CODMONEDA " + 
            " INNER JOIN PROVEEDOR PR ON D.CODPROVEEDOR = PR.CODPROVEEDOR " + 
            " LEFT OUTER JOIN ZONA Z ON PR.CODZONA = Z.CODZONA " + 
            " INNER JOIN DEVOLUCIONCOMPRADETALLE DD ON D.CODDEVOLUCION = DD.CODDEVOLUCION " + 
            " INNER JOIN PRODUCTOS P ON DD.CODPRODUCTO = P.CODPRODUCTO " + 
            " LEFT OUTER JOIN COMPRAS C ON D.CODCOMPRA = C.CODCOMPRA " + 
            " WHERE D.CODEMPRESA =  " + empCodigo + "  " + condiciones + " " +
            " ORDER BY NUMSUCURSAL, D.FECHADEVOLUCION, NUMTIPOCOMPRO, CODDEVOLUCION, LINEANUMERO ";
            // Errors in reading the layout, opening the connection or running the query land in
            // the outer catch, as does any non-SQL error raised inside the inner block.
            try {
                // After this call ds must hold Detalle and Cabecera tables with the Campo and
                // Numero columns written below; otherwise the indexers below throw.
                ds.ReadXml(direccion);
                // ser.Abrir fills sqlc by reference, and that connection is then handed to the
                // shared cmd.
                ser.Abrir(ref sqlc);
                cmd.Connection = sqlc;
                cmd.CommandText = sql;
                dr = cmd.ExecuteReader();
                // The inner try catches only SqlException; its finally calls ser.Cerrar whether
                // reading ends normally or not.
                try {
                    while (dr.Read()) {
                        row = ds.Tables["Detalle"].NewRow();
                        row["Campo1"] = dr["NUMSUCURSAL"];
                        row["Campo2"] = dr["FECHADEVOLUCION"];
                        row["Campo3"] = dr["NUMTIPOCOMPRO"];
                        row["Campo15"] = dr["SUCURSAL"];
                        row["Campo17"] = dr["TIPOCOMPROBANTE"];
                        row["Campo4"] = dr["NUMERO"];
                        row["Numero15"] = dr["CODDEVOLUCION"];
                        row["Campo5"] = dr["PROVEEDOR"];
                        row["Campo7"] = dr["MONEDA"];
                        row["Campo8"] = dr["CODIGO"];
                        row["Campo9"] = dr["DESCRIPCION"];
                        row["Campo10"] = dr["NUMTIPOCOMPRO"];
                        row["Campo12"] = dr["ZONA"];
                        row["Campo14"] = dr["NUMPROVEEDOR"];
                        row["Numero1"] = dr["COTIZACION"];
                        row["Numero2"] = dr["CANTIDAD"];
                        row["Numero3"] = dr["COSTOBRUTO"];
                        row["Numero4"] = dr["COSTONETO"];
                        // Numero13 is returned quantity × gross cost, rounded to candecimales and
                        // left in the return's own currency, e.g. 3 × 12.346 = 37.038 becomes
                        // 37.04 with 2 decimals.
                        row["Numero13"] = Math.Round(Convert.ToDecimal(dr["TOTALBRUTO"]), candecimales);
                        row["Numero6"] = dr["TOTALEXENTA"];
                        row["Numero7"] = dr["TOTALGRAVADA"];
                        row["Numero8"] = dr["TOTALIVA"];
                        row["Numero10"] = dr["TOTALFACTURA"];
                        row["Numero11"] = dr["DESCUENTO"];
                        row["Campo13"] = "NORMAL";
                        // If the return was made in the report currency codMoneda, the invoice
                        // total and the net line total are copied unchanged; otherwise both are
                        // converted through the row's rate.
                        if (codMoneda == Convert.ToInt64(dr["CODMONEDA"])) {
                            row["Numero12"] = dr["TOTALFACTURA"];
                            row["Numero5"] = dr["TOTALNETO"];
                        }else {
                            // The conversion is amount × the return's COTIZACION ÷ cotizacion, in
                            // double and unrounded. Total 100 at rate 7000 with cotizacion "7500"
                            // gives 700000 / 7500 = 93.33…. A cotizacion of "0" yields infinity,
                            // not an exception. Text that does not parse throws FormatException,
                            // which the outer catch reports.
                            row["Numero12"] = Convert.ToDouble(Convert.ToDecimal(dr["TOTALFACTURA"]) * Convert.ToDecimal(dr["COTIZACION"])) / Convert.ToDouble(cotizacion);
                            row["Numero5"] = Convert.ToDouble(Convert.ToDecimal(dr["TOTALNETO"]) * Convert.ToDecimal(dr["COTIZACION"])) / Convert.ToDouble(cotizacion);
                        }
                        ds.Tables["Detalle"].Rows.Add(row);
                    }
                    // The header row is reached only when the loop ends without an exception. It
                    // carries the range descriptions, the report currency name and the rate text
                    // as received.
                    row = ds.Tables["Cabecera"].NewRow();
                    row["Numero1"] = titulo;
                    row["Campo1"] = empDescripcion;
                    row["Campo16"] = sucursal_Descripcion_Desde;
                    row["Campo17"] = sucursal_Descripcion_Hasta;
                    row["Campo18"] = Prov_descripcion_desde;
                    row["Campo19"] = Prov_descripcion_hasta;
                    row["Campo22"] = comprobanteDescripcionDesde;
                    row["Campo23"] = comprobanteDescripcionHasta;
                    row["Campo24"] = numeroDesde;
                    row["Campo25"] = numeroHasta;
                    row["Campo26"] = zona_descripcion_desde;
                    row["Campo27"] = zona_descripcion_hasta;
                    row["Campo31"] = monedaDesde;
                    row["Campo32"] = monedaHasta;
                    row["Campo14"] = fechaDesde;
                    row["campo15"] = fechaHasta;
                    row["Campo2"] = moneda_informe;
                    row["Numero2"] = cotizacion;
                    ds.Tables["Cabecera"].Rows.Add(row);
                } catch (SqlException f) {
                    // Shows the full exception text, then the finally runs and the partly filled
                    // ds is returned.
                    Interaction.MsgBox(f.ToString(), MsgBoxStyle.OkOnly);
                } finally {
                    ser.Cerrar(ref sqlc);
                }
            } catch (Exception f) {
                // Reports failures from the layout, the connection, the query or any non-SQL error
                // from the loop, then releases the connection through ser.Cerrar.
                Interaction.MsgBox(f.ToString(), MsgBoxStyle.OkOnly);
                ser.Cerrar(ref sqlc);
            }
            return ds;
		}
		
		/// <summary>
		/// Builds the movement report of returned products, with one Detalle row per return line
		/// sorted by branch, product barcode and currency. condiciones follows the company filter
		/// inside WHERE and must be empty or start with AND, using the aliases D, PR, M, T, S, DD
		/// and P. A single try handles every error, and its finally releases the connection in all
		/// cases.
		/// </summary>
		public DataSet InfMovimientoDevolucionCompra(long codMoneda, string moneda_informe, string cotizacion,
            int canDecimales, string sucursal_desde, string suc_descripcion_desde,
            string sucursal_hasta, string suc_descripcion_hasta, string proveedor_desde, 
            string cli_descripcion_desde, string proveedor_hasta, string cli_descripcion_hasta,
            string producto_desde, string producto_descripcion_desde, string producto_hasta,
            string producto_descripcion_hasta, string fecha_desde, string fecha_hasta,
            string condiciones, byte titulo)
        {
			ds.Clear();
            sql = "";
            // Each *INFORME column is the same amount multiplied by the return's rate COTIZACION1.
            // MONTODESCUENTO is gross cost × quantity × DESC ÷ 100, e.g. 50 × 4 × 10 / 100 = 20.
            sql = " SELECT RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS SUCURSAL, " + 
            " CONVERT(VARCHAR(10),D.FECHADEVOLUCION,103) AS FECHADEVOLUCION, " + 
            " RTRIM(T.DESCOMPROBANTE) AS TIPOCOMPROBANTE, RTRIM (D.NUMDEVOLUCION) AS NROCOMPROBANTE, " + 
            " RTRIM(RTRIM(PR.APELLIDO)+' '+RTRIM(PR.NOMBRE))AS PROVEEDOR, " + 
            " D.COTIZACION1 AS COTIZACION, RTRIM(P.CODIGOBARRA) AS CODIGO, RTRIM(P.DESPRODUCTO) AS DESCRIPCION, " + 
            " DD.CANTIDADDEVUELTA AS CANTIDAD, DD.COSTOBRUTO AS PRECIOBRUTO, " + 
            " DD.COSTONETO AS PRECIONETO, (DD.CANTIDADDEVUELTA * DD.COSTONETO) AS TOTALNETO, " + 
            " DD.COSTOBRUTO AS PRECIOBRUTO, (DD.CANTIDADDEVUELTA * DD.COSTOBRUTO) AS TOTALBRUTO, " + 
            " (DD.CANTIDADDEVUELTA * DD.COSTONETO * D.COTIZACION1) AS TOTALNETOINFORME, " + 
            " (DD.CANTIDADDEVUELTA * DD.COSTOBRUTO * D.COTIZACION1) AS TOTALBRUTOINFORME, " + 
            " ((DD.COSTOBRUTO * DD.CANTIDADDEVUELTA * DD.[DESC]) / 100) AS MONTODESCUENTO, " + 
            " ((DD.COSTOBRUTO * DD.CANTIDADDEVUELTA * DD.[DESC] * D.COTIZACION1) / 100) AS MONTODESCUENTOINFORME, " + 
            " RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS MONEDA, M.CODMONEDA AS CODMONEDA " + 
            " FROM DEVOLUCIONCOMPRA D " + 
            " INNER JOIN PROVEEDOR PR ON D.CODPROVEEDOR = PR.CODPROVEEDOR " + 
            " INNER JOIN MONEDA M ON D.CODMONEDA = M.CODMONEDA " + 
            " INNER JOIN TIPOCOMPROBANTE T ON D.CODCOMPROBANTE = T.CODCOMPROBANTE " + 
            " INNER JOIN SUCURSAL S ON D.CODSUCURSAL = S.CODSUCURSAL " + 
            " INNER JOIN DEVOLUCIONCOMPRADETALLE DD ON D.CODDEVOLUCION = DD.CODDEVOLUCION " + 
            " INNER JOIN PRODUCTOS P ON DD.CODPRODUCTO = P.CODPRODUCTO " + 
            " WHERE D.CODEMPRESA = " + empCodigo + " " + condiciones + " " +
            " ORDER BY NUMSUCURSAL, CODIGO, NUMMONEDA ";
            try {
                ds.ReadXml(direccion);
                ser.Abrir(ref sqlc);
                cmd.Connection = sqlc;
                cmd.CommandText = sql;
                dr = cmd.ExecuteReader();
                // Numero4 (net total) and Numero5 (discount) are always written in the return's
                // own currency, whatever codMoneda is.
                while (dr.Read()) {
                    row = ds.Tables["Detalle"].NewRow();
                    row["Campo1"] = dr["NUMSUCURSAL"];
                    row["Campo11"] = dr["SUCURSAL"];
                    row["Campo10"] = dr["CODIGO"];
                    row["Campo6"] = dr["DESCRIPCION"];
                    row["Campo8"] = dr["NUMMONEDA"];
                    row["Campo9"] = dr["MONEDA"];
                    row["Campo4"] = dr["NROCOMPROBANTE"];
                    row["Campo3"] = dr["TIPOCOMPROBANTE"];
                    row["Campo5"] = dr["PROVEEDOR"];
                    row["Campo2"] = dr["FECHADEVOLUCION"];
                    row["Numero1"] = dr["CANTIDAD"];
                    row["Numero2"] = dr["PRECIOBRUTO"];
                    row["Numero3"] = dr["PRECIONETO"];
                    row["Numero4"] = dr["TOTALNETO"];
                    row["Numero5"] = dr["MONTODESCUENTO"];
                    // In the same currency, gross total and discount are copied unrounded.
                    // Otherwise the rate-multiplied INFORME amounts are divided by cotizacion and
                    // rounded to canDecimales.
                    if (codMoneda == Convert.ToInt64(dr["CODMONEDA"])) {
                        row["Numero6"] = dr["TOTALBRUTO"];
                        row["Numero7"] = dr["MONTODESCUENTO"];
                    }else {
                        // Gross 200 at rate 7000 gives TOTALBRUTOINFORME 1400000; with cotizacion
                        // "7500" and canDecimales 2 the result is 186.67. A cotizacion of "0"
                        // gives infinity, which Math.Round returns unchanged.
                        row["Numero6"] = Math.Round(Convert.ToDouble(dr["TOTALBRUTOINFORME"]) / Convert.ToDouble(cotizacion), canDecimales);
                        row["Numero7"] = Math.Round(Convert.ToDouble(dr["MONTODESCUENTOINFORME"]) / Convert.ToDouble(cotizacion), canDecimales);
                    }
                    ds.Tables["Detalle"].Rows.Add(row);
                }
                row = ds.Tables["Cabecera"].NewRow();
                row["Numero1"] = titulo;
                row["Campo1"] = empDescripcion;
                row["Campo16"] = suc_descripcion_desde;
                row["Campo17"] = suc_descripcion_hasta;
                row["Campo18"] = cli_descripcion_desde;
                row["Campo19"] = cli_descripcion_hasta;
                row["Campo22"] = producto_descripcion_desde;
                row["Campo23"] = producto_descripcion_hasta;
                row["Campo24"] = fecha_desde;
                row["Campo25"] = fecha_hasta;
                row["Campo14"] = moneda_informe;
                row["Numero2"] = cotizacion;
                ds.Tables["Cabecera"].Rows.Add(row);
            } catch (Exception f) {
                // Any failure, including a rate that does not parse, is shown in a message box,
                // and ds is returned with the rows added so far and possibly no header row.
                Interaction.MsgBox(f.ToString(), MsgBoxStyle.OkOnly);
            } finally {
                ser.Cerrar(ref sqlc);
            }
            return ds;
        }
	}
}
