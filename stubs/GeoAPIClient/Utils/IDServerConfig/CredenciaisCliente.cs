// Stand-in for the GeoAPI client library (GeoAPIClient), which can't be had here: only what
// 007_EVTADOR/src/GeocoderGeoAPI.vb calls. The token comes from the identity server through
// 003_CorreiosUtils's AutenticacaoCliente.
namespace GeoAPIClient.Utils.IDServerConfig
{
    /// <summary>
    /// The four values that identify this client to the identity server, under the name the callers use.
    /// </summary>
    public class CredenciaisCliente : Correios.Utils.IDServerConfig.CredenciaisCliente
    {
        public CredenciaisCliente(string identityServerURI, string clientId, string clientSecret, string clientScope)
            : base(identityServerURI, clientId, clientSecret, clientScope)
        {
        }
    }
}
