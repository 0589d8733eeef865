/*
 * Pairs a required Guid identifier with a text value.
 */
using System;

namespace RedeAssistencial.Modelo.V1
{
    public class IdTextoVO
    {
        public Guid Id { get; set; }
        public String Texto { get; set; }
    }
}
