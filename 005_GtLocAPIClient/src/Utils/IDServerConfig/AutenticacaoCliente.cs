/*
 * Gets OAuth client-credentials access tokens from an identity server and sets them as bearer
 * Authorization headers. AdicionaAutorizacao calls GetToken, which returns the cached token when
 * it was issued for identical credentials and is not near expiry. Otherwise GetToken posts to the
 * server's connect/token endpoint, deserializes the JSON and replaces the cache. The cache is
 * static, so all instances share one slot that holds only the most recently fetched token.
 */
using Newtonsoft.Json;
using RestSharp;
using System;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Web;

namespace GtLocAPIClient.Utils.IDServerConfig
{
    public class AutenticacaoCliente
    {
        HttpClient _HttpClient = null;
        public HttpClient HttpClient { 
            get
            {
                if (_HttpClient == null) {
                    _HttpClient = new HttpClient();
                }
                return _HttpClient;
            } 
        }

        public AutenticacaoCliente(CredenciaisCliente credenciaisCliente)
        {
            this.CredenciaisCliente = credenciaisCliente;
        }

        public void AdicionaAutorizacao(HttpClient httpClient)
        {
            httpClient.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", GetToken());
        }

        /// <summary>
        /// Mirrors the JSON fields of the token endpoint's response; TokenValido treats expires_in
        /// as the lifetime in seconds.
        /// </summary>
        private class TokenResponse
        {
            public string access_token { get; set; }
            public int expires_in { get; set; }
            public string token_type { get; set; }
            public string scope { get; set; }
        }

        private class CacheCredentials
        {
            public CacheCredentials(CredenciaisCliente credenciais, DateTime horario, TokenResponse token)
            {
                Credenciais = credenciais;
                Horario = horario;
                Token = token;
            }
            private CredenciaisCliente Credenciais { get; }
            private DateTime Horario { get; }
            public TokenResponse Token { get; }

            /// <summary>
            /// A token is reused only when it was issued for the same four credential values and
            /// has not yet reached its last minute of life.
            /// </summary>
            public bool PodeReaproveitar(CredenciaisCliente credenciais)
            {
                return CredenciaisIdenticas(credenciais) && TokenValido();
            }

            private bool CredenciaisIdenticas(CredenciaisCliente credenciais)
            {
                // The four fields are compared by string value. Null-conditional access makes two
                // null credential objects count as identical.
                if (Credenciais?.ClientId == credenciais?.ClientId) {
                    if (Credenciais?.ClientScope == credenciais?.ClientScope) {
                        if (Credenciais?.ClientSecret == credenciais?.ClientSecret) {
                            if (Credenciais?.IdentityServerURI == credenciais?.IdentityServerURI) {
                                return true;
                            }
                        }
                    }
                }

                return false;
            }
            private bool TokenValido()
            {
                try
                {
                    DateTime now = DateTime.Now;
                    TimeSpan diff = now.Subtract(Horario);

                    // For example, with expires_in 3600 the token is reused while less than 3540
                    // seconds have passed since it was fetched. Any exception, such as a null
                    // Token, makes it count as expired.
                    return (int)diff.TotalSeconds < this.Token.expires_in - 60;
                } catch (Exception) {
                    return false;
                }
            }
        }
        /// <summary>
        /// Shared by every AutenticacaoCliente, so fetching with different credentials overwrites
        /// the token held for the previous ones.
        /// </summary>
        private static CacheCredentials ultimoToken = null;

        private string GetToken()
        {
            if (ultimoToken != null && ultimoToken.PodeReaproveitar(this.CredenciaisCliente)) {
                return ultimoToken.Token.access_token;
            }

            string url = CredenciaisCliente.IdentityServerURI;
            if (!url.EndsWith("/"))
            {
                url += "/";
            }
            url += "connect/token";

            RestClient client = new RestClient();
            RestRequest request = new RestRequest(url, Method.Post);
            request.AddHeader("cache-control", "no-cache");
            request.AddHeader("content-type", "application/x-www-form-urlencoded");
            // Each value is URL-encoded so that reserved characters in the id, secret or scope
            // don't break the key=value pairs of the form body.
            request.AddParameter("application/x-www-form-urlencoded",
                $"grant_type=client_credentials" +
                $"&client_id={HttpUtility.UrlEncode(this.CredenciaisCliente.ClientId)}" +
                $"&client_secret={HttpUtility.UrlEncode(this.CredenciaisCliente.ClientSecret)}" +
                $"&scope={HttpUtility.UrlEncode(this.CredenciaisCliente.ClientScope)}", ParameterType.RequestBody);

            RestResponse response = client.Execute(request);

            // A failed request throws with RestSharp's error message and leaves the cache
            // unchanged.
            if (!response.IsSuccessful)
            {
                throw new HttpRequestException(response.ErrorMessage);
            }

            TokenResponse respostaToken = JsonConvert.DeserializeObject<TokenResponse>(response.Content);
            // The time is taken after the response arrives. TokenValido measures elapsed time from
            // this point.
            ultimoToken = new CacheCredentials(this.CredenciaisCliente, DateTime.Now, respostaToken);
            
            return respostaToken.access_token;
        }

        CredenciaisCliente CredenciaisCliente { get; }
    }
}
