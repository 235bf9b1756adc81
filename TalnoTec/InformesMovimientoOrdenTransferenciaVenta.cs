/*
 * Produces three movement reports (purchase order lines, branch-to-branch transfers and sales) by
 * filling the Detalle and Cabecera tables of ds. Each method empties ds and builds a SELECT
 * filtered by empCodigo followed by the caller's condiciones. It then loads the XML at direccion,
 * calls ser.Abrir on sqlc, points cmd at that connection and SQL, and copies each reader row into
 * a new Detalle row, converting amounts into the requested report currency. After the loop a
 * Cabecera row receives the filter captions and the titulo byte, and ser.Cerrar runs in finally.
 * ds, cmd, dr, row and sql are not declared in these methods, so whatever one call leaves in them
 * is where the next call starts.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using BD;
using Funcion;

namespace TalnoTec
{
    public partial class Informes
    {
        #region RegistrarMovimientos Informe x Productos
        /// <summary>
        /// Lists purchase order detail lines ordered by branch number, product code, voucher type
        /// and order number. Each line carries the quantity, the authorised quantity (0 when null),
        /// the total in the order's currency and a total in the report currency. On failure a
        /// message box shows the exception and the partly filled ds is returned.
        /// </summary>
        public DataSet InfMovimientoOrden(long moneda_informe, string moneda_descripcion, decimal cotizacion, int candecimales, string sucursal_desde,
                                          string suc_descripcion_desde, string sucursal_hasta, string suc_descripcion_hasta, string codigo_desde,
                                          string cod_descripcion_desde, string codigo_hasta, string cod_descripcion_hasta, string comprobante_desde,
                                          string comprobante_descripcion_desde, string comprobante_hasta, string comprobante_descripcion_hasta,
                                          string producto_desde, string producto_descripcion_desde, string producto_hasta,
                                          string producto_descripcion_hasta, string moneda_desde, string moneda_descripcion_desde,
                                          string moneda_hasta, string moneda_descripcion_hasta, string fecha_desde, string fecha_hasta,
                                          string condiciones, Byte titulo)
        {
            // Clear removes all rows from every table in ds, so rows from an earlier report are
            // not mixed into this one.
            ds.Clear();

            sql = "";
            // TOTALINFORME is computed by SQL as quantity × cost × the order's COTIZACION1, so the
            // C# code only has to divide by the report rate. A space separates empCodigo from
            // condiciones, and the ORDER BY text starts with spaces, so the fragment needs neither
            // a leading nor a trailing space.
            sql = " SELECT RTRIM(P.CODIGOBARRA) AS CODIGO, RTRIM(P.DESPRODUCTO) AS DESCRIPCION, " + 
                "  RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS SUCURSAL, " + 
                "  RTRIM(PRO.NUMPROVEEDOR) AS NUMPROVEEDOR, " + 
                "  RTRIM(PRO.APELLIDO)+' '+RTRIM(PRO.NOMBRE) AS PROVEEDOR, " + 
                "  RTRIM(TC.NUMTIPOCOMPRO) AS TIPOCOMPROBANTE, " + 
                "  RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTE, " + 
                "  RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS MONEDA, " + 
                "  RTRIM(OC.NUMORDENCOMPRA) AS NROORDEN, " + 
                "  OC.CODMONEDA AS CODMONEDA, OC.COTIZACION1 AS COTIZACION, " + 
                "  OC.COTIZACION2 AS COTIZACION2, " + 
                "  CONVERT(VARCHAR(10),OC.FECHAORDEN,103) AS FECHAORDEN, " + 
                "  OCD.CANTIDAD AS CANTIDAD, OCD.COSTO AS COSTO, " + 
                "  ISNULL(OCD.CANTIDADAUTORI,0) AS CANTAUTORIZADA, " + 
                "  (OCD.CANTIDAD*OCD.COSTO) AS TOTAL, " + 
                "  ((OCD.CANTIDAD*OCD.COSTO)*OC.COTIZACION1) AS TOTALINFORME " + 
                "  FROM ORDENCOMPRA OC " + 
                "  INNER JOIN ORDENCOMPRADETALLE OCD ON OC.CODORDENCOMPRA = OCD.CODORDENCOMPRA " + 
                "  INNER JOIN PRODUCTOS P ON P.CODPRODUCTO = OCD.CODPRODUCTO " + 
                "  INNER JOIN SUCURSAL S ON S.CODSUCURSAL = OC.CODSUCURSAL " + 
                "  INNER JOIN PROVEEDOR PRO ON PRO.CODPROVEEDOR = OC.CODPROVEEDOR " + 
                "  INNER JOIN TIPOCOMPROBANTE TC ON TC.CODCOMPROBANTE = OC.CODCOMPROBANTE " + 
                "  INNER JOIN MONEDA M ON M.CODMONEDA = OC.CODMONEDA " + 
                "  WHERE OC.CODEMPRESA = " + empCodigo + " " + condiciones + 
                "  ORDER BY NUMSUCURSAL, CODIGO, TIPOCOMPROBANTE, NROORDEN ";

            try
            {
                // The XML is loaded inside the try, so a missing or unreadable file is shown in a
                // message box instead of reaching the caller.
                ds.ReadXml(direccion);

                ser.Abrir(ref sqlc);
                // The same cmd is re-pointed at the current connection and SQL on every call; it
                // is not recreated.
                cmd.Connection = sqlc;
                cmd.CommandText = sql;
                dr = cmd.ExecuteReader();

                while (dr.Read())
                {
                    row = ds.Tables["Detalle"].NewRow();
                    row["Campo1"] = dr["SUCURSAL"];
                    row["Campo2"] = dr["FECHAORDEN"];
                    row["Campo3"] = dr["TIPOCOMPROBANTE"];
                    row["Campo4"] = dr["NROORDEN"];
                    row["Campo5"] = dr["PROVEEDOR"];
                    row["Campo6"] = dr["MONEDA"];
                    row["Campo9"] = dr["NUMMONEDA"];
                    row["Numero4"] = dr["COTIZACION"];
                    row["Campo7"] = dr["CODIGO"];
                    row["Campo8"] = dr["DESCRIPCION"];
                    row["Numero5"] = dr["CANTIDAD"];
                    row["Numero6"] = dr["CANTAUTORIZADA"];
                    row["Numero7"] = dr["TOTAL"];

                    // Orders already in the report currency take TOTAL unchanged and unrounded.
                    // Others divide TOTALINFORME by cotizacion and round to candecimales. Example:
                    // CANTIDAD 10, COSTO 5 and COTIZACION1 7000 give TOTALINFORME 350000; with
                    // cotizacion 7000 and 2 decimals, Numero8 is 50.00. A zero cotizacion throws
                    // DivideByZeroException into the catch.
                    if (moneda_informe == Convert.ToInt64(dr["CODMONEDA"]))
                        row["Numero8"] = dr["TOTAL"];
                    else
                        row["Numero8"] = Math.Round(Convert.ToDecimal(dr["TOTALINFORME"]) / cotizacion, candecimales);

                    ds.Tables["Detalle"].Rows.Add(row);
                }

                // The header holds only the caption strings of each range, together with the
                // report currency caption in Campo28 and its rate in Campo29.
                row = ds.Tables["Cabecera"].NewRow();
                row["Numero1"] = titulo;
                row["Campo1"] = empDescripcion;
                row["Campo16"] = suc_descripcion_desde;
                row["Campo17"] = suc_descripcion_hasta;
                row["Campo18"] = cod_descripcion_desde;
                row["Campo19"] = cod_descripcion_hasta;
                row["Campo24"] = comprobante_descripcion_desde;
                row["Campo25"] = comprobante_descripcion_hasta;
                row["Campo20"] = producto_descripcion_desde;
                row["Campo21"] = producto_descripcion_hasta;
                row["Campo26"] = moneda_descripcion_desde;
                row["Campo27"] = moneda_descripcion_hasta;
                row["Campo14"] = fecha_desde;
                row["Campo15"] = fecha_hasta;
                row["Campo28"] = moneda_descripcion;
                row["Campo29"] = cotizacion;
                ds.Tables["Cabecera"].Rows.Add(row);
            }
            catch (Exception e)
            {
                Microsoft.VisualBasic.Interaction.MsgBox(e.ToString());
            }
            finally
            {
                ser.Cerrar(ref sqlc);
            }

            return ds;
        }
        #endregion

        #region Informe Movimientos x transferencias
        public DataSet InfMovimientoTransferencias(long codMoneda, string moneda_informe, string cotizacion, int canDecimales, string sucursal_desde_origen,
                                                   string suc_descripcion_desde_origen, string sucursal_hasta_origen, string suc_descripcion_hasta_origen, string sucursal_desde_destino, string suc_descripcion_desde_destino,
                                                   string sucursal_hasta_destino, string suc_descripcion_hasta_destino, string producto_desde, string producto_descripcion_desde,
                                                   string producto_hasta, string producto_descripcion_hasta, string fecha_desde, string fecha_hasta, string condiciones,
                                                   Byte titulo)
        {
            ds.Clear();
            sql = "";
            // SUCURSAL is joined twice, as SO for T.CODSUCURSAL and as SD for T.SUCURSALDESTINO,
            // so each row carries both branches. condiciones is followed by "ORDER BY" with no
            // space, so a non-empty fragment must end with whitespace.
            sql =  "SELECT RTRIM(SO.NUMSUCURSAL) AS NUMSUCURSALORIGEN, RTRIM(SO.DESSUCURSAL) AS SUCURSALORIGEN, " + 
                    "RTRIM(SD.NUMSUCURSAL) AS NUMSUCURSALDESTINO, " + 
                    "RTRIM(SD.DESSUCURSAL) AS SUCURSALDESTINO, " + 
                    "CONVERT(VARCHAR(10),T.FECHATRANSFERENCIA,103) AS FECHATRANSFERENCIA, " + 
                    "RTRIM(TC.NUMTIPOCOMPRO) AS NUMCOMPROBANTE, RTRIM(TC.DESCOMPROBANTE) AS TIPOCOMPROBANTE, " + 
                    "RTRIM (T.NUMTRANSFERENCIA) AS NUMERO, " + 
                    "M.CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS MONEDA, " + 
                    "T.COTIZACION1 AS COTIZACION, RTRIM(P.CODIGOBARRA) AS CODIGO, " + 
                    "RTRIM(P.DESPRODUCTO) AS DESCRIPCION, TD.CANTIDADTRANFERENCIA AS CANTIDAD, " + 
                    "TD.COSTOULTIMO AS COSTOULTIMO, TD.COSTOPROMEDIO AS COSTOPROMEDIO " + 
                    "FROM TRANFERENCIA T " + 
                    "INNER JOIN SUCURSAL SO ON T.CODSUCURSAL = SO.CODSUCURSAL " + 
                    "INNER JOIN SUCURSAL SD ON T.SUCURSALDESTINO = SD.CODSUCURSAL " + 
                    "INNER JOIN TIPOCOMPROBANTE TC ON T.CODCOMPROBANTE = TC.CODCOMPROBANTE " + 
                    "INNER JOIN MONEDA M ON T.CODMONEDA = M.CODMONEDA " + 
                    "INNER JOIN TRANSFERENCIASDETALLE TD ON T.CODTRANSFERENCIA = TD.CODTRANSFERENCIA " + 
                    "INNER JOIN PRODUCTOS P ON TD.CODPRODUCTO = P.CODPRODUCTO " + 
                    "WHERE T.CODEMPRESA = " + empCodigo + " " + condiciones + 
                    "ORDER BY NUMSUCURSALORIGEN, NUMSUCURSALDESTINO, P.CODIGOBARRA, M.NUMMONEDA, NUMCOMPROBANTE, NUMERO ";

            try
            {
                ds.ReadXml(direccion);

                ser.Abrir(ref sqlc);
                cmd.Connection = sqlc;
                cmd.CommandText = sql;
                dr = cmd.ExecuteReader();

                while (dr.Read())
                {
                    row = ds.Tables["Detalle"].NewRow();
                    row["Campo1"] = dr["NUMSUCURSALORIGEN"];
                    row["Campo15"] = dr["SUCURSALORIGEN"];
                    row["Campo14"] = dr["NUMSUCURSALDESTINO"];
                    row["Campo16"] = dr["SUCURSALDESTINO"];
                    row["Campo2"] = dr["FECHATRANSFERENCIA"];
                    row["Campo3"] = dr["NUMCOMPROBANTE"];
                    row["Campo4"] = dr["NUMERO"];
                    row["Campo6"] = dr["MONEDA"];
                    row["Campo9"] = dr["NUMMONEDA"];
                    row["Numero4"] = dr["COTIZACION"];
                    row["Campo7"] = dr["CODIGO"];
                    row["Campo8"] = dr["DESCRIPCION"];
                    row["Numero5"] = dr["CANTIDAD"];
                    // Numero6 holds the average cost, and Numero7 the unrounded line value
                    // (quantity × average cost) in the transfer's own currency.
                    row["Numero6"] = dr["COSTOPROMEDIO"];
                    row["Numero7"] = Convert.ToDecimal(dr["CANTIDAD"]) * Convert.ToDecimal(dr["COSTOPROMEDIO"]);

                    // Same-currency lines round quantity × average cost in decimal. Other lines
                    // multiply by the transfer's COTIZACION, convert to double and divide by the
                    // parsed report rate before rounding. Example: CANTIDAD 4, COSTOPROMEDIO 25,
                    // COTIZACION 7000, cotizacion "1" and 0 decimals give 700000. The division is
                    // done in double, so a cotizacion of "0" does not throw at that point.
                    if (codMoneda == Convert.ToInt64(dr["CODMONEDA"]))
                        row["Numero8"] = Math.Round(Convert.ToDecimal(dr["CANTIDAD"]) * Convert.ToDecimal(dr["COSTOPROMEDIO"]),
                            canDecimales);
                    else
                    {
                        row["Numero8"] = Math.Round(Convert.ToDouble(Convert.ToDecimal(dr["CANTIDAD"]) *
                        Convert.ToDecimal(dr["COSTOPROMEDIO"]) * Convert.ToDecimal(dr["COTIZACION"])) /
                        Convert.ToDouble(cotizacion), canDecimales);
                    }
                    ds.Tables["Detalle"].Rows.Add(row);

                }

                // The header keeps both codes and captions for the origin and destination ranges,
                // the currency caption in Campo28 and the rate string in Campo29. DataRow lookup
                // by column name falls back to a case-insensitive match, so "campo13" resolves to
                // Campo13 when no column with that exact case exists.
                row = ds.Tables["Cabecera"].NewRow();
                row["Numero1"] = titulo;
                row["Campo1"] = empDescripcion;
                row["Campo2"] = sucursal_desde_origen;
                row["Campo16"] = suc_descripcion_desde_origen;
                row["Campo3"] = sucursal_hasta_origen;
                row["Campo10"] = sucursal_desde_destino;
                row["Campo11"] = suc_descripcion_desde_destino;
                row["Campo12"] = sucursal_hasta_destino;
                row["Campo17"] = suc_descripcion_hasta_origen;
                row["campo13"] = suc_descripcion_hasta_destino;
                row["Campo4"] = producto_desde;
                row["Campo18"] = producto_descripcion_desde;
                row["Campo5"] = producto_hasta;
                row["Campo19"] = producto_descripcion_hasta;
                row["Campo14"] = fecha_desde;
                row["Campo15"] = fecha_hasta;
                row["Campo28"] = moneda_informe;
                row["Campo29"] = cotizacion;
                ds.Tables["Cabecera"].Rows.Add(row);
            }
            catch (Exception e)
            {
                Microsoft.VisualBasic.Interaction.MsgBox(e.ToString());
            }
            finally
            {
                ser.Cerrar(ref sqlc);
            }
            return ds;
        }
        #endregion


        #region Informe Movimientos x Ventas
        /// <summary>
        /// Lists sale detail lines with V.ESTADO equal to 0, ordered by branch, product code,
        /// currency, sale date and voucher. Each line carries the gross and net prices, the
        /// discount, the commission percentage and the payment modality. The inner joins to
        /// FAMILIA, LINEA and RUBRO add no columns, but they drop products without a matching
        /// family, line or rubro, and they let condiciones filter on those tables.
        /// </summary>
        public DataSet InfMovimientoVenta(long codMoneda, string moneda_informe, string cotizacion, int canDecimales, string sucursal_desde, string suc_descripcion_desde,
                                          string sucursal_hasta, string suc_descripcion_hasta, string cliente_desde, string cli_descripcion_desde,
                                          string cliente_hasta, string cli_descripcion_hasta, string vendedor_desde, string vend_descripcion_desde,
                                          string vendedor_hastas, string vend_descripcion_hasta, string producto_desde, string producto_descripcion_desde,
                                          string producto_hasta, string producto_descripcion_hasta, string fecha_desde, string fecha_hasta,
                                          string condiciones, Byte titulo, Byte tipoVenta, Byte modalidad)
        {
            ds.Clear();

            sql = "";
            // MONTODESCUENTO is gross price × quantity × [DESC] ÷ 100; for example, price 50,
            // quantity 4 and DESC 10 give 20. MONTODESCUENTOINFORME is the same amount multiplied
            // by the sale's COTIZACION1. DESC is bracketed because it is a reserved word in T-SQL.
            sql =  " SELECT RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS SUCURSAL, " + 
                    " CONVERT(VARCHAR(10),V.FECHAVENTA,103) AS FECHAVENTA, V.MODALIDADPAGO, " + 
                    " RTRIM(T.DESCOMPROBANTE) AS TIPOCOMPROBANTE, RTRIM (V.NUMVENTA) AS NROCOMPROBANTE, " + 
                    " RTRIM(RTRIM(CL.APELLIDO)+' '+RTRIM(CL.NOMBRE))AS CLIENTE, RTRIM(VE.DESVENDEDOR) AS VENDEDOR, " + 
                    " V.COTIZACION1 AS COTIZACION, RTRIM(P.CODIGOBARRA) AS CODIGO, RTRIM(P.DESPRODUCTO) AS DESCRIPCION, " + 
                    " VD.CANTIDADVENTA AS CANTIDAD, VD.PRECIOVENTABRUTO AS PRECIOVENTABRUTO, " + 
                    " VD.PRECIOVENTANETO AS PRECIOVENTANETO, ISNULL(Vd.PORCENCOMI,0) AS PROMEDIOCOMISION, " + 
                    " ((VD.PRECIOVENTABRUTO * VD.CANTIDADVENTA * VD.[DESC]) / 100) AS MONTODESCUENTO, " + 
                    " ((VD.PRECIOVENTABRUTO * VD.CANTIDADVENTA * VD.[DESC] * V.COTIZACION1) / 100) AS MONTODESCUENTOINFORME, " + 
                    " RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS MONEDA, M.CODMONEDA AS CODMONEDA " + 
                    " FROM VENTAS V " + 
                    " INNER JOIN CLIENTES CL ON V.CODCLIENTE = CL.CODCLIENTE " + 
                    " INNER JOIN MONEDA M ON V.CODMONEDA = M.CODMONEDA " + 
                    " INNER JOIN TIPOCOMPROBANTE T ON V.CODCOMPROBANTE = T.CODCOMPROBANTE " + 
                    " INNER JOIN SUCURSAL S ON V.CODSUCURSAL = S.CODSUCURSAL " + 
                    " INNER JOIN VENDEDOR VE ON V.CODVENDEDOR = VE.CODVENDEDOR " + 
                    " INNER JOIN VENTASDETALLE VD ON V.CODVENTA = VD.CODVENTA " + 
                    " INNER JOIN PRODUCTOs P ON VD.CODPRODUCTO = P.CODPRODUCTO " + 
                    " INNER JOIN FAMILIA F ON F.CODFAMILIA = P.CODFAMILIA " + 
                    " INNER JOIN LINEA L ON P.CODLINEA = L.CODLINEA " + 
                    " INNER JOIN RUBRO R ON P.CODRUBRO = R.CODRUBRO " + 
                    " WHERE V.ESTADO = 0 " +
                    " AND V.CODEMPRESA = " + empCodigo + " " + condiciones + 
                    "  ORDER BY NUMSUCURSAL, CODIGO, NUMMONEDA, CAST(FECHAVENTA AS DATETIME), TIPOCOMPROBANTE, NROCOMPROBANTE ";

            try
            {
                ds.ReadXml(direccion);

                ser.Abrir(ref sqlc);
                cmd.Connection = sqlc;
                cmd.CommandText = sql;
                dr = cmd.ExecuteReader();

                while (dr.Read())
                {
                    row = ds.Tables["Detalle"].NewRow();
                    row["Campo1"] = dr["NUMSUCURSAL"];
                    row["Campo11"] = dr["SUCURSAL"];
                    row["Campo10"] = dr["CODIGO"];
                    row["Campo6"] = dr["DESCRIPCION"];
                    row["Campo8"] = dr["NUMMONEDA"];
                    row["Campo9"] = dr["MONEDA"];
                    row["Campo4"] = dr["NROCOMPROBANTE"];
                    row["Campo3"] = dr["TIPOCOMPROBANTE"];
                    row["Campo5"] = dr["CLIENTE"];
                    row["Campo7"] = dr["VENDEDOR"];
                    row["Campo2"] = dr["FECHAVENTA"];
                    row["Numero1"] = dr["CANTIDAD"];
                    row["Numero2"] = dr["PRECIOVENTABRUTO"];
                    row["Numero3"] = dr["PRECIOVENTANETO"];
                    // Numero4 is the gross line amount in the sale's own currency, computed in
                    // decimal.
                    row["Numero4"] = Convert.ToDecimal(dr["CANTIDAD"]) * Convert.ToDecimal(dr["PRECIOVENTABRUTO"]);
                    row["Numero5"] = dr["MONTODESCUENTO"];

                    // Same-currency sales copy the gross amount and the discount unchanged. Other
                    // sales convert both with the sale's rate and divide by the parsed report rate
                    // in double, without rounding. Example: quantity 2, gross price 3500,
                    // COTIZACION 1 and cotizacion "7000" give Numero6 = 1.
                    if (codMoneda == Convert.ToInt64(dr["CODMONEDA"]))
                    {
                        row["Numero6"] = Convert.ToDecimal(dr["CANTIDAD"]) * Convert.ToDecimal(dr["PRECIOVENTABRUTO"]);
                        row["Numero7"] = dr["MONTODESCUENTO"];
                    }
                    else
                    {
                        row["Numero6"] = Convert.ToDouble(Convert.ToDecimal(dr["CANTIDAD"]) *
                        Convert.ToDecimal(dr["PRECIOVENTABRUTO"]) * Convert.ToDecimal(dr["COTIZACION"])) /
                        Convert.ToDouble(cotizacion);

                        row["Numero7"] = Convert.ToDouble(dr["MONTODESCUENTOINFORME"]) /
                        Convert.ToDouble(cotizacion);
                    }
 
                    row["Numero8"] = dr["PROMEDIOCOMISION"];

                    // MODALIDADPAGO 0 is shown as CONTADO; every other value is shown as CRÉDITO.
                    if (Convert.ToInt32(dr["MODALIDADPAGO"]) == 0)
                        row["Campo12"] = "CONTADO";
                    else
                    {
                        row["Campo12"] = "CRÉDITO";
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
                row["Campo20"] = vend_descripcion_desde;
                row["Campo21"] = vend_descripcion_hasta;
                row["Campo22"] = producto_descripcion_desde;
                row["Campo23"] = producto_descripcion_hasta;
                row["Campo24"] = fecha_desde;
                row["Campo25"] = fecha_hasta;
                row["Campo14"] = moneda_informe;
                row["Numero2"] = cotizacion;
                if (tipoVenta == 1)
                    row["campo3"] = "Minorista";
                else
                    if (tipoVenta == 2)
                        row["campo3"] = "Mayorista";

                if (modalidad == 1)
                    row["campo4"] = "CONTADO";
                else
                    if (modalidad == 2)
                        row["campo4"] = "CRÉDITO";
                    else
                    {
                        row["campo4"] = "TODOS";
                    }
                ds.Tables["Cabecera"].Rows.Add(row);
            }
            catch (Exception e)
            {
                Microsoft.VisualBasic.Interaction.MsgBox(e.ToString());
            }
            finally
            {
                ser.Cerrar(ref sqlc);
            }
            return ds;
        }
        #endregion
    }
}
