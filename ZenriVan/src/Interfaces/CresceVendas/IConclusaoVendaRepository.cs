/*
 * Declares reading the DescontoDto entries of one sale, keyed by filial, date, cupom and caixa,
 * and processing DescontoDRO entries under an id and loja, with a bool result.
 */
using ZenriVan.Models.CresceVendas.V2;
using System.Collections.Generic;

namespace ZenriVan.Interfaces.CresceVendas
{
    public interface IConclusaoVendaRepository
    {
        List<DescontoDto> BuscarDescontos(int filial, System.DateTime data, string cupom, int caixa);
        bool ProcessarDescontos(List<DescontoDRO> descontos, string id, int loja);
    }
}
