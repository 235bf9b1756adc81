/*
 * Builds two purchase statistics reports, one of quantities and one of amounts. Each runs a
 * grouped SQL query over purchases and fills the report tables of a shared DataSet. Each method
 * clears ds, loads its table layout from the XML at direccion, opens sqlc through ser, and reads
 * through the shared cmd and dr. It then writes one Detalle row per branch, product and month,
 * plus one Cabecera row describing the filters. Because ds is a single shared instance, each call
 * clears and refills the same object that earlier calls returned, and calls must not overlap.
 * Errors are shown in a message box instead of being thrown, and the connection is closed in every
 * case.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using Microsoft.VisualBasic;

namespace TalnoTec
{
    public partial class Informes
    {
        /// <summary>
        /// Returns purchase quantities per branch, product and month. Only condiciones filters the
        /// query: its text is spliced right after the fixed WHERE conditions, so it must be empty
        /// or start with AND. The range strings are only echoed into the Cabecera row. tipo 0 sorts
        /// by branch number and product description; any other value sorts by zero-padded branch
        /// and barcode.
        /// </summary>
        public DataSet infEstadisticoComprasCantidad(string desdesucursal, string hastasucursal, 
            string familia, string desdefamilia, string hastafamilia, string linea, string desdelinea, string hastalinea,string rubro, 
            string desderubro,string hastarubro, string desdeproducto, string hastaproducto, string desdecategoria, 
            string hastacategoria, string desdesubcategoria, string hastasubcategoria, string desdemarca, string hastamarca, 
            string desdeFecha, string hastaFecha, int canDecimales, string condiciones, byte titulo, byte tipo)
        {
            // Empties every table so the ReadXml below starts from no rows. Any DataSet this
            // method returned earlier is this same object and is emptied too.
            ds.Clear();
            string sql = "";
            // MAX wraps each non-grouped column because the query groups only by branch key,
            // product key and month, and within a group those columns hold a single value. The
            // ORDEN columns left-pad with zeros to a fixed width so a text sort follows numeric
            // order: branch 7 becomes 00007 and sorts before 00012. Barcodes are padded to 25
            // characters. Only purchases with a null ESTADO and products with ACTUALIZARSTOCK = 1
            // are counted.
            sql = " SELECT REPLICATE('0',5-LEN(MAX(RTRIM(S.NUMSUCURSAL))))+LTRIM(MAX(RTRIM(S.NUMSUCURSAL))) AS SUCURSALORDEN," + 
                " MAX(RTRIM(S.NUMSUCURSAL)) AS NUMSUCURSAL, MAX(RTRIM(S.DESSUCURSAL)) AS DESSUCURSAL, " +
                " REPLICATE('0',5-LEN(MAX(RTRIM(F.NUMFAMILIA))))+LTRIM(MAX(RTRIM(F.NUMFAMILIA))) AS FAMILIAORDEN, " +
                " MAX(RTRIM(F.NUMFAMILIA)) AS NUMFAMILIA, MAX(RTRIM(F.DESFAMILIA)) AS DESFAMILIA, " +
                " REPLICATE('0',5-LEN(MAX(RTRIM(L.NUMLINEA))))+LTRIM(MAX(RTRIM(L.NUMLINEA))) AS LINEAORDEN, " +
                " MAX(RTRIM(L.NUMLINEA)) AS NUMLINEA, MAX(RTRIM(L.DESLINEA)) AS DESLINEA, " +
                " REPLICATE('0',5-LEN(MAX(RTRIM(R.NUMRUBRO))))+LTRIM(MAX(RTRIM(R.NUMRUBRO))) AS RUBROORDEN, " +
                " MAX(RTRIM(R.NUMRUBRO)) AS NUMRUBRO, MAX(RTRIM(R.DESRUBRO)) AS DESRUBRO, " + 
                " REPLICATE('0',25-LEN(MAX(RTRIM(P.CODIGOBARRA))))+LTRIM(MAX(RTRIM(P.CODIGOBARRA))) AS CODIGOBARRAORDEN, " +
                " MAX(RTRIM(P.CODIGOBARRA)) AS CODIGOBARRA, MAX(RTRIM(P.DESPRODUCTO))AS DESCRIPCION, " + 
                " MAX(MONTH(C.FECHACOMPRA)) AS MESFECHACOMPRA, " + 
                " SUM(CD.CANTIDADCOMPRA) AS CANTIDAD" + 
                " FROM COMPRAS C INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL" + 
                " INNER JOIN COMPRASDETALLE CD ON C.CODCOMPRA = CD.CODCOMPRA " +
                " INNER JOIN PRODUCTOS P ON CD.CODPRODUCTO = P.CODPRODUCTO" + 
                " INNER JOIN FAMILIA F ON P.CODFAMILIA = F.CODFAMILIA" +
                " INNER JOIN LINEA L ON P.CODLINEA = L.CODLINEA" + 
                " INNER JOIN RUBRO R ON P.CODRUBRO = R.CODRUBRO" + 
                " LEFT OUTER JOIN CATEGORIAPRODUCTO CT ON P.CODCATEGORIA = CT.CODCATEGORIA" + 
                " LEFT OUTER JOIN SUBCATEGORIAPRODUCTO SCT ON P.CODSUBCATEGORIA = SCT.CODSUBCATEGORIA" +
                " LEFT OUTER JOIN MARCA MC ON P.CODMARCA = MC.CODMARCA " + 
                " WHERE C.ESTADO IS NULL AND P.ACTUALIZARSTOCK = 1 " + condiciones +
                " GROUP BY C.CODSUCURSAL, P.CODPRODUCTO, MONTH(C.FECHACOMPRA) ";

            // The padded columns are used for the non-zero tipo so that codes of different lengths
            // still sort in numeric order.
            if (tipo == 0)
                sql += " ORDER BY NUMSUCURSAL, DESCRIPCION, MESFECHACOMPRA ";
            else
                sql += " ORDER BY SUCURSALORDEN, CODIGOBARRAORDEN, MESFECHACOMPRA ";
            try
            {
                // Loads the Detalle and Cabecera table definitions from the XML at direccion. This
                // must run before any NewRow call, which needs those tables and columns to exist.
                ds.ReadXml(direccion);
                // Opens sqlc through ser; the finally block closes it through the same object even
                // after an exception.
                ser.Abrir(ref sqlc);
                cmd.Connection = sqlc;
                cmd.CommandText = sql;
                dr = cmd.ExecuteReader();

                // Each reader row is one branch, product and month, so a product bought in three
                // different months yields three separate Detalle rows.
                while (dr.Read())
                {
                    row = ds.Tables["Detalle"].NewRow();
                    row["Campo1"] = dr["NUMSUCURSAL"];
                    row["Campo2"] = dr["DESSUCURSAL"];
                    row["Campo3"] = dr["NUMFAMILIA"];
                    row["Campo4"] = dr["DESFAMILIA"];
                    row["Campo5"] = dr["NUMLINEA"];
                    row["Campo6"] = dr["DESLINEA"];
                    row["Campo7"] = dr["NUMRUBRO"];
                    row["Campo8"] = dr["DESRUBRO"];
                    row["Campo9"] = dr["CODIGOBARRA"];
                    row["Campo10"] = dr["DESCRIPCION"];

                    // suma only ever holds this row's single month, since each reader row carries
                    // just one month.
                    decimal suma = 0;
                    // Puts the quantity into the Numero column of its month. Example: 24 units in
                    // March sets Numero3 to 24 and suma to 24.
                    switch (Convert.ToInt32(dr["MESFECHACOMPRA"]))
                    {
                        case 1: row["Numero1"] = dr["CANTIDAD"]; suma = suma + Convert.ToDecimal(dr["CANTIDAD"]); break;
                        case 2: row["Numero2"] = dr["CANTIDAD"]; suma = suma + Convert.ToDecimal(dr["CANTIDAD"]); break;
                        case 3: row["Numero3"] = dr["CANTIDAD"]; suma = suma + Convert.ToDecimal(dr["CANTIDAD"]); break;
                        case 4: row["Numero4"] = dr["CANTIDAD"]; suma = suma + Convert.ToDecimal(dr["CANTIDAD"]); break;
                        case 5: row["Numero5"] = dr["CANTIDAD"]; suma = suma + Convert.ToDecimal(dr["CANTIDAD"]); break;
                        case 6: row["Numero6"] = dr["CANTIDAD"]; suma = suma + Convert.ToDecimal(dr["CANTIDAD"]); break;
                        case 7: row["Numero7"] = dr["CANTIDAD"]; suma = suma + Convert.ToDecimal(dr["CANTIDAD"]); break;
                        case 8: row["Numero8"] = dr["CANTIDAD"]; suma = suma + Convert.ToDecimal(dr["CANTIDAD"]); break;
                        case 9: row["Numero9"] = dr["CANTIDAD"]; suma = suma + Convert.ToDecimal(dr["CANTIDAD"]); break;
                        case 10: row["Numero10"] = dr["CANTIDAD"]; suma = suma + Convert.ToDecimal(dr["CANTIDAD"]); break;
                        case 11: row["Numero11"] = dr["CANTIDAD"]; suma = suma + Convert.ToDecimal(dr["CANTIDAD"]); break;
                        case 12: row["Numero12"] = dr["CANTIDAD"]; suma = suma + Convert.ToDecimal(dr["CANTIDAD"]); break;
                    }
                    // Sets every month column that holds no number to 0. The report then shows
                    // zeros for the eleven months this row does not cover.
                    for (int i = 1; i <= 12; i++)
                    {
                        if (!Information.IsNumeric(row["Numero" + i.ToString()]))
                            row["Numero" + i.ToString()] = 0;
                    }
                    // Numero13 is the total spread over twelve months and Numero14 the total
                    // itself; with the March example they are 2 and 24.
                    row["Numero13"] = decimal.Divide(suma, 12);
                    row["Numero14"] = suma;
                    ds.Tables["Detalle"].Rows.Add(row);
                }


                // A single Cabecera row carries the title flag, the company description and every
                // filter value for the report header. Here Campo17 to Campo22 hold the category,
                // subcategory and brand ranges.
                row = ds.Tables["Cabecera"].NewRow();
                row["Numero1"] = titulo;
                row["Campo1"] = empDescripcion;
                row["Campo2"] = familia;
                row["Campo3"] = linea;
                row["Campo4"] = rubro;
                row["Campo5"] = desdesucursal;
                row["Campo6"] = hastasucursal;
                row["Campo7"] = desdefamilia;
                row["Campo8"] = hastafamilia;
                row["Campo9"] = desdelinea;
                row["Campo10"] = hastalinea;
                row["Campo11"] = desderubro;
                row["Campo12"] = hastarubro;
                row["Campo17"] = desdecategoria;
                row["Campo18"] = hastacategoria;
                row["Campo19"] = desdesubcategoria;
                row["Campo20"] = hastasubcategoria;
                row["Campo21"] = desdemarca;
                row["Campo22"] = hastamarca;
                row["Campo13"] = desdeproducto;
                row["Campo14"] = hastaproducto;
                row["Campo15"] = desdeFecha;
                row["Campo16"] = hastaFecha;
                ds.Tables["Cabecera"].Rows.Add(row);
            }
            catch (Exception ex)
            {
                // Any failure, including ReadXml or query errors, is shown with the full exception
                // text and swallowed. ds is still returned, possibly with only part of the Detalle
                // rows and no Cabecera row.
                Microsoft.VisualBasic.Interaction.MsgBox(ex.ToString(), Microsoft.VisualBasic.MsgBoxStyle.OkOnly, null);
            }
            finally
            {
                // Runs whether or not the try block failed, so the connection opened through ser
                // is released.
                ser.Cerrar(ref sqlc);
            }
            return ds;
        }

        /// <summary>
        /// Follows the same flow as the quantity report but sums money. tipoImporte 0 selects the
        /// net amount built from COSTOUNITARIO; any other value selects the gross amount from
        /// COSTOBRUTO. In SQL each line is multiplied by the purchase's COTIZACION1, and the result
        /// is then divided by the caller's cotizacion, which is echoed beside moneda in the header.
        /// This query has no ACTUALIZARSTOCK filter.
        /// </summary>
        public DataSet infEstadisticoComprasImporte(string desdesucursal, string hastasucursal,
            string familia, string desdefamilia, string hastafamilia, string linea, string desdelinea, string hastalinea, string rubro,
            string desderubro, string hastarubro, string desdeproducto, string hastaproducto, string desdecategoria,
            string hastacategoria, string desdesubcategoria, string hastasubcategoria, string desdemarca, string hastamarca,
            string desdeFecha, string hastaFecha, string moneda, string cotizacion, int canDecimales, string condiciones, 
            byte titulo, byte tipo, byte tipoImporte)
            {
            ds.Clear();
            string sql = "";
            // Computes both IMPORTENETO and IMPORTEBRUTO for every group; the C# loop picks one of
            // them per tipoImporte.
            sql = " SELECT REPLICATE('0',5-LEN(MAX(RTRIM(S.NUMSUCURSAL))))+LTRIM(MAX(RTRIM(S.NUMSUCURSAL))) AS SUCURSALORDEN," + 
                " MAX(RTRIM(S.NUMSUCURSAL)) AS NUMSUCURSAL, MAX(RTRIM(S.DESSUCURSAL)) AS DESSUCURSAL," + 
                " REPLICATE('0',5-LEN(MAX(RTRIM(F.NUMFAMILIA))))+LTRIM(MAX(RTRIM(F.NUMFAMILIA))) AS FAMILIAORDEN, " + 
                " MAX(RTRIM(F.NUMFAMILIA)) AS NUMFAMILIA, MAX(RTRIM(F.DESFAMILIA)) AS DESFAMILIA, " + 
                " REPLICATE('0',5-LEN(MAX(RTRIM(L.NUMLINEA))))+LTRIM(MAX(RTRIM(L.NUMLINEA))) AS LINEAORDEN, " + 
                " MAX(RTRIM(L.NUMLINEA)) AS NUMLINEA, MAX(RTRIM(L.DESLINEA)) AS DESLINEA, " +
                " REPLICATE('0',5-LEN(MAX(RTRIM(R.NUMRUBRO))))+LTRIM(MAX(RTRIM(R.NUMRUBRO))) AS RUBROORDEN, " +
                " MAX(RTRIM(R.NUMRUBRO)) AS NUMRUBRO, MAX(RTRIM(R.DESRUBRO)) AS DESRUBRO, " + 
                " REPLICATE('0',25-LEN(MAX(RTRIM(P.CODIGOBARRA))))+LTRIM(MAX(RTRIM(P.CODIGOBARRA))) AS CODIGOBARRAORDEN, " +
                " MAX(RTRIM(P.CODIGOBARRA)) AS CODIGOBARRA, MAX(RTRIM(P.DESPRODUCTO))AS DESCRIPCION, " + 
                " MAX(MONTH(C.FECHACOMPRA)) AS MESFECHACOMPRA, " +                 
                " SUM(CD.CANTIDADCOMPRA * CD.COSTOUNITARIO * C.COTIZACION1) AS IMPORTENETO, " +
                " SUM(CD.CANTIDADCOMPRA * CD.COSTOBRUTO * C.COTIZACION1) AS IMPORTEBRUTO " + 
                " FROM COMPRAS C INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL" + 
                " INNER JOIN COMPRASDETALLE CD ON C.CODCOMPRA = CD.CODCOMPRA " +
                " INNER JOIN PRODUCTOS P ON CD.CODPRODUCTO = P.CODPRODUCTO" + 
                " INNER JOIN FAMILIA F ON P.CODFAMILIA = F.CODFAMILIA" +
                " INNER JOIN LINEA L ON P.CODLINEA = L.CODLINEA" + 
                " INNER JOIN RUBRO R ON P.CODRUBRO = R.CODRUBRO" + 
                " LEFT OUTER JOIN CATEGORIAPRODUCTO CT ON P.CODCATEGORIA = CT.CODCATEGORIA" + 
                " LEFT OUTER JOIN SUBCATEGORIAPRODUCTO SCT ON P.CODSUBCATEGORIA = SCT.CODSUBCATEGORIA" +
                " LEFT OUTER JOIN MARCA MC ON P.CODMARCA = MC.CODMARCA " + 
                " WHERE C.ESTADO IS NULL " + condiciones +
                " GROUP BY C.CODSUCURSAL, P.CODPRODUCTO, MONTH(C.FECHACOMPRA) ";
            // Same ordering rule as the quantity report: tipo 0 uses branch number and
            // description, any other value uses the padded branch and barcode.
            if (tipo == 0)
                sql += " ORDER BY NUMSUCURSAL, DESCRIPCION, MESFECHACOMPRA ";
            else
                sql += " ORDER BY SUCURSALORDEN, CODIGOBARRAORDEN, MESFECHACOMPRA ";
            try
            {
                ds.ReadXml(direccion);
                ser.Abrir(ref sqlc);
                cmd.Connection = sqlc;
                cmd.CommandText = sql;
                dr = cmd.ExecuteReader();
                // Declared once outside the loop and reset at the start of every row below, so no
                // value carries over between rows.
                decimal suma = 0, importe = 0;
                while (dr.Read())
                {
                    row = ds.Tables["Detalle"].NewRow();
                    row["Campo1"] = dr["NUMSUCURSAL"];
                    row["Campo2"] = dr["DESSUCURSAL"];
                    row["Campo3"] = dr["NUMFAMILIA"];
                    row["Campo4"] = dr["DESFAMILIA"];
                    row["Campo5"] = dr["NUMLINEA"];
                    row["Campo6"] = dr["DESLINEA"];
                    row["Campo7"] = dr["NUMRUBRO"];
                    row["Campo8"] = dr["DESRUBRO"];
                    row["Campo9"] = dr["CODIGOBARRA"];
                    row["Campo10"] = dr["DESCRIPCION"];
                    suma = 0;
                    importe = 0;
                    // The choice is made per row but depends only on tipoImporte, so all rows use
                    // the same kind of amount.
                    if (tipoImporte == 0)
                        importe = Convert.ToDecimal(dr["IMPORTENETO"]);
                    else
                        importe = Convert.ToDecimal(dr["IMPORTEBRUTO"]);
                    
                    switch (Convert.ToInt32(dr["MESFECHACOMPRA"]))
                    {
                        case 1: row["Numero1"] = Convert.ToDouble(importe) / Convert.ToDouble(cotizacion); suma = Convert.ToDecimal(Convert.ToDouble(suma) + (Convert.ToDouble(importe) / Convert.ToDouble(cotizacion))); break;
                        case 2: row["Numero2"] = Convert.ToDouble(importe) / Convert.ToDouble(cotizacion); suma = Convert.ToDecimal(Convert.ToDouble(suma) + (Convert.ToDouble(importe) / Convert.ToDouble(cotizacion))); break;
                        case 3: row["Numero3"] = Convert.ToDouble(importe) / Convert.ToDouble(cotizacion); suma = Convert.ToDecimal(Convert.ToDouble(suma) + (Convert.ToDouble(importe) / Convert.ToDouble(cotizacion))); break;
                        case 4: row["Numero4"] = Convert.ToDouble(importe) / Convert.ToDouble(cotizacion); suma = Convert.ToDecimal(Convert.ToDouble(suma) + (Convert.ToDouble(importe) / Convert.ToDouble(cotizacion))); break;
                        case 5: row["Numero5"] = Convert.ToDouble(importe) / Convert.ToDouble(cotizacion); suma = Convert.ToDecimal(Convert.ToDouble(suma) + (Convert.ToDouble(importe) / Convert.ToDouble(cotizacion))); break;
                        case 6: row["Numero6"] = Convert.ToDouble(importe) / Convert.ToDouble(cotizacion); suma = Convert.ToDecimal(Convert.ToDouble(suma) + (Convert.ToDouble(importe) / Convert.ToDouble(cotizacion))); break;
                        case 7: row["Numero7"] = Convert.ToDouble(importe) / Convert.ToDouble(cotizacion); suma = Convert.ToDecimal(Convert.ToDouble(suma) + (Convert.ToDouble(importe) / Convert.ToDouble(cotizacion))); break;
                        case 8: row["Numero8"] = Convert.ToDouble(importe) / Convert.ToDouble(cotizacion); suma = Convert.ToDecimal(Convert.ToDouble(suma) + (Convert.ToDouble(importe) / Convert.ToDouble(cotizacion))); break;
                        case 9: row["Numero9"] = Convert.ToDouble(importe) / Convert.ToDouble(cotizacion); suma = Convert.ToDecimal(Convert.ToDouble(suma) + (Convert.ToDouble(importe) / Convert.ToDouble(cotizacion))); break;
                        case 10: row["Numero10"] = Convert.ToDouble(importe) / Convert.ToDouble(cotizacion); suma = Convert.ToDecimal(Convert.ToDouble(suma) + (Convert.ToDouble(importe) / Convert.ToDouble(cotizacion))); break;
                        case 11: row["Numero11"] = Convert.ToDouble(importe) / Convert.ToDouble(cotizacion); suma = Convert.ToDecimal(Convert.ToDouble(suma) + (Convert.ToDouble(importe) / Convert.ToDouble(cotizacion))); break;
                        case 12: row["Numero12"] = Convert.ToDouble(importe) / Convert.ToDouble(cotizacion); suma = Convert.ToDecimal(Convert.ToDouble(suma) + (Convert.ToDouble(importe) / Convert.ToDouble(cotizacion))); break;
                    }
                    // Sets every month column that holds no number to 0, as in the quantity
                    // report.
                    for (int i = 1; i <= 12; i++)
                    {
                        if (!Information.IsNumeric(row["Numero" + i.ToString()]))
                            row["Numero" + i.ToString()] = 0;
                    }
                    // With the May example this gives 2.5 in Numero13 and 30 in Numero14. suma
                    // passes through double, so the decimal result can carry binary rounding.
                    row["Numero13"] = decimal.Divide(suma, 12);
                    row["Numero14"] = suma;
                    ds.Tables["Detalle"].Rows.Add(row);
                }


                // Category, subcategory and brand go to Campo20 through Campo25 here, because
                // Campo17 to Campo19 carry the currency, the rate text and the net or gross label.
                row = ds.Tables["Cabecera"].NewRow();
                row["Numero1"] = titulo;
                row["Campo1"] = empDescripcion;
                row["Campo2"] = familia;
                row["Campo3"] = linea;
                row["Campo4"] = rubro;
                row["Campo5"] = desdesucursal;
                row["Campo6"] = hastasucursal;
                row["Campo7"] = desdefamilia;
                row["Campo8"] = hastafamilia;
                row["Campo9"] = desdelinea;
                row["Campo10"] = hastalinea;
                row["Campo11"] = desderubro;
                row["Campo12"] = hastarubro;
                row["Campo20"] = desdecategoria;
                row["Campo21"] = hastacategoria;
                row["Campo22"] = desdesubcategoria;
                row["Campo23"] = hastasubcategoria;
                row["Campo24"] = desdemarca;
                row["Campo25"] = hastamarca;
                row["Campo13"] = desdeproducto;
                row["Campo14"] = hastaproducto;
                row["Campo15"] = desdeFecha;
                row["Campo16"] = hastaFecha;
                row["Campo17"] = moneda;
                row["Campo18"] = cotizacion;
                // The label mirrors the choice made per row above: 0 means Neto, any other value
                // means Bruto.
                if(tipoImporte == 0)
                    row["Campo19"] = " Neto";
                else
                    row["Campo19"] = " Bruto";
                    
                ds.Tables["Cabecera"].Rows.Add(row);
            }
            catch (Exception ex)
            {
                // As in the quantity report, the error is displayed and swallowed, and the partly
                // filled ds is still returned.
                Microsoft.VisualBasic.Interaction.MsgBox(ex.ToString(), Microsoft.VisualBasic.MsgBoxStyle.OkOnly, null);
            }
            finally
            {
                // Closes the connection through ser in every outcome, including when ReadXml or
                // the query fails.
                ser.Cerrar(ref sqlc);
            }
            return ds;
        }
    }
}
