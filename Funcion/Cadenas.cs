namespace Funcion
{
    public class Cadenas
    {
        // Replaces every occurrence of buscar in texto with poner (a missing text gives "").
        public static string Reemplazar(string texto, string buscar, string poner)
        {
            return (texto ?? "").Replace(buscar, poner);
        }
    }
}
