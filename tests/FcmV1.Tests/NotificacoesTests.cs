/*
 * Sends each FcmV1 notification type through FirebaseAdmin and then reads what the local server
 * recorded at "/fcm/_mensagens", filtered by token or topic, to check the payload FCM would have
 * received. HelperLocal gives the notifications credentials whose token_uri points at the local
 * server, plus a FirebaseApp named "Testes" whose HTTP clients pass through ParaStandIn.
 * ParaStandIn rewrites every FCM URL onto Base + "/fcm". Each test sends to a fresh GUID token or
 * topic, so messages recorded by other tests or earlier runs never reach its Single, Equal or
 * Empty assertions.
 */
using System;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using FcmV1;
using FirebaseAdmin;
using Google.Apis.Auth.OAuth2;
using Google.Apis.Http;
using Newtonsoft.Json.Linq;
using Xunit;

public class NotificacoesTests
{
    private static readonly string Base = "http://127.0.0.1:" + (Environment.GetEnvironmentVariable("STUB_HTTP_PORT") ?? "5080");
    /// <summary>
    /// One client shared by every test for the record queries and the unregister call; it does not
    /// go through ParaStandIn.
    /// </summary>
    private static readonly HttpClient http = new HttpClient();
    /// <summary>
    /// xUnit creates a new class instance per test, so each test gets its own helper, while the
    /// "Testes" app it hands out is process-wide.
    /// </summary>
    private readonly HelperLocal helper = new HelperLocal();

    [Fact]
    public async Task SAPHMovel_MensagemDeDadosAoDispositivoDaEquipe()
    {
        string token = Guid.NewGuid().ToString("N");

        // The recorded message must carry the payload under data.msg, have high Android priority
        // and no notification block: a data-only message.
        await new NotificacaoSAPHMovel(helper, "{\"evento\":7}", true, token).Enviar();

        var m = (await Recebidas("token", token)).Single();
        Assert.Equal("{\"evento\":7}", (string)m["data"]["msg"]);
        Assert.Equal("high", (string)m["android"]["priority"]);
        Assert.Null(m["notification"]);
        // The message name is assigned by the server under the project of the service account.
        Assert.StartsWith("projects/backoffice-local/messages/", (string)m["name"]);
    }

    [Fact]
    public async Task SAPHMovel_EnviosSimultaneosComOMesmoApp()
    {
        var tokens = Enumerable.Range(0, 4).Select(_ => Guid.NewGuid().ToString("N")).ToList();

        // Four sends run at the same time through one helper and therefore one app name; each
        // token must end up with exactly one message, with none lost or duplicated.
        await Task.WhenAll(tokens.Select(t => new NotificacaoSAPHMovel(helper, "{\"evento\":8}", true, t).Enviar()));

        foreach (var t in tokens)
            Assert.Single(await Recebidas("token", t));
    }

    [Fact]
    public async Task Chamar192_NotificacaoComMensagemSerializadaEPrioridadeAlta()
    {
        // RegistrationId is a fresh GUID, so the later query by token sees only this notification.
        var notificacao = new NotificacaoChamar192(helper)
        {
            RegistrationId = Guid.NewGuid().ToString("N"), Titulo = "Central 192", Corpo = "Nova mensagem",
            CodConversaMensagem = Guid.NewGuid(), HorarioRegistro = new DateTime(2024, 3, 7, 9, 5, 0), Mensagem = "A ambulância saiu", Tstamp = 42,
        };

        await notificacao.Enviar();

        var m = (await Recebidas("token", notificacao.RegistrationId)).Single();
        Assert.Equal("Central 192", (string)m["notification"]["title"]);
        Assert.Equal("Nova mensagem", (string)m["notification"]["body"]);
        // serializedJson is itself a JSON string inside the data map, so it is parsed again before
        // its fields are compared.
        var conteudo = JObject.Parse((string)m["data"]["serializedJson"]);
        Assert.Equal(notificacao.CodConversaMensagem, (Guid)conteudo["CodConversaMensagem"]);
        Assert.Equal("A ambulância saiu", (string)conteudo["Mensagem"]);
        Assert.Equal("high", (string)m["android"]["priority"]);
        // High priority is set on both platforms: "high" for Android and apns-priority "10" for
        // APNs.
        Assert.Equal("10", (string)m["apns"]["headers"]["apns-priority"]);
    }

