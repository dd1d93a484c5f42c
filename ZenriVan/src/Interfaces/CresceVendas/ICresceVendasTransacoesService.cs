/*
 * Declares the CresceVendas transaction service: starting a transaction from a CarrinhoDto with
 * rv, caixa and filial, querying a balance under an id, and manually exporting a Cupom, whose
 * result is typed only as object.
 */
using ZenriVan.Models;
using ZenriVan.Models.CresceVendas.V2;
using System.Threading.Tasks;

namespace ZenriVan.Interfaces.CresceVendas
{
    public interface ICresceVendasTransacoesService
    {
        Task<DescontosResponse> IniciarTransacao(CarrinhoDto carrinho, string rv, string caixa, int filial);
        Task<SaldoResponse> ConsultarSaldo(Saldo saldo, string id, int filial);
        Task<object> ProcessarExportacaoManualCupom(Cupom cupom, Enums.TipoExportacaoDados sINCRONO);
    }
}
