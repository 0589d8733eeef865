/*
 * Paging options shared by search filters. Valida hands both values to a Validador range check
 * with a minimum of 1 and no maximum, so a page of 0 or a size of 0 falls outside the range.
 */
using RedeAssistencial.Utils;
using System;

namespace RedeAssistencial.Modelo.V1
{
    public class OpcoesPesquisa
    {
        public Int32? RegistrosPorPagina { get; set; }

        public Int32? Pagina { get; set; }

        public virtual void Valida(StringProvider stringLocalizer)
        {
            var validador = new Validador(stringLocalizer);
            validador.Intervalo(RegistrosPorPagina, PropertyHelper.ClassAndPropertyName(() => RegistrosPorPagina), 1, null);
            validador.Intervalo(Pagina, PropertyHelper.ClassAndPropertyName(() => Pagina), 1, null);
        }
    }
}
