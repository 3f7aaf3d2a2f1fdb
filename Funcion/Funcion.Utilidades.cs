/*
 * Builds and runs SQL Server queries for forms and turns amounts into Spanish words, sharing the
 * instance fields ser, cnn, sql, cmd, da, dr and dt between calls. Most database methods get a
 * connection from ABD.Abrir, run one command and release it with ABD.Cerrar in a finally block, so
 * each call is self-contained. The lookup grid reuses the shared dt table, so each call empties
 * and refills the same instance that earlier callers received. FechaSistema instead returns an
 * open reader that the caller must close. Errors either raise a message box or are turned into a
 * neutral result such as null, 0, false or an empty string.
 */
using BD;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Reflection;
using System.Windows.Forms;

namespace Funcion
{
    public partial class Funcion
    {
        /// <summary>
        /// Builds a SELECT for a lookup grid from caller-supplied table and column names, filters
        /// it by company, runs it and returns the shared dt filled with CODIGO, NUMCODIGO,
        /// DESCRIPCION and up to four extra columns.
        /// </summary>
        public DataTable CargarBuscadorGrilla(string nombre_tabla, string nombre_codigo, string nombre_numcodigo, string nombre_descripcion, string EmpCodigo, int Orden, string sentencia_where = "", string groupby = "", string having = "", string ordenby = "", string Campo1 = "", string Campo2 = "", string Campo3 = "", string Campo4 = "")
        {
            try
            {
                // Only rows are cleared, so dt keeps its columns and is the same object on every
                // call; a table returned earlier is emptied and refilled here.
                dt.Rows.Clear();
                ser = new ABD();
                cnn = ser.Abrir();
                sql = "";
                // The fixed aliases let the caller and the ORDER BY below refer to columns by the
                // same names whatever the table is. Each non-blank Campo1 to Campo4 adds one more
                // column named CAMPO1 to CAMPO4.
                sql = "SELECT " + nombre_codigo + " AS CODIGO, " + nombre_numcodigo + " AS NUMCODIGO,  RTRIM(" + nombre_descripcion + ") AS DESCRIPCION";

                //AGREGAR DINAMICAMENTE LOS CAMPOS
                if ("" + Campo1.Trim() != "") sql = sql + ", " + Campo1.Trim() + " AS CAMPO1 ";
                if ("" + Campo2.Trim() != "") sql = sql + ", " + Campo2.Trim() + " AS CAMPO2 ";
                if ("" + Campo3.Trim() != "") sql = sql + ", " + Campo3.Trim() + " AS CAMPO3 ";
                if ("" + Campo4.Trim() != "") sql = sql + ", " + Campo4.Trim() + " AS CAMPO4 ";


                sql = sql + " FROM " + nombre_tabla + " ";

                // With no custom filter the query filters on CODEMPRESA = @EmpCodigo. A custom
                // filter is used as written, and when EmpCodigo is not blank the parameter is
                // appended straight after it. The caller's text must therefore end ready to take a
                // value, e.g. "ACTIVO = 1 AND CODEMPRESA =" becomes "... CODEMPRESA = @EmpCodigo".
                if ("" + sentencia_where.Trim() == "") sql = sql + " WHERE CODEMPRESA = @EmpCodigo "; else sql = sql + " WHERE " + sentencia_where + (string.IsNullOrWhiteSpace(EmpCodigo) ? " " : " @EmpCodigo ");
                if ("" + groupby.Trim() != "") sql = sql + " GROUP BY " + groupby;
                if ("" + having.Trim() != "") sql = sql + " HAVING " + having;

                // Orden 0 sorts by number, 1 by description, and 2 to 5 by CAMPO1 to CAMPO4, which
                // need the matching Campo argument. Any other value leaves the query unsorted.
                switch (Orden)
                {
                    case 0:
                        sql = sql + " ORDER BY NUMCODIGO ";
                        break;
                    case 1:
                        sql = sql + " ORDER BY DESCRIPCION ";
                        break;
                    case 2:
                        sql = sql + " ORDER BY CAMPO1 ";
                        break;
                    case 3:
                        sql = sql + " ORDER BY CAMPO2 ";
                        break;
                    case 4:
                        sql = sql + " ORDER BY CAMPO3 ";
                        break;
                    case 5:
                        sql = sql + " ORDER BY CAMPO4 ";
                        break;
                }
                da = new SqlDataAdapter(sql, cnn);
                // The parameter is always added, even when the SQL text does not use it. A null
                // company code is sent as an empty string.
                da.SelectCommand.Parameters.AddWithValue("@EmpCodigo", EmpCodigo ?? "");
                da.Fill(dt);
                return dt;
            }
            catch (Exception ex)
            {
                // On any failure the message box shows the full exception, and execution falls
                // through to return null.
                Interaction.MsgBox(ex.ToString());
            }
            finally
            {
                // Runs on both the success and the error path, so the connection is released
                // before the table or null is returned.
                ser.Cerrar(ref cnn);
            }
            return default;
        }

