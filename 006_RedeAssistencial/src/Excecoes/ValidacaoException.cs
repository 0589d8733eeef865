using System;

namespace RedeAssistencial.Excecoes
{
    /// <summary>
    /// Representa as exceçõs de validação
    /// </summary>
    public class ValidacaoException : Exception
    {

        /// <summary>
        /// Obtém uma nova instância de <see cref="ValidacaoException"/>
        /// </summary>
        public ValidacaoException()
        {
        }

        /// <summary>
        /// Obtém uma nova instância de <see cref="ValidacaoException"/>
        /// </summary>
        public ValidacaoException(string msg)
            : base(msg)
        {
        }

        /// <summary>
        /// Obtém uma nova instância de <see cref="ValidacaoException"/>
        /// </summary>
        public ValidacaoException(string msg, Exception ex)
            : base(msg, ex)
        {
        }
    }
}
