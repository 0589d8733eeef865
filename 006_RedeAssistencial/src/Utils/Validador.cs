using System;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;
using RedeAssistencial.Excecoes;

namespace RedeAssistencial.Utils
{
    /// <summary>
    /// Checks of the models' Valida methods. Each check throws <see cref="ValidacaoException"/> with
    /// "'&lt;display name&gt;' &lt;rule text&gt;": the display name is the StringProvider's text for the
    /// "Classe.Propriedade" key, the rule text its text for the rule's key (Propriedade...), formatted
    /// with the rule's bounds. Apart from Obrigatorio, a null value passes every check.
    /// </summary>
    public class Validador
    {
        private readonly StringProvider stringLocalizer;

        public Validador(StringProvider stringLocalizer)
        {
            this.stringLocalizer = stringLocalizer;
        }

        private void Falha(string nome, string regra, params object[] valores)
        {
            throw new ValidacaoException($"'{stringLocalizer[nome]}' {string.Format(stringLocalizer[regra], valores)}");
        }

        /// <summary>
        /// Null, or a blank string, fails. A value type is always present.
        /// </summary>
        public void Obrigatorio(object valor, string nome)
        {
            if (valor == null || (valor is string texto && string.IsNullOrWhiteSpace(texto)))
            {
                Falha(nome, "PropriedadeObrigatoria");
            }
        }

        public void Tamanho(string valor, string nome, int? min = null, int? max = null)
        {
            if (valor == null) { return; }
            if (valor.Length < (min ?? 0)) { Falha(nome, "PropriedadeTamanhoMinimo", min); }
            if (valor.Length > (max ?? int.MaxValue)) { Falha(nome, "PropriedadeTamanhoMaximo", max); }
        }

        public void TamanhoExato(string valor, string nome, int tamanho)
        {
            if (valor != null && valor.Length != tamanho) { Falha(nome, "PropriedadeTamanhoExato", tamanho); }
        }

        public void Intervalo(int? valor, string nome, int? min, int? max)
        {
            if (valor == null) { return; }
            if (valor < (min ?? int.MinValue)) { Falha(nome, "PropriedadeValorMinimo", min); }
            if (valor > (max ?? int.MaxValue)) { Falha(nome, "PropriedadeValorMaximo", max); }
        }

        public void Dominio(int? valor, string nome, int[] dominio)
        {
            if (valor != null && !dominio.Contains(valor.Value)) { Falha(nome, "PropriedadeForaDominio", string.Join(", ", dominio)); }
        }

        /// <summary>
        /// A time of day as "HH:mm", from "00:00" to "23:59".
        /// </summary>
        public void Horario(string valor, string nome)
        {
            if (valor != null && !TimeSpan.TryParseExact(valor, @"hh\:mm", CultureInfo.InvariantCulture, out _))
            {
                Falha(nome, "PropriedadeHorarioInvalido");
            }
        }

        /// <summary>
        /// Eight digits, as the postal client checks them.
        /// </summary>
        public void CEP(string valor, string nome)
        {
            if (valor != null && !Correios.Utils.Validador.ValidaCEP(valor)) { Falha(nome, "PropriedadeCEPInvalido"); }
        }

        /// <summary>
        /// Digits only: area code and number, 10 or 11 digits.
        /// </summary>
        public void Telefone(string valor, string nome)
        {
            if (valor != null && !Regex.IsMatch(valor, @"^[0-9]{10,11}$")) { Falha(nome, "PropriedadeTelefoneInvalido"); }
        }

        /// <summary>
        /// When both are set, valor must be strictly greater than outro.
        /// </summary>
        public void MaiorQuePropriedade<T>(T? valor, string nome, T? outro, string nomeOutro) where T : struct, IComparable<T>
        {
            if (valor.HasValue && outro.HasValue && valor.Value.CompareTo(outro.Value) <= 0)
            {
                Falha(nome, "PropriedadeDeveSerMaiorQue", stringLocalizer[nomeOutro]);
            }
        }

        /// <summary>
        /// When both are set, valor must be strictly less than outro.
        /// </summary>
        public void MenorQuePropriedade<T>(T? valor, string nome, T? outro, string nomeOutro) where T : struct, IComparable<T>
        {
            if (valor.HasValue && outro.HasValue && valor.Value.CompareTo(outro.Value) >= 0)
            {
                Falha(nome, "PropriedadeDeveSerMenorQue", stringLocalizer[nomeOutro]);
            }
        }
    }
}
