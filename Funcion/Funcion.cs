/*
 * Holds the state shared by every Funcion method, plus general helpers built on it. The helpers
 * run a caller-supplied statement in a transaction, format dates, read maxima, counts and period
 * bounds, find which module an accounting entry comes from, look up a login, split "r,g,b" colour
 * text, and open readers for search screens. Most methods get a connection from ser.Abrir and
 * reuse the sql, cmd, dr and cnn fields, each call overwriting what the last one left, so one
 * instance must not run two calls at once. Scalar lookups read the first row and return a fallback
 * such as "0" or 0 when reading fails. Reader lookups open with CloseConnection and leave closing
 * to the caller.
 */
using System;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System.Globalization;

namespace Funcion
{
    public partial class Funcion
    {
        private BD.ABD ser;
        private string sql;
        private System.Data.SqlClient.SqlCommand cmd;
        private System.Data.DataSet ds;
        private System.Data.SqlClient.SqlDataReader dr;
        private System.Data.SqlClient.SqlDataAdapter da;
        private System.Data.SqlClient.SqlConnection cnn;

        /// <summary>
        /// strAhora and strFecha keep the last time text built by Insertar or ModificarModulos.
        /// fechahora also writes strAhora and strHoy, so their contents depend on which call ran
        /// last.
        /// </summary>
        private string strHoy, strAhora, strFechaHora, strFecha;

        /// <summary>
        /// Spanish (Paraguay) culture, used to parse the current time back from text before it is
        /// written into SQL.
        /// </summary>
        private CultureInfo formato;
        private DateTime fecha, bb;

        /// <summary>
        /// posicion, cual, the three colour values and cargando are the working state of the colour
        /// parser, reset at the start of each parse.
        /// </summary>
        private int posicion, cual, rojo, verde, azul;
        private string cargando;

        private string TextoCuenta1, TextoCuenta2;

        private System.Data.DataTable dt;

        /// <summary>
        /// Sets up the fields that later methods rely on. This includes ser, which ModificarModulos
        /// and Conectar use without creating their own, a placeholder connection that the methods
        /// replace, and the es-PY culture with user overrides enabled.
        /// </summary>
        public Funcion()
        {
            //Inicializamos el objeto Abd
            ser = new BD.ABD();
            cnn = new System.Data.SqlClient.SqlConnection();
            //Configuramos fechas en español
            formato = new CultureInfo("es-PY", true);

            dt = new System.Data.DataTable("dtResultado");
        }

        /// <summary>
        /// Runs the statement text in String_Global as a non-query inside a ReadCommitted
        /// transaction named "InsertarGlobal", and returns true after it commits. The caller builds
        /// the whole statement, so every value inside it must already be written as SQL text. On
        /// failure the full exception text is shown, the transaction is rolled back, and false is
        /// returned.
        /// </summary>
        public bool Insertar(string String_Global)
        {
            cnn = new System.Data.SqlClient.SqlConnection();
            cnn = ser.Abrir();

            System.Data.SqlClient.SqlCommand cmd = cnn.CreateCommand();

            strAhora = Conversions.ToString(DateTime.Parse(Conversions.ToString(DateAndTime.Now), formato));
            strFecha = strAhora;

            System.Data.SqlClient.SqlTransaction tran = cnn.BeginTransaction(System.Data.IsolationLevel.ReadCommitted, "InsertarGlobal");

            //parece que es asignar las transacciones al comando sql
            cmd.Connection = cnn;
            cmd.Transaction = tran;

            try
            {
                sql = "";
                sql = String_Global;

                cmd.CommandText = sql;
                cmd.ExecuteNonQuery();
                tran.Commit();

                return true;

            }
            catch (Exception ex)
            {
                Interaction.MsgBox(ex.ToString());
                // False is returned whether or not the rollback succeeds.
                try
                {
                    tran.Rollback("InsertarGlobal");
                }
                catch (System.Data.SqlClient.SqlException ex2)
                {
                    System.Data.SqlClient.SqlException excSQL = ex2;
                    if (!(tran.Connection == null))
                    {
                        return false;
                    }
                }

                return false;
            }
            finally
            {
                ser.Cerrar(ref cnn);
            }
        }

