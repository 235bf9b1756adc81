/*
 * Builds two more report datasets, one for credit notes stored in the return table and one for
 * purchase-order lines. Each method clears the shared ds, loads the layout and runs one query
 * filtered by company and the caller's condition text. It adds a "Detalle" row per result and
 * finishes with a single "Cabecera" row of filter descriptions. A row in another currency is
 * converted by dividing an amount already multiplied by the document's own rate by the report
 * rate, using VB runtime helpers that compare and divide the boxed reader values. Any error is
 * shown in a message box, and ds is returned as far as it was filled.
 */
using System;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System.Data;
using System.Data.SqlClient;
using System.Windows.Forms;

namespace TalnoTec
{
    public partial class Informes
    {
        /// <summary>
        /// One Detalle row per credit-note document with ESTADO 0, with no product lines. Totals
        /// are shown in the codMoneda currency; a converted row is rounded to candecimales, while a
        /// same-currency row is copied unrounded.
        /// </summary>
        public DataSet infControlCargaNotaCredito(long codMoneda, string moneda_informe, string cotizacion, int candecimales, string sucursal_Desde, string sucursal_Descripcion_Desde, string sucursal_Hasta, string sucursal_Descripcion_Hasta, string cliente_desde, string cli_descripcion_desde, string cliente_hasta, string cli_descripcion_hasta, string comprobanteDesde, string comprobanteDescripcionDesde, string comprobanteHasta, string comprobanteDescripcionHasta, string numeroDesde, string numeroHasta, string monedaDesde, string monedaDescripciondesde, string monedaHasta, string monedaDescripcionHasta, string fechaDesde, string fechaHasta, string condiciones, byte titulo)
        {
            ds.Clear();
            sql = "";
            // The company code is set once in @CODEMPRESA and used in WHERE. TOTALGRAVADA is
            // reported without IVA, e.g. 110 − 10 = 100, and TOTALFACTURA is gravada + exenta −
            // discount, e.g. 110 + 50 − 5 = 155. Each *INFORME column is the same amount times
            // COTIZACION1, and ISNULL wraps the product, so a null amount or a null rate gives 0.
            sql = " DECLARE @CODEMPRESA NUMERIC(18)  SET @CODEMPRESA = " + Conversions.ToString(empCodigo) + "  SELECT RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL," + " RTRIM(S.DESSUCURSAL) AS DESSUCURSAL," + " CONVERT(VARCHAR(10),D.FECHADEVOLUCION,103) AS FECHADEVOLUCION," + " RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO," + " RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTE," + " D.NUMDEVOLUCION AS NUMDEVOLUCION," + " RTRIM(CL.NUMCLIENTE) AS NUMCLIENTE," + " RTRIM(CL.APELLIDO) + ' ' + RTRIM(CL.NOMBRE) AS CLIENTE," + " ISNULL(D.TOTALGRAVADA,0) - ISNULL(D.TOTALIVA,0) AS TOTALGRAVADA," + " ISNULL(D.TOTALGRAVADA*D.COTIZACION1,0) - ISNULL(D.TOTALIVA*D.COTIZACION1,0) AS TOTALGRAVADAINFORME," + " ISNULL(D.TOTALEXENTA,0) AS TOTALEXENTA," + " ISNULL(D.TOTALEXENTA*D.COTIZACION1,0) AS TOTALEXENTAINFORME," + " ISNULL(D.TOTALDESCUENTO,0) AS TOTALDESCUENTO," + " ISNULL(D.TOTALDESCUENTO*D.COTIZACION1,0) AS TOTALDESCUENTOINFORME," + " ISNULL(D.TOTALIVA,0) AS TOTALIVA," + " ISNULL(D.TOTALIVA*D.COTIZACION1,0) AS TOTALIVAINFORME," + " ISNULL(D.TOTALGRAVADA,0) + ISNULL(D.TOTALEXENTA,0) - ISNULL(D.TOTALDESCUENTO,0) AS TOTALFACTURA," + " ISNULL(D.TOTALGRAVADA*D.COTIZACION1,0) + ISNULL(D.TOTALEXENTA*D.COTIZACION1,0) - ISNULL(D.TOTALDESCUENTO*D.COTIZACION1,0) AS TOTALFACTURAINFORME," + " D.CODMONEDA AS CODMONEDA" + " FROM DEVOLUCION" + " D INNER JOIN SUCURSAL S ON D.CODSUCURSAL = S.CODSUCURSAL" + " INNER JOIN TIPOCOMPROBANTE TC ON" + " D.CODCOMPROBANTE = TC.CODCOMPROBANTE" + " INNER JOIN CLIENTES CL ON D.CODCLIENTE = CL.CODCLIENTE" + " INNER JOIN MONEDA M ON D.CODMONEDA = M.CODMONEDA" + " WHERE D.CODEMPRESA = @CODEMPRESA" + " AND D.ESTADO = 0" + " " + condiciones + "" + " ORDER BY NUMSUCURSAL,D.FECHADEVOLUCION,NUMTIPOCOMPRO,NUMDEVOLUCION ";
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

                        row["Campo1"] = dr["NUMSUCURSAL"];
                        row["Campo15"] = dr["DESSUCURSAL"];
                        row["Campo2"] = dr["FECHADEVOLUCION"];
                        row["Campo3"] = dr["NUMTIPOCOMPRO"];
                        row["Campo17"] = dr["DESCOMPROBANTE"];
                        row["Campo18"] = dr["NUMDEVOLUCION"];
                        row["Campo8"] = dr["NUMCLIENTE"];
                        row["Campo9"] = dr["CLIENTE"];

                        // ConditionalCompareObjectEqual compares the boxed values numerically, so
                        // the long code matches the reader's numeric column whatever its exact
                        // numeric type.
                        if (Operators.ConditionalCompareObjectEqual(codMoneda, dr["CODMONEDA"], false))
                        {
                            row["Numero2"] = dr["TOTALGRAVADA"];
                            row["Numero3"] = dr["TOTALEXENTA"];
                            row["Numero4"] = dr["TOTALDESCUENTO"];
                            row["Numero6"] = dr["TOTALIVA"];
                            row["Numero5"] = dr["TOTALFACTURA"];
                        }
                        else
                        {
                            // DivideObject converts the text cotizacion to a number and returns a
                            // double, and Math.Round on a double rounds midpoints to even. E.g. a
                            // total of 155 at rate 7300 gives 1,131,500, and 1,131,500 / "7000" =
                            // 161.642857…, which becomes 161.64 with candecimales = 2.
                            row["Numero2"] = System.Math.Round(Conversions.ToDouble(Operators.DivideObject(dr["TOTALGRAVADAINFORME"], cotizacion)), candecimales);
                            row["Numero3"] = System.Math.Round(Conversions.ToDouble(Operators.DivideObject(dr["TOTALEXENTAINFORME"], cotizacion)), candecimales);
                            row["Numero4"] = System.Math.Round(Conversions.ToDouble(Operators.DivideObject(dr["TOTALDESCUENTOINFORME"], cotizacion)), candecimales);
                            row["Numero6"] = System.Math.Round(Conversions.ToDouble(Operators.DivideObject(dr["TOTALIVAINFORME"], cotizacion)), candecimales);
                            row["Numero5"] = System.Math.Round(Conversions.ToDouble(Operators.DivideObject(dr["TOTALFACTURAINFORME"], cotizacion)), candecimales);
                        }
                        ds.Tables["Detalle"].Rows.Add(row);
                    }
                    // The header is added even when no credit note matches, and cotizacion is
                    // stored as the text received.
                    row = ds.Tables["Cabecera"].NewRow();
                    row["Numero1"] = titulo;
                    row["Campo1"] = empDescripcion;
                    row["Campo16"] = sucursal_Descripcion_Desde;
                    row["Campo17"] = sucursal_Descripcion_Hasta;
                    row["Campo18"] = cli_descripcion_desde;
                    row["Campo19"] = cli_descripcion_hasta;
                    row["Campo22"] = comprobanteDescripcionDesde;
                    row["Campo23"] = comprobanteDescripcionHasta;
                    row["Campo24"] = numeroDesde;
                    row["Campo25"] = numeroHasta;
                    row["Campo31"] = monedaDesde;
                    row["Campo32"] = monedaHasta;
                    row["Campo14"] = fechaDesde;
                    // "campo15" finds Campo15 through the case-insensitive fallback of the column
                    // lookup.
                    row["campo15"] = fechaHasta;
                    row["Campo2"] = moneda_informe;
                    row["Numero2"] = cotizacion;

