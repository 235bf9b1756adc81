/*
 * Builds report DataSets for two kinds of output: monthly sales statistics, and the list of
 * product states. Each method follows the same path. It clears the shared ds and assembles a SQL
 * string. It then loads the report layout with ReadXml from direccion and runs the query through
 * cmd on the sqlc connection handled by ser. Finally it copies each reader row into a new Detalle
 * row and adds one Cabecera row of header values. Because ds, sql, row, dr, cmd and sqlc are class
 * members, calls must not overlap, and every caller receives the same ds object, which the next
 * report call clears and refills.
 */
using System;
using Microsoft.VisualBasic;
using System.Data;
using System.Data.SqlClient;

namespace TalnoTec
{
    public partial class Informes
    {
        /// <summary>
        /// Returns units sold per branch, family, product and month of the sale date, spread over
        /// the twelve month columns of Detalle, plus a header row that echoes the filter values.
        /// Only condiciones, tipo and the company members shape the data; the familia, linea, rubro
        /// and range strings are only copied into Cabecera for display.
        /// </summary>
        public DataSet infEstadisticoVentasCantidad(String desdesucursal, String hastasucursal, String familia, String desdefamilia, String hastafamilia, String linea,
                String desdelinea, String hastalinea, String rubro, String desderubro, String hastarubro, String desdeproducto, String hastaproducto,
                String desdecategoria, String hastacategoria, String desdesubcategoria, String hastasubcategoria, String desdemarca, String hastamarca, String desdeFecha,
                String hastaFecha, Int32 canDecimales, String condiciones, Byte titulo, Byte tipo)
        {

            // Clearing empties every table of the shared DataSet, so rows left by an earlier
            // report call do not mix into this one.
            ds.Clear();

            sql = "";
            // Each ORDEN column left-pads a code with zeros so text codes sort numerically: '9'
            // becomes '00009' and sorts before '00010'. A code longer than the pad width gives
            // REPLICATE a negative count, for which SQL Server returns NULL. Category, subcategory
            // and brand come from left joins, so products without them still appear, with ISNULL
            // turning the missing values into 0. condiciones is spliced in as raw SQL after
            // V.ESTADO = 0, so it must be empty or a complete fragment starting with a connector
            // such as AND.
            sql = " SELECT REPLICATE('0',5-LEN(MAX(RTRIM(S.NUMSUCURSAL))))+LTRIM(MAX(RTRIM(S.NUMSUCURSAL))) AS SUCURSALORDEN, " +
                " MAX(RTRIM(S.NUMSUCURSAL)) AS NUMSUCURSAL, MAX(RTRIM(S.DESSUCURSAL)) AS DESSUCURSAL, " +
                " REPLICATE('0',5-LEN(MAX(RTRIM(F.NUMFAMILIA))))+LTRIM(MAX(RTRIM(F.NUMFAMILIA))) AS FAMILIAORDEN, " +
                " MAX(RTRIM(F.NUMFAMILIA)) AS NUMFAMILIA, MAX(RTRIM(F.DESFAMILIA)) AS DESFAMILIA, " +
                " REPLICATE('0',5-LEN(MAX(RTRIM(L.NUMLINEA))))+LTRIM(MAX(RTRIM(L.NUMLINEA))) AS LINEAORDEN, " +
                " MAX(RTRIM(L.NUMLINEA)) AS NUMLINEA, MAX(RTRIM(L.DESLINEA)) AS DESLINEA, " +
                " REPLICATE('0',5-LEN(MAX(RTRIM(R.NUMRUBRO))))+LTRIM(MAX(RTRIM(R.NUMRUBRO))) AS RUBROORDEN, " +
                " MAX(RTRIM(R.NUMRUBRO)) AS NUMRUBRO, MAX(RTRIM(R.DESRUBRO)) AS DESRUBRO, " +
                " REPLICATE('0',5-LEN(MAX(ISNULL(RTRIM(CT.NUMCATEGORIA),0))))+ " +
                " LTRIM(MAX(ISNULL(RTRIM(CT.NUMCATEGORIA),0))) AS CATEGORIAORDEN, " +
                " ISNULL(MAX(RTRIM(CT.NUMCATEGORIA)),0) AS NUMCATEGORIA, ISNULL(MAX(RTRIM(CT.DESCATEGORIA)),0) AS DESCATEGORIA, " +
                " REPLICATE('0',5-LEN(MAX(ISNULL(RTRIM(SCT.NUMSUBCATEGORIA),0))))+ " +
                " LTRIM(MAX(ISNULL(RTRIM(SCT.NUMSUBCATEGORIA),0))) AS SUBCATEGORIAORDEN, " +
                " ISNULL(MAX(RTRIM(SCT.NUMSUBCATEGORIA)),0) AS NUMSUBCATEGORIA, ISNULL(MAX(RTRIM(SCT.DESSUBCATEGORIA)),0) AS DESSUBCATEGORIA, " +
                " REPLICATE('0',5-LEN(MAX(ISNULL(RTRIM(MC.NUMMARCA),0))))+ " +
                " LTRIM(MAX(ISNULL(RTRIM(MC.NUMMARCA),0))) AS MARCAORDEN, " +
                " ISNULL(MAX(RTRIM(MC.NUMMARCA)),0) AS NUMMARCA, ISNULL(MAX(RTRIM(MC.DESMARCA)),0) AS DESMARCA, " +
                " REPLICATE('0',25-LEN(MAX(RTRIM(P.CODIGOBARRA))))+LTRIM(MAX(RTRIM(P.CODIGOBARRA))) AS CODIGOBARRAORDEN, " +
                " MAX(RTRIM(P.CODIGOBARRA)) AS CODIGOBARRA, MAX(RTRIM(P.DESPRODUCTO))AS DESCRIPCION, " +
                " MAX(MONTH(V.FECHAVENTA)) AS MESFECHAVENTA, " +
                " SUM(VD.CANTIDADVENTA) AS CANTIDAD " +
                " FROM VENTAS V INNER JOIN SUCURSAL S ON V.CODSUCURSAL = S.CODSUCURSAL " +
                " INNER JOIN VENTASDETALLE VD ON V.CODVENTA = VD.CODVENTA " +
                " INNER JOIN PRODUCTOS P ON VD.CODPRODUCTO = P.CODPRODUCTO " +
                " INNER JOIN FAMILIA F ON P.CODFAMILIA = F.CODFAMILIA " +
                " INNER JOIN LINEA L ON P.CODLINEA = L.CODLINEA " +
                " INNER JOIN RUBRO R ON P.CODRUBRO = R.CODRUBRO " +
                " LEFT OUTER JOIN CATEGORIAPRODUCTO CT ON P.CODCATEGORIA = CT.CODCATEGORIA " +
                " LEFT OUTER JOIN SUBCATEGORIAPRODUCTO SCT ON P.CODSUBCATEGORIA = SCT.CODSUBCATEGORIA " +
                " LEFT OUTER JOIN MARCA MC ON P.CODMARCA = MC.CODMARCA " +
                " INNER JOIN TIPOCOMPROBANTE TC ON V.CODCOMPROBANTE = TC.CODCOMPROBANTE " +
                " INNER JOIN UNIDADMEDIDA U ON U.CODMEDIDA = P.CODMEDIDA " +
                " WHERE V.ESTADO = 0 " + condiciones +
                " AND V.CODEMPRESA = " + empCodigo +
                " GROUP BY V.CODSUCURSAL, P.CODFAMILIA, P.CODPRODUCTO, MONTH(V.FECHAVENTA) ";

            // tipo 0 sorts by the unpadded branch number text and the product description; any
            // other value sorts by the padded branch key and the barcode padded to 25 characters.
            // Both orders keep family order within a branch and month order last.
            if (tipo == 0)
                sql += " ORDER BY NUMSUCURSAL, FAMILIAORDEN, DESCRIPCION, MESFECHAVENTA ";
            else
            {
                sql += " ORDER BY SUCURSALORDEN, FAMILIAORDEN, CODIGOBARRAORDEN, MESFECHAVENTA "; ;
            }

            try
            {
                // The XML at direccion must define the Detalle and Cabecera tables with the Campo
                // and Numero columns written below. Because it is read inside the try, a missing
                // or malformed file reaches the message box like a query error.
                ds.ReadXml(direccion);
                // sqlc is passed by reference to ser.Abrir before it is attached to the shared
                // command, and ser.Cerrar receives it the same way in the finally block.
                ser.Abrir(ref sqlc);
                cmd.Connection = sqlc;
                cmd.CommandText = sql;
                // Each reader row is one group of branch, family, product and month from the GROUP
                // BY.
                dr = cmd.ExecuteReader();
                while (dr.Read())
                {
                    // Ten Campo columns take the descriptive fields. The category, subcategory and
                    // brand values the query selects are not copied into Detalle.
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

                    // Because the query groups by month, each reader row carries one month, so the
                    // switch fills a single Numero column and total ends equal to that quantity.
                    // Example: 36 units sold in March give Numero3 = 36, Numero14 = 36 and
                    // Numero13 = 3. A product sold in several months yields several Detalle rows.
                    Decimal total = 0;

                    // MONTH gives 1 to 12, which maps January to Numero1 through December to
                    // Numero12. The switch has no default branch, so any other value would leave
                    // all twelve columns at 0 and total at 0.
                    switch (Convert.ToInt32(dr["MESFECHAVENTA"]))
                    {
                        case 1:
                            row["Numero1"] = dr["CANTIDAD"];
                            total += Convert.ToDecimal(dr["CANTIDAD"]);
                            break;
                        case 2:
                            row["Numero2"] = dr["CANTIDAD"];
                            total += Convert.ToDecimal(dr["CANTIDAD"]);
                            break;
                        case 3:
                            row["Numero3"] = dr["CANTIDAD"];
                            total += Convert.ToDecimal(dr["CANTIDAD"]);
                            break;
                        case 4:
                            row["Numero4"] = dr["CANTIDAD"];
                            total += Convert.ToDecimal(dr["CANTIDAD"]);
                            break;
                        case 5:
                            row["Numero5"] = dr["CANTIDAD"];
                            total += Convert.ToDecimal(dr["CANTIDAD"]);
                            break;
                        case 6:
                            row["Numero6"] = dr["CANTIDAD"];
                            total += Convert.ToDecimal(dr["CANTIDAD"]);
                            break;
                        case 7:
                            row["Numero7"] = dr["CANTIDAD"];
                            total += Convert.ToDecimal(dr["CANTIDAD"]);
                            break;
                        case 8:
                            row["Numero8"] = dr["CANTIDAD"];
                            total += Convert.ToDecimal(dr["CANTIDAD"]);
                            break;
                        case 9:
                            row["Numero9"] = dr["CANTIDAD"];
                            total += Convert.ToDecimal(dr["CANTIDAD"]);
                            break;
                        case 10:
                            row["Numero10"] = dr["CANTIDAD"];
                            total += Convert.ToDecimal(dr["CANTIDAD"]);
                            break;
                        case 11:
                            row["Numero11"] = dr["CANTIDAD"];
                            total += Convert.ToDecimal(dr["CANTIDAD"]);
                            break;
                        case 12:
                            row["Numero12"] = dr["CANTIDAD"];
                            total += Convert.ToDecimal(dr["CANTIDAD"]);
                            break;
                    }

                    // Months the switch did not set hold no number, so IsNumeric rejects them and
                    // they become 0. The report then shows zeros instead of blanks.
                    for (int i = 1; i <= 12; i++)
                    {
                        if (!(Information.IsNumeric(row["Numero" + i])))
                            row["Numero" + i] = 0;
                    }

                    // Numero13 divides by a fixed 12, however many months the date range covers,
                    // and Numero14 keeps the undivided total.
                    row["Numero13"] = total / 12;
                    row["Numero14"] = total;
                    ds.Tables["Detalle"].Rows.Add(row);
                }
                // One Cabecera row echoes the request. titulo goes to Numero1 and the company
                // description to Campo1. The family, line and rubro texts and their bounds fill
                // Campo2 to Campo12, product and date bounds Campo13 to Campo16, and category,
                // subcategory and brand bounds Campo17 to Campo22.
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
                // The exception text is shown instead of rethrown. The caller still receives ds,
                // holding whatever Detalle rows were added before the failure and possibly no
                // Cabecera row.
                Interaction.MsgBox(ex.ToString());
            }
            finally
            {
                // Runs on success and on failure alike, including when ReadXml throws before
                // ser.Abrir is reached.
                ser.Cerrar(ref sqlc);
            }
            // ds is the class member itself, not a separate copy, so a later report call clears
            // the object this caller holds.
            return ds;
        }

