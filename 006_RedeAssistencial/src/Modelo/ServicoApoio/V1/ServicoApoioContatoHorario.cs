using System;
using RedeAssistencial.Utils;

namespace RedeAssistencial.Modelo.ServicoApoio.V1
{
    /// <summary>
    /// Representa um horário de operação de um serviço de apoio.
    /// </summary>
    public class ServicoApoioContatoHorario
    {
        /// <summary>
        /// Identificador único.
        /// </summary>
        public Guid? Id { get; set; }

        /// <summary>
        /// Identificador do contato do serviço de apoio.
        /// </summary>
        public Guid? IdServicoApoioContato { get; set; }

        /// <summary>
        /// Propriedade não utilizada, utilizada para controle de
        /// concorrência.
        /// </summary>
        public uint xmin
        {
            get;
            set;
        }

        /// <summary>
        /// Identificador do dia da semana.
        /// </summary>
        public int? Dia { get; set; }

        /// <summary>
        /// Horário de início da disponibilidade.
        /// </summary>
        public string Inicio { get; set; }

        /// <summary>
        /// Horário de fim da disponibilidade.
        /// </summary>
        public string Fim { get; set; }

        /// <summary>
        /// Método que verifica a validade das propriedades
        /// da classe.
        /// </summary>
        /// <param name="stringLocalizer">Localizador de recursos</param>
        public void Valida(StringProvider stringLocalizer)
        {
            var validador = new Validador(stringLocalizer);
            validador.Obrigatorio(Id,
                PropertyHelper.ClassAndPropertyName<Guid?>(() => Id));
            validador.Obrigatorio(IdServicoApoioContato,
                PropertyHelper.ClassAndPropertyName<Guid?>(() => IdServicoApoioContato));

            // Dia, Inicio and Fim must each be present, and that is checked before their range and
            // format checks.
            validador.Obrigatorio(Dia, PropertyHelper.ClassAndPropertyName<int?>(() => Dia));
            validador.Obrigatorio(Inicio,
                PropertyHelper.ClassAndPropertyName<string>(() => Inicio));
            validador.Obrigatorio(Fim,
                PropertyHelper.ClassAndPropertyName<string>(() => Fim));

            // Dia is limited to 0 through 6, which is seven values, one per weekday. Which number
            // means which day is not fixed in this class.
            validador.Intervalo(Dia,
                PropertyHelper.ClassAndPropertyName<int?>(() => Dia), 0, 6);
            // Inicio and Fim are checked as times one at a time. Nothing here requires Fim to be
            // after Inicio, so an interval from 18:00 to 08:00 passes this method.
            validador.Horario(Inicio,
                PropertyHelper.ClassAndPropertyName<string>(() => Inicio));
            validador.Horario(Fim,
                PropertyHelper.ClassAndPropertyName<string>(() => Fim));
        }
    }
}
