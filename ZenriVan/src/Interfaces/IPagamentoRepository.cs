/*
 * Declares loading one coupon's payments by loja, cupom, caixa and date.
 */
using ZenriVan.Models;
using System;
using System.Collections.Generic;

namespace ZenriVan.Interfaces
{
    public interface IPagamentoRepository
    {
        List<Pagamento> CarregarLista(int loja, string cupom, int caixa, DateTime data);
    }
}
