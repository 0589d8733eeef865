using System;

namespace RedeAssistencial.Modelo.Referencia.V1
{
    /// <summary>
    /// Representa o resultado de uma pesquisa de referências para paciente.
    /// </summary>
    public class ResultadoReferenciaPacienteVO
    {
        /// <summary>
        /// Array de referências para paciente.
        /// </summary>
        public ReferenciaPacienteCompletoVO[] Referencias { get; set; }

        /// <summary>
        /// Horário de geração do último cálculo de capacidade em que pelo menos uma
        /// referência encaminhou o paciente.
        /// No caso em que nenhuma referência encaminhar o paciente, este campo indica
        /// o horário de geração do último cálculo de capacidade efetivo. Caso nenhum
        /// tenha sido gerado, o campo é igual ao horário da pesquisa.
        /// </summary>
        public DateTime HorarioPesquisa { get; set; }
    }
}