        /// <summary>
        /// Returns sales amounts per branch, product and month, divided by cotizacion and taken as
        /// net or gross according to tipoImporte. Detalle has the same layout as the quantity
        /// report, while Cabecera adds the currency, the rate and the amount type.
        /// </summary>
        public DataSet infEstadisticoVentasImporte(String desdesucursal, String hastasucursal, String familia, String desdefamilia, String hastafamilia, String linea,
                String desdelinea, String hastalinea, String rubro, String desderubro, String hastarubro, String desdeproducto, String hastaproducto,
                String desdecategoria, String hastacategoria, String desdesubcategoria, String hastasubcategoria, String desdemarca, String hastamarca, String desdeFecha,
                String hastaFecha, String moneda, String cotizacion, Int32 canDecimales, String condiciones, Byte titulo, Byte tipo, Byte tipoImporte)
        {

            ds.Clear();

            sql = "";
            // Unlike the quantity query, this one groups by branch, product and month only,
            // without family. Each line adds quantity times unit price times the sale's
            // COTIZACION1; for example, 3 units at 10 with COTIZACION1 of 2 add 60. Net and gross
            // sums are both returned, so tipoImporte can pick one without a second query.
            sql = " SELECT REPLICATE('0',5-LEN(MAX(RTRIM(S.NUMSUCURSAL))))+LTRIM(MAX(RTRIM(S.NUMSUCURSAL))) AS SUCURSALORDEN, " +
                " MAX(RTRIM(S.NUMSUCURSAL)) AS NUMSUCURSAL, MAX(RTRIM(S.DESSUCURSAL)) AS DESSUCURSAL, " +
                " REPLICATE('0',5-LEN(MAX(RTRIM(F.NUMFAMILIA))))+LTRIM(MAX(RTRIM(F.NUMFAMILIA))) AS FAMILIAORDEN, " +
                " MAX(RTRIM(F.NUMFAMILIA)) AS NUMFAMILIA, MAX(RTRIM(F.DESFAMILIA)) AS DESFAMILIA, " +
                " REPLICATE('0',5-LEN(MAX(RTRIM(L.NUMLINEA))))+LTRIM(MAX(RTRIM(L.NUMLINEA))) AS LINEAORDEN, " +
                " MAX(RTRIM(L.NUMLINEA)) AS NUMLINEA, MAX(RTRIM(L.DESLINEA)) AS DESLINEA, " +
                " REPLICATE('0',5-LEN(MAX(RTRIM(R.NUMRUBRO))))+LTRIM(MAX(RTRIM(R.NUMRUBRO))) AS RUBROORDEN, " +
                " MAX(RTRIM(R.NUMRUBRO)) AS NUMRUBRO, MAX(RTRIM(R.DESRUBRO)) AS DESRUBRO, " +
                " REPLICATE('0',5-LEN(MAX(ISNULL(RTRIM(CT.NUMCATEGORIA),0))))+ " +
                " LTRIM(MAX(ISNULL(RTRIM(CT.NUMCATEGORIA),0))) AS CATEGORIAORDEN, " +
                " ISNULL(MAX(RTRIM(CT.NUMCATEGORIA)),0) AS NUMCATEGORIA, ISNULL(MAX(RTRIM(CT.DESCATEGORIA)),0) AS DESCATEGORIA, " +
                " REPLICATE('0',5-LEN(MAX(ISNULL(RTRIM(SCT.NUMSUBCATEGORIA),0))))+ " +
                " LTRIM(MAX(ISNULL(RTRIM(SCT.NUMSUBCATEGORIA),0))) AS SUBCATEGORIAORDEN, " +
                " ISNULL(MAX(RTRIM(SCT.NUMSUBCATEGORIA)),0) AS NUMSUBCATEGORIA, ISNULL(MAX(RTRIM(SCT.DESSUBCATEGORIA)),0) AS DESSUBCATEGORIA, " +
                " REPLICATE('0',5-LEN(MAX(ISNULL(RTRIM(MC.NUMMARCA),0))))+ " +
                " LTRIM(MAX(ISNULL(RTRIM(MC.NUMMARCA),0))) AS MARCAORDEN, " +
                " ISNULL(MAX(RTRIM(MC.NUMMARCA)),0) AS NUMMARCA, ISNULL(MAX(RTRIM(MC.DESMARCA)),0) AS DESMARCA, " +
                " REPLICATE('0',25-LEN(MAX(RTRIM(P.CODIGOBARRA))))+LTRIM(MAX(RTRIM(P.CODIGOBARRA))) AS CODIGOBARRAORDEN, " +
                " MAX(RTRIM(P.CODIGOBARRA)) AS CODIGOBARRA, MAX(RTRIM(P.DESPRODUCTO))AS DESCRIPCION, " +
                " MAX(MONTH(V.FECHAVENTA)) AS MESFECHAVENTA, " +
                " SUM(VD.CANTIDADVENTA * VD.PRECIOVENTANETO * V.COTIZACION1) AS IMPORTENETO, " +
                " SUM(VD.CANTIDADVENTA * VD.PRECIOVENTABRUTO * V.COTIZACION1) AS IMPORTEBRUTO " +
                " FROM VENTAS V INNER JOIN SUCURSAL S ON V.CODSUCURSAL = S.CODSUCURSAL " +
                " INNER JOIN VENTASDETALLE VD ON V.CODVENTA = VD.CODVENTA " +
                " INNER JOIN PRODUCTOS P ON VD.CODPRODUCTO = P.CODPRODUCTO " +
                " INNER JOIN FAMILIA F ON P.CODFAMILIA = F.CODFAMILIA " +
                " INNER JOIN LINEA L ON P.CODLINEA = L.CODLINEA " +
                " INNER JOIN RUBRO R ON P.CODRUBRO = R.CODRUBRO " +
                " LEFT OUTER JOIN CATEGORIAPRODUCTO CT ON P.CODCATEGORIA = CT.CODCATEGORIA " +
                " LEFT OUTER JOIN SUBCATEGORIAPRODUCTO SCT ON P.CODSUBCATEGORIA = SCT.CODSUBCATEGORIA " +
                " LEFT OUTER JOIN MARCA MC ON P.CODMARCA = MC.CODMARCA " +
                " INNER JOIN TIPOCOMPROBANTE TC ON V.CODCOMPROBANTE = TC.CODCOMPROBANTE " +
                " INNER JOIN UNIDADMEDIDA U ON U.CODMEDIDA = P.CODMEDIDA " +
                " WHERE V.ESTADO = 0 " + condiciones +
                " AND V.CODEMPRESA = " + empCodigo +
                " GROUP BY V.CODSUCURSAL, P.CODPRODUCTO, MONTH(V.FECHAVENTA) ";

            // Same choice as the quantity report, but without the family key: tipo 0 sorts by
            // branch number text and description, and other values by the padded branch and
            // barcode keys.
            if (tipo == 0)
                sql += " ORDER BY NUMSUCURSAL, DESCRIPCION, MESFECHAVENTA ";
            else
            {
                sql += " ORDER BY SUCURSALORDEN, CODIGOBARRAORDEN, MESFECHAVENTA "; ;
            }

            try
            {
                // The Cabecera columns written below reach Campo25, so this layout needs more
                // header columns than the quantity report uses.
                ds.ReadXml(direccion);
                ser.Abrir(ref sqlc);
                cmd.Connection = sqlc;
                cmd.CommandText = sql;
                dr = cmd.ExecuteReader();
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

                    Decimal total = 0;
                    Decimal importe = 0;

                    // tipoImporte 0 selects IMPORTENETO and any other value selects IMPORTEBRUTO;
                    // the header label below follows the same test.
                    if (tipoImporte == 0)
                        importe = Convert.ToDecimal(dr["IMPORTENETO"]);
                    else
                    {
                        importe = Convert.ToDecimal(dr["IMPORTEBRUTO"]);
                    }

                    // As in the quantity report, each reader row holds one month, so one Numero
                    // column is set and total equals it.
                    switch (Convert.ToInt32(dr["MESFECHAVENTA"]))
                    {
                        case 1:
                            row["Numero1"] = Convert.ToDouble(importe) / Convert.ToDouble(cotizacion);
                            // total starts at 0 for each row, so this stores the same quotient
                            // converted back to Decimal. The trip through double can change the
                            // last digits compared with a decimal division.
                            total = Convert.ToDecimal(Convert.ToDouble(total) + (Convert.ToDouble(importe) / Convert.ToDouble(cotizacion)));
                            break;
                        case 2:
                            row["Numero2"] = Convert.ToDouble(importe) / Convert.ToDouble(cotizacion);
                            total = Convert.ToDecimal(Convert.ToDouble(total) + (Convert.ToDouble(importe) / Convert.ToDouble(cotizacion)));
                            break;
                        case 3:
                            row["Numero3"] = Convert.ToDouble(importe) / Convert.ToDouble(cotizacion);
                            total = Convert.ToDecimal(Convert.ToDouble(total) + (Convert.ToDouble(importe) / Convert.ToDouble(cotizacion)));
                            break;
                        case 4:
                            row["Numero4"] = Convert.ToDouble(importe) / Convert.ToDouble(cotizacion);
                            total = Convert.ToDecimal(Convert.ToDouble(total) + (Convert.ToDouble(importe) / Convert.ToDouble(cotizacion)));
                            break;
                        case 5:
                            row["Numero5"] = Convert.ToDouble(importe) / Convert.ToDouble(cotizacion);
                            total = Convert.ToDecimal(Convert.ToDouble(total) + (Convert.ToDouble(importe) / Convert.ToDouble(cotizacion)));
                            break;
                        case 6:
                            row["Numero6"] = Convert.ToDouble(importe) / Convert.ToDouble(cotizacion);
                            total = Convert.ToDecimal(Convert.ToDouble(total) + (Convert.ToDouble(importe) / Convert.ToDouble(cotizacion)));
                            break;
                        case 7:
                            row["Numero7"] = Convert.ToDouble(importe) / Convert.ToDouble(cotizacion);
                            total = Convert.ToDecimal(Convert.ToDouble(total) + (Convert.ToDouble(importe) / Convert.ToDouble(cotizacion)));
                            break;
                        case 8:
                            row["Numero8"] = Convert.ToDouble(importe) / Convert.ToDouble(cotizacion);
                            total = Convert.ToDecimal(Convert.ToDouble(total) + (Convert.ToDouble(importe) / Convert.ToDouble(cotizacion)));
                            break;
                        case 9:
                            row["Numero9"] = Convert.ToDouble(importe) / Convert.ToDouble(cotizacion);
                            total = Convert.ToDecimal(Convert.ToDouble(total) + (Convert.ToDouble(importe) / Convert.ToDouble(cotizacion)));
                            break;
                        case 10:
                            row["Numero10"] = Convert.ToDouble(importe) / Convert.ToDouble(cotizacion);
                            total = Convert.ToDecimal(Convert.ToDouble(total) + (Convert.ToDouble(importe) / Convert.ToDouble(cotizacion)));
                            break;
                        case 11:
                            row["Numero11"] = Convert.ToDouble(importe) / Convert.ToDouble(cotizacion);
                            total = Convert.ToDecimal(Convert.ToDouble(total) + (Convert.ToDouble(importe) / Convert.ToDouble(cotizacion)));
                            break;
                        case 12:
                            row["Numero12"] = Convert.ToDouble(importe) / Convert.ToDouble(cotizacion);
                            total = Convert.ToDecimal(Convert.ToDouble(total) + (Convert.ToDouble(importe) / Convert.ToDouble(cotizacion)));
                            break;
                    }

                    for (Int32 i = 1; i <= 12; i++)
                    {
                        if (!(Information.IsNumeric(row["Numero" + i])))
                            row["Numero" + i] = 0;
                    }

                    // The average uses decimal division by 12: 250 in one month gives about 20.83
                    // in Numero13.
                    row["Numero13"] = total / 12;
                    row["Numero14"] = total;
                    ds.Tables["Detalle"].Rows.Add(row);
                }
                // Campo17 to Campo19 carry the currency name, the cotizacion text and the amount
                // label. That pushes the category, subcategory and brand bounds to Campo20 through
                // Campo25, unlike the quantity report.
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
                // Uses the same test as the amount choice above, so the label always matches the
                // values placed in Detalle.
                if (tipoImporte == 0)
                    row["Campo19"] = " Neto";
                else
                {
                    row["Campo19"] = " Bruto";
                }
                ds.Tables["Cabecera"].Rows.Add(row);
            }
            catch (Exception ex)
            {
                // As in the quantity report, the failure is shown in a message box and ds is
                // returned as far as it was filled.
                Interaction.MsgBox(ex.ToString());
            }
            finally
            {
                ser.Cerrar(ref sqlc);
            }
            return ds;
        }

