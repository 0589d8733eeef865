using System;
using RedeAssistencial.Utils;

namespace RedeAssistencial.Modelo.Restricao.V1
{
    /// <summary>
    /// Representa uma restrição.
    /// </summary>
    public class Restricao
    {
        /// <summary>
        /// Enum que representa os tipos de restrição.
        /// </summary>
        public enum TiposRestricao
        {
            /// <summary>
            /// The members are numbered 1 to 5 in declaration order, and TipoRestricao stores these
            /// integers. Reordering or inserting members changes the meaning of values already
            /// stored.
            /// </summary>
            ES = 1,
            Habilitacao ,
            PortaEntrada,
            Equipamento,
            RH
        }

        /// <summary>
        /// Enum que representa os níveis de restrição.
        /// </summary>
        public enum NiveisRestricao
        {
            /// <summary>
            /// Restrito is 1 and Bloqueado is 2. NivelRestricao stores these integers, so the
            /// numbering must not change.
            /// </summary>
            Restrito = 1,
            Bloqueado
        }

        /// <summary>
        /// Identificador único.
        /// </summary>
        public Guid? Id { get; set; }

        /// <summary>
        /// Sigla do cliente de origem.
        /// </summary>
        public string ClienteOrigem { get; set; }

        /// <summary>
        /// Propriedade não utilizada, utilizada para controle de
        /// concorrência.
        /// </summary>
        public uint xmin
        {
            get;
            set;
        }

        /// <summary>
        /// CNES do estabelecimento de saúde reportado pelo cliente
        /// de origem.
        /// </summary>
        public string Cnes { get; set; }

        /// <summary>
        /// Texto com a justificativa para a existência da restrição.
        /// </summary>
        public string Justificativa { get; set; }

        /// <summary>
        /// Texto com a justificativa para a remoção manual da restrição.
        /// </summary>
        public string JustificativaRemocaoManual { get; set; }

        /// <summary>
        /// Nome do cliente de origem.
        /// </summary>
        public string NomeClienteOrigem { get; set; }

        /// <summary>
        /// Nome do usuário que criou a restrição.
        /// </summary>
        public string NomeUsuarioCriacao { get; set; }

        /// <summary>
        /// Nome do usuário que removeu manualmente a restrição.
        /// </summary>
        public string NomeUsuarioRemocaoManual { get; set; }

        /// <summary>
        /// Horário UTC de criação da restrição.
        /// </summary>
        public DateTime? Criacao { get; set; }

        /// <summary>
        /// Horário UTC de previsão de finalização da restrição.
        /// </summary>
        public DateTime? PrevisaoFim { get; set; }

        /// <summary>
        /// Horário UTC de remoção manual da restrição.
        /// </summary>
        public DateTime? RemocaoManual { get; set; }

        /// <summary>
        /// Identificador do recurso de estabelecimento de saúde que gerou
        /// a restrição.
        /// </summary>
        public Guid? IdEsEquipamento { get; set; }

        /// <summary>
        /// Identificador da porta de entrada de estabelecimento de saúde
        /// que gerou a restrição.
        /// </summary>
        public Guid? IdEsPortaEntrada { get; set; }

        /// <summary>
        /// Identificador da habilitação que gerou a restrição.
        /// </summary>
        public Guid? IdHabilitacao { get; set; }

        /// <summary>
        /// Identificador da conta do usuário que gerou a restrição.
        /// </summary>
        public Guid? IdUsuarioCriacao { get; set; }

        /// <summary>
        /// Identificador da conta do usuário que removeu manualmente a restrição.
        /// </summary>
        public Guid? IdUsuarioRemocaoManual { get; set; }

        /// <summary>
        /// Indica se a restrição é restrita ou bloqueada.
        /// </summary>
        public int? NivelRestricao { get; set; }

        /// <summary>
        /// Indica o tipo da restrição.
        /// </summary>
        public int? TipoRestricao { get; set; }

