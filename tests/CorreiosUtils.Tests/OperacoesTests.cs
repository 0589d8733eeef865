/*
 * Tests the address searches, option validation, error wrapping, token reuse and query-string
 * building of Operacoes against the local HTTP server on STUB_HTTP_PORT. Each test builds its own
 * Operacoes from a client id; "/ids" issues the tokens and "/correios" answers the searches. The
 * token test reads the server's "/ids/_tokens" counter before and after its calls and compares the
 * difference.
 */
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Threading;
using Correios.Modelo.V1;
using Correios.Operacoes;
using Correios.Operacoes.V1;
using Correios.Utils;
using Correios.Utils.IDServerConfig;
using Newtonsoft.Json.Linq;
using Xunit;

// One class, so that the tests that share the client's static token cache run one after the other.
public class OperacoesTests
{
    /// <summary>
    /// STUB_HTTP_PORT overrides the default port 5080 so the tests can follow wherever the server
    /// was started.
    /// </summary>
    static readonly string Servidor = "http://127.0.0.1:" + (Environment.GetEnvironmentVariable("STUB_HTTP_PORT") ?? "5080");
    /// <summary>
    /// Built once for the class; every Opcoes* object below takes it to turn validation keys into
    /// text.
    /// </summary>
    static readonly StringProvider Textos = CriaTextos();

    /// <summary>
    /// Writes a temporary JSON file with the single key ValorInvalido, so messages such as "CEP:
    /// Valor inválido" come out with readable text.
    /// </summary>
    static StringProvider CriaTextos()
    {
        string arquivo = Path.GetTempFileName();
        File.WriteAllText(arquivo, "{ \"ValorInvalido\": \"Valor inválido\" }");
        return new StringProvider(arquivo);
    }

    static Operacoes CriaOperacoes(string cliente = "backoffice") =>
        new Operacoes(new CredenciaisCliente(Servidor + "/ids", cliente, "segredo-local", "correios"), Servidor + "/correios");

    /// <summary>
    /// "emitidos" is a running total over the server's life, so tests compare it with a value read
    /// before their own calls, never with an absolute count.
    /// </summary>
    static int TokensEmitidos() => (int)JObject.Parse(new WebClient().DownloadString(Servidor + "/ids/_tokens"))["emitidos"];

    [Fact]
    public void Pesquisas_DevolvemOQueAApiTem()
    {
        var operacoes = CriaOperacoes();

        var ruas = operacoes.PesquisaLogradouros(new OpcoesPesquisaLogradouros(Textos) { UF = "SP", Nome = "Barao" });
        Assert.Equal(new[] { "Barão de Itapetininga", "Barão de Jaguara" }, ruas.Select(r => r.Nome).OrderBy(n => n));
        Assert.Equal(new[] { "PE", "RJ", "SP" }, operacoes.PesquisaUF(new OpcoesPesquisaUFs(Textos)).Select(u => u.Sigla));
        // With SomenteMunicipios false, localities inside a municipality (Barão Geraldo under
        // Campinas) are listed too; the next assertion shows that true drops them.
        var localidades = operacoes.PesquisaMunicipios(new OpcoesPesquisaMunicipios(Textos) { UF = "SP", SomenteMunicipios = false, LimiteRegistros = 5000 });
        Assert.Contains(localidades, m => m.Nome == "Campinas" && m.NomeLocalidade == "Barão Geraldo" && m.CodigoMunicipio == 3509502);
        Assert.DoesNotContain(operacoes.PesquisaMunicipios(new OpcoesPesquisaMunicipios(Textos) { UF = "SP", SomenteMunicipios = true }),
            m => m.NomeLocalidade == "Barão Geraldo");
        // LimiteRegistros 2 caps the answer at two rows, and the order asserted is the API's own,
        // not a sorted one.
        var bairros = operacoes.PesquisaBairros(new OpcoesPesquisaBairros(Textos) { CodigoMunicipio = 3509502, LimiteRegistros = 2 });
        Assert.Equal(new[] { "Centro", "Cambuí" }, bairros.Select(b => b.Nome));
    }

    [Fact]
    public void Valida_RecusaCepInvalidoELimiteZero()
    {
        Assert.False(Validador.ValidaCEP("1234567"));
        Assert.True(Validador.ValidaCEP("13010000"));
        // LimiteRegistros is 0 here too, yet only the CEP message is expected back.
        Assert.Equal("CEP: Valor inválido", new OpcoesPesquisaLogradouros(Textos) { CEP = "1234567", LimiteRegistros = 0 }.Valida());
        Assert.Equal("", new OpcoesPesquisaMunicipios(Textos) { CEP = "13010000" }.Valida());
        // The strings file does not exist, so the text falls back to the key itself in brackets.
        Assert.Equal("LimiteRegistros: [ValorInvalido]", new OpcoesPesquisaUFs(new StringProvider("nao-existe.json")) { LimiteRegistros = 0 }.Valida());
    }

    [Fact]
    public void RespostaDeErro_VemComoHttpRequestExceptionComOCorpo()
    {
        // The synchronous call surfaces the failure as an AggregateException around the
        // HttpRequestException.
        var erro = Assert.Throws<AggregateException>(() =>
            CriaOperacoes().PesquisaLogradouros(new OpcoesPesquisaLogradouros(Textos) { CEP = "1234567" }));

        var http = Assert.IsType<HttpRequestException>(erro.InnerException);
        // The exception's message is the HTTP reason phrase, and the response body arrives as the
        // inner exception's message.
        Assert.Equal("Bad Request", http.Message);
        Assert.Equal("CEP: Valor inválido", http.InnerException.Message);
    }

    [Fact]
    public void Token_ReaproveitadoAteExpirar()
    {
        // "backoffice-curto" gets a token from the server that expires in under 1.5 s, which lets
        // expiry be tested quickly.
        var operacoes = CriaOperacoes("backoffice-curto");
        var opcoes = new OpcoesPesquisaUFs(Textos);
        int antes = TokensEmitidos();

        operacoes.PesquisaUF(opcoes);
        operacoes.PesquisaUF(opcoes);
        // The second call reuses the cached token, so only one new token is counted.
        Assert.Equal(antes + 1, TokensEmitidos());

        // Waiting past the token's lifetime makes the third call fetch a fresh token: the count
        // goes from antes + 1 to antes + 2.
        Thread.Sleep(1500);
        operacoes.PesquisaUF(opcoes);
        Assert.Equal(antes + 2, TokensEmitidos());
    }

    [Fact]
    public void QueryString_EscreveCadaValorDeUmArray()
    {
        // Array members become repeated keys (Ids=1&Ids=2), and the space in "Vila Nova" is
        // form-encoded as "+".
        Assert.Equal("?Ids=1&Ids=2&Nome=Vila+Nova", RestUtils.QueryString(new { Ids = new[] { 1, 2 }, Nome = "Vila Nova" }));
    }
}
