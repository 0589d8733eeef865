/*
 * Groups a referral with its related ESPortaEntrada, Especialidade, Habilitacao and
 * HabilitacaoGrupo objects and three name strings for the central, origin and destination
 * establishments.
 */
using RedeAssistencial.Modelo.EstabelecimentoSaude.V1;
using RedeAssistencial.Modelo.Habilitacao.V1;

namespace RedeAssistencial.Modelo.Encaminhamento.V1
{
    public class EncaminhamentoCompletoVO
    {
        public Encaminhamento Encaminhamento { get; set; }
        public ESPortaEntrada PortaEntrada { get; set; }
        public Especialidade Especialidade { get; set; }
        /// <summary>
        /// The type keeps its namespace prefix because the bare name Habilitacao also names this
        /// property.
        /// </summary>
        public Habilitacao.V1.Habilitacao Habilitacao { get; set; }
        public HabilitacaoGrupo HabilitacaoGrupo { get; set; }
        public string ESNomeCentral { get; set; }
        public string ESNomeOrigem { get; set; }
        public string ESNomeDestino { get; set; }
    }
}
