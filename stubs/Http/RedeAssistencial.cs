// Stand-in for the health-network API that 006_RedeAssistencial calls, under /rede/api/v1: network parameters,
// patient referral search, restrictions, referrals, specialties, accreditations and their groups (stored as they
// are posted), support services, establishment names, entry doors and age bands. It starts from
// dados/redeassistencial.json; bearer tokens come from Identidade. A search takes the options' query string:
// Prop=valor keeps equal values (a repeated key: any of them), PropI / PropF a range, Props (plural) any of the
// values of Prop, paged by Pagina and RegistrosPorPagina; a filter that names no field of the entity is not applied.
using System.Collections.Specialized;
using System.Globalization;
using System.Text.Json;
using System.Text.Json.Nodes;

public static class RedeAssistencial
{
    private const string Api = "/rede/api/v1/";
    private const string Id = "([0-9a-fA-F-]{36})";
    private static JsonObject dados;

    public static void Registra(Servidor servidor)
    {
        dados = servidor.Dados("redeassistencial.json").AsObject();

        Rota(servidor, "GET", "Parametros/(ValorBoleano|ValorInteiro|ValorTexto)/" + Id, p =>
            Busca("Parametros", p.Rota.Groups[2].Value)?[p.Rota.Groups[1].Value] is JsonNode valor
                ? Resposta.Texto(valor.ToString()) : Resposta.NaoEncontrado("ParametroNaoEncontrado"));

        foreach (var (lista, naoEncontrado) in new[] { ("Restricoes", "RestricaoNaoEncontrada"),
                     ("Encaminhamentos", "EncaminhamentoNaoEncontrado"), ("Especialidades", "EspecialidadeNaoEncontrada"),
                     ("Habilitacoes", "HabilitacaoNaoEncontrada"), ("HabilitacoesGrupos", "HabilitacaoGrupoNaoEncontrado") })
            Cadastro(servidor, lista, naoEncontrado);

        Rota(servidor, "GET", "Restricoes/Completo/" + Id, p => Busca("Restricoes", p.Rota.Groups[1].Value) is JsonNode r
            ? Resposta.Json(new
            {
                Restricao = r,
                EsEquipamento = Busca("ESEquipamentos", r["IdEsEquipamento"]),
                EsPortaEntrada = Busca("ESPortasEntrada", r["IdEsPortaEntrada"]),
                Habilitacao = Busca("Habilitacoes", r["IdHabilitacao"]),
            })
            : Resposta.NaoEncontrado("RestricaoNaoEncontrada"));
        Rota(servidor, "GET", "Encaminhamentos/Completo", p => Resposta.Json(Pesquisa("Encaminhamentos", p.Query).Select(EncaminhamentoCompleto)));
        Rota(servidor, "GET", "Encaminhamentos/Completo/" + Id, p => Busca("Encaminhamentos", p.Rota.Groups[1].Value) is JsonNode e
            ? Resposta.Json(EncaminhamentoCompleto(e)) : Resposta.NaoEncontrado("EncaminhamentoNaoEncontrado"));

        Rota(servidor, "GET", "Referencias/Paciente", p =>
        {
            var agora = DateTime.UtcNow;
            var referencias = Lista("Referencias").Where(r => Atende(p.Query, CampoReferencia(r))).Select(r =>
            {
                var detalhe = r["PactuacaoDetalhe"];
                var cnes = (string)detalhe["Cnes"];
                return new
                {
                    Pactuacao = r["Pactuacao"],
                    PactuacaoDetalhe = detalhe,
                    Especialidade = Busca("Especialidades", detalhe["IdEspecialidade"]),
                    Habilitacao = Busca("Habilitacoes", detalhe["IdHabilitacao"]),
                    HabilitacaoGrupo = Busca("HabilitacoesGrupos", detalhe["IdHabilitacaoGrupo"]),
                    Complexidade = r["Complexidade"],
                    FaixasEtarias = r["FaixasEtarias"],
                    PortasEntrada = Lista("ESPortasEntrada").Where(pe => (string)pe["Cnes"] == cnes && (bool?)pe["Ativo"] == true)
                        .Select(pe => new { Id = pe["Id"], Nome = pe["Nome"], UltimoEncaminhamento = UltimoEncaminhamento("IdEsPortaEntrada", (string)pe["Id"]) }),
                    UltimoEncaminhamento = UltimoEncaminhamento("CnesDestino", cnes),
                    NomeES = NomeES(cnes),
                    // The strongest restriction in force on the establishment; none gives null.
                    NivelRestricao = Lista("Restricoes").Where(x => (string)x["Cnes"] == cnes && x["RemocaoManual"] == null
                        && (DateTime?)x["Criacao"] <= agora && agora < (DateTime?)x["PrevisaoFim"]).Max(x => (int?)x["NivelRestricao"]),
                };
            }).ToList();
            return Resposta.Json(new { Referencias = referencias, HorarioPesquisa = agora });
        });

        // One row per contact of each support service; MunicipioAtendido and UFAtendida match its locations.
        Rota(servidor, "GET", "ServicosApoio/AgendaContato", p => Resposta.Json(
            (from s in Lista("ServicosApoio")
             where p.Query["MunicipioAtendido"] == null || s["Localizacoes"].AsArray().Any(l => Compara(l["Municipio"], p.Query["MunicipioAtendido"]) == 0)
             where p.Query["UFAtendida"] == null || s["Localizacoes"].AsArray().Any(l => Compara(l["Uf"], p.Query["UFAtendida"]) == 0)
             let servico = s["ServicoApoio"]
             from c in s["Contatos"].AsArray()
             select JsonSerializer.SerializeToNode(new
             {
                 IdServicoApoio = servico["Id"],
                 IdServicoApoioContato = c["Contato"]["Id"],
                 IdServicoApoioTipo = servico["IdServicoApoioTipo"],
                 Bairro = servico["Bairro"],
                 Contato = c["Contato"]["Nome"],
                 Municipio = servico["Municipio"],
                 Nome = servico["Nome"],
                 Telefone = c["Contato"]["Telefone"],
                 Tipo = s["Tipo"]["Nome"],
             })).Where(x => Atende(p.Query, Campo(x))).ToList()));
        Rota(servidor, "GET", "ServicosApoio/Completo/" + Id, p =>
            Lista("ServicosApoio").FirstOrDefault(s => Compara(s["ServicoApoio"]["Id"], p.Rota.Groups[1].Value) == 0) is JsonNode s
                ? Resposta.Json(s.ToJsonString()) : Resposta.NaoEncontrado("ServicoApoioNaoEncontrado"));

        foreach (var lista in new[] { "ServicoApoioTipos", "ESNomes", "ESPortasEntrada", "FaixasEtarias" })
            Rota(servidor, "GET", lista, p => Resposta.Json(Pesquisa(lista, p.Query)));
    }

