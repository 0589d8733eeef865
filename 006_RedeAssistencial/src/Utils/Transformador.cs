using System.Globalization;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

namespace RedeAssistencial.Utils
{
    public static class Transformador
    {
        /// <summary>
        /// Name in the form used for searches: no accents, upper case, single spaces, trimmed.
        /// "  Hospital  São Lucas " gives "HOSPITAL SAO LUCAS"; null stays null.
        /// </summary>
        public static string Normaliza(string texto)
        {
            if (texto == null) { return null; }
            var semAcentos = new string(texto.Normalize(NormalizationForm.FormD)
                .Where(c => CharUnicodeInfo.GetUnicodeCategory(c) != UnicodeCategory.NonSpacingMark).ToArray());
            return Regex.Replace(semAcentos, @"\s+", " ").Trim().ToUpperInvariant();
        }
    }
}
