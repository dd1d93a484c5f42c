/*
 * Derives the month's table names, prepares their indexes and log table, works out which days of
 * the month to process, and records each processed item in wslinear_processamento. All state
 * passes through the shared ProcessamentoDados. AtualizarNomeTabelas must run before
 * RefazerEstruturaWSArqsLogCFe, because the latter reads TabelaWSLinearArqs and NomeTabelaLogCfe
 * from it. Inserir builds SQL text by concatenation and either inserts a new row or updates the
 * matching one. Failures are logged; the structure refresh swallows them, while the other methods
 * rethrow.
 */
using TaltaBex.Model;
using System;
using System.Globalization;
using EvneNex;
using EvneNex.Model;
using EvneNex.DB;

namespace DorveTo.Model.Processamentos
{
    public static class DadosProcessamento
    {
        /*
         * Seta estrutura tabelas do webservice
         */
        public static void RefazerEstruturaWSArqsLogCFe(ProcessamentoDados procDados)
        {
            // Errors here are only logged and not rethrown, so a failed index or log-table
            // creation does not stop the caller.
            try {

                string tabelaWSArqs = procDados.TabelaWSLinearArqs;
                Util.CriarIndex(tabelaWSArqs, "chaveNFe,NomeArq", "idx_ws10");
                Util.CriarIndex(tabelaWSArqs, "loja,status_arq", "idx_ws11");
                Util.CriarIndex(tabelaWSArqs, "loja,tipo_arq,status_arq", "idx_ws12");
                // The loja filter is converted to int here, so non-numeric text throws and ends in
                // the catch below.
                clsGeralProcXml.CriarTabelasLog(1, Convert.ToInt32(procDados.filtros.loja), procDados.NomeTabelaLogCfe);

            } catch (Exception ex) {
                Util.CriarLog("Falha ao Atualizar Estrutura da Tabela do WS e LogCFe: " + ex.Message + " / " + ex.StackTrace, "MonitorNFCe", "RefazerEstruturaWSArqsLogCFe", false);
            }
        }

        /*
         * Atualiza qual minimo e maximo de dias devera processar
         */
        public static void AtualizaMinMaxDias(ProcessamentoDados procDados, TipoExecProcessamento iTipoProc)
        {
            try {

                // These defaults span days 1 to 31 whatever the month's real length.
                procDados.MinDias = 1;
                procDados.MaxDias = 31;

                if (procDados.filtros != null && procDados.filtros.tipoExecucao == TipoExecProcessamento.ManualIntervalo) {

                    // Only the day-of-month of each date is used, so a start on day 5 and an end
                    // on day 20 give MinDias 5 and MaxDias 20. Month and year are ignored.
                    procDados.MinDias = Convert.ToDateTime(procDados.filtros.dataInicio).Day;
                    procDados.MaxDias = Convert.ToDateTime(procDados.filtros.dataFinal).Day;

                } else if (procDados.filtros != null && procDados.filtros.tipoExecucao == TipoExecProcessamento.ManualDiaMes) {

                    // When datames is in the current month, the range is capped at today. For
                    // example, on the 14th it covers days 1 to 14. Other months keep 31.
                    if (procDados.datames.ToString("yyyy-MM") == DateTime.Now.ToString("yyyy-MM")) {
                        procDados.MaxDias = Convert.ToInt32(DateTime.Now.Day);
                    }
                }

            } catch (Exception ex) {
                Util.CriarLog("Falha ao Retornar o Minimo e Maximo de Dias: " + ex.Message + " / " + ex.StackTrace, "DadosProcessamento", "AtualizaMinMaxDias");
                // Unlike the structure refresh, this failure is logged and then rethrown to the
                // caller.
                throw;
            }
        }

