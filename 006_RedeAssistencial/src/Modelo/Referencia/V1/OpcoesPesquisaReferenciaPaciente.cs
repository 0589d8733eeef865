using System;

namespace RedeAssistencial.Modelo.Referencia.V1
{
    /// <summary>
    /// Representa as opções de pesquisa de referências para paciente.
    /// </summary>
    public class OpcoesPesquisaReferenciaPaciente
    {
        /// <summary>
        /// Sigla da unidade federativa do paciente.
        /// </summary>
        public string Uf { get; set; }

        /// <summary>
        /// Código ANSI do município do paciente.
        /// </summary>
        public int? Municipio { get; set; }

        /// <summary>
        /// Código ANSI do bairro do paciente.
        /// </summary>
        public int? Bairro { get; set; }

        /// <summary>
        /// Identificador da região administrativa do paciente.
        /// </summary>
        public Guid? IdRegiaoAdministrativa { get; set; }

        /// <summary>
        /// Identificadores de habilitações desejadas.
        /// </summary>
        public Guid[] IdsHabilitacao { get; set; }

        /// <summary>
        /// Identificadores de grupos de habilitações desejados.
        /// </summary>
        public Guid[] IdsHabilitacaoGrupo { get; set; }

        /// <summary>
        /// Identificadores de especialidades desejadas.
        /// </summary>
        public Guid[] IdsEspecialidade { get; set; }

        /// <summary>
        /// Idade do paciente em anos.
        /// </summary>
        public int? IdadeAnos { get; set; }

        /// <summary>
        /// Idade do paciente em meses.
        /// </summary>
        public int? IdadeMeses { get; set; }

        /// <summary>
        /// Identificador da faixa etária.
        /// </summary>
        public Guid? IdFaixaEtaria { get; set; }

        /// <summary>
        /// Identificador da complexidade desejada.
        /// </summary>
        public Guid? IdComplexidade { get; set; }
    }
}
