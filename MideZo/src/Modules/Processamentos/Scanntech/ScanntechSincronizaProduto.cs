/*
 * Sends pending Scanntech product logs in repeated batches until the pending query comes back
 * empty, then deletes the sent log rows that carry no error code. Executar holds a PID file open
 * for the run, checks the SCANNTECH_HABILITADO parameter and calls Processar. It then marks the
 * processing as updated, or records any exception as a failure instead. Processar splits each
 * batch into up to five unstarted tasks built by BuildTask, starts them together and waits for all
 * of them before deleting.
 */
using MideZo.Core.Model;
using MideZo.Core.Modules.Processamentos;
using MideZo.Model;
using MideZo.Model.Scanntech;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using EvneNex.DB;
using EvneNex.Model;

namespace MideZo.Modules.Processamentos.Scanntech
{
    [Obsolete]
    public class ScanntechSincronizaProduto : BaseProcessamento
    {
        public override bool Liberado()
        {
            return false;
        }

        public override void Executar(Core.Model.Processamento processamento)
        {
            try
            {
                // The PID file is opened with no sharing and removed when disposed, so it marks a
                // run in progress; a second run reaching the same path fails here and lands in the
                // catch below.
                using (File.Create(Core.Pid.Path(base.GetType().Name.ToLower(), true), 1, FileOptions.DeleteOnClose))
                {
                    int scanntechHabilitado = LinearMonitorCommons.Helper.RecuperarParametro<int>("SCANNTECH_HABILITADO");
                    if (scanntechHabilitado == 0)
                    {
                        // Thrown inside the try, so a disabled integration is recorded as a
                        // failure through RegistraFalha rather than escaping.
                        throw new MonitorException(string.Format("Parâmetro SCANNTECH_HABILITADO = {0}", scanntechHabilitado), MonitorExceptionEnum.Types.Erro, Util.NumeroErroParametroDesconfigurado);
                    }

                    if (Processar())
                    {
                        processamento?.Atualiza();
                    }
                }
            }
            catch (Exception ex)
            {
                processamento?.RegistraFalha(ex);
            }
        }

        public override bool Processar()
        {
            try
            {
                var config = new ScanntechConfig();

                var produtos = Produto.PendentesSincronizacaoScanntech();
                while (produtos.Count > 0)
                {
                    // Log ids are collected before transmission into a string such as "4,7,9,"
                    // that feeds the delete below.
                    var log = produtos.SelectMany(item => item.ScanntechProdutoLogs)
                        .Aggregate("", (current, produtoLog) => current + String.Format("{0},", produtoLog.Id));

                    // Example: 12 products give 5 tasks of size 2 at offsets 0, 2, 4 and 6, with
                    // the last taking 12 − 8 = 4; fewer than 5 products give one task holding all
                    // of them.
                    var numberOfTasks = produtos.Count < 5 ? 1 : 5;
                    var tasksSize = produtos.Count / numberOfTasks;

                    var tasks = new Task[numberOfTasks];
                    for (var i = 0; i < numberOfTasks; i++)
                    {
                        var taskSize = i * tasksSize;
                        var taskAmount = (i == numberOfTasks - 1) ? produtos.Count - taskSize : tasksSize;
                        var taskItens = produtos.GetRange(taskSize, taskAmount);
                        tasks[i] = BuildTask(taskItens, config);
                    }

                    foreach (Task task in tasks)
                        task.Start();

                    // If any task throws, WaitAll raises an AggregateException, the delete is
                    // skipped and the error reaches Executar.
                    Task.WaitAll(tasks);

                    if (!string.IsNullOrEmpty(log)) {
                        log = log.Substring(0, log.Length - 1);
                        // Rows that received an error code during transmission stay in the table.
                        DBHelper.ExecutaInstrucaoSQL("delete from scanntech_produto_logs where id in (" + log + ") and codigo_erro is null");
                    }

                    produtos = Produto.PendentesSincronizacaoScanntech();
                }
           
                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        private static Task BuildTask(List<Produto> produtos, ScanntechConfig config)
        {
            return new Task(() =>
            {
                try
                {
                    foreach (var produto in produtos)
                    {
                        foreach (var produtoLog in produto.ScanntechProdutoLogs)
                        {
                            produtoLog.Transmitir(config);
                        }
                    }                    
                }
                catch (Exception)
                {
                    throw;
                }
            });
        }

        public override int Id()
        {
            return 19;
        }

        public override string Descricao()
        {
            return "Integração Scanntech - Sincronização Produtos";
        }

        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.Scanntech;
        }

    }
}
