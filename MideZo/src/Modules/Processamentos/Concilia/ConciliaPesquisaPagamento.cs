/*
 * Runs a daily job that imports payments through the SCLinearWeb.clsSClinearWeb COM object, but
 * only when parameter CTRL_CARTOES_PROCESSADORAVAN equals 4. Processar starts
 * ImportarPagamentoGeral, then polls ImportarPagamentoGeralStatus until it leaves "processando". A
 * final status of "processado" returns true, and any other status becomes an exception.
 * OnConfigure sets the base-class scheduling fields.
 */
using System;
using LinearMonitorCommons.Model;
using MideZo.Core.Modules.Processamentos;
using LinearMonitorCommons;
using MideZo.Core.Model;

namespace MideZo.Modules.Processamentos.Concilia
{
    sealed public class ConciliaPesquisaPagamento : BaseProcessamento
    {
        public override int Id()
        {
            // Identifier 2 here, against 4 for the advance import in the same Concilia group.
            return 2;
        }

        public override string Descricao()
        {
            return "Integração Concilia - Importar Pagamento";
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
            Periodicidade = Core.Model.Periodicidade.Diaria;
            Configuravel = false;
            Intervalo = 0;
            IntervaloErro = 0;
            // Passes tomorrow's date with 0, 30, 0 to Helper.SetTime, which comes before the 1, 0,
            // 0 used by the advance import.
            PrevisaoExecucao = Helper.SetTime(DateTime.Now.AddDays(1), 0, 30, 0);
        }

        public override bool Processar()
        {
            try
            {

                if (Helper.RecuperarParametro<int>("CTRL_CARTOES_PROCESSADORAVAN") == 4)
                {

                    dynamic objLinearWeb;
                    objLinearWeb = Microsoft.VisualBasic.Interaction.CreateObject("SCLinearWeb.clsSClinearWeb");
                    

                    objLinearWeb.ImportarPagamentoGeral();

                    // The loop has an empty body, so it re-queries the status on every pass and
                    // holds the calling thread until the status differs from "processando".
                    while (objLinearWeb.ImportarPagamentoGeralStatus() == "processando")
                    {

                    }

                    if (objLinearWeb.ImportarPagamentoGeralStatus() == "processado")
                    {
                        objLinearWeb = null;
                        return true;
                    }
                    else
                    {
                        // Status is read again here, so the message is whatever the object reports
                        // at this moment.
                        throw new Exception(objLinearWeb.ImportarPagamentoGeralStatus());
                    }


                }
                else
                {
                    // Any other parameter value stops before the COM object is created.
                    throw new MonitorException("Parâmetro CTRL_CARTOES_PROCESSADORAVAN diferente de 4", MonitorExceptionEnum.Types.Erro, Util.NumeroErroParametroDesconfigurado);
                }
            }
            catch (Exception)
            {

                throw;

            }
        }


    }
}
