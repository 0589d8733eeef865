// Postal-address API stand-in (003_CorreiosUtils): GET /correios/api/v1/{UFs|Municipios|Bairros|Logradouros}
// answers, to a bearer token of the identity server, from dados/correios.json (states, localities, neighbourhoods,
// streets), filtered on the query parameters that the client sends (the search options' properties by name).
using System.Text.Json.Nodes;

public static class Correios
{
    public static void Registra(Servidor servidor)
    {
        var dados = servidor.Dados("correios.json");
        var ufs = dados["UFs"].AsArray().Select(s => new JsonObject { ["Sigla"] = (string)s }).ToList();
        // A locality is the municipality itself (same name) or one of its districts.
        var municipios = dados["Localidades"].AsArray().Select(l => new JsonObject
        {
            ["CEP"] = (string)l["CEP"], ["CodigoMunicipio"] = (int)l["CodigoMunicipio"], ["CodigoLocalidade"] = (int)l["CodigoLocalidade"],
            ["Nome"] = (string)l["Municipio"], ["NomeLocalidade"] = (string)l["Nome"], ["UF"] = (string)l["UF"],
        }).ToList();
        var bairros = dados["Bairros"].AsArray().Select(b =>
        {
            var l = municipios.First(m => (int)m["CodigoLocalidade"] == (int)b["CodigoLocalidade"]);
            return new JsonObject
            {
                ["CodigoBairro"] = (int)b["CodigoBairro"], ["CodigoLocalidade"] = (int)l["CodigoLocalidade"], ["CodigoMunicipio"] = (int)l["CodigoMunicipio"],
                ["Municipio"] = (string)l["Nome"], ["Nome"] = (string)b["Nome"], ["NomeLocalidade"] = (string)l["NomeLocalidade"], ["UF"] = (string)l["UF"],
            };
        }).ToList();
        var logradouros = dados["Logradouros"].AsArray().Select(r =>
        {
            var b = bairros.First(x => (int)x["CodigoBairro"] == (int)r["CodigoBairro"]);
            return new JsonObject
            {
                ["Bairro"] = (string)b["Nome"], ["CEP"] = (string)r["CEP"], ["CodigoBairro"] = (int)b["CodigoBairro"],
                ["CodigoLocalidade"] = (int)b["CodigoLocalidade"], ["CodigoMunicipio"] = b["CodigoMunicipio"].ToString(),
                ["Municipio"] = (string)b["Municipio"], ["Nome"] = (string)r["Nome"], ["NomeLocalidade"] = (string)b["NomeLocalidade"],
                ["Tipo"] = (string)r["Tipo"], ["UF"] = (string)b["UF"],
            };
        }).ToList();

        Identidade.Rota(servidor, "GET", "/correios/api/v1/UFs", p => Pesquisa(p, ufs));
        Identidade.Rota(servidor, "GET", "/correios/api/v1/Municipios", p => Pesquisa(p, p.Query["SomenteMunicipios"]?.ToLower() == "true"
            ? municipios.Where(m => (string)m["Nome"] == (string)m["NomeLocalidade"]) : municipios));
        Identidade.Rota(servidor, "GET", "/correios/api/v1/Bairros", p => Pesquisa(p, bairros));
        Identidade.Rota(servidor, "GET", "/correios/api/v1/Logradouros", p => Pesquisa(p, logradouros));
    }

    // Each query parameter that names a field of the records filters on it: Nome and NomeLocalidade by part of
    // the name (case and accents aside), the others by equal value. Options that fail the same checks as the
    // client's Valida() get 400 with the message.
    private static Resposta Pesquisa(Pedido p, IEnumerable<JsonObject> registros)
    {
        string cep = p.Query["CEP"], limite = p.Query["LimiteRegistros"];
        if (!string.IsNullOrWhiteSpace(cep) && !(cep.Length == 8 && cep.All(char.IsAsciiDigit)))
            return Resposta.Texto("CEP: Valor inválido", 400);
        if (limite != null && !(int.TryParse(limite, out int maximo) && maximo > 0))
            return Resposta.Texto("LimiteRegistros: Valor inválido", 400);
        foreach (var chave in p.Query.AllKeys.Where(k => k != null))
        {
            string valor = p.Query[chave];
            registros = registros.Where(r => !r.ContainsKey(chave) || (chave.StartsWith("Nome")
                ? Servidor.SemAcentos(r[chave].ToString()).Contains(Servidor.SemAcentos(valor))
                : string.Equals(r[chave].ToString(), valor, StringComparison.OrdinalIgnoreCase)));
        }
        return Resposta.Json(registros.Take(limite == null ? int.MaxValue : int.Parse(limite)).ToList());
    }
}
