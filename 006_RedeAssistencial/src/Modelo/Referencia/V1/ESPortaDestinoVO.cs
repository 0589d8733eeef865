using System;

namespace RedeAssistencial.Modelo.Referencia.V1
{
    /// <summary>
    /// Representa a porta de entrada de estabelecimento de saúde destino em
    /// uma referência com informações de capacidade.
    /// </summary>
    public class ESPortaDestinoVO
    {
        /// <summary>
        /// Identificador único.
        /// </summary>
        public Guid Id { get; set; }

        /// <summary>
        /// Nome da porta de entrada.
        /// </summary>
        public string Nome { get; set; }

        /// <summary>
        /// Horário UTC do último encaminhamento realizado.
        /// </summary>
        public DateTime? UltimoEncaminhamento { get; set; }

        /// <summary>
        /// Horário do último cálculo de capacidade realizado.
        /// </summary>
        public DateTime? HorarioCapacidade { get; set; }
    }
}
