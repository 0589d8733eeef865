// Stand-in for the CNES API (national registry of health establishments) that stubs/Cnes calls, under /cnes:
// GET /cnes/api/v1/EstabelecimentosSaude/{cnes} answers from dados/cnes.json; bearer tokens from Identidade.
public static class Cnes
{
    public static void Registra(Servidor servidor)
    {
        var estabelecimentos = servidor.Dados("cnes.json").AsArray();
        Identidade.Rota(servidor, "GET", "/cnes/api/v1/EstabelecimentosSaude/([^/]+)", p =>
        {
            var es = estabelecimentos.FirstOrDefault(e => (string)e["Cnes"] == p.Rota.Groups[1].Value);
            return es == null ? Resposta.NaoEncontrado("EstabelecimentoSaudeNaoEncontrado") : Resposta.Json(es.ToJsonString());
        });
    }
}
