using RedeAssistencial.Utils.IDServerConfig;

namespace RedeAssistencial.Operacoes
{
    /// <summary>
    /// GET, POST, PUT and DELETE with the bearer token, and the query string of an options object, as
    /// for the postal client.
    /// </summary>
    public class RestUtils : Correios.Operacoes.RestUtils
    {
        public RestUtils(AutenticacaoCliente idServerConfig) : base(idServerConfig) { }
    }
}
