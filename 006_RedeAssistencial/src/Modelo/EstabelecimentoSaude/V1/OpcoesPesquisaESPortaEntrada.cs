/*
 * Search filters extending OpcoesPesquisa for ESPortaEntrada records, by Cnes, Nome and Ativo
 * flag.
 */
using RedeAssistencial.Modelo.V1;

namespace RedeAssistencial.Modelo.EstabelecimentoSaude.V1
{
    public class OpcoesPesquisaESPortaEntrada: OpcoesPesquisa
    {
        public string Cnes { get; set; }

        public string Nome { get; set; }

        public bool? Ativo { get; set; }
    }
}
