using System;

namespace RedeAssistencial.Modelo.Restricao.V1
{
    /// <summary>
    /// Representa as opções de pesquisa de restrições.
    /// </summary>
    public class OpcoesPesquisaRestricao
    {
        /// <summary>
        /// Filtra as restrições pela sigla do cliente de origem.
        /// </summary>
        public string ClienteOrigem { get; set; }

        /// <summary>
        /// Filtra as restrições pela lista de CNES passados.
        /// </summary>
        public string[] Cnes { get; set; }

        /// <summary>
        /// Filtra pelo texto de sua justificativa.
        /// </summary>
        public string Justificativa { get; set; }

        /// <summary>
        /// Filtra pelo texto de sua justificativa de remoção manual.
        /// </summary>
        public string JustificativaRemocaoManual { get; set; }

        /// <summary>
        /// Filtra pelo nome do usuário que gerou a restrição.
        /// </summary>
        public string NomeUsuarioCriacao { get; set; }

        /// <summary>
        /// Filtra pelo nome do usuário que removeu manualmente a restrição.
        /// </summary>
        public string NomeUsuarioRemocaoManual { get; set; }

        /// <summary>
        /// Flitra pelo identificador do equipamento que gerou a restrição.
        /// </summary>
        public Guid? IdEsEquipamento { get; set; }

        /// <summary>
        /// Filtra pelo identificador da porta de entrada que gerou a restrição.
        /// </summary>
        public Guid? IdEsPortaEntrada { get; set; }

        /// <summary>
        /// Filtra pelo identificador da habilitação que gerou a restrição.
        /// </summary>
        public Guid? IdHabilitacao { get; set; }

        /// <summary>
        /// Filtra pelo identificador do usuário que gerou a restrição.
        /// </summary>
        public Guid? IdUsuarioCriacao { get; set; }

        /// <summary>
        /// Filtra pelo identificador do usuário que removeu manualmente a
        /// restrição.
        /// </summary>
        public Guid? IdUsuarioRemocaoManual { get; set; }

        /// <summary>
        /// Filtra por restrições que tenham sido criadas após e incluindo
        /// esta data.
        /// </summary>
        public DateTime? CriacaoI { get; set; }

        /// <summary>
        /// Filtra por restrições que tenham sido criadas antes e incluindo
        /// esta data.
        /// </summary>
        public DateTime? CriacaoF { get; set; }

        /// <summary>
        /// Filtra por restrições que tenham previsão de finalização após e
        /// incluindo esta data.
        /// </summary>
        public DateTime? PrevisaoFimI { get; set; }

        /// <summary>
        /// Filtra por restrições que tenham previsão de finalização antes e
        /// incluindo esta data.
        /// </summary>
        public DateTime? PrevisaoFimF { get; set; }

        /// <summary>
        /// Filtra por restrições que tenham sido manualmente removidas após
        /// e incluindo esta data.
        /// </summary>
        public DateTime? RemocaoManualI { get; set; }

        /// <summary>
        /// Filtra por restrições que tenham sido manualmente removidas antes e
        /// incluindo esta data.
        /// </summary>
        public DateTime? RemocaoManualF { get; set; }

        /// <summary>
        /// Filtra pelo nível da restrição.
        /// </summary>
        public int? NivelRestricao { get; set; }

        /// <summary>
        /// Filtra pelo tipo da restrição.
        /// </summary>
        public int? TipoRestricao { get; set; }

        /// <summary>
        /// Filtra por restrições que atendam ou não ao critério de vigência.
        /// </summary>
        public bool? Vigente { get; set; }
    }
}
