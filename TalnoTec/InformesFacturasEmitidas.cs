/*
 * Builds two issued-invoice report DataSets from SQL Server sales data for the company in
 * empCodigo or codigoempresa. Each method clears the shared ds, reloads Informes.xml to get the
 * Detalle and Cabecera tables, and runs one query through the shared cmd and sqlc. It then turns
 * each reader row into a Detalle row and finally adds a single Cabecera row that echoes the filter
 * ranges. Amounts in a currency other than MonedaInforme are converted through COTIZACION1 and
 * CotizacionMonedaInf. Row filtering beyond company and ESTADO = 0 comes only from the caller's
 * condiciones text, and errors are shown in a message box rather than thrown.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace TalnoTec
{
    public partial class Informes
    {
        /// <summary>
        /// Lists each invoice per product, with its totals and average-cost figures in the report
        /// currency. DesdeFecha, the Desde/Hasta ranges and their descriptions are only copied into
        /// the header. Only HastaFecha reaches the query, where it picks the exchange rate.
        /// </summary>
        public DataSet InfFacturasEmitidas(string DesdeFecha, string HastaFecha, string DesdeSucursal, string HastaSucursal, string DesdeNumero, string HastaNumero, long MonedaInforme, string desmoneda, string DesdeComprobante, string HastaComprobante, decimal CotizacionMonedaInf, string DesSuc1, string DesSuc2, string DesComprobante1, string DesComprobante2, int candecimales,string condiciones, byte titulo)
        {
            // Clear drops the rows left by the previous call on the shared DataSet before ReadXml
            // reloads Informes.xml.
            ds.Clear();
            sql = "";
            // GROUP BY V.CODVENTA, P.CODPRODUCTO gives one row per invoice and product, so an
            // invoice with three products yields three Detalle rows, each repeating the invoice
            // totals through MAX. NUMFACTURAORDEN left-pads with zeros to ten characters, for
            // example 123 becomes 0000000123. Style 103 formats the date as dd/mm/yyyy.
            // ULTIMACOTIZACION takes FACTORVENTA from the latest COTIZACION row on or before
            // @HastaFecha for the product's currency. condiciones is appended straight after the
            // WHERE clause, so it must begin with AND.
            sql = " Select MAX(V.NUMVENTA) AS NUMFACTURA, MAX(RTRIM(TC.NUMTIPOCOMPRO))AS NUMCOMPROBANTE,  MAX(RTRIM(TC.DESCOMPROBANTE))AS TIPOCOMPROBANTE,MAX(V.PORCENTAJEDESCUENTO) AS PORCENTAJEDESCUENTO,  replicate('0',10-len(MAX(V.NUMVENTA)))+ltrim(rtrim(MAX(V.NUMVENTA))) as NUMFACTURAORDEN,   MAX(RTRIM(S.NUMSUCURSAL))AS NUMSUCURSAL, MAX(RTRIM(S.DESSUCURSAL)) AS SUCURSAL,  MAX(CONVERT(VARCHAR(10),V.FECHAVENTA,103)) AS FECHAVENTA,  MAX(CAST(V.FECHAVENTA AS DATETIME)) AS FECHAVENTAORDEN, MAX(RTRIM(CL.NUMCLIENTE)) AS CODIGO,  MAX((RTRIM(CL.APELLIDO)+', '+RTRIM(CL.NOMBRE)))AS CLIENTE,MAX(V.COTIZACION1) AS COTIZACION1,  MAX(V.COTIZACION2) AS COTIZACION2, MAX(V.TOTALEXENTA)AS TOTALEXENTA,  MAX(V.TOTALGRAVADA) AS TOTALGRAVADAS, MAX(V.TOTALIVA) AS TOTALIVA,   MAX(V.TOTALDESCUENTO) AS IMPORTEDESCUENTO, MAX(V.TOTALEXENTA  + V.TOTALGRAVADA) AS TOTALBRUTO,   MAX(V.TOTALEXENTA  + (V.TOTALGRAVADA) - (V.TOTALDESCUENTO)) AS TOTALNETO,  MAX((V.TOTALEXENTA + V.TOTALGRAVADA + V.TOTALIVA)- (V.TOTALDESCUENTO)) AS IMPORTETOTALFACTURA,   MAX(V.CODMONEDA) AS CODMONEDA, ISNULL(MAX(P.COSTOPP), 0) AS COSTOPP, MAX(P.CODMONEDA) AS CODMONEDAPRO,   ISNULL((SELECT CT.FACTORVENTA FROM COTIZACION CT, MONEDA M WHERE CT.FECHAMOVIMIENTO = (SELECT  MAX(CT.FECHAMOVIMIENTO) AS MAXIMO FROM COTIZACION CT, MONEDA M WHERE CT.CODEMPRESA = " + Conversions.ToString(empCodigo) + "  AND M.CODMONEDA = MAX(P.CODMONEDA) AND CT.CODMONEDA=M.CODMONEDA AND CT.FECHAMOVIMIENTO <= @HastaFecha)  AND CT.CODEMPRESA =" + Conversions.ToString(empCodigo) + " AND M.CODMONEDA=CT.CODMONEDA AND M.CODMONEDA = MAX(P.CODMONEDA)), 0) AS ULTIMACOTIZACION,   MAX(P.CODPRODUCTO) AS CODPRODUCTO,  SUM(VD.CANTIDADVENTA) AS CANTIDAD,   SUM((ISNULL(VD.COSTOPROMEDIO, 0) * VD.CANTIDADVENTA)) AS COSTOPPPORCANTIDAD   FROM VENTAS V, SUCURSAL S, TIPOCOMPROBANTE TC, CLIENTES CL, VENTASDETALLE VD, PRODUCTOS P   WHERE V.CODSUCURSAL = S.CODSUCURSAL And V.CODCOMPROBANTE = TC.CODCOMPROBANTE  AND V.CODCLIENTE = CL.CODCLIENTE AND V.CODVENTA = VD.CODVENTA   AND VD.CODPRODUCTO = P.CODPRODUCTO  AND V.CODEMPRESA = " + Conversions.ToString(empCodigo) + "  AND V.ESTADO = 0 " + condiciones + "  GROUP BY V.CODVENTA,P.CODPRODUCTO  ORDER BY NUMSUCURSAL,FECHAVENTAORDEN,NUMCOMPROBANTE,NUMFACTURA";
            // Both branches of the currency test assign this, so it is always set before it is
            // stored in Numero16.
            decimal costoPorCantidad;

            try
            {
                ds.ReadXml(direccion);
                ser.Abrir(ref sqlc);
                cmd.Connection = sqlc;
                cmd.CommandText = sql;
                // cmd is a shared field, so any parameters left by another call are removed before
                // @HastaFecha is added.
                cmd.Parameters.Clear();
                // A null HastaFecha is sent as an empty string so that the parameter is always
                // given a value.
                cmd.Parameters.AddWithValue("@HastaFecha", HastaFecha ?? "");
                dr = cmd.ExecuteReader();
                try
                {
                    while (dr.Read())
                    {
                        row = ds.Tables["Detalle"].NewRow();
                        row["Campo6"] = dr["NUMFACTURA"];
                        row["Campo1"] = dr["NUMSUCURSAL"];
                        row["Campo5"] = dr["CLIENTE"];
                        row["Campo3"] = dr["NUMCOMPROBANTE"];
                        row["Campo4"] = dr["TIPOCOMPROBANTE"];
                        row["Campo7"] = dr["SUCURSAL"];
                        row["Campo8"] = dr["CODIGO"];
                        row["Campo2"] = dr["FECHAVENTA"];
                        row["Numero7"] = dr["PORCENTAJEDESCUENTO"];
                        // This uses Visual Basic comparison rules, so the long MonedaInforme is
                        // compared by value with whatever numeric type CODMONEDA comes back as.
                        if (Operators.ConditionalCompareObjectEqual(MonedaInforme, dr["CODMONEDA"], false))
                        {
                            // When the invoice is already in the report currency, the amounts are
                            // copied unrounded.
                            row["Numero1"] = dr["TOTALEXENTA"];
                            row["Numero2"] = dr["TOTALGRAVADAS"];
                            row["Numero3"] = dr["TOTALIVA"];
                            row["Numero4"] = dr["IMPORTETOTALFACTURA"];
                            row["Numero9"] = dr["IMPORTEDESCUENTO"];
                            row["Numero13"] = dr["TOTALBRUTO"];
                            row["Numero14"] = dr["TOTALNETO"];
                            costoPorCantidad = Conversions.ToDecimal(dr["COSTOPPPORCANTIDAD"]);
                        }
                        else
                        {
                            // Each amount is multiplied by the invoice's own rate and divided by
                            // the report currency's rate, then rounded to candecimales. For
                            // example, 100 × 7300 / 7000 = 104.2857…, which becomes 104.29 with
                            // two decimals. A zero CotizacionMonedaInf makes this throw, and the
                            // inner catch then ends the loop before the header row is added.
                            row["Numero1"] = Math.Round(Conversions.ToDecimal(Operators.DivideObject(Operators.MultiplyObject(dr["TOTALEXENTA"], dr["COTIZACION1"]), CotizacionMonedaInf)), candecimales);
                            row["Numero2"] = Math.Round(Conversions.ToDecimal(Operators.DivideObject(Operators.MultiplyObject(dr["TOTALGRAVADAS"], dr["COTIZACION1"]), CotizacionMonedaInf)), candecimales);
                            row["Numero3"] = Math.Round(Conversions.ToDecimal(Operators.DivideObject(Operators.MultiplyObject(dr["TOTALIVA"], dr["COTIZACION1"]), CotizacionMonedaInf)), candecimales);
                            row["Numero4"] = Math.Round(Conversions.ToDecimal(Operators.DivideObject(Operators.MultiplyObject(dr["IMPORTETOTALFACTURA"], dr["COTIZACION1"]), CotizacionMonedaInf)), candecimales);
                            row["Numero9"] = Math.Round(Conversions.ToDecimal(Operators.DivideObject(Operators.MultiplyObject(dr["IMPORTEDESCUENTO"], dr["COTIZACION1"]), CotizacionMonedaInf)), candecimales);
                            row["Numero13"] = Math.Round(Conversions.ToDecimal(Operators.DivideObject(Operators.MultiplyObject(dr["TOTALBRUTO"], dr["COTIZACION1"]), CotizacionMonedaInf)), candecimales);
                            row["Numero14"] = Math.Round(Conversions.ToDecimal(Operators.DivideObject(Operators.MultiplyObject(dr["TOTALNETO"], dr["COTIZACION1"]), CotizacionMonedaInf)), candecimales);
                            // The quantity-weighted average cost is converted in the same way, so
                            // it stays comparable with the converted totals.
                            costoPorCantidad = Math.Round(Conversions.ToDecimal(Operators.DivideObject(Operators.MultiplyObject(dr["COSTOPPPORCANTIDAD"], dr["COTIZACION1"]), CotizacionMonedaInf)), candecimales);
                        }
                        row["Numero16"] = costoPorCantidad;
                        ds.Tables["Detalle"].Rows.Add(row);
                    }
                    // The single header row is written only after every reader row has been read
                    // without error.
                    row = ds.Tables["Cabecera"].NewRow();
                    row["Numero1"] = titulo;
                    row["Campo1"] = empDescripcion;
                    // Each range bound is shown as its trimmed code followed by its trimmed
                    // description.
                    row["Campo2"] = Strings.RTrim(DesdeSucursal) + " " + Strings.RTrim(DesSuc1);
                    row["Campo3"] = Strings.RTrim(HastaSucursal) + " " + Strings.RTrim(DesSuc2);
                    row["Campo4"] = DesdeNumero;
                    row["Campo5"] = HastaNumero;
                    row["Campo6"] = Strings.RTrim(DesdeComprobante) + " " + Strings.RTrim(DesComprobante1);
                    row["Campo7"] = Strings.RTrim(HastaComprobante) + " " + Strings.RTrim(DesComprobante2);
                    row["Campo8"] = DesdeFecha;
                    row["Campo9"] = desmoneda;
                    row["Campo11"] = HastaFecha;
                    ds.Tables["Cabecera"].Rows.Add(row);
                }
                catch (Exception ex)
                {
                    // The error is shown and swallowed. The SetProjectError/ClearProjectError pair
                    // records it in the Visual Basic Err object and then clears it, so the method
                    // still returns whatever rows were added.
                    ProjectData.SetProjectError(ex);
                    Interaction.MsgBox("Error\r\n" + ex.Message);
                    ProjectData.ClearProjectError();
                }
                finally
                {
                    // This runs whether or not the loop failed. It releases the reader, clears
                    // @HastaFecha from the shared command and closes the connection.
                    dr.Close();
                    cmd.Parameters.Clear();
                    ser.Cerrar(ref sqlc);
                }
            }
            catch (Exception ex)
            {
                // This catches failures before the reader exists, such as in ReadXml, opening the
                // connection or ExecuteReader, so only the connection is closed here.
                ProjectData.SetProjectError(ex);
                Interaction.MsgBox("Error\r\n" + ex.Message);
                ProjectData.ClearProjectError();
                ser.Cerrar(ref sqlc);
            }

            // The method returns the shared field, so a caller that keeps an earlier result sees
            // it emptied by the next call on this instance.
            return ds;
        }

        /// <summary>
        /// Lists one row per invoice with its seller and total, converted to the report currency
        /// when needed. The seller and client-type ranges only appear in the header; any filtering
        /// on them has to come through condiciones.
        /// </summary>
        public DataSet InfFacturasEmitidasPorTipo(string DesdeFecha, string HastaFecha, string DesdeSucursal, string HastaSucursal,
            string DesdeNumero, string HastaNumero, long MonedaInforme, string desmoneda, string DesdeComprobante, string HastaComprobante, decimal CotizacionMonedaInf,
            string DesSuc1, string DesSuc2, string DesComprobante1, string DesComprobante2,
            string desdeVendedor, string hastaVendedor, string desdeTipoCliente, string hastaTipoCliente, int candecimales, string Orden, long codigoempresa, byte titulo, string condiciones = "")
        {
            ds.Clear();
            ds.Dispose();
            sql = "";
            // Unlike the per-product query, this one has no grouping. The INNER JOIN to VENDEDOR
            // drops sales whose seller is not found. The LEFT JOIN to TIPOCLIENTE keeps clients
            // without a type, and TCL can only be referenced from condiciones. The filter applies
            // codigoempresa, not empCodigo.
            sql = "Select V.CODVENTA AS CODIGOVENTA, (V.NUMVENTA) AS NUMFACTURA, RTRIM(TC.NUMTIPOCOMPRO)AS NUMCOMPROBANTE, " +
                "RTRIM(TC.DESCOMPROBANTE)AS TIPOCOMPROBANTE, " +
                "V.PORCENTAJEDESCUENTO AS PORCENTAJEDESCUENTO, " +
                "VD.CODVENDEDOR, VD.NUMVENDEDOR, VD.DESVENDEDOR, " +
                "replicate('0'," +
                "10-len(V.NUMVENTA))+ltrim(rtrim(V.NUMVENTA)) as NUMFACTURAORDEN,  " +
                "RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS SUCURSAL, " +
                "CONVERT(VARCHAR(10),V.FECHAVENTA,103) AS FECHAVENTA, " +
                "CAST(V.FECHAVENTA AS DATETIME) AS FECHAVENTAORDEN,  RTRIM(CL.NUMCLIENTE) AS CODIGO, " +
                "(RTRIM(CL.APELLIDO)+' '+RTRIM(CL.NOMBRE))AS CLIENTE,  V.COTIZACION1 AS COTIZACION1, " +
                "V.COTIZACION2 AS COTIZACION2, V.TOTALEXENTA AS TOTALEXENTA, " +
                "V.TOTALGRAVADA AS TOTALGRAVADAS, V.TOTALIVA AS TOTALIVA, " +
                "V.TOTALDESCUENTO AS IMPORTEDESCUENTO,  (V.TOTALEXENTA + V.TOTALGRAVADA) " +
                "AS TOTALBRUTO, (V.TOTALEXENTA + V.TOTALGRAVADA) " +
                "- (V.TOTALDESCUENTO) AS TOTALNETO,  " +
                "(V.TOTALEXENTA + V.TOTALGRAVADA + V.TOTALIVA)- (V.TOTALDESCUENTO) " +
                "AS IMPORTETOTALFACTURA, V.CODMONEDA AS CODMONEDA " +
                "FROM VENTAS V INNER JOIN  SUCURSAL S ON V.CODSUCURSAL = S.CODSUCURSAL " +
                "INNER JOIN TIPOCOMPROBANTE TC ON  V.CODCOMPROBANTE = TC.CODCOMPROBANTE " +
                "INNER JOIN CLIENTES CL ON V.CODCLIENTE = CL.CODCLIENTE INNER JOIN VENDEDOR VD ON V.CODVENDEDOR = VD.CODVENDEDOR " +
                " LEFT OUTER JOIN TIPOCLIENTE TCL ON CL.CODTIPOCLIENTE = TCL.CODTIPOCLIENTE " +
                "WHERE V.CODEMPRESA = " + Conversions.ToString(codigoempresa) + " " +
                "AND V.ESTADO = 0 " + condiciones +
                " ORDER BY NUMSUCURSAL, FECHAVENTAORDEN, NUMCOMPROBANTE, NUMFACTURA";
            try
            {
                ds.ReadXml(direccion);
                ser.Abrir(ref sqlc);
                cmd.Connection = sqlc;
                cmd.CommandText = sql;
                // No parameters are added, because this SQL has none.
                dr = cmd.ExecuteReader();
                try
                {
                    while (dr.Read())
                    {
                        row = ds.Tables["Detalle"].NewRow();
                        row["Campo6"] = dr["NUMFACTURA"];
                        row["Campo1"] = dr["NUMSUCURSAL"];
                        row["Campo5"] = dr["CLIENTE"];
                        row["Campo3"] = dr["NUMCOMPROBANTE"];
                        row["Campo4"] = dr["TIPOCOMPROBANTE"];
                        row["Campo7"] = dr["SUCURSAL"];
                        row["Campo8"] = dr["CODIGO"];
                        row["Campo2"] = dr["FECHAVENTA"];
                        row["Campo9"] = dr["NUMVENDEDOR"];
                        row["Campo10"] = dr["DESVENDEDOR"];
                        // Only the invoice total is carried into the row, using the same rate
                        // conversion and rounding as the per-product report.
                        if (Operators.ConditionalCompareObjectEqual(MonedaInforme, dr["CODMONEDA"], false))
                            row["Numero4"] = dr["IMPORTETOTALFACTURA"];
                        else
                            row["Numero4"] = Math.Round(Conversions.ToDecimal(Operators.DivideObject(
                                Operators.MultiplyObject(dr["IMPORTETOTALFACTURA"], dr["COTIZACION1"]), CotizacionMonedaInf)), candecimales);
                        ds.Tables["Detalle"].Rows.Add(row);
                    }
                    // The header also records the seller and client-type bounds exactly as the
                    // caller passed them.
                    row = ds.Tables["Cabecera"].NewRow();
                    row["Numero1"] = titulo;
                    row["Campo1"] = empDescripcion;
                    row["Campo2"] = Strings.RTrim(DesdeSucursal) + " " + Strings.RTrim(DesSuc1);
                    row["Campo3"] = Strings.RTrim(HastaSucursal) + " " + Strings.RTrim(DesSuc2);
                    row["Campo4"] = DesdeNumero;
                    row["Campo5"] = HastaNumero;
                    row["Campo6"] = Strings.RTrim(DesdeComprobante) + " " + Strings.RTrim(DesComprobante1);
                    row["Campo7"] = Strings.RTrim(HastaComprobante) + " " + Strings.RTrim(DesComprobante2);
                    row["Campo8"] = DesdeFecha;
                    row["Campo9"] = desmoneda;
                    row["Campo11"] = HastaFecha;
                    row["Campo13"] = desdeVendedor;
                    row["Campo14"] = hastaVendedor;
                    row["Campo15"] = desdeTipoCliente;
                    row["Campo16"] = hastaTipoCliente;
                    ds.Tables["Cabecera"].Rows.Add(row);
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    Interaction.MsgBox("Error\r\n" + ex.Message);
                    ProjectData.ClearProjectError();
                }
                finally
                {
                    // The reader and connection are closed here whether or not the loop threw.
                    dr.Close();
                    sqlc.Close();
                    ser.Cerrar(ref sqlc);
                }
            }
            catch (Exception ex)
            {
                // This catches errors raised before the reader was opened. The error is shown and
                // ds is still returned.
                ProjectData.SetProjectError(ex);
                Interaction.MsgBox("Error\r\n" + ex.Message);
                ProjectData.ClearProjectError();
                ser.Cerrar(ref sqlc);
            }
            return ds;
        }
    }
}
