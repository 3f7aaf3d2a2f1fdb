/*
 * Reads a user's rights on a module from MODULOUSUARIO, joined to MODULOS by module description
 * and to SISTEMAS by system number. The rights come back as S, I, U, D and P (the SELECT, INSERT,
 * UPDATE, DELETE and PRINT columns) and V, L, DC and A (VENCIDAS, LIMITECREDITO, DESC and ANULAR).
 * The Otorgarpermisos methods show or hide the buttons passed by reference and return whether any
 * checked right is granted. Entrar_OpciondeMenu returns the module code or 0, and DecimalPrincipal
 * reports whether the MONEDA1 currency has a nonzero DECIMALES. The Otorgarpermisos methods use
 * ser without creating it, so an earlier call must have set it; every method shares the cnn, cmd,
 * dr and sql fields.
 */
using System;

namespace Funcion
{
    public partial class Funcion
    {
        /// <summary>
        /// Shows BotonMostrar and returns true only when the print flag P is nonzero. The statement
        /// runs twice on the same command. ExecuteNonQuery runs inside the try, its result is
        /// discarded and its errors go to a message box. ExecuteReader then runs outside that try,
        /// so a failing query still throws from there.
        /// </summary>
        public bool Otorgarpermisos_reportes(string Descripcion_De_Modulo, string Num_De_Sistemas, long Codigo_De_Usuario, string nombre_tabla1, string nombre_tabla2, string nombre_tabla3, string nombre_tabla4, ref System.Windows.Forms.Button BotonMostrar, long Codigo_De_Empresa)
        {
            cnn = new System.Data.SqlClient.SqlConnection();

            cnn = ser.Abrir();

            System.Data.SqlClient.SqlCommand CN = cnn.CreateCommand();
            CN.Connection = cnn;

            Int32 Insertar, Actualizar, Eliminar, Imprimir, Vencidas, LimiteCredtio, Descuento, Anular;
            Int32 MostrarBotones;

            try
            {
                sql = "SELECT M.CODMODULO, S.CODSISTEMAS, MU.CODUSUARIO, (MU.[SELECT])AS S, (MU.[INSERT])AS I , (MU.[UPDATE])AS U, (MU.[DELETE]) AS D, (MU.[PRINT])AS P, (MU.VENCIDAS)AS V, (MU.LIMITECREDITO)AS L, (MU.[DESC])AS DC,(MU.ANULAR)AS A FROM MODULOS M, SISTEMAS S, MODULOUSUARIO MU WHERE S.NUMSISTEMAS = @NumSistemas AND MU.CODUSUARIO = " + Codigo_De_Usuario + " AND M.DESMODULO = @DesModulo AND M.CODMODULO = MU.CODMODULO AND M.CODSISTEMAS = S.CODSISTEMAS ";
                CN.CommandText = sql;
                CN.Parameters.AddWithValue("@NumSistemas", Num_De_Sistemas ?? "");
                CN.Parameters.AddWithValue("@DesModulo", Descripcion_De_Modulo ?? "");
                CN.ExecuteNonQuery();
            }
            catch (System.Exception ex)
            {
                Microsoft.VisualBasic.Interaction.MsgBox("Error" + "\r\n" + ex.Message, Microsoft.VisualBasic.MsgBoxStyle.OkOnly, null);
            }
            // This second run is the one whose rows are read.
            dr = CN.ExecuteReader();

            // Every flag starts at 0, so when no row matches, the button is hidden and the method
            // returns false.
            MostrarBotones = 0;
            Insertar = 0;
            Imprimir = 0;
            Actualizar = 0;
            Eliminar = 0;
            Vencidas = 0;
            LimiteCredtio = 0;
            Anular = 0;
            Descuento = 0;

            // When several rows match, the values of the last row read are kept. A NULL flag makes
            // Convert.ToInt32 throw before the try below is entered.
            while (dr.Read())
            {
                Insertar = Convert.ToInt32(dr["I"]);
                Actualizar = Convert.ToInt32(dr["U"]);
                Eliminar = Convert.ToInt32(dr["D"]);
                Imprimir = Convert.ToInt32(dr["P"]);
                Vencidas = Convert.ToInt32(dr["V"]);
                LimiteCredtio = Convert.ToInt32(dr["L"]);
                Descuento = Convert.ToInt32(dr["DC"]);
                Anular = Convert.ToInt32(dr["A"]);
                MostrarBotones = Convert.ToInt32(dr["S"]);
            }

            try
            {
                if (Imprimir == 0)
                {
                    BotonMostrar.Visible = false;
                }
                else
                {
                    BotonMostrar.Visible = true;
                }

                if (Imprimir == 0)
                {
                    return false;
                }
                else
                {
                    return true;
                }
            }
            finally
            {
                dr.Close();
                ser.Cerrar(ref cnn);
                ser.Cerrar(ref cnn);
            }
        }

