/*
 * Reads and maintains rows of the TALLE table through a shared SqlConnection and SqlCommand held
 * by one Talle instance. Listar and the two DsRecorrer methods fill DataTables, and the DsRecorrer
 * methods reuse the same table object on every call. Insertar, Modificar and Eliminar each run
 * their write and an Auditoria.InsertarTabla call on one transaction, then commit. Every method
 * passes the connection to ABD.Abrir first and to ABD.Cerrar in its finally block. Because the
 * command, connection, transaction and SQL text live in fields, calls on one instance must not
 * overlap.
 */
namespace SentTalle {
    using System;
    using System.Data;
    using System.Data.SqlClient;
    using SentAuditoria;
    using BD;
    using Microsoft.VisualBasic;
    using Microsoft.VisualBasic.CompilerServices;
    
    
    public class Talle {
        
        private Funcion.Funcion funcion;
        
        private SentAuditoria.Auditoria auditoria;
        
        private BD.ABD ser;
        
        /// <summary>
        /// Single connection passed by reference to Abrir and Cerrar in every method, so all calls
        /// on this instance share it.
        /// </summary>
        private System.Data.SqlClient.SqlConnection sqlc;
        
        /// <summary>
        /// Reused by every method except Listar; each write method rebinds its Connection and
        /// Transaction before use.
        /// </summary>
        private System.Data.SqlClient.SqlCommand cmd;
        
        /// <summary>
        /// Holds the transaction of the latest write call and is replaced by each Insertar,
        /// Modificar or Eliminar.
        /// </summary>
        private System.Data.SqlClient.SqlTransaction myTrans;
        
        private string sql;
        
        /// <summary>
        /// Returned by DsRecorrerCodigo itself rather than a copy, so a table a caller kept from an
        /// earlier call shows the rows of the latest call.
        /// </summary>
        private System.Data.DataTable dtCodigo;
        
        /// <summary>
        /// Shared the same way as dtCodigo, but by DsRecorrerDescripcion.
        /// </summary>
        private System.Data.DataTable dtDescripcion;
        
        private System.Data.SqlClient.SqlDataReader dr;
        
        private System.Data.SqlClient.SqlDataAdapter da;

        public Talle() {
            this.funcion = new Funcion.Funcion();
            this.auditoria = new SentAuditoria.Auditoria();
            this.ser = new BD.ABD();
            this.dtCodigo = new System.Data.DataTable("CODIGO");
            this.dtDescripcion = new System.Data.DataTable("DESCRIPCION");
            this.cmd = new System.Data.SqlClient.SqlCommand();
            this.sqlc = new System.Data.SqlClient.SqlConnection();
        }
        
        /// <summary>
        /// Returns a new table of DESTALLE values for the given tipo, for example tipo 3 builds
        /// "where tipo=3". On any error the message is shown and the table comes back empty or
        /// partly filled instead of throwing. The local sql variable hides the sql field.
        /// </summary>
        public System.Data.DataTable Listar(short TIPO) {
            DataTable ds = new DataTable();
            string sql = "SELECT DESTALLE FROM TALLE where tipo=" + Conversions.ToString(TIPO);
            try {
                this.ser.Abrir(ref this.sqlc);
                SqlDataAdapter objetoAdp = new SqlDataAdapter(sql, this.sqlc);
                objetoAdp.Fill(ds);
            }
            catch (Exception ex) {
                ProjectData.SetProjectError(ex);
                Interaction.MsgBox(ex.Message, MsgBoxStyle.OkOnly, null);
                ProjectData.ClearProjectError();
            }
            finally {
                this.ser.Cerrar(ref this.sqlc);
            }
            return ds;
        }
        
