/*
 * Every eight hours, when CTRL_CARTOES_PROCESSADORAVAN equals 4, creates the late-bound COM object
 * SCLinearWeb.clsSClinearWeb, starts its sale-processing check and waits until its status string
 * is no longer "processando". Processar returns true only when the final status is "processado".
 * Any other status becomes the exception message, and a different parameter value raises
 * MonitorException. The other members only describe and schedule the job for the base class.
 */
using MideZo.Core.Model;
using MideZo.Core.Modules.Processamentos;
using LinearMonitorCommons;
using static LinearMonitorCommons.Helper;
using LinearMonitorCommons.Model;
using System;

namespace MideZo.Modules.Processamentos.Concilia
{
    public sealed class ConciliaVerificaStatusProcessamento : BaseProcessamento
    {
        #region Métodos Públicos
        public override int Id()
        {
            return 6;
        }

        public override string Descricao()
        {
            return "Integração Concilia - Baixar Financeiro";
        }

        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.Concilia;
        }

        public override void OnConfigure()
        {
            base.OnConfigure();
            Habilitado = true; //CTRL_CARTOES_PROCESSADORAVAN
            Continuo = false;
            Periodicidade = Periodicidade.Segundos;
            Configuravel = false;
            // 60 * 60 * 8 = 28800 seconds, which is eight hours under Periodicidade.Segundos. The
            // first run at 480 minutes is the same eight hours from now.
            Intervalo = 60 * 60 * 8;
            IntervaloErro = 0;
            PrevisaoExecucao = DateTime.Now.AddMinutes(480);
        }

        public override bool Processar()
        {
            try
            {
                if (LinearMonitorCommons.Helper.RecuperarParametro<int>("CTRL_CARTOES_PROCESSADORAVAN") == 4)
                {
                    dynamic scConexao = Microsoft.VisualBasic.Interaction.CreateObject("SCLinearWeb.clsSClinearWeb");
                    scConexao.VerificarProcessamentoVenda();

                    // Polls the status with no delay between calls. The thread stays in this loop
                    // for as long as the object keeps reporting "processando".
                    while (scConexao.VerificarProcessamentoVendaStatus() == "processando")
                    {
                    }

                    // The status is re-read here and again for the message, so each call may
                    // return a different value from the one the loop last saw.
                    if (scConexao.VerificarProcessamentoVendaStatus() != "processado")
                    {
                        throw new Exception(scConexao.VerificarProcessamentoVendaStatus());
                    }
                    
                    return true;
                }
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
