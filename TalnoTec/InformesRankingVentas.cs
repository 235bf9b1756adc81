/*
 * Builds three sales rankings: products by quantity sold, products by gross amount, and hours of
 * the day by gross amount. Each method clears and reloads the shared ds and runs one grouped
 * query. The per-group amounts come from correlated subqueries that repeat the joins and the
 * caller's condiciones. While copying rows into Detalle, each method divides amounts by
 * cotizacion, and it ends with one Cabecera row holding the filter labels and a total. Only sales
 * with ESTADO 0 of the company in empCodigo are counted.
 */
using System;
using System.Data;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System.Data.SqlClient;
using System.Windows.Forms;
namespace TalnoTec { 
//CLASE : Informes()
public partial class Informes {
/// <summary>
/// Ranks up to cantidad products by summed CANTIDADVENTA. condiciones is spliced into the outer
/// query and into both subqueries, so it must be empty or start with AND. It may use only the
/// aliases all copies share (V, S, P, F, L, R, CT, SCT, MC and U), because the detail table is VD1
/// outside and VD inside.
/// </summary>
public DataSet infRankingVentaCantidad(string desdeSucursal, string hastaSucursal, string desdeFamilia, string hastaFamilia, string desdeLinea, string hastaLinea, string desdeRubro, string hastaRubro, string desdeProducto, string hastaProducto, string desdeFecha, string hastaFecha, long codMoneda, string moneda, int canDecimales, decimal cotizacion, int cantidad, string orden, string PRODUCTO1, string PRODUCTO2, string PRODUCTO3, string desdecategoria, string hastacategoria, string desdesubcategoria, string hastasubcategoria, string desdemarca, string hastamarca, string condiciones)
{
//LIMPIAMOS EL DATASET PARA QUE NO SE DUPLIQUEN LOS DATOS.
ds.Clear();
sql = "";

// BOLSA is 0 when the largest CANTIDADMINIMA among the product's lines is 0, and otherwise the sum
// of CANTIDADENVASE. IMPORTENETO sums PRECIOVENTANETO × CANTIDADVENTA × COTIZACION1 for the
// product. IMPORTEBRUTO does the same with the gross price but only over lines with CANTIDADMINIMA
// 0. Only an orden of exactly "ASC" (compared case-sensitively) sorts ascending; "asc" or anything
// else sorts descending.
sql = " SELECT TOP " + cantidad + " MAX(DESPRODUCTO) AS PRODUCTO, " 
    + " SUM(VD1.CANTIDADVENTA) AS CANTIDAD, " 
    + " MAX(RTRIM(U.DESMEDIDA)) AS UNIDAD "
    + " ,(SELECT CASE MAX(VD1.CANTIDADMINIMA) WHEN 0 THEN 0 "
    + " ELSE SUM(VD1.CANTIDADENVASE) END) AS BOLSA " 
    + "  ,(ISNULL((SELECT SUM(VD.PRECIOVENTANETO*VD.CANTIDADVENTA*V.COTIZACION1) "
    + " FROM VENTAS V INNER JOIN SUCURSAL S ON V.CODSUCURSAL = S.CODSUCURSAL " 
    + " INNER JOIN VENTASDETALLE VD ON V.CODVENTA = VD.CODVENTA " 
    + " INNER JOIN PRODUCTOS P ON VD.CODPRODUCTO = P.CODPRODUCTO " 
    + " INNER JOIN FAMILIA F ON P.CODFAMILIA = F.CODFAMILIA " 
    + " INNER JOIN LINEA L ON P.CODLINEA = L.CODLINEA " 
    + " INNER JOIN RUBRO R ON P.CODRUBRO = R.CODRUBRO "  
    + " LEFT OUTER JOIN CATEGORIAPRODUCTO CT ON P.CODCATEGORIA = CT.CODCATEGORIA " 
    + " LEFT OUTER JOIN SUBCATEGORIAPRODUCTO SCT ON P.CODSUBCATEGORIA = SCT.CODSUBCATEGORIA " 
    + " LEFT OUTER JOIN MARCA MC ON P.CODMARCA = MC.CODMARCA  " 
    + " INNER JOIN UNIDADMEDIDA U ON P.CODMEDIDA = U.CODMEDIDA " 
    + " WHERE V.CODEMPRESA = " + empCodigo + condiciones + " 	AND V.ESTADO = 0 " 
    + " AND VD.CODPRODUCTO = VD1.CODPRODUCTO), 0)) " + " AS IMPORTENETO,   "
    
    
    + "  (ISNULL((SELECT SUM(VD.PRECIOVENTABRUTO*VD.CANTIDADVENTA*V.COTIZACION1) "
    + " FROM VENTAS V INNER JOIN SUCURSAL S ON V.CODSUCURSAL = S.CODSUCURSAL " 
    + " INNER JOIN VENTASDETALLE VD ON V.CODVENTA = VD.CODVENTA " 
    + " INNER JOIN PRODUCTOS P ON VD.CODPRODUCTO = P.CODPRODUCTO " 
    + " INNER JOIN FAMILIA F ON P.CODFAMILIA = F.CODFAMILIA " 
    + " INNER JOIN LINEA L ON P.CODLINEA = L.CODLINEA " 
    + " INNER JOIN RUBRO R ON P.CODRUBRO = R.CODRUBRO "  
    + " LEFT OUTER JOIN CATEGORIAPRODUCTO CT ON P.CODCATEGORIA = CT.CODCATEGORIA " 
    + " LEFT OUTER JOIN SUBCATEGORIAPRODUCTO SCT ON P.CODSUBCATEGORIA = SCT.CODSUBCATEGORIA " 
    + " LEFT OUTER JOIN MARCA MC ON P.CODMARCA = MC.CODMARCA  " 
    + " INNER JOIN UNIDADMEDIDA U ON P.CODMEDIDA = U.CODMEDIDA " 
                         + " WHERE V.CODEMPRESA = " + empCodigo + condiciones + " 	AND V.ESTADO = 0 " 
                         + " AND VD.CANTIDADMINIMA = 0 "
                         + " AND VD.CODPRODUCTO = VD1.CODPRODUCTO), 0)) " 
    + " AS IMPORTEBRUTO  " 
    + " FROM VENTAS V INNER JOIN SUCURSAL S ON V.CODSUCURSAL = S.CODSUCURSAL " 
    + " INNER JOIN VENTASDETALLE VD1 ON V.CODVENTA = VD1.CODVENTA " 
    + " INNER JOIN PRODUCTOS P ON VD1.CODPRODUCTO = P.CODPRODUCTO " 
    + " INNER JOIN FAMILIA F ON P.CODFAMILIA = F.CODFAMILIA " 
    + " INNER JOIN LINEA L ON P.CODLINEA = L.CODLINEA " 
    + " INNER JOIN RUBRO R ON P.CODRUBRO = R.CODRUBRO "  
    + " LEFT OUTER JOIN CATEGORIAPRODUCTO CT ON P.CODCATEGORIA = CT.CODCATEGORIA " 
    + " LEFT OUTER JOIN SUBCATEGORIAPRODUCTO SCT ON P.CODSUBCATEGORIA = SCT.CODSUBCATEGORIA " 
    + " LEFT OUTER JOIN MARCA MC ON P.CODMARCA = MC.CODMARCA  " 
    + " INNER JOIN UNIDADMEDIDA U ON P.CODMEDIDA = U.CODMEDIDA " 
         + " WHERE V.CODEMPRESA = " + empCodigo + condiciones
         + " 	AND V.ESTADO = 0 GROUP BY VD1.CODPRODUCTO " 
         + " ORDER BY CANTIDAD " + (Operators.CompareString(orden, "ASC", false) == 0 ? "ASC" : "DESC");


// cantTotal sums CANTIDAD over the returned TOP rows only, for the header.
decimal cantTotal = 0;
try {
      ds.ReadXml(direccion);
      ser.Abrir(ref sqlc);
      cmd.Connection = sqlc;
      cmd.CommandText = sql;
      // ExecuteReader sits in the outer try, so a SqlException here reaches the outer catch rather
      // than the inner one.
      dr = cmd.ExecuteReader();
      try {
            while (dr.Read()) { 
                  row = ds.Tables["Detalle"].NewRow();
                  row["Campo1"] = dr["PRODUCTO"];
                  row["Campo2"] = dr["UNIDAD"];
                  row["Numero1"] = dr["CANTIDAD"];
                  row["Numero4"] = dr["BOLSA"];
                  cantTotal = cantTotal + Conversions.ToDecimal(dr["CANTIDAD"]);
                  // Query amounts are already multiplied by each sale's COTIZACION1, so dividing
                  // by cotizacion expresses them in the report currency: 140000 / 7000 gives 20.
                  row["Numero2"] = Operators.DivideObject(dr["IMPORTENETO"], cotizacion);
                  row["Numero3"] = Operators.DivideObject(dr["IMPORTEBRUTO"], cotizacion);
                  ds.Tables["Detalle"].Rows.Add(row);
            }
            // The header row is added once after the loop, even when the result is empty.
            row = ds.Tables["Cabecera"].NewRow();
            row["Campo1"] = empDescripcion;
            row["Campo2"] = PRODUCTO1;
            row["Campo3"] = PRODUCTO2;
            row["Campo4"] = PRODUCTO3;
            row["Campo5"] = desdeSucursal;
            row["Campo6"] = hastaSucursal;
            row["Campo7"] = desdeFamilia;
            row["Campo8"] = hastaFamilia;
            row["Campo9"] = desdeLinea;
            row["Campo10"] = hastaLinea;
            row["Campo11"] = desdeRubro;
            row["Campo12"] = hastaRubro;
            row["Campo19"] = desdecategoria;
            row["Campo20"] = hastacategoria;
            row["Campo21"] = desdesubcategoria;
            row["Campo22"] = hastasubcategoria;
            row["Campo23"] = desdemarca;
            row["Campo24"] = hastamarca;
            row["Campo13"] = desdeProducto;
            row["Campo14"] = hastaProducto;
            row["Campo15"] = desdeFecha;
            row["Campo16"] = hastaFecha;
            // The lowercase campo17 and campo18 still resolve, because DataColumnCollection falls
            // back to a case-insensitive match when no exact name exists.
            row["campo17"] = moneda;
           // The caption uses the same exact "ASC" test as the ORDER BY, so the label matches the
           // sort direction.
           if (Operators.CompareString(orden, "ASC", false) == 0) {
               row["campo18"] = "Los " + cantidad + " menos vendidos";
           } else { 
                 row["campo18"] = "Los " + cantidad + " más vendidos";
          }
            row["Numero1"] = cantTotal;
            ds.Tables["Cabecera"].Rows.Add(row);
      } catch (SqlException e) {
	       // SqlExceptions raised while reading rows are shown here, and finally then passes sqlc
	       // to ser.Cerrar.
	       Interaction.MsgBox(e.ToString());
      } finally {
      ser.Cerrar(ref sqlc);
      }
} catch (Exception ex) {
      // Handles every other exception, including ones raised before the inner try is entered. In
      // that case the inner finally never ran, so ser.Cerrar is called here.
      Interaction.MsgBox(ex.ToString());
      ser.Cerrar(ref sqlc);
}

return ds;
}
/// <summary>
/// Same query shape as the quantity ranking, but ordered by IMPORTEBRUTO, and here the gross
/// subquery sums all of the product's lines with no CANTIDADMINIMA filter. The same alias rules
/// apply to condiciones.
/// </summary>
public DataSet infRankingVentaImporte(string desdeSucursal, string hastaSucursal, string desdeFamilia, string hastaFamilia, string desdeLinea, string hastaLinea, string desdeRubro, string hastaRubro, string desdeProducto, string hastaProducto, string desdeFecha, string hastaFecha, long codMoneda, string moneda, int canDecimales, decimal cotizacion, int cantidad, string orden, string PRODUCTO1, string PRODUCTO2, string PRODUCTO3, string desdecategoria, string hastacategoria, string desdesubcategoria, string hastasubcategoria, string desdemarca, string hastamarca, string condiciones)
{
//LIMPIAMOS EL DATASET PARA QUE NO SE DUPLIQUEN LOS DATOS.
ds.Clear();
sql = "";

sql = " SELECT TOP " + cantidad + " MAX(DESPRODUCTO) AS PRODUCTO, "
    + " SUM(VD1.CANTIDADVENTA) AS CANTIDAD, " 
    + " MAX(RTRIM(U.DESMEDIDA)) AS UNIDAD "
    + " ,(SELECT CASE MAX(VD1.CANTIDADMINIMA) WHEN 0 THEN 0 "
    + "  ELSE SUM(VD1.CANTIDADENVASE) END) AS BOLSA " 
    + "  ,(ISNULL((SELECT SUM(VD.PRECIOVENTANETO*VD.CANTIDADVENTA*V.COTIZACION1) "
    + " FROM VENTAS V INNER JOIN SUCURSAL S ON V.CODSUCURSAL = S.CODSUCURSAL " 
    + " INNER JOIN VENTASDETALLE VD ON V.CODVENTA = VD.CODVENTA " 
    + " INNER JOIN PRODUCTOS P ON VD.CODPRODUCTO = P.CODPRODUCTO " 
    + " INNER JOIN FAMILIA F ON P.CODFAMILIA = F.CODFAMILIA " 
    + " INNER JOIN LINEA L ON P.CODLINEA = L.CODLINEA " 
    + " INNER JOIN RUBRO R ON P.CODRUBRO = R.CODRUBRO "  
    + " LEFT OUTER JOIN CATEGORIAPRODUCTO CT ON P.CODCATEGORIA = CT.CODCATEGORIA " 
    + " LEFT OUTER JOIN SUBCATEGORIAPRODUCTO SCT ON P.CODSUBCATEGORIA = SCT.CODSUBCATEGORIA " 
    + " LEFT OUTER JOIN MARCA MC ON P.CODMARCA = MC.CODMARCA  " 
    + " INNER JOIN UNIDADMEDIDA U ON P.CODMEDIDA = U.CODMEDIDA " 
    + " WHERE V.CODEMPRESA = " + empCodigo + condiciones + " 	AND V.ESTADO = 0 " 
                         + " AND VD.CODPRODUCTO = VD1.CODPRODUCTO), 0)) " + " AS IMPORTENETO,   "
    
    
    + "  (ISNULL((SELECT SUM(VD.PRECIOVENTABRUTO*VD.CANTIDADVENTA*V.COTIZACION1) "
    + " FROM VENTAS V INNER JOIN SUCURSAL S ON V.CODSUCURSAL = S.CODSUCURSAL " 
    + " INNER JOIN VENTASDETALLE VD ON V.CODVENTA = VD.CODVENTA " 
    + " INNER JOIN PRODUCTOS P ON VD.CODPRODUCTO = P.CODPRODUCTO " 
    + " INNER JOIN FAMILIA F ON P.CODFAMILIA = F.CODFAMILIA " 
    + " INNER JOIN LINEA L ON P.CODLINEA = L.CODLINEA " 
    + " INNER JOIN RUBRO R ON P.CODRUBRO = R.CODRUBRO "  
    + " LEFT OUTER JOIN CATEGORIAPRODUCTO CT ON P.CODCATEGORIA = CT.CODCATEGORIA " 
    + " LEFT OUTER JOIN SUBCATEGORIAPRODUCTO SCT ON P.CODSUBCATEGORIA = SCT.CODSUBCATEGORIA " 
    + " LEFT OUTER JOIN MARCA MC ON P.CODMARCA = MC.CODMARCA  " 
    + " INNER JOIN UNIDADMEDIDA U ON P.CODMEDIDA = U.CODMEDIDA " 
                           + " WHERE V.CODEMPRESA = " + empCodigo + condiciones + " 	AND V.ESTADO = 0 " 
                           + " AND VD.CODPRODUCTO = VD1.CODPRODUCTO), 0)) " 
    + " AS IMPORTEBRUTO  " 
    + " FROM VENTAS V INNER JOIN SUCURSAL S ON V.CODSUCURSAL = S.CODSUCURSAL " 
    + " INNER JOIN VENTASDETALLE VD1 ON V.CODVENTA = VD1.CODVENTA " 
    + " INNER JOIN PRODUCTOS P ON VD1.CODPRODUCTO = P.CODPRODUCTO " 
    + " INNER JOIN FAMILIA F ON P.CODFAMILIA = F.CODFAMILIA " 
    + " INNER JOIN LINEA L ON P.CODLINEA = L.CODLINEA " 
    + " INNER JOIN RUBRO R ON P.CODRUBRO = R.CODRUBRO "  
    + " LEFT OUTER JOIN CATEGORIAPRODUCTO CT ON P.CODCATEGORIA = CT.CODCATEGORIA " 
    + " LEFT OUTER JOIN SUBCATEGORIAPRODUCTO SCT ON P.CODSUBCATEGORIA = SCT.CODSUBCATEGORIA " 
    + " LEFT OUTER JOIN MARCA MC ON P.CODMARCA = MC.CODMARCA  " 
    + " INNER JOIN UNIDADMEDIDA U ON P.CODMEDIDA = U.CODMEDIDA " 
         + " WHERE V.CODEMPRESA = " + empCodigo + condiciones
         + " 	AND V.ESTADO = 0 GROUP BY VD1.CODPRODUCTO " 
                   + " ORDER BY IMPORTEBRUTO " + (Operators.CompareString(orden, "ASC", false) == 0 ? "ASC" : "DESC");



// impTotal sums the converted gross amounts of the returned rows: 140000 and 70000 at cotizacion
// 7000 give 20 + 10 = 30.
decimal impTotal = 0;
try {
      ds.ReadXml(direccion);
      ser.Abrir(ref sqlc);
      cmd.Connection = sqlc;
      cmd.CommandText = sql;
      dr = cmd.ExecuteReader();
      try {
            while (dr.Read()) { 
                  row = ds.Tables["Detalle"].NewRow();
                  row["Campo1"] = dr["PRODUCTO"];
                  row["Campo2"] = dr["UNIDAD"];
                  row["Numero1"] = dr["CANTIDAD"];
                  row["Numero2"] = Operators.DivideObject(dr["IMPORTENETO"], cotizacion);
                  row["Numero3"] = Operators.DivideObject(dr["IMPORTEBRUTO"], cotizacion);
                  row["Numero4"] = dr["BOLSA"];
                  // AddObject and DivideObject apply late-bound arithmetic to the reader value,
                  // and Conversions.ToDecimal brings the result back to decimal for the next pass.
                  impTotal = Conversions.ToDecimal(Operators.AddObject(impTotal, Operators.DivideObject(dr["IMPORTEBRUTO"], cotizacion)));
                  ds.Tables["Detalle"].Rows.Add(row);
            }
            row = ds.Tables["Cabecera"].NewRow();
            row["Campo1"] = empDescripcion;
            row["Campo2"] = PRODUCTO1;
            row["Campo3"] = PRODUCTO2;
            row["Campo4"] = PRODUCTO3;
            row["Campo5"] = desdeSucursal;
            row["Campo6"] = hastaSucursal;
            row["Campo7"] = desdeFamilia;
            row["Campo8"] = hastaFamilia;
            row["Campo9"] = desdeLinea;
            row["Campo10"] = hastaLinea;
            row["Campo11"] = desdeRubro;
            row["Campo12"] = hastaRubro;
            row["Campo19"] = desdecategoria;
            row["Campo20"] = hastacategoria;
            row["Campo21"] = desdesubcategoria;
            row["Campo22"] = hastasubcategoria;
            row["Campo23"] = desdemarca;
            row["Campo24"] = hastamarca;
            row["Campo13"] = desdeProducto;
            row["Campo14"] = hastaProducto;
            row["Campo15"] = desdeFecha;
            row["Campo16"] = hastaFecha;
            row["campo17"] = moneda;
            // The caption follows the exact "ASC" test used by the ORDER BY.
            if (Operators.CompareString(orden, "ASC", false) == 0) {
                  row["campo18"] = "Los " + cantidad + " menos vendidos";
            } else { 
                  row["campo18"] = "Los " + cantidad + " más vendidos";
            }
            row["Numero1"] = impTotal;
            ds.Tables["Cabecera"].Rows.Add(row);
      } catch (SqlException e) {
      Interaction.MsgBox(e.ToString());
      } finally {
      ser.Cerrar(ref sqlc);
      }
} catch (Exception ex) {
      Interaction.MsgBox(ex.ToString());
      ser.Cerrar(ref sqlc);
}

return ds;

}
/// <summary>
/// Groups the company's ESTADO 0 sales by the hour of FECGRA and returns every hour, ranked by
/// gross amount, with no TOP. condiciones appears only inside the subquery, so it narrows each
/// hour's total but not which hours are listed; an hour with no matching line still appears with
/// total 0. The subquery has no UNIDADMEDIDA join, so condiciones must not use alias U here.
/// </summary>
public DataSet infRankingMejorHoraVenta(string desdeSucursal, string hastaSucursal, string desdeFamilia, string hastaFamilia, string desdeLinea, string hastaLinea, string desdeRubro, string hastaRubro, string desdeProducto, string hastaProducto, string desdeFecha, string hastaFecha, long codMoneda, string moneda, int canDecimales, decimal cotizacion, string PRODUCTO1, string PRODUCTO2, string PRODUCTO3, string desdecategoria, string hastacategoria, string desdesubcategoria, string hastasubcategoria, string desdemarca, string hastamarca, string condiciones)
{
//LIMPIAMOS EL DATASET PARA QUE NO SE DUPLIQUEN LOS DATOS.
ds.Clear();
sql = "";
// Style 108 renders FECGRA as hh:mi:ss, so the first two characters give the 24-hour hour:
// 09:45:10 gives HORA '09' and HORAORDEN 9. Inside the subquery, the MAX over V1 refers to the
// outer group, so the subquery sums only sales V whose hour equals that group's hour.
sql = " SELECT MAX(SUBSTRING(CONVERT(varchar, V1.FECGRA, 108),1,2)) AS HORA, "
+ " MAX(CAST(SUBSTRING(CONVERT(varchar, V1.FECGRA, 108),1,2) AS NUMERIC(2))) AS HORAORDEN "
    + " , (ISNULL((SELECT SUM(VD.PRECIOVENTABRUTO*VD.CANTIDADVENTA*V.COTIZACION1) "
    + " FROM VENTAS V INNER JOIN SUCURSAL S ON V.CODSUCURSAL = S.CODSUCURSAL "
    + " INNER JOIN VENTASDETALLE VD ON V.CODVENTA = VD.CODVENTA "
    + " INNER JOIN PRODUCTOS P ON VD.CODPRODUCTO = P.CODPRODUCTO "
    + " INNER JOIN FAMILIA F ON P.CODFAMILIA = F.CODFAMILIA "
    + " INNER JOIN LINEA L ON P.CODLINEA = L.CODLINEA "
    + " INNER JOIN RUBRO R ON P.CODRUBRO = R.CODRUBRO "
    + " LEFT OUTER JOIN CATEGORIAPRODUCTO CT ON P.CODCATEGORIA = CT.CODCATEGORIA "
    + " LEFT OUTER JOIN SUBCATEGORIAPRODUCTO SCT ON P.CODSUBCATEGORIA = SCT.CODSUBCATEGORIA "
    + " LEFT OUTER JOIN MARCA MC ON P.CODMARCA = MC.CODMARCA  "
    + " WHERE V.CODEMPRESA = " + empCodigo + condiciones + " 	AND V.ESTADO = 0 "     
                             + " AND CAST(SUBSTRING(CONVERT(varchar, V.FECGRA, 108),1,2) AS NUMERIC(2)) "
                             + " = MAX(CAST(SUBSTRING(CONVERT(varchar, V1.FECGRA, 108),1,2) AS NUMERIC(2)))), 0)) " 
    + " AS TOTALHORA " + " FROM VENTAS V1 " 
                       + " WHERE V1.CODEMPRESA = " + empCodigo + " AND V1.ESTADO = 0 "
                       + " GROUP BY CAST(SUBSTRING(CONVERT(varchar, V1.FECGRA, 108),1,2) AS NUMERIC(2))" 
                       + " ORDER BY TOTALHORA DESC ";
decimal impTotal = 0;
try {
      ds.ReadXml(direccion);
      ser.Abrir(ref sqlc);
      cmd.Connection = sqlc;
      cmd.CommandText = sql;
      dr = cmd.ExecuteReader();
      try {
            while (dr.Read()) { 
                  row = ds.Tables["Detalle"].NewRow();
                  // HORAORDEN prints without padding, and AddObject on the text HORA and 1 adds
                  // numerically under VB rules. So hour '09' yields "De 9 a 10" and '23' yields
                  // "De 23 a 24".
                  row["Campo1"] = "De " + dr["HORAORDEN"] + " a " + Operators.AddObject(dr["HORA"], 1);
                  row["Numero1"] = Operators.DivideObject(dr["TOTALHORA"], cotizacion);
                  // Because no TOP applies, impTotal covers every hour returned.
                  impTotal = Conversions.ToDecimal(Operators.AddObject(impTotal, Operators.DivideObject(dr["TOTALHORA"], cotizacion)));
                  ds.Tables["Detalle"].Rows.Add(row);
            }
            row = ds.Tables["Cabecera"].NewRow();
            row["Campo1"] = empDescripcion;
            row["Campo2"] = PRODUCTO1;
            row["Campo3"] = PRODUCTO2;
            row["Campo4"] = PRODUCTO3;
            row["Campo5"] = desdeSucursal;
            row["Campo6"] = hastaSucursal;
            row["Campo7"] = desdeFamilia;
            row["Campo8"] = hastaFamilia;
            row["Campo9"] = desdeLinea;
            row["Campo10"] = hastaLinea;
            row["Campo11"] = desdeRubro;
            row["Campo12"] = hastaRubro;
            row["Campo19"] = desdecategoria;
            row["Campo20"] = hastacategoria;
            row["Campo21"] = desdesubcategoria;
            row["Campo22"] = hastasubcategoria;
            row["Campo23"] = desdemarca;
            row["Campo24"] = hastamarca;
            row["Campo13"] = desdeProducto;
            row["Campo14"] = hastaProducto;
            row["Campo15"] = desdeFecha;
            row["Campo16"] = hastaFecha;
            row["campo17"] = moneda;
            // The header total goes in Numero1, as in the other two rankings.
            row["Numero1"] = impTotal;
            ds.Tables["Cabecera"].Rows.Add(row);
      } catch (SqlException e) {
      Interaction.MsgBox(e.ToString());
      } finally {
      ser.Cerrar(ref sqlc);
      }
} catch (Exception ex) {
      Interaction.MsgBox(ex.ToString());
      ser.Cerrar(ref sqlc);
}
return ds;
}
}
}