        /// <summary>
        /// Lists the product states of the current company, as code and description, with tipo
        /// choosing the sort.
        /// </summary>
        public DataSet infEstadoProducto(Byte tipo)
        {

            ds.Clear();

            sql = "";
            // NUMERO pads the code to five characters with zeros. The string ends in ORDER BY, and
            // the sort column name is appended right after.
            sql = "SELECT REPLICATE('0',5-LEN(RTRIM(NUMESTADOPRODUCTO)))+LTRIM(RTRIM(NUMESTADOPRODUCTO)) AS NUMERO, RTRIM(NUMESTADOPRODUCTO) AS CODIGO, RTRIM(DESESTADOPRODUCTO) AS DESCRIPCION FROM ESTADOPRODUCTO WHERE CODEMPRESA = " + empCodigo + " ORDER BY ";
            // tipo 1 sorts by the padded NUMERO, giving '9' before '10'. Any other value sorts the
            // unpadded CODIGO text, which puts '10' before '9'.
            if (tipo == 1)
                sql += " NUMERO";
            else
            {
                sql += " CODIGO";
            }


            try
            {
                // Only Campo1 and Campo2 of Detalle and Campo1 of Cabecera are written here, so
                // this report uses a small part of the layout loaded from direccion.
                ds.ReadXml(direccion);
                ser.Abrir(ref sqlc);
                cmd.Connection = sqlc;
                cmd.CommandText = sql;
                dr = cmd.ExecuteReader();
                while (dr.Read())
                {
                    row = ds.Tables["Detalle"].NewRow();
                    row["Campo1"] = dr["CODIGO"];
                    row["Campo2"] = dr["DESCRIPCION"];
                    ds.Tables["Detalle"].Rows.Add(row);
                }
                // The header carries only the company description, since this list takes no filter
                // values.
                row = ds.Tables["Cabecera"].NewRow();
                row["Campo1"] = empDescripcion;
                ds.Tables["Cabecera"].Rows.Add(row);
            }
            catch (Exception ex)
            {
                Interaction.MsgBox(ex.ToString());
            }
            finally
            {
                ser.Cerrar(ref sqlc);
            }
            // Returns the shared ds. On failure it may hold Detalle rows without the Cabecera row.
            return ds;
        }
    }

}
