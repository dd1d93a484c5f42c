/*
 * Queues and completes file-recreation jobs in wslinear_processamento, and tracks the batch state
 * in the wslinear_processamento_dados row with processamento_id 3. Consultar builds filters from
 * the request and dispatches by TipoArquivo. Inserir queues one processing row per file found in
 * the month's archive table, per missing number in a range, or a single pdv_logs request.
 * Processar takes a returned file, saves it under the application directory, forwards RV and TF
 * files, and writes the row's status. Finalizar marks the batch done with a count. The last
 * Empresa loaded is cached in a static field that all calls share.
 */
using System;
using DorveTo.DTO.Processamentos.ProcessamentoRegistros;
using System.Collections.Generic;

namespace DorveTo.Model.Processamentos
{
    class RecriarArquivo
    {
        /// <summary>
        /// Shared across all calls. Processar reloads it whenever the cached company code differs
        /// from the incoming store.
        /// </summary>
        static EvneNex.Model.Empresa empresa;

        /// <summary>
        /// Returns an empty list when no rows match and null when the query throws, so callers have
        /// to handle both.
        /// </summary>
        public static List<RecriarArquivo_Dados> Retornar(int filial, int caixa, int pdv_logs = 3)
        {
            try
            {
                List<RecriarArquivo_Dados> _retNumero = new List<RecriarArquivo_Dados>();

                // Lists the rows of one store and register that are under the given
                // processamento_id and have status 2.
                _retNumero = RecriarArquivo_Dados.LocalizarPorQuery(
                    "SELECT id, loja, caixa, serie, num_nfce, rv, data, tipoproc, status, situacao, pdv_logs_procs FROM wslinear_processamento wp " +
                    $"WHERE wp.processamento_id = {pdv_logs}" +
                    " AND wp.status = 2" +
                    $" AND wp.loja = {filial} AND wp.caixa = {caixa}");

                if (_retNumero.Count > 0)
                {
                    EvneNex.Util.CriarLog("Processamento Recriar Arquivos finalizado, total de registros retornados: " + _retNumero.Count.ToString()
                        , "RecriarArquivos", System.Reflection.MethodBase.GetCurrentMethod().Name);
                }

                return _retNumero;
            }
            catch (System.Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, System.Reflection.MethodBase.GetCurrentMethod());
                return null;
            }
        }

        /// <summary>
        /// Returns false for an unknown TipoArquivo or when building the filters throws. Processar,
        /// Inserir and Finalizar catch their own errors, so true means only that a step was
        /// dispatched.
        /// </summary>
        public static bool Consultar(RecriarArquivosDto Consulta, ref Dictionary<string, object> data)
        {
            try
            {
                EvneNex.Model.WSFiltros filtros = new EvneNex.Model.WSFiltros();
                EvneNex.Model.TipoExecProcessamento tipoExec = EvneNex.Model.TipoExecProcessamento.processamentoautomatico;
                MonitorNFCe.RetornarFiltrosProcessamento(new Dictionary<string, object> { { "dadosTX", Consulta } }
                , ref filtros, ref tipoExec);

                switch (Consulta.TipoArquivo)
                {
                    case "RECRIARARQUIVO_PROCESSAR":
                        Processar(Consulta, ref data, filtros);
                        break;
                    case "RECRIARARQUIVO_INSERIR":
                        Inserir(Consulta, ref data, filtros);
                        break;
                    case "RECRIARARQUIVO_FINALIZAR":
                        Finalizar(Consulta, ref data, filtros);
                        break;
                    // Also goes to Inserir, which checks TipoArquivo itself and switches to the
                    // single-request pdv_logs mode.
                    case "PDV_LOGS":
                        Inserir(Consulta, ref data, filtros);
                        break;
                    default:
                        return false;
                }

                return true;
            }
            catch (System.Exception ex)
            {
                EvneNex.Util.CriarLog(ex.Message + " / Linha: " + ex.StackTrace, "RecriarArquivo",
                    System.Reflection.MethodBase.GetCurrentMethod().Name, false, true);
                return false;
            }
        }

