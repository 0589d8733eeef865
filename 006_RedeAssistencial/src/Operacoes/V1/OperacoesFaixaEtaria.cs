/*
 * Loads the age-band records from the network API. The search options become a query string on the
 * base URI's v1 path, RestUtils sends the GET with the token built from the credentials, and the
 * JSON array in the answer is read into the model.
 */
using System;
using System.Collections.Generic;
using Newtonsoft.Json;
using RedeAssistencial.Modelo.FaixaEtaria.V1;
using RedeAssistencial.Utils.IDServerConfig;

namespace RedeAssistencial.Operacoes.V1
{
    /// <summary>
    /// Searches the age bands of the network.
    /// </summary>
    public class OperacoesFaixaEtaria
    {
        private AutenticacaoCliente IdServerConfig { get; }
        private RestUtils RestUtils { get; }
        private String URI { get; }

        public OperacoesFaixaEtaria(CredenciaisCliente credenciaisCliente, String uri)
        {
            IdServerConfig = new AutenticacaoCliente(credenciaisCliente);
            URI = uri;
            RestUtils = new RestUtils(IdServerConfig);
        }

        public IEnumerable<FaixaEtaria> CarregaFaixaEtaria(OpcoesPesquisaFaixaEtaria opcoes)
        {
            // Null options throw here, before any request is made.
            if (opcoes == null) { throw new ArgumentNullException(nameof(opcoes)); }
            var result = RestUtils.GetString($"{URI}/api/v1/FaixasEtarias{RestUtils.QueryString(opcoes)}").Result;
            return JsonConvert.DeserializeObject<FaixaEtaria[]>(result);
        }
    }
}
