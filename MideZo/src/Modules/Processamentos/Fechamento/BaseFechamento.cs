/*
 * Shared schedule and execution wrapper for the daily closing jobs: derived classes inherit a
 * once-a-day schedule in the FechamentoDiario group. Each run holds a pid file, checks the closing
 * parameters, calls Processar and then records either the update or the failure on the
 * Processamento row.
 */
using MideZo.Core;
using MideZo.Core.Model;
using MideZo.Core.Modules.Processamentos;
using MideZo.Model.Interno;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using System;

namespace MideZo.Modules.Processamentos.Fechamento
{
    public abstract class BaseFechamento : BaseProcessamento
    {
        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.FechamentoDiario;
        }

        public override void OnConfigure()
        {
            base.OnConfigure();

            this.Habilitado = true;
            this.Continuo = false;
            this.Periodicidade = Periodicidade.Diaria;
            this.Configuravel = true;
            this.Intervalo = 0; //roda apenas 1 vez por dia
            this.IntervaloErro = 86400; //roda novamente em 24 horas caso tenha dado erro.
            this.PrevisaoExecucao = Helper.SetTime(DateTime.Now.AddDays(1), 0, 10, 0); //proxima execuacao sera sempre +1 dia as 00:10
        }

        public override void Executar(MideZo.Core.Model.Processamento processamento)
        {
            try
            {
                // The pid file is opened with buffer size 1 and DeleteOnClose, so it exists only
                // while this using block runs and is removed when the stream is disposed,
                // including when an exception leaves the block.
                using (System.IO.FileStream fileStream = System.IO.File.Create(MideZo.Core.Pid.Path(this.GetType().Name.ToLower(), true), 1, System.IO.FileOptions.DeleteOnClose))
                {
                    // Runs before Processar, so an exception here skips processing and goes
                    // straight to RegistraFalha.
                    FechamentoDiario.VerificarParametrosExecucao(processamento.IdProcessamento);
                    // Atualiza is called only when Processar returns true; a false result records
                    // neither success nor failure.
                    if (Processar())
                        processamento.Atualiza();
                }
            }
            catch (Exception ex)
            {
                processamento.RegistraFalha(ex);
            }
        }
    }
}
