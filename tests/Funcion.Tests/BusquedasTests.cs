/*
 * Checks Funcion's generic look-ups: Validar_*, Descripcion_Tabla, TraeImporte, DsRecorrerTabla,
 * ExisteResgistroParaMiEmpresa and ExistePrioridad. The callers pass the table and column names
 * themselves. Rows are inserted through Datos for a fresh Empresa. Each test then checks a hit, a
 * miss, or a row that belongs to another company.
 */
using System.Data;
using Xunit;

namespace Funcion.Tests
{
    // Look-ups and existence checks on any table.
    public class BusquedasTests
    {
        readonly Empresa emp = new Empresa();
        readonly Funcion fn = new Funcion();

        /// <summary>
        /// Inserts one client type for company e under a key from Datos.Nuevo and returns that key.
        /// </summary>
        long TipoCliente(Empresa e, string num, string des)
        {
            long cod = Datos.Nuevo("TIPOCLIENTE", "CODTIPOCLIENTE");
            Datos.Ejecutar("INSERT INTO TIPOCLIENTE (CODTIPOCLIENTE, NUMTIPOCLIENTE, DESTIPOCLIENTE, CODEMPRESA) VALUES (@p0, @p1, @p2, @p3)", cod, num, des, e.Codigo);
            return cod;
        }

        [Fact]
        public void ValidarTabla_YDescripcionTabla_BuscanElCodigoDeLaEmpresa()
        {
            long cod = TipoCliente(emp, "TC1", "MAYORISTA");
            var otra = new Empresa();
            string e = emp.Codigo.ToString();
            Assert.Equal(cod, fn.Validar_Tabla("CODTIPOCLIENTE", "TIPOCLIENTE", "NUMTIPOCLIENTE", "TC1", e));
            // The same number under a second company gives 0, so Validar_Tabla filters on the
            // company code passed as text.
            Assert.Equal(0L, fn.Validar_Tabla("CODTIPOCLIENTE", "TIPOCLIENTE", "NUMTIPOCLIENTE", "TC1", otra.Codigo.ToString()));
            // Validar_Tabla_Sin_Empresa has no company argument and finds the row by its key
            // alone.
            Assert.Equal(cod, fn.Validar_Tabla_Sin_Empresa("CODTIPOCLIENTE", "TIPOCLIENTE", "CODTIPOCLIENTE", cod.ToString()));
            Assert.Equal("MAYORISTA", fn.Descripcion_Tabla("DESTIPOCLIENTE", "TIPOCLIENTE", "NUMTIPOCLIENTE", "TC1", emp.Codigo));
            Assert.True(fn.Validar_Tabla_cod_string("CODTIPOCLIENTE", "TIPOCLIENTE", "NUMTIPOCLIENTE", "TC1", e));
            // The condition ends in "CODEMPRESA =", and the company code passed separately has to
            // complete it.
            Assert.True(fn.Validar_NumCodigo("CODTIPOCLIENTE", "TIPOCLIENTE", "NUMTIPOCLIENTE = 'TC1' AND CODEMPRESA =", emp.Codigo));
            DataTable filas = fn.DsRecorrerTabla("NUMTIPOCLIENTE", "TIPOCLIENTE", "DESTIPOCLIENTE", "MAYORISTA", emp.Codigo).Tables[0];
            Assert.Single(filas.Rows);
            // The matched column comes back under the name NUMCODIGO, whatever column was asked
            // for.
            Assert.Equal("TC1", filas.Rows[0]["NUMCODIGO"]);
        }

        [Fact]
        public void Busquedas_DeUnCodigoQueNoEsta_DanCeroOFalso()
        {
            TipoCliente(emp, "TC2", "MINORISTA");
            string e = emp.Codigo.ToString();
            int antes = Datos.Mensajes;
            Assert.Equal(0L, fn.Validar_Tabla("CODTIPOCLIENTE", "TIPOCLIENTE", "NUMTIPOCLIENTE", "NO-HAY", e));
            Assert.Equal(0L, fn.Validar_Tabla_Sin_Empresa("CODTIPOCLIENTE", "TIPOCLIENTE", "NUMTIPOCLIENTE", "NO-HAY"));
            // A miss gives 0, false or an empty table. Descripcion_Tabla gives the text "0" rather
            // than an empty string.
            Assert.Equal("0", fn.Descripcion_Tabla("DESTIPOCLIENTE", "TIPOCLIENTE", "NUMTIPOCLIENTE", "NO-HAY", emp.Codigo));
            Assert.False(fn.Validar_Tabla_cod_string("CODTIPOCLIENTE", "TIPOCLIENTE", "NUMTIPOCLIENTE", "NO-HAY", e));
            Assert.False(fn.Validar_NumCodigo("CODTIPOCLIENTE", "TIPOCLIENTE", "NUMTIPOCLIENTE = 'NO-HAY' AND CODEMPRESA =", emp.Codigo));
            Assert.Equal(0m, fn.TraeImporte("ULTIMOCOSTO", "PRODUCTOS", "CODIGOBARRA", "NO-HAY", e));
            Assert.Empty(fn.DsRecorrerTabla("NUMTIPOCLIENTE", "TIPOCLIENTE", "DESTIPOCLIENTE", "NO-HAY", emp.Codigo).Tables[0].Rows);
            // None of the misses above may add to Datos.Mensajes.
            Assert.Equal(antes, Datos.Mensajes);
        }

        [Fact]
        public void TraeImporte_DaElImporteDelProducto()
        {
            Datos.Ejecutar("INSERT INTO PRODUCTOS (CODPRODUCTO, CODIGOBARRA, DESPRODUCTO, ULTIMOCOSTO, CODEMPRESA) VALUES (@p0, @p1, 'YERBA', 12500.50, @p2)",
                Datos.Nuevo("PRODUCTOS", "CODPRODUCTO"), "B" + emp.Codigo, emp.Codigo);
            Assert.Equal(12500.50m, fn.TraeImporte("ULTIMOCOSTO", "PRODUCTOS", "CODIGOBARRA", "B" + emp.Codigo, emp.Codigo.ToString()));
        }

        [Fact]
        public void ExisteRegistroYPrioridad_SegunLasFilasDeLaEmpresa()
        {
            var vacia = new Empresa();
            // The test expects a fresh Empresa to have MONEDA rows but no TIPOCLIENTE rows.
            Assert.True(fn.ExisteResgistroParaMiEmpresa("MONEDA", emp.Codigo));
            Assert.False(fn.ExisteResgistroParaMiEmpresa("TIPOCLIENTE", vacia.Codigo, "CODEMPRESA"));
            Assert.True(fn.ExistePrioridad("MONEDA", "CODMONEDA", (int)emp.Codigo));
            // After every priority of the company is set to 0, ExistePrioridad must give false.
            Datos.Ejecutar("UPDATE MONEDA SET PRIORIDAD = 0 WHERE CODEMPRESA = @p0", emp.Codigo);
            Assert.False(fn.ExistePrioridad("MONEDA", "CODMONEDA", (int)emp.Codigo, "CODEMPRESA", "PRIORIDAD"));
        }
    }
}
