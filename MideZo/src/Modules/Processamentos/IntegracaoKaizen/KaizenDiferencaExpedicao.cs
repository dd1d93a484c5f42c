/*
 * Runs the Kaizen shipping-difference job hourly. Processar waits synchronously for
 * KaizenService.ProcessarKaizenDifExpedicao, and Executar then marks the run as updated or records
 * the exception.
 */
using System;
using MideZo.Core.Model;
using LinearMonitorCommons.Model;
using MideZo.Core.Modules.Processamentos;
using MideZo.Services.IntegracaoKaizen;

namespace MideZo.Modules.Processamentos.IntegracaoKaizen
{
    public sealed class KaizenDiferencaExpedicao: BaseProcessamento
    {
        private readonly KaizenService _kaizenService;
        public override int Id()
        {
            return 136;
        }

        public override string Descricao()
        {
            return "Integração Kaizen Expedição";
        }

        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.Integracoes;
        }

        public KaizenDiferencaExpedicao()
        {
            _kaizenService = new KaizenService();
        }

        public override void OnConfigure()
        {
            base.OnConfigure();

            Habilitado = true;
            Continuo = false;
            Periodicidade = Periodicidade.Segundos;
            Configuravel = true;
            Intervalo = 3600; // a cada 1 hora
            IntervaloErro = 0;
            PrevisaoExecucao = DateTime.Now;
        }

        public override void Executar(Processamento processamento)
        {
            try
            {
                if (Processar())
                {
                    processamento?.Atualiza();
                }
            }
            catch (Exception ex)
            {
                processamento?.RegistraFalha(ex);
            }
        }

        public override bool Processar()
        {
            // Blocks until the async service finishes. GetResult rethrows its exception unwrapped.
            _kaizenService.ProcessarKaizenDifExpedicao().GetAwaiter().GetResult();
            
            // Always true once the service completes, so a failure is seen only as an exception in
            // Executar.
            return true;
        }
    }
}
