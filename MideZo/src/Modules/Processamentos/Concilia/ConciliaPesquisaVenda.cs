/*
 * Daily job that imports sales, but only when parameter CTRL_CARTOES_PROCESSADORAVAN equals 4. In
 * that case it creates the SCLinearWeb.clsSClinearWeb COM object, starts ImportarVendaGeral and
 * polls ImportarVendaGeralStatus until the status is no longer "processando". A final "processado"
 * makes Processar return true, and any other status becomes the message of a thrown exception. Any
 * other parameter value throws a MonitorException carrying the misconfigured-parameter error
 * number. OnConfigure sets the scheduling fields: enabled, not continuous, not configurable,
 * daily, first run dated the next day.
 */
using System;
using MideZo.Core.Model;
using MideZo.Core.Modules.Processamentos;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;

namespace MideZo.Modules.Processamentos.Concilia
{
    public sealed class ConciliaPesquisaVenda : BaseProcessamento
    {
        public override int Id() => 3;
        public override string Descricao() => "Integração Concilia - Importar Vendas";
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
            this.PrevisaoExecucao = Helper.SetTime(DateTime.Now.AddDays(1), 0, 40, 0);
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

                    SCLinear = Microsoft.VisualBasic.Interaction.CreateObject("SCLinearWeb.clsSClinearWeb");

                    SCLinear.ImportarVendaGeral();

                    // Spins with no delay, making one status call per pass, until the import
                    // reports anything other than processando.
                    while (SCLinear.ImportarVendaGeralStatus() == "processando")
                    {
                    }

                    if (SCLinear.ImportarVendaGeralStatus() == "processado")
                    {
                        SCLinear = null;
                        return true;
                    }

                    throw new Exception(SCLinear.ImportarVendaGeralStatus());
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
