/*
 * Checks Funcion's lookups of codes and extreme values against rows that each test writes for a
 * company of its own. The Empresa field gives every test a new company, since xUnit builds a new
 * instance of the class for each fact. Asiento adds purchase entries for that company. The answers
 * are then compared with the highest codes, the oldest date and a row count read straight from the
 * tables.
 */
using System;
using Xunit;

namespace Funcion.Tests
{
    // Next code and extremes: Maximo, MaximoMas1, MaximoMas1Ultimo, UltimoAsiento, MinimoFecha, Cantidad_De_Registros_Sin_Empresa.
    public class CodigosTests
    {
        readonly Empresa emp = new Empresa();
        readonly Funcion fn = new Funcion();

        /// <summary>
        /// Each row takes the next free CONCOMPRAS code, so it never meets another test's row.
        /// CONVERT style 103 reads the date text as day/month/year.
        /// </summary>
        void Asiento(long asiento, string fecha) =>
            Datos.Ejecutar("INSERT INTO CONCOMPRAS (CODCONCOMPRA, CODEMPRESA, CODASIENTO, FECCOMPROBANTE) VALUES (@p0, @p1, @p2, CONVERT(DATETIME, @p3, 103))",
                Datos.Nuevo("CONCOMPRAS", "CODCONCOMPRA"), emp.Codigo, asiento, fecha);

        [Fact]
        public void Maximo_YMaximoMas1_DanElMayorCodigoDeLaTabla()
        {
            // The company just made holds the highest CODEMPRESA, so Maximo gives its code and
            // MaximoMas1 gives that code plus one.
            Assert.Equal(emp.Codigo, fn.Maximo("CODEMPRESA", "EMPRESA"));
            var ser = new BD.ABD();
            var cnn = ser.Abrir();
            // MaximoMas1 works on the connection the caller opened and leaves it open, so the test
            // closes it itself.
            Assert.Equal(emp.Codigo + 1, fn.MaximoMas1("CODEMPRESA", "EMPRESA", cnn));
            Assert.Equal(System.Data.ConnectionState.Open, cnn.State);
            ser.Cerrar(ref cnn);
        }

        [Fact]
        public void MaximoMas1Ultimo_YUltimoAsiento_SoloDentroDeLaEmpresa()
        {
            // The company has no entries yet, so the next entry is 1 and the last is the text "0".
            Assert.Equal(1L, fn.MaximoMas1Ultimo("CODASIENTO", "CONCOMPRAS", emp.Codigo.ToString()));
            Assert.Equal("0", fn.UltimoAsiento("CODASIENTO", "CONCOMPRAS", emp.Codigo.ToString()));
            Asiento(7, "01/03/2026");
            Asiento(4, "02/03/2026");
            new Empresa();      // another company's higher entry does not count
            // After entries 7 and 4 the next entry is the highest plus one, 7 + 1 = 8, and
            // UltimoAsiento gives "7" as text.
            Assert.Equal(8L, fn.MaximoMas1Ultimo("CODASIENTO", "CONCOMPRAS", emp.Codigo.ToString()));
            Assert.Equal("7", fn.UltimoAsiento("CODASIENTO", "CONCOMPRAS", emp.Codigo.ToString(), "CODEMPRESA"));
        }

        [Fact]
        public void MinimoFecha_DaLaFechaMenorComoTexto()
        {
            Datos.Ejecutar("INSERT INTO CONCOMPRAS (CODCONCOMPRA, CODEMPRESA, CODASIENTO, FECCOMPROBANTE) VALUES (@p0, @p1, 1, '1/1/1753')",
                Datos.Nuevo("CONCOMPRAS", "CODCONCOMPRA"), emp.Codigo);
            // 1753 is the earliest DATETIME value, so this row is the oldest. The text MinimoFecha
            // returns is turned back into a date with Visual Basic's conversion.
            Assert.Equal(new DateTime(1753, 1, 1), Microsoft.VisualBasic.CompilerServices.Conversions.ToDate(fn.MinimoFecha("FECCOMPROBANTE", "CONCOMPRAS")));
        }

        [Fact]
        public void CantidadDeRegistrosSinEmpresa_CuentaLosSistemas()
        {
            // Cantidad_De_Registros_Sin_Empresa counts the SISTEMAS rows of all companies and
            // returns the count as text.
            int antes = Convert.ToInt32(fn.Cantidad_De_Registros_Sin_Empresa("CODSISTEMAS"));
            Assert.Equal(Datos.Contar("SELECT COUNT(*) FROM SISTEMAS"), antes);
            Assert.True(fn.InsertarSistemas(emp.Usuario, emp.Codigo, "S1", "SISTEMA " + emp.Codigo));
            Assert.Equal((antes + 1).ToString(), fn.Cantidad_De_Registros_Sin_Empresa("CODSISTEMAS"));
        }
    }
}
