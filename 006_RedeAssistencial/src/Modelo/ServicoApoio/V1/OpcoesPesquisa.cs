/*
 * Search filters for the contact agenda and for support-service types. Each class adds its own
 * nullable criteria to the page number and page size it inherits.
 */
using RedeAssistencial.Utils;
using System;

namespace RedeAssistencial.Modelo.ServicoApoio.V1
{
    public class OpcoesPesquisaAgendaContato : Modelo.V1.OpcoesPesquisa
    {
        public Guid? IdServicoApoioTipo { get; set; }

        public Int32? MunicipioAtendido { get; set; }
    
        public String Nome { get; set; }

        public String UFAtendida { get; set; }
    }

    public class OpcoesPesquisaServicoApoioTipo : Modelo.V1.OpcoesPesquisa
    {
        public Boolean? Ativo { get; set; }

        public String Nome { get; set; }
    }
}
