/*
 * When enabled, exports pending sales every ten minutes for each iDever integration's branch
 * through one ExportacaoVendasPendentesService, with a real-time logger created on each run for
 * this job's Id.
 */
using System;
using MideZo.Core.Modules.Processamentos;
using LinearMonitorCommons.Model;
using MideZo.Services.iDever;
using MideZo.Model;

namespace MideZo.Modules.Processamentos.iDever
{
    public sealed class ExportaCuponsPendentes : BaseProcessamento
    {
        private readonly ExportacaoVendasPendentesService _service;

        public ExportaCuponsPendentes() : base()
        {
            _service = new ExportacaoVendasPendentesService();
        }

        public override int Id() => 117;
        public override string Descricao() => "iDever - Exportação de cupons pendentes";
        public override GrupoProcessamento Grupo() => GrupoProcessamento.iDever;

        public override void OnConfigure()
        {
            base.OnConfigure();

            this.Habilitado = false;
            // Continuous and disabled by default; the first run is due 600 seconds after
            // configuration.
            this.Continuo = true;
            this.Periodicidade = Core.Model.Periodicidade.Segundos;
            this.Configuravel = true;
            this.Intervalo = 600; // 10 minutos
            this.IntervaloErro = 600; // 10 minutos
            this.PrevisaoExecucao = DateTime.Now.AddSeconds(600);
        }

        public override bool Processar()
        {
            try
            {
                // Logger keyed by Id 117, built fresh in every Processar call and passed to each
                // branch's export.
                var logger = new ZenriVan.DatabaseLoggers.MelroNiaMonitorRealTimeLogger(this.Id());
                var integracoes = Integracao.CarregaIntegracoes(Integracao.IdIntegracao.IDEVER, true, "1");
                foreach (var integracao in integracoes)
                {
                    // One branch failing stops the remaining ones, and the exception goes back to
                    // the caller unchanged.
                    _service.Exportar(integracao.Filial, logger);
                }

                return true;
            }
            catch
            {
                throw;
            }
        }
    }
}
