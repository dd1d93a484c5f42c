/*
 * Declares loading one coupon's items by loja, cupom, caixa and date.
 */
using System.Collections.Generic;
using ZenriVan.Models;
using System;

namespace ZenriVan.Interfaces
{
    public interface IItemCupomRepository
    {
        IList<ItemCupom> CarregarLista(int loja, string cupom, int caixa, DateTime data);
    }
}
