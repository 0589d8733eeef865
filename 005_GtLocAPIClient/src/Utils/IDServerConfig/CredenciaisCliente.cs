/*
 * Holds the four values needed to request a token: the identity server address, client id, client
 * secret and scope. The constructor sets them once and the properties expose them read-only.
 * AutenticacaoCliente compares them field by field to decide whether a cached token can be reused.
 */
namespace GtLocAPIClient.Utils.IDServerConfig
{
    public class CredenciaisCliente
    {
        private readonly string identityServerURI;
        private readonly string clientId;
        private readonly string clientSecret;
        private readonly string clientScope;

        /// <summary>
        /// Nothing is validated here. A null IdentityServerURI shows up only when a token is
        /// requested and the address is read.
        /// </summary>
        public CredenciaisCliente(string identityServerURI, string clientId, string clientSecret, string clientScope)
        {
            this.identityServerURI = identityServerURI;
            this.clientId = clientId;
            this.clientSecret = clientSecret;
            this.clientScope = clientScope;
        }

        public string IdentityServerURI { 
            get
            {
                return this.identityServerURI;
            } 
        } 

        public string ClientId
        {
            get
            {
                return this.clientId;
            }
        }
        public string ClientSecret
        {
            get
            {
                return this.clientSecret;
            }
        }
        public string ClientScope
        {
            get
            {
                return this.clientScope;
            }
        } 
    }
}