        /// <summary>
        /// Marks the batch done using the record count sent by the caller, not a count taken from
        /// the database.
        /// </summary>
        private static void Finalizar(RecriarArquivosDto consulta, ref Dictionary<string, object> data, EvneNex.Model.WSFiltros filtros)
        {
            try
            {
                long totalRegistros = consulta.qtdRegistros;

                EvneNex.Model.BaseModel.ExecutaQuery(
                    "update wslinear_processamento_dados set processamento_executado = 1" +
                    ", processamento_qtdregistros = " + totalRegistros.ToString() +
                    " where processamento_id = 3"
                    , true, true);
            }
            catch (System.Exception ex)
            {
                EvneNex.Util.CriarLog(ex.Message + " / Linha: " + ex.StackTrace, "RecriarArquivo",
                System.Reflection.MethodBase.GetCurrentMethod().Name, false, true);
            }
        }

        /// <summary>
        /// Called by Consultar for both RECRIARARQUIVO_INSERIR and PDV_LOGS. It queues rows for
        /// processing and updates the batch row only on the paths that end the batch here.
        /// </summary>
        private static void Inserir(RecriarArquivosDto consulta, ref Dictionary<string, object> data, EvneNex.Model.WSFiltros filtros)
        {
            string Csql = "";
            long qtdRegistros = 0;
            System.Data.DataTable dt = null;
            bool registroWSLinear = false;
            List<long> pdvLogsRV = new List<long>();
            try
            {
                // Sets the batch to state 3 and clears any earlier error and count. When rows are
                // queued from the archive table or a range, the batch stays in state 3 here, and
                // Finalizar later sets it to 1.
                EvneNex.Model.BaseModel.ExecutaQuery(
                    "update wslinear_processamento_dados set processamento_executado = 3" +
                    ", processamento_erro = '', processamento_qtdregistros = 0 where processamento_id = 3",
                    true, true);

                // The monthly table is chosen from filtros.dataInicio alone, in MMyy form, so only
                // the start month's archive is searched.
                Csql = "select ws.id,ws.data,ws.NomeArq,ws.caixa,ws.rv,ws.num_nfce,ws.serie,ws.loja,ws.tipo_arq,ws.status_arq,ws.chaveNFe," +
                    "ws.WsNProt_trans,ws.wscstat, ws.qtdrej, ws.vlrNFCe, ws.cod_mod from wslinear" +
                    Convert.ToDateTime(filtros.dataInicio).ToString("MMyy") + "_arqs ws ";

                // WHERE 1=1 lets csqlFiltroWS be appended whether it is empty or holds further AND
                // clauses.
                Csql += "WHERE 1=1" + filtros.csqlFiltroWS;

                EvneNex.Util.CriarLog($"Arquivos a serem localizados na tabela WSLinear, csql: {Csql}"
                    , "RecriarArquivo", System.Reflection.MethodBase.GetCurrentMethod().Name);

                // localizar na tabela wslinearYYMM_arqs
                dt = EvneNex.Model.BaseModel.ExecutaQueryDT(Csql);

                EvneNex.Model.tipoManutencaoRegistros tipoManut = EvneNex.Model.tipoManutencaoRegistros.RecriarArquivo;

                if (consulta.TipoArquivo == "PDV_LOGS")
                {
                    tipoManut = EvneNex.Model.tipoManutencaoRegistros.pdvlogs;
                }

                // In pdv_logs mode the rows found above are ignored, even though the query still
                // runs.
                if (dt != null && dt.Rows.Count > 0 && tipoManut != EvneNex.Model.tipoManutencaoRegistros.pdvlogs)
                {
                    registroWSLinear = true;
                    EvneNex.Util.CriarLog("Total de registros localizados na tabela WSLinear: " + dt.Rows.Count.ToString()
                        , "RecriarArquivo", System.Reflection.MethodBase.GetCurrentMethod().Name);

                    // Each file found becomes a queued row. A cod_mod of 59 is queued with serie
                    // 0, and any other value keeps the row's serie.
                    foreach (System.Data.DataRow row in dt.Rows)
                    {
                        // inserir na tabela wslinear_processamento
                        DadosProcessamento.Inserir(
                            2
                           , Convert.ToInt32(row["loja"])
                           , Convert.ToInt32(row["caixa"])
                           , (Convert.ToInt32(row["cod_mod"]) == 59 ? 0 : Convert.ToInt32(row["serie"]))
                           , Convert.ToDateTime(row["data"])
                           , Convert.ToInt64(row["num_nfce"])
                           , Convert.ToInt64(row["rv"]).ToString()
                           , filtros.tipoProcessamento
                           , "Aguardando retorno do ZenbeZo"
                           , filtros.tipoExecucao
                           , 0
                           , tipoManut
                           , ref qtdRegistros
                           , 0
                           , 0
                           , filtros.arquivosPdvLogs
                           , filtros.emailDestinatario);

                        // adiciona na lista de rv das pdv_logs, que servirá como referência para inserir manualmente qualquer rv que não for encontrado na tabela WSLinear
                        if (filtros.tipoConsulta == 2)
                        {   // inserido na confirmação de envio: 016123-1 + 000500
                            // The list holds num_nfce when tipoConsulta is 2 and rv otherwise, so
                            // the range loop below compares the same kind of number.
                            pdvLogsRV.Add(Convert.ToInt64(row["num_nfce"]));
                        }
                        else
                        {
                            pdvLogsRV.Add(Convert.ToInt64(row["rv"]));
                        }
                    }
                }
                else if (tipoManut == EvneNex.Model.tipoManutencaoRegistros.pdvlogs)
                {   // apenas adiciona na fila de processamento para ser posteriormente
                    // Queues a single row that carries filtros.PdvLogsRV as its rv text, the first
                    // register of the filter and the start date.
                    DadosProcessamento.Inserir(
                                2
                               , Convert.ToInt32(filtros.loja)
                               , Convert.ToInt32(filtros.caixa[0])  // o sistema pdv_logs processa apenas por caixa
                               , 0
                               , Convert.ToDateTime(filtros.dataInicio)
                               , 0
                               , filtros.PdvLogsRV.ToString()
                               , filtros.tipoProcessamento
                               , "Aguardando retorno do ZenbeZo"
                               , filtros.tipoExecucao
                               , 0
                               , tipoManut
                               , ref qtdRegistros
                               , 0
                               , 0
                               , filtros.arquivosPdvLogs
                               , filtros.emailDestinatario);
                }

                // Fills the gaps in a numbered range only outside pdv_logs mode and only when both
                // bounds are positive. For a range of 10 to 14 with 11 and 13 already found, rows
                // are queued for 10, 12 and 14.
                if (
                    (filtros.numeroInicial > 0 && filtros.numeroFinal > 0 && tipoManut != EvneNex.Model.tipoManutencaoRegistros.pdvlogs)
                    )
                {
                    EvneNex.Util.CriarLog("Registros não localizados na tabela WSLinearArqs, serão inseridos manualmente"
                        , "RecriarArquivo", System.Reflection.MethodBase.GetCurrentMethod().Name);

                    for (long i = filtros.numeroInicial; i <= filtros.numeroFinal; i++)
                    {
                        // A missing number goes into num_nfce with rv "0" when tipoConsulta is 2.
                        // Otherwise it goes into rv with num_nfce 0.
                        if (!pdvLogsRV.Contains(i))
                        {
                            // inserir na tabela wslinear_processamento
                            DadosProcessamento.Inserir(
                                2
                               , Convert.ToInt32(filtros.loja)
                               , Convert.ToInt32(filtros.caixa[0])
                               , 0
                               , Convert.ToDateTime(filtros.dataInicio)
                               , filtros.tipoConsulta == 2 ? i : 0
                               , (filtros.tipoConsulta == 2 ? 0 : i).ToString()
                               , filtros.tipoProcessamento
                               , "Aguardando retorno do ZenbeZo"
                               , filtros.tipoExecucao
                               , 0
                               , tipoManut
                               , ref qtdRegistros
                               , 0
                               , 0
                               , filtros.arquivosPdvLogs
                               , filtros.emailDestinatario);
                        }
                    }
                }
                else if (!registroWSLinear)
                {
                    // Reached when no range was given and nothing came from the archive table. In
                    // pdv_logs mode registroWSLinear stays false, so this path also runs after the
                    // single pdv_logs row is queued and closes the batch with that count.
                    EvneNex.Util.CriarLog("Nenhum registro localizado na tabela WSLinearArqs"
                        , "RecriarArquivo", System.Reflection.MethodBase.GetCurrentMethod().Name);

                    EvneNex.Model.BaseModel.ExecutaQuery(
                    "update wslinear_processamento_dados set processamento_executado = 1" +
                    ", processamento_qtdregistros = " + qtdRegistros.ToString() +
                    " where processamento_id = 3"
                    , true, true);
                }
            }
            catch (System.Exception ex)
            {
                // Thread-abort messages, in Portuguese or English, are neither logged nor
                // recorded, so the batch row stays in state 3.
                if (!ex.Message.Contains("O thread estava sendo anulado") &&
                    !ex.Message.Contains("Thread abortado") &&
                    !ex.Message.Contains("Thread was being aborted") &&
                    !ex.Message.Contains("Thread aborted"))
                {
                    EvneNex.Util.CriarLog(ex.Message + " // " + ex.StackTrace, "RecriarArquivo",
                        System.Reflection.MethodBase.GetCurrentMethod().Name, false, true);

                    // Ends the batch with the count queued so far. The escaped message and stack
                    // trace are stored as the batch error.
                    EvneNex.Model.BaseModel.ExecutaQuery(
                    "update wslinear_processamento_dados set processamento_executado = 1" +
                    ", processamento_qtdregistros = " + qtdRegistros.ToString() +
                    ", processamento_erro = '" + EscaparSql(ex.Message + " // " + ex.StackTrace) + "'" +
                    " where processamento_id = 3"
                    , true, true);
                }
            }
            finally
            {
                // Disposed in finally so the result table is released on every path, including
                // errors.
                if (dt != null)
                {
                    dt.Dispose();
                }
            }
        }

