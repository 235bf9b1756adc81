/*
 * Builds the dataset for a printed stock-transfer report. It runs one SQL query that joins a
 * transfer to its origin and destination branches, voucher type, detail lines and products. Each
 * result row fills one Detalle row. After the loop, a single Cabecera row is built from header
 * values captured along the way. The instance fields ds, cmd, dr, row and sqlc are reused, and the
 * same ds is returned on every call.
 */
using System;
using System.Data;
using Microsoft.VisualBasic.CompilerServices;
using System.Data.SqlClient;

namespace TalnoTec
{
    public partial class Informes
    {
        /// <summary>
        /// canDecimales sets how many decimals the line total keeps. The returned DataSet is the
        /// shared instance field, not a new object.
        /// </summary>
        public DataSet ImpTransferencia(long codtransferencia, int canDecimales)
        {
            // Clearing first keeps rows from an earlier report out of this one.
            ds.Clear();
            sql = "";
            // The query returns one row per transfer line, ordered by LINEANUMERO. TOTALCOSTO is
            // the last cost times the quantity, with NULLs read as 0, so 3 units at 4.5 give 13.5.
            sql = " SELECT T.CODTRANSFERENCIA AS CODTRANSFERENCIA,  CONVERT(VARCHAR(10),T.FECHATRANSFERENCIA,103) AS FECHATRANSFERENCIA," + " " +
                  " RTRIM(T.NUMTRANSFERENCIA) AS NUMTRANSFERENCIA, " + " " +
                  " RTRIM(S.NUMSUCURSAL) AS NUMSUCURSALORIGEN, " + " " +
                  " RTRIM(S.DESSUCURSAL) AS DESSUCURSALORIGEN, " + " " +
                  " RTRIM(SU.NUMSUCURSAL) AS NUMSUCURSALDESTINO," + " " +
                  " RTRIM(SU.DESSUCURSAL) AS DESSUCURSALDESTINO, " + " " +
                  " RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO," + " " +
                  " RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTE, " + " " +
                  " ISNULL(TD.CANTIDADTRANFERENCIA ,0) AS CANTIDADTRANFERENCIA, " + " " +
                  " ISNULL(TD.COSTOPROMEDIO,0) AS COSTOPROMEDIO, " + " " +
                  " ISNULL(TD.COSTOULTIMO,0), " + " " +
                  " P.CODPRODUCTO AS CODPRODUCTO ," + " " +
                  " RTRIM(P.CODIGOBARRA) AS CODIGOBARRA," + " " +
                  " RTRIM(P.DESPRODUCTO) AS DESPRODUCTO," + " " +
                  " P.CODLINEA AS CODLINEA, " + " " +
                  " ISNULL(TD.COSTOULTIMO,0) AS COSTOULTIMO, " + " " +
                  " (ISNULL(TD.COSTOULTIMO,0) * ISNULL(TD.CANTIDADTRANFERENCIA,0)) AS TOTALCOSTO " + " " +
                  " FROM TRANFERENCIA T INNER JOIN SUCURSAL S ON T.CODSUCURSAL = S.CODSUCURSAL " + " " +
                  " INNER JOIN SUCURSAL SU ON T.SUCURSALDESTINO = SU.CODSUCURSAL " + " " +
                  " INNER JOIN TIPOCOMPROBANTE TC ON TC.CODCOMPROBANTE = T.CODCOMPROBANTE " + " " +
                  " INNER JOIN TRANSFERENCIASDETALLE TD ON TD.CODTRANSFERENCIA=T.CODTRANSFERENCIA " + " " +
                  " INNER JOIN PRODUCTOS P ON P.CODPRODUCTO=TD.CODPRODUCTO " + " " +
                  " WHERE T.CODTRANSFERENCIA = " + codtransferencia + " AND T.CODEMPRESA = " + empCodigo + " " + " " +
                  " ORDER BY TD.LINEANUMERO ";
            // These are overwritten on each row, so the header shows the last row's values. With
            // no rows they stay null, and the header still gets a row.
            string fecha = null, numero = null, comprobante = null, sucursalOrigen = null, sucursalDestino = null;
            try
            {
                // The file at direccion must define the Detalle and Cabecera tables used below.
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
                        fecha = Conversions.ToString(dr["FECHATRANSFERENCIA"]);
                        numero = Conversions.ToString(dr["NUMTRANSFERENCIA"]);
                        comprobante = Conversions.ToString(dr["DESCOMPROBANTE"]);
                        sucursalOrigen = Conversions.ToString(dr["DESSUCURSALORIGEN"]);
                        sucursalDestino = Conversions.ToString(dr["DESSUCURSALDESTINO"]);
                        row["Campo8"] = dr["CODIGOBARRA"];
                        row["Campo9"] = dr["DESPRODUCTO"];
                        row["Numero2"] = dr["CANTIDADTRANFERENCIA"];
                        row["Numero3"] = dr["COSTOULTIMO"];
                        // Math.Round uses banker's rounding here, so 12.3456 with 2 decimals
                        // becomes 12.35 and 2.345 becomes 2.34.
                        row["Numero5"] = Math.Round(Conversions.ToDecimal(dr["TOTALCOSTO"]), canDecimales);
                        ds.Tables["Detalle"].Rows.Add(row);
                    }
                    row = ds.Tables["Cabecera"].NewRow();
                    row["Campo1"] = empDescripcion;
                    row["Campo4"] = sucursalOrigen;
                    row["Campo5"] = sucursalDestino;
                    row["Numero7"] = numero;
                    row["Campo3"] = fecha;
                    row["Campo6"] = comprobante;
                    ds.Tables["Cabecera"].Rows.Add(row);
                }
                catch (Exception ex)
                {
                    // After the message, the method still returns ds with whatever rows were
                    // added.
                    Microsoft.VisualBasic.Interaction.MsgBox(ex.ToString());
                }
                finally
                {
                    // The reader is closed before its connection.
                    dr.Close();
                    ser.Cerrar(ref sqlc);
                }
            }
            finally
            {
                // This also runs when ReadXml, opening the connection or ExecuteReader throws.
                // Those exceptions still reach the caller.
                ser.Cerrar(ref sqlc);
            }
            return ds;
        }
    }
}
