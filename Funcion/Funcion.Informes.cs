/*
 * Report helpers: a moving weighted-average cost for a product, currency and customer-type lists,
 * range checks and range filters for report forms, single-value lookups, half-up rounding, month
 * names and payroll settings. The range helpers work together: codigo_rango stores a looked-up
 * code in a TextBox Tag, validacion_rango_informe_por_COD compares those Tags, and
 * armar_condiciones_informe turns the boxes' text into extra AND clauses for a WHERE string. They
 * reuse the shared fields ser, cnn, sql, cmd, dr and da, except that CostoPromedio keeps its
 * connections and readers in locals.
 */
using System;
using System.Windows.Forms;
using System.Data.SqlClient;
using BD;
using System.Data;
using Microsoft.VisualBasic;

namespace Funcion
{
    public partial class Funcion
    {
        /// <summary>
        /// Computes the product's average unit cost as of HastaFecha by replaying its movements
        /// since the last inventory. Starting stock and value come from PRODUCTOSUCURSAL. Each
        /// purchase adds quantity and value at its own quoted cost, and every other movement moves
        /// stock at the current average, after which the average is recomputed and rounded.
        /// Whenever a product row is found, candecimal is overwritten from the currency's DECIMALES
        /// as 0 or 5. Errors after the first query show a message and return 0.
        /// </summary>
        public decimal CostoPromedio(long EmpCodigo, string HastaFecha, long codproducto, int candecimal)
        {
            long CODIGOMONEDAUNIVERSAL = 0;
            SqlDataReader consulta4 = null, consulta = null, consulta2 = null;

            decimal CANTIDADMOVIMIENTO, COSTOUNITARIO, VALORACTUAL, STOCKACTUAL, ULTIMOCOSTO = 0, ULTIMOCOSTOPROMEDIO = 0, COSTOCIERRE = 0;

            ABD ABD1 = new ABD();
            ABD ABD2 = new ABD();
            ABD ABD3 = new ABD();

            // Three connections are needed because the movement reader stays open on cnn1 while
            // the fallback cost query runs. One SqlConnection cannot carry two open readers unless
            // multiple active result sets are enabled.
            SqlConnection cnn1 = new SqlConnection();
            SqlConnection cnn2 = new SqlConnection();
            SqlConnection cnn3 = new SqlConnection();

            string sql;
            sql = "";
            // Reads every branch row of the product. When there are several, the loop keeps the
            // values of the last row read, including its STOCKINICIAL and its closing cost.
            sql = "DECLARE @HASTA DATETIME, @PRODUCTO numeric(9), @DESSUCURSAL VARCHAR(5), @HASSUCURSAL VARCHAR(5), @empre numeric(9) " + " SET @EMPRE  = " + Convert.ToString(EmpCodigo) + " SET @HASTA  = @FECHAHASTA SET @PRODUCTO = '" + Convert.ToString(codproducto) + "' " + " SELECT PS.CODSUCURSAL, PS.CODPRODUCTO, PS.STOCKINICIAL, P.ULTIMOCOSTO, P.CODMONEDA, PS.ULTIMOINVENTARIO, PS.CANTIDAD, isnull(PS.COSTOPPALCIERRE,0) as COSTOPPALCIERRE, M.DECIMALES FROM PRODUCTOSUCURSAL PS, SUCURSAL S, PRODUCTOS P, MONEDA M " + " WHERE PS.CODSUCURSAL = S.CODSUCURSAL AND  P.CODPRODUCTO = PS.CODPRODUCTO AND P.CODPRODUCTO = @PRODUCTO AND P.CODMONEDA = M.CODMONEDA ";
            cnn3 = ABD3.Abrir();
            cmd = new SqlCommand(sql, cnn3);
            cmd.Parameters.AddWithValue("@FECHAHASTA", HastaFecha ?? "");
            consulta4 = cmd.ExecuteReader();
            CANTIDADMOVIMIENTO = 0;
            COSTOUNITARIO = 0;
            decimal STOCKINICIAL = 0;
            VALORACTUAL = 0;
            STOCKACTUAL = 0;
            ULTIMOCOSTOPROMEDIO = 0;

            while (consulta4.Read())
            {
                if (Information.IsDBNull(consulta4["STOCKINICIAL"]))
                    STOCKINICIAL = 0;
                else
                    STOCKINICIAL = Convert.ToDecimal(consulta4["STOCKINICIAL"]);

                if (Information.IsDBNull(consulta4["COSTOPPALCIERRE"]))
                    COSTOCIERRE = 0;
                else
                    COSTOCIERRE = Convert.ToDecimal(consulta4["COSTOPPALCIERRE"]);

                if (Information.IsDBNull(consulta4["ULTIMOCOSTO"]))
                    ULTIMOCOSTO = 0;
                else
                    ULTIMOCOSTO = Convert.ToDecimal(consulta4["ULTIMOCOSTO"]);

                if (Information.IsDBNull(consulta4["CODMONEDA"]))
                    CODIGOMONEDAUNIVERSAL = 0;
                else
                    CODIGOMONEDAUNIVERSAL = Convert.ToInt64(consulta4["CODMONEDA"]);

                if (Convert.ToDecimal(consulta4["DECIMALES"]) == 0)
                    candecimal = 0;
                else
                    candecimal = 5;
            }
            consulta4.Close();

            sql = "";
            // Movements are a UNION ALL of four sources. Sales are type 0 with no cost. Purchases
            // are type 1, costed as COSTOUNITARIO × COTIZACION1 divided by the latest FACTORVENTA
            // of the product's currency on or before the purchase date, or by 1 when none exists.
            // Adjustments take their type from TIPOAJUSTE, and returns are type 1. Only documents
            // from the ULTIMOINVENTARIO day to HastaFecha count. The union has no ORDER BY, so the
            // replay follows whatever row order the server returns.
            sql = "DECLARE @HASTA DATETIME, @PRODUCTO NUMERIC(9), @DESSUCURSAL VARCHAR(5), @HASSUCURSAL VARCHAR(5), @EMPRE NUMERIC(9), @MONE NUMERIC(9) " + " SET @EMPRE  = " + Convert.ToString(EmpCodigo) + " SET @HASTA  = @FECHAHASTA SET @PRODUCTO = '" + Convert.ToString(codproducto) + "' " + " SET @MONE = '" + Convert.ToString(CODIGOMONEDAUNIVERSAL) + "'  " + " SELECT T.DESCOMPROBANTE AS DESCOMPROBANTE, V.NUMVENTA AS NUMMOVIMIENTO, V.FECHAVENTA AS FECHAMOVIMIENTO,  " + " VD.CANTIDADVENTA AS CANTIDADMOVIMIENTO, 0 AS TIPOMOVIMIENTO, 'VENTA' AS TIPOMOV,  0.00 AS COSTO, 0.00 AS COSTOPRO  FROM VENTAS V, VENTASDETALLE VD, TIPOCOMPROBANTE T, PRODUCTOSUCURSAL PS   WHERE VD.CODPRODUCTO = @PRODUCTO AND V.CODEMPRESA = @EMPRE  AND V.CODVENTA = VD.CODVENTA AND V.CODCOMPROBANTE = T.CODCOMPROBANTE   AND (V.ESTADO = 0 OR V.ESTADO = 9)  AND VD.CODPRODUCTO = PS.CODPRODUCTO  AND CAST(CONVERT(CHAR(10), V.FECHAVENTA,103) AS DATETIME) >= CAST(CONVERT(CHAR(10), PS.ULTIMOINVENTARIO,103) AS DATETIME)  AND CAST(CONVERT(CHAR(10), V.FECHAVENTA,103) AS DATETIME) <= (CAST(@HASTA AS DATETIME)) " + " UNION ALL  SELECT T.DESCOMPROBANTE AS DESCOMPROBANTE, C.NUMCOMPRA AS NUMMOVIMIENTO, C.FECHACOMPRA AS FECHAMOVIMIENTO,  " + " CD.CANTIDADCOMPRA AS CANTIDADMOVIMIENTO, 1 AS TIPOMOVIMIENTO, 'COMPRA' AS TIPOMOV,  (CD.COSTOUNITARIO*C.COTIZACION1) /  " + " ISNULL((SELECT FACTORVENTA FROM COTIZACION WHERE FECHAMOVIMIENTO = (SELECT MAX(FECHAMOVIMIENTO) AS MAXIMO FROM COTIZACION WHERE CODEMPRESA = @EMPRE AND CODMONEDA = @MONE  AND FECHAMOVIMIENTO <= C.FECHACOMPRA)AND CODEMPRESA = @EMPRE AND CODMONEDA = @MONE),1)  AS COSTO, 0.00 AS COSTOPRO  FROM COMPRAS C, COMPRASDETALLE CD, TIPOCOMPROBANTE T, PRODUCTOSUCURSAL PS   WHERE CD.CODPRODUCTO = @PRODUCTO AND C.CODEMPRESA = @EMPRE  AND C.CODCOMPRA = CD.CODCOMPRA AND C.CODCOMPROBANTE = T. CODCOMPROBANTE   AND CD.CODPRODUCTO = PS.CODPRODUCTO  AND CAST(CONVERT(CHAR(10), C.FECHACOMPRA,103) AS DATETIME) >= CAST(CONVERT(CHAR(10), PS.ULTIMOINVENTARIO,103) AS DATETIME)  AND CAST(CONVERT(CHAR(10), C.FECHACOMPRA,103) AS DATETIME) <= (CAST(@HASTA AS DATETIME)) " + " UNION ALL  SELECT T.DESCOMPROBANTE AS DESCOMPROBANTE, A.NUMAJUSTE AS  NUMMOVIMIENTO,  A.FECHAAJUSTE AS FECHAMOVIMIENTO,  " + " AD.CANTIDADAJUSTE AS CANTIDADMOVIMIENTO, A.TIPOAJUSTE AS TIPOMOVIMIENTO, 'AJUSTE' AS TIPOMOV,  0.00 AS COSTO, 0.00 AS COSTOPRO  FROM AJUSTE A, AJUSTEDETALLE AD, TIPOCOMPROBANTE T, PRODUCTOSUCURSAL PS   WHERE AD.CODPRODUCTO = @PRODUCTO AND A.CODEMPRESA = @EMPRE  AND A.CODAJUSTE = AD.CODAJUSTE   AND A.CODCOMPROBANTE = T.CODCOMPROBANTE  AND AD.CODPRODUCTO = PS.CODPRODUCTO  AND CAST(CONVERT(CHAR(10), A.FECHAAJUSTE,103) AS DATETIME) >= CAST(CONVERT(CHAR(10), PS.ULTIMOINVENTARIO,103) AS DATETIME) " + " AND CAST(CONVERT(CHAR(10), A.FECHAAJUSTE,103) AS DATETIME) <= (CAST(@HASTA AS DATETIME)) " + " UNION ALL  SELECT T.DESCOMPROBANTE AS DESCOMPROBANTE, D.NUMDEVOLUCION AS NUMMOVIMIENTO, D.FECHADEVOLUCION AS FECHAMOVIMIENTO,  " + " DD.CANTIDADDEVUELTA AS CANTIDADMOVIMIENTO, 1 AS TIPOMOVIMIENTO, 'DEVOLUCION' AS TIPOMOV,  0.00 AS COSTO, 0.00 AS COSTOPRO  FROM DEVOLUCION D, DEVOLUCIONDETALLE DD, TIPOCOMPROBANTE T, PRODUCTOSUCURSAL PS   WHERE DD.CODPRODUCTO = @PRODUCTO AND D.CODEMPRESA = @EMPRE  AND D.CODDEVOLUCION = DD.CODDEVOLUCION AND D.CODCOMPROBANTE = T. CODCOMPROBANTE   AND DD.CODPRODUCTO = PS.CODPRODUCTO  AND CAST(CONVERT(CHAR(10), D.FECHADEVOLUCION,103) AS DATETIME) >= CAST(CONVERT(CHAR(10), PS.ULTIMOINVENTARIO,103) AS DATETIME)  AND CAST(CONVERT(CHAR(10), D.FECHADEVOLUCION,103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))";

            try
            {
                cnn1 = ABD1.Abrir();
                cmd = new SqlCommand(sql, cnn1);
                cmd.Parameters.AddWithValue("@FECHAHASTA", HastaFecha ?? "");
                consulta = cmd.ExecuteReader();

                STOCKACTUAL = STOCKINICIAL;
                VALORACTUAL = decimal.Multiply(STOCKINICIAL, COSTOCIERRE);
                // With no closing value, the seed cost is the converted unit cost of the
                // earliest-dated purchase in the range. Rows arrive in descending NUMCOMPRA order
                // and the last one wins, so the lowest purchase number on that date is used. The
                // starting stock is valued at that cost only when it is positive.
                if (VALORACTUAL == 0)
                {
                    sql = "";
                    sql = "DECLARE @HASTA DATETIME, @PRODUCTO numeric(9), @DESSUCURSAL VARCHAR(5), @HASSUCURSAL VARCHAR(5), @empre numeric(9), @mone numeric(9) " + " SET @EMPRE  = " + Convert.ToString(EmpCodigo) + " SET @HASTA  = @FECHAHASTA SET @PRODUCTO = '" + Convert.ToString(codproducto) + "' " + " SET @MONE = '" + Convert.ToString(CODIGOMONEDAUNIVERSAL) + "' " + " SELECT  (CD.COSTOUNITARIO*C.COTIZACION1) /  " + " ISNULL((SELECT FACTORVENTA FROM COTIZACION WHERE FECHAMOVIMIENTO = (SELECT MAX(FECHAMOVIMIENTO) AS MAXIMO FROM COTIZACION WHERE CODEMPRESA = @EMPRE AND CODMONEDA = @MONE  AND FECHAMOVIMIENTO <= C.FECHACOMPRA)AND CODEMPRESA = @EMPRE AND CODMONEDA = @MONE),1) " + " AS COSTOUNITARIO   FROM COMPRASDETALLE CD, COMPRAS C, PRODUCTOSUCURSAL PS WHERE C.FECHACOMPRA =  " + " (SELECT MIN(C.FECHACOMPRA) AS MINIMO FROM COMPRASDETALLE CD, COMPRAS C, PRODUCTOSUCURSAL PS WHERE  " + " CD.CODPRODUCTO = @PRODUCTO AND  C.CODEMPRESA = @EMPRE  AND C.CODCOMPRA = CD.CODCOMPRA  AND CD.CODPRODUCTO = PS.CODPRODUCTO  AND CAST(CONVERT(CHAR(10), C.FECHACOMPRA,103) AS DATETIME) >= CAST(CONVERT(CHAR(10), PS.ULTIMOINVENTARIO,103) AS DATETIME)  AND CAST(CONVERT(CHAR(10), C.FECHACOMPRA,103) AS DATETIME) <= (CAST(@HASTA AS DATETIME)))  " + " AND CD.CODPRODUCTO = @PRODUCTO AND  C.CODEMPRESA = @EMPRE  AND C.CODCOMPRA = CD.CODCOMPRA  AND CD.CODPRODUCTO = PS.CODPRODUCTO  AND CAST(CONVERT(CHAR(10), C.FECHACOMPRA,103) AS DATETIME) >= CAST(CONVERT(CHAR(10), PS.ULTIMOINVENTARIO,103) AS DATETIME)  AND CAST(CONVERT(CHAR(10), C.FECHACOMPRA,103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))  ORDER BY NUMCOMPRA DESC ";
                    cnn2 = ABD2.Abrir();
                    cmd = new SqlCommand(sql, cnn2);
                    cmd.Parameters.AddWithValue("@FECHAHASTA", HastaFecha ?? "");
                    consulta2 = cmd.ExecuteReader();
                    while (consulta2.Read())
                        COSTOUNITARIO = Convert.ToDecimal(consulta2["COSTOUNITARIO"]);
                    consulta2.Close();

                    if (decimal.Compare(STOCKINICIAL, 0) > 0)
                        VALORACTUAL = decimal.Multiply(STOCKINICIAL, COSTOUNITARIO);
                    ULTIMOCOSTOPROMEDIO = COSTOUNITARIO;
                }

                // If there is still no value, the product's ULTIMOCOSTO seeds the average, and a
                // positive starting stock is valued at it, rounded to candecimal places.
                if (decimal.Compare(VALORACTUAL, 0) == 0 && decimal.Compare(ULTIMOCOSTO, 0) > 0 && decimal.Compare(ULTIMOCOSTOPROMEDIO, 0) == 0)
                {
                    ULTIMOCOSTOPROMEDIO = ULTIMOCOSTO;

                    if (decimal.Compare(STOCKINICIAL, 0) > 0)
                    {
                        VALORACTUAL = decimal.Multiply(STOCKINICIAL, ULTIMOCOSTO);
                        VALORACTUAL = Math.Round(VALORACTUAL, candecimal);
                    }
                }


                if (consulta.HasRows)
                {
                    decimal costoMovimiento;
                    while (consulta.Read())
                    {
                        CANTIDADMOVIMIENTO = Convert.ToDecimal(consulta["CANTIDADMOVIMIENTO"]);

                        if (Convert.ToString(consulta["TIPOMOV"]) == "COMPRA")
                            costoMovimiento = Convert.ToDecimal(consulta["COSTO"]);
                        else
                            costoMovimiento = ULTIMOCOSTOPROMEDIO;

                        // Worked example: 10 units worth 1000 plus a purchase of 10 at 120 give 20
                        // units worth 2200, an average of 110. A sale of 5 then removes 5 × 110,
                        // leaving 15 units worth 1650, still averaging 110. When stock reaches 0,
                        // the average from the previous step is kept, which avoids dividing by
                        // zero.
                        if (Convert.ToDecimal(consulta["TIPOMOVIMIENTO"]) == 1)
                        {
                            STOCKACTUAL = decimal.Add(STOCKACTUAL, CANTIDADMOVIMIENTO);
                            VALORACTUAL = decimal.Add(VALORACTUAL, decimal.Multiply(costoMovimiento, CANTIDADMOVIMIENTO));
                        }
                        else
                        {
                            STOCKACTUAL = decimal.Subtract(STOCKACTUAL, CANTIDADMOVIMIENTO);
                            VALORACTUAL = decimal.Subtract(VALORACTUAL, decimal.Multiply(costoMovimiento, CANTIDADMOVIMIENTO));
                        }

                        if (STOCKACTUAL != 0)
                            ULTIMOCOSTOPROMEDIO = Math.Round(decimal.Divide(VALORACTUAL, STOCKACTUAL), candecimal);
                    }
                }
                else
                {
                    // With no movements, the average is the starting value over the starting
                    // stock; if either is 0, the seeded average stands.
                    if (STOCKACTUAL != 0 && VALORACTUAL != 0)
                        ULTIMOCOSTOPROMEDIO = Math.Round(decimal.Divide(VALORACTUAL, STOCKACTUAL), candecimal);
                }

                return ULTIMOCOSTOPROMEDIO;
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
                return 0;
            }
            finally
            {
                consulta4.Close();
                if (consulta != null)
                    consulta.Close();
                if (consulta2 != null)
                    consulta2.Close();

                cnn1.Close();
                cnn2.Close();
                cnn3.Close();

                ABD1.Cerrar(ref cnn1);
                ABD2.Cerrar(ref cnn2);
                ABD3.Cerrar(ref cnn3);
            }
        }

