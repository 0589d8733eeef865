// Identity server stand-in: POST /ids/connect/token (OAuth 2 client credentials) issues bearer tokens to the
// clients of dados/identidade.json; the API stand-ins add their routes with Identidade.Rota, which checks them.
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
    public static bool Autorizado(Pedido p) => p.Bearer is string token && tokens.TryGetValue(token, out var expira) && expira > DateTime.UtcNow;

    /// <summary>Adds a route of an API that answers 401 to a request that is not Autorizado.</summary>
    public static void Rota(Servidor servidor, string metodo, string padrao, Func<Pedido, Resposta> tratador) =>
        servidor.Rota(metodo, padrao, p => Autorizado(p) ? tratador(p) : Resposta.Texto("Unauthorized", 401));
}
