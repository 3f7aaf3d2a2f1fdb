/*
 * Adds database helpers for Windows Forms screens to the Funcion class. They save and update
 * module rows in transactions, test whether a code exists, wire code and range text boxes to
 * lookups, convert an article cost between currencies, and open readers for purchase and sale
 * searches. The methods that query directly take their connection from ser.Abrir and keep the
 * command, reader and SQL text in the shared fields declared in Funcion.cs, so one instance must
 * not run two of them at once. The text-box helpers create a fresh Funcion for their lookups and
 * return "0" when there is nothing to report, or a message for the caller to show. The three
 * search methods hand back a reader opened with CloseConnection; the other querying methods end by
 * calling ser.Cerrar.
 */
using System;
using System.Windows.Forms;
using BD;
using System.Data;
using System.Data.SqlClient;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System.Globalization;

namespace Funcion
{
	public partial class Funcion
	{
        #region Metodos para la pantalla de Modulos
	    /// <summary>
	    /// Adds one MODULOS row inside a ReadCommitted transaction named "InsertarModulos" and
	    /// returns true once it commits. Any exception leads to a rollback attempt and false, so
	    /// every kind of failure gives the caller the same answer.
	    /// </summary>
	    public bool InsertarModulo(long Codigo_De_Modulo, long Codigo_De_Sistemas, string Descripcion_De_Modulo, long Codigo_De_Usuario, long Codigo_De_Empresa) 
        {
	        //objeto de la clase ABD
	        ser = new ABD();

	        //objeto para conectar a la base de datos 
	        cnn = new SqlConnection();

	        //Se abre la conexion a la base de datos
	        cnn = ser.Abrir();
	        // BeginTransaction below needs the connection from ser.Abrir to be open already. The
	        // command must carry that transaction, because SqlClient refuses to run a command
	        // without it while the connection has a pending local transaction.
	        SqlCommand cmd1 = cnn.CreateCommand();

	        //Declara un objeto del tipo SqlTransaction 
            SqlTransaction trans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarModulos");
	        //Se le asigna una conexion
	        cmd1.Connection = cnn;

	        //Se incluye la clase de SqlTransaction al objeto.
	        cmd1.Transaction = trans;
	        //Control de error para saber que ejecutar si hay un error.
	        try {
                // CONSULTA PARA INGRESAR 
	            sql = "";
	            // The codes are long values, so concatenation can only place digits in the text.
	            // The free-text description is bound as @DESMODULO instead, so quotes inside it
	            // reach the column unchanged. FECGRA takes the server clock through GETDATE().
	            sql = "INSERT INTO MODULOS(CODMODULO, CODSISTEMAS, CODEMPRESA, DESMODULO, USUARIO, FECGRA) " + " VALUES (" + Codigo_De_Modulo + ", " + Codigo_De_Sistemas + ", " + Codigo_De_Empresa + ", " + "@DESMODULO, " + Codigo_De_Usuario + ", " + "GETDATE())";
                //se ejecuta la instrucsion insert
                cmd1.CommandText = sql;
                // A null description is stored as an empty string, not as NULL.
                cmd1.Parameters.AddWithValue("@DESMODULO", (object)Descripcion_De_Modulo ?? "");
	            cmd1.ExecuteNonQuery();
                //instruccion para guardar
	            trans.Commit();
	            //se retorna verdadera si se realizo el ingreso
                return true;
	        } catch (Exception e) {
	            // The rollback names the same transaction given to BeginTransaction. Whether the
	            // rollback succeeds or throws, this catch returns false.
	            try {
	                trans.Rollback("InsertarModulos");
	            } catch (SqlException ex) {
	                if ((trans.Connection != null)) {
	                    return false;
	                }
	            }
	            return false;
	        } finally {
	            //se cierra la conexion a la base de datos
	            ser.Cerrar(ref cnn);
	            ser.Cerrar(ref cnn);
	        }
	    }
	    /// <summary>
	    /// Rewrites the nine permission flags and FECGRA of the row matched by module, system and
	    /// user, inside a transaction named "UpdateModulo". SELECT, INSERT, UPDATE, DELETE, PRINT
	    /// and DESC are bracketed so these reserved words can serve as column names. The method
	    /// uses the ser field without creating one, so it relies on the constructor having set it.
	    /// </summary>
	    public bool ModificarModulos(long Codigo_De_Modulo, long Codigo_De_Sistemas, long Codigo_De_Usuario, int ModSelect, int ModInsert, int ModUpdate, int ModDelete, int ModPrint, int ModVencidas, int ModLimiteCredito, int ModDesc, int ModAnular, long Codigo_De_Empresa) 
	    {
	        //objeto para conectar a la base de datos
	        cnn = new SqlConnection();

	        //se abre la conexion a la base de datos
	        cnn = ser.Abrir();
	        SqlCommand cmd1 = cnn.CreateCommand();

            // The current time is turned to text, parsed back with the es-PY culture in formato,
            // and turned to text again. That final text is written quoted into FECGRA, so the
            // server has to accept the date layout the process's current culture produces.
            strAhora = Conversions.ToString(DateTime.Parse(Conversions.ToString(DateAndTime.Now), formato));
	        strFecha = strAhora;
	        //Declara un objeto del tipo SqlTransaction
            SqlTransaction trans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "UpdateModulo");
	        //Se le asigna una conexion
	        cmd1.Connection = cnn;

