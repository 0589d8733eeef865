// Stand-in for HERE's Routing API v8 (https://router.hereapi.com/v8/routes, which 007's RouterHereV8 calls), under
// /here: GET /here/v8/routes?origin=lat,lon&destination=lat,lon&transportMode=car&return=summary[,typicalDuration]
// &apikey=... answers one route of one section. It is no road router: the length is the great-circle distance
// times a detour factor, driven at town speeds (with and without traffic). A missing apikey gives 401.
using System.Globalization;

public static class HereRoteamento
{
    private const double Desvio = 1.3;                       // road length per metre of straight line
    private const double VelocidadeLivre = 40 / 3.6;         // m/s without traffic (baseDuration)
    private const double FatorTransito = 1.25, FatorTipico = 1.1;

    public static void Registra(Servidor servidor)
    {
        servidor.Rota("GET", "/here/v8/routes", p =>
        {
            if (string.IsNullOrWhiteSpace(p.Query["apikey"]))
                return Resposta.Json(new { error = "Unauthorized", error_description = "apiKey invalid. apiKey not found." }, 401);
            if (!Ponto(p.Query["origin"], out var o) || !Ponto(p.Query["destination"], out var d) || p.Query["transportMode"] == null)
                return Resposta.Json(new { title = "Malformed request", status = 400 }, 400);
            var retorno = (p.Query["return"] ?? "").Split(',');
            int comprimento = (int)Math.Round(GeoAPI.Distancia(o.Lat, o.Lon, d.Lat, d.Lon) * Desvio);
            int semTransito = (int)Math.Round(comprimento / VelocidadeLivre);
            var resumo = new Dictionary<string, int> { ["duration"] = (int)Math.Round(semTransito * FatorTransito), ["length"] = comprimento, ["baseDuration"] = semTransito };
            if (retorno.Contains("typicalDuration")) resumo["typicalDuration"] = (int)Math.Round(semTransito * FatorTipico);
            var secao = new Dictionary<string, object> { ["id"] = Guid.NewGuid().ToString(), ["type"] = "vehicle" };
            if (retorno.Contains("summary")) secao["summary"] = resumo;
            return Resposta.Json(new { routes = new[] { new { id = Guid.NewGuid().ToString(), sections = new[] { secao } } } });
        });
    }

    private static bool Ponto(string texto, out (double Lat, double Lon) ponto)
    {
        var partes = (texto ?? "").Split(',');
        ponto = default;
        if (partes.Length != 2 || !double.TryParse(partes[0], NumberStyles.Float, CultureInfo.InvariantCulture, out double lat)
            || !double.TryParse(partes[1], NumberStyles.Float, CultureInfo.InvariantCulture, out double lon)) return false;
        ponto = (lat, lon);
        return true;
    }
}
