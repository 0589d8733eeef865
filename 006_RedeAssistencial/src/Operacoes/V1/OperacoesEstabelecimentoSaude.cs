/*
 * Loads lists of health-establishment records from the network API. Each call turns its search
 * options into a query string, appends it to the base URI and a fixed v1 path, and sends a GET
 * through RestUtils with the token from the AutenticacaoCliente built from the credentials. The
 * JSON array in the answer is then read into the model.
 */
using System;
using System.Collections.Generic;
using Newtonsoft.Json;
using RedeAssistencial.Modelo.EstabelecimentoSaude.V1;
using RedeAssistencial.Utils.IDServerConfig;

namespace RedeAssistencial.Operacoes.V1
{
    /// <summary>
    /// Searches the names and the entry doors of the health establishments.
    /// </summary>
    public class OperacoesEstabelecimentoSaude
    {
        private AutenticacaoCliente IdServerConfig { get; }
        private RestUtils RestUtils { get; }
        private String URI { get; }

        public OperacoesEstabelecimentoSaude(CredenciaisCliente credenciaisCliente, String uri)
        {
            IdServerConfig = new AutenticacaoCliente(credenciaisCliente);
            URI = uri;
            RestUtils = new RestUtils(IdServerConfig);
        }

        public IEnumerable<ESNome> CarregaESNome(OpcoesPesquisaESNome opcoes)
        {
            if (opcoes == null) { throw new ArgumentNullException(nameof(opcoes)); }
            // Result blocks until the answer arrives, so an HTTP failure surfaces as an
            // AggregateException around the original exception.
            var result = RestUtils.GetString($"{URI}/api/v1/ESNomes{RestUtils.QueryString(opcoes)}").Result;
            return JsonConvert.DeserializeObject<ESNome[]>(result);
        }

        public IEnumerable<ESPortaEntrada> CarregaESPortaEntrada(OpcoesPesquisaESPortaEntrada opcoes)
        {
            if (opcoes == null) { throw new ArgumentNullException(nameof(opcoes)); }
            var result = RestUtils.GetString($"{URI}/api/v1/ESPortasEntrada{RestUtils.QueryString(opcoes)}").Result;
            return JsonConvert.DeserializeObject<ESPortaEntrada[]>(result);
        }
    }
}
