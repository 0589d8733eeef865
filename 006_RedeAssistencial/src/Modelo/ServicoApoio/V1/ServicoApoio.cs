/*
 * Holds one support-service record, with its type id, address, resources and notes, and checks it
 * in Valida. Valida builds a Validador from the given StringProvider. It passes each value to a
 * check together with a class-and-property name from PropertyHelper, so each check can name the
 * field it concerns.
 */
using RedeAssistencial.Utils;
using System;

namespace RedeAssistencial.Modelo.ServicoApoio.V1
{
    public class ServicoApoio
    {
        public Guid? Id { get; set; }

        public Guid? IdServicoApoioTipo { get; set; }

        public Int32? Bairro { get; set; }

        public String Complemento { get; set; }

        public String Cep { get; set; }

        public String Logradouro { get; set; }

        public Boolean? MultiplasVitimas { get; set; }

        public Int32? Municipio { get; set; }

        public String Nome { get; set; }

        public String Numero { get; set; }

        public String Observacoes { get; set; }

        public String RecursosHumanos { get; set; }

        public String Veiculo { get; set; }

        public String OutrosRecursos { get; set; }

        public String UF { get; set; }

        public UInt32 xmin { get; set; }

        /// <summary>
        /// Required checks come first, then the CEP format, then length bounds. Nome and UF appear
        /// twice: once as required and once for length.
        /// </summary>
        public void Valida(StringProvider stringLocalizer)
        {
            var validador = new Validador(stringLocalizer);
            // Obrigatorio takes an object, so an empty nullable reaches it as a null reference.
            validador.Obrigatorio(Id, PropertyHelper.ClassAndPropertyName(() => Id));
            validador.Obrigatorio(IdServicoApoioTipo, PropertyHelper.ClassAndPropertyName(() => IdServicoApoioTipo));
            validador.Obrigatorio(Nome, PropertyHelper.ClassAndPropertyName(() => Nome));
            validador.Obrigatorio(UF, PropertyHelper.ClassAndPropertyName(() => UF));
            validador.Obrigatorio(Municipio, PropertyHelper.ClassAndPropertyName(() => Municipio));
            validador.CEP(Cep, PropertyHelper.ClassAndPropertyName(() => Cep));
            // A null minimum passes no lower bound to the check, only the 60-character maximum.
            validador.Tamanho(Complemento, PropertyHelper.ClassAndPropertyName(() => Complemento), null, 60);
            validador.Tamanho(Logradouro, PropertyHelper.ClassAndPropertyName(() => Logradouro), null, 100);
            // Unlike the other text fields, Nome gets a lower bound of 1 as well as its
            // 100-character maximum.
            validador.Tamanho(Nome, PropertyHelper.ClassAndPropertyName(() => Nome), 1, 100);
            validador.Tamanho(Numero, PropertyHelper.ClassAndPropertyName(() => Numero), null, 60);
            validador.Tamanho(Observacoes, PropertyHelper.ClassAndPropertyName(() => Observacoes), null, 500);
            validador.Tamanho(RecursosHumanos, PropertyHelper.ClassAndPropertyName(() => RecursosHumanos), null, 500);
            validador.Tamanho(Veiculo, PropertyHelper.ClassAndPropertyName(() => Veiculo), null, 100);
            validador.Tamanho(OutrosRecursos, PropertyHelper.ClassAndPropertyName(() => OutrosRecursos), null, 500);
            // UF must be exactly 2 characters long, so a value such as "SPX" or "S" fails this
            // check.
            validador.TamanhoExato(UF, PropertyHelper.ClassAndPropertyName(() => UF), 2);
        }
    }
}
