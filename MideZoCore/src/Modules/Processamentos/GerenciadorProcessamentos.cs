/*
 * Dispatches pending processings: parallel ones go to the thread pool, sequential ones run one
 * after another on a dedicated thread. Enfileirar holds a pid file opened with DeleteOnClose while
 * it works, and an error whose HResult equals Helper.PidExistente is not reported. The
 * Processamentos list and ProcessamentosEnfileirados set persist across calls. Pool workers set
 * Processado when they finish, and the next Enfileirar removes those items so a later fetch can
 * queue them again.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using LinearMonitorCommons;
using MideZo.Core.Model;

namespace MideZo.Core.Modules.Processamentos
{
    public class GerenciadorProcessamentos
    {
        /// <summary>
        /// Parallel processings kept across calls; PopularLista allows only one entry per
        /// IdProcessamento.
        /// </summary>
        private List<Processamento> Processamentos = new List<Processamento>();
        /// <summary>
        /// Items already handed to the thread pool; an item stays here until LimparListas sees it
        /// as processed, which prevents queueing it twice.
        /// </summary>
        private HashSet<Processamento> ProcessamentosEnfileirados = new HashSet<Processamento>();
        /// <summary>
        /// A thread cannot be started twice, so a stopped thread is replaced by a new one instead
        /// of being restarted.
        /// </summary>
        private Thread thProcSequencial = new Thread(ExecutarProcessamentoSequencial);

        public void Enfileirar()
        {
            try
            {
                using (File.Create(Pid.Path(this.GetType().Name.ToLower(), true), 1, FileOptions.DeleteOnClose))
                {
                    // Processed items are removed before fetching, so their fresh copies from the
                    // database can enter the list under the same IdProcessamento.
                    LimparListas();
                    List<Processamento> lstProcessamentos = Model.Processamento.RecuperarProcessamentosPendentes(Processamento.TipoProcessamento.Paralelo);
                    foreach (Processamento processamento in lstProcessamentos)
                    {
                        PopularLista(processamento);
                    }

                    ExecutarProcessamentosParalelos();
                    // Any other state, such as Running or WaitSleepJoin, leaves the current
                    // sequential pass alone, so a new pass starts only after the previous one has
                    // stopped.
                    switch (thProcSequencial.ThreadState)
                    {
                        case ThreadState.Unstarted:
                            thProcSequencial.Start();
                            break;
                        case ThreadState.Stopped:
                            thProcSequencial = new Thread(ExecutarProcessamentoSequencial);
                            thProcSequencial.Start();
                            break;
                    }
                }
            }
            catch (Exception ex)
            {
                if (ex.HResult != Helper.PidExistente)
                    TrataErro.Excecao(ex);
            }
        }

        private void ExecutarProcessamentosParalelos()
        {
            try
            {
                int maxThreads;
                int maxAsyncThreads;
                ThreadPool.GetMaxThreads(out maxThreads, out maxAsyncThreads);
                // Reapplies the pool's current limits; when SetMaxThreads returns false, nothing
                // is queued this round and only a log line is written.
                bool maximoThreadsDefinido = ThreadPool.SetMaxThreads(maxThreads, maxAsyncThreads);
                if (maximoThreadsDefinido)
                {
                    foreach (Processamento processamento in Processamentos)
                    {
                        if (!ProcessamentosEnfileirados.Add(processamento)) continue;
                        ThreadPool.QueueUserWorkItem(ExecutarPrimario, processamento);
                    }
                }
                else
                    TrataErro.EscreverLog("Não foi possível setar o número máximo de threads.");
            }
            catch (Exception)
            {
                TrataErro.EscreverLog("Erro em DistribuirCarga");
                throw;
            }
        }

        /// <summary>
        /// Static so it can serve as a thread start without an instance; each pass reads the
        /// pending sequential items from the database again, and one item's failure is logged
        /// without stopping the rest.
        /// </summary>
        private static void ExecutarProcessamentoSequencial()
        {
            try
            {
                List<Processamento> lstProcessamentos = Model.Processamento.RecuperarProcessamentosPendentes(Processamento.TipoProcessamento.Sequencial);
                foreach (Processamento processamento in lstProcessamentos)
                {
                    try
                    {
                        // The item is marked as running before it executes.
                        processamento.SetarEmExecucao();
                        processamento.Executar();
                    }
                    catch (Exception ex)
                    {
                        TrataErro.Excecao(ex);
                    }
                }
            }
            catch (Exception ex)
            {
                TrataErro.Excecao(ex);
            }
        }

        private void ExecutarPrimario(Object target)
        {
            Processamento processamento = null;

            try
            {
                processamento = (Processamento)target;

                Console.WriteLine("Thread Prioridade ALTA: " + Thread.CurrentThread.ManagedThreadId +
                                 ", -> " + processamento.Descricao);

                // When no class can be created for the reference, the method returns early, yet
                // the finally block still marks the item as processed.
                BaseProcessamento instanciaProcessamento = FabricaProcessamento.TentarInstanciar(processamento.ReferenciaClasse);
                if (instanciaProcessamento == null) return;

                if (processamento.IdProcessamento == 70)
                    Processamento.ExecutarImediatamente(processamento.IdProcessamento);

                processamento.SetarEmExecucao();
                instanciaProcessamento.Executar(processamento);
            }
            catch (Exception)
            {
                // ignored
            }
            finally
            {
                if (processamento != null)
                    processamento.Processado = true;
            }
        }

        private void PopularLista(Processamento processamento)
        {
            try
            {
                // The first item fetched for each IdProcessamento wins: fetched ids 5, 5, 8 leave
                // the list with the first 5 and with 8.
                if (Processamentos.Count == 0)
                {
                    Processamentos.Add(processamento);
                }
                else
                {
                    var itemEncontrado = Processamentos.Find(x => x.IdProcessamento == processamento.IdProcessamento);

                    if (itemEncontrado != null) return;
                    Processamentos.Add(processamento);
                }
            }
            catch (Exception)
            {
                TrataErro.EscreverLog("Erro em PopularLista");
                throw;
            }
        }

        private void LimparListas()
        {
            try
            {
                // Items are collected first and removed afterwards, because removing from a List
                // during its foreach throws InvalidOperationException.
                var removerItem = new List<Processamento>();
                removerItem.Clear();

                foreach (Processamento processamento in Processamentos)
                {
                    if (processamento.Processado)
                    {
                        removerItem.Add(processamento);
                    }
                }

                foreach (var item in removerItem)
                {
                    Processamentos.Remove(item);
                    ProcessamentosEnfileirados.Remove(item);
                }
            }
            catch (Exception)
            {
                TrataErro.EscreverLog("Erro em LimparListas");
                throw;
            }
        }
    }
}
