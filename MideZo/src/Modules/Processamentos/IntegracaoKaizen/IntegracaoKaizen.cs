/*
 * Runs the Kaizen inventory integration as an hourly scheduled job. Both Processar and Executar
 * delegate to KaizenService.ProcessarInventariosKaizen, and its boolean result decides whether the
 * run is marked as updated.
 */
using System;
using MideZo.Core.Modules.Processamentos;
using MideZo.Core.Model;
using MideZo.Services.IntegracaoKaizen;
using LinearMonitorCommons.Model;

namespace MideZo.Modules.Processamentos.IntegracaoKaizen
{
    public sealed class IntegracaoKaizen : BaseProcessamento
    {
        #region Atributos

        private readonly KaizenService _kaizenService;

        #endregion

        #region Construtores

        public IntegracaoKaizen()
        {
            _kaizenService = new KaizenService();
        }

        #endregion

        public override int Id()
        {
            return 137;
        }

        public override string Descricao()
        {
            return "Integração Kaizen Inventário";
        }

        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.Integracoes;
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

        public override bool Processar() => _kaizenService.ProcessarInventariosKaizen();

        public override void Executar(Processamento processamento)
        {
            try
            {
                // Calls the service directly instead of through Processar. A false result skips
                // Atualiza without recording a failure.
                if (_kaizenService.ProcessarInventariosKaizen())
                    processamento.Atualiza();
            }
            catch (Exception ex)
            {
                // Exceptions from the service are recorded on the run rather than propagated.
                processamento?.RegistraFalha(ex);
            }

        }


    }
}
