/*
 * Builds two monthly reports of production intake as DataSets. Each DataSet's tables are loaded
 * from the XML at direccion, then filled with one "Detalle" row per intake detail line and a
 * single "Cabecera" row of filter captions. Both methods follow the same sequence: load the XML,
 * call ser.Abrir on sqlc, run a SELECT filtered by empCodigo plus the caller's condiciones
 * fragment, convert each line's amounts into the report currency, and call ser.Cerrar in finally.
 * The first groups lines by month and inventory account; the second lists them by month, product
 * and voucher with unit cost. Each call creates its own DataSet, so separate calls never share
 * rows.
 */
using Microsoft.VisualBasic;
using System;
using System.Data;
using System.Data.SqlClient;
using System.Windows.Forms;
using System.Drawing.Printing;


namespace TalnoTec
{
    public partial class Informes
    {

        #region INFORME RESUMEN DE INGRESO DE PRODUCCIÓN POR MES
        /// <summary>
        /// Detalle rows arrive sorted by month number, account number and barcode. Only MONTH() is
        /// used, so a date range that crosses a year boundary puts the same month of both years
        /// together. If anything inside the try fails, a message box shows the exception and the
        /// DataSet is still returned, with whatever Detalle rows were already added and no Cabecera
        /// row.
        /// </summary>
        public DataSet infResumenIngresoProduccionMensual(string desdeSucursal, string hastaSucursal, string desdeFecha, string hastaFecha, string desdeMoneda,
                                                      string hastaMoneda, System.Int64 codMoneda, string MonedaInforme, string desMonedaInforme,
                                                      decimal CotizacionMonedaInf, int decimalMonedaInf, string condiciones, string desdeComprobante, string hastaComprobante,
                                                      byte formato, string desdeCuenta, string hastaCuenta, string desdeProducto, string hastaProducto)
        {
            // ReadXml and ser.Abrir run before the try, so an error in either one propagates to
            // the caller instead of being shown in a message box.
            DataSet ds = new DataSet();
            ds.ReadXml(direccion);

            ser.Abrir(ref sqlc);
            sql = "";
            // The LEFT JOIN keeps products with no CUENTAMERCADERIA. ISNULL gives them account '0'
            // and the description "SIN CUENTA - " plus the product name, so each such product
            // forms its own group under account '0'. condiciones is appended right after empCodigo
            // with no separator, so it must begin with a space, such as " AND ...".
            sql = " SELECT MONTH(IP.FECHACOMPROBANTE) AS MES, " +
                  " ISNULL(RTRIM(PL.NUMPLANCUENTA), '0') AS NUMPLANCUENTA, ISNULL(RTRIM(PL.DESPLANCUENTA), 'SIN CUENTA - ' + RTRIM(P.DESPRODUCTO)) AS DESPLANCUENTA, " +
                  " M.CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, IP.COTIZACION1 AS COTIZACION, " +
                  " IPD.CANTIDAD AS CANTIDAD, " +
                  " (IPD.COSTO * IPD.CANTIDAD) AS TOTAL, " +
                  " RTRIM(P.CODIGOBARRA) AS CODIGOBARRA, RTRIM(P.DESPRODUCTO) AS PRODUCTO " +
                  " FROM PRODUCCIONINGRESOPRODUCTO IP INNER JOIN TIPOCOMPROBANTE TC ON IP.CODCOMPROBANTE = TC.CODCOMPROBANTE " +
                  " INNER JOIN SUCURSAL S ON IP.CODSUCURSAL = S.CODSUCURSAL " +
                  " INNER JOIN MONEDA M ON IP.CODMONEDA = M.CODMONEDA " +
                  " INNER JOIN PRODUCCIONINGRESOPRODUCTODET IPD ON IP.CODINGRESOPROTER = IPD.CODINGRESOPROTER " +
                  " INNER JOIN PRODUCTOS P ON IPD.CODPRODUCTO = P.CODPRODUCTO " +
                  " LEFT OUTER JOIN PLANCUENTAS PL ON PL.CODPLANCUENTA = P.CUENTAMERCADERIA " +
                  " WHERE IP.CODEMPRESA = " + empCodigo + condiciones +
                  " ORDER BY MES, NUMPLANCUENTA, CODIGOBARRA "; 
            try
            {
                cmd = new SqlCommand(sql, sqlc);
                dr = cmd.ExecuteReader();
                while (dr.Read())
                {
                    row = ds.Tables["Detalle"].NewRow();
                    // MONTH() yields 1 to 12. The number is passed by reference to
                    // funcion.textomes, and its result is stored as the month caption in Campo1.
                    int mes = Convert.ToInt32(dr["MES"]);
                    row["Campo1"] = funcion.textomes(ref mes);
                    row["Campo3"] = dr["NUMPLANCUENTA"];
                    row["Campo4"] = dr["DESPLANCUENTA"];
                    row["Campo5"] = dr["CODIGOBARRA"];
                    row["Campo6"] = dr["PRODUCTO"];
                    row["Numero1"] = dr["CANTIDAD"];
                    // Lines already in the report currency keep TOTAL unchanged. Other lines are
                    // converted as TOTAL × COTIZACION ÷ CotizacionMonedaInf, rounded to
                    // decimalMonedaInf places. Example: TOTAL 150, COTIZACION 7200, report rate 1
                    // and 0 decimals give 1080000. A zero CotizacionMonedaInf throws
                    // DivideByZeroException, which ends the loop in the catch.
                    if (codMoneda == Convert.ToInt64(dr["CODMONEDA"]))
                        row["Numero2"] = dr["TOTAL"];
                    else
                        row["Numero2"] = Math.Round((Convert.ToDecimal(dr["TOTAL"]) * Convert.ToDecimal(dr["COTIZACION"])) / CotizacionMonedaInf, decimalMonedaInf);
                    ds.Tables["Detalle"].Rows.Add(row);
                }

                row = ds.Tables["Cabecera"].NewRow();
                row["Campo1"] = empDescripcion;
                row["Campo2"] = desdeSucursal;
                row["Campo3"] = hastaSucursal;
                row["Campo4"] = desdeFecha;
                row["Campo5"] = hastaFecha;
                row["Campo6"] = desdeComprobante;
                row["Campo7"] = hastaComprobante;
                row["Campo10"] = desdeMoneda;
                row["Campo11"] = hastaMoneda;
                row["Campo12"] = desMonedaInforme;
                row["Campo15"] = desdeCuenta;
                row["Campo16"] = hastaCuenta;
                row["Campo17"] = desdeProducto;
                row["Campo18"] = hastaProducto;
                row["Numero1"] = formato;
                ds.Tables["Cabecera"].Rows.Add(row);
            }
            catch (Exception ex)
            {
                Interaction.MsgBox(ex.ToString(), MsgBoxStyle.OkOnly);
            }
            finally
            {
                if (dr != null)
                    dr.Close();
                ser.Cerrar(ref sqlc);
            }

            return ds;
        }
        #endregion

