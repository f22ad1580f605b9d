/*
 * Provides string checks shared by the invoice validators: uppercase-only text, presence of the
 * pipe delimiter, and the RFC length rule.
 */
using System;
using System.Linq;

namespace Braravan
{
    internal static class StringExtensiones
    {
        public static bool SonMayusculas(this String s)
        {
            return String.Compare(s, s.ToUpper()) == 0;
        }

        public static bool ContieneCaracterPipe(this String cadena)
        {
            return cadena.Contains("|");
        }

        public static bool RfcLongitudValida(this String cadena)
        {
            // Length must be 12 or 13 and the text uppercase, so "abcd123456xyz" fails despite
            // having 13 characters.
            return 12 <= cadena.Length && cadena.Length <= 13 && cadena.SonMayusculas();
        }
    }
}
