/*
 * Keeps a log of sales and cancellations sent to MercaFacil in table mercafacil_logs_venda, one
 * row per store, register, coupon, date and cancel flag. Both RegistrarLogEnvio overloads first
 * look up an existing row for the sale through RecuperarEnvioLog and create one only if none is
 * found. They then copy in the request and response details and call Gravar, which creates the
 * table on first use, maps the properties into campos and saves through BaseModel.Salvar. Each
 * logged send then purges rows older than 90 days. Reads go through LocalizarPorQuery and
 * ConstruirGridVendasMercaFacilLogs, which rebuild each object from the columns. Caixa and cupom
 * are stored as zero-padded text, so every query must pad them the same way.
 */
using System;
using System.Data;
using System.Collections.Generic;
using LinearMonitorCommons.Model;
using EvneNex.DB;
using Newtonsoft.Json;
using EvneNex;
using System.Linq;
using System.Web;
using System.Net.Http;
using System.Reflection;
using System.Text;
using LinearMonitorCommons;
using static EvneNex.Repositorio;
using Newtonsoft.Json.Linq;

namespace MideZo.Model.MercaFacil
{
    public class VendaMercaFacilLog : BaseModel
    {
        #region[Propriedades de mapeamento]

        /// <summary>
        /// Shared column list for every select. ConstruirGridVendasMercaFacilLogs reads these
        /// columns by name, so dropping one here makes reading fail.
        /// </summary>
        private const string camposFiltrados = "id, loja, caixa, cupom, data, data_requisicao, hora_requisicao, codigo_retorno, mensagem_retorno, possui_erro, cancelamento, verbo_http, entidade, url, json";

        /// <summary>
        /// Mirrors BaseModel.Id. Gravar and ConstruirGridVendasMercaFacilLogs keep the two equal.
        /// </summary>
        public long IDTransaction { get; set; }
        public int Loja { get; set; }
        public int Caixa { get; set; }
        /// <summary>
        /// Stored as six-digit zero-padded text, for example 42 becomes "000042".
        /// </summary>
        public Int64 Cupom { get; set; }
        public DateTime Data { get; set; }
        public Boolean Cancelamento { get; set; }
        public string Url { get; set; }
        public string Json { get; set; }
        public string Entidade { get; set; }
        public string VerboHttp { get; set; }
        public int CodigoRetorno { get; set; }
        public string MensagemRetorno { get; set; }
        public bool PossuiErro { get; set; }
        /// <summary>
        /// Split on save: the date goes to data_requisicao and the time of day goes to
        /// hora_requisicao as "HH:mm:ss".
        /// </summary>
        public DateTime DataHoraTransacao { get; set; }

        #endregion

        #region[Métodos construtores]

        /// <summary>
        /// Construtor base
        /// </summary>
        public VendaMercaFacilLog()
        {
            // Points BaseModel.Salvar at mercafacil_logs_venda, with an auto-increment key column
            // named id.
            IdAutoIncrement = true;
            NomeCampoId = "id";
            NomeTabela = "mercafacil_logs_venda";
        }

        #endregion

        #region[Métodos Públicos]

