/*
 * Builds two report DataSets: finished poultry production lots with their accumulated cost, and
 * daily sales split into exempt, 5% and 10% taxed amounts. Each method builds a SQL string in the
 * shared sql field and appends the caller's condiciones text. It then reads the result through a
 * data reader, copies each row into the Detalle table, and adds one Cabecera row with the company
 * description. Both methods expect the XML at direccion to supply a DataSet that already has
 * Detalle and Cabecera tables with CampoN and NumeroN columns. SQL errors are shown in a message
 * box, and the DataSet is still returned with whatever rows were added.
 */
using System;
using Microsoft.VisualBasic;
using System.Data;
using System.Data.SqlClient;

namespace TalnoTec{
    public partial class Informes{

 /// <summary>
 /// Fills and returns the shared ds field, so every call hands back the same instance and
 /// overwrites the previous results. condiciones is spliced in right after the company filter, so
 /// it must be empty or start with AND. Rows are ordered by lot, then currency, then production
 /// number.
 /// </summary>
 public DataSet infProduccionFinalizadaPollo(long CODPOLLO, string condiciones)
        {
            // Clearing first keeps rows from an earlier call out of this report, since ds is
            // shared.
            ds.Clear();
            
            sql = "";
            // Only productions with FECHAFIN set are listed, and style 103 turns their dates into
            // dd/mm/yyyy text. COSTOTOTAL is purchase lines plus transfer lines of products other
            // than CODPOLLO, minus adjustment lines. Each of these is summed as
            // CANTIDAD*COSTO*COTIZACION1 and divided by the production's own COTIZACION1, and
            // ISNULL turns an empty sum into 0. For example, purchases 100, transfers 20 and
            // adjustments 10 with a header COTIZACION1 of 2 give 50 + 10 − 5 = 55. NUMLOTE and
            // LOTE come from the branch that S points to through CODSUCURSALPERTENECE.
            sql = " /*LOTES FINALES CON STOCK DE POLLITOS*/ "
                + " SELECT P.CODPRODUCCION, P.NUMPRODUCCION, "
                + " RTRIM(SP.NUMSUCURSAL) AS NUMLOTE, RTRIM(SP.DESSUCURSAL) AS LOTE, "
                + " S.CODSUCURSAL, RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS SUCURSAL, " 
                + " CONVERT(VARCHAR(10), P.FECHAINICIO, 103) AS FECHAINICIO, "
                + " CONVERT(VARCHAR(10), P.FECHAFIN, 103) AS FECHAFIN, "
                + " P.FECHAINICIO AS FECHAORDEN, " 
                + " PR.CODPRODUCTO, RTRIM(PR.CODIGOBARRA) AS CODIGOBARRA, RTRIM(PR.DESPRODUCTO) AS PRODUCTO, " 
                + " RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS MONEDA, P.CANTIDADTRANSFERIDA AS CANTIDAD, " 
                + " P.COSTOACTUAL AS COSTO, ("
                + " ISNULL((SELECT SUM(PD.CANTIDAD * PD.COSTO * PD.COTIZACION1) / P.COTIZACION1 " 
                + " FROM PRODUCCIONPOLLODETALLE PD "
                + " WHERE PD.CODCOMPRA IS NOT NULL " 
                + " AND PD.CODPRODUCCION = P.CODPRODUCCION), 0) " 
                + " + " 
                + " ISNULL((SELECT SUM(PD.CANTIDAD * PD.COSTO * PD.COTIZACION1) / P.COTIZACION1 "
                + " FROM PRODUCCIONPOLLODETALLE PD "
                + " WHERE PD.CODTRANSFERENCIA IS NOT NULL "
                + " AND PD.CODPRODUCTO <> " + CODPOLLO + " AND PD.CODPRODUCCION = P.CODPRODUCCION), 0) "
                + " - "
                + " ISNULL((SELECT SUM(PD.CANTIDAD * PD.COSTO * PD.COTIZACION1) / P.COTIZACION1 "
                + " FROM PRODUCCIONPOLLODETALLE PD "
                + " WHERE PD.CODAJUSTE IS NOT NULL "
                + " AND PD.CODPRODUCCION = P.CODPRODUCCION), 0) "
                + " ) AS COSTOTOTAL "
                + " FROM PRODUCCIONPOLLO P INNER JOIN PRODUCTOS PR ON PR.CODPRODUCTO = P.CODPRODUCTO "
                + " INNER JOIN MONEDA M ON M.CODMONEDA = P.CODMONEDA "
                + " INNER JOIN SUCURSAL S ON S.CODSUCURSAL = P.CODSUCURSAL "
                + " INNER JOIN SUCURSAL SP ON SP.CODSUCURSAL = S.CODSUCURSALPERTENECE "
                + " WHERE P.FECHAFIN IS NOT NULL "
                + " AND P.CODEMPRESA = " + empCodigo
                + condiciones
                + " ORDER BY NUMLOTE, MONEDA, NUMPRODUCCION ";
            // The outer catch takes failures other than SqlException, such as ReadXml failing or a
            // missing table or column in the copy loop. By the time it runs, the inner finally has
            // already called ser.Cerrar.
            try
            {
                try
                {
                    // After this load, the DataSet must contain Detalle and Cabecera, or the
                    // NewRow calls below throw.
                    ds.ReadXml(direccion);
                    // sqlc is passed by reference to ser.Abrir before the shared cmd is bound to
                    // it. cmd, dr and row are fields shared with the other report methods.
                    ser.Abrir(ref sqlc);
                    cmd.Connection = sqlc;
                    cmd.CommandText = sql;
                    dr = cmd.ExecuteReader();
                    while (dr.Read())
                    {
                    // Each result row becomes one Detalle row, so this mapping decides which query
                    // column each generic CampoN and NumeroN slot shows.
                    row = ds.Tables["Detalle"].NewRow();
                    row["Campo1"] = dr["FECHAINICIO"];
                    row["Campo14"] = dr["FECHAFIN"];
                    row["Campo2"] = dr["NUMSUCURSAL"];
                    row["Campo3"] =  dr["SUCURSAL"];
                    row["Campo4"]=  dr["CODIGOBARRA"];
                    row["Campo5"]=dr["PRODUCTO"];
                    row["Campo6"]=dr["MONEDA"];
                    row["Campo7"]= dr["NUMPRODUCCION"];
                    row["Campo8"]= dr["NUMLOTE"];
                    row["Campo9"]= dr["LOTE"];
                    row["Numero1"]=dr["CANTIDAD"];
                    // The total is rounded to whole units with decimal banker's rounding, so 122.5
                    // becomes 122 and 123.5 becomes 124.
                    row["Numero3"]= Math.Round(Convert.ToDecimal(dr["COSTOTOTAL"]), 0);
                    ds.Tables["Detalle"].Rows.Add(row);
                    }

                    // The single Cabecera row is added after the loop, so it exists even when no
                    // lot matches.
                    row = ds.Tables["Cabecera"].NewRow();
                    row["Campo1"] = empDescripcion;
                    ds.Tables["Cabecera"].Rows.Add(row);
                }
                catch (SqlException e)
                {
                    // The error text is shown and not rethrown, so the caller still receives ds
                    // with the rows copied before the failure.
                    Interaction.MsgBox(e.ToString(), MsgBoxStyle.OkOnly, null);
                }
                finally
                {
                   // This runs both on success and after a SqlException, so the connection opened
                   // by ser.Abrir always goes back through ser.Cerrar.
                   ser.Cerrar(ref sqlc);
                }
            }
            catch (Exception ex)
            {
                Interaction.MsgBox(ex.ToString(), MsgBoxStyle.OkOnly, null);
            }
            return ds;
        }
        

