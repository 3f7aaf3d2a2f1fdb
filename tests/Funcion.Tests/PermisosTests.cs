/*
 * Checks how the MODULOUSUARIO flags of one user, module and system decide which screen buttons
 * become visible, and whether a menu option opens. The constructor creates a system and a module
 * for each test, and Permisos stores one flag row for them. Each Otorgarpermisos variant takes
 * buttons by ref and sets their Visible, starting from a state opposite to the one expected.
 */
using System.Linq;
using System.Windows.Forms;
using Xunit;

namespace Funcion.Tests
{
    // Permissions (MODULOUSUARIO) that show or hide a screen's buttons, and Entrar_OpciondeMenu.
    public class PermisosTests
    {
        readonly Empresa emp = new Empresa();
        readonly Funcion fn = new Funcion();
        /// <summary>
        /// Built from generated keys, so each test's system number and module name differ from
        /// those of every other test.
        /// </summary>
        readonly string sistema, modulo;
        readonly long codModulo;

        /// <summary>
        /// The system row goes in first because the module row refers to it through CODSISTEMAS.
        /// </summary>
        public PermisosTests()
        {
            long sis = Datos.Nuevo("SISTEMAS", "CODSISTEMAS");
            sistema = "NS" + sis;
            Datos.Ejecutar("INSERT INTO SISTEMAS (CODSISTEMAS, NUMSISTEMAS, DESSISTEMAS, CODEMPRESA) VALUES (@p0, @p1, 'VENTAS', @p2)", sis, sistema, emp.Codigo);
            codModulo = Datos.Nuevo("MODULOS", "CODMODULO");
            modulo = "CLIENTES " + codModulo;
            Datos.Ejecutar("INSERT INTO MODULOS (CODMODULO, CODSISTEMAS, DESMODULO, CODEMPRESA) VALUES (@p0, @p1, @p2, @p3)", codModulo, sis, modulo, emp.Codigo);
        }

        // Flags in the order S, I, U, D, P, VENCIDAS, LIMITECREDITO, DESC, ANULAR.
        void Permisos(long usuario, params int[] f) =>
            Datos.Ejecutar("INSERT INTO MODULOUSUARIO (CODUSUARIO, CODMODULO, CODEMPRESA, [SELECT], [INSERT], [UPDATE], [DELETE], [PRINT], VENCIDAS, LIMITECREDITO, [DESC], ANULAR) " +
                "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11)",
                usuario, codModulo, emp.Codigo, f[0], f[1], f[2], f[3], f[4], f[5], f[6], f[7], f[8]);

        /// <summary>
        /// Builds n buttons with one starting visibility, so the test can see the call change them.
        /// </summary>
        static Button[] Botones(int n, bool visibles) => Enumerable.Range(0, n).Select(_ => new Button { Visible = visibles }).ToArray();

        static bool[] Visibles(Button[] b) => b.Select(x => x.Visible).ToArray();

        [Fact]
        public void SinReporte_NavegacionNuevoModificarYBorrarSegunSusPermisos()
        {
            // Here SELECT shows the navigation buttons and Buscar, UPDATE shows Modificar, and
            // DELETE and INSERT are 0, which hides Borrar and Nuevo. PRINT has no button in this
            // variant.
            Permisos(emp.Usuario, 1, 0, 1, 0, 1, 0, 0, 0, 0);
            Button[] b = Botones(8, false);   // Anterior, Primero, Siguiente, Ultimo, Borrar, Buscar, Nuevo, Modificar
            Assert.True(fn.Otorgarpermisos_sin_reporte(modulo, sistema, emp.Usuario, "", "", "", "", ref b[0], ref b[1], ref b[2], ref b[3], ref b[4], ref b[5], ref b[6], ref b[7], emp.Codigo));
            Assert.Equal(new[] { true, true, true, true, false, true, false, true }, Visibles(b));
        }

