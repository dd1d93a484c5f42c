/*
 * Scheduled job that walks the pending promotion integration queue when the integration is
 * configured, under the same lock-file pattern as the other jobs. Each queue entry integrates
 * itself and is removed from the queue only on success. Executar marks the run as updated after
 * Processar returns true and turns any exception into a recorded failure.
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
    public sealed class ExportarPromocao : Core.Modules.Processamentos.BaseProcessamento
    {
        #region Methods

        public override int Id()
        {
            return 58;
        }

        public override string Descricao()
        {
            return "Integração de Promoções - Linear App (SGWeb)";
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
            Intervalo = 900;
            IntervaloErro = 0;
            PrevisaoExecucao = DateTime.Now.AddDays(1);
        }

        public override void Executar(Core.Model.Processamento processamento)
        {
            try
            {
                // File.Create opens the lock file with no sharing, so an overlapping run fails
                // here and is recorded through RegistraFalha. DeleteOnClose removes the file when
                // the run ends.
                using (File.Create(Core.Pid.Path(GetType().Name.ToLower(), true), 1, FileOptions.DeleteOnClose))
                {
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
                // The entries are taken in the order IntegracoesPendentes yields them, and an
                // exception from any entry stops the loop for the rest of this run.
                foreach (var fila in Model.SGWeb.AppPromocao.Promocao.IntegracoesPendentes())
                {
                    // When Integrar returns false the entry stays queued, so it is tried again on
                    // the next run.
                    if (fila.Integrar())
                    {
                        fila.ExcluirDaFila();
                    }
                }
            }
            catch (Exception)
            {
                // The rethrow keeps the original stack. Executar records the exception as a run
                // failure, so Processar either returns true or throws.
                throw;
            }
            return true;
        }
        #endregion
    }
}
