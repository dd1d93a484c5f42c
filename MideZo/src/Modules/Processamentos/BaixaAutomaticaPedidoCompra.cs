/*
 * Daily maintenance job that closes overdue purchase orders. It reads a day count from
 * PC_BAIXA_AUTO, turns it into a cutoff date before the system date, and marks matching cm11 rows
 * as 'Baixado' in a single update.
 */
using MideZo.Core.Modules.Processamentos;
using MideZo.Model;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using System;

namespace MideZo.Modules.Processamentos
{
    public sealed class BaixaAutomaticaPedidoCompra : BaseProcessamento
    {
        public override int Id()
        {
            return 7;
        }

        public override string Descricao()
        {
            return "Baixa Automática Pedido de Compra";
        }

        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.Manutencao;
        }

        public override void OnConfigure()
        {
            base.OnConfigure();

            // These are set after base.OnConfigure, so they replace the base values. The job runs
            // daily, first on tomorrow's date passed through Helper.SetTime with 1, 0, 0.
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
                int N = Helper.RecuperarParametro<int>("PC_BAIXA_AUTO");
                if (N > 0)
                {
                    // With N = 30 the cutoff is the system date minus 30 days. The test is strict,
                    // so an order due exactly on the cutoff stays open and one due a day earlier
                    // is closed.
                    string stData = Helper.FormataData(Helper.DataSistema().AddDays(-N), 0);

                    return BaseModel.ExecutaQuery(
                          $"update cm11 set cmd_num = 'Baixado' where CM11_DTENTREGA < '{stData}' "
                        + "and (cmd_num = 'Aberto' or cmd_num = 'Parcial')");
                }
                else
                {
                    // A zero or negative count is rejected with the read value in the message, and
                    // nothing is updated.
                    throw new MonitorException($"Parâmetro PC_BAIXA_AUTO = {N}");
                }

            }
            catch
            {
                throw;
            }
        }
    }
}
