/*
 * Holds a referral record, copies it from another instance and validates it. CopiaPropriedades
 * overwrites each property of this instance with the value from another one, including Id and
 * xmin. Valida creates one Validador over the given StringProvider and runs required, length and
 * range checks. Each check gets the value and a class-and-property name built by PropertyHelper.
 * Valida then calls ValidaHabilitacao, which throws ValidacaoException when more than one of the
 * three specialty or habilitation identifiers is set.
 */
using RedeAssistencial.Excecoes;
using RedeAssistencial.Utils;
using System;

namespace RedeAssistencial.Modelo.Encaminhamento.V1
{
    public class Encaminhamento
    {
        public Guid? Id { get; set; }
        
        public string CnesCentral { get; set; }
        
        public string CnesDestino { get; set; }
        
        public string CnesOrigem { get; set; }
        
        public string ClienteOrigem { get; set; }
        
        public string NomeClienteOrigem { get; set; }
        
        public string NomePaciente { get; set; }
        
        public string Procedimento { get; set; }
        
        public string Sexo { get; set; }
        
        public DateTime? HorarioEncaminhamento { get; set; }
        
        public Guid? IdEsPortaEntrada { get; set; }
        
        public Guid? IdEspecialidade { get; set; }
        
        public Guid? IdHabilitacao { get; set; }
        
        public Guid? IdHabilitacaoGrupo { get; set; }
        
        public int? Chamado { get; set; }
        
        public int? Gravidade { get; set; }
        
        public int? IdadeAnos { get; set; }
        
        public int? IdadeMeses { get; set; }
        
        public int? Motivo { get; set; }
        
        public bool? NecessitaCiencia { get; set; }
        
        public bool? VagaZero { get; set; }
        
        public DateTime? CienciaEncaminhamento { get; set; }

        public uint xmin { get; set; }

        /// <summary>
        /// Copies all 23 properties one by one, so the target ends up equal to origem field by
        /// field, Id and xmin included; a null origem fails with NullReferenceException on the
        /// first read.
        /// </summary>
        public void CopiaPropriedades(Encaminhamento origem)
        {
            this.Id = origem.Id;
            this.CnesCentral = origem.CnesCentral;
            this.CnesDestino = origem.CnesDestino;
            this.CnesOrigem = origem.CnesOrigem;
            this.ClienteOrigem = origem.ClienteOrigem;
            this.NomeClienteOrigem = origem.NomeClienteOrigem;
            this.NomePaciente = origem.NomePaciente;
            this.Procedimento = origem.Procedimento;
            this.Sexo = origem.Sexo;
            this.HorarioEncaminhamento = origem.HorarioEncaminhamento;
            this.IdEspecialidade = origem.IdEspecialidade;
            this.IdEsPortaEntrada = origem.IdEsPortaEntrada;
            this.IdHabilitacao = origem.IdHabilitacao;
            this.IdHabilitacaoGrupo = origem.IdHabilitacaoGrupo;
            this.Chamado = origem.Chamado;
            this.Gravidade = origem.Gravidade;
            this.IdadeAnos = origem.IdadeAnos;
            this.IdadeMeses = origem.IdadeMeses;
            this.Motivo = origem.Motivo;
            this.NecessitaCiencia = origem.NecessitaCiencia;
            this.VagaZero = origem.VagaZero;
            this.CienciaEncaminhamento = origem.CienciaEncaminhamento;
            this.xmin = origem.xmin;
        }

        /// <exception cref="ValidacaoException"></exception>
        public void Valida(StringProvider stringProvider)
        {
            // A new Validador is created on each call; the name passed with each check comes from
            // the property expression, so renaming a property changes the reported name.
            var v = new Validador(stringProvider);

            // Only Id, the three CNES codes, Procedimento, Chamado, NomePaciente and Sexo are
            // checked for presence; the other properties may be null as far as this method is
            // concerned.
            v.Obrigatorio(this.Id, PropertyHelper.ClassAndPropertyName(() => this.Id));
            v.Obrigatorio(this.CnesCentral, PropertyHelper.ClassAndPropertyName(() => this.CnesCentral));
            v.Obrigatorio(this.CnesOrigem, PropertyHelper.ClassAndPropertyName(() => this.CnesOrigem));
            v.Obrigatorio(this.CnesDestino, PropertyHelper.ClassAndPropertyName(() => this.CnesDestino));
            v.Obrigatorio(this.Procedimento, PropertyHelper.ClassAndPropertyName(() => this.Procedimento));
            v.Obrigatorio(this.Chamado, PropertyHelper.ClassAndPropertyName(() => this.Chamado));
            v.Obrigatorio(this.NomePaciente, PropertyHelper.ClassAndPropertyName(() => this.NomePaciente));
            v.Obrigatorio(this.Sexo, PropertyHelper.ClassAndPropertyName(() => this.Sexo));

            // CNES codes are limited to 1 to 7 characters, the names to 1 to 100 and Procedimento
            // to 1 to 20; ClienteOrigem and NomeClienteOrigem get a length check but no presence
            // check.
            v.Tamanho(this.ClienteOrigem, PropertyHelper.ClassAndPropertyName(() => this.ClienteOrigem), 1, 100);
            v.Tamanho(this.NomeClienteOrigem, PropertyHelper.ClassAndPropertyName(() => this.NomeClienteOrigem), 1, 100);
            v.Tamanho(this.CnesCentral, PropertyHelper.ClassAndPropertyName(() => this.CnesCentral), 1, 7);
            v.Tamanho(this.CnesOrigem, PropertyHelper.ClassAndPropertyName(() => this.CnesOrigem), 1, 7);
            v.Tamanho(this.CnesDestino, PropertyHelper.ClassAndPropertyName(() => this.CnesDestino), 1, 7);
            v.Tamanho(this.NomePaciente, PropertyHelper.ClassAndPropertyName(() => this.NomePaciente), 1, 100);
            v.Tamanho(this.Procedimento, PropertyHelper.ClassAndPropertyName(() => this.Procedimento), 1, 20);
            // Sexo must be exactly one character long.
            v.TamanhoExato(this.Sexo, PropertyHelper.ClassAndPropertyName(() => this.Sexo), 1);

            // IdadeAnos is bounded by 0 and 120 and IdadeMeses by 0 and 11, so the months part
            // never reaches a full year.
            v.Intervalo(this.IdadeAnos, PropertyHelper.ClassAndPropertyName(() => this.IdadeAnos), 0, 120);
            v.Intervalo(this.IdadeMeses, PropertyHelper.ClassAndPropertyName(() => this.IdadeMeses), 0, 11);

            // The mutual-exclusion check runs after all per-field checks.
            ValidaHabilitacao(stringProvider);
        }

        private void ValidaHabilitacao(StringProvider stringProvider)
        {
            // Each HasValue becomes 0 or 1 and the three are summed; with IdEspecialidade and
            // IdHabilitacao set the sum is 1 + 1 + 0 = 2, which exceeds 1 and throws, while zero
            // or one identifier passes.
            if (Convert.ToInt32(IdEspecialidade.HasValue) + Convert.ToInt32(IdHabilitacao.HasValue) + Convert.ToInt32(IdHabilitacaoGrupo.HasValue) > 1)
            {
                // The message text is looked up by key in the StringProvider.
                throw new ValidacaoException(stringProvider["EncaminhamentoHabilitacaoIncorreta"]);
            }
        }
    }
}
