/*
 * Holds a name record tied to a Cnes code, with a normalized form derived from Nome and a numeric
 * Origem code. CopiaPropriedades copies the stored fields from another instance. Valida checks
 * presence and lengths, and checks that Origem is one of the OrigensNome values.
 */
using RedeAssistencial.Excecoes;
using RedeAssistencial.Utils;
using System;

namespace RedeAssistencial.Modelo.EstabelecimentoSaude.V1
{
    public class ESNome
    {
        public Guid? Id { get; set; }

        public string Cnes { get; set; }

        public string Nome { get; set; }

        /// <summary>
        /// Recomputed from Nome through Transformador.Normaliza on every read; the empty private
        /// setter discards any assignment, so the value always follows Nome.
        /// </summary>
        public string NomeNormalizado
        {
            get { return Transformador.Normaliza(Nome); }
            private set { }
        }

        public int? Origem { get; set; }

        public DateTime? Horario { get; set; }

        public uint xmin { get; set; }

        public enum OrigensNome
        {
            CnesNomeFantasia = 1,
            CnesRazaoSocial = 2,
            RedeApelido = 3,
            RedeSigla = 4
        }

        /// <summary>
        /// NomeNormalizado is not copied, since it is derived from Nome when read.
        /// </summary>
        public void CopiaPropriedades(ESNome origem)
        {
            this.Id = origem.Id;
            this.Cnes = origem.Cnes;
            this.Nome = origem.Nome;
            this.Origem = origem.Origem;
            this.Horario = origem.Horario;
            this.xmin = origem.xmin;
        }

        /// <exception cref="ValidacaoException"></exception>
        public void Valida(StringProvider stringLocalizer)
        {
            var v = new Validador(stringLocalizer);

            v.Obrigatorio(this.Id, PropertyHelper.ClassAndPropertyName(() => this.Id));
            v.Obrigatorio(this.Cnes, PropertyHelper.ClassAndPropertyName(() => this.Cnes));
            v.Obrigatorio(this.Nome, PropertyHelper.ClassAndPropertyName(() => this.Nome));
            v.Obrigatorio(this.Origem, PropertyHelper.ClassAndPropertyName(() => this.Origem));
            v.Obrigatorio(this.Horario, PropertyHelper.ClassAndPropertyName(() => this.Horario));

            v.Tamanho(this.Cnes, PropertyHelper.ClassAndPropertyName(() => this.Cnes), 1, 7);
            v.Tamanho(this.Nome, PropertyHelper.ClassAndPropertyName(() => this.Nome), 1, 200);
            v.Tamanho(this.NomeNormalizado, PropertyHelper.ClassAndPropertyName(() => this.NomeNormalizado), 1, 200);

            // The allowed set is built from OrigensNome's values converted to int, giving 1, 2, 3
            // and 4; a new enum member widens the domain without changing this line.
            v.Dominio(this.Origem, PropertyHelper.ClassAndPropertyName(() => this.Origem), Array.ConvertAll((int[])Enum.GetValues(typeof(OrigensNome)), Convert.ToInt32));
        }
    }
}
