/*
 * Drives Funcion's form field helpers with Windows Forms controls that are never shown. The
 * constructor writes three client types, numbers 9, 10 and 11, for the test's own company. Each
 * helper returns "0" or a warning text and changes the controls it gets by ref. It may clear Text,
 * fill a label or text box with the description, or put the internal code in Tag. Codigo reads a
 * type's internal code back so a Tag can be checked.
 */
using System.Data;
using System.Linq;
using System.Windows.Forms;
using Xunit;

namespace Funcion.Tests
{
    // Form field helpers on Windows Forms controls: code checks, descriptions and report ranges.
    public class FormularioTests
    {
        readonly Empresa emp = new Empresa();
        readonly Funcion fn = new Funcion();
        readonly string e;
        const string Cod = "CODTIPOCLIENTE", Num = "NUMTIPOCLIENTE", Des = "DESTIPOCLIENTE", Tabla = "TIPOCLIENTE";

        public FormularioTests()
        {
            e = emp.Codigo.ToString();
            // The codes run on from c: number 9 gets c, 10 gets c+1 and 11 gets c+2.
            long c = Datos.Nuevo(Tabla, Cod);
            foreach (var (n, d) in new[] { ("9", "ALFA"), ("10", "BETA"), ("11", "GAMA") })
                Datos.Ejecutar("INSERT INTO TIPOCLIENTE (CODTIPOCLIENTE, NUMTIPOCLIENTE, DESTIPOCLIENTE, CODEMPRESA) VALUES (@p0, @p1, @p2, @p3)", c++, n, d, emp.Codigo);
        }

        /// <summary>
        /// The code column comes back boxed as decimal, so it is unboxed as decimal before the cast
        /// to long.
        /// </summary>
        long Codigo(string num) => (long)(decimal)Datos.Ejecutar("SELECT CODTIPOCLIENTE FROM TIPOCLIENTE WHERE NUMTIPOCLIENTE = @p0 AND CODEMPRESA = @p1", num, emp.Codigo);

        [Fact]
        public void CrearValidatedCodigo_AvisaSiElCodigoYaExiste()
        {
            var grabar = new Button { Text = "&Grabar" };
            TextBox codigo = new TextBox { Text = "10" }, siguiente = new TextBox();
            // While the button reads &Grabar, an existing number is refused and the box is
            // cleared, while an unused number such as 12 is kept.
            Assert.Equal("Código Existe..!!!", fn.crear_validated_codigo(ref grabar, ref codigo, ref siguiente, Cod, Tabla, Num, e));
            Assert.Equal("", codigo.Text);
            codigo.Text = "12";
            Assert.Equal("Código Nuevo!!!", fn.crear_validated_codigo(ref grabar, ref codigo, ref siguiente, Cod, Tabla, Num, e));
            Assert.Equal("12", codigo.Text);
            // With the button reading &Modificar, the same existing number gives "0", since an
            // existing row is being edited.
            grabar.Text = "&Modificar";
            codigo.Text = "10";
            Assert.Equal("0", fn.crear_validated_codigo(ref grabar, ref codigo, ref siguiente, Cod, Tabla, Num, e));
        }

        [Fact]
        public void CodigoDependiente_PoneLaDescripcionYElCodigo()
        {
            var grabar = new Button();
            var codigo = new TextBox { Text = "10" };
            var etiqueta = new Label();
            Assert.Equal("0", fn.validacion_codigo_tabla_dependiente(ref grabar, ref codigo, ref etiqueta, Cod, Tabla, Des, Num, e));
            Assert.Equal("BETA", etiqueta.Text);
            // Tag receives the internal code of number 10 as a long, not the number typed.
            Assert.Equal(Codigo("10"), codigo.Tag);
            codigo.Text = "99";
            Assert.Equal("Codigo No Existe!!!", fn.validacion_codigo_tabla_dependiente(ref grabar, ref codigo, ref etiqueta, Cod, Tabla, Des, Num, e));
            Assert.Equal("", codigo.Text);
            Assert.Equal("", etiqueta.Text);
            var descripcion = new TextBox();
            codigo.Text = "11";
            Assert.Equal("0", fn.validacion_codigo_dgtabla_dependiente(ref grabar, ref codigo, ref descripcion, Cod, Tabla, Des, Num, e));
            Assert.Equal("GAMA", descripcion.Text);
            codigo.Text = "99";
            Assert.Equal("Codigo No Existe!!!", fn.validacion_codigo_dgtabla_dependiente(ref grabar, ref codigo, ref descripcion, Cod, Tabla, Des, Num, e));
            Assert.Equal("", descripcion.Text);
            // With the save button disabled, the answer becomes the request for a code.
            grabar.Enabled = false;
            Assert.Equal("Debe cargar un codigo", fn.validacion_codigo_dgtabla_dependiente(ref grabar, ref codigo, ref descripcion, Cod, Tabla, Des, Num, e));
        }

