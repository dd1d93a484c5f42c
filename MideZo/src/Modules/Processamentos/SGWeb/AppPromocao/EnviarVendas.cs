/*
 * Scheduled job that sends pending sales through EnvioVendas and then deletes them, but only when
 * the promotion integration is configured. Executar holds a lock file while it checks
 * configuration and calls Processar. It marks the run as done only when Processar returns true,
 * and it records any exception, including a failed lock, as a failure of the run.
 */
#region Usings
using MideZo.Model.SGWeb.AppPromocao;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using System;
using System.IO;
using MideZo.Model;
using MideZo.Core.Model;
using EvneNex.DB;

#endregion

namespace MideZo.Modules.Processamentos.SGWeb.AppPromocao
{
    public sealed class EnviarVendas : Core.Modules.Processamentos.BaseProcessamento
    {
        #region Methods
        public override int Id()
        {
            return 88;
        }
        public override string Descricao()
        {
            return "E-Promo - Envio das Vendas";
        }
        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.SGWeb;
        }
        public override void OnConfigure()
        {
            base.OnConfigure();
            Habilitado = false;
            Continuo = false;
            Periodicidade = Periodicidade.Segundos;
            Configuravel = true;
            // The unit is Periodicidade.Segundos, so 900 puts runs fifteen minutes apart. The
            // first run is scheduled one day after configuration.
            Intervalo = 900;
            IntervaloErro = 0;
            PrevisaoExecucao = DateTime.Now.AddDays(1);
        }
        public override void Executar(Core.Model.Processamento processamento)
        {
            try
            {
                // File.Create opens the file with no sharing, so a second concurrent run throws an
                // IOException here, and RegistraFalha records it. DeleteOnClose removes the file
                // when the using block ends.
                using (File.Create(Core.Pid.Path(GetType().Name.ToLower(), true), 1, FileOptions.DeleteOnClose))
                {
                    // The && short-circuits: Processar never runs when the integration is not
                    // configured, and in that case the run is not marked as updated.
                    if (Model.SGWeb.AppPromocao.Promocao.EpromoConfigurado() && Processar())
                    {
                        processamento.Atualiza();
                    }
                }
            }
            catch (Exception e)
            {
                processamento.RegistraFalha(e);
            }
        }

        public override bool Processar()
        {
            try
            {
                EnvioVendas.EnviarVenda();
                // This runs only after EnviarVenda returns normally, so a send that throws leaves
                // nothing deleted.
                EnvioVendas.DeletarVenda();
            }
            catch (Exception)
            {
                throw;
            }
            return true;
        }
        #endregion
    }
}
