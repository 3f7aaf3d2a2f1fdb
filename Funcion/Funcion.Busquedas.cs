/*
 * Lookup, validation and stock helpers for the Funcion class that build SQL Server queries as text
 * and run them on connections from BD.ABD.Abrir. They share the instance fields ser, cnn, sql,
 * cmd, dr and da, so each call replaces whatever connection and reader the previous call left
 * there. The methods that return a SqlDataReader open it with CommandBehavior.CloseConnection, so
 * the caller owns that reader, and closing it releases the connection. The other methods read or
 * fill their result and then close the connection themselves through ser.Cerrar.
 */
using System;
using System.Data;
using Microsoft.VisualBasic.CompilerServices;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using System.Data.SqlClient;

namespace Funcion
{
	public partial class Funcion
	{
		/// <summary>
		/// Orden picks the query. With 1 it lists the company's providers that have at least one
		/// purchase in COMPRAS, one row each, ordered by surname and name. With 2 it runs a generic
		/// code lookup whose column, table and company-column names all come from the optional
		/// parameters, ordered by the number column. With 3 it lists each distinct purchase date of
		/// the company. Any other Orden leaves sql empty, and ExecuteReader then throws.
		/// </summary>
		public SqlDataReader BuscarComprobanteCompra(long Codigo_De_Empresa, int Orden, string Nombre_Campo_Codigo = "", string Nombre_Campo_NumCodigo = "", string Nombre_Campo_Descripcion = "", string Nombre_Campo_Order = "", string Nombre_Tabla = "", string Nombre_Campo_Empresa = "")
		{
			ser = new BD.ABD();
			SqlConnection conexion = new SqlConnection();
			conexion = ser.Abrir();
			sql = "";
			switch (Orden)
			{
				case 1:
					sql = "SELECT CODPROVEEDOR AS Codigo, " + "RTRIM(APELLIDO)+', '+ RTRIM(NOMBRE) AS Descripcion " + "FROM PROVEEDOR " + "WHERE EXISTS(" + "SELECT * FROM COMPRAS WHERE COMPRAS.CODPROVEEDOR = " + "PROVEEDOR.CODPROVEEDOR" + " AND COMPRAS.CODEMPRESA = " + StringType.FromLong(Codigo_De_Empresa) + ") AND " + "CODEMPRESA = " + StringType.FromLong(Codigo_De_Empresa) + "  GROUP BY CODPROVEEDOR, " + "APELLIDO, NOMBRE " + "ORDER BY APELLIDO, NOMBRE";
					break;
				case 2:
					sql = "SELECT " + Nombre_Campo_Codigo + " AS Codigo, " + Nombre_Campo_NumCodigo + " AS NumCodigo," + Nombre_Campo_Descripcion + " as Descripcion, " + Nombre_Campo_Order + " AS Orden " + " FROM " + Nombre_Tabla + " WHERE " + Nombre_Campo_Empresa + "= " + StringType.FromLong(Codigo_De_Empresa) + " ORDER BY " + Nombre_Campo_NumCodigo + "";
					break;
				case 3:
					sql = "SELECT FECHACOMPRA AS FECCOMPROBANTE FROM COMPRAS WHERE CODEMPRESA = " + StringType.FromLong(Codigo_De_Empresa) + " GROUP BY FECHACOMPRA " + "ORDER BY FECHACOMPRA";
					break;
			}
			try
			{
				cmd = new SqlCommand(sql, conexion);
				// The reader is handed back still open; because of CloseConnection, the caller's
				// Close on it is what closes the connection.
				dr = cmd.ExecuteReader(CommandBehavior.CloseConnection);
				return dr;
			}
			finally
			{
			}
		}

