/*
 * Builds the counters of an NFC-e analysis panel for one filial and month, and separately rebuilds
 * the es1_validancm table of products that fail fiscal-registration checks. The constructor copies
 * that month's wslinear transmission rows for the filial into a work table and creates an empty
 * inutilização table. RetornaDadosNFCE then calls the counting methods one after another: flagged
 * products that were sold, transmission status counts, days with sales divergences, numbering gaps
 * and two monitor statuses. Divergence counting goes through RecuperaTabelaAuxiliar, which fills a
 * per-day, per-till work table from the monthly cfe, trib, pis and venda logs;
 * RecuperaDivergenciasNFCe drops that table after counting. ProcessarNCM copies es1 in batches
 * into a staging table, inserts each product failing an NCM, tax-situation, CEST, cBenef, RTC or
 * GTIN check, sets flag columns, deletes unflagged rows and swaps the result in as es1_validancm,
 * which ProcessaProdutos reads.
 */
using MideZo.Models;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Linq;
using System.Net.Http;
using CydeRo;
using EvneNex;
using EvneNex.DB;
using EvneNex.Model;
using static EvneNex.Repositorio;
using EvneNex.Services;


namespace DorveTo.Model.AnaliseNFCe
{
    /// <summary>
    /// Holds the filial and competence date given to the constructor. Some methods read these
    /// fields while also taking their own Filial and Data arguments, so a caller can pass values
    /// that differ from the stored ones.
    /// </summary>
    public class PainelAnaliseNFCe
    {
        /// <summary>
        /// Name under which ProcessarNCM builds the new validation table before renaming it to
        /// es1_validancm. It is dropped at the start of a run and again in the finally block, so a
        /// failed run leaves none behind.
        /// </summary>
        private const string TabelaValidacaoProcessamento = "es1_validancm_processamento";
        /// <summary>
        /// Name the current es1_validancm takes for a moment during the swap. It is dropped before
        /// the rename, to clear a leftover, and again right after it.
        /// </summary>
        private const string TabelaValidacaoAnterior = "es1_validancm_anterior";
        /// <summary>
        /// Width of each es1_cod range copied by ExecutarCopiaEmLotes. The range is inclusive, so a
        /// batch spans at most this many codes, not this many rows.
        /// </summary>
        private const int TamanhoLoteValidacao = 10000;
        /// <summary>
        /// Set once in the constructor. RetornaDadosNFCE passes filial to every counter, and
        /// ProcessaProdutos and the gap search read data for the month.
        /// </summary>
        private int filial;
        private DateTime data;
        /// <summary>
        /// Names of the work tables made by CriarTabelaTemporaria; it resets both to empty at its
        /// start and then fills them with generated names.
        /// </summary>
        private string tabelaInutilizacao = "";
        private string tabelaWS = "";
        /// <summary>
        /// Created after the work tables exist and read only by RecuperaQuantidadeSaltosNumeracao.
        /// </summary>
        private readonly InutilizacaoService _inutilizacaoService;
        /// <summary>
        /// Values 3, 5 and 9 are written straight into the status_arq filter of
        /// RecuperaServicoNFCe. The two negative members are not status codes there; they switch
        /// that method to a GED filter instead.
        /// </summary>
        public enum enuStatusTransmissaoNFCe
        {
            enuStatusTransmissaoPendente = 3,
            enuStatusTransmissaoRejeicao = 5,
            enuStatusTransmissaoContingencia = 9,
            enuStatusSemGED = -1,
            enuStatusComGED = -2
        }