	        //Se incluye la clase de SqlTransaction al objeto.
	        cmd1.Transaction = trans;
	        //Control de error para saber que ejecutar si hay un error.
	        try {
	            //CONSULTA PARA ACTUALIZAR LOS DATOS DE MODULO
	            sql = "UPDATE MODULOS SET [SELECT] = " + ModSelect + ", [INSERT] = " + ModInsert + ", [UPDATE] = " + ModUpdate + ", [DELETE] = " + ModDelete + ", [PRINT] = " + ModPrint + ", " + "VENCIDAS = " + ModVencidas + ", LIMITECREDITO = " + ModLimiteCredito + ", [DESC] = " + ModDesc + ", " + "ANULAR = " + ModAnular + ", FECGRA = '" + strFecha + "' " + "WHERE CODMODULO = " + Codigo_De_Modulo + " AND CODSISTEMAS = " + Codigo_De_Sistemas + " AND USUARIO = " + Codigo_De_Usuario + "";
                //se ejecuta la instruccion update
                cmd1.CommandText = sql;
	            // The affected-row count is not checked, so an update that matches no row still
	            // commits and returns true.
	            cmd1.ExecuteNonQuery();

                //instruccion para guardar
	            trans.Commit();
	            //se retorna verdadera si se realizo la actualizacion
	            return true;
	        } catch (Exception e) {
	            try {
	                trans.Rollback("UpdateModulo");
	            } catch (SqlException ex) {
	                if ((trans.Connection != null)) {
	                    return false;
	                }
	            }
	            return false;
	        } finally {
	            //se cierra la conexion a la base de datos
	            ser.Cerrar(ref cnn);
	            ser.Cerrar(ref cnn);
	        }
	    }
	    #endregion
        #region Metodos para validar datos en las tablas
        /// <summary>
        /// Answers whether at least one row of nombre_tabla has campo_buscado equal to the entered
        /// value for the given company. Table and column names are spliced into the text, while the
        /// value and company travel as parameters. The CASE turns the count into text: a count of 0
        /// gives 'False' and false, and a count of 3 gives 'True' and true.
        /// </summary>
        public bool Validar_Tabla_cod_string(string nombre_campo, string nombre_tabla, string campo_buscado, string variable_ingresada, string codigo_empresa)
        {
            var valor = default(bool);
            ser = new ABD();
            cnn = ser.Abrir();
            this.sql = "";
            this.sql = "select case when (select count(*) from " + nombre_tabla + " where " + campo_buscado + 
                       " = @valor AND codempresa = @empresa ) <= 0  then 'False' " +
                       "when (select count(*) from " + nombre_tabla + " where " + campo_buscado + " = @valor" + 
                       " AND codempresa = @empresa ) > 0  then 'True' end as Existe";
            try {
                cmd = new SqlCommand(sql, cnn);
                cmd.Parameters.AddWithValue("@valor", (object)variable_ingresada ?? "");
                // A null company is sent as DBNull. Since codempresa = NULL never matches, the
                // count is 0 and the answer is false.
                cmd.Parameters.AddWithValue("@empresa", (object)codigo_empresa ?? DBNull.Value);
                dr = cmd.ExecuteReader();

                // Any error while reading, such as an empty result or an unexpected type, is
                // swallowed and valor keeps its default of false. The reader and the connection
                // are closed here either way.
                try {
                    dr.Read();
                    if ((string)dr["Existe"] == "True") {
                        valor = true;
                    } else {
                        valor = false;
                    }
                } catch (Exception ex) {
                } finally {
                    dr.Close();
                    ser.Cerrar(ref cnn);
                }
            } finally {
            }

            return valor;
        }
	    /// <summary>
	    /// Appends the company number after the caller's WHERE text and a space, so sentencia_where
	    /// must end where a number completes it: "CODEMPRESA =" with 5 yields "WHERE CODEMPRESA =
	    /// 5". A result with no rows leaves the answer false.
	    /// </summary>
	    public bool Validar_NumCodigo(string nombre_campo_codigo, string nombre_tabla, string sentencia_where, long codigo_empresa) 
	    {
	        var valor = default(bool);
	        //objeto de la clase ABD
	        ser = new ABD();
	        //se establece la conexion a la base de datos
	        cnn = ser.Abrir();
	        //Establesco si es que existe el NumCodigo
	        sql = "SELECT RTRIM(" + nombre_campo_codigo + ") AS CODIGO " + " FROM " + nombre_tabla + " WHERE " + sentencia_where + " " + codigo_empresa + "";
	        try {
	            cmd = new SqlCommand(sql, cnn);
	            dr = cmd.ExecuteReader();

	            try {
	                while (dr.Read()) {
	                    // The late-bound comparison reads the trimmed code text as a number. "12"
	                    // is greater than 0 and gives true, while "0" gives false. Non-numeric
	                    // text throws, and the catch shows it in a message box, leaving false.
	                    if (Operators.ConditionalCompareObjectGreater(dr["CODIGO"], 0, false)) {
	                        valor = true;
	                    } else {
	                        valor = false;
	                    }
	                    // Only the first row decides the result.
	                    break;
                    }
	            } catch (Exception ex) {
	                MessageBox.Show(ex.ToString());
                } finally {
	                dr.Close();
	                ser.Cerrar(ref cnn);
	            }
	        } finally {
	        }

	        return valor;
	    }
        #endregion
        #region Metodos Para generar un Numero de Codigo Automatico al Tabula<<<<tabIndex
        //botongrabar   = Nombre del boton guardar
        //textbox       = Nombre del Campo Numero de codigo
        //textboxTabu   = Nombre del Campo al que se va a desplazar el foco
	    public string crear_validated_codigo(ref Button BotonGrabar, ref TextBox textbox_codigo, ref TextBox textbox_siguiente, string nombre_campo_codigo, string nombre_tabla, string nombre_campo_numcodigo, string codigo_empresa)
	    {
            // Acts only when the save button is enabled, its text is exactly "&Grabar" and the
            // code box is not blank; otherwise it returns "0" and changes nothing. A zero from
            // Validar_Tabla is taken as an unused code: focus moves to textbox_siguiente and
            // "Código Nuevo!!!" is returned. Any other result clears the code box, refocuses it
            // and returns "Código Existe..!!!".
            string valor = "0";
            Funcion myfuncion = new Funcion();
	        if (BotonGrabar.Enabled && textbox_codigo.Text.Trim() != "") {
                if (BotonGrabar.Text == "&Grabar")
                {
                    if (myfuncion.Validar_Tabla(nombre_campo_codigo, nombre_tabla, nombre_campo_numcodigo, textbox_codigo.Text, codigo_empresa) == 0) {
                        valor = "Código Nuevo!!!";
                        textbox_siguiente.Focus();
                    } else {
                        valor = "Código Existe..!!!";
	                    textbox_codigo.Text = "";
	                    textbox_codigo.Focus();
	                }
	            }
	        }

	        return valor;
	    }