    [Fact]
    public async Task AlertaPCR_AndroidNoTopicoEiOSNoTopicoIOS()
    {
        // Random topic name, so the topic queries below match only this alert.
        string topico = "area" + Guid.NewGuid().ToString("N");
        var alerta = new NotificacaoAlertaPCR(helper)
        {
            Topico = topico, CorpoAndroid = "PCR perto de você", TituloAndroid = "Alerta", CorpoIOS = "PCR perto", TituloIOS = "Alerta iOS",
            Dados = new NotificacaoAlertaPCR.DadosAlertaPCR
            {
                DataEnvio = new DateTime(2024, 3, 7, 9, 5, 0), Latitude = -23.55, Longitude = -46.63, Raio = 500, TempoExpiraPCR = 600, TagBroker = "tag", CodPaciente = 9,
            },
        };

        await alerta.Enviar();

        // The Android copy goes to Topico itself and the iOS copy to Topico + "_IOS", so each
        // query must find exactly one message.
        var android = (await Recebidas("topic", topico)).Single();
        // FCM data values are strings, so the double -23.55 is recorded as "-23.55" and the type
        // marker as "1".
        Assert.Equal("-23.55", (string)android["data"]["Latitude"]);
        Assert.Equal("1", (string)android["data"]["Tipo"]);
        // The Android TTL is TempoExpiraPCR in seconds: 600 becomes "600s".
        Assert.Equal("600s", (string)android["android"]["ttl"]);
        Assert.Equal("type_a", (string)android["android"]["collapse_key"]);
        // The Android copy is data-only; only the iOS copy below carries a visible notification.
        Assert.Null(android["notification"]);
        var ios = (await Recebidas("topic", topico + "_IOS")).Single();
        Assert.Equal("Alerta iOS", (string)ios["notification"]["title"]);
        // mutable-content and content-available are both 1 on the iOS copy, and apns-collapse-id
        // repeats the Android collapse_key "type_a".
        Assert.Equal(1, (int)ios["apns"]["payload"]["aps"]["mutable-content"]);
        Assert.Equal(1, (int)ios["apns"]["payload"]["aps"]["content-available"]);
        Assert.Equal("type_a", (string)ios["apns"]["headers"]["apns-collapse-id"]);
    }

    [Fact]
    public async Task DesregistroPCR_DuasMensagensAoMesmoDispositivo()
    {
        var aviso = new NotificacaoDesregistroPCR(helper)
        {
            RegistrationId = Guid.NewGuid().ToString("N"), CorpoIOS = "Você saiu", TituloIOS = "PCR",
            Dados = new NotificacaoDesregistroPCR.DadosDesregistroPCR { FCMTopico = "area1", Instalacao = "inst-1", TagBroker = "tag" },
        };

        await aviso.Enviar();

        var recebidas = await Recebidas("token", aviso.RegistrationId);
        // Both messages go to the same token: first a data-only one with a TTL of 86400s, then one
        // with the iOS title and content-available.
        Assert.Equal(2, recebidas.Count);
        // Indexes 0 and 1 rely on the server listing messages in the order they were sent.
        Assert.Equal("86400s", (string)recebidas[0]["android"]["ttl"]);
        Assert.Null(recebidas[0]["notification"]);
        Assert.Equal("PCR", (string)recebidas[1]["notification"]["title"]);
        Assert.Equal(1, (int)recebidas[1]["apns"]["payload"]["aps"]["content-available"]);
        // Both copies carry Tipo "2" and the topic from Dados, unlike the alert's Tipo "1".
        Assert.All(recebidas, m => Assert.Equal("2", (string)m["data"]["Tipo"]));
        Assert.All(recebidas, m => Assert.Equal("area1", (string)m["data"]["FCMTopico"]));
    }

