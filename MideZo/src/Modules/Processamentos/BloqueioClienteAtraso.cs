/*
 * Blocks customers with overdue financial pendencies once a day, as a maintenance job. Processar
 * reads the day threshold from the CLI_AUTO_BLOQUEIO_ATRASO parameter, rejects or caps it, and
 * passes it to BloquearClientePorAtraso. That method saves a block and an audit entry for each
 * customer found. Any failure is rethrown to the caller.
 */
using MideZo.Core.Model;
using MideZo.Model;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using System;

namespace MideZo.Modules.Processamentos
{
    public sealed class BloqueioClienteAtraso : Core.Modules.Processamentos.BaseProcessamento
    {
        public override int Id()
        {
            return 9;
        }

        public override string Descricao()
        {
            return "Bloqueio Cliente por Atraso";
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
            Periodicidade = Periodicidade.Diaria;
            Configuravel = true;
            Intervalo = 0;
            IntervaloErro = 0;
            // The first run is planned for the next day, with SetTime given the time arguments 1,
            // 0, 0; the daily periodicity applies after that.
            PrevisaoExecucao = Helper.SetTime(DateTime.Now.AddDays(1), 1, 0, 0);
        }
        private bool BloquearClientePorAtraso(int dias)
        {
            try
            {
                foreach (var item in Cliente.ComPendenciasFinanceiras(dias))
                {
                    ClienteBloqueio clB = new ClienteBloqueio(item.Codigo, "Bloqueio Automático por Títulos em Atraso.");
                    // The audit entry is written only when Gravar reports success; a false result
                    // skips it and the loop goes on to the next customer.
                    if (clB.Gravar())
                    {
                        string acao = string.Format("Cliente {0}. Bloqueio de clientes através do LinearMonitor quando parâmetro CLI_AUTO_BLOQUEIO_ATRASO é maior que zero.", item.Codigo);
                        Auditoria aud = new Auditoria("Cadastro Clientes", "Bloquear", acao);
                        aud.Gravar();
                    }
                }

                // Returns true even when no customer was found; an exception ends the loop midway,
                // after Gravar has already been called for the earlier customers.
                return true;
            }
            catch (Exception ex)
            {
                throw;
            }
        }
        public override bool Processar()
        {
            try
            {
                int diasAtraso = LinearMonitorCommons.Helper.RecuperarParametro<int>("CLI_AUTO_BLOQUEIO_ATRASO");
                // A value of zero or less is an error reported with the value itself; a value
                // above 9999 is capped, so 15000 becomes 9999.
                if (diasAtraso <= 0)
                {
                    throw new MonitorException(string.Format("Parâmetro CLI_AUTO_BLOQUEIO_ATRASO = {0}",diasAtraso));
                }else if (diasAtraso > 9999)
                {
                    diasAtraso = 9999;
                }

                return BloquearClientePorAtraso(diasAtraso);
            }
            catch
            {
                throw;
            }
        }
    }
}
