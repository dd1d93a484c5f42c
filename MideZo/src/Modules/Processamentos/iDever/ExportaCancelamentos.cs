/*
 * When enabled, exports cancellations every 15 minutes for each iDever integration returned by
 * Integracao.CarregaIntegracoes, one branch (Filial) at a time, through a single
 * ExportacaoCancelamentosService kept for the life of the instance.
 */
using System;
using MideZo.Core.Modules.Processamentos;
using LinearMonitorCommons.Model;
using MideZo.Model;
using MideZo.Services.iDever;

namespace MideZo.Modules.Processamentos.iDever
{
    public sealed class ExportaCancelamentos : BaseProcessamento
    {
        private readonly ExportacaoCancelamentosService _service;

        public ExportaCancelamentos() : base()
        {
            // The service is created once here and reused by every Processar call.
            _service = new ExportacaoCancelamentosService();
        }

        public override int Id() => 119;
        public override string Descricao() => "iDever - Exportação de cancelamentos";
        public override GrupoProcessamento Grupo() => GrupoProcessamento.iDever;

        public override void OnConfigure()
        {
            base.OnConfigure();

            // Starts disabled; the first run is due 900 seconds after configuration.
            this.Habilitado = false;
            this.Continuo = false;
            this.Periodicidade = Core.Model.Periodicidade.Segundos;
            this.Configuravel = true;
            this.Intervalo = 900; // 15 minutos
            this.IntervaloErro = 900; // 15 minutos
            this.PrevisaoExecucao = DateTime.Now.AddSeconds(900);
        }

        public override bool Processar()
        {
            try
            {
                var integracoes = Integracao.CarregaIntegracoes(Integracao.IdIntegracao.IDEVER, true, "1");
                // Branches are exported in sequence; an exception in one stops the rest and is
                // rethrown to the caller.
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