        //esta funcion convierte una fecha tipo string a formato de fecha mm/dd/yyyy
        //segunda vez para los reportes
        public string MMddyyyy(string fecha_como_string)
        {
            // Parses the text three times with Conversions.ToDate under the current culture, then
            // joins month, day and year with slashes. Month and day are padded to two digits, so
            // day 5 of month 3 gives "03/05/" plus the four-digit year. Text that is not a date
            // throws to the caller.
            string res;
            res = Strings.Format(Conversions.ToDate(fecha_como_string), "MM") + "/";
            res = res + Strings.Format(Conversions.ToDate(fecha_como_string), "dd") + "/";
            res = res + Strings.Format(Conversions.ToDate(fecha_como_string), "yyyy");
            return res;
        }

        //esta funcion convierte una fecha tipo string a formato de fecha dd/mm/yyyy
        //segunda vez para los reportes
        public string ddMMyyyy(string fecha_como_string)
        {
            // Works like MMddyyyy with the day first, so day 5 of month 3 gives "05/03/" plus the
            // year.
            string res;
            res = Strings.Format(Conversions.ToDate(fecha_como_string), "dd") + "/";
            res = res + Strings.Format(Conversions.ToDate(fecha_como_string), "MM") + "/";
            res = res + Strings.Format(Conversions.ToDate(fecha_como_string), "yyyy");
            return res;
        }

        /// <summary>
        /// Builds day/month/year hour:minute:second from the clock without zero padding, so hour 9,
        /// minute 5 and second 7 appear as "9:5:7". The pieces are also left in strHoy, strAhora
        /// and strFechaHora.
        /// </summary>
        public string fechahora()
        {
            //Obtenemos la hora actual del sistema
            strAhora = DateAndTime.Now.Hour + ":" + DateAndTime.Now.Minute + ":" + DateAndTime.Now.Second;
            strHoy = DateAndTime.Now.Day + "/" + DateAndTime.Now.Month + "/" + DateAndTime.Now.Year;
            //Juntamos la hora y la fecha
            strFechaHora = strHoy + " " + strAhora;
            return strFechaHora;
        }

        //esta funcion es parecida a la de arriba pero a diferencia de esta muestra el valor maximo de un campo de una tabla
        public long Maximo(string nombre_campo, string nombre_tabla)
        {
            // Returns the MAX of the column over the whole table, with no company filter. An empty
            // table gives NULL, whose conversion to long throws and is answered with 0, so 0 means
            // either no rows or a maximum of 0. A failing query, such as an unknown column, is
            // shown in a message box and also gives 0.
            ser = new BD.ABD();
            cnn = ser.Abrir();

            sql = "";
            sql = "SELECT MAX(" + nombre_campo + ") AS MAXIMO FROM " + nombre_tabla + "";

            try
            {
                //Carga en memoria la tabla indicada de la Base de Datos
                cmd = new System.Data.SqlClient.SqlCommand(sql, cnn);

                dr = cmd.ExecuteReader();
                try
                {
                    while (dr.Read())
                    {
                        // MAX always yields one row, so the loop body runs once and returns. The
                        // finally closes the reader and connection before the value leaves.
                        return Conversions.ToLong(dr["MAXIMO"]);
                    }
                }
                catch (Exception ex)
                {
                    Exception e = ex;
                    return 0;
                }
                finally
                {
                    //cierra la conexion
                    dr.Close();
                    ser.Cerrar(ref cnn);
                }
            }
            catch (Exception ex)
            {
                Interaction.MsgBox(ex.ToString());
            }

            return 0;
        }
        //esta funcion es parecida a la de arriba pero a diferencia de esta muestra el valor maximo de un campo de una tabla
        public string UltimoAsiento(string nombre_campo_a_buscar_maximo, string nombre_tabla, string codigo_empresa, string nombre_campo_empresa = "CODEMPRESA")
        {
            // Returns as text the highest value of the column among the company's rows. The
            // company is bound as @empresa and matched against nombre_campo_empresa, which is
            // CODEMPRESA unless the caller names another. A company with no rows gives NULL, which
            // fails to convert and yields "0". Errors from ExecuteReader, such as an unknown
            // column, happen outside the try and reach the caller.
            ser = new BD.ABD();
            cnn = ser.Abrir();

            sql = "";
            sql = "SELECT MAX(" + nombre_campo_a_buscar_maximo + ") AS maximo FROM " + nombre_tabla + " WHERE  " + nombre_campo_empresa + " = @empresa";

            //Carga en memoria la tabla indicada de la Base de Datos
            cmd = new System.Data.SqlClient.SqlCommand(sql, cnn);
            // A null company is sent as an empty string.
            cmd.Parameters.AddWithValue("@empresa", codigo_empresa ?? "");
            dr = cmd.ExecuteReader();
            try
            {
                dr.Read();
                return Conversions.ToString(dr["maximo"]);
            }
            catch (Exception ex)
            {
                Exception e = ex;
                return Conversions.ToString(0);
            }
            finally
            {
                //cierra la conexion
                dr.Close();
                ser.Cerrar(ref cnn);
            }
        }