        public bool Otorgarpermisos_sin_AlgunBoton(string Descripcion_De_Modulo, string Num_De_Sistemas, long Codigo_De_Usuario, string nombre_tabla1, string nombre_tabla2, string nombre_tabla3, string nombre_tabla4, ref System.Windows.Forms.Button BotonAnterior, ref System.Windows.Forms.Button BotonPrimero, ref System.Windows.Forms.Button BotonSiguiente, ref System.Windows.Forms.Button BotonUltimo, ref System.Windows.Forms.Button BotonBorrar, ref System.Windows.Forms.Button BotonBuscar, ref System.Windows.Forms.Button BotonNuevo, long Codigo_De_Empresa)
        {
            cnn = new System.Data.SqlClient.SqlConnection();
            cnn = ser.Abrir();

            System.Data.SqlClient.SqlCommand CN = cnn.CreateCommand();
            CN.Connection = cnn;

            Int32 Insertar, Actualizar, Eliminar, Imprimir, Vencidas, LimiteCredtio, Descuento, Anular;
            Int32 MostrarBotones;

            try
            {
                // This is the same query and double run as in Otorgarpermisos_reportes. The first
                // run only surfaces errors in a message box, and the reader comes from the second
                // run.
                sql = "SELECT M.CODMODULO, S.CODSISTEMAS, MU.CODUSUARIO, (MU.[SELECT])AS S, (MU.[INSERT])AS I , (MU.[UPDATE])AS U, (MU.[DELETE]) AS D, (MU.[PRINT])AS P, (MU.VENCIDAS)AS V, (MU.LIMITECREDITO)AS L, (MU.[DESC])AS DC,(MU.ANULAR)AS A FROM MODULOS M, SISTEMAS S, MODULOUSUARIO MU WHERE S.NUMSISTEMAS = @NumSistemas AND MU.CODUSUARIO = " + Codigo_De_Usuario + " AND M.DESMODULO = @DesModulo AND M.CODMODULO = MU.CODMODULO AND M.CODSISTEMAS = S.CODSISTEMAS ";
                CN.CommandText = sql;
                CN.Parameters.AddWithValue("@NumSistemas", Num_De_Sistemas ?? "");
                CN.Parameters.AddWithValue("@DesModulo", Descripcion_De_Modulo ?? "");
                CN.ExecuteNonQuery();
            }
            catch (System.Exception ex)
            {
                Microsoft.VisualBasic.Interaction.MsgBox("Error" + "\r\n" + ex.Message, Microsoft.VisualBasic.MsgBoxStyle.OkOnly, null);
            }
            dr = CN.ExecuteReader();

            MostrarBotones = 0;
            Insertar = 0;
            Imprimir = 0;
            Actualizar = 0;
            Eliminar = 0;
            Vencidas = 0;
            LimiteCredtio = 0;
            Anular = 0;
            Descuento = 0;

            // Flags start at 0, so with no matching row all seven buttons are hidden and the
            // method returns false. With several rows, the last one read is kept.
            while (dr.Read())
            {
                Insertar = Convert.ToInt32(dr["I"]);
                Actualizar = Convert.ToInt32(dr["U"]);
                Eliminar = Convert.ToInt32(dr["D"]);
                Imprimir = Convert.ToInt32(dr["P"]);
                Vencidas = Convert.ToInt32(dr["V"]);
                LimiteCredtio = Convert.ToInt32(dr["L"]);
                Descuento = Convert.ToInt32(dr["DC"]);
                Anular = Convert.ToInt32(dr["A"]);
                MostrarBotones = Convert.ToInt32(dr["S"]);
            }

            try
            {
                if (MostrarBotones == 0)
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

                if (Insertar == 0)
                {
                    BotonNuevo.Visible = false;
                }
                else
                {
                    BotonNuevo.Visible = true;
                }

                if (Eliminar == 0)
                {
                    BotonBorrar.Visible = false;
                }
                else
                {
                    BotonBorrar.Visible = true;
                }

                // The non-short-circuit & evaluates every comparison, which gives the same result
                // as && for these bool operands.
                if (MostrarBotones == 0 & Insertar == 0 & Actualizar == 0 & Eliminar == 0)
                {
                    return false;
                }
                else
                {
                    return true;
                }
            }
            finally
            {
                //Cerrando Data reader
                dr.Close();
                ser.Cerrar(ref cnn);
                ser.Cerrar(ref cnn);
            }
        }

