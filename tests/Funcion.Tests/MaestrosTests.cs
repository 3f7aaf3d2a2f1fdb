/*
 * Checks the master-data reads of Funcion against rows each test inserts for its own company. The
 * helpers Moneda, Cotizacion and Configuracion write MONEDA, COTIZACION and CONFIGURACION rows
 * through Datos.Ejecutar, binding positional @pN parameters in argument order. The tests then call
 * the Funcion read and compare single columns of the first returned table.
 */
using System;
using System.Data;
using System.Linq;
using Xunit;

namespace Funcion.Tests
{
    // Master data reads: Empresa, Sucursal, Predeterminado, Moneda_Predeterminada, Moneda_Cotizacion, DecimalPrincipal, Sueldo.
    public class MaestrosTests
    {
        /// <summary>
        /// xUnit builds a new instance of the class for each fact, so every test gets its own
        /// Empresa, and its Codigo keys every row that test inserts.
        /// </summary>
        readonly Empresa emp = new Empresa();
        readonly Funcion fn = new Funcion();

        long Moneda(string num, string des, int decimales)
        {
            long cod = Datos.Nuevo("MONEDA", "CODMONEDA");
            Datos.Ejecutar("INSERT INTO MONEDA (CODMONEDA, NUMMONEDA, DESMONEDA, SIMBOLO, DECIMALES, PRIORIDAD, CODEMPRESA) VALUES (@p0, @p1, @p2, @p1, @p3, 0, @p4)",
                cod, num, des, decimales, emp.Codigo);
            return cod;
        }

        /// <summary>
        /// The date is a dd/mm/yyyy string that CONVERT style 103 parses on the server, so
        /// "10/03/2026" is 10 March.
        /// </summary>
        void Cotizacion(long moneda, string fecha, decimal venta, decimal cobro) =>
            Datos.Ejecutar("INSERT INTO COTIZACION (CODEMPRESA, CODMONEDA, FECHAMOVIMIENTO, FACTORVENTA, FACTORCOBRO) VALUES (@p0, @p1, CONVERT(DATETIME, @p2, 103), @p3, @p4)",
                emp.Codigo, moneda, fecha, venta, cobro);

        /// <summary>
        /// MONEDA1 and MONEDA2 are the company's first and second currencies. Moneda_Cotizacion and
        /// DecimalPrincipal read them.
        /// </summary>
        void Configuracion(long moneda1, long moneda2) =>
            Datos.Ejecutar("INSERT INTO CONFIGURACION (CODCONFIGURACION, CODEMPRESA, MONEDA1, MONEDA2) VALUES (@p0, @p1, @p2, @p3)",
                Datos.Nuevo("CONFIGURACION", "CODCONFIGURACION"), emp.Codigo, moneda1, moneda2);

        [Fact]
        public void EmpresaYSucursal_ListanNombresYCodigos()
        {
            // Single fails if the company list holds no row, or more than one row, for this
            // company's code.
            DataRow fila = fn.Empresa().Tables[0].Rows.Cast<DataRow>().Single(f => Convert.ToInt64(f["CODIGO"]) == emp.Codigo);
            Assert.Equal("EMPRESA " + emp.Codigo, fila["NOMBRE"]);
            DataTable suc = fn.Sucursal(emp.Codigo).Tables[0];
            Assert.Single(suc.Rows);
            Assert.Equal(emp.NumSucursal + " CENTRAL " + emp.Sucursal, suc.Rows[0]["Nombre"]);
            // The code column comes back as decimal. A boxed long would not compare equal, so the
            // expected value is cast.
            Assert.Equal((decimal)emp.Sucursal, suc.Rows[0]["Codigo"]);
        }

        [Fact]
        public void PredeterminadoYMonedaPredeterminada_LaDePrioridadUno()
        {
            // The added currency has priority 0. The expected row is still the company's existing
            // GUARANIES currency, which is the one the test name says has priority one.
            Moneda("US", "DOLARES", 2);
            // Predeterminado receives the key, number and description columns and the table name,
            // and returns that table's default row.
            DataTable t = fn.Predeterminado("CODMONEDA", "NUMMONEDA", "DESMONEDA", "MONEDA", emp.Codigo).Tables[0];
            Assert.Single(t.Rows);
            Assert.Equal("GUARANIES", t.Rows[0]["DESMONEDA"]);
            t = fn.Moneda_Predeterminada(emp.Codigo).Tables[0];
            Assert.Single(t.Rows);
            Assert.Equal((decimal)emp.Moneda, t.Rows[0]["CODMONEDA"]);
            Assert.Equal("Gs", t.Rows[0]["SIMBOLO"]);
        }