		/// <summary>
		/// Returns "0" when the range is acceptable, including when either box is blank. Otherwise
		/// it clears and focuses the upper box and returns the warning text. Both values are
		/// compared as numbers when both are numeric, and otherwise as strings with a binary
		/// comparison: "9" against "10" passes numerically, while "B" against "A" fails.
		/// </summary>
		public string validacion_rango_informe(ref Control textbox_rango_desde, ref Control textbox_rango_hasta)
		{
			string mensaje;
			Funcion fncn = new Funcion();
			mensaje = "0";
			if (!(textbox_rango_desde.Text.Trim().Length == 0) & !(textbox_rango_hasta.Text.Trim().Length == 0))
			{
				if (Information.IsNumeric(textbox_rango_desde.Text) & Information.IsNumeric(textbox_rango_hasta.Text))
				{
					if (Conversion.Val(textbox_rango_desde.Text) > Conversion.Val(textbox_rango_hasta.Text))
					{
						mensaje = "El Hasta no puede ser menor al desde. Favor Verifique....";
						textbox_rango_hasta.Text = "";
						textbox_rango_hasta.Focus();
					}
				}
				else
				{
					if (StringType.StrCmp(textbox_rango_desde.Text, textbox_rango_hasta.Text, false) > 0)
					{
						mensaje = "El Hasta no puede ser menor al desde. Favor Verifique....";
						textbox_rango_hasta.Text = "";
						textbox_rango_hasta.Focus();
					}
				}
			}
			return mensaje;
		}

		/// <summary>
		/// Multiplies ultimo_costo_articulo by FACTORVENTA from the COTIZACION row with the latest
		/// FECHAMOVIMIENTO for the article's currency. The cost is spliced into the SQL text, so it
		/// must be text that SQL reads as a number; a cost of "100" and a factor of 7000 give
		/// 700000. Any failure while reading or converting shows its message in a box and leaves
		/// the result at 0.
		/// </summary>
		public decimal calcular_precio_moneda_principal(string ultimo_costo_articulo, long codigo_de_moneda_del_articulo, string codigo_empresa)
		{
			decimal resultado = 0;
			Funcion fncn = new Funcion();
			ser = new BD.ABD();
			cnn = ser.Abrir();
			sql = " SELECT " + ultimo_costo_articulo + "* " + " (SELECT ISNULL(FACTORVENTA,0) FROM COTIZACION WHERE " + "CODMONEDA = " + StringType.FromLong(codigo_de_moneda_del_articulo) + " " + " AND FECHAMOVIMIENTO = (SELECT MAX(FECHAMOVIMIENTO) FROM COTIZACION WHERE CODMONEDA = " + StringType.FromLong(codigo_de_moneda_del_articulo) + ")) AS PRECIO ";
			try
			{
				cmd = new SqlCommand(sql, cnn);
				dr = cmd.ExecuteReader();
				try
				{
					dr.Read();
					string precio = Conversions.ToString(dr["Precio"]);
					resultado = Conversions.ToDecimal(dr["Precio"]);
				}
				catch (Exception ex)
				{
					Interaction.MsgBox(ex.Message);
				}
				finally
				{
					dr.Close();
					ser.Cerrar(ref cnn);
				}
			}
			catch (Exception ex)
			{
				Interaction.MsgBox(ex.Message);
			}
			finally
			{
			}
			return resultado;
		}