        /// <summary>
        /// Copia as propriedades deste objeto.
        /// </summary>
        /// <param name="origem">Objeto de origem</param>
        public void CopiaPropriedades(Restricao origem)
        {
            // Every property is copied, including xmin, so the target takes on the source's
            // concurrency value. Any new property must also be added here, or copies will silently
            // lose it.
            this.Id = origem.Id;
            this.ClienteOrigem = origem.ClienteOrigem;
            this.Cnes = origem.Cnes;
            this.Justificativa = origem.Justificativa;
            this.JustificativaRemocaoManual = origem.JustificativaRemocaoManual;
            this.NomeClienteOrigem = origem.NomeClienteOrigem;
            this.NomeUsuarioCriacao = origem.NomeUsuarioCriacao;
            this.NomeUsuarioRemocaoManual = origem.NomeUsuarioRemocaoManual;
            this.IdEsEquipamento = origem.IdEsEquipamento;
            this.IdEsPortaEntrada = origem.IdEsPortaEntrada;
            this.IdHabilitacao = origem.IdHabilitacao;
            this.IdUsuarioCriacao = origem.IdUsuarioCriacao;
            this.IdUsuarioRemocaoManual = origem.IdUsuarioRemocaoManual;
            this.Criacao = origem.Criacao;
            this.PrevisaoFim = origem.PrevisaoFim;
            this.RemocaoManual = origem.RemocaoManual;
            this.NivelRestricao = origem.NivelRestricao;
            this.TipoRestricao = origem.TipoRestricao;
            this.xmin = origem.xmin;
        }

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
            validador.Obrigatorio(Cnes,
                PropertyHelper.ClassAndPropertyName<string>(() => Cnes));
            validador.Obrigatorio(Criacao,
                PropertyHelper.ClassAndPropertyName<DateTime?>(() => Criacao));
            validador.Obrigatorio(PrevisaoFim,
                PropertyHelper.ClassAndPropertyName<DateTime?>(() => PrevisaoFim));
            validador.Obrigatorio(Justificativa,
                PropertyHelper.ClassAndPropertyName<string>(() => Justificativa));
            validador.Obrigatorio(NomeUsuarioCriacao,
                PropertyHelper.ClassAndPropertyName<string>(() => NomeUsuarioCriacao));
            validador.Obrigatorio(NivelRestricao,
                PropertyHelper.ClassAndPropertyName<int?>(() => NivelRestricao));
            validador.Obrigatorio(TipoRestricao,
                PropertyHelper.ClassAndPropertyName<int?>(() => TipoRestricao));

            validador.Tamanho(ClienteOrigem,
                PropertyHelper.ClassAndPropertyName<string>(() => ClienteOrigem), 1, 100);
            validador.Tamanho(Cnes,
                PropertyHelper.ClassAndPropertyName<string>(() => Cnes), 1, 7);
            validador.Tamanho(Justificativa,
                PropertyHelper.ClassAndPropertyName<string>(() => Justificativa), 1, 500);
            validador.Tamanho(JustificativaRemocaoManual,
                PropertyHelper.ClassAndPropertyName<string>(() => JustificativaRemocaoManual), 1, 500);
            validador.Tamanho(NomeClienteOrigem,
                PropertyHelper.ClassAndPropertyName<string>(() => NomeClienteOrigem), 1, 100);
            validador.Tamanho(NomeUsuarioCriacao,
                PropertyHelper.ClassAndPropertyName<string>(() => NomeUsuarioCriacao), 1, 100);
            validador.Tamanho(NomeUsuarioRemocaoManual,
                PropertyHelper.ClassAndPropertyName<string>(() => NomeUsuarioRemocaoManual), 1, 100);

            // The accepted values are read from the enums at run time. Adding an enum member
            // therefore widens what Dominio accepts without any change to this method.
            validador.Dominio(NivelRestricao,
                PropertyHelper.ClassAndPropertyName<int?>(() => NivelRestricao),
                Array.ConvertAll((int[])Enum.GetValues(typeof(NiveisRestricao)), Convert.ToInt32));
            validador.Dominio(TipoRestricao,
                PropertyHelper.ClassAndPropertyName<int?>(() => TipoRestricao),
                Array.ConvertAll((int[])Enum.GetValues(typeof(TiposRestricao)), Convert.ToInt32));

