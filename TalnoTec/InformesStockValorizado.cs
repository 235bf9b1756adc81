/*
 * Produces a valued stock report per product and branch at a cut-off date. The SQL returns one row
 * per PRODUCTOSUCURSAL entry of a product with ACTUALIZARSTOCK = 1. Each row carries its quantity
 * since the last inventory and, as subqueries, the totals of each movement type between
 * PS.ULTIMOINVENTARIO and the cut-off. The C# loop nets those movements into a stock figure, skips
 * zero stock unless asked to keep it, prices it in the report currency and writes it to Detalle. A
 * single Cabecera row then records the filter labels. The method shares ds, cmd, dr, row and sqlc
 * with the other Informes report methods.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Security.Principal;
using Microsoft.VisualBasic;

namespace TalnoTec
{
    public partial class Informes
    {

        /// <summary>
        /// The Des/Has, categoria, subcategoria, marca, MonedaInforme and PRODUCTO parameters are
        /// only written to the header row. The filtering and extra sorting come from condiciones,
        /// condicionesSucursal and Orden, which are pasted into the SQL text. CODPOLLITO and
        /// CODPOLLO are product codes that get their own stock and cost rules.
        /// </summary>
        public DataSet InfStockValorizadoConOpciones(string HastaFecha, string DesSuc1, string DesSuc2, string DesFami1, string DesFami2,
            string DesLin1, string DesLin2, string DesRub1, string DesRub2, string DesProd1, string DesProd2, string DesUnidad, string HasUnidad, string DesCuenta, string HasCuenta,

            string desdecategoria, string hastacategoria, string desdesubcategoria, string hastasubcategoria, string desdemarca, string hastamarca,

            string MonedaInforme, string CotizacionMonedaInf, long codMoneda, int canDecimales, bool mostrarStockCero, decimal CotizafactorIngresado,
            string PRODUCTO1, string PRODUCTO2, string PRODUCTO3,
            string condiciones, string condicionesSucursal,
            string Orden, bool resumen, bool recalcular, byte titulo, byte tipo, long CODPOLLITO, long CODPOLLO)
        {
            // Clearing the shared ds drops rows from any earlier report before ReadXml reloads the
            // layout.
            ds.Clear();

            // condiciones follows the WHERE clause after a space, so it must be empty or begin
            // with AND. condicionesSucursal follows condiciones with no separator, so it must
            // begin with a space if it is not empty. Both may use PS, S, P, F, L, R, UM, M, PL,
            // CP, SC and MC. Orden comes right after the fixed ORDER BY NUMSUCURSAL,
            // NUMPLANCUENTA, so it must be empty or begin with a comma.
            sql = "";
            // @HASTAFECHA is not declared in this text. It is the command parameter holding the
            // caller's date string, and CAST turns it into @FECHAHASTA using the server's date
            // settings. COTIZACION is the FACTORVENTA of the latest COTIZACION row on or before
            // that date for the product's currency, or 0 if there is none, which values the
            // product at 0. Each movement subquery sums one document type for the same branch and
            // product from PS.ULTIMOINVENTARIO to @FECHAHASTA, both ends inclusive, and ISNULL
            // turns no matches into 0.
            sql = " DECLARE	@EMPRESA NUMERIC(9,0), "
                + " @FECHAHASTA DATETIME "
                + " SET @EMPRESA = " + empCodigo + " "
                + " SET @FECHAHASTA = CAST(@HASTAFECHA AS DATETIME) "

                + " SELECT S.CODSUCURSAL, RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, "
                + " REPLICATE('0',25-LEN(RTRIM(P.CODIGOBARRA)))+LTRIM(RTRIM(P.CODIGOBARRA)) AS CODIGOBARRAORDEN, "
                + " P.CODPRODUCTO, RTRIM(P.CODIGOBARRA) AS CODIGOBARRA, RTRIM(P.DESPRODUCTO) AS DESPRODUCTO, "
                + " P.CODFAMILIA, RTRIM(F.NUMFAMILIA) AS NUMFAMILIA, RTRIM(F.DESFAMILIA) AS DESFAMILIA, "
                + " P.CODLINEA, RTRIM(L.NUMLINEA) AS NUMLINEA, RTRIM(L.DESLINEA)AS DESLINEA, "
                + " P.CODRUBRO, RTRIM(R.NUMRUBRO) AS NUMRUBRO, RTRIM(R.DESRUBRO) AS DESRUBRO, "

                + " ISNULL(CP.CODCATEGORIA,0) AS CODCATEGORIA, ISNULL(RTRIM(CP.NUMCATEGORIA),'') AS NUMCATEGORIA, ISNULL(RTRIM(CP.DESCATEGORIA),'') AS DESCATEGORIA, "
                + " ISNULL(SC.CODSUBCATEGORIA,0) AS CODSUBCATEGORIA, ISNULL(RTRIM(SC.NUMSUBCATEGORIA),'') AS NUMSUBCATEGORIA, ISNULL(RTRIM(SC.DESSUBCATEGORIA),'') AS DESSUBCATEGORIA, "
                + " ISNULL(MC.CODMARCA,0) AS CODMARCA, ISNULL(RTRIM(MC.NUMMARCA),'') AS NUMMARCA, ISNULL(RTRIM(MC.DESMARCA),'') AS DESMARCA, "

                + " ISNULL(RTRIM(PL.NUMPLANCUENTA), '0') AS NUMPLANCUENTA, ISNULL(RTRIM(PL.DESPLANCUENTA), 'CUENTA NO ASIGNADA') AS DESPLANCUENTA, "

                + " P.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, "

                + " ISNULL((SELECT C.FACTORVENTA "
                + " FROM COTIZACION C "
                + " WHERE C.CODMONEDA = P.CODMONEDA "
                + " AND C.FECHAMOVIMIENTO = (SELECT MAX(CO.FECHAMOVIMIENTO) "
                + "                          FROM COTIZACION CO "
                + " 					     WHERE CO.CODMONEDA = C.CODMONEDA "
                + "                          AND CO.FECHAMOVIMIENTO <= @FECHAHASTA)), 0) AS COTIZACION, "
                + " ISNULL(P.ULTIMOCOSTO,0) AS ULTIMOCOSTO, ISNULL(P.COSTOPP,0) AS COSTOPP, "
                + " ISNULL(PS.COSTOPPALCIERRE, 0) AS CPPALCIERRE, "
                + " RTRIM(UM.DESMEDIDA) AS UNIDAD, "
                + " PS.STOCKINICIAL AS CANTIDADINICIAL, "
                + " PS.CANTIDAD AS CANTIDADACTUAL, "

                /*COMPRA*/
                + " ISNULL((SELECT SUM(CD.CANTIDADCOMPRA) "
                + " FROM COMPRAS C INNER JOIN COMPRASDETALLE CD ON C.CODCOMPRA = CD.CODCOMPRA "
                + " WHERE C.CODSUCURSAL = PS.CODSUCURSAL "
                + " AND CD.CODPRODUCTO = PS.CODPRODUCTO "
                + " AND C.FECHACOMPRA >= PS.ULTIMOINVENTARIO "
                + " AND C.FECHACOMPRA <= @FECHAHASTA), 0) AS CANTIDADCOMPRADA, "

                /*VENTAS*/
                + " ISNULL((SELECT SUM(VD.CANTIDADVENTA) "
                + " FROM VENTAS V INNER JOIN VENTASDETALLE VD ON VD.CODVENTA = V.CODVENTA "
                + " WHERE V.CODSUCURSAL = PS.CODSUCURSAL "
                + " AND VD.CODPRODUCTO = PS.CODPRODUCTO "
                + " AND V.ESTADO = 0 "
                + " AND V.FECHAVENTA >= PS.ULTIMOINVENTARIO "
                + " AND V.FECHAVENTA <= @FECHAHASTA), 0) AS CANTIDADVENDIDA, "

                /*AJUSTE POSITIVO*/
                + " ISNULL((SELECT SUM(AD.CANTIDADAJUSTE) "
                + " FROM AJUSTE A INNER JOIN AJUSTEDETALLE AD ON AD.CODAJUSTE = A.CODAJUSTE "
                + " WHERE A.CODSUCURSAL = PS.CODSUCURSAL "
                + " AND AD.CODPRODUCTO = PS.CODPRODUCTO "
                + " AND A.TIPOAJUSTE = 1 "
                + " AND A.FECHAAJUSTE >= PS.ULTIMOINVENTARIO "
                + " AND A.FECHAAJUSTE <= @FECHAHASTA), 0) AS CANTIDADAJUSTEPOSITIVO, "

                /*AJUSTE NEGATIVO*/
                + " ISNULL((SELECT SUM(AD.CANTIDADAJUSTE) "
                + " FROM AJUSTE A INNER JOIN AJUSTEDETALLE AD ON AD.CODAJUSTE = A.CODAJUSTE "
                + " WHERE A.CODSUCURSAL = PS.CODSUCURSAL "
                + " AND AD.CODPRODUCTO = PS.CODPRODUCTO "
                + " AND A.TIPOAJUSTE = 0 "
                + " AND A.FECHAAJUSTE >= PS.ULTIMOINVENTARIO "
                + " AND A.FECHAAJUSTE <= @FECHAHASTA), 0) AS CANTIDADAJUSTENEGATIVO, "

                /*TRANSFERENCIA DE SALIDA*/
                + " ISNULL((SELECT SUM(TD.CANTIDADTRANFERENCIA) "
                + " FROM TRANFERENCIA T INNER JOIN TRANSFERENCIASDETALLE TD ON TD.CODTRANSFERENCIA = T.CODTRANSFERENCIA "
                + " WHERE T.CODSUCURSAL = PS.CODSUCURSAL "
                + " AND TD.CODPRODUCTO = PS.CODPRODUCTO "
                + " AND T.FECHATRANSFERENCIA >= PS.ULTIMOINVENTARIO "
                + " AND T.FECHATRANSFERENCIA <= @FECHAHASTA), 0) AS CANTIDADTRANSFERENCIASALIDA, "

                /*TRANSFERENCIA DE ENTRADA*/
                + " ISNULL((SELECT SUM(TD.CANTIDADTRANFERENCIA) "
                + " FROM TRANFERENCIA T INNER JOIN TRANSFERENCIASDETALLE TD ON TD.CODTRANSFERENCIA = T.CODTRANSFERENCIA "
                + " WHERE T.SUCURSALDESTINO = PS.CODSUCURSAL "
                + " AND TD.CODPRODUCTO = PS.CODPRODUCTO "
                + " AND T.FECHATRANSFERENCIA >= PS.ULTIMOINVENTARIO "
                + " AND T.FECHATRANSFERENCIA <= @FECHAHASTA), 0) AS CANTIDADTRANSFERENCIAENTRADA, "

                /*DEVOLUCION DE VENTA*/
                + " ISNULL((SELECT SUM(DD.CANTIDADDEVUELTA) "
                + " FROM DEVOLUCION D INNER JOIN DEVOLUCIONDETALLE DD ON DD.CODDEVOLUCION = D.CODDEVOLUCION "
                + " WHERE D.CODSUCURSAL = PS.CODSUCURSAL "
                + " AND DD.CODPRODUCTO = PS.CODPRODUCTO "
                + " AND D.FECHADEVOLUCION >= PS.ULTIMOINVENTARIO "
                + " AND D.FECHADEVOLUCION <= @FECHAHASTA AND D.ESTADO = 0 ), 0) AS CANTIDADDEVUELTA, "

                /*ORDEN PRODUCCION*/
                + " ISNULL((SELECT SUM(OPM.CANTIDAD) "
                + " FROM ORDENPRODUCCION OP "
                + " INNER JOIN ORDENPRODUCCIONDETALLE OPD ON OPD.CODORDENPRODUCCION = OP.CODORDENPRODUCCION "
                + " INNER JOIN ORDENPRODUCCIONMATERIAPRIMA OPM ON OPD.CODORDENPRODUCCION = OPM.CODORDENPRODUCCION "
                + " AND OPD.CODPRODUCTO = OPM.CODPRODUCTO "
                + " WHERE OPM.CODSUCURSAL = PS.CODSUCURSAL "
                + " AND OPM.CODPRODUCTOMATERIAPRIMA = PS.CODPRODUCTO "
                + " AND OP.FECHAOP >= PS.ULTIMOINVENTARIO "
                + " AND OP.FECHAOP <= @FECHAHASTA), 0) AS CANTIDADORDENPRODUCCION, "

                /*INGRESO DE PRODUCCION*/
                + " ISNULL((SELECT SUM(IPD.CANTIDAD) "
                + " FROM PRODUCCIONINGRESOPRODUCTO IP INNER JOIN PRODUCCIONINGRESOPRODUCTODET IPD ON IP.CODINGRESOPROTER = IPD.CODINGRESOPROTER "
                + " WHERE IP.CODSUCURSAL = PS.CODSUCURSAL "
                + " AND IPD.CODPRODUCTO = PS.CODPRODUCTO "
                + " AND IP.FECHACOMPROBANTE >= PS.ULTIMOINVENTARIO "
                + " AND IP.FECHACOMPROBANTE <= @FECHAHASTA), 0) AS CANTIDADINGRESOPRODUCCION, "

                /*PRODUCCION DE POLLITOS*/
                + " ISNULL((SELECT SUM(PPD.CANTIDAD) "
                + " FROM PRODUCCIONPOLLODETALLE PPD INNER JOIN PRODUCCIONPOLLO PP ON PP.CODPRODUCCION = PPD.CODPRODUCCION "
                + " WHERE PP.CODSUCURSAL = PS.CODSUCURSAL "
                + " AND PPD.CODPRODUCTO = PS.CODPRODUCTO "
                + " AND PPD.CODPRODUCTO NOT IN(" + CODPOLLITO + ", " + CODPOLLO + ") "
                + " AND PPD.FECHA >= PS.ULTIMOINVENTARIO "
                + " AND PPD.FECHA <= @FECHAHASTA), 0) AS CANTIDADPRODUCCIONPOLLO, "

                /*PREPARACION PARA TRANSFERENCIA EN PRODUCCION*/
                + " ISNULL((SELECT SUM(TD.CANTIDADTRANFERENCIA) "
                + " FROM TRANFERENCIA T INNER JOIN TRANSFERENCIASDETALLE TD ON TD.CODTRANSFERENCIA = T.CODTRANSFERENCIA "
                + " WHERE T.CODSUCURSAL = PS.CODSUCURSAL "
                + " AND TD.CODPRODUCTO = " + CODPOLLO + " "
                + " AND T.FECHATRANSFERENCIA >= PS.ULTIMOINVENTARIO "
                + " AND T.FECHATRANSFERENCIA <= @FECHAHASTA), 0) AS CANTIDADPARASALIDA "


                + " FROM PRODUCTOSUCURSAL PS INNER JOIN SUCURSAL S ON S.CODSUCURSAL = PS.CODSUCURSAL "
                + " INNER JOIN PRODUCTOS P ON P.CODPRODUCTO = PS.CODPRODUCTO "
                + " INNER JOIN FAMILIA F ON P.CODFAMILIA = F.CODFAMILIA "
                + " INNER JOIN LINEA L ON P.CODLINEA = L.CODLINEA "
                + " INNER JOIN RUBRO R ON P.CODRUBRO = R.CODRUBRO "
                + " INNER JOIN UNIDADMEDIDA UM ON P.CODMEDIDA = UM.CODMEDIDA "
                + " INNER JOIN MONEDA M ON M.CODMONEDA = P.CODMONEDA "

                + " LEFT OUTER JOIN PLANCUENTAS PL ON P.CUENTAMERCADERIA = PL.CODPLANCUENTA "

                + " LEFT OUTER JOIN CATEGORIAPRODUCTO CP ON P.CODCATEGORIA = CP.CODCATEGORIA "
                + " LEFT OUTER JOIN SUBCATEGORIAPRODUCTO SC ON P.CODSUBCATEGORIA = SC.CODSUBCATEGORIA "
                + " LEFT OUTER JOIN MARCA MC ON P.CODMARCA = MC.CODMARCA "

                + " WHERE P.ACTUALIZARSTOCK = 1 AND P.CODEMPRESA = @EMPRESA " + condiciones + condicionesSucursal + " ORDER BY NUMSUCURSAL, NUMPLANCUENTA " + Orden;
            try
            {
                ds.ReadXml(direccion);
                ser.Abrir(ref sqlc);

                cmd.Connection = sqlc;
                cmd.CommandText = sql;
                // Earlier parameters are cleared first because cmd is shared, so a second call
                // does not send @HASTAFECHA twice. A null HastaFecha is sent as an empty string
                // rather than DBNull.
                cmd.Parameters.Clear();
                cmd.Parameters.AddWithValue("@HASTAFECHA", HastaFecha ?? "");

                // CommandTimeout is in seconds, so the query can run for over an hour before
                // SqlCommand stops waiting.
                cmd.CommandTimeout = 5000;
                dr = cmd.ExecuteReader();
                while (dr.Read())
                {
                    // Stock is CANTIDADINICIAL plus purchases, sale returns with ESTADO 0,
                    // TIPOAJUSTE 1 adjustments, transfers whose SUCURSALDESTINO is this branch and
                    // production intakes. From that it subtracts sales with ESTADO 0, TIPOAJUSTE 0
                    // adjustments, transfers out of this branch, raw material used by production
                    // orders and PRODUCCIONPOLLODETALLE quantities. For example, 100 + 50 + 5 + 2
                    // + 10 + 0 - (40 + 3 + 20 + 0 + 0) = 104. A NULL STOCKINICIAL makes
                    // Convert.ToDecimal throw, which ends the loop in the catch.
                    Decimal stock = Convert.ToDecimal(dr["CANTIDADINICIAL"]) + Convert.ToDecimal(dr["CANTIDADCOMPRADA"]) + Convert.ToDecimal(dr["CANTIDADDEVUELTA"]) + Convert.ToDecimal(dr["CANTIDADAJUSTEPOSITIVO"]) + Convert.ToDecimal(dr["CANTIDADTRANSFERENCIAENTRADA"]) + Convert.ToDecimal(dr["CANTIDADINGRESOPRODUCCION"]) - (Convert.ToDecimal(dr["CANTIDADVENDIDA"]) + Convert.ToDecimal(dr["CANTIDADAJUSTENEGATIVO"]) + Convert.ToDecimal(dr["CANTIDADTRANSFERENCIASALIDA"]) + Convert.ToDecimal(dr["CANTIDADORDENPRODUCCION"]) + Convert.ToDecimal(dr["CANTIDADPRODUCCIONPOLLO"]));

                    // For CODPOLLITO and CODPOLLO the movement total is replaced by
                    // CANTIDADACTUAL, so their stock does not depend on HastaFecha.
                    if (Convert.ToInt64(dr["CODPRODUCTO"]) == CODPOLLITO || Convert.ToInt64(dr["CODPRODUCTO"]) == CODPOLLO)
                        stock = Convert.ToDecimal(dr["CANTIDADACTUAL"]);

                    // Rows with a net stock of exactly zero are skipped unless mostrarStockCero is
                    // set; negative stock is kept.
                    if (stock != 0 || mostrarStockCero)
                    {
                        row = ds.Tables["Detalle"].NewRow();
                        row["Campo1"] = dr["NUMFAMILIA"];
                        row["Campo2"] = dr["NUMLINEA"];
                        row["Campo3"] = dr["NUMRUBRO"];
                        row["Campo4"] = dr["DESFAMILIA"];
                        row["Campo5"] = dr["DESLINEA"];
                        row["Campo6"] = dr["DESRUBRO"];
                        row["Campo7"] = dr["CODIGOBARRA"];
                        row["Campo8"] = dr["DESPRODUCTO"];
                        row["Campo9"] = dr["NUMPLANCUENTA"];
                        row["Campo10"] = dr["DESPLANCUENTA"];
                        row["Campo11"] = dr["UNIDAD"];
                        row["Campo12"] = dr["NUMSUCURSAL"];
                        row["Campo13"] = dr["DESSUCURSAL"];
                        // Numero1 always holds CANTIDADACTUAL and Numero2 holds the stock used for
                        // valuation. For CODPOLLITO and CODPOLLO the two are equal.
                        row["Numero1"] = dr["CANTIDADACTUAL"];
                        row["Numero2"] = stock;
                        // CODPOLLITO and CODPOLLO are costed at CPPALCIERRE, falling back to
                        // ULTIMOCOSTO when that is 0; every other product uses COSTOPP. The second
                        // else belongs to this outer CODPOLLITO test because the inner if already
                        // has its own else, so changing braces here changes which products get
                        // which cost.
                        if (Convert.ToInt64(dr["CODPRODUCTO"]) == CODPOLLITO)
                            if (Convert.ToDecimal(dr["CPPALCIERRE"]) == 0)
                            {
                                // Numero3 is the unit cost times COTIZACION divided by
                                // CotizacionMonedaInf, and Numero4 is that unit cost times stock,
                                // with no rounding. For example, COSTOPP 14000, COTIZACION 1 and
                                // CotizacionMonedaInf "7000" give 2, and with stock 104 give 208.
                                // CotizacionMonedaInf is parsed with the current culture each time
                                // it is used. Non-numeric text throws FormatException and "0"
                                // throws DivideByZeroException, and both end in the catch.
                                row["Numero3"] = Convert.ToDecimal(dr["ULTIMOCOSTO"]) * Convert.ToDecimal(dr["COTIZACION"]) / Convert.ToDecimal(CotizacionMonedaInf);
                                row["Numero4"] = (Convert.ToDecimal(dr["ULTIMOCOSTO"]) * Convert.ToDecimal(dr["COTIZACION"]) / Convert.ToDecimal(CotizacionMonedaInf)) * stock;
                            }
                            else
                            {
                                row["Numero3"] = Convert.ToDecimal(dr["CPPALCIERRE"]) * Convert.ToDecimal(dr["COTIZACION"]) / Convert.ToDecimal(CotizacionMonedaInf);
                                row["Numero4"] = (Convert.ToDecimal(dr["CPPALCIERRE"]) * Convert.ToDecimal(dr["COTIZACION"]) / Convert.ToDecimal(CotizacionMonedaInf)) * stock;
                            }
                        else
                            if (Convert.ToInt64(dr["CODPRODUCTO"]) == CODPOLLO)
                            {
                                if (Convert.ToDecimal(dr["CPPALCIERRE"]) == 0)
                                {
                                    row["Numero3"] = Convert.ToDecimal(dr["ULTIMOCOSTO"]) * Convert.ToDecimal(dr["COTIZACION"]) / Convert.ToDecimal(CotizacionMonedaInf);
                                    row["Numero4"] = (Convert.ToDecimal(dr["ULTIMOCOSTO"]) * Convert.ToDecimal(dr["COTIZACION"]) / Convert.ToDecimal(CotizacionMonedaInf)) * stock;
                                }
                                else
                                {
                                    row["Numero3"] = Convert.ToDecimal(dr["CPPALCIERRE"]) * Convert.ToDecimal(dr["COTIZACION"]) / Convert.ToDecimal(CotizacionMonedaInf);
                                    row["Numero4"] = (Convert.ToDecimal(dr["CPPALCIERRE"]) * Convert.ToDecimal(dr["COTIZACION"]) / Convert.ToDecimal(CotizacionMonedaInf)) * stock;
                                }
                            }
                            else
                            {
                                row["Numero3"] = Convert.ToDecimal(dr["COSTOPP"]) * Convert.ToDecimal(dr["COTIZACION"]) / Convert.ToDecimal(CotizacionMonedaInf);
                                row["Numero4"] = (Convert.ToDecimal(dr["COSTOPP"]) * Convert.ToDecimal(dr["COTIZACION"]) / Convert.ToDecimal(CotizacionMonedaInf)) * stock;
                            }

                        ds.Tables["Detalle"].Rows.Add(row);
                    }
                }

                // The header row is added only if the whole loop finished. Numero2 carries titulo.
                row = ds.Tables["Cabecera"].NewRow();
                row["Numero2"] = titulo;
                row["Campo1"] = empDescripcion;
                // Strings.RTrim strips trailing spaces from the branch, product, family, line and
                // rubro labels; the other labels are stored as passed.
                row["Campo3"] = Strings.RTrim(DesSuc1);
                row["Campo4"] = Strings.RTrim(DesSuc2);
                row["Campo5"] = Strings.RTrim(DesProd1);
                row["Campo6"] = Strings.RTrim(DesProd2);
                row["Campo7"] = Strings.RTrim(DesFami1);
                row["Campo8"] = Strings.RTrim(DesFami2);
                row["Campo9"] = Strings.RTrim(DesLin1);
                row["Campo11"] = Strings.RTrim(DesLin2);
                row["Campo17"] = Strings.RTrim(DesRub1);
                row["Campo18"] = Strings.RTrim(DesRub2);

                row["Campo23"] = desdecategoria;
                row["Campo24"] = hastacategoria;
                row["Campo25"] = desdesubcategoria;
                row["Campo26"] = hastasubcategoria;
                row["Campo27"] = desdemarca;
                row["Campo28"] = hastamarca;

                row["Campo13"] = MonedaInforme;
                row["Campo14"] = PRODUCTO1;
                row["Campo15"] = PRODUCTO2;
                row["Campo16"] = PRODUCTO3;
                // Campo10 keeps HastaFecha as the caller's text, not as the parsed date.
                row["Campo10"] = HastaFecha;
                row["Campo19"] = DesUnidad;
                row["Campo20"] = HasUnidad;
                row["Campo21"] = DesCuenta;
                row["Campo22"] = HasCuenta;

                // resumen is stored as text: "0" when true and "1" when false.
                if (resumen)
                    row["Campo2"] = "0";
                else
                {
                    row["Campo2"] = "1";
                }

                ds.Tables["Cabecera"].Rows.Add(row);

            }
            catch (Exception ex)
            {
                // The exception is shown, not rethrown, and the partly filled ds is still
                // returned.
                System.Windows.Forms.MessageBox.Show(ex.ToString());
            }
            finally
            {
                // The reader is closed before ser.Cerrar releases sqlc, on success or failure.
                if (dr != null)
                    dr.Close();
                ser.Cerrar(ref sqlc);
            }
            // The method returns the shared ds, the same object the envase reports clear and
            // refill.
            return ds;
        }

    }
}
