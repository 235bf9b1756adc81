/*
 * Fills the shared DataSet ds for three reports: a printable container return for one document,
 * customers with no sales in a date range, and production orders with their raw materials. Each
 * report clears ds, loads the layout from direccion, opens sqlc through ser.Abrir and maps query
 * rows into Detalle. The last two also add one Cabecera row, and every finally calls ser.Cerrar.
 * sql, cmd, dr, da and row are fields shared by all reports, so calls must not run at the same
 * time.
 */
using System;
using System.Data.SqlClient;
using System.Data;
using System.Windows.Forms;
using Funcion;
using BD;

namespace TalnoTec
{
	
	public partial class Informes
	{
		#region DEVOLUCION ENVASE
		/// <summary>
		/// Builds the print lines for container return codDevolucion. Each result row becomes a
		/// Detalle line that repeats the document data (number, operator, date, customer) next to
		/// one container. Blank lines then pad the page, and a closing PIE line carries the
		/// quantity total. No Cabecera row is written.
		/// </summary>
		public DataSet ImpDevolucionEnvase(long codDevolucion)
		{
			ds.Clear();
			
			sql = "";
			// Only CODDEVOLUCION filters the rows. The user join also requires the user to belong
			// to the return's company, so a return whose user is in another company yields no
			// rows. Rows come ordered by container number.
			sql = "/*CABECERA*/ "+
				" SELECT RTRIM(D.NUMDEVOLUCION) AS NUMERO, CONVERT(VARCHAR(10), D.FECHADEVOLUCION, 103) AS FECHADEVOLUCION, "+
				" RTRIM(CL.NUMCLIENTE) AS NUMCLIENTE, RTRIM(CL.APELLIDO) + ' ' + RTRIM(CL.NOMBRE) AS CLIENTE, "+
				" RTRIM(CL.RUC) AS RUC, RTRIM(CL.NUMCEDULA) AS NUMCEDULA, RTRIM(CL.DIRECCION) AS DIRECCION, "+
				" RTRIM(CL.CONDICIONVENTA) AS CONDICION, RTRIM(US.DESUSUARIO) AS USUARIO, "+
				" /*DETALLE*/  "+
				" DD.CANTIDAD, RTRIM(E.NUMENVASE) AS NUMENVASE, RTRIM(E.DESENVASE) AS DESENVASE "+
				" FROM DEVOLUCIONENVASE D INNER JOIN CLIENTES CL "+ 
				" ON D.CODCLIENTE = CL.CODCLIENTE "+
				" INNER JOIN DEVOLUCIONENVASEDETALLE DD ON D.CODDEVOLUCION = DD.CODDEVOLUCION "+
				" INNER JOIN ENVASE E ON DD.CODENVASE = E.CODENVASE "+
				" INNER JOIN USUARIO US ON D.CODUSUARIO = US.CODUSUARIO AND US.CODEMPRESA = D.CODEMPRESA "+
				" WHERE D.CODDEVOLUCION = "+codDevolucion +
				" ORDER BY E.NUMENVASE";
			
			try{
				ds.ReadXml(direccion); 
				ser.Abrir(ref this.sqlc);
				cmd.Connection = this.sqlc;
				cmd.CommandText = sql;
				
				// The rows are buffered in a DataTable through the shared adapter da, so they can
				// be walked twice: once for the lines and once for the total.
				DataTable cab = new DataTable("DEVOLUCIONENVASE");
				da = new SqlDataAdapter(cmd);
				da.Fill(cab);
				
				for(int i=0; i< cab.Rows.Count; i++){
					row = ds.Tables["Detalle"].NewRow();
					row["Campo1"] = 1;
					row["Campo2"] = "( "+cab.Rows[i]["NUMERO"]+" )";
					row["Campo10"] = "( OPERADOR :"+ cab.Rows[i]["USUARIO"]+" )";
					
					// FECHADEVOLUCION arrives as dd/mm/yyyy text, and Convert.ToDateTime parses it
					// with the current culture, so that culture must read the day before the
					// month.
					DateTime fecha = Convert.ToDateTime( cab.Rows[i]["FECHADEVOLUCION"]);
					
					row["Campo4"] = funcion.Descripcion_Tabla("DIRECCION", "EMPRESA", "CODEMPRESA", empCodigo.ToString(), empCodigo);
					int mes = fecha.Month;
					// The date text is the day, " DE ", the upper-cased month text from
					// funcion.textomes, " DE " and the year; e.g. day 5 of month 3 gives "5 DE " +
					// that month text + " DE " + the year.
					row["Campo5"] = fecha.Day +" DE "+ funcion.textomes(ref mes).ToUpper() +" DE "+ fecha.Year;
					
					row["Campo6"] = cab.Rows[i]["CLIENTE"]+" ( "+cab.Rows[i]["NUMCLIENTE"]+" )";
					row["Campo9"] = cab.Rows[i]["CONDICION"];
					
					// Convert.ToString turns a NULL RUC into empty text, so both a NULL and an
					// empty RUC fall back to NUMCEDULA.
					if(Convert.ToString(cab.Rows[i]["RUC"]) == ""){
						row["Campo7"] = cab.Rows[i]["NUMCEDULA"];
					} else{
						row["Campo7"] = cab.Rows[i]["RUC"];
					}
					
					row["Numero1"] = cab.Rows[i]["CANTIDAD"];
					row["Campo3"] = cab.Rows[i]["NUMENVASE"];
					row["Campo8"] = cab.Rows[i]["DESENVASE"];
					
					ds.Tables["Detalle"].Rows.Add(row);
				}
				
				int total = 0;
				for(int i=0; i < cab.Rows.Count; i++){
					// Convert.ToInt32 rounds a fractional quantity to the nearest integer with
					// halves going to even, so 2.5 adds 2 to the total.
					int cantidad = Convert.ToInt32(cab.Rows[i]["CANTIDAD"]);
					total = total + cantidad;
				}
				
				// Pads the page to 15 lines: 4 container lines get 11 blank lines. With 15 or more
				// lines faltantes is zero or negative, and no padding is added.
				int faltantes = 15 - cab.Rows.Count;
				for(int i =1; i<=faltantes; i++){
					row = ds.Tables["Detalle"].NewRow();
					row["Campo1"] = 1;
					row["Campo8"] = "";
					ds.Tables["Detalle"].Rows.Add(row);
				}
				
				row = ds.Tables["Detalle"].NewRow();
				row["Campo1"] = 1;
				// The closing line is identified by Campo8 = PIE and carries the summed quantity
				// in Numero9.
				row["Campo8"] = "PIE";
				row["Numero9"] = total;
				ds.Tables["Detalle"].Rows.Add(row);
				
			} catch(Exception e){
				MessageBox.Show(e.ToString());
			} finally{
				ser.Cerrar(ref this.sqlc);
			}
			
			return ds;
		}
		#endregion
		