        public bool Gravar()
        {
            try
            {
                // Creates the table on demand, so the first insert on a new database does not
                // fail.
                if (!DBHelper.TabelaExistente(NomeTabela))
                {
                    CriarTabelaEpromoLogs();
                }

                // campos belongs to the instance, so it is cleared to avoid stacking fields from
                // an earlier Gravar on the same object.
                campos.Clear();
                campos.Add(new Campo("id", IDTransaction, "Integer"));
                campos.Add(new Campo("loja", Loja, "Integer"));
                // Register 7 becomes "007", matching the varchar(3) column and the padding used in
                // RecuperarEnvioLog's queries.
                campos.Add(new Campo("caixa", Caixa.ToString("000"), "String"));
                campos.Add(new Campo("cupom", Cupom.ToString("000000"), "String"));
                campos.Add(new Campo("data", Data, "Date"));
                campos.Add(new Campo("cancelamento", Cancelamento ? 1 : 0, "Integer"));
                campos.Add(new Campo("url", Url, "String"));
                campos.Add(new Campo("json", Json, "String"));
                campos.Add(new Campo("entidade", Entidade, "String"));
                campos.Add(new Campo("verbo_http", VerboHttp, "String"));
                campos.Add(new Campo("codigo_retorno", CodigoRetorno, "Integer"));
                campos.Add(new Campo("mensagem_retorno", MensagemRetorno, "String"));
                campos.Add(new Campo("possui_erro", PossuiErro ? 1 : 0, "Integer"));
                campos.Add(new Campo("data_requisicao", DataHoraTransacao.Date, "Date"));
                // TimeOfDay prints as "hh:mm:ss" and may add a fraction, as in "14:05:09.1234567";
                // taking the first 8 characters keeps "14:05:09".
                campos.Add(new Campo("hora_requisicao", DataHoraTransacao.TimeOfDay.ToString().Substring(0, 8), "String"));
                // An object with Id 0 passes an empty condition. A loaded object passes "id = N",
                // so the existing row is targeted. The value returned becomes both Id and
                // IDTransaction.
                Id = base.Salvar(this, Id == 0 ? "" : "id = " + Id);
                IDTransaction = this.Id;
                return true;
            }
            catch (Exception ex)
            {
                throw;
            }
        }

        /// <summary>
        /// Recuperar Vendas que foram enviadas ao MercaFacil
        /// </summary>       
        public static VendaMercaFacilLog RecuperarEnvioLog(VendaMercaFacil venda)
        {
            // If any key is zero, the method returns a fresh unsaved instance, not null.
            if (venda.Caixa == 0 || venda.Filial == 0 || venda.Cupom == 0)
            {
                return new VendaMercaFacilLog();
            }
            string sqlSelect = $"select {camposFiltrados} from mercafacil_logs_venda ";
            // Uses the same padding as Gravar. For example, Cupom 42, Caixa 7 and Filial 3 give
            // cupom = '000042' and loja = 3 and caixa = '007'. The cancellation flag is not in the
            // filter. FirstOrDefault yields null when no row matches.
            string sqlWhere = $" where cupom = '{venda.Cupom.ToString("000000")}' and loja = {venda.Filial} and caixa = '{venda.Caixa.ToString("000")}' and data = '{venda.Data.Date.ToString("yyyy-MM-dd")}'";
            return LocalizarPorQuery(sqlSelect + sqlWhere + " limit 1").FirstOrDefault();
        }

        /// <summary>
        /// dados is pipe-separated in the order store | coupon | register | date, so index 1 is the
        /// coupon and index 2 is the register.
        /// </summary>
        public static VendaMercaFacilLog RecuperarEnvioLog(string dados)
        {
            string[] dadosSeparado = dados.Split('|');

            if (string.IsNullOrEmpty(dados))
            {
                return new VendaMercaFacilLog();
            }

            string sqlSelect = $"select {camposFiltrados} from mercafacil_logs_venda ";
            // Each part goes through Convert.ToInt32 or Convert.ToDateTime, so a missing part
            // throws IndexOutOfRange and a non-numeric part throws FormatException.
            string sqlWhere = $" where cupom = '{Convert.ToInt32(dadosSeparado[1]).ToString("000000")}' and loja = {Convert.ToInt32(dadosSeparado[0])} " +
                              $"and caixa = '{Convert.ToInt32(dadosSeparado[2]).ToString("000")}' and data = '{Convert.ToDateTime(dadosSeparado[3]).Date.ToString("yyyy-MM-dd")}'";

            sqlSelect = sqlSelect + sqlWhere;
            sqlSelect = sqlSelect + " limit 1";
            return LocalizarPorQuery(sqlSelect).FirstOrDefault();
        }

