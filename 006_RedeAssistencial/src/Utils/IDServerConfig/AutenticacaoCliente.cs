namespace RedeAssistencial.Utils.IDServerConfig
{
    /// <summary>
    /// Bearer token from the identity server, as for the postal client (same token cache).
    /// </summary>
    public class AutenticacaoCliente : Correios.Utils.IDServerConfig.AutenticacaoCliente
    {
        public AutenticacaoCliente(CredenciaisCliente credenciaisCliente) : base(credenciaisCliente) { }
    }
}
