/*
 * Checks the stock, average-cost and price-conversion reads of Funcion. Movimientos builds a
 * product in the company's branch with an inventory and dated purchases, sales, adjustments and
 * one return. The tests then query those figures at different cut-off dates. The rate helpers let
 * calcular_precio convert between the company's currency and a dollar.
 */
using Xunit;

namespace Funcion.Tests
{
    // Stock and prices: StockActual, CostoPromedio, calcular_precio, calcular_precio_moneda_principal.
    public class StockTests
    {
        readonly Empresa emp = new Empresa();
        readonly Funcion fn = new Funcion();
        /// <summary>
        /// Movimientos sets these fields, so the tests that use them must call it first.
        /// </summary>
        long producto, comprobante;
        string barra;

        /// <summary>
        /// The same factor fills both the sale and collection columns.
        /// </summary>
        void Cotizacion(long moneda, string fecha, decimal venta) =>
            Datos.Ejecutar("INSERT INTO COTIZACION (CODEMPRESA, CODMONEDA, FECHAMOVIMIENTO, FACTORVENTA, FACTORCOBRO) VALUES (@p0, @p1, CONVERT(DATETIME, @p2, 103), @p3, @p3)",
                emp.Codigo, moneda, fecha, venta);

        /// <summary>
        /// Creates a second currency with 2 decimals and no number or symbol.
        /// </summary>
        long Dolar()
        {
            long cod = Datos.Nuevo("MONEDA", "CODMONEDA");
            Datos.Ejecutar("INSERT INTO MONEDA (CODMONEDA, DESMONEDA, DECIMALES, PRIORIDAD, CODEMPRESA) VALUES (@p0, 'DOLARES', 2, 0, @p1)", cod, emp.Codigo);
            return cod;
        }

        // A product with 10 units in the branch at the last inventory (1/1/2026) and these movements:
        // purchases 20 at 1000 (5/1) and 10 at 1600 (15/1), a sale of 5 (10/1) and a cancelled one of 100,
        // adjustments +3 (12/1) and -2 (13/1), a return of 1 (14/1); a purchase before the inventory does not count.
        void Movimientos()
        {
            producto = Datos.Nuevo("PRODUCTOS", "CODPRODUCTO");
            barra = "B" + producto;
            Datos.Ejecutar("INSERT INTO PRODUCTOS (CODPRODUCTO, CODIGOBARRA, DESPRODUCTO, CODMONEDA, ULTIMOCOSTO, CODEMPRESA) VALUES (@p0, @p1, 'ACEITE', @p2, 1600, @p3)",
                producto, barra, emp.Moneda, emp.Codigo);
            Datos.Ejecutar("INSERT INTO PRODUCTOSUCURSAL (CODPRODUCTO, CODSUCURSAL, STOCKINICIAL, CANTIDAD, ULTIMOINVENTARIO) VALUES (@p0, @p1, 10, 10, CONVERT(DATETIME, '01/01/2026', 103))",
                producto, emp.Sucursal);
            comprobante = Datos.Nuevo("TIPOCOMPROBANTE", "CODCOMPROBANTE");
            Datos.Ejecutar("INSERT INTO TIPOCOMPROBANTE (CODCOMPROBANTE, DESCOMPROBANTE, CODEMPRESA) VALUES (@p0, 'FACTURA', @p1)", comprobante, emp.Codigo);
            // A rate of 1 for the company's currency, dated before every purchase.
            Cotizacion(emp.Moneda, "01/12/2025", 1);
            // Dated before the 1/1/2026 inventory, so neither the stock nor the cost counts it.
            Compra("31/12/2025", 50, 900);
            Compra("05/01/2026", 20, 1000);
            Compra("15/01/2026", 10, 1600);
            Venta("10/01/2026", 5, 0);
            // ESTADO 1 marks the cancelled sale of 100, which the expected totals leave out.
            Venta("11/01/2026", 100, 1);
            // TIPOAJUSTE 1 adds the quantity and 0 subtracts it: +3 and -2.
            Ajuste("12/01/2026", 3, 1);
            Ajuste("13/01/2026", 2, 0);
            long d = Datos.Nuevo("DEVOLUCION", "CODDEVOLUCION");
            Datos.Ejecutar("INSERT INTO DEVOLUCION (CODDEVOLUCION, CODEMPRESA, CODSUCURSAL, CODCOMPROBANTE, NUMDEVOLUCION, FECHADEVOLUCION) VALUES (@p0, @p1, @p2, @p3, 'D1', CONVERT(DATETIME, '14/01/2026', 103))",
                d, emp.Codigo, emp.Sucursal, comprobante);
            Datos.Ejecutar("INSERT INTO DEVOLUCIONDETALLE (CODDEVOLUCION, CODPRODUCTO, CANTIDADDEVUELTA) VALUES (@p0, @p1, 1)", d, producto);
        }

