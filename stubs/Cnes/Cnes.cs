// Stand-in for the CNES client library (client of the national registry of health establishments), which
// can't be had: only the members that 007_EVTADOR calls, on the postal client's token and REST classes.
namespace Cnes.Utils.IDServerConfig
{
    public class CredenciaisCliente : Correios.Utils.IDServerConfig.CredenciaisCliente
    {
        public CredenciaisCliente(string identityServerURI, string clientId, string clientSecret, string clientScope)
            : base(identityServerURI, clientId, clientSecret, clientScope) { }
    }
}

namespace Cnes.Operacoes.V1
{
    using Newtonsoft.Json;
    using Correios.Operacoes;
    using Correios.Utils.IDServerConfig;
    using Cnes.Modelo.V1;

    public class Operacoes
    {
        private AutenticacaoCliente IdServerConfig { get; }

        private RestUtils RestUtils { get; }

        private string URI { get; }

        public Operacoes(Cnes.Utils.IDServerConfig.CredenciaisCliente credenciaisCliente, string uri)
        {
            IdServerConfig = new AutenticacaoCliente(credenciaisCliente);
            URI = uri;
            RestUtils = new RestUtils(IdServerConfig);
        }

        /// <summary>
        /// An unknown CNES fails with HttpRequestException "Not Found" (inside an AggregateException),
        /// whose inner message holds "EstabelecimentoSaudeNaoEncontrado".
        /// </summary>
        public EstabelecimentoSaude CarregaEstabelecimentoSaude(string cnes)
        {
            var result = RestUtils.GetString($"{URI}/api/v1/EstabelecimentosSaude/{cnes}").Result;
            return JsonConvert.DeserializeObject<EstabelecimentoSaude>(result);
        }
    }
}

namespace Cnes.Modelo.V1
{
    public class EstabelecimentoSaude
    {
        /// <summary>
        /// Decimal degrees with a point, e.g. "-8.0476".
        /// </summary>
        public string Latitude { get; set; }

        public string Longitude { get; set; }

        /// <summary>
        /// Name of the town.
        /// </summary>
        public string Municipio { get; set; }
    }
}
