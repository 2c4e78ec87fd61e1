/*
 * Creates, updates, deletes and reads rows of the TIPOCOMPROBANTE table and writes an audit entry
 * for each change. Each write method opens the connection through ser and starts a named
 * ReadCommitted transaction. It runs one SQL statement on the shared cmd, then passes that same
 * command to auditoria, so the audit write joins the transaction before the commit. On any failure
 * the write rolls back and returns false. The two read methods fill DataTable fields that belong
 * to the instance, so each call clears and refills the same object that an earlier call returned.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace SentTipoComprobante {
    public class TipoComprobante {
        #region Variables

        Funcion.Funcion funcion;
        SentAuditoria.Auditoria auditoria;
        BD.ABD ser;
        /// <summary>
        /// Opened by ser.Abrir at the start of every method and closed by ser.Cerrar in each
        /// finally block.
        /// </summary>
        SqlConnection sqlc;
        /// <summary>
        /// One command object reused by every method, so parameters left over from an earlier call
        /// must be cleared before each write.
        /// </summary>
        SqlCommand cmd;
        /// <summary>
        /// Replaced at the start of each write method; the name passed to BeginTransaction is the
        /// name given later to Rollback.
        /// </summary>
        SqlTransaction myTrans;
        string sql;
        /// <summary>
        /// Returned by DsRecorrerCodigo; the next call empties its rows but keeps the columns added
        /// by the earlier fill.
        /// </summary>
        DataTable dtCodigo;
        /// <summary>
        /// Returned by DsRecorrerDescripcion and reused the same way as dtCodigo.
        /// </summary>
        DataTable dtDescripcion;
        SqlDataAdapter da;

        #endregion

        #region Constructor

        /// <summary>
        /// Only builds the helper objects; the connection stays empty until ser.Abrir is called
        /// inside each method.
        /// </summary>
        public TipoComprobante() {
            funcion = new Funcion.Funcion();
            auditoria = new SentAuditoria.Auditoria();
            ser = new BD.ABD();
            dtCodigo = new DataTable("CODIGO");
            dtDescripcion = new DataTable("DESCRIPCION");
            cmd = new SqlCommand();
            sqlc = new SqlConnection();
        }

        #endregion

        #region Metodos

        public bool Insertar(string codigo, string descripcion, string compras, string ventas, string cobros, string pagos, string inventario, string conventa, string concompra, string NCredito, string NDebito, string otros, string codplancuenta, long codUsuario, long codEmpresa, int modalidadpago, int condicionVenta, string codComprobanteSet, int txt) {
            ser.Abrir(ref sqlc);
            myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarTipoComprobante");
            cmd.Connection = sqlc;
            cmd.Transaction = myTrans;

            try {
                // Val reads leading digits and gives 0 for empty or non-numeric text, so "" or
                // "abc" becomes "NULL", which ValorNumerico turns into DBNull. "12abc" gives 12
                // and stays unchanged.
                if (Microsoft.VisualBasic.Conversion.Val(codplancuenta) == 0) codplancuenta = "NULL";

                if (Conversions.ToDouble(compras) == -1) compras = Conversions.ToString(1);
                if (Conversions.ToDouble(ventas) == -1) ventas = Conversions.ToString(1);
                if (Conversions.ToDouble(cobros) == -1) cobros = Conversions.ToString(1);
                if (Conversions.ToDouble(pagos) == -1) pagos = Conversions.ToString(1);
                if (Conversions.ToDouble(inventario) == -1) inventario = Conversions.ToString(1);

                if (Conversions.ToDouble(NCredito) == -1) NCredito = Conversions.ToString(1);
                if (Conversions.ToDouble(NDebito) == -1) NDebito = Conversions.ToString(1);
                if (Conversions.ToDouble(otros) == -1) otros = Conversions.ToString(1);

                sql = "";
                // The new key is MAX(CODCOMPROBANTE)+1, calculated inside the same statement; on
                // an empty table ISNULL gives 0, so the first key is 1. The user, company,
                // payment, sale-condition and txt values are numeric types, so their text is
                // placed straight into the SQL, while the remaining values are sent as parameters.
                sql = "DECLARE @CODIGO AS NUMERIC(18) " +
                      "SET @CODIGO = (SELECT ISNULL(MAX(CODCOMPROBANTE), 0) + 1 FROM TIPOCOMPROBANTE) " +
                      "INSERT " +
                      "INTO TIPOCOMPROBANTE" +
                      "(CODCOMPROBANTE, NUMTIPOCOMPRO, DESCOMPROBANTE, COMPRAS, VENTAS, COBROS, PAGOS, INVENTARIO, " +
                      "CONVENTAS, CONCOMPRAS, NCREDITO, NDEBITO, OTROS, CODPLANCUENTA, CODUSUARIO, CODEMPRESA, FECGRA, MODALIDADPAGO, CONDICIONVENTA, CODCOMPROBANTESET, TXT) " +
                      "VALUES" +
                      "(@CODIGO, @NUMTIPOCOMPRO, @DESCOMPROBANTE, " +
                      "@COMPRAS, @VENTAS, @COBROS, @PAGOS, @INVENTARIO, @CONVENTAS, " +
                      "@CONCOMPRAS, @NCREDITO, @NDEBITO, @OTROS, @CODPLANCUENTA, " + Conversions.ToString(codUsuario) + ", " + Conversions.ToString(codEmpresa) + ", GETDATE(), " + Conversions.ToString(modalidadpago) + ", " + Conversions.ToString(condicionVenta) + ", @CODCOMPROBANTESET, " + Conversions.ToString(txt) + ")";
                cmd.CommandText = sql;
                cmd.Parameters.Clear();
                cmd.Parameters.AddWithValue("@NUMTIPOCOMPRO", codigo ?? "");
                cmd.Parameters.AddWithValue("@DESCOMPROBANTE", descripcion ?? "");
                cmd.Parameters.AddWithValue("@COMPRAS", ValorNumerico(compras));
                cmd.Parameters.AddWithValue("@VENTAS", ValorNumerico(ventas));
                cmd.Parameters.AddWithValue("@COBROS", ValorNumerico(cobros));
                cmd.Parameters.AddWithValue("@PAGOS", ValorNumerico(pagos));
                cmd.Parameters.AddWithValue("@INVENTARIO", ValorNumerico(inventario));
                cmd.Parameters.AddWithValue("@CONVENTAS", ValorNumerico(conventa));
                cmd.Parameters.AddWithValue("@CONCOMPRAS", ValorNumerico(concompra));
                cmd.Parameters.AddWithValue("@NCREDITO", ValorNumerico(NCredito));
                cmd.Parameters.AddWithValue("@NDEBITO", ValorNumerico(NDebito));
                cmd.Parameters.AddWithValue("@OTROS", ValorNumerico(otros));
                cmd.Parameters.AddWithValue("@CODPLANCUENTA", ValorNumerico(codplancuenta));
                // A null or "NULL" value gives DBNull; any other value must parse as a decimal, or
                // the insert fails and is rolled back.
                cmd.Parameters.AddWithValue("@CODCOMPROBANTESET", ValorNumerico(codComprobanteSet));
                cmd.ExecuteNonQuery();
                // Cleared so that auditoria receives the command with no leftover parameters while
                // still inside the open transaction.
                cmd.Parameters.Clear();
                // The flags 1,0,0 mark an insert (Modificar passes 0,1,0 and Eliminar 0,0,1). The
                // audit records the user-visible codigo, not the generated CODCOMPROBANTE.
                auditoria.InsertarTabla("Tipo de Comprobante", codigo, descripcion, 1, 0, 0, codUsuario, codEmpresa, cmd);
                myTrans.Commit();
                return true;
            } catch (Exception e) {
                // The error is shown before the rollback is attempted; Modificar shows it after.
                Interaction.MsgBox(e.ToString(), MsgBoxStyle.OkOnly, null);
                try {
                    myTrans.Rollback("InsertarTipoComprobante");
                } catch (Exception) {
                    // If Rollback itself throws, the method returns false whichever way this check
                    // goes.
                    if (myTrans.Connection == null) return false;
                }
                return false;
            } finally {
                // Runs on both the commit path and the failure path, so the connection is closed
                // even after returning true.
                ser.Cerrar(ref sqlc);
            }
        }

        /// <summary>
        /// The row is chosen by codigo (CODCOMPROBANTE), and numcodigo is used only for the audit
        /// entry. NUMTIPOCOMPRO and CODEMPRESA are not changed by the update.
        /// </summary>
        public bool Modificar(long codigo, string numcodigo, string descripcion, string compras, string ventas, string cobros, string pagos, string inventario, string conventa, string concompra, string NCredito, string NDebito, string otros, string codplancuenta, long codUsuario, long codEmpresa, int modalidadpago, int condicionVenta, string codComprobanteSet, int txt) {
            ser.Abrir(ref sqlc);
            myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "ModificarTipoComprobante");
            cmd.Connection = sqlc;
            cmd.Transaction = myTrans;

            try {
                // The same normalization as in Insertar: an empty or non-numeric account becomes
                // NULL, and a flag of -1 becomes 1.
                if (Microsoft.VisualBasic.Conversion.Val(codplancuenta) == 0) codplancuenta = "NULL";

                if (Conversions.ToDouble(compras) == -1) compras = Conversions.ToString(1);
                if (Conversions.ToDouble(ventas) == -1) ventas = Conversions.ToString(1);
                if (Conversions.ToDouble(cobros) == -1) cobros = Conversions.ToString(1);
                if (Conversions.ToDouble(pagos) == -1) pagos = Conversions.ToString(1);
                if (Conversions.ToDouble(inventario) == -1) inventario = Conversions.ToString(1);

                if (Conversions.ToDouble(NCredito) == -1) NCredito = Conversions.ToString(1);
                if (Conversions.ToDouble(NDebito) == -1) NDebito = Conversions.ToString(1);
                if (Conversions.ToDouble(otros) == -1) otros = Conversions.ToString(1);

                sql = "";
                // When no row has this CODCOMPROBANTE, the update changes nothing but still
                // commits, writes the audit entry and returns true.
                sql = "UPDATE TIPOCOMPROBANTE " +
                      "SET DESCOMPROBANTE = @DESCOMPROBANTE, COMPRAS = @COMPRAS, " +
                      "VENTAS = @VENTAS, COBROS = @COBROS, PAGOS = @PAGOS, " +
                      "INVENTARIO = @INVENTARIO, CONVENTAS = @CONVENTAS, CONCOMPRAS = @CONCOMPRAS, " +
                      "NCREDITO = @NCREDITO, NDEBITO = @NDEBITO, OTROS = @OTROS, " +
                      "CODPLANCUENTA = @CODPLANCUENTA, CODUSUARIO = " + Conversions.ToString(codUsuario) + ", FECGRA = GETDATE(), MODALIDADPAGO = " + Conversions.ToString(modalidadpago) + ", CONDICIONVENTA = " + Conversions.ToString(condicionVenta) + ", CODCOMPROBANTESET = @CODCOMPROBANTESET, TXT = " + Conversions.ToString(txt) + " " +
                      "WHERE CODCOMPROBANTE = " + Conversions.ToString(codigo) + " ";
                cmd.CommandText = sql;
                cmd.Parameters.Clear();
                cmd.Parameters.AddWithValue("@DESCOMPROBANTE", descripcion ?? "");
                cmd.Parameters.AddWithValue("@COMPRAS", ValorNumerico(compras));
                cmd.Parameters.AddWithValue("@VENTAS", ValorNumerico(ventas));
                cmd.Parameters.AddWithValue("@COBROS", ValorNumerico(cobros));
                cmd.Parameters.AddWithValue("@PAGOS", ValorNumerico(pagos));
                cmd.Parameters.AddWithValue("@INVENTARIO", ValorNumerico(inventario));
                cmd.Parameters.AddWithValue("@CONVENTAS", ValorNumerico(conventa));
                cmd.Parameters.AddWithValue("@CONCOMPRAS", ValorNumerico(concompra));
                cmd.Parameters.AddWithValue("@NCREDITO", ValorNumerico(NCredito));
                cmd.Parameters.AddWithValue("@NDEBITO", ValorNumerico(NDebito));
                cmd.Parameters.AddWithValue("@OTROS", ValorNumerico(otros));
                cmd.Parameters.AddWithValue("@CODPLANCUENTA", ValorNumerico(codplancuenta));
                cmd.Parameters.AddWithValue("@CODCOMPROBANTESET", ValorNumerico(codComprobanteSet));
                cmd.ExecuteNonQuery();
                cmd.Parameters.Clear();
                auditoria.InsertarTabla("Tipo de Comprobante", numcodigo, descripcion, 0, 1, 0, codUsuario, codEmpresa, cmd);
                myTrans.Commit();
                return true;
            } catch (Exception e) {
                try {
                    myTrans.Rollback("ModificarTipoComprobante");
                } catch (Exception) {
                    // When Rollback throws and the transaction still has a connection, the method
                    // returns here without showing the message box.
                    if (myTrans.Connection != null) return false;
                }
                Interaction.MsgBox(e.ToString(), MsgBoxStyle.OkOnly, null);
                return false;
            } finally {
                ser.Cerrar(ref sqlc);
            }
        }

        /// <summary>
        /// Failures are not shown to the user: any exception leads to a rollback and a false
        /// result.
        /// </summary>
        public bool Eliminar(long codigo, string numcodigo, string descripcion, long codUsuario, long codEmpresa) {
            ser.Abrir(ref sqlc);
            myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarTipoComprobante");
            cmd.Connection = sqlc;
            cmd.Transaction = myTrans;
            try {
                sql = "";
                // The key is a long placed directly into the SQL text, and a missing row deletes
                // nothing yet still reports success.
                sql = "DELETE " +
                      "FROM TIPOCOMPROBANTE " +
                      "WHERE CODCOMPROBANTE = " + Conversions.ToString(codigo) + " ";
                cmd.CommandText = sql;
                cmd.ExecuteNonQuery();
                // The command still holds the DELETE text and has no parameters; auditoria uses it
                // inside the same transaction.
                auditoria.InsertarTabla("Tipo de Comprobante", numcodigo, descripcion, 0, 0, 1, codUsuario, codEmpresa, cmd);
                myTrans.Commit();
                return true;
            } catch (Exception) {
                try {
                    myTrans.Rollback("EliminarTipoComprobante");
                } catch (Exception) {
                    if (myTrans.Connection == null) return false;
                }
                return false;
            } finally {
                ser.Cerrar(ref sqlc);
            }
        }

        /// <summary>
        /// The argument filters by CODEMPRESA, so the result lists every CODCOMPROBANTE belonging
        /// to that company.
        /// </summary>
        public DataTable DsRecorrerCodigo(long codigo) {
            dtCodigo.Rows.Clear();
            ser.Abrir(ref sqlc);
            sql = "";
            sql = "SELECT CODCOMPROBANTE " +
                  "FROM TIPOCOMPROBANTE " +
                  "WHERE CODEMPRESA = " + Conversions.ToString(codigo) + "";
            try {
                cmd.Connection = sqlc;
                cmd.CommandText = sql;
                da = new SqlDataAdapter(cmd);
                // The connection is already open, so Fill leaves it open, and the finally block
                // closes it.
                da.Fill(dtCodigo);
            } catch (Exception) {
                // Read errors are rethrown to the caller, unlike the write methods, which return
                // false.
                throw;
            } finally {
                ser.Cerrar(ref sqlc);
            }
            return dtCodigo;
        }

        /// <summary>
        /// Returns at most one row for a CODCOMPROBANTE, because the LEFT JOINs to PLANCUENTAS and
        /// COMPROBANTESET keep the row even without a matching account or set. Missing values come
        /// back as defaults: 0 for codes, txt, payment and sale condition, a single space for
        /// account number and name, and '' for the set description.
        /// </summary>
        public DataTable DsRecorrerDescripcion(long codigo) {
            dtDescripcion.Rows.Clear();
            ser.Abrir(ref sqlc);
            sql = "";
            sql = "SELECT RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTE, " +
                  "TC.COMPRAS AS COMPRAS, TC.VENTAS AS VENTAS, TC.COBROS AS COBROS, TC.PAGOS AS PAGOS, " +
                  "TC.INVENTARIO AS INVENTARIO, TC.CONVENTAS AS CONVENTAS, TC.CONCOMPRAS AS CONCOMPRAS, " +
                  "TC.NCREDITO AS NCREDITO, TC.NDEBITO AS NDEBITO, TC.OTROS AS OTROS, ISNULL(C.CODPLANCUENTA, 0) AS CODPLANCUENTA, " +
                  "ISNULL(RTRIM(C.NUMPLANCUENTA), ' ') AS NUMPLANCUENTA, ISNULL(CS.DESCOMPROBANTE,'') AS COMPROBANTESET, ISNULL(CS.CODCOMPROBANTESET,0) AS CODCOMPROBANTESET, ISNULL(TC.TXT, 0) AS TXT, ISNULL(RTRIM(C.DESPLANCUENTA), ' ') AS DESPLANCUENTA, isnull(tc.modalidadpago,0) as modalidadpago, isnull(tc.CONDICIONVENTA,0) as CONDICIONVENTA " +
                  "FROM TIPOCOMPROBANTE TC LEFT OUTER JOIN PLANCUENTAS C ON TC.CODPLANCUENTA = C.CODPLANCUENTA " +
                  " LEFT OUTER JOIN COMPROBANTESET CS ON CS.CODCOMPROBANTESET = TC.CODCOMPROBANTESET " +
                  " WHERE TC.CODCOMPROBANTE = " + Conversions.ToString(codigo) + "";
            try {
                cmd.Connection = sqlc;
                cmd.CommandText = sql;
                da = new SqlDataAdapter(cmd);
                da.Fill(dtDescripcion);
            } catch (Exception) {
                throw;
            } finally {
                ser.Cerrar(ref sqlc);
            }
            return dtDescripcion;
        }

        /// <summary>
        /// Converts form text into a SQL parameter value: null, or "NULL" in any case with
        /// surrounding spaces, gives DBNull; anything else goes through ToDecimal, so " null "
        /// gives DBNull, "1" gives 1, and non-numeric text throws.
        /// </summary>
        private static object ValorNumerico(string valor) {
            if (valor == null || string.Equals(valor.Trim(), "NULL", StringComparison.OrdinalIgnoreCase)) return DBNull.Value;
            return Conversions.ToDecimal(valor);
        }

        #endregion
    }
}
