/*
 * Declares the service side of sale conclusion: the same four-key discount lookup as
 * IConclusaoVendaRepository, plus processing a whole ConclusaoVenda under an id and filial.
 */
using System.Collections.Generic;
using ZenriVan.Models.CresceVendas.V2;

namespace ZenriVan.Interfaces.CresceVendas
{
    public interface IConclusaoVendaService
    {
        List<DescontoDto> BuscarDescontos(int filial, System.DateTime data, string cupom, int caixa);
        bool ProcessarConclusaoVenda(ConclusaoVenda conclusao, string id, int filial);
    }
}
