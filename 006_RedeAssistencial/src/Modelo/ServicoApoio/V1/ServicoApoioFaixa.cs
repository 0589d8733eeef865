using System;
using RedeAssistencial.Utils;

namespace RedeAssistencial.Modelo.ServicoApoio.V1
{
    /// <summary>
    /// Representa uma faixa etária aceita pelo serviço de apoio.
    /// </summary>
    public class ServicoApoioFaixa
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
        /// Identificador da faixa etária.
        /// </summary>
        public Guid? IdFaixaEtaria { get; set; }

        /// <summary>
        /// Método que verifica a validade das propriedades
        /// da classe.
        /// </summary>
        /// <param name="stringLocalizer">Localizador de recursos</param>
        public void Valida(StringProvider stringLocalizer)
        {
            // Only presence is checked, so all three identifiers must be set. This method checks
            // neither that IdFaixaEtaria names an existing age band nor that the same band is not
            // repeated for one service.
            var validador = new Validador(stringLocalizer);
            validador.Obrigatorio(Id,
                PropertyHelper.ClassAndPropertyName<Guid?>(() => Id));
            validador.Obrigatorio(IdServicoApoio,
                PropertyHelper.ClassAndPropertyName<Guid?>(() => IdServicoApoio));
            validador.Obrigatorio(IdFaixaEtaria,
                PropertyHelper.ClassAndPropertyName<Guid?>(() => IdFaixaEtaria));
        }
    }
}
