// Identity server stand-in: POST /ids/connect/token (OAuth 2 client credentials) issues bearer tokens to the
// clients of dados/identidade.json; the API stand-ins check them with Identidade.Autorizado.
using System.Web;

public static class Identidade
{
    private static readonly Dictionary<string, DateTime> tokens = new();
    public static int TokensEmitidos;

    public static void Registra(Servidor servidor)
    {
        var clientes = servidor.Dados("identidade.json").AsArray();
        servidor.Rota("POST", "/ids/connect/token", p =>
        {
            var form = HttpUtility.ParseQueryString(p.Corpo);
            if (form["grant_type"] != "client_credentials")
                return Resposta.Json(new { error = "unsupported_grant_type" }, 400);
            var cliente = clientes.FirstOrDefault(c =>
                (string)c["client_id"] == form["client_id"] && (string)c["client_secret"] == form["client_secret"]);
            if (cliente == null)
                return Resposta.Json(new { error = "invalid_client" }, 401);
            int validade = (int)cliente["expires_in"];
            string token = Guid.NewGuid().ToString("N");
            tokens[token] = DateTime.UtcNow.AddSeconds(validade);
            TokensEmitidos++;
            return Resposta.Json(new { access_token = token, expires_in = validade, token_type = "Bearer", scope = form["scope"] ?? "" });
        });
        // How many tokens were issued: lets a test see that a cached token was reused or fetched again.
        servidor.Rota("GET", "/ids/_tokens", p => Resposta.Json(new { emitidos = TokensEmitidos }));
    }

    /// <summary>True when the request carries a bearer token this server issued and that has not expired.</summary>
    public static bool Autorizado(Pedido p)
    {
        var cabecalho = p.Cabecalho("Authorization") ?? "";
        if (!cabecalho.StartsWith("Bearer ")) return false;
        return tokens.TryGetValue(cabecalho.Substring(7), out var expira) && expira > DateTime.UtcNow;
    }

    public static Resposta NaoAutorizado() => Resposta.Texto("Unauthorized", 401);
}