        void Compra(string fecha, decimal cantidad, decimal costo)
        {
            long c = Datos.Nuevo("COMPRAS", "CODCOMPRA");
            Datos.Ejecutar("INSERT INTO COMPRAS (CODCOMPRA, CODEMPRESA, CODSUCURSAL, CODCOMPROBANTE, NUMCOMPRA, FECHACOMPRA, COTIZACION1) VALUES (@p0, @p1, @p2, @p3, @p4, CONVERT(DATETIME, @p5, 103), 1)",
                c, emp.Codigo, emp.Sucursal, comprobante, "F" + c, fecha);
            Datos.Ejecutar("INSERT INTO COMPRASDETALLE (CODCOMPRA, CODPRODUCTO, CANTIDADCOMPRA, COSTOUNITARIO) VALUES (@p0, @p1, @p2, @p3)", c, producto, cantidad, costo);
        }

        void Venta(string fecha, decimal cantidad, int estado)
        {
            long v = Datos.Nuevo("VENTAS", "CODVENTA");
            Datos.Ejecutar("INSERT INTO VENTAS (CODVENTA, CODEMPRESA, CODSUCURSAL, CODCOMPROBANTE, NUMVENTA, FECHAVENTA, ESTADO) VALUES (@p0, @p1, @p2, @p3, @p4, CONVERT(DATETIME, @p5, 103), @p6)",
                v, emp.Codigo, emp.Sucursal, comprobante, "V" + v, fecha, estado);
            Datos.Ejecutar("INSERT INTO VENTASDETALLE (CODVENTA, CODPRODUCTO, CANTIDADVENTA) VALUES (@p0, @p1, @p2)", v, producto, cantidad);
        }

        void Ajuste(string fecha, decimal cantidad, int tipo)
        {
            long a = Datos.Nuevo("AJUSTE", "CODAJUSTE");
            Datos.Ejecutar("INSERT INTO AJUSTE (CODAJUSTE, CODEMPRESA, CODSUCURSAL, CODCOMPROBANTE, NUMAJUSTE, FECHAAJUSTE, TIPOAJUSTE) VALUES (@p0, @p1, @p2, @p3, @p4, CONVERT(DATETIME, @p5, 103), @p6)",
                a, emp.Codigo, emp.Sucursal, comprobante, "A" + a, fecha, tipo);
            Datos.Ejecutar("INSERT INTO AJUSTEDETALLE (CODAJUSTE, CODPRODUCTO, CANTIDADAJUSTE) VALUES (@p0, @p1, @p2)", a, producto, cantidad);
        }

        [Fact]
        public void StockActual_SumaLosMovimientosDesdeElInventarioHastaLaFecha()
        {
            Movimientos();
            // Trace to 20/1: 10 + 20 + 10 - 5 + 3 - 2 + 1 = 37. To 11/1: 10 + 20 - 5 = 25, since
            // the cancelled sale does not count. An unknown barcode gives 0.
            Assert.Equal(37m, fn.StockActual(emp.Codigo, emp.NumSucursal, emp.NumSucursal, "20/1/2026", barra));
            Assert.Equal(25m, fn.StockActual(emp.Codigo, emp.NumSucursal, emp.NumSucursal, "11/1/2026", barra));
            Assert.Equal(0m, fn.StockActual(emp.Codigo, emp.NumSucursal, emp.NumSucursal, "20/1/2026", "NO-HAY"));
        }

        [Fact]
        public void CostoPromedio_PromedioPonderadoDeLasCompras()
        {
            Movimientos();
            // start 10 at the first purchase's cost 1000; -5; +20 at 1000; +10 at 1600: 41000 / 35.
            Assert.Equal(1171m, fn.CostoPromedio(emp.Codigo, "20/1/2026", producto, 0));
            // At 14/1 the 1600 purchase has not happened yet, so the 25 units all cost 1000. The
            // adjustments and the return do not enter the average.
            Assert.Equal(1000m, fn.CostoPromedio(emp.Codigo, "14/1/2026", producto, 0));
        }

        [Fact]
        public void CostoPromedio_SinCotizacionDeLaMonedaDelProducto()
        {
            Movimientos();
            // With every rate row removed, the same 1171 is expected, and the Datos.Mensajes count
            // must not change during the call.
            Datos.Ejecutar("DELETE FROM COTIZACION WHERE CODEMPRESA = @p0", emp.Codigo);
            int antes = Datos.Mensajes;
            Assert.Equal(1171m, fn.CostoPromedio(emp.Codigo, "20/1/2026", producto, 0));
            Assert.Equal(antes, Datos.Mensajes);
        }

        [Fact]
        public void CalcularPrecio_ConvierteConLaUltimaCotizacion()
        {
            long dolar = Dolar();
            Cotizacion(emp.Moneda, "01/01/2026", 1);
            Cotizacion(dolar, "01/01/2026", 6800);
            Cotizacion(dolar, "02/01/2026", 7000);
            // The dollar's latest rate is the 02/01 row, 7000: 2 × 7000 = 14000, and 17500 / 7000
            // = 2.5. The amount and the company code are passed as strings, with "." as the
            // decimal point.
            Assert.Equal(14000m, fn.calcular_precio("2", dolar, emp.Moneda, emp.Codigo.ToString()));
            Assert.Equal(2.5m, fn.calcular_precio("17500", emp.Moneda, dolar, emp.Codigo.ToString()));
            Assert.Equal(17500m, fn.calcular_precio_moneda_principal("2.5", dolar, emp.Codigo.ToString()));
        }
    }
}
