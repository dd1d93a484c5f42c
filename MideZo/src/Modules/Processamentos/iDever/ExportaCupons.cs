/*
 * When enabled, exports finished sales every minute for each iDever integration's branch through
 * one ExportacaoCuponsService, created in the constructor and reused on every run.
 */
using System;
using MideZo.Core.Modules.Processamentos;
using LinearMonitorCommons.Model;
using MideZo.Model;
using MideZo.Services.iDever;

namespace MideZo.Modules.Processamentos.iDever
{
    public sealed class ExportaCupons : BaseProcessamento
    {
        private readonly ExportacaoCuponsService _service;

        public ExportaCupons() : base()
        {
            _service = new ExportacaoCuponsService();
        }

        public override int Id() => 120;
        public override string Descricao() => "iDever - Exportação de vendas finalizadas";
        public override GrupoProcessamento Grupo() => GrupoProcessamento.iDever;

        public override void OnConfigure()
        {
            base.OnConfigure();

            // Disabled by default; the first run is due 60 seconds after configuration, and a run
            // after an error waits the same 60 seconds.
            this.Habilitado = false;
            this.Continuo = false;
            this.Periodicidade = Core.Model.Periodicidade.Segundos;
            this.Configuravel = true;
            this.Intervalo = 60; // 1 minuto
            this.IntervaloErro = 60; // 1 minuto
            this.PrevisaoExecucao = DateTime.Now.AddSeconds(60);
        }

        public override bool Processar()
        {
            try
            {
                // Same integration query as the other iDever exports: IDEVER with the arguments
                // true and "1".
                var integracoes = Integracao.CarregaIntegracoes(Integracao.IdIntegracao.IDEVER, true, "1");
                // A failure for one branch aborts the remaining branches and propagates.
                foreach (var integracao in integracoes)
                {
                    _service.Exportar(integracao.Filial);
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