        /// <summary>
        /// Returns an open reader of the company's currencies, highest PRIORIDAD first. Because of
        /// CloseConnection, the caller closes the connection by closing the reader.
        /// </summary>
        public SqlDataReader lista_moneda(long codigo_empresa)
        {
            ser = new ABD();
            cnn = ser.Abrir();

            sql = "";
            sql = "SELECT CODMONEDA, NUMMONEDA, RTRIM(DESMONEDA) AS DESMONEDA, PRIORIDAD " + " FROM MONEDA " + " WHERE CODEMPRESA = '" + Convert.ToString(codigo_empresa) + "' " + " ORDER BY PRIORIDAD DESC";

            try
            {
                cmd = new SqlCommand(sql, cnn);
                dr = cmd.ExecuteReader(CommandBehavior.CloseConnection);

                return dr;
            }
            finally
            {
            }
        }

        /// <summary>
        /// Follows the same pattern as lista_moneda for TIPOCLIENTE, with the description aliased
        /// TIPOCLIENTE and no fixed order.
        /// </summary>
        public SqlDataReader lista_TipoCliente(long codigo_empresa)
        {
            ser = new ABD();
            cnn = ser.Abrir();

            sql = "";
            sql = "SELECT CODTIPOCLIENTE, NUMTIPOCLIENTE, RTRIM(DESTIPOCLIENTE) AS TIPOCLIENTE " + " FROM TIPOCLIENTE " + " WHERE CODEMPRESA = '" + Convert.ToString(codigo_empresa) + "' " + " ";

            try
            {
                cmd = new SqlCommand(sql, cnn);
                dr = cmd.ExecuteReader(CommandBehavior.CloseConnection);

                return dr;
            }
            finally
            {
            }
        }

