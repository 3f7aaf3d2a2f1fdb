/*
 * Checks the user log-in query, the accounting period stored in CONPARAMETRO, and which journal
 * table an entry number belongs to. Every test works on its own Empresa, so a second new Empresa
 * serves as a company with no data.
 */
using System;
using System.Data.SqlClient;
using Xunit;

namespace Funcion.Tests
{
    // Log-in (usuario) and the accounting period: Periodo_Fecha_Inicio/Fin, FechaEnPeriodo, AsientoDeDonde.
    public class PeriodoTests
    {
        readonly Empresa emp = new Empresa();
        readonly Funcion fn = new Funcion();

        /// <summary>
        /// The period runs from 1 July 2025 to 30 June 2026. Both dates are parsed as dd/mm/yyyy.
        /// </summary>
        void Periodo() =>
            Datos.Ejecutar("INSERT INTO CONPARAMETRO (CODEMPRESA, INICIO, FIN) VALUES (@p0, CONVERT(DATETIME, '01/07/2025', 103), CONVERT(DATETIME, '30/06/2026', 103))", emp.Codigo);

        [Fact]
        public void Usuario_ConSuClaveDevuelveSusDatos()
        {
            // usuario returns an open SqlDataReader, and the using block disposes it. The expected
            // name and password ("USUARIO " + code, "clave") are the ones the Empresa fixture
            // provides.
            using (SqlDataReader dr = fn.usuario("USUARIO " + emp.Usuario, "clave", emp.Codigo))
            {
                Assert.True(dr.Read());
                Assert.Equal((decimal)emp.Usuario, dr["codigo"]);
                Assert.Equal((decimal)emp.Codigo, dr["empresa"]);
                Assert.Equal("clave", dr["password"]);
                // nivel is compared as int, while the code columns come back as decimal.
                Assert.Equal(1, dr["nivel"]);
                Assert.Equal((decimal)emp.Sucursal, dr["codsucursalpertenece"]);
                Assert.False(dr.Read());
            }
            // A wrong password, or the right one under another company, must give no rows.
            using (SqlDataReader dr = fn.usuario("USUARIO " + emp.Usuario, "otra", emp.Codigo)) Assert.False(dr.Read());
            using (SqlDataReader dr = fn.usuario("USUARIO " + emp.Usuario, "clave", new Empresa().Codigo)) Assert.False(dr.Read());
        }

        [Fact]
        public void Periodo_InicioFinYFechasDentroOFuera()
        {
            Periodo();
            // The dates come back as strings, and DateTime.Parse reads them with the current
            // culture.
            Assert.Equal(new DateTime(2025, 7, 1), DateTime.Parse(fn.Periodo_Fecha_Inicio(emp.Codigo)));
            Assert.Equal(new DateTime(2026, 6, 30), DateTime.Parse(fn.Periodo_Fecha_Fin(emp.Codigo)));
            // Both ends of the period count as inside. The day after the end and the day before
            // the start are outside.
            Assert.True(fn.FechaEnPeriodo("1/7/2025", emp.Codigo));
            Assert.True(fn.FechaEnPeriodo("30/6/2026", emp.Codigo));
            Assert.False(fn.FechaEnPeriodo("1/7/2026", emp.Codigo));
            Assert.False(fn.FechaEnPeriodo("30/6/2025", emp.Codigo));
            // A company with no CONPARAMETRO row gives the string "0", not null.
            Assert.Equal("0", fn.Periodo_Fecha_Inicio(new Empresa().Codigo));
        }

        [Fact]
        public void AsientoDeDonde_ComprasVentasONinguno()
        {
            // Entry 11 is linked to a purchase and entry 12 to a sale. The expected answers keep a
            // leading space, and an entry found in neither table gives null.
            Datos.Ejecutar("INSERT INTO CONCOMPRAS (CODCONCOMPRA, CODEMPRESA, CODASIENTO) VALUES (@p0, @p1, 11)", Datos.Nuevo("CONCOMPRAS", "CODCONCOMPRA"), emp.Codigo);
            Datos.Ejecutar("INSERT INTO CONVENTAS (CODCONVENTA, CODEMPRESA, CODASIENTO) VALUES (@p0, @p1, 12)", Datos.Nuevo("CONVENTAS", "CODCONVENTA"), emp.Codigo);
            Assert.Equal(" Compras", fn.AsientoDeDonde(emp.Codigo, 11));
            Assert.Equal(" Ventas", fn.AsientoDeDonde(emp.Codigo, 12));
            Assert.Null(fn.AsientoDeDonde(emp.Codigo, 13));
        }
    }
}