        //METODO QUE DEVUELVE CADENA CON TEXTO DEL NUMERO RECIBIDO.
        public static string NumeroaLetras(decimal vnum)
        {
            // Turns the integer part of vnum into uppercase Spanish words by splitting it into
            // groups of three digits. Cents are appended as "CON nn/100", e.g. 1234.5 gives "UN
            // MIL DOSCIENTOS TREINTA Y CUATRO CON 50/100".
            string vtxt;
            decimal vnumOriginal = vnum;
            object[] vNumeros = new object[10];
            object[] vDecenas = new object[10];
            object[] vEspeciales = new object[16];
            object[] vCentenas = new object[10];
            object[] vTiraLetras = new object[5];
            vNumeros[1] = "UN ";
            vNumeros[2] = "DOS ";
            vNumeros[3] = "TRES ";
            vNumeros[4] = "CUATRO ";
            vNumeros[5] = "CINCO ";
            vNumeros[6] = "SEIS ";
            vNumeros[7] = "SIETE ";
            vNumeros[8] = "OCHO ";
            vNumeros[9] = "NUEVE ";
            vDecenas[1] = "DIEZ ";
            vDecenas[2] = "VEINTE ";
            vDecenas[3] = "TREINTA ";
            vDecenas[4] = "CUARENTA ";
            vDecenas[5] = "CINCUENTA ";
            vDecenas[6] = "SESENTA ";
            vDecenas[7] = "SETENTA ";
            vDecenas[8] = "OCHENTA ";
            vDecenas[9] = "NOVENTA ";
            // Only 11 to 15 have their own words. Ten comes from vDecenas, and 16 to 19 are built
            // as DIEZ Y SEIS and so on.
            vEspeciales[11] = "ONCE ";
            vEspeciales[12] = "DOCE ";
            vEspeciales[13] = "TRECE ";
            vEspeciales[14] = "CATORCE ";
            vEspeciales[15] = "QUINCE ";
            vCentenas[1] = "CIENTO ";
            vCentenas[2] = "DOSCIENTOS ";
            vCentenas[3] = "TRESCIENTOS ";
            vCentenas[4] = "CUATROCIENTOS ";
            vCentenas[5] = "QUINIENTOS ";
            vCentenas[6] = "SEISCIENTOS ";
            vCentenas[7] = "SETECIENTOS ";
            vCentenas[8] = "OCHOCIENTOS ";
            vCentenas[9] = "NOVECIENTOS ";
            // The suffix added after each group is indexed by group position: 2 is thousands, 3 is
            // millions and 4 is thousands of millions, which is why index 4 is MIL again.
            vTiraLetras[1] = "";
            vTiraLetras[2] = "MIL ";
            vTiraLetras[3] = "MILLONES ";
            vTiraLetras[4] = "MIL ";
            // Only the integer part is spelled out here; the fraction is taken later from
            // vnumOriginal.
            vnum = Conversion.Int(vnum);
            // Str puts a leading space before non-negative numbers, and LTrim removes it so vLen
            // counts only digits.
            string vNum = Strings.LTrim(Conversion.Str(vnum));
            long vLen = Strings.Len(vNum);
            long vConmil = 0;
            long vMil;
            string vSubcad = null;
            string vCmil = "   ";
            string vCmillon = "   ";
            string vCunidad = "   ";
            string vC = "   ";
            vtxt = "";
            // Splits the digits into groups from the right, e.g. 1234567 gives vCmillon "1", vCmil
            // "234" and vCunidad "567". A number with more than 12 digits matches no case, so
            // vConmil stays 0 and no words are produced.
            switch (vLen)
            {
                case 1:
                case 2:
                case 3:
                    {
                        vConmil = 1;
                        vCunidad = vNum;
                        break;
                    }

                case 4:
                case 5:
                case 6:
                    {
                        vConmil = 2;
                        vCmil = vNum.Substring(0, checked((int)(vLen - 3)));
                        vCunidad = Strings.Right(vNum, 3);
                        break;
                    }

                case 7:
                case 8:
                case 9:
                    {
                        vConmil = 3;
                        vCmillon = vNum.Substring(0, checked((int)(vLen - 6)));
                        vCmil = vNum.Substring(checked((int)(vLen - 6)), 3);
                        vCunidad = Strings.Right(vNum, 3);
                        break;
                    }

                case 10:
                case 11:
                case 12:
                    {
                        vConmil = 4;
                        vC = vNum.Substring(0, checked((int)(vLen - 9)));
                        vCmillon = vNum.Substring(checked((int)(vLen - 9)), 3);
                        vCmil = vNum.Substring(checked((int)(vLen - 6)), 3);
                        vCunidad = Strings.Right(vNum, 3);
                        break;
                    }
            }

            // Walks the groups from most to least significant. After each non-zero group its
            // suffix is appended, except that a lone 1 becomes MIL in group 4 and MILLON in group
            // 3. An all-zero millions group under a non-zero top group still adds MILLONES, so
            // 5000000000 gives "CINCO MIL MILLONES".
            for (vMil = vConmil; vMil >= 1L; vMil -= 1L)
            {
                switch (vMil)
                {
                    case 1:
                        {
                            vSubcad = vCunidad;
                            break;
                        }

                    case 2:
                        {
                            vSubcad = vCmil;
                            break;
                        }

                    case 3:
                        {
                            vSubcad = vCmillon;
                            break;
                        }

                    case 4:
                        {
                            vSubcad = vC;
                            break;
                        }
                }

                // Por cada grupo de tres numeros
                long vLenSc = Strings.Len(vSubcad);
                // vNu becomes 1 when the tens digit is zero, which stops the "Y " that normally
                // joins tens and units.
                long vNu = 0;
                // An all-zero group such as the "000" in 1000 adds no words and no suffix.
                if (Conversion.Val(vSubcad) != 0)
                {
                    // Si el grupo es diferente de cero ingresa aqui
                    bool vFinGrupo = false;
                    // vBase is the digit position still to be read (3 hundreds, 2 tens, 1 units),
                    // so a shorter leading group starts at 2 or 1. vFinGrupo ends the group early
                    // once the remaining digits are zero or already spoken.
                    for (long vBase = vLenSc; vBase >= 1L && !vFinGrupo; vBase -= 1L)
                    {
                        switch (vBase)
                        {
                            case 3:
                                {
                                    // Exactly 100 is CIEN; any other hundred uses the table, e.g.
                                    // 234 gives DOSCIENTOS.
                                    if (Conversion.Val(vSubcad) == 100) // Si el tres primeros digitos son 100
                                    {
                                        vtxt += "CIEN ";
                                    }
                                    else
                                    {
                                        vtxt = Conversions.ToString(ObjectType.AddObj(vtxt, vCentenas[checked((int)Math.Round(Conversion.Val(vSubcad.Substring(0, 1))))]));// Ingresa el indice a la matriz de centenas
                                    }

                                    // When the last two digits are zero the group is complete,
                                    // e.g. 300 stops after TRESCIENTOS.
                                    if (vSubcad.Substring(1, 2) == "00") // A la centena que se leyo le quita los ceros que le siguen
                                    {
                                        vFinGrupo = true;
                                    }

                                    break;
                                }

                            case 2:
                                {
                                    // vLenSc - vBase is the index of the tens digit: 1 in a
                                    // three-digit group and 0 in a two-digit one.
                                    if (Conversion.Val(vSubcad.Substring(checked((int)(vLenSc - vBase)), 1)) != 0) // los digitos menores a 20 no termina la subcadena aqui
                                    {
                                        // For 11 to 15 a single special word covers both digits
                                        // and ends the group. Otherwise only the tens word is
                                        // added here, and the units follow in case 1.
                                        if (Conversion.Val(vSubcad.Substring((int)(vLenSc - vBase), 2)) > 10 & Conversion.Val(vSubcad.Substring((int)(vLenSc - vBase), 2)) < 16)
                                        {
                                            vtxt = Conversions.ToString(ObjectType.AddObj(vtxt, vEspeciales[checked((int)Math.Round(Conversion.Val(vSubcad.Substring((int)(vLenSc - vBase), 2))))])); // Ingresa el indice a la matriz de especiales
                                            vFinGrupo = true;
                                        }
                                        else
                                        {
                                            vtxt = Conversions.ToString(ObjectType.AddObj(vtxt, vDecenas[checked((int)Math.Round(Conversion.Val(vSubcad.Substring((int)(vLenSc - vBase), 1))))])); // Ingresa el indice a la matriz de decenas
                                        }

                                        // A zero units digit ends the group, e.g. 40 stops after
                                        // CUARENTA with no "Y".
                                        if (vSubcad.Substring(checked((int)(vLenSc - 1)), 1) == "0")
                                        {
                                            vFinGrupo = true;
                                        }
                                    }
                                    else
                                    {
                                        // With a zero tens digit, e.g. 105, nothing is added here.
                                        // vNu then suppresses "Y", giving CIENTO CINCO.
                                        vNu = 1;
                                    }

                                    break;
                                }

                            case 1:
                                {
                                    // Joins tens and units, e.g. 234 becomes TREINTA Y CUATRO.
                                    if (Conversion.Val(vSubcad) > 9 & vNu == 0)
                                        vtxt += "Y ";

                                    // digitos en la unidad
                                    if (Conversion.Val(vSubcad.Substring(checked((int)(vLenSc - 1)), 1)) == 1 & vMil == 1)
                                        // Si solo es uno EN LA UNIDAD entonces toca leerlo distinto a los demas digitos
                                        vtxt += "UNO ";
                                    else
                                    {
                                        // UNO is used only in the units group. Higher groups take
                                        // UN from the table, e.g. 21000 gives "VEINTE Y UN MIL".
                                        vtxt = Conversions.ToString(ObjectType.AddObj(vtxt, vNumeros[checked((int)Math.Round(Conversion.Val(vSubcad.Substring((int)(vLenSc - 1), 1))))])); // Ingresa el indice a la matriz de numeros
                                    }

                                    break;
                                }
                        }
                    }

                    // Agrega la palabra que indica miles o millones al final de la cadena
                    if (vMil == 4 & Conversion.Val(vSubcad) == 1) // Caso especial para el indice mil en el que el numero sea UNO
                        vtxt += "MIL ";
                    else if (vMil == 3 & Conversion.Val(vSubcad) == 1) // Caso especial para el indice millon en el que el numero sea UNO
                        vtxt += "MILLON ";
                    else
                        vtxt = Conversions.ToString(ObjectType.AddObj(vtxt, vTiraLetras[checked((int)vMil)]));
                }
                else if (vMil == 3 & Conversion.Val(vC) != 0) // Grupo de millones en cero detras de los miles de millones
                    vtxt += "MILLONES ";
            }

            // Si la parte decimal diferente 0 la concatena en la cadena de salida.
            if (decimal.Compare(vnumOriginal, Conversion.Int(vnumOriginal)) != 0)
            {
                // The fraction is scaled to hundredths and rounded, e.g. 0.5 becomes 50, which Str
                // and AllTrim turn into "50".
                vnumOriginal = decimal.Multiply(decimal.Subtract(vnumOriginal, Conversion.Int(vnumOriginal)), 100);
                vnumOriginal = Math.Round(vnumOriginal, 0);
                vtxt = vtxt + "CON " + AllTrim(Conversion.Str(vnumOriginal)) + "/100";
            }

            // The text keeps its trailing space. A zero integer part yields an empty string, or
            // only the "CON nn/100" part.
            return vtxt;
        }

