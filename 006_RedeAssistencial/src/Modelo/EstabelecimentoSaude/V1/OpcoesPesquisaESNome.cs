/*
 * Search filters for name records extending OpcoesPesquisa: Cnes, a HorarioI to HorarioF time
 * range, normalized name and Origem code.
 */
using RedeAssistencial.Modelo.V1;
using System;

namespace RedeAssistencial.Modelo.EstabelecimentoSaude.V1
{
    public class OpcoesPesquisaESNome: OpcoesPesquisa
    {
        public string Cnes { get; set; }
        
        public DateTime? HorarioI { get; set; }
        
        public DateTime? HorarioF { get; set; }
        
        public string NomeNormalizado { get; set; }
        
        public int? Origem { get; set; }
    }
}
