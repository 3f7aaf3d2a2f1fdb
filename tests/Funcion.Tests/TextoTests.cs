/*
 * Checks the text helpers: amounts written in Spanish words, with cents as NN/100, and dots
 * inserted as thousands separators.
 */
using Xunit;

namespace Funcion.Tests
{
    public class TextoTests
    {
        [Fact]
        public void NumeroaLetras_EscribeMilesYCentavos()
        {
            Assert.Equal("DOS MIL TRESCIENTOS CUARENTA Y CINCO CON 75/100", Funcion.NumeroaLetras(2345.75m));
        }

        [Fact]
        public void NumeroaLetras2_EscribeLosCentavosEnteros()
        {
            Assert.Equal("UN MIL QUINIENTOS CON 50/100", Funcion.NumeroaLetras2(1500.50m));
        }

        [Fact]
        public void NumeroaLetras_MilesDeMillonesConLosMillonesEnCero()
        {
            // A millions group of zero is left out, so 2,000,500,000 reads "DOS MIL MILLONES
            // QUINIENTOS MIL".
            Assert.Equal("DOS MIL MILLONES QUINIENTOS MIL CON 25/100", Funcion.NumeroaLetras(2000500000.25m));
            Assert.Equal("UN MIL MILLONES CON 50/100", Funcion.NumeroaLetras2(1000000000.50m));
        }

        [Fact]
        public void Ponerpuntos_SeparaMiles()
        {
            Assert.Equal("1.234.567", new Funcion().Ponerpuntos("1234567"));
        }
    }
}