        /// <summary>
        /// Left-pads both texts with zeros to ten characters and compares them ordinally. If the
        /// lower value is greater, it selects and focuses the upper box and returns false. "9" and
        /// "10" become "0000000009" and "0000000010" and pass. A blank box passes, and text longer
        /// than ten characters makes Substring throw.
        /// </summary>
        public bool validated_rango_informe(ref TextBox textbox_desde, ref TextBox textbox_hasta)
        {
            string longitud = "0000000000";
            if (textbox_desde.Text.Trim().Length != 0 && textbox_hasta.Text.Trim().Length != 0)
            {
                if (string.CompareOrdinal(longitud.Substring(0, longitud.Length - textbox_desde.Text.Trim().Length) + textbox_desde.Text.Trim(), longitud.Substring(0, longitud.Length - textbox_hasta.Text.Trim().Length) + textbox_hasta.Text.Trim()) > 0)
                {
                    textbox_hasta.SelectionStart = 0;
                    textbox_hasta.SelectionLength = textbox_hasta.Text.Length;
                    textbox_hasta.Focus();
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Appends range conditions on the column expression tabla_num_or_des to condiciones, one
        /// bound for each non-blank box, doubling any quotes in the typed text. Control 0 zero-pads
        /// both sides to cantidad_ceros, so desde "5" becomes
        /// replicate('0',10-len('5'))+ltrim(rtrim(' 5')), that is "0000000005". Control 1 compares
        /// the raw text as strings. Two blank boxes return condiciones unchanged, and any other
        /// control value returns null.
        /// </summary>
        public string armar_condiciones_informe(string condiciones, string tabla_num_or_des, ref Control objeto_desde, ref Control objeto_hasta, int cantidad_ceros = 10, int control = 0)
        {
            string armar_condiciones_informe = default;
            string retorno = condiciones;
            switch (control)
            {
                case 0:

                    if (objeto_desde.Text.Trim().Length != 0 && objeto_hasta.Text.Trim().Length != 0)
                        retorno = retorno + " AND replicate('0'," + cantidad_ceros + "-len(" + tabla_num_or_des + "))+ltrim(rtrim(" + tabla_num_or_des + ")) >= replicate('0'," + cantidad_ceros + "-len('" + objeto_desde.Text.Trim().Replace("'", "''") + "'))+ltrim(rtrim(' " + objeto_desde.Text.Trim().Replace("'", "''") + "')) AND replicate('0'," + cantidad_ceros + "-len(" + tabla_num_or_des + "))+ltrim(rtrim(" + tabla_num_or_des + ")) <= replicate('0'," + cantidad_ceros + "-len('" + objeto_hasta.Text.Trim().Replace("'", "''") + "'))+ltrim(rtrim(' " + objeto_hasta.Text.Trim().Replace("'", "''") + "'))";
                    if (objeto_desde.Text.Trim().Length != 0 && objeto_hasta.Text.Trim().Length == 0)
                        retorno = retorno + " AND replicate('0'," + cantidad_ceros + "-len(" + tabla_num_or_des + "))+ltrim(rtrim(" + tabla_num_or_des + ")) >= replicate('0'," + cantidad_ceros + "-len('" + objeto_desde.Text.Trim().Replace("'", "''") + "'))+ltrim(rtrim(' " + objeto_desde.Text.Trim().Replace("'", "''") + "'))";
                    if (objeto_desde.Text.Trim().Length == 0 && objeto_hasta.Text.Trim().Length != 0)
                        retorno = retorno + " AND replicate('0'," + cantidad_ceros + "-len(" + tabla_num_or_des + "))+ltrim(rtrim(" + tabla_num_or_des + ")) <= replicate('0'," + cantidad_ceros + "-len('" + objeto_hasta.Text.Trim().Replace("'", "''") + "'))+ltrim(rtrim(' " + objeto_hasta.Text.Trim().Replace("'", "''") + "'))";
                    armar_condiciones_informe = retorno;
                    break;
                case (1):
                    if (objeto_desde.Text.Trim().Length != 0 && objeto_hasta.Text.Trim().Length != 0)
                        retorno = retorno + " AND " + tabla_num_or_des + " >= '" + objeto_desde.Text.Trim().Replace("'", "''") + "' AND " + tabla_num_or_des + " <= '" + objeto_hasta.Text.Trim().Replace("'", "''") + "'";
                    if (objeto_desde.Text.Trim().Length != 0 && objeto_hasta.Text.Trim().Length == 0)
                        retorno = retorno + " AND " + tabla_num_or_des + " >= '" + objeto_desde.Text.Trim().Replace("'", "''") + "'";
                    if (objeto_desde.Text.Trim().Length == 0 && objeto_hasta.Text.Trim().Length != 0)
                        retorno = retorno + " AND " + tabla_num_or_des + " <= '" + objeto_hasta.Text.Trim().Replace("'", "''") + "'";
                    armar_condiciones_informe = retorno;
                    break;
            }
            return armar_condiciones_informe;
        }

        /// <summary>
        /// Compares, as numbers, the Tag values that codigo_rango stored, not the visible text.
        /// Returns "0" when either box is blank, when the Tags are not both numeric, or when they
        /// are in order. Otherwise it clears and focuses the upper box and returns the warning.
        /// </summary>
        public string validacion_rango_informe_por_COD(ref TextBox textbox_rango_desde, ref TextBox textbox_rango_hasta)
        {
            string validacion_rango_informe_por_COD;

            validacion_rango_informe_por_COD = "0";
            if (textbox_rango_desde.Text.Trim().Length != 0 && textbox_rango_hasta.Text.Trim().Length != 0)
            {
                if (Information.IsNumeric(textbox_rango_desde.Tag) && Information.IsNumeric(textbox_rango_hasta.Tag))
                {
                    if (Conversion.Val(textbox_rango_desde.Tag) > Conversion.Val(textbox_rango_hasta.Tag))
                    {
                        validacion_rango_informe_por_COD = "El Hasta no puede ser menor al desde. Favor Verifique....";
                        textbox_rango_hasta.Text = "";
                        textbox_rango_hasta.Focus();
                    }
                }
            }
            return validacion_rango_informe_por_COD;
        }

        /// <summary>
        /// Stores in the box's Tag whatever Descripcion_Tabla returns for the typed text, or "" for
        /// a blank box, so that validacion_rango_informe_por_COD can check the range later. The
        /// return value is always "0". codigo_empresa must parse as a long, or Convert.ToInt64
        /// throws.
        /// </summary>
        public string codigo_rango(ref TextBox textbox_rango, string nombre_campo_codigo, string nombre_tabla, string nombre_campo_numcodigo, string codigo_empresa)
        {
            string codigo_rango;
            Funcion fn_global = new Funcion();

            codigo_rango = "0";
            if (textbox_rango.Text.Trim() != "")
                textbox_rango.Tag = fn_global.Descripcion_Tabla(nombre_campo_codigo, nombre_tabla, nombre_campo_numcodigo, textbox_rango.Text, Convert.ToInt64(codigo_empresa));
            else
                textbox_rango.Tag = "";

            return codigo_rango;
        }

        /// <summary>
        /// Reads nombre_campo as a decimal from the first row of nombre_tabla whose campo_buscado
        /// equals variable_ingresada for the company. The values go in as parameters, while the
        /// column and table names are spliced into the text. No row, a NULL, or any conversion
        /// failure gives 0.
        /// </summary>
        public decimal TraeImporte(string nombre_campo, string nombre_tabla, string campo_buscado, string variable_ingresada, string codigo_empresa)
        {
            decimal TraeImporte;
            ser = new ABD();
            cnn = ser.Abrir();
            sql = "";
            sql = "SELECT " + nombre_campo + " AS importe FROM " + nombre_tabla + " where " + campo_buscado + " = @valor and codempresa = @codempresa ";

            try
            {
                cmd = new SqlCommand(sql, cnn);
                cmd.Parameters.AddWithValue("@valor", variable_ingresada ?? "");
                cmd.Parameters.AddWithValue("@codempresa", codigo_empresa ?? "");
                dr = cmd.ExecuteReader();
                try
                {
                    dr.Read();
                    TraeImporte = Convert.ToDecimal(dr["importe"]);
                    return TraeImporte;
                }
                catch (Exception ex)
                {
                    TraeImporte = 0;
                    return TraeImporte;
                }
                finally
                {
                    dr.Close();
                    cnn.Close();
                    ser.Cerrar(ref cnn);
                }
            }
            finally
            {
            }
        }

        /// <summary>
        /// Rounds importe to candecimales places, first adding 0.01 when the fractional part is
        /// exactly .5. Math.Round by default rounds half to even, so without the nudge 2.5 would
        /// give 2; with it, 2.51 rounds to 3. Only a .5 in the units is nudged, so 2.25 at one
        /// decimal still rounds to even, 2.2. The result is a boxed decimal.
        /// </summary>
        public Object Ajuste(decimal importe, int candecimales)
        {
            if (importe - Conversion.Int(importe) == 0.5m)
                importe = importe + 0.01m;
            importe = Math.Round(importe, candecimales);
            return importe;
        }

        /// <summary>
        /// mes runs from 1 to 12. Index 0 holds null, and any other value throws
        /// IndexOutOfRangeException.
        /// </summary>
        public string textomes(ref int mes)
        {
            string[] meses = { null, "Enero", "Febrero", "Marzo", "Abril", "Mayo", "Junio", "Julio", "Agosto", "Setiembre", "Octubre", "Noviembre", "Diciembre" };
            return meses[mes];
        }

        /// <summary>
        /// Returns the company's payroll settings from SUELDOCONFIG in a DataTable named SUELDOS.
        /// When a value is NULL, working hours default to 8, working days to 30 and every MOVI
        /// column to 0, and MOVI1 to MOVI14 are renamed to the aliases in the query. On any error
        /// null is returned, and the connection is closed in finally either way.
        /// </summary>
        public DataTable Sueldo(ref long empresa)
        {
            DataTable Sueldo = null;
            DataTable dt = new DataTable("SUELDOS");
            dt.Rows.Clear();

            ser = new ABD();
            cnn = ser.Abrir();

            try
            {
                sql = "";
                sql = "SELECT ISNULL(HORASLABORALES, 8) AS HORASLABORALES, ISNULL(DIASLABORALES, 30) AS DIASLABORALES, ISNULL(MOVI1, 0) AS AUSENCIAS, ISNULL(MOVI2, 0) AS HORASEXTRASNORMALES, ISNULL(MOVI3, 0) AS HORASEXTRASNOCTURNAS, ISNULL(MOVI4, 0) AS BONIFICACIONFAMILIAR, ISNULL(MOVI5, 0) AS VACACIONES, ISNULL(MOVI6, 0) AS AGUINALDO, ISNULL(MOVI7, 0) AS SUELDO, ISNULL(MOVI8, 0) AS IPS, ISNULL(MOVI9, 0) AS MASCULINO, ISNULL(MOVI10, 0) AS FEMENINO, ISNULL(MOVI11, 0) AS SUPERVISOR, ISNULL(MOVI12, 0) AS EMPLEADOS, ISNULL(MOVI13, 0) AS OBRERO, ISNULL(MOVI14, 0) AS MENOR FROM SUELDOCONFIG WHERE CODEMPRESA = " + Convert.ToString(empresa) + "";
                cmd = new SqlCommand();
                cmd.Connection = cnn;
                cmd.CommandText = sql;
                da = new SqlDataAdapter(cmd);
                da.Fill(dt);
                Sueldo = dt;
                return Sueldo;
            }
            catch (Exception ex)
            {
                return Sueldo;
            }
            finally
            {
                ser.Cerrar(ref cnn);
            }
        }
    }
}
