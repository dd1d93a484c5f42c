/*
 * Daily maintenance job that sets fdl_ativo to 1 on old loyalty rows. Processar reads
 * FIDELIDADE_VALIDADE_PONTOS as a month count and turns it into a cutoff before the system date.
 * It then runs a single UPDATE and returns its result.
 */
using MideZo.Core.Modules.Processamentos;
using MideZo.Model;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using System;

namespace MideZo.Modules.Processamentos
{
    public sealed class FidelidadeValidadePontos : BaseProcessamento
    {
        public override int Id()
        {
            return 11;
        }

        public override string Descricao()
        {
            return "Manutenção Pontos Fidelidade ";
        }

        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.Manutencao;
        }

        public override void OnConfigure()
        {
            base.OnConfigure();

            Habilitado = true;
            Continuo = false;
            Periodicidade = Core.Model.Periodicidade.Diaria;
            Configuravel = true;
            Intervalo = 0;
            IntervaloErro = 0;
            PrevisaoExecucao = Helper.SetTime(DateTime.Now.AddDays(1), 1, 0, 0);
        }

        public override bool Processar()
        {
            try
            {
                int N = Helper.RecuperarParametro<int>("FIDELIDADE_VALIDADE_PONTOS");
                // A non-positive month count is rejected with a MonitorException before any update
                // runs.
                if (N <= 0)
                {
                    throw new MonitorException($"Parâmetro FIDELIDADE_VALIDADE_PONTOS = {N}");
                }

                // The window is in months, not days. With N = 12, rows dated more than 12 months
                // before the system date are updated.
                string stData = Helper.FormataData(Helper.DataSistema().AddMonths(-N), 0);

                // Each row older than the cutoff is updated, whatever its current fdl_ativo.
                // AddMonths clamps the day to the length of the target month: one month back from
                // the 31st into a 30-day month gives the 30th.
                return BaseModel.ExecutaQuery(
                    "update fidelidade set fdl_ativo = 1 where fdl_data < '" + stData + "'");
            }
            catch
            {
                throw;
            }
        }
    }
}
