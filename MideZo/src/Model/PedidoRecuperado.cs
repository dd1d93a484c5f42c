/*
 * Purges recovered orders and their detail rows that were last updated before yesterday, after
 * checking that both tables exist.
 */
using LinearMonitorCommons;
using LinearMonitorCommons.DB;
using LinearMonitorCommons.Model;
using System;
using System.Linq;

namespace MideZo.Model
{
    public class PedidoRecuperado : BaseModel
    {
        public static void ExcluirPedidoRecuperado()
        {
            try
            {
                // A missing table raises MonitorException before any delete runs.
                if (!DBHelper.TabelaExistente("pedidos_recuperados"))
                {
                    throw new MonitorException("Tabela pedidos_recuperados é inexistente!", LinearMonitorCommons.MonitorExceptionEnum.Types.Erro);
                }

                if (!DBHelper.TabelaExistente("pedido_recuperado_dados"))
                {
                    throw new MonitorException("Tabela pedido_recuperado_dados é inexistente!", LinearMonitorCommons.MonitorExceptionEnum.Types.Erro);
                }

                // The left join also removes orders that have no detail rows. Rows last updated
                // yesterday or today are kept.
                ExecutaQuery(" delete p, pd from pedidos_recuperados p left join pedido_recuperado_dados pd on pd.id_pedido_recuperado = p.id where date(p.ultima_atualizacao) < date_add(curdate(), interval -1 day)");
            }
            catch (Exception)
            {
                throw;
            }
        }
    }
}
