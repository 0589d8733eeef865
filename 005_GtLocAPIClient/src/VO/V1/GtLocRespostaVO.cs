using System;

namespace GtLocAPIClient.VO.V1
{
    /// <summary>
    /// Location result read from the service's JSON. Id is nullable, so it stays null when absent.
    /// Other absent fields keep their defaults (zero, DateTime.MinValue).
    /// </summary>
    public class GtLocRespostaVO
    {
        //
        // Summary:
        //     codigo usado para identificar esta localizacao
        public Guid? Id { get; set; }

        //
        // Summary:
        //     telefone que ja foi localizado
        public string Telefone { get; set; }

        //
        // Summary:
        //     data e hora em que a localizacao foi registrada
        public DateTime Datahora { get; set; }

        //
        // Summary:
        //     latitude do local de localizacao
        public double Latitude { get; set; }

        //
        // Summary:
        //     longitude do local de localizacao
        public double Longitude { get; set; }

        //
        // Summary:
        //     raio em torno da coordenada em que se pode supor que o telefone esteja
        public decimal Raio { get; set; }
    }
}
