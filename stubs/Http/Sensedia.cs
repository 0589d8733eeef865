// Stand-in for the Sensedia gateway of the health plan's beneficiary API that stubs/DaldarenSensedia calls, under
// /sensedia: POST /sensedia/connect/token is the gateway's token endpoint (the client library asks it at the API's
// own address; Identidade's clients and tokens), GET /sensedia/api/v1/Beneficiarios searches the beneficiaries of
// dados/sensedia.json (nome: part of the name; cpf, carteira, telefone: equal digits; fetch_size: at most) and
// GET /sensedia/api/v1/Beneficiarios/{cpf}[?carteira=] gives one's details, its plans narrowed to that card.
using System.Text.Json.Nodes;

public static class Sensedia
{
    public static void Registra(Servidor servidor)
    {
        var beneficiarios = servidor.Dados("sensedia.json").AsArray().Select(b => b.AsObject()).ToList();

        servidor.Rota("POST", "/sensedia/connect/token", p =>
        {
            p.Caminho = "/ids/connect/token";
            return servidor.Atende(p);
        });

        Identidade.Rota(servidor, "GET", "/sensedia/api/v1/Beneficiarios", p =>
        {
            string nome = p.Query["nome"], cpf = p.Query["cpf"], carteira = p.Query["carteira"], telefone = p.Query["telefone"];
            if (new[] { nome, cpf, carteira, telefone }.All(string.IsNullOrWhiteSpace))
                return Resposta.Texto("Informe carteira, nome, telefone ou cpf", 400);
            var achados = beneficiarios.Where(b =>
                (string.IsNullOrWhiteSpace(nome) || Servidor.SemAcentos((string)b["nome"]).Contains(Servidor.SemAcentos(nome))) &&
                (string.IsNullOrWhiteSpace(cpf) || Digitos((string)b["cd_cpf"]) == Digitos(cpf)) &&
                (string.IsNullOrWhiteSpace(carteira) || Carteiras(b).Contains(Digitos(carteira))) &&
                (string.IsNullOrWhiteSpace(telefone) || b["contatos"].AsArray().Any(c => Digitos((string)c["ds_contato"]).EndsWith(Digitos(telefone)))));
            if (int.TryParse(p.Query["fetch_size"], out int maximo) && maximo > 0) achados = achados.Take(maximo);
            bool comCarteira = string.Equals(p.Query["incluir_carteira"], "true", StringComparison.OrdinalIgnoreCase);
            return Resposta.Json(achados.Select(b => new
            {
                nome = (string)b["nome"],
                cpf = (string)b["cd_cpf"],
                carteiras = comCarteira ? string.Join(", ", Carteiras(b)) : null,
            }).ToList());
        });

        Identidade.Rota(servidor, "GET", "/sensedia/api/v1/Beneficiarios/([^/]+)", p =>
        {
            var b = beneficiarios.FirstOrDefault(x => Digitos((string)x["cd_cpf"]) == Digitos(Uri.UnescapeDataString(p.Rota.Groups[1].Value)));
            if (b == null) return Resposta.NaoEncontrado("BeneficiarioNaoEncontrado");
            var detalhes = b.DeepClone().AsObject();
            string carteira = p.Query["carteira"];
            if (!string.IsNullOrWhiteSpace(carteira))
            {
                var planos = detalhes["planos"].AsArray().Where(x => Digitos((string)x["carteiras"]?["numero"]) == Digitos(carteira)).Select(x => x.DeepClone());
                detalhes["planos"] = new JsonArray(planos.ToArray());
            }
            return Resposta.Json(detalhes.ToJsonString());
        });
    }

    private static List<string> Carteiras(JsonObject b) =>
        b["planos"].AsArray().Select(x => (string)x["carteiras"]?["numero"]).Where(x => !string.IsNullOrEmpty(x)).ToList();

    private static string Digitos(string texto) => new string((texto ?? "").Where(char.IsAsciiDigit).ToArray());
}
