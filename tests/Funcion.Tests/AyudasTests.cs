/*
 * Checks Funcion's plain helpers with fixed inputs; none of these tests touch the database. Only
 * the fechahora check depends on the clock, and it allows a one-second window. The Sistema checks
 * compare paths with the test and Funcion assemblies as loaded by the test runner.
 */
using System;
using System.Data;
using System.IO;
using System.Linq;
using Xunit;

namespace Funcion.Tests
{
    // Plain helpers (dates, month names, rounding, colours, the VAT table) and Sistema's paths.
    public class AyudasTests
    {
        readonly Funcion fn = new Funcion();

        [Fact]
        public void Fechas_EnLosFormatosDeLosInformes()
        {
            // MMddyyyy swaps the first two fields and pads each to two digits. ddMMyyyy only pads
            // them.
            Assert.Equal("12/05/2026", fn.MMddyyyy("5/12/2026"));
            Assert.Equal("05/12/2026", fn.ddMMyyyy("5/12/2026"));
            DateTime antes = DateTime.Now;
            // fechahora is read as "dd/MM/yyyy HH:mm:ss". Splitting on space, slash and colon
            // gives six fields.
            string[] partes = fn.fechahora().Split(' ', '/', ':');
            var leida = new DateTime(int.Parse(partes[2]), int.Parse(partes[1]), int.Parse(partes[0]), int.Parse(partes[3]), int.Parse(partes[4]), int.Parse(partes[5]));
            Assert.InRange(leida, antes.AddSeconds(-1), DateTime.Now);
            int mes = 9;
            Assert.Equal("Setiembre", fn.textomes(ref mes));
        }

        [Fact]
        public void Ajuste_RedondeaLosMediosHaciaArriba()
        {
            // Halves round up, so 2.5 gives 3. 1234.567 at two places gives 1234.57.
            Assert.Equal(3m, fn.Ajuste(2.5m, 0));
            Assert.Equal(2m, fn.Ajuste(2.4m, 0));
            Assert.Equal(1234.57m, fn.Ajuste(1234.567m, 2));
        }

        [Fact]
        public void Colores_LeenRojoVerdeYAzul()
        {
            // A colour is stored as "R,G,B" text, and each method returns one field as an int.
            Assert.Equal(12, fn.ColorRed("12,200,3"));
            Assert.Equal(200, fn.ColorGreen("12,200,3"));
            Assert.Equal(3, fn.ColorBlue("12,200,3"));
        }

        [Fact]
        public void MakeTableMIVA_CreaLaTablaSoloSiNoTieneColumnas()
        {
            var iva = new DataTable();
            // The table passed by ref is filled and returned as the same object. A second call
            // keeps that same instance.
            DataTable hecha = fn.MakeTableMIVA(ref iva);
            Assert.Same(hecha, iva);
            Assert.Equal("IVA", iva.TableName);
            Assert.Equal(new[] { "Codigo", "NumIVA", "Descripcion", "Importe", "Impuesto" }, new[] { 0, 1, 2, 3, 4 }.Select(i => iva.Columns[i].ColumnName));
            Assert.Equal(typeof(decimal), iva.Columns["Importe"].DataType);
            fn.MakeTableMIVA(ref iva);
            Assert.Same(hecha, iva);
        }

        [Fact]
        public void Sistema_RutasYNombres()
        {
            var s = new Sistema();
            string aqui = Path.GetDirectoryName(typeof(AyudasTests).Assembly.Location);
            // AppPath and AppExeName resolve to the test assembly, while DLLPath and DLLName
            // resolve to the assembly holding Funcion. AppPath(true) adds a trailing backslash,
            // and the name methods with true give the full path.
            Assert.Equal(aqui, s.AppPath());
            Assert.Equal(aqui + "\\", s.AppPath(true));
            Assert.Equal("Funcion.Tests.dll", s.AppExeName());
            Assert.Equal(typeof(AyudasTests).Assembly.Location, s.AppExeName(true));
            Assert.Equal(Path.GetDirectoryName(typeof(Funcion).Assembly.Location), s.DLLPath());
            Assert.Equal("Funcion.dll", s.DLLName());
            Assert.Equal(typeof(Funcion).Assembly.Location, s.DLLName(true));
        }
    }
}