        /// <summary>
        /// Inserts one TALLE row and its audit entry inside the named transaction "InsertarTalle",
        /// returning true only after Commit. On failure it rolls back and returns false without
        /// showing a message.
        /// </summary>
        public bool Insertar(string codigo, string descripcion, String producto5, long codUsuario, long codEmpresa, long tipo) {
            this.ser.Abrir(ref this.sqlc);
            this.myTrans = this.sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarTalle");
            this.cmd.Connection = this.sqlc;
            this.cmd.Transaction = this.myTrans;
            bool resultado;
            try {
                this.sql = "";
                // Only codigo and descripcion go in as parameters, and nulls become empty strings.
                // Empresa, usuario and tipo are written into the text as numbers, and GETDATE()
                // sets FECGRA on the server.
                this.sql = ("INSERT INTO TALLE(NUMTALLE, CODEMPRESA, DESTALLE, CODUSUARIO, FECGRA, tipo) VALUES(@codigo, " 
                            + (Conversions.ToString(codEmpresa) + (", @descripcion, " 
                            + (Conversions.ToString(codUsuario) + ", GETDATE(), " + Conversions.ToString(tipo) + " )"))));

                this.cmd.CommandText = this.sql;
                this.cmd.Parameters.Clear();
                this.cmd.Parameters.AddWithValue("@codigo", codigo ?? "");
                this.cmd.Parameters.AddWithValue("@descripcion", descripcion ?? "");
                this.cmd.ExecuteNonQuery();
                // Parameters are cleared before the command is handed to the audit call, which
                // still carries this connection and transaction.
                this.cmd.Parameters.Clear();
                // The flags 1, 0, 0 here differ from those in Modificar (0, 1, 0) and Eliminar (0,
                // 0, 1), so this position marks the insert.
                this.auditoria.InsertarTabla(producto5 ?? "", codigo, descripcion, 1, 0, 0, codUsuario, codEmpresa, this.cmd);
                // Commit is reached only if both the insert and the audit call return without
                // throwing.
                this.myTrans.Commit();
                resultado = true;
            }
            catch (Exception ex) {
                ProjectData.SetProjectError(ex);
                try {
                    this.myTrans.Rollback("InsertarTalle");
                }
                catch (Exception ex2) {
                    ProjectData.SetProjectError(ex2);
                    // If Rollback itself throws while the transaction still reports a connection,
                    // the method returns false at once, and the finally block still calls Cerrar.
                    if ((this.myTrans.Connection != null)) {
                        ProjectData.ClearProjectError();
                        return false;
                    }
                    ProjectData.ClearProjectError();
                }
                resultado = false;
                ProjectData.ClearProjectError();
            }
            finally {
                this.ser.Cerrar(ref this.sqlc);
            }
            return resultado;
        }
        
        /// <summary>
        /// Updates DESTALLE, CODUSUARIO, tipo and FECGRA of the row that matches codigo and
        /// empresa, then audits it in the same transaction. If no row matches, ExecuteNonQuery does
        /// not throw, so the method still audits, commits and returns true.
        /// </summary>
        public bool Modificar(string codigo, string descripcion, String producto5, long codUsuario, long codEmpresa, long tipo) {
            this.ser.Abrir(ref this.sqlc);
            this.myTrans = this.sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "ModificarTalle");
            this.cmd.Connection = this.sqlc;
            this.cmd.Transaction = this.myTrans;
            bool resultado;
            try {
                this.sql = "";
                this.sql = ("UPDATE TALLE SET DESTALLE = @descripcion, CODUSUARIO = " 
                            + (Conversions.ToString(codUsuario) + (", tipo = " 
                            + (Conversions.ToString(tipo) + (", FECGRA = GETDATE() WHERE NUMTALLE = @codigo AND CODEMPRESA = " 
                            + (Conversions.ToString(codEmpresa) + " "))))));

                this.cmd.CommandText = this.sql;
                this.cmd.Parameters.Clear();
                this.cmd.Parameters.AddWithValue("@descripcion", descripcion ?? "");
                this.cmd.Parameters.AddWithValue("@codigo", codigo ?? "");
                this.cmd.ExecuteNonQuery();
                this.cmd.Parameters.Clear();
                this.auditoria.InsertarTabla(producto5 ?? "", codigo, descripcion, 0, 1, 0, codUsuario, codEmpresa, this.cmd);
                this.myTrans.Commit();
                resultado = true;
            }
            catch (Exception ex) {
                ProjectData.SetProjectError(ex);
                try {
                    this.myTrans.Rollback("ModificarTalle");
                }
                catch (Exception ex2) {
                    ProjectData.SetProjectError(ex2);
                    if ((this.myTrans.Connection != null)) {
                        ProjectData.ClearProjectError();
                        return false;
                    }
                    ProjectData.ClearProjectError();
                }
                // Unlike Insertar and Eliminar, this shows the full exception text before
                // returning false. That happens only when the rollback succeeded or the failed
                // rollback left the transaction without a connection.
                Interaction.MsgBox(ex.ToString(), MsgBoxStyle.OkOnly, null);
                resultado = false;
                ProjectData.ClearProjectError();
            }
            finally {
                this.ser.Cerrar(ref this.sqlc);
            }
            return resultado;
        }
        
