/*
 * Builds two report data sets: a monthly sales summary split by VAT rate, and a listing of
 * purchase import expenses. Each method loads a table layout from the XML file at direccion, runs
 * one SQL query on the connection opened through ser, copies each result row into the "Detalle"
 * table and then adds one "Cabecera" row of filter labels. Both methods share the class fields
 * sql, sqlc, cmd, dr and row, so calls must not overlap. The first method builds a fresh DataSet
 * per call, while the second clears and refills the shared ds field. Errors are shown in a message
 * box and the data set is still returned.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Windows.Forms.VisualStyles;
using System.Windows.Forms;
using BD;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace TalnoTec
{
    public partial class Informes
    {
        /// <summary>
        /// Returns the sales summary. Each Detalle row holds one sale line with its month, payment
        /// mode, a grouping key chosen by grupo, product and seven amounts, and one Cabecera row
        /// echoes the filters. The desde/hasta strings are only printed in the header; the rows are
        /// filtered solely by condiciones. Amounts are converted to the report currency only when
        /// the sale currency differs from codMoneda.
        /// </summary>
        public DataSet infResumenVentasIVAMensual(string desdeSucursal, string hastaSucursal, string desdeCliente, string hastaCliente, 
            string desdeFecha, string hastaFecha, string desdeMoneda, string hastaMoneda, long codMoneda, string MonedaInforme, string desMonedaInforme, 
            decimal CotizacionMonedaInf, int decimalMonedaInf, string condiciones, string desdeComprobante, string hastaComprobante, byte venta,
            byte formato, string desdeCuenta, string hastaCuenta, string desdeProducto, string hastaProducto, int grupo)
        {
            // Data set
            DataSet ds = new DataSet();
            // XML
            ds.ReadXml(direccion);
            // The XML load and the connection happen before the try, so a failure here reaches the
            // caller; once the connection is open, the finally below always closes it.
            ser.Abrir(ref sqlc);
            // SELECCIONA TODAS LAS VENTAS DE LA FECHA SOLICITADA
            sql = "";
            // Each line amount is net of its discount percentage, (price -
            // price*DESC/100)*quantity, so price 200, DESC 10 and quantity 3 give (200-20)*3 =
            // 540. A line counts as EXENTA when its VAT rate is 0 or the client is flagged exempt;
            // otherwise it falls in GRAVADA5 or GRAVADA10 by rate. IVA5 and IVA10 divide that
            // amount by the rate's COHEFICIENTE and take the rate's percentage: with a coefficient
            // of 1.1, a 10% line of 110 gives 110/1.1*10/100 = 10. condiciones follows the company
            // test directly, so it must be empty or begin with AND.
            sql = " /*VENTAS DEL SISTEMA DE STOCK*/ " +
                  " SELECT MONTH(V.FECHAVENTA) AS MES, " +
                  " (CASE V.MODALIDADPAGO WHEN 0 THEN 'CONTADO' ELSE 'CREDITO' END) AS MODALIDAD, " +
                  " ISNULL(RTRIM(PL.NUMPLANCUENTA), '0') AS NUMPLANCUENTA, " +
                  " ISNULL(RTRIM(PL.DESPLANCUENTA), 'SIN CUENTA - ' + RTRIM(P.DESPRODUCTO)) AS DESPLANCUENTA, " +
                  " M.CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, V.COTIZACION1 AS COTIZACION, " +
                  " ISNULL((CASE WHEN (I.PORCENTAJEIVA = 0) OR (ISNULL(CL.CLIENTEEXENTO,0) <> 0) THEN " +
                  " ((VD.PRECIOVENTABRUTO - (VD.PRECIOVENTABRUTO * VD.[DESC] / 100)) * VD.CANTIDADVENTA) ELSE 0 END), 0) AS EXENTA, " +
                  " ISNULL((CASE WHEN (I.PORCENTAJEIVA = 5) AND (ISNULL(CL.CLIENTEEXENTO,0) = 0) THEN " +
                  " ((VD.PRECIOVENTABRUTO " +
                  " - (VD.PRECIOVENTABRUTO * VD.[DESC] / 100))" +
                  "* VD.CANTIDADVENTA) ELSE 0 END), 0) AS GRAVADA5, " +
                  " ISNULL((CASE WHEN (I.PORCENTAJEIVA = 10) AND (ISNULL(CL.CLIENTEEXENTO,0) = 0) THEN " +
                  " ((VD.PRECIOVENTABRUTO - (VD.PRECIOVENTABRUTO * VD.[DESC] / 100)) " +
                  " * VD.CANTIDADVENTA) ELSE 0 END), 0) AS GRAVADA10, " +
                  " ISNULL((CASE WHEN (I.PORCENTAJEIVA = 5) AND (ISNULL(CL.CLIENTEEXENTO,0) = 0) THEN " +
                  " ((VD.PRECIOVENTABRUTO " +
                  " - (VD.PRECIOVENTABRUTO * VD.[DESC] / 100))" +
                  "* VD.CANTIDADVENTA / I.COHEFICIENTE * I.PORCENTAJEIVA / 100) ELSE 0 END), 0) AS IVA5, " +
                  " ISNULL((CASE WHEN (I.PORCENTAJEIVA = 10) AND (ISNULL(CL.CLIENTEEXENTO,0) = 0) THEN " +
                  " ((VD.PRECIOVENTABRUTO " +
                  " - (VD.PRECIOVENTABRUTO * VD.[DESC] / 100))" +
                  "* VD.CANTIDADVENTA / I.COHEFICIENTE * I.PORCENTAJEIVA / 100) ELSE 0 END), 0) AS IVA10, " +
                  " RTRIM(P.CODIGOBARRA) AS CODIGOBARRA, RTRIM(P.DESPRODUCTO) AS PRODUCTO, " +
                  " REPLICATE('0',30-LEN(RTRIM(CL.NUMCLIENTE)))+LTRIM(RTRIM(CL.NUMCLIENTE)) AS NUMCLIENTEORDEN, " +
                  " RTRIM(CL.NUMCLIENTE) AS NUMCLIENTE, ISNULL(LTRIM(RTRIM(CL.APELLIDO)),'') + ' ' + ISNULL(LTRIM(RTRIM(CL.NOMBRE)),'') AS DESCLIENTE, " +
                  " REPLICATE('0',5-LEN(RTRIM(VE.NUMVENDEDOR)))+LTRIM(RTRIM(VE.NUMVENDEDOR)) AS NUMVENDEDORORDEN, " +
                  " RTRIM(VE.NUMVENDEDOR) AS NUMVENDEDOR, RTRIM(VE.DESVENDEDOR) AS DESVENDEDOR " +
                  " FROM VENTAS V INNER JOIN SUCURSAL S ON V.CODSUCURSAL = S.CODSUCURSAL " +
                  " INNER JOIN CLIENTES CL ON V.CODCLIENTE = CL.CODCLIENTE " +
                  " LEFT JOIN ZONA Z ON CL.CODZONA = Z.CODZONA " +
                  " INNER JOIN TIPOCOMPROBANTE TC ON V.CODCOMPROBANTE = TC.CODCOMPROBANTE " +
                  " INNER JOIN MONEDA M ON V.CODMONEDA = M.CODMONEDA " +
                  " INNER JOIN VENDEDOR VE ON VE.CODVENDEDOR = V.CODVENDEDOR " +
                  " INNER JOIN VENTASDETALLE VD ON V.CODVENTA = VD.CODVENTA " +
                  " INNER JOIN IVA I ON VD.IVA = I.PORCENTAJEIVA " +
                  " INNER JOIN PRODUCTOS P ON VD.CODPRODUCTO = P.CODPRODUCTO " +
                  " LEFT OUTER JOIN PLANCUENTAS PL ON PL.CODPLANCUENTA = P.CUENTAVENTA " +
                  " WHERE V.ESTADO = 0 " +
                  " AND V.CODEMPRESA = " + empCodigo + condiciones;
            // Dependiendo del informe se ecoge el codigo del cliente o el vendedor
            if ( grupo == 0 ) sql += " ORDER BY MES, NUMVENDEDORORDEN, CODIGOBARRA";
            else if ( grupo == 1 ) sql += " ORDER BY MES, NUMPLANCUENTA, CODIGOBARRA";
            else  sql += " ORDER BY MES, NUMCLIENTEORDEN, CODIGOBARRA";

            // Rows are sorted by month, then by the padded seller number, the account number or
            // the padded client number according to grupo (0, 1, any other value), then by
            // barcode. Left-padding with zeros to 5 or 30 characters makes text order match
            // numeric order, so "7" becomes "00007" and sorts before "00012". A number longer than
            // the width makes REPLICATE return NULL.
            try
            {
                cmd = new SqlCommand(sql, sqlc);
                dr = cmd.ExecuteReader();
                while (dr.Read())
                {
                    row = ds.Tables["Detalle"].NewRow();
                    // MES is only the month number of FECHAVENTA, so sales from the same month of
                    // different years share one value and sort together.
                    int mes = Conversions.ToInteger(dr["MES"]);
                    row["Campo1"] = funcion.textomes(ref mes);
                    row["Campo2"] = dr["MODALIDAD"];
                    // Campo3 and Campo4 carry the grouping key and its label. grupo 0 picks the
                    // seller and 1 the ledger account, which is "0" and "SIN CUENTA - " plus the
                    // product name when the product has none. Any other value picks the client.
                    if ( grupo == 0 ) {
                        row["Campo3"] = dr["NUMVENDEDOR"];
                        row["Campo4"] = dr["DESVENDEDOR"];
                    }
                    else if (grupo == 1)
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
                    // The base without VAT is the taxed amount minus its computed VAT, so
                    // GRAVADA10 110 and IVA10 10 give 100. Exempt lines have 0 in all four taxed
                    // columns.
                    decimal gravada5 = Conversions.ToDecimal(dr["GRAVADA5"]);
                    decimal gravada5sinIVA = Conversions.ToDecimal(Operators.SubtractObject(dr["GRAVADA5"], dr["IVA5"]));
                    decimal gravada10 = Conversions.ToDecimal(dr["GRAVADA10"]);
                    decimal gravada10sinIVA = Conversions.ToDecimal(Operators.SubtractObject(dr["GRAVADA10"], dr["IVA10"]));
                    // When the sale is in codMoneda the amounts are copied unchanged. Otherwise
                    // each amount is multiplied by the sale's own rate COTIZACION, divided by
                    // CotizacionMonedaInf and rounded to decimalMonedaInf places through a
                    // late-bound Math.Round. For example, 100 at rate 7000 stays 100 in a currency
                    // rated 7000, and becomes 700000 in one rated 1. A CotizacionMonedaInf of zero
                    // makes the division throw on the first converted row, which ends the loop in
                    // the catch below.
                    if (Operators.ConditionalCompareObjectEqual(codMoneda, dr["CODMONEDA"], false))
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
                        row["Numero1"] = NewLateBinding.LateGet(null, typeof(Math), "Round", new object[] { Operators.DivideObject(Operators.MultiplyObject(dr["EXENTA"], dr["COTIZACION"]), CotizacionMonedaInf), decimalMonedaInf }, null, null, null);
                        row["Numero2"] = NewLateBinding.LateGet(null, typeof(Math), "Round", new object[] { Operators.DivideObject(Operators.MultiplyObject(gravada5, dr["COTIZACION"]), CotizacionMonedaInf), decimalMonedaInf }, null, null, null);
                        row["Numero3"] = NewLateBinding.LateGet(null, typeof(Math), "Round", new object[] { Operators.DivideObject(Operators.MultiplyObject(gravada5sinIVA, dr["COTIZACION"]), CotizacionMonedaInf), decimalMonedaInf }, null, null, null);
                        row["Numero4"] = NewLateBinding.LateGet(null, typeof(Math), "Round", new object[] { Operators.DivideObject(Operators.MultiplyObject(dr["IVA5"], dr["COTIZACION"]), CotizacionMonedaInf), decimalMonedaInf }, null, null, null);
                        row["Numero5"] = NewLateBinding.LateGet(null, typeof(Math), "Round", new object[] { Operators.DivideObject(Operators.MultiplyObject(gravada10, dr["COTIZACION"]), CotizacionMonedaInf), decimalMonedaInf }, null, null, null);
                        row["Numero6"] = NewLateBinding.LateGet(null, typeof(Math), "Round", new object[] { Operators.DivideObject(Operators.MultiplyObject(gravada10sinIVA, dr["COTIZACION"]), CotizacionMonedaInf), decimalMonedaInf }, null, null, null);
                        row["Numero7"] = NewLateBinding.LateGet(null, typeof(Math), "Round", new object[] { Operators.DivideObject(Operators.MultiplyObject(dr["IVA10"], dr["COTIZACION"]), CotizacionMonedaInf), decimalMonedaInf }, null, null, null);
                    }
                    ds.Tables["Detalle"].Rows.Add(row);
                }

                // Cabecera del informe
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
                // Only venta 0, 1 and 2 set Campo14; any other value leaves it empty.
                switch (venta)
                {
                    case 0:
                        row["Campo14"] = "TODOS";
                        break;
                    case 1:
                        row["Campo14"] = "CONTADO";
                        break;
                    case 2:
                        row["Campo14"] = "CRÉDITO";
                        break;
                }
                row["Campo15"] = desdeCuenta;
                row["Campo16"] = hastaCuenta;
                row["Campo17"] = desdeProducto;
                row["Campo18"] = hastaProducto;
                // grupo 2 and any value above 1 both fill the detail rows with client data; the
                // label is "Cliente" for 2 and "Ciudad" for every other value.
                if ( grupo == 0 ) row["Campo20"] = "Vendedor";
                else if (grupo == 1) row["Campo20"] = "Cuenta Contable";
                else if (grupo == 2) row["Campo20"] = "Cliente";
                else row["Campo20"] = "Ciudad";
                // formato is passed to the report as a number; this method does not branch on it.
                row["Numero1"] = formato;
                ds.Tables["Cabecera"].Rows.Add(row);

            } catch (Exception excep) {
                // The full exception text is shown in a message box, and execution continues to
                // return ds, which may then hold some Detalle rows and no Cabecera row.
                ProjectData.SetProjectError(excep);
                Interaction.MsgBox(excep.ToString(), MsgBoxStyle.OkOnly, null);
                ProjectData.ClearProjectError();
            }
            finally
            {
                // The reader is closed only if one is assigned, and the connection is closed on
                // success and failure alike.
                if (dr != null)
                    dr.Close();
                ser.Cerrar(ref sqlc);
            }
             
            return ds;
         }
        /// <summary>
        /// Returns the import expense listing. Each Detalle row holds one expense entry of a
        /// purchase, with that purchase's totals repeated on each of its expense rows, and one
        /// Cabecera row holds the filter descriptions, the report currency name and cotizacion.
        /// Rows are filtered only by condiciones.
        /// </summary>
        public DataSet infControlCargaComprasGastosImportacion(long moneda_informe, string moneda_descripcion, decimal cotizacion, int candecimales,
            string sucursal_desde, string suc_descripcion_desde, string sucursal_hasta, string suc_descripcion_hasta, string codigo_desde, string cod_descripcion_desde,
            string codigo_hasta, string cod_descripcion_hasta, string comprobante_desde, string comprobante_descripcion_desde, string comprobante_hasta, string comprobante_descripcion_hasta,
            string moneda_desde, string moneda_descripcion_desde, string moneda_hasta, string moneda_descripcion_hasta, string fecha_desde,string fecha_hasta, string condiciones, byte titulo,
            byte tipoCosto, byte agrupar)
        {
            // ds is the shared field: clearing it and reloading the layout empties the object that
            // an earlier call of this method returned.
            ds.Clear();
            sql = "";
            // The inner joins keep only purchases with at least one expense, one row per expense.
            // IMPORTEGASTO is the expense times its own rate, and IMPORTECOMPROBANTE divides that
            // by the purchase rate to express the expense in the purchase currency: 100 at rate
            // 7000 on a purchase at rate 7000 gives 100. Branch and voucher type are zero-padded
            // to 5 characters and the purchase number to 20. condiciones follows the company test
            // directly, so it must be empty or begin with AND.
            sql = " /*GASTOS DE IMPORTACION*/ " +
                  " SELECT C.CODCOMPRA AS CODCOMPRA, " +
                  " REPLICATE('0',5-LEN(S.NUMSUCURSAL))+LTRIM(RTRIM(S.NUMSUCURSAL)) AS NUMSUCURSALORDEN, " +
                  " REPLICATE('0',5-LEN(TC.NUMTIPOCOMPRO))+LTRIM(RTRIM(TC.NUMTIPOCOMPRO)) AS NUMTIPOCOMPROORDEN, " +
                  " REPLICATE('0',20-LEN(C.NUMCOMPRA))+LTRIM(RTRIM(C.NUMCOMPRA)) AS NROCOMPROBANTEORDEN, " +
                  " RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, " +
                  " RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPROBANTE, " +
                  " RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTE, " +
                  " RTRIM(C.NUMCOMPRA) AS NUMCOMPRA, " +
                  " CONVERT(VARCHAR(10),C.FECHACOMPRA,103) AS FECHACOMPRA, " +
                  " CAST(C.FECHACOMPRA AS DATETIME) AS ORDENFECHACOMPRA, " +
                  " C.CODMONEDA AS CODMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, " +
                  " C.TOTALGRAVADA AS TOTALGRAVADA, C.TOTALGRAVADA * C.COTIZACION1  AS TOTALGRAVADAINFORME, " +
                  " C.TOTALEXENTA AS TOTALEXENTA, C.TOTALEXENTA * C.COTIZACION1 AS TOTALEXENTAINFORME, " +
                  " C.TOTALIVA AS TOTALIVA, C.TOTALIVA * C.COTIZACION1 AS TOTALIVA, " +
                  " C.TOTALCOMPRA AS TOTALCOMPRA, C.TOTALCOMPRA * C.COTIZACION1 AS TOTALCOMPRAINFORME, " + 
                  " C.TOTALDESCUENTO AS TOTALDESCUENTO, C.TOTALDESCUENTO * C.COTIZACION1 AS TOTALDESCUENTO, " +
                  " RTRIM(G.NUMGASTO) AS NUMGASTO, RTRIM(G.DESGASTO) AS DESGASTO, " +
                  " CASE WHEN CG.AFECTACOSTO = 1 THEN 'Si' ELSE 'No' END AS AFECTACOSTO, " +
                  " CG.CODMONEDA AS CODMONEDAGASTO, RTRIM(MG.DESMONEDA) AS DESMONEDAGASTO, " +
                  " CG.IMPORTE AS IMPORTE ," +
                  " CG.IMPORTE * CG.COTIZACION1 AS IMPORTEGASTO, " +
                  " (CG.IMPORTE * CG.COTIZACION1 / C.COTIZACION1) AS IMPORTECOMPROBANTE , " +
                  " RTRIM(PR.APELLIDO) + ' ' + RTRIM(PR.NOMBRE) AS PROVEEDOR, " +
                  " C.MODALIDADPAGO, C.COTIZACION1 AS COTIZACION " +
                  " FROM COMPRAS C " +
                  " INNER JOIN PROVEEDOR PR ON C.CODPROVEEDOR = PR.CODPROVEEDOR " +
                  " INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL " +
                  " INNER JOIN TIPOCOMPROBANTE TC ON C.CODCOMPROBANTE = TC.CODCOMPROBANTE " +
                  " INNER JOIN MONEDA M ON C.CODMONEDA = M.CODMONEDA " +
                  " INNER JOIN COMPRASGASTOS CG ON C.CODCOMPRA = CG.CODCOMPRA " +
                  " INNER JOIN MONEDA MG ON CG.CODMONEDA = MG.CODMONEDA " +
                  " INNER JOIN GASTOCOMPRA G ON CG.CODGASTO = G.CODGASTO " +
                  " WHERE C.CODEMPRESA = " + empCodigo + "  " + condiciones + " ";
            // When agrupar is 0, rows sort by padded branch, padded voucher type, the unpadded
            // purchase number and then the expense number. Any other value sorts by the internal
            // purchase code and then the expense number.
            if (agrupar == 0) sql += " ORDER BY NUMSUCURSALORDEN, NUMTIPOCOMPROORDEN, NUMCOMPRA, NUMGASTO ";
            else sql += " ORDER BY C.CODCOMPRA, NUMGASTO ";
            try
            {
                // XML
                ds.ReadXml(direccion);
                // Here the XML load and the connection are inside the outer try, so a failure to
                // load or open is caught and reported too.
                ser.Abrir(ref sqlc);
                // cmd is reused rather than created, so it must already exist; its connection and
                // text are replaced on each call.
                cmd.Connection = sqlc;
                cmd.CommandText = sql;
                dr = cmd.ExecuteReader();
                // The inner try catches only SqlException and always closes the connection. Any
                // other exception from the loop goes to the outer catch, which calls Cerrar a
                // second time.
                try
                {
                    while (dr.Read())
                    {
                        row = ds.Tables["Detalle"].NewRow();
                        row["Campo1"] = dr["NUMSUCURSAL"];
                        row["Campo3"] = dr["NUMTIPOCOMPROBANTE"];
                        row["Campo17"] = dr["DESCOMPROBANTE"];
                        row["Campo18"] = dr["CODCOMPRA"]; // CODIGO DE LA COMPRA
                        row["Campo4"] = dr["NUMCOMPRA"];
                        row["Campo7"] = dr["NUMGASTO"];
                        row["Campo9"] = "0";
                        row["Campo2"] = dr["FECHACOMPRA"];
                        row["Campo5"] = dr["PROVEEDOR"];
                        row["Numero1"] = dr["TOTALEXENTA"];
                        row["Numero2"] = dr["TOTALGRAVADA"];
                        row["Numero3"] = dr["TOTALIVA"];
                        row["Campo6"] = dr["DESMONEDA"];
                        row["Numero4"] = dr["COTIZACION"];
                        row["Campo8"] = dr["DESGASTO"];
                        row["Numero8"] = dr["TOTALDESCUENTO"];
                        row["Numero9"] = dr["TOTALCOMPRA"];
                        row["Campo13"] = dr["AFECTACOSTO"];
                        row["Campo14"] = dr["DESMONEDAGASTO"];
                        row["Numero7"] = dr["IMPORTE"];
                        // Numero12 holds the expense in the purchase currency, while Numero7 keeps
                        // it in the expense's own currency.
                        row["Numero12"] = dr["IMPORTECOMPROBANTE"];
                        // MODALIDADPAGO is compared loosely with "0", so a numeric 0 gives
                        // "Contado" and any other value gives "Crédito". The next two lines
                        // convert to the report currency. When the purchase or expense currency
                        // equals moneda_informe, the original amount is kept. Otherwise the
                        // amount, already multiplied by its own rate, is divided by cotizacion and
                        // rounded to candecimales, so 100 at rate 7000 with cotizacion 7000 gives
                        // 100.
                        if (Operators.ConditionalCompareObjectEqual(dr["MODALIDADPAGO"], "0", false)) row["Campo12"] = "Contado"; else row["Campo12"] = "Crédito";
                        // Total compra en moneda informe
                        if (Operators.ConditionalCompareObjectEqual(dr["CODMONEDA"], moneda_informe, false)) row["Numero10"] = dr["TOTALCOMPRA"]; else row["Numero10"] = NewLateBinding.LateGet(null, typeof(Math), "Round", new object[] { Operators.DivideObject(dr["TOTALCOMPRAINFORME"], cotizacion), candecimales }, null, null, null);
                        // Importe de gasto en moneda informe
                        if (Operators.ConditionalCompareObjectEqual(dr["CODMONEDAGASTO"], moneda_informe, false)) row["Numero13"] = dr["IMPORTE"]; else row["Numero13"] = NewLateBinding.LateGet(null, typeof(Math), "Round", new object[] { Operators.DivideObject(dr["IMPORTEGASTO"], cotizacion), candecimales }, null, null, null);
                        ds.Tables["Detalle"].Rows.Add(row);
                    }
                    // Cabecera del informe
                    row = ds.Tables["Cabecera"].NewRow();
                    // titulo goes to the report unchanged as Numero1. Each range in the header
                    // shows the description arguments rather than the codes.
                    row["Numero1"] = titulo;
                    row["Campo1"] = empDescripcion;
                    row["Campo16"] = suc_descripcion_desde;
                    row["Campo17"] = suc_descripcion_hasta;
                    row["Campo18"] = cod_descripcion_desde;
                    row["Campo19"] = cod_descripcion_hasta;
                    row["Campo24"] = comprobante_descripcion_desde;
                    row["Campo25"] = comprobante_descripcion_hasta;
                    row["Campo26"] = moneda_descripcion_desde;
                    row["Campo27"] = moneda_descripcion_hasta;
                    row["Campo14"] = fecha_desde;
                    row["Campo15"] = fecha_hasta;
                    row["Campo28"] = moneda_descripcion;
                    row["Campo29"] = cotizacion;
                    ds.Tables["Cabecera"].Rows.Add(row);

                } catch (SqlException sqlexcep)
                {
                    ProjectData.SetProjectError(sqlexcep);
                    Interaction.MsgBox( sqlexcep.ToString(), MsgBoxStyle.OkOnly, null);
                    ProjectData.ClearProjectError();
                } finally
                {
                    ser.Cerrar(ref sqlc);
                }
            } catch (Exception excep)
            {
                ProjectData.SetProjectError(excep);
                Interaction.MsgBox(excep.ToString(), MsgBoxStyle.OkOnly, null);
                ProjectData.ClearProjectError();
                ser.Cerrar(ref sqlc);
            }
            // The shared ds is returned even after an error, so it may hold partial detail rows
            // and no header row.
            return ds;
        }

    }
}
