/*
 * Data access for sales analysis: active branches, a branch's registers, the analysis itself, its
 * totals and a per-day detail.
 */
using CydeRo.Model.AnaliseVendas;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using System.Windows.Forms;

namespace CydeRo.Interfaces
{
    public interface IAnaliseVendasRepository
    {
        Task<IEnumerable<Filial>> ObterFiliaisAtivasAsync();
        Task<IEnumerable<Caixa>> ObterCaixasPorFilialAsync(int codigoFilial);
        /// <summary>
        /// Takes the filter, including the selected register numbers. It also takes a ProgressBar
        /// and a Label that the implementation can update while it runs.
        /// </summary>
        Task<IEnumerable<AnaliseVendasResultado>> ExecutarAnaliseVendasAsync(
            DateTime dataInicio,
            DateTime dataFim,
            int codigoFilial,
            IEnumerable<int> caixasSelecionados,
            bool apenasPendentes,
            ProgressBar progress,
            Label lblQtd);
        Task<TotalizadoresAnalise> CalcularTotalizadoresAsync(IEnumerable<AnaliseVendasResultado> resultados);
        /// <summary>
        /// Detail for one date, branch and register.
        /// </summary>
        Task<IEnumerable<DetalheCFeVsRvResultado>> ObterDetalheAnaliseAsync(DateTime data, int codigoFilial, int caixa);
    }
}
