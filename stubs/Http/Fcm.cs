// Firebase Cloud Messaging stand-in, under /fcm. POST /fcm/token is Google's OAuth token endpoint (JWT-bearer
// grant; the assertion must be signed with the key of a service account of dados/fcm.json); the credential
// JSON's token_uri points here. POST /fcm/v1/projects/{project}/messages:send is FCM's HTTP v1 send: it checks
// the bearer token and the message, keeps it and answers its name. GET /fcm/_mensagens[?token=..|?topic=..]
// lists what was sent; POST /fcm/_desregistra/{token} marks a device token unregistered (FCM's UNREGISTERED).
using System.Security.Cryptography;
using System.Text;
using System.Text.Json.Nodes;
using System.Text.RegularExpressions;
using System.Web;

public static class Fcm
{
    private static readonly Dictionary<string, (string Projeto, DateTime Expira)> tokens = new();
    private static readonly HashSet<string> desregistrados = new();
    private static readonly JsonArray mensagens = new();

    public static void Registra(Servidor servidor)
    {
        var contas = servidor.Dados("fcm.json").AsArray();
        servidor.Rota("POST", "/fcm/token", p =>
        {
            var form = HttpUtility.ParseQueryString(p.Corpo);
            if (form["grant_type"] != "urn:ietf:params:oauth:grant-type:jwt-bearer")
                return Resposta.Json(new { error = "unsupported_grant_type" }, 400);
            var partes = (form["assertion"] ?? "").Split('.');
            var declaracoes = partes.Length == 3 ? JsonNode.Parse(Base64Url(partes[1])) : null;
            var conta = contas.FirstOrDefault(c => (string)c["client_email"] == (string)declaracoes?["iss"]);
            using var rsa = RSA.Create();
            if (conta != null) rsa.ImportFromPem((string)conta["public_key"]);
            if (conta == null || !rsa.VerifyData(Encoding.ASCII.GetBytes(partes[0] + "." + partes[1]), Base64Url(partes[2]),
                    HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1))
                return Resposta.Json(new { error = "invalid_grant", error_description = "Invalid JWT Signature." }, 400);
            // Google's token endpoint also checks aud, iat and a maximum lifetime, but this stub
            // checks only the signature and that exp has not passed, and it gives the
            // "short-lived" message for an expired assertion.
            if ((long)declaracoes["exp"] < DateTimeOffset.UtcNow.ToUnixTimeSeconds())
                return Resposta.Json(new { error = "invalid_grant", error_description = "Invalid JWT: Token must be a short-lived token." }, 400);
            var escopos = ((string)declaracoes["scope"] ?? "").Split(' ');
            if (!escopos.Contains("https://www.googleapis.com/auth/firebase.messaging") && !escopos.Contains("https://www.googleapis.com/auth/cloud-platform"))
                return Resposta.Json(new { error = "invalid_scope" }, 400);
            string token = Guid.NewGuid().ToString("N");
            tokens[token] = ((string)conta["project_id"], DateTime.UtcNow.AddSeconds(3600));
            return Resposta.Json(new { access_token = token, expires_in = 3600, token_type = "Bearer" });
        });

        servidor.Rota("POST", "/fcm/v1/projects/([^/]+)/messages:send", p =>
        {
            string projeto = p.Rota.Groups[1].Value;
            if (!(p.Bearer is string token && tokens.TryGetValue(token, out var dono)) || dono.Expira < DateTime.UtcNow)
                return Erro(401, "UNAUTHENTICATED", "Request had invalid authentication credentials.");
            if (dono.Projeto != projeto)
                return Erro(403, "PERMISSION_DENIED", "SenderId mismatch", "SENDER_ID_MISMATCH");
            var mensagem = JsonNode.Parse(p.Corpo)?["message"]?.DeepClone() as JsonObject;
            string invalido = mensagem == null ? "message" : Valida(mensagem);
            if (invalido != null)
                return Erro(400, "INVALID_ARGUMENT", $"Invalid value at 'message.{invalido}'", "INVALID_ARGUMENT");
            // Any token not marked through _desregistra is accepted, while real FCM refuses a
            // malformed registration token with INVALID_ARGUMENT.
            if (desregistrados.Contains((string)mensagem["token"] ?? ""))
                return Erro(404, "NOT_FOUND", "Requested entity was not found.", "UNREGISTERED");
            // Message ids here are a running count kept in memory for the life of the process, not
            // FCM's opaque ids.
            string nome = $"projects/{projeto}/messages/{mensagens.Count + 1}";
            mensagem["name"] = nome;
            mensagens.Add(mensagem);
            return Resposta.Json(new { name = nome });
        });

        // For the tests: what was sent (filtered by any message field given in the query), and unregistering a token.
        servidor.Rota("GET", "/fcm/_mensagens", p => Resposta.Json(new JsonArray(mensagens
            .Where(m => p.Query.AllKeys.All(k => (string)m[k] == p.Query[k])).Select(m => m.DeepClone()).ToArray()).ToJsonString()));
        servidor.Rota("POST", "/fcm/_desregistra/(.+)", p =>
        {
            desregistrados.Add(p.Rota.Groups[1].Value);
            return Resposta.Json(new { });
        });
    }

    /// <summary>The field of the message that FCM would refuse, or null: one target, string data, known options.</summary>
    private static string Valida(JsonObject m)
    {
        // Only a few of FCM's message rules are checked here; all other fields pass unchecked.
        if (new[] { "token", "topic", "condition" }.Count(m.ContainsKey) != 1) return "target";
        if (m["topic"] != null && !Regex.IsMatch((string)m["topic"], "^[a-zA-Z0-9-_.~%]+$")) return "topic";
        if (!Textos(m["data"])) return "data";
        if (m["notification"] is JsonNode n && !Textos(n)) return "notification";
        if (m["android"] is JsonNode a)
        {
            if (a["priority"] != null && !new[] { "normal", "high" }.Contains((string)a["priority"])) return "android.priority";
            if (a["ttl"] != null && !Regex.IsMatch((string)a["ttl"], @"^\d+(\.\d{1,9})?s$")) return "android.ttl";
        }
        if (m["apns"] is JsonNode apns)
        {
            if (!Textos(apns["headers"])) return "apns.headers";
            if (apns["payload"] is JsonNode carga && (carga is not JsonObject || carga["aps"] != null && carga["aps"] is not JsonObject))
                return "apns.payload";
        }
        return null;
    }

    private static bool Textos(JsonNode no) =>
        no == null || no is JsonObject o && o.All(c => c.Value?.GetValueKind() == System.Text.Json.JsonValueKind.String);

    private static Resposta Erro(int codigo, string status, string mensagem, string codigoFcm = null) =>
        Resposta.Json(new
        {
            error = new
            {
                code = codigo, message = mensagem, status,
                details = codigoFcm == null ? new object[0] : new object[] { new Dictionary<string, string>
                    { ["@type"] = "type.googleapis.com/google.firebase.fcm.v1.FcmError", ["errorCode"] = codigoFcm } },
            }
        }, codigo);

    private static byte[] Base64Url(string texto)
    {
        texto = texto.Replace('-', '+').Replace('_', '/');
        return Convert.FromBase64String(texto.PadRight(texto.Length + (4 - texto.Length % 4) % 4, '='));
    }
}
