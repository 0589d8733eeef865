/*
 * Client for support-service queries: the contact-agenda search, a full record by id, and the type
 * search. Each method builds a URL on the base URI, waits on RestUtils through Result, and
 * deserializes the JSON into the ServicoApoio models.
 */
using System;
using System.Collections.Generic;
using Newtonsoft.Json;
using RedeAssistencial.Modelo.ServicoApoio.V1;
using RedeAssistencial.Operacoes;
using RedeAssistencial.Utils.IDServerConfig;

namespace RedeAssistencial.Operacoes.V1
{
    public class OperacoesServicoApoio
    {
        private AutenticacaoCliente IdServerConfig { get; }
        private RestUtils RestUtils { get; }
        private String URI { get; }

        public OperacoesServicoApoio(CredenciaisCliente credenciaisCliente, String uri)
        {
            IdServerConfig = new AutenticacaoCliente(credenciaisCliente);
            URI = uri;
            RestUtils = new RestUtils(IdServerConfig);
        }

        public IEnumerable<ServicoApoioAgendaContatoVO> CarregaServicoApoioAgendaContato(OpcoesPesquisaAgendaContato opcoes)
        {
            if (opcoes == null) { throw new ArgumentNullException(nameof(opcoes)); }
            // RestUtils.QueryString turns the options object, with its agenda filters and
            // inherited paging fields, into the query string.
            var uri = $"{URI}/api/v1/ServicosApoio/AgendaContato{RestUtils.QueryString(opcoes)}";
            var result = RestUtils.GetString(uri).Result;
            return JsonConvert.DeserializeObject<ServicoApoioAgendaContatoVO[]>(result);
        }

        public ServicoApoioCompletoVO CarregaServicoApoioCompleto(Guid id)
        {
            var result = RestUtils.GetString($"{URI}/api/v1/ServicosApoio/Completo/{id}").Result;
            // A single request returns the service together with its type, Faixas, Contatos and
            // Localizacoes in one ServicoApoioCompletoVO.
            return JsonConvert.DeserializeObject<ServicoApoioCompletoVO>(result);
        }

        public IEnumerable<ServicoApoioTipo> CarregaServicoApoioTipo(OpcoesPesquisaServicoApoioTipo opcoes)
        {
            // Null options throw ArgumentNullException before any request is sent.
            if (opcoes == null) { throw new ArgumentNullException(nameof(opcoes)); }
            var uri = $"{URI}/api/v1/ServicoApoioTipos{RestUtils.QueryString(opcoes)}";
            var result = RestUtils.GetString(uri).Result;
            return JsonConvert.DeserializeObject<ServicoApoioTipo[]>(result);
        }
    }
}