        /// <summary>
        /// Thin wrapper over Trim, used to drop the leading space that Str adds.
        /// </summary>
        public static string AllTrim(string MiCadena)
        {
            return MiCadena.Trim(); // Quita los espacios en blanco
        }

        /// <summary>
        /// Makes sure mIva holds a table named IVA with columns Codigo, NumIVA, Descripcion,
        /// Importe and Impuesto, replacing the caller's reference when it has to build one. A table
        /// that already has columns is returned unchanged.
        /// </summary>
        public DataTable MakeTableMIVA(ref DataTable mIva)
        {
            bool vExiste;
            try
            {
                // vExiste set to true means the table must be built; any columns already present
                // mean it is kept as is.
                if (mIva.Columns.Count > 0)
                    vExiste = false;
                else
                {
                    vExiste = true;
                }
            }

            catch (Exception ex)
            {
                // A null mIva throws on Columns, and that case is also treated as needing a new
                // table.
                Exception e = ex;
                vExiste = true;
            }

            if (vExiste)
            {
                // Because mIva is passed by ref, the caller's variable now points to this new
                // table.
                mIva = new DataTable("IVA");
                mIva = new DataTable("IVA");
                DataColumn dc = new DataColumn("Codigo", typeof(int));
                mIva.Columns.Add(dc);
                DataColumn dcNumIVA;
                DataColumn dcDescripcion;
                DataColumn dcImporte;
                DataColumn dcImpuesto;
                dcNumIVA = new DataColumn("NumIVA", typeof(string));
                mIva.Columns.Add(dcNumIVA);
                dcDescripcion = new DataColumn("Descripcion", typeof(string));
                mIva.Columns.Add(dcDescripcion);
                dcImporte = new DataColumn("Importe", typeof(decimal));
                mIva.Columns.Add(dcImporte);
                dcImpuesto = new DataColumn("Impuesto", typeof(decimal));
                mIva.Columns.Add(dcImpuesto);
            }

            return mIva;
        }