		/// <summary>
		/// Returns the total stock of the product whose barcode is DesCodBarraProducto, summed over
		/// every branch whose NUMSUCURSAL lies between the two branch numbers. Each
		/// PRODUCTOSUCURSAL row contributes its STOCKINICIAL, plus purchases, minus sales in ESTADO
		/// 0 or 9, plus adjustments with TIPOAJUSTE 1, minus those with TIPOAJUSTE 0, plus returns.
		/// Only documents dated from that branch's ULTIMOINVENTARIO day up to HastaFecha are
		/// counted.
		/// </summary>
		public decimal StockActual(long EmpCodigo, string DesNumSucursal, string HasNumSucursal, string HastaFecha, string DesCodBarraProducto)
		{
			decimal valor = 0;
			ser = new BD.ABD();
			SqlConnection conexion = new SqlConnection();
			conexion = ser.Abrir();
			sql = "";
			// Both barcode bounds are set from the same @PPRODUCTO, so the BETWEEN is an exact
			// match on one product. Dates go through CONVERT with style 103 and are cast back,
			// which drops the time of day before comparing. The ISNULL around each sum turns a
			// branch with no documents of that kind into 0.
			sql = "DECLARE @HASTA DATETIME, @DESPRODUCTO VARCHAR(25), @HASPRODUCTO VARCHAR(25), @DESSUCURSAL VARCHAR(5), @HASSUCURSAL VARCHAR(5), @empre numeric(9) " + "SET @EMPRE  = " + StringType.FromLong(EmpCodigo) + " SET @HASTA  = @PHASTA " + "SET @DESPRODUCTO = @PPRODUCTO SET @HASPRODUCTO = @PPRODUCTO SET @DESSUCURSAL = @PDESSUCURSAL SET @HASSUCURSAL = @PHASSUCURSAL SELECT PS.CODSUCURSAL, PS.CODPRODUCTO, PS.STOCKINICIAL, PS.ULTIMOINVENTARIO, PS.CANTIDAD, RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, RTRIM(P.CODIGOBARRA) AS CODIGOBARRA, RTRIM(P.DESPRODUCTO) AS DESPRODUCTO, isnull((select sum(CD.CANTIDADCOMPRA) from COMPRASDETALLE cd, COMPRAS C where C.codempresa = @empre and C.codcompra = cd.codcompra AND p.codproducto = cd.codproducto AND P.CODPRODUCTO = PS.CODPRODUCTO AND PS.CODSUCURSAL = C.CODSUCURSAL  AND CAST(CONVERT(CHAR(10), C.FECHACOMPRA, 103) AS DATETIME) >= CAST(CONVERT(CHAR(10), PS.ULTIMOINVENTARIO, 103) AS DATETIME)  AND CAST(CONVERT(CHAR(10), C.FECHACOMPRA, 103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0) as cantidadcom, isnull((select sum(VD.CANTIDADVENTA) from VENTASDETALLE Vd, VENTAS V where (V.ESTADO = 0 OR V.ESTADO = 9) and V.codempresa = @empre and V.codventa = Vd.codventa AND p.codproducto = vd.codproducto AND P.CODPRODUCTO = PS.CODPRODUCTO AND PS.CODSUCURSAL = v.CODSUCURSAL  AND CAST(CONVERT(CHAR(10), v.FECHAVENTA,103) AS DATETIME) >= CAST(CONVERT(CHAR(10),PS.ULTIMOINVENTARIO,103) AS DATETIME) AND CAST(CONVERT(CHAR(10), v.fechaventa,103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0) as cantidadven, isnull((select sum(AD.CANTIDADAJUSTE) from AJUSTEDETALLE Ad, AJUSTE A where A.TIPOAJUSTE = 1 and A.codempresa = @empre and A.codajuste = Ad.codajuste AND p.codproducto = ad.codproducto AND P.CODPRODUCTO = PS.CODPRODUCTO AND PS.CODSUCURSAL = a.CODSUCURSAL  AND CAST(CONVERT(CHAR(10), a.FECHAAJUSTE,103) AS DATETIME) >= CAST(CONVERT(CHAR(10),PS.ULTIMOINVENTARIO, 103) AS DATETIME) AND CAST(CONVERT(CHAR(10), a.fechaajuste,103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0) as cantidadmas, isnull((select sum(AD.CANTIDADAJUSTE) from AJUSTEDETALLE Ad, AJUSTE A where A.TIPOAJUSTE = 0 and A.codempresa = @empre and A.codajuste = Ad.codajuste AND p.codproducto = ad.codproducto AND P.CODPRODUCTO = PS.CODPRODUCTO AND PS.CODSUCURSAL = a.CODSUCURSAL  AND CAST(CONVERT(CHAR(10), a.FECHAAJUSTE,103) AS DATETIME) >= CAST(CONVERT(CHAR(10),PS.ULTIMOINVENTARIO, 103) AS DATETIME) AND CAST(CONVERT(CHAR(10), a.fechaajuste,103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0) as cantidadmenos, isnull((select sum(DD.CANTIDADDEVUELTA) from DEVOLUCIONDETALLE Dd, DEVOLUCION D where D.codempresa = @empre and D.coddevolucion = dd.coddevolucion AND p.codproducto = dd.codproducto AND P.CODPRODUCTO = PS.CODPRODUCTO AND PS.CODSUCURSAL = D.CODSUCURSAL  AND CAST(CONVERT(CHAR(10), D.FECHADEVOLUCION,103) AS DATETIME) >= CAST(CONVERT(CHAR(10),PS.ULTIMOINVENTARIO, 103) AS DATETIME) AND CAST(CONVERT(CHAR(10), D.fechadevolucion, 103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0) as cantidaddev FROM PRODUCTOSUCURSAL PS, SUCURSAL S, PRODUCTOS P WHERE PS.CODSUCURSAL = S.CODSUCURSAL AND  P.CODPRODUCTO = PS.CODPRODUCTO AND S.NUMSUCURSAL BETWEEN @DESSUCURSAL AND @HASSUCURSAL AND P.CODIGOBARRA BETWEEN @DESPRODUCTO AND @HASPRODUCTO order by s.numsucursal, p.codigobarra";
			try
			{
				cmd = new SqlCommand(sql, conexion);
				// HastaFecha travels as a string parameter, and SQL Server converts it when it is
				// assigned to the DATETIME @HASTA; a null argument is sent as an empty string.
				cmd.Parameters.AddWithValue("@PHASTA", HastaFecha ?? "");
				cmd.Parameters.AddWithValue("@PPRODUCTO", DesCodBarraProducto ?? "");
				cmd.Parameters.AddWithValue("@PDESSUCURSAL", DesNumSucursal ?? "");
				cmd.Parameters.AddWithValue("@PHASSUCURSAL", HasNumSucursal ?? "");
				dr = cmd.ExecuteReader();

				// Worked example for one row: STOCKINICIAL 10, purchases 5, sales 3, adjustments
				// up 1 and down 2, and returns 1 give 10 + 5 − 3 + 1 − 2 + 1 = 12. Rows for
				// further branches add on top of that.
				while (dr.Read())
				{
					valor = Conversions.ToDecimal(Operators.AddObject(valor, dr["cantidadcom"]));
					valor = Conversions.ToDecimal(Operators.SubtractObject(valor, dr["cantidadven"]));
					valor = Conversions.ToDecimal(Operators.AddObject(valor, dr["cantidadmas"]));
					valor = Conversions.ToDecimal(Operators.SubtractObject(valor, dr["cantidadmenos"]));
					valor = Conversions.ToDecimal(Operators.AddObject(valor, dr["cantidaddev"]));
					valor = Conversions.ToDecimal(Operators.AddObject(valor, dr["stockinicial"]));
				}

				return valor;

			}
			catch (Exception ex)
			{
				// Any failure, including a failed conversion, returns 0, the same value as an
				// empty stock.
				return 0;
			}
			finally
			{
				if (dr != null)
				{
					dr.Close();
				}
				conexion.Close();
				ser.Cerrar(ref conexion);
			}
		}

