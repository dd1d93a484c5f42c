/*
 * Scheduled job that resends sales through EnvioVendas.ReenviarVendas when the promotion
 * integration is configured, under the same lock-file pattern as the other jobs. Unlike the
 * sending job it is enabled by default and first scheduled for the moment of configuration. After
 * a successful pass it records the run with a timestamp one day in the past.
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
    public sealed class ReenviarVendas : Core.Modules.Processamentos.BaseProcessamento
    {
        #region Methods
        public override int Id()
        {
            return 95;
        }
        public override string Descricao()
        {
            return "E-Promo - Reenvio das Vendas";
        }
        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.SGWeb;
        }
        public override void OnConfigure()
        {
            base.OnConfigure();
            Habilitado = true;
            Continuo = false;
            Periodicidade = Periodicidade.Segundos;
            Configuravel = true;
            // Read in seconds, 43200 is twelve hours between runs.
            Intervalo = 43200;
            IntervaloErro = 0;
            PrevisaoExecucao = DateTime.Now;
        }
        public override void Executar(Core.Model.Processamento processamento)
        {
            try
            {
                // File.Create opens the lock file with no sharing, so an overlapping run throws
                // here and is recorded as a failure. DeleteOnClose removes the file when the run
                // ends.
                using (File.Create(Core.Pid.Path(GetType().Name.ToLower(), true), 1, FileOptions.DeleteOnClose))
                {
                    if (Model.SGWeb.AppPromocao.Promocao.EpromoConfigurado() && Processar())
                    {
                        // This calls AtualizarProcessamento with the current time minus one day,
                        // instead of Atualiza as the other jobs do.
                        processamento.AtualizarProcessamento(DateTime.Now.AddDays(-1), false);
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
                EnvioVendas.ReenviarVendas();
            }
            catch (Exception)
            {
                // The rethrow keeps the stack, and Executar turns the exception into
                // RegistraFalha.
                throw;
            }
            return true;
        }
        #endregion
    }
}