        /// <summary>
        /// Handles one returned file. An empty stringJson returns at once, without touching any
        /// row.
        /// </summary>
        private static void Processar(RecriarArquivosDto recriarDto, ref Dictionary<string, object> data, EvneNex.Model.WSFiltros filtros)
        {
            try
            {
                string stringJson = recriarDto.stringJson;
                string retArquivo = recriarDto.retArquivo;
                string nomeArquivo = recriarDto.nomeArquivo;
                int chamadasMetodo = 0;

                EvneNex.Util.CriarLog("Processamento RecriarArquivos",
                "RecriarArquivos", System.Reflection.MethodBase.GetCurrentMethod().Name, true);

                EvneNex.Util.CriarLog("stringJson = " + stringJson, "RecriarArquivos", System.Reflection.MethodBase.GetCurrentMethod().Name);

                if (string.IsNullOrEmpty(stringJson))
                {
                    return;
                }

                RecriarArquivo_Dados recriarAux = Newtonsoft.Json.JsonConvert.DeserializeObject<RecriarArquivo_Dados>(stringJson);

                string AppPath = EvneNex.Model.clsGeralBM.RetornaDiretorioBase();

                try
                {
                    EvneNex.Model.Empresa empresa = RecriarArquivo.empresa;
                    // Uses the cached company only when its code matches the incoming store. A
                    // code that is not numeric throws, and the inner catch below handles it.
                    if (empresa == null || string.IsNullOrEmpty(empresa.Emp_Codigo) || Convert.ToInt32(empresa.Emp_Codigo) != recriarAux.loja)
                    {
                        empresa = EvneNex.Model.Empresa.LocalizarPorCodigo(recriarAux.loja, false);
                        RecriarArquivo.empresa = empresa;
                    }

                    // A status of 1 with no file content is downgraded to 0, and a message
                    // explains that nothing came back.
                    if (recriarAux.status == 1 && string.IsNullOrEmpty(retArquivo))
                    {
                        recriarAux.situacao = "Não houve retorno do arquivo";
                        recriarAux.status = 0;
                    }
                    else if (recriarAux.status == 1)
                    {
                        // An unknown tipo_recriar logs and returns without writing any status, so
                        // the row keeps its earlier state.
                        switch ((EvneNex.Model.tipoRecriarArquivo)recriarAux.tipo_recriar)
                        {
                            case EvneNex.Model.tipoRecriarArquivo.XML:
                                Processar_XML(retArquivo, nomeArquivo, recriarAux, empresa, AppPath);
                                break;
                            case EvneNex.Model.tipoRecriarArquivo.RV:
                                Processar_RV(retArquivo, nomeArquivo, recriarAux, empresa, AppPath);
                                break;
                            case EvneNex.Model.tipoRecriarArquivo.TF:
                                Processar_TF(retArquivo, nomeArquivo, recriarAux, empresa, AppPath);
                                break;
                            default:
                                EvneNex.Util.CriarLog("Tipo de recriar incorreto: " + recriarAux.tipo_recriar.ToString() +
                                    " do caixa: " + recriarAux.caixa.ToString() +
                                    " e numeração " + recriarAux.numeroNFCe.ToString() + " da data " + recriarAux.data.ToString() +
                                    " / do rv: " + recriarAux.rv.ToString(), "RecriarArquivos", System.Reflection.MethodBase.GetCurrentMethod().Name);
                                return;
                        }
                        // Set only after the handler returns. If saving or sending throws, the
                        // catch below runs and no status is written.
                        recriarAux.situacao = "Arquivo processado com sucesso";
                    }
                    else if (string.IsNullOrEmpty(recriarAux.situacao))
                    {
                        // A situacao supplied in the JSON is kept. This default fills in only when
                        // it is empty.
                        recriarAux.situacao = "Arquivo não processado";
                    }

                    // Runs on every path that did not return or throw earlier. Processar ignores
                    // its return value.
                    Gravar_StatusRegistro(recriarAux);

                    chamadasMetodo++;
                }
                catch (System.Exception ex)
                {
                    EvneNex.Util.CriarLog("Não foi possível processar os dados do caixa: " + recriarAux.caixa.ToString() +
                        " e numeração " + recriarAux.numeroNFCe.ToString() + " da data " + recriarAux.data.ToString() +
                        " / do rv: " + recriarAux.rv.ToString() + " / Erro: " + ex.Message + " Linha: " + ex.StackTrace, "RecriarArquivos",
                        System.Reflection.MethodBase.GetCurrentMethod().Name, false, true);
                }
            }
            catch (System.Exception ex)
            {
                EvneNex.Util.CriarLog("Erro:" + ex.Message + " / " + ex.StackTrace, "RecriarArquivos",
                    System.Reflection.MethodBase.GetCurrentMethod().Name, false, true);
            }
        }