        public bool FechaEnPeriodo(string Fecha_A_Analizar, long Codgio_Empresa)
        {
            string Fecha_Inicio, Fecha_Fin;
            // Each bound comes from its own CONPARAMETRO query, which opens and closes its own
            // connection.
            Fecha_Inicio = Periodo_Fecha_Inicio(Codgio_Empresa);
            Fecha_Fin = Periodo_Fecha_Fin(Codgio_Empresa);

            DateTime FI, FF, FA;
            FI = Conversions.ToDate(Fecha_Inicio);
            FF = Conversions.ToDate(Fecha_Fin);
            FA = Conversions.ToDate(Fecha_A_Analizar);

            // Both ends are inclusive, so a date equal to the period's start or end returns true.
            // All three texts were read as dates with the current culture.
            if (DateTime.Compare(FA, FI) >= 0 && DateTime.Compare(FA, FF) <= 0)
                return true;
            else
            {
                return false;
            }
        }

        //esta funcion es parecida a la de arriba pero a diferencia de esta muestra el valor maximo de un campo de una tabla
        public long MaximoMas1(string nombre_campo, string nombre_tabla, System.Data.SqlClient.SqlConnection numcnn)
        {
            // Returns one more than the column's maximum over the whole table, so a maximum of 41
            // gives 42. It uses the caller's connection numcnn and leaves it open, closing only
            // the reader. The command carries no transaction, so numcnn must not have a pending
            // local transaction. If reading or adding fails, the starting value 1 is returned.
            long resultado = 1;
            ser = new BD.ABD();

            sql = "";
            sql = "SELECT MAX(" + nombre_campo + ") AS maximo FROM " + nombre_tabla + "";

            //Carga en memoria la tabla indicada de la Base de Datos
            cmd = new System.Data.SqlClient.SqlCommand(sql, numcnn);

            dr = cmd.ExecuteReader();
            try
            {
                dr.Read();
                resultado = Conversions.ToLong(Operators.AddObject(dr["maximo"], 1));
                return resultado;
            }
            catch (Exception ex)
            {
                Exception e = ex;
                return resultado;
            }
            finally
            {
                dr.Close();
            }
        }
        public string AsientoDeDonde(long Codigo_De_Empresa, long Codigo_De_Asiento)
        {
            // Finds which module an accounting entry belongs to by looking for its CODASIENTO
            // first in CONCOMPRAS and then in CONVENTAS. The answer has a leading space, "
            // Compras" or " Ventas". When neither table holds a nonzero code for the entry the
            // result stays null, and an error outside the inner reads gives " ".
            string resultado = null;
            string codigo;
            ser = new BD.ABD();
            cnn = ser.Abrir();
            try
            {
                sql = "";
                sql = "select isnull(COM.CODconCOMPRA, 0) AS Resultado from concompras com where  com.codempresa = " + Conversions.ToString(Codigo_De_Empresa) + " AND com.CODASIENTO = " + Conversions.ToString(Codigo_De_Asiento) + "";
                cmd = new System.Data.SqlClient.SqlCommand(sql, cnn);

                dr = cmd.ExecuteReader();
                try
                {

                    dr.Read();
                    codigo = Conversions.ToString(dr["Resultado"]);
                    // isnull turns a NULL code into 0, which counts as not found. With no row,
                    // reading the column throws; the catch closes the reader and the search moves
                    // on to sales.
                    if (!(codigo.CompareTo("") == 0) && !(Conversions.ToDouble(codigo) == 0d))
                    {
                        resultado = " Compras";
                        // Returning here still runs the outer finally, which releases the
                        // connection.
                        return resultado;
                    }
                }
                catch (Exception ex)
                {
                    Exception e = ex;
                    dr.Close();
                }
                dr.Close();

                sql = "";
                sql = "select isnull(CON.CODCONVENTA, 0) AS Resultado from CONVENTAS CON where  CON.CODEMPRESA = " + Conversions.ToString(Codigo_De_Empresa) + " AND CON.CODASIENTO = " + Conversions.ToString(Codigo_De_Asiento) + "";
                cmd = new System.Data.SqlClient.SqlCommand(sql, cnn);

                dr = cmd.ExecuteReader();
                try
                {

                    dr.Read();
                    codigo = Conversions.ToString(dr["Resultado"]);
                    if (!(codigo.CompareTo("") == 0) && !(Conversions.ToDouble(codigo) == 0d))
                    {
                        resultado = " Ventas";
                        return resultado;
                    }
                }
                catch (Exception ex)
                {
                    Exception e = ex;
                    dr.Close();
                }
            }
            catch (Exception ex)
            {
                Exception e = ex;
                resultado = " ";
            }
            finally
            {
                ser.Cerrar(ref cnn);
            }

            return resultado;

        }

