/*
 * Produces three production reports in ds: a printout of one production order with its raw
 * materials, a listing of raw-material movements across orders, and a printout of one product
 * intake. Each method clears ds, builds its SELECT, loads the XML at direccion and calls ser.Abrir
 * on sqlc. It then runs the query through cmd and dr, copies every row into a Detalle row, and
 * adds one Cabecera row after the loop. In finally, dr is closed if set and ser.Cerrar is called,
 * even when an exception has just been shown in a message box. The two printouts select a single
 * record by its numeric key and do no currency conversion; only the listing converts totals to the
 * report currency.
 */
using System;
using BD;
using System.Data;
using System.Data.SqlClient;

namespace TalnoTec
{
    public partial class Informes
    {
        /// <summary>
        /// The raw-material table is joined on both order and product, so each Detalle row pairs
        /// one finished product with one of its raw materials, and the product columns repeat for
        /// every raw material. Because the joins are inner, a product line with no raw-material
        /// rows does not appear. Within the order, rows follow the detail CODLINEA and then the
        /// raw-material CODLINEA.
        /// </summary>
        public DataSet ImpOrdenProduccion(long codOrdenProduccion, int canDecimales)
        {
            ds.Clear();
            sql = "";
            // SUCURSAL appears twice, as S for the order's branch and SMP for each raw-material
            // line's branch. PRODUCTOS likewise appears as P for the finished product and PMP for
            // the raw material.
            sql = " SELECT RTRIM(S.NUMSUCURSAL) AS NUMSUCURSALODEN, RTRIM(S.DESSUCURSAL) AS DESSUCURSALORDEN, " +
                  " CONVERT(VARCHAR(10), OP.FECHAOP, 103) AS FECHA, " +
                  " RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTE, " +
                  " RTRIM(OP.NUMEROOP) AS NUMERO, " +
                  " RTRIM(PRO.APELLIDO) + ' ' + RTRIM(PRO.NOMBRE) AS PROVEEDOR, " +
                  " RTRIM(OP.OBSERVACION) AS OBSERVACION, " +
                  " M.CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, OP.COTIZACION1, " +
                  " F.CODFORMULA, RTRIM(P.CODIGOBARRA) AS CODIGOBARRA, RTRIM(P.DESPRODUCTO) AS DESPRODUCTO, " +
                  " OPD.CANTIDAD, OPD.COSTO, " +
                  " RTRIM(SMP.DESSUCURSAL) AS DESSUCURSALMATERIAPRIMA, " +
                  " RTRIM(PMP.CODIGOBARRA) AS CODIGOBARRAMATERIAPRIMA, " +
                  " RTRIM(PMP.DESPRODUCTO) AS DESPRODUCTOMATERIAPRIMA, " +
                  " OPMP.CANTIDAD AS CANTIDADMATERIAPRIMA, OPMP.COSTO AS COSTOMATERIAPRIMA " +
                  " FROM ORDENPRODUCCION OP INNER JOIN SUCURSAL S ON S.CODSUCURSAL = OP.CODSUCURSAL " +
                  " INNER JOIN TIPOCOMPROBANTE TC ON TC.CODCOMPROBANTE = OP.CODCOMPROBANTE " +
                  " INNER JOIN PROVEEDOR PRO ON PRO.CODPROVEEDOR = OP.CODPROVEEDOR " +
                  " INNER JOIN MONEDA M ON M.CODMONEDA = OP.CODMONEDA " +
                  " INNER JOIN ORDENPRODUCCIONDETALLE OPD ON OPD.CODORDENPRODUCCION = OP.CODORDENPRODUCCION " +
                  " INNER JOIN PRODUCCIONFORMULA F ON F.CODFORMULA = OPD.CODFORMULA " +
                  " INNER JOIN PRODUCTOS P ON P.CODPRODUCTO = OPD.CODPRODUCTO " +
                  " INNER JOIN ORDENPRODUCCIONMATERIAPRIMA OPMP ON OPD.CODORDENPRODUCCION = OPMP.CODORDENPRODUCCION " +
                  " AND OPD.CODPRODUCTO = OPMP.CODPRODUCTO " +
                  " INNER JOIN SUCURSAL SMP ON SMP.CODSUCURSAL = OPMP.CODSUCURSAL " +
                  " INNER JOIN PRODUCTOS PMP ON PMP.CODPRODUCTO = OPMP.CODPRODUCTOMATERIAPRIMA " +
                  " WHERE OP.CODORDENPRODUCCION = " + codOrdenProduccion +
                  " ORDER BY DESSUCURSALORDEN, CAST(OP.FECHAOP AS DATETIME), DESCOMPROBANTE, NUMERO, OPD.CODLINEA, OPMP.CODLINEA ";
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
                    row["Campo2"] = dr["DESSUCURSALORDEN"];
                    row["Campo3"] = dr["FECHA"];
                    row["Campo5"] = dr["DESCOMPROBANTE"];
                    row["Campo6"] = dr["NUMERO"];
                    row["Campo8"] = dr["PROVEEDOR"];
                    row["Campo13"] = dr["OBSERVACION"];
                    row["Campo12"] = dr["DESMONEDA"];
                    row["Numero5"] = dr["COTIZACION1"];
                    row["Campo7"] = dr["CODFORMULA"];
                    row["Campo9"] = dr["CODIGOBARRA"];
                    row["Campo10"] = dr["DESPRODUCTO"];
                    row["Numero1"] = dr["CANTIDAD"];
                    row["Numero2"] = dr["COSTO"];
                    // Both line totals are quantity × cost rounded to canDecimales in the order's
                    // currency. Math.Round rounds half to even, so CANTIDAD 3 and COSTO 1.255 give
                    // 3.765, which rounds to 3.76 with 2 decimals.
                    row["Numero3"] = Math.Round((Convert.ToDecimal(dr["CANTIDAD"]) * Convert.ToDecimal(dr["COSTO"])), canDecimales);
                    row["Campo14"] = dr["DESSUCURSALMATERIAPRIMA"];
                    row["Campo15"] = dr["CODIGOBARRAMATERIAPRIMA"];
                    row["Campo16"] = dr["DESPRODUCTOMATERIAPRIMA"];
                    row["Numero6"] = dr["CANTIDADMATERIAPRIMA"];
                    row["Numero7"] = dr["COSTOMATERIAPRIMA"];
                    row["Numero8"] = Math.Round((Convert.ToDecimal(dr["CANTIDADMATERIAPRIMA"]) * Convert.ToDecimal(dr["COSTOMATERIAPRIMA"])), canDecimales);
                    ds.Tables["Detalle"].Rows.Add(row);
                }

