/*
 * Flat row returned by the contact-agenda search. It carries a support service's ids, type, and
 * Bairro and Municipio codes alongside one contact's name and phone.
 */
using System;

namespace RedeAssistencial.Modelo.ServicoApoio.V1
{
    public class ServicoApoioAgendaContatoVO
    {
        public Guid? IdServicoApoio { get; set; }
        public Guid? IdServicoApoioContato { get; set; }
        public Guid? IdServicoApoioTipo { get; set; }
        public Int32? Bairro { get; set; }
        public String Contato { get; set; }
        public Int32? Municipio { get; set; }
        public String Nome { get; set; }
        public String Telefone { get; set; }
        public String Tipo { get; set; }
    }
}
