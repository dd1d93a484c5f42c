/*
 * Runs the Kaizen transfer and loss job hourly by delegating to
 * KaizenService.ProcessarKaizenTransfPerda. Executar marks the run as updated on a true result and
 * records any exception as a failure.
 */
using MideZo.Core.Modules.Processamentos;
using System;
using MideZo.Core.Model;
using LinearMonitorCommons.Model;
using MideZo.Services.IntegracaoKaizen;

namespace MideZo.Modules.Processamentos.IntegracaoKaizen
{
    public sealed class KaizenTransfPerda : BaseProcessamento
    {
        private readonly KaizenService _kaizenService;
        public override int Id()
        {
            return 135;
        }

        public override string Descricao()
        {
            return "Integração Kaizen Transf/Perda";
        }

        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.Integracoes;
        }

        public KaizenTransfPerda()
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
            // Returns the service's own result. A false result leaves the run without Atualiza and
            // without a failure entry.
            return _kaizenService.ProcessarKaizenTransfPerda();
        }
    }
}