        /// <summary>
        /// Recupera a última data de uma Venda ou de um Cancelamento, enviados ao MercaFácil (ignora se a venda que foi enviada teve uma resposta 200, usamos os registros da data para analisar se houve erro da nossa parte)
        /// </summary>
        /// <param name="empresa">Código(id) da empresa</param>
        /// <returns> A data da última Venda, 01/01/2020 caso nunca tenha enviado nada </returns>
        public static DateTime RecuperarUltimaData(long empresa, bool dataPadrao = true)
        {
            try
            {
                string dataUltimaExportacao = "";
                // max(data) gives one row even when the store has no logs, with a NULL value in
                // that case.
                string query = string.Format("select max(data) as data from mercafacil_logs_venda where loja = {0} limit 1", empresa);
                using (IDbConnection conn = DBHelper.ConexaoBD())
                {
                    using (IDataReader reader = DBHelper.RecuperaReader(query, conn))
                    {
                        if (reader.Read() && !reader.IsDBNull(reader.GetOrdinal("data")))
                        {
                            dataUltimaExportacao = reader.GetString(reader.GetOrdinal("data"));
                        }
                    }
                }
                // When the store has no logs, the method returns the fixed default date if
                // dataPadrao is set, or the current time otherwise.
                if (string.IsNullOrEmpty(dataUltimaExportacao))
                {
                    if (dataPadrao)
                    {
                        return new DateTime(2020, 1, 1);
                    }
                    return DateTime.Now;
                }
                return Convert.ToDateTime(dataUltimaExportacao);
            }
            catch (Exception ex)
            {
                throw;
            }
        }

        public static void RegistrarLogEnvio(HttpResponseMessage response, VendaMercaFacil envioVendas)
        {
            try
            {
                // Reuses the stored row for the same sale, so a resend updates it instead of
                // adding a duplicate under the table's unique index.
                VendaMercaFacilLog mercaFacilLog = RecuperarEnvioLog(envioVendas);
                if (mercaFacilLog == null)
                {
                    mercaFacilLog = new VendaMercaFacilLog();
                    mercaFacilLog.Loja = envioVendas.Filial;
                    mercaFacilLog.Caixa = envioVendas.Caixa;
                    mercaFacilLog.Cupom = envioVendas.Cupom;
                    mercaFacilLog.Data = envioVendas.Data;
                    mercaFacilLog.Entidade = "ENVIOVENDAS";
                    // The keys, entity and request JSON are set only for a new row. A row that
                    // already exists keeps its original Json.
                    mercaFacilLog.Json = envioVendas.Json;
                }
                mercaFacilLog.Cancelamento = envioVendas.Cancelamento;
                mercaFacilLog.Url = response.RequestMessage.RequestUri.AbsoluteUri;
                mercaFacilLog.VerboHttp = response.RequestMessage.Method.Method;
                mercaFacilLog.CodigoRetorno = (int)response.StatusCode;
                // Single quotes become '*' and line feeds become spaces, so the stored reply text
                // has no quotes and stays on one line.
                mercaFacilLog.MensagemRetorno = response.Content.ReadAsStringAsync().Result.Replace("'", "*").Replace('\n', ' ');
                // Any non-2xx status marks the row as an error, which makes it count in
                // RegistrosComErros and TotalRegistrosComErros.
                mercaFacilLog.PossuiErro = response.IsSuccessStatusCode == false;
                mercaFacilLog.DataHoraTransacao = DateTime.Now;
                mercaFacilLog.Gravar();

                // Every send logged here also triggers the 90-day purge.
                ApagarLogs();
            }
            catch (Exception ex)
            {
                throw;
            }
        }

        public static void RegistrarLogEnvio(HttpResponseMessage response, CouponMercaFacil cupomMercaFacil, string json_)
        {
            // Coupon uses the same store | coupon | register | date layout as the string overload
            // of RecuperarEnvioLog. It is split outside the try block.
            string[] dados = cupomMercaFacil.Coupon.Split('|');
            try
            {
                VendaMercaFacilLog mercaFacilLog = RecuperarEnvioLog(cupomMercaFacil.Coupon);
                if (mercaFacilLog == null)
                {
                    mercaFacilLog = new VendaMercaFacilLog();

                    mercaFacilLog.Loja = Convert.ToInt32(dados[0]);
                    mercaFacilLog.Cupom = Convert.ToInt32(dados[1]);
                    mercaFacilLog.Caixa = Convert.ToInt32(dados[2]);
                    mercaFacilLog.Data = Convert.ToDateTime(dados[3]);
                    mercaFacilLog.Entidade = "ENVIOVENDAS";
                    mercaFacilLog.Json = json_;
                }
                // This overload always logs a sale, never a cancellation.
                mercaFacilLog.Cancelamento = false;
                mercaFacilLog.Url = response.RequestMessage.RequestUri.AbsoluteUri;
                mercaFacilLog.VerboHttp = response.RequestMessage.Method.Method;
                mercaFacilLog.CodigoRetorno = (int)response.StatusCode;
                mercaFacilLog.MensagemRetorno = response.Content.ReadAsStringAsync().Result.Replace("'", "*").Replace('\n', ' ');
                mercaFacilLog.PossuiErro = response.IsSuccessStatusCode == false;
                mercaFacilLog.DataHoraTransacao = DateTime.Now;
                mercaFacilLog.Gravar();

                ApagarLogs();
            }
            catch (Exception ex)
            {
                throw;
            }
        }