        [Fact]
        public void DescripcionYCodigoDeRango()
        {
            var desde = new TextBox { Text = "9" };
            var etiqueta = new Label();
            Assert.Equal("0", fn.descripcion_rango(ref desde, ref etiqueta, Num, Tabla, Des, e));
            Assert.Equal("ALFA", etiqueta.Text);
            Assert.Equal("0", fn.codigo_rango(ref desde, Cod, Tabla, Num, e));
            // Here Tag holds the code as text, where the dependent helper above stored a long.
            Assert.Equal(Codigo("9").ToString(), desde.Tag);
            desde.Text = "99";
            Assert.Equal("Codigo no existe...Verifique!!!", fn.descripcion_rango(ref desde, ref etiqueta, Num, Tabla, Des, e));
            Assert.Equal("", etiqueta.Text);
            desde.Text = "";
            // An empty number leaves Tag as an empty string, not null.
            fn.codigo_rango(ref desde, Cod, Tabla, Num, e);
            Assert.Equal("", desde.Tag);
        }

        [Fact]
        public void ValidacionesDeRango_ElHastaNoPuedeSerMenor()
        {
            const string aviso = "El Hasta no puede ser menor al desde. Favor Verifique....";
            TextBox desde = new TextBox { Text = "9" }, hasta = new TextBox { Text = "10" };
            // 9 up to 10 passes even though "9" sorts after "10" as text, while B up to A fails,
            // so digits are compared by value and letters as text.
            Assert.Equal("0", fn.validacion_rango_informe(ref desde, ref hasta));
            Assert.True(fn.validated_rango_informe(ref desde, ref hasta));
            desde.Text = "B"; hasta.Text = "A";
            Assert.Equal(aviso, fn.validacion_rango_informe(ref desde, ref hasta));
            Assert.Equal("", hasta.Text);
            desde.Text = "10"; hasta.Text = "9";
            Assert.False(fn.validated_rango_informe(ref desde, ref hasta));
            // On failure this variant keeps the hasta text and selects it (one character, "9")
            // instead of clearing it.
            Assert.Equal(1, hasta.SelectionLength);
            // The same check is reached through Control references by an overload, since ref
            // arguments must match the parameter type exactly.
            Control d = desde, h = hasta;
            Assert.Equal(aviso, fn.validacion_rango_informe(ref d, ref h));
            Assert.Equal("", hasta.Text);
            // The _por_COD variant compares the codes in Tag, 5 against 3 and then 5 against 7,
            // rather than the texts.
            desde.Tag = 5; hasta.Tag = 3; hasta.Text = "3";
            Assert.Equal(aviso, fn.validacion_rango_informe_por_COD(ref desde, ref hasta));
            hasta.Tag = 7; hasta.Text = "7";
            Assert.Equal("0", fn.validacion_rango_informe_por_COD(ref desde, ref hasta));
        }

        [Fact]
        public void ArmarCondicionesInforme_FiltraElRangoConCerosOSinEllos()
        {
            Control desde = new TextBox { Text = "9" }, hasta = new TextBox { Text = "10" };
            // Numeros runs a condition through Buscar_Datos, whose where text ends with the
            // company code, and returns the numbers found in order.
            string[] Numeros(string condicion) =>
                fn.Buscar_Datos(Cod, Num, Des, Tabla, "1 = 1" + condicion + " AND CODEMPRESA =", emp.Codigo).Rows.Cast<DataRow>().Select(f => (string)f["NUMCODIGO"]).ToArray();
            Assert.Equal(new[] { "9", "10" }, Numeros(fn.armar_condiciones_informe("", Num, ref desde, ref hasta)));
            hasta.Text = "";
            Assert.Equal(new[] { "9", "10", "11" }, Numeros(fn.armar_condiciones_informe("", Num, ref desde, ref hasta)));
            desde.Text = ""; hasta.Text = "10";
            // With 10 and 0, an empty desde up to 10 gives 9 and 10. With 10 and 1, the range 10
            // to 11 gives both rows.
            Assert.Equal(new[] { "9", "10" }, Numeros(fn.armar_condiciones_informe("", Num, ref desde, ref hasta, 10, 0)));
            desde.Text = "10"; hasta.Text = "11";
            Assert.Equal(new[] { "10", "11" }, Numeros(fn.armar_condiciones_informe("", Num, ref desde, ref hasta, 10, 1)));
            // With 10 and 2 no condition is built and the result is null.
            Assert.Null(fn.armar_condiciones_informe("", Num, ref desde, ref hasta, 10, 2));
        }
    }
}
