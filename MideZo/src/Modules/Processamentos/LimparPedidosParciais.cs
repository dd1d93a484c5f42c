/*
 * Daily maintenance job whose only work is PedidoRecuperado.ExcluirPedidoRecuperado. It reports
 * success once that call returns and lets any exception from it reach the caller.
 */
using MideZo.Core.Modules.Processamentos;
using MideZo.Model;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using System;

namespace MideZo.Modules.Processamentos
{
    public sealed class LimparPedidosParciais : BaseProcessamento
    {
        public override int Id()
        {
            return 84;
        }

        public override string Descricao()
        {
            return "Limpar Pedidos Parciais";
        }

        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.Manutencao;
        }

        public override void OnConfigure()
        {
            base.OnConfigure();

            // Enabled, non-continuous, daily and configurable; these values override the base
            // ones, and the first run is tomorrow's date via Helper.SetTime with 1, 0, 0.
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
                PedidoRecuperado.ExcluirPedidoRecuperado();
                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

    }
}