        [Fact]
        public void SinPermisos_OcultaTodoYDevuelveFalso()
        {
            // Ten buttons: b[0]–b[7] for the plain call, b[8] for Anular, and b[9] for the report
            // button.
            Button[] b = Botones(10, true);
            // With no flag row, every button is hidden and the call returns false. The menu lookup
            // gives 0.
            Assert.False(fn.Otorgarpermisos_sin_reporte(modulo, sistema, emp.Usuario, "", "", "", "", ref b[0], ref b[1], ref b[2], ref b[3], ref b[4], ref b[5], ref b[6], ref b[7], emp.Codigo));
            Assert.All(b.Take(8), x => Assert.False(x.Visible));
            Assert.Equal(0L, fn.Entrar_OpciondeMenu(emp.Usuario, modulo, emp.Codigo, sistema));
            // VENCIDAS and LIMITECREDITO are set, but no button follows them, so the button calls
            // must still hide everything.
            Permisos(emp.Usuario, 0, 0, 0, 0, 0, 1, 1, 0, 0);    // only flags that no button follows
            b = Botones(10, true);
            // The anular variant takes nine buttons. The ninth is the Anular button.
            Assert.False(fn.Otorgarpermisos_sin_reporte_anular(modulo, sistema, emp.Usuario, "", "", "", "", ref b[0], ref b[1], ref b[2], ref b[3], ref b[4], ref b[5], ref b[6], ref b[7], ref b[8], emp.Codigo));
            Assert.All(b.Take(9), x => Assert.False(x.Visible));
            // PRINT is 0, so the report button stays hidden.
            Assert.False(fn.Otorgarpermisos_reportes(modulo, sistema, emp.Usuario, "", "", "", "", ref b[9], emp.Codigo));
            Assert.False(b[9].Visible);
            Assert.Equal(codModulo, fn.Entrar_OpciondeMenu(emp.Usuario, modulo, emp.Codigo, sistema));   // the menu counts every flag
        }

        [Fact]
        public void Reportes_ElBotonSigueAlPermisoDeImprimir()
        {
            // Only PRINT is set, and that alone makes the report call return true and show the
            // button.
            Permisos(emp.Usuario, 0, 0, 0, 0, 1, 0, 0, 0, 0);
            var mostrar = new Button { Visible = false };
            Assert.True(fn.Otorgarpermisos_reportes(modulo, sistema, emp.Usuario, "", "", "", "", ref mostrar, emp.Codigo));
            Assert.True(mostrar.Visible);
        }

        [Fact]
        public void SinAlgunBoton_YAnular_SiguenASusPermisos()
        {
            // SELECT 0 hides the navigation buttons and Buscar. INSERT, UPDATE, DELETE and ANULAR
            // set to 1 show Nuevo, Modificar, Borrar and Anular, and the call still returns true.
            Permisos(emp.Usuario, 0, 1, 1, 1, 0, 0, 0, 0, 1);
            Button[] b = Botones(7, false);   // Anterior, Primero, Siguiente, Ultimo, Borrar, Buscar, Nuevo
            Assert.True(fn.Otorgarpermisos_sin_AlgunBoton(modulo, sistema, emp.Usuario, "", "", "", "", ref b[0], ref b[1], ref b[2], ref b[3], ref b[4], ref b[5], ref b[6], emp.Codigo));
            Assert.Equal(new[] { false, false, false, false, true, false, true }, Visibles(b));
            b = Botones(9, false);            // ... Nuevo, Modificar, Anular
            Assert.True(fn.Otorgarpermisos_sin_reporte_anular(modulo, sistema, emp.Usuario, "", "", "", "", ref b[0], ref b[1], ref b[2], ref b[3], ref b[4], ref b[5], ref b[6], ref b[7], ref b[8], emp.Codigo));
            Assert.Equal(new[] { false, false, false, false, true, false, true, true, true }, Visibles(b));
        }

        [Fact]
        public void EntrarOpcionDeMenu_DaElModuloConAlgunPermiso()
        {
            // Any single flag, here ANULAR, opens the menu option. The same user and module under
            // another system number give 0.
            Permisos(emp.Usuario, 0, 0, 0, 0, 0, 0, 0, 0, 1);
            Assert.Equal(codModulo, fn.Entrar_OpciondeMenu(emp.Usuario, modulo, emp.Codigo, sistema));
            Assert.Equal(0L, fn.Entrar_OpciondeMenu(emp.Usuario, modulo, emp.Codigo, "OTRO"));
        }
    }
}
