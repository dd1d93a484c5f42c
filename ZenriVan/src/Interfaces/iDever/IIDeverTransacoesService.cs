/*
 * Declares the iDever transaction service, whose methods are synchronous, unlike the CresceVendas
 * one: identifying a cpf, querying its balance, applying discounts, paying or cancelling cashback,
 * pre-registering, concluding a sale, opening an offline transaction and cancelling one. Most
 * calls take rv, caixa and filial, and several return a TopResponse wrapper.
 */
using ZenriVan.Enums;
using ZenriVan.Models.iDever.Requests;
using ZenriVan.Models.iDever.Responses;

namespace ZenriVan.Interfaces.iDever
{
    public interface IIDeverTransacoesService
    {
        /// <summary>
        /// id is optional and defaults to null, while PagamentoCashback and CancelamentoCashback
        /// require it.
        /// </summary>
        TopResponse<IdentificacaoData> Identificar(string cpf, string rv, string caixa, int filial, string id = null);

        TopResponse<SaldoData> ConsultarSaldo(string cpf, int filial);

        DescontosResponse ProcessarDescontos(DescontosDto descontos, string cpf, char acao, string rv, string caixa, int filial, string id = null);

        TopResponse<PagamentoCashbackResponse> PagamentoCashback(PagamentoCashbackDto descontos, string cpf, string rv,
            string caixa, int filial, string id);

        TopResponse CancelamentoCashback(CancelamentoCashbackDto descontos, string cpf, string rv,
            string caixa, int filial, string id);
    
        bool ProcessarConclusaoVenda(ConclusaoVendaDto conclusao, string id, int filial);

        TopResponse<PreCadastroResponse> PreCadastro(PreCadastroDto preCadastro, string rv, string caixa, int filial, string id = null);

        bool CriarTransacaoOffline(string cpf, string rv, string caixa, int filial, string id);

        /// <summary>
        /// Cancellation is keyed by loja and id with a TipoCancelamento, and nothing is returned.
        /// </summary>
        void CancelarTransaction(int loja, string id, TipoCancelamento tipoCancelamento);
    }
}