        [Fact]
        public void MonedaCotizacion_LaUltimaHastaLaFecha_DeLaMonedaYDeLaSegunda()
        {
            // Trace for 5/3/2026: the euro's latest rate on or before that date is 01/03
            // (8000/7900). The second currency, the dollar, also has its latest rate on 01/03
            // (7000/6900). The 10/03 and 06/03 rows are later and are skipped.
            long dolar = Moneda("US", "DOLARES", 2), euro = Moneda("EU", "EUROS", 2);
            Configuracion(emp.Moneda, dolar);
            Cotizacion(dolar, "01/03/2026", 7000, 6900);
            Cotizacion(dolar, "10/03/2026", 7300, 7200);
            Cotizacion(euro, "01/03/2026", 8000, 7900);
            Cotizacion(euro, "06/03/2026", 8100, 8050);
            DataRow f = fn.Moneda_Cotizacion(emp.Codigo, euro, "5/3/2026").Tables[0].Rows[0];
            // The "1" descriptions come from MONEDA1, the company's currency. The Cotizacion1
            // factors, however, are those of the euro that was asked for.
            Assert.Equal("GUARANIES", f["DesMoneda1"]);
            Assert.Equal("Gs", f["SimMoneda1"]);
            Assert.Equal("DOLARES", f["Desmoneda2"]);
            Assert.Equal("US", f["NumMoneda2"]);
            Assert.Equal(8000m, f["Cotizacion1Venta"]);
            Assert.Equal(7900m, f["Cotizacion1Compra"]);
            Assert.Equal(7000m, f["Cotizacion2Venta"]);
            Assert.Equal(6900m, f["Cotizacion2Compra"]);
            // With no date the latest rows are expected: the euro's 06/03 row (8100) and the
            // dollar's 10/03 row (7200).
            f = fn.Moneda_Cotizacion(emp.Codigo, euro).Tables[0].Rows[0];     // today
            Assert.Equal(8100m, f["Cotizacion1Venta"]);
            Assert.Equal(7200m, f["Cotizacion2Compra"]);
            f = fn.Moneda_Cotizacion(emp.Codigo, euro, "28/2/2026").Tables[0].Rows[0];
            // 28/2 is before every rate row, so the factor is expected to be 0 rather than
            // missing.
            Assert.Equal(0m, f["Cotizacion1Venta"]);
        }

        [Fact]
        public void DecimalPrincipal_SegunLaMonedaPrincipal()
        {
            long dolar = Moneda("US", "DOLARES", 2);
            Configuracion(emp.Moneda, dolar);
            // The result follows the currency in MONEDA1. It is false for the company's own
            // currency and true once MONEDA1 points at the dollar created with 2 decimals.
            Assert.False(fn.DecimalPrincipal(emp.Codigo));
            Datos.Ejecutar("UPDATE CONFIGURACION SET MONEDA1 = @p0 WHERE CODEMPRESA = @p1", dolar, emp.Codigo);
            Assert.True(fn.DecimalPrincipal(emp.Codigo));
        }

        [Fact]
        public void Sueldo_ConLosValoresPorDefecto()
        {
            // Only the working days and the MOVI7 and MOVI8 values are set. The test expects 8
            // working hours and 0 absences as defaults, SUELDO taken from MOVI7 and IPS from
            // MOVI8.
            Datos.Ejecutar("INSERT INTO SUELDOCONFIG (CODEMPRESA, DIASLABORALES, MOVI7, MOVI8) VALUES (@p0, 26, 33, 34)", emp.Codigo);
            long e = emp.Codigo;
            // Sueldo takes the company code by ref, so the code is first copied into a local
            // variable.
            DataTable t = fn.Sueldo(ref e);
            Assert.Equal("SUELDOS", t.TableName);
            DataRow f = t.Rows.Cast<DataRow>().Single();
            Assert.Equal(8, Convert.ToInt32(f["HORASLABORALES"]));
            Assert.Equal(26, Convert.ToInt32(f["DIASLABORALES"]));
            Assert.Equal(33m, f["SUELDO"]);
            Assert.Equal(34m, f["IPS"]);
            Assert.Equal(0m, f["AUSENCIAS"]);
        }
    }
}
