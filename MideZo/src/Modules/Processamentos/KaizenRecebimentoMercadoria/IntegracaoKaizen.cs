/*
 * Integration job that processes pending incoming invoices through KaizenService when parameter
 * NFE_ENTRADA_PENDENTE equals 1. The service is created once in the constructor and shared by both
 * entry points. Processar returns true only if the parameter is 1 and the service reports success.
 * Executar makes the same check, calls Atualiza on the given Processamento only on success, and
 * records any exception through RegistraFalha. OnConfigure marks the job enabled, configurable and
 * due at once.
 */
using MideZo.Core.Model;
using MideZo.Core.Modules.Processamentos;
using MideZo.Services.IntegracaoKaizen;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using System;

namespace MideZo.Modules.Processamentos.KaizenRecebimentoMercadoria
{
    public sealed class IntegracaoKaizen : BaseProcessamento
    {
        private readonly KaizenService _kaizenService;

        public IntegracaoKaizen()
        {
            _kaizenService = new KaizenService();
        }

        public override int Id() => 134;
        public override string Descricao() => "Integração Kaizen Recebimento Mercadoria";
        public override GrupoProcessamento Grupo() => GrupoProcessamento.Integracoes;

        public override void OnConfigure()
        {
            base.OnConfigure();

            this.Habilitado = true;
            this.Continuo = false;
            // With Periodicidade.Segundos, 3600 gives the hourly run.
            this.Periodicidade = Periodicidade.Segundos;
            this.Configuravel = true;
            this.Intervalo = 3600;
            this.IntervaloErro = 0;

            this.PrevisaoExecucao = DateTime.Now;
        }

        /// <summary>
        /// The &amp;&amp; short-circuits, so the service is never called unless the parameter is 1.
        /// </summary>
        public override bool Processar() => Helper.RecuperarParametro<int>("NFE_ENTRADA_PENDENTE") == 1 && _kaizenService.ProcessarNotasPendentes();

        public override void Executar(Processamento processamento)
        {
            try
            {
                int param = Helper.RecuperarParametro<int>("NFE_ENTRADA_PENDENTE");

                if (param == 1 && _kaizenService.ProcessarNotasPendentes())
                {
                    processamento.Atualiza();
                }
            }
            catch (Exception ex)
            {
                // With a null processamento the exception is neither recorded nor rethrown.
                processamento?.RegistraFalha(ex);
            }
        }
    }
}
