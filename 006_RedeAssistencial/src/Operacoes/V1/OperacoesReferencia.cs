/*
 * Runs a patient referral search against a REST API and returns the server's result object,
 * deserialized from JSON with Newtonsoft.
 */
using System;
using Newtonsoft.Json;
using RedeAssistencial.Modelo.Referencia.V1;
using RedeAssistencial.Operacoes;
using RedeAssistencial.Utils.IDServerConfig;

namespace RedeAssistencial.Operacoes.V1
{
    public class OperacoesReferencia
    {
        private AutenticacaoCliente IdServerConfig { get; }
        private RestUtils RestUtils { get; }
        private String URI { get; }

        public OperacoesReferencia(CredenciaisCliente credenciaisCliente, String uri)
        {
            IdServerConfig = new AutenticacaoCliente(credenciaisCliente);
            URI = uri;
            RestUtils = new RestUtils(IdServerConfig);
        }

        /// <summary>
        /// Null options throw before any request is sent. Otherwise the options become the query
        /// string on the Referencias/Paciente path and the call blocks on Result. A JSON null body
        /// yields a null result.
        /// </summary>
        public ResultadoReferenciaPacienteVO PesquisaReferenciaPaciente(OpcoesPesquisaReferenciaPaciente opcoes)
        {
            if (opcoes == null) { throw new ArgumentNullException(nameof(opcoes)); }
            var uri = $"{URI}/api/v1/Referencias/Paciente{RestUtils.QueryString(opcoes)}";
            var result = RestUtils.GetString(uri).Result;
            return JsonConvert.DeserializeObject<ResultadoReferenciaPacienteVO>(result);
        }
    }
}