        /// <summary>
        /// Checks a code typed in a text box against a table and shows its description. It returns
        /// "0" on success and a message otherwise.
        /// </summary>
        public string validacion_codigo_dgtabla_dependiente(ref Button BotonGrabar, ref TextBox textbox_codigo, ref TextBox Text_descripcion, string nombre_campo_codigo, string nombre_tabla, string nombre_campo_descripcion, string campo_buscado, string codigo_empresa)
        {
            string V_cod_tabla;
            Funcion fun = new Funcion();
            V_cod_tabla = "0";
            // Both a non-blank code and an enabled save button are required; if either is missing,
            // the method returns "Debe cargar un codigo" and moves focus to the code box.
            if (BotonGrabar.Enabled & "" + textbox_codigo.Text.Trim() != "")
            {
                textbox_codigo.Tag = fun.Validar_Tabla(nombre_campo_codigo, nombre_tabla, campo_buscado, textbox_codigo.Text, codigo_empresa);
                // The lookup result is kept in the text box's Tag, and a result equal to 0 means
                // the code was not found.
                if (ObjectType.ObjTst(textbox_codigo.Tag, 0, false) == 0)
                {
                    V_cod_tabla = "Codigo No Existe!!!";
                    Text_descripcion.Text = "";
                    textbox_codigo.Focus();
                }
                else
                {
                    // The company code is converted to long only on this path, after the code has
                    // been found.
                    Text_descripcion.Text = fun.Descripcion_Tabla(nombre_campo_descripcion, nombre_tabla, campo_buscado, textbox_codigo.Text, Conversions.ToLong(codigo_empresa));
                }
            }
            else
            {
                V_cod_tabla = "Debe cargar un codigo";
                textbox_codigo.Focus();
            }

            if ("" + V_cod_tabla.Trim() == "") V_cod_tabla = "0";
            return V_cod_tabla;
        }

