using RedeAssistencial.Modelo.V1;
using System;

namespace RedeAssistencial.Modelo.Encaminhamento.V1
{
    public class OpcoesPesquisaEncaminhamento : OpcoesPesquisa
    {
        public string CnesCentral { get; set; }
        public string CnesDestino { get; set; }
        public string CnesOrigem { get; set; }
        public string ClienteOrigem { get; set; }
        public string NomeClienteOrigem { get; set; }
        public string NomePaciente { get; set; }
        public string Procedimento { get; set; }
        public string Sexo { get; set; }
        public DateTime? HorarioEncaminhamentoI { get; set; }
        public DateTime? HorarioEncaminhamentoF { get; set; }
        public Guid? IdEsPortaEntrada { get; set; }
        public bool? IdEsPortaEntradaNull { get; set; }
        public Guid? IdEspecialidade { get; set; }
        public Guid? IdHabilitacao { get; set; }
        public Guid? IdHabilitacaoGrupo { get; set; }
        public int? Chamado { get; set; }
        public int? Gravidade { get; set; }
        public int[] Gravidades { get; set; }
        public int? IdadeAnosI { get; set; }
        public int? IdadeAnosF { get; set; }
        public int? IdadeMesesI { get; set; }
        public int? IdadeMesesF { get; set; }
        public int? Motivo { get; set; }
        public int[] Motivos { get; set; }
        public bool? NecessitaCiencia { get; set; }
        public bool? VagaZero { get; set; }
        /// <summary>
        /// This filter is a bool named CienteEncaminhamento, while the model keeps
        /// CienciaEncaminhamento as a date.
        /// </summary>
        public bool? CienteEncaminhamento { get; set; }
    }
}
