/*
 * Finds, rebuilds and cleans up electronic receipt (NFC-e) numbers held in per-month tables, and
 * serves requests routed in through Processar_Consulta. Retornar and RetornarRegistro query each
 * monthly wslinear table in a date window for one store and register, and hand back the matching
 * rows. Remover deletes the rows named in a pipe-delimited request from the receipt log tables and
 * the wslinear table. Processar starts a background thread (TrProcessar) that recreates each
 * record's XML under a new number and series, saves it to a store folder and passes it on. With
 * the exclusion flag set, it also deletes the old numbering and reprocesses any other rows with
 * the same previous number.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading;
using System.Web;
using EvneNex;
using EvneNex.DB;

namespace DorveTo.Model.Processamentos
{
    public static class Contingencia539
    {
        const string camposTabela = "ws.id, ws.data, ws.datamov, ws.hora, ws.caixa, ws.rv, ws.num_nfce, ws.serie, ws.loja, ws.chaveNFe, ws.tipo_arq, ws.status_arq, ws.WsCstat";

        /// <summary>
        /// Returns rows for one store (filial) and register (caixa) between two dates, scanning one
        /// wslinear table per month. It returns null if any step throws, so callers must tell null
        /// (failure) apart from an empty list (no matches).
        /// </summary>
        public static List<Contingencia539_Dados> Retornar(int filial, int caixa, string dtInicio, string dtFim)
        {
            string csql = "";
            try
            {
                double id = 0;
                List<Contingencia539_Dados> dados = new List<Contingencia539_Dados>();
                List<Contingencia539_Dados> dadosXXX = new List<Contingencia539_Dados>();
                string wslinearTb = "";
                string logfinTb = "";

                DateTime dtIni = DateTime.Now;
                DateTime dtFim2 = DateTime.Now;
                DateTime dataBase = DateTime.Now;
                int nMeses = 0;

                // If either date does not parse, both are replaced by a default window that ends
                // today.
                if (!Util.IsDate(dtInicio) || !Util.IsDate(dtFim))
                {
                    // On days 1 to 9 the window starts on day 01 of the previous month; from day
                    // 10 on, it starts on day 01 of the current month. For example, on the 5th the
                    // scan covers last month's table and this month's.
                    if (DateTime.Now.Day <= 9)
                    {
                        dtInicio = DateTime.Now.AddMonths(-1).ToString("yyyy-MM") + "-01";
                    }
                    else
                    {
                        dtInicio = DateTime.Now.ToString("yyyy-MM") + "-01";
                    }
                    dtFim = DateTime.Now.ToString("yyyy-MM-dd");
                }

                dtIni = Convert.ToDateTime(dtInicio);
                dtFim2 = Convert.ToDateTime(dtFim);
                // Math.Abs keeps the count positive even when the start date is after the end
                // date, so the loop below still runs.
                nMeses = Math.Abs(dtIni.TotalMonths(dtFim2));

                dataBase = dtIni;

                // The loop is inclusive, so it runs nMeses + 1 times, one table per month starting
                // at dtIni's month.
                for (int x = 0; x <= nMeses; x++)
                {
                    dataBase = dtIni.AddMonths(x);
                    // The month table name uses month then year (MMyy), while the financial log
                    // name below uses year then month.
                    wslinearTb = "wslinear" + dataBase.ToString("MMyy") + "_arqs";
                    // The store code is padded to three digits: filial 7 gives "log007fin"
                    // followed by the two-digit year and month.
                    logfinTb = "log" + filial.ToString("000") + "fin" + dataBase.ToString("yy") + dataBase.ToString("MM");

                    // Each row also carries two counts, matched by register, date and store: rows
                    // in the same table with the same number, and entries in the financial log
                    // with the same rv.
                    csql = "select ws.id, ws.data, ws.datamov, ws.hora, ws.caixa, ws.rv, ws.num_nfce, ws.serie, ws.loja, ws.chaveNFe, ws.tipo_arq, ws.status_arq, ws.WsCstat, ";
                    csql += "(select count(*) from " + wslinearTb + " wsArqs where wsArqs.caixa = ws.caixa and ";
                    csql += "wsArqs.data = ws.data and wsArqs.loja = ws.loja and wsArqs.num_nfce = ws.num_nfce) as nRegistrosWSArqs, ";
                    csql += "(select count(*) from " + logfinTb + " lf where lf.cupom = ws.rv and ";
                    csql += "lf.caixa = ws.caixa and lf.data = ws.data and lf.empresa = ws.loja) as nRegistrosLogFin ";
                    csql += "from " + wslinearTb + " ws ";
                    // The bounds are always the overall start and end dates, not the month
                    // being scanned.
                    csql += "where ws.caixa = " + caixa.ToString() + " and ws.loja = " + filial.ToString() + " and ws.data between '" + dtIni.ToString("yyyy-MM-dd") + "' and '" + dtFim2.ToString("yyyy-MM-dd") + "' ";
                    csql += "and ws.status_arq = 5 and ws.wscstat in(206,539,897) group by ws.id ";
                    csql += "HAVING count(nRegistrosLogFin) >= 1";

                    Util.CriarLog("Localizando registros, csql = " + csql, "Contingencia539", "Retornar");
                    // The rows from this month's table replace dadosXXX, so after the loop it
                    // holds only the last month's rows.
                    dadosXXX = Contingencia539_Dados.LocalizarPorQuery(csql);
                    Util.CriarLog("Quantidade de registros retornados: " + dadosXXX.Count.ToString(), "Contingencia539", "Retornar");

                    foreach (Contingencia539_Dados item in dadosXXX)
                    {
                        // Searches the same month table for another row with this store, date,
                        // register, previous series and rv whose status_arq is 1.
                        csql = "loja = " + item.loja + " and data = '" + Convert.ToDateTime(item.data).ToString("yyyy-MM-dd") + "' ";
                        csql += "and caixa = " + item.caixa + " and serie = " + item.serieAnterior + " and rv = " + item.rv + " and status_arq = 1";
                        id = Convert.ToDouble(DBHelper.LerNome(wslinearTb, csql, "id", "N"));

                        // When such a row exists, this record's number is deleted from both table
                        // groups instead of being returned. The true flag limits each delete to
                        // rows carrying that method's extra status filter.
                        if (id > 0)
                        {
                            Util.CriarLog("Numeração será removida. Já existe outro registro autorizado com os mesmos dados, id: " + id.ToString(), "Contingencia539", "Retornar");

                            Remover_LogCFe(item, true);
                            Remover_WSLinearArqs(item, true);
                        }
                        else
                        {
                            Util.CriarLog("Numeração adicionada para enviar ao retorno. Dados do caixa: " + item.caixa.ToString() + ", numeração anterior " + item.numeroNFCeAnterior.ToString() + " da data " + item.data + " / do rv: " + item.rv.ToString(), "Contingencia539", "Retornar");

                            // Only records with no matching status 1 row reach the result list.
                            dados.Add(item);
                        }
                    }
                }
                if (dadosXXX != null)
                {
                    dadosXXX = null;
                }
                if (dados.Count > 0)
                {
                    Util.CriarLog("Processamento 539 finalizado, total de registros retornados: " + dados.Count.ToString(), "Contingencia539", "Retornar");
                }

                return dados;
            }
            catch (Exception e)
            {
                // The log includes the last SQL that was built, which is the query or lookup that
                // was running when the error happened.
                Util.CriarLog("Erro ao retornar os dados: " + e.Message + " / " + e.StackTrace + " / csql: " + csql, "Contingencia539", "Retornar", false, true);
                return null;
            }
        }

        /// <summary>
        /// Like Retornar, but it looks up one number (Num_NFCe) on one day-of-month, with no
        /// duplicate lookup and no deletion. The scan runs from dtInicio's month up to the current
        /// month, because dtFim stays at DateTime.Now.
        /// </summary>
        public static List<Contingencia539_Dados> RetornarRegistro(int filial, int caixa, string dtInicio, long Num_NFCe, int tipoFiltro = 1)
        {
            string csql = "";
            try
            {
                List<Contingencia539_Dados> dados = new List<Contingencia539_Dados>();
                List<Contingencia539_Dados> dadosXXX = new List<Contingencia539_Dados>();
                string wslinearTb = "";
                string logfinTb = "";

                DateTime dtIni = DateTime.Now;
                DateTime dtFim = DateTime.Now;
                DateTime dataBase = DateTime.Now;
                int nMeses = 0;

                // Only the start date falls back to a default, using the same day-9 cutoff as
                // Retornar.
                if (!Util.IsDate(dtInicio))
                {
                    if (DateTime.Now.Day <= 9)
                    {
                        dtInicio = DateTime.Now.AddMonths(-1).ToString("yyyy-MM") + "-01";
                    }
                    else
                    {
                        dtInicio = DateTime.Now.ToString("yyyy-MM") + "-01";
                    }
                }

                dtIni = Convert.ToDateTime(dtInicio);
                nMeses = Math.Abs(dtIni.TotalMonths(dtFim));
                dataBase = dtIni;

                for (int x = 0; x <= nMeses; x++)
                {
                    // dtIni.AddMonths(x) keeps dtIni's day of the month, so each table is filtered
                    // on that same day in its month.
                    dataBase = dtIni.AddMonths(x);
                    wslinearTb = "wslinear" + dataBase.ToString("MMyy") + "_arqs";
                    logfinTb = "log" + filial.ToString("000") + "fin" + dataBase.ToString("yy") + dataBase.ToString("MM");

                    csql = "select ws.id, ws.data, ws.datamov, ws.hora, ws.caixa, ws.rv, ws.num_nfce, ws.serie, ws.loja, ws.chaveNFe, ws.tipo_arq, ws.status_arq, ws.WsCstat, ";
                    csql += "(select count(*) from " + wslinearTb + " wsArqs where wsArqs.caixa = ws.caixa and ";
                    csql += "wsArqs.data = ws.data and wsArqs.loja = ws.loja and wsArqs.num_nfce = ws.num_nfce) as nRegistrosWSArqs, ";
                    csql += "(select count(*) from " + logfinTb + " lf where lf.cupom = ws.rv and ";
                    csql += "lf.caixa = ws.caixa and lf.data = ws.data and lf.empresa = ws.loja) as nRegistrosLogFin ";
                    csql += "from " + wslinearTb + " ws ";
                    csql += "where ws.caixa = " + caixa.ToString() + " and ws.loja = " + filial.ToString() + " and ws.data ='" + dataBase.ToString("yyyy-MM-dd") + "' and num_nfce = " + Num_NFCe + " ";
                    // tipoFiltro 1 (the default) uses the same status and wscstat filter as
                    // Retornar; any other value accepts status_arq 3, 5 or 9 with no wscstat
                    // filter.
                    if (tipoFiltro == 1)
                    {
                        csql += "and ws.status_arq = 5 and ws.wscstat in(206,539,897) ";
                    }
                    else 
                    {
                        csql += "and ws.status_arq in(3,5,9) ";
                    }
                    csql += "group by ws.id HAVING count(nRegistrosLogFin) >= 1";

                    Util.CriarLog("Localizando registros, csql = " + csql, "Contingencia539", "Retornar");
                    dadosXXX = Contingencia539_Dados.LocalizarPorQuery(csql);
                    Util.CriarLog("Quantidade de registros retornados: " + dadosXXX.Count.ToString(), "Contingencia539", "RetornarRegistro");

                    // Every row returned by the query is added as it stands.
                    foreach (Contingencia539_Dados item in dadosXXX)
                    {
                        Util.CriarLog("Numeração adicionada para enviar ao retorno. Dados do caixa: " + item.caixa.ToString() + ", numeração anterior " + item.numeroNFCeAnterior.ToString() + " da data " + item.data + " / do rv: " + item.rv.ToString(), "Contingencia539", "Retornar");
                        dados.Add(item);
                    }
                }
                if (dadosXXX != null)
                {
                    dadosXXX = null;
                }
                if (dados.Count > 0)
                {
                    Util.CriarLog("Processamento 539 finalizado, total de registros retornados: " + dados.Count.ToString(), "Contingencia539", "RetornarRegistro");
                }

                return dados;
            }
            catch (Exception e)
            {
                Util.CriarLog("Erro ao retornar os dados: " + e.Message + " / " + e.StackTrace + " / csql: " + csql, "Contingencia539", "RetornarRegistro", false, true);
                return null;
            }
        }

        /// <summary>
        /// Deletes the receipts listed in ParametroConsulta: one per line, with pipe-separated
        /// fields. It returns true even when it fails; the outcome is written to data["retorno"] as
        /// "1" or "0".
        /// </summary>
        public static Boolean Remover(Controllers.ConsultasSGController.DadosConsulta Consulta, ref Dictionary<string, object> data)
        {
            try
            {
                string strDados = Convert.ToString(Consulta.ParametroConsulta);

                Util.CriarLog("Iniciando Processamento Contingencia 539", "Contingencia539", "Remover", true);

                Util.CriarLog("Dados para remoção 539: " + strDados, "Contingencia539", "Remover");
                if (!string.IsNullOrEmpty(strDados))
                {
                    // An empty line, such as one left by a trailing newline, splits into a single
                    // field. Reading dados[1] then throws, and the inner catch logs it and moves
                    // on.
                    string[] parametrosRetira = strDados.Split('\n');

                    foreach (string itemDado in parametrosRetira)
                    {
                        try
                        {
                            // Each line needs at least eight fields. Fields 3 and 5 are not read.
                            string[] dados = itemDado.Split('|');
                            Util.CriarLog("Removendo dados do registro: " + itemDado, "Contingencia539", "Remover");

                            // Field 0 is the store, 1 the register, 2 the previous series, 4 the
                            // previous number, 6 the rv and 7 the date. The date must parse with
                            // Convert.ToDateTime, because the delete methods build table names
                            // from it.
                            Contingencia539_Dados itemResultado = new Contingencia539_Dados
                            {
                                loja = Convert.ToInt32(dados[0]),
                                caixa = Convert.ToInt32(dados[1]),
                                serieAnterior = Convert.ToInt32(dados[2]),
                                numeroNFCeAnterior = Convert.ToInt64(dados[4]),
                                data = dados[7].ToString(),
                                rv = Convert.ToInt64(dados[6])
                            };

                            // Neither delete gets the status restriction, so every row matching
                            // the keys is removed.
                            Remover_LogCFe(itemResultado);
                            Remover_WSLinearArqs(itemResultado);
                        }
                        catch (Exception e)
                        {
                            Util.CriarLog("Falha ao processar registro: " + e.Message + " / " + e.StackTrace, "Contingencia539", "Remover", false, true);
                        }
                    }
                }

                Util.CriarLog("Finalizado remoção de registros Contingencia 539", "Contingencia539", "Remover");
                // Dictionary.Add throws if "retorno" is already present, so data must arrive
                // without that key.
                data.Add("retorno", "1");
                return true;
            }
            catch (Exception erro)
            {
                // Reached only when failing outside the per-line loop, for example when
                // ParametroConsulta is null. Per-line errors are logged inside the loop and do not
                // reach here.
                Util.CriarLog("Falha ao executar: " + erro.Message + " / " + erro.StackTrace, "Contingencia539", "Remover", false, true);
                data.Add("retorno", "0");
                data.Add("strErros", "Não foi possível remover os dados: " + erro.Message);
                return true;
            }
        }

        /// <summary>
        /// Deletes one receipt number from the wslinear table of the month in dados.data. It
        /// returns true whether or not the delete succeeds, and rethrows any exception, such as a
        /// date that does not parse.
        /// </summary>
        public static Boolean Remover_WSLinearArqs(Contingencia539_Dados dados, Boolean removerApenasAutorizado = false)
        {
            string csql = "";
            try
            {
                string tbWSLinearArqs = "wslinear" + Convert.ToDateTime(dados.data).ToString("MMyy") + "_arqs";
                csql = "delete from " + tbWSLinearArqs + " ";
                csql += "WHERE loja = " + dados.loja + " ";
                csql += "AND data = '" + Convert.ToDateTime(dados.data).ToString("yyyy-MM-dd") + "' ";
                csql += "AND caixa = " + dados.caixa + " ";
                csql += "AND serie = " + dados.serieAnterior + " ";
                csql += "AND num_nfce = " + dados.numeroNFCeAnterior;
                // An rv of 0 or less adds no rv condition, so every rv recorded under that number,
                // series, date and register is deleted.
                if (dados.rv > 0)
                {
                    csql += " AND rv = " + dados.rv;
                }
                // When removerApenasAutorizado is true, only rows with status_arq 5 are deleted.
                if (removerApenasAutorizado)
                {
                    csql += " AND status_arq = " + 5;
                }

                // A false result from ExecutaQuery is only logged; callers still get true.
                if (EvneNex.Model.BaseModel.ExecutaQuery(csql))
                {
                    Util.CriarLog("Numeração em duplicidade 539 removida da WSLinearArqs, csql = " + csql, "Contingencia539", "Remover_WSLinearArqs");
                }
                else
                {
                    Util.CriarLog("Numeração em duplicidade 539 NÃO removida da WSLinearArqs, csql = " + csql, "Contingencia539", "Remover_WSLinearArqs");
                }

                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Deletes one receipt number from the monthly receipt log table. If that delete succeeds,
        /// it also deletes from the tables with the "trib" and "pis" suffixes. It returns true or
        /// rethrows.
        /// </summary>
        public static Boolean Remover_LogCFe(Contingencia539_Dados dados, Boolean removerApenasAutorizado = false)
        {
            string tabelCupomFiscalEletronico = "";
            string csql = "";
            try
            {
                // Store 12 gives "log012cfe" followed by the year and month (yyMM) of dados.data.
                tabelCupomFiscalEletronico = "log" + dados.loja.ToString("000") + "cfe" + Convert.ToDateTime(dados.data).ToString("yyMM");
                csql = "delete from " + tabelCupomFiscalEletronico + " ";
                csql += "WHERE caixa = " + dados.caixa + " and num_cfe = " + dados.numeroNFCeAnterior + " ";
                csql += "AND dt_doc = '" + Convert.ToDateTime(dados.data).ToString("yyyy-MM-dd") + "' ";
                csql += "AND serie = " + dados.serieAnterior;
                if (dados.rv > 0)
                {
                    csql += " AND rv = " + dados.rv;
                }
                // When removerApenasAutorizado is true, only rows with cod_sit '09' are deleted
                // from the main table.
                if (removerApenasAutorizado)
                {
                    csql += " AND cod_sit = '09'";
                }

                if (EvneNex.Model.BaseModel.ExecutaQuery(csql))
                {
                    // The two child deletes match only register, number, date and series. They
                    // remove the child rows whatever the rv or cod_sit, and they run only when the
                    // main delete reported success.
                    csql = "delete from " + tabelCupomFiscalEletronico + "trib ";
                    csql += "WHERE caixa = " + dados.caixa + " and num_cfe = " + dados.numeroNFCeAnterior + " ";
                    csql += "AND dt_doc = '" + Convert.ToDateTime(dados.data).ToString("yyyy-MM-dd") + "' ";
                    csql += "AND serie = " + dados.serieAnterior;
                    EvneNex.Model.BaseModel.ExecutaQuery(csql);

                    csql = "delete from " + tabelCupomFiscalEletronico + "pis ";
                    csql += "WHERE caixa = " + dados.caixa + " and num_cfe = " + dados.numeroNFCeAnterior + " ";
                    csql += "AND dt_doc = '" + Convert.ToDateTime(dados.data).ToString("yyyy-MM-dd") + "' ";
                    csql += "AND serie = " + dados.serieAnterior;
                    EvneNex.Model.BaseModel.ExecutaQuery(csql);

                    // csql now holds the "pis" delete, so this log line does not show the main or
                    // "trib" statements.
                    Util.CriarLog("Numeração em duplicidade 539 removida das tabelas LogCFe, csql = " + csql, "Contingencia539", "RemoverDados_LogCFe");
                }
                else
                {
                    Util.CriarLog("Numeração em duplicidade 539 não removida das tabelas LogCFe, csql = " + csql, "Contingencia539", "RemoverDados_LogCFe");
                }

                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Starts TrProcessar on a new thread and returns at once. retorno "1" means only that the
        /// thread started, not that any record was processed.
        /// </summary>
        public static Boolean Processar(Controllers.ConsultasSGController.DadosConsulta Consulta, ref Dictionary<string, object> data)
        {
            try
            {
                string strDados = Consulta.ParametroConsulta.ToString();

                // An empty parameter returns false without writing anything to data. A null
                // parameter throws on ToString, and the catch reports retorno "0".
                if (string.IsNullOrEmpty(strDados))
                {
                    return false;
                }

                Dictionary<string, object> parametrosConsulta = new Dictionary<string, object>
                {
                    { "parametrosConsulta", Consulta.ParametroConsulta.ToString() }
                };
                // Each call replaces the reference in the static field. Earlier threads keep
                // running, and as background threads they do not keep the process alive.
                threadProcDados = new Thread(new ParameterizedThreadStart(TrProcessar));
                threadProcDados.IsBackground = true;
                threadProcDados.Priority = ThreadPriority.Lowest;
                threadProcDados.Start(parametrosConsulta);
                data.Add("retorno", "1");
                data.Add("strErros", "");
                return true;
            }
            catch (Exception e)
            {
                Util.CriarLog("Erro: " + e.Message + " / " + e.StackTrace, "Contingencia539", "Processar", false, true);
                data.Add("retorno", "0");
                data.Add("strErros", "Não foi possível processar os dados: " + e.Message);
                return false;
            }
        }
        /// <summary>
        /// Holds only the most recently started processing thread.
        /// </summary>
        private static Thread threadProcDados;
        /// <summary>
        /// Runs on the background thread. It receives the dictionary built in Processar and
        /// recreates and reissues each record listed in the JSON, logging failures one record at a
        /// time.
        /// </summary>
        private static void TrProcessar(object dados)
        {
            try
            {
                // The parameter is split on '|': part 0 is a JSON array of records, and the
                // optional part 1 is the exclusion flag.
                string[] parametrosRetira = ((dynamic)dados)["parametrosConsulta"].Split('|');

                string stringJson = parametrosRetira[0];
                string layoutNFCe = "";
                string cMsg = "";
                Int32 countReg = 0;
                bool lExcluir = false;
                bool lProcessado = false;

                object arquivo = null;

                Util.CriarLog("Processamento Contingencia 539", "Contingencia539", "TrProcessar", true);
                Util.CriarLog("stringJson = " + stringJson, "Contingencia539", "TrProcessar");

                if (string.IsNullOrEmpty(stringJson))
                {
                    return;
                }
                if (parametrosRetira.Length > 1)
                {
                    if (parametrosRetira[1] != null)
                    {
                        // Convert.ToBoolean accepts only "true" or "false" (in any case). Any
                        // other text throws, and the outer catch aborts the whole run.
                        lExcluir = Convert.ToBoolean(parametrosRetira[1]);
                    }
                }

                VelleTo.Processamentos.Contingencia539 p_VelleTo = new VelleTo.Processamentos.Contingencia539();
                EvneNex.Model.clsRecriar rec = new EvneNex.Model.clsRecriar();
                List<Contingencia539_Dados> registrosProcessar = Newtonsoft.Json.JsonConvert.DeserializeObject<List<Contingencia539_Dados>>(stringJson);

                Util.CriarLog("Quantidade de Registros: " + registrosProcessar.Count.ToString(), "Contingencia539", "TrProcessar");

                if (registrosProcessar.Count == 0)
                {
                    return;
                }

                string pathXML = EvneNex.Model.clsGeralBM.RetornaDiretorioBase();
                string pathXML2 = "";
                string chaveGe = "";
                string chaveNova = "";

                string nomeArquivo = "";
                string nomeArquivoNovo = "";
                string PathXML = "";
                string pathArquivoPasta = "";

                // The environment type is read once for the whole run; a value of 0 becomes 1. It
                // selects the SefazService that every record shares.
                short TpAmbNFCe = Convert.ToInt16(DBHelper.LerNome("parametro", "pr_chave = 'PDV_NFCE_TIPO_AMBIENTE'", "pr_valor", "N"));
                if (TpAmbNFCe == 0)
                {
                    TpAmbNFCe = 1;
                }

                VelleTo.clsNFCe nFCe = new VelleTo.clsNFCe(new EvneNex.Services.SefazService(TpAmbNFCe, 65));
                EvneNex.Model.Empresa empresa;

                // A failure in one record is caught inside the loop and does not stop the rest.
                foreach (Contingencia539_Dados dadosLinha in registrosProcessar)
                {
                    try
                    {
                        chaveGe = dadosLinha.chaveNFeAnterior;
                        // The layout version is read per store and defaults to "4.00".
                        layoutNFCe = DBHelper.LerNome("parametro", "empresa = " + dadosLinha.loja + " and pr_chave = 'PDV_NFCE_VERSAO_LAYOUT'", "pr_valor", "C");
                        if (string.IsNullOrEmpty(layoutNFCe))
                        {
                            layoutNFCe = "4.00";
                        }
                        // Per-record values are reset here, so a record that fails cannot leave
                        // its values to the next one.
                        nomeArquivo = "";
                        chaveNova = "";
                        cMsg = "";
                        pathXML2 = "";
                        lProcessado = false;

                        string pastaLoja = "";
                        // tipo_arq 3 uses the "-Pendente" names and the PEND folder; any other
                        // value uses "-ContOff" and the CONT folder. For register 12 the file
                        // suffix is ".012".
                        if (dadosLinha.tipo_arq == 3)
                        {
                            nomeArquivo = pathXML + "\\NFe" + chaveGe + "-Pendente.xml." + dadosLinha.caixa.ToString("000");
                            pastaLoja = string.Format(Util.GetPathPastaPEND() + "\\LJ{0}", string.Format("{0:000}", dadosLinha.loja));
                            pathArquivoPasta = pastaLoja + "\\NFe" + chaveGe + "-Pendente.xml." + dadosLinha.caixa.ToString("000");
                        }
                        else
                        {
                            nomeArquivo = pathXML + "\\NFe" + chaveGe + "-ContOff.xml." + dadosLinha.caixa.ToString("000");
                            pastaLoja = string.Format(Util.GetPathPastaCONT() + "\\LJ{0}", string.Format("{0:000}", dadosLinha.loja));
                            pathArquivoPasta = pastaLoja + "\\NFe" + chaveGe + "-ContOff.xml." + dadosLinha.caixa.ToString("000");
                        }

                        // The key is part of the file names. A key that resolves outside the store
                        // folder or the base folder, for example one containing "..\", skips the
                        // record.
                        if (!CaminhoDentroDaPasta(pastaLoja, pathArquivoPasta) || !CaminhoDentroDaPasta(pathXML, nomeArquivo))
                        {
                            Util.CriarLog("Chave inválida para o caixa: " + dadosLinha.caixa.ToString() + ", numeração anterior " + dadosLinha.numeroNFCeAnterior.ToString() + " da data " + dadosLinha.data + " / do rv: " + dadosLinha.rv.ToString(), "Contingencia539", "TrProcessar", false, true);
                            continue;
                        }

                        Util.CriarLog("Verificando se arquivo existe no caminho " + pathArquivoPasta, "", "");
                        // A stale copy in the store folder is deleted before the XML is rebuilt.
                        // If the delete fails, it is logged and processing continues.
                        try
                        {
                            if (System.IO.File.Exists(pathArquivoPasta))
                            {
                                Util.CriarLog("Arquivo existe, será excluído: " + pathArquivoPasta, "", "");
                                System.IO.File.Delete(pathArquivoPasta);
                            }
                        }
                        catch (Exception erroArquivo)
                        {
                            Util.CriarLog("Não foi possível excluir o arquivo, erro: " + erroArquivo.Message + " / " + erroArquivo.StackTrace, "", "");
                        }

                        // Rebuilds the original XML from the database into nomeArquivo, and can
                        // update chaveGe and arquivo. The record goes on only if the call returns
                        // true and the file now exists.
                        if ((rec.RecriarXMLMYSQL(ref chaveGe, ref arquivo, ref cMsg, dadosLinha.loja.ToString(), dadosLinha.caixa.ToString(), dadosLinha.serieAnterior.ToString(), dadosLinha.numeroNFCeAnterior.ToString(), dadosLinha.rv.ToString(), false, dadosLinha.data, dadosLinha.data, layoutNFCe, TpAmbNFCe, nomeArquivo, "", dadosLinha.id, true, false)) &&
                            (System.IO.File.Exists(nomeArquivo)))
                        {
                            // Saves the key returned by the rebuild.
                            // Processar_RegistrosDuplicadosPeriodo later builds its paths from it.
                            dadosLinha.chaveNFeAnterior = chaveGe;
                            empresa = EvneNex.Model.Empresa.LocalizarPorCodigo(Convert.ToInt64(dadosLinha.loja), false);
                            cMsg = "";
                            // Creates the renumbered XML from the rebuilt file using
                            // numeroNFCeNova and serieNova, returning its text or path in pathXML2
                            // and the new key in chaveNova. It passes 1 for pending records and 9
                            // otherwise.
                            if (p_VelleTo.RecriarXML539(1, empresa, nomeArquivo, dadosLinha.caixa, layoutNFCe, ref cMsg, ref pathXML2, null, dadosLinha.numeroNFCeNova, dadosLinha.serieNova, ref chaveNova, dadosLinha.tipo_arq == 3 ? 1 : 9))
                            {
                                // An empty pathXML2 counts as failure even when RecriarXML539
                                // returned true.
                                if (!string.IsNullOrEmpty(pathXML2))
                                {
                                    dadosLinha.chaveNFeNova = chaveNova;
                                    Util.CriarLog("Novo XML 539 Recriado do caixa: " + dadosLinha.caixa.ToString() + ", numeração anterior: " + dadosLinha.numeroNFCeAnterior.ToString() + ", numeração nova: " + dadosLinha.numeroNFCeNova.ToString() + " da data " + dadosLinha.data + " / do rv: " + dadosLinha.rv.ToString() + " chaveNova: " + dadosLinha.chaveNFeNova, "Contingencia539", "TrProcessar");
                                    // Processar_XML returns true or throws. If it throws, the
                                    // catch below logs this record as not recreated.
                                    if (Processar_XML(pathXML2, nomeArquivoNovo, PathXML, nFCe, dadosLinha, empresa))
                                    {
                                        // With the exclusion flag set, the old number is deleted
                                        // from both table groups without the status restriction,
                                        // and only after the new XML has been handed on.
                                        if (lExcluir == true)
                                        {
                                            Remover_LogCFe(dadosLinha);

                                            if (Remover_WSLinearArqs(dadosLinha))
                                            {
                                                // The duplicate pass runs only when the record
                                                // reports more than one row (qtdRegs). If that pass
                                                // throws, lProcessado stays false and countReg is
                                                // not increased, even though the new XML was sent
                                                // and the rows were deleted.
                                                if (dadosLinha.qtdRegs > 1)
                                                {
                                                    Processar_RegistrosDuplicadosPeriodo(dadosLinha, layoutNFCe, TpAmbNFCe);
                                                }
                                            }
                                        }
                                        else
                                        {
                                            Util.CriarLog("Dados não serão removidos das tabelas, caixa: " + dadosLinha.caixa.ToString() + ", numeração anterior: " + dadosLinha.numeroNFCeAnterior.ToString() + ", numeração nova: " + dadosLinha.numeroNFCeNova.ToString() + " da data " + dadosLinha.data + " / do rv: " + dadosLinha.rv.ToString() + " chaveNova: " + dadosLinha.chaveNFeNova, "Contingencia539", "TrProcessar");
                                        }
                                        // countReg counts records that reached this point, and
                                        // appears in the final summary log.
                                        lProcessado = true;
                                        countReg++;
                                    }
                                }
                            }
                        }

                        if (lProcessado)
                        {
                            Util.CriarLog("XML 539 foi finalizado o processamento do caixa: " + dadosLinha.caixa.ToString() + ", numeração anterior: " + dadosLinha.numeroNFCeAnterior.ToString() + ", numeração nova: " + dadosLinha.numeroNFCeNova.ToString() + " da data " + dadosLinha.data + " / do rv: " + dadosLinha.rv.ToString() + " chaveNova: " + dadosLinha.chaveNFeNova, "Contingencia539", "TrProcessar");
                        }
                        else
                        {
                            Util.CriarLog("Não foi possível recriar e processar os dados do caixa: " + dadosLinha.caixa.ToString() + ", numeração anterior " + dadosLinha.numeroNFCeAnterior.ToString() + " da data " + dadosLinha.data + " / do rv: " + dadosLinha.rv.ToString() + " / Retorno: " + ((dynamic)arquivo).cStat + " - " + ((dynamic)arquivo).xMotivo, "Contingencia539", "TrProcessar");
                        }
                    }
                    catch (Exception erro2)
                    {
                        Util.CriarLog("Não foi possível recriar os dados do caixa: " + dadosLinha.caixa.ToString() + " e numeração " + dadosLinha.numeroNFCeAnterior.ToString() + " da data " + dadosLinha.data + " / do rv: " + dadosLinha.rv.ToString() + " / Erro: " + erro2.Message + " Linha: " + erro2.StackTrace, "Contingencia539", "TrProcessar", false, true);
                    }
                }

                Util.CriarLog("Processamento finalizado! Quantidade de Registros Total: " + registrosProcessar.Count.ToString() + " / Quantidade de Registros Processados: " + countReg.ToString(), "Contingencia539", "TrProcessar");
            }
            catch (Exception e)
            {
                Util.CriarLog("Erro:" + e.Message + " / " + e.StackTrace, "Contingencia539", "TrProcessar", false, true);
            }
        }

        /// <summary>
        /// Tells whether caminho, once resolved to a full path, lies inside pasta. The comparison
        /// ignores case.
        /// </summary>
        private static bool CaminhoDentroDaPasta(string pasta, string caminho)
        {
            // Forcing one trailing backslash means a folder "LJ001" yields "LJ001\". A path under
            // "LJ0010\" then does not match it.
            string pastaCompleta = System.IO.Path.GetFullPath((pasta ?? "") + "\\").TrimEnd('\\', '/') + "\\";
            string caminhoCompleto = System.IO.Path.GetFullPath(caminho);
            // GetFullPath has already resolved any ".." segments, so a plain prefix test on the
            // resolved strings is enough.
            return caminhoCompleto.StartsWith(pastaCompleta, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Writes the renumbered XML under the new key into the store folder read from velrivel.ini
        /// (PASTAPEND or PASTACONT, section WSLINEAR) and passes it to Transportador. It returns
        /// true or throws.
        /// </summary>
        private static Boolean Processar_XML(string retXML, string nomeArquivoNovo, string PathXML, VelleTo.clsNFCe clsNFCe, Contingencia539_Dados numero, EvneNex.Model.Empresa empresa)
        {
            try
            {
                EvneNex.DB.ArquivoIni arqIni = new EvneNex.DB.ArquivoIni(string.Format("{0}velrivel.ini", EvneNex.Model.clsGeralBM.RetornaDiretorioBaseINI()));
                TaltaBex.ProcessamentosNFCe pNFCe = new TaltaBex.ProcessamentosNFCe();
                DorveTo.RenneTra.clsGED gedFU = new DorveTo.RenneTra.clsGED();
                EvneNex.Entities.Vendas.wsLinear_arqs wCupom = new EvneNex.Entities.Vendas.wsLinear_arqs();
                String pathDir = EvneNex.Model.clsGeralBM.RetornaDiretorioBase();
                DorveTo.Controllers.TranspFileAsJSonController.DadosArquivo dados = new DorveTo.Controllers.TranspFileAsJSonController.DadosArquivo();
                EvneNex.Model.NFCe_XML.clsInfRespTecnico clsInfRespTecnico = EvneNex.Model.NFCe_XML.clsInfRespTecnico.LocalizarRegistro(empresa.UF);
                Transportador transportador = new Transportador();
                dados.Caixa = numero.caixa.ToString("000");
                dados.DataXml = Convert.ToDateTime(numero.data).ToString("yyyy-MM-dd");
                dados.DataMov = dados.DataXml;
                dados.Loja = numero.loja.ToString("000");
                dados.Conteudo = retXML;

                // The pending branch saves the file in the PASTAPEND store folder and sends it
                // with the pending status; the other branch uses PASTACONT and the contingency
                // call.
                if (numero.tipo_arq == 3)
                {
                    Int32 tempoEspera = Convert.ToInt32(EvneNex.DB.DBHelper.LerParametro("PDV_NFCE_CANC_SUBSTITUICAO", true, 9999));
                    Int32 tempoEmCont = Convert.ToInt32(EvneNex.DB.DBHelper.LerParametro("PDV_NFCE_CANC_SUBSTITUICAO_HORAS", true, Convert.ToInt32(empresa.Emp_Codigo)));

                    // Store 3 resolves to the configured folder plus "\LJ003". The file name puts
                    // the new key and the register suffix together, as in
                    // "NFe<key>-Pendente.xml.003".
                    string caminhoArquivo = string.Format(arqIni.Read("PASTAPEND", "WSLINEAR", "") + "\\LJ{0}", string.Format("{0:000}", numero.loja));
                    nomeArquivoNovo = "NFe" + numero.chaveNFeNova + "-Pendente.xml." + numero.caixa.ToString("000");
                    PathXML = caminhoArquivo + "\\" + nomeArquivoNovo;
                    EvneNex.Util.SalvarXML(retXML, PathXML);
                    dados.TipoArquivo = "XML_PEND";
                    dados.cStat = "9005";
                    dados.xMotivo = "Arquivo gerado em pendência. Sem retorno do Servidor";
                    // NomeArq drops the register suffix that the saved file name carries.
                    dados.NomeArq = "NFe" + numero.chaveNFeNova + "-Pendente.xml";
                    transportador.Processar_Pendente(dados);
                }
                else
                {
                    string caminhoArquivo = string.Format(arqIni.Read("PASTACONT", "WSLINEAR", "") + "\\LJ{0}", string.Format("{0:000}", numero.loja));
                    nomeArquivoNovo = "NFe" + numero.chaveNFeNova + "-ContOff.xml." + numero.caixa.ToString("000");
                    PathXML = caminhoArquivo + "\\" + nomeArquivoNovo;
                    EvneNex.Util.SalvarXML(retXML, PathXML);
                    dados.TipoArquivo = "XML_CONT";
                    dados.cStat = "9001";
                    dados.xMotivo = "Não conseguiu conexão com o Servidor";
                    dados.NomeArq = "NFe" + numero.chaveNFeNova + "-ContOff.xml";
                    // The responsible-technician rewrite runs only in the contingency branch, and
                    // only on dados.Conteudo. The file already saved at PathXML keeps the text
                    // from before the rewrite.
                    if (Convert.ToInt32(EvneNex.DB.DBHelper.LerParametro("PDV_NFCE_NF_E_RESP_TECNICO", true, Convert.ToInt32(dados.Loja))) > 0)
                    {
                        //Processado, pode ser feito o tratamento para evitar rejeição: 213 - CNPJ-Base do Emitente diferente do CNPJ-Base do Responsável Técnico
                        dados.Conteudo = clsInfRespTecnico.AnalisarXML(dados.Conteudo, Convert.ToInt32(dados.Loja));
                    }
                    transportador.Processar_Contingencia(dados);
                }
                return true;
            }
            catch (Exception)
            {
                throw;
            }

        }

        /// <summary>
        /// Routes a request by TipoArquivo to Remover or Processar. It returns true for either
        /// known type whatever that handler's result, so callers read the outcome from data.
        /// Unknown types return false.
        /// </summary>
        public static Boolean Processar_Consulta(Controllers.ConsultasSGController.DadosConsulta Consulta, ref Dictionary<string, object> data)
        {
            try
            {
                switch (Consulta.TipoArquivo)
                {
                    case "CONTINGENCIA539_DADOSREMOVER":
                        Remover(Consulta, ref data);
                        break;
                    case "CONTINGENCIA539_PROCESSARDADOS":
                        Processar(Consulta, ref data);
                        break;
                    default:
                        return false;
                }
                return true;
            }
            catch (Exception e)
            {
                Util.CriarLog(e.Message + " / Linha: " + e.StackTrace, "Contingencia539", "Processar_Consulta", false, true);
                return false;
            }
        }

        /// <summary>
        /// Reissues the other rows in the month table that share this record's register, date,
        /// store and previous number. It runs after Remover_WSLinearArqs, so the rows left are the
        /// ones that delete did not match, such as another series or rv.
        /// </summary>
        private static Boolean Processar_RegistrosDuplicadosPeriodo(Contingencia539_Dados numero, string layoutNFCe, int TpAmbNFCe)
        {
            string csql = "";
            string cMsg = "";
            string pathXML = "";
            string pathDir = EvneNex.Model.clsGeralBM.RetornaDiretorioBase();
            EvneNex.Model.clsRecriar clsRecriar = new EvneNex.Model.clsRecriar();
            try
            {
                // The table is chosen from the record's date (MMyy), the same month table the
                // earlier delete used.
                string tb = "wslinear" + Convert.ToDateTime(numero.data).ToString("MMyy") + "_arqs";
                csql = "select ws.id, ws.chaveNFe, ws.tipo_arq, ws.serie, ws.rv from " + tb + " ws ";
                csql += "where ws.caixa = " + numero.caixa.ToString() + " and ws.data = '" + Convert.ToDateTime(numero.data).ToString("yyyy-MM-dd") + "' ";
                csql += "and ws.loja = " + numero.loja.ToString() + " and ws.num_nfce = " + numero.numeroNFCeAnterior.ToString();

                foreach (DataRow rowWs in EvneNex.Model.BaseModel.ExecutaQueryDT(csql).Rows)
                {
                    // The starting path is built from the record's previous key, not the row's
                    // key, and is passed by ref so RecriarXML can replace it.
                    if (numero.tipo_arq == 3)
                    {
                        pathXML = pathDir + "\\NFe" + numero.chaveNFeAnterior + "-Pendente.xml." + numero.caixa.ToString("000");
                    }
                    else
                    {
                        pathXML = pathDir + "\\NFe" + numero.chaveNFeAnterior + "-ContOff.xml." + numero.caixa.ToString("000");
                    }

                    // Each row supplies its own series, key, tipo_arq, rv and id, while register,
                    // store, number, layout and date come from the record.
                    if (MonitorNFCe.RecriarXML(numero.caixa, numero.loja, Convert.ToInt32(rowWs["serie"]), numero.numeroNFCeAnterior, rowWs["chaveNFe"].ToString(), layoutNFCe, Convert.ToInt32(rowWs["tipo_arq"]), ref cMsg, Convert.ToInt64(rowWs["rv"]), numero.data, "", Convert.ToDouble(rowWs["id"]), ref pathXML))
                    {
                        Util.CriarLog("Foi processado o registro 539 duplicado do período do caixa: " + numero.caixa.ToString() + ", numeração: " + numero.numeroNFCeAnterior.ToString() + " da data " + numero.data + " / do rv: " + Convert.ToInt64(rowWs["rv"]).ToString() + " chave: " + rowWs["chaveNFe"].ToString(), "Contingencia539", "Processar_RegistrosDuplicadosPeriodo");
                    }
                    else
                    {
                        Util.CriarLog("Não foi possível processar o registro 539 duplicado do período: " + cMsg + " / Dados do caixa: " + numero.caixa.ToString() + ", numeração: " + numero.numeroNFCeAnterior.ToString() + " da data " + numero.data + " / do rv: " + Convert.ToInt64(rowWs["rv"]).ToString() + " chave: " + rowWs["chaveNFe"].ToString(), "Contingencia539", "Processar_RegistrosDuplicadosPeriodo");
                    }
                }

                // The result of each row is only logged, so this returns true unless something
                // throws. In that case TrProcessar's per-record catch logs the error.
                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }
    }
}