        /// <summary>
        /// Returns the largest value of a column for one company plus one, for use as the next
        /// number, e.g. a maximum of 41 gives 42.
        /// </summary>
        public long MaximoMas1Ultimo(string nombre_campo, string nombre_tabla, string codEmpresa)
        {
            long valor;
            long valor2 = 1;
            ser = new ABD();
            cnn = ser.Abrir();
            sql = "";
            sql = "SELECT MAX(" + nombre_campo + ") AS maximo FROM " + nombre_tabla + " where CODEMPRESA = @codEmpresa ";
            cmd = new SqlCommand(sql, cnn);
            cmd.Parameters.AddWithValue("@codEmpresa", codEmpresa ?? "");
            // The connection and reader are opened before the try, so failures there reach the
            // caller instead of the catch below.
            dr = cmd.ExecuteReader();
            try
            {
                dr.Read();
                valor2 = Conversions.ToLong(ObjectType.AddObj(dr["maximo"], 1));
                valor = valor2;
            }
            catch (Exception ex)
            {
                Exception v = ex;
                // valor2 still holds its initial 1 when reading or converting fails, so such a
                // failure, including a company with no rows, returns 1.
                valor = valor2;
            }
            finally
            {
                dr.Close();
                ser.Cerrar(ref cnn);
            }

            return valor;
        }

