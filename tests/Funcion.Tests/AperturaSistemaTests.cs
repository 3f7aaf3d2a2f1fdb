/*
 * Inserts CAJAAPERTURA, SISTEMAS and raw-SQL fixtures for a fresh Empresa through Datos, then
 * checks what Funcion returns for them. Each test builds its own rows. Keys start from the number
 * Datos.Nuevo gives, and a lookup that finds nothing must leave Datos.Mensajes unchanged.
 */
using System;
using System.Data.SqlClient;
using Xunit;

namespace Funcion.Tests
{
    // Cash opening (VerificarApertura, VerificarAperturaFecha); system and raw SQL (FechaSistema, Conectar, ExecuteScalar, ConsultarDato).
    public class AperturaSistemaTests
    {
        readonly Empresa emp = new Empresa();
        readonly Funcion fn = new Funcion();

        /// <summary>
        /// Dates go in as text and are parsed by CONVERT style 103, which is dd/mm/yyyy. So
        /// "10/11/2026" is 10 November 2026.
        /// </summary>
        void Apertura(long num, long caja, long turno, string fecha) =>
            Datos.Ejecutar("INSERT INTO CAJAAPERTURA (NUMAPERTURA, NUMCAJA, CODEMPRESA, CODTURNO, FECAPERTURA) VALUES (@p0, @p1, @p2, @p3, CONVERT(DATETIME, @p4, 103))",
                num, caja, emp.Codigo, turno, fecha);

        [Fact]
        public void VerificarApertura_LaUltimaAperturaDeLaCaja()
        {
            long n = Datos.Nuevo("CAJAAPERTURA", "NUMAPERTURA");
            Apertura(n, 1, 1, "09/11/2026");
            Apertura(n + 1, 1, 1, "10/11/2026");
            Apertura(n + 2, 2, 1, "11/11/2026");
            // Box 1 has openings on 9 and 10 November. "=" picks the one on the 10th (n+1), and
            // "<" picks the earlier one (n). The opening of box 2 on the 11th must not be counted.
            Assert.Equal(n + 1, fn.VerificarApertura(1, emp.Codigo, "10/11/2026", "=", 1));
            Assert.Equal(n, fn.VerificarApertura(1, emp.Codigo, "10/11/2026", "<", 1));
            int antes = Datos.Mensajes;
            // Box 3 has no opening, so the result is 0 and no message may be counted.
            Assert.Equal(0L, fn.VerificarApertura(3, emp.Codigo, "10/11/2026", "=", 1));
            Assert.Equal(antes, Datos.Mensajes);
        }

        [Fact]
        public void VerificarAperturaFecha_SoloEseDiaYTurno()
        {
            Apertura(Datos.Nuevo("CAJAAPERTURA", "NUMAPERTURA"), 1, 2, "10/11/2026");
            // Only an exact match of date and shift 2 gives true. Another day, or shift 1 on the
            // same day, gives false.
            Assert.True(fn.VerificarAperturaFecha(1, emp.Codigo, "10/11/2026", "=", 2));
            Assert.False(fn.VerificarAperturaFecha(1, emp.Codigo, "11/11/2026", "=", 2));
            Assert.False(fn.VerificarAperturaFecha(1, emp.Codigo, "10/11/2026", "=", 1));
        }

        [Fact]
        public void FechaSistema_FechaYHoraDeLaActualizacion()
        {
            long sis = Datos.Nuevo("SISTEMAS", "CODSISTEMAS");
            // The stored texts end in a space, so the assertions below require FechaSistema to
            // trim them. FECHA must be the date part of FECHAACTUALIZACION, and HORA the full
            // value.
            Datos.Ejecutar("INSERT INTO SISTEMAS (CODSISTEMAS, NUMSISTEMAS, DESSISTEMAS, FECHAACTUALIZACION, CODEMPRESA) VALUES (@p0, 'V1 ', 'VENTAS ', @p1, @p2)",
                sis, new DateTime(2026, 11, 10, 14, 30, 5), emp.Codigo);
            using (SqlDataReader dr = fn.FechaSistema(sis, emp.Codigo))
            {
                Assert.True(dr.Read());
                Assert.Equal("V1", dr["NUMSISTEMAS"]);
                Assert.Equal("VENTAS", dr["DESSISTEMAS"]);
                Assert.Equal(new DateTime(2026, 11, 10), dr["FECHA"]);
                Assert.Equal(new DateTime(2026, 11, 10, 14, 30, 5), dr["HORA"]);
                Assert.False(dr.Read());
            }
        }

        [Fact]
        public void ConectarExecuteScalarYConsultarDato()
        {
            Assert.Null(fn.Conectar());
            Assert.Equal("EMPRESA " + emp.Codigo, fn.ExecuteScalar("SELECT NOMFANTASIA FROM EMPRESA WHERE CODEMPRESA = " + emp.Codigo));
            Assert.Equal("1", fn.ConsultarDato("SELECT COUNT(*) FROM SUCURSAL WHERE CODEMPRESA = " + emp.Codigo));
            // A query with no rows makes ExecuteScalar give null. A query naming a column that
            // does not exist gives "" rather than an exception.
            Assert.Null(fn.ExecuteScalar("SELECT NOMFANTASIA FROM EMPRESA WHERE CODEMPRESA = -1"));
            Assert.Equal("", fn.ConsultarDato("SELECT TELEFONO FROM EMPRESA WHERE CODEMPRESA = " + emp.Codigo));
            Assert.Equal("", fn.ExecuteScalar("SELECT NO_EXISTE FROM EMPRESA"));
        }
    }
}
