/*
 * Client for the Encaminhamentos endpoints of a REST API. Each method appends a path to the base
 * URI and sends the request through a RestUtils that holds this client's AutenticacaoCliente. It
 * then waits on the task's Result and maps the JSON with Newtonsoft. Searches turn the options
 * object into a query string. Insert and update send the entity as indented JSON and hand the
 * server's reply to CopiaPropriedades on that same instance.
 */
using System;
using System.Collections.Generic;
using Newtonsoft.Json;
using RedeAssistencial.Modelo.Encaminhamento.V1;
using RedeAssistencial.Operacoes;
using RedeAssistencial.Utils.IDServerConfig;

namespace RedeAssistencial.Operacoes.V1
{
    public class OperacoesEncaminhamento
    {
        private AutenticacaoCliente IdServerConfig { get; }
        private RestUtils RestUtils { get; }
        private String URI { get; }

        /// <summary>
        /// The uri is used as a prefix before "/api/v1/...", so a value ending in a slash yields a
        /// double slash in every request.
        /// </summary>
        public OperacoesEncaminhamento(CredenciaisCliente credenciaisCliente, String uri)
        {
            IdServerConfig = new AutenticacaoCliente(credenciaisCliente);
            URI = uri;
            RestUtils = new RestUtils(IdServerConfig);
        }

        public IEnumerable<Encaminhamento> CarregaEncaminhamento(OpcoesPesquisaEncaminhamento opcoes)
        {
            if (opcoes == null) { throw new ArgumentNullException(nameof(opcoes)); }
            // Reading Result blocks the calling thread until the request completes. A failure
            // surfaces wrapped in an AggregateException.
            var result = RestUtils.GetString($"{URI}/api/v1/Encaminhamentos{RestUtils.QueryString(opcoes)}").Result;
            return JsonConvert.DeserializeObject<Encaminhamento[]>(result);
        }

        public Encaminhamento CarregaEncaminhamento(Guid id)
        {
            // A Guid cannot be null, so no guard is needed here. It formats in the default
            // hyphenated 32-digit form as the last path segment.
            var result = RestUtils.GetString($"{URI}/api/v1/Encaminhamentos/{id}").Result;
            return JsonConvert.DeserializeObject<Encaminhamento>(result);
        }

        public IEnumerable<EncaminhamentoCompletoVO> CarregaEncaminhamentoCompleto(OpcoesPesquisaEncaminhamento opcoes)
        {
            if (opcoes == null) { throw new ArgumentNullException(nameof(opcoes)); }
            var result = RestUtils.GetString($"{URI}/api/v1/Encaminhamentos/Completo{RestUtils.QueryString(opcoes)}").Result;
            return JsonConvert.DeserializeObject<EncaminhamentoCompletoVO[]>(result);
        }

        public EncaminhamentoCompletoVO CarregaEncaminhamentoCompleto(Guid id)
        {
            var result = RestUtils.GetString($"{URI}/api/v1/Encaminhamentos/Completo/{id}").Result;
            return JsonConvert.DeserializeObject<EncaminhamentoCompletoVO>(result);
        }

        public void InsereEncaminhamento(Encaminhamento encaminhamento)
        {
            var json = JsonConvert.SerializeObject(encaminhamento, Formatting.Indented);
            var result = RestUtils.Post($"{URI}/api/v1/Encaminhamentos", json).Result;
            var response = JsonConvert.DeserializeObject<Encaminhamento>(result);
            encaminhamento.CopiaPropriedades(response);
        }

        public void AtualizaEncaminhamento(Encaminhamento encaminhamento)
        {
            var json = JsonConvert.SerializeObject(encaminhamento, Formatting.Indented);
            var result = RestUtils.Put($"{URI}/api/v1/Encaminhamentos", json).Result;
            var response = JsonConvert.DeserializeObject<Encaminhamento>(result);
            encaminhamento.CopiaPropriedades(response);
        }

        public void RemoveEncaminhamento(Encaminhamento encaminhamento)
        {
            var json = JsonConvert.SerializeObject(encaminhamento, Formatting.Indented);
            // The entity travels in the DELETE body rather than as an id in the path.
            var result = RestUtils.Delete($"{URI}/api/v1/Encaminhamentos", json).Result;
        }
    }
}
