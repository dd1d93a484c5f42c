/*
 * Declares CresceVendas transaction persistence: creating a record with rv, caixa, cpf and a
 * response, updating it with a StatusTransacao from Enums.CresceVendas, and marking an error
 * either with or without rv and caixa.
 */
using ZenriVan.Enums.CresceVendas;

namespace ZenriVan.Interfaces.CresceVendas
{
    public interface ICresceVendasTransacoesRepository
    {
        bool AtualizarTransacao(int loja, string id, string jsonResponse, StatusTransacao status, string cpf, bool indentificar);
        bool CriarTransacao(int loja, string id, string rv, string caixa, string cpf, object response);
        bool ErroTransacao(int loja, string id, string rv, string caixa);
        bool ErroTransacao(int loja, string id);
    }
}