        public System.Data.SqlClient.SqlDataReader usuario(string nombre_usuario, string password, long codigo_empresa)
        {
            // Returns an open reader for the user row matching name, password and company. Name
            // and password are bound as parameters, while the company is written quoted into the
            // text. The columns are aliased codigo, empresa, usuario, password, nivel and
            // codsucursalpertenece. A login with no match gives a reader with no row, and closing
            // the reader releases the connection.
            ser = new BD.ABD();
            cnn = ser.Abrir();

            sql = "";
            sql = "SELECT CODUSUARIO AS codigo, CODEMPRESA AS empresa, rtrim(DESUSUARIO) AS usuario, rtrim(PASSUSUARIO) as password, NIVELCUENTA as nivel,codsucursalpertenece FROM USUARIO WHERE DESUSUARIO = @usuario AND PASSUSUARIO = @password AND CODEMPRESA = '" + Conversions.ToString(codigo_empresa) + "'";

            //Carga en memoria la tabla indicada de la Base de Datos
            cmd = new System.Data.SqlClient.SqlCommand(sql, cnn);
            cmd.Parameters.AddWithValue("@usuario", nombre_usuario ?? "");
            cmd.Parameters.AddWithValue("@password", password ?? "");

            dr = cmd.ExecuteReader(System.Data.CommandBehavior.CloseConnection);
            return dr;
        }
        //esta funcion es parecida a la de arriba pero a diferencia de esta muestra el valor maximo de un campo de una tabla
        public long Validar_Tabla_Sin_Empresa(string nombre_campo, string nombre_tabla, string campo_buscado, string variable_ingresada)
        {
            // Returns the MAX of nombre_campo over rows whose campo_buscado equals the value,
            // across all companies. Matching rows whose largest value is 4 give 4. With no match
            // MAX is NULL, the conversion fails, and 0 comes back.
            ser = new BD.ABD();
            cnn = ser.Abrir();

            sql = "";
            sql = "SELECT MAX(" + nombre_campo + ") AS maximo FROM " + nombre_tabla + " where " + campo_buscado + " = @valor";

            //Carga en memoria la tabla indicada de la Base de Datos
            cmd = new System.Data.SqlClient.SqlCommand(sql, cnn);
            cmd.Parameters.AddWithValue("@valor", variable_ingresada ?? "");

            dr = cmd.ExecuteReader();
            try
            {
                dr.Read();
                return Conversions.ToLong(dr["maximo"]);
            }
            catch (Exception ex)
            {
                Exception e = ex;
                return 0L;
            }
            finally
            {
                //cierra la conexion
                dr.Close();
                ser.Cerrar(ref cnn);
            }
        }