            // PrevisaoFim must come after Criacao.
            validador.MaiorQuePropriedade(PrevisaoFim,
                PropertyHelper.ClassAndPropertyName<DateTime?>(() => PrevisaoFim),
                Criacao, PropertyHelper.ClassAndPropertyName<DateTime?>(() => Criacao));

            // Taken with the check below, a RemocaoManual value must fall after Criacao and before
            // PrevisaoFim.
            validador.MaiorQuePropriedade(RemocaoManual,
                PropertyHelper.ClassAndPropertyName<DateTime?>(() => RemocaoManual),
                Criacao, PropertyHelper.ClassAndPropertyName<DateTime?>(() => Criacao));

            validador.MenorQuePropriedade(RemocaoManual,
                PropertyHelper.ClassAndPropertyName<DateTime?>(() => RemocaoManual),
                PrevisaoFim, PropertyHelper.ClassAndPropertyName<DateTime?>(() => PrevisaoFim));

            // Each related identifier must be set exactly when the type matches it. Type
            // Equipamento (4) needs IdEsEquipamento and neither of the other two ids. Types ES (1)
            // and RH (5) need all three ids empty.
            if ((TipoRestricao.Value == (int)TiposRestricao.Equipamento) !=
                IdEsEquipamento.HasValue)
            {
                throw new Excecoes.ValidacaoException(stringLocalizer["RestricaoInformacaoEquipamentoIncorreta"]);
            }

            if ((TipoRestricao.Value == (int)TiposRestricao.PortaEntrada) !=
                IdEsPortaEntrada.HasValue)
            {
                throw new Excecoes.ValidacaoException(stringLocalizer["RestricaoInformacaoPortaEntradaIncorreta"]);
            }

            if ((TipoRestricao.Value == (int)TiposRestricao.Habilitacao) !=
                IdHabilitacao.HasValue)
            {
                throw new Excecoes.ValidacaoException(stringLocalizer["RestricaoInformacaoHabilitacaoIncorreta"]);
            }

            /*
             * Caso a restrição tenha IdUsuarioRemocaoManual preenchido ou
             * RemocaoManual preenchido, todas as propriedades relacionadas a
             * remoção devem estar preenchidas
             */
            if (IdUsuarioRemocaoManual.HasValue)
            {
                // An IdUsuarioRemocaoManual without a RemocaoManual date fails.
                if (!RemocaoManual.HasValue)
                {
                    throw new Excecoes.ValidacaoException(stringLocalizer["RestricaoRemocaoManualIncompleta"]);
                }
            }

            // An IdUsuarioRemocaoManual without a user name also fails, even though the id itself
            // is optional.
            if (IdUsuarioRemocaoManual.HasValue &&
                string.IsNullOrEmpty(NomeUsuarioRemocaoManual))
            {
                throw new Excecoes.ValidacaoException(stringLocalizer["RestricaoRemocaoManualIncompleta"]);
            }

            // The two booleans being equal means the fields do not match: a name without a date,
            // or a date without a name. For example, a set RemocaoManual with a null name gives
            // true == true and throws.
            if (string.IsNullOrEmpty(NomeUsuarioRemocaoManual)
                == RemocaoManual.HasValue)
            {
                throw new Excecoes.ValidacaoException(stringLocalizer["RestricaoRemocaoManualIncompleta"]);
            }

            // The same pairing applies to the removal justification. After these checks, date,
            // name and justification are either all present or all absent. IdUsuarioRemocaoManual
            // may still be absent when the other three are set.
            if (string.IsNullOrEmpty(JustificativaRemocaoManual) ==
                RemocaoManual.HasValue)
            {
                throw new Excecoes.ValidacaoException(stringLocalizer["RestricaoRemocaoManualIncompleta"]);
            }
        }
    }
}
