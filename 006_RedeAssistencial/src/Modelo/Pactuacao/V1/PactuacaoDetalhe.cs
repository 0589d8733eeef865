using System;
using RedeAssistencial.Utils;

namespace RedeAssistencial.Modelo.Pactuacao.V1
{
    /// <summary>
    /// Representa um detalhe de pactuação de estabelecimentos de saúde.
    /// </summary>
    public class PactuacaoDetalhe
    {
        /// <summary>
        /// Identificador único.
        /// </summary>
        public Guid? Id { get; set; }

        /// <summary>
        /// Identificador da pactuação.
        /// </summary>
        public Guid? IdPactuacao { get; set; }

        /// <summary>
        /// Propriedade não utilizada, utilizada para controle de
        /// concorrência.
        /// </summary>
        public uint xmin
        {
            // The concurrency value is carried with the detail. This class has no Valida method,
            // so no field here is checked for presence or range.
            get;
            set;
        }

        /// <summary>
        /// Identificador da especialidade.
        /// </summary>
        public Guid? IdEspecialidade { get; set; }

        /// <summary>
        /// Identificador da habilitação.
        /// </summary>
        public Guid? IdHabilitacao { get; set; }

        /// <summary>
        /// Identificador do grupo de habilitação.
        /// </summary>
        public Guid? IdHabilitacaoGrupo { get; set; }

        /// <summary>
        /// Identificador da região administrativa.
        /// </summary>
        public Guid? IdRegiaoAdministrativa { get; set; }

        /// <summary>
        /// Código ANSI do bairro.
        /// </summary>
        public int? Bairro { get; set; }

        /// <summary>
        /// CNES do estabelecimento de saúde.
        /// </summary>
        public string Cnes { get; set; }

        /// <summary>
        /// Distância do município.
        /// </summary>
        public int? Distancia { get; set; }

        /// <summary>
        /// Código ANSI do município.
        /// </summary>
        public int? Municipio { get; set; }

        /// <summary>
        /// Sigla da unidade federativa.
        /// </summary>
        public string Uf { get; set; }

        /// <summary>
        /// Indica se o detalhe de pactuação está ativo, ou seja, sendo refletido
        /// na estrutura organizacional da rede assistencial.
        /// </summary>
        public bool? Ativo { get; set; }

        /// <summary>
        /// Backing field lets the DataRevisao setter drop the time part before storing.
        /// </summary>
        private DateTime? dataRevisao;

        /// <summary>
        /// Data de revisão do detalhe.
        /// </summary>
        public DateTime? DataRevisao
        {
            get
            {
                return this.dataRevisao;
            }
            set
            {
                if (value != null)
                {
                    // Only the date is kept. A revision set at 09:45 reads back as 00:00 of the
                    // same day, with its DateTimeKind unchanged. Null is stored as is.
                    value = value.Value.Date;
                }

                this.dataRevisao = value;
            }
        }
    }
}
