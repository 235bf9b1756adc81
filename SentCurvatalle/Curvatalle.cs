/*
 * Keeps size-curve rows in the CURVA_TALLE table: each row holds a number, a description and
 * fifteen size values T1 to T15. Insertar, Modificar and Eliminar each open a connection through
 * ABD, run one statement inside a transaction, write an audit record through Auditoria on the same
 * command, then commit and close. The two DsRecorrer methods fill and return reusable DataTables
 * held in fields. All methods share one command, connection and transaction field, so each call
 * overwrites the state left by the one before.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using BD;
using Funcion;
using System.Windows;
using SentAuditoria;

namespace SentCurvatalle
{
    public class Curvatalle
    {
        /// <summary>
        /// Insertar uses this one, through its Maximo call, to pick the next code.
        /// </summary>
        Funcion.Funcion sentFuncion;
        Funcion.Funcion funcion;

        Auditoria auditoria;
        ABD ser;
        /// <summary>
        /// Passed by ref to ABD.Abrir and Cerrar, so those calls can set or replace the connection
        /// object this field holds.
        /// </summary>
        SqlConnection sqlc;
        SqlCommand cmd;
        SqlTransaction myTrans;
        string sql;
        /// <summary>
        /// Both DataTables are created once and reused by every lookup call, so a caller that kept
        /// an earlier result sees it cleared and refilled on the next call.
        /// </summary>
        DataTable dtCodigo;
        DataTable dtDescripcion;
        SqlDataReader dr;
        SqlDataAdapter da;
        public Curvatalle()
        {
            sentFuncion = new Funcion.Funcion();
            funcion = new Funcion.Funcion();
            auditoria = new Auditoria();
            ser = new ABD();
            dtCodigo = new DataTable("CODIGO");
            dtDescripcion = new DataTable("DESCRIPCION");
            cmd = new SqlCommand();
            sqlc = new SqlConnection();
        }

        private void AgregarParametro(string nombre, string valor)
        {
            // A null value is stored as an empty string, so every size slot and text field always
            // gets a parameter and the SQL never lacks a value.
            cmd.Parameters.AddWithValue(nombre, valor ?? "");
        }

        private void AgregarTalles(params string[] talles)
        {
            for (int i = 0; i < talles.Length; i++)
            {
                AgregarParametro("@T" + (i + 1), talles[i]);
            }
        }

        public bool Insertar(string NUM, string DESCRIPCION, string T1, string T2, string T3, string T4, string T5, string T6, string T7, string T8, string T9, string T10, string T11, string T12, string T13, string T14, string T15, string codusuario, string codempresa)
        {
            ser.Abrir(ref sqlc);
            bool vInsertar;
            // The new code is one more than what Maximo returns for CODCURVATALLE in CURVA_TALLE,
            // for example 41 gives 42. It is computed before the transaction begins and is written
            // into the SQL text as a number, not as a parameter.
            long vrCodigo = sentFuncion.Maximo("CODCURVATALLE", "CURVA_TALLE") + 1;


            myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarCurvatalle");
            cmd.Connection = sqlc;
            cmd.Transaction = myTrans;
            try
            {
                cmd.Parameters.Clear();
                string sqlInsertar = @"
        INSERT INTO CURVA_TALLE
        (CODCURVATALLE,NUMCURVATALLE, DESCRIPCION, T1, T2, T3, T4, T5, T6, T7, T8, T9, T10, T11, T12, T13, T14, T15,codusuario,codempresa,fecgra)
        VALUES
        ( " + vrCodigo + @",@NUM,@DESCRIPCION,
         @T1,@T2,@T3,@T4,@T5,
         @T6,@T7,@T8,@T9,@T10,
         @T11,@T12,@T13,@T14,@T15, @codusuario, @codempresa,GETDATE())";
                cmd.CommandText = sqlInsertar;
                AgregarParametro("@NUM", NUM);
                AgregarParametro("@DESCRIPCION", DESCRIPCION);
                AgregarTalles(T1, T2, T3, T4, T5, T6, T7, T8, T9, T10, T11, T12, T13, T14, T15);
                AgregarParametro("@codusuario", codusuario);
                AgregarParametro("@codempresa", codempresa);
                // Parameters are cleared before the command is handed to the audit call. The
                // command still carries the transaction, so the audit write runs on it and is
                // committed together with the insert.
                cmd.ExecuteNonQuery();
                cmd.Parameters.Clear();

                // The three numeric flags 1, 0, 0 mark an insert; Modificar passes 0, 1, 0 and
                // Eliminar 0, 0, 1. A non-numeric user or company code makes ToLong throw, so the
                // commit is skipped and the method returns false.
                auditoria.InsertarTabla("CurvaTalle", NUM, DESCRIPCION, 1, 0, 0, Microsoft.VisualBasic.CompilerServices.Conversions.ToLong(codusuario), Microsoft.VisualBasic.CompilerServices.Conversions.ToLong(codempresa), cmd);
                myTrans.Commit();
                vInsertar = true;
            }
            catch (Exception ex)
            {
                // Shows only the exception message, and the method returns false. Cerrar in the
                // finally block runs on both success and failure.
                Microsoft.VisualBasic.Interaction.MsgBox(ex.Message, Microsoft.VisualBasic.MsgBoxStyle.OkOnly, null);
                vInsertar = false;
            }
            finally
            {
                ser.Cerrar(ref sqlc);
            }
            return vInsertar;
        }

        public bool Modificar(string NUM, string DESCRIPCION, string T1, string T2, string T3, string T4, string T5, string T6, string T7, string T8, string T9, string T10, string T11, string T12, string T13, string T14, string T15, string codusuario, string Codempresa)
        {
            ser.Abrir(ref sqlc);
            myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "ModificarColor");
            cmd.Connection = sqlc;
            cmd.Transaction = myTrans;
            bool vModificar;
            try
            {

                sql = "";
                // @codempresa is used twice, in the SET list and in the WHERE clause, so the row
                // is both matched and rewritten with the same company. The WHERE compares @NUM
                // against CODCURVATALLE.
                sql = "UPDATE CURVA_TALLE SET DESCRIPCION = @DESCRIPCION, T1 = @T1, T2 = @T2, T3 = @T3, T4 = @T4, T5 = @T5, T6 = @T6, T7 = @T7, T8 = @T8, T9 = @T9, T10 = @T10, T11 = @T11, T12 = @T12, T13 = @T13, T14 = @T14, T15 = @T15, codusuario = @codusuario, codempresa = @codempresa, FECGRA = GETDATE() WHERE CODCURVATALLE = @NUM And CODEMPRESA = @codempresa ";

                cmd.Parameters.Clear();
                cmd.CommandText = sql;
                AgregarParametro("@DESCRIPCION", DESCRIPCION);
                AgregarTalles(T1, T2, T3, T4, T5, T6, T7, T8, T9, T10, T11, T12, T13, T14, T15);
                AgregarParametro("@codusuario", codusuario);
                AgregarParametro("@codempresa", Codempresa);
                AgregarParametro("@NUM", NUM);
                cmd.ExecuteNonQuery();
                cmd.Parameters.Clear();
                auditoria.InsertarTabla("CurvaTalle", NUM, DESCRIPCION, 0, 1, 0, Microsoft.VisualBasic.CompilerServices.Conversions.ToLong(codusuario), Microsoft.VisualBasic.CompilerServices.Conversions.ToLong(Codempresa), cmd);
                myTrans.Commit();
                vModificar = true;
            }
            catch (Exception ex)
            {
                try
                {
                    // The rollback is named with the same string given to BeginTransaction above.
                    myTrans.Rollback("ModificarColor");
                }
                catch (Exception ex1)
                {
                    // If the rollback itself throws while the transaction still has a connection,
                    // the method returns false at once without showing the error. Otherwise the
                    // full exception text, not only its message, is shown below.
                    if (myTrans.Connection != null)
                    {
                        vModificar = false;
                        return vModificar;
                    }
                }
                Microsoft.VisualBasic.Interaction.MsgBox(ex.ToString(), Microsoft.VisualBasic.MsgBoxStyle.OkOnly, null);
                vModificar = false;
            }
            finally
            {
                ser.Cerrar(ref sqlc);
            }
            return vModificar;
        }

        public bool Eliminar(string codigo, string descripcion, string producto4,long codUsuario, long codEmpresa)
        {
            ser.Abrir(ref sqlc);
            myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarColor");
            cmd.Connection = sqlc;
            cmd.Transaction = myTrans;
            bool vEliminar;
            try
            {

                sql = "";
                sql = "DELETE FROM CURVA_TALLE WHERE CODCURVATALLE = @codigo ";

                cmd.Parameters.Clear();
                cmd.CommandText = sql;
                AgregarParametro("@codigo", codigo);
                cmd.ExecuteNonQuery();
                cmd.Parameters.Clear();
                // The first audit argument is taken from producto4, not fixed as in the other
                // methods; null becomes an empty string.
                auditoria.InsertarTabla(producto4 ?? "", codigo, descripcion, 0, 0, 1, codUsuario, codEmpresa, cmd);
                myTrans.Commit();
                vEliminar = true;
            }
            catch (Exception ex)
            {
                try
                {
                    myTrans.Rollback("EliminarColor");
                }
                catch (Exception ex1)
                {
                    if (myTrans.Connection != null)
                    {
                        vEliminar = false;
                    }
                }

                // Every failure path returns false with no message box, unlike Insertar and
                // Modificar.
                vEliminar = false;
            }
            finally
            {
                ser.Cerrar(ref sqlc);
            }
            return vEliminar;
        }

        public DataTable DsRecorrerCodigo(long codigo_empresa)
        {
            // Fill adds to existing rows, so clearing first keeps results from earlier calls from
            // piling up. If the query fails, the table is returned empty.
            dtCodigo.Rows.Clear();
            ser.Abrir(ref sqlc);
            sql = "";
            // The company code is a long, so it is written into the SQL as plain digits. RTRIM
            // strips the trailing spaces from each curve number.
            sql = "SELECT RTRIM(NUMCURVATALLE) AS NUMCURVATALLE FROM CURVA_TALLE WHERE CODEMPRESA = " + codigo_empresa +"";
            try
            {
                cmd.Parameters.Clear();
                cmd.Connection = sqlc;
                cmd.CommandText = sql;
                da = new SqlDataAdapter(cmd);
                da.Fill(dtCodigo);

            }
            catch (Exception ex)
            {
                Microsoft.VisualBasic.Interaction.MsgBox(ex.Message, Microsoft.VisualBasic.MsgBoxStyle.OkOnly, null);
            }
            finally
            {
                ser.Cerrar(ref sqlc);
            }
            return dtCodigo;
        }

        public DataTable DsRecorrerDescripcion(string codigo_color, long codigo_empresa)
        {
            dtDescripcion.Rows.Clear();
            ser.Abrir(ref sqlc);
            sql = "";
            // Returns the matching curve with its trimmed description and all fifteen size
            // columns. The code is bound as a parameter, while the company is written into the
            // text.
            sql = "SELECT CODCURVATALLE AS CODCURVATALLE, NUMCURVATALLE AS NUMCURVATALLE,RTRIM(DESCRIPCION) AS DESCRIPCION,T1,T2,T3,T4,T5,T6,T7,T8,T9,T10,T11,T12,T13,T14,T15 FROM CURVA_TALLE WHERE CODCURVATALLE = @codigo" +
        " AND CODEMPRESA = " + codigo_empresa + " ";
            try
            {
                cmd.Parameters.Clear();
                cmd.Connection = sqlc;
                cmd.CommandText = sql;
                AgregarParametro("@codigo", codigo_color);
                da = new SqlDataAdapter(cmd);
                // With no match, the table comes back with its columns but no rows. On error, a
                // message box is shown and the cleared table is still returned.
                da.Fill(dtDescripcion);
            }
            catch (Exception ex)
            {
                Microsoft.VisualBasic.Interaction.MsgBox(ex.Message, Microsoft.VisualBasic.MsgBoxStyle.OkOnly, null);
            }
            finally
            {
                ser.Cerrar(ref sqlc);
            }
            return dtDescripcion;
        }
    }
}
