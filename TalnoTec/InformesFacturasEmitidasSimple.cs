/*
 * Holds the shared state of the Informes reports and a one-row-per-invoice sales report. All of
 * the methods share the same command, connection, reader, row and DataSet fields, so calls on one
 * instance must not overlap. The method builds SQL for empCodigo plus the caller's condiciones,
 * orders it by branch, then by date or month, then by the column named in orden. It fills Detalle
 * rows whose group columns follow orden and whose amounts follow codMoneda and cotizacion, then
 * adds one Cabecera row describing the filters.
 */
using System;

using System.Data;
using System.Data.SqlClient;
using Microsoft.VisualBasic;

namespace TalnoTec
{
    public partial class Informes
    {
        Funcion.Funcion funcion = new Funcion.Funcion();
        /// <summary>
        /// These helpers open and close sqlc around every query.
        /// </summary>
        BD.ABD ser = new BD.ABD();
        SqlConnection sqlc = new SqlConnection();
        SqlCommand cmd = new SqlCommand();
        string sql = string.Empty;
        /// <summary>
        /// Every report method clears, reloads and returns this one DataSet, so its result is only
        /// valid until the next call.
        /// </summary>
        DataSet ds = new DataSet();
        SqlDataReader dr;
        SqlDataAdapter da;
        DataRow row;
        /// <summary>
        /// Informes.xml is read from the folder of the assembly that holds Informes, not from the
        /// working directory.
        /// </summary>
        string direccion = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(typeof(Informes).Assembly.Location), "Informes.xml");
        /// <summary>
        /// empCodigo is inserted into each query's company filter, and empDescripcion fills Campo1
        /// of each header row.
        /// </summary>
        public long empCodigo;
        public string empDescripcion;

