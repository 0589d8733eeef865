/*
 * Client for three resources of a REST API: Especialidades, Habilitacoes and HabilitacoesGrupos,
 * each with search, load by id, insert, update and remove. Every call joins the base URI with a
 * fixed path and goes through one RestUtils that holds this client's AutenticacaoCliente. It then
 * blocks on Result and converts the JSON with Newtonsoft. Insert and update send the entity and
 * pass the server's reply to CopiaPropriedades on the caller's instance, so the caller keeps using
 * the same object. Remove carries the whole entity in the DELETE body.
 */
using System;
using System.Collections.Generic;
using Newtonsoft.Json;
using RedeAssistencial.Modelo.Habilitacao.V1;
using RedeAssistencial.Operacoes;
using RedeAssistencial.Utils.IDServerConfig;

namespace RedeAssistencial.Operacoes.V1
{
    public class OperacoesHabilitacao
    {
        private AutenticacaoCliente IdServerConfig { get; }
        private RestUtils RestUtils { get; }
        private String URI { get; }

        /// <summary>
        /// One AutenticacaoCliente is built per instance and shared with RestUtils, so all fifteen
        /// methods use the same credentials.
        /// </summary>
        public OperacoesHabilitacao(CredenciaisCliente credenciaisCliente, String uri)
        {
            IdServerConfig = new AutenticacaoCliente(credenciaisCliente);
            URI = uri;
            RestUtils = new RestUtils(IdServerConfig);
        }

        public IEnumerable<Especialidade> CarregaEspecialidade(OpcoesPesquisaEspecialidade opcoes)
        {
            // Null options are rejected before any request is sent. Non-null options become the
            // query string, appended directly after the path.
            if (opcoes == null) { throw new ArgumentNullException(nameof(opcoes)); }
            var result = RestUtils.GetString($"{URI}/api/v1/Especialidades{RestUtils.QueryString(opcoes)}").Result;
            // A JSON body of null deserializes to a null array, so the caller gets null rather
            // than an empty sequence.
            return JsonConvert.DeserializeObject<Especialidade[]>(result);
        }

        public Especialidade CarregaEspecialidade(Guid id)
        {
            var result = RestUtils.GetString($"{URI}/api/v1/Especialidades/{id}").Result;
            return JsonConvert.DeserializeObject<Especialidade>(result);
        }

        public void InsereEspecialidade(Especialidade especialidade)
        {
            // Formatting.Indented only adds whitespace to the request body; the values sent are
            // the same.
            var json = JsonConvert.SerializeObject(especialidade, Formatting.Indented);
            var result = RestUtils.Post($"{URI}/api/v1/Especialidades", json).Result;
            var response = JsonConvert.DeserializeObject<Especialidade>(result);
            // CopiaPropriedades receives the deserialized reply. If the body is the JSON literal
            // null, it receives null.
            especialidade.CopiaPropriedades(response);
        }

        public void AtualizaEspecialidade(Especialidade especialidade)
        {
            var json = JsonConvert.SerializeObject(especialidade, Formatting.Indented);
            var result = RestUtils.Put($"{URI}/api/v1/Especialidades", json).Result;
            var response = JsonConvert.DeserializeObject<Especialidade>(result);
            especialidade.CopiaPropriedades(response);
        }

        public void RemoveEspecialidade(Especialidade especialidade)
        {
            var json = JsonConvert.SerializeObject(especialidade, Formatting.Indented);
            // Unlike insert and update, nothing from the reply is copied back, so the local object
            // keeps its values after removal.
            var result = RestUtils.Delete($"{URI}/api/v1/Especialidades", json).Result;
        }

        public IEnumerable<Habilitacao> CarregaHabilitacao(OpcoesPesquisaHabilitacao opcoes)
        {
            if (opcoes == null) { throw new ArgumentNullException(nameof(opcoes)); }
            // Same pattern as the Especialidades search, but against the Habilitacoes path.
            var result = RestUtils.GetString($"{URI}/api/v1/Habilitacoes{RestUtils.QueryString(opcoes)}").Result;
            return JsonConvert.DeserializeObject<Habilitacao[]>(result);
        }

