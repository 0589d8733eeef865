/*
 * Client for the Restricoes endpoints: search, load by id, load full record, insert, update and
 * remove. Requests go through one RestUtils built with this client's AutenticacaoCliente and wait
 * on Result. Insert and update pass the server's reply to CopiaPropriedades on the caller's
 * object. Remove sends the entity in the DELETE body.
 */
using System;
using System.Collections.Generic;
using Newtonsoft.Json;
using RedeAssistencial.Modelo.Restricao.V1;
using RedeAssistencial.Utils.IDServerConfig;

namespace RedeAssistencial.Operacoes.V1
{
    public class OperacoesRestricao
    {
        private AutenticacaoCliente IdServerConfig { get; }
        private RestUtils RestUtils { get; }
        private String URI { get; }

        public OperacoesRestricao(CredenciaisCliente credenciaisCliente, String uri)
        {
            IdServerConfig = new AutenticacaoCliente(credenciaisCliente);
            URI = uri;
            RestUtils = new RestUtils(IdServerConfig);
        }

        public IEnumerable<Restricao> CarregaRestricao(OpcoesPesquisaRestricao opcoes)
        {
            if (opcoes == null) { throw new ArgumentNullException(nameof(opcoes)); }
            var result = RestUtils.GetString($"{URI}/api/v1/Restricoes{RestUtils.QueryString(opcoes)}").Result;
            // Deserializing to IEnumerable<Restricao> makes Newtonsoft build a List<Restricao>,
            // whereas the other search methods here deserialize into arrays.
            return JsonConvert.DeserializeObject<IEnumerable<Restricao>>(result);
        }

        public Restricao CarregaRestricao(Guid id)
        {
            var result = RestUtils.GetString($"{URI}/api/v1/Restricoes/{id}").Result;
            return JsonConvert.DeserializeObject<Restricao>(result);
        }

        /// <summary>
        /// Adds the Completo path segment before the id and deserializes into RestricaoCompletoVO
        /// instead of Restricao.
        /// </summary>
        public RestricaoCompletoVO CarregaRestricaoCompleto(Guid id)
        {
            var result = RestUtils.GetString($"{URI}/api/v1/Restricoes/Completo/{id}").Result;
            return JsonConvert.DeserializeObject<RestricaoCompletoVO>(result);
        }

        public void InsereRestricao(Restricao restricao)
        {
            var json = JsonConvert.SerializeObject(restricao, Formatting.Indented);
            // Post blocks on Result, so the reply is complete before it is deserialized and copied
            // back.
            var result = RestUtils.Post($"{URI}/api/v1/Restricoes", json).Result;
            var response = JsonConvert.DeserializeObject<Restricao>(result);
            restricao.CopiaPropriedades(response);
        }

        public void AtualizaRestricao(Restricao restricao)
        {
            var json = JsonConvert.SerializeObject(restricao, Formatting.Indented);
            var result = RestUtils.Put($"{URI}/api/v1/Restricoes", json).Result;
            var response = JsonConvert.DeserializeObject<Restricao>(result);
            restricao.CopiaPropriedades(response);
        }

        public void RemoveRestricao(Restricao restricao)
        {
            var json = JsonConvert.SerializeObject(restricao, Formatting.Indented);
            // Nothing is copied back after removal, so the local object keeps its values.
            var result = RestUtils.Delete($"{URI}/api/v1/Restricoes", json).Result;
        }
    }
}