        //Facturas Emitidas
        public DataSet infFacturasEmitidasSimple_ANTES(long codMoneda, string moneda_informe, string cotizacion, int candecimales,
            string sucursal_Desde,string sucursal_Descripcion_Desde, string sucursal_Hasta,string sucursal_Descripcion_Hasta,
            string cliente_desde,string cli_descripcion_desde, string cliente_hasta,string cli_descripcion_hasta,
            string comprobanteDesde, string comprobanteDescripcionDesde, string comprobanteHasta, string comprobanteDescripcionHasta,
            string numeroDesde,string numeroHasta, string monedaDesde,string monedaDescripciondesde, 
            string monedaHasta, string monedaDescripcionHasta, 
            string fechaDesde,string fechaHasta, string condiciones, byte titulo,byte tipoVenta,byte modalidad, string usuario, byte resumen, string orden="", byte tipo=0)
        {
            // Clearing first keeps detail rows from an earlier report out of this one.
            ds.Clear();
            sql = "";
            // The company code is set into a T-SQL variable once. Each *INFORME column is the
            // amount times the invoice rate COTIZACION1, wrapped in ISNULL so that a missing
            // amount or rate gives 0. NUMVENDEDORORDEN pads to five characters, for example 7
            // becomes 00007, so that text sorting follows numeric order. The INNER JOINs to
            // USUARIO, VENDEDOR and TIPOCLIENTE drop sales lacking any of them.
            sql = @" DECLARE @CODEMPRESA NUMERIC(18) 
                     SET @CODEMPRESA = " + this.empCodigo + @" 
                     SELECT RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, 
                     RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, 
                     CONVERT(VARCHAR(10),V.FECHAVENTA,103) AS FECHAVENTA, 
                     MONTH(V.FECHAVENTA) AS MES, 
                     RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, 
                     RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTE,
                     V.MODALIDADPAGO, 
                     REPLICATE('0',5-LEN(RTRIM(VE.NUMVENDEDOR)))+LTRIM(RTRIM(VE.NUMVENDEDOR)) AS NUMVENDEDORORDEN, 
                     RTRIM(VE.NUMVENDEDOR) AS NUMVENDEDOR, RTRIM(VE.DESVENDEDOR) AS DESVENDEDOR, 
                     RTRIM(TCL.NUMTIPOCLIENTE) AS NUMTIPOCLIENTE, RTRIM(TCL.DESTIPOCLIENTE) AS DESTIPOCLIENTE, 
                     V.NUMVENTA AS NUMVENTA, 
                     RTRIM(CL.NUMCLIENTE) AS NUMCLIENTE, 
                     RTRIM(CL.APELLIDO) + ' ' + RTRIM(CL.NOMBRE) AS CLIENTE, 
                     ISNULL(V.TOTALGRAVADA,0) AS TOTALGRAVADA, 
                     ISNULL(V.TOTALGRAVADA*V.COTIZACION1,0) AS TOTALGRAVADAINFORME, 
                     ISNULL(V.TOTALEXENTA,0) AS TOTALEXENTA, 
                     ISNULL(V.TOTALEXENTA*V.COTIZACION1,0) AS TOTALEXENTAINFORME, 
                     ISNULL(V.TOTALDESCUENTO,0) AS TOTALDESCUENTO, 
                     ISNULL(V.TOTALDESCUENTO*V.COTIZACION1,0) AS TOTALDESCUENTOINFORME, 
                     ISNULL(V.TOTALIVA,0) AS TOTALIVA, 
                     ISNULL(V.TOTALIVA*V.COTIZACION1,0) AS TOTALIVAINFORME, 
                     ISNULL(V.TOTALGRAVADA,0) + ISNULL(V.TOTALEXENTA,0)+ ISNULL(V.TOTALIVA,0) - ISNULL(V.TOTALDESCUENTO,0) AS TOTALFACTURA, 
                     ISNULL(V.TOTALGRAVADA*V.COTIZACION1,0) + ISNULL(V.TOTALEXENTA*V.COTIZACION1,0)+ ISNULL(V.TOTALIVA*V.COTIZACION1,0) - ISNULL(V.TOTALDESCUENTO*V.COTIZACION1,0) AS TOTALFACTURAINFORME,
                     V.CODMONEDA AS CODMONEDA,
                     RTRIM(U.DESUSUARIO) AS DESUSUARIO
                     FROM VENTAS V 
                     INNER JOIN SUCURSAL S ON V.CODSUCURSAL = S.CODSUCURSAL 
                     INNER JOIN TIPOCOMPROBANTE TC ON 
                     V.CODCOMPROBANTE = TC.CODCOMPROBANTE 
                     INNER JOIN CLIENTES CL ON V.CODCLIENTE = CL.CODCLIENTE 
                     INNER JOIN MONEDA M ON V.CODMONEDA = M.CODMONEDA 
                     INNER JOIN USUARIO U ON U.CODUSUARIO = V.CODUSUARIO 
                     AND U.CODEMPRESA = V.CODEMPRESA 
                     INNER JOIN VENDEDOR VE ON VE.CODVENDEDOR = V.CODVENDEDOR 
                     INNER JOIN TIPOCLIENTE TCL ON TCL.CODTIPOCLIENTE = CL.CODTIPOCLIENTE 
                     WHERE V.CODEMPRESA = @CODEMPRESA " + condiciones + " ";                      

            // orden is spliced into the sort, after the date when tipo is 0 and after the month
            // otherwise, so it must name a column of this select.
            if (tipo == 0)
                sql = sql + " ORDER BY NUMSUCURSAL, CAST(V.FECHAVENTA AS DATETIME), " + orden + ", NUMVENTA ";
            else
                sql = sql + " ORDER BY NUMSUCURSAL, MES, " + orden + ", CAST(V.FECHAVENTA AS DATETIME), NUMVENTA ";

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
                        if (tipo == 0)
                            row["Campo2"] = dr["FECHAVENTA"];
                        else
                        {
                            // When grouping by month, Campo2 holds the upper-cased text
                            // funcion.textomes returns for the month number instead of a date.
                            int mes = Convert.ToInt32(dr["MES"]);
                            row["Campo2"] = funcion.textomes(ref mes).ToUpper();
                        }
                        // orden also decides which code and description fill Campo3 and Campo17
                        // and which label goes in Campo20. Any value other than the two tested
                        // falls back to client type.
                        if (orden == "NUMVENDEDORORDEN")
                        {
                            row["Campo3"] = dr["NUMVENDEDOR"];
                            row["Campo17"] = dr["NUMVENDEDOR"] + " - " + dr["DESVENDEDOR"];
                            row["Campo20"] = "Vendedor";
                        }
                        else if (orden == "DESCOMPROBANTE")
                        {
                            row["Campo3"] = dr["NUMTIPOCOMPRO"];
                            row["Campo17"] = dr["DESCOMPROBANTE"];
                            row["Campo20"] = "Comprobante";
                        }
                        else
                        {
                            row["Campo3"] = dr["NUMTIPOCLIENTE"];
                            row["Campo17"] = dr["DESTIPOCLIENTE"];
                            row["Campo20"] = "Tipo Cliente";
                        }

                        row["Campo18"] = dr["NUMVENTA"];
                        row["Campo8"] = dr["NUMCLIENTE"];
                        row["Campo9"] = dr["CLIENTE"];
                        // A payment mode of 0 is shown as cash; every other value is shown as
                        // credit.
                        if (Convert.ToDecimal(dr["MODALIDADPAGO"]) == 0)
                            row["Campo4"] = "CONTADO";
                        else
                            row["Campo4"] = "CRÉDITO";

                        // Same-currency invoices keep their stored amounts unrounded.
                        if (codMoneda == Convert.ToInt64(dr["CODMONEDA"]))
                        {
                            row["Numero2"] = dr["TOTALGRAVADA"];
                            row["Numero3"] = dr["TOTALEXENTA"];
                            row["Numero4"] = dr["TOTALDESCUENTO"];
                            row["Numero6"] = dr["TOTALIVA"];
                            row["Numero5"] = dr["TOTALFACTURA"];
                        }
                        else
                        {                
                            // The product already computed in SQL is divided by the report rate
                            // and rounded. For example, a taxed total of 200 at rate 7300 gives
                            // 1,460,000, and with cotizacion "7000" and two decimals that becomes
                            // 208.57. cotizacion is parsed with the current culture on every row.
                            row["Numero2"] = Math.Round(Convert.ToDecimal(dr["TOTALGRAVADAINFORME"])/Convert.ToDecimal(cotizacion),candecimales);
                            row["Numero3"] = Math.Round(Convert.ToDecimal(dr["TOTALEXENTAINFORME"]) / Convert.ToDecimal(cotizacion), candecimales);
                            row["Numero4"] = Math.Round(Convert.ToDecimal(dr["TOTALDESCUENTOINFORME"]) / Convert.ToDecimal(cotizacion), candecimales);
                            row["Numero6"] = Math.Round(Convert.ToDecimal(dr["TOTALIVAINFORME"]) / Convert.ToDecimal(cotizacion), candecimales);
                            row["Numero5"] = Math.Round(Convert.ToDecimal(dr["TOTALFACTURAINFORME"]) / Convert.ToDecimal(cotizacion), candecimales);
                        }

                        ds.Tables["Detalle"].Rows.Add(row);
                    }
                    // The header row is added only if every detail row was read without an
                    // exception.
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
                    // DataRow lookup by name falls back to a case-insensitive match, so "campo15"
                    // and the lowercase "campo3" and "campo30" reach columns named with a capital
                    // C.
                    row["campo15"] = fechaHasta;
                    row["Campo2"] = moneda_informe;
                    // The rate text is stored in a numeric header column and relies on the DataRow
                    // converting it.
                    row["Numero2"] = cotizacion;
                    row["Numero3"] = resumen;
                    if (usuario != "")
                        row["Campo4"] = "por " + usuario;

                    // Only tipoVenta values 1 and 2 get a label; any other value leaves campo3
                    // unset.
                    if (tipoVenta == 1)
                        row["campo3"] = "Minoristas";
                    else if (tipoVenta == 2)
                        row["campo3"] = "Mayoristas";
                    if (tipo == 0)
                        row["campo30"] = "Fecha";
                    else
                        row["campo30"] = "Mes";
                    ds.Tables["Cabecera"].Rows.Add(row);
                }
                catch (SqlException ex)
                {
                    // Only SqlException is handled here. Other exceptions pass through the
                    // finally, which closes the connection, and are then shown by the outer catch.
                    Interaction.MsgBox(ex.ToString(), MsgBoxStyle.OkOnly);
                }
                finally
                {
                    ser.Cerrar(ref sqlc);
                }
            }
            catch (Exception ex)
            {
                // This also receives non-SQL errors from the reading loop, so Cerrar may run a
                // second time after the finally.
                Interaction.MsgBox(ex.ToString(), MsgBoxStyle.OkOnly);
                ser.Cerrar(ref sqlc);
            }
            // The shared DataSet is returned even after an error, possibly with Detalle rows but
            // no Cabecera row.
            return ds;
        }//Fin función Facturas
 

    }
}