 /// <summary>
 /// This method creates a new local DataSet that hides the ds field, so each call returns an
 /// independent object. grupo chooses both the ORDER BY and the Campo3/Campo4 pair. codMoneda,
 /// CotizacionMonedaInf and decimalMonedaInf drive the currency conversion. The range strings are
 /// only echoed into the header, and the actual filtering comes from condiciones.
 /// </summary>
 public DataSet infResumenVentasIVADiario(string desdeSucursal, string hastaSucursal, string desdeCliente,
           string hastaCliente, string desdeFecha, string hastaFecha, string desdeMoneda, string hastaMoneda,
           long codMoneda, string MonedaInforme, string desMonedaInforme, decimal CotizacionMonedaInf,
           int decimalMonedaInf, string condiciones, string desdeComprobante, string hastaComprobante, byte venta, 
           byte formato, string desdeCuenta, string hastaCuenta, string desdeProducto, string hastaProducto, int grupo)
        {
            DataSet ds = new DataSet();
            // ReadXml and ser.Abrir run outside the try, so an exception from either reaches the
            // caller instead of a message box.
            ds.ReadXml(direccion);
            ser.Abrir(ref sqlc);


            sql = "";
            // Each sale line's amount is (PRECIOVENTABRUTO − PRECIOVENTABRUTO*DESC/100) ×
            // CANTIDADVENTA, so price 1100 with DESC 10 and quantity 2 gives 1980. That amount
            // goes to EXENTA when the rate is 0 or the client's CLIENTEEXENTO is nonzero;
            // otherwise it goes to GRAVADA5 or GRAVADA10 by rate, and the other columns get 0.
            // IVA5 and IVA10 take the same amount, divide it by I.COHEFICIENTE, and multiply by
            // the rate over 100. Lines whose VD.IVA has no IVA row, and sales without a matching
            // seller, drop out through the inner joins.
            sql = " /*VENTAS DEL SISTEMA DE STOCK*/ "
                + " SELECT CONVERT(VARCHAR(10), V.FECHAVENTA, 103) AS FECHAVENTA, "
                + " CAST(V.FECHAVENTA AS DATETIME) AS FECHAORDEN, "
                + " (CASE V.MODALIDADPAGO WHEN 0 THEN 'CONTADO' ELSE 'CREDITO' END) AS MODALIDAD, "
                + " ISNULL(RTRIM(PL.NUMPLANCUENTA), '0') AS NUMPLANCUENTA, ISNULL(RTRIM(PL.DESPLANCUENTA), 'SIN CUENTA - ' + RTRIM(P.DESPRODUCTO)) AS DESPLANCUENTA, "
                + " M.CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, V.COTIZACION1 AS COTIZACION, "
                + " ISNULL((CASE WHEN (I.PORCENTAJEIVA = 0) OR (ISNULL(CL.CLIENTEEXENTO,0) <> 0) THEN "
                + " ((VD.PRECIOVENTABRUTO  - (VD.PRECIOVENTABRUTO * VD.[DESC] / 100))* VD.CANTIDADVENTA) ELSE 0 END), 0) AS EXENTA, "
                + " ISNULL((CASE WHEN (I.PORCENTAJEIVA = 5) AND (ISNULL(CL.CLIENTEEXENTO,0) = 0) THEN "
                + " ((VD.PRECIOVENTABRUTO  - (VD.PRECIOVENTABRUTO * VD.[DESC] / 100))* VD.CANTIDADVENTA) ELSE 0 END), 0) AS GRAVADA5, "
                + " ISNULL((CASE WHEN (I.PORCENTAJEIVA = 10) AND (ISNULL(CL.CLIENTEEXENTO,0) = 0) THEN "
                + " ((VD.PRECIOVENTABRUTO - (VD.PRECIOVENTABRUTO * VD.[DESC] / 100)) * VD.CANTIDADVENTA) ELSE 0 END), 0) AS GRAVADA10, "
                + " ISNULL((CASE WHEN (I.PORCENTAJEIVA = 5) AND (ISNULL(CL.CLIENTEEXENTO,0) = 0) THEN "
                + " ((VD.PRECIOVENTABRUTO  - (VD.PRECIOVENTABRUTO * VD.[DESC] / 100))* VD.CANTIDADVENTA / I.COHEFICIENTE * I.PORCENTAJEIVA / 100) ELSE 0 END), 0) AS IVA5, "
                + " ISNULL((CASE WHEN (I.PORCENTAJEIVA = 10) AND (ISNULL(CL.CLIENTEEXENTO,0) = 0) THEN "
                + " ((VD.PRECIOVENTABRUTO  - (VD.PRECIOVENTABRUTO * VD.[DESC] / 100))* VD.CANTIDADVENTA / I.COHEFICIENTE * I.PORCENTAJEIVA / 100) ELSE 0 END), 0) AS IVA10, "
                + " RTRIM(P.CODIGOBARRA) AS CODIGOBARRA, RTRIM(P.DESPRODUCTO) AS PRODUCTO, "
                + " REPLICATE('0',30-LEN(RTRIM(CL.NUMCLIENTE)))+LTRIM(RTRIM(CL.NUMCLIENTE)) AS NUMCLIENTEORDEN, "
                + " RTRIM(CL.NUMCLIENTE) AS NUMCLIENTE, ISNULL(LTRIM(RTRIM(CL.APELLIDO)),'') + ' ' + ISNULL(LTRIM(RTRIM(CL.NOMBRE)),'') AS DESCLIENTE, "
                + " REPLICATE('0',5-LEN(RTRIM(VE.NUMVENDEDOR)))+LTRIM(RTRIM(VE.NUMVENDEDOR)) AS NUMVENDEDORORDEN, "
                + " RTRIM(VE.NUMVENDEDOR) AS NUMVENDEDOR, RTRIM(VE.DESVENDEDOR) AS DESVENDEDOR "
                + " FROM VENTAS V INNER JOIN SUCURSAL S ON V.CODSUCURSAL = S.CODSUCURSAL "
                + " INNER JOIN CLIENTES CL ON V.CODCLIENTE = CL.CODCLIENTE "
                + " LEFT OUTER JOIN ZONA Z ON CL.CODZONA = Z.CODZONA "
                + " INNER JOIN TIPOCOMPROBANTE TC ON V.CODCOMPROBANTE = TC.CODCOMPROBANTE "
                + " INNER JOIN MONEDA M ON V.CODMONEDA = M.CODMONEDA "
                + " INNER JOIN VENDEDOR VE ON VE.CODVENDEDOR = V.CODVENDEDOR "
                + " INNER JOIN VENTASDETALLE VD ON V.CODVENTA = VD.CODVENTA "
                + " INNER JOIN IVA I ON VD.IVA = I.PORCENTAJEIVA "
                + " INNER JOIN PRODUCTOS P ON VD.CODPRODUCTO = P.CODPRODUCTO "
                + " LEFT OUTER JOIN PLANCUENTAS PL ON PL.CODPLANCUENTA = P.CUENTAVENTA "
                + " WHERE V.ESTADO = 0 "
                + " AND V.CODEMPRESA = " + empCodigo
                + condiciones+"\r\n";

            // The seller number is zero-padded to 5 characters and the client number to 30, so
            // that text ordering follows numeric order: '7' becomes '00007' and sorts before
            // '00012'. grupo 0 orders by seller, 1 by account, and any other value by client,
            // always after the date.
            if (grupo == 0)
                sql += " ORDER BY FECHAORDEN, NUMVENDEDORORDEN, CODIGOBARRA";
            else if (grupo == 1)
                sql += " ORDER BY FECHAORDEN, NUMPLANCUENTA, CODIGOBARRA";
            else
            {
                sql += " ORDER BY FECHAORDEN, NUMCLIENTEORDEN, CODIGOBARRA";
            }
              
            try
            {
                // A new SqlCommand bound to sqlc replaces whatever the shared cmd field held.
                cmd = new SqlCommand(sql, sqlc);
                dr = cmd.ExecuteReader();
                while (dr.Read())
                {
                    row = ds.Tables["Detalle"].NewRow();
                    row["Campo1"] = dr["FECHAVENTA"];

                    row["Campo2"] = dr["MODALIDAD"];
                    // These columns follow the same grupo choice as the ORDER BY, so within each
                    // date the rows of one seller, account or client arrive together.
                    if (grupo == 0)
                    {
                        row["Campo3"] = dr["NUMVENDEDOR"];
                        row["Campo4"] = dr["DESVENDEDOR"];
                    }
                    else if (grupo == 1)//PARA GRUPO POR CUENTA CONTABLE
                    {
                        row["Campo3"] = dr["NUMPLANCUENTA"];
                        row["Campo4"] = dr["DESPLANCUENTA"];
                    }
                    else
                    {
                        row["Campo3"] = dr["NUMCLIENTE"];
                        row["Campo4"] = dr["DESCLIENTE"];
                    }
                    row["Campo5"] = dr["CODIGOBARRA"];
                    row["Campo6"] = dr["PRODUCTO"];

                    decimal gravada5 = Convert.ToDecimal(dr["GRAVADA5"]);
                    // The taxed amounts include their IVA, so the base is the taxed amount minus
                    // its IVA: GRAVADA10 1980 with IVA10 180 gives 1800.
                    decimal gravada5sinIVA = Convert.ToDecimal(dr["GRAVADA5"]) - Convert.ToDecimal(dr["IVA5"]);
                    decimal gravada10 = Convert.ToDecimal(dr["GRAVADA10"]);
                    decimal gravada10sinIVA = Convert.ToDecimal(dr["GRAVADA10"]) - Convert.ToDecimal(dr["IVA10"]);

                    // codMoneda is tested per row, so lines already in the report currency are
                    // copied unrounded while other lines are converted.
                    if (codMoneda == Convert.ToInt64(dr["CODMONEDA"]))
                    {
                        row["Numero1"] = dr["EXENTA"];
                        row["Numero2"] = gravada5;
                        row["Numero3"] = gravada5sinIVA;
                        row["Numero4"] = dr["IVA5"];
                        row["Numero5"] = gravada10;
                        row["Numero6"] = gravada10sinIVA;
                        row["Numero7"] = dr["IVA10"];
                    }
                    else
                    {
                        // The conversion is amount × the sale's COTIZACION ÷ CotizacionMonedaInf,
                        // rounded to decimalMonedaInf places. For example, 10 at COTIZACION 7000,
                        // with CotizacionMonedaInf 1 and 0 decimals, gives 70000. A
                        // CotizacionMonedaInf of 0 throws DivideByZeroException, which the catch
                        // below handles, ending the loop.
                        row["Numero1"] = Math.Round((Convert.ToDecimal(dr["EXENTA"]) * Convert.ToDecimal(dr["COTIZACION"])) / CotizacionMonedaInf, decimalMonedaInf);
                        row["Numero2"] = Math.Round((gravada5 * Convert.ToDecimal(dr["COTIZACION"])) / CotizacionMonedaInf, decimalMonedaInf);
                        row["Numero3"] = Math.Round((gravada5sinIVA * Convert.ToDecimal(dr["COTIZACION"])) / CotizacionMonedaInf, decimalMonedaInf);
                        row["Numero4"] = Math.Round((Convert.ToDecimal(dr["IVA5"]) * Convert.ToDecimal(dr["COTIZACION"])) / CotizacionMonedaInf, decimalMonedaInf);
                        row["Numero5"] = Math.Round((gravada10 * Convert.ToDecimal(dr["COTIZACION"])) / CotizacionMonedaInf, decimalMonedaInf);
                        row["Numero6"] = Math.Round((gravada10sinIVA * Convert.ToDecimal(dr["COTIZACION"])) / CotizacionMonedaInf, decimalMonedaInf);
                        row["Numero7"] = Math.Round((Convert.ToDecimal(dr["IVA10"]) * Convert.ToDecimal(dr["COTIZACION"])) / CotizacionMonedaInf, decimalMonedaInf);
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
                row["Campo8"] = desdeCliente;
                row["Campo9"] = hastaCliente;
                row["Campo10"] = desdeMoneda;
                row["Campo11"] = hastaMoneda;
                row["Campo12"] = desMonedaInforme;
                // venta values 0, 1 and 2 each set a label; any other value leaves Campo14 at the
                // new row's default.
                switch (venta)
                {
                    case 0: row["Campo14"] = "TODOS"; break;
                    case 1: row["Campo14"] = "CONTADO"; break;
                    case 2: row["Campo14"] = "CRÉDITO"; break;
                }
                row["Campo15"] = desdeCuenta;
                row["Campo16"] = hastaCuenta;
                row["Campo17"] = desdeProducto;
                row["Campo18"] = hastaProducto;

                // grupo values 0, 1 and 2 get their own labels, and every other value is labelled
                // Ciudad.
                if (grupo == 0)
                    row["Campo20"] = "Vendedor";
                else if (grupo == 1)
                    row["Campo20"] = "Cuenta Contable";
                else if (grupo == 2)
                    row["Campo20"] = "Cliente";
                else
                    row["Campo20"] = "Ciudad";

                row["Numero1"] = formato;                
                ds.Tables["Cabecera"].Rows.Add(row);
            }
            catch (Exception e)
            {
                // Any failure while querying or copying is shown and swallowed, and the DataSet is
                // returned with the rows added so far.
                Interaction.MsgBox(e.ToString(), MsgBoxStyle.OkOnly, null);
            }
            finally
            {
                // The reader is closed before the connection is passed to ser.Cerrar.
                if (dr != null)
                    dr.Close();
                ser.Cerrar(ref sqlc);
            }
            return ds;
        }
    }
}
