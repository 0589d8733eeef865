using System;

namespace RedeAssistencial.Modelo.Referencia.V1
{
    /// <summary>
    /// Representa uma referência para paciente, incluindo objetos relacionados e
    /// dados dinâmicos.
    /// </summary>
    public class ReferenciaPacienteCompletoVO
    {
        /// <summary>
        /// Pactuação.
        /// </summary>
        public Pactuacao.V1.Pactuacao Pactuacao { get; set; }

        /// <summary>
        /// Detalhe de pactuação.
        /// </summary>
        public Pactuacao.V1.PactuacaoDetalhe PactuacaoDetalhe { get; set; }

        /// <summary>
        /// Especialidade.
        /// </summary>
        public Habilitacao.V1.Especialidade Especialidade { get; set; }

        /// <summary>
        /// Habilitação.
        /// </summary>
        public Habilitacao.V1.Habilitacao Habilitacao { get; set; }

        /// <summary>
        /// Grupo de habilitações.
        /// </summary>
        public Habilitacao.V1.HabilitacaoGrupo HabilitacaoGrupo { get; set; }

        /// <summary>
        /// Complexidade.
        /// </summary>
        public Complexidade.V1.Complexidade Complexidade { get; set; }

        /// <summary>
        /// Array de faixas etárias.
        /// </summary>
        public FaixaEtaria.V1.FaixaEtaria[] FaixasEtarias { get; set; }

        /// <summary>
        /// Array de portas de entrada de estabelecimentos de saúde com informações
        /// de capacidade.
        /// </summary>
        public ESPortaDestinoVO[] PortasEntrada { get; set; }

        /// <summary>
        /// Horário UTC do último encaminhamento realizado.
        /// </summary>
        public DateTime? UltimoEncaminhamento { get; set; }

        /// <summary>
        /// Horário de geração do último cálculo de capacidade efetivo.
        /// </summary>
        public DateTime? HorarioCapacidade { get; set; }

        /// <summary>
        /// Nome do estabelecimento de saúde.
        /// </summary>
        public string NomeES { get; set; }

        /// <summary>
        /// Indica o nível da restrição (ou caso nulo indica que não há restrições efetivas).
        /// </summary>
        public int? NivelRestricao { get; set; }
    }
}
