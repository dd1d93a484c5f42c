/*
 * When enabled, exports unsent sales every five minutes for each iDever integration's branch,
 * passing a real-time logger tied to this job's Id to ExportacaoVendasNaoEnviadasService.
 */
using System;
using MideZo.Core.Modules.Processamentos;
using LinearMonitorCommons.Model;
using MideZo.Model;
using MideZo.Services.iDever;

namespace MideZo.Modules.Processamentos.iDever
{
    public sealed class ExportaCuponsNaoEnviados : BaseProcessamento
    {
        private readonly ExportacaoVendasNaoEnviadasService _service;

        public ExportaCuponsNaoEnviados() : base()
        {
            _service = new ExportacaoVendasNaoEnviadasService();
        }

        public override int Id() => 118;
        public override string Descricao() => "iDever - Exportação de cupons não enviados";
        public override GrupoProcessamento Grupo() => GrupoProcessamento.iDever;

        public override void OnConfigure()
        {
            base.OnConfigure();

            this.Habilitado = false;
            // Continuo is true here, unlike the cancellation and finished-sales exports.
            this.Continuo = true;
            this.Periodicidade = Core.Model.Periodicidade.Segundos;
            this.Configuravel = true;
            // TimeSpan.FromMinutes(5).TotalSeconds is 300.0, which is truncated and converted to
            // the int 300 seconds.
            this.Intervalo = Convert.ToInt32(Math.Truncate(TimeSpan.FromMinutes(5).TotalSeconds));
            this.IntervaloErro = Convert.ToInt32(Math.Truncate(TimeSpan.FromMinutes(5).TotalSeconds));
            this.PrevisaoExecucao = DateTime.Now.AddMinutes(5);
        }

        public override bool Processar()
        {
            try
            {
                // A new logger is built on each run with Id 118 and shared by every branch in that
                // run.
                var logger = new ZenriVan.DatabaseLoggers.MelroNiaMonitorRealTimeLogger(this.Id());
                var integracoes = Integracao.CarregaIntegracoes(Integracao.IdIntegracao.IDEVER, true, "1");
                foreach (var integracao in integracoes)
                {
                    // Branches are processed in order; an exception stops the loop and is
                    // rethrown.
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