    [Fact]
    public async Task SOSDaldaren_ChamadoComValidadeEmMinutos()
    {
        var aviso = new NotificacaoSOSDaldaren(helper)
        {
            RegistrationId = Guid.NewGuid().ToString("N"), Titulo = "SOS", Corpo = "Equipe a caminho", CodChamado = 1234, Modo = 2, TimeToLive = 30,
        };

        // TimeToLive is given in minutes here.
        await aviso.Enviar();

        var m = (await Recebidas("token", aviso.RegistrationId)).Single();
        Assert.Equal("1234", (string)m["data"]["CodChamado"]);
        Assert.Equal("2", (string)m["data"]["Modo"]);
        Assert.Equal("Equipe a caminho", (string)m["notification"]["body"]);
        // 30 minutes × 60 = 1800 seconds, recorded as "1800s".
        Assert.Equal("1800s", (string)m["android"]["ttl"]);
    }

    [Fact]
    public async Task TokenDesregistrado_DaFcmException()
    {
        string token = Guid.NewGuid().ToString("N");
        (await http.PostAsync(Base + "/fcm/_desregistra/" + token, new StringContent(""))).EnsureSuccessStatusCode();

        // The FCM error surfaces as FcmException carrying the error message from the response.
        var erro = await Assert.ThrowsAsync<FcmException>(() => new NotificacaoSAPHMovel(helper, "x", false, token).Enviar());

        Assert.Equal("Requested entity was not found.", erro.Message);
        // The rejected send leaves nothing recorded under the token.
        Assert.Empty(await Recebidas("token", token));
    }

    /// <summary>
    /// campo is "token" or "topic"; the value is URI-escaped and the server's answer is parsed as a
    /// JSON array of recorded messages.
    /// </summary>
    private static async Task<JArray> Recebidas(string campo, string valor) =>
        JArray.Parse(await http.GetStringAsync(Base + "/fcm/_mensagens?" + campo + "=" + Uri.EscapeDataString(valor)));

    /// <summary>
    /// The helper of the tests: the service account of conta-servico.json, its token_uri pointed at the stand-in.
    /// Sender reuses the app that stands under InstanceName and deletes it after each send; reading InstanceName
    /// (at the start of every send) puts back an app whose HttpClientFactory sends FCM's requests to the stand-in,
    /// so the second message of the PCR notices reaches it too.
    /// </summary>
    private class HelperLocal : IFcmHelper
    {
        public string InstanceName
        {
            get
            {
                // FirebaseApp.GetInstance returns null when no app by that name exists, as after
                // Sender deletes it; the app is then created again with the local
                // HttpClientFactory.
                if (FirebaseApp.GetInstance("Testes") == null)
                    FirebaseApp.Create(new AppOptions { Credential = GoogleCredential.FromJson(Credential), HttpClientFactory = new FabricaLocal() }, "Testes");
                return "Testes";
            }
        }
        public string Credential
        {
            get
            {
                // Read from the test output folder on every access; only token_uri changes, so the
                // OAuth token request goes to Base + "/fcm/token".
                var conta = JObject.Parse(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "conta-servico.json")));
                conta["token_uri"] = Base + "/fcm/token";
                return conta.ToString();
            }
        }
        /// <summary>
        /// With no domain, user, password or proxy URI and IsProxyConfigured false, no proxy is
        /// involved.
        /// </summary>
        public string Domain => null;
        public string User => null;
        public string Password => null;
        public string ProxyUri => null;
        public bool IsProxyConfigured => false;
    }

    private class FabricaLocal : HttpClientFactory
    {
        /// <summary>
        /// Wraps the default handler, so every HttpClient the app creates sends through ParaStandIn
        /// before reaching the network.
        /// </summary>
        protected override HttpMessageHandler CreateHandler(CreateHttpClientArgs args) => new ParaStandIn { InnerHandler = base.CreateHandler(args) };
    }

    /// <summary>Rewrites https://fcm.googleapis.com/... to the stand-in's /fcm/...: nothing leaves the machine.</summary>
    private class ParaStandIn : DelegatingHandler
    {
        protected override Task<HttpResponseMessage> SendAsync(HttpRequestMessage pedido, CancellationToken cancelamento)
        {
            pedido.RequestUri = new Uri(Base + "/fcm" + pedido.RequestUri.PathAndQuery);
            return base.SendAsync(pedido, cancelamento);
        }
    }
}
