/*
 * Sends authenticated GET requests and returns the response body as text. One HttpClient is
 * created lazily and reused by every call on the instance. Before each request its Accept headers
 * are cleared and the AutenticacaoCliente sets a bearer token.
 */
using System;
using System.Net.Http;
using System.Threading.Tasks;

namespace GtLocAPIClient
{
    public class RestUtils
    {
        HttpClient _HttpClient = null;
        public HttpClient HttpClient
        {
            get
            {
                if (_HttpClient == null) {
                    _HttpClient = new HttpClient();
                }
                return _HttpClient;
            }
        }

        public async Task<string> GetString(string request)
        {
            try {
                HttpClient httpClient = HttpClient;
                httpClient.DefaultRequestHeaders.Accept.Clear();
                // The Authorization header is reassigned on every call, so a renewed token
                // replaces the one the shared client held before.
                IdServerConfig.AdicionaAutorizacao(httpClient);
                HttpResponseMessage response = httpClient.GetAsync(request).Result;
                if (response.IsSuccessStatusCode)
                {
                    return await response.Content.ReadAsStringAsync();
                }
                // A non-success status throws with the reason phrase, and the response body
                // becomes the inner exception's message.
                throw new HttpRequestException(response.ReasonPhrase, new ApplicationException(response.Content.ReadAsStringAsync().Result));
            } catch (Exception) {
                throw;
            }
        }

        Utils.IDServerConfig.AutenticacaoCliente IdServerConfig { get; }

        public RestUtils(Utils.IDServerConfig.AutenticacaoCliente idServerConfig)
        {
            IdServerConfig = idServerConfig;
        }
    }
}
