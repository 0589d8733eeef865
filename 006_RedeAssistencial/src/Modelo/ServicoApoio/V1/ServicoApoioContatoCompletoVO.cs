namespace RedeAssistencial.Modelo.ServicoApoio.V1
{
    /// <summary>
    /// Representa um contato de Serviço de Apoio, inlcuindo
    /// objetos relacionados.
    /// </summary>
    public class ServicoApoioContatoCompletoVO
    {
        /// <summary>
        /// Contato.
        /// </summary>
        public ServicoApoioContato Contato { get; set; }

        /// <summary>
        /// Horários relacionados ao contato.
        /// </summary>
        public ServicoApoioContatoHorario[] Horarios { get; set; }
    }
}
