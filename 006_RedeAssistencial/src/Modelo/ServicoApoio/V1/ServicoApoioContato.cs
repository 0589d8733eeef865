using System;
using RedeAssistencial.Utils;

namespace RedeAssistencial.Modelo.ServicoApoio.V1
{
    /// <summary>
    /// Representa um contato de um serviço de apoio.
    /// </summary>
    public class ServicoApoioContato
    {
        /// <summary>
        /// Identificador único.
        /// </summary>
        public Guid? Id { get; set; }

        /// <summary>
        /// Identificador do serviço de apoio.
        /// </summary>
        public Guid? IdServicoApoio { get; set; }

        /// <summary>
        /// Propriedade não utilizada, utilizada para controle de
        /// concorrência.
        /// </summary>
        public uint xmin
        {
            // The concurrency value is not checked in Valida. It is carried as an unsigned 32-bit
            // number.
            get;
            set;
        }

        /// <summary>
        /// Nome do contato.
        /// </summary>
        public string Nome { get; set; }

        /// <summary>
        /// Telefone do contato.
        /// </summary>
        public string Telefone { get; set; }

        /// <summary>
        /// Observações sobre o contato.
        /// </summary>
        public string Observacoes { get; set; }

        /// <summary>
        /// Método que verifica a validade das propriedades
        /// da classe.
        /// </summary>
        /// <param name="stringLocalizer">Localizador de recursos</param>
        public void Valida(StringProvider stringLocalizer)
        {
            // All checks share one Validador built from the given localizer, so every message
            // comes from the same resource set.
            var validador = new Validador(stringLocalizer);
            validador.Obrigatorio(Id,
                PropertyHelper.ClassAndPropertyName<Guid?>(() => Id));
            validador.Obrigatorio(IdServicoApoio,
                PropertyHelper.ClassAndPropertyName<Guid?>(() => IdServicoApoio));

            // Telefone must be present before its format is checked below. Nome gets no presence
            // check, only a length range of 1 to 100.
            validador.Obrigatorio(Telefone,
                PropertyHelper.ClassAndPropertyName<string>(() => Telefone));

            validador.Tamanho(Nome,
                PropertyHelper.ClassAndPropertyName<string>(() => Nome), 1, 100);
            validador.Telefone(Telefone,
                PropertyHelper.ClassAndPropertyName<string>(() => Telefone));
            // Observacoes is given only a maximum of 500 characters. The minimum is left to the
            // Tamanho default.
            validador.Tamanho(Observacoes,
                PropertyHelper.ClassAndPropertyName<string>(() => Observacoes),
                max: 500);
        }
    }
}