        /// <summary>
        /// Writes the status and the accent-free, escaped situacao. It targets the row by id when
        /// id is positive, otherwise by store, register, date, NFC-e number and rv under
        /// processamento_id 3.
        /// </summary>
        private static bool Gravar_StatusRegistro(RecriarArquivo_Dados numero)
        {
            string csql = "";

            try
            {
                numero.situacao = EvneNex.Util.RemoverAcentos(numero.situacao, false);
                csql = $"update wslinear_processamento set status = {numero.status}, situacao = '{EscaparSql(numero.situacao)}' WHERE ";

                if (numero.id > 0)
                {
                    csql += $"id = {numero.id}";
                }
                else
                {
                    csql += "processamento_id = 3" +
                            $" AND caixa = {numero.caixa} AND loja = {numero.loja} ";
                    csql += "AND data = '" + Convert.ToDateTime(numero.data).ToString("yyyy-MM-dd") + "' AND ";
                    csql += $"num_nfce = {numero.numeroNFCe} AND rv = {numero.rv}";
                }

                if (numero.status == 1)
                {
                    EvneNex.Util.CriarLog("Finalizando o processamento do caixa: " + numero.caixa.ToString() +
                    ", numeração: " + numero.numeroNFCe.ToString() + " da data " + numero.data.ToString() + " / do rv: " + numero.rv.ToString()
                        , "RecriarArquivos", System.Reflection.MethodBase.GetCurrentMethod().Name);
                }
                else
                {
                    EvneNex.Util.CriarLog("Arquivo não foi possível finalizar o processamento do caixa: " + numero.caixa.ToString() + ", numeração: " + numero.numeroNFCe.ToString()
                        + " da data " + numero.data.ToString() + " / do rv: " + numero.rv.ToString() + " situacao: " + numero.situacao, "RecriarArquivos",
                        System.Reflection.MethodBase.GetCurrentMethod().Name);
                }

                return EvneNex.Model.BaseModel.ExecutaQuery(csql);
            }
            catch (System.Exception e)
            {
                EvneNex.Util.CriarLog("Erro: " + e.Message + " / " + e.StackTrace + " / csql: " + csql, "RecriarArquivos",
                    System.Reflection.MethodBase.GetCurrentMethod().Name);
                // Logs the statement and rethrows, so Processar's inner catch logs the failure for
                // this file as well.
                throw;
            }

        }

