/*
 * Carries the phone number that is appended to the location request path.
 */
namespace GtLocAPIClient.VO.V1
{
    public class GtLocEntradaVO
    {
        public string Telefone { get; set; }
    }
}