        public string Periodo_Fecha_Inicio(long Codigo_de_Empresa)
        {
            // Returns the company's INICIO from CONPARAMETRO as text, in the layout
            // Conversions.ToString gives under the current culture. Callers place that text
            // between quotes in SQL or read it back with Conversions.ToDate, so both must accept
            // that layout. A company with no row gives "0".
            ser = new BD.ABD();
            cnn = ser.Abrir();

            sql = "";
            sql = "SELECT INICIO AS valor FROM CONPARAMETRO WHERE CODEMPRESA = " + Conversions.ToString(Codigo_de_Empresa) + "";

            cmd = new System.Data.SqlClient.SqlCommand(sql, cnn);

            dr = cmd.ExecuteReader();
            try
            {
                dr.Read();
                return Conversions.ToString(dr["valor"]);
            }
            catch (Exception ex)
            {
                Exception e = ex;
                return Conversions.ToString(0);
            }
            finally
            {
                //cierra la conexion
                dr.Close();
                ser.Cerrar(ref cnn);
            }

        }
        public string Periodo_Fecha_Fin(long Codigo_de_Empresa)
        {
            // Runs the same lookup for the end of the period, read from Fin; a company with no row
            // gives "0".
            ser = new BD.ABD();
            cnn = ser.Abrir();

            sql = "";
            sql = "SELECT Fin AS valor FROM CONPARAMETRO WHERE CODEMPRESA = " + Conversions.ToString(Codigo_de_Empresa) + "";

            cmd = new System.Data.SqlClient.SqlCommand(sql, cnn);
            dr = cmd.ExecuteReader();
            try
            {
                dr.Read();
                return Conversions.ToString(dr["valor"]);
            }
            catch (Exception ex)
            {
                Exception e = ex;
                return Conversions.ToString(0);
            }
            finally
            {
                //cierra la conexion
                dr.Close();
                ser.Cerrar(ref cnn);
            }

        }

        public string Cantidad_De_Registros_Sin_Empresa(string Campo_a_Buscar_Cantidad)
        {
            // Counts the non-null values of the given column in the SISTEMAS table, whatever
            // column is passed; "*" counts every row. The count comes back as text, or "0" on
            // failure.
            ser = new BD.ABD();
            cnn = ser.Abrir();

            sql = "";
            sql = "SELECT COUNT(" + Campo_a_Buscar_Cantidad + ") as CANTIDAD FROM SISTEMAS";

            cmd = new System.Data.SqlClient.SqlCommand(sql, cnn);
            dr = cmd.ExecuteReader();
            try
            {
                dr.Read();
                return Conversions.ToString(dr["CANTIDAD"]);
            }
            catch (Exception ex)
            {
                Exception e = ex;
                return Conversions.ToString(0);
            }
            finally
            {
                //cierra la conexion
                dr.Close();
                ser.Cerrar(ref cnn);
            }
        }

        /// <summary>
        /// Splits "r,g,b" text and returns the first number. Characters gather in cargando; at a
        /// comma the pending text becomes red or green, and posicion is pushed past the comma so
        /// the next character is appended in the same pass. For "10,20,30", "10" becomes red at the
        /// first comma, "20" becomes green at the second, and "30" becomes blue at the last
        /// character, so 10 is returned. Empty text returns 0.
        /// </summary>
        public int ColorRed(string objeto)
        {
            try
            {
                rojo = 0;
                verde = 0;
                azul = 0;
                cual = 1;
                cargando = "";
                //se supone que este for es para revisar cada valor de objeto.sustring

                for (posicion = 0; posicion <= Strings.Len(objeto) - 1; posicion++)
                {
                    if (objeto.Substring(posicion, 1).CompareTo(",") == 0)
                    {
                        switch (cual)
                        {
                            case 2:
                                {
                                    verde = Conversions.ToInteger(cargando);
                                    cargando = "";
                                    cual = 3;
                                    posicion += 1;
                                    break;
                                }

                            case 1:
                                {
                                    rojo = Conversions.ToInteger(cargando);
                                    cargando = "";
                                    cual = 2;
                                    posicion += 1;
                                    break;
                                }
                        }

                    }

                    // Text that ends right after a comma, such as "10,", makes this Substring run
                    // past the end and throw. The catch then returns what was parsed, 10 for red.
                    cargando = cargando + objeto.Substring(posicion, 1);
                    if (posicion == Strings.Len(objeto) - 1)
                    {
                        azul = Conversions.ToInteger(cargando);
                        cargando = "";
                        cual = 0;
                        posicion += 1;
                    }
                }

                return rojo;
            }
            catch (Exception ex)
            {
                Exception e = ex;
                return rojo;
            }
        }