    /// <summary>Search, load by id, insert, update and remove of an entity stored as it is posted.</summary>
    private static void Cadastro(Servidor servidor, string lista, string naoEncontrado)
    {
        Rota(servidor, "GET", lista, p => Resposta.Json(Pesquisa(lista, p.Query)));
        Rota(servidor, "GET", lista + "/" + Id, p => Busca(lista, p.Rota.Groups[1].Value) is JsonNode x
            ? Resposta.Json(x.ToJsonString()) : Resposta.NaoEncontrado(naoEncontrado));
        Rota(servidor, "POST", lista, p =>
        {
            var novo = JsonNode.Parse(p.Corpo).AsObject();
            novo["Id"] ??= Guid.NewGuid().ToString();
            if (Busca(lista, novo["Id"]) != null) return Resposta.Texto("Conflict", 409);
            novo["xmin"] = 1u;
            Lista(lista).Add(novo);
            return Resposta.Json(novo.ToJsonString());
        });
        Rota(servidor, "PUT", lista, p =>
        {
            var novo = JsonNode.Parse(p.Corpo).AsObject();
            var antigo = Busca(lista, novo["Id"]);
            if (antigo == null) return Resposta.NaoEncontrado(naoEncontrado);
            novo["xmin"] = ((uint?)antigo["xmin"] ?? 0) + 1;
            Lista(lista)[Lista(lista).IndexOf(antigo)] = novo;
            return Resposta.Json(novo.ToJsonString());
        });
        Rota(servidor, "DELETE", lista, p =>
        {
            var antigo = Busca(lista, JsonNode.Parse(p.Corpo)["Id"]);
            if (antigo == null) return Resposta.NaoEncontrado(naoEncontrado);
            Lista(lista).Remove(antigo);
            return Resposta.Json(antigo.ToJsonString());
        });
    }

    private static void Rota(Servidor servidor, string metodo, string caminho, Func<Pedido, Resposta> tratador) =>
        Identidade.Rota(servidor, metodo, Api + caminho, tratador);

