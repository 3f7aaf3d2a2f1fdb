/*
 * Reads and updates master tables (companies, branches, chart of accounts, currencies and their
 * rates, systems and modules) in SQL Server for one company at a time. Each method opens a
 * connection through an ABD instance and builds its statement into the shared field sql. It runs
 * the statement through the shared fields cmd, dr, da and ds, so calls on one instance must not
 * overlap. A returned DataSet or reader is the object those fields hold at that moment. Column and
 * table names are joined into the statement text, while values go in either as parameters or as
 * literal text. Sucursal, Predeterminado, DsRecorrerTabla, Moneda_Predeterminada and
 * Moneda_Cotizacion use ser without creating it, so an earlier call must have set it.
 */
using System;
using System.Data.SqlClient;
using System.Data;
using BD;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace Funcion
{
	public partial class Funcion
	{
		/// <summary>
		/// Returns an open reader over the company's accounts, with columns CodCuenta, NumCuenta,
		/// DesCuenta and SubCuenta. An orden of 1 sorts by description, 2 by account number and 3
		/// by subaccount. The caller must close the reader, because closing it is what closes the
		/// connection.
		/// </summary>
		public SqlDataReader BuscarCuenta(string codigo_empresa, int orden, string nombre_campo_CodCuenta = "CODPLANCUENTA", string nombre_campo_NumCuenta = "NUMPLANCUENTA", string nombre_campo_DesCuenta = "DESPLANCUENTA", string nombre_campo_SubCuenta = "SUBCUENTA", string nombre_tabla = "PLANCUENTAS", string nombre_campo_empresa = "CODEMPRESA")
		{
			ser = new ABD();
			cnn = ser.Abrir();
			sql = "";
			// Any other orden leaves sql empty, so ExecuteReader throws on the blank command text,
			// and the catch below closes the connection and rethrows.
			switch (orden) {
				case 1:
					sql = "SELECT " + nombre_campo_CodCuenta + " as CodCuenta, " + nombre_campo_NumCuenta + " AS NumCuenta," + nombre_campo_DesCuenta + " as DesCuenta, " + nombre_campo_SubCuenta + " AS SubCuenta  FROM " + nombre_tabla + " WHERE " + nombre_campo_empresa + "= @empresa ORDER BY " + nombre_campo_DesCuenta + "";
					break;
				case 2:
					sql = "SELECT " + nombre_campo_CodCuenta + " as CodCuenta, " + nombre_campo_NumCuenta + " AS NumCuenta," + nombre_campo_DesCuenta + " as DesCuenta, " + nombre_campo_SubCuenta + " AS SubCuenta  FROM " + nombre_tabla + " WHERE " + nombre_campo_empresa + "= @empresa ORDER BY " + nombre_campo_NumCuenta + "";
					break;
				case 3:
					sql = "SELECT " + nombre_campo_CodCuenta + " as CodCuenta, " + nombre_campo_NumCuenta + " AS NumCuenta," + nombre_campo_DesCuenta + " as DesCuenta, " + nombre_campo_SubCuenta + " AS SubCuenta  FROM " + nombre_tabla + " WHERE " + nombre_campo_empresa + "= @empresa ORDER BY " + nombre_campo_SubCuenta + "";
					break;
			}
			try {
				cmd = new SqlCommand(sql, cnn);
				// A null company code is sent as an empty string, not as DBNull.
				cmd.Parameters.AddWithValue("@empresa", codigo_empresa ?? "");
				// CloseConnection ties the connection's lifetime to the reader, so on success this
				// method leaves the connection open for the caller.
				dr = cmd.ExecuteReader(CommandBehavior.CloseConnection);
				return dr;
			} catch {
				// No reader has been handed out at this point, so nothing else would close this
				// connection.
				ser.Cerrar(ref cnn);
				throw;
			} finally {
			}
		}
		/// <summary>
		/// Returns the companies as CODIGO and a trimmed NOMBRE, sorted by NOMFANTASIA. A failure
		/// shows a message box instead of throwing. The method then returns whatever ds held
		/// before, which may be an earlier result or null.
		/// </summary>
		public DataSet Empresa()
		{
			ser = new ABD();
			// If Abrir throws, cnn still holds this unopened connection when the finally block
			// passes it to Cerrar.
			cnn = new SqlConnection();
			try {
				cnn = ser.Abrir();
				sql = "";
				sql = "SELECT CODEMPRESA AS CODIGO, RTRIM(NOMFANTASIA) AS NOMBRE FROM EMPRESA ORDER BY NOMFANTASIA";
				da = new SqlDataAdapter(sql, cnn);
				ds = new DataSet();
				da.Fill(ds);
			} catch (Exception ex) {
				Interaction.MsgBox("No se pudo realizar la Conexión." + Constants.vbCrLf + "Verifique el Servidor.", Constants.vbCritical | Constants.vbSystemModal, "Acceso");
			} finally {
				ser.Cerrar(ref cnn);
			}
			return ds;
		}
		/// <summary>
		/// Returns the company's branches, each as a Codigo and a Nombre built from the trimmed
		/// number, a space and the trimmed description. For example, number '01  ' and description
		/// 'Centro ' give '01 Centro'. The company code is written into the statement as a quoted
		/// literal.
		/// </summary>
		public DataSet Sucursal(long empresa)
		{
			cnn = new SqlConnection();
			cnn = ser.Abrir();
			sql = "";
			sql = "select rtrim(numsucursal) + ' ' + rtrim(dessucursal) as Nombre, codsucursal as Codigo from sucursal where codempresa = '" + empresa + "' ORDER BY DESSUCURSAL";
			da = new SqlDataAdapter(sql, cnn);
			ds = new DataSet();
			da.Fill(ds);
			ser.Cerrar(ref cnn);
			return ds;
		}
		/// <summary>
		/// Returns the rows of nombre_tabla whose priority column is 1 for the company. The number
		/// and description columns are trimmed but aliased back to their own names, so they are
		/// read under the same column names. The connection is closed with Close directly rather
		/// than through ser.
		/// </summary>
		public DataSet Predeterminado(string campo_Cod, string campo_Num, string campo_Des, string nombre_tabla, long valor_empresa, string Nombre_Campo_Prioridad = "PRIORIDAD")
		{
			cnn = new SqlConnection();
			cnn = ser.Abrir();
			da = new SqlDataAdapter();
			sql = "";
			sql = "SELECT  " + campo_Cod + " , rtrim(" + campo_Num + ") as " + campo_Num + " , rtrim(" + campo_Des + ") as  " + campo_Des + "  FROM " + nombre_tabla + "  WHERE CODEMPRESA = " + valor_empresa + "  AND " + Nombre_Campo_Prioridad + " = 1";
			da = new SqlDataAdapter(sql, cnn);
			ds = new DataSet();
			da.Fill(ds);
			cnn.Close();
			return ds;
		}
		public bool ExistePrioridad(string nombre_tabla, string nombre_campo, int codigo_empresa, string nombre_campo_empresa = "codempresa", string campo_prioridad = "prioridad")
		{
			ser = new ABD();
			cnn = ser.Abrir();
			sql = "";
			// The CASE yields the text 'True' when at least one row of the company has priority 1
			// and 'False' otherwise, so the count is done in SQL and only compared as a string
			// here.
			sql = "select case when (select count(*) from " + nombre_tabla + " where " + nombre_campo_empresa + " = " + codigo_empresa + " and " + campo_prioridad + " = 1) <= 0";
			sql += "  then 'False' when (select count(*) from " + nombre_tabla + " where " + nombre_campo_empresa + " = " + codigo_empresa + " and " + campo_prioridad + " = 1) > 0  then 'True' end as Existe ";
			
			try {
				cmd = new SqlCommand(sql, cnn);
				dr = cmd.ExecuteReader();
				try {
					dr.Read();
					// Any failure while reading is caught below and reported as false.
					if (string.Compare(Conversions.ToString(dr["Existe"]), "True") == 0) {
						return true;
					} else {
						return false;
					}
				} catch (Exception ex) {
					return false;
				} finally {
					dr.Close();
					ser.Cerrar(ref cnn);
					ser.Cerrar(ref cnn);
				}
			} finally {
			}
		}
		/// <summary>
		/// Sets the priority column to 0 on every row of the company in nombre_tabla, stamping the
		/// user code and the current time on each. Returns true once the UPDATE has run, whatever
		/// the number of affected rows, and false if it throws. The connection is closed in both
		/// cases.
		/// </summary>
		public bool EstablerPrioridad(string nombre_tabla, int codigo_usuario, string codigo_empresa, string nombre_campo_usuario = "CODUSUARIO", string nombre_campo_fecha_de_grabacion = "FECGRA", string nombre_campo_empresa = "codempresa", string nombre_campo_prioridad = "prioridad", int Valor_de_prioridad = 0)
		{
			ser = new ABD();
			cnn = ser.Abrir();
			// The current time is turned into text, parsed back using formato, and turned into
			// text again. That string is then written inside quotes as the recording date.
			strAhora = Conversions.ToString(DateTime.Parse(Conversions.ToString(DateAndTime.Now), formato));
			strFecha = strAhora;
			try {
				sql = "";
				sql = "UPDATE " + nombre_tabla + " SET " + nombre_campo_usuario + " = " + codigo_usuario + ", " + nombre_campo_fecha_de_grabacion + " = '" + strFecha + "', " + nombre_campo_prioridad + " = 0 WHERE " + nombre_campo_empresa + " = @empresa ";
				cmd = new SqlCommand(sql, cnn);
				cmd.Parameters.AddWithValue("@empresa", codigo_empresa ?? "");
				cmd.ExecuteNonQuery();
			} catch (Exception ex) {
				return false;
			} finally {
				cnn.Close();
				ser.Cerrar(ref cnn);
			}
			return true;
		}
		/// <summary>
		/// Returns the trimmed nombre_campo_devuelto values, aliased NUMCODIGO, of the rows whose
		/// campo_buscado equals variable_buscada for the company. The searched value is a
		/// parameter, while the company code is written in as a quoted literal.
		/// </summary>
		public DataSet DsRecorrerTabla(string nombre_campo_devuelto, string nombre_tabla, string campo_buscado, string variable_buscada, long codigo_empresa)
		{
			cnn = new SqlConnection();
			cnn = ser.Abrir();
			da = new SqlDataAdapter();
			sql = "";
			sql = "SELECT rtrim(" + nombre_campo_devuelto + ") AS NUMCODIGO FROM " + nombre_tabla + " where " + campo_buscado + " = @valor and codempresa = '" + codigo_empresa + "' ";
			da = new SqlDataAdapter(sql, cnn);
			da.SelectCommand.Parameters.AddWithValue("@valor", variable_buscada ?? "");
			ds = new DataSet();
			da.Fill(ds);
			ser.Cerrar(ref cnn);
			ser.Cerrar(ref cnn);
			return ds;
		}
		/// <summary>
		/// Reports whether nombre_tabla holds any row for the company. MAX over no rows yields
		/// NULL, so the conversion to long throws and the catch returns false. With at least one
		/// row, for example for company 7, maximo is 7 and the method returns true.
		/// </summary>
		public bool ExisteResgistroParaMiEmpresa(string nombre_tabla, long codigo_empresa, string campo_de_empresa = "CODEMPRESA")
		{
			long empresa_a_comparar = -1;
			ser = new ABD();
			cnn = ser.Abrir();
			sql = "";
			sql = "SELECT MAX(" + campo_de_empresa + ") AS maximo FROM " + nombre_tabla + " where " + campo_de_empresa + " = " + codigo_empresa + " ";
			try {
				cmd = new SqlCommand(sql, cnn);
				dr = cmd.ExecuteReader();
				try {
					dr.Read();
					// Only whether this conversion succeeds affects the result; the value itself
					// is not read again.
					empresa_a_comparar = Conversions.ToLong(dr["maximo"]);
					return true;
				} catch (Exception ex) {
					return false;
				} finally {
					dr.Close();
					ser.Cerrar(ref cnn);
					ser.Cerrar(ref cnn);
				}
			} finally {
			}
		}
		/// <summary>
		/// Returns the largest nombre_campo among rows whose campo_buscado matches
		/// variable_ingresada for the company, with both values sent as parameters. When nothing
		/// matches, MAX is NULL, the conversion throws and the method returns 0. So 0 stands both
		/// for no match and for a failed read.
		/// </summary>
		public long Validar_Tabla(string nombre_campo, string nombre_tabla, string campo_buscado, string variable_ingresada, string codigo_empresa)
		{
			ser = new ABD();
			cnn = ser.Abrir();
			sql = "";
			sql = "SELECT MAX(" + nombre_campo + ") AS maximo FROM " + nombre_tabla + " where " + campo_buscado + " = @valor and codempresa = @empresa ";
			try {
				cmd = new SqlCommand(sql, cnn);
				cmd.Parameters.AddWithValue("@valor", variable_ingresada ?? "");
				cmd.Parameters.AddWithValue("@empresa", codigo_empresa ?? "");
				dr = cmd.ExecuteReader();
				try {
					dr.Read();
					return Conversions.ToLong(dr["maximo"]);
				} catch (Exception ex) {
					return 0;
				} finally {
					dr.Close();
					ser.Cerrar(ref cnn);
					ser.Cerrar(ref cnn);
				}
			} finally {
			}
		}
		/// <summary>
		/// Returns the company's MONEDA rows whose prioridad is 1, with number, description and
		/// symbol trimmed. The DataSet is empty when no row is flagged.
		/// </summary>
		public DataSet Moneda_Predeterminada(long codigo_empresa)
		{
			cnn = new SqlConnection();
			cnn = ser.Abrir();
			sql = "";
			sql = "SELECT  CODMONEDA, CODUSUARIO, CODEMPRESA, rtrim(NUMMONEDA) as NUMMONEDA, rtrim(DESMONEDA) as DESMONEDA, FECGRA, PRIORIDAD, rtrim(SIMBOLO) as SIMBOLO FROM MONEDA WHERE codempresa = " + codigo_empresa + " AND prioridad = 1";
			da = new SqlDataAdapter(sql, cnn);
			ds = new DataSet();
			da.Fill(ds);
			ser.Cerrar(ref cnn);
			ser.Cerrar(ref cnn);
			return ds;
		}
		/// <summary>
		/// Returns, for the company's CONFIGURACION row, Moneda1 and Moneda2 with their trimmed
		/// description, number and symbol, plus the sale and collection factors in force on fecha.
		/// Leaving fecha at its default "no hay" makes the current time the reference date.
		/// </summary>
		public DataSet Moneda_Cotizacion(long codigo_empresa, long codigo_moneda, string fecha = "no hay")
		{
			cnn = new SqlConnection();
			cnn = ser.Abrir();
			// Matching the default marker exactly is what triggers the current-time substitution,
			// formatted the same way as in EstablerPrioridad.
			if (string.Compare(fecha, "no hay") == 0) {
				strAhora = Conversions.ToString(DateTime.Parse(Conversions.ToString(DateAndTime.Now), formato));
				strFecha = strAhora;
				fecha = strFecha;
			}
			sql = "";
			sql = "DECLARE @mone numeric(9), @mone2 numeric(9), @empre numeric(9), @fecha char(30) ";
			// The first rate pair uses codigo_moneda as passed, not C.Moneda1, while the second
			// uses CONFIGURACION.moneda2. @fecha is copied from the @pfecha parameter into a
			// char(30) variable.
			sql = sql + "set @empre = " + codigo_empresa + " set @mone =  " + codigo_moneda + " /*(select codmoneda from moneda WHERE CODEMPRESA = @empre AND PRIORIDAD = 1)*/ set @mone2 = (SELECT moneda2 FROM CONFIGURACION WHERE CODEMPRESA = @empre) set @fecha = @pfecha ";
			sql = sql + "select C.Moneda1, (SELECT rtrim(M.DESMONEDA) FROM MONEDA M WHERE C.Moneda1 = M.CODMONEDA) AS DesMoneda1,  (SELECT rtrim(M.NUMMONEDA) FROM MONEDA M WHERE C.Moneda1 = M.CODMONEDA) AS NumMoneda1, (SELECT rtrim(M.SIMBOLO) FROM MONEDA M WHERE C.Moneda1 = M.CODMONEDA) AS SimMoneda1,";
			sql = sql + " C.Moneda2, (SELECT rtrim(M.DESMONEDA) FROM MONEDA M WHERE C.Moneda2 = M.CODMONEDA) as Desmoneda2, (SELECT rtrim(M.NUMMONEDA) FROM MONEDA M WHERE C.Moneda2 = M.CODMONEDA) AS NumMoneda2, (SELECT rtrim(M.SIMBOLO) FROM MONEDA M WHERE C.Moneda2 = M.CODMONEDA) AS SimMoneda2,";
			// Each rate is read at the latest fechamovimiento not after @fecha for that company
			// and currency, and ISNULL turns a missing rate into 0. For example, with rates on
			// days 1 and 10 and @fecha on day 5, the day-1 factor is used. The scalar subquery
			// needs at most one rate row per company, currency and date, or SQL Server raises an
			// error.
			sql = sql + " ISNULL((select factorventa from cotizacion where fechamovimiento = (select max(fechamovimiento) as Maximo from cotizacion where codempresa = @empre and codmoneda = @mone and fechamovimiento <= @fecha)AND CODEMPRESA = @empre and codmoneda = @mone), 0) as Cotizacion1Venta,";
			sql = sql + " ISNULL((select factorCobro from cotizacion where fechamovimiento = (select max(fechamovimiento) as Maximo from cotizacion where codempresa = @empre and codmoneda = @mone and fechamovimiento <= @fecha)AND CODEMPRESA = @empre and codmoneda = @mone), 0) as Cotizacion1Compra,";
			sql = sql + " ISNULL((select factorventa from cotizacion where fechamovimiento = (select max(fechamovimiento) as Maximo from cotizacion where codempresa = @empre and codmoneda = @mone2 and fechamovimiento <= @fecha)AND CODEMPRESA = @empre and codmoneda = @mone2), 0) as Cotizacion2Venta,";
			sql = sql + " ISNULL((select factorCobro from cotizacion where fechamovimiento = (select max(fechamovimiento) as Maximo from cotizacion where codempresa = @empre and codmoneda = @mone2 and fechamovimiento <= @fecha) AND CODEMPRESA = @empre and codmoneda = @mone2), 0) as Cotizacion2Compra";
			sql = sql + " FROM Configuracion C WHERE C.CODEMPRESA = @empre ";
			da = new SqlDataAdapter(sql, cnn);
			da.SelectCommand.Parameters.AddWithValue("@pfecha", fecha ?? "");
			ds = new DataSet();
			da.Fill(ds);
			ser.Cerrar(ref cnn);
			ser.Cerrar(ref cnn);
			return ds;
		}
		/// <summary>
		/// Returns the trimmed description of the first row whose campo_buscado matches
		/// variable_ingresada for the company. The text "0" is returned when no row matches or
		/// reading fails. An error while running the command is shown in a message box, and then
		/// "0" is returned as well.
		/// </summary>
		public string Descripcion_Tabla(string nombre_campo, string nombre_tabla, string campo_buscado, string variable_ingresada, long codigo_empresa)
		{
			ser = new ABD();
			cnn = ser.Abrir();
			sql = "";
			sql = "SELECT RTRIM(" + nombre_campo + ") AS DESCRIPCION FROM " + nombre_tabla + " WHERE " + campo_buscado + " = @valor AND CODEMPRESA = " + codigo_empresa + " ";
			try {
				cmd = new SqlCommand(sql, cnn);
				cmd.Parameters.AddWithValue("@valor", variable_ingresada ?? "");
				dr = cmd.ExecuteReader();
				try {
					// The loop body returns on the first row, so at most one row is read.
					while (dr.Read()) {
						return Conversions.ToString(dr["DESCRIPCION"]);
					}
				} catch (Exception ex) {
					return Conversions.ToString(0);
				} finally {
					dr.Close();
					ser.Cerrar(ref cnn);
					ser.Cerrar(ref cnn);
				}
			} catch (Exception ex) {
				Interaction.MsgBox(ex.ToString());
			} finally {
			}
			return Conversions.ToString(0);
		}
		/// <summary>
		/// Returns an open reader with Codigo, a trimmed NumCodigo and Descripcion from
		/// nombre_tabla. The company code is appended directly after sentencia_where, so the
		/// fragment must end where that code can follow; for example "codempresa =" with 7 gives
		/// "where codempresa = 7". Orden 0 sorts by number and 1 by description. The caller closes
		/// the reader, which closes the connection.
		/// </summary>
		public SqlDataReader Buscar_Tabla(string nombre_campo_codigo, string nombre_campo_numcodigo, string nombre_campo_descripcion, string nombre_tabla, string sentencia_where, long codigo_empresa, int Orden = 0)
		{
			ser = new ABD();
			cnn = ser.Abrir();
			sql = "";
			switch (Orden) {
				case 0:
					sql = "SELECT " + nombre_campo_codigo + " as Codigo, rtrim(" + nombre_campo_numcodigo + ") as NumCodigo, " + nombre_campo_descripcion + " AS Descripcion FROM " + nombre_tabla + " where " + sentencia_where + " " + codigo_empresa + " ORDER BY " + nombre_campo_numcodigo + " ";
					break;
				case 1:
					sql = "SELECT " + nombre_campo_codigo + " as Codigo, rtrim(" + nombre_campo_numcodigo + ") as NumCodigo, " + nombre_campo_descripcion + " AS Descripcion FROM " + nombre_tabla + " where " + sentencia_where + " " + codigo_empresa + " ORDER BY " + nombre_campo_descripcion + " ";
					break;
			}
			try {
				cmd = new SqlCommand(sql, cnn);
				dr = cmd.ExecuteReader(CommandBehavior.CloseConnection);
				return dr;
			} finally {
			}
		}
		public bool SistemasExiste(string Nombre_Del_Sistema_A_Buscar, long Codigo_De_Empresa)
		{
			//Este metodo Busca si el nombre de un Sistema ya existe
			ser = new ABD();
			// Returns true when a SISTEMAS row of the company has a description matching the name
			// through LIKE, so wildcards such as % in the name take effect. When no row matches,
			// reading Codigo throws, and that is reported as false.
			cnn = ser.Abrir();
			sql = "SELECT CODSISTEMAS AS CODIGO FROM SISTEMAS WHERE Dessistemas Like(@nombre) AND CODEMPRESA = " + Codigo_De_Empresa + " ";
			try {
				cmd = new SqlCommand(sql, cnn);
				cmd.Parameters.AddWithValue("@nombre", Nombre_Del_Sistema_A_Buscar ?? "");
				dr = cmd.ExecuteReader();
				try {
					dr.Read();
					if (Conversions.ToLong(dr["Codigo"]) > 0) {
						//Existe el sistema
						return true;
					} else {
						//No Existe el Sistema
						return false;
					}
				} catch (Exception ex) {
					return false;
				} finally {
					dr.Close();
					ser.Cerrar(ref cnn);
				}
			} finally {
			}
		}
		/// <summary>
		/// Inserts one SISTEMAS row inside a transaction named "Sistemas" and returns true after
		/// the commit. The new code comes from MaximoMas1 on the same open connection before the
		/// transaction starts, and a result of 0 is replaced by 1.
		/// </summary>
		public bool InsertarSistemas(long Codigo_De_Usuario, long Codigo_De_Empresa, string Num_Sistemas, string Descripcion_De_Sistemas)
		{
			//Este método inserta los sistemas dentro de la tabla sistema
			ser = new ABD();
			cnn = new SqlConnection();
			cnn = ser.Abrir();
			
			long Codigo_Sistemas = MaximoMas1("CODSISTEMAS", "SISTEMAS", cnn);
			if (Codigo_Sistemas == 0)
				Codigo_Sistemas = 1;
			
			// This local cmd hides the shared field for the rest of the method.
			SqlCommand cmd = new SqlCommand();
			cmd.Connection = cnn;
			
			SqlTransaction Transaccion = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "Sistemas");
			cmd.Transaction = Transaccion;
			try {
				sql = "";
				sql = "INSERT INTO SISTEMAS(CODSISTEMAS, CODUSUARIO, CODEMPRESA, NUMSISTEMAS, DESSISTEMAS, FECGRA)  VALUES (" + Codigo_Sistemas + ", " + Codigo_De_Usuario + ", " + Codigo_De_Empresa + ", @num,  @des, GETDATE())";
				cmd.CommandText = sql;
				cmd.Parameters.AddWithValue("@num", Num_Sistemas ?? "");
				cmd.Parameters.AddWithValue("@des", Descripcion_De_Sistemas ?? "");
				//Devuelve el numero de filas afectadas
				cmd.ExecuteNonQuery();
				//Guardar cambios            
				Transaccion.Commit();
				return true;
			} catch (Exception ex) {
				// If the rollback itself fails with a SqlException while the transaction still
				// reports a connection, the method returns false with no message. Otherwise the
				// rollback error, if any, and then the original error are shown before returning
				// false.
				SqlException exc;
				//Revertir cambios en la BD
				try {
					Transaccion.Rollback("Sistemas");
				} catch (SqlException exce) {
					exc = exce;
					if ((Transaccion.Connection != null)) {
						return false;
					}
					Interaction.MsgBox(exc.ToString(), MsgBoxStyle.OkOnly, null);
				}
				Interaction.MsgBox(ex.ToString(), MsgBoxStyle.OkOnly, null);
				return false;
			} finally {
				ser.Cerrar(ref cnn);
				ser.Cerrar(ref cnn);
			}
		}
		/// <summary>
		/// Returns true when MODULOS has a row with the given module, system and company codes.
		/// When no row matches, the read throws, and that is reported as false.
		/// </summary>
		public bool ModulosExiste(long Codigo_De_Modulo, long Codigo_De_Sistemas, long Codigo_De_Empresa)
		{
			//Este metodo Busca si los datos de los modulos que serán incluidos ya exiten
			ser = new ABD();
			cnn = ser.Abrir();
			sql = "SELECT CODMODULO AS CODIGO FROM MODULOS WHERE CODMODULO = " + Codigo_De_Modulo + " AND CODSISTEMAS = " + Codigo_De_Sistemas + " AND CODEMPRESA = " + Codigo_De_Empresa + "";
			try {
				cmd = new SqlCommand(sql, cnn);
				dr = cmd.ExecuteReader();
				try {
					dr.Read();
					if (Conversions.ToLong(dr["Codigo"]) > 0) {
						//Existe el sistema
						return true;
					} else {
						//No Existe el Sistema
						return false;
					}
				} catch (Exception ex) {
					return false;
				} finally {
					dr.Close();
					ser.Cerrar(ref cnn);
					ser.Cerrar(ref cnn);
				}
			} finally {
			}
		}
	} // end of class Funcion
} // end of namespace Funcion
