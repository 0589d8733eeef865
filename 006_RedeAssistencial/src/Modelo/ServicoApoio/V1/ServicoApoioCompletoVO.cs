/*
 * Bundles one ServicoApoio with its type and its Faixas, Contatos and Localizacoes arrays. The
 * full-record lookup deserializes its JSON response into this shape.
 */
namespace RedeAssistencial.Modelo.ServicoApoio.V1
{
    public class ServicoApoioCompletoVO
    {
        public ServicoApoio ServicoApoio { get; set; }

        public ServicoApoioTipo Tipo { get; set; }

        public ServicoApoioFaixaCompletoVO[] Faixas { get; set; }

        public ServicoApoioContatoCompletoVO[] Contatos { get; set; }

        public ServicoApoioLocalizacao[] Localizacoes { get; set; }
    }
}
