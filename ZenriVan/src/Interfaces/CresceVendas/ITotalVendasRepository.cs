/*
 * Declares per-filial total-sales export control: loading a TotalVendas for a date, reading the
 * last export date, which may be null, and recording a run with an error flag and optional request
 * and response JSON.
 */
using System;
using ZenriVan.Models.CresceVendas.V2;

namespace ZenriVan.Interfaces.CresceVendas
{
    public interface ITotalVendasRepository
    {
        bool AtualizaControle(int filial, DateTime data, bool possuiErro, string jsonEnvio = "", string jsonResposta = "");
        DateTime? BuscarDataUltimaExportacao(int filial);
        TotalVendas CarregarTotal(DateTime data, int filial);
    }
}
