/*
 * Daily maintenance job that marks old purchase suggestions with a fixed cm11_num code. Processar
 * reads the day count SUGESTAOCOMPRA_BAIXA_AUTO and turns it into a cutoff before the system date.
 * It then runs one UPDATE on suggestions older than the cutoff and returns the result of
 * ExecutaQuery.
 */
using MideZo.Core.Modules.Processamentos;
using MideZo.Model;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using System;

namespace MideZo.Modules.Processamentos
{
    public sealed class BaixaAutomaticaSugestaoCompra : BaseProcessamento
    {
        public override int Id()
        {
            return 8;
        }

        public override string Descricao()
        {
            return "Baixa Automática Sugestão de Compra";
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
                // Days back from the system date. For N = 7, suggestions dated more than 7 days
                // ago are affected.
                int N = Helper.RecuperarParametro<int>("SUGESTAOCOMPRA_BAIXA_AUTO");
                // Zero or negative days fail the run with a MonitorException, and no rows are
                // touched.
                if (N <= 0)
                {
                    throw new MonitorException($"Parâmetro SUGESTAOCOMPRA_BAIXA_AUTO = {N}");
                }

                string stData = Helper.FormataData(Helper.DataSistema().AddDays(-N), 0);

                // Only rows whose cm11_num is still 0 are changed. A rerun leaves rows that are
                // already marked as they are.
                return BaseModel.ExecutaQuery(
                      "update sugestaocompra set cm11_num = '999998' "
                    + "where data < '" + stData + "' and cm11_num = 0 ");
            }
            catch
            {
                // A bare throw keeps the original stack trace for the scheduler that calls
                // Processar.
                throw;
            }
        }
    }
}