        private static string EscaparSql(string valor)
        {
            return (valor ?? "").Replace("\\", "\\\\").Replace("'", "''");
        }

        /// <summary>
        /// Builds AppPath\pasta\ddMMyy\nomeArquivo, using today's date for the day folder. The
        /// normalised full path must start with the normalised folder, which ends in a backslash,
        /// so a name such as ..\x.xml, or one that resolves to a sibling folder sharing the prefix,
        /// throws. The path is returned in its unnormalised form.
        /// </summary>
        private static string MontarCaminhoArquivo(string AppPath, string pasta, string nomeArquivo)
        {
            string diretorio = AppPath + "\\" + pasta + "\\" + System.DateTime.Now.Date.ToString("ddMMyy") + "\\";
            string diretorioCompleto = System.IO.Path.GetFullPath(diretorio);
            string caminhoCompleto = System.IO.Path.GetFullPath(diretorio + nomeArquivo);

            if (!caminhoCompleto.StartsWith(diretorioCompleto, StringComparison.OrdinalIgnoreCase))
            {
                throw new ArgumentException("Nome de arquivo inválido: " + nomeArquivo);
            }

            return diretorio + nomeArquivo;
        }

        /// <summary>
        /// Saves the TF file, then forwards it through clsGeral.EnviarArquivoRX with the company
        /// code. If the save throws, nothing is forwarded.
        /// </summary>
        private static bool Processar_TF(string retArquivo, string nomeArquivo, RecriarArquivo_Dados numero, EvneNex.Model.Empresa empresa, string AppPath)
        {
            try
            {
                EvneNex.Util.SalvarArquivo(MontarCaminhoArquivo(AppPath, "Recriar_TF", nomeArquivo), retArquivo);

                clsGeral.EnviarArquivoRX(retArquivo, nomeArquivo, Convert.ToInt32(empresa.Emp_Codigo));

                return true;
            }
            catch (System.Exception)
            {
                throw;
            }

        }

        /// <summary>
        /// XML files are only saved. Unlike the RV and TF handlers, this one forwards nothing.
        /// </summary>
        private static bool Processar_XML(string retXML, string nomeArquivo, RecriarArquivo_Dados numero, EvneNex.Model.Empresa empresa, string AppPath)
        {
            try
            {
                string xml = retXML;

                EvneNex.Util.SalvarXML(xml, MontarCaminhoArquivo(AppPath, "Recriar_XML", nomeArquivo));

                return true;
            }
            catch (System.Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Same save-then-forward sequence as Processar_TF, but the file goes into the Recriar_RV
        /// folder.
        /// </summary>
        private static bool Processar_RV(string retArquivo, string nomeArquivo, RecriarArquivo_Dados numero, EvneNex.Model.Empresa empresa, string AppPath)
        {
            try
            {
                EvneNex.Util.SalvarArquivo(MontarCaminhoArquivo(AppPath, "Recriar_RV", nomeArquivo), retArquivo);

                clsGeral.EnviarArquivoRX(retArquivo, nomeArquivo, Convert.ToInt32(empresa.Emp_Codigo));

                return true;
            }
            catch (System.Exception)
            {
                throw;
            }
        }
    }
}
