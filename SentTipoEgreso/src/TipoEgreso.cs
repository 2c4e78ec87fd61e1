/*
 * Data access for two tables, TIPOEGRESO and PUNTOCOBRANZA, over SqlClient connections opened and
 * closed through BD.ABD. Each write method opens a connection, starts a named ReadCommitted
 * transaction and runs one INSERT, UPDATE or DELETE on a command. SentAuditoria.Auditoria then
 * records the change on that same command before the commit; an exception rolls back and yields
 * false. Read methods fill and return a new DataSet and let exceptions propagate. The connection,
 * transaction, SQL text, adapter and DataSet live in instance fields that every call overwrites,
 * so one instance serves one call at a time.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace SentTipoEgreso
{
	 public class TipoEgreso
	{
		 string sql;
		 BD.ABD ser;
		 Funcion.Funcion sentFuncion;
		 SentAuditoria.Auditoria auditoria;
		 DataSet ds;
		 SqlDataAdapter da;
		 /// <summary>
		 /// Opened and closed within each method; Cerrar in every finally receives it by reference.
		 /// </summary>
		 SqlConnection cnn;
		 SqlTransaction myTrans;
		 long CodTipoEgreso;
		 long codPuntoCobranza;
		
		 /// <summary>
		 /// Only the helper objects are created here; no connection is opened until a method runs.
		 /// </summary>
		 public TipoEgreso()
		{
			ser = new BD.ABD();
			sentFuncion = new Funcion.Funcion();
			auditoria = new SentAuditoria.Auditoria();
		}
		
		public bool Insertar(string NumTipoEgreso, string DesTipoEgreso, string codPlanCuenta, string prioridad, long CodigoUsuario, long CodigoEmpresa)
		{
			// Opening the connection and beginning the transaction happen before the try, so a
			// failure there throws to the caller instead of returning false.
			cnn = ser.Abrir();
			SqlCommand cmd = cnn.CreateCommand();
			myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarTipoEgreso");
			cmd.Connection = cnn;
			cmd.Transaction = myTrans;
			 try
			{
				// The next key is the current maximum plus one, so a maximum of 41 yields 42. The
				// check below maps a result of 0, which comes from a maximum of -1, to 1.
				CodTipoEgreso = sentFuncion.Maximo("CODTIPOEGRESO", "TIPOEGRESO") + 1;
				if (CodTipoEgreso == 0)
					CodTipoEgreso = 1;
				// Conversion.Val reads leading digits and gives 0 for empty or non-numeric text.
				// So "abc" or "0" become the NULL marker and are stored as DBNull, while "12" is
				// kept.
				if (Conversion.Val(codPlanCuenta) == 0)
					codPlanCuenta = "NULL";
				if (Conversions.ToDouble(prioridad) == 1)
					if (sentFuncion.ExistePrioridad("TIPOEGRESO", "CODTIPOEGRESO", Convert.ToInt32(CodigoEmpresa), "codempresa", "prioridad"))
						sentFuncion.EstablerPrioridad("TIPOEGRESO", Convert.ToInt32(CodigoUsuario), Conversions.ToString(CodigoEmpresa), "CODUSUARIO", "FECGRA", "codempresa", "prioridad", 0);
				sql = "";
				// Key, user and company are longs concatenated as digits, while the text fields go
				// in as parameters.
				sql = " INSERT INTO TIPOEGRESO (CODTIPOEGRESO, NUMTIPOEGRESO, DESTIPOEGRESO, CODPLANCUENTA, PRIORIDAD, \r\n                         CODUSUARIO, CODEMPRESA, FECGRA) \r\n VALUES (" + Conversions.ToString(CodTipoEgreso) + ", @NumTipoEgreso, @DesTipoEgreso, \r\n         @CodPlanCuenta, @Prioridad, " + Conversions.ToString(CodigoUsuario) + ", " + Conversions.ToString(CodigoEmpresa) + ", GETDATE())";
				cmd.CommandText = sql;
				cmd.Parameters.AddWithValue("@NumTipoEgreso", NumTipoEgreso ?? "");
				cmd.Parameters.AddWithValue("@DesTipoEgreso", DesTipoEgreso ?? "");
				cmd.Parameters.AddWithValue("@CodPlanCuenta", codPlanCuenta == "NULL" ? (object)DBNull.Value : codPlanCuenta);
				cmd.Parameters.AddWithValue("@Prioridad", prioridad ?? "");
				cmd.ExecuteNonQuery();
				// Parameters are cleared so the audit call can reuse cmd, and with it myTrans, for
				// its own statement. The audit row therefore commits or rolls back together with
				// the insert.
				cmd.Parameters.Clear();
				// The three flag arguments are 1,0,0 in the insert methods, 0,1,0 in the modify
				// methods and 0,0,1 in the delete methods.
				auditoria.InsertarTabla("Caja-Conceptos", NumTipoEgreso, DesTipoEgreso, 1, 0, 0, CodigoUsuario, CodigoEmpresa, cmd);
				myTrans.Commit();
				return true;
			}
			 catch (Exception ex)
			{
				// The insert methods show the error to the user before rolling back; the delete
				// and modify methods return false without showing anything.
				Interaction.MsgBox(ex.Message, MsgBoxStyle.OkOnly);
				// A rollback that itself fails with SqlException is swallowed, and both of its
				// branches return false, like the path after a successful rollback.
				try
				{
					myTrans.Rollback("InsertarTipoEgreso");
				}
				 catch (SqlException)
				{
					if (myTrans.Connection != null)
						return false;
				}
				return false;
			}
			 finally
			{
				// Runs after the return value is set, on both success and failure.
				ser.Cerrar(ref cnn);
			}
		}
		
		
		
		
		public bool Eliminar(long CODTIPOEGRESO, long codUsuario, long codEmpresa)
		{
			SqlCommand cmd = new SqlCommand();
			cnn = ser.Abrir();
			myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarTipoEgreso");
			cmd.Connection = cnn;
			cmd.Transaction = myTrans;
			 try
			{
				// Number and description are read before the DELETE so the audit can still record
				// them once the row is gone.
				string desconcepto = sentFuncion.Descripcion_Tabla("DESTIPOEGRESO", "TIPOEGRESO", "CODTIPOEGRESO", Conversions.ToString(CODTIPOEGRESO), codEmpresa);
				string codconcepto = sentFuncion.Descripcion_Tabla("NUMTIPOEGRESO", "TIPOEGRESO", "CODTIPOEGRESO", Conversions.ToString(CODTIPOEGRESO), codEmpresa);
				sql = "";
				// The row is matched by CODTIPOEGRESO alone; codEmpresa only feeds the lookups and
				// the audit.
				sql = " DELETE FROM TIPOEGRESO \r\n WHERE CODTIPOEGRESO = " + Conversions.ToString(CODTIPOEGRESO) + " ";
				cmd.CommandText = sql;
				cmd.ExecuteNonQuery();
				auditoria.InsertarTabla("Caja-Conceptos", codconcepto, desconcepto, 0, 0, 1, codUsuario, codEmpresa, cmd);
				myTrans.Commit();
				return true;
			}
			 catch (Exception)
			{
				try
				{
					myTrans.Rollback("EliminarTipoEgreso");
				}
				 catch (SqlException)
				{
					if (myTrans.Connection != null)
						return false;
				}
				return false;
			}
			 finally
			{
				ser.Cerrar(ref cnn);
			}
		}
		
		
		/// <summary>
		/// Takes company before user, the reverse of Insertar's parameter order.
		/// </summary>
		public bool	Modificar(string NumTipoEgreso, string DesTipoEgreso, string codPlanCuenta, string prioridad, long CodigoEmpresa, long CodigoUsuario)
		{
			SqlCommand cmd = new SqlCommand();
			cnn = ser.Abrir();
			myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "ModificarTipoEgreso");
			cmd.Connection = cnn;
			cmd.Transaction = myTrans;
			 try
			{
				if (Conversion.Val(codPlanCuenta) == 0)
					codPlanCuenta = "NULL";
				if (Conversions.ToDouble(prioridad) == 1)
					if (sentFuncion.ExistePrioridad("TIPOEGRESO", "CODTIPOEGRESO", Convert.ToInt32(CodigoEmpresa), "codempresa", "prioridad"))
						sentFuncion.EstablerPrioridad("TIPOEGRESO", Convert.ToInt32(CodigoUsuario), Conversions.ToString(CodigoEmpresa), "CODUSUARIO", "FECGRA", "codempresa", "prioridad", 0);
				sql = "";
				// Rows are matched by NUMTIPOEGRESO within the company. The number of rows changed
				// is not checked, so a number with no match still commits and returns true.
				sql = " UPDATE TIPOEGRESO \r\n SET DESTIPOEGRESO = @DesTipoEgreso, CODPLANCUENTA = @CodPlanCuenta, \r\n PRIORIDAD = @Prioridad, FECGRA = GETDATE () \r\n WHERE NUMTIPOEGRESO = @NumTipoEgreso AND CODEMPRESA = @CodEmpresa ";
				cmd.CommandText = sql;
				cmd.Parameters.AddWithValue("@DesTipoEgreso", DesTipoEgreso ?? "");
				cmd.Parameters.AddWithValue("@CodPlanCuenta", codPlanCuenta == "NULL" ? (object)DBNull.Value : codPlanCuenta);
				cmd.Parameters.AddWithValue("@Prioridad", prioridad ?? "");
				cmd.Parameters.AddWithValue("@NumTipoEgreso", NumTipoEgreso ?? "");
				cmd.Parameters.AddWithValue("@CodEmpresa", CodigoEmpresa);
				cmd.ExecuteNonQuery();
				cmd.Parameters.Clear();
				auditoria.InsertarTabla("Caja-Conceptos", NumTipoEgreso, DesTipoEgreso, 0, 1, 0, CodigoUsuario, CodigoEmpresa, cmd);
				myTrans.Commit();
				return true;
			}
			 catch (Exception)
			{
				try
				{
					myTrans.Rollback("ModificarTipoEgreso");
				}
				 catch (SqlException)
				{
					if (myTrans.Connection != null)
						return false;
				}
				return false;
			}
			 finally
			{
				ser.Cerrar(ref cnn);
			}
		}
		
		
		public DataSet DsRecorrerCodigo(long Codigo_De_Empresa)
		{
			cnn = ser.Abrir();
			sql = "";
			// Returns one table of keys in ascending order. The connection is closed in finally
			// whether or not Fill throws, and any exception reaches the caller.
			sql = " SELECT \r\n CODTIPOEGRESO \r\n FROM TIPOEGRESO \r\n WHERE CODEMPRESA = " + Conversions.ToString(Codigo_De_Empresa) + " \r\n ORDER BY CODTIPOEGRESO ";
			da = new SqlDataAdapter(sql, cnn);
			ds = new DataSet();
			 try
			{
				da.Fill(ds);
			}
			 finally
			{
				ser.Cerrar(ref cnn);
			}
			return ds;
		}
		public DataSet DsRecorrerDescripcion(long CodigoTipoEgreso, long CODEMPRESA)
		{
			cnn = ser.Abrir();
			sql = "";
			// Plan-account number and description come from correlated subqueries on PLANCUENTAS
			// within the company, cast to VARCHAR(40) and turned into '' when no account matches.
			// A missing CODPLANCUENTA reads as 0, and an unknown key gives an empty table.
			sql = " SELECT \r\n RTRIM(T.NUMTIPOEGRESO) AS NUMTIPOEGRESO, RTRIM(T.DESTIPOEGRESO) AS DESTIPOEGRESO, \r\n ISNULL(T.CODPLANCUENTA, 0) AS CODPLANCUENTA, \r\n ISNULL(RTRIM(CAST((SELECT PLA.NUMPLANCUENTA FROM PLANCUENTAS PLA WHERE PLA.CODEMPRESA = " + Conversions.ToString(CODEMPRESA) + " AND T.CODPLANCUENTA = PLA.CODPLANCUENTA) AS VARCHAR(40))),\'\')  AS NUMPLANCUENTA, \r\n ISNULL(RTRIM(CAST((SELECT PLA.DESPLANCUENTA FROM PLANCUENTAS PLA WHERE PLA.CODEMPRESA = " + Conversions.ToString(CODEMPRESA) + " AND T.CODPLANCUENTA = PLA.CODPLANCUENTA) AS VARCHAR(40))),\'\')  AS DESPLANCUENTA, \r\n RTRIM(T.PRIORIDAD) AS PRIORIDAD \r\n FROM TIPOEGRESO T \r\n WHERE  T.CODTIPOEGRESO = " + Conversions.ToString(CodigoTipoEgreso) + " ";
			da = new SqlDataAdapter(sql, cnn);
			ds = new DataSet();
			 try
			{
				da.Fill(ds);
			}
			 finally
			{
				ser.Cerrar(ref cnn);
			}
			return ds;
		}
		
		
		public DataSet DsRecorrerCodigoPuntoCobranza(long Codigo_De_Empresa)
		{
			cnn = ser.Abrir();
			sql = "";
			// Same shape as DsRecorrerCodigo, for PUNTOCOBRANZA keys.
			sql = " SELECT \r\n CODPUNTOCOBRANZA \r\n FROM PUNTOCOBRANZA \r\n WHERE CODEMPRESA = " + Conversions.ToString(Codigo_De_Empresa) + " \r\n ORDER BY CODPUNTOCOBRANZA ";
			da = new SqlDataAdapter(sql, cnn);
			ds = new DataSet();
			 try
			{
				da.Fill(ds);
			}
			 finally
			{
				ser.Cerrar(ref cnn);
			}
			return ds;
		}
		
		
		public DataSet	DsRecorrerDescripcionPuntoCobranza(long codPuntoCobranza, long codEmpresa)
		{
			cnn = ser.Abrir();
			sql = "";
			// Null DIRECCION and TELEFONO are returned as '', and an unknown key gives an empty
			// table.
			sql = " SELECT \r\n PC.CODPUNTOCOBRANZA AS CODPUNTOCOBRANZA, \r\n RTRIM(PC.NUMPUNTOCOBRANZA) AS NUMPUNTOCOBRANZA, \r\n RTRIM(PC.DESPUNTOCOBRANZA) AS DESPUNTOCOBRANZA, \r\n RTRIM(ISNULL(PC.DIRECCION,\'\')) AS DIRECCION, \r\n RTRIM(ISNULL(PC.TELEFONO,\'\')) AS TELEFONO \r\n FROM PUNTOCOBRANZA PC \r\n WHERE PC.CODPUNTOCOBRANZA = " + Conversions.ToString(codPuntoCobranza) + " ";
			da = new SqlDataAdapter(sql, cnn);
			ds = new DataSet();
			 try
			{
				da.Fill(ds);
			}
			 finally
			{
				ser.Cerrar(ref cnn);
			}
			return ds;
		}
		
		
		public bool InsertarPuntoCobranza(string numPuntoCobranza, string desPuntoCobranza, string direccion, string telefono, long codigoUsuario, long codigoEmpresa)
		{
			cnn = ser.Abrir();
			SqlCommand cmd = cnn.CreateCommand();
			myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarPuntoCobranza");
			cmd.Connection = cnn;
			cmd.Transaction = myTrans;
			 try
			{
				// Same key rule as Insertar, applied to CODPUNTOCOBRANZA.
				codPuntoCobranza = sentFuncion.Maximo("CODPUNTOCOBRANZA", "PUNTOCOBRANZA") + 1;
				if (codPuntoCobranza == 0)
					codPuntoCobranza = 1;
				// CompareString with false compares exactly, so only the text "0" is replaced by
				// an empty string; "00" or " 0" are stored as given.
				if (Operators.CompareString(direccion, "0", false) == 0)
					direccion = "";
				if (Operators.CompareString(telefono, "0", false) == 0)
					telefono = "";
				sql = "";
				sql = " INSERT INTO PUNTOCOBRANZA (CODPUNTOCOBRANZA, NUMPUNTOCOBRANZA, DESPUNTOCOBRANZA, \r\n                            DIRECCION, TELEFONO, \r\n                            CODUSUARIO, CODEMPRESA, FECGRA) \r\n VALUES (" + Conversions.ToString(codPuntoCobranza) + ", @NumPuntoCobranza, @DesPuntoCobranza, \r\n         @Direccion, @Telefono, \r\n         " + Conversions.ToString(codigoUsuario) + ", " + Conversions.ToString(codigoEmpresa) + ", GETDATE())";
				cmd.CommandText = sql;
				cmd.Parameters.AddWithValue("@NumPuntoCobranza", numPuntoCobranza ?? "");
				cmd.Parameters.AddWithValue("@DesPuntoCobranza", desPuntoCobranza ?? "");
				cmd.Parameters.AddWithValue("@Direccion", direccion ?? "");
				cmd.Parameters.AddWithValue("@Telefono", telefono ?? "");
				cmd.ExecuteNonQuery();
				cmd.Parameters.Clear();
				auditoria.InsertarTabla("PuntoCobranza", numPuntoCobranza, desPuntoCobranza, 1, 0, 0, codigoUsuario, codigoEmpresa, cmd);
				myTrans.Commit();
				return true;
			}
			 catch (Exception ex)
			{
				Interaction.MsgBox(ex.Message, MsgBoxStyle.OkOnly);
				try
				{
					myTrans.Rollback("InsertarPuntoCobranza");
				}
				 catch (SqlException)
				{
					if (myTrans.Connection != null)
						return false;
				}
				return false;
			}
			 finally
			{
				ser.Cerrar(ref cnn);
			}
		}
		
		
		public bool	ModificarPuntoCobranza(string numPuntoCobranza, string desPuntoCobranza, string direccion, string telefono, long codigoUsuario, long codigoEmpresa)
		{
			SqlCommand cmd = new SqlCommand();
			cnn = ser.Abrir();
			myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "ModificarPuntoCobranza");
			cmd.Connection = cnn;
			cmd.Transaction = myTrans;
			if (Operators.CompareString(direccion, "0", false) == 0)
				direccion = "";
			if (Operators.CompareString(telefono, "0", false) == 0)
				telefono = "";
			 try
			{
				sql = "";
				// CODEMPRESA is set to the same value the WHERE clause matches, and CODUSUARIO
				// records the modifying user. User and company are concatenated, while the texts
				// are parameters.
				sql = " UPDATE PUNTOCOBRANZA \r\n SET DESPUNTOCOBRANZA = @DesPuntoCobranza, \r\n DIRECCION = @Direccion, TELEFONO = @Telefono, \r\n CODUSUARIO = " + Conversions.ToString(codigoUsuario) + ", CODEMPRESA = " + Conversions.ToString(codigoEmpresa) + ", FECGRA = GETDATE () \r\n WHERE NUMPUNTOCOBRANZA = @NumPuntoCobranza AND CODEMPRESA = @CodEmpresa ";
				cmd.CommandText = sql;
				cmd.Parameters.AddWithValue("@DesPuntoCobranza", desPuntoCobranza ?? "");
				cmd.Parameters.AddWithValue("@Direccion", direccion ?? "");
				cmd.Parameters.AddWithValue("@Telefono", telefono ?? "");
				cmd.Parameters.AddWithValue("@NumPuntoCobranza", numPuntoCobranza ?? "");
				cmd.Parameters.AddWithValue("@CodEmpresa", codigoEmpresa);
				cmd.ExecuteNonQuery();
				cmd.Parameters.Clear();
				auditoria.InsertarTabla("PuntoCobranza", numPuntoCobranza, desPuntoCobranza, 0, 1, 0, codigoUsuario, codigoEmpresa, cmd);
				myTrans.Commit();
				return true;
			}
			 catch (Exception)
			{
				try
				{
					myTrans.Rollback("ModificarPuntoCobranza");
				}
				 catch (SqlException)
				{
					if (myTrans.Connection != null)
						return false;
				}
				return false;
			}
			 finally
			{
				ser.Cerrar(ref cnn);
			}
		}
		
		
		
		public bool EliminarPuntoCobranza(long codPuntoCobranza, long codUsuario, long codEmpresa)
		{
			SqlCommand cmd = new SqlCommand();
			cnn = ser.Abrir();
			myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarPuntoCobranza");
			cmd.Connection = cnn;
			cmd.Transaction = myTrans;
			 try
			{
				string numpuntocobranza = sentFuncion.Descripcion_Tabla("NUMPUNTOCOBRANZA", "PUNTOCOBRANZA", "CODPUNTOCOBRANZA", Conversions.ToString(codPuntoCobranza), codEmpresa);
				string despuntocobranza = sentFuncion.Descripcion_Tabla("DESPUNTOCOBRANZA", "PUNTOCOBRANZA", "CODPUNTOCOBRANZA", Conversions.ToString(codPuntoCobranza), codEmpresa);
				sql = "";
				// Deleted by CODPUNTOCOBRANZA alone, as in Eliminar.
				sql = " DELETE FROM PUNTOCOBRANZA \r\n WHERE CODPUNTOCOBRANZA = " + Conversions.ToString(codPuntoCobranza) + " ";
				cmd.CommandText = sql;
				cmd.ExecuteNonQuery();
				auditoria.InsertarTabla("PuntoCobranza", numpuntocobranza, despuntocobranza, 0, 0, 1, codUsuario, codEmpresa, cmd);
				myTrans.Commit();
				return true;
			}
			 catch (Exception)
			{
				try
				{
					myTrans.Rollback("EliminarPuntoCobranza");
				}
				 catch (SqlException)
				{
					if (myTrans.Connection != null)
						return false;
				}
				return false;
			}
			 finally
			{
				ser.Cerrar(ref cnn);
			}
		}
	}
}
