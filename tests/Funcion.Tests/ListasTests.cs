/*
 * Checks Funcion's list and search jobs, which return open SqlDataReader or DataTable results, by
 * the rows and the order they give for this company. Leer reads a reader to its end and disposes
 * it, so its connection is released. Columna reads a DataTable column. Tipos adds two client types
 * whose code, number and description orders disagree, so each sort option can be told apart. The
 * last test runs every reading job five times through Datos.ConexionesDejadas and fails any that
 * leaves more connections open than the pool keeps.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using Xunit;

namespace Funcion.Tests
{
    // Pick lists and search grids: the readers are read to their end.
    public class ListasTests
    {
        readonly Empresa emp = new Empresa();
        readonly Funcion fn = new Funcion();

        static List<string> Leer(SqlDataReader dr, string columna)
        {
            var r = new List<string>();
            // Values are trimmed, so trailing blanks stored in a column, as some rows below have
            // on purpose, do not affect the comparisons.
            using (dr) while (dr.Read()) r.Add(Convert.ToString(dr[columna]).Trim());
            return r;
        }

        static List<string> Columna(DataTable t, string columna) => t.Rows.Cast<DataRow>().Select(f => Convert.ToString(f[columna]).Trim()).ToList();

        // Two client types: number "10" BETA (first code) and number "9" ALFA.
        long[] Tipos()
        {
            // BETA takes the lower code a and ALFA takes a+1. By code or by number as text ("10"
            // before "9") BETA comes first, and by description ALFA does.
            long a = Datos.Nuevo("TIPOCLIENTE", "CODTIPOCLIENTE");
            Datos.Ejecutar("INSERT INTO TIPOCLIENTE (CODTIPOCLIENTE, NUMTIPOCLIENTE, DESTIPOCLIENTE, CODEMPRESA) VALUES (@p0, '10', 'BETA', @p1)", a, emp.Codigo);
            Datos.Ejecutar("INSERT INTO TIPOCLIENTE (CODTIPOCLIENTE, NUMTIPOCLIENTE, DESTIPOCLIENTE, CODEMPRESA) VALUES (@p0, '9', 'ALFA', @p1)", a + 1, emp.Codigo);
            return new[] { a, a + 1 };
        }

        [Fact]
        public void Buscar_YConBuscar_ListanEnElOrdenPedido()
        {
            long[] t = Tipos();
            string e = emp.Codigo.ToString();
            // Orders 0 and 2 both list 10 before 9, and order 1 lists by description.
            Assert.Equal(new[] { "10", "9" }, Leer(fn.Buscar("CODTIPOCLIENTE", "NUMTIPOCLIENTE", "DESTIPOCLIENTE", "TIPOCLIENTE", e, 0), "NumCodigo"));
            Assert.Equal(new[] { "ALFA", "BETA" }, Leer(fn.Buscar("CODTIPOCLIENTE", "NUMTIPOCLIENTE", "DESTIPOCLIENTE", "TIPOCLIENTE", e, 1), "Descripcion"));
            Assert.Equal(new[] { "10", "9" }, Leer(fn.Buscar("CODTIPOCLIENTE", "NUMTIPOCLIENTE", "DESTIPOCLIENTE", "TIPOCLIENTE", e, 2), "NumCodigo"));
            // ConBuscar lists every company's rows: ours keep their order among them.
            var codigos = t.Select(c => c.ToString()).ToList();
            // Only this company's codes are kept from the full list. With the default order they
            // come ascending, a before a+1.
            Assert.Equal(codigos, Leer(fn.ConBuscar("CODTIPOCLIENTE", "DESTIPOCLIENTE", "TIPOCLIENTE"), "Codigo").Where(codigos.Contains));
            // With order 1, ALFA's code a+1 comes first, so this order follows the description.
            Assert.Equal(new[] { t[1].ToString(), t[0].ToString() }, Leer(fn.ConBuscar("CODTIPOCLIENTE", "DESTIPOCLIENTE", "TIPOCLIENTE", 1), "Codigo").Where(codigos.Contains));
        }

        [Fact]
        public void BuscarCuenta_OrdenaPorDescripcionNumeroOSubcuenta()
        {
            // BANCOS has number 1.2 and subcuenta 1, and CAJA has 1.1 and subcuenta 0, so orders
            // 1, 2 and 3 each give a different sequence.
            long c = Datos.Nuevo("PLANCUENTAS", "CODPLANCUENTA");
            Datos.Ejecutar("INSERT INTO PLANCUENTAS (CODPLANCUENTA, NUMPLANCUENTA, DESPLANCUENTA, SUBCUENTA, CODEMPRESA) VALUES (@p0, '1.2', 'BANCOS', 1, @p1)", c, emp.Codigo);
            Datos.Ejecutar("INSERT INTO PLANCUENTAS (CODPLANCUENTA, NUMPLANCUENTA, DESPLANCUENTA, SUBCUENTA, CODEMPRESA) VALUES (@p0, '1.1', 'CAJA', 0, @p1)", c + 1, emp.Codigo);
            string e = emp.Codigo.ToString();
            Assert.Equal(new[] { "BANCOS", "CAJA" }, Leer(fn.BuscarCuenta(e, 1), "DesCuenta"));
            Assert.Equal(new[] { "1.1", "1.2" }, Leer(fn.BuscarCuenta(e, 2), "NumCuenta"));
            // Order 3 puts CAJA, with subcuenta 0, before BANCOS.
            Assert.Equal(new[] { "CAJA", "BANCOS" }, Leer(fn.BuscarCuenta(e, 3), "DesCuenta"));
        }

        [Fact]
        public void BuscarTablaWhereYDatos_FiltranYOrdenanPorElNumeroConCeros()
        {
            Tipos();
            const string c = "CODTIPOCLIENTE", n = "NUMTIPOCLIENTE", d = "DESTIPOCLIENTE";
            // Without an order Buscar_Tabla lists 10 before 9. With order 1 it lists 9 then 10,
            // the order of the numbers once padded with zeros.
            Assert.Equal(new[] { "10", "9" }, Leer(fn.Buscar_Tabla(c, n, d, "TIPOCLIENTE", "CODEMPRESA =", emp.Codigo), "NumCodigo"));
            Assert.Equal(new[] { "9", "10" }, Leer(fn.Buscar_Tabla(c, n, d, "TIPOCLIENTE", "CODEMPRESA =", emp.Codigo, 1), "NumCodigo"));
            // Even with an empty condition, only this company's two rows come back.
            Assert.Equal(new[] { "9", "10" }, Leer(fn.Buscar_Where(c, n, d, "TIPOCLIENTE", "", emp.Codigo), "NumCodigo"));
            // A condition must end with the column and operator that the company code completes,
            // as in "AND CODEMPRESA =".
            Assert.Equal(new[] { "9" }, Leer(fn.Buscar_Where(c, n, d, "TIPOCLIENTE", "DESTIPOCLIENTE = 'ALFA' AND CODEMPRESA =", emp.Codigo, 0), "NumCodigo"));
            Assert.Equal(new[] { "ALFA", "BETA" }, Leer(fn.Buscar_Where(c, n, d, "TIPOCLIENTE", "", emp.Codigo, 1), "Descripcion"));
            DataTable datos = fn.Buscar_Datos(c, n, d, "TIPOCLIENTE", "", emp.Codigo);
            Assert.Equal("DATOS", datos.TableName);
            Assert.Equal(new[] { "9", "10" }, Columna(datos, "NUMCODIGO"));
            // NUMCODIGOORDEN is the number left-padded with zeros to ten characters, 9 becoming
            // 0000000009, which makes 9 sort before 10.
            Assert.Equal(new[] { "0000000009", "0000000010" }, Columna(datos, "NUMCODIGOORDEN"));
            Assert.Equal(new[] { "BETA" }, Columna(fn.Buscar_Datos(c, n, d, "TIPOCLIENTE", "DESTIPOCLIENTE <> 'ALFA' AND CODEMPRESA =", emp.Codigo, 1), "DESCRIPCION"));
        }

        [Fact]
        public void BuscarWhereYDatos_ConUnaColumnaQueNoExiste_AvisanYDevuelvenNada()
        {
            // A missing description column makes each job show one message box, which the watcher
            // closes, and return null instead of a result.
            int antes = Datos.Mensajes;
            Assert.Null(fn.Buscar_Where("CODTIPOCLIENTE", "NUMTIPOCLIENTE", "NO_EXISTE", "TIPOCLIENTE", "", emp.Codigo, 1));
            Assert.Null(fn.Buscar_Datos("CODTIPOCLIENTE", "NUMTIPOCLIENTE", "NO_EXISTE", "TIPOCLIENTE", "", emp.Codigo, 1));
            Assert.Equal(antes + 2, Datos.Mensajes);
        }

        [Fact]
        public void CargarBuscadorGrilla_ConCamposExtraAgrupadoYOrdenado()
        {
            long[] t = Tipos();
            string e = emp.Codigo.ToString();
            // Campo1 and Campo2 are SQL expressions returned as CAMPO1 and CAMPO2. LEN gives 4 for
            // both ALFA and BETA, and CODEMPRESA gives the company code.
            DataTable dt = fn.CargarBuscadorGrilla("TIPOCLIENTE", "CODTIPOCLIENTE", "NUMTIPOCLIENTE", "DESTIPOCLIENTE", e, 1, Campo1: "LEN(DESTIPOCLIENTE)", Campo2: "CODEMPRESA");
            Assert.Equal(new[] { "ALFA", "BETA" }, Columna(dt, "DESCRIPCION"));
            Assert.Equal(new[] { "4", "4" }, Columna(dt, "CAMPO1"));
            Assert.Equal(new[] { e, e }, Columna(dt, "CAMPO2"));
            // Order 0 lists 10 before 9, as Buscar does.
            dt = fn.CargarBuscadorGrilla("TIPOCLIENTE", "CODTIPOCLIENTE", "NUMTIPOCLIENTE", "DESTIPOCLIENTE", e, 0);
            Assert.Equal(new[] { "10", "9" }, Columna(dt, "NUMCODIGO"));
            // the grid's table keeps its columns from call to call: another shape needs another Funcion
            dt = new Funcion().CargarBuscadorGrilla("TIPOCLIENTE", "MAX(CODTIPOCLIENTE)", "NUMTIPOCLIENTE", "DESTIPOCLIENTE", e, 3, "CODEMPRESA =",
                "NUMTIPOCLIENTE, DESTIPOCLIENTE", "COUNT(*) = 1", "", "COUNT(*)", "MIN(DESTIPOCLIENTE)");
            // Grouping by number and description leaves one row per type, so COUNT(*) in CAMPO1 is
            // 1 for each and the code must be an aggregate, MAX here. Order 3 gives ALFA's code
            // a+1 first.
            Assert.Equal(new[] { t[1].ToString(), t[0].ToString() }, Columna(dt, "CODIGO"));
            Assert.Equal(new[] { "1", "1" }, Columna(dt, "CAMPO1"));
        }

        [Fact]
        public void BuscarMovimiento_ProveedoresCuentasYFechasDeLosAsientosDeCompra()
        {
            long p = Datos.Nuevo("PROVEEDOR", "CODPROVEEDOR");
            // APELLIDO is stored with a trailing blank, yet the description expected below is
            // "GOMEZ, ANA", so the job trims it before joining.
            Datos.Ejecutar("INSERT INTO PROVEEDOR (CODPROVEEDOR, APELLIDO, NOMBRE, CODEMPRESA) VALUES (@p0, 'GOMEZ ', 'ANA', @p1)", p, emp.Codigo);
            Datos.Ejecutar("INSERT INTO PROVEEDOR (CODPROVEEDOR, APELLIDO, NOMBRE, CODEMPRESA) VALUES (@p0, 'SIN', 'ASIENTO', @p1)", p + 1, emp.Codigo);
            // Three purchase entries for the first supplier, two of them on the same day. The
            // second supplier gets none.
            foreach (string f in new[] { "05/03/2026", "01/03/2026", "05/03/2026" })
                Datos.Ejecutar("INSERT INTO CONCOMPRAS (CODCONCOMPRA, CODEMPRESA, CODASIENTO, CODPROVEEDOR, FECCOMPROBANTE) VALUES (@p0, @p1, 1, @p2, CONVERT(DATETIME, @p3, 103))",
                    Datos.Nuevo("CONCOMPRAS", "CODCONCOMPRA"), emp.Codigo, p, f);
            // Order 1 lists only suppliers that have purchase entries, once each even with three
            // entries.
            Assert.Equal(new[] { "GOMEZ, ANA" }, Leer(fn.BuscarMovimiento(emp.Codigo, 1), "Descripcion"));
            // Order 2 takes the columns and table to list from its arguments, and here it gives
            // both suppliers, including the one without entries.
            Assert.Equal(new[] { "GOMEZ", "SIN" }, Leer(fn.BuscarMovimiento(emp.Codigo, 2, "CODPROVEEDOR", "APELLIDO", "NOMBRE", "CODPROVEEDOR", "PROVEEDOR", "CODEMPRESA"), "NumCodigo"));
            var fechas = new List<DateTime>();
            using (SqlDataReader dr = fn.BuscarMovimiento(emp.Codigo, 3)) while (dr.Read()) fechas.Add(dr.GetDateTime(0));
            // Order 3 gives the distinct entry dates in ascending order, so three entries on two
            // days give two dates.
            Assert.Equal(new[] { new DateTime(2026, 3, 1), new DateTime(2026, 3, 5) }, fechas);
        }

        [Fact]
        public void BuscarMovimientoCompraYVenta_SoloDentroDelPeriodo()
        {
            // The company's period covers one calendar year.
            Datos.Ejecutar("INSERT INTO CONPARAMETRO (CODEMPRESA, INICIO, FIN) VALUES (@p0, CONVERT(DATETIME, '01/01/2026', 103), CONVERT(DATETIME, '31/12/2026', 103))", emp.Codigo);
            long p = Datos.Nuevo("PROVEEDOR", "CODPROVEEDOR");
            Datos.Ejecutar("INSERT INTO PROVEEDOR (CODPROVEEDOR, APELLIDO, NOMBRE, CODEMPRESA) VALUES (@p0, 'GOMEZ', 'ANA', @p1)", p, emp.Codigo);
            Datos.Ejecutar("INSERT INTO PROVEEDOR (CODPROVEEDOR, APELLIDO, NOMBRE, CODEMPRESA) VALUES (@p0, 'VIEJO', 'PROV', @p1)", p + 1, emp.Codigo);
            long c = Datos.Nuevo("CLIENTES", "CODCLIENTE");
            Datos.Ejecutar("INSERT INTO CLIENTES (CODCLIENTE, NUMCLIENTE, APELLIDO, NOMBRE, CODEMPRESA) VALUES (@p0, 'C1', 'PEREZ', 'JUAN', @p1)", c, emp.Codigo);
            Datos.Ejecutar("INSERT INTO CLIENTES (CODCLIENTE, NUMCLIENTE, APELLIDO, NOMBRE, CODEMPRESA) VALUES (@p0, 'C2', 'VIEJO', 'CLI', @p1)", c + 1, emp.Codigo);
            // Pass 0 writes an entry inside the period for GOMEZ and PEREZ. Pass 1 writes one a
            // year earlier for the VIEJO rows, through dentro added to the codes.
            foreach (var (dentro, fecha) in new[] { (0, "15/06/2026"), (1, "15/06/2025") })
            {
                Datos.Ejecutar("INSERT INTO CONCOMPRAS (CODCONCOMPRA, CODEMPRESA, CODASIENTO, CODPROVEEDOR, FECCOMPROBANTE) VALUES (@p0, @p1, 1, @p2, CONVERT(DATETIME, @p3, 103))",
                    Datos.Nuevo("CONCOMPRAS", "CODCONCOMPRA"), emp.Codigo, p + dentro, fecha);
                Datos.Ejecutar("INSERT INTO CONVENTAS (CODCONVENTA, CODEMPRESA, CODASIENTO, CODCLIENTE, FECCOMPROBANTE) VALUES (@p0, @p1, 1, @p2, CONVERT(DATETIME, @p3, 103))",
                    Datos.Nuevo("CONVENTAS", "CODCONVENTA"), emp.Codigo, c + dentro, fecha);
            }
            // Only entries inside the period count, so each list holds just the first supplier or
            // client.
            Assert.Equal(new[] { "GOMEZ, ANA" }, Leer(fn.BuscarMovimientoCompra(emp.Codigo, 1), "Descripcion"));
            Assert.Equal(new[] { "PEREZ, JUAN" }, Leer(fn.BuscarMovimientoVenta(emp.Codigo, 1), "Descripcion"));
            // Order 2 reads aliased columns of CONCOMPRAS LC, and Codigo gives the supplier code
            // of the single entry in the period.
            Assert.Equal(new[] { p.ToString() }, Leer(fn.BuscarMovimientoCompra(emp.Codigo, 2, "LC.CODPROVEEDOR", "LC.CODASIENTO", "LC.CODCONCOMPRA", "LC.FECCOMPROBANTE", "CONCOMPRAS LC", "LC.CODEMPRESA"), "Codigo"));
            Assert.Equal(new[] { c.ToString() }, Leer(fn.BuscarMovimientoVenta(emp.Codigo, 2, "LC.CODCLIENTE", "LC.CODASIENTO", "LC.CODCONVENTA", "LC.FECCOMPROBANTE", "CONVENTAS LC", "LC.CODEMPRESA"), "Codigo"));
            // Order 3 gives one date, the one inside the period.
            Assert.Single(Leer(fn.BuscarMovimientoCompra(emp.Codigo, 3), "FECCOMPROBANTE"));
            Assert.Single(Leer(fn.BuscarMovimientoVenta(emp.Codigo, 3), "FECCOMPROBANTE"));
        }

        [Fact]
        public void BuscarComprobanteVentaYCompra_ClientesProveedoresYFechas()
        {
            long c = Datos.Nuevo("CLIENTES", "CODCLIENTE");
            Datos.Ejecutar("INSERT INTO CLIENTES (CODCLIENTE, NUMCLIENTE, APELLIDO, NOMBRE, CODEMPRESA) VALUES (@p0, 'C1', 'PEREZ', 'JUAN', @p1)", c, emp.Codigo);
            // One sale to PEREZ and one purchase from GOMEZ, on different days, each with its
            // document number.
            Datos.Ejecutar("INSERT INTO VENTAS (CODVENTA, CODEMPRESA, NUMVENTA, FECHAVENTA, CODCLIENTE) VALUES (@p0, @p1, '001-001-0000001', CONVERT(DATETIME, '02/04/2026', 103), @p2)",
                Datos.Nuevo("VENTAS", "CODVENTA"), emp.Codigo, c);
            long p = Datos.Nuevo("PROVEEDOR", "CODPROVEEDOR");
            Datos.Ejecutar("INSERT INTO PROVEEDOR (CODPROVEEDOR, APELLIDO, NOMBRE, CODEMPRESA) VALUES (@p0, 'GOMEZ', 'ANA', @p1)", p, emp.Codigo);
            Datos.Ejecutar("INSERT INTO COMPRAS (CODCOMPRA, CODEMPRESA, NUMCOMPRA, FECHACOMPRA, CODPROVEEDOR) VALUES (@p0, @p1, 'F-1', CONVERT(DATETIME, '03/04/2026', 103), @p2)",
                Datos.Nuevo("COMPRAS", "CODCOMPRA"), emp.Codigo, p);
            Assert.Equal(new[] { "PEREZ, JUAN" }, Leer(fn.BuscarComprobanteVenta(emp.Codigo, 1), "Descripcion"));
            Assert.Equal(new[] { "001-001-0000001" }, Leer(fn.BuscarComprobanteVenta(emp.Codigo, 2, "CODVENTA", "NUMVENTA", "CODCLIENTE", "FECHAVENTA", "VENTAS", "CODEMPRESA"), "NumCodigo"));
            // The date comes back through Convert.ToString, so it is compared as the DateTime's
            // text in the current culture.
            Assert.Equal(new[] { new DateTime(2026, 4, 2).ToString() }, Leer(fn.BuscarComprobanteVenta(emp.Codigo, 3), "FECCOMPROBANTE"));
            Assert.Equal(new[] { "GOMEZ, ANA" }, Leer(fn.BuscarComprobanteCompra(emp.Codigo, 1), "Descripcion"));
            Assert.Equal(new[] { "F-1" }, Leer(fn.BuscarComprobanteCompra(emp.Codigo, 2, "CODCOMPRA", "NUMCOMPRA", "CODPROVEEDOR", "FECHACOMPRA", "COMPRAS", "CODEMPRESA"), "NumCodigo"));
            Assert.Equal(new[] { new DateTime(2026, 4, 3).ToString() }, Leer(fn.BuscarComprobanteCompra(emp.Codigo, 3), "FECCOMPROBANTE"));
        }

        [Fact]
        public void ListaMonedaYTipoCliente_DeLaEmpresa()
        {
            Tipos();
            Datos.Ejecutar("INSERT INTO MONEDA (CODMONEDA, NUMMONEDA, DESMONEDA, PRIORIDAD, CODEMPRESA) VALUES (@p0, 'US', 'DOLARES ', 0, @p1)", Datos.Nuevo("MONEDA", "CODMONEDA"), emp.Codigo);
            // The currency made by Empresa is listed before the one added here, and the trailing
            // blank stored in DOLARES is removed by Leer.
            Assert.Equal(new[] { "GUARANIES", "DOLARES" }, Leer(fn.lista_moneda(emp.Codigo), "DESMONEDA"));
            // The type list is sorted here before the comparison, so only its contents are checked
            // and not its order.
            Assert.Equal(new[] { "ALFA", "BETA" }, Leer(fn.lista_TipoCliente(emp.Codigo), "TIPOCLIENTE").OrderBy(x => x));
        }

        // Each job five times, its reader closed as a caller does: the connection goes back with it.
        [Fact]
        public void Lecturas_NoDejanLaConexionAbierta()
        {
            string e = emp.Codigo.ToString(), c = "CODTIPOCLIENTE", n = "NUMTIPOCLIENTE", d = "DESTIPOCLIENTE";
            long l = emp.Codigo;
            Datos.Ejecutar("INSERT INTO CONPARAMETRO (CODEMPRESA, INICIO, FIN) VALUES (@p0, CONVERT(DATETIME, '01/01/2026', 103), CONVERT(DATETIME, '31/12/2026', 103))", l);
            var ser = new BD.ABD();
            // Jobs that return a reader close it at once, and the others run as they are.
            // MaximoMas1 gets a connection the action opens and closes itself. BuscarCuenta with
            // order 4 must throw InvalidOperationException and still release its connection.
            var trabajos = new Dictionary<string, Action>
            {
                ["usuario"] = () => fn.usuario("NADIE", "clave", l).Close(),
                ["BuscarMovimiento"] = () => fn.BuscarMovimiento(l, 1).Close(),
                ["ConBuscar"] = () => fn.ConBuscar(c, d, "TIPOCLIENTE").Close(),
                ["Buscar"] = () => fn.Buscar(c, n, d, "TIPOCLIENTE", e).Close(),
                ["BuscarCuenta"] = () => fn.BuscarCuenta(e, 1).Close(),
                ["BuscarCuenta con un orden fuera de 1 a 3"] = () => Assert.Throws<InvalidOperationException>(() => fn.BuscarCuenta(e, 4)),
                ["Buscar_Tabla"] = () => fn.Buscar_Tabla(c, n, d, "TIPOCLIENTE", "CODEMPRESA =", l).Close(),
                ["BuscarMovimientoCompra"] = () => fn.BuscarMovimientoCompra(l, 1).Close(),
                ["BuscarMovimientoVenta"] = () => fn.BuscarMovimientoVenta(l, 1).Close(),
                ["BuscarComprobanteVenta"] = () => fn.BuscarComprobanteVenta(l, 1).Close(),
                ["BuscarComprobanteCompra"] = () => fn.BuscarComprobanteCompra(l, 1).Close(),
                ["Buscar_Where"] = () => fn.Buscar_Where(c, n, d, "TIPOCLIENTE", "", l).Close(),
                ["Buscar_Where con error"] = () => fn.Buscar_Where(c, n, "NO_EXISTE", "TIPOCLIENTE", "", l, 1),
                ["lista_moneda"] = () => fn.lista_moneda(l).Close(),
                ["lista_TipoCliente"] = () => fn.lista_TipoCliente(l).Close(),
                ["FechaSistema"] = () => fn.FechaSistema(0, l).Close(),
                ["CargarBuscadorGrilla"] = () => fn.CargarBuscadorGrilla("TIPOCLIENTE", c, n, d, e, 0),
                ["Sueldo"] = () => fn.Sueldo(ref l),
                ["MaximoMas1"] = () => { var cnn = ser.Abrir(); fn.MaximoMas1(c, "TIPOCLIENTE", cnn); ser.Cerrar(ref cnn); },
            };
            // Each job is counted on its own from emptied pools, and the assert message names the
            // job that left connections behind.
            foreach (var t in trabajos) Assert.True(Datos.ConexionesDejadas(t.Value) <= 2, t.Key + " deja su conexión abierta");
        }
    }
}
