// Phone-location API stand-in (005_GtLocAPIClient): GET /gtloc/api/v1/LocalizacaoTelefones/{telefone} answers, to
// a bearer token of the identity server, the latest position that dados/gtloc.json holds for that phone, or 404.
public static class GtLoc
{
    public static void Registra(Servidor servidor)
    {
        var posicoes = servidor.Dados("gtloc.json").AsArray();
        Identidade.Rota(servidor, "GET", "/gtloc/api/v1/LocalizacaoTelefones/(?<telefone>[^/]+)", p =>
        {
            string telefone = Uri.UnescapeDataString(p.Rota.Groups["telefone"].Value);
            var posicao = posicoes.Where(x => (string)x["Telefone"] == telefone).MaxBy(x => (DateTime)x["Datahora"]);
            return posicao == null ? Resposta.NaoEncontrado($"Telefone {telefone} não localizado.") : Resposta.Json(posicao.ToJsonString());
        });
    }
}
