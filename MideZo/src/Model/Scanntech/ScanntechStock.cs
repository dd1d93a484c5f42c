/*
 * Synchronises a branch's product catalogue with the remote stock API: it compares a
 * caller-supplied product table with a copy of scanntech_produtos, sends new or changed products
 * in batches and records what was sent back into scanntech_produtos. Transmissao drives the flow,
 * OverAll_ decides whether the first batch asks the API to override the whole catalogue, and
 * TransmitirProdutos performs each POST. ScanntechStockProdutos serves both as the JSON payload,
 * through its DataMember properties, and as a carrier for local column values used only when
 * building the rows written back.
 */
using MideZo.Modules.Tarefas;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Net;
using System.Reflection;
using System.Runtime.Serialization;
using System.Text;
using EvneNex.DB;

namespace MideZo.Model.Scanntech
{
    [DataContract]
    public class ScanntechStockProdutosExcluir
    {
        [DataMember(Name = "id")]
        public string id { get; set; }
    }

    /// <summary>
    /// With [DataContract] on the class, Json.NET writes only the DataMember properties under their
    /// given names, so ean, alx, pesavel and ativo never reach the request body.
    /// </summary>
    [DataContract]
    public class ScanntechStockProdutos
    {
        [DataMember(Name = "id")]
        public string id { get; set; }
        [DataMember(Name = "description")]
        public string description { get; set; }
        [DataMember(Name = "weighted")]
        public bool weighted { get; set; }
        [DataMember(Name = "unit_weight")]
        public string unit_weight { get; set; }
        [DataMember(Name = "sales_channels")]
        public List<int> sales_channels { get; set; }
        [DataMember(Name = "barcodes")]
        public List<string> barcodes { get; set; }

        [IgnoreDataMember]
        public string ean { get; set; }
        [IgnoreDataMember]
        public string alx { get; set; }
        [IgnoreDataMember]
        public string pesavel { get; set; }
        [IgnoreDataMember]
        public int ativo { get; set; }

        /// <summary>
        /// Doubles backslashes and single quotes so text fits inside a single-quoted SQL literal:
        /// COCO D'AGUA becomes COCO D''AGUA. Null stays null, and concatenation then puts nothing
        /// between the quotes.
        /// </summary>
        private static string Escapar(string valor)
        {
            return valor?.Replace("\\", "\\\\").Replace("'", "''");
        }

