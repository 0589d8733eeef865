// Stand-in for the Sensedia beneficiary API client library (DaldarenSensedia), which can't be had here:
// only what 007_EVTADOR calls (DaldarenSensedia/SensediaManager.vb). The token comes from the identity
// server through 003_CorreiosUtils's AutenticacaoCliente.
namespace DaldarenSensedia.Utils.IDServerConfig
{
    /// <summary>
    /// Identifies this client to the identity server. There is no scope: the token is asked for without one.
    /// </summary>
    public class CredenciaisCliente : Correios.Utils.IDServerConfig.CredenciaisCliente
    {
        public CredenciaisCliente(string identityServerURI, string clientId, string clientSecret)
            : base(identityServerURI, clientId, clientSecret, null)
        {
        }
    }
}