        //botondefoco   = Nombre del boton guardar
        //textbox       = Nombre del Campo Numero de codigo
        //campodescrip  = Nombre del Campo descrpicion
	    public string validacion_codigo_tabla_dependiente(ref Button BotonGrabar, ref TextBox textbox_codigo, ref Label label_descripcion, string nombre_campo_codigo, string nombre_tabla, string nombre_campo_descripcion, string nombre_campo_numcodigo, string codigo_empresa)
	    {
	        // Checks codes that must already exist. The lookup result is stored in the box's Tag,
	        // and a result of 0 clears the box and label, refocuses the box and returns "Codigo No
	        // Existe!!!". A nonzero result fills the label from Descripcion_Tabla, which needs
	        // codigo_empresa to convert to long. A blank box clears the label and sets Tag to 0,
	        // so later readers of Tag see it as a missing code. With the button disabled nothing
	        // changes.
	        string valor = "0";
            Funcion myfuncion = new Funcion();
            if (BotonGrabar.Enabled)
            {
                if (textbox_codigo.Text.Trim() != "")
                {
	                textbox_codigo.Tag = myfuncion.Validar_Tabla(nombre_campo_codigo, nombre_tabla, nombre_campo_numcodigo, textbox_codigo.Text, codigo_empresa);
                    // Tag is an object, so a late-bound comparison tests the boxed result against
                    // 0 numerically.
                    if (Operators.ConditionalCompareObjectEqual(textbox_codigo.Tag, 0, false)) 
                    {
	                    valor = "Codigo No Existe!!!";
	                    textbox_codigo.Text = "";
	                    label_descripcion.Text = "";
	                    textbox_codigo.Focus();
	                } else {
                        label_descripcion.Text = myfuncion.Descripcion_Tabla(nombre_campo_descripcion, nombre_tabla, nombre_campo_numcodigo, textbox_codigo.Text, Conversions.ToLong(codigo_empresa));
	                }
	            } else {
	                label_descripcion.Text = "";
	                textbox_codigo.Tag = 0;
	            }
            }

	        return valor;
	    }
        //textbox       = Nombre del Campo
        //campodescrip  = Nombre del Campo descrpicion
        public string descripcion_rango(ref TextBox textbox_rango, ref Label label_descripcion, string nombre_campo_numcodigo, string nombre_tabla, string nombre_campo_descripcion, string codigo_empresa)
	    {
            // Fills the label with the description of the code in the range box. A description of
            // "0" is read as a missing code: the label is cleared and the warning is returned. A
            // blank box clears the label and returns "0", as a found code does.
            string valor = "0";
            Funcion myfuncion = new Funcion();
	        if (textbox_rango.Text.Trim().Length > 0) {
                label_descripcion.Text = myfuncion.Descripcion_Tabla(nombre_campo_descripcion, nombre_tabla, nombre_campo_numcodigo, textbox_rango.Text, Conversions.ToLong(codigo_empresa));
                if (label_descripcion.Text == "0") {
	                label_descripcion.Text = "";
	                valor = "Codigo no existe...Verifique!!!";
	            }
	        } else {
	            label_descripcion.Text = "";
	        }
	        return valor;
	    }
        //valida_rango   = Nombre del Campo codigo rango desde
        //valida_rango2  = Nombre del Campo codigo rango hasta
        public string validacion_rango_informe(ref TextBox textbox_rango_desde, ref TextBox textbox_rango_hasta)
	    {
            // Checks that a report range does not run backwards, and only when both boxes hold
            // text. On rejection it clears and focuses the hasta box and returns the warning;
            // otherwise it returns "0".
            string valor = "0";
            Funcion myfuncion = new Funcion();
	        if (textbox_rango_desde.Text.Trim().Length != 0 & textbox_rango_hasta.Text.Trim().Length != 0) {
	            if (Information.IsNumeric(textbox_rango_desde.Text) & Information.IsNumeric(textbox_rango_hasta.Text)) {
	                // Numeric bounds are compared by value. Desde "9" with hasta "10" passes,
	                // although "9" sorts after "10" as text.
	                if ((Conversion.Val(textbox_rango_desde.Text) > Conversion.Val(textbox_rango_hasta.Text))) {
	                    valor = "El Hasta no puede ser menor al desde. Favor Verifique....";
	                    textbox_rango_hasta.Text = "";
                        textbox_rango_hasta.Focus();
	                }
	            } else {
	                // When either bound is not numeric, the texts are compared by character code.
	                // Desde "B" with hasta "A" is rejected, and so is "a" with "B", because
	                // lowercase codes lie above uppercase ones.
	                if ((Strings.StrComp(textbox_rango_desde.Text, textbox_rango_hasta.Text, CompareMethod.Binary) > 0)) {
	                    valor = "El Hasta no puede ser menor al desde. Favor Verifique....";
	                    textbox_rango_hasta.Text = "";
                        textbox_rango_hasta.Focus();
	                }
	            }
	        }
	        return valor;
	    }
	    #endregion
        #region Precio_Venta
	    /// <summary>
	    /// Converts an article cost from its currency to the report currency. For each currency it
	    /// uses the company's COTIZACION row with the latest FECHAMOVIMIENTO, and computes price =
	    /// article FACTORVENTA × cost ÷ report FACTORVENTA. With cost 100, article factor 7000 and
	    /// report factor 1, the price is 700000. Errors are shown in a message box and 0 is
	    /// returned.
	    /// </summary>
	    public decimal calcular_precio(string ultimo_costo_articulo, long codigo_de_moneda_del_articulo, long moneda_seleccionada_para_informe, string codigo_empresa) 
	    {
	        decimal valor = default(decimal);
	        Funcion myfuncion = new Funcion();
	        ser = new ABD();
	        cnn = ser.Abrir();

            sql = "SELECT (SELECT isnull(FACTORVENTA,0)*@costo FROM COTIZACION WHERE CODMONEDA = " + codigo_de_moneda_del_articulo + 
                  " AND CODEMPRESA = @empresa AND FECHAMOVIMIENTO = (SELECT MAX(FECHAMOVIMIENTO) FROM COTIZACION WHERE CODEMPRESA = " + 
                  "@empresa AND CODMONEDA = " + codigo_de_moneda_del_articulo + " ))/isnull(FACTORVENTA,0) AS PRECIO FROM COTIZACION WHERE CODMONEDA = " + 
                  moneda_seleccionada_para_informe + " AND CODEMPRESA = @empresa AND FECHAMOVIMIENTO = (SELECT MAX(FECHAMOVIMIENTO) FROM COTIZACION WHERE CODEMPRESA = " + 
                  "@empresa AND CODMONEDA = " + moneda_seleccionada_para_informe + ")";

            try {
                cmd = new SqlCommand(sql, cnn);
                // The cost is parsed with the invariant culture, so the decimal mark must be a
                // point. "1234.5" works, while "1234,5" throws a FormatException, which the outer
                // catch shows, and 0 is returned.
                cmd.Parameters.AddWithValue("@costo", decimal.Parse(ultimo_costo_articulo, NumberStyles.Float, CultureInfo.InvariantCulture));
                cmd.Parameters.AddWithValue("@empresa", (object)codigo_empresa ?? DBNull.Value);
                dr = cmd.ExecuteReader();

                try {
                    // If the report currency has no COTIZACION row, no row comes back, reading
                    // Precio throws, and 0 is returned. A missing article rate makes the numerator
                    // NULL, and converting that DBNull to decimal fails the same way.
                    dr.Read();
                    var re = Conversions.ToString(dr["Precio"]);
                    valor = Conversions.ToDecimal(dr["Precio"]);

                } catch (Exception ex) {
                    MessageBox.Show(ex.Message, "ERROR VISUAL", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                } finally {
                    dr.Close();
                    ser.Cerrar(ref cnn);
                }
            } catch (Exception e) {
                MessageBox.Show(e.Message);
            } finally {
            }

	        return valor;
	    }
        #endregion
        #region Conexion BD
	    /// <summary>
	    /// Gets a connection from ser and releases it at once, so a failure from Abrir reaches the
	    /// caller as an exception. On success the method returns null.
	    /// </summary>
	    public object Conectar()
	    {
	        //Comprueba si es que existe algun error al conectar con la base de datos
	        cnn = ser.Abrir();
	        ser.Cerrar(ref cnn);
	        return default(object);
	    }
	    #endregion
        #region MostrarComprobantes
        /// <summary>
        /// Returns an open reader for purchase searches, limited to the company's current period.
        /// Because it runs with CloseConnection, the caller must close the reader to release the
        /// connection. Orden 1 lists suppliers with a purchase in the period, 2 reads caller-named
        /// columns from a caller-named source, and 3 lists distinct purchase dates. Any other Orden
        /// leaves the text empty and ExecuteReader throws.
        /// </summary>
        public SqlDataReader BuscarMovimientoCompra(long Codigo_De_Empresa, int Orden, string Nombre_Campo_Codigo = "", string Nombre_Campo_NumCodigo = "", string Nombre_Campo_Descripcion = "", string Nombre_Campo_Order = "", string Nombre_Tabla = "", string Nombre_Campo_Empresa = "")
	    {
	        //objeto de la clase ABD
	        ser = new ABD();

	        //objeto para conectar a la base de datos
	        SqlConnection cnn = new SqlConnection();

	        //Se abre la conexion a la base de datos
	        cnn = ser.Abrir();
	        sql = "";

            // These period calls set and close the cnn field. The local cnn declared above shadows
            // that field, so the connection kept for the reader is not touched.
            string fechaini = Periodo_Fecha_Inicio(Codigo_De_Empresa);
            string fechafin = Periodo_Fecha_Fin(Codigo_De_Empresa);


	        //Una vez abierta la conexion a la base de datos se consulta
	        switch (Orden) {
	            case 1:
                    sql = "SELECT CODPROVEEDOR AS Codigo, RTRIM(APELLIDO)+', '+ RTRIM(NOMBRE) AS Descripcion FROM PROVEEDOR WHERE EXISTS(SELECT * FROM CONCOMPRAS WHERE CONCOMPRAS.CODPROVEEDOR = PROVEEDOR.CODPROVEEDOR AND CONCOMPRAS.CODEMPRESA = " + Codigo_De_Empresa + " AND CONCOMPRAS.FECCOMPROBANTE BETWEEN '" + fechaini + "' AND '" + fechafin + "') AND CODEMPRESA = " + Codigo_De_Empresa + "  GROUP BY CODPROVEEDOR, APELLIDO, NOMBRE ORDER BY APELLIDO, NOMBRE";
	                break;
	            case 2:
	                // The filter names LC.FECCOMPROBANTE, so Nombre_Tabla must supply a source
	                // aliased LC that has that column.
	                sql = "SELECT " + Nombre_Campo_Codigo + " AS Codigo, " + Nombre_Campo_NumCodigo + " AS NumCodigo," + Nombre_Campo_Descripcion + " as Descripcion, " + Nombre_Campo_Order + " AS Orden " + " FROM " + Nombre_Tabla + " WHERE " + Nombre_Campo_Empresa + "= " + Codigo_De_Empresa + " AND LC.FECCOMPROBANTE BETWEEN '" + fechaini + "' AND '" + fechafin + "' ORDER BY " + Nombre_Campo_NumCodigo + "";
	                break;
	            case 3:
	                sql = "SELECT FECCOMPROBANTE  FROM CONCOMPRAS WHERE CODEMPRESA = " + Codigo_De_Empresa + " AND CONCOMPRAS.FECCOMPROBANTE BETWEEN '" + fechaini + "' AND '" + fechafin + "' GROUP BY FECCOMPROBANTE ORDER BY FECCOMPROBANTE";
	                break;
	        }

	        try {
	            cmd = new SqlCommand(sql, cnn);
	            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection);
	            return dr;
	        } finally {
	        }
	    }
        /// <summary>
        /// Sales counterpart of BuscarMovimientoCompra, working over CLIENTES and CONVENTAS. It has
        /// the same three Orden cases, the same period filter, the same LC alias need in case 2,
        /// and the same duty on the caller to close the reader.
        /// </summary>
        public SqlDataReader BuscarMovimientoVenta(long Codigo_De_Empresa, int Orden, string Nombre_Campo_Codigo = "", string Nombre_Campo_NumCodigo = "", string Nombre_Campo_Descripcion = "", string Nombre_Campo_Order = "", string Nombre_Tabla = "", string Nombre_Campo_Empresa = "") 
	    {
	        //objeto de la clase ABD
	        ser = new ABD();

	        //objeto para conectar a la base de datos
	        SqlConnection cnn = new SqlConnection();

	        //Se abre la conexion a la base de datos
	        cnn = ser.Abrir();
	        sql = "";

            string fechaini = Periodo_Fecha_Inicio(Codigo_De_Empresa);
            string fechafin = Periodo_Fecha_Fin(Codigo_De_Empresa);


	        //Una vez abierta la conexion a la base de datos se consulta
	        switch (Orden) {
	            case 1:
                    sql = "SELECT CODCLIENTE AS Codigo, RTRIM(APELLIDO)+', '+ RTRIM(NOMBRE) AS Descripcion FROM CLIENTES WHERE EXISTS(SELECT * FROM CONVENTAS WHERE CONVENTAS.CODCLIENTE = CLIENTES.CODCLIENTE AND CONVENTAS.CODEMPRESA = " + Codigo_De_Empresa + " AND CONVENTAS.FECCOMPROBANTE BETWEEN '" + fechaini + "' AND '" + fechafin + "') AND CODEMPRESA = " + Codigo_De_Empresa + "  GROUP BY CODCLIENTE, APELLIDO, NOMBRE ORDER BY APELLIDO, NOMBRE";
	                break;
	            case 2:
	                sql = "SELECT " + Nombre_Campo_Codigo + " AS Codigo, " + Nombre_Campo_NumCodigo + " AS NumCodigo," + Nombre_Campo_Descripcion + " as Descripcion, " + Nombre_Campo_Order + " AS Orden " + " FROM " + Nombre_Tabla + " WHERE " + Nombre_Campo_Empresa + " = " + Codigo_De_Empresa + "  AND LC.FECCOMPROBANTE BETWEEN '" + fechaini + "' AND '" + fechafin + "'  ORDER BY " + Nombre_Campo_NumCodigo + "";
	                break;
	            case 3:
	                sql = "SELECT FECCOMPROBANTE  FROM CONVENTAS WHERE CODEMPRESA = " + Codigo_De_Empresa + " AND CONVENTAS.FECCOMPROBANTE BETWEEN '" + fechaini + "' AND '" + fechafin + "'  GROUP BY FECCOMPROBANTE ORDER BY FECCOMPROBANTE";
	                break;
	        }

	        try {
	            cmd = new SqlCommand(sql, cnn);
	            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection);
	            return dr;
	        } finally {
	        }
	    }
        #region BuscarComprobanteVenta
        /// <summary>
        /// Like BuscarMovimientoVenta but over VENTAS, with no period limit. Case 3 renames
        /// FECHAVENTA to FECCOMPROBANTE so readers written for the other searches can read the date
        /// by that name. Its join keeps only sales whose client row exists.
        /// </summary>
        public SqlDataReader BuscarComprobanteVenta(long Codigo_De_Empresa, int Orden, string Nombre_Campo_Codigo = "", string Nombre_Campo_NumCodigo = "", string Nombre_Campo_Descripcion = "", string Nombre_Campo_Order = "", string Nombre_Tabla = "", string Nombre_Campo_Empresa = "")
	    {
	        //objeto de la clase ABD
	        ser = new ABD();

	        //objeto para conectar a la base de datos
	        SqlConnection cnn = new SqlConnection();

	        //Se abre la conexion a la base de datos
	        cnn = ser.Abrir();
	        sql = "";

	        //Una vez abierta la conexion a la base de datos se consulta
	        switch (Orden) {
	            case 1:
                    sql = "SELECT CODCLIENTE AS Codigo, RTRIM(APELLIDO)+', '+ RTRIM(NOMBRE) AS Descripcion FROM CLIENTES WHERE EXISTS(SELECT * FROM VENTAS WHERE VENTAS.CODCLIENTE = CLIENTES.CODCLIENTE AND VENTAS.CODEMPRESA = " + Codigo_De_Empresa + ") AND CODEMPRESA = " + Codigo_De_Empresa + "  GROUP BY CODCLIENTE, APELLIDO, NOMBRE ORDER BY APELLIDO, NOMBRE";
	                break;
	            case 2:
	                sql= "SELECT " + Nombre_Campo_Codigo + " AS Codigo, " + Nombre_Campo_NumCodigo + " AS NumCodigo," + 
                         Nombre_Campo_Descripcion + " as Descripcion, " + Nombre_Campo_Order + " AS Orden " + " FROM " + 
                         Nombre_Tabla + " WHERE " + Nombre_Campo_Empresa + " = " + Codigo_De_Empresa + "  ORDER BY " + 
                         Nombre_Campo_NumCodigo + "";
	                break;
	            case 3:
                    sql = "SELECT V.FECHAVENTA AS FECCOMPROBANTE FROM VENTAS V, CLIENTES C WHERE V.CODCLIENTE = C.CODCLIENTE " +
                          "AND V.CODEMPRESA = " + Codigo_De_Empresa + "  GROUP BY V.FECHAVENTA ORDER BY V.FECHAVENTA";
                    break;
	        }

	        try {
	            cmd = new SqlCommand(sql, cnn);
	            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection);
	            return dr;
	        } finally {
	        }
        }
        #endregion
        #endregion
    }
}
