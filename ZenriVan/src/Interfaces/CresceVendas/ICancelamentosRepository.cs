/*
 * Declares loading pending CupomCancelamento records for a loja, bounded by dataLimite and read
 * from a named fila.
 */
using System.Collections.Generic;
using ZenriVan.Models;
using System;

namespace ZenriVan.Interfaces.CresceVendas
{
    public interface ICancelamentosRepository
    {
        List<CupomCancelamento> CarregarLotePendentes(int loja, DateTime dataLimite, string fila);
    }
}
