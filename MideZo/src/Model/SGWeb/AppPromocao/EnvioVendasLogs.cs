/*
 * Records the result of each sale sent over HTTP in the epromo_logs table and reads those rows
 * back. The table holds one row per store, register, receipt, date and cancellation flag.
 * RegistrarLogEnvio finds the sale's existing row through RecuperarEnvioLog or starts a new one.
 * It copies the response into that row, saves it with Gravar and then deletes rows older than 90
 * days. Gravar and TotalRegistrosComErros create the table when it is missing, while the other
 * reads expect it to exist. Every read goes through LocalizarPorQuery and
 * ConstruirGridEnvioVendasLogs, which turn reader rows into instances whose Id equals the stored
 * id.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Reflection;
using System.Text;
using LinearMonitorCommons.DB;
using LinearMonitorCommons.Model;
using System.Data;
using static EvneNex.Repositorio;

namespace MideZo.Model.SGWeb.AppPromocao
{
    public class EnvioVendasLogs : BaseModel
    {
        /// <summary>
        /// Column list shared by both SELECTs in this class; it must contain every column
        /// ConstruirGridEnvioVendasLogs reads by name, or GetOrdinal fails at run time.
        /// </summary>
        private const string camposFiltrados = "id, loja, caixa, cupom, data, data_requisicao, hora_requisicao, codigo_retorno, mensagem_erro, possui_erro, cancelamento, reprocessamento, verbo_http, entidade, url, json";
                
        public Int64 IDTransaction { get; set; }
        public Int32 Loja { get; set; }
        public Int32 Caixa { get; set; }
        public Int64 Cupom { get; set; }
        public DateTime Data { get; set; }
        public Boolean Cancelamento { get; set; }
        public Boolean Reprocessamento { get; set; }
        public String Url { get; set; }
        public String Json { get; set; }
        public String Entidade { get; set; }
        public String VerboHttp { get; set; }
        public Int32 CodigoRetorno { get; set; }
        public String MensagemRetorno { get; set; }
        public Boolean PossuiErro { get; set; }
        public DateTime DataHoraTransacao { get; set; }

        public EnvioVendasLogs()
        {
            // Sets the id column, auto-increment flag and table name that the inherited Salvar and
            // TabelaExiste work against.
            IdAutoIncrement = true;
            NomeCampoId = "id";
            NomeTabela = "epromo_logs";
        }

        public Boolean Gravar()
        {
            try
            {
                // The table is created on first use, so the lookup and save below never run
                // against a missing table.
                if (!TabelaExiste(NomeTabela))
                {
                    CriarTabelaEpromoLogs();
                }

                Int32 cancelamento = Cancelamento ? 1 : 0;
                // The key mirrors the table's unique index and is padded the way it is stored,
                // e.g. Caixa 7 becomes '007' and Cupom 123 becomes '000123', so the match is
                // exact.
                var queryWhere = string.Format("loja = {0} and caixa = '{1}' and cupom = '{2}' and data = '{3:yyyy-MM-dd}' and cancelamento = {4}",
                                                Loja, Caixa.ToString("000"), Cupom.ToString("000000"), Data, cancelamento);

                // A row found here is updated in place instead of clashing with the unique index
                // on a second insert.
                IDTransaction = Convert.ToInt64(EvneNex.DB.DBHelper.LerNome("epromo_logs", queryWhere, "id", "N"));

                campos.Clear();
                // An id found by the lookup wins; otherwise the instance's own Id is sent.
                campos.Add(new Campo("id", IDTransaction > 0 ? IDTransaction : Id, "Integer"));
                campos.Add(new Campo("loja", Loja, "Integer"));
                campos.Add(new Campo("caixa", Caixa.ToString("000"), "String"));
                campos.Add(new Campo("cupom", Cupom.ToString("000000"), "String"));
                campos.Add(new Campo("data", Data, "Date"));
                campos.Add(new Campo("cancelamento", Cancelamento ? 1 : 0, "Integer"));
                campos.Add(new Campo("reprocessamento", Reprocessamento ? 1 : 0, "Integer"));
                campos.Add(new Campo("url", Url, "String"));
                campos.Add(new Campo("json", Json, "String"));
                campos.Add(new Campo("entidade", Entidade, "String"));
                campos.Add(new Campo("verbo_http", VerboHttp, "String"));
                campos.Add(new Campo("codigo_retorno", CodigoRetorno, "Integer"));
                campos.Add(new Campo("mensagem_erro", MensagemRetorno, "String"));                
                campos.Add(new Campo("possui_erro", PossuiErro ? 1 : 0, "Integer"));
                // Request date and time are split across two columns; ConstruirGridEnvioVendasLogs
                // joins them again on read.
                campos.Add(new Campo("data_requisicao", DataHoraTransacao.Date, "Date"));
                // TimeOfDay.ToString() yields hh:mm:ss plus any fraction, so 14:05:09.1234567 is
                // stored as "14:05:09", which fits the varchar(8) column.
                campos.Add(new Campo("hora_requisicao", DataHoraTransacao.TimeOfDay.ToString().Substring(0, 8), "String"));
                // With no existing row the filter is empty; otherwise it targets that id, and the
                // id Salvar returns becomes both Id and IDTransaction.
                Id = Salvar(this, IDTransaction == 0 ? "" : string.Format("id = {0}", IDTransaction));
                
                IDTransaction = Id;
                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Returns a blank log, not null, when register, branch or receipt is zero. It returns null
        /// when no row matches, and RegistrarLogEnvio builds a fresh log only in that case.
        /// </summary>
        public static EnvioVendasLogs RecuperarEnvioLog(EnvioVendas venda)
        {
            try
            {
                if (venda.Caixa == 0 || venda.Filial == 0 || venda.Cupom == 0)
                {
                    return new EnvioVendasLogs();
                }

                // The filter has no cancelamento term, so when the unique index allows both a sale
                // row and a cancellation row, limit 1 returns whichever the database yields first.
                var query = 
                    $"select {camposFiltrados} from epromo_logs " +
                    $" where cupom = '{venda.Cupom.ToString("000000")}' and loja = {venda.Filial} and caixa = '{venda.Caixa.ToString("000")}' and data = '{venda.Data.Date.ToString("yyyy-MM-dd")}'";

                return LocalizarPorQuery(query + " limit 1").FirstOrDefault();                    
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Returns the latest sale date logged for a store. When none is logged it returns
        /// 2020-01-01 if dataPadrao is true and the current moment otherwise.
        /// </summary>
        public static DateTime RecuperarUltimaData(Int64 empresa, bool dataPadrao = true)
        {
            try
            {
                var data = "";
                var query = string.Format("select max(data) as data from epromo_logs where loja = {0} limit 1", empresa);

                using (IDbConnection connection = DBHelper.ConexaoBD())
                {
                    using (IDataReader reader = DBHelper.RecuperaReader(query, connection))
                    {
                        // max() over no rows gives one NULL row, so the null check, not Read(), is
                        // what detects an empty log.
                        if (reader.Read() && !reader.IsDBNull(reader.GetOrdinal("data")))
                        {
                            data = reader.GetString(reader.GetOrdinal("data"));
                        }
                    }
                }

                if (string.IsNullOrEmpty(data))
                {
                    return dataPadrao ? new DateTime(2020, 01, 01) : DateTime.Now;
                }
                else
                {
                    return Convert.ToDateTime(data);
                }
            }
            catch (Exception)
            {
                throw;
            }
        }



        public void RegistrarLogEnvio(HttpResponseMessage response, EnvioVendas envioVendas)
        {
            try
            {
                // The same row is reused for every send of a sale, so the log keeps only the
                // latest attempt.
                EnvioVendasLogs logEnvio = RecuperarEnvioLog(envioVendas);
                if (logEnvio == null)
                {
                    logEnvio = new EnvioVendasLogs
                    {
                        Loja = envioVendas.Filial,
                        Caixa = envioVendas.Caixa,
                        Cupom = envioVendas.Cupom,
                        Data = envioVendas.Data,
                        Entidade = "ENVIOVENDAS",
                        Json = envioVendas.Json
                    };
                }

                logEnvio.Cancelamento = envioVendas.Cancelamento;
                logEnvio.Reprocessamento = envioVendas.Reprocessamento;
                logEnvio.Url = response.RequestMessage.RequestUri.AbsoluteUri;
                logEnvio.VerboHttp = response.RequestMessage.Method.Method;
                logEnvio.CodigoRetorno = (Int32)response.StatusCode;
                // Blocks on the response body, then replaces single quotes with '*' and line feeds
                // with spaces before storing it as the message.
                logEnvio.MensagemRetorno = response.Content.ReadAsStringAsync().Result.Replace("'", "*").Replace('\n', ' ');
                logEnvio.PossuiErro = !response.IsSuccessStatusCode;
                logEnvio.DataHoraTransacao = DateTime.Now;

                // A DELETE answered with 404 means the sale is already absent remotely, so it is
                // logged as a 200 success with a fixed message.
                if (logEnvio.VerboHttp.Equals("DELETE") && logEnvio.CodigoRetorno == 404)
                {
                    logEnvio.CodigoRetorno = 200;
                    logEnvio.PossuiErro = false;
                    logEnvio.MensagemRetorno = "Venda já removida";
                }

                logEnvio.Gravar();
                // Purging runs after every logged send, which caps the table at roughly 90 days of
                // requests.
                ApagarLogs();
            }
            catch (Exception)
            {
                throw;
            }
        }

        public static List<EnvioVendasLogs> RegistrosComErros()
        {
            // Goes straight to the table without the existence check that TotalRegistrosComErros
            // makes.
            var query = 
                $"select {camposFiltrados} from epromo_logs where possui_erro = 1";

            return LocalizarPorQuery(query);
        }


        private static List<EnvioVendasLogs> LocalizarPorQuery(String query)
        {
            List<EnvioVendasLogs> lstEnvioVendasLog = new List<EnvioVendasLogs>();

            try
            {
                using (IDbConnection connection = DBHelper.ConexaoBD())
                {
                    using (IDataReader reader = DBHelper.RecuperaReader(query, connection))
                    {
                        lstEnvioVendasLog = ConstruirGridEnvioVendasLogs(reader);
                    }
                }

            }
            catch (Exception)
            {
                throw;
            }

            return lstEnvioVendasLog;
        }

        /// <summary>
        /// Reads every row left in the reader. Any failure is logged with the method name and
        /// rethrown, so a single bad row fails the whole list.
        /// </summary>
        private static List<EnvioVendasLogs> ConstruirGridEnvioVendasLogs(IDataReader reader)
        {
            try
            {
                var lstGrid = new List<EnvioVendasLogs>();
                string hora = "";

                while (reader.Read())
                {
                    var grid = new EnvioVendasLogs
                    {
                        IDTransaction = reader.GetInt32(reader.GetOrdinal("id")),
                        Loja = reader.GetInt32(reader.GetOrdinal("loja")),
                        Caixa = reader.GetInt32(reader.GetOrdinal("caixa")),
                        Cupom = reader.GetInt32(reader.GetOrdinal("cupom")),
                        Data = reader.GetDateTime(reader.GetOrdinal("data")),
                        DataHoraTransacao = reader.GetDateTime(reader.GetOrdinal("data_requisicao")),
                        CodigoRetorno = reader.GetInt32(reader.GetOrdinal("codigo_retorno")),
                        MensagemRetorno = reader.GetString(reader.GetOrdinal("mensagem_erro")),
                        Cancelamento = reader.GetInt32(reader.GetOrdinal("cancelamento")) == 1,
                        Reprocessamento = reader.GetInt32(reader.GetOrdinal("reprocessamento")) == 1,
                        Url = reader.GetString(reader.GetOrdinal("url")),
                        Json = reader.GetString(reader.GetOrdinal("json")),
                        Entidade = reader.GetString(reader.GetOrdinal("entidade")),
                        VerboHttp = reader.GetString(reader.GetOrdinal("verbo_http")),
                        PossuiErro = reader.GetInt32(reader.GetOrdinal("possui_erro")) == 1
                    };

                    // hora_requisicao holds "hh:mm:ss". For "14:05:09" the substrings at 0, 3 and
                    // 6 give 14, 5 and 9, which are added to the date from data_requisicao.
                    hora = reader.GetString(reader.GetOrdinal("hora_requisicao"));

                    if (!string.IsNullOrEmpty(hora))
                    {
                        grid.DataHoraTransacao += new TimeSpan(Convert.ToInt32(hora.Substring(0, 2)), Convert.ToInt32(hora.Substring(3, 2)), Convert.ToInt32(hora.Substring(6, 2)));
                    }

                    // Copies the stored id into the inherited Id so that a later Gravar on this
                    // instance targets the same row.
                    grid.Id = grid.IDTransaction;

                    grid.AlimentaValoresCorrentes(reader);
                    lstGrid.Add(grid);               
                }

                return lstGrid;
            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodInfo.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Returns 0 when the count row cannot be read. The table is created first so that the
        /// count can run on a fresh database.
        /// </summary>
        public static Int64 TotalRegistrosComErros()
        {
            long total = 0;

            try
            {
                if (!TabelaExiste("epromo_logs"))
                {
                    CriarTabelaEpromoLogs();
                }

                string query = "select count(id) as qtde from epromo_logs where possui_erro = 1";
                using (IDbConnection connection = DBHelper.ConexaoBD())
                {
                    using (IDataReader reader = DBHelper.RecuperaReader(query, connection))
                    {
                        if (reader.Read())
                        {
                            total = reader.GetInt64(reader.GetOrdinal("qtde"));
                        }
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }

            return total;
        }

        /// <summary>
        /// Apaga os logs que possuam data de requisição menor que 90 dias
        /// </summary>
        private Boolean ApagarLogs()
        {
            try
            {
                // The cutoff is the current moment minus 90 days, formatted by FormataData in mode
                // 0 and compared with data_requisicao.
                LinearMonitorCommons.Model.BaseModel.ExecutaQuery("delete from " + NomeTabela + " where data_requisicao < '" + LinearMonitorCommons.Helper.FormataData(DateTime.Now.AddDays(-90), 0) + "'");
                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        private static void CriarTabelaEpromoLogs()
        {
            try
            {
                // The unique index covers the same five columns that Gravar matches on, and
                // hora_requisicao is sized for "hh:mm:ss"; the storage engine comes from
                // Ini.Engine.
                BaseModel.ExecutaQuery(
                    "create table if not exists epromo_logs (id INT AUTO_INCREMENT PRIMARY KEY, loja smallint(3) not null default 1, caixa varchar(3) not null default '000', cupom varchar(6) not null default '000000'," +
                    "data date, cancelamento smallint(1) not null default 0, reprocessamento smallint(1) not null default 0, url VARCHAR(255) NOT NULL DEFAULT '', json longtext, entidade VARCHAR(100) NOT NULL DEFAULT ''," +
                    "verbo_http varchar(15) NOT NULL DEFAULT '', codigo_retorno int(5) not null default 0, mensagem_erro longtext, possui_erro smallint(1) not null default 0," +
                    "data_requisicao date, hora_requisicao varchar(8) not null default '', unique index  unique_keys (cupom, data, caixa, loja, cancelamento)) engine =" + Ini.Engine);
            }
            catch (Exception)
            {
                throw;
            }
        }
    }
}