        /// <summary>
        /// Runs a one-off SCRIPT.SQL found next to the running assembly once the user confirms it.
        /// It returns true only when the script ran and the file was deleted.
        /// </summary>
        public bool EjecutarScript()
        {
            string script;
            var rtb = new RichTextBox();
            ser = new ABD();
            cnn = ser.Abrir();
            try
            {
                script = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location) + "\\" + "SCRIPT.SQL";
                sql = "";
                if (!File.Exists(script))
                {
                    return false;
                }

                // RichTextBox is used only to read the file as plain text into sql.
                rtb.LoadFile(script, RichTextBoxStreamType.PlainText);
                sql = rtb.Text;
                if (!sql.Equals(""))
                {
                    // The confirmation dialog shows the full script text, and answering No leaves
                    // the file in place.
                    if (Interaction.MsgBox("¿Desea ejecutar este SCRIPT?" + Constants.vbCrLf + sql, MsgBoxStyle.YesNo | MsgBoxStyle.Question, "Función") == MsgBoxResult.Yes)
                    {
                        ser.Abrir(ref cnn);
                        cmd = new SqlCommand();
                        cmd.Connection = cnn;
                        cmd.CommandText = sql;
                        // The whole file is sent as a single command text.
                        cmd.ExecuteNonQuery();
                        rtb.Dispose();
                        // The file is deleted only after a successful run, so it will not be
                        // offered again. If execution throws, the file remains and false is
                        // returned.
                        File.Delete(script);
                        return true;
                    }
                    else
                    {
                        return false;
                    }
                }
                else
                {
                    return false;
                }
            }
            catch (Exception ex)
            {
                // Every failure is swallowed here without a message, and the method reports false.
                Exception ERROR = ex;
                return false;
            }
            finally
            {
                ser.Cerrar(ref cnn);
            }
        }

        /// <summary>
        /// Returns the highest opening number for a cash register and company whose opening date
        /// relates to that register's latest opening date through the operator in forma, or 0 when
        /// none match.
        /// </summary>
        public long VerificarApertura(long numCaja, long codEmpresa, string fechaApertura, string forma, long CodTurno)
        {
            SqlDataReader dr = null;
            SqlCommand cmd = new SqlCommand();

            sql = "";
            // forma is inserted as a SQL comparison operator. With "=" the query looks at openings
            // on the latest date, and with "<" it looks at openings before that date.
            sql = "SELECT MAX(C.NUMAPERTURA) AS numapertura,MAX(C.FECAPERTURA) FROM CAJAAPERTURA C WHERE C.NUMCAJA = " + Conversions.ToString(numCaja) + " AND C.CODEMPRESA = " + Conversions.ToString(codEmpresa) +
                " AND ( C.FECAPERTURA " + forma + " (SELECT MAX(CC.FECAPERTURA) FROM CAJAAPERTURA CC  WHERE CC.NUMCAJA = " + Conversions.ToString(numCaja) + " AND CC.CODEMPRESA = " + Conversions.ToString(codEmpresa) + " )) ";

            try
            {
                cnn = new SqlConnection();
                // Uses the shared ser field, which this method does not create.
                cnn = ser.Abrir();
                cmd.Connection = cnn;
                cmd.CommandText = sql;
                dr = cmd.ExecuteReader();
                dr.Read();
                // MAX returns one row with NULL when nothing matches, and that case returns 0.
                if (!dr.IsDBNull(0))
                    return Conversions.ToLong(dr["numapertura"]);
                else
                {
                    return 0;
                }
            }
            catch (Exception ex)
            {
                // After the message box the method falls through to return 0.
                Interaction.MsgBox(ex.ToString());
            }
            finally
            {
                if (dr != null) dr.Close();
                ser.Cerrar(ref cnn);
            }

            return default;
        }

