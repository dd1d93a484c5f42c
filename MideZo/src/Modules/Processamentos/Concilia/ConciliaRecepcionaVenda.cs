/*
 * Daily job that sends sales when CTRL_CARTOES_PROCESSADORAVAN equals 4, mirroring the import job.
 * It creates the SCLinearWeb.clsSClinearWeb COM object, calls EnviarVenda, and polls
 * EnviarVendaStatus until the status is no longer "processando", writing a log line on every poll.
 * Only a final "processado" returns true; any other status is thrown as the exception message. Any
 * other parameter value raises a MonitorException with the misconfigured-parameter error number.
 */
using System;
using MideZo.Core.Model;
using MideZo.Core.Modules.Processamentos;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using Microsoft.CSharp.RuntimeBinder;


namespace MideZo.Modules.Processamentos.Concilia
{
    public sealed class ConciliaRecepcionaVenda : BaseProcessamento
    {
        public override int Id() => 1;
        public override string Descricao() => "Integração Concilia - Enviar Vendas";
        public override GrupoProcessamento Grupo() => GrupoProcessamento.Concilia;

        public override void OnConfigure()
        {
            base.OnConfigure();

            this.Habilitado = true;
            this.Continuo = false;
            this.Periodicidade = Periodicidade.Diaria;
            this.Configuravel = false;
            this.Intervalo = 0;
            this.IntervaloErro = 0;
            // Same next-day scheduling as the import job, but passing 0, 50, 0 where that job
            // passes 0, 40, 0.
            this.PrevisaoExecucao = Helper.SetTime(DateTime.Now.AddDays(1), 0, 50, 0);
        }

        public override bool Processar()
        {
            const int PROC_CASH_SOWFT = 4;
            try
            {
                int processadoraVan = Helper.RecuperarParametro<int>("CTRL_CARTOES_PROCESSADORAVAN");

                if (processadoraVan == PROC_CASH_SOWFT)
                {
                    dynamic SCLinear = null;

                    // The object is created from its ProgID at run time and held as dynamic, so
                    // each member call is bound late, and a missing member fails only when
                    // reached.
                    SCLinear = Microsoft.VisualBasic.Interaction.CreateObject("SCLinearWeb.clsSClinearWeb");

                    SCLinear.EnviarVenda();

                    while (SCLinear.EnviarVendaStatus() == "processando")
                    {
                        TrataErro.EscreverLog("Estou Processando");
                    }

                    if (SCLinear.EnviarVendaStatus() == "processado")
                    {
                        SCLinear = null;
                        return true;
                    }
                    else
                    {
                        throw new Exception(SCLinear.EnviarVendaStatus());

                    }
                }

                throw new MonitorException("Parâmetro CTRL_CARTOES_PROCESSADORAVAN diferente de 4", MonitorExceptionEnum.Types.Erro, Util.NumeroErroParametroDesconfigurado);

            }
            catch (Exception)
            {
                throw;
            }
        }
    }
}
