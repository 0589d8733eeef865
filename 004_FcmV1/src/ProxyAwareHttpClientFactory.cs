/*
 * HTTP client factory for the Google API client libraries that routes requests through a proxy
 * that needs a login. Sender gives the same instance to the OAuth credential and to the
 * FirebaseApp, so both token and message requests use the proxy.
 */
using Google.Apis.Http;
using System.Net;
using System.Net.Http;

namespace FcmV1
{
    public class ProxyAwareHttpClientFactory : HttpClientFactory
    {
        public ProxyAwareHttpClientFactory(string domain, string user, string password, string proxyUri)
        {
            Domain = domain;
            User = user;
            Password = password;
            ProxyUri = proxyUri;
        }

        public string Domain { get; set; }
        public string User { get; set; }
        public string Password { get; set; }
        public string ProxyUri { get; set; }

        /// <summary>
        /// The properties are read each time a handler is made, so changes after construction
        /// affect later handlers. An empty or null Domain uses the two-argument NetworkCredential.
        /// bypassOnLocal false with no bypass list sends even local addresses through the proxy.
        /// </summary>
        protected override HttpMessageHandler CreateHandler(CreateHttpClientArgs args)
        {
            ICredentials credentials;

            if (string.IsNullOrEmpty(Domain))
            {
                credentials = new NetworkCredential(User, Password);
            }
            else
            {
                credentials = new NetworkCredential(User, Password, Domain);
            }

            return new HttpClientHandler()
            {
                Proxy = new WebProxy(ProxyUri, false, null, credentials),
                UseProxy = true
            };
        }
    }
}
