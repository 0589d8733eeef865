// Stand-in for the GeoAPI client library (GeoAPIClient), which can't be had here: only the two calls of
// 007_EVTADOR/src/GeocoderGeoAPI.vb, built like 005_GtLocAPIClient on the token and REST classes of
// 003_CorreiosUtils.
using System.Globalization;
using System.Web;
using Correios.Operacoes;
using GeoAPIClient.Utils.IDServerConfig;
using GeoAPIClient.VO.V1;
using Newtonsoft.Json;

namespace GeoAPIClient.Operacoes.V1
{
    /// <summary>
    /// Entry point for the geocoding API. Each instance has its own authentication and HTTP client,
    /// while the token cache is shared.
    /// </summary>
    public class OperacoesGeo
    {
        RestUtils RestUtils { get; }
        string URI { get; }

        public OperacoesGeo(CredenciaisCliente credenciaisCliente, string uri)
        {
            // Trailing slashes are stripped so the path joins with one slash. uri must not be null.
            this.URI = uri.TrimEnd(new char[] { '/' });
            this.RestUtils = new RestUtils(new Correios.Utils.IDServerConfig.AutenticacaoCliente(credenciaisCliente));
        }

        //
        // Summary:
        //     Localiza a coordenada de um endereco
        //
        // Returns:
        //     Latitude, longitude e qualidade da posicao
        public GeoRespostaVO Georreferencia(GeoEntradaVO geoEntradaVO)
        {
            // Blocks on Result: an HTTP failure surfaces as an AggregateException around the
            // HttpRequestException of RestUtils.
            string output = RestUtils.GetString(this.URI + "/api/v1/Georreferencia" + RestUtils.QueryString(geoEntradaVO)).Result;
            return JsonConvert.DeserializeObject<GeoRespostaVO>(output);
        }

        //
        // Summary:
        //     Localiza o endereco de uma coordenada
        //
        // Returns:
        //     Endereco mais proximo da coordenada
        public GeoRevRespostaVO GeorreferenciaReversa(GeoRevEntradaVO geoRevEntradaVO)
        {
            // The coordinates are written with a point whatever the current culture.
            string url = string.Format(CultureInfo.InvariantCulture, "{0}/api/v1/GeorreferenciaReversa?Latitude={1}&Longitude={2}&InfoSolicitante={3}",
                this.URI, geoRevEntradaVO.Latitude, geoRevEntradaVO.Longitude, HttpUtility.UrlEncode(geoRevEntradaVO.InfoSolicitante));
            string output = RestUtils.GetString(url).Result;
            return JsonConvert.DeserializeObject<GeoRevRespostaVO>(output);
        }
    }
}
