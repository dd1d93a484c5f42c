/*
 * Moves a freshly delivered updater into place: when "LinearMonitorUpdate_.exe" sits in the
 * application folder, it replaces "LinearMonitorUpdate.exe" and the pending copy disappears
 * through the move. The job is registered under id 44 in the internal group and runs on a fixed,
 * non-configurable schedule.
 */
using MideZo.Core.Modules.Processamentos;
using LinearMonitorCommons.Model;
using System;
using System.IO;

namespace MideZo.Modules.Processamentos.Interno
{
    public sealed class AtualizaAtualizadorSistema : BaseProcessamento
    {
        #region "Base"

        public override int Id()
        {
            return 44;
        }

        public override string Descricao()
        {
            return "Atualização do Atualizador do Sistema";
        }

        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.Interno;
        }

        public override void OnConfigure()
        {
            base.OnConfigure();

            Habilitado = true;
            Continuo = false;
            Periodicidade = Core.Model.Periodicidade.Segundos;
            Configuravel = false;
            // Counted in the Segundos unit set above, 14400 is four hours between runs and 900 is
            // fifteen minutes after an error.
            Intervalo = 14400;
            IntervaloErro = 900;
        }

        #endregion

        #region "Processamento"

        public override bool Processar()
        {
            try
            {
                string oldUpdate = AppDomain.CurrentDomain.BaseDirectory + "LinearMonitorUpdate.exe";
                string newUpdate = AppDomain.CurrentDomain.BaseDirectory + "LinearMonitorUpdate_.exe";

                if (File.Exists(newUpdate))
                {
                    // File.Move does not overwrite an existing target, so the old updater is
                    // deleted first.
                    if (File.Exists(oldUpdate))
                        File.Delete(oldUpdate);

                    File.Move(newUpdate, oldUpdate);
                }
                // Returns true even when no pending copy exists, so an idle run still counts as
                // successful.
                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        #endregion
    }
}
