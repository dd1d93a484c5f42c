/*
 * Runs a retroactive record-maintenance pass over six months, oldest first, for the stores of each
 * month. Executar raises a shared run flag, swaps the network timeouts for clsGeral.NetTimeOut and
 * loads the filters. For each month it derives the month's table names into one shared
 * ProcessamentoDados. For each store without a fiscal closing it rebuilds the WSArqs/LogCFe
 * structure and hands the data to ProcessarListaProcessamentos, which runs the
 * pending-transmission step and then the rejected-status step. The finally block restores the
 * saved timeouts and clears the flag whether the run ends normally or by an error.
 */
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Diagnostics;
using System.Linq;
using System.Runtime.InteropServices;
using EvneNex.DB;
using EvneNex.Model;

namespace DorveTo.Model.Processamentos
{
    /// <summary>
    /// Static entry point only: all per-run state lives in the local ProcessamentoDados and in the
    /// MonitorNFCe flag.
    /// </summary>
    class ProcessarRegistrosRetroativos
    {
        /// <summary>
        /// Processa registros retroativos, começando 5 meses atrás até o mês atual
        /// </summary>
        public static void Executar()
        {
            // One instance is reused for every month and store, and each pass overwrites datames,
            // the table names and Loja, so later steps always read the values of the current pass.
            ProcessamentoDados procDados = new ProcessamentoDados();
            EvneNex.Model.TipoExecProcessamento tpExecProcessamento = TipoExecProcessamento.TodasECF;

            // Fallback values: RecuperaTimeOut overwrites them by ref with the current settings,
            // so that the catch and finally blocks can put those settings back.
            int time_out_ini = 30;
            int time_out_fin = 60;

            //Definição do filtro do processamento
            EvneNex.Model.WSFiltros filtros = new EvneNex.Model.WSFiltros();

            try
            {
                // Shared run flag, checked in the do-while condition after each month, so clearing
                // it elsewhere stops the run once the month in progress ends.
                MonitorNFCe.bTrExecRegRetroativo = true;
                int iLoja = 1;

                // Month offset counted down from 5 to 0: 5 is five months before today and 0 is
                // the current month, which gives six passes in all.
                int iCountMeses = 5;

                EvneNex.Util.CriarLog("Iniciando Processamento de Registros Retroativos", nameof(ProcessarRegistrosRetroativos), nameof(Executar), true);
                // Saves the current timeouts into the locals before both are replaced with
                // clsGeral.NetTimeOut for the rest of the run.
                EvneNex.Util.RecuperaTimeOut(ref time_out_ini, ref time_out_fin);
                EvneNex.Util.AtualizaTimeOut(clsGeral.NetTimeOut, clsGeral.NetTimeOut);

                // Modifica o preenchimento dos filtros para que seja executado como se fossem os processamentos automaticos
                dynamic Filtros = null;
                FiltrosProcessamento.Retornar(Filtros, ref filtros, ref tpExecProcessamento);
                // Overrides whatever type Retornar set, so the run always behaves as the all-ECF
                // automatic processing.
                tpExecProcessamento = TipoExecProcessamento.TodasECF;
                procDados.filtros = filtros;
                // Keeps the loja value from the filters, because the store loop below overwrites
                // filtros.loja with each company's padded code.
                string sLojaFiltro = filtros.loja;

                do
                {
                    // Restores the filter's store at the start of each month so that the last
                    // company code of the previous month does not carry over.
                    filtros.loja = sLojaFiltro;

                    // Recomputed from today on every pass: with iCountMeses = 2 the pass covers
                    // the month two months before the current one, and only its year and month
                    // feed the table names below.
                    procDados.datames = DateTime.Today;
                    procDados.datames = procDados.datames.AddMonths(iCountMeses * -1);

                    // Meses anteriores a 2020 não são processados
                    if (procDados.datames.Year < 2020)
                    {
                        // A continue in a do-while jumps to the loop condition, so the counter has
                        // to be decremented here or the same month would repeat without end.
                        iCountMeses--;
                        continue;
                    }


                    // This name puts the month before the year (MMyy), while the log table names
                    // below use yy and then MM.
                    procDados.TabelaWSLinearArqs = "wslinear" + Convert.ToDateTime(procDados.datames).ToString("MMyy") + "_arqs";

                    // Called once the month and the WS table name are set, and before any
                    // per-store step reads procDados.
                    DadosProcessamento.AtualizaMinMaxDias(procDados, tpExecProcessamento);

                    EvneNex.Util.CriarLog("Processamento Retroativo de Registros - TabelaWSLinearArqs: " + procDados.TabelaWSLinearArqs, nameof(ProcessarRegistrosRetroativos), nameof(Executar));

                    List<EvneNex.Model.Empresa> lstEmpresas = new List<EvneNex.Model.Empresa>();
                    EvneNex.Model.Empresa oEmpresa = new EvneNex.Model.Empresa();

                    if (tpExecProcessamento == TipoExecProcessamento.TodasECF || String.IsNullOrEmpty(filtros.loja))
                    {
                        //Recupera todas as empresas do sistema
                        lstEmpresas = EvneNex.Model.Empresa.Todos();
                    }
                    else
                    {
                        // Recupera somente a empresa do filtro
                        oEmpresa = EvneNex.Model.Empresa.LocalizarPorCodigo(Convert.ToInt32(filtros.loja));
                        if (oEmpresa != null)
                            lstEmpresas.Add(oEmpresa);
                    }

                    // A null or empty list skips straight to the month decrement.
                    if (lstEmpresas != null && lstEmpresas.Count > 0)
                    {
                        foreach (EvneNex.Model.Empresa empresa in lstEmpresas)
                        {
                            EvneNex.Util.CriarLog("Processamento Retroativo de Registros - Loja: " + empresa.Emp_Codigo, nameof(ProcessarRegistrosRetroativos), nameof(Executar));

                            // The company code is converted to int and then padded to three
                            // digits: code 7 becomes "007", which is also the store part of the
                            // log table names.
                            iLoja = Convert.ToInt32(empresa.Emp_Codigo);

                            filtros.loja = iLoja.ToString("000");

                            procDados.Loja = iLoja;

                            // A month with a fiscal closing is only logged for this store, and
                            // none of its tables are touched.
                            if (EvneNex.Util.PossuiFechamentoFiscal(procDados.Loja, procDados.datames))
                            {
                                EvneNex.Util.CriarLog("Período com Fechamento Fiscal. Para que a rotina possa ser executada é necessário que reabra o período Fiscal no DorvaTro", "ManutencaoRegistros", "ExecutarProcessamentos");
                                EvneNex.Util.CriarLog("Fim do Processamento Manutencao Registros - Loja: " + procDados.Loja.ToString() + " / Mês: " + procDados.datames.ToString("MM/yyyy"), nameof(ManutencaoRegistros), nameof(ProcessarRegistrosRetroativos), true);
                            }
                            else
                            {
                                // The names use the padded store code and then year-month: store 7
                                // gives "log007cfe" and "log007fin", each followed by yy and MM.
                                procDados.NomeTabelaLogCfe = "log" + filtros.loja + "cfe" + procDados.datames.ToString("yy") + procDados.datames.ToString("MM");
                                procDados.NomeTabelaLogFin = "log" + filtros.loja + "fin" + procDados.datames.ToString("yy") + procDados.datames.ToString("MM");

                                //Faz despejo de dados para processamento de períodos com redução Z "fOperLM" concomitante a uma ou mais vendas no período
                                DadosProcessamento.RefazerEstruturaWSArqsLogCFe(procDados);

                                // Reached only for stores whose period is open, and only after the
                                // structure rebuild above.
                                ProcessarListaProcessamentos(procDados);
                            }
                        }
                    }

                    iCountMeses--;
                }
                while (iCountMeses >= 0 && MonitorNFCe.bTrExecRegRetroativo);
            }
            catch (Exception exUnica)
            {
                // Exceptions whose message reports an aborted thread, in Portuguese or English
                // wording, are neither logged nor rethrown here.
                if (!exUnica.Message.Contains("O thread estava sendo anulado") && !exUnica.Message.Contains("Thread abortado") && !exUnica.Message.Contains("Thread was being aborted") && !exUnica.Message.Contains("Thread aborted"))
                {
                    EvneNex.Util.CriarLog(exUnica.Message + " // " + exUnica.StackTrace, nameof(ProcessarRegistrosRetroativos), nameof(Executar), false, true);

                    // Passes the table names of the pass that failed, so the corruption check
                    // works against the tables in use at the time.
                    if (procDados != null)
                        EvneNex.Util.VerificaErroCorrompimento(exUnica.Message, exUnica.HResult, procDados.TabelaWSLinearArqs, procDados.NomeTabelaLogCfe);

                    // Restores the saved timeouts before rethrowing, and the finally block
                    // restores them again.
                    EvneNex.Util.AtualizaTimeOut(time_out_ini, time_out_fin);
                    throw;
                }
            }
            finally
            {
                EvneNex.Util.AtualizaTimeOut(time_out_ini, time_out_fin);
                EvneNex.Util.CriarLog("Processamento de Registros retroativos foi executado com sucesso", nameof(ProcessarRegistrosRetroativos), nameof(Executar));

                // Cleared last, so the flag ends up false whether the run finished, was stopped
                // through the flag or failed.
                MonitorNFCe.bTrExecRegRetroativo = false;
            }
        }

        /// <summary>
        /// Runs two correction steps in order for the current store and month: the
        /// pending-not-transmitted step first, then the rejected-status step with false as its
        /// second argument. An exception in the first step skips the second and propagates to
        /// Executar.
        /// </summary>
        private static void ProcessarListaProcessamentos(ProcessamentoDados procDados)
        {
            try
            {
                // Regulando pendentes de transmissão
                ContPendNaoTransmitido contPendNaoTransmitido = new ContPendNaoTransmitido();
                contPendNaoTransmitido.Executar(procDados);

                // Regulando registros com status rejeitado
                RegStatusRejeitado regStatusRejeitado = new RegStatusRejeitado();
                regStatusRejeitado.Executar(procDados, false);
            }
            catch (Exception ex)
            {
                throw;
            }
        }
    }
}
