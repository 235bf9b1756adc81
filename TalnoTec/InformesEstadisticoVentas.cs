/*
 * Builds the statistical sales report per product. One T-SQL batch groups sales lines by family,
 * line, rubro and product, and adds per-product returns, costs, profit and margin through
 * correlated subqueries. Every amount is brought into main currency by multiplying with each
 * document's COTIZACION1. The C# loop copies each group into Detalle, divides money amounts by
 * CotizacionMonedaInf and derives net figures from values already set on the same row. Three local
 * sums carry return totals into the single Cabecera row. Rows are filtered only by
 * condicionesVenta, condicionesDevolucion, Codempresa and HastaFecha; the other range arguments
 * only label the header.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using Funcion;

namespace TalnoTec
{
    public partial class Informes
    {
        // PARAMETROS DEL INFORME ESTADISTICO DE VENTAS
        // Codempresa .... Codigo de Empresa
        // DesdeFecha .... Fecha de inicio de busqueda 
        // HastaFecha .... Fecha de fin de busqueda
        // DesdeSucursal .... Codigo de la Sucursal de inicio
        // HastaSucursal .... Codigo de la Sucursal de fin
        // DesdeFamilia .... Codigo de la Familia de inicio
        // HastaFamilia .... Codigo de la Familia de fin
        // DesdeLinea .... Codigo de la Linea de inicio
        // HastaLinea .... Codigo de la Linea de fin
        // DesdeRubro .... Codigo de la Rubro de inicio
        // HastaRubro .... Codigo de la Rubro de fin
        // DesdeProducto .... Codigo del Producto de inicio
        // HastaProducto .... Codigo del Producto de fin
        public DataSet InfEstadisticoVentas(long Codempresa, string desempresa, string DesdeFecha, string HastaFecha,
                             string DesdeSucursal, string HastaSucursal, string Familia, string DesdeFamilia, string HastaFamilia, string Linea, string DesdeLinea, string HastaLinea,
                             string Rubro, string DesdeRubro, string HastaRubro, string DesdeProducto, string HastaProducto, string MonedaInforme, decimal CotizacionMonedaInf,
                             string DesSuc1, string DesSuc2, string DesFami1, string DesFami2, string DesLin1, string DesLin2, string DesRub1, string DesRub2, string DesProd1, string DesProd2,
                             string desdecategoria, string hastacategoria, string desdesubcategoria, string hastasubcategoria, string desdemarca, string hastamarca,
                             int DTipoDeVta,int HTipoDeVta, string Orden, string Ascendente, string OrdenDelInfor, int canDecimales, string condicionesVenta, string condicionesDevolucion, int tipocosto)
        {

            // Running totals of returned quantity, returned value at net price and returned value
            // at last cost, summed in main currency and never divided by CotizacionMonedaInf.
            decimal TOTALCANTDEVO = 0;
            decimal TOTALPRECIODEVO = 0;
            decimal TOTALCOSTODEVO = 0;


            ds.Clear();

            // An empty end date becomes today's date in the current culture's short format. That
            // text is cast to DATETIME inside the SQL, so the server must read that format.
            if (string.IsNullOrEmpty(HastaFecha))
            {
                HastaFecha = System.DateTime.Now.ToShortDateString();
            }

            // @EMPRE carries Codempresa into the sales filter and into every return subquery.
            // condicionesVenta follows the status filter (ESTADO 0 or 9) right before GROUP BY, so
            // it must be empty or start with AND over V, S, VD, P, TC, F, L, R, CT, SCT and MC.
            // condicionesDevolucion is repeated inside each return subquery after D.ESTADO = 0,
            // under the same rule, over D, SU, DD, PR, FA, LI, RU, CT, SCT and MC. HastaFecha has
            // its single quotes doubled so it stays one literal.
            sql = "DECLARE @EMPRE AS NUMERIC(9) " +
                  "SET @EMPRE = " + Codempresa + " " + 
                  "SELECT MAX(RTRIM(P.CODIGOBARRA)) AS CODIGOBARRA, " +
                  " REPLICATE('0',25-LEN(MAX(RTRIM(P.CODIGOBARRA))))+LTRIM(MAX(RTRIM(P.CODIGOBARRA))) AS CODIGOBARRAORDEN, " +
                  "MAX(RTRIM(P.DESPRODUCTO)) AS DESPRODUCTO, MAX(V.CODSUCURSAL) AS CODSUCURSAL, MAX(RTRIM(S.NUMSUCURSAL)) AS NUMSUCURSAL, " +
                  "MAX(RTRIM(DESSUCURSAL)) AS DESSUCURSAL, ISNULL(MAX(P.CODFAMILIA), 0) AS CODFAMILIA, ISNULL(MAX(P.CODLINEA), 0) AS CODLINEA, " +
                  "ISNULL(MAX(P.CODRUBRO), 0) AS CODRUBRO, ISNULL(MAX(RTRIM(F.NUMFAMILIA)), '') AS NUMFAMILIA, ISNULL(MAX(RTRIM(F.DESFAMILIA)),'') AS DESFAMILIA, " +
                  "ISNULL(MAX(RTRIM(L.NUMLINEA)), '') AS NUMLINEA, ISNULL(MAX(RTRIM(L.DESLINEA)), '') AS DESLINEA, ISNULL(MAX(RTRIM(R.NUMRUBRO)), '') AS NUMRUBRO, " +
                  "ISNULL(MAX(RTRIM(R.DESRUBRO)), '') AS DESRUBRO, MAX(P.CODPRODUCTO) AS CODPRODUCTO, SUM(VD.CANTIDADVENTA) AS CANTIDADVENTA, " +
                  "MAX(V.CODMONEDA) AS CODMONEDA, MAX(V.COTIZACION1) AS COTIZACION1, MAX(V.COTIZACION2) AS COTIZACION2, AVG((VD.PRECIOVENTANETO * V.COTIZACION1)) AS PRECIONETO, " +
                  "MAX(V.CODMONEDA)AS  CODMONEDA, SUM(((VD.PRECIOVENTANETO * V.COTIZACION1) * VD.CANTIDADVENTA)) AS PRECIOMONEDAPRINCIPAL, " +
                  "SUM(((VD.COSTOULTIMO * V.COTIZACION1) * VD.CANTIDADVENTA)) AS ULTIMOCOSTO, " +
                  "(ISNULL((SELECT SUM(CD.COSTOPROMEDIO * C.COTIZACION1)  FROM COMPRASDETALLE CD, COMPRAS C " +
                  "WHERE(CD.CODCOMPRA = C.CODCOMPRA) " +
                  "AND CD.CODPRODUCTO = P.CODPRODUCTO " +
                  "AND CD.CODCOMPRA = (SELECT MAX(CDE.CODCOMPRA) FROM COMPRASDETALLE CDE, COMPRAS CO " +
                  "WHERE(CDE.CODCOMPRA = CO.CODCOMPRA) " +
                  "AND CO.FECHACOMPRA <= CAST( '" + HastaFecha.Replace("'", "''") + "'  AS DATETIME )" +
                  "AND CDE.CODPRODUCTO = P.CODPRODUCTO)), " +
                  "(ISNULL((SELECT SUM(CASE WHEN PP.COSTOPP = 0 THEN PP.ULTIMOCOSTO " +
                  "    WHEN PP.COSTOPP IS NULL THEN PP.ULTIMOCOSTO " +
                  "    ELSE PP.COSTOPP END * CM.FACTORVENTA) " +
                  "FROM  PRODUCTOS PP, MONEDA M, COTIZACION CM " +
                  "WHERE(PP.CODMONEDA = M.CODMONEDA) " +
                  "AND M.CODMONEDA = CM.CODMONEDA " +
                  "AND PP.CODPRODUCTO = P.CODPRODUCTO " +
                  "AND CM.FECHAMOVIMIENTO = (SELECT MAX(CO.FECHAMOVIMIENTO) " +
                  "FROM PRODUCTOS PR, MONEDA M, COTIZACION CO " +
                  "WHERE(PR.CODPRODUCTO = PP.CODPRODUCTO) " +
                  "AND PR.CODMONEDA = M.CODMONEDA " +
                  "AND M.CODMONEDA = CO.CODMONEDA " +
                  "AND PR.FECHAPP <= PP.FECHAPP)),0))))  " +
                  "AS COSTOPROMEDIO, " +
                  "ISNULL((SELECT SUM(DD.CANTIDADDEVUELTA) " +
                  "FROM DEVOLUCION D " +
                  "INNER JOIN SUCURSAL SU ON D.CODSUCURSAL = SU.CODSUCURSAL " +
                  "INNER JOIN DEVOLUCIONDETALLE DD ON D.CODDEVOLUCION = DD.CODDEVOLUCION " +
                  "INNER JOIN PRODUCTOS PR ON DD.CODPRODUCTO = P.CODPRODUCTO " +
                  "LEFT OUTER JOIN FAMILIA FA ON PR.CODFAMILIA = FA.CODFAMILIA " +
                  "LEFT OUTER JOIN LINEA LI ON PR.CODLINEA = LI.CODLINEA " +
                  "LEFT OUTER JOIN RUBRO RU ON PR.CODRUBRO = RU.CODRUBRO " +
                  "LEFT OUTER JOIN CATEGORIAPRODUCTO CT ON PR.CODCATEGORIA = CT.CODCATEGORIA " +
                  "LEFT OUTER JOIN SUBCATEGORIAPRODUCTO SCT ON PR.CODSUBCATEGORIA = SCT.CODSUBCATEGORIA " +
                  "LEFT OUTER JOIN MARCA MC ON PR.CODMARCA = MC.CODMARCA " +
                  "WHERE D.CODEMPRESA = @EMPRE AND D.ESTADO = 0 " +
                  "AND PR.CODPRODUCTO = P.CODPRODUCTO " +
                  condicionesDevolucion + 
                  "GROUP BY PR.CODPRODUCTO), 0) AS CANTIDADDEVUELTA," +
                  "ISNULL((SELECT SUM(DD.CANTIDADDEVUELTA) " +
                  "FROM DEVOLUCION D " +
                  "INNER JOIN SUCURSAL SU ON D.CODSUCURSAL = SU.CODSUCURSAL " +
                  "INNER JOIN DEVOLUCIONDETALLE DD ON D.CODDEVOLUCION = DD.CODDEVOLUCION " +
                  "INNER JOIN PRODUCTOS PR ON DD.CODPRODUCTO = P.CODPRODUCTO " +
                  "LEFT OUTER JOIN FAMILIA FA ON PR.CODFAMILIA = FA.CODFAMILIA " +
                  "LEFT OUTER JOIN LINEA LI ON PR.CODLINEA = LI.CODLINEA " +
                  "LEFT OUTER JOIN RUBRO RU ON PR.CODRUBRO = RU.CODRUBRO " +
                  "LEFT OUTER JOIN CATEGORIAPRODUCTO CT ON PR.CODCATEGORIA = CT.CODCATEGORIA " +
                  "LEFT OUTER JOIN SUBCATEGORIAPRODUCTO SCT ON PR.CODSUBCATEGORIA = SCT.CODSUBCATEGORIA " +
                  "LEFT OUTER JOIN MARCA MC ON PR.CODMARCA = MC.CODMARCA " +
                  "WHERE D.CODEMPRESA = @EMPRE AND D.ESTADO = 0 AND PR.CODPRODUCTO = P.CODPRODUCTO " +
                  condicionesDevolucion +
                  "GROUP BY PR.CODPRODUCTO), 0) AS TOTALCANTDEVO, " +
                  "( ISNULL((SELECT SUM(CD.COSTOPROMEDIO * C.COTIZACION1)  FROM COMPRASDETALLE CD, COMPRAS C " +
                  "WHERE(CD.CODCOMPRA = C.CODCOMPRA) " +
                  "AND CD.CODPRODUCTO = P.CODPRODUCTO " +
                  "AND CD.CODCOMPRA = (SELECT MAX(CDE.CODCOMPRA) FROM COMPRASDETALLE CDE, COMPRAS CO " +
                  "WHERE(CDE.CODCOMPRA = CO.CODCOMPRA) " +
                  "AND CO.FECHACOMPRA <= CAST( '" + HastaFecha.Replace("'", "''") + "'  AS DATETIME )" +
                  "AND CDE.CODPRODUCTO = P.CODPRODUCTO)), " +
                  "(ISNULL((SELECT SUM(CASE WHEN PP.COSTOPP = 0 THEN PP.ULTIMOCOSTO " +
                  "    WHEN PP.COSTOPP IS NULL THEN PP.ULTIMOCOSTO " +
                  "    ELSE PP.COSTOPP END * CM.FACTORVENTA) " +
                  "FROM  PRODUCTOS PP, MONEDA M, COTIZACION CM " +
                  "WHERE(PP.CODMONEDA = M.CODMONEDA) " +
                  "AND M.CODMONEDA = CM.CODMONEDA " +
                  "AND PP.CODPRODUCTO = P.CODPRODUCTO " +
                  "AND CM.FECHAMOVIMIENTO = (SELECT MAX(CO.FECHAMOVIMIENTO) " +
                  "FROM PRODUCTOS PR, MONEDA M, COTIZACION CO " +
                  "WHERE(PR.CODPRODUCTO = PP.CODPRODUCTO) " +
                  "AND PR.CODMONEDA = M.CODMONEDA " +
                  "AND M.CODMONEDA = CO.CODMONEDA " +
                  "AND PR.FECHAPP <= PP.FECHAPP)),0))))  " +
                  "AS COSTODEVOLUCION, " +
                  "ISNULL((SELECT SUM(DD.CANTIDADDEVUELTA * (DD.COSTOULTIMO * D.COTIZACION1)) " +
                  "FROM DEVOLUCION D " +
                  "INNER JOIN SUCURSAL SU ON D.CODSUCURSAL = SU.CODSUCURSAL " +
                  "INNER JOIN DEVOLUCIONDETALLE DD ON D.CODDEVOLUCION = DD.CODDEVOLUCION " +
                  "INNER JOIN PRODUCTOS PR ON DD.CODPRODUCTO = P.CODPRODUCTO " +
                  "LEFT OUTER JOIN FAMILIA FA ON PR.CODFAMILIA = FA.CODFAMILIA " +
                  "LEFT OUTER JOIN LINEA LI ON PR.CODLINEA = LI.CODLINEA " +
                  "LEFT OUTER JOIN RUBRO RU ON PR.CODRUBRO = RU.CODRUBRO " +
                  "LEFT OUTER JOIN CATEGORIAPRODUCTO CT ON PR.CODCATEGORIA = CT.CODCATEGORIA " +
                  "LEFT OUTER JOIN SUBCATEGORIAPRODUCTO SCT ON PR.CODSUBCATEGORIA = SCT.CODSUBCATEGORIA " +
                  "LEFT OUTER JOIN MARCA MC ON PR.CODMARCA = MC.CODMARCA " +
                  "WHERE D.CODEMPRESA = @EMPRE AND D.ESTADO = 0 AND PR.CODPRODUCTO = P.CODPRODUCTO " +
                  condicionesDevolucion +
                  "GROUP BY PR.CODPRODUCTO), 0) AS TOTALCOSTODEVO, " +
                  "ISNULL((SELECT SUM(DD.CANTIDADDEVUELTA * DD.PRECIONETO * D.COTIZACION1) " +
                  "FROM DEVOLUCION D " +
                  "INNER JOIN SUCURSAL SU ON D.CODSUCURSAL = SU.CODSUCURSAL " +
                  "INNER JOIN DEVOLUCIONDETALLE DD ON D.CODDEVOLUCION = DD.CODDEVOLUCION " +
                  "INNER JOIN PRODUCTOS PR ON DD.CODPRODUCTO = P.CODPRODUCTO " +
                  "LEFT OUTER JOIN FAMILIA FA ON PR.CODFAMILIA = FA.CODFAMILIA " +
                  "LEFT OUTER JOIN LINEA LI ON PR.CODLINEA = LI.CODLINEA " +
                  "LEFT OUTER JOIN RUBRO RU ON PR.CODRUBRO = RU.CODRUBRO " +
                  "LEFT OUTER JOIN CATEGORIAPRODUCTO CT ON PR.CODCATEGORIA = CT.CODCATEGORIA " +
                  "LEFT OUTER JOIN SUBCATEGORIAPRODUCTO SCT ON PR.CODSUBCATEGORIA = SCT.CODSUBCATEGORIA " +
                  "LEFT OUTER JOIN MARCA MC ON PR.CODMARCA = MC.CODMARCA " +
                  "WHERE D.CODEMPRESA = @EMPRE AND D.ESTADO = 0 AND PR.CODPRODUCTO = P.CODPRODUCTO " +
                  condicionesDevolucion +
                  "GROUP BY PR.CODPRODUCTO), 0) AS PRECIODEVOLUCION, " +
                  "ISNULL((SELECT SUM(DD.CANTIDADDEVUELTA * (DD.PRECIONETO * D.COTIZACION1)) " +
                  "FROM DEVOLUCION D " +
                  "INNER JOIN SUCURSAL SU ON D.CODSUCURSAL = SU.CODSUCURSAL " +
                  "INNER JOIN DEVOLUCIONDETALLE DD ON D.CODDEVOLUCION = DD.CODDEVOLUCION " +
                  "INNER JOIN PRODUCTOS PR ON DD.CODPRODUCTO = P.CODPRODUCTO " +
                  "LEFT OUTER JOIN FAMILIA FA ON PR.CODFAMILIA = FA.CODFAMILIA " +
                  "LEFT OUTER JOIN LINEA LI ON PR.CODLINEA = LI.CODLINEA " +
                  "LEFT OUTER JOIN RUBRO RU ON PR.CODRUBRO = RU.CODRUBRO " +
                  "LEFT OUTER JOIN CATEGORIAPRODUCTO CT ON PR.CODCATEGORIA = CT.CODCATEGORIA " +
                  "LEFT OUTER JOIN SUBCATEGORIAPRODUCTO SCT ON PR.CODSUBCATEGORIA = SCT.CODSUBCATEGORIA " +
                  "LEFT OUTER JOIN MARCA MC ON PR.CODMARCA = MC.CODMARCA " +
                  "WHERE D.CODEMPRESA = @EMPRE AND D.ESTADO = 0 AND PR.CODPRODUCTO = P.CODPRODUCTO " +
                  condicionesDevolucion +
                  "GROUP BY PR.CODPRODUCTO), 0) AS TOTALPRECIODEVO, " +
                  "(SUM(VD.PRECIOVENTANETO * V.COTIZACION1 * VD.CANTIDADVENTA) - ISNULL((SELECT SUM(DD.CANTIDADDEVUELTA * DD.PRECIONETO * D.COTIZACION1) " +
                  "FROM DEVOLUCION D " +
                  "INNER JOIN SUCURSAL SU ON D.CODSUCURSAL = SU.CODSUCURSAL " +
                  "INNER JOIN DEVOLUCIONDETALLE DD ON D.CODDEVOLUCION = DD.CODDEVOLUCION " +
                  "INNER JOIN PRODUCTOS PR ON DD.CODPRODUCTO = P.CODPRODUCTO " +
                  "LEFT OUTER JOIN FAMILIA FA ON PR.CODFAMILIA = FA.CODFAMILIA " +
                  "LEFT OUTER JOIN LINEA LI ON PR.CODLINEA = LI.CODLINEA " +
                  "LEFT OUTER JOIN RUBRO RU ON PR.CODRUBRO = RU.CODRUBRO " +
                  "LEFT OUTER JOIN CATEGORIAPRODUCTO CT ON PR.CODCATEGORIA = CT.CODCATEGORIA " +
                  "LEFT OUTER JOIN SUBCATEGORIAPRODUCTO SCT ON PR.CODSUBCATEGORIA = SCT.CODSUBCATEGORIA " +
                  "LEFT OUTER JOIN MARCA MC ON PR.CODMARCA = MC.CODMARCA " +
                  "WHERE D.CODEMPRESA = @EMPRE AND D.ESTADO = 0 AND PR.CODPRODUCTO = P.CODPRODUCTO " +
                  condicionesDevolucion +
                  "GROUP BY PR.CODPRODUCTO), 0)) -  " +
                  "(SUM(VD.COSTOULTIMO * V.COTIZACION1 * VD.CANTIDADVENTA) - " +
                  " ISNULL((SELECT SUM(DD.CANTIDADDEVUELTA * DD.COSTOULTIMO * D.COTIZACION1) " +
                  "FROM DEVOLUCION D " +
                  "INNER JOIN SUCURSAL SU ON D.CODSUCURSAL = SU.CODSUCURSAL " +
                  "INNER JOIN DEVOLUCIONDETALLE DD ON D.CODDEVOLUCION = DD.CODDEVOLUCION " +
                  "INNER JOIN PRODUCTOS PR ON DD.CODPRODUCTO = P.CODPRODUCTO " +
                  "LEFT OUTER JOIN FAMILIA FA ON PR.CODFAMILIA = FA.CODFAMILIA " +
                  "LEFT OUTER JOIN LINEA LI ON PR.CODLINEA = LI.CODLINEA " +
                  "LEFT OUTER JOIN RUBRO RU ON PR.CODRUBRO = RU.CODRUBRO " +
                  "LEFT OUTER JOIN CATEGORIAPRODUCTO CT ON PR.CODCATEGORIA = CT.CODCATEGORIA " +
                  "LEFT OUTER JOIN SUBCATEGORIAPRODUCTO SCT ON PR.CODSUBCATEGORIA = SCT.CODSUBCATEGORIA " +
                  "LEFT OUTER JOIN MARCA MC ON PR.CODMARCA = MC.CODMARCA " +
                  "WHERE D.CODEMPRESA = @EMPRE AND D.ESTADO = 0 AND PR.CODPRODUCTO = P.CODPRODUCTO " +
                  condicionesDevolucion +
                  "GROUP BY PR.CODPRODUCTO), 0)) AS UTILIDAD, " +
                  "((((SUM(VD.PRECIOVENTANETO * V.COTIZACION1 * VD.CANTIDADVENTA) - ISNULL((SELECT SUM(DD.CANTIDADDEVUELTA * DD.PRECIONETO * D.COTIZACION1) " +
                  "FROM DEVOLUCION D " +
                  "INNER JOIN SUCURSAL SU ON D.CODSUCURSAL = SU.CODSUCURSAL " +
                  "INNER JOIN DEVOLUCIONDETALLE DD ON D.CODDEVOLUCION = DD.CODDEVOLUCION " +
                  "INNER JOIN PRODUCTOS PR ON DD.CODPRODUCTO = P.CODPRODUCTO " +
                  "LEFT OUTER JOIN FAMILIA FA ON PR.CODFAMILIA = FA.CODFAMILIA " +
                  "LEFT OUTER JOIN LINEA LI ON PR.CODLINEA = LI.CODLINEA " +
                  "LEFT OUTER JOIN RUBRO RU ON PR.CODRUBRO = RU.CODRUBRO " +
                  "LEFT OUTER JOIN CATEGORIAPRODUCTO CT ON PR.CODCATEGORIA = CT.CODCATEGORIA " +
                  "LEFT OUTER JOIN SUBCATEGORIAPRODUCTO SCT ON PR.CODSUBCATEGORIA = SCT.CODSUBCATEGORIA " +
                  "LEFT OUTER JOIN MARCA MC ON PR.CODMARCA = MC.CODMARCA " +
                  "WHERE D.CODEMPRESA = @EMPRE AND D.ESTADO = 0 AND PR.CODPRODUCTO = P.CODPRODUCTO " +
                  condicionesDevolucion +
                  "GROUP BY PR.CODPRODUCTO), 0)) -  (SUM(VD.COSTOULTIMO * V.COTIZACION1 * VD.CANTIDADVENTA)  " +
                  "-  ISNULL((SELECT SUM(DD.CANTIDADDEVUELTA * DD.COSTOULTIMO * D.COTIZACION1) " +
                  "FROM DEVOLUCION D " +
                  "INNER JOIN SUCURSAL SU ON D.CODSUCURSAL = SU.CODSUCURSAL " +
                  "INNER JOIN DEVOLUCIONDETALLE DD ON D.CODDEVOLUCION = DD.CODDEVOLUCION " +
                  "INNER JOIN PRODUCTOS PR ON DD.CODPRODUCTO = P.CODPRODUCTO " +
                  "LEFT OUTER JOIN FAMILIA FA ON PR.CODFAMILIA = FA.CODFAMILIA " +
                  "LEFT OUTER JOIN LINEA LI ON PR.CODLINEA = LI.CODLINEA " +
                  "LEFT OUTER JOIN RUBRO RU ON PR.CODRUBRO = RU.CODRUBRO " +
                  "LEFT OUTER JOIN CATEGORIAPRODUCTO CT ON PR.CODCATEGORIA = CT.CODCATEGORIA " +
                  "LEFT OUTER JOIN SUBCATEGORIAPRODUCTO SCT ON PR.CODSUBCATEGORIA = SCT.CODSUBCATEGORIA " +
                  "LEFT OUTER JOIN MARCA MC ON PR.CODMARCA = MC.CODMARCA " +
                  "WHERE D.CODEMPRESA = @EMPRE AND D.ESTADO = 0 AND PR.CODPRODUCTO = P.CODPRODUCTO " +
                  condicionesDevolucion +
                  "GROUP BY PR.CODPRODUCTO), 0))) * 100) / CASE " +
                  "(SUM(VD.PRECIOVENTANETO * V.COTIZACION1 * VD.CANTIDADVENTA) - ISNULL((SELECT SUM(DD.CANTIDADDEVUELTA * DD.PRECIONETO * D.COTIZACION1) " +
                  "FROM DEVOLUCION D " +
                  "INNER JOIN SUCURSAL SU ON D.CODSUCURSAL = SU.CODSUCURSAL " +
                  "INNER JOIN DEVOLUCIONDETALLE DD ON D.CODDEVOLUCION = DD.CODDEVOLUCION " +
                  "INNER JOIN PRODUCTOS PR ON DD.CODPRODUCTO = P.CODPRODUCTO " +
                  "LEFT OUTER JOIN FAMILIA FA ON PR.CODFAMILIA = FA.CODFAMILIA " +
                  "LEFT OUTER JOIN LINEA LI ON PR.CODLINEA = LI.CODLINEA " +
                  "LEFT OUTER JOIN RUBRO RU ON PR.CODRUBRO = RU.CODRUBRO " +
                  "LEFT OUTER JOIN CATEGORIAPRODUCTO CT ON PR.CODCATEGORIA = CT.CODCATEGORIA " +
                  "LEFT OUTER JOIN SUBCATEGORIAPRODUCTO SCT ON PR.CODSUBCATEGORIA = SCT.CODSUBCATEGORIA " +
                  "LEFT OUTER JOIN MARCA MC ON PR.CODMARCA = MC.CODMARCA " +
                  "WHERE D.CODEMPRESA = @EMPRE AND D.ESTADO = 0 AND PR.CODPRODUCTO = P.CODPRODUCTO " +
                  condicionesDevolucion +
                  "GROUP BY PR.CODPRODUCTO), 0))" +
                  "WHEN 0 THEN 1 ELSE (SUM(VD.PRECIOVENTANETO * V.COTIZACION1 * VD.CANTIDADVENTA) - " +
                  "ISNULL((SELECT SUM(DD.CANTIDADDEVUELTA * DD.PRECIONETO * D.COTIZACION1) " +
                  "FROM DEVOLUCION D " +
                  "INNER JOIN SUCURSAL SU ON D.CODSUCURSAL = SU.CODSUCURSAL " +
                  "INNER JOIN DEVOLUCIONDETALLE DD ON D.CODDEVOLUCION = DD.CODDEVOLUCION " +
                  "INNER JOIN PRODUCTOS PR ON DD.CODPRODUCTO = P.CODPRODUCTO " +
                  "LEFT OUTER JOIN FAMILIA FA ON PR.CODFAMILIA = FA.CODFAMILIA " +
                  "LEFT OUTER JOIN LINEA LI ON PR.CODLINEA = LI.CODLINEA " +
                  "LEFT OUTER JOIN RUBRO RU ON PR.CODRUBRO = RU.CODRUBRO " +
                  "LEFT OUTER JOIN CATEGORIAPRODUCTO CT ON PR.CODCATEGORIA = CT.CODCATEGORIA " +
                  "LEFT OUTER JOIN SUBCATEGORIAPRODUCTO SCT ON PR.CODSUBCATEGORIA = SCT.CODSUBCATEGORIA " +
                  "LEFT OUTER JOIN MARCA MC ON PR.CODMARCA = MC.CODMARCA " +
                  "WHERE D.CODEMPRESA = @EMPRE AND D.ESTADO = 0 AND PR.CODPRODUCTO = P.CODPRODUCTO " +
                  condicionesDevolucion +
                  "GROUP BY PR.CODPRODUCTO), 0)) END) AS PORCENUTILI " +
                  "FROM VENTAS V " +
                  "INNER JOIN SUCURSAL S ON V.CODSUCURSAL = S.CODSUCURSAL " +
                  "INNER JOIN VENTASDETALLE VD ON V.CODVENTA = VD.CODVENTA " +
                  "INNER JOIN PRODUCTOS P ON VD.CODPRODUCTO = P.CODPRODUCTO " +
                  "INNER JOIN TIPOCOMPROBANTE TC ON V.CODCOMPROBANTE = TC.CODCOMPROBANTE " +
                  "LEFT OUTER JOIN FAMILIA F ON P.CODFAMILIA = F.CODFAMILIA " +
                  "LEFT OUTER JOIN LINEA L ON P.CODLINEA = L.CODLINEA " +
                  "LEFT OUTER JOIN RUBRO R ON P.CODRUBRO = R.CODRUBRO " +
                  "LEFT OUTER JOIN CATEGORIAPRODUCTO CT ON P.CODCATEGORIA = CT.CODCATEGORIA " +
                  "LEFT OUTER JOIN SUBCATEGORIAPRODUCTO SCT ON P.CODSUBCATEGORIA = SCT.CODSUBCATEGORIA " +
                  "LEFT OUTER JOIN MARCA MC ON P.CODMARCA = MC.CODMARCA " +
                  "WHERE V.CODEMPRESA = @EMPRE " +
                  "AND (V.ESTADO = 0 OR V.ESTADO = 9) " +  condicionesVenta +
                  "GROUP BY F.CODFAMILIA, L.CODLINEA, R.CODRUBRO, P.CODPRODUCTO " +
                  "ORDER BY NUMFAMILIA, NUMLINEA, NUMRUBRO ";
            // Orden and Ascendente are appended after NUMRUBRO in ORDER BY, so a non-empty Orden
            // must continue that list, e.g. by starting with a comma. CODIGOBARRAORDEN pads the
            // barcode with zeros to 25 characters so digit-only codes sort by value as text: 123
            // becomes 22 zeros then 123. Over 25 characters, REPLICATE gets a negative count and
            // the column is NULL. Each product forms one group; MAX of sale columns such as
            // CODSUCURSAL picks the largest among its sales.
            sql = sql + Orden + Ascendente;

            // Failures in loading the layout, opening the connection or executing the batch go to
            // the outer catch.
            try
            {
                // After this call ds must contain Detalle and Cabecera tables with the Campo and
                // Numero columns written below.
                ds.ReadXml(direccion);

                ser.Abrir(ref sqlc);
                cmd.Connection = sqlc;
                cmd.CommandText = sql;
                // DECLARE and SET return no result set, so dr starts directly on the SELECT rows.
                dr = cmd.ExecuteReader();
                // Errors while reading rows or converting values are caught here. The Cabecera row
                // is then skipped, and the detail rows already added stay in ds.
                try
                {
                    while (dr.Read())
                    {
                        row = ds.Tables["Detalle"].NewRow();
                        row["Campo1"] = dr["NUMFAMILIA"];
                        row["Campo2"] = dr["NUMLINEA"];
                        row["Campo3"] = dr["NUMRUBRO"];
                        row["Campo4"] = dr["DESFAMILIA"];
                        row["Campo5"] = dr["DESLINEA"];
                        row["Campo6"] = dr["DESRUBRO"];
                        // Campo10 to Campo12 repeat the Familia, Linea and Rubro label texts on
                        // every detail row.
                        row["Campo10"] = Familia;
                        row["Campo11"] = Linea;
                        row["Campo12"] = Rubro;
                        row["Campo7"] = dr["CODIGOBARRA"];
                        row["Campo8"] = dr["DESPRODUCTO"];
                        // Numero1 is the summed quantity sold. In the next assignment,
                        // PRECIOMONEDAPRINCIPAL is net price × COTIZACION1 × quantity summed over
                        // the product's sales. For example, 2 units at 10 with rate 7000 give
                        // 140000, and CotizacionMonedaInf 7000 gives 20. A CotizacionMonedaInf of
                        // 0 throws DivideByZeroException, which the inner catch handles.
                        row["Numero1"] = dr["CANTIDADVENTA"];
                        //************************************************
                        //ACA SE DIVIDE POR LA CANTIDAD DE MONEDA ACTUAL
                        row["Numero2"] = System.Math.Round(Convert.ToDecimal(dr["PRECIOMONEDAPRINCIPAL"]) / CotizacionMonedaInf,canDecimales);
                        row["Numero3"] = CotizacionMonedaInf;
                        //**************************************************
                        //PARA TIPO COSTO PROMEDIO
                        if (tipocosto == 0)
                        {
                            // COSTOPROMEDIO is a per-unit cost in main currency. It sums
                            // COSTOPROMEDIO × COTIZACION1 over the product's lines in the newest
                            // purchase (highest CODCOMPRA) dated on or before HastaFecha. Without
                            // such a purchase it falls back to the product's COSTOPP, or
                            // ULTIMOCOSTO when COSTOPP is 0 or NULL, times FACTORVENTA of the
                            // newest quote of its currency, then to 0. It is multiplied by
                            // quantity sold and divided unrounded, e.g. 5000 × 3 / 7000 =
                            // 2.142857….
                            row["Numero4"] = Convert.ToDecimal(dr["COSTOPROMEDIO"]) * Convert.ToDecimal(row["Numero1"]) / CotizacionMonedaInf;
                        }
                        //PARA TIPO COSTO ACTUAL
                        else
                        {
                            // ULTIMOCOSTO is already a total (last cost × COTIZACION1 × quantity
                            // summed over the sales), so it is only divided by the report rate and
                            // rounded, e.g. 420000 / 7000 = 60.
                            row["Numero4"] = System.Math.Round(Convert.ToDecimal(dr["ULTIMOCOSTO"]) / CotizacionMonedaInf, canDecimales);
                        }

                        // CANTIDADDEVUELTA and TOTALCANTDEVO are the same sum of returned quantity
                        // for the product over returns with ESTADO 0 of company @EMPRE that pass
                        // condicionesDevolucion, and are 0 when there are none. The first goes to
                        // the row, the second to the header total.
                        row["Numero5"] = dr["CANTIDADDEVUELTA"];
                        // PRECIODEVOLUCION is returned quantity × net price × the return's
                        // COTIZACION1, summed; e.g. 1 unit at 10 with rate 7000 gives 70000 / 7000
                        // = 10 after division and rounding.
                        row["Numero6"] = System.Math.Round(Convert.ToDecimal(dr["PRECIODEVOLUCION"]) / CotizacionMonedaInf, canDecimales);
                        // COSTODEVOLUCION uses the same per-unit cost lookup as COSTOPROMEDIO. The
                        // returned cost is therefore that unit cost × returned quantity ÷ report
                        // rate, rounded, whichever cost tipocosto picked for Numero4.
                        row["Numero7"] = System.Math.Round(Convert.ToDecimal(dr["COSTODEVOLUCION"]) * Convert.ToDecimal(row["Numero5"]) / CotizacionMonedaInf, canDecimales);
                        // Numero8 to Numero11 read values already stored in this row, so they must
                        // come after Numero1, 2, 4, 5, 6 and 7. They give net quantity, net cost,
                        // net sales, and sales minus cost before returns; e.g. 3 sold and 1
                        // returned gives Numero8 = 2.
                        row["Numero8"] = Convert.ToDecimal(row["Numero1"]) - Convert.ToDecimal(row["Numero5"]);
                        row["Numero9"] = Convert.ToDecimal(row["Numero4"]) - Convert.ToDecimal(row["Numero7"]);
                        row["Numero10"] = Convert.ToDecimal(row["Numero2"]) - Convert.ToDecimal(row["Numero6"]);
                        // Numero11 ignores returns and follows the tipocosto choice of Numero4, so
                        // it can differ from Numero12.
                        row["Numero11"] = Convert.ToDecimal(row["Numero2"]) - Convert.ToDecimal(row["Numero4"]);
                        // UTILIDAD is (sales − returns at net price) − (sales at last cost −
                        // returns at last cost), all in main currency. For example, (1000 − 100) −
                        // (600 − 60) = 360, which is then divided by the report rate and rounded.
                        // It always uses last cost, whatever tipocosto is.
                        row["Numero12"] = System.Math.Round(Convert.ToDecimal(dr["UTILIDAD"]) / CotizacionMonedaInf,canDecimales);
                        // PORCENUTILI is UTILIDAD × 100 ÷ net sales, e.g. 360 × 100 / 900 = 40.
                        // When net sales are 0 the divisor is 1, giving UTILIDAD × 100. As a
                        // ratio, it is copied without conversion or rounding.
                        row["Numero13"] = dr["PORCENUTILI"];
                        // These sums run over all products in main currency. TOTALCOSTODEVO values
                        // each return line at its own last cost × rate, not at the COSTODEVOLUCION
                        // unit cost used for Numero7.
                        TOTALCANTDEVO += Convert.ToDecimal(dr["TOTALCANTDEVO"]);
                        TOTALPRECIODEVO += Convert.ToDecimal(dr["TOTALPRECIODEVO"]);
                        TOTALCOSTODEVO += Convert.ToDecimal(dr["TOTALCOSTODEVO"]);
                        ds.Tables["Detalle"].Rows.Add(row);
                    }
                     
                    // The single header row is written only after the loop ends without error.
                    // Each range shows the trimmed code, three spaces and the trimmed description,
                    // e.g. "01" and "NORTE" give "01   NORTE"; lines and rubros use four spaces.
                    row = ds.Tables["Cabecera"].NewRow();
                    row["Campo1"] = desempresa;
                    row["Campo16"] = Familia;
                    row["Campo17"] = Linea;
                    row["Campo18"] = Rubro;
                    row["Campo2"] = Strings.RTrim(DesdeSucursal) + "   " + Strings.RTrim(DesSuc1);
                    row["Campo3"] = Strings.RTrim(HastaSucursal) + "   " + Strings.RTrim(DesSuc2);
                    row["Campo4"] = Strings.RTrim(DesdeFamilia) + "   " + Strings.RTrim(DesFami1);
                    row["Campo5"] = Strings.RTrim(HastaFamilia) + "   " + Strings.RTrim(DesFami2);
                    row["Campo6"] = Strings.RTrim(DesdeLinea) + "    " + Strings.RTrim(DesLin1);
                    row["Campo7"] = Strings.RTrim(HastaLinea) + "    " + Strings.RTrim(DesLin2);
                    row["Campo8"] = Strings.RTrim(DesdeRubro) + "    " + Strings.RTrim(DesRub1);
                    row["Campo9"] = Strings.RTrim(HastaRubro) + "    " + Strings.RTrim(DesRub2);
                    row["Campo24"] = desdecategoria;
                    row["Campo19"] = hastacategoria;
                    row["Campo20"] = desdesubcategoria;
                    row["Campo21"] = hastasubcategoria;
                    row["Campo22"] = desdemarca;
                    row["Campo23"] = hastamarca;

                    row["Campo10"] = DesdeFecha;
                    row["Campo15"] = HastaFecha;
                    row["Campo11"] = DesdeProducto + "   " + Strings.RTrim(DesProd1);
                    row["Campo12"] = HastaProducto + "   " + Strings.RTrim(DesProd2);
                    row["Campo13"] = MonedaInforme;
                    row["Campo14"] = OrdenDelInfor;
                    // The three return totals go to the header unconverted, with canDecimales and
                    // the report rate placed alongside in Numero4 and Numero5.
                    row["Numero1"] = TOTALCANTDEVO;
                    row["Numero2"] = TOTALPRECIODEVO;
                    row["Numero3"] = TOTALCOSTODEVO;
                    row["Numero4"] = canDecimales;
                    row["Numero5"] = CotizacionMonedaInf;
                    ds.Tables["Cabecera"].Rows.Add(row);
                }
                catch (Exception ex)
                {
                    // Shows only the exception message, without the stack trace.
                    Interaction.MsgBox("Error\r\n" + ex.Message);
                }
                finally
                {
                    ser.Cerrar(ref sqlc);
                }
            }
            catch (Exception ex)
            {
                // Reports failures before reading starts, e.g. a syntax error in the condition or
                // order text; ds is then returned without any rows built by this call.
                Interaction.MsgBox("Error\r\n" + ex.Message);
            }
            finally
            {
                ser.Cerrar(ref sqlc);
            }
			
            return ds;
        }
    }
}
