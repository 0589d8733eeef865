using System;
using RedeAssistencial.Utils;

namespace RedeAssistencial.Modelo.Pactuacao.V1
{
    /// <summary>
    /// Representa uma pactuação de estabelecimentos de saúde.
    /// </summary>
    public class Pactuacao
    {
        /// <summary>
        /// Backing fields let the setters below drop the time part before storing.
        /// </summary>
        private DateTime? vigenciaInicio;
        private DateTime? vigenciaFim;

        /// <summary>
        /// Identificador único.
        /// </summary>
        public Guid? Id { get; set; }

        /// <summary>
        /// Propriedade não utilizada, utilizada para controle de
        /// concorrência.
        /// </summary>
        public uint xmin
        {
            // The concurrency value is carried with the agreement. This class has no Valida method
            // of its own.
            get;
            set;
        }

        /// <summary>
        /// Identificador do tipo de referência da pactuação.
        /// </summary>
        public Guid? IdPactoDocumentoTipo { get; set; }

        /// <summary>
        /// Identificador do tipo de referência de documento de encerramento
        /// da pactuação.
        /// </summary>
        public Guid? IdPactoDocumentoTipoEncerramento { get; set; }

        /// <summary>
        /// Identificador da região administrativa.
        /// </summary>
        public Guid? IdRegiaoAdministrativa { get; set; }

        /// <summary>
        /// Número do documento que encerrou a pactuação.
        /// </summary>
        public string DocumentoEncerramento { get; set; }

        /// <summary>
        /// Nome da pactuação.
        /// </summary>
        public string Nome { get; set; }

        /// <summary>
        /// Código ANSI do município.
        /// </summary>
        public int? Municipio { get; set; }

        /// <summary>
        /// Sigla da unidade federativa.
        /// </summary>
        public string Uf { get; set; }

        /// <summary>
        /// URL do repositório de documentos da pactuação.
        /// </summary>
        public string Url { get; set; }

        /// <summary>
        /// URL do repositório de documentos do documento de encerramento
        /// da pactuação.
        /// </summary>
        public string UrlEncerramento { get; set; }

        /// <summary>
        /// Periodicidade da pactuação.
        /// </summary>
        public int? Periodicidade { get; set; }

        /// <summary>
        /// Valor mensal da pactuação.
        /// </summary>
        public decimal? ValorMensal { get; set; }

        /// <summary>
        /// Data de início da vigência da pactuação.
        /// </summary>
        public DateTime? VigenciaInicio
        {
            get
            {
                return this.vigenciaInicio;
            }
            set
            {
                // Only the date is kept. A value of some day at 14:30 is stored as that day at
                // 00:00, with its DateTimeKind unchanged. Null is stored as is.
                if (value != null)
                {
                    value = value.Value.Date;
                }

                this.vigenciaInicio = value;
            }
        }

        /// <summary>
        /// Data de fim da vigência da pactuação.
        /// </summary>
        public DateTime? VigenciaFim
        {
            get
            {
                return this.vigenciaFim;
            }
            set
            {
                // The end date is truncated the same way, so start and end are always compared as
                // whole days. A value set to late on the last day still reads back as midnight of
                // that day.
                if (value != null)
                {
                    value = value.Value.Date;
                }

                this.vigenciaFim = value;
            }
        }
    }
}