        public long Entrar_OpciondeMenu(long CodUsuario, string CodModulo, long CodEmpresa, string NumSistema)
        {
            ser = new BD.ABD();
            cnn = ser.Abrir();
            sql = "";
            sql = "declare @CodUsuario as numeric(18), @CodEmpresa as numeric(18), @CodModulo as CHAR(40) set @CodUsuario = " + CodUsuario + " set @codempresa = " + CodEmpresa + " set @codmodulo  = @ParamModulo select isnull(MU.codmodulo,0) as modulo, (MU.[SELECT]) AS S, (MU.[INSERT]) AS I , (MU.[UPDATE]) AS U, (MU.[DELETE]) AS D, (MU.[PRINT]) AS P, (MU.VENCIDAS) AS V, (MU.LIMITECREDITO) AS L, (MU.[DESC]) AS DC,(MU.ANULAR) AS A from MODULOUSUARIO MU, MODULOS M, SISTEMAS S WHERE MU.CODUSUARIO = @CODUSUARIO AND MU.CODMODULO = M.CODMODULO AND S.NUMSISTEMAS = @ParamSistema AND M.CODSISTEMAS = S.CODSISTEMAS AND MU.CODEMPRESA = @CODEMPRESA AND M.DESMODULO = @CODMODULO ";

            cmd = new System.Data.SqlClient.SqlCommand(sql, cnn);
            cmd.Parameters.AddWithValue("@ParamModulo", CodModulo ?? "");
            cmd.Parameters.AddWithValue("@ParamSistema", NumSistema ?? "");

            dr = cmd.ExecuteReader();

            try
            {
                // If no row matches, Read returns false and reading a column throws, which the
                // catch turns into 0. A NULL flag ends the same way.
                dr.Read();

                // The result is 0 only when all nine flags are 0. For example, S=1 with the rest 0
                // falls through and returns the module code.
                if ((Convert.ToDecimal(dr["S"]) == 0) & (Convert.ToDecimal(dr["I"]) == 0) & (Convert.ToDecimal(dr["U"]) == 0) & (Convert.ToDecimal(dr["D"]) == 0) & (Convert.ToDecimal(dr["P"]) == 0) & (Convert.ToDecimal(dr["V"]) == 0) & (Convert.ToDecimal(dr["L"]) == 0) & (Convert.ToDecimal(dr["DC"]) == 0) & (Convert.ToDecimal(dr["A"]) == 0))
                {
                    return 0;
                }
                return Convert.ToInt64(dr["modulo"]);
            }
            catch (System.Exception)
            {
                return 0;
            }
            finally
            {
                // The reader and the connection are closed on every path, including the early
                // returns.
                dr.Close();
                ser.Cerrar(ref cnn);
                ser.Cerrar(ref cnn);
            }
        }