        /// <summary>
        /// Recuperar os CCF que tiverem com PossuiErro = 1
        /// </summary>
        /// <returns></returns>
        public static List<VendaMercaFacilLog> RegistrosComErros()
        {
            // Returns every failed row across all stores, with the full column set.
            string sqlSelect = $"select {camposFiltrados} from mercafacil_logs_venda where possui_erro = 1";
            return LocalizarPorQuery(sqlSelect);
        }
        #endregion

        #region[Métodos Internos]

        /// <summary>
        /// Recuperar os CCF conforme a query passada no parâmetro
        /// </summary>
        /// <param name="query"> Query para busca dos CCF</param>
        /// <returns></returns>
        static List<VendaMercaFacilLog> LocalizarPorQuery(string query)
        {
            // Opens its own connection, materializes all rows, then disposes the reader and the
            // connection. A query with no rows gives an empty list.
            List<VendaMercaFacilLog> ccfs = new List<VendaMercaFacilLog>();
            try
            {
                using (IDbConnection conn = DBHelper.ConexaoBD())
                {
                    using (IDataReader reader = DBHelper.RecuperaReader(query, conn))
                    {
                        ccfs = ConstruirGridVendasMercaFacilLogs(reader);
                    }
                }
            }
            catch (Exception ex)
            {
                throw;
            }
            return ccfs;
        }

