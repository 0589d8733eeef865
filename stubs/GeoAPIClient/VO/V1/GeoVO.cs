// Stand-in for the GeoAPI client library (GeoAPIClient), which can't be had here: the entry and answer
// objects that 007_EVTADOR/src/GeocoderGeoAPI.vb fills and reads.
namespace GeoAPIClient.VO.V1
{
    /// <summary>
    /// Address to geocode. Every property goes into the query string as it stands.
    /// </summary>
    public class GeoEntradaVO
    {
        public string Logradouro { get; set; }
        public string Numeral { get; set; }
        public string Bairro { get; set; }
        public string Cidade { get; set; }
        public string Estado { get; set; }
        public string Pais { get; set; }

        //
        // Summary:
        //     nome e versao do programa que faz a consulta
        public string InfoSolicitante { get; set; }
    }

    public class GeoRespostaVO
    {
        public double Latitude { get; set; }
        public double Longitude { get; set; }

        //
        // Summary:
        //     qualidade da posicao, na numeracao de eGPSQualidade (0 desconhecido, 1 impreciso, 2 proximo,
        //     3 exato); null quando o servico nao a informa
        public int? Qualidade { get; set; }
    }

    /// <summary>
    /// Coordinates to turn back into an address.
    /// </summary>
    public class GeoRevEntradaVO
    {
        public double Latitude { get; set; }
        public double Longitude { get; set; }
        public string InfoSolicitante { get; set; }
    }

    public class GeoRevRespostaVO
    {
        public string Logradouro { get; set; }
        public string Numeral { get; set; }
        public string Bairro { get; set; }
        public string Cidade { get; set; }
        public string Estado { get; set; }
        public string Pais { get; set; }
        public double Latitude { get; set; }
        public double Longitude { get; set; }
    }
}