        /// <summary>
        /// Uses the same parse as ColorRed and returns green. A failure returns green as it stood,
        /// so "x,5,6" gives 0, because converting "x" throws before green is set.
        /// </summary>
        public int ColorGreen(string objeto)
        {
            try
            {
                rojo = 0;
                verde = 0;
                azul = 0;
                cual = 1;
                cargando = "";
                for (posicion = 0; posicion <= Strings.Len(objeto) - 1; posicion++)
                {
                    if (objeto.Substring(posicion, 1).CompareTo(",") == 0)
                    {
                        switch (cual)
                        {
                            case 2:
                                {
                                    verde = Conversions.ToInteger(cargando);
                                    cargando = "";
                                    cual = 3;
                                    posicion += 1;
                                    break;
                                }

                            case 1:
                                {
                                    rojo = Conversions.ToInteger(cargando);
                                    cargando = "";
                                    cual = 2;
                                    posicion += 1;
                                    break;
                                }
                        }

                    }

                    cargando = cargando + objeto.Substring(posicion, 1);
                    if (posicion == Strings.Len(objeto) - 1)
                    {
                        azul = Conversions.ToInteger(cargando);
                        cargando = "";
                        cual = 0;
                        posicion += 1;
                    }
                }

                return verde;
            }
            catch (Exception ex)
            {
                Exception e = ex;
                return verde;
            }
        }

        /// <summary>
        /// Uses the same parse again and returns blue, which is set only when the last character is
        /// reached.
        /// </summary>
        public int ColorBlue(string objeto)
        {
            try
            {
                rojo = 0;
                verde = 0;
                azul = 0;
                cual = 1;
                cargando = "";
                for (posicion = 0; posicion <= Strings.Len(objeto) - 1; posicion++)
                {
                    if (objeto.Substring(posicion, 1).CompareTo(",") == 0)
                    {
                        switch (cual)
                        {
                            case 2:
                                {
                                    verde = Conversions.ToInteger(cargando);
                                    cargando = "";
                                    cual = 3;
                                    posicion += 1;
                                    break;
                                }

                            case 1:
                                {
                                    rojo = Conversions.ToInteger(cargando);
                                    cargando = "";
                                    cual = 2;
                                    posicion += 1;
                                    break;
                                }
                        }

                    }

                    cargando = cargando + objeto.Substring(posicion, 1);
                    if (posicion == Strings.Len(objeto) - 1)
                    {
                        azul = Conversions.ToInteger(cargando);
                        cargando = "";
                        cual = 0;
                        posicion += 1;
                    }
                }

                return azul;
            }
            catch (Exception ex)
            {
                Exception e = ex;
                return azul;
            }
        }

        public System.Data.SqlClient.SqlDataReader BuscarMovimiento(long codigo_empresa, int orden, string nombre_campo_Codigo = "", string nombre_campo_NumCodigo = "", string nombre_campo_Descripcion = "", string nombre_campo_Order = "", string nombre_tabla = "", string nombre_campo_empresa = "")
        {
            // Purchase search reader without a period limit, with the same three Orden cases as
            // BuscarMovimientoCompra. The company is written as quoted text, and case 2 reads any
            // caller-named table with no LC alias needed. An Orden outside 1 to 3 leaves the text
            // empty and ExecuteReader throws, and closing the reader releases the connection.
            ser = new BD.ABD();
            cnn = ser.Abrir();

            sql = "";
            switch (orden)
            {
                case 1:

                    {

                        //SACAR COMPRAS
                        sql = "SELECT CODPROVEEDOR AS Codigo, RTRIM(APELLIDO)+', '+ RTRIM(NOMBRE) AS Descripcion FROM PROVEEDOR WHERE EXISTS(SELECT * FROM CONCOMPRAS WHERE CONCOMPRAS.CODPROVEEDOR = PROVEEDOR.CODPROVEEDOR AND CONCOMPRAS.CODEMPRESA = '" + Conversions.ToString(codigo_empresa) + "') AND CODEMPRESA = '" + Conversions.ToString(codigo_empresa) + "' GROUP BY CODPROVEEDOR, APELLIDO, NOMBRE ORDER BY APELLIDO, NOMBRE";

                        break;
                    }
                case 2:
                    {
                        //SACA BUSCAR CONTABLE
                        sql = "SELECT " + nombre_campo_Codigo + " AS Codigo, " + nombre_campo_NumCodigo + " AS NumCodigo," + nombre_campo_Descripcion + " as Descripcion, " + nombre_campo_Order + " AS Orden  FROM " + nombre_tabla + " WHERE " + nombre_campo_empresa + "= '" + Conversions.ToString(codigo_empresa) + "' ORDER BY " + nombre_campo_NumCodigo + "";
                        break;
                    }
                case 3:
                    {
                        sql = "SELECT FECCOMPROBANTE  FROM CONCOMPRAS WHERE codempresa = '" + Conversions.ToString(codigo_empresa) + "' GROUP BY FECCOMPROBANTE ORDER BY FECCOMPROBANTE";
                        break;
                    }
            }


            //Carga en memoria la tabla indicada de la Base de Datos
            cmd = new System.Data.SqlClient.SqlCommand(sql, cnn);

            dr = cmd.ExecuteReader(System.Data.CommandBehavior.CloseConnection);

            return dr;
        }

