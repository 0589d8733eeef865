using System;
using RedeAssistencial.Utils;

namespace RedeAssistencial.Modelo.ServicoApoio.V1
{
    /// <summary>
    /// Representa um tipo de serviço de apoio.
    /// </summary>
    public class ServicoApoioTipo
    {
        /// <summary>
        /// Identificador único.
        /// </summary>
        public Guid? Id { get; set; }

        /// <summary>
        /// Indica se o tipo de serviço está ativo, ou seja, pode
        /// ser associado aos serviços de apoio.
        /// </summary>
        public bool Ativo { get; set; }

        /// <summary>
        /// Nome do tipo de serviço.
        /// </summary>
        public string Nome { get; set; }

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
        /// Método que verifica a validade das propriedades
        /// da classe.
        /// </summary>
        /// <param name="stringLocalizer">Localizador de recursos</param>
        public void Valida(StringProvider stringLocalizer)
        {
            var validador = new Validador(stringLocalizer);
            validador.Obrigatorio(Id,
                PropertyHelper.ClassAndPropertyName<Guid?>(() => Id));
            validador.Obrigatorio(Nome,
                PropertyHelper.ClassAndPropertyName<string>(() => Nome));
            // Ativo is a non-nullable bool, so it always holds a value. This check sees false the
            // same way as true.
            validador.Obrigatorio(Ativo,
                PropertyHelper.ClassAndPropertyName<bool>(() => Ativo));

            // A type name must be 2 to 100 characters long, so a single-character name is rejected
            // here.
            validador.Tamanho(Nome,
                PropertyHelper.ClassAndPropertyName<string>(() => Nome), 2, 100);
        }

        /// <summary>
        /// Retorna o nome do tipo de serviço de apoio.
        /// </summary>
        /// <returns>Nome do tipo de serviço</returns>
        public override string ToString()
        {
            // Returns null when Nome is null.
            return this.Nome;
        }
    }
}
