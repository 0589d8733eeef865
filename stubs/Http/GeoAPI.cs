// Stand-in for the GeoAPI geocoding service that stubs/GeoAPIClient calls, under /geoapi: GET
// /geoapi/api/v1/Georreferencia finds the address of the query (Logradouro, Numeral, Bairro, Cidade, Estado)
// among the addresses of dados/geoapi.json, and GET /geoapi/api/v1/GeorreferenciaReversa gives the nearest one
// to a point (Latitude, Longitude); bearer tokens come from Identidade.
using System.Globalization;
using System.Text.Json.Nodes;

public static class GeoAPI
{
    // Quality in eGPSQualidade's numbering: the street and number found, the street only, the town only.
    private const int Exato = 3, Proximo = 2, Impreciso = 1;
    // A reverse lookup answers with an address no farther than this from the point.
    private const double RaioReversoMetros = 2000;

    public static void Registra(Servidor servidor)
    {
        var enderecos = servidor.Dados("geoapi.json").AsArray().Select(e => e.AsObject()).ToList();

        Identidade.Rota(servidor, "GET", "/geoapi/api/v1/Georreferencia", p =>
        {
            var cidade = enderecos.Where(e => Igual(e["Cidade"], p.Query["Cidade"]) && Igual(e["Estado"], p.Query["Estado"])).ToList();
            var rua = cidade.Where(e => Igual(e["Logradouro"], p.Query["Logradouro"])).ToList();
            var numero = rua.Where(e => Igual(e["Numeral"], p.Query["Numeral"])).ToList();
            // The district, when given, picks among equal street names of the town.
            if (rua.Any(e => Igual(e["Bairro"], p.Query["Bairro"]))) rua = rua.Where(e => Igual(e["Bairro"], p.Query["Bairro"])).ToList();
            var (achados, qualidade) = numero.Count > 0 ? (numero, Exato) : rua.Count > 0 ? (rua, Proximo) : (cidade, Impreciso);
            if (achados.Count == 0) return Resposta.NaoEncontrado("EnderecoNaoEncontrado");
            return Resposta.Json(new
            {
                Latitude = achados.Average(e => (double)e["Latitude"]),
                Longitude = achados.Average(e => (double)e["Longitude"]),
                Qualidade = qualidade,
            });
        });

        Identidade.Rota(servidor, "GET", "/geoapi/api/v1/GeorreferenciaReversa", p =>
        {
            if (!double.TryParse(p.Query["Latitude"], NumberStyles.Float, CultureInfo.InvariantCulture, out double lat) ||
                !double.TryParse(p.Query["Longitude"], NumberStyles.Float, CultureInfo.InvariantCulture, out double lon))
                return Resposta.Texto("Latitude e Longitude: Valor inválido", 400);
            var perto = enderecos.MinBy(e => Distancia(lat, lon, (double)e["Latitude"], (double)e["Longitude"]));
            if (perto == null || Distancia(lat, lon, (double)perto["Latitude"], (double)perto["Longitude"]) > RaioReversoMetros)
                return Resposta.NaoEncontrado("EnderecoNaoEncontrado");
            return Resposta.Json(perto.ToJsonString());
        });
    }

    /// <summary>Great-circle distance in metres.</summary>
    public static double Distancia(double lat1, double lon1, double lat2, double lon2)
    {
        double r(double g) => g * Math.PI / 180;
        double a = Math.Pow(Math.Sin(r(lat2 - lat1) / 2), 2) + Math.Cos(r(lat1)) * Math.Cos(r(lat2)) * Math.Pow(Math.Sin(r(lon2 - lon1) / 2), 2);
        return 2 * 6371000 * Math.Asin(Math.Sqrt(a));
    }

    private static bool Igual(JsonNode valor, string pesquisa) =>
        pesquisa != null && Servidor.SemAcentos((string)valor) == Servidor.SemAcentos(pesquisa.Trim());
}