		/// <summary>
		/// Returns the smallest value of nombre_campo across the whole table as a string, with no
		/// company filter. If the read or the conversion fails, the string "0" comes back instead.
		/// The inner finally closes the reader and the connection before the value reaches the
		/// caller.
		/// </summary>
		public string MinimoFecha(string nombre_campo, string nombre_tabla)
		{
			ser = new BD.ABD();
			cnn = ser.Abrir();
			sql = "";
			sql = "SELECT MIN(" + nombre_campo + ") AS minimo FROM " + nombre_tabla + "";
			try
			{
				cmd = new SqlCommand(sql, cnn);
				dr = cmd.ExecuteReader();
				try
				{
					dr.Read();
					return Conversions.ToString(dr["minimo"]);
				}
				catch (Exception ex)
				{
					return Conversions.ToString(0);
				}
				finally
				{
					dr.Close();
					ser.Cerrar(ref cnn);
				}
			}
			finally
			{
			}
		}

		/// <summary>
		/// Returns an open reader with Codigo, NumCodigo and Descripcion from a table the caller
		/// names, or null after showing the message when SQL Server rejects the query. With a blank
		/// sentencia_where the filter is CODEMPRESA = codigo_empresa. With a non-blank one, the
		/// company number is appended right after it, so the clause must end ready to take it:
		/// "ACTIVO = 1 AND CODEMPRESA =" with company 3 gives "WHERE ACTIVO = 1 AND CODEMPRESA =
		/// 3".
		/// </summary>
		public SqlDataReader Buscar_Where(string nombre_campo_codigo, string nombre_campo_numcodigo, string nombre_campo_descripcion, string nombre_tabla, string sentencia_where, long codigo_empresa, int Orden = 0)
		{
			SqlDataReader retorno = default(SqlDataReader);
			ser = new BD.ABD();
			cnn = ser.Abrir();
			sql = "";
			
			switch (Orden)
			{
				// Orden 0 sorts by NumCodigoOrden, the trimmed number left-padded with zeros to
				// ten characters. So "7" becomes "0000000007" and sorts before "12"
				// ("0000000012"), instead of after it as plain text would. REPLICATE with a
				// negative count yields NULL, so numbers longer than ten characters get a NULL
				// sort key.
				case 0:
					if (StringType.StrCmp(sentencia_where.Trim(), "", false) == 0)
					{
						sql = "SELECT " + nombre_campo_codigo + " as Codigo, rtrim(" + nombre_campo_numcodigo + ") as NumCodigo, " + nombre_campo_descripcion + " AS Descripcion, " + "/*Para ordene correctamente by jperez 16/03/2006*/" + "replicate('0',10-len(" + nombre_campo_numcodigo + "))+" + "ltrim(rtrim(" +
							nombre_campo_numcodigo +
							"))" +
							" as NumCodigoOrden " +
							"FROM " +
							nombre_tabla +
							" where " +
							"CODEMPRESA = " +
							StringType.FromLong(codigo_empresa) +
							" " + sentencia_where + " ORDER BY NumCodigoOrden" + " /*end orden*/";
					}
					else
					{
						sql = "SELECT " + nombre_campo_codigo + " as Codigo, rtrim(" + nombre_campo_numcodigo + ") as NumCodigo, " + nombre_campo_descripcion + " AS Descripcion, " + "/*Para ordene correctamente by jperez 16/03/2006*/" + "replicate('0',10-len(" + nombre_campo_numcodigo + "))+" + "ltrim(rtrim(" +
							nombre_campo_numcodigo +
							"))" +
							" as NumCodigoOrden " +
							"FROM " +
							nombre_tabla +
							" where " + sentencia_where + " " +
							StringType.FromLong(codigo_empresa) + "  ORDER BY NumCodigoOrden" + " /*end orden*/";
					}
					break;
				// Orden 1 drops the padded key and sorts by the description column. Any other
				// Orden leaves sql empty, and the error that ExecuteReader raises then is not a
				// SqlException, so the handler below does not catch it.
				case 1:
					if (StringType.StrCmp(sentencia_where.Trim(), "", false) == 0)
					{
						sql = "SELECT " + nombre_campo_codigo + " as Codigo, rtrim(" + nombre_campo_numcodigo + ") as NumCodigo, " + nombre_campo_descripcion + " AS Descripcion " + "FROM " + nombre_tabla + " where " + "CODEMPRESA = " + StringType.FromLong(codigo_empresa) + " " + sentencia_where + " " + "ORDER BY " + nombre_campo_descripcion + " ";
					}
					else
					{
						sql = "SELECT " + nombre_campo_codigo + " as Codigo, rtrim(" + nombre_campo_numcodigo + ") as NumCodigo, " + nombre_campo_descripcion + " AS Descripcion " + "FROM " + nombre_tabla + " where " + sentencia_where + " " + StringType.FromLong(codigo_empresa) + " " + "ORDER BY " + nombre_campo_descripcion + " ";
					}
					break;
			}
			
			try
			{
				cmd = new SqlCommand(sql, cnn);
				dr = cmd.ExecuteReader(CommandBehavior.CloseConnection);

				retorno = dr;
                
			}
			catch (SqlException ex)
			{
				// No reader exists to close the connection here, so it is closed directly, and
				// retorno stays null.
				Interaction.MsgBox(ex.Message);
				ser.Cerrar(ref cnn);
			}
			finally
			{
			} 
			return retorno;
		}