        #region INFORME INGRESO DE PRODUCCIÓN MENSUAL BALANCEADO
        /// <summary>
        /// Follows the same flow as the monthly summary but without the account join. Detalle rows
        /// are ordered by month number, barcode, voucher type and voucher number, and each row also
        /// carries the voucher caption, the date and the unit cost.
        /// </summary>
        public DataSet infIngresoMensualBalanceado(string desdeSucursal, string hastaSucursal, string desdeFecha, string hastaFecha, string desdeMoneda,
                                               string hastaMoneda, System.Int64 codMoneda, string MonedaInforme, string desMonedaInforme,
                                               decimal CotizacionMonedaInf, int decimalMonedaInf, string condiciones, string desdeComprobante, string hastaComprobante,
                                               byte formato, string desdeProducto, string hastaProducto)
        {
            DataSet ds = new DataSet();
            ds.ReadXml(direccion);

            ser.Abrir(ref sqlc);
            sql = "";

            // COMPROBANTE is built as "type - number". FECHA is produced by CONVERT style 103 as
            // dd/mm/yyyy text, so the report receives the date as a string, not as a date value.
            sql = " SELECT MONTH(IP.FECHACOMPROBANTE) AS MES, CONVERT(VARCHAR(10), IP.FECHACOMPROBANTE, 103) AS FECHA, " +
                  " M.CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, IP.COTIZACION1 AS COTIZACION, " +
                  " IPD.CANTIDAD AS CANTIDAD, IPD.COSTO, " +
                  " (IPD.COSTO * IPD.CANTIDAD) AS TOTAL, " +
                  " RTRIM(P.CODIGOBARRA) AS CODIGOBARRA, RTRIM(P.DESPRODUCTO) AS PRODUCTO, " +
                  " RTRIM(TC.NUMTIPOCOMPRO) + ' - ' + RTRIM(IP.NUMCOMPROBANTE) AS COMPROBANTE " +
                  " FROM PRODUCCIONINGRESOPRODUCTO IP INNER JOIN TIPOCOMPROBANTE TC ON IP.CODCOMPROBANTE = TC.CODCOMPROBANTE " +
                  " INNER JOIN MONEDA M ON IP.CODMONEDA = M.CODMONEDA " +
                  " INNER JOIN PRODUCCIONINGRESOPRODUCTODET IPD ON IPD.CODINGRESOPROTER = IP.CODINGRESOPROTER " +
                  " INNER JOIN SUCURSAL S ON IP.CODSUCURSAL = S.CODSUCURSAL " +
                  " INNER JOIN PRODUCTOS P ON IPD.CODPRODUCTO = P.CODPRODUCTO " +
                  " WHERE IP.CODEMPRESA = " + empCodigo + condiciones +
                  " ORDER BY MES, CODIGOBARRA, TC.NUMTIPOCOMPRO, IP.NUMCOMPROBANTE "; 
            try
            {
                cmd = new SqlCommand(sql, sqlc);
                dr = cmd.ExecuteReader();
                while (dr.Read())
                {
                    row = ds.Tables["Detalle"].NewRow();
                    int mes = Convert.ToInt32(dr["MES"]);
                    row["Campo1"] = funcion.textomes(ref mes);
                    row["Campo2"] = dr["COMPROBANTE"];
                    row["Campo3"] = dr["FECHA"];
                    row["Campo5"] = dr["CODIGOBARRA"];
                    row["Campo6"] = dr["PRODUCTO"];
                    row["Numero1"] = dr["CANTIDAD"];
                    // TOTAL and the unit COSTO are converted and rounded separately, so Numero2
                    // can differ from Numero1 × Numero3. Example: CANTIDAD 3, COSTO 1, COTIZACION
                    // 1, report rate 3 and 2 decimals give Numero3 0.33 but Numero2 1.00, while 3
                    // × 0.33 is 0.99.
                    if (codMoneda == Convert.ToInt64(dr["CODMONEDA"]))
                    {
                        row["Numero2"] = dr["TOTAL"];
                        row["Numero3"] = dr["COSTO"];
                    }
                    else
                    {
                        row["Numero2"] = Math.Round((Convert.ToDecimal(dr["TOTAL"]) * Convert.ToDecimal(dr["COTIZACION"])) / CotizacionMonedaInf, decimalMonedaInf);
                        row["Numero3"] = Math.Round((Convert.ToDecimal(dr["COSTO"]) * Convert.ToDecimal(dr["COTIZACION"])) / CotizacionMonedaInf, decimalMonedaInf);
                    }
                    ds.Tables["Detalle"].Rows.Add(row);
                }

                row = ds.Tables["Cabecera"].NewRow();
                row["Campo1"] = empDescripcion;
                row["Campo2"] = desdeSucursal;
                row["Campo3"] = hastaSucursal;
                row["Campo4"] = desdeFecha;
                row["Campo5"] = hastaFecha;
                row["Campo6"] = desdeComprobante;
                row["Campo7"] = hastaComprobante;
                row["Campo10"] = desdeMoneda;
                row["Campo11"] = hastaMoneda;
                row["Campo12"] = desMonedaInforme;
                row["Campo17"] = desdeProducto;
                row["Campo18"] = hastaProducto;
                row["Numero1"] = formato;
                ds.Tables["Cabecera"].Rows.Add(row);
            }
            catch (Exception ex)
            {
                Interaction.MsgBox(ex.ToString(), MsgBoxStyle.OkOnly);
            }
            finally
            {
                if (dr != null)
                    dr.Close();
                ser.Cerrar(ref sqlc);
            }

            return ds;
        }
        #endregion
    }
}
