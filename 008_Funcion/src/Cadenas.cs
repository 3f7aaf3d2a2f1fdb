using System;

namespace Funcion
{
    public class Cadenas
    {
        // Replaces every occurrence of buscar in texto with poner (an empty or missing text gives "").
        public static string Reemplazar(string texto, string buscar, string poner)
        {
            if (string.IsNullOrEmpty(texto) || string.IsNullOrEmpty(buscar))
            {
                return texto ?? "";
            }
            return texto.Replace(buscar, poner ?? "");
        }
    }
}