        public System.Data.SqlClient.SqlDataReader ConBuscar(string nombre_campo_codigo, string nombre_campo_descripcion, string nombre_tabla, int Orden = 0)
        {
            // Returns a reader of Codigo and Descripcion over the whole named table, with no
            // company filter. Rows are ordered by code for Orden 0 or by description for Orden 1;
            // other values leave the text empty and ExecuteReader throws.
            ser = new BD.ABD();
            cnn = ser.Abrir();

            sql = "";
            switch (Orden)
            {
                case 0:
                    {
                        sql = "SELECT " + nombre_campo_codigo + " as Codigo, " + nombre_campo_descripcion + " AS Descripcion FROM " + nombre_tabla + "   ORDER BY  " + nombre_campo_codigo + "";
                        break;
                    }


                case 1:
                    {
                        sql = "SELECT " + nombre_campo_codigo + " as Codigo, " + nombre_campo_descripcion + " AS Descripcion FROM " + nombre_tabla + " ORDER BY " + nombre_campo_descripcion + "";
                        break;
                    }


            }
            //Carga en memoria la tabla indicada de la Base de Datos
            cmd = new System.Data.SqlClient.SqlCommand(sql, cnn);

            dr = cmd.ExecuteReader(System.Data.CommandBehavior.CloseConnection);

            return dr;
        }

        public System.Data.SqlClient.SqlDataReader Buscar(string nombre_campo_codigo, string nombre_campo_numcodigo, string nombre_campo_descripcion, string nombre_tabla, string cod_empresa, int Orden = 0)
        {
            // Company-scoped search reader: the company is bound as @empresa against a column that
            // must be named CODEMPRESA. Rows come back as Codigo, NumCodigo and Descripcion,
            // sorted by code for Orden 0, by description for 1 or by NumCodigo for 2. A null
            // company is sent as an empty string, and any other Orden leaves the text empty so
            // ExecuteReader throws.
            ser = new BD.ABD();
            cnn = ser.Abrir();

            sql = "";
            switch (Orden)
            {
                case 0:
                    {
                        sql = "SELECT " + nombre_campo_codigo + " as Codigo, " + nombre_campo_numcodigo + " as NumCodigo, " + nombre_campo_descripcion + " AS Descripcion FROM " + nombre_tabla + " WHERE CODEMPRESA = @empresa ORDER BY " + nombre_campo_codigo + "";
                        break;
                    }


                case 1:
                    {
                        sql = "SELECT " + nombre_campo_codigo + " as Codigo, " + nombre_campo_numcodigo + " as NumCodigo, " + nombre_campo_descripcion + " AS Descripcion FROM " + nombre_tabla + " WHERE CODEMPRESA = @empresa ORDER BY " + nombre_campo_descripcion + "";
                        break;
                    }


                case 2:
                    {
                        sql = "SELECT " + nombre_campo_codigo + " as Codigo, " + nombre_campo_numcodigo + " as NumCodigo, " + nombre_campo_descripcion + " AS Descripcion FROM " + nombre_tabla + " WHERE CODEMPRESA = @empresa ORDER BY " + nombre_campo_numcodigo + "";
                        break;
                    }

            }
            //Carga en memoria la tabla indicada de la Base de Datos
            cmd = new System.Data.SqlClient.SqlCommand(sql, cnn);
            cmd.Parameters.AddWithValue("@empresa", cod_empresa ?? "");

            dr = cmd.ExecuteReader(System.Data.CommandBehavior.CloseConnection);

            return dr;
        }
    }
}
