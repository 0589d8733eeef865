/*
 * Fetches the current network location of a phone from version 1 of the API. The constructor
 * builds one AutenticacaoCliente from the credentials and hands it to a RestUtils.
 * LocalizacaoTelefones appends the phone number to the base address, makes an authenticated GET,
 * and deserializes the JSON into GtLocRespostaVO.
 */
using System;
using System.Text;
using System.Threading.Tasks;
using GtLocAPIClient.VO.V1;
using GtLocAPIClient.Utils.IDServerConfig;
using Newtonsoft.Json;

namespace GtLocAPIClient.Operacoes.V1
{
    public class OperacoesGtLoc
    {
        AutenticacaoCliente IdServerConfig { get; }
        RestUtils RestUtils { get; }
        string URI { get;  }

        public OperacoesGtLoc(CredenciaisCliente credenciaisCliente, string uri)
        {
            this.IdServerConfig = new AutenticacaoCliente(credenciaisCliente);
            this.URI = uri.TrimEnd(new char[] { '/' });
            this.RestUtils = new RestUtils(this.IdServerConfig);
        }

        //
        // Summary:
        //     Localiza coordenada atual nas redes de telefonia
        //
        // Returns:
        //     Coordenadas atuais do telefone
        public async Task<GtLocRespostaVO> LocalizacaoTelefones(GtLocEntradaVO gtlocEntradaVO)
        {
            string url = this.URI + "/api/v1/LocalizacaoTelefones/" + gtlocEntradaVO.Telefone;
            string output = await RestUtils.GetString(url);
            return JsonConvert.DeserializeObject<GtLocRespostaVO>(output);
        }
    }
}
