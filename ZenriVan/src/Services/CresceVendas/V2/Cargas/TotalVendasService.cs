/*
 * Exports daily sales totals per branch to the CresceVendas overall endpoint. The automatic run
 * walks day by day from the last exported date, or from yesterday when none is recorded, up to
 * yesterday, and writes the control after each day. The manual methods export one day or a range
 * without touching the control. A day with no total fails, and a day whose total has zero quantity
 * counts as done without posting.
 */
using ZenriVan.Interfaces;
using ZenriVan.Interfaces.CresceVendas;
using ZenriVan.Models.CresceVendas.V2;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace ZenriVan.Services.CresceVendas.V2.Cargas
{
    public class TotalVendasService : BaseCresceVendasService, ITotalVendasExporter
    {
        private readonly ITotalVendasRepository _repository;

        public TotalVendasService(IIntegracaoRepository integracaoRepository, ITotalVendasRepository totalVendasRepository)
            : base(integracaoRepository)
        {
            _repository = totalVendasRepository;
        }

        public async Task<bool> ProcessarExportacaoAutomatica(int filial)
        {
            var dataComparacao = DateTime.Now.AddDays(-1);
            var ultimaExportacao = _repository.BuscarDataUltimaExportacao(filial) ?? dataComparacao;

            var exportado = ultimaExportacao.Date;

            // The start day is exported again because the loop begins at its own date. Example: a
            // last export on the 10th, run on the 13th, sends the 10th, 11th and 12th.
            for (var data = ultimaExportacao.Date; data <= dataComparacao.Date; data = data.AddDays(1))
            {
                try
                {
                    var resultado = await ProcessarExportacaoManualDia(data, filial);

                    if (!resultado)
                    {
                        throw new Exception("Não foi possível exportar as vendas do dia");
                    }

                    _repository.AtualizaControle(filial, data, false, "", "");
                    exportado = data;
                }
                catch (Exception ex)
                {
                    // On failure the control keeps the last successful day, or the start day if
                    // none succeeded, flagged with the error, so the next run resumes there.
                    _repository.AtualizaControle(filial, exportado, true, "", ex.Message);
                    return false;
                }
            }

            return true;
        }

        public async Task<Dictionary<DateTime, bool>> ExportarIntervaloManual(DateTime inicio, DateTime fim, int filial)
        {
            var result = new Dictionary<DateTime, bool>();
            for (var i = inicio.Date; i <= fim.Date; i = i.AddDays(1))
            {
                // Every day is attempted regardless of earlier failures; the one-day step keeps
                // the dictionary keys unique.
                result.Add(i.Date, await ProcessarExportacaoManualDia(i, filial));
            }

            return result;
        }

        public async Task<bool> ProcessarExportacaoManualDia(DateTime data, int filial)
        {
            var total = _repository.CarregarTotal(data, filial);

            if (total == null)
            {
                return false;
            }

            if (total.Quantity == 0)
            {
                return true;
            }

            return await PostTotalDeVendas(total, filial);
        }

        private async Task<bool> PostTotalDeVendas(TotalVendas total, int filial)
        {
            var response = await ExecutePost(total, $"admin/api/v2/shops/overall", filial);
            // Only HTTP 200 counts as success; any other status, other 2xx codes included, returns
            // false.
            return response == System.Net.HttpStatusCode.OK;
        }
    }
}
