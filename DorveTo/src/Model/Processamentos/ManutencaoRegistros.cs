/*
 * Runs a maintenance pass over fiscal coupon records. For each month and company it runs a
 * configurable series of correction jobs, and it has helpers that rebuild contingency and pending
 * XML files, reconcile a single record against its consulted status, and save each outcome as a
 * divergence row. ProcessarManutencaodeRegistros is the entry point. It raises
 * MonitorNFCe.bTrExecSinc, resolves the filters and marks processing row 1 as running. It then
 * walks months and companies, calling ExecutarProcessamentos for each company. Divergence rows go
 * through InserirRegistroDivergencia, which passes the static ProcQtdRegistros counter by
 * reference to DadosProcessamento.Inserir; the entry point resets that counter at start and again
 * in its finally block.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading;
using System.Xml;
using LinearEstruturaXML.NFE.BaseNF;
using VelleTo;
using TaltaBex;
using DorveTo.Model.Integracoes;
using EvneNex;
using EvneNex.DB;
using EvneNex.Model;

namespace DorveTo.Model.Processamentos
{
    /// <summary>
    /// Owns a Logger for its whole life and disposes it in Dispose. Every method here reports
    /// through that logger.
    /// </summary>
    class ManutencaoRegistros : IDisposable
    {
        /// <summary>
        /// Either the logger handed in by the caller or a new one of kind TipoLog.Manutencao.
        /// Dispose releases it in both cases, so a caller that shares its logger loses it when this
        /// object is disposed.
        /// </summary>
        readonly Logger _logger;
        /// <summary>
        /// Static, so one counter is shared by every instance and every thread.
        /// ProcessarManutencaodeRegistros zeroes it at start and in finally, and writes it into
        /// processing row 1 when the run type is Completo.
        /// </summary>
        static long ProcQtdRegistros;
        /// <summary>
        /// Uses the caller's logger, so this object's log lines join the caller's log.
        /// </summary>
        public ManutencaoRegistros(Logger logger)
        {
            _logger = logger;
        }
        /// <summary>
        /// Creates its own maintenance logger for standalone use.
        /// </summary>
        public ManutencaoRegistros()
        {
            _logger = new Logger(TipoLog.Manutencao);
        }

        #region Funcoes de Processamentos
        /// <summary>
        /// Rebuilds the XML of one record held in contingency (iTipoArq 2) or pending (iTipoArq 3)
        /// state, then records the result as a divergence row. Any other iTipoArq skips the switch
        /// and only pauses. rs must carry the columns Loja, chaveNFe, caixa, serie, num_nfce,
        /// tipo_arq, rv, data and id. TipoProc 0 means the row is recorded as Contingencia or
        /// Pendentes according to the branch; any other value is recorded as given. Failures are
        /// logged and rethrown.
        /// </summary>
        public void RecriarContPend(ProcessamentoDados procDados, int iTipoArq, DataRow rs, int TipoProc = 0)
        {
            try
            {
                // The ini file lives in the base directory returned by
                // clsGeralBM.RetornaDiretorioBaseINI; that value is used as a prefix with no
                // separator added.
                string incpath = $"{clsGeralBM.RetornaDiretorioBaseINI()}velrivel.ini";
                string sOrigem = "";
                string sNomeArq = "";
                string sPath = "";
                string sPathCont = "";
                new ArquivoIni(incpath);

                // The two cases differ only in the base folder, the file name suffix and the
                // default processing type.
                switch (iTipoArq)
                {
                    // Contingency: the file goes under the CONT folder, in a per-store subfolder.
                    case 2:
                        sPath = Util.GetPathPastaCONT();
                        // The store number is padded to three digits, so store 7 gives "<CONT
                        // folder>\LJ007".
                        sPath = string.Format(sPath + "\\LJ{0}", $"{Convert.ToInt32(rs["Loja"]):000}");
                        // The folder is created on demand so RecriarXML has a place to write.
                        if (!Directory.Exists(sPath))
                        {
                            Directory.CreateDirectory(sPath);
                        }

                        // Name pattern "NFe<chave>-ContOff.xml.<caixa>". Caixa 3 gives the suffix
                        // ".003".
                        sNomeArq = "NFe" + rs["chaveNFe"] + "-ContOff.xml." + Convert.ToInt32(rs["caixa"]).ToString("000");
                        sOrigem = sPath + "\\" + sNomeArq;
                        // RecriarXML is asked to rebuild the file with layout version "4.00".
                        // sPathCont and sOrigem are passed by reference, so after the call sOrigem
                        // may no longer hold the path built above. The bool it returns decides
                        // which divergence row is written.
                        if (MonitorNFCe.RecriarXML(Convert.ToInt32(rs["caixa"]), Convert.ToInt32(rs["Loja"]),
                            Convert.ToInt32(rs["serie"]), Convert.ToInt64(rs["num_nfce"]), rs["chaveNFe"].ToString(),
                            "4.00", Convert.ToInt16(rs["tipo_arq"]), ref sPathCont, Convert.ToInt64(rs["rv"]),
                            Convert.ToDateTime(rs["data"]).ToString("yyyy-MM-dd"), "", Convert.ToInt64(rs["id"]), ref sOrigem))
                        {
                            // Success is recorded with status 1 and an empty situation. The row id
                            // is passed on, so InserirRegistroDivergencia still checks the
                            // database for a rejection and may turn this into status 0.
                            InserirRegistroDivergencia(procDados, 1, Convert.ToInt32(rs["Loja"]), Convert.ToInt32(rs["caixa"]),
                                Convert.ToInt32(rs["serie"]), Convert.ToDateTime(rs["data"]),
                                Convert.ToInt64(rs["num_nfce"]), rs["rv"].ToString(), TipoProc == 0 ? (int)TipoProcessamento.Contingencia : TipoProc, "", Convert.ToDouble(rs["id"]));
                        }
                        else
                        {
                            // Failure is recorded with status 0 and a message telling the user to
                            // check whether the RV was processed in the logs.
                            InserirRegistroDivergencia(procDados, 0, Convert.ToInt32(rs["Loja"]), Convert.ToInt32(rs["caixa"]),
                                Convert.ToInt32(rs["serie"]), Convert.ToDateTime(rs["data"]),
                                Convert.ToInt64(rs["num_nfce"]), rs["rv"].ToString(), TipoProc == 0 ? (int)TipoProcessamento.Contingencia : TipoProc, "Não foi possível recriar o arquivo, verifique se o RV foi processado nas logs", Convert.ToDouble(rs["id"]));
                        }

                        break;
                    // Pending: same flow as contingency, but it uses the PEND folder and the
                    // "-Pendente.xml" suffix.
                    case 3:
                        //Pendente
                        sPath = Util.GetPathPastaPEND();
                        // Same three-digit store subfolder as the contingency case, for example
                        // "<PEND folder>\LJ012" for store 12.
                        sPath = string.Format(sPath + "\\LJ{0}", $"{Convert.ToInt32(rs["Loja"]):000}");
                        if (!Directory.Exists(sPath))
                        {
                            Directory.CreateDirectory(sPath);
                        }

                        // Name pattern "NFe<chave>-Pendente.xml.<caixa>".
                        sNomeArq = "NFe" + rs["chaveNFe"] + "-Pendente.xml." + Convert.ToInt32(rs["caixa"]).ToString("000");
                        sOrigem = sPath + "\\" + sNomeArq;
                        // Same rebuild call as the contingency branch. Only the target path in
                        // sOrigem differs.
                        if (MonitorNFCe.RecriarXML(Convert.ToInt32(rs["caixa"]), Convert.ToInt32(rs["Loja"]),
                            Convert.ToInt32(rs["serie"]), Convert.ToInt64(rs["num_nfce"]), rs["chaveNFe"].ToString(),
                            "4.00", Convert.ToInt16(rs["tipo_arq"]), ref sPathCont, Convert.ToInt64(rs["rv"]),
                            Convert.ToDateTime(rs["data"]).ToString("yyyy-MM-dd"), "", Convert.ToInt64(rs["id"]), ref sOrigem))
                        {
                            // Success, recorded as Pendentes unless the caller passed its own
                            // processing type.
                            InserirRegistroDivergencia(procDados, 1, Convert.ToInt32(rs["Loja"]), Convert.ToInt32(rs["caixa"]),
                                Convert.ToInt32(rs["serie"]), Convert.ToDateTime(rs["data"]),
                                Convert.ToInt64(rs["num_nfce"]), rs["rv"].ToString(), TipoProc == 0 ? (int)TipoProcessamento.Pendentes : TipoProc, "", Convert.ToDouble(rs["id"]));
                        }
                        else
                        {
                            // Failure, recorded with status 0 and the same guidance message as the
                            // contingency branch.
                            InserirRegistroDivergencia(procDados, 0, Convert.ToInt32(rs["Loja"]), Convert.ToInt32(rs["caixa"]),
                                Convert.ToInt32(rs["serie"]), Convert.ToDateTime(rs["data"]),
                                Convert.ToInt64(rs["num_nfce"]), rs["rv"].ToString(), TipoProc == 0 ? (int)TipoProcessamento.Pendentes : TipoProc,
                                "Não foi possível recriar o arquivo, verifique se o RV foi processado nas logs", Convert.ToDouble(rs["id"]));
                        }
                        break;

                }

                // A 300 ms pause after every call, whichever branch ran, so loops that call this
                // once per row take at least 0.3 s per row.
                Thread.Sleep(300);
            }
            catch (Exception ex)
            {
                // The error is logged with its stack trace and then rethrown, so the calling loop
                // sees the failure.
                _logger.CriarLog("Erro ao processar Contingencia/Pendente: " + ex.Message + " / " + ex.StackTrace, false, false, false);
                throw;
            }
        }

        /// <summary>
        /// Writes one divergence result row. It works out the execution kind from the filters. When
        /// a record id is given and the record is rejected in the month table, it forces status 0
        /// and takes the rejection code and reason. It then hands everything to
        /// DadosProcessamento.Inserir. Errors are logged and swallowed, so a failed insert never
        /// stops the calling loop.
        /// </summary>
        public void InserirRegistroDivergencia(ProcessamentoDados procDados, int status, int loja, int caixa,
            int serie, DateTime data, double nfce, string rv, int tipoproc, string situacao, double ID = 0, decimal vlrFin = 0)
        {
            // The execution kind stays 0 when procDados or its filters are null. It becomes 1 for
            // Automatico or Manual runs and 2 for any other run type.
            var iTipoExec = 0;
            // The rejection code stays 0 unless VerificarDadosRejeicao finds a rejected row and
            // fills it.
            var CodRej = 0;
            try
            {
                if (procDados != null && procDados.filtros != null)
                {
                    if (procDados.filtros.tipoExecucao == TipoExecProcessamento.Automatico || procDados.filtros.tipoExecucao == TipoExecProcessamento.Manual)
                    {
                        iTipoExec = 1;
                    }
                    else
                    {
                        iTipoExec = 2;
                    }
                }

                // ID 0 is the default and skips the rejection lookup, so callers without a record
                // id keep their own status and situation.
                if (ID > 0)
                {
                    // When the lookup finds a rejected row, situacao and CodRej are overwritten by
                    // reference with the stored reason and code. For example, a call made with
                    // status 1 and an empty text is saved as status 0 with the stored reason.
                    if (VerificarDadosRejeicao(data, ID, ref CodRej, ref situacao, (TipoProcessamento)tipoproc))
                    {
                        status = 0;
                    }
                }

                // The shared counter goes by reference so Inserir can update it. The record number
                // arrives here as a double; callers pass long values.
                DadosProcessamento.Inserir(status, loja, caixa, serie, data, nfce, rv, tipoproc, situacao, (TipoExecProcessamento)iTipoExec, CodRej, tipoManutencaoRegistros.Manutencao, ref ProcQtdRegistros, vlrFin, 0, "0", "");
            }
            catch (Exception ex)
            {
                // Swallowed on purpose: RecriarContPend and ProcessarDivergenciaWSLogCFe call this
                // inside per-row loops and keep going after a failed insert.
                _logger.CriarLog("Falha ao inserir registro, erro: " + ex.Message + " / " + ex.StackTrace, false, false, false);
            }
        }
        /// <summary>
        /// A divergence the rejected-records job records as still open (status 0), with the
        /// coupon's value.
        /// </summary>
        public void InserirRegistroDivergencia(ProcessamentoDados procDados, double idWSLinear, int loja, int caixa, int serie,
            DateTime data, long cupomFiscal, string rv, int tipo, string motivo, decimal vlrFin)
        {
            // Always status 0. idWSLinear becomes the lookup id, so a positive id that points to a
            // rejected record replaces motivo with the stored rejection reason.
            InserirRegistroDivergencia(procDados, 0, loja, caixa, serie, data, cupomFiscal, rv, tipo, motivo, idWSLinear, vlrFin);
        }
        /// <summary>
        /// Looks up one record in the monthly files table and returns true when its status_arq is
        /// Rejeitado. In that case it copies the stored code and reason into the ref arguments.
        /// Errors are logged and rethrown to InserirRegistroDivergencia, which swallows them.
        /// </summary>
        private bool VerificarDadosRejeicao(DateTime data, double ID, ref int CodRej, ref string situacao, TipoProcessamento tipoProcessamento)
        {
            var bRetorno = false;
            var dt = new DataTable();
            try
            {
                // These three processing types never take over a rejection reason. They return
                // false before any query runs.
                if (tipoProcessamento == TipoProcessamento.LoteInutilizado || tipoProcessamento == TipoProcessamento.CorrigirDataIncorreta || tipoProcessamento == TipoProcessamento.CorrigirChavesDuplicadas)
                {
                    return false;
                }
                // The table name comes from the record date as month and two-digit year, so a date
                // in March 2024 reads from "wslinear0324_arqs". The id is written straight into
                // the SQL text.
                dt = EvneNex.Model.BaseModel.ExecutaQueryDT("select status_arq, wscstat, wsxmotivo from wslinear" + Convert.ToDateTime(data).ToString("MMyy") + "_arqs " +
                                          "where id = " + ID.ToString());
                if (dt != null)
                {
                    if (dt.Rows.Count > 0)
                    {
                        // If several rows matched, the last rejected row would win. With a query
                        // by id, one row is expected.
                        foreach (DataRow rs in dt.Rows)
                        {
                            if (Convert.ToInt16(rs["status_arq"]) == (int)tiporeg.Rejeitado)
                            {
                                bRetorno = true;
                                // DataRow lookup by column name ignores case when there is no
                                // exact match, so "WsCStat" finds the selected column "wscstat".
                                CodRej = Convert.ToInt32(rs["WsCStat"]);
                                situacao = rs["WsxMotivo"].ToString();
                            }
                        }
                    }
                    // The table is disposed only when the query returned one.
                    dt.Dispose();
                }

                return bRetorno;
            }
            catch (Exception ex)
            {
                _logger.CriarLog("Falha ao verificar rejeicao: " + ex.Message + " / Linha: " + ex.StackTrace, false, false, false);
                throw;
            }
        }
        /// <summary>
        /// Entry point of the maintenance run. data carries the filters that
        /// MonitorNFCe.RetornarFiltrosProcessamento turns into WSFiltros and a run type. Row 1 of
        /// wslinear_processamento_dados reports progress: 2 while an automatic run works, 3 while
        /// any other run works. At the end it is 1 plus the record count for a Completo run, and 0
        /// otherwise.
        /// </summary>
        public void ProcessarManutencaodeRegistros(dynamic data = null, int TipoProcessamentoWS = 0)
        {
            // The month loop keeps going only while this flag is true, so clearing it from
            // elsewhere stops the run after the current month. finally clears it again.
            MonitorNFCe.bTrExecSinc = true;
            // Starts the shared result count at zero for this run.
            ProcQtdRegistros = 0;
            var iRetroativo = 1;
            var iDias = 0;
            WSFiltros filtros = new WSFiltros();
            var procDados = new ProcessamentoDados();
            TipoExecProcessamento TipoExecProc = TipoExecProcessamento.Automatico;
            // Defaults that RecuperaTimeOut overwrites with the current values, which are restored
            // at every exit.
            int TimeOut = 30;
            int TimeConn = 60;
            _logger.CriarLog("Iniciando Processamento de Manutenção de Registros", false, false, false);
            try
            {
                // The current timeouts are saved first, then both are replaced by
                // clsGeral.NetTimeOut for the length of the run.
                Util.RecuperaTimeOut(ref TimeOut, ref TimeConn);
                Util.AtualizaTimeOut(clsGeral.NetTimeOut, clsGeral.NetTimeOut);


                // Fills filtros and TipoExecProc from the dynamic request. The later branches on
                // the run type depend on this call.
                MonitorNFCe.RetornarFiltrosProcessamento(data, ref filtros, ref TipoExecProc);

                procDados.filtros = filtros;

                switch (TipoExecProc)
                {
                    case TipoExecProcessamento.Automatico:
                        // Automatic runs in the first nine days of a month also revisit the
                        // previous month. On day 5, iDias is 1: the first pass uses Today minus
                        // one month, iDias drops to 0, the second pass uses the current month, and
                        // iDias drops to -1, which ends the loop. From day 10 on there is only one
                        // pass.
                        if (DateTime.Now.Day <= 9)
                        {
                            iDias = 1;
                        }
                        else
                        {
                            iDias = 0;
                        }
                        // Marks the run as automatic and in progress, and clears the last error
                        // and count.
                        BaseModel.ExecutaQuery(
                            "update wslinear_processamento_dados set processamento_executado = 2, processamento_erro = '', processamento_qtdregistros = 0 where processamento_id = " +
                            1);
                        break;
                    // Every non-automatic run, Completo included, makes a single pass.
                    default:
                        iDias = 0;
                        // Marks the run as non-automatic and in progress.
                        BaseModel.ExecutaQuery(
                            "update wslinear_processamento_dados set processamento_executado = 3, processamento_erro = '', processamento_qtdregistros = 0 where processamento_id = " +
                            1);
                        break;
                }

                do
                {
                    // A Completo run works on the month of filtros.dataInicio. Every other run
                    // works on today shifted back by the current iDias months.
                    if (TipoExecProc == TipoExecProcessamento.Completo && filtros != null)
                    {
                        procDados.datames = DateTime.Parse(filtros.dataInicio);
                    }
                    else
                    {
                        procDados.datames = DateTime.Today;
                        procDados.datames = procDados.datames.AddMonths(iDias * -1);
                    }
                    // Receives procDados after datames is set for this pass, so it must stay after
                    // the date assignment above.
                    DadosProcessamento.AtualizaMinMaxDias(procDados, TipoExecProc);


                    // TabelaWSLinearArqs is logged as it stands at this point.
                    _logger.CriarLog("Processamento Divergências - TabelaWSLinearArqs: " + procDados.TabelaWSLinearArqs, false, false, false);

                    var listaEmpresas = new List<Empresa>();
                    var emp = new Empresa();
                    if (TipoExecProc == TipoExecProcessamento.Automatico || string.IsNullOrEmpty(filtros.loja))
                    {
                        listaEmpresas = Empresa.Todos(0);
                    }
                    else
                    {
                        emp = Empresa.LocalizarPorCodigo(Convert.ToInt32(filtros.loja), false);
                        if (emp != null)
                        {
                            listaEmpresas.Add(emp);
                        }
                    }
                    if (listaEmpresas != null && listaEmpresas.Count > 0)
                    {
                        foreach (var itemEmpresa in listaEmpresas)
                        {
                            _logger.CriarLog("Processamento Divergências - Loja: " + itemEmpresa.Emp_Codigo, false, false, false);
                            var dtDados = new List<DataRow>();
                            // The company code is converted to a number so it can be padded and
                            // stored in procDados.
                            var iLoja = Convert.ToInt32(itemEmpresa.Emp_Codigo);

                            // filtros.loja is rewritten to three digits, so store 7 becomes "007",
                            // before AtualizarNomeTabelas reads the filters.
                            filtros.loja = iLoja.ToString("000");
                            procDados.Loja = iLoja;


                            // Table names must be set before the structure check and the jobs,
                            // which all take their table names from procDados.
                            DadosProcessamento.AtualizarNomeTabelas(ref procDados, filtros);
                            DadosProcessamento.RefazerEstruturaWSArqsLogCFe(procDados);
                            // Companies in the state of CE are logged and skipped; no job runs for
                            // them.
                            if (itemEmpresa.UF.ToUpper() != "CE")
                            {
                                ExecutarProcessamentos(TipoExecProc, procDados, filtros);
                            }
                            else
                            {
                                _logger.CriarLog("Empresa emissora de CFe, UF: " + itemEmpresa.UF + " Não pode ter processamentos.", false, false, false);
                                continue;
                            }
                        }
                    }
                    // Moves to the next, more recent month. Once iDias goes below zero the loop
                    // ends.
                    iDias -= 1;

                } while (iDias >= 0 && MonitorNFCe.bTrExecSinc);

                // A Completo run finishes with executado 1 and the number of rows counted in
                // ProcQtdRegistros. Other runs return the row to 0 with no count.
                if (TipoExecProc == TipoExecProcessamento.Completo)
                {
                    BaseModel.ExecutaQuery(
                        "update wslinear_processamento_dados set processamento_executado = 1, processamento_qtdregistros = " +
                        ProcQtdRegistros + " where processamento_id = " + 1);
                }
                else
                {
                    BaseModel.ExecutaQuery(
                        "update wslinear_processamento_dados set processamento_executado = 0, processamento_erro = '', processamento_qtdregistros = 0 where processamento_id = " +
                        1);
                }
            }
            catch (Exception ex)
            {
                // Thread abort messages, in Portuguese or English, are ignored: no log, no status
                // update and no rethrow. The finally block still restores the timeouts and clears
                // the flag.
                if (!ex.Message.Contains("O thread estava sendo anulado")
                    && !ex.Message.Contains("Thread abortado")
                    && !ex.Message.Contains("Thread was being aborted")
                    && !ex.Message.Contains("Thread aborted"))
                {
                    _logger.CriarLog(ex.Message + " // " + ex.StackTrace, true, false, false);

                    //Correção de corrompimento de tabela
                    if (procDados != null)
                    {
                        // Passes the error and the current table names to the corruption check, so
                        // that check knows which tables were in use when it failed.
                        Util.VerificaErroCorrompimento(ex.Message, ex.HResult,
                            procDados.TabelaWSLinearArqs, procDados.NomeTabelaLogCfe);
                    }

                    // A Completo run keeps the error text in the status row, with single quotes
                    // doubled for the SQL literal, and does not rethrow.
                    if (TipoExecProc == TipoExecProcessamento.Completo)
                    {
                        BaseModel.ExecutaQuery(
                            "update wslinear_processamento_dados set processamento_executado = 1, processamento_qtdregistros = " +
                            ProcQtdRegistros + ", processamento_erro = '" + (ex.Message + " // " + ex.StackTrace).Replace("'", "''") +
                            "' where processamento_id = " + 1);
                    }
                    else
                    {
                        // Other runs reset the status row, restore the timeouts and rethrow to the
                        // caller.
                        BaseModel.ExecutaQuery(
                            "update wslinear_processamento_dados set processamento_executado = 0, processamento_erro = '', processamento_qtdregistros = 0 where processamento_id = " +
                            1);
                        Util.AtualizaTimeOut(TimeOut, TimeConn);
                        throw;
                    }
                }
            }
            finally
            {
                // Runs on every exit, so the saved timeouts always come back and the counter is
                // zeroed. The closing log line is written on every exit path as well, including
                // after an exception.
                Util.AtualizaTimeOut(TimeOut, TimeConn);
                ProcQtdRegistros = 0;
                _logger.CriarLog("Processamento de Manutenção de Registros foi executado com sucesso", false, false, false);
                // Allows the next run to start and stops any loop that still checks the flag.
                MonitorNFCe.bTrExecSinc = false;
            }

        }

        /// <summary>
        /// Reconciles one record, found either by id or by its store, date, caixa and number. For
        /// each matching row it consults the key, rebuilds and reprocesses the XML that matches the
        /// current status_arq, and writes one divergence row. It returns true when at least one row
        /// was found and false when none was found or an exception occurred.
        /// </summary>
        public bool ProcessarDivergenciaWSLogCFe(ProcessamentoDados procDados, TipoProcessamento tipoProcessamento, int Loja,
            DateTime Data, int Caixa, int Serie, long num_nfce, string num_rv, double ID = 0)
        {
            var bRetorno = false;
            var bProcessa = false;
            var sQuery = "";
            long rv;
            // A num_rv that is not numeric becomes 0. That drops the rv filter from the query and
            // is recorded as "0" in a not-found row.
            if (!long.TryParse(num_rv, out rv))
            {
                rv = 0;
            }


            _logger.CriarLog("Iniciando Processamento de Divergências WSArqs e LogCFe",  false, false, false);
            dynamic retornoXml = null;
            dynamic retornoWs = null;

            var retConsultarChave = new PainelNFCe();
            var newMsg = "";
            var sPath = "";
            var sArquivo = "";
            var TipoProcRej = 0;

            // One XmlDocument and one processor are reused for every row and status branch below.
            var xmlNewDoc = new XmlDocument();
            var processamentoXml = new TaltaBex.ProcessamentosNFCe();
            // Stays 1 in this method, so the catch block always writes the error to the status
            // row.
            var iTentativas = 1;
            try
            {
                
                // Reads from the monthly table named in procDados. That name must already be set
                // by DadosProcessamento.AtualizarNomeTabelas.
                sQuery =
                "select ws.id,ws.data,ws.NomeArq,ws.caixa,ws.rv,ws.num_nfce,ws.serie,ws.loja,ws.tipo_arq,ws.status_arq,ws.chaveNFe,ws.WsNProt_trans,ws.wscstat, ws.qtdrej, ws.vlrNFCe, ws.cod_mod from " + procDados.TabelaWSLinearArqs + " ws ";
                sQuery = sQuery + "where ";
                // With an id, that id alone selects the row, and every other argument is ignored
                // by the query.
                if (ID > 0)
                {
                    sQuery = sQuery + "id = " + ID.ToString();
                }
                else
                {
                    // Without an id, the filter is store, date and caixa, for example "loja = 7
                    // AND data = '2024-03-05' AND caixa = 3". Serie and rv are added only when
                    // they are positive.
                    sQuery = sQuery + "loja = " + Loja.ToString() + " AND data = '" + Convert.ToDateTime(Data).ToString("yyyy-MM-dd") + "' ";
                    sQuery = sQuery + "AND caixa = " + Caixa.ToString() + " ";
                    if (Serie > 0)
                    {
                        sQuery = sQuery + "AND serie = " + Serie.ToString() + " ";
                    }
                    sQuery = sQuery + "AND num_nfce = " + num_nfce.ToString() + " ";
                    if (rv > 0)
                    {
                        sQuery = sQuery + "AND rv = " + rv.ToString();
                    }
                }

                //Carrega os dados a serem processados
                var dtProc = EvneNex.Model.BaseModel.ExecutaQueryDT(sQuery);
                if (dtProc != null && dtProc.Rows.Count > 0)
                {
                    // These working columns carry each row's result from the status branches down
                    // to the single insert at the end of the loop.
                    dtProc.Columns.Add("StatusProcessamento", typeof(short));
                    dtProc.Columns.Add("TipoProcessamento", typeof(short));
                    dtProc.Columns.Add("SituacaoProcessamento", typeof(string));

                    foreach (DataRow rs in dtProc.Rows)
                    {
                        rs["TipoProcessamento"] = (int)tipoProcessamento;
                        bProcessa = false;

                        // Consults the key for this row. The result comes back through retornoWs
                        // and retornoXml by reference.
                        retConsultarChave.WsConsultarChaveNFCe(Convert.ToInt32(rs["caixa"]), Convert.ToInt32(rs["loja"].ToString()), rs["chaveNFe"].ToString(), ref retornoWs, ref retornoXml,
                            Convert.ToInt64(rs["num_nfce"]), Convert.ToInt32(rs["serie"]), Convert.ToInt64(rs["rv"]), Convert.ToDateTime(rs["data"]).ToString("yyyy-MM-dd"), Convert.ToDouble(rs["id"]), Convert.ToInt32(rs["tipo_arq"]));

                        // status_arq is read again from the database instead of from the row
                        // loaded above, so any change made by the consultation is seen.
                        var iStatusArq = Convert.ToInt32(DBHelper.LerNome(procDados.TabelaWSLinearArqs, "id = " + Convert.ToDouble(rs["id"]).ToString(), "status_arq", "N"));
                        if (retornoXml != null && retornoXml.strRetorno != null)
                        {
                            int cStat = Convert.ToInt32(retornoXml.strRetorno.cStat);
                            // cStat 656 is logged as "Consumo Indevido" and raised. The catch
                            // block then returns false, and the remaining rows are not processed.
                            if (cStat == 656)
                            {
                                _logger.CriarLog("Processamento de Divergência WSLogCFe abortado por retorno 656 - Consumo Indevido", true, false, false);
                                throw new Exception("Rejeicao 656 - Consumo Indevido");
                            }
                            else if (cStat == 101 && tipoProcessamento == TipoProcessamento.ReverterCasoSIANparaEfetivo)
                            {
                                // Only for the ReverterCasoSIANparaEfetivo job, when the
                                // consultation returns cStat 101: an RV is created with first
                                // argument 6 for this caixa, store, rv and date.
                                clsGeral.CriarRV(6, Convert.ToInt32(rs["caixa"]), Convert.ToInt32(rs["loja"]), Convert.ToInt64(rs["rv"]), "",
                                    Convert.ToDateTime(rs["data"]).ToString("yyyy-MM-dd"), 0, 0);
                            }
                            else if (cStat == 100 && tipoProcessamento == TipoProcessamento.CancelamentoIndevido)
                            {
                                bProcessa = true;
                            }
                        }
                        else if (tipoProcessamento == TipoProcessamento.CancelamentoIndevido)
                        {
                            bProcessa = true;
                        }

                        if (bProcessa)
                        {
                            bProcessa = false;
                        }

                        // Pending, contingency or rejected records are first rebuilt through
                        // RecriarContPend, which writes its own divergence row. status_arq is then
                        // read again so the branches below see the result of the rebuild.
                        switch (iStatusArq)
                        {
                            case (int)tiporeg.Pendente:
                            case (int)tiporeg.Contingencia:
                            case (int)tiporeg.Rejeitado:
                                RecriarContPend(procDados, Convert.ToInt16(rs["tipo_arq"]), rs, (int)tipoProcessamento);
                                iStatusArq = Convert.ToInt32(DBHelper.LerNome(procDados.TabelaWSLinearArqs, "id = " + Convert.ToDouble(rs["id"]).ToString(), "status_arq", "N"));
                                break;
                        }
                        // The record is still pending or in contingency after the rebuild, so it
                        // is recorded as unresolved with a message saying it could not be
                        // transmitted.
                        if (iStatusArq == (int)tiporeg.Pendente || iStatusArq == (int)tiporeg.Contingencia)
                        {
                            bProcessa = true;
                            rs["StatusProcessamento"] = Convert.ToInt16(0);
                            rs["SituacaoProcessamento"] = "Não foi possível transmitir para a SEFAZ, verifique.";
                        }
                        else if (iStatusArq == (int)tiporeg.Rejeitado)
                        {
                            if (tipoProcessamento != TipoProcessamento.CorrigirChavesDuplicadas
                                || tipoProcessamento != TipoProcessamento.CorrigirDataIncorreta
                                || tipoProcessamento != TipoProcessamento.LoteInutilizado)
                            {
                                // Recorded as status 0 with the rejection message. Because the id
                                // is passed on, InserirRegistroDivergencia may replace this text
                                // with the stored rejection reason.
                                bProcessa = true;
                                rs["StatusProcessamento"] = Convert.ToInt16(0);
                                rs["SituacaoProcessamento"] = "Arquivo com Rejeição SEFAZ, verifique.";
                            }
                            else
                            {
                                bProcessa = true;
                            }
                        }
                        //Bloco capturado
                        if (iStatusArq == (int)tiporeg.Capturado
                            || iStatusArq == (int)tiporeg.Contingencia)
                        {
                            // Per-day folder for authorized files:
                            // "<base>\NFCe\03-2024\Dia-05\Filial-07" for store 7 on 5 March 2024.
                            sPath = clsGeralBM.RetornaDiretorioBase() + "\\NFCe\\" + Convert.ToDateTime(rs["data"]).ToString("MM-yyyy") + "\\Dia-"
                                  + Convert.ToDateTime(rs["data"]).ToString("dd") + "\\Filial-" + Convert.ToInt32(rs["loja"]).ToString("00");
                            // Authorized file name pattern "NFe<chave>-procNFe.xml.<caixa>".
                            sArquivo = "NFe" + rs["chaveNfe"].ToString() + "-procNFe.xml." + Convert.ToInt32(rs["caixa"]).ToString("000");
                            string sNewFile = sPath + "\\" + sArquivo;
                            if (!File.Exists(sNewFile))
                            {
                                // The file is rebuilt only when it is missing. sNewFile is passed
                                // by reference, so the existence check below looks at whatever
                                // path RecriarArquivo left there.
                                retConsultarChave.RecriarArquivo(rs, false, iStatusArq, sPath, Convert.ToInt32(rs["Loja"]), ref sNewFile);
                            }

                            if (File.Exists(sNewFile))
                            {
                                xmlNewDoc.Load(sNewFile);
                                // The XML declaration is removed before the document text is
                                // handed to the NFe processor with code "00".
                                processamentoXml.Processar_NFCe(Util.RemoveXMLDeclaration(xmlNewDoc.InnerXml), ProcessamentosNFCe.TipoXML.NFe,
                                            Convert.ToInt64(rs["rv"]), Convert.ToInt32(rs["loja"]), Convert.ToInt32(rs["caixa"]), rs["data"].ToString(),
                                            "00",false);
                            }

                            // A contingency record stays open (status 0) even after its XML is
                            // processed. A captured record is resolved (status 1).
                            if (iStatusArq == (int)tiporeg.Contingencia)
                            {
                                rs["StatusProcessamento"] = Convert.ToInt16(0);
                            }
                            else
                            {
                                rs["StatusProcessamento"] = Convert.ToInt16(1);
                            }
                            bProcessa = true;
                        }
                        else if (iStatusArq == (int)tiporeg.Cancelado) //Bloco cancelado
                        {
                            // Cancelled: first makes sure the authorized file exists, then does
                            // the same for the cancellation event in the Cancelamentos subfolder.
                            // Only the cancellation XML is processed, with code "02".
                            sPath = clsGeralBM.RetornaDiretorioBase() + "\\NFCe\\" + Convert.ToDateTime(rs["data"]).ToString("MM-yyyy") + "\\Dia-"
                                  + Convert.ToDateTime(rs["data"]).ToString("dd") + "\\Filial-" + Convert.ToInt32(rs["loja"]).ToString("00");
                            sArquivo = "NFe" + rs["chaveNfe"].ToString() + "-procNFe.xml." + Convert.ToInt32(rs["caixa"]).ToString("000");
                            string sNewFile = sPath + "\\" + sArquivo;
                            if (!File.Exists(sNewFile))
                            {
                                retConsultarChave.RecriarArquivo(rs, false, iStatusArq, sPath, Convert.ToInt32(rs["Loja"]), ref sNewFile,
                                    Convert.ToInt32(rs["tipo_arq"]), true, false);
                            }

                            if (File.Exists(sNewFile))
                            {
                                xmlNewDoc.Load(sNewFile);
                            }

                            sPath = clsGeralBM.RetornaDiretorioBase() + "\\NFCe\\" + Convert.ToDateTime(rs["data"]).ToString("MM-yyyy") + "\\Dia-"
                                  + Convert.ToDateTime(rs["data"]).ToString("dd") + "\\Filial-" + Convert.ToInt32(rs["loja"]).ToString("00") + "\\Cancelamentos";
                            // Cancellation file name pattern "NFe<chave>-CancNFe.xml.<caixa>".
                            sArquivo = "NFe" + rs["chaveNfe"].ToString() + "-CancNFe.xml." + Convert.ToInt32(rs["caixa"]).ToString("000");
                            sNewFile = sPath + "\\" + sArquivo;
                            if (!File.Exists(sNewFile))
                            {
                                retConsultarChave.RecriarArquivo(rs, false, iStatusArq, sPath, Convert.ToInt32(rs["Loja"]), ref sNewFile,
                                    Convert.ToInt32(rs["tipo_arq"]), false, false);
                            }

                            if (File.Exists(sNewFile))
                            {
                                xmlNewDoc.Load(sNewFile);
                                processamentoXml.Processar_NFCe(Util.RemoveXMLDeclaration(xmlNewDoc.InnerXml), ProcessamentosNFCe.TipoXML.Cancelamento,
                                            Convert.ToInt64(rs["rv"]), Convert.ToInt32(rs["loja"]), Convert.ToInt32(rs["caixa"]), rs["data"].ToString(),
                                            "02",false);
                            }
                            // Marked resolved whether or not either file could be found or
                            // rebuilt.
                            rs["StatusProcessamento"] = Convert.ToInt16(1);
                            bProcessa = true;
                        }
                        else if (iStatusArq == (int)tiporeg.Inutilizado) //Bloco inutilizado
                        {
                            // When a protocol number is stored, the voiding file is named after it
                            // and kept in the Inutilizados subfolder, and it is processed with
                            // code "05".
                            if (rs["WsNProt_trans"].ToString() != "")
                            {
                                sPath = clsGeralBM.RetornaDiretorioBase() + "\\NFCe\\" + Convert.ToDateTime(rs["data"]).ToString("MM-yyyy") + "\\Dia-"
                                     + Convert.ToDateTime(rs["data"]).ToString("dd") + "\\Filial-" + Convert.ToInt32(rs["loja"]).ToString("00") + "\\Inutilizados";
                                sArquivo = "NFe" + rs["WsNProt_trans"].ToString() + "-InutNFe.xml." + Convert.ToInt32(rs["caixa"]).ToString("000");
                                string sNewFile = sPath + "\\" + sArquivo;
                                if (!File.Exists(sNewFile))
                                {
                                    retConsultarChave.RecriarArquivo(rs, false, iStatusArq, sPath, Convert.ToInt32(rs["Loja"]), ref sNewFile);
                                }

                                if (File.Exists(sNewFile))
                                {
                                    xmlNewDoc.Load(sNewFile);
                                    processamentoXml.Processar_NFCe(Util.RemoveXMLDeclaration(xmlNewDoc.InnerXml), ProcessamentosNFCe.TipoXML.Inutilizacao,
                                                Convert.ToInt64(rs["rv"]), Convert.ToInt32(rs["loja"]), Convert.ToInt32(rs["caixa"]), rs["data"].ToString(),
                                                "05",false);
                                }
                                rs["StatusProcessamento"] = Convert.ToInt16(1);
                                bProcessa = true;
                            }
                            else
                            {
                                // Without a stored protocol, the single number is voided through
                                // the web service: NumINI equals NumFIM, and the request is dated
                                // now.
                                xmlNewDoc.PreserveWhitespace = false;
                                var retIn = WsNFCe.InutilizarNFCe(new EvneNex.Model.DTOs.InutilizacaoDto
                                {
                                    Caixa = Convert.ToInt32(rs["caixa"]),
                                    SerieNFCe = rs["serie"].ToString(),
                                    Data = DateTime.Now,
                                    Loja = Convert.ToInt32(rs["loja"]),
                                    MotivoInut = "Falha no processamento da sequencia",
                                    NumINI = Convert.ToInt64(rs["num_nfce"]),
                                    NumFIM = Convert.ToInt64(rs["num_nfce"]),
                                    ChaveNFCe = rs["chaveNFe"].ToString()
                                });
                                if (retIn.Response != null && retIn.Response.infInut != null)
                                {
                                    // Only these three return codes, and only with a non-empty
                                    // returned XML, count as resolved. Any other answer leaves
                                    // bProcessa false, so the row is recorded as unresolved.
                                    switch (retIn.Response.infInut.cStat)
                                    {
                                        case 102:
                                        case 206:
                                        case 563:
                                            if (!String.IsNullOrEmpty(retIn.Xml))
                                            {
                                                rs["StatusProcessamento"] = Convert.ToInt16(1);
                                                bProcessa = true;
                                            }
                                            break;
                                    }
                                }
                            }
                        }
                        else if (iStatusArq == (int)tiporeg.Denegado) //Bloco denegado
                        {
                            // Denied records use the Denegados subfolder and the name
                            // "NFe<chave>-DenegNFe.xml.<caixa>", and are processed with code "04".
                            sPath = clsGeralBM.RetornaDiretorioBase() + "\\NFCe\\" + Convert.ToDateTime(rs["data"]).ToString("MM-yyyy") + "\\Dia-"
                                 + Convert.ToDateTime(rs["data"]).ToString("dd") + "\\Filial-" + Convert.ToInt32(rs["loja"]).ToString("00") + "\\Denegados";
                            sArquivo = "NFe" + rs["chaveNfe"].ToString() + "-DenegNFe.xml." + Convert.ToInt32(rs["caixa"]).ToString("000");
                            string sNewFile = sPath + "\\" + sArquivo;
                            if (!File.Exists(sNewFile))
                            {
                                retConsultarChave.RecriarArquivo(rs, false, iStatusArq, sPath, Convert.ToInt32(rs["Loja"]), ref sNewFile);
                            }

                            if (File.Exists(sNewFile))
                            {
                                xmlNewDoc.Load(sNewFile);
                                processamentoXml.Processar_NFCe(Util.RemoveXMLDeclaration(xmlNewDoc.InnerXml), ProcessamentosNFCe.TipoXML.Denegacao,
                                            Convert.ToInt64(rs["rv"]), Convert.ToInt32(rs["loja"]), Convert.ToInt32(rs["caixa"]), rs["data"].ToString(),
                                            "04",false);
                            }
                            // Marked resolved whether or not the denial file was found.
                            rs["StatusProcessamento"] = Convert.ToInt16(1);
                            bProcessa = true;
                        }

                        // The row's own status and situation are recorded. A branch that never set
                        // SituacaoProcessamento leaves it as DBNull, which ToString turns into an
                        // empty text.
                        if (bProcessa)
                        {
                            InserirRegistroDivergencia(procDados, Convert.ToInt16(rs["StatusProcessamento"]), Convert.ToInt32(rs["Loja"]), Convert.ToInt32(rs["caixa"]),
                                Convert.ToInt32(rs["serie"]), Convert.ToDateTime(rs["data"]),
                                Convert.ToInt64(rs["num_nfce"]), rs["rv"].ToString(), Convert.ToInt16(rs["TipoProcessamento"]), rs["SituacaoProcessamento"].ToString(),
                                Convert.ToDouble(rs["id"]));
                        }
                        else
                        {
                            // Covers every status no branch above handled, and failed voiding
                            // attempts. Both are recorded as status 0 with a generic message.
                            rs["StatusProcessamento"] = Convert.ToInt16(0);
                            rs["SituacaoProcessamento"] = "Não foi possível resolver a divergência";

                            InserirRegistroDivergencia(procDados, Convert.ToInt16(rs["StatusProcessamento"]), Convert.ToInt32(rs["Loja"]), Convert.ToInt32(rs["caixa"]),
                                Convert.ToInt32(rs["serie"]), Convert.ToDateTime(rs["data"]),
                                Convert.ToInt64(rs["num_nfce"]), rs["rv"].ToString(), Convert.ToInt16(rs["TipoProcessamento"]), rs["SituacaoProcessamento"].ToString(),
                                Convert.ToDouble(rs["id"]));
                        }

                        // A 300 ms pause between rows, including after the pause already taken
                        // inside RecriarContPend.
                        Thread.Sleep(300);
                    }
                    // True once the rows were found and walked, even when some of them were
                    // recorded as unresolved.
                    return true;
                }

                // No record matched. A status 0 row is written without an id, so no rejection
                // lookup replaces its message.
                InserirRegistroDivergencia(procDados, 0, Loja, Caixa,
                            Serie, Data,
                            num_nfce, rv.ToString(), (int)tipoProcessamento, "Não foi possível localizar o registro na tabela do WSLinear");
                return false;
            }
            catch (Exception ex)
            {
                // Only the Portuguese abort message is filtered here. Any other error, the 656
                // rejection included, is logged and saved in row 1.
                if (!ex.Message.Contains("O thread estava sendo anulado"))
                {
                    _logger.CriarLog(ex.Message + " // " + ex.StackTrace,  true, false, false);
                    if (iTentativas == 1)
                    {
                        EvneNex.Model.BaseModel.ExecutaQuery(
                            "update wslinear_processamento_dados set processamento_erro = '" + (ex.Message + " // " + ex.StackTrace).Replace("'", "''") + "' where processamento_id = " +
                            1);
                    }
                }
                return false;
            }
        }

        /// <summary>
        /// Runs the correction jobs for one store and month in a fixed order: 10, 8, 12, 13, 2, 4
        /// or 5, 9, 6 or 3, 7, 11, 14, 16. A job runs when its number is enabled and the run is
        /// automatic or the request lists one of the processing types checked for it. Nothing runs
        /// when the period has a fiscal closing. Errors are logged and rethrown.
        /// </summary>
        private void ExecutarProcessamentos(TipoExecProcessamento TipoExecProc, ProcessamentoDados procDados, WSFiltros filtros)
        {
            // Fallback list of every job number. It is used when the configuration cannot be read,
            // yields no numbers, or the run is Completo.
            var sListaP = "1;2;3;4;5;6;7;8;9;10;11;12;13;14;15;16;17";
            try
            {
                _logger.CriarLog("Processamento Manutencao Registros - Loja: " + procDados.Loja + " / Mês: " + procDados.datames.ToString("MM/yyyy"), false, false, false);
                var lstProcessamentosHabilitados = new List<int>();

                try
                {
                    // proc_habilitados is a semicolon-separated list, so "2;10;16" gives [2, 10,
                    // 16]. A trailing or doubled separator yields an empty entry, which the
                    // conversion below rejects.
                    var habilitados = DBHelper
                        .LerNome("wslinear_configuracoes", "habilitado = 1", "proc_habilitados", "C")
                        .Split(';')
                        .ToList();
                    for (int i = 0; i < habilitados.Count; i++)
                    {
                        try
                        {
                            lstProcessamentosHabilitados.Add(Convert.ToInt32(habilitados[i]));
                        }
                        catch
                        {
                            // A non-numeric entry in proc_habilitados is logged and skipped. The
                            // remaining entries are still read.
                            _logger.CriarLog("Processamento habilitado ignorado: '" + habilitados[i] + "'", false, false, false);
                            continue;
                        }
                    }
                }
                catch (Exception ex)
                {
                    // If the configuration cannot be read at all, the run falls back to the full
                    // list instead of stopping.
                    _logger.CriarLog("Erro ao obter processamentos habilitados: " + ex.Message, false, false, false);

                    lstProcessamentosHabilitados = sListaP.Split(';').Select(int.Parse).ToList();
                }
                Util.CriarLog(" Manutencao Registros - Processamentos Habilitados: " + sListaP, "", "", false, false, false, false, TipoLog.MensagemEnter);

                // A Completo run always uses the full list, whatever the configuration says.
                if (lstProcessamentosHabilitados == null || lstProcessamentosHabilitados.Count == 0 || TipoExecProc == TipoExecProcessamento.Completo)
                {
                    lstProcessamentosHabilitados = sListaP.Split(';').Select(int.Parse).ToList();
                }

                // A period with a fiscal closing is left untouched. Both the reason and the end of
                // processing are logged, and no job runs.
                if (Util.PossuiFechamentoFiscal(procDados.Loja, procDados.datames))
                {
                    _logger.CriarLog("Período com Fechamento Fiscal. Para que a rotina possa ser executada é necessário que reabra o período Fiscal no DorvaTro", false, false, false);
                    _logger.CriarLog("Fim do Processamento Manutencao Registros - Loja: " + procDados.Loja + " / Mês: " + procDados.datames.ToString("MM/yyyy"), false, false, false);
                    return;
                }

                //Primeiro incluir registros que faltam de empresas diferentes e criar chaves inexistentes
                if (lstProcessamentosHabilitados.Contains(10))
                {
                    // For non-automatic runs filtros.listaProcessamentos must not be null, because
                    // the Contains calls run as soon as the first test is false.
                    if (TipoExecProc == TipoExecProcessamento.Automatico || filtros.listaProcessamentos.Contains(TipoProcessamento.DivergenciasEmpresa)
                     || filtros.listaProcessamentos.Contains(TipoProcessamento.IncluirRegsLogCfe) || filtros.listaProcessamentos.Contains(TipoProcessamento.EncontrarDivergencias)
                     || filtros.listaProcessamentos.Contains(TipoProcessamento.Contingencia) || filtros.listaProcessamentos.Contains(TipoProcessamento.Pendentes)
                     || filtros.listaProcessamentos.Contains(TipoProcessamento.ProcessarRejeicao539) || filtros.listaProcessamentos.Contains(TipoProcessamento.ProcessarDivergenciasStatus)
                     || filtros.listaProcessamentos.Contains(TipoProcessamento.BuscaDuplicados))
                    {

                        var divXMLEmpresa = new DivergenciaXMLEmpresa();
                        divXMLEmpresa.Executar(procDados);
                    }
                }
                else
                {
                    _logger.CriarLog("Processameto 10 desabilitado - Não será executado",  false, false, false);
                }

                // Job 8 is CorrigirChavesDuplicadas. It has the widest set of triggering types,
                // including LoteInutilizado and CorrigirDataIncorreta.
                if (lstProcessamentosHabilitados.Contains(8))
                {
                    if (TipoExecProc == TipoExecProcessamento.Automatico || filtros.listaProcessamentos.Contains(TipoProcessamento.CorrigirChavesDuplicadas)
                     || filtros.listaProcessamentos.Contains(TipoProcessamento.IncluirRegsLogECFs) || filtros.listaProcessamentos.Contains(TipoProcessamento.IncluirRegsLogCfe)
                     || filtros.listaProcessamentos.Contains(TipoProcessamento.EncontrarDivergencias) || filtros.listaProcessamentos.Contains(TipoProcessamento.Contingencia)
                     || filtros.listaProcessamentos.Contains(TipoProcessamento.Pendentes) || filtros.listaProcessamentos.Contains(TipoProcessamento.ProcessarRejeicao539)
                     || filtros.listaProcessamentos.Contains(TipoProcessamento.ProcessarDivergenciasStatus) || filtros.listaProcessamentos.Contains(TipoProcessamento.BuscaDuplicados)
                     || filtros.listaProcessamentos.Contains(TipoProcessamento.LoteInutilizado) || filtros.listaProcessamentos.Contains(TipoProcessamento.CorrigirDataIncorreta))
                    {
                        var CorrigirChavesDuplicadas = new CorrigirChavesDuplicadas();
                        CorrigirChavesDuplicadas.Executar(procDados);
                    }
                }
                else
                {
                    _logger.CriarLog("Processameto 8 desabilitado - Não será executado",  false, false, false);
                }

                // Job 12 is CorrigirRegDuplicado. ExecutarProcessamento12 uses the same trigger
                // set.
                if (lstProcessamentosHabilitados.Contains(12))
                {
                    if (TipoExecProc == TipoExecProcessamento.Automatico || filtros.listaProcessamentos.Contains(TipoProcessamento.LoteInutilizado)
                     || filtros.listaProcessamentos.Contains(TipoProcessamento.IncluirRegsLogCfe) || filtros.listaProcessamentos.Contains(TipoProcessamento.EncontrarDivergencias)
                     || filtros.listaProcessamentos.Contains(TipoProcessamento.Contingencia) || filtros.listaProcessamentos.Contains(TipoProcessamento.Pendentes)
                     || filtros.listaProcessamentos.Contains(TipoProcessamento.ProcessarRejeicao539) || filtros.listaProcessamentos.Contains(TipoProcessamento.ProcessarDivergenciasStatus)
                     || filtros.listaProcessamentos.Contains(TipoProcessamento.BuscaDuplicados) || filtros.listaProcessamentos.Contains(TipoProcessamento.CorrigirDataIncorreta))
                    {
                        var CorrigirRegDuplicado = new CorrigirRegDuplicado();
                        CorrigirRegDuplicado.Executar(procDados);
                    }
                }
                else
                {
                    _logger.CriarLog("Processameto 12 desabilitado - Não será executado",  false, false, false);
                }

                // Job 13 is CorrigirDataIncorreta.
                if (lstProcessamentosHabilitados.Contains(13))
                {
                    if (TipoExecProc == TipoExecProcessamento.Automatico || filtros.listaProcessamentos.Contains(TipoProcessamento.CorrigirDataIncorreta)
                     || filtros.listaProcessamentos.Contains(TipoProcessamento.IncluirRegsLogECFs) || filtros.listaProcessamentos.Contains(TipoProcessamento.IncluirRegsLogCfe)
                     || filtros.listaProcessamentos.Contains(TipoProcessamento.EncontrarDivergencias) || filtros.listaProcessamentos.Contains(TipoProcessamento.Contingencia)
                     || filtros.listaProcessamentos.Contains(TipoProcessamento.Pendentes) || filtros.listaProcessamentos.Contains(TipoProcessamento.ProcessarRejeicao539)
                     || filtros.listaProcessamentos.Contains(TipoProcessamento.ProcessarDivergenciasStatus) || filtros.listaProcessamentos.Contains(TipoProcessamento.BuscaDuplicados))
                    {
                        var CorrigirDataIncorreta = new CorrigirDataIncorreta();
                        CorrigirDataIncorreta.Executar(procDados);
                    }
                }
                else
                {
                    _logger.CriarLog("Processameto 13 desabilitado - Não será executado",  false, false, false);
                }

                if (lstProcessamentosHabilitados.Contains(1))
                {
                    _logger.CriarLog("Processameto 1 desabilitado - Não será executado",  false, false, false);
                }
                else
                {
                    _logger.CriarLog("Processameto 1 desabilitado - Não será executado",  false, false, false);
                }

                // Job 2 is RegFaltantesWSArqs. It is triggered by IncluirRegsLogCfe,
                // IncluirRegsLogECFs or ProcessarDivergenciasStatus.
                if (lstProcessamentosHabilitados.Contains(2))
                {
                    if ((TipoExecProc == TipoExecProcessamento.Automatico || filtros.listaProcessamentos.Contains(TipoProcessamento.IncluirRegsLogCfe) || filtros.listaProcessamentos.Contains(TipoProcessamento.IncluirRegsLogECFs) || filtros.listaProcessamentos.Contains(TipoProcessamento.ProcessarDivergenciasStatus)))
                    {
                        var regFaltantesWSArqs = new RegFaltantesWSArqs();
                        regFaltantesWSArqs.Executar(procDados);
                    }
                }
                else
                {
                    _logger.CriarLog("Processameto 2 desabilitado - Não será executado",  false, false, false);
                }

                // Enabling either 4 or 5 runs ContPendNaoTransmitido. The log line for the
                // disabled case names only 4.
                if (lstProcessamentosHabilitados.Contains(4) || lstProcessamentosHabilitados.Contains(5))
                {
                    if ( TipoExecProc == TipoExecProcessamento.Automatico
                        || filtros.listaProcessamentos.Contains(TipoProcessamento.ProcessarDivergenciasStatus)
                        || filtros.listaProcessamentos.Contains(TipoProcessamento.Contingencia)
                        || filtros.listaProcessamentos.Contains(TipoProcessamento.Pendentes)
                        || filtros.listaProcessamentos.Contains(TipoProcessamento.IncluirRegsLogCfe))
                    {
                        var ContPendNaoTransmitido = new ContPendNaoTransmitido(TipoLog.Manutencao);
                        ContPendNaoTransmitido.Executar(procDados);
                    }
                }
                else
                {
                    _logger.CriarLog("Processameto 4 desabilitado - Não será executado",  false, false, false);
                }

                if (lstProcessamentosHabilitados.Contains(9))
                {
                    // Job 9 is RegStatusRejeitado, triggered only by ProcessarRejeicao539 outside
                    // automatic runs. Its Executar gets true as the second argument.
                    if (TipoExecProc == TipoExecProcessamento.Automatico || filtros.listaProcessamentos.Contains(TipoProcessamento.ProcessarRejeicao539))
                    {
                        var RegStatusRejeitado = new RegStatusRejeitado(TipoLog.Manutencao);
                        RegStatusRejeitado.Executar(procDados,true);
                    }
                }
                else
                {
                    _logger.CriarLog("Processameto 9 desabilitado - Não será executado",  false, false, false);
                }

                // Enabling either 6 or 3 runs DivergenciaStatusWSLogCFe.
                if (lstProcessamentosHabilitados.Contains(6) || lstProcessamentosHabilitados.Contains(3))
                {
                    if (TipoExecProc == TipoExecProcessamento.Automatico
                        || filtros.listaProcessamentos.Contains(TipoProcessamento.ProcessarDivergenciasStatus)
                        || filtros.listaProcessamentos.Contains(TipoProcessamento.EncontrarDivergencias)
                        || filtros.listaProcessamentos.Contains(TipoProcessamento.RVSemRelacaoNFCe))
                    {
                        var DivergenciaStatusWSLogCFe = new DivergenciaStatusWSLogCFe();
                        DivergenciaStatusWSLogCFe.Executar(procDados);
                    }
                }
                else
                {
                    _logger.CriarLog("Processameto 6 desabilitado - Não será executado",  false, false, false);
                }

                // Job 7 is DivergenciaLogCFeTribPis, triggered by BuscaDuplicados.
                if (lstProcessamentosHabilitados.Contains(7))
                {
                    if (TipoExecProc == TipoExecProcessamento.Automatico
                        || filtros.listaProcessamentos.Contains(TipoProcessamento.BuscaDuplicados))
                    {
                        var DivergenciaLogCFeTribPis = new DivergenciaLogCFeTribPis();
                        DivergenciaLogCFeTribPis.Executar(procDados);
                    }
                }
                else
                {
                    _logger.CriarLog("Processameto 7 desabilitado - Não será executado",  false, false, false);
                }



                // Job 11 is RVSemRelacionamentoNFCe, triggered by RVSemRelacaoNFCe.
                if (lstProcessamentosHabilitados.Contains(11))
                {
                    if (TipoExecProc == TipoExecProcessamento.Automatico
                        || filtros.listaProcessamentos.Contains(TipoProcessamento.RVSemRelacaoNFCe))
                    {
                        var RVSemRelacionamentoNFCe = new RVSemRelacionamentoNFCe();
                        RVSemRelacionamentoNFCe.Executar(procDados);
                    }
                }
                else
                {
                    _logger.CriarLog("Processameto 11 desabilitado - Não será executado",  false, false, false);
                }

                // Job 14 is XMLCanceladoRVEfetivo, triggered by ReverterCasoSIANparaEfetivo.
                if (lstProcessamentosHabilitados.Contains(14))
                {
                    if (TipoExecProc == TipoExecProcessamento.Automatico
                        || filtros.listaProcessamentos.Contains(TipoProcessamento.ReverterCasoSIANparaEfetivo))
                    {
                        var XMLCanceladoRVEfetivo = new XMLCanceladoRVEfetivo();
                        XMLCanceladoRVEfetivo.Executar(procDados);
                    }
                }
                else
                {
                    _logger.CriarLog("Processameto 14 desabilitado - Não será executado",  false, false, false);
                }

                // Job 15 only writes a log line, and only when it is disabled.
                if (!lstProcessamentosHabilitados.Contains(15))
                {
                    _logger.CriarLog("Processameto 15 desabilitado - Não será executado",  false, false, false);
                }

                // Job 16 is Contingencia539NaoRemovido, triggered by BuscaRVDuplicados.
                if (lstProcessamentosHabilitados.Contains(16))
                {
                    if (TipoExecProc == TipoExecProcessamento.Automatico
                        || filtros.listaProcessamentos.Contains(TipoProcessamento.BuscaRVDuplicados))
                    {
                        var Contingencia539NaoRemovido = new Contingencia539NaoRemovido();
                        Contingencia539NaoRemovido.Executar(procDados);
                    }
                }
                else
                {
                    _logger.CriarLog("Processameto 16 desabilitado - Não será executado",  false, false, false);
                }

                _logger.CriarLog("Fim do Processamento Manutencao Registros - Loja: " + procDados.Loja + " / Mês: " + procDados.datames.ToString("MM/yyyy"), false, false, false);
            }
            catch (Exception ex)
            {
                // Rethrown so that ProcessarManutencaodeRegistros can record the error in the
                // status row.
                _logger.CriarLog("Falha ao executar processamentos: " + ex.Message + " / " + ex.StackTrace, false, false, false);
                throw;
            }
        }

        /// <summary>
        /// Runs only job 12 (CorrigirRegDuplicado) for one store and month. It applies the same
        /// fiscal closing stop and trigger set as ExecutarProcessamentos but does not read the
        /// enabled-jobs configuration. Errors are logged and rethrown.
        /// </summary>
        private void ExecutarProcessamento12(TipoExecProcessamento TipoExecProc, ProcessamentoDados procDados, WSFiltros filtros)
        {
            try
            {
                _logger.CriarLog("Processamento Manutencao Registros 12 - Loja: " + procDados.Loja + " / Mês: " + procDados.datames.ToString("MM/yyyy"), false, false, false);

                if (Util.PossuiFechamentoFiscal(procDados.Loja, procDados.datames))
                {
                    _logger.CriarLog("Período com Fechamento Fiscal. Para que a rotina possa ser executada é necessário que reabra o período Fiscal no DorvaTro", false, false, false);
                    _logger.CriarLog("Fim do Processamento Manutencao Registros - Loja: " + procDados.Loja + " / Mês: " + procDados.datames.ToString("MM/yyyy"), false, false, false);
                    return;
                }

                // Same processing types as the job 12 block in ExecutarProcessamentos. The same
                // non-null precondition on filtros.listaProcessamentos applies to non-automatic
                // runs.
                if (TipoExecProc == TipoExecProcessamento.Automatico || filtros.listaProcessamentos.Contains(TipoProcessamento.LoteInutilizado)
                     || filtros.listaProcessamentos.Contains(TipoProcessamento.IncluirRegsLogCfe) || filtros.listaProcessamentos.Contains(TipoProcessamento.EncontrarDivergencias)
                     || filtros.listaProcessamentos.Contains(TipoProcessamento.Contingencia) || filtros.listaProcessamentos.Contains(TipoProcessamento.Pendentes)
                     || filtros.listaProcessamentos.Contains(TipoProcessamento.ProcessarRejeicao539) || filtros.listaProcessamentos.Contains(TipoProcessamento.ProcessarDivergenciasStatus)
                     || filtros.listaProcessamentos.Contains(TipoProcessamento.BuscaDuplicados) || filtros.listaProcessamentos.Contains(TipoProcessamento.CorrigirDataIncorreta))
                {
                    var CorrigirRegDuplicado = new CorrigirRegDuplicado();
                    CorrigirRegDuplicado.Executar(procDados);
                }

                _logger.CriarLog("Fim do Processamento Manutencao Registros 12 - Loja: " + procDados.Loja + " / Mês: " + procDados.datames.ToString("MM/yyyy"), false, false, false);
            }
            catch (Exception ex)
            {
                _logger.CriarLog("Falha ao executar processamentos: " + ex.Message + " / " + ex.StackTrace, false, false, false);
                throw;
            }
        }
        #endregion



        /// <summary>
        /// Disposes the logger even when the caller supplied it through the constructor.
        /// </summary>
        public void Dispose()
        {
            _logger.Dispose();
        }
    }
}
