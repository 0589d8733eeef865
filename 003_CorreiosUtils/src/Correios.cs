/*
 * Wraps a REST address-lookup service with typed search options, bearer-token authentication and
 * JSON result models. Operacoes builds one AutenticacaoCliente and hands it to a RestUtils, so
 * every GET first asks that client for a token and sets it on the shared HttpClient. A search
 * option object is turned into a query string by reflecting over its non-null properties, the
 * response text is deserialized into a model array, and each call blocks on the task result.
 * Tokens come from an OAuth2 client-credentials request and sit in one static cache shared by
 * every AutenticacaoCliente, reused until close to expiry. The option classes also offer Valida,
 * which returns a message looked up through StringProvider; the search methods do not call it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace Correios.Utils
{
    /// <summary>
    /// Looks up display text by key from a JSON object file read once in the constructor.
    /// </summary>
    public class StringProvider
    {
        /// <summary>
        /// The initializer is replaced by the constructor's assignment, so it only holds until
        /// CarregaValores returns.
        /// </summary>
        private readonly Dictionary<string, string> valores = new Dictionary<string, string>();

        public StringProvider(string arquivo)
        {
            // Any read or parse failure is swallowed and yields an empty dictionary, so a missing
            // or malformed file makes every lookup fall back to the bracketed key.
            valores = this.CarregaValores(arquivo);
        }

        /// <summary>
        /// An unknown key is echoed back in brackets instead of throwing: asking for
        /// "ValorInvalido" with no such entry gives "[ValorInvalido]". A null key still throws,
        /// from ContainsKey.
        /// </summary>
        public string this[string name]
        {
            get
            {
                if (valores.ContainsKey(name))
                {
                    return valores[name];
                }
                return "[" + name + "]";
            }
        }

        /// <summary>
        /// Expects a flat JSON object whose values read as strings; the whole file is read and
        /// parsed in one step, and any exception from either step is caught below.
        /// </summary>
        private Dictionary<string, string> CarregaValores(string pathArquivo)
        {
            try
            {
                return Newtonsoft.Json.JsonConvert
                    .DeserializeObject<Dictionary<string, string>>
                    (System.IO.File.ReadAllText(pathArquivo));
            }
            catch (Exception)
            {
                return new Dictionary<string, string>();
            }
        }
    }
}

namespace Correios.Utils
{
    public class Validador
    {
        /// <summary>
        /// Accepts only strings of exactly eight digit characters: "01310100" passes, while
        /// "01310-100" and "1310100" fail. A null argument throws, so callers test
        /// IsNullOrWhiteSpace first.
        /// </summary>
        public static bool ValidaCEP(string cep)
        {
            // All on an empty string returns true, so the length test is what rejects "".
            return cep.All(Char.IsDigit) && cep.Length == 8;
        }
    }
}

namespace Correios.Utils.IDServerConfig
{
    using System.Net.Http;
    using System.Net.Http.Headers;
    using Newtonsoft.Json;
    using RestSharp;
    using System;
    using System.Web;

    /// <summary>
    /// Fetches access tokens with the client-credentials grant and writes them as Bearer
    /// authorization headers on HTTP clients handed to it.
    /// </summary>
    public class AutenticacaoCliente
    {
        /// <summary>
        /// Static, so a single token is shared by every instance in the process; an instance with
        /// different credentials replaces it, and the next instance with the old credentials
        /// fetches again.
        /// </summary>
        private static CacheCredentials ultimoToken;
        private HttpClient _HttpClient;

        private CredenciaisCliente CredenciaisCliente { get; }

        public HttpClient HttpClient
        {
            get
            {
                if (_HttpClient == null)
                {
                    _HttpClient = new HttpClient();
                }
                return _HttpClient;
            }
        }


        public AutenticacaoCliente(CredenciaisCliente credenciaisCliente)
        {
            CredenciaisCliente = credenciaisCliente;
        }

        /// <summary>
        /// Sets the header on DefaultRequestHeaders, so it applies to every later request through
        /// that client until the next call replaces it. May make a blocking network call to get a
        /// new token.
        /// </summary>
        public void AdicionaAutorizacao(HttpClient httpClient)
        {
            httpClient.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", this.GetToken());
        }

        /// <summary>
        /// Returns the cached token when its credentials match and it has more than a minute left;
        /// otherwise posts to the token endpoint, caches the new response and returns its access
        /// token.
        /// </summary>
        private string GetToken()
        {

            if (ultimoToken != null && ultimoToken.PodeReaproveitar(this.CredenciaisCliente))
            {
                return ultimoToken.Token.access_token;
            }

            // Normalizes the base so "…/auth" and "…/auth/" both become "…/auth/connect/token".
            var tokenEndpoint = this.CredenciaisCliente.IdentityServerURI;
            if (!tokenEndpoint.EndsWith("/"))
            {
                tokenEndpoint += "/";
            }

            tokenEndpoint += "connect/token";
            var client = new RestClient(tokenEndpoint);

            var request = new RestRequest(tokenEndpoint, Method.Post);
            request.AddHeader("cache-control", "no-cache");
            request.AddHeader("content-type", "application/x-www-form-urlencoded");

            // Each value is URL-encoded before going into the form body, so a secret containing
            // "&" or "=" cannot split into extra form fields.
            request.AddParameter("application/x-www-form-urlencoded",
                $"grant_type=client_credentials&client_id={HttpUtility.UrlEncode(this.CredenciaisCliente.ClientId)}&client_secret={HttpUtility.UrlEncode(this.CredenciaisCliente.ClientSecret)}&scope={HttpUtility.UrlEncode(this.CredenciaisCliente.ClientScope)}",
                ParameterType.RequestBody);
            var response = client.Execute(request);
            // Any unsuccessful response throws before the cache is touched, so a failed request
            // leaves the previous cache entry in place.
            if (!response.IsSuccessful)
            {
                throw new HttpRequestException(response.ErrorMessage);
            }

            var objResponse = JsonConvert.DeserializeObject<TokenResponse>(response.Content);
            // The timestamp is taken after the response arrives, so the token's age is counted
            // from receipt rather than from when it was requested.
            ultimoToken = new CacheCredentials(this.CredenciaisCliente, DateTime.Now, objResponse);
            return objResponse.access_token;
        }

        private class TokenResponse
        {
            public string access_token { get; set; }

            public int expires_in { get; set; }

            public string token_type { get; set; }

            public string scope { get; set; }
        }

        /// <summary>
        /// One cache entry: the credentials used, when the token was received, and the parsed token
        /// response.
        /// </summary>
        private class CacheCredentials
        {
            private CredenciaisCliente Credenciais { get; }

            private DateTime Horario { get; }
            public TokenResponse Token { get; }

            public CacheCredentials(CredenciaisCliente credenciais, DateTime horario, TokenResponse token)
            {
                this.Credenciais = credenciais;
                this.Horario = horario;
                this.Token = token;
            }

            public bool PodeReaproveitar(CredenciaisCliente credenciais)
            {
                // Both conditions must hold; matching credentials with an expiring token still
                // trigger a new request.
                return this.CredenciaisIdenticas(credenciais) && this.TokenValido();
            }

            /// <summary>
            /// Compares the four fields by value, since CredenciaisCliente does not override
            /// equality; a fresh object with the same values still reuses the cached token.
            /// </summary>
            private bool CredenciaisIdenticas(CredenciaisCliente credenciais)
            {
                return this.Credenciais?.ClientId == credenciais?.ClientId &&
                       this.Credenciais?.ClientScope == credenciais?.ClientScope &&
                       this.Credenciais?.ClientSecret == credenciais?.ClientSecret &&
                       this.Credenciais?.IdentityServerURI == credenciais?.IdentityServerURI;
            }

            private bool TokenValido()
            {
                try
                {
                    var agora = DateTime.Now;
                    var tempoPassado = agora.Subtract(this.Horario);
                    // Keeps a 60-second margin: with expires_in 3600 the token is reused while
                    // fewer than 3540 whole seconds have passed. An expires_in of 0 or absent
                    // gives -60, so the token is never reused; a null Token throws and is caught
                    // as invalid.
                    return (int)tempoPassado.TotalSeconds < (this.Token.expires_in - 60);
                }
                catch (Exception)
                {
                    return false;
                }
            }
        }
    }
}

namespace Correios.Utils.IDServerConfig
{
    /// <summary>
    /// Immutable holder for the token endpoint base, client id, secret and scope; values are fixed
    /// at construction.
    /// </summary>
    public class CredenciaisCliente
    {
        public CredenciaisCliente(string identityServerURI, string clientId, string clientSecret, string clientScope)
        {
            this.identityServerURI = identityServerURI;
            this.clientId = clientId;
            this.clientSecret = clientSecret;
            this.clientScope = clientScope;
        }

        private readonly string identityServerURI;

        private readonly string clientId;

        private readonly string clientSecret;

        private readonly string clientScope;

        public string IdentityServerURI => this.identityServerURI;

        public string ClientId => this.clientId;

        public string ClientSecret => this.clientSecret;

        public string ClientScope => this.clientScope;
    }
}

namespace Correios.Operacoes
{
    using Newtonsoft.Json;
    using System;
    using System.Net;
    using System.Net.Http;
    using System.Net.Http.Headers;
    using System.Text;
    using System.Threading.Tasks;
    using System.Web;
    using Utils.IDServerConfig;

    /// <summary>
    /// Sends JSON requests through one lazily created HttpClient, adding a fresh authorization
    /// header before each call and turning non-success responses into exceptions.
    /// </summary>
    public class RestUtils
    {

        /// <summary>
        /// One client per RestUtils instance, so headers set by one call stay on it for the next.
        /// </summary>
        private HttpClient _HttpClient;

        private AutenticacaoCliente IdServerConfig { get; }

        public RestUtils(AutenticacaoCliente idServerConfig)
        {
            IdServerConfig = idServerConfig;
        }

        public HttpClient HttpClient
        {
            get
            {
                if (_HttpClient == null)
                {
                    _HttpClient = new HttpClient();
                }
                return _HttpClient;
            }
        }

        /// <summary>
        /// Uses SendAsync with a hand-built message because HttpClient.DeleteAsync takes no request
        /// body.
        /// </summary>
        public async Task<string> Delete(String request, String content)
        {
            try
            {
                var httpClient = this.HttpClient;
                // Clears Accept headers left from earlier calls on the shared client before the
                // authorization header is replaced.
                httpClient.DefaultRequestHeaders.Accept.Clear();
                IdServerConfig.AdicionaAutorizacao(httpClient);

                // The send is waited on synchronously with .Result; only reading the body is
                // awaited.
                var response = httpClient.SendAsync(new HttpRequestMessage(HttpMethod.Delete, request)
                {
                    Content = new StringContent(content, Encoding.UTF8, "application/json")
                }).Result;

                if (response.IsSuccessStatusCode)
                {
                    //Mensagem de sucesso com os parâmetros enviados.
                    return await response.Content.ReadAsStringAsync();
                }

                // The reason phrase becomes the message and the response body travels as the inner
                // ApplicationException's message, so callers read the server's error text from
                // InnerException.
                throw new HttpRequestException(response.ReasonPhrase, new ApplicationException(response.Content.ReadAsStringAsync().Result));
            }
            catch (Exception)
            {
                // A bare throw rethrows with the original stack trace, so the catch block leaves
                // the exception unchanged.
                throw;
            }
        }

        /// <summary>
        /// Sends the content as UTF-8 bytes with a Content-Type of application/json and no charset
        /// parameter.
        /// </summary>
        public async Task<string> Post(String request, String content)
        {
            try
            {
                var httpClient = this.HttpClient;
                httpClient.DefaultRequestHeaders.Accept.Clear();
                IdServerConfig.AdicionaAutorizacao(httpClient);

                var objContent = new ByteArrayContent(Encoding.UTF8.GetBytes(content));
                objContent.Headers.ContentType = new MediaTypeHeaderValue("application/json");
                var response = httpClient.PostAsync(request, objContent).Result;

                if (response.IsSuccessStatusCode)
                {
                    //Mensagem de sucesso com os parâmetros enviados.
                    return await response.Content.ReadAsStringAsync();
                }

                throw new HttpRequestException(response.ReasonPhrase, new ApplicationException(response.Content.ReadAsStringAsync().Result));
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Same flow as Post, with the PUT verb.
        /// </summary>
        public async Task<string> Put(String request, String content)
        {
            try
            {
                var httpClient = this.HttpClient;
                httpClient.DefaultRequestHeaders.Accept.Clear();
                IdServerConfig.AdicionaAutorizacao(httpClient);

                var objContent = new ByteArrayContent(Encoding.UTF8.GetBytes(content));
                objContent.Headers.ContentType = new MediaTypeHeaderValue("application/json");
                var response = httpClient.PutAsync(request, objContent).Result;

                if (response.IsSuccessStatusCode)
                {
                    //Mensagem de sucesso com os parâmetros enviados.
                    return await response.Content.ReadAsStringAsync();
                }

                throw new HttpRequestException(response.ReasonPhrase, new ApplicationException(response.Content.ReadAsStringAsync().Result));
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Same flow as the other verbs with no request body; the returned text is what the
        /// Pesquisa methods deserialize.
        /// </summary>
        public async Task<string> GetString(String request)
        {
            try
            {
                var httpClient = this.HttpClient;
                httpClient.DefaultRequestHeaders.Accept.Clear();
                IdServerConfig.AdicionaAutorizacao(httpClient);
                            
                var response = httpClient.GetAsync(request).Result;

                if (response.IsSuccessStatusCode)
                {
                    //Mensagem de sucesso com os parâmetros enviados.
                    return await response.Content.ReadAsStringAsync();
                }

                throw new HttpRequestException(response.ReasonPhrase, new ApplicationException(response.Content.ReadAsStringAsync().Result));
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Builds a query string from an object's public properties through reflection; fields such
        /// as the options' private StringProvider are not properties and are left out. Returns an
        /// empty string when every property is null, so the URL gets no "?".
        /// </summary>
        public static string QueryString(object opcoes)
        {
            var sb = new StringBuilder();
            foreach (var item in opcoes.GetType().GetProperties())
            {
                // Null properties are skipped, so unset nullable filters are simply absent from
                // the query.
                if (item.GetValue(opcoes) != null)
                {
                    // UrlEncode turns spaces into '+', so Nome = "Vila Nova" becomes
                    // "Nome=Vila+Nova". A bool is written as "True" or "False". An array gives one
                    // pair per element: Ids = { 1, 2 } becomes "Ids=1&Ids=2".
                    var valores = item.GetValue(opcoes) is Array lista ? lista.Cast<object>() : new[] { item.GetValue(opcoes) };
                    foreach (var valor in valores)
                        sb.Append("&" + HttpUtility.UrlEncode(item.Name) + "=" + HttpUtility.UrlEncode(valor.ToString(), Encoding.UTF8));
                }
            }
            if (sb.Length > 0)
            {
                // Each pair was written with a leading "&"; dropping the first character turns
                // "&Nome=Centro&LimiteRegistros=5" into "?Nome=Centro&LimiteRegistros=5".
                return "?" + sb.ToString().Substring(1);
            }
            return string.Empty;
        }
    }
}

namespace Correios.Operacoes.V1
{
    using Newtonsoft.Json;
    using System.Collections.Generic;
    using System.Web;
    using System.Text;
    using System;
    using Correios.Utils.IDServerConfig;
    using Correios.Modelo.V1;
    using Correios.Operacoes;

    /// <summary>
    /// Entry point for the version 1 search endpoints, each mapping one option type to one resource
    /// path and one result array.
    /// </summary>
    public class Operacoes
    {
        private AutenticacaoCliente IdServerConfig { get; }

        private RestUtils RestUtils { get; }

        private string URI { get; }

        /// <summary>
        /// The same AutenticacaoCliente goes to RestUtils, so every request made here uses these
        /// credentials.
        /// </summary>
        public Operacoes(CredenciaisCliente credenciaisCliente, string uri)
        {
            IdServerConfig = new AutenticacaoCliente(credenciaisCliente);
            URI = uri;
            RestUtils = new RestUtils(IdServerConfig);
        }

        /// <summary>
        /// Consultar bairros que compõem a base de dados dos Correios
        /// </summary>
        /// <param name="opcoes">Opções da consulta pelo serviço de <see cref="OpcoesPesquisaBairros"/></param>
        /// <returns><see cref="IEnumerable{Bairro}">Consulta realizada com sucesso </see></returns>
        public IEnumerable<Bairro> PesquisaBairros(OpcoesPesquisaBairros opcoes)
        {
            // Builds URI + "/api/v1/Bairros" + query string, so a base URI ending in "/" yields a
            // double slash. Blocking on .Result wraps any HTTP failure in an AggregateException
            // holding the HttpRequestException.
            return JsonConvert.DeserializeObject<Bairro[]>(this.RestUtils.GetString($"{URI}/api/v1/Bairros{ RestUtils.QueryString(opcoes)}").Result);
        }

        /// <summary>
        /// Consultar logradouros que compõem a base de dados dos Correios
        /// </summary>
        /// <param name="opcoes">Opções da consulta pelo serviço de <see cref="OpcoesPesquisaLogradouros"/></param>
        /// <returns><see cref="IEnumerable{Logradouro}">Consulta realizada com sucesso </see></returns>
        public IEnumerable<Logradouro> PesquisaLogradouros(OpcoesPesquisaLogradouros opcoes)
        {
            // Same pattern against the Logradouros path; a JSON body of null deserializes to a
            // null result.
            return JsonConvert.DeserializeObject<Logradouro[]>(this.RestUtils.GetString($"{URI}/api/v1/Logradouros{ RestUtils.QueryString(opcoes)}").Result);
        }
        /// <summary>
        /// Consultar municípios que compõem a base de dados dos Correios
        /// </summary>
        /// <param name="opcoes">Opções da consulta pelo serviço de <see cref="OpcoesPesquisaMunicipios"/></param>
        /// <returns><see cref="IEnumerable{Municipio}">Consulta realizada com sucesso </see></returns>
        public IEnumerable<Municipio> PesquisaMunicipios(OpcoesPesquisaMunicipios opcoes)
        {
            // Same pattern against the Municipios path, with SomenteMunicipios sent as "True" or
            // "False" when set.
            return JsonConvert.DeserializeObject<Municipio[]>(this.RestUtils.GetString($"{URI}/api/v1/Municipios{RestUtils.QueryString(opcoes)}").Result);
        }

        /// <summary>
        /// Consultar unidades federativas que compõem a base de dados dos Correios
        /// </summary>
        /// <param name="opcoes">Opções da consulta pelo serviço de <see cref="OpcoesPesquisaUFs"/></param>
        /// <returns><see cref="IEnumerable{UF}">Consulta realizada com sucesso </see></returns>
        public IEnumerable<UF> PesquisaUF(OpcoesPesquisaUFs opcoes)
        {
            // Same pattern against the UFs path; only LimiteRegistros can appear in the query.
            return JsonConvert.DeserializeObject<UF[]>(this.RestUtils.GetString($"{URI}/api/v1/UFs{RestUtils.QueryString(opcoes)}").Result);
        }
    }
}

namespace Correios.Modelo.V1
{
    /// <summary>
    /// Result row filled by Newtonsoft.Json, which matches JSON names to these properties
    /// case-insensitively by default.
    /// </summary>
    public class Bairro
    {
        public int CodigoBairro { get; set; }

        public int CodigoLocalidade { get; set; }

        public int CodigoMunicipio { get; set; }

        public string Municipio { get; set; }

        public string Nome { get; set; }

        public string NomeLocalidade { get; set; }

        public string UF { get; set; }
    }
}

namespace Correios.Modelo.V1
{
    public class Logradouro
    {
        public string Bairro { get; set; }

        public string CEP { get; set; }

        public int CodigoBairro { get; set; }

        public int CodigoLocalidade { get; set; }

        public string CodigoMunicipio { get; set; }

        public string Municipio { get; set; }

        public string Nome { get; set; }

        public string NomeLocalidade { get; set; }

        public string Tipo { get; set; }

        public string UF { get; set; }
    }
}

namespace Correios.Modelo.V1
{
    /// <summary>
    /// Result row for a municipality search; absent JSON fields leave ints at 0 and strings null.
    /// </summary>
    public class Municipio
    {
        public string CEP { get; set; }

        public int CodigoMunicipio { get; set; }
        
        public int CodigoLocalidade { get; set; }

        public string Nome { get; set; }

        public string NomeLocalidade { get; set; }

        public string UF { get; set; }
    }
}

namespace Correios.Modelo.V1
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Threading.Tasks;
    using System.Web;
    using Correios.Utils;

    /// <summary>
    /// Base for search options: carries the shared row limit and the text provider used for
    /// validation messages.
    /// </summary>
    public class OpcoesPesquisa
    {
        private readonly StringProvider _stringLocalizer;

        /// <summary>
        /// Nullable, so leaving it unset keeps it out of the query string entirely.
        /// </summary>
        public int? LimiteRegistros { get; set; }

        public OpcoesPesquisa(StringProvider stringLocalizer)
        {
            _stringLocalizer = stringLocalizer;
        }

        public virtual string Valida()
        {
            // Null is treated as 1 so an unset limit passes; 0 or any negative value fails with
            // "LimiteRegistros: " plus the localized text. An empty string means the options are
            // valid.
            if ((LimiteRegistros ?? 1) < 1)
            {
                return $"LimiteRegistros: {_stringLocalizer["ValorInvalido"]}";
            }
            return string.Empty;
        }
    }
}

namespace Correios.Modelo.V1
{
    using Correios.Utils;
    /// <summary>
    /// Adds filters only and keeps the base validation unchanged.
    /// </summary>
    public class OpcoesPesquisaBairros : OpcoesPesquisa
    {
        public OpcoesPesquisaBairros(StringProvider stringLocalizer) : base(stringLocalizer) { }

        public int? CodigoBairro { get; set; }

        public int? CodigoLocalidade { get; set; }

        public int? CodigoMunicipio { get; set; }

        public string Nome { get; set; }
    }
}

namespace Correios.Modelo.V1
{
    using Correios.Utils;
    public class OpcoesPesquisaLogradouros : OpcoesPesquisa
    {
        /// <summary>
        /// The base class keeps its provider private, so this subclass stores its own copy to build
        /// the CEP message.
        /// </summary>
        private readonly StringProvider _stringLocalizer;

        public OpcoesPesquisaLogradouros(StringProvider stringLocalizer) : base(stringLocalizer) { _stringLocalizer = stringLocalizer; }

        public string CEP { get; set; }

        public int? CodigoLocalidade { get; set; }

        public int? CodigoMunicipio { get; set; }

        public string Nome { get; set; }

        public string UF { get; set; }

        /// <summary>
        /// Returns only the first problem: a CEP of "1234" with LimiteRegistros 0 reports the CEP
        /// message alone. A blank or whitespace CEP skips the CEP check.
        /// </summary>
        public override string Valida()
        {
            if (!string.IsNullOrWhiteSpace(CEP) && !Validador.ValidaCEP(CEP))
            {
                return $"CEP: {_stringLocalizer["ValorInvalido"]}";
            }
            return base.Valida();
        }
    }
}

namespace Correios.Modelo.V1
{
    using Correios.Utils;
    public class OpcoesPesquisaMunicipios : OpcoesPesquisa
    {
        private readonly StringProvider _stringLocalizer;

        /// <summary>
        /// Stores its own provider copy for the same reason as the street-search options.
        /// </summary>
        public OpcoesPesquisaMunicipios(StringProvider stringLocalizer) : base(stringLocalizer) { _stringLocalizer = stringLocalizer; }

        public string CEP { get; set; }

        public int? CodigoLocalidade { get; set; }

        public int? CodigoMunicipio { get; set; }

        public string Nome { get; set; }

        public string NomeLocalidade { get; set; }

        public string UF { get; set; }

        public bool? SomenteMunicipios { get; set; }

        /// <summary>
        /// Same order as the street search: CEP first, then the base limit check.
        /// </summary>
        public override string Valida()
        {
            if (!string.IsNullOrWhiteSpace(CEP) && !Validador.ValidaCEP(CEP))
            {
                return $"CEP: {_stringLocalizer["ValorInvalido"]}";
            }
            return base.Valida();
        }
    }
}

namespace Correios.Modelo.V1
{
    using Correios.Utils;
    /// <summary>
    /// Carries only the inherited row limit and validation.
    /// </summary>
    public class OpcoesPesquisaUFs : OpcoesPesquisa
    {
        public OpcoesPesquisaUFs(StringProvider stringLocalizer) : base(stringLocalizer) { }
    }
}

namespace Correios.Modelo.V1
{
    /// <summary>
    /// Result row holding only the state abbreviation.
    /// </summary>
    public class UF
    {
        public string Sigla { get; set; }
    }
}
