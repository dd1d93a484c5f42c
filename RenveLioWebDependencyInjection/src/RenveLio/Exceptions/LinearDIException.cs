/*
 * Exception type for container errors, built through static factories that fill a fixed message
 * template with string.Format. ServiceCollection throws it for missing, duplicate or incompatible
 * registrations, and ServicesConfiguration throws it for a missing configuration method.
 */
using System;

namespace RenveLio.Exceptions
{
    public class LinearDIException : Exception
    {
        #region Message Constantes

        private const string MSG_INJECAO_NAO_ENCOTRADA = "Não foi possível encotrar a injeção do tipo {0} : {1}.";

        private const string MSG_ADD_INJECAO_EXISTENTE = "Não é possível adicionar a injeção ao tipo {0} : Injeção já existente!";

        private const string MSG_BASE_NAO_EQUIVALE_SERVICE = "O tipo base '{0}', não é aceitável para a instância do Service '{1}'";

        private const string MSG_METODO_CONFIGURACAO_NAO_ENCONTRADO = "O método '{0}' não foi encontrado na classe '{1}' para que sejam realizadas as configurações dos Services.";

        #endregion

        public LinearDIException(string message) : base(message)
        {
        }

        /// <summary>
        /// ADD_INJECAO_EXISTENTE needs only {0}, and the others need {0} and {1}. Passing fewer
        /// arguments than placeholders makes string.Format throw FormatException instead of
        /// returning the exception.
        /// </summary>
        public static LinearDIException INJECAO_NAO_ENCOTRADA(params object[] args) => new LinearDIException(string.Format(MSG_INJECAO_NAO_ENCOTRADA, args));

        public static LinearDIException ADD_INJECAO_EXISTENTE(params object[] args) => new LinearDIException(string.Format(MSG_ADD_INJECAO_EXISTENTE, args));

        public static LinearDIException BASE_NAO_EQUIVALE_SERVICE(params object[] args) => new LinearDIException(string.Format(MSG_BASE_NAO_EQUIVALE_SERVICE, args));

        public static LinearDIException METODO_CONFIGURACAO_NAO_ENCONTRADO(params object[] args) => new LinearDIException(string.Format(MSG_METODO_CONFIGURACAO_NAO_ENCONTRADO, args));
    }
}