    private static JsonArray Lista(string nome) => dados[nome]?.AsArray() ?? (JsonArray)(dados[nome] = new JsonArray());

    private static JsonNode Busca(string lista, object id) =>
        id == null ? null : Lista(lista).FirstOrDefault(x => string.Equals((string)x["Id"], id.ToString(), StringComparison.OrdinalIgnoreCase));

    private static List<JsonNode> Pesquisa(string lista, NameValueCollection query)
    {
        var itens = Lista(lista).Where(x => Atende(query, Campo(x)));
        if (int.TryParse(query["RegistrosPorPagina"], out var porPagina))
            itens = itens.Skip(((int.TryParse(query["Pagina"], out var pagina) ? pagina : 1) - 1) * porPagina).Take(porPagina);
        return itens.ToList();
    }

    private static object EncaminhamentoCompleto(JsonNode e) => new
    {
        Encaminhamento = e,
        PortaEntrada = Busca("ESPortasEntrada", e["IdEsPortaEntrada"]),
        Especialidade = Busca("Especialidades", e["IdEspecialidade"]),
        Habilitacao = Busca("Habilitacoes", e["IdHabilitacao"]),
        HabilitacaoGrupo = Busca("HabilitacoesGrupos", e["IdHabilitacaoGrupo"]),
        ESNomeCentral = NomeES((string)e["CnesCentral"]),
        ESNomeOrigem = NomeES((string)e["CnesOrigem"]),
        ESNomeDestino = NomeES((string)e["CnesDestino"]),
    };

    private static string NomeES(string cnes) => (string)Lista("ESNomes").FirstOrDefault(n => (string)n["Cnes"] == cnes)?["Nome"];

    private static DateTime? UltimoEncaminhamento(string campo, string valor) =>
        Lista("Encaminhamentos").Where(e => (string)e[campo] == valor).Max(e => (DateTime?)e["HorarioEncaminhamento"]);

    /// <summary>The field of an item by name: whether the item has it, and its value.</summary>
    private static Func<string, (bool, JsonNode)> Campo(JsonNode x) => nome => (x.AsObject().TryGetPropertyValue(nome, out var v), v);

    /// <summary>A referral is searched by the fields of its agreement detail and its complexity.</summary>
    private static Func<string, (bool, JsonNode)> CampoReferencia(JsonNode r) => nome => nome switch
    {
        "IdsEspecialidade" => (true, r["PactuacaoDetalhe"]["IdEspecialidade"]),
        "IdsHabilitacao" => (true, r["PactuacaoDetalhe"]["IdHabilitacao"]),
        "IdsHabilitacaoGrupo" => (true, r["PactuacaoDetalhe"]["IdHabilitacaoGrupo"]),
        "IdComplexidade" => (true, r["Complexidade"]?["Id"]),
        _ => Campo(r["PactuacaoDetalhe"])(nome),
    };

    private static bool Atende(NameValueCollection query, Func<string, (bool, JsonNode)> campo)
    {
        foreach (var chave in query.AllKeys.Where(k => k != null && k != "Pagina" && k != "RegistrosPorPagina"))
        {
            var valores = query.GetValues(chave);
            var (existe, valor) = campo(chave);
            var regra = '=';
            if (!existe && "IFs".Contains(chave[^1]))
            {
                (existe, valor) = campo(chave[..^1]);
                regra = chave[^1];
            }
            if (!existe) continue;
            if (valor == null) return false;
            if (regra == 'I' ? Compara(valor, valores[0]) < 0
                : regra == 'F' ? Compara(valor, valores[0]) > 0
                : !valores.Any(v => Compara(valor, v) == 0)) return false;
        }
        return true;
    }

    /// <summary>Compares as numbers, else as dates (the client writes them in the invariant culture), else as text.</summary>
    private static int Compara(JsonNode valor, string texto)
    {
        var s = valor?.ToString() ?? "";
        var cultura = CultureInfo.InvariantCulture;
        if (double.TryParse(s, NumberStyles.Float, cultura, out var a) && double.TryParse(texto, NumberStyles.Float, cultura, out var b))
            return a.CompareTo(b);
        if (DateTime.TryParse(s, cultura, DateTimeStyles.None, out var d) && DateTime.TryParse(texto, cultura, DateTimeStyles.None, out var e))
            return d.CompareTo(e);
        return string.Compare(s, texto, StringComparison.OrdinalIgnoreCase);
    }
}
