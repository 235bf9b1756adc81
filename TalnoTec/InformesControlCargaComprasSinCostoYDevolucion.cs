/*
 * Builds report datasets for purchases and for returns. Each method runs one SQL query on the
 * company's records plus a caller-supplied condition fragment, and copies every result row into
 * the "Detalle" table of the report layout loaded from direccion. It then adds a single "Cabecera"
 * row with the company name, the title flag and the filter descriptions. Both methods share the
 * class's ds, sql, cmd, dr, row and sqlc fields, so calls must not overlap, and each call empties
 * the data returned by the previous one. Amounts in another currency are converted by multiplying
 * by the row's own rate and dividing by the report rate. Errors are shown in a message box, and
 * the DataSet is returned with whatever rows were added before the failure.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using LibFuncion = Funcion.Funcion;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using LibSQL = BD.ABD;

namespace TalnoTec
{
    public partial class Informes
    {
        /// <summary>
        /// Lists purchase lines, one Detalle row per product line of each purchase, with totals
        /// converted to moneda_informe at the cotizacion rate; tipoCosto affects only the label
        /// written to the header.
        /// </summary>
        public DataSet infControlCargaComprasSinCosto(Int64 moneda_informe, string moneda_descripcion, decimal cotizacion, Int32 candecimales, string sucursal_desde, string suc_descripcion_desde, string sucursal_hasta, string suc_descripcion_hasta, string codigo_desde, string cod_descripcion_desde, string codigo_hasta, string cod_descripcion_hasta, string comprobante_desde, string comprobante_descripcion_desde, string comprobante_hasta, string comprobante_descripcion_hasta, string moneda_desde, string moneda_descripcion_desde, string moneda_hasta, string moneda_descripcion_hasta, string fecha_desde, string fecha_hasta, string condiciones, byte titulo, byte tipoCosto, byte agrupar, byte orden)
        {
            ds.Clear();
            sql = "";
            // condiciones is appended as raw SQL after the company filter, so it must start with
            // its own connector such as AND; this query has no ORDER BY of its own. The padded
            // columns turn codes into fixed-width text, e.g. branch "7" becomes "00007", so they
            // compare in numeric order. ULTIMACOTIZACION takes the FACTORVENTA of the latest rate
            // for the product's currency dated on or before the purchase, or 0 when there is none.
            // COSTOFINAL is unit cost plus FACTORPROMEDIO only when that factor is positive (e.g.
            // 10 + 1.5 = 11.5), and 0 otherwise.
            sql = " SELECT RTRIM(S.DESSUCURSAL) AS SUCURSAL,  CONVERT(VARCHAR(10),C.FECHACOMPRA,103) AS FECHACOMPRA," +
            "  CAST(C.FECHACOMPRA AS DATETIME) AS ORDENFECHACOMPRA,  RTRIM(T.DESCOMPROBANTE) AS TIPOCOMPROBANTE," +
            "  RTRIM (C.NUMCOMPRA) AS NROCOMPROBANTE,  RTRIM(RTRIM(PRO.APELLIDO)+', '+RTRIM(PRO.NOMBRE)) AS PROVEEDOR," +
            "  C.TOTALEXENTA, C.TOTALGRAVADA, C.TOTALIVA,  RTRIM(M.DESMONEDA) AS MONEDA,  C.CODCOMPRA AS CODCOMPRA," +
            "  C.COTIZACION1 AS COTIZACION,  C.COTIZACION2 AS COTIZACION2,  REPLICATE('0',5-LEN(S.NUMSUCURSAL))+" +
            "LTRIM(RTRIM(S.NUMSUCURSAL)) AS NUMSUCURSALORDEN,  REPLICATE('0',5-LEN(T.NUMTIPOCOMPRO))+" +
            "LTRIM(RTRIM(T.NUMTIPOCOMPRO)) AS NUMTIPOCOMPROORDEN,  " +
            "REPLICATE('0',10-LEN(C.NUMCOMPRA))+LTRIM(RTRIM(C.NUMCOMPRA)) AS NROCOMPROBANTEORDEN,  " +
            "RTRIM(P.CODIGOBARRA) AS CODIGO,  RTRIM(P.DESPRODUCTO) AS DESCRIPCION,  CD.CANTIDADCOMPRA AS CANTIDAD," +
            "  CD.COSTOUNITARIO AS COSTOUNITARIO,  CD.COSTOBRUTO AS COSTOBRUTO,  CASE WHEN CD.FACTORPROMEDIO > 0 THEN " +
            "(CD.COSTOUNITARIO + CD.FACTORPROMEDIO)  ELSE 0 END AS COSTOFINAL,  CD.CANTIDADCOMPRA * CD.COSTOUNITARIO " +
            "AS TOTAL,  C.TOTALDESCUENTO AS TOTALDESCUENTO,  P.CODMONEDA AS CODMONEDAPRODUCTO,  P.CODPRODUCTO AS " +
            "CODPRODUCTO,  P.CODLINEA AS CODLINEA,  ISNULL(CD.COSTOPROMEDIO,0) AS COSTOPPRECALCULADO,  ISNULL((SELECT " +
            "FACTORVENTA FROM COTIZACION WHERE FECHAMOVIMIENTO =  (SELECT  MAX(FECHAMOVIMIENTO) AS MAXIMO FROM COTIZACION " +
            "WHERE CODEMPRESA = " + empCodigo + "  AND CODMONEDA = P.CODMONEDA  AND FECHAMOVIMIENTO <= C.FECHACOMPRA)AND " +
            "CODEMPRESA = " + empCodigo + "  AND CODMONEDA = P.CODMONEDA), 0) AS ULTIMACOTIZACION,  C.TOTALCOMPRA AS " +
            "TOTALCOMPRA,  CONVERT(VARCHAR(10),C.FECGRA,103) AS FECHAINGRESO, M.CODMONEDA AS CODMONEDA,  C.MODALIDADPAGO, " +
            "ISNULL(RTRIM(PLA.DESPLANCUENTA), '') AS CUENTAMERCADERIA  FROM COMPRAS C INNER JOIN COMPRASDETALLE CD ON " +
            "C.CODCOMPRA = CD.CODCOMPRA  INNER JOIN MONEDA M ON C.CODMONEDA = M.CODMONEDA  INNER JOIN SUCURSAL S ON " +
            "C.CODSUCURSAL = S.CODSUCURSAL  INNER JOIN TIPOCOMPROBANTE T ON C.CODCOMPROBANTE = T.CODCOMPROBANTE  INNER " +
            "JOIN PROVEEDOR PRO ON C.CODPROVEEDOR = PRO.CODPROVEEDOR  INNER JOIN PRODUCTOS P ON CD.CODPRODUCTO = " +
            "P.CODPRODUCTO  LEFT OUTER JOIN PLANCUENTAS PLA ON P.CUENTAMERCADERIA = PLA.CODPLANCUENTA  WHERE " +
            "P.CODEMPRESA = " + empCodigo + " " + condiciones + " ";

            try
            {
                // Loading the XML layout after Clear recreates the "Detalle" and "Cabecera" tables
                // and the Campo/Numero columns the loop fills.
                ds.ReadXml(direccion);
                ser.Abrir(ref sqlc);
                cmd.Connection = sqlc;
                cmd.CommandText = sql;
                dr = cmd.ExecuteReader();
                // Only SqlException is handled here. Any other exception, such as a failed
                // conversion, goes to the outer handler, and in both cases the rows already added
                // stay in ds.
                try
                {
                    while (dr.Read())
                    {
                        row = ds.Tables["Detalle"].NewRow();
                        row["Campo1"] = dr["SUCURSAL"];
                        row["Campo3"] = dr["TIPOCOMPROBANTE"];
                        row["Campo4"] = dr["NROCOMPROBANTE"];
                        row["Campo7"] = dr["CODIGO"];
                        row["Campo9"] = "0";
                        row["Campo2"] = dr["FECHACOMPRA"];
                        row["Campo5"] = dr["PROVEEDOR"];
                        row["Numero1"] = dr["TOTALEXENTA"];
                        row["Numero2"] = dr["TOTALGRAVADA"];
                        row["Numero3"] = dr["TOTALIVA"];
                        row["Campo6"] = dr["MONEDA"];
                        row["Numero4"] = dr["COTIZACION"];
                        row["Campo8"] = dr["DESCRIPCION"];
                        row["Numero5"] = dr["CANTIDAD"];
                        row["Numero8"] = dr["TOTALDESCUENTO"];
                        row["Numero9"] = dr["TOTALCOMPRA"];

                        row["Campo13"] = dr["CUENTAMERCADERIA"];
                        // DBNull converts to an empty string, so a missing payment mode is
                        // labelled "Crédito", like any value other than "0".
                        if (Convert.ToString(dr["MODALIDADPAGO"]) == "0")
                            row["Campo12"] = "Contado";
                        else
                            row["Campo12"] = "Crédito";
                        row["Numero6"] = dr["COSTOBRUTO"];
                        // In the same currency, the line cost is rounded and the purchase total is
                        // copied as stored. Otherwise the line cost is left unrounded and the
                        // total is converted through the purchase's own rate: 100 × 7300 / 7000 =
                        // 104.2857…, which becomes 104.29 with candecimales = 2. Math.Round on a
                        // decimal rounds midpoints to even.
                        if (Convert.ToInt64(dr["CODMONEDA"]) == moneda_informe)
                        {
                            row["Numero7"] = Math.Round((Convert.ToDecimal(dr["COSTOBRUTO"]) * Convert.ToDecimal(dr["CANTIDAD"])), candecimales);
                            row["Numero10"] = dr["TOTALCOMPRA"];
                        }
                        else
                        {
                            row["Numero7"] = Convert.ToDecimal(dr["COSTOBRUTO"]) * Convert.ToDecimal(dr["CANTIDAD"]);
                            // A cotizacion of 0 makes this decimal division throw, which ends the
                            // loop; the outer handler then reports it.
                            row["Numero10"] = Math.Round(((Convert.ToDecimal(dr["TOTALCOMPRA"]) * Convert.ToDecimal(dr["COTIZACION"])) / cotizacion), candecimales);
                        }
                        row["Numero12"] = dr["COSTOFINAL"];
                        row["Campo20"] = dr["CODCOMPRA"];

                        ds.Tables["Detalle"].Rows.Add(row);
                    }

                    // The header row is still added when the query returns no lines, so the
                    // filters appear over an empty body.
                    row = ds.Tables["Cabecera"].NewRow();
                    row["Numero1"] = titulo;
                    row["Campo1"] = empDescripcion;
                    // Any tipoCosto other than 0 is labelled "Unitario".
                    if (tipoCosto == 0)
                        row["Campo2"] = "Promedio";
                    else
                        row["Campo2"] = "Unitario";
                    row["Campo16"] = suc_descripcion_desde;
                    row["Campo17"] = suc_descripcion_hasta;
                    row["Campo18"] = cod_descripcion_desde;
                    row["Campo19"] = cod_descripcion_hasta;
                    row["Campo24"] = comprobante_descripcion_desde;
                    row["Campo25"] = comprobante_descripcion_hasta;
                    row["Campo26"] = moneda_descripcion_desde;
                    row["Campo27"] = moneda_descripcion_hasta;
                    row["Campo14"] = fecha_desde;
                    row["Campo15"] = fecha_hasta;
                    row["Campo28"] = moneda_descripcion;
                    row["Campo29"] = cotizacion;

                    ds.Tables["Cabecera"].Rows.Add(row);
                }
                catch (SqlException ex)
                {
                    Interaction.MsgBox(ex.ToString(), MsgBoxStyle.OkOnly, null);
                }
                finally
                {
                    // Cerrar runs here and again in the outer finally, on every path out of the
                    // method.
                    ser.Cerrar(ref sqlc);
                }
            }
            catch (Exception ex)
            {
                Interaction.MsgBox(ex.ToString(), MsgBoxStyle.OkOnly, null);
            }
            finally { ser.Cerrar(ref sqlc); }

            // The same DataSet instance is returned on success and on failure; it holds partial
            // data if an exception stopped the loop.
            return ds;
        }

        /// <summary>
        /// Lists returned-goods lines of returns with ESTADO = 0, with line and document totals
        /// shown in the codMoneda currency. cotizacion arrives as text and is parsed as a decimal
        /// for each converted row.
        /// </summary>
        public DataSet infControlCargaDevolucion(Int64 codMoneda, string moneda_informe, string cotizacion, Int32 candecimales, string sucursal_Desde, string sucursal_Descripcion_Desde, string sucursal_Hasta, string sucursal_Descripcion_Hasta, string cliente_desde, string cli_descripcion_desde, string cliente_hasta, string cli_descripcion_hasta, string vendedor_desde, string vend_descripcion_desde, string vendedor_hasta, string vend_descripcion_hasta, string comprobanteDesde, string comprobanteDescripcionDesde, string comprobanteHasta, string comprobanteDescripcionHasta, string numeroDesde, string numeroHasta, string zona_desde, string zona_descripcion_desde, string zona_hasta, string zona_descripcion_hasta, string monedaDesde, string monedaDescripciondesde, string monedaHasta, string monedaDescripcionHasta, string fechaDesde, string fechaHasta, string condiciones, byte titulo)
        {
            ds.Clear();
            sql = "";
            // TOTALFACTURA is exenta + gravada + IVA − discount, e.g. 100 + 200 + 20 − 10 = 310.
            // TOTALNETO and TOTALBRUTO are quantity times net and gross price. Zone and sale are
            // outer joins, so a return whose client has no zone is still listed, with an empty
            // ZONA. condiciones goes between the state filter and ORDER BY, so it must begin with
            // a connector and must not add its own ordering.
            sql = " SELECT D.CODDEVOLUCION AS CODDEVOLUCION, RTRIM (D.NUMDEVOLUCION) AS NUMERO, RTRIM(T.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO," +
                    "  D.PORCENTAJEDESCUENTO AS DESCUENTO, D.COTIZACION1 AS COTIZACION,  CONVERT(VARCHAR(10), D.FECGRA, 103) AS FECHAINGRESO," +
                    "  CONVERT(VARCHAR(10),D.FECHADEVOLUCION,103) AS FECHADEVOLUCION,  D.TOTALEXENTA AS TOTALEXENTA, D.TOTALGRAVADA AS TOTALGRAVADA," +
                    "  D.TOTALIVA AS TOTALIVA, D.TOTALDESCUENTO AS MONTODESCUENTO,  (D.TOTALEXENTA + D.TOTALGRAVADA + D.TOTALIVA - D.TOTALDESCUENTO) AS TOTALFACTURA," +
                    "  DD.CANTIDADDEVUELTA AS CANTIDAD,  DD.PRECIOBRUTO AS PRECIOBRUTO, DD.PRECIONETO AS PRECIONETO," +
                    "  DD.CANTIDADDEVUELTA * DD.PRECIONETO AS TOTALNETO,  DD.CANTIDADDEVUELTA * DD.PRECIOBRUTO AS TOTALBRUTO," +
                    "  M.CODMONEDA, RTRIM(M.DESMONEDA) AS MONEDA, P.CODPRODUCTO AS CODPRODUCTO,  RTRIM(T.DESCOMPROBANTE) AS TIPOCOMPROBANTE," +
                    " RTRIM(VE.DESVENDEDOR) AS VENDEDOR,  RTRIM(P.CODIGOBARRA) AS CODIGO, RTRIM(P.DESPRODUCTO) AS DESCRIPCION, P.CODLINEA AS CODLINEA," +
                    "  ISNULL(RTRIM(Z.DESZONA),'') AS ZONA, RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS SUCURSAL," +
                    "  RTRIM(CL.APELLIDO) + ' ' + RTRIM(CL.NOMBRE) AS CLIENTE,  RTRIM(CL.NUMCLIENTE) AS NUMCLIENTE,  CL.LIMCREDITO AS LIMITECREDITO" +
                    "  FROM DEVOLUCION D INNER JOIN TIPOCOMPROBANTE T ON D.CODCOMPROBANTE = T.CODCOMPROBANTE" +
                    "  INNER JOIN SUCURSAL S ON D.CODSUCURSAL = S.CODSUCURSAL  INNER JOIN MONEDA M ON D.CODMONEDA = M.CODMONEDA" +
                    "  INNER JOIN VENDEDOR VE ON D.CODVENDEDOR = VE.CODVENDEDOR  INNER JOIN CLIENTES CL ON D.CODCLIENTE = CL.CODCLIENTE" +
                    "  LEFT OUTER JOIN ZONA Z ON CL.CODZONA = Z.CODZONA  INNER JOIN DEVOLUCIONDETALLE DD ON D.CODDEVOLUCION = DD.CODDEVOLUCION" +
                    "  INNER JOIN PRODUCTOS P ON DD.CODPRODUCTO = P.CODPRODUCTO  LEFT OUTER JOIN VENTAS V ON D.CODVENTA = V.CODVENTA" +
                    "  WHERE D.CODEMPRESA =  " + empCodigo + "  AND D.ESTADO = 0  " + condiciones + "  ORDER BY NUMSUCURSAL, D.FECHADEVOLUCION, NUMTIPOCOMPRO, NUMERO, LINEANUMERO ";

            try
            {
                ds.ReadXml(direccion);
                ser.Abrir(ref sqlc);
                cmd.Connection = sqlc;
                cmd.CommandText = sql;
                dr = cmd.ExecuteReader();

                try
                {
                    // Document amounts such as TOTALEXENTA, TOTALIVA and TOTALFACTURA are copied
                    // onto every product line of the same return.
                    while (dr.Read())
                    {
                        row = ds.Tables["Detalle"].NewRow();
                        row["Campo1"] = (dr["NUMSUCURSAL"]);
                        row["Campo2"] = (dr["FECHADEVOLUCION"]);
                        row["Campo3"] = (dr["NUMTIPOCOMPRO"]);
                        row["Campo15"] = (dr["SUCURSAL"]);
                        row["Campo17"] = (dr["TIPOCOMPROBANTE"]);
                        row["Campo4"] = (dr["NUMERO"]);
                        row["Campo5"] = (dr["CLIENTE"]);
                        row["Campo6"] = (dr["VENDEDOR"]);
                        row["Campo7"] = (dr["MONEDA"]);
                        row["Campo8"] = (dr["CODIGO"]);
                        row["Campo9"] = (dr["DESCRIPCION"]);
                        row["Campo10"] = (dr["NUMTIPOCOMPRO"]);
                        row["Campo12"] = (dr["ZONA"]);
                        row["Campo14"] = (dr["NUMCLIENTE"]);
                        row["Numero1"] = (dr["COTIZACION"]);
                        row["Numero2"] = (dr["CANTIDAD"]);
                        row["Numero3"] = (dr["PRECIOBRUTO"]);
                        row["Numero4"] = (dr["PRECIONETO"]);
                        // The gross line total is rounded in the return's own currency, whatever
                        // the report currency; the net total in Numero5 is handled below.
                        row["Numero13"] = Math.Round(Convert.ToDecimal(dr["TOTALBRUTO"]), candecimales);
                        row["Numero6"] = (dr["TOTALEXENTA"]);
                        row["Numero7"] = (dr["TOTALGRAVADA"]);
                        row["Numero8"] = (dr["TOTALIVA"]);
                        row["Numero10"] = (dr["TOTALFACTURA"]);
                        row["Numero11"] = (dr["DESCUENTO"]);
                        row["Campo13"] = "NORMAL";

                        // In the same currency, totals are copied unchanged. Otherwise each is
                        // multiplied by the return's rate and divided by the parsed report rate
                        // without rounding, e.g. 310 × 7300 / 7000 = 323.2857…. Convert.ToDecimal
                        // parses cotizacion with the current culture's number format, and text
                        // that is not a number throws, which the outer handler reports.
                        if (codMoneda == Convert.ToInt64(dr["CODMONEDA"]))
                        {
                            row["Numero12"] = (dr["TOTALFACTURA"]);
                            row["Numero5"] = (dr["TOTALNETO"]);
                        }
                        else
                        {
                            row["Numero12"] = ((Convert.ToDecimal(dr["TOTALFACTURA"]) * Convert.ToDecimal(dr["COTIZACION"])) / Convert.ToDecimal(cotizacion));
                            row["Numero5"] = ((Convert.ToDecimal(dr["TOTALNETO"]) * Convert.ToDecimal(dr["COTIZACION"])) / Convert.ToDecimal(cotizacion));
                        }
                        ds.Tables["Detalle"].Rows.Add(row);
                    }
                    // The header takes descriptions for the branch, client, seller, comprobante
                    // and zone ranges, but the raw values for the number, currency and date
                    // ranges.
                    row = ds.Tables["Cabecera"].NewRow();
                    row["Numero1"] = titulo;
                    row["Campo1"] = empDescripcion;
                    row["Campo16"] =    sucursal_Descripcion_Desde;
                    row["Campo17"] =    sucursal_Descripcion_Hasta;
                    row["Campo18"] =    cli_descripcion_desde;
                    row["Campo19"] =    cli_descripcion_hasta;
                    row["Campo20"] =    vend_descripcion_desde;
                    row["Campo21"] =    vend_descripcion_hasta;
                    row["Campo22"] =    comprobanteDescripcionDesde;
                    row["Campo23"] =    comprobanteDescripcionHasta;
                    row["Campo24"] =    numeroDesde;
                    row["Campo25"] =    numeroHasta;
                    row["Campo26"] =    zona_descripcion_desde;
                    row["Campo27"] =    zona_descripcion_hasta;
                    row["Campo31"] =    monedaDesde;
                    row["Campo32"] =    monedaHasta;
                    row["Campo14"] =    fechaDesde;
                    // Column lookup by name falls back to a case-insensitive match, so "campo15"
                    // reaches Campo15 as long as no other column differs from it only by case.
                    row["campo15"] =    fechaHasta;
                    row["Campo2"] =   moneda_informe;
                    row["Numero2"] =   cotizacion;
                    ds.Tables["Cabecera"].Rows.Add(row);
                }
                catch (SqlException ex)
                {
                    Interaction.MsgBox(ex.ToString(), MsgBoxStyle.OkOnly, null);
                }
                finally
                {
                    ser.Cerrar(ref sqlc);
                }
            }
            catch (Exception ex)
            {
                Interaction.MsgBox(ex.ToString(), MsgBoxStyle.OkOnly, null);
            }
            finally { ser.Cerrar(ref sqlc); }

            return ds;
        }
    }
}