		/// <summary>
		/// Runs the same queries as Buscar_Where, with the description also right-trimmed and the
		/// aliases in upper case. It copies the rows into a DataTable named DATOS through a
		/// SqlDataAdapter and closes the connection before returning. A non-blank sentencia_where
		/// must again end ready to take the company number. On any error the full exception text is
		/// shown and null is returned.
		/// </summary>
		public DataTable Buscar_Datos(string nombre_campo_codigo, string nombre_campo_numcodigo, string nombre_campo_descripcion, string nombre_tabla, string sentencia_where, long codigo_empresa, int Orden = 0)
		{
			DataTable retorno = default(DataTable);
			DataTable my_list = new DataTable("DATOS");
			ser = new BD.ABD();
			cnn = ser.Abrir();
			sql = "";
			switch (Orden)
			{
				case 0:
					if (StringType.StrCmp(sentencia_where.Trim(), "", false) == 0)
					{
						sql = "SELECT " + nombre_campo_codigo + " AS CODIGO, RTRIM(" + nombre_campo_numcodigo + ") AS NUMCODIGO, RTRIM(" + nombre_campo_descripcion + ") AS DESCRIPCION, " + "/*PARA ORDENE CORRECTAMENTE BY JPEREZ 16/03/2006*/" + "REPLICATE('0',10-LEN(" + nombre_campo_numcodigo + "))+" + "LTRIM(RTRIM(" +
							nombre_campo_numcodigo + ")) AS NUMCODIGOORDEN FROM " + nombre_tabla + " WHERE CODEMPRESA = " + StringType.FromLong(codigo_empresa) + " " + sentencia_where + " ORDER BY NUMCODIGOORDEN" + " /*END ORDEN*/";
					}
					else
					{
						sql = "SELECT " + nombre_campo_codigo + " AS CODIGO, RTRIM(" + nombre_campo_numcodigo + ") AS NUMCODIGO, RTRIM(" + nombre_campo_descripcion + ") AS DESCRIPCION, " + "/*PARA ORDENE CORRECTAMENTE BY JPEREZ 16/03/2006*/" + "REPLICATE('0',10-LEN(" + nombre_campo_numcodigo + "))+" + "LTRIM(RTRIM(" +
							nombre_campo_numcodigo + ")) AS NUMCODIGOORDEN FROM " + nombre_tabla + " WHERE " + sentencia_where + " " + StringType.FromLong(codigo_empresa) + "  ORDER BY NUMCODIGOORDEN" + " /*END ORDEN*/";
					}
					break;
				case 1:
					if (StringType.StrCmp(sentencia_where.Trim(), "", false) == 0)
					{
						sql = "SELECT " + nombre_campo_codigo + " AS CODIGO, RTRIM(" + nombre_campo_numcodigo + ") AS NUMCODIGO, RTRIM(" + nombre_campo_descripcion + ") AS DESCRIPCION " + "FROM " + nombre_tabla + " WHERE CODEMPRESA = " + StringType.FromLong(codigo_empresa) + " " + sentencia_where + " " + "ORDER BY " + nombre_campo_descripcion + " ";
					}
					else
					{
						sql = "SELECT " + nombre_campo_codigo + " AS CODIGO, RTRIM(" + nombre_campo_numcodigo + ") AS NUMCODIGO, RTRIM(" + nombre_campo_descripcion + ") AS DESCRIPCION " + "FROM " + nombre_tabla + " WHERE " + sentencia_where + " " + StringType.FromLong(codigo_empresa) + " " + "ORDER BY " + nombre_campo_descripcion + " ";
					}
					break;
			}
			try
			{
				da = new SqlDataAdapter(sql, cnn);
				da.Fill(my_list);
				retorno = my_list;
			}
			catch (Exception ex)
			{
				Interaction.MsgBox(ex.ToString());
			}
			finally
			{
				ser.Cerrar(ref cnn);
			}
			return retorno;
		}