        /// <summary>
        /// Reports whether the register already has an opening for the given shift, company and
        /// exact date.
        /// </summary>
        public bool VerificarAperturaFecha(long numCaja, long codEmpresa, string fechaAPERTURA, string forma, long CodTurno)
        {
            SqlDataReader dr = null;
            SqlCommand cmd = new SqlCommand();

            // Si el usando tiene permiso de usar otros turnos se debe preguntar por el turno actual que pueda acceder, de manera 
            // que su apertura de caja la hagan el mismo y no otro con turnos diferente para no generar problemas al respectivo usuario.

            sql = "";
            sql = "SELECT C.NUMAPERTURA FROM CAJAAPERTURA C WHERE C.NUMCAJA = " + Conversions.ToString(numCaja) + " AND C.CODTURNO = " + Conversions.ToString(CodTurno) + " AND C.CODEMPRESA = " + Conversions.ToString(codEmpresa) +
                " AND C.FECAPERTURA = CAST(@fechaApertura AS DATETIME) ";

            try
            {
                cnn = new SqlConnection();
                cnn = ser.Abrir();
                cmd.Connection = cnn;
                cmd.CommandText = sql;
                // The date string is cast to DATETIME by the server, so its format must be one
                // that SQL Server can convert.
                cmd.Parameters.AddWithValue("@fechaApertura", fechaAPERTURA ?? "");
                dr = cmd.ExecuteReader();
                // Existence is enough, so the rows themselves are never read.
                if (dr.HasRows)
                    return true;
                else
                {
                    return false;
                }
            }
            catch (Exception ex)
            {
                Interaction.MsgBox(ex.ToString());
            }
            finally
            {
                if (dr != null) dr.Close();
                ser.Cerrar(ref cnn);
            }

            return default;
        }

        /// <summary>
        /// Opens a reader over the SISTEMAS row for the given system code, with its update
        /// timestamp as the raw value, a date-only FECHA and a HORA column.
        /// </summary>
        public SqlDataReader FechaSistema(long Codigo_De_Sistemas, long CODEMPRESA)
        {
            SqlCommand cmd = new SqlCommand();
            SqlConnection cnn = new SqlConnection();

            // The connection is local to this method, and the reader below takes ownership of it.
            ser.Abrir(ref cnn);

            try
            {
                sql = "";
                sql = "SELECT RTRIM(S.NUMSISTEMAS) AS NUMSISTEMAS, RTRIM(S.DESSISTEMAS) AS DESSISTEMAS,   CONVERT(DATE,S.FECHAACTUALIZACION,103) AS FECHA, CONVERT(DATETIME,S.FECHAACTUALIZACION,103) AS HORA,  S.FECHAACTUALIZACION " +
                    " FROM SISTEMAS S WHERE " +
                    " S.CODSISTEMAS = " + Conversions.ToString(Codigo_De_Sistemas) + " ";
                cmd.Connection = cnn;
                cmd.CommandText = sql;
                // CloseConnection ties the connection to the reader, so the caller must close the
                // returned reader to release it. The reader is also stored in the shared dr field.
                dr = cmd.ExecuteReader(CommandBehavior.CloseConnection);
            }
            catch (Exception ex)
            {
                // After an error the method returns whatever the shared dr field currently holds.
                Interaction.MsgBox(ex.ToString());
            }

            return dr;
        }

        /// <summary>
        /// Runs any SQL text and returns the first column of the first row converted to a string.
        /// </summary>
        public string ExecuteScalar(string _consulta)
        {
            ser = new ABD();
            cnn = ser.Abrir();
            sql = "";
            sql = _consulta;
            cmd = new SqlCommand(sql, cnn);
            try
            {
                return Conversions.ToString(cmd.ExecuteScalar());
            }
            catch (Exception ex)
            {
                Exception e = ex;
                // Any failure during execution or conversion returns an empty string with no
                // message.
                return "";
            }
            finally
            {
                ser.Cerrar(ref cnn);
            }
        }

        /// <summary>
        /// Same result as ExecuteScalar, but the command is created inside the try and the shared
        /// sql field is left untouched.
        /// </summary>
        public string ConsultarDato(string sql_comando)
        {
            ser = new ABD();
            cnn = ser.Abrir();

            try
            {
                cmd = new SqlCommand(sql_comando, cnn);
                return Conversions.ToString(cmd.ExecuteScalar());
            }
            catch (Exception ex)
            {
                Exception e = ex;
                return "";
            }
            finally
            {
                // Releases the connection after the value has been read or the error has been
                // turned into an empty string.
                ser.Cerrar(ref cnn);
            }
        }
    }
}