        /// <summary>
        /// tempProdutos must name an existing table holding the es1_* columns used below, with rows
        /// for filial.
        /// </summary>
        public static void Transmissao(string tempProdutos, int filial, ScanntechConfig config)
        {
            var query = "";

            // The comparison joins against this per-branch copy, so the replace into
            // scanntech_produtos done between batches never alters the table the open reader is
            // joined with.
            var tempScanntechProd = LinearMonitorCommons.DB.DBHelper.RetornaNomeTabelaTemporaria("scannProd");

            // Tabela temporária com estrutura da tabela scanntech_produtos
            DBHelper.ExecutaInstrucaoSQL("create table " + tempScanntechProd + " like scanntech_produtos", false);

            // Insert dos dados 
            DBHelper.ExecutaInstrucaoSQL("insert into " + tempScanntechProd + " select * from scanntech_produtos " + $@"where es1_empresa = {filial}", false);

            List<ScanntechStockProdutos> transmissao = new List<ScanntechStockProdutos>();
            List<string> values = new List<string>();

            // "true" only when the branch has no stored products yet; it is reset to "false" after
            // the first batch, so at most the first request can ask to override everything.
            string overall = OverAll_(filial);

            try
            {
                // A product is selected when it has no stored copy, or its description, weighable
                // flag or active flag changed, or its unit changed while the stored unit is not
                // empty; a stored unit of '' against a live 'KG' is not by itself a change.
                query = $@"select l.es1_cod as l_es1_cod, l.es1_alx as l_es1_alx, l.es1_desc as l_es1_desc, 
                l.es1_codbarra as l_es1_codbarra, l.es1_pesavel as l_es1_pesavel, l.es1_um as l_es1_um, l.es1_qembv as l_es1_qembv, 
                l.es1_ativo as l_es1_ativo, 
                sc.es1_cod as sc_es1_cod, sc.es1_alx as sc_es1_alx, sc.es1_desc as sc_es1_desc, 
                sc.es1_pesavel as sc_es1_pesavel, sc.es1_um as sc_es1_um, sc.es1_ativo as sc_es1_ativo 
                from {tempProdutos} l 
                left join {tempScanntechProd} sc on sc.es1_cod = l.es1_cod and sc.es1_empresa = l.es1_empresa 
                where l.es1_empresa = {filial} and (sc.es1_cod is null or sc.es1_desc <> l.es1_desc 
                or sc.es1_pesavel <> l.es1_pesavel or (sc.es1_um <> '' and sc.es1_um <> l.es1_um) or 
                l.es1_ativo <> sc.es1_ativo) order by l.es1_cod";

                using (var connection = LinearMonitorCommons.DB.DBHelper.ConexaoBD(LinearMonitorCommons.DB.DBHelper.BancoConexao.velrivel))
                {
                    // The reader keeps connBarras busy while BuscaEANS queries on connection,
                    // since a connection with an open reader cannot run a second command.
                    using (var connBarras = LinearMonitorCommons.DB.DBHelper.ConexaoBD(LinearMonitorCommons.DB.DBHelper.BancoConexao.velrivel))
                    {
                        using (var reader = LinearMonitorCommons.DB.DBHelper.RecuperaReader(query, connBarras))
                        {
                            while (reader.Read())
                            {
                                var produto = new ScanntechStockProdutos();

                                produto.id = reader.GetString(reader.GetOrdinal("l_es1_cod"));
                                produto.description = reader.GetString(reader.GetOrdinal("l_es1_desc"));

                                produto.weighted = false;
                                produto.pesavel = "0";
                                // A weighable product with es1_qembv 5 sends unit_weight "5kg";
                                // for any other es1_pesavel value unit_weight stays null and
                                // pesavel is "0".
                                if (reader.GetString(reader.GetOrdinal("l_es1_pesavel")) == "1")
                                {
                                    produto.weighted = true;
                                    produto.pesavel = "1";
                                    produto.unit_weight = reader.GetInt16(reader.GetOrdinal("l_es1_qembv")).ToString() + "kg";
                                }

                                produto.barcodes = ScanntechStockEANS.BuscaEANS(reader.GetString(reader.GetOrdinal("l_es1_cod")), connection);
                                produto.sales_channels = new List<int>() { 1 };

                                produto.ean = reader.GetString(reader.GetOrdinal("l_es1_codbarra"));
                                produto.alx = filial.ToString();
                                produto.ativo = reader.GetInt32(reader.GetOrdinal("l_es1_ativo"));

                                // Positional values for replace into scanntech_produtos, so their
                                // order must match that table's columns; id, filial and alx go in
                                // unquoted and must be numeric text.
                                values.Add($"({produto.id}, {filial}, {produto.alx}, '{Escapar(produto.description)}', " +
                                    "'" + Escapar(produto.ean) + "', " + produto.pesavel + ", '" + Escapar(reader.GetString(reader.GetOrdinal("l_es1_um"))) + "', " +
                                    $"0, 1, {produto.ativo})");

                                // Products with no barcode are not sent, but their rows stay in
                                // values and are written at the next flush, after which later runs
                                // no longer see them as changed.
                                if (produto.barcodes.Count > 0)
                                {
                                    transmissao.Add(produto);
                                }

                                // transmite a cada 800 registros
                                if (transmissao.Count == 800)
                                {
                                    // The 800 limit counts products sent, not rows read, so values
                                    // can hold more rows. Sending comes before the replace: if the
                                    // POST throws, these rows are not recorded and are selected
                                    // again on the next run.
                                    TransmitirProdutos(transmissao, config, filial, overall);

                                    query = "replace into scanntech_produtos values " + string.Join(", ", values);
                                    DBHelper.ExecutaInstrucaoSQL(query, false);

                                    transmissao.Clear();
                                    overall = "false";
                                    values.Clear();

                                    // Pausa de 2 segundos entre transmissões
                                    System.Threading.Thread.Sleep(2000);
                                }
                            }
                        }
                    }
                }

                //transmite produtos restantes
                if (transmissao.Count > 0)
                {
                    // This final flush runs only when at least one barcoded product is still
                    // pending.
                    TransmitirProdutos(transmissao, config, filial, overall);

                    query = "replace into scanntech_produtos values " + string.Join(", ", values);
                    DBHelper.ExecutaInstrucaoSQL(query, false);

                    transmissao.Clear();
                    overall = "false";
                    values.Clear();
                }
            }
            catch (Exception exc)
            {
                DBHelper.TrataErroLog(exc, MethodBase.GetCurrentMethod());
                throw;
            }
            finally
            {
                // The copy table is dropped whether the transfer finished or failed.
                DBHelper.ExecutaInstrucaoSQL("drop table if exists " + tempScanntechProd, false);
            }
        }

