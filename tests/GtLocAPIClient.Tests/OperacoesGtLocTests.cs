/*
 * Calls OperacoesGtLoc.LocalizacaoTelefones against the local server's "/gtloc/" API with tokens
 * issued by "/ids" for the "gtloc" audience. It covers a known phone's last position, an unknown
 * phone's 404, and token reuse, which it measures with the server's "/ids/_tokens" counter.
 */
using System;
using System.Net;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using GtLocAPIClient.Operacoes.V1;
using GtLocAPIClient.Utils.IDServerConfig;
using GtLocAPIClient.VO.V1;
using Newtonsoft.Json.Linq;
using Xunit;

// One class, so that the tests that share the client's static token cache run one after the other.
public class OperacoesGtLocTests
{
    /// <summary>
    /// STUB_HTTP_PORT overrides the default port 5080.
    /// </summary>
    static readonly string Servidor = "http://127.0.0.1:" + (Environment.GetEnvironmentVariable("STUB_HTTP_PORT") ?? "5080");

    static OperacoesGtLoc CriaOperacoes(string cliente = "backoffice") =>
        new OperacoesGtLoc(new CredenciaisCliente(Servidor + "/ids", cliente, "segredo-local", "gtloc"), Servidor + "/gtloc/");

    /// <summary>
    /// "emitidos" is a running total, so the token test only looks at differences from a value it
    /// read first.
    /// </summary>
    static int TokensEmitidos() => (int)JObject.Parse(new WebClient().DownloadString(Servidor + "/ids/_tokens"))["emitidos"];

    [Fact]
    public async Task LocalizacaoTelefones_DevolveAUltimaPosicaoDoTelefone()
    {
        var posicao = await CriaOperacoes().LocalizacaoTelefones(new GtLocEntradaVO { Telefone = "11987654321" });

        Assert.Equal(Guid.Parse("8d1c2e44-5b7f-4e0a-b3c2-6f9a1d2e4b77"), posicao.Id);
        Assert.Equal("11987654321", posicao.Telefone);
        Assert.Equal(new DateTime(2024, 5, 10, 14, 20, 0), posicao.Datahora);
        Assert.Equal(-23.5505, posicao.Latitude);
        Assert.Equal(-46.6333, posicao.Longitude);
        // Raio is a decimal, hence the m suffix; Latitude and Longitude compare as doubles.
        Assert.Equal(120.5m, posicao.Raio);
    }

    [Fact]
    public async Task TelefoneDesconhecido_VemComoHttpRequestExceptionComOCorpo()
    {
        // The async client throws the HttpRequestException directly, not wrapped in an
        // AggregateException as the synchronous clients do.
        var erro = await Assert.ThrowsAsync<HttpRequestException>(() =>
            CriaOperacoes().LocalizacaoTelefones(new GtLocEntradaVO { Telefone = "1130000000" }));

        Assert.Equal("Not Found", erro.Message);
        // The message is the reason phrase of the 404, and the response body comes back as the
        // inner exception's message.
        Assert.Equal("Telefone 1130000000 não localizado.", erro.InnerException.Message);
    }

    [Fact]
    public async Task Token_ReaproveitadoAteExpirar()
    {
        // "backoffice-curto" is issued a token that expires in under 1.5 s.
        var operacoes = CriaOperacoes("backoffice-curto");
        var entrada = new GtLocEntradaVO { Telefone = "81991234567" };
        int antes = TokensEmitidos();

        await operacoes.LocalizacaoTelefones(entrada);
        await operacoes.LocalizacaoTelefones(entrada);
        Assert.Equal(antes + 1, TokensEmitidos());

        // After the token's lifetime has passed, the third call fetches a new token: antes + 1
        // becomes antes + 2.
        Thread.Sleep(1500);
        await operacoes.LocalizacaoTelefones(entrada);
        Assert.Equal(antes + 2, TokensEmitidos());
    }
}
