// Stand-in for the Sensedia beneficiary API client library (DaldarenSensedia), which can't be had here:
// the search options and the answers that 007_EVTADOR (SensediaIntegracao.vb, BeneficiariosIntegracao.vb)
// fills and reads. The names are the API's JSON fields.
using System;
using System.Collections.Generic;

namespace DaldarenSensedia.Modelo.V1
{
    /// <summary>
    /// Search for beneficiaries. The fields go into the query string as they stand; null fields are left out.
    /// </summary>
    public class OpcoesPesquisaBeneficiario
    {
        public string carteira { get; set; }
        public string nome { get; set; }
        public string telefone { get; set; }
        public string cpf { get; set; }

        //
        // Summary:
        //     devolve tambem as carteiras de cada beneficiario
        public bool? incluir_carteira { get; set; }

        //
        // Summary:
        //     maximo de beneficiarios na resposta
        public int? fetch_size { get; set; }

        /// <summary>
        /// True when at least one of carteira, nome, telefone or cpf is filled.
        /// </summary>
        public bool TemCriterioPesquisa
        {
            get
            {
                return !string.IsNullOrWhiteSpace(carteira) || !string.IsNullOrWhiteSpace(nome) ||
                       !string.IsNullOrWhiteSpace(telefone) || !string.IsNullOrWhiteSpace(cpf);
            }
        }
    }

    public class Beneficiario
    {
        public string nome { get; set; }
        public string cpf { get; set; }

        //
        // Summary:
        //     numeros das carteiras do beneficiario separados por ", "
        public string carteiras { get; set; }
    }

    public class BeneficiarioDetalhes
    {
        public string nome { get; set; }
        public string cd_cpf { get; set; }
        public string lg_sexo { get; set; }
        public string nm_mae { get; set; }
        public DateTime? dt_nascimento { get; set; }
        public List<Endereco> enderecos { get; set; }
        public List<Contato> contatos { get; set; }
        public List<Plano> planos { get; set; }
        public Modulos modulos { get; set; }

        //
        // Summary:
        //     registro de cooperado; null quando o beneficiario nao e cooperado
        public Cooperado cooperado { get; set; }
    }

    public class Endereco
    {
        public string ds_endereco { get; set; }
        public string ds_complemento { get; set; }
        public string ds_bairro { get; set; }
        public string nm_cidade { get; set; }
        public string cd_cep { get; set; }
        public string cd_uf { get; set; }
    }

    public class Contato
    {
        //
        // Summary:
        //     tipo do contato: celular, residencial, email, ...
        public string tp_contato { get; set; }
        public string ds_contato { get; set; }
    }

    public class Plano
    {
        public string tipo_plano { get; set; }
        public Carteira carteiras { get; set; }
    }

    public class Carteira
    {
        public string numero { get; set; }
    }

    /// <summary>
    /// Services the beneficiary has besides the plan.
    /// </summary>
    public class Modulos
    {
        public bool sos { get; set; }
        public bool area_protegida { get; set; }
        public bool familiar_medico { get; set; }
    }

    public class Cooperado
    {
        public long? nr_registro { get; set; }
    }
}