        /*
         * Insere registro na tabela de processamento, em caso de já existir o registro, atualiza o mesmo.
         */
        public static bool Inserir(int status, int loja, int caixa, int serie, DateTime data, double nfce, string rv, int tipoproc, string situacao,
                                   TipoExecProcessamento tipoExecProc, int CodRej, tipoManutencaoRegistros tipoManutencaoRegistros, ref long ProcQtdRegistros,
                                   decimal valorTotal = 0, long codControle = 0, string arquivosPdvLogs = "0", string emailDestinario = "")
        {
            string dsSql = "";

            try {

                // Null or empty rv becomes "0" so the decimal conversion below succeeds.
                if (String.IsNullOrEmpty(rv)) {
                    rv = "0";
                }

                // Reformats rv with the invariant culture, so the value placed in the SQL uses a
                // dot separator whatever the machine culture. Text that is not a number throws
                // into the catch.
                rv = Convert.ToDecimal(rv, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture);

                // Looks up an existing row by the full key, including status and codControle. The
                // code treats 0 as no match. Because status is part of the key, a new status
                // inserts a new row instead of updating the old one.
                long id = Convert.ToInt64(DBHelper.LerNome("wslinear_processamento", "status = " + status + " and loja = " + loja + " and data ='" + data.ToString("yyyy-MM-dd") + "' and caixa = " + caixa + " and serie = " + serie + " and num_nfce = " + nfce + " and rv = " + rv + " and tipoproc = " + tipoproc + " and processamento_id = " + (int)tipoManutencaoRegistros + " and codControle = " + codControle, "id", "N", "", "", null));

                if (id == 0) {

                    // New ids come from Util.ProxCod on the id column.
                    id = Util.ProxCod("wslinear_processamento", "id");

                    Util.CriarLog("Inserindo registro processado status: " + status + " loja: " + loja + " caixa: " + caixa + " serie: " + serie + " data: " + data + " num_nfce: " + nfce + " rv: " + rv + 
                                  " TipoProcessamento: " + tipoproc + " situacao: " + situacao, "DadosProcessamento", "Inserir");

                    // Processing date and time are stamped separately from DateTime.Now, and text
                    // columns go through EscaparSql.
                    dsSql = "insert into wslinear_processamento(id,status,loja,caixa,serie,data,num_nfce,rv,tipoproc,situacao,dhProcessamento,horaProcessamento, TipoExecucao, CodRej, processamento_id, valorTotal, codControle, pdv_logs_procs, email_destinatario) values(";
                    dsSql = dsSql + id + "," + status + "," + loja + "," + caixa + "," + serie + ",'" + data.ToString("yyyy-MM-dd") + "',";
                    dsSql = dsSql + nfce + "," + rv + "," + tipoproc + ",'" + EscaparSql(situacao) + "','" + DateTime.Now.ToString("yyyy-MM-dd") + "','" + DateTime.Now.ToString("HH:mm:ss") + "',";
                    dsSql = dsSql + (int)tipoExecProc + "," + CodRej + "," + (int)tipoManutencaoRegistros + "," + Util.gVgPt(valorTotal.ToString()) + "," + codControle + ",'" + EscaparSql(arquivosPdvLogs) + "','" + EscaparSql(emailDestinario) + "')";
                    BaseModel.ExecutaQuery(dsSql);

                    // Only inserts increase the caller's counter, so ProcQtdRegistros counts new
                    // rows, not updates.
                    ProcQtdRegistros++;

                } else {

                    Util.CriarLog("Registro atualizado ID: " + id + " status: " + status + " loja: " + loja + " caixa: " + caixa + " serie: " + serie + " data: " + data + " num_nfce: " + nfce + " rv: " + rv +
                                  " TipoProcessamento: " + tipoproc + " situacao: " + situacao, "DadosProcessamento", "Inserir");

                    // The update changes only status, situacao, the timestamps and TipoExecucao.
                    // CodRej, valorTotal, the logs and the email keep their stored values.
                    dsSql = "update wslinear_processamento set status = " + status + ", situacao = '" + EscaparSql(situacao) + "', ";
                    dsSql += "dhProcessamento = '" + DateTime.Now.ToString("yyyy-MM-dd") + "', horaProcessamento = '";
                    dsSql += DateTime.Now.ToString("HH:mm:ss") + "', TipoExecucao = " + (int)tipoExecProc;

                    if (codControle > 0) {
                        dsSql += ", codControle = " + codControle;
                    }

                    dsSql += " where id = " + id;
                    BaseModel.ExecutaQuery(dsSql);
                }

                // The method returns true on success; failures are rethrown rather than returned
                // as false.
                return true;

            } catch (Exception ex) {
                // The log includes the SQL text built so far; it is empty if the failure happened
                // before the statement was started.
                Util.CriarLog("Erro: " + ex.Message + " / csql: " + dsSql + " / " + ex.StackTrace, "DadosProcessamento", "Inserir", false, true);
                throw;
            }
        }

        internal static void AtualizarNomeTabelas(ref ProcessamentoDados procDados, WSFiltros filtros)
        {
            try {

                // The arqs table uses MMyy, cfe and fin use yyMM, and venda uses MMyy. For loja 7
                // and month 03 of a year ending in 24, this gives wslinear0324_arqs, log7cfe2403,
                // log7fin2403, log7venda0324 and log7venda0324nf.
                procDados.TabelaWSLinearArqs = "wslinear" + Convert.ToDateTime(procDados.datames).ToString("MMyy") + "_arqs";
                procDados.NomeTabelaLogCfe = "log" + filtros.loja + "cfe" + procDados.datames.ToString("yy") + procDados.datames.ToString("MM");
                procDados.NomeTabelaLogFin = "log" + filtros.loja + "fin" + procDados.datames.ToString("yy") + procDados.datames.ToString("MM");
                procDados.NomeTabelaLogVenda = "log" + filtros.loja + "venda" + procDados.datames.ToString("MM") + procDados.datames.ToString("yy");
                procDados.NomeTabelaLogVendaNf = "log" + filtros.loja + "venda" + procDados.datames.ToString("MM") + procDados.datames.ToString("yy") + "nf";

            } catch (Exception) {
                throw;
            }
        }

        /// <summary>
        /// Doubles single quotes so the value stays inside a SQL string literal. A null input
        /// returns null, which concatenates as empty text.
        /// </summary>
        private static string EscaparSql(string valor)
        {
            return valor?.Replace("'", "''");
        }
    }
}