        /// <summary>
        /// Returns the JSON literal text used for override_all: "false" when the branch already has
        /// stored products, "true" when the count is zero or no row comes back.
        /// </summary>
        public static string OverAll_(int filial)
        {
            var query = $@"select count(es1_cod) qtde from scanntech_produtos where es1_empresa = {filial}";

            using (var conn = LinearMonitorCommons.DB.DBHelper.ConexaoBD(LinearMonitorCommons.DB.DBHelper.BancoConexao.velrivel))
            {
                using (var reader = LinearMonitorCommons.DB.DBHelper.RecuperaReader(query, conn))
                {
                    if (reader.Read())
                    {
                        if (reader.GetInt64(reader.GetOrdinal("qtde")) > 0)
                            return "false";
                    }
                }
            }

            return "true";
        }


        /// <summary>
        /// The body has the form {"products": [...], "override_all":true}, with overall inserted as
        /// raw text. ContentLength is the UTF-8 byte count, so accented descriptions are sized
        /// correctly. The response body is read and discarded; an error status makes GetResponse
        /// throw WebException, which is logged and rethrown to Transmissao.
        /// </summary>
        public static void TransmitirProdutos(List<ScanntechStockProdutos> envio, ScanntechConfig config, int filial, string overall)
        {
            try
            {
                var url = ApiURL.ScanntechStockUrlProduto(config, filial);

                var json = "{\"products\": " + JsonConvert.SerializeObject(envio) + ", \"override_all\":" + overall + "}";

                HttpWebRequest httpWebRequest = (HttpWebRequest)WebRequest.Create(url);
                httpWebRequest.Method = "POST";
                httpWebRequest.ContentType = "application/json";

                foreach (KeyValuePair<string, string> h in HttpRequest.ScanntechHeaders(config))
                    httpWebRequest.Headers.Add(h.Key, h.Value);

                byte[] byteArray = Encoding.UTF8.GetBytes(json);
                httpWebRequest.ContentLength = byteArray.Length;

                using (Stream dataStream = httpWebRequest.GetRequestStream())
                {
                    dataStream.Write(byteArray, 0, byteArray.Length);
                }

                using (WebResponse response = httpWebRequest.GetResponse())
                {
                    using (Stream dataStream = response.GetResponseStream())
                    {
                        using (StreamReader reader = new StreamReader(dataStream))
                        {
                            reader.ReadToEnd();
                        }
                    }
                }
            }
            catch (Exception e)
            {
                DBHelper.TrataErroLog(e, MethodBase.GetCurrentMethod());
                throw;
            }

        }
    }
}
