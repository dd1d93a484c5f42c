/*
 * Daily job that blocks customers with no purchases in the last CLI_AUTO_BLOQUEIO_ULTCOMPRA days.
 * Processar checks the parameter, then the private helper saves a block record for each customer
 * returned by Cliente.SemCompras. It writes an audit entry only for blocks that saved.
 */
using System;
using MideZo.Core.Modules.Processamentos;
using MideZo.Model;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;

namespace MideZo.Modules.Processamentos
{
    public sealed class BloqueioClienteFaltaCompra : BaseProcessamento
    {
        public override int Id()
        {
            return 10;
        }

        public override string Descricao()
        {
            return "Bloqueio Cliente por Falta de Compra";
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

        private bool BloquearClientePorFaltaDeCompra(int dias)
        {
            try
            {
                foreach (Cliente c in Cliente.SemCompras(dias))
                {
                    // If Gravar returns false, only the audit entry for that customer is skipped;
                    // the loop goes on to the next customer.
                    ClienteBloqueio b = new ClienteBloqueio(c.Codigo, "Bloqueio Automático por Data da Última Compra");
                    if (b.Gravar())
                    {
                        string msg = $"Cliente {c.Codigo}. Bloqueio de clientes através do LinearMonitor "
                            + "quando parâmetro CLI_AUTO_BLOQUEIO_ULTCOMPRA é maior que zero";
                        Auditoria an = new Auditoria("Cadastro Clientes", "Bloquear", msg);
                        an.Gravar();
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }
            // Returns true whenever the loop finishes, even when no customer was found or some
            // blocks did not save. An exception from any write stops the loop and propagates, and
            // blocks saved before it remain.
            return true;
        }

        public override bool Processar()
        {
            try
            {
                int dCompra = Helper.RecuperarParametro<int>("CLI_AUTO_BLOQUEIO_ULTCOMPRA");
                if (dCompra > 0)
                {
                    return BloquearClientePorFaltaDeCompra(dCompra);
                }
                else
                {
                    // Zero or a negative value means no blocking: a MonitorException carrying the
                    // read value is raised instead.
                    throw new MonitorException($"Parâmetro CLI_AUTO_BLOQUEIO_ULTCOMPRA = {dCompra}");
                }
            }
            catch
            {
                throw;
            }
        }
    }
}
