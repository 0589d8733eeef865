/*
 * Reads single parameter values by id from a REST API. The response body is parsed into a Boolean
 * or an Int32, or returned as text.
 */
using System;
using Newtonsoft.Json;
using RedeAssistencial.Utils.IDServerConfig;

namespace RedeAssistencial.Operacoes.V1
{
    public class OperacoesParametro
    {
        private AutenticacaoCliente IdServerConfig { get; }
        private RestUtils RestUtils { get; }
        private String URI { get; }

        public OperacoesParametro(CredenciaisCliente credenciaisCliente, String uri)
        {
            IdServerConfig = new AutenticacaoCliente(credenciaisCliente);
            URI = uri;
            RestUtils = new RestUtils(IdServerConfig);
        }

        public Boolean CarregaValorBoleano(Guid Id)
        {
            var result = RestUtils.GetString($"{URI}/api/v1/Parametros/ValorBoleano/{Id}").Result;
            // Boolean.Parse accepts "true" or "false" in any letter case and throws
            // FormatException for anything else.
            return Boolean.Parse(result);
        }

        public Int32 CarregaValorInteiro(Guid Id)
        {
            var result = RestUtils.GetString($"{URI}/api/v1/Parametros/ValorInteiro/{Id}").Result;
            // Int32.Parse throws FormatException for non-numeric text and OverflowException past
            // 2147483647, for example on "2147483648".
            return Int32.Parse(result);
        }

        public String CarregaValorTexto(Guid Id)
        {
            // The body is returned as-is, without passing through JsonConvert.
            return RestUtils.GetString($"{URI}/api/v1/Parametros/ValorTexto/{Id}").Result;
        }
    }
}
