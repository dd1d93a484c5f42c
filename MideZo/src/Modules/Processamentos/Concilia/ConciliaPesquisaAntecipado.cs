/*
 * Runs a daily job that imports advances through the SCLinearWeb.clsSClinearWeb COM object, but
 * only when parameter CTRL_CARTOES_PROCESSADORAVAN equals 4. Processar starts
 * ImportarAntecipadoGeral, then polls ImportarAntecipadoGeralStatus until it leaves "processando".
 * A final status of "processado" returns true, and any other status becomes an exception.
 * OnConfigure sets the scheduling fields inherited from the base class.
 */
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using MideZo.Core.Model;
using MideZo.Core.Modules.Processamentos;
using System;

namespace MideZo.Modules.Processamentos.Concilia
{
    sealed public class ConciliaPesquisaAntecipado : BaseProcessamento
    {
        public override int Id()
        {
            // Identifier 4 here, against 2 for the payment import in the same Concilia group.
            return 4;
        }

        public override string Descricao()
        {
            return "Integração Concilia - Concilia Vendas";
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
            // Passes tomorrow's date from DateTime.Now with 1, 0, 0 to Helper.SetTime as the next
            // scheduled run.
            PrevisaoExecucao = Helper.SetTime(DateTime.Now.AddDays(1), 01, 00, 0);
        }

        public override bool Processar()
        {
            try
            {

                if (Helper.RecuperarParametro<int>("CTRL_CARTOES_PROCESSADORAVAN") == 4)
                {

                    dynamic objLinearWeb;
                    objLinearWeb = Microsoft.VisualBasic.Interaction.CreateObject("SCLinearWeb.clsSClinearWeb");
                    
                    objLinearWeb.ImportarAntecipadoGeral();

                    // The loop has an empty body, so it re-queries the status on every pass and
                    // holds the calling thread until the status differs from "processando".
                    while (objLinearWeb.ImportarAntecipadoGeralStatus() == "processando")
                    {

                    }

                    if (objLinearWeb.ImportarAntecipadoGeralStatus() == "processado")
                    {
                        objLinearWeb = null;
                        return true;
                    }
                    else
                    {
                        // Status is read again here, so the message is whatever the object reports
                        // at this moment.
                        throw new Exception(objLinearWeb.ImportarAntecipadoGeralStatus());
                    }


                }
                else
                {
                    // Any other parameter value, including 0, stops before the COM object is
                    // created.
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