        /// <summary>
        /// Construction runs SQL. The list given to CriarTabelaTemporaria is new and empty, so no
        /// table name is found in it, and both work tables are created and the WS one is loaded on
        /// every construction.
        /// </summary>
        public PainelAnaliseNFCe(DateTime Data, int Filial)
        {
            filial = Filial;
            data = Data;
            var tabelas = new List<mGlobal>();
            CriarTabelaTemporaria(tabelas, Data, Filial);
            _inutilizacaoService = new InutilizacaoService();
        }
        /// <summary>
        /// Counts products of Filial in es1_validancm that carry at least one failure flag and
        /// appear in the sales log of the stored month. The table must come from an earlier
        /// ProcessarNCM run.
        /// </summary>
        public int ProcessaProdutos(int Filial)
        {
            var qtdRegistros = 0;

            try
            {
                // Filial 7 gives log007venda followed by the stored month and two-digit year, in
                // that order (MMyy); the cfe logs further down use yyMM instead.
                var logVenda = "log" + Filial.ToString("000") + "venda" + data.ToString("MMyy");

                // Without this table there are no flags to count, so this raises an error, unlike
                // a missing sales log below.
                if (!BaseModel.TabelaExiste("es1_validancm", null))
                {
                    throw new Exception("A tabela es1_validancm ainda não foi gerada pelo processamento 131.");
                }

                // No sales log for the month means no sold products, so 0 is returned after
                // logging.
                if (!BaseModel.TabelaExiste(logVenda))
                {
                    Util.CriarLog($"Não foi encontrada a tabela {logVenda} para contabilizar produtos com divergência da filial {Filial}.", "PainelAnaliseNFCe", "ProcessaProdutos");
                    return 0;
                }

                using (IDbConnection conexao = DBHelper.ConexaoBD(BancoConexao.SQL))
                {
                    // tributacao_cst joins the condition only when the current es1_validancm has
                    // that column, so a table without it can still be queried.
                    var colunaRTC = DBHelper.ExisteCampoTabela_Leve("es1_validancm", "tributacao_cst", conexao) ?
                        "or me.tributacao_cst = 1 " :
                        "";
                    // A product counts when any flag is set: ncm 1 to 3, cest 1 or 3, cest 2 with
                    // an empty es1_cest, cbenef 1, rtc above 0, tributacao_cst 1 where present, or
                    // a GTIN barcode without a valid EAN (gtin 1, ean_valido 0). The exists
                    // subquery further limits it to codes sold that month.
                    var sSql = "select coalesce(count(*),0) registros from es1_validancm me " +
                               " where me.es1_empresa = " + Filial.ToString() + " and ((me.cest = 2 and me.es1_cest = '') or me.ncm = 1 or me.ncm = 2 or me.ncm = 3 or " +
                               "me.cest = 1 or me.cest = 3 or me.cbenef = 1 or me.rtc > 0 " + colunaRTC + "or (me.gtin = 1 and me.ean_valido = 0))" +
                               $" and exists (select 1 from {logVenda} venda where venda.codprod = me.es1_cod)";

                    using (var dataReader = DBHelper.RecuperaReader(sSql, conexao, -1, CommandBehavior.Default))
                    {
                        // count(*) returns exactly one row; the loop just keeps its value.
                        while (dataReader.Read())
                        {
                            qtdRegistros = Convert.ToInt32(dataReader[0]);
                        }
                    }
                }
                return qtdRegistros;
            }
            catch (Exception e)
            {
                // Logs with the competence month and rethrows, so RetornaDadosNFCE fails as well.
                Util.CriarLog($"Erro ao contabilizar produtos com divergência da filial {Filial}, competência {data:MM/yyyy}: {e.Message}\nStack: {e.StackTrace}",
                    "PainelAnaliseNFCe", "ProcessaProdutos");
                throw;
            }
        }
        /// <summary>
        /// Counts documents of the filial in the month's wslinear..._arqs table dated before today
        /// and not flagged nfedevol, for one status or one GED state. It reads the original table,
        /// not the work copy made by the constructor.
        /// </summary>
        public int RecuperaServicoNFCe(int Filial, DateTime Data, enuStatusTransmissaoNFCe Status, string criterio = "")
        {
            int qtdRegistros;
            try
            {
                qtdRegistros = 0;

                var nomeTabela = "wslinear" + Data.ToString("MMyy") + "_arqs";

                var sSql = "select coalesce(count(*),0) registros from " + nomeTabela;
                    sSql += " where loja = " + Filial.ToString();
                    sSql += " and data < curdate() and nfedevol = 0 ";
                    // A real status filters status_arq by the enum value, e.g.
                    // enuStatusTransmissaoRejeicao adds status_arq = 5. The two GED members
                    // instead restrict to status_arq 1, 2 or 4 and then filter on idGED.
                    if (Status != enuStatusTransmissaoNFCe.enuStatusSemGED && Status != enuStatusTransmissaoNFCe.enuStatusComGED)
                    {
                        sSql += " and status_arq = " + ((int) Status).ToString();
                    }
                    else
                    {
                        sSql += " and status_arq in(1,2,4)";
                    }

                    // SemGED counts idGED zero or below and ComGED strictly above zero; the other
                    // statuses add no idGED filter.
                    if (Status == enuStatusTransmissaoNFCe.enuStatusSemGED)
                    { sSql += " and idGED <= 0"; }
                    else if (Status == enuStatusTransmissaoNFCe.enuStatusComGED)
                    { sSql += " and idGED > 0"; }


                using (IDbConnection conexao = DBHelper.ConexaoBD(BancoConexao.SQL))
                {
                    using (var dataReader = DBHelper.RecuperaReader(sSql, conexao, -1, CommandBehavior.Default))
                    {
                        while (dataReader.Read())
                        {
                            qtdRegistros = dataReader.GetInt32(0);
                        }

                    }
                }
                return qtdRegistros;
            }
            catch (Exception e)
            {
                Util.CriarLog($"Erro ao recuperar NFC-e no status {Status} da filial {Filial}, competência {Data:MM/yyyy}: {e.Message}\nStack: {e.StackTrace}",
                    "PainelAnaliseNFCe", "RecuperaServicoNFCe");
                throw;
            }
        }
        /// <summary>
        /// Counts the gaps the inutilização service returns for the given filial and the stored
        /// month.
        /// </summary>
        public int RecuperaQuantidadeSaltosNumeracao(int Filial)
        {
            try
            {
                var lista = this._inutilizacaoService.PesquisarSaltosNumeracao(Filial, data, false);
                return lista.Count;
            }
            catch (Exception e)
            {
                Util.CriarLog($"Erro ao recuperar saltos de numeração da filial {Filial}, competência {data:MM/yyyy}: {e.Message}\nStack: {e.StackTrace}",
                    "PainelAnaliseNFCe", "RecuperaQuantidadeSaltosNumeracao");
                throw;
            }
        }
        /// <summary>
        /// Reads one row of monitor_processamentos and folds it into one code: -1 when the id has
        /// no row, 2 when an error is recorded, and otherwise the habilitado value as it stands.
        /// </summary>
        public short RecuperaStatusProcessamentoMonitor(int id_processamento)
        {
            short status = -1;
            using (var dt = BaseModel.ExecutaQueryDT($"select habilitado, possui_erro from monitor_processamentos where id_processamento = {id_processamento}"))
            {
                foreach (DataRow linha in dt.Rows)
                {
                    var habilitado = Convert.ToInt16(linha["habilitado"].ToString());
                    var possui_erro = int.Parse(linha["possui_erro"].ToString());
                    // The error takes precedence: possui_erro 1 gives 2 whatever habilitado holds.
                    // With several rows for the id, the last one read wins. A non-numeric
                    // possui_erro makes int.Parse throw.
                    if (possui_erro == 1)
                    {
                        status = 2;
                    }
                    else
                    {
                        status = habilitado;
                    }
                }

                return status;
            }
        }
        /// <summary>
        /// Counts the days in the range with at least one flagged till. Both log names take the
        /// month of dInicio, so the range is expected to lie within that one month.
        /// </summary>
        public long RecuperaDivergenciasNFCe(int Filial, DateTime dInicio, DateTime dFim, string caixas="")
        {
            long qtdRegistros = 0;
            var tabvenda = "log" + Filial.ToString("000") + "venda" + dInicio.ToString("MMyy");
            var tabcfe = "log" + Filial.ToString("000") + "cfe" + dInicio.ToString("yyMM");
            

            // The cfe log and its pis and trib companions plus the sales log must all exist;
            // RecuperaTabelaAuxiliar joins every one of them.
            if (BaseModel.TabelaExiste(tabcfe) && BaseModel.TabelaExiste(tabcfe + "pis") && BaseModel.TabelaExiste(tabcfe + "trib") && BaseModel.TabelaExiste(tabvenda)) { 

                // The helper creates a real table under a generated name on its own connection. It
                // stays readable here after that connection closes, which is why it must be
                // dropped in the finally block below.
                var nometabela = RecuperaTabelaAuxiliar(Filial, dInicio, dFim, caixas);
                // Counts distinct days, not day-till rows: a day with three flagged tills counts
                // once. Only days before today count, so the current day is left out.
                var sSql = "select coalesce(count(distinct data),0) registros from " + nometabela;
                    sSql += " where sinalizador <> 0 and data < curdate()";

                try
                {
                using (IDbConnection conexao = DBHelper.ConexaoBD(BancoConexao.SQL))
                {
                    var comando = conexao.CreateCommand();
                    comando.CommandText = sSql;
                    // The unboxing cast needs the scalar to be a long; a boxed int would throw
                    // here.
                    qtdRegistros = (long)comando.ExecuteScalar();
                    return qtdRegistros;
                }
                }
                finally
                {
                    // Drops the work table whether the count succeeded or threw.
                    BaseModel.ExecutaQuery("drop table if exists " + nometabela);
                }
            }
            else
            {
                // Missing logs give 0 divergences instead of an error.
                Util.CriarLog($"Não foram encontradas as tabela logvenda ou logcfe para o cálculo de divergências.",
                    "PainelAnaliseNFCE", "RecuperaDivergenciasNFCe");
                return 0;
            }
        }
        /// <summary>
        /// Builds and returns the name of a work table with one row per day and till for the
        /// filial, holding CFe, contingency, return and sales totals plus three divergence markers
        /// and a final sinalizador. The caller owns the table and must drop it. Which updates run
        /// depends on what the logs contain, probed first through the pode_ flags.
        /// </summary>
        public string RecuperaTabelaAuxiliar(int Filial,DateTime dInicio, DateTime dFim, string caixas="")
        {
            var pode_mod65 = false;
            var pode_nfdevol = false;
            var pode_piscofins = false;
            var pode_tributos = false;
            var pode_venda = false;
            var nometabela = "";
            var criterio = "";
            var carregarTodosCaixas = false;

            // Tills of the filial in cadecf except tipo 1. The criterio variable is reused below,
            // each update overwriting it with its own filter.
            criterio = "filial = " + Filial.ToString() + " and tipo <> 1";
            var tabCFE =  "log" + Filial.ToString("000") + "cfe" + dInicio.ToString("yyMM");
            var tabVenda =  "log" + Filial.ToString("000") + "venda" + dInicio.ToString("MMyy");

            pode_mod65 = false;
            pode_nfdevol = false;
            IDbConnection conexao = DBHelper.ConexaoBD(BancoConexao.SQL);
            try
            {
                // pode_mod65 is set when the cfe log holds any document with num_cfe above 0. Only
                // then are the return, trib and pis probes made, so all four flags stay false for
                // an empty log.
                if (DBHelper.LerNome(tabCFE, "num_cfe > 0 limit 1", "num_cfe", "C", "", "", conexao) != "")
                {
                    pode_mod65 = true;
                    pode_nfdevol = Convert.ToBoolean(DBHelper.LerNome(tabCFE, "num_cfe > 0 limit 1", "nfe_devol", "C", "", "", conexao) != "");
                    pode_tributos = Convert.ToBoolean(DBHelper.LerNome(tabCFE + "trib", "num_cfe > 0 limit 1", "num_cfe", "C", "", "", conexao) != "");
                    pode_piscofins = Convert.ToBoolean(DBHelper.LerNome(tabCFE + "pis", "num_cfe > 0 limit 1", "num_cfe", "C", "", "", conexao) != "");
                }
                // pode_venda is true when the sales log yields a non-empty max(Cupom), i.e. it has
                // at least one row.
                pode_venda = Convert.ToBoolean(DBHelper.LerNome(tabVenda.ToString(), "1 = 1 limit 1", "max(Cupom)", "C", "Cupom", "", conexao) != "");

                nometabela = DBHelper.RetornaNomeTabelaTemporaria();

                // cria tabela para as datas e caixas do período indicado
                var sSql = "create table if not exists " + nometabela + " (";
                    sSql += " data date, caixa varchar(3) not null default '',";
                    sSql += " vlr_cfe decimal(16,3) not null default 0, vlr_contigencia decimal(16,3) not null default 0,";
                    sSql += " vlr_devol decimal(16,3) not null default 0, vlr_ecf decimal(16,3) not null default 0, ";
                    sSql += " vlr_diverg decimal(16,3) not null default 0, vl_icms varchar(1) not null default '', ";
                    sSql += " vlr_se_anulam int(1) not null default 0, sinalizador int(1) not null default 0,";
                    // The key (data, caixa) gives one row per day and till, so every update below
                    // joins one-to-one on it.
                    sSql = sSql + " primary key( data, caixa)) engine= " + Ini.Engine;
                BaseModel.ExecutaQuery(sSql, conexao, false);

                if (String.IsNullOrWhiteSpace(caixas))
                    carregarTodosCaixas = true;

                // A blank caixas means all tills of the filial, written as a subquery. Otherwise
                // ListaCaixasSQL turns the list into SQL literals. Either form goes inside in
                // (...) in every filter below.
                caixas = carregarTodosCaixas ? "select caixa from cadecf where " + criterio : ListaCaixasSQL(caixas);
                if (!String.IsNullOrWhiteSpace(caixas))
                {
                    // Inserts every till of the filial, not only the requested ones, for each day
                    // from dInicio through dFim. A 30-day range and 4 tills give 120 rows; tills
                    // outside the request are removed at the end.
                    for (DateTime d = dInicio; d <= dFim; d = d.AddDays(1))
                    {
                        sSql = "insert into " + nometabela + " (data, caixa) ";
                        sSql += " select '" + d.ToString("yyyy-MM-dd") + "', caixa from cadecf";
                        sSql += " where " + criterio;
                        BaseModel.ExecutaQuery(sSql, conexao, false);
                    }

                    // vlr_ecf sums total minus desconto of tipo 1 sales rows per day and till;
                    // day-till pairs without sales keep 0.
                    if (pode_venda)
                    {
                        criterio = " c.caixa in (" + caixas + ") And c.Data between '" + dInicio.ToString("yyyy-MM-dd") + "' and '" + dFim.ToString("yyyy-MM-dd") + "' and c.tipo = 1";
                        sSql = "update " + nometabela + " a inner join (select c.data, c.caixa, coalesce(SUM(c.total - c.desconto), 0) as vlr_ecf from " + tabVenda + " c where " + criterio + " group by c.data, c.caixa)";
                        sSql += " as s on a.data = s.data and a.caixa = s.caixa";
                        sSql += " set a.vlr_ecf = s.vlr_ecf";
                        BaseModel.ExecutaQuery(sSql, conexao, false);
                    }

                    var tabWS = "wslinear" + dInicio.ToString("MMyy") + "_arqs";
                    tabCFE = "log" + Filial.ToString("000") + "cfe" + dInicio.ToString("yyMM");
                    // Every CFe-based update, including the per-document consistency checks, runs
                    // only when the cfe log has documents.
                    if (pode_mod65)
                    {
                        // Only documents with cod_sit 00 or 09 are summed into vlr_cfe.
                        criterio = " me.caixa in (" + caixas + ") and me.dt_doc between '" + dInicio.ToString("yyyy-MM-dd") + "' and '" + dFim.ToString("yyyy-MM-dd") + "' and me.cod_sit in ( '00', '09')";
                        sSql = "update " + nometabela + " a ";
                        sSql += " inner join ";
                        sSql += " (select me.dt_doc, me.caixa, coalesce(sum(case when ws.id is null then me.vl_cfe else 0 end), 0) as vlr_cfe ";
                        sSql = sSql + " from " + tabCFE + " me ";
                        // A document matching a wslinear record with tipo_arq 2 and status_arq 5,
                        // the enuStatusTransmissaoRejeicao value, adds 0, so rejected NFC-e stay
                        // out of vlr_cfe. A matched document adds 0 however many wslinear rows
                        // match, so duplicates there cannot inflate the sum.
                        sSql = sSql + " left join " + tabWS + " ws on ws.num_nfce = me.num_cfe and ws.caixa = me.caixa and ws.data = me.dt_doc and ws.rv = me.rv and ws.tipo_arq = 2 and ws.status_arq = 5 and ws.loja = " + Filial.ToString();
                        sSql = sSql + " where " + criterio + "  group by me.dt_doc, me.caixa) ";
                        sSql += " as s on a.data = s.dt_doc and a.caixa = s.caixa";
                        sSql += " set a.vlr_cfe = s.vlr_cfe";
                        BaseModel.ExecutaQuery(sSql, conexao, false);

                        // vlr_contigencia sums only the cod_sit 09 documents, which are also part
                        // of vlr_cfe.
                        criterio = " caixa in (" + caixas + ") and dt_doc between '" + dInicio.ToString("yyyy-MM-dd") + "' and '" + dFim.ToString("yyyy-MM-dd") + "' and cod_sit = '09'";
                        sSql = "update " + nometabela + " a inner join";
                        sSql += "(SELECT dt_doc, caixa, coalesce(SUM(vl_cfe), 0) AS totalcontig ";
                        sSql = sSql + " from " + tabCFE + " where " + criterio + " group by dt_doc, caixa) ";
                        sSql += " as s on a.data = s.dt_doc and a.caixa = s.caixa";
                        sSql += " set a.vlr_contigencia = s.totalcontig";
                        BaseModel.ExecutaQuery(sSql, conexao, false);

                        if (pode_nfdevol)
                        {
                            // vlr_devol sums cod_sit 00 documents that carry an nfe_devol
                            // reference.
                            criterio = " caixa in (" + caixas + ") and dt_doc between '" + dInicio.ToString("yyyy-MM-dd") + "' and '" + dFim.ToString("yyyy-MM-dd") + "' and cod_sit = '00' and nfe_devol > 0";
                            sSql = "update " + nometabela + " a inner join";
                            sSql = sSql + "(SELECT dt_doc, caixa, coalesce(SUM(vl_cfe), 0) AS totalcfe_devol from " + tabCFE + " where " + criterio + " group by dt_doc, caixa) ";
                            sSql += " as s on a.data = s.dt_doc and a.caixa = s.caixa";
                            sSql += " set a.vlr_devol = s.totalcfe_devol";
                            BaseModel.ExecutaQuery(sSql, conexao, false);
                        }


                        if (pode_tributos)
                        {
                            criterio = "lc.nfe_devol = 0 and lc.cod_sit in ('00','09') and lc.caixa in (" + caixas + ") and lc.dt_doc between '" + dInicio.ToString("yyyy-MM-dd") + "' and '" + dFim.ToString("yyyy-MM-dd") + "'";
                            sSql = "update " + nometabela + " a inner join ";
                            sSql += "(select z.caixa, z.dt_doc, max(z.diverg) as diverg from (";
                            // Per document, diverg is 1 when vl_cfe differs from the sum of its
                            // trib vl_opr, or when it has no trib rows at all (the sum is null).
                            // The outer max gives 1 for a day and till if any document on it
                            // diverges. Return documents are excluded.
                            sSql = sSql + " select lc.caixa, lc.dt_doc, if(lc.vl_cfe <> sum(lct.vl_opr) or sum(lct.vl_opr) is null,1,0) as diverg from " + tabCFE + " lc";
                            sSql = sSql + " left join " + tabCFE + "trib lct on lct.caixa = lc.caixa and lct.num_cfe = lc.num_cfe and lct.serie = lc.serie and lct.dt_doc = lc.dt_doc";
                            sSql = sSql + " where " + criterio;
                            sSql += " group by lc.caixa, lc.num_cfe, lc.serie, lc.dt_doc";
                            sSql += ") z group by z.caixa, z.dt_doc";
                            sSql += ") as s on s.dt_doc = a.data and a.caixa = s.caixa";
                            // The where a.vlr_se_anulam = 0 keeps a day already flagged by an
                            // earlier check flagged, so the trib, pis and venda checks can only
                            // raise the marker.
                            sSql += " set a.vlr_se_anulam = s.diverg where a.vlr_se_anulam = 0";
                            BaseModel.ExecutaQuery(sSql, conexao, false);
                        }

                        if (pode_piscofins)
                        {
                            criterio = "lc.nfe_devol = 0 and lc.cod_sit in ('00','09') and lc.caixa in (" + caixas + ") and lc.dt_doc between '" + dInicio.ToString("yyyy-MM-dd") + "' and '" + dFim.ToString("yyyy-MM-dd") + "'";
                            sSql = "update " + nometabela + " a inner join ";
                            sSql += "(select z.caixa, z.dt_doc, max(z.diverg) as diverg from (";
                            // Unlike the trib check there is no is-null branch: a document with no
                            // pis rows compares against null, if() treats that as false, and it is
                            // not flagged.
                            sSql = sSql + " select lc.caixa, lc.dt_doc, if(lc.vl_cfe <> sum(lcp.vl_opr),1,0) as diverg from " + tabCFE + " lc";
                            sSql = sSql + " left join " + tabCFE + "pis lcp on lcp.caixa = lc.caixa and lcp.num_cfe = lc.num_cfe and lcp.serie = lc.serie and lcp.dt_doc = lc.dt_doc";
                            sSql = sSql + " where " + criterio;
                            sSql += " group by lc.caixa, lc.num_cfe, lc.serie, lc.dt_doc";
                            sSql += ") z group by z.caixa, z.dt_doc";
                            sSql += ") as s on s.dt_doc = a.data and a.caixa = s.caixa";
                            sSql += " set a.vlr_se_anulam = s.diverg where a.vlr_se_anulam = 0";
                            BaseModel.ExecutaQuery(sSql, conexao, false);
                        }

                        if (pode_venda)
                        {
                            criterio = "lc.nfe_devol = 0 and lc.cod_sit in ('00','09') and lc.caixa in (" + caixas + ") and lc.dt_doc between '" + dInicio.ToString("yyyy-MM-dd") + "' and '" + dFim.ToString("yyyy-MM-dd") + "'";
                            sSql = "update " + nometabela + " a inner join ";
                            sSql += "(select z.caixa, z.dt_doc, max(z.diverg) as diverg from (";
                            sSql = sSql + " select lc.caixa, lc.dt_doc, if(lc.vl_cfe <> sum(lv.total - lv.desconto),1,0) as diverg from " + tabCFE + " lc";
                            // Sales rows are matched by cupom equal to the document's rv on the
                            // same day and till with tipo 1. A document with no matching sale
                            // compares against null and is not flagged. Example: vl_cfe 50.00
                            // against lines of 30.00 and 25.00 less 5.00 discount sums to 50.00,
                            // no divergence.
                            sSql = sSql + " left join " + tabVenda + " lv on lv.caixa = lc.caixa and lv.data = lc.dt_doc and lv.cupom = lc.rv and lv.tipo = 1";
                            sSql = sSql + " where " + criterio;
                            sSql += " group by lc.caixa, lc.num_cfe, lc.serie, lc.dt_doc";
                            sSql += ") z group by z.caixa, z.dt_doc";
                            sSql += ") as s on s.dt_doc = a.data and a.caixa = s.caixa";
                            sSql += " set a.vlr_se_anulam = s.diverg where a.vlr_se_anulam = 0";
                            BaseModel.ExecutaQuery(sSql, conexao, false);
                        }

                        // This ICMS comparison runs whenever the cfe log has documents, without
                        // the pode_tributos guard, and applies no cod_sit filter.
                        criterio = "lc.nfe_devol = 0 and lc.caixa in (" + caixas + ") and lc.dt_doc between '" + dInicio.ToString("yyyy-MM-dd") + "' and '" + dFim.ToString("yyyy-MM-dd") + "'";
                        sSql = "update " + nometabela + " a inner join ";
                        sSql += "(select z.caixa, z.dt_doc, if(vl_icms1 - vl_icms2 > 0.01 Or vl_icms2 - vl_icms1 > 0.01, 1, '') as icms from (";
                        // vl_icms1 is the document's own ICMS and vl_icms2 the sum over its trib
                        // rows.
                        sSql = sSql + " select lc.caixa, lc.dt_doc, lc.vl_icms AS vl_icms1, SUM(lct.vl_icms) as vl_icms2 from " + tabCFE + " lc";
                        sSql = sSql + " left join " + tabCFE + "trib lct on lct.caixa = lc.caixa and lct.num_cfe = lc.num_cfe and lct.serie = lc.serie AND lct.dt_doc = lc.dt_doc";
                        sSql = sSql + " where " + criterio;
                        sSql += " group by lc.caixa, lc.num_cfe, lc.serie, lc.dt_doc";
                        // Keeps only documents differing by more than 0.01 either way: 10.00
                        // against 10.02 is kept, 10.00 against 10.01 is not. A document without
                        // trib rows has a null sum, fails the test and is dropped. Day-till pairs
                        // with no kept document are not joined and keep vl_icms empty.
                        sSql += " having vl_icms1 - vl_icms2 > 0.01 or vl_icms2 - vl_icms1 > 0.01) z group by z.caixa, z.dt_doc";
                        sSql += ") as s on s.dt_doc = a.data and a.caixa = s.caixa";
                        sSql += " set a.vl_icms = s.Icms";
                        BaseModel.ExecutaQuery(sSql, conexao, false);
                    }

                    // Days and tills with no documents and no sales keep 0 in all totals and get
                    // 0. Example: vlr_cfe 1000, vlr_devol 50 and vlr_ecf 950 give 0; with vlr_ecf
                    // 900 the result is 50 and the row is flagged.
                    sSql = "update " + nometabela + " set vlr_diverg = vlr_cfe - vlr_devol - vlr_ecf";
                    BaseModel.ExecutaQuery(sSql, conexao, false);

                    // sinalizador is 1 when any of the three markers fires: a non-zero value
                    // difference, an ICMS mismatch, or a per-document divergence from the trib,
                    // pis or sales checks.
                    sSql = "update " + nometabela + " set sinalizador = case when vlr_diverg <> 0 then 1 when vl_icms = 1 then 1 ";
                    sSql += " when vlr_se_anulam = 1 then 1  else 0 end";
                    BaseModel.ExecutaQuery(sSql, conexao, false);

                    // In the subquery form, caixas selects the same tills that were inserted, so
                    // nothing is deleted; with an explicit list, rows of tills outside it are
                    // removed.
                    if (caixas.Trim() != "")
                    {
                        sSql = "delete from " + nometabela + " where caixa not in(" + caixas + ")";
                        BaseModel.ExecutaQuery(sSql, conexao, false);
                    }
                }

                return nometabela;
            }
            finally
            {
                // The connection is disposed on every path; the work table itself survives and
                // belongs to the caller.
                conexao?.Dispose();
            }
        }
        /// <summary>
        /// Turns a comma-separated till list into SQL for an in (...) clause. Parts keep their
        /// order, and duplicates are not removed.
        /// </summary>
        private static string ListaCaixasSQL(string caixas)
        {
            var itens = new List<string>();
            foreach (var parte in caixas.Split(','))
            {
                var valor = parte.Trim();
                // A part counts as quoted when it is at least two characters long and starts and
                // ends with the same quote character, single or double; the outer quotes are then
                // stripped.
                var entreAspas = valor.Length >= 2 && (valor[0] == '\'' || valor[0] == '"') && valor[valor.Length - 1] == valor[0];
                if (entreAspas)
                {
                    valor = valor.Substring(1, valor.Length - 2);
                }
                // Only an unquoted, non-empty, all-digit part is emitted bare, so 12 stays 12. A
                // quoted part is always emitted as a string, so '012' keeps its leading zero.
                if (!entreAspas && valor.Length > 0 && valor.All(c => c >= '0' && c <= '9'))
                {
                    itens.Add(valor);
                }
                else
                {
                    // Everything else, an empty part from a doubled comma included, becomes a
                    // single-quoted literal with backslashes and single quotes doubled: A'B
                    // becomes 'A''B' and an empty part becomes ''.
                    itens.Add("'" + valor.Replace("\\", "\\\\").Replace("'", "''") + "'");
                }
            }
            return string.Join(",", itens);
        }
        /// <summary>
        /// Fills DadosNFCE for the stored filial and month. Each counter runs in turn, and one that
        /// throws stops the rest, since none of the calls is guarded here.
        /// </summary>
        public DadosNFCE RetornaDadosNFCE(string caixas, bool buscarSaltos=true)
        {
            var dados = new DadosNFCE();
            dados.CadastroProdutos = ProcessaProdutos(filial);
            dados.Rejeitados = RecuperaServicoNFCe(filial, data, enuStatusTransmissaoNFCe.enuStatusTransmissaoRejeicao);
            dados.Contingencias = RecuperaServicoNFCe(filial, data, enuStatusTransmissaoNFCe.enuStatusTransmissaoContingencia);
            dados.Pendentes = RecuperaServicoNFCe(filial, data, enuStatusTransmissaoNFCe.enuStatusTransmissaoPendente);
            // Builds the whole calendar month of the stored date: day 1 to the day before the next
            // month's first day, e.g. day 30 in a 30-day month.
            dados.DivergenciasVendas = RecuperaDivergenciasNFCe(filial, new DateTime(data.Year, data.Month, 1), new DateTime(data.Year, data.Month, 1).AddMonths(1).AddDays(-1), caixas);
            // PendentesGED counts documents with status_arq 1, 2 or 4 and no positive idGED.
            dados.PendentesGED = RecuperaServicoNFCe(filial, data, enuStatusTransmissaoNFCe.enuStatusSemGED);
            // The numbering-gap search can be skipped; SaltosNumeracao then stays at whatever
            // DadosNFCE starts it with.
            if (buscarSaltos)
            {
                dados.SaltosNumeracao = RecuperaQuantidadeSaltosNumeracao(filial);
            }
            // Both monitor ids are read through RecuperaStatusProcessamentoMonitor, so each field
            // is -1, 2 or the habilitado value.
            dados.Processamento68 = RecuperaStatusProcessamentoMonitor(68);
            dados.Processamento70 = RecuperaStatusProcessamentoMonitor(70);

            return dados;
        }
        /// <summary>
        /// Finds or creates the WS and inutilização work tables for a month, records their names in
        /// the fields, registers new ones in the list and returns that list.
        /// </summary>
        private List<mGlobal> CriarTabelaTemporaria(List<mGlobal> colecao_, DateTime Data, int Filial)
        {
            var tabelas = colecao_;
            mGlobal item;
            var encontrou = false;
            var sSql = "";

            tabelaWS = "";
            tabelaInutilizacao = "";

            try
            {
                // Source is the month's wslinear transmission table, month then two-digit year,
                // the same name RecuperaServicoNFCe builds.
                var tabOrigemWS = "wslinear" + Data.ToString("MM") + Data.ToString("yy") + "_arqs";
                foreach (var tab in tabelas)
                {
                    // An entry belongs to this month when TabelaAuxiliar2 is tabs plus MMyy. Its
                    // TabelaAuxiliar3 holds the table name, taken as the WS table for that type
                    // and as the inutilização table for any other type.
                    if (tab.TabelaAuxiliar2 == "tabs" + Data.ToString("MM") + Data.ToString("yy"))
                    {
                        if (tab.TipoTabela == enuTipoTabela.enuTipoTabelaWS)
                        {
                            tabelaWS = tab.TabelaAuxiliar3;
                        }
                        else
                        {
                            tabelaInutilizacao = tab.TabelaAuxiliar3;
                        }

                        // encontrou turns true only once both names are known; then nothing below
                        // is created, emptied or reloaded.
                        if (tabelaWS != "" && tabelaInutilizacao != "")
                        {
                            encontrou = true;
                        }
                    }
                }

                if (!encontrou)
                {
                    // A WS table is created and added to the list only when no name was found for
                    // it.
                    if (tabelaWS.Trim() == "")
                    {
                        item = new mGlobal();
                        tabelaWS = DBHelper.RetornaNomeTabelaTemporaria();
                        item.TabelaAuxiliar2 = "tabs" + Data.ToString("MM") + Data.ToString("yy");
                        item.TabelaAuxiliar3 = tabelaWS;
                        item.TipoTabela = enuTipoTabela.enuTipoTabelaWS;
                        tabelas.Add(item);

                        sSql = " (id int(11),data date,caixa int(5),num_nfce int(10),serie int(5),loja int(5),status_arq int(5),idged int(1),nfedevol int(1)";
                        sSql += ",primary key(id),index(id),index(caixa),index(num_nfce),index(serie),index(loja),index(status_arq),index(idged),index(nfedevol)";
                        sSql = sSql + " )engine = " + Ini.Engine + " ";
                        BaseModel.ExecutaQuery("create table if not exists " + tabelaWS + sSql);
                    }
                    // Emptied before every load, so a reused name never keeps rows from an earlier
                    // load.
                    BaseModel.ExecutaQuery("truncate table " + tabelaWS);

                    // A missing source table leaves the WS copy empty instead of failing.
                    if (BaseModel.TabelaExiste(tabOrigemWS))
                    {
                        sSql = "insert into " + tabelaWS + " (id,data,caixa,num_nfce,serie,loja,status_arq,idged,nfedevol) ";
                        sSql += " select id,data,caixa,num_nfce,serie,loja,status_arq";
                        // idged and nfedevol are reduced to 0 or 1: 0 stays 0, and any other
                        // value, negative included, becomes 1.
                        sSql += ",case when idged = 0 then 0 else 1 end ";
                        sSql += ",case when nfedevol = 0 then 0 else 1 end ";
                        sSql = sSql + " from " + tabOrigemWS;
                        sSql = sSql + " where loja = " + Filial.ToString();
                        BaseModel.ExecutaQuery(sSql);
                    }

                    // The inutilização table is only created here with its columns; this method
                    // puts no rows into it.
                    if (tabelaInutilizacao.Trim() == "")
                    {
                        item = new mGlobal();
                        tabelaInutilizacao = DBHelper.RetornaNomeTabelaTemporaria();
                        item.TabelaAuxiliar2 = "tabs" + Data.ToString("MM") + Data.ToString("yy");
                        item.TabelaAuxiliar3 = tabelaInutilizacao;
                        item.TipoTabela = enuTipoTabela.enuTipoTabelaInutilizacao;
                        tabelas.Add(item);

                        sSql = " (id int(10) auto_increment,loja int(5),serie int(5),caixa int(5)";
                        sSql += ",numini int(10),numfim int(10)";
                        sSql += ",primary key(id),index(loja),index(serie),index(caixa)";
                        sSql = sSql + ") engine = " + Ini.Engine + " ";
                        BaseModel.ExecutaQuery("create table if not exists " + tabelaInutilizacao + sSql);
                    }
                }
            }
            catch (Exception)
            {

            }

            return tabelas;
        }
        /// <summary>
        /// Inserts into tabela_ the rows given as ready VALUES text; a blank text does nothing.
        /// </summary>
        private void InserirRegistro(string tabela_, string queryExterno_)
        {
            if (queryExterno_.Trim() == "")
            {
                return;
            }
            // The last character of queryExterno_ is cut off before appending, so a list of value
            // groups ending in a comma loses just that comma.
            BaseModel.ExecutaQuery("insert into " + tabela_ +
                    " (id,loja,serie,caixa,num_nfce,faixanumeracao,tipo) " +
                    " values " +
                                queryExterno_.Substring(0, queryExterno_.Length - 1));
        }
        /// <summary>
        /// Sets faixanumeracao row by row through a CASE on id: caseWhen_ holds the when-then pairs
        /// and ids_ the ids they cover. A blank caseWhen_ skips the update, and an id in ids_ with
        /// no pair gets null, as a CASE without ELSE yields null.
        /// </summary>
        private void UpdateRegistro(string tabela_, string caseWhen_, string ids_)
        {
            if (caseWhen_.Trim() == "")
            {
                return;
            }
            BaseModel.ExecutaQuery("update " + tabela_ +
                                   " set faixanumeracao = case id " +
                                   caseWhen_ +
                                   " end " +
                                   " where id in(" + ids_ + ")");
        }
        /// <summary>
        /// Rebuilds es1_validancm from es1. With a Data, only products of Filial that appear in
        /// that month's sales log are checked; with the default Data every company is covered and
        /// Filial is ignored. All steps share one connection, and the table is swapped only at the
        /// end, so a failure at any step leaves the existing es1_validancm as it was.
        /// </summary>
        public  void ProcessarNCM(mGlobal mdl_ = null, int Filial = 0, DateTime Data = default(DateTime))