		#region RANGO CLIENTE SIN MOVIMIENTO
		
		/// <summary>
		/// Lists customers with at least one sale up to hastafecha but none between desdefecha and
		/// hastafecha. Each row shows last sale date, last payment date and an open-balance flag.
		/// The other range arguments only fill header text. condiciones comes after the NOT IN
		/// clause and must be empty or start with AND, using CL, TC, V (the seller table here) and
		/// CO. orden is placed after ORDER BY, so it must be a valid, non-empty sort list.
		/// </summary>
		public DataSet infRangoClienteSinMovimiento(string desdecliente, string hastacliente,string desdevendedor, string hastavendedor, string desdecobrador, string hastacobrador, string desdetipocli, string hastatipocli, string desdefecha, string hastafecha, string condiciones, string orden){
			
			ds.Clear();
			
			sql = "";
			// ULTIMAVENTA and ULTIMOPAGO are the latest dates as dd/mm/yyyy text, or '' when there
			// are none. SALDO adds only installments whose balance is above zero, and is 0 when
			// there are none. Both dates are cast to DATETIME on the server, so their text must be
			// in a form the server reads.
			sql = " SELECT RTRIM(CL.NUMCLIENTE) AS NUMCLIENTE, LTRIM(RTRIM(CL.APELLIDO) + ' ' + RTRIM(CL.NOMBRE)) AS CLIENTE, "+
				" RTRIM(CL.TELEFONO) AS TELEFONO, " +
				" RTRIM(CL.FAX) AS FAX, " +
				" RTRIM(CL.TELEFONO) AS CELULAR, " +
				" RTRIM(CL.DIRECCION) AS DIRECCION, " +
				" /*ULTIMA VENTA*/ " +
				" ISNULL((SELECT CONVERT(VARCHAR(10), MAX(V.FECHAVENTA), 103) " +
				" FROM VENTAS V WHERE V.CODCLIENTE = CL.CODCLIENTE), '') AS ULTIMAVENTA, " +
				" /*ULTIMO PAGO*/ " +
				" ISNULL((SELECT CONVERT(VARCHAR(10), MAX(C.FECHACOBRO), 103) " +
				" FROM COBRANZAS C WHERE C.CODCLIENTE = CL.CODCLIENTE), '') AS ULTIMOPAGO, " +
				" /*SALDO*/ " +
				" ISNULL((SELECT SUM(FC.SALDOCUOTA) " +
				" FROM FACTURACOBRAR FC INNER JOIN VENTAS V ON V.CODVENTA = FC.CODVENTA " +
				" WHERE V.CODCLIENTE = CL.CODCLIENTE " +
				" AND FC.SALDOCUOTA > 0), 0) AS SALDO " +
				" FROM CLIENTES CL INNER JOIN TIPOCLIENTE TC ON TC.CODTIPOCLIENTE = CL.CODTIPOCLIENTE " +
				" INNER JOIN VENDEDOR V ON V.CODVENDEDOR = CL.CODVENDEDOR " +
				" INNER JOIN COBRADOR CO ON CO.CODCOBRADOR = CL.CODCOBRADOR " +
				" WHERE " +
				" /*QUE ESTE EN VENTAS*/ " +
				" (SELECT COUNT(*) FROM VENTAS V  " +
				" WHERE V.CODCLIENTE = CL.CODCLIENTE " +
				" AND V.FECHAVENTA <= CAST(@hastafecha AS DATETIME)) > 0 " +
				" /*QUE NO HAYA COMPRADO EN UN RANGO DE FECHA*/ " +
				" AND CL.CODCLIENTE NOT IN (SELECT DISTINCT CODCLIENTE " +
				" FROM VENTAS WHERE FECHAVENTA BETWEEN CAST(@desdefecha AS DATETIME) AND CAST(@hastafecha AS DATETIME)) " +
				condiciones+" ORDER BY "+orden;
			
			try{
				ds.ReadXml(direccion); 
				ser.Abrir(ref this.sqlc);
				cmd.Connection = this.sqlc;
				cmd.CommandText = sql;
				// cmd is shared by every report, so parameters left from an earlier call are
				// removed before these two are added.
				cmd.Parameters.Clear();
				// A null date becomes DBNull, and CAST then yields NULL. A NULL hastafecha makes
				// every comparison unknown, so no customer qualifies. A NULL desdefecha empties
				// the NOT IN list, so every customer with a sale up to hastafecha is listed.
				cmd.Parameters.AddWithValue("@desdefecha", (object)desdefecha ?? DBNull.Value);
				cmd.Parameters.AddWithValue("@hastafecha", (object)hastafecha ?? DBNull.Value);
				dr = cmd.ExecuteReader();
				while (dr.Read()){
					row = ds.Tables["Detalle"].NewRow();
					row["Campo1"] = dr["NUMCLIENTE"];
					row["Campo2"] = dr["CLIENTE"];
					row["Campo3"] = dr["DIRECCION"];
					
					// Campo4 takes the first of TELEFONO, FAX and CELULAR that is not empty text;
					// a NULL column converts to empty text and falls through to the next.
					if(Convert.ToString(dr["TELEFONO"]) != ""){
						row["Campo4"] = dr["TELEFONO"];
					} else if(Convert.ToString(dr["FAX"]) != ""){
						row["Campo4"] = dr["FAX"];
					} else if(Convert.ToString(dr["CELULAR"]) != ""){
						row["Campo4"] = dr["CELULAR"];
					} else{
						row["Campo4"] = "";
					}
					
					row["Campo5"] = dr["ULTIMAVENTA"];
					row["Campo6"] = dr["ULTIMOPAGO"];
					
					// Campo7 is NO both when the balance is zero and when the customer has no open
					// installments.
					if(Convert.ToDouble(dr["SALDO"]) > 0)
						row["Campo7"] = "SI";
					else
						row["Campo7"] = "NO";
					
					ds.Tables["Detalle"].Rows.Add(row);
				}
				
				
				row = ds.Tables["Cabecera"].NewRow();
				row["Campo1"] = empDescripcion;
				row["Campo2"] = desdecliente;
				row["Campo5"] = hastacliente;
				row["Campo4"] = desdefecha;
				row["Campo7"] = hastafecha;
				row["Campo8"] = desdetipocli;
				row["Campo9"] = hastatipocli;
				row["Campo10"] = desdecobrador;
				row["Campo11"] = hastacobrador;
				row["Campo12"] = desdevendedor;
				row["Campo13"] = hastavendedor;
				ds.Tables["Cabecera"].Rows.Add(row);
			} catch(Exception e){
				MessageBox.Show(e.ToString());
			} finally{
				if (dr != null)
					dr.Close();
				ser.Cerrar(ref this.sqlc);
			}
			
			return ds;
		}
		#endregion
		
