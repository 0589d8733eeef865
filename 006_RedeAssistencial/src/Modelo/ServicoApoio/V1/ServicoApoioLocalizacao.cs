using System;
using RedeAssistencial.Excecoes;
using RedeAssistencial.Utils;

namespace RedeAssistencial.Modelo.ServicoApoio.V1
{
    /// <summary>
    /// Representa a localização de um serviço de apoio.
    /// </summary>
    public class ServicoApoioLocalizacao
    {
        /// <summary>
        /// Identificador único.
        /// </summary>
        public Guid? Id { get; set; }

        /// <summary>
        /// Identificador do serviço de apoio.
        /// </summary>
        public Guid? IdServicoApoio { get; set; }

        /// <summary>
        /// Identificador da região administrativa.
        /// </summary>
        public Guid? IdRegiaoAdministrativa { get; set; }

        /// <summary>
        /// Código ANSI do bairro.
        /// </summary>
        public int? Bairro { get; set; }

        /// <summary>
        /// Código ANSI do município.
        /// </summary>
        public int? Municipio { get; set; }

        /// <summary>
        /// Sigla da unidade federativa.
        /// </summary>
        public string Uf { get; set; }

        /// <summary>
        /// Método que verifica a validade das propriedades
        /// da classe.
        /// </summary>
        /// <param name="stringLocalizer">Localizador de recursos</param>
        public void Valida(StringProvider stringLocalizer)
        {
            var validador = new Validador(stringLocalizer);
            validador.Obrigatorio(Id,
                PropertyHelper.ClassAndPropertyName<Guid?>(() => Id));
            validador.Obrigatorio(IdServicoApoio,
                PropertyHelper.ClassAndPropertyName<Guid?>(() => IdServicoApoio));

            // The exact length of 2 for Uf is checked before the location rules below, regardless
            // of which form of location is used.
            validador.TamanhoExato(Uf,
                PropertyHelper.ClassAndPropertyName<string>(() => Uf), 2);

            // condicaoOk ends true only when exactly one form of location is given: either a
            // region id, or the Uf, Municipio and Bairro group.
            var condicaoOk = false;

            if (IdRegiaoAdministrativa != null)
            {
                /*
                 * Se foi informado IdRegiaoAdministrativa não deve Municipio ou
                 * Bairro, e obrigatoriamente a AK deve estar correta
                 */
                condicaoOk = true;
            }

            // Any one of Uf, Municipio or Bairro selects the second form. An Uf that is only
            // whitespace counts as absent.
            if (!string.IsNullOrWhiteSpace(Uf) || Municipio.HasValue || Bairro.HasValue)
            {
                /*
                 * Se foi informado Uf ou Municipio ou Bairro, não pode ter informado
                 * IdRegiaoAdministrativa e obrigatoriamente a AK deve estar correta
                 */

                if (condicaoOk)
                {
                    // Giving a region id together with Uf, Municipio or Bairro fails with the same
                    // message as giving no location at all.
                    throw new ValidacaoException(stringLocalizer["ServicoApoioLocalizacaoAKIncorreta"]);
                }

                condicaoOk = true;

                // The group forms a chain: Bairro needs Municipio, and Municipio needs Uf. A
                // two-letter Uf on its own is accepted, and Municipio without Uf throws.
                if (Bairro.HasValue)
                {
                    /*
                     * Se foi informado Bairro deve ser informado o Municipio
                     */

                    if (!Municipio.HasValue)
                    {
                        throw new ValidacaoException(stringLocalizer["ServicoApoioLocalizacaoBairroSemMunicipio"]);
                    }
                }

                if (Municipio.HasValue && string.IsNullOrWhiteSpace(Uf))
                {
                    /*
                     * Se foi informado Municipio deve ser informado a Uf
                     */

                    throw new ValidacaoException(stringLocalizer["ServicoApoioLocalizacaoMunicipioSemUF"]);
                }
            }

            // condicaoOk is still false here only when neither the region id nor any of Uf,
            // Municipio or Bairro was set.
            if (!condicaoOk)
            {
                throw new ValidacaoException(stringLocalizer["ServicoApoioLocalizacaoAKIncorreta"]);
            }
        }
    }
}
