/*
 * Runs a weekly job that, when the parameter CTRL_CARTOES_PROCESSADORAVAN equals 4, creates the
 * late-bound COM object registered as SCLinearWeb.clsSClinearWeb, asks it to reconcile
 * transactions and then reads its status string. Id, Descricao, Grupo and OnConfigure identify and
 * schedule the job for the base class, and Processar does the work. A "processado" status returns
 * true, and every other outcome ends in an exception.
 */
using MideZo.Core.Model;
using MideZo.Core.Modules.Processamentos;
using LinearMonitorCommons;
using static LinearMonitorCommons.Helper;
using LinearMonitorCommons.Model;
using System;

namespace MideZo.Modules.Processamentos.Concilia
{
    public sealed class ConciliaProcessaTransacoes : BaseProcessamento
    {

        #region Métodos Públicos

        public override int Id()
        {
            return 16;
        }

        public override string Descricao()
        {
            return "Integração Concilia - Processa Transações";
        }

        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.Concilia;
        }

        public override void OnConfigure()
        {
            base.OnConfigure();
            Habilitado = true;
            Continuo = false;
            Periodicidade = Periodicidade.Semanal;
            Configuravel = false;
            Intervalo = 0;
            IntervaloErro = 0;
            // The first run is computed by Helper.SetTime from tomorrow's date, passing
            // (int)DayOfWeek.Monday, which is 1, followed by two zeros.
            PrevisaoExecucao = Helper.SetTime(DateTime.Now.AddDays(1), (int)DayOfWeek.Monday, 0, 0);
        }

        public override bool Processar()
        {
            try
            {
                if (LinearMonitorCommons.Helper.RecuperarParametro<int>("CTRL_CARTOES_PROCESSADORAVAN") == 4)
                {
                    dynamic scConexao = Microsoft.VisualBasic.Interaction.CreateObject("SCLinearWeb.clsSClinearWeb");
                    scConexao.ConciliarTransacoes();

                    // The status is read again to build the exception message, so the text thrown
                    // is whatever the object reports on that second call.
                    if (scConexao.ConciliarTransacoesStatus() == "processado")
                    {
                        scConexao = null;
                        return true;
                    }

                    throw new Exception(scConexao.ConciliarTransacoesStatus());
                }
                // Any other parameter value counts as a failure rather than a skipped run.
                throw new MonitorException("Parâmetro CTRL_CARTOES_PROCESSADORAVAN diferente de 4");
            }
            catch (Exception)
            {
                throw;
            }
        }

        #endregion
    }
}