        {
            string tabES1E = "";
            var tInicio = DateTime.Now;
            string tabES1A = "";
            string tabES1P = "";
            var podeValidarCBenef = false;
            string tabelaOrigemNCM = "";
            bool possuiInicioVigenciaNCM = false;
            bool possuiTerminoVigenciaNCM = false;

            try
            {
                using (IDbConnection conexao = DBHelper.ConexaoBD(BancoConexao.SQL))
                {
                    // Uncommitted changes of other sessions become visible to every read on this
                    // connection.
                    DBHelper.ExecutaInstrucaoSQL("SET SESSION TRANSACTION ISOLATION LEVEL READ UNCOMMITTED", conexao, false);

                    // st_ncm_rfb_new is preferred when present, and only it is probed for the
                    // inicio and termino columns; st_ncm_rfb is used without any date checks.
                    if (DBHelper.TabelaExistente("st_ncm_rfb_new", conexao))
                    {
                        tabelaOrigemNCM = "st_ncm_rfb_new";
                        possuiInicioVigenciaNCM = DBHelper.ExisteCampoTabela_Leve(tabelaOrigemNCM, "inicio", conexao);
                        possuiTerminoVigenciaNCM = DBHelper.ExisteCampoTabela_Leve(tabelaOrigemNCM, "termino", conexao);
                    }
                    else
                    {
                        tabelaOrigemNCM = "st_ncm_rfb";
                    }
                    // Condition for a failing NCM: absent from the reference table or, when those
                    // columns exist, ended on or before today or starting on or after today. These
                    // are the cases AtualizaSituacaoNCM grades 1, 2 or 3, so each row that later
                    // gets a non-zero ncm was inserted by this condition.
                    var ncmSemReferencia = "not exists (select 1 from " + tabelaOrigemNCM + " ncm_ref where ncm_ref.ncm = me.es1_ncm)";

                    if (possuiTerminoVigenciaNCM)
                    {
                        ncmSemReferencia += " or exists (select 1 from " + tabelaOrigemNCM + " ncm_ref where ncm_ref.ncm = me.es1_ncm and ncm_ref.termino is not null and ncm_ref.termino <= date(now()))";
                    }
                    if (possuiInicioVigenciaNCM)
                    {
                        ncmSemReferencia += " or exists (select 1 from " + tabelaOrigemNCM + " ncm_ref where ncm_ref.ncm = me.es1_ncm and ncm_ref.inicio is not null and ncm_ref.inicio >= date(now()))";
                    }

                    // The cBenef capability check and both snapshots are made before the staging
                    // table exists; each snapshot is a generated table dropped in the finally
                    // block.
                    podeValidarCBenef = PodeValidarCBenef(conexao);
                    tabES1P = TabelaES1P(conexao);
                    tabES1A = TabelaEs1a(conexao);

                    DBHelper.ExecutaInstrucaoSQL("drop table if exists " + TabelaValidacaoProcessamento, conexao, false);
                    DBHelper.ExecutaInstrucaoSQL("drop table if exists es1_validancm_temp", conexao, false);
                    // One row per product and company (primary key es1_cod, es1_empresa). ncm,
                    // cest, gtin, ean_valido, cbenef, rtc and tributacao_cst are check flags; all
                    // start clear except gtin and ean_valido, which start at 1. emp_uf, emp_regime
                    // and the other helper columns feed the checks and are dropped before the
                    // swap.
                    DBHelper.ExecutaInstrucaoSQL("create table " + TabelaValidacaoProcessamento + " (" +
                        " es1_cod int not null, es1_empresa int not null, es1_pdv tinyint default 0, es1_ncm varchar(10) default '', es1_cest varchar(10) default '', " +
                        " es1_semelhante int(10) not null default 0, ncm tinyint default 0, cest tinyint default 0, gtin tinyint default 1, ean_valido tinyint default 1, cbenef tinyint default 0, " +
                        " codpdv varchar(30) default '', es1_tributacao int default 0, es1_st varchar(3) default '', es1_csosn varchar(3) default '', es1_cstcbs varchar(3) default '', es1_cclasstrib varchar(10) not null default '', es1_beneficio varchar(30) not null default '', emp_uf varchar(2) not null default '', emp_regime int not null default 3, rtc tinyint default 0, tributacao_cst tinyint default 0, primary key (es1_cod, es1_empresa)" +
                        ") engine=" + Ini.Engine, conexao, false);
                    // es1_validancm_temp takes the same structure and receives the batch copy of
                    // es1; every check below selects from it into the processing table.
                    DBHelper.ExecutaInstrucaoSQL("create table " + "es1_validancm_temp" + " like " + TabelaValidacaoProcessamento, conexao, false);
                    // The company filter is 0 for the default Data, which CopiarES1EmLotes treats
                    // as no filter; Filial 0 with a Data gives no filter either.
                    CopiarES1EmLotes("es1_validancm_temp", podeValidarCBenef, Data == default ? 0 : Filial, conexao);

                    if (Data != default)
                    {
                        var tabvenda = "log" + Filial.ToString("000") + "venda" + Data.ToString("MM") + Data.ToString("yy");
                        tabES1E = DBHelper.RetornaNomeTabelaTemporaria();
                        DBHelper.ExecutaInstrucaoSQL("create table " + tabES1E + " (" +
                                                    " es1_cod int(10) not null default 0, primary key (es1_cod), index idx1 (es1_cod)" +
                                                    ")engine=" + Ini.Engine, conexao, false);
                        // The month's sales log must exist; otherwise this step throws and the run
                        // ends with es1_validancm untouched. Grouping by codprod gives each code
                        // once, matching the primary key.
                        DBHelper.ExecutaInstrucaoSQL("insert into " + tabES1E + " select codprod as es1_cod from " + tabvenda + " group by codprod", conexao, false);
                        // Products with no sale that month are removed; the match is on es1_cod
                        // alone.
                        DBHelper.ExecutaInstrucaoSQL("delete from es1_validancm_temp where es1_cod not in (select es1_cod from " + tabES1E + ")", conexao, false);
                    }

                    var colunasValidacao = "es1_cod, es1_empresa, es1_pdv, es1_ncm, es1_cest, es1_semelhante, ncm, cest, gtin, ean_valido, cbenef, codpdv, es1_tributacao, es1_st, es1_csosn, es1_cstcbs, es1_cclasstrib, es1_beneficio, emp_uf, emp_regime, rtc, tributacao_cst";
                    // Copies the product fields and sets every flag to its start value; each check
                    // appends its own from and where text to inserirValidacao.
                    var consultaBasica = "select me.es1_cod, me.es1_empresa, me.es1_pdv, me.es1_ncm, me.es1_cest, 0, 0, 0, 1, 1, 0, me.codpdv, me.es1_tributacao, me.es1_st, me.es1_csosn, me.es1_cstcbs, me.es1_cclasstrib, me.es1_beneficio, me.emp_uf, me.emp_regime, 0, 0 from es1_validancm_temp me ";
                    // insert ignore keeps one row per product and company: a product already
                    // inserted by an earlier check is skipped, and its flag is set by the matching
                    // update instead.
                    var inserirValidacao = "insert ignore into " + TabelaValidacaoProcessamento + " (" + colunasValidacao + ") " + consultaBasica;

                    DBHelper.ExecutaInstrucaoSQL(inserirValidacao + "where (" + ncmSemReferencia + ")", conexao, false);
                    // Grades ncm on the rows present, which at this point are exactly the NCM
                    // failures; rows added by later checks keep ncm 0 because their NCM passed.
                    AtualizaSituacaoNCM(tabelaOrigemNCM, possuiInicioVigenciaNCM, possuiTerminoVigenciaNCM, conexao);
                    // Tax-situation check, by regime (null counted as 3) and the codpdv of the
                    // product's icms figure. For regime 2 or 3, es1_st must fit: F needs 60 or 61,
                    // I 40, N 41, anything else 00, 10, 20, 70 or 90. Other regimes check
                    // es1_csosn against their own lists. Example: regime 3, codpdv F and es1_st 00
                    // fails.
                    DBHelper.ExecutaInstrucaoSQL(inserirValidacao + "where ((coalesce(me.emp_regime, 3) in (2, 3) and " +
                        "((me.codpdv = 'F' and coalesce(right(me.es1_st, 2), '') not in ('60', '61')) or " +
                        "(me.codpdv = 'I' and coalesce(right(me.es1_st, 2), '') <> '40') or " +
                        "(me.codpdv = 'N' and coalesce(right(me.es1_st, 2), '') <> '41') or " +
                        "(me.codpdv not in ('F', 'I', 'N') and coalesce(right(me.es1_st, 2), '') not in ('00', '10', '20', '70', '90')))) or " +
                        "(coalesce(me.emp_regime, 3) not in (2, 3) and " +
                        "((me.codpdv = 'F' and coalesce(me.es1_csosn, '') <> '500') or " +
                        "(me.codpdv = 'I' and coalesce(me.es1_csosn, '') not in ('103', '300')) or " +
                        "(me.codpdv = 'N' and coalesce(me.es1_csosn, '') not in ('300', '400')) or " +
                        "(me.codpdv not in ('F', 'I', 'N') and coalesce(me.es1_csosn, '') not in ('102', '201', '202', '900')))))",
                        conexao, false);

                    // Applies the same condition as a flag to all rows present, including those
                    // from the NCM check that the insert above skipped.
                    DBHelper.ExecutaInstrucaoSQL("update " + TabelaValidacaoProcessamento + " valida set valida.tributacao_cst = 1 where ((coalesce(valida.emp_regime, 3) in (2, 3) and " +
                        "((valida.codpdv = 'F' and coalesce(right(valida.es1_st, 2), '') not in ('60', '61')) or " +
                        "(valida.codpdv = 'I' and coalesce(right(valida.es1_st, 2), '') <> '40') or " +
                        "(valida.codpdv = 'N' and coalesce(right(valida.es1_st, 2), '') <> '41') or " +
                        "(valida.codpdv not in ('F', 'I', 'N') and coalesce(right(valida.es1_st, 2), '') not in ('00', '10', '20', '70', '90')))) or " +
                        "(coalesce(valida.emp_regime, 3) not in (2, 3) and " +
                        "((valida.codpdv = 'F' and coalesce(valida.es1_csosn, '') <> '500') or " +
                        "(valida.codpdv = 'I' and coalesce(valida.es1_csosn, '') not in ('103', '300')) or " +
                        "(valida.codpdv = 'N' and coalesce(valida.es1_csosn, '') not in ('300', '400')) or " +
                        "(valida.codpdv not in ('F', 'I', 'N') and coalesce(valida.es1_csosn, '') not in ('102', '201', '202', '900')))))",
                        conexao, false);
                    var cestME = NormalizarCESTSQL("me.es1_cest");
                    // CEST check, only for codpdv F: after normalizing, the CEST must be
                    // non-empty, digits only, at most 7 long and not zero. 28.038.00 becomes
                    // 2803800 and passes; 12.345.678 gives 8 digits and fails; 0000000 casts to 0
                    // and fails.
                    DBHelper.ExecutaInstrucaoSQL(inserirValidacao + "where me.codpdv = 'F' and (" + cestME + " = '' or " + cestME + " not regexp '^[0-9]+$' or length(" + cestME + ") > 7 or cast(" + cestME + " as unsigned) = 0)", conexao, false);
                    var cestHerdado = NormalizarCESTSQL("es1_cest");
                    // cest 3 marks an empty CEST and 1 a malformed one, over every row present,
                    // including those inserted by earlier checks.
                    DBHelper.ExecutaInstrucaoSQL("update " + TabelaValidacaoProcessamento + " set cest = case when " + cestHerdado + " = '' then 3 else 1 end where codpdv = 'F' and (" + cestHerdado + " = '' or " + cestHerdado + " not regexp '^[0-9]+$' or length(" + cestHerdado + ") > 7 or cast(" + cestHerdado + " as unsigned) = 0)", conexao, false);

                    if (podeValidarCBenef)
                    {
                        // Regime 2 or 3 only: a blank beneficio fails where st_nfe_benef_valida
                        // lists the UF and CST as needing a benefit code for NF-e or NFC-e; CST 00
                        // and 90 are exempt from this rule.
                        DBHelper.ExecutaInstrucaoSQL(inserirValidacao + "inner join st_nfe_benef_valida valida on valida.uf = me.emp_uf and valida.cst = right(me.es1_st, 2) where coalesce(me.emp_regime, 3) in (2, 3) and right(me.es1_st, 2) not in ('00', '90') and trim(coalesce(me.es1_beneficio, '')) = '' and (valida.nfe = 1 or valida.nfce = 1)", conexao, false);
                        // A filled beneficio fails with CST 00, or when st_nfe_benef holds no
                        // entry for that UF, code and CST in force today. ValidarCBenef sets the
                        // flag for both cases later.
                        DBHelper.ExecutaInstrucaoSQL(inserirValidacao + "left join st_nfe_benef beneficio on beneficio.uf = me.emp_uf and beneficio.codigo = trim(me.es1_beneficio) and beneficio.cst = right(me.es1_st, 2) and beneficio.inicio is not null and beneficio.inicio <= date(now()) and (beneficio.termino is null or beneficio.termino >= date(now())) where coalesce(me.emp_regime, 3) in (2, 3) and trim(coalesce(me.es1_beneficio, '')) <> '' and (right(me.es1_st, 2) = '00' or beneficio.codigo is null)", conexao, false);
                    }

                    // RTC check for es1_pdv 1 products: blank CST or cClassTrib, or a pair not
                    // listed in st_cbsibs_classtrib with indnfce 1.
                    DBHelper.ExecutaInstrucaoSQL(inserirValidacao + "where me.es1_pdv = 1 and (coalesce(trim(me.es1_cstcbs), '') = '' or coalesce(trim(me.es1_cclasstrib), '') = '' or not exists (select 1 from st_cbsibs_classtrib rtc_ref where rtc_ref.cst = me.es1_cstcbs and rtc_ref.cclasstrib = me.es1_cclasstrib and rtc_ref.indnfce = 1))", conexao, false);
                    // GTIN check: any barcode marked gtin 1 whose numeric value has fewer than 8
                    // or more than 14 digits. The cast to unsigned drops leading zeros, so
                    // 00012345 counts 5 digits and fails.
                    DBHelper.ExecutaInstrucaoSQL(inserirValidacao + "where exists (select 1 from " + tabES1A + " barras where barras.es1_cod = me.es1_cod and barras.gtin = 1 and length(cast(barras.es1_codbarra as unsigned)) not in (8, 9, 10, 11, 12, 13, 14))", conexao, false);
                    // Index on the pair that RTC_CST_cClasstrib groups and filters by.
                    DBHelper.ExecutaInstrucaoSQL("alter table " + TabelaValidacaoProcessamento + " add index idx_work_rtc (es1_cstcbs, es1_cclasstrib)", conexao, false);
                    AtualizaGTIN_EAN(tabES1A, conexao);
                    if (podeValidarCBenef)
                    {
                        ValidarCBenef(conexao);
                    }
                    // rtc 1 marks a blank CST or cClassTrib; the next call sets 2 only for pairs
                    // with both filled, so the two values never overlap.
                    DBHelper.ExecutaInstrucaoSQL("update " + TabelaValidacaoProcessamento + " set rtc = 1 where es1_pdv = 1 and (es1_cstcbs = '' or es1_cclasstrib = '')", conexao, false);
                    RTC_CST_cClasstrib(conexao);
                    // Removes rows with nothing to report: no cbenef, rtc, tributacao_cst or ncm
                    // flag, gtin equal to ean_valido, and cest 0 or 2 with a filled es1_cest.
                    // Example: a product inserted only by the NCM check whose NCM es1_agendancm
                    // then clears is deleted here.
                    DBHelper.ExecutaInstrucaoSQL("delete from " + TabelaValidacaoProcessamento + " where cbenef = 0 and rtc = 0 and tributacao_cst = 0 and ncm = 0 and ((gtin = 1 and ean_valido = 1) or (gtin = 0 and ean_valido = 0)) and (cest = 0 or (cest = 2 and coalesce(es1_cest, '') <> ''))", conexao, false);
                    // The where clause acts as the join condition; products without an es1p row
                    // keep es1_semelhante 0.
                    DBHelper.ExecutaInstrucaoSQL("update " + TabelaValidacaoProcessamento + " v inner join " + tabES1P + " p set v.es1_semelhante = p.es1_semelhante where v.es1_cod = p.es1_cod", conexao, false);
                    // es1_csosn holds the full es1_st from es1 while es1_st held only its last two
                    // digits for the checks; this restores the full code, so a product seen as 60
                    // by the checks is stored as 060.
                    DBHelper.ExecutaInstrucaoSQL("update " + TabelaValidacaoProcessamento + " set es1_st = es1_csosn", conexao, false);
                    // Drops the columns used only by the checks and adds indexes on the flag
                    // columns that readers such as ProcessaProdutos filter on.
                    DBHelper.ExecutaInstrucaoSQL("alter table " + TabelaValidacaoProcessamento +
                        " drop column es1_csosn, drop column es1_tributacao, drop column es1_beneficio, drop column emp_uf, drop column emp_regime" +
                        ", add index idx_codpdv_cest (codpdv, es1_cest), add index idx_status_ncm_cest (ncm, cest), add index idx_status_gtin (gtin, ean_valido)" +
                        ", add index idx_status_cbenef (cbenef), add index idx_status_rtc (rtc), add index idx_status_tributacao_cst (tributacao_cst)"
                        , conexao, false);

                    // lock_wait_timeout is in seconds: the rename waits at most 10 seconds for
                    // metadata locks held by readers before failing, and a failed rename leaves
                    // the current es1_validancm in place.
                    DBHelper.ExecutaInstrucaoSQL("set session lock_wait_timeout = 10", conexao, false);
                    DBHelper.ExecutaInstrucaoSQL("drop table if exists " + TabelaValidacaoAnterior, conexao, false);
                    if (DBHelper.TabelaExistente("es1_validancm", conexao))
                    {
                        // Both renames happen in one statement, which MySQL applies atomically, so
                        // readers never find es1_validancm missing.
                        DBHelper.ExecutaInstrucaoSQL("rename table es1_validancm to " + TabelaValidacaoAnterior + ", " + TabelaValidacaoProcessamento + " to es1_validancm", conexao, false);
                        DBHelper.ExecutaInstrucaoSQL("drop table " + TabelaValidacaoAnterior, conexao, false);
                    }
                    else
                    {
                        // With no current table there is nothing to swap, so the new one is simply
                        // renamed.
                        DBHelper.ExecutaInstrucaoSQL("rename table " + TabelaValidacaoProcessamento + " to es1_validancm", conexao, false);
                    }
                }
                var tempo = DateTime.Now - tInicio;
                // Debug.WriteLine is compiled only into debug builds, so release builds do no
                // timing output.
                System.Diagnostics.Debug.WriteLine($"Tempo gasto: {tempo.TotalMinutes}");

                return;
            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                // Runs on success and on failure, after the connection above has been disposed, so
                // these drops go through without it. After a successful swap the processing table
                // no longer exists and its drop does nothing; after a failure it removes the
                // partial result.
                if (!("".Equals(tabES1E)))
                {
                    DBHelper.ExecutaInstrucaoSQL("drop table if exists " + tabES1E);
                }

                if (!("".Equals(tabES1A)))
                {
                    DBHelper.ExecutaInstrucaoSQL("drop table if exists " + tabES1A);
                }

                if (!("".Equals(tabES1P)))
                {
                    DBHelper.ExecutaInstrucaoSQL("drop table if exists " + tabES1P);
                }
                DBHelper.ExecutaInstrucaoSQL("drop table if exists es1_validancm_temp");
                DBHelper.ExecutaInstrucaoSQL("drop table if exists " + TabelaValidacaoProcessamento);
            }

        }
        /// <summary>
        /// Returns a SQL expression, not a value: campo with null taken as empty, trimmed, and
        /// stripped of commas, dots, hyphens, spaces, parentheses, single quotes, colons and
        /// underscores.
        /// </summary>
        private string NormalizarCESTSQL(string campo)
        {
            return "replace(replace(replace(replace(replace(replace(replace(replace(replace(trim(coalesce(" + campo + ", '')), ',', ''), '.', ''), '-', ''), ' ', ''), ')', ''), '(', ''), '''', ''), ':', ''), '_', '')";
        }
        /// <summary>
        /// True only when both benefit tables and every column the cBenef checks read exist; the
        /// &amp;&amp; chain stops at the first missing table or column.
        /// </summary>
        private bool PodeValidarCBenef(IDbConnection conexao)
        {
            return DBHelper.TabelaExistente("st_nfe_benef", conexao) &&
                DBHelper.TabelaExistente("st_nfe_benef_valida", conexao) &&
                DBHelper.ExisteCampoTabela_Leve("es1", "es1_beneficio", conexao) &&
                DBHelper.ExisteCampoTabela_Leve("empresa", "emp_uf", conexao) &&
                DBHelper.ExisteCampoTabela_Leve("empresa", "emp_regime", conexao) &&
                DBHelper.ExisteCampoTabela_Leve("st_nfe_benef", "uf", conexao) &&
                DBHelper.ExisteCampoTabela_Leve("st_nfe_benef", "codigo", conexao) &&
                DBHelper.ExisteCampoTabela_Leve("st_nfe_benef", "cst", conexao) &&
                DBHelper.ExisteCampoTabela_Leve("st_nfe_benef", "inicio", conexao) &&
                DBHelper.ExisteCampoTabela_Leve("st_nfe_benef", "termino", conexao) &&
                DBHelper.ExisteCampoTabela_Leve("st_nfe_benef_valida", "uf", conexao) &&
                DBHelper.ExisteCampoTabela_Leve("st_nfe_benef_valida", "cst", conexao) &&
                DBHelper.ExisteCampoTabela_Leve("st_nfe_benef_valida", "nfe", conexao) &&
                DBHelper.ExisteCampoTabela_Leve("st_nfe_benef_valida", "nfce", conexao);
        }
        /// <summary>
        /// Flags cbenef on rows of the processing table under the same two rules the cBenef inserts
        /// in ProcessarNCM use, so rows inserted by other checks are flagged too.
        /// </summary>
        private void ValidarCBenef(IDbConnection conexao)
        {
            DBHelper.ExecutaInstrucaoSQL("update " + TabelaValidacaoProcessamento + " valida_produto " +
                "inner join st_nfe_benef_valida valida on valida.uf = valida_produto.emp_uf and valida.cst = right(valida_produto.es1_st, 2) " +
                "set valida_produto.cbenef = 1 where coalesce(valida_produto.emp_regime, 3) in (2, 3) and right(valida_produto.es1_st, 2) not in ('00', '90') and trim(coalesce(valida_produto.es1_beneficio, '')) = '' and (valida.nfe = 1 or valida.nfce = 1)", conexao, false);
            DBHelper.ExecutaInstrucaoSQL("update " + TabelaValidacaoProcessamento + " valida_produto left join st_nfe_benef beneficio " +
                "on beneficio.uf = valida_produto.emp_uf and beneficio.codigo = trim(valida_produto.es1_beneficio) and beneficio.cst = right(valida_produto.es1_st, 2) " +
                "and beneficio.inicio is not null and beneficio.inicio <= date(now()) and (beneficio.termino is null or beneficio.termino >= date(now())) " +
                "set valida_produto.cbenef = 1 where coalesce(valida_produto.emp_regime, 3) in (2, 3) and trim(coalesce(valida_produto.es1_beneficio, '')) <> '' and (right(valida_produto.es1_st, 2) = '00' or beneficio.codigo is null)", conexao, false);
        }
        /// <summary>
        /// Grades ncm on every row present: 1 for an empty NCM or one missing from the reference
        /// table, 2 when it ended on or before today, 3 when it starts on or after today, and 0
        /// otherwise. The first matching case wins, and each date case is present only when its
        /// column exists.
        /// </summary>
        private void AtualizaSituacaoNCM(string tabelaNCM, bool possuiInicio, bool possuiTermino, IDbConnection conexao)
        {
            var classificacaoFutura = possuiTermino ? "when n.termino is not null and n.termino <= date(now()) then 2 " : "";
            var classificacaoInicioFuturo = possuiInicio ? "when n.inicio is not null and n.inicio >= date(now()) then 3 " : "";
            DBHelper.ExecutaInstrucaoSQL("update " + TabelaValidacaoProcessamento + " me left join " + tabelaNCM + " n on n.ncm = me.es1_ncm " +
                "set me.ncm = case when trim(coalesce(me.es1_ncm, '')) = '' then 1 when n.ncm is null then 1 " + classificacaoFutura + classificacaoInicioFuturo + "else 0 end", conexao, false);

            // When es1_agendancm has an inicio column, products with an agenda entry starting on
            // or after today have grades 2 and 3 reset to 0. Grade 1 is left alone.
            if (DBHelper.TabelaExistente("es1_agendancm", conexao) &&
                DBHelper.ExisteCampoTabela_Leve("es1_agendancm", "inicio", conexao))
            {
                var filtroAtualizado = "";
                if (DBHelper.ExisteCampoTabela_Leve("es1_agendancm", "atualizado", conexao))
                {
                    // With an atualizado column, only agenda entries where it is 0 count.
                    filtroAtualizado = " and agenda.atualizado = 0";
                }

                DBHelper.ExecutaInstrucaoSQL("update " + TabelaValidacaoProcessamento + " me inner join es1_agendancm agenda on agenda.es1_cod = me.es1_cod " +
                    "set me.ncm = 0 where me.ncm in (2, 3) and agenda.inicio >= date(now()) " + filtroAtualizado, conexao, false);
            }
        }
        private void AtualizaGTIN_EAN(string tabES1a, IDbConnection conexao)
        {
            // A product with a barcode marked gtin 0 gets gtin 0 and ean_valido 0, which on its
            // own lets the cleanup delete the row.
            DBHelper.ExecutaInstrucaoSQL("update " + TabelaValidacaoProcessamento + " valida inner join " + tabES1a + " codigo on codigo.es1_cod = valida.es1_cod " +
                " set valida.gtin = 0, valida.ean_valido = 0 where codigo.gtin = 0", conexao, false);

            // Runs second, so a product that also has a gtin 1 barcode of invalid length ends with
            // gtin 1 and ean_valido 0 and is kept.
            DBHelper.ExecutaInstrucaoSQL("update " + TabelaValidacaoProcessamento + " valida inner join " + tabES1a + " codigo on codigo.es1_cod = valida.es1_cod " +
                " set valida.gtin = 1, valida.ean_valido = 0 where codigo.gtin = 1 and length(cast(codigo.es1_codbarra as unsigned)) not in (8, 9, 10, 11, 12, 13, 14)", conexao, false);
            // Clears the monitor message of processing 131 while the rebuild is still running.
            DBHelper.ExecutaInstrucaoSQL($"update monitor_processamentos set msg = '' where id_processamento = 131", conexao, false);
        }
        /// <summary>
        /// Sets rtc 2 on es1_pdv 1 rows whose filled CST and cClassTrib pair is not in the NFC-e
        /// domain list. Each distinct pair is checked once and updated as a group.
        /// </summary>
        private void RTC_CST_cClasstrib(IDbConnection conexao)
        {
            try
            {
                IList<TabelaRTC> listaDominioRTC = CarregaRTC(conexao);

                using (var dt = BaseModel.ExecutaQueryDT($"select es1_cstcbs, es1_cclasstrib from {TabelaValidacaoProcessamento} where es1_pdv = 1 and es1_cstcbs <> '' and es1_cclasstrib <> '' group by es1_cstcbs, es1_cclasstrib order by es1_cstcbs, es1_cclasstrib", conexao))
                {
                    foreach (DataRow dr in dt.Rows)
                    {
                        var cst = dr["es1_cstcbs"].ToString();
                        var classtrib = dr["es1_cclasstrib"].ToString();

                        if (!CSTClassTribValido(cst, classtrib, listaDominioRTC))
                        {
                            // Backslashes and single quotes are doubled so the values fit inside
                            // the quoted SQL literals below.
                            var cstSql = cst.Replace("\\", "\\\\").Replace("'", "''");
                            var classtribSql = classtrib.Replace("\\", "\\\\").Replace("'", "''");
                            DBHelper.ExecutaInstrucaoSQL($"update {TabelaValidacaoProcessamento} set rtc = 2 where es1_pdv = 1 and es1_cstcbs = '{cstSql}' and es1_cclasstrib = '{classtribSql}'", conexao, false);
                        }
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }
        }
        /// <summary>
        /// Loads every CST and cClassTrib pair of st_cbsibs_classtrib with indnfce 1; an empty
        /// table gives an empty list, and then every filled pair is marked invalid.
        /// </summary>
        private static IList<TabelaRTC> CarregaRTC(IDbConnection conexao)
        {
            try
            {
                IList<TabelaRTC> lista = new List<TabelaRTC>();

                using (var dt = BaseModel.ExecutaQueryDT("select cst, cclasstrib from st_cbsibs_classtrib where indnfce = 1 order by cst, cclasstrib", conexao))
                {
                    foreach (DataRow dr in dt.Rows)
                    {
                        TabelaRTC item = new TabelaRTC
                        {
                            CST = dr["cst"].ToString(),
                            ClassTrib = dr["cclasstrib"].ToString()
                        };

                        lista.Add(item);
                    }
                }

                return lista;
            }
            catch (Exception)
            {
                throw;
            }
        }
        /// <summary>
        /// Linear search for an exact pair, with null taken as empty; true if any entry matches.
        /// </summary>
        private bool CSTClassTribValido(string cst, string classtrib, IList<TabelaRTC> lista)
        {
            try
            {
                TabelaRTC item = lista.Where(x => x.CST == (cst ?? "") && x.ClassTrib == (classtrib ?? "")).FirstOrDefault();

                if (item != null)
                {
                    return true;
                }
                return false;
            }
            catch (Exception)
            {
                throw;
            }
        }
        /// <summary>
        /// Copies es1 into tabelaDestino with company UF and regime and the icms figure's codpdv,
        /// batch by batch over es1_cod.
        /// </summary>
        private void CopiarES1EmLotes(string tabelaDestino, bool possuiCBenef, int empresa, IDbConnection conexao)
        {
            var campoCBenef = possuiCBenef ? "coalesce(es1.es1_beneficio, '')" : "''";
            // es1_st is stored as its last two digits and es1_csosn as the full es1_st. A product
            // without a company row gets empty UF and regime 3, and one without an icms figure
            // gets an empty codpdv.
            var insertSelect = "insert into " + tabelaDestino + " (es1_cod, es1_empresa, es1_pdv, es1_ncm, es1_cest, es1_semelhante, ncm, cest, gtin, ean_valido, cbenef, codpdv, es1_tributacao, es1_st, es1_csosn, es1_cstcbs, es1_cclasstrib, es1_beneficio, emp_uf, emp_regime, rtc, tributacao_cst) " +
                "select es1.es1_cod, es1.es1_empresa, es1.es1_pdv, es1.es1_ncm, es1.es1_cest, 0, 0, 0, 1, 1, 0, coalesce(figura.codpdv, ''), es1.es1_tributacao, right(es1.es1_st, 2), es1.es1_st, es1.es1_cstcbs, " +
                "es1.es1_cclasstrib, " + campoCBenef + ", coalesce(emp.emp_uf, ''), coalesce(emp.emp_regime, 3), 0, 0 from es1 left join empresa emp on emp.emp_codigo = es1.es1_empresa left join icms figura on figura.codigo = es1.es1_tributacao";
            // 0 or a negative empresa adds no company filter.
            var criterioAdicional = empresa > 0 ? $" and es1.es1_empresa = {empresa}" : "";

            ExecutarCopiaEmLotes("es1", "es1", insertSelect, criterioAdicional, conexao);
        }
        /// <summary>
        /// Runs insertSelect once per inclusive range of es1_cod between the source's smallest and
        /// largest codes, TamanhoLoteValidacao codes at a time.
        /// </summary>
        private void ExecutarCopiaEmLotes(string tabelaOrigem, string aliasOrigem, string insertSelect, string criterioAdicional, IDbConnection conexao)
        {
            long menorCodigo = 0;
            var maiorCodigo = -1L;
            var criterio = criterioAdicional ?? "";

            // min and max come from the whole source table, without criterioAdicional; an empty
            // table gives 0 and -1, so the loop never runs.
            using (var dataReader = DBHelper.RecuperaReader("select coalesce(min(" + aliasOrigem + ".es1_cod), 0), coalesce(max(" + aliasOrigem + ".es1_cod), -1) from " + tabelaOrigem + " " + aliasOrigem,
                conexao, -1, CommandBehavior.Default))
            {
                if (dataReader.Read())
                {
                    menorCodigo = Convert.ToInt64(dataReader[0]);
                    maiorCodigo = Convert.ToInt64(dataReader[1]);
                }
            }
            // Codes 1 to 25000 give batches 1–10000, 10001–20000 and 20001–25000, the last clipped
            // by Math.Min. Gaps in the codes just give smaller or empty batches.
            for (var inicioLote = menorCodigo; inicioLote <= maiorCodigo; inicioLote += TamanhoLoteValidacao)
            {
                var fimLote = Math.Min(inicioLote + TamanhoLoteValidacao - 1, maiorCodigo);
                // criterioAdicional is appended right after the range, so it must start with and.
                DBHelper.ExecutaInstrucaoSQL($"{insertSelect} where {aliasOrigem}.es1_cod between {inicioLote} and {fimLote}{criterio}", conexao, false);
            }
        }
        /// <summary>
        /// Snapshots es1a into a generated table and returns its name; ProcessarNCM drops it at the
        /// end.
        /// </summary>
        private string TabelaEs1a(IDbConnection conexao)
        {
            var nomeTabela = "";

            try
            {
                nomeTabela = DBHelper.RetornaNomeTabelaTemporaria();
                DBHelper.ExecutaInstrucaoSQL("create table " + nomeTabela + " (es1_cod int not null default 0, es1_codbarra varchar(30) not null default '', " +
                    "gtin tinyint not null default 0) engine=" + Ini.Engine, conexao, false);

                var insertSelect = "insert into " + nomeTabela + " (es1_cod, es1_codbarra, gtin) select origem.es1_cod, origem.es1_codbarra, origem.gtin from es1a origem";
                // Only barcodes made up solely of digits after trimming are copied, so the GTIN
                // checks' cast to unsigned always reads a number.
                ExecutarCopiaEmLotes("es1a", "origem", insertSelect, " and trim(coalesce(origem.es1_codbarra, '')) regexp '^[0-9]+$'", conexao);
                // Indexes are added after the load, so the batch inserts do not maintain them.
                DBHelper.ExecutaInstrucaoSQL("alter table " + nomeTabela + " add index idx_es1_cod (es1_cod), add index idx_gtin (es1_cod, gtin)", conexao, false);

                return nomeTabela;
            }
            catch (Exception)
            {
                // The half-built table is dropped before rethrowing, since ProcessarNCM never
                // receives its name and cannot drop it.
                if (!string.IsNullOrWhiteSpace(nomeTabela))
                {
                    DBHelper.ExecutaInstrucaoSQL("drop table if exists " + nomeTabela, conexao, false);
                }
                throw;
            }
        }
        /// <summary>
        /// Snapshots es1_cod and es1_semelhante of es1p into a generated table and returns its
        /// name; ProcessarNCM drops it at the end.
        /// </summary>
        private string TabelaES1P(IDbConnection conexao)
        {
            var nomeTabela = "";

            try
            {
                nomeTabela = DBHelper.RetornaNomeTabelaTemporaria();
                // es1_cod is the primary key, so a code appearing twice in es1p makes its batch
                // insert fail; the catch below then drops the table and rethrows.
                DBHelper.ExecutaInstrucaoSQL("create table " + nomeTabela + " (es1_cod int(11) not null default 0, es1_semelhante int(9) not null default 0," +
                    " primary key (es1_cod), index idx1 (es1_cod), index idx2(es1_semelhante)) engine=" + Ini.Engine, conexao, false);

                var insertSelect = "insert into " + nomeTabela + " (es1_cod, es1_semelhante) select origem.es1_cod, origem.es1_semelhante from es1p origem";
                ExecutarCopiaEmLotes("es1p", "origem", insertSelect, "", conexao);

                return nomeTabela;
            }
            catch (Exception)
            {
                if (!string.IsNullOrWhiteSpace(nomeTabela))
                {
                    DBHelper.ExecutaInstrucaoSQL("drop table if exists " + nomeTabela, conexao, false);
                }
                throw;
            }
        }
    }
}
