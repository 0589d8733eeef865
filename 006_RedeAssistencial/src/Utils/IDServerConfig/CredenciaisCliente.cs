namespace RedeAssistencial.Utils.IDServerConfig
{
    /// <summary>
    /// Credentials of the health-network API; a type of its own, with the postal client's members.
    /// </summary>
    public class CredenciaisCliente : Correios.Utils.IDServerConfig.CredenciaisCliente
    {
        public CredenciaisCliente(string identityServerURI, string clientId, string clientSecret, string clientScope)
            : base(identityServerURI, clientId, clientSecret, clientScope) { }
    }
}