        static List<VendaMercaFacilLog> ConstruirGridVendasMercaFacilLogs(IDataReader reader)
        {
            try
            {
                List<VendaMercaFacilLog> grid = new List<VendaMercaFacilLog>();
                string sqlTempoRequisicao = "";
                while (reader.Read())
                {
                    VendaMercaFacilLog itemGrid = new VendaMercaFacilLog();
                    itemGrid.IDTransaction = reader.GetInt32(reader.GetOrdinal("id"));
                    itemGrid.Loja = reader.GetInt32(reader.GetOrdinal("loja"));
                    itemGrid.Caixa = reader.GetInt32(reader.GetOrdinal("caixa"));
                    itemGrid.Cupom = reader.GetInt32(reader.GetOrdinal("cupom"));
                    itemGrid.Data = reader.GetDateTime(reader.GetOrdinal("data"));
                    // data_requisicao holds only the date; the time from hora_requisicao is added
                    // below.
                    itemGrid.DataHoraTransacao = reader.GetDateTime(reader.GetOrdinal("data_requisicao"));
                    itemGrid.CodigoRetorno = reader.GetInt32(reader.GetOrdinal("codigo_retorno"));
                    itemGrid.MensagemRetorno = reader.GetString(reader.GetOrdinal("mensagem_retorno"));
                    itemGrid.Cancelamento = reader.GetInt32(reader.GetOrdinal("cancelamento")) == 1 ? true : false;
                    itemGrid.Url = reader.GetString(reader.GetOrdinal("url"));
                    itemGrid.Json = reader.GetString(reader.GetOrdinal("json"));
                    itemGrid.Entidade = reader.GetString(reader.GetOrdinal("entidade"));
                    itemGrid.VerboHttp = reader.GetString(reader.GetOrdinal("verbo_http"));
                    itemGrid.PossuiErro = reader.GetInt32(reader.GetOrdinal("possui_erro")) == 1 ? true : false;
                    sqlTempoRequisicao = reader.GetString(reader.GetOrdinal("hora_requisicao"));
                    if (!string.IsNullOrEmpty(sqlTempoRequisicao))
                    {
                        // "14:05:09" splits at offsets 0, 3 and 6 into 14, 5 and 9, adding 14h 5m
                        // 9s to the date. An empty string (the column default) leaves the time at
                        // midnight.
                        itemGrid.DataHoraTransacao = itemGrid.DataHoraTransacao + new TimeSpan(Convert.ToInt32(sqlTempoRequisicao.Substring(0, 2)),
                                                                                              Convert.ToInt32(sqlTempoRequisicao.Substring(3, 2)),
                                                                                              Convert.ToInt32(sqlTempoRequisicao.Substring(6, 2)));
                    }
                    // Setting Id makes a later Gravar on this loaded object pass "id = N" instead
                    // of an empty condition.
                    itemGrid.Id = itemGrid.IDTransaction;
                    itemGrid.AlimentaValoresCorrentes(reader);
                    grid.Add(itemGrid);
                }
                return grid;
            }
            catch (Exception e)
            {
                // The error is logged through DBHelper with this method's name and then rethrown
                // to the caller.
                DBHelper.TrataErroLog(e, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Recupera a quantidade de registros que foram enviados e deram erro _possui_erro = 1_
        /// </summary>
        /// <returns>Valor da quantidade de registros</returns>
        public static Int64 TotalRegistrosComErros()
        {
            Int64 totalRegistros = 0;
            try
            {
                // Creates the table if it is missing, so a fresh database gives a count of 0
                // instead of a query error.
                if (TabelaExiste("mercafacil_logs_venda") == false)
                {
                    CriarTabelaEpromoLogs();
                }
                var query = "select count(id) as qtde from mercafacil_logs_venda where possui_erro = 1";
                using (IDbConnection conn = DBHelper.ConexaoBD())
                {
                    using (IDataReader reader = DBHelper.RecuperaReader(query, conn))
                    {
                        if (reader.Read())
                        {
                            // count() is read as a 64-bit value, matching the Int64 return type.
                            totalRegistros = reader.GetInt64(reader.GetOrdinal("qtde"));
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw;
            }
            return totalRegistros;
        }

        /// <summary>
        /// Apaga os logs de envios que foram executados há mais de 90 dias
        /// </summary>
        static bool ApagarLogs()
        {
            try
            {
                // The cutoff is 90 days back from now, compared against data_requisicao (the send
                // date), not data (the sale date).
                DBHelper.ExecutaInstrucaoSQL($"delete from mercafacil_logs_venda where data_requisicao < '{LinearMonitorCommons.Helper.FormataData(DateTime.Now.AddDays(-90), 0)}'");

                return true;
            }
            catch (Exception ex)
            {
                throw;
            }
        }

        static void CriarTabelaEpromoLogs()
        {
            try
            {
                // The column sizes match Gravar: caixa varchar(3), cupom varchar(6), and
                // hora_requisicao varchar(8) for "HH:mm:ss". The unique index on cupom, data,
                // caixa, loja and cancelamento allows one sale row and one cancellation row per
                // coupon. The storage engine comes from Ini.Engine.
                DBHelper.ExecutaInstrucaoSQL($"create table if not exists mercafacil_logs_venda (id INT AUTO_INCREMENT PRIMARY KEY," +
                    $" loja smallint(3) not null default 1, caixa varchar(3) not null default '000', cupom varchar(6) not null default '000000'," +

                    $"data date, cancelamento smallint(1) not null default 0," +
                    $" url VARCHAR(255) NOT NULL DEFAULT '', json longtext, entidade VARCHAR(100) NOT NULL DEFAULT ''," +

                    $"verbo_http varchar(15) NOT NULL DEFAULT '', codigo_retorno int(5) not null default 0, mensagem_retorno longtext, possui_erro smallint(1) not null default 0," +

                    $"data_requisicao date, hora_requisicao varchar(8) not null default ''," +
                    $" unique index  unique_keys (cupom, data, caixa, loja, cancelamento))" +
                    $" engine = {Ini.Engine}");
            }
            catch (Exception ex)
            {
                throw;
            }
        }

        #endregion
    }
}