		/// <summary>
		/// Shows or hides a form's record buttons according to the user's rights in MODULOUSUARIO
		/// for the module Descripcion_De_Modulo in system Num_De_Sistemas. ser is not assigned
		/// here, so it must already hold the BD.ABD instance left by an earlier call on this
		/// Funcion. Returns false only when the select, insert, update and delete rights are all 0,
		/// which is also the result when no rights row matches.
		/// </summary>
		public bool Otorgarpermisos_sin_reporte(string Descripcion_De_Modulo, string Num_De_Sistemas, long Codigo_De_Usuario, string nombre_tabla1, string nombre_tabla2, string nombre_tabla3, string nombre_tabla4, ref Button BotonAnterior, ref Button BotonPrimero, ref Button BotonSiguiente, ref Button BotonUltimo, ref Button BotonBorrar, ref Button BotonBuscar, ref Button BotonNuevo, ref Button BotonModificar, long Codigo_De_Empresa)
		{
			cnn = new SqlConnection();
			cnn = ser.Abrir();
			int BandAnular;
			SqlCommand comando = cnn.CreateCommand();
			comando.Connection = cnn;
			int mostrarBotones, insertar, mod, eliminar, descuento, limiteCredito, imprimir, vencidas;
			try
			{
				// The rights columns are bracketed because SELECT, INSERT, UPDATE, DELETE and
				// PRINT are reserved words in T-SQL. They are aliased to the single letters that
				// the read loop uses.
				sql = "SELECT M.CODMODULO, S.CODSISTEMAS, MU.CODUSUARIO, (MU.[SELECT])AS S, (MU.[INSERT])AS I , (MU.[UPDATE])AS U, (MU.[DELETE]) AS D, (MU.[PRINT])AS P, (MU.VENCIDAS)AS V, (MU.LIMITECREDITO)AS L, (MU.[DESC])AS DC,(MU.ANULAR)AS A FROM MODULOS M, SISTEMAS S, MODULOUSUARIO MU WHERE S.NUMSISTEMAS = @NUMSISTEMAS AND MU.CODUSUARIO = " + StringType.FromLong(Codigo_De_Usuario) + " " + "AND " + "M.DESMODULO = @DESMODULO " + "AND M.CODMODULO = MU.CODMODULO AND M.CODSISTEMAS = S.CODSISTEMAS ";
				comando.CommandText = sql;
				comando.Parameters.AddWithValue("@NUMSISTEMAS", Num_De_Sistemas ?? "");
				comando.Parameters.AddWithValue("@DESMODULO", Descripcion_De_Modulo ?? "");
				// ExecuteNonQuery runs the SELECT once and discards its rows, and an error there
				// is only shown. The same command then runs again through ExecuteReader below,
				// outside any handler.
				comando.ExecuteNonQuery();
			}
			catch (Exception ex)
			{
				Interaction.MsgBox("Error" + "\r\n" + ex.Message);
			}
			dr = comando.ExecuteReader();
			mostrarBotones = 0;
			insertar = 0;
			mod = 0;
			eliminar = 0;
			descuento = 0;
			imprimir = 0;
			limiteCredito = 0;
			vencidas = 0;
			BandAnular = 0;
			// If several rows match, the values of the last row read win; if none match, every
			// flag stays 0.
			while (dr.Read())
			{
				mostrarBotones = Conversions.ToInteger(dr["S"]);
				insertar = Conversions.ToInteger(dr["I"]);
				mod = Conversions.ToInteger(dr["U"]);
				eliminar = Conversions.ToInteger(dr["D"]);
				imprimir = Conversions.ToInteger(dr["P"]);
				vencidas = Conversions.ToInteger(dr["V"]);
				limiteCredito = Conversions.ToInteger(dr["L"]);
				descuento = Conversions.ToInteger(dr["DC"]);
				BandAnular = Conversions.ToInteger(dr["A"]);
			}
			try
			{
				// The select right alone controls the four navigation buttons and the search
				// button; insert, update and delete each control one button.
				if (mostrarBotones == 0)
				{
					BotonPrimero.Visible = false;
					BotonAnterior.Visible = false;
					BotonSiguiente.Visible = false;
					BotonUltimo.Visible = false;
					BotonBuscar.Visible = false;
				}
				else
				{
					BotonPrimero.Visible = true;
					BotonAnterior.Visible = true;
					BotonSiguiente.Visible = true;
					BotonUltimo.Visible = true;
					BotonBuscar.Visible = true;
				}
				if (insertar == 0)
				{
					BotonNuevo.Visible = false;
				}
				else
				{
					BotonNuevo.Visible = true;
				}
				if (mod == 0)
				{
					BotonModificar.Visible = false;
				}
				else
				{
					BotonModificar.Visible = true;
				}
				if (eliminar == 0)
				{
					BotonBorrar.Visible = false;
				}
				else
				{
					BotonBorrar.Visible = true;
				}
				if (mostrarBotones == 0 & insertar == 0 & mod == 0 & eliminar == 0)
				{
					return false;
				}
				return true;
			}
			finally
			{
				dr.Close();
				ser.Cerrar(ref cnn);
				ser.Cerrar(ref cnn);
			}
		}

	}

}
