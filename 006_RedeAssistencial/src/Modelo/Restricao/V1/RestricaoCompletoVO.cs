namespace RedeAssistencial.Modelo.Restricao.V1
{
    /// <summary>
    /// Represeta uma restrição, incluindo objetos relacionados.
    /// </summary>
    public class RestricaoCompletoVO
    {
        /// <summary>
        /// Restrição.
        /// </summary>
        public Restricao Restricao { get; set; }

        /// <summary>
        /// Equipamento de estabelecimento de saúde.
        /// </summary>
        public EstabelecimentoSaude.V1.ESEquipamento EsEquipamento { get; set; }

        /// <summary>
        /// Porta de entrada de estabelecimento de saúde.
        /// </summary>
        public EstabelecimentoSaude.V1.ESPortaEntrada EsPortaEntrada { get; set; }

        /// <summary>
        /// Habilitação.
        /// </summary>
        public Habilitacao.V1.Habilitacao Habilitacao { get; set; }
    }
}