        /// <summary>
        /// Deletes by codigo and empresa, both passed as parameters, then audits with the delete
        /// flag. Like Modificar, it returns true even when no row was removed.
        /// </summary>
        public bool Eliminar(string codigo, string descripcion, String producto5, long codUsuario, long codEmpresa) {
            this.ser.Abrir(ref this.sqlc);
            this.myTrans = this.sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarTalle");
            this.cmd.Connection = this.sqlc;
            this.cmd.Transaction = this.myTrans;
            bool resultado;
            try {
                this.sql = "";
                this.sql = "DELETE FROM TALLE WHERE NUMTALLE = @codigo AND CODEMPRESA = @codempresa";
                this.cmd.CommandText = this.sql;
                this.cmd.Parameters.Clear();
                this.cmd.Parameters.AddWithValue("@codigo", codigo ?? "");
                this.cmd.Parameters.AddWithValue("@codempresa", codEmpresa);
                this.cmd.ExecuteNonQuery();
                this.cmd.Parameters.Clear();
                this.auditoria.InsertarTabla(producto5 ?? "", codigo, descripcion, 0, 0, 1, codUsuario, codEmpresa, this.cmd);
                this.myTrans.Commit();
                resultado = true;
            }
            catch (Exception ex) {
                ProjectData.SetProjectError(ex);
                try {
                    this.myTrans.Rollback("EliminarTalle");
                }
                catch (Exception ex2) {
                    ProjectData.SetProjectError(ex2);
                    if ((this.myTrans.Connection != null)) {
                        ProjectData.ClearProjectError();
                        return false;
                    }
                    ProjectData.ClearProjectError();
                }
                resultado = false;
                ProjectData.ClearProjectError();
            }
            finally {
                this.ser.Cerrar(ref this.sqlc);
            }
            return resultado;
        }
        
        /// <summary>
        /// Clears the rows of the shared dtCodigo but keeps its columns, then fills it with the
        /// trimmed NUMTALLE of each size for the company. RTRIM strips trailing blanks, so 'S   '
        /// comes back as 'S'.
        /// </summary>
        public DataTable DsRecorrerCodigo(long codigo_empresa) {
            this.dtCodigo.Rows.Clear();
            this.ser.Abrir(ref this.sqlc);
            this.sql = "";
            this.sql = ("SELECT RTRIM(NUMTALLE) AS NUMTALLE FROM TALLE WHERE CODEMPRESA = " 
                        + Conversions.ToString(codigo_empresa));

            try {
                this.cmd.Connection = this.sqlc;
                this.cmd.CommandText = this.sql;
                // The adapter reuses the shared command, so Fill runs with that command's
                // connection and its current Transaction and Parameters properties.
                this.da = new System.Data.SqlClient.SqlDataAdapter(this.cmd);
                this.da.Fill(this.dtCodigo);
            }
            catch (Exception ex) {
                ProjectData.SetProjectError(ex);
                Interaction.MsgBox(ex.Message, MsgBoxStyle.OkOnly, null);
                ProjectData.ClearProjectError();
            }
            finally {
                this.ser.Cerrar(ref this.sqlc);
            }
            // On error the message box is shown and the table is still returned, empty after the
            // earlier Rows.Clear.
            return this.dtCodigo;
        }
        
        /// <summary>
        /// Looks up the trimmed description of one size code within a company. The result is 0 rows
        /// if the code is missing, and 1 or more if NUMTALLE repeats for that company.
        /// </summary>
        public DataTable DsRecorrerDescripcion(string codigo_talle, long codigo_empresa) {
            this.dtDescripcion.Rows.Clear();
            this.ser.Abrir(ref this.sqlc);
            this.sql = "";
            this.sql = ("SELECT RTRIM(DESTALLE) AS DESTALLE FROM TALLE WHERE NUMTALLE = @codigo_talle AND CODEMPRESA = " 
                        + (Conversions.ToString(codigo_empresa) + " "));

            try {
                this.cmd.Connection = this.sqlc;
                this.cmd.CommandText = this.sql;
                // The parameter list is cleared before @codigo_talle is added, so nothing left
                // over from earlier calls is bound. The new parameter stays on the command after
                // the method returns.
                this.cmd.Parameters.Clear();
                this.cmd.Parameters.AddWithValue("@codigo_talle", codigo_talle ?? "");
                this.da = new System.Data.SqlClient.SqlDataAdapter(this.cmd);
                this.da.Fill(this.dtDescripcion);
            }
            catch (Exception ex) {
                ProjectData.SetProjectError(ex);
                Interaction.MsgBox(ex.Message, MsgBoxStyle.OkOnly, null);
                ProjectData.ClearProjectError();
            }
            finally {
                this.ser.Cerrar(ref this.sqlc);
            }
            return this.dtDescripcion;
        }
    }
}
