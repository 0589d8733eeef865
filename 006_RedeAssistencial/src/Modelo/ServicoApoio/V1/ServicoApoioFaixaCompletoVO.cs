namespace RedeAssistencial.Modelo.ServicoApoio.V1
{
    /// <summary>
    /// Represeta uma faixa etária de serviço de apoio, incluindo
    /// objetos relacionados.
    /// </summary>
    public class ServicoApoioFaixaCompletoVO
    {
        /// <summary>
        /// Faixa do serviço de apoio.
        /// </summary>
        public ServicoApoioFaixa Faixa { get; set; }

        /// <summary>
        /// Faixa etária.
        /// </summary>
        public FaixaEtaria.V1.FaixaEtaria FaixaEtaria { get; set; }
    }
}