		#region CONTROL CARGA DE ORDEN PRODUCCION
		
		/// <summary>
		/// Builds the production-order control listing, with one Detalle row per raw-material line
		/// of each product line. The product's figures repeat on every raw-material row of that
		/// product. condiciones follows the company filter and must be empty or start with AND over
		/// the query's aliases (OP, S, TC, PRO, M, OPD, F, P, OPMP, PIPD, PIP, TCPI, SMP, PMP). The
		/// range arguments only fill header text.
		/// </summary>
		public DataSet infControlCargaOrdenProduccion(string desdeSucursal, string hastaSucursal, string desdeTipoComprobante, string hastaTipoComprobante, string desdeNumero, string hastaNumero, string desdeProveedor, string hastaProveedor, string desdeFecha, string hastaFecha, long codMoneda, string moneda, string cotizacion, int canDecimales, string condiciones){
			
			ds.Clear();
			
			sql= "";
			// The product-entry tables PIPD, PIP and TCPI are LEFT joins. An order line with no
			// entry still appears with NULL entry fields, and each matching entry line adds
			// another copy of the row. Rows sort by branch name, order date as DATETIME, voucher
			// type, number, product line and raw-material line.
			sql = " SELECT RTRIM(S.NUMSUCURSAL) AS NUMSUCURSALODEN, RTRIM(S.DESSUCURSAL) AS DESSUCURSALORDEN, "+
				" CONVERT(VARCHAR(10), OP.FECHAOP, 103) AS FECHA, "+
				" RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTE, "+
				" RTRIM(OP.NUMEROOP) AS NUMERO, "+
				" RTRIM(PRO.APELLIDO) + ' ' + RTRIM(PRO.NOMBRE) AS PROVEEDOR, "+
				" RTRIM(OP.OBSERVACION) AS OBSERVACION, "+
				" M.CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, OP.COTIZACION1, "+
				" F.CODFORMULA, RTRIM(P.CODIGOBARRA) AS CODIGOBARRA, RTRIM(P.DESPRODUCTO) AS DESPRODUCTO, "+
				" OPD.CANTIDAD, OPD.COSTO, "+
				" RTRIM(SMP.DESSUCURSAL) AS DESSUCURSALMATERIAPRIMA, "+
				" RTRIM(PMP.CODIGOBARRA) AS CODIGOBARRAMATERIAPRIMA, "+
				" RTRIM(PMP.DESPRODUCTO) AS DESPRODUCTOMATERIAPRIMA, "+
				" OPMP.CANTIDAD AS CANTIDADMATERIAPRIMA, OPMP.COSTO AS COSTOMATERIAPRIMA "+
				" , PIP.NUMCOMPROBANTE AS NUMINGRESO, CONVERT(VARCHAR(10), PIP.FECHACOMPROBANTE , 103) AS FECHAINGRESO, "+
				" LTRIM(RTRIM(TCPI.NUMTIPOCOMPRO)) AS NUMTIPOCOMPROINGRESO, LTRIM(RTRIM(TCPI.DESCOMPROBANTE)) AS DESCOMPROBANTEINGRESO "+
				" FROM ORDENPRODUCCION OP INNER JOIN SUCURSAL S ON S.CODSUCURSAL = OP.CODSUCURSAL "+
				" INNER JOIN TIPOCOMPROBANTE TC ON TC.CODCOMPROBANTE = OP.CODCOMPROBANTE "+
				" INNER JOIN PROVEEDOR PRO ON PRO.CODPROVEEDOR = OP.CODPROVEEDOR "+
				" INNER JOIN MONEDA M ON M.CODMONEDA = OP.CODMONEDA "+
				" INNER JOIN ORDENPRODUCCIONDETALLE OPD ON OPD.CODORDENPRODUCCION = OP.CODORDENPRODUCCION "+
				" INNER JOIN PRODUCCIONFORMULA F ON F.CODFORMULA = OPD.CODFORMULA "+
				" INNER JOIN PRODUCTOS P ON P.CODPRODUCTO = OPD.CODPRODUCTO "+
				" INNER JOIN ORDENPRODUCCIONMATERIAPRIMA OPMP ON OPD.CODORDENPRODUCCION = OPMP.CODORDENPRODUCCION "+
				"  AND OPD.CODPRODUCTO = OPMP.CODPRODUCTO "+
				" LEFT OUTER JOIN PRODUCCIONINGRESOPRODUCTODET PIPD ON PIPD.CODORDENPRODUCCION = OP.CODORDENPRODUCCION AND PIPD.CODPRODUCTO = OPD.CODPRODUCTO "+
				" LEFT OUTER JOIN PRODUCCIONINGRESOPRODUCTO PIP ON PIP.CODINGRESOPROTER = PIPD.CODINGRESOPROTER "+
				" LEFT OUTER JOIN TIPOCOMPROBANTE TCPI ON TCPI.CODCOMPROBANTE = PIP.CODCOMPROBANTE  "+
				" INNER JOIN SUCURSAL SMP ON SMP.CODSUCURSAL = OPMP.CODSUCURSAL "+
                " INNER JOIN PRODUCTOS PMP ON PMP.CODPRODUCTO = OPMP.CODPRODUCTOMATERIAPRIMA "+
				" WHERE OP.CODEMPRESA = "+ empCodigo +" "+
				" "+condiciones+" "+
				" ORDER BY DESSUCURSALORDEN, CAST(OP.FECHAOP AS DATETIME), DESCOMPROBANTE, NUMERO, OPD.CODLINEA, OPMP.CODLINEA ";
				
			try{
				ds.ReadXml(direccion); 
				ser.Abrir(ref this.sqlc);
				cmd.Connection = this.sqlc;
				cmd.CommandText = sql;
				dr = cmd.ExecuteReader();
				while (dr.Read()){
					row = ds.Tables["Detalle"].NewRow();
					row["Campo2"] = dr["DESSUCURSALORDEN"];
					row["Campo3"] = dr["FECHA"];
					row["Campo5"] = dr["NUMTIPOCOMPRO"] +" "+ dr["DESCOMPROBANTE"];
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
					// Numero3 and Numero8 are quantity × cost rounded to canDecimales in the
					// order's own currency, e.g. 3 × 1.237 = 3.711 becomes 3.71.
					row["Numero3"] = Math.Round( (Convert.ToDouble(dr["CANTIDAD"]) * Convert.ToDouble(dr["COSTO"])), canDecimales);
					row["Campo14"] = dr["DESSUCURSALMATERIAPRIMA"];
					// DBNull converts to empty text, so Campo20 is a single space when the line
					// has no product entry.
					row["Campo20"] = dr["NUMTIPOCOMPROINGRESO"] +" "+ dr["DESCOMPROBANTEINGRESO"];
					row["Campo21"] = dr["NUMINGRESO"];
					row["Campo22"] = dr["FECHAINGRESO"];
					row["Campo15"] = dr["CODIGOBARRAMATERIAPRIMA"];
					row["Campo16"] = dr["DESPRODUCTOMATERIAPRIMA"];
					row["Numero6"] = dr["CANTIDADMATERIAPRIMA"];
					row["Numero7"] = dr["COSTOMATERIAPRIMA"];
					row["Numero8"] = Math.Round( ( Convert.ToDouble(dr["CANTIDADMATERIAPRIMA"]) * Convert.ToDouble(dr["COSTOMATERIAPRIMA"])), canDecimales);
					
					// Numero9 is the product total in the report currency. It equals Numero3 when
					// the order currency is codMoneda. Otherwise it is quantity × cost ×
					// COTIZACION1 ÷ cotizacion, rounded: 10 × 3.5 = 35 at rate 6000 with
					// cotizacion "7500" gives 210000 / 7500 = 28.
					if(codMoneda == Convert.ToInt64(dr["CODMONEDA"]))
						row["Numero9"] = Math.Round((Convert.ToDouble(dr["CANTIDAD"]) * Convert.ToDouble(dr["COSTO"])), canDecimales);
					else
						row["Numero9"] = Math.Round( ((Convert.ToDouble(dr["CANTIDAD"]) * Convert.ToDouble(dr["COSTO"])) * Convert.ToDouble(dr["COTIZACION1"])) / Convert.ToDouble(cotizacion), canDecimales);
					
					ds.Tables["Detalle"].Rows.Add(row);
				}
				
				// The header holds the range labels and currency name; cotizacion and canDecimales
				// are not written to it.
				row = ds.Tables["Cabecera"].NewRow();
				row["Campo1"] = empDescripcion;
				row["Campo3"] = desdeSucursal;
				row["Campo5"] = hastaSucursal;
				row["Campo7"] = desdeTipoComprobante;
				row["Campo9"] = hastaTipoComprobante;
				row["Campo10"] = desdeNumero;
				row["Campo11"] = hastaNumero;
				row["Campo13"] = desdeProveedor;
				row["Campo15"] = hastaProveedor;
				row["Campo16"] = desdeFecha;
				row["Campo17"] = hastaFecha;
				row["Campo18"] = moneda;
				ds.Tables["Cabecera"].Rows.Add(row);
				
			} catch(Exception e){
				MessageBox.Show(e.ToString());
			} finally{
				if (dr != null)
					dr.Close();
				ser.Cerrar(ref this.sqlc);
			}
			
			return ds;
		}
		#endregion
	}
}
