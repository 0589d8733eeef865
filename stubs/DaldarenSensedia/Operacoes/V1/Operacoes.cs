// Stand-in for the Sensedia beneficiary API client library (DaldarenSensedia), which can't be had here:
// only the two calls of 007_EVTADOR/src/SensediaIntegracao.vb, built like 005_GtLocAPIClient on the token
// and REST classes of 003_CorreiosUtils.
using System;
using System.Collections.Generic;
using Correios.Operacoes;
using DaldarenSensedia.Modelo.V1;
using DaldarenSensedia.Utils.IDServerConfig;
using Newtonsoft.Json;

namespace DaldarenSensedia.Operacoes.V1
{
    /// <summary>
    /// Entry point for the beneficiary API. Each instance has its own authentication and HTTP client,
    /// while the token cache is shared. Each call blocks on Result, so an HTTP failure surfaces as an
    /// AggregateException around the HttpRequestException of RestUtils.
    /// </summary>
    public class Operacoes
    {
        RestUtils RestUtils { get; }
        string URI { get; }

        public Operacoes(CredenciaisCliente credenciaisCliente, string uri)
        {
            // Trailing slashes are stripped so the path joins with one slash. uri must not be null.
            this.URI = uri.TrimEnd(new char[] { '/' });
            this.RestUtils = new RestUtils(new Correios.Utils.IDServerConfig.AutenticacaoCliente(credenciaisCliente));
        }

        //
        // Summary:
        //     Pesquisa beneficiarios por carteira, nome, telefone ou CPF
        public IEnumerable<Beneficiario> ListarBeneficiarios(OpcoesPesquisaBeneficiario opcoes)
        {
            string query = RestUtils.QueryString(new { opcoes.carteira, opcoes.nome, opcoes.telefone, opcoes.cpf, opcoes.incluir_carteira, opcoes.fetch_size });
            return JsonConvert.DeserializeObject<Beneficiario[]>(RestUtils.GetString(this.URI + "/api/v1/Beneficiarios" + query).Result);
        }

        //
        // Summary:
        //     Dados, enderecos, contatos, planos e modulos do beneficiario com este CPF; a carteira, quando
        //     informada, escolhe entre os planos
        public BeneficiarioDetalhes DetalhesBeneficiario(string cpf, string carteira)
        {
            string url = this.URI + "/api/v1/Beneficiarios/" + Uri.EscapeDataString(cpf) + RestUtils.QueryString(new { carteira });
            return JsonConvert.DeserializeObject<BeneficiarioDetalhes>(RestUtils.GetString(url).Result);
        }
    }
}