        public bool Otorgarpermisos_sin_reporte_anular(string Descripcion_De_Modulo, string Num_De_Sistemas, long Codigo_De_Usuario, string nombre_tabla1, string nombre_tabla2, string nombre_tabla3, string nombre_tabla4, ref System.Windows.Forms.Button BotonAnterior, ref System.Windows.Forms.Button BotonPrimero, ref System.Windows.Forms.Button BotonSiguiente, ref System.Windows.Forms.Button BotonUltimo, ref System.Windows.Forms.Button BotonBorrar, ref System.Windows.Forms.Button BotonBuscar, ref System.Windows.Forms.Button BotonNuevo, ref System.Windows.Forms.Button BotonModificar, ref System.Windows.Forms.Button BotonAnular, long Codigo_De_Empresa)
        {
            cnn = new System.Data.SqlClient.SqlConnection();

            cnn = ser.Abrir();

            System.Data.SqlClient.SqlCommand CN = cnn.CreateCommand();
            CN.Connection = cnn;

            Int32 Insertar, Actualizar, Eliminar, Imprimir, Vencidas, LimiteCredtio, Descuento, Anular;
            Int32 MostrarBotones;

            try
            {
                // As in the other Otorgarpermisos methods, the query runs once through
                // ExecuteNonQuery for error reporting and again through ExecuteReader for the
                // flags.
                sql = "SELECT M.CODMODULO, S.CODSISTEMAS, MU.CODUSUARIO, (MU.[SELECT])AS S, (MU.[INSERT])AS I , (MU.[UPDATE])AS U, (MU.[DELETE]) AS D, (MU.[PRINT])AS P, (MU.VENCIDAS)AS V, (MU.LIMITECREDITO)AS L, (MU.[DESC])AS DC,(MU.ANULAR)AS A FROM MODULOS M, SISTEMAS S, MODULOUSUARIO MU WHERE S.NUMSISTEMAS = @NumSistemas AND MU.CODUSUARIO = " + Codigo_De_Usuario + " AND M.DESMODULO = @DesModulo AND M.CODMODULO = MU.CODMODULO AND M.CODSISTEMAS = S.CODSISTEMAS ";
                CN.CommandText = sql;
                CN.Parameters.AddWithValue("@NumSistemas", Num_De_Sistemas ?? "");
                CN.Parameters.AddWithValue("@DesModulo", Descripcion_De_Modulo ?? "");
                CN.ExecuteNonQuery();
            }
            catch (System.Exception ex)
            {
                Microsoft.VisualBasic.Interaction.MsgBox("Error" + "\r\n" + ex.Message, Microsoft.VisualBasic.MsgBoxStyle.OkOnly, null);
            }
            dr = CN.ExecuteReader();

            MostrarBotones = 0;
            Insertar = 0;
            Imprimir = 0;
            Actualizar = 0;
            Eliminar = 0;
            Vencidas = 0;
            LimiteCredtio = 0;
            Anular = 0;
            Descuento = 0;

            // With no matching row every flag stays 0, so all nine buttons are hidden and the
            // method returns false.
            while (dr.Read())
            {
                Insertar = Convert.ToInt32(dr["I"]);
                Actualizar = Convert.ToInt32(dr["U"]);
                Eliminar = Convert.ToInt32(dr["D"]);
                Imprimir = Convert.ToInt32(dr["P"]);
                Vencidas = Convert.ToInt32(dr["V"]);
                LimiteCredtio = Convert.ToInt32(dr["L"]);
                Descuento = Convert.ToInt32(dr["DC"]);
                Anular = Convert.ToInt32(dr["A"]);
                MostrarBotones = Convert.ToInt32(dr["S"]);
            }

            try
            {
                if (MostrarBotones == 0)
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

                if (Insertar == 0)
                {
                    BotonNuevo.Visible = false;
                }
                else
                {
                    BotonNuevo.Visible = true;
                }

                if (Actualizar == 0)
                {
                    BotonModificar.Visible = false;
                }
                else
                {
                    BotonModificar.Visible = true;
                }

                if (Eliminar == 0)
                {
                    BotonBorrar.Visible = false;
                }
                else
                {
                    BotonBorrar.Visible = true;
                }

                if (Anular == 0)
                {
                    BotonAnular.Visible = false;
                }
                else
                {
                    BotonAnular.Visible = true;
                }

                // For example, A=1 with every other flag 0 shows only BotonAnular and returns
                // true.
                if (MostrarBotones == 0 & Insertar == 0 & Actualizar == 0 & Eliminar == 0 & Anular == 0)
                {
                    return false;
                }
                else
                {
                    return true;
                }
            }
            finally
            {
                //Cerrando Data reader
                dr.Close();
                ser.Cerrar(ref cnn);
                ser.Cerrar(ref cnn);
            }
        }

        /// <summary>
        /// Returns true when the DECIMALES value of the currency set as MONEDA1 in the company's
        /// CONFIGURACION is nonzero. A missing row, a NULL value or a query failure shows the
        /// exception in a message box and returns false, the initial value.
        /// </summary>
        public bool DecimalPrincipal(long Codigo_Empresa)
        {
            bool DecimalPrincipal = default(bool);
            ser = new BD.ABD();
            cnn = ser.Abrir();
            sql = "";
            sql = "SELECT DECIMALES AS DECIMALES FROM CONFIGURACION C INNER JOIN MONEDA M ON C.MONEDA1 = M.CODMONEDA WHERE C.CODEMPRESA = " + Codigo_Empresa + "";
            try
            {
                cmd = new System.Data.SqlClient.SqlCommand(sql, cnn);

                dr = cmd.ExecuteReader();
                dr.Read();

                // Any nonzero DECIMALES value, such as 2, gives true.
                if (Convert.ToDecimal(dr["DECIMALES"]) == 0)
                {
                    DecimalPrincipal = false;
                }
                else
                {
                    DecimalPrincipal = true;
                }
            }
            catch (System.Exception ex)
            {
                Microsoft.VisualBasic.Interaction.MsgBox(ex.ToString(), Microsoft.VisualBasic.MsgBoxStyle.OkOnly, null);
            }
            finally
            {
                dr.Close();
                ser.Cerrar(ref cnn);
            }

            return DecimalPrincipal;
        }
    }
}
