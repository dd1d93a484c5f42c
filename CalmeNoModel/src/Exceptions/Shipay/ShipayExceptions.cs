using System;

namespace CalmeNo.Exceptions.Shipay
{
    /// <summary>
    /// The provider refused the register's credentials (401 on pdvauth or refresh-token).
    /// </summary>
    public class PDVNaoAutenticadoException : BusinessException
    {
        public PDVNaoAutenticadoException() : base("PDV não autenticado na Shipay, verifique as credenciais da integração e do caixa.")
        {
        }
    }

    /// <summary>
    /// The provider answered 404 for the order.
    /// </summary>
    public class OrderNaoEncontradaException : BusinessException
    {
        public OrderNaoEncontradaException() : base("Pagamento não encontrado na Shipay.")
        {
        }
    }

    /// <summary>
    /// The provider answered 403.
    /// </summary>
    public class UsuarioNaoAutorizadoException : BusinessException
    {
        public UsuarioNaoAutorizadoException() : base("Usuário não autorizado a realizar a operação na Shipay.")
        {
        }
    }

    /// <summary>
    /// No client_id_shipay is registered for the register and store.
    /// </summary>
    public class TokenCaixaNaoEncontradoException : BusinessException
    {
        public TokenCaixaNaoEncontradoException(string caixa, int filial)
            : base($"Token do caixa {caixa} loja {filial} não encontrado.")
        {
        }
    }

    /// <summary>
    /// The provider answered 500. It is not a BusinessException: callers catch it apart and show
    /// only BusinessMessage.
    /// </summary>
    public class ShipayInternalException : Exception
    {
        public ShipayInternalException(string message, string detail)
            : base(message)
        {
            Detail = detail;
        }

        public string Detail { get; }

        public string BusinessMessage => string.IsNullOrWhiteSpace(Detail) ? Message : $"{Message} {Detail}";
    }
}
