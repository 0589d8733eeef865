/*
 * Holds a record with a nullable Id, Ativo flag, Nome and Prioridade, plus a non-nullable xmin.
 */
using System;

namespace RedeAssistencial.Modelo.Complexidade.V1
{
    public class Complexidade
    {
        public Guid? Id { get; set; }

        public bool? Ativo { get; set; }

        public string Nome { get; set; }

        public int? Prioridade { get; set; }

        public uint xmin { get; set; }
    }
}
