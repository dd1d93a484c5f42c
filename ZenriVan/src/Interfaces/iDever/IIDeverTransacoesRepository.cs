/*
 * Declares iDever transaction persistence: creating a record, marking an error with or without rv
 * and caixa, updating the status or cancellation type, and storing a concluded sale's digital
 * coupon, discounts and vouchers, each from the same ConclusaoVendaDto, id and loja.
 */
using ZenriVan.Enums;
using ZenriVan.Enums.iDever;
using ZenriVan.Models.iDever.Requests;

namespace ZenriVan.Interfaces.iDever
{
    public interface IIDeverTransacoesRepository
    {
        bool CriarTransacao(int loja, string id, string rv, string caixa, string cpf, object response);
        bool ErroTransacao(int loja, string id, string rv, string caixa);
        bool ErroTransacao(int loja, string id);
        /// <summary>
        /// Uses StatusTransacao from Enums.iDever, unlike the CresceVendas repository member of the
        /// same name.
        /// </summary>
        bool AtualizarTransacao(int loja, string id, string jsonResponse, StatusTransacao status, string cpf,
            bool indentificar);

        bool AtualizarTransacaoCancelamento(int loja, string id, string jsonResponse, TipoCancelamento tipo);
        bool ProcessarCupomDigital(ConclusaoVendaDto conclusao, string id, int loja);
        bool ProcessarDescontos(ConclusaoVendaDto conclusao, string id, int loja);
        bool ProcessarVouchers(ConclusaoVendaDto conclusao, string id, int loja);
    }
}
