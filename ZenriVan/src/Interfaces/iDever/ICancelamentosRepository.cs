/*
 * Declares loading pending iDever cancellations for a loja up to dataLimite from a named fila, as
 * full Cupom objects.
 */
using System.Collections.Generic;
using ZenriVan.Models;
using System;

namespace ZenriVan.Interfaces.iDever
{
    public interface ICancelamentosRepository
    {
        IEnumerable<Cupom> CarregarLoteCancelamentosPendentes(int loja, DateTime dataLimite, string fila);
    }
}