                    ds.Tables["Cabecera"].Rows.Add(row);
                }
                catch (SqlException e)
                {
                    Interaction.MsgBox(e.ToString(), MsgBoxStyle.OkOnly, null);
                }
                finally
                {
                    ser.Cerrar(ref sqlc);
                }
            }
            catch (Exception e)
            {
                Interaction.MsgBox(e.ToString(), MsgBoxStyle.OkOnly, null);
            }
            finally
            {
                ser.Cerrar(ref sqlc);
            }
            return ds;
        }

        /// <summary>
        /// One Detalle row per purchase-order product line, ordered by branch number, comprobante
        /// type, order number and line, with the line total also shown in moneda_informe.
        /// </summary>
        public DataSet infControlCargaOrden(long moneda_informe, string moneda_descripcion, decimal cotizacion, int candecimales, string sucursal_desde, string suc_descripcion_desde, string sucursal_hasta, string suc_descripcion_hasta, string codigo_desde, string cod_descripcion_desde, string codigo_hasta, string cod_descripcion_hasta, string comprobante_desde, string comprobante_descripcion_desde, string comprobante_hasta, string comprobante_descripcion_hasta, string moneda_desde, string moneda_descripcion_desde, string moneda_hasta, string moneda_descripcion_hasta, string fecha_desde, string fecha_hasta, string condiciones, byte titulo)
        {
            ds.Clear();
            sql = "";
            // TOTAL is quantity × cost, and TOTALINFORME is that total times the order's
            // COTIZACION1, e.g. 3 × 25 = 75 and 75 × 7300 = 547,500. CANTAUTORIZADO is 0 when no
            // authorised quantity is recorded. condiciones sits between the company filter and
            // ORDER BY, so it must start with a connector.
            sql = " SELECT RTRIM(OC.NUMORDENCOMPRA) AS NUMORDENCOMPRA, OC.PLAZOENTREGA," + " CONVERT(VARCHAR(10),OC.FECHAORDEN,103) AS FECHAORDEN," + " RTRIM(P.CODIGOBARRA) AS CODIGO, RTRIM(P.DESPRODUCTO) AS DESCRIPCION," + " OCD.CANTIDAD AS CANTIDAD, OCD.COSTO AS COSTO, ISNULL(OCD.CANTIDADAUTORI,0) AS CANTAUTORIZADO," + " OC.COTIZACION1 AS COTIZACION1, OC.COTIZACION2 AS COTIZACION2," + " OCD.CANTIDAD*OCD.COSTO AS TOTAL, P.CODLINEA AS CODLINEA," + " (OCD.CANTIDAD*OCD.COSTO) * OC.COTIZACION1 AS TOTALINFORME," + " OC.CODMONEDA AS CODMONEDA,RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA," + " RTRIM(PRO.NUMPROVEEDOR) AS NUMPROVEEDOR, RTRIM(PRO.APELLIDO)+' '+RTRIM(PRO.NOMBRE) AS DESPROVEEDOR," + " RTRIM(TC.NUMTIPOCOMPRO) AS TIPOCOMPROBANTE,RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTE," + " RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS SUCURSAL" + " FROM ORDENCOMPRA OC" + " INNER JOIN ORDENCOMPRADETALLE OCD ON OC.CODORDENCOMPRA = OCD.CODORDENCOMPRA" + " INNER JOIN PRODUCTOS P ON P.CODPRODUCTO = OCD.CODPRODUCTO" + " INNER JOIN MONEDA M ON M.CODMONEDA = OC.CODMONEDA" + " INNER JOIN PROVEEDOR PRO ON PRO.CODPROVEEDOR = OC.CODPROVEEDOR" + " INNER JOIN TIPOCOMPROBANTE TC ON OC.CODCOMPROBANTE = TC.CODCOMPROBANTE" + " INNER JOIN SUCURSAL S ON OC.CODSUCURSAL = S.CODSUCURSAL" + " WHERE OC.CODEMPRESA = " + Conversions.ToString(empCodigo) + " " + condiciones + "" + " ORDER BY NUMSUCURSAL, TIPOCOMPROBANTE, NUMORDENCOMPRA, LINEANUMERO ";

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
                        row["Campo1"] = dr["SUCURSAL"];
                        row["Campo3"] = dr["DESCOMPROBANTE"];
                        row["Campo4"] = dr["NUMORDENCOMPRA"];
                        row["Campo7"] = dr["CODIGO"];
                        row["Campo9"] = "0";
                        row["Campo2"] = dr["FECHAORDEN"];
                        row["Campo5"] = dr["DESPROVEEDOR"];
                        row["Campo6"] = dr["DESMONEDA"];
                        row["Numero4"] = dr["COTIZACION1"];
                        row["Campo8"] = dr["DESCRIPCION"];

                        row["Numero5"] = dr["CANTIDAD"];
                        row["Numero8"] = dr["CANTAUTORIZADO"];
                        row["Numero6"] = dr["COSTO"];
                        row["Numero7"] = dr["TOTAL"];
                        // In the same currency, the line total is copied. Otherwise TOTALINFORME
                        // is divided by the decimal cotizacion without rounding, e.g. 547,500 /
                        // 7000 = 78.2142857…. DivideObject on two decimals yields a decimal, so a
                        // cotizacion of 0 throws and the outer handler reports it.
                        if (Operators.ConditionalCompareObjectEqual(dr["CODMONEDA"], moneda_informe, false))
                            row["Numero10"] = dr["TOTAL"];
                        else
                        {
                            row["Numero10"] = Operators.DivideObject(dr["TOTALINFORME"], cotizacion);
                        }

                        ds.Tables["Detalle"].Rows.Add(row);
                    }
                    row = ds.Tables["Cabecera"].NewRow();
                    row["Numero1"] = titulo;
                    row["Campo1"] = empDescripcion;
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
                catch (SqlException e)
                {
                    Interaction.MsgBox(e.ToString(), MsgBoxStyle.OkOnly, null);
                }
                finally
                {
                    // Cerrar runs here and again in the outer finally, on success and on failure.
                    ser.Cerrar(ref sqlc);
                }
            }
            catch (Exception e)
            {
                Interaction.MsgBox(e.ToString(), MsgBoxStyle.OkOnly, null);
            }
            finally
            {
                ser.Cerrar(ref sqlc);
            }
            // Returns the shared ds, partially filled if a failure interrupted the loop.
            return ds;
        }
    }
}