                // The header carries only the company description. If the query fails, no header
                // row is added.
                row = ds.Tables["Cabecera"].NewRow();
                row["Campo1"] = empDescripcion;
                ds.Tables["Cabecera"].Rows.Add(row);
            }
            catch (Exception e)
            {
                Microsoft.VisualBasic.Interaction.MsgBox(e.ToString(), Microsoft.VisualBasic.MsgBoxStyle.OkOnly, null);
            }
            finally
            {
                if (dr != null)
                    dr.Close();
                ser.Cerrar(ref sqlc);
            }
            return ds;
        }

        /// <summary>
        /// Lists the raw-material lines of production orders, one row per raw material per
        /// finished-product line, with the branch taken from the raw-material line rather than from
        /// the order. condiciones defaults to empty, and the space after empCodigo then keeps
        /// "ORDER BY" separated. A non-empty fragment must end with whitespace, because "ORDER BY"
        /// follows it with none.
        /// </summary>
        public DataSet InfMovimientoProduccion(long codMoneda, string moneda_informe, string cotizacion, int canDecimales,
                                                string sucursal_desde, string sucursal_hasta,
                                                string comprobante_desde, string comprobante_hasta,
                                                string proveedor_desde, string proveedor_hasta,
                                                string producto_desde, string producto_hasta,
                                                string fecha_desde, string fecha_hasta, string condiciones = "")
        {
            ds.Clear();
            sql = "";
            sql = "SELECT RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS SUCURSAL, " +
                  " CONVERT(VARCHAR(10), OP.FECHAOP, 103) AS FECHA, RTRIM(T.NUMTIPOCOMPRO) AS NUMCOMPROBANTE, " +
                  " RTRIM(T.DESCOMPROBANTE) AS TIPOCOMPROBANTE, RTRIM (OP.NUMEROOP) AS NUMERO, " +
                  " M.CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS MONEDA, OP.COTIZACION1 AS COTIZACION, " +
                  " RTRIM(PR.CODIGOBARRA) AS CODIGO, RTRIM(PR.DESPRODUCTO) AS DESCRIPCION, " +
                  " OPM.CANTIDAD AS CANTIDAD, OPM.COSTO AS COSTO, " +
                  " OP.OBSERVACION AS OBSERVACION, RTRIM(P.APELLIDO)+' '+RTRIM(P.NOMBRE) AS PROVEEDOR " +
                  " FROM ORDENPRODUCCION OP INNER JOIN MONEDA M ON OP.CODMONEDA = M.CODMONEDA " +
                  " INNER JOIN TIPOCOMPROBANTE T ON OP.CODCOMPROBANTE = T.CODCOMPROBANTE " +
                  " INNER JOIN PROVEEDOR P ON OP.CODPROVEEDOR = P.CODPROVEEDOR " +
                  " INNER JOIN ORDENPRODUCCIONDETALLE OPD ON OP.CODORDENPRODUCCION = OPD.CODORDENPRODUCCION " +
                  " INNER JOIN ORDENPRODUCCIONMATERIAPRIMA OPM ON OPD.CODORDENPRODUCCION = OPM.CODORDENPRODUCCION " +
                  " AND OPD.CODPRODUCTO = OPM.CODPRODUCTO " +
                  " INNER JOIN SUCURSAL S ON OPM.CODSUCURSAL = S.CODSUCURSAL " +
                  " INNER JOIN PRODUCTOS PR ON OPM.CODPRODUCTOMATERIAPRIMA = PR.CODPRODUCTO " +
                  " WHERE OP.CODEMPRESA = " + empCodigo + " " + condiciones +
                  "ORDER BY NUMSUCURSAL, CODIGOBARRA, NUMMONEDA, CAST(FECHAOP AS DATETIME), NUMERO";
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
                    row["Campo2"] = dr["FECHA"];
                    row["Campo3"] = dr["NUMCOMPROBANTE"];
                    row["Campo4"] = dr["NUMERO"];
                    row["Campo5"] = dr["PROVEEDOR"];
                    row["Campo6"] = dr["MONEDA"];
                    row["Campo7"] = dr["CODIGO"];
                    row["Campo8"] = dr["DESCRIPCION"];
                    row["Campo9"] = dr["NUMMONEDA"];
                    row["Campo11"] = dr["SUCURSAL"];
                    row["Numero4"] = dr["COTIZACION"];
                    row["Numero5"] = dr["CANTIDAD"];
                    row["Numero6"] = dr["COSTO"];
                    // Numero7 is quantity × cost, rounded, in the order's currency. Numero8
                    // repeats that value for same-currency orders. For other orders it multiplies
                    // by the order's COTIZACION and divides by cotizacion parsed with
                    // Convert.ToDecimal; for example, 10 × 3 × 7000 ÷ 1 with 0 decimals gives
                    // 210000. A zero or unparsable cotizacion throws inside the loop, leaving only
                    // the rows added before it.
                    row["Numero7"] = Math.Round((Convert.ToDecimal(dr["CANTIDAD"]) * Convert.ToDecimal(dr["COSTO"])), canDecimales);
                    if (codMoneda == Convert.ToInt64(dr["CODMONEDA"]))
                    {
                        row["Numero8"] = Math.Round((Convert.ToDecimal(dr["CANTIDAD"]) * Convert.ToDecimal(dr["COSTO"])), canDecimales);
                    }
                    else
                    {
                        row["Numero8"] = Math.Round((Convert.ToDecimal(dr["CANTIDAD"]) * Convert.ToDecimal(dr["COSTO"]) * Convert.ToDecimal(dr["COTIZACION"])) / Convert.ToDecimal(cotizacion), canDecimales);
                    }
                    ds.Tables["Detalle"].Rows.Add(row);
                }

                // The header stores the range values exactly as passed and sets Campo6 to the
                // fixed caption "Materia Prima".
                row = ds.Tables["Cabecera"].NewRow();
                row["Campo1"] = empDescripcion;
                row["Campo2"] = sucursal_desde;
                row["Campo3"] = sucursal_hasta;
                row["Campo4"] = comprobante_desde;
                row["Campo5"] = comprobante_hasta;
                row["Campo8"] = proveedor_desde;
                row["Campo9"] = proveedor_hasta;
                row["Campo10"] = producto_desde;
                row["Campo12"] = producto_hasta;
                row["Campo14"] = fecha_desde;
                row["Campo15"] = fecha_hasta;
                row["Campo6"] = "Materia Prima";
                row["Campo28"] = moneda_informe;
                ds.Tables["Cabecera"].Rows.Add(row);
            }
            catch (Exception e)
            {
                Microsoft.VisualBasic.Interaction.MsgBox(e.ToString(), Microsoft.VisualBasic.MsgBoxStyle.OkOnly, null);
            }
            finally
            {
                if (dr != null)
                    dr.Close();
                ser.Cerrar(ref sqlc);
            }
            return ds;
        }

        /// <summary>
        /// Prints one product intake, with one Detalle row per intake detail line joined to the
        /// production order that line references. The inner join to ORDENPRODUCCION leaves out
        /// detail lines that have no matching order. There is no ORDER BY, so rows come in whatever
        /// order the server returns them.
        /// </summary>
        public DataSet ImpIngresoProducto(long codIngresoProducto, int canDecimales)
        {
            ds.Clear();
            sql = "";
            // TIPOCOMPROBANTE is joined twice: as T for the intake's voucher type and as TC for
            // the order's voucher type. The TC values are exposed as NUMCOMPROBANTEORDEN and
            // DESCOMPROBANTEORDEN.
            sql = " SELECT PIP.CODINGRESOPROTER, RTRIM(PIP.NUMCOMPROBANTE) AS NUMCOMPROBANTE, " +
                  " CONVERT(VARCHAR(10), PIP.FECHACOMPROBANTE, 103) AS FECHA, T.CODCOMPROBANTE, " +
                  " RTRIM(T.NUMTIPOCOMPRO) AS NUMCOMPROBANTE, RTRIM(T.DESCOMPROBANTE) AS DESCOMPROBANTE, " +
                  " S.CODSUCURSAL, RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, " +
                  " P.CODPROVEEDOR, RTRIM(P.NUMPROVEEDOR) AS NUMPROVEEDOR, RTRIM(RTRIM(P.APELLIDO)+' '+RTRIM(P.NOMBRE)) AS DESPROVEEDOR, " +
                  " PR.CODPRODUCTO, RTRIM(PR.CODIGOBARRA) AS CODIGOBARRA, RTRIM(PR.DESPRODUCTO) AS DESPRODUCTO, " +
                  " PIPD.CANTIDAD, PIPD.COSTO, PIPD.CANTIDAD*PIPD.COSTO AS TOTAL, " +
                  " RTRIM(OP.NUMEROOP) AS NUMERO, TC.CODCOMPROBANTE, RTRIM(TC.NUMTIPOCOMPRO) AS NUMCOMPROBANTEORDEN, " +
                  " RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTEORDEN, M.DESMONEDA, PIP.COTIZACION1 " +
                  " FROM PRODUCCIONINGRESOPRODUCTO PIP INNER JOIN TIPOCOMPROBANTE T ON PIP.CODCOMPROBANTE = T.CODCOMPROBANTE " +
                  " INNER JOIN SUCURSAL S ON PIP.CODSUCURSAL = S.CODSUCURSAL " +
                  " INNER JOIN PROVEEDOR P ON PIP.CODPROVEEDOR = P.CODPROVEEDOR " +
                  " INNER JOIN MONEDA M ON M.CODMONEDA = PIP.CODMONEDA " +
                  " INNER JOIN PRODUCCIONINGRESOPRODUCTODET PIPD ON PIPD.CODINGRESOPROTER = PIP.CODINGRESOPROTER " +
                  " INNER JOIN PRODUCTOS PR ON PIPD.CODPRODUCTO = PR.CODPRODUCTO " +
                  " INNER JOIN ORDENPRODUCCION OP ON PIPD.CODORDENPRODUCCION = OP.CODORDENPRODUCCION " +
                  " INNER JOIN TIPOCOMPROBANTE TC ON TC.CODCOMPROBANTE = OP.CODCOMPROBANTE " +
                  " WHERE PIP.CODINGRESOPROTER = " + codIngresoProducto;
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
                    row["Campo2"] = dr["DESSUCURSAL"];
                    row["Campo3"] = dr["FECHA"];
                    row["Campo5"] = dr["DESCOMPROBANTE"];
                    row["Campo6"] = dr["NUMCOMPROBANTE"];
                    row["Campo8"] = dr["DESPROVEEDOR"];
                    row["Campo12"] = dr["DESMONEDA"];
                    // Builds "type - number" from the order's voucher type and order number.
                    // String concatenation turns DBNull into empty text, so a missing part leaves
                    // only the separator.
                    row["Campo14"] = dr["NUMCOMPROBANTEORDEN"] + " - " + dr["NUMERO"];
                    row["Numero5"] = dr["COTIZACION1"];
                    row["Campo15"] = dr["CODIGOBARRA"];
                    row["Campo16"] = dr["DESPRODUCTO"];
                    row["Numero6"] = dr["CANTIDAD"];
                    row["Numero7"] = dr["COSTO"];
                    // Numero8 is quantity × cost rounded to canDecimales in the intake's own
                    // currency; no rate is applied.
                    row["Numero8"] = Math.Round((Convert.ToDecimal(dr["CANTIDAD"]) * Convert.ToDecimal(dr["COSTO"])), canDecimales);
                    ds.Tables["Detalle"].Rows.Add(row);
                }

                row = ds.Tables["Cabecera"].NewRow();
                row["Campo1"] = empDescripcion;
                ds.Tables["Cabecera"].Rows.Add(row);
            }
            catch (Exception e)
            {
                Microsoft.VisualBasic.Interaction.MsgBox(e.ToString(), Microsoft.VisualBasic.MsgBoxStyle.OkOnly, null);
            }
            finally
            {
                if (dr != null)
                    dr.Close();
                ser.Cerrar(ref sqlc);
            }
            return ds;
        }

    }
}