        public Habilitacao CarregaHabilitacao(Guid id)
        {
            // The id's default Guid text becomes the last path segment.
            var result = RestUtils.GetString($"{URI}/api/v1/Habilitacoes/{id}").Result;
            return JsonConvert.DeserializeObject<Habilitacao>(result);
        }

        public void InsereHabilitacao(Habilitacao habilitacao)
        {
            var json = JsonConvert.SerializeObject(habilitacao, Formatting.Indented);
            // Reading Result blocks the calling thread. A failed request surfaces here as an
            // AggregateException.
            var result = RestUtils.Post($"{URI}/api/v1/Habilitacoes", json).Result;
            var response = JsonConvert.DeserializeObject<Habilitacao>(result);
            habilitacao.CopiaPropriedades(response);
        }

        public void AtualizaHabilitacao(Habilitacao habilitacao)
        {
            var json = JsonConvert.SerializeObject(habilitacao, Formatting.Indented);
            var result = RestUtils.Put($"{URI}/api/v1/Habilitacoes", json).Result;
            var response = JsonConvert.DeserializeObject<Habilitacao>(result);
            habilitacao.CopiaPropriedades(response);
        }

        public void RemoveHabilitacao(Habilitacao habilitacao)
        {
            var json = JsonConvert.SerializeObject(habilitacao, Formatting.Indented);
            var result = RestUtils.Delete($"{URI}/api/v1/Habilitacoes", json).Result;
        }

        public IEnumerable<HabilitacaoGrupo> CarregaHabilitacaoGrupo(OpcoesPesquisaHabilitacaoGrupo opcoes)
        {
            if (opcoes == null) { throw new ArgumentNullException(nameof(opcoes)); }
            // Search and load-by-id for groups share the same endpoint path; load-by-id adds the
            // id as an extra segment.
            var result = RestUtils.GetString($"{URI}/api/v1/HabilitacoesGrupos{RestUtils.QueryString(opcoes)}").Result;
            return JsonConvert.DeserializeObject<HabilitacaoGrupo[]>(result);
        }

        public HabilitacaoGrupo CarregaHabilitacaoGrupo(Guid id)
        {
            var result = RestUtils.GetString($"{URI}/api/v1/HabilitacoesGrupos/{id}").Result;
            return JsonConvert.DeserializeObject<HabilitacaoGrupo>(result);
        }

        public void InsereHabilitacaoGrupo(HabilitacaoGrupo habilitacaoGrupo)
        {
            var json = JsonConvert.SerializeObject(habilitacaoGrupo, Formatting.Indented);
            var result = RestUtils.Post($"{URI}/api/v1/HabilitacoesGrupos", json).Result;
            var response = JsonConvert.DeserializeObject<HabilitacaoGrupo>(result);
            // The caller's habilitacaoGrupo is the object that gets updated; no new object is
            // returned.
            habilitacaoGrupo.CopiaPropriedades(response);
        }

        public void AtualizaHabilitacaoGrupo(HabilitacaoGrupo habilitacaoGrupo)
        {
            var json = JsonConvert.SerializeObject(habilitacaoGrupo, Formatting.Indented);
            var result = RestUtils.Put($"{URI}/api/v1/HabilitacoesGrupos", json).Result;
            var response = JsonConvert.DeserializeObject<HabilitacaoGrupo>(result);
            habilitacaoGrupo.CopiaPropriedades(response);
        }

        public void RemoveHabilitacaoGrupo(HabilitacaoGrupo habilitacaoGrupo)
        {
            var json = JsonConvert.SerializeObject(habilitacaoGrupo, Formatting.Indented);
            // The whole group is serialized into the DELETE body, so every field is sent, not just
            // the id.
            var result = RestUtils.Delete($"{URI}/api/v1/HabilitacoesGrupos", json).Result;
        }
    }
}
