/*
 * Sends one branch's product package definitions to a remote packages API in batches, and records
 * the sent quantity in scanntech_produtos. Transmissao snapshots the branch's scanntech_produtos
 * rows into a temp table. It then selects products that are unsent, have no recorded quantity or
 * have a changed description, and builds one package per product whose content is the product
 * itself. Every 800 packages it calls TransmitirEmbalagens, runs the queued updates and pauses; a
 * final partial batch follows the loop. TransmitirEmbalagens wraps the list in a packages object
 * and POSTs it.
 */
using System;
using System.Data;
using System.Linq;
using System.Collections.Generic;
using System.Text;
using System.Reflection;
using System.Runtime.Serialization;
using LinearMonitorCommons.DB;
using Newtonsoft.Json;
using System.Net;
using System.IO;
using MideZo.Modules.Tarefas;
using System.Threading;

namespace MideZo.Model.Scanntech
{
    /// <summary>
    /// Only the "id" member is serialized.
    /// </summary>
    [DataContract]
    public class ScanntechStockEmbalagensExcluir
    {
        [DataMember(Name = "id")]
        public string? id { get; set; }
    }

    [DataContract]
    public class ScanntechStockEmbalagens
    {
        [DataMember(Name = "product_id")]
        public string? product_id { get; set; }
        [DataMember(Name = "product_barcode")]
        public string? product_barcode { get; set; }
        [DataMember(Name = "product_description")]
        public string? product_description { get; set; }
        [DataMember(Name = "content_product_id")]
        public string? content_product_id { get; set; }
        [DataMember(Name = "content_product_barcode")]
        public string? content_product_barcode { get; set; }
        [DataMember(Name = "content_product_description")]
        public string? content_product_description { get; set; }
        [DataMember(Name = "content_quantity")]
        public double content_quantity { get; set; }

        public static void Transmissao(string tempProdutos, int filial, ScanntechConfig config)
        {
            var consulta = "";
            // The query reads this branch-only copy while the batch updates inside the loop
            // rewrite scanntech_produtos, so the open reader never scans rows being updated.
            var scannProdutos = DBHelper.RetornaNomeTabelaTemporaria("scannProd");
            EvneNex.DB.DBHelper.ExecutaInstrucaoSQL($"create table {scannProdutos} like scanntech_produtos");

            EvneNex.DB.DBHelper.ExecutaInstrucaoSQL($@"insert into {scannProdutos} 
            select * from scanntech_produtos where es1_empresa = {filial}");

            var envio = new List<ScanntechStockEmbalagens>();
            var updates = new List<string>();

            try
            {
                // The inner join with es1a keeps only products that have an active package row.
                // Group by es1_cod collapses products with several such rows to one, taking the
                // es1a values from one of them.
                consulta = $@"select l.es1_cod as l_es1_cod, l.es1_desc as l_es1_desc, l.es1_ativo as l_es1_ativo, 
                l.es1_codbarra as l_es1_codbarra, es1a.es1_qtvenda as l_es1_qtvenda, 
                es1a.es1_descembalagem as desc_emb, es1a.es1a_ativo as l_es1a_ativo, 
                sc.es1_cod as sc_es1_cod, sc.es1_desc as sc_es1_desc, sc.es1_codbarra as sc_es1_codbarra, 
                sc.es1_qembv as sc_es1_qembv 
                from {tempProdutos} l 
                inner join es1a on es1a.es1_cod = l.es1_cod and es1a.es1a_ativo = 1 
                left join {scannProdutos} sc on sc.es1_cod = l.es1_cod and sc.es1_empresa = l.es1_empresa 
                where l.es1_empresa = {filial} and (sc.es1_cod is null or sc.es1_qembv = 0 or 
                sc.es1_desc <> l.es1_desc) group by l.es1_cod order by l.es1_cod";
                using (var conexao = DBHelper.ConexaoBD(DBHelper.BancoConexao.velrivel))
                using (var reader = DBHelper.RecuperaReader(consulta, conexao!))
                {
                    while (reader.Read())
                    {
                        var embalagem = new ScanntechStockEmbalagens();
                        embalagem.product_id = reader.GetString(reader.GetOrdinal("l_es1_cod"));
                        embalagem.product_barcode = reader.GetString(reader.GetOrdinal("l_es1_codbarra"));
                        embalagem.product_description = reader.GetString(reader.GetOrdinal("l_es1_desc"));
                        // Product and content are the same item, so the package differs from the
                        // product only by quantity and description.
                        embalagem.content_product_id = reader.GetString(reader.GetOrdinal("l_es1_cod"));
                        embalagem.content_product_barcode = reader.GetString(reader.GetOrdinal("l_es1_codbarra"));
                        embalagem.content_product_description = reader.GetString(reader.GetOrdinal("desc_emb"));
                        if (embalagem.content_product_description.Equals(""))
                            embalagem.content_product_description = reader.GetString(reader.GetOrdinal("l_es1_desc"));
                        embalagem.content_quantity = reader.GetDouble(reader.GetOrdinal("l_es1_qtvenda"));

                        // Rows without a barcode are not sent, but their quantity update is still
                        // queued below.
                        if (embalagem.product_barcode != "")
                            envio.Add(embalagem);

                        // InvariantCulture keeps a decimal point in the SQL: 1.5 is written as 1.5
                        // even where the current culture would give 1,5.
                        updates.Add($@"update scanntech_produtos set es1_qembv = {embalagem.content_quantity.ToString(System.Globalization.CultureInfo.InvariantCulture)} 
                        where es1_cod = {embalagem.product_id} and es1_empresa = {filial}");

                        // A batch closes only on the number of packages to send, and its updates
                        // run only after the POST has returned.
                        if (envio.Count == 800)
                        {
                            TransmitirEmbalagens(envio, config, filial);
                            consulta = String.Join("; ", updates);
                            EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(consulta);
                            envio.Clear();
                            updates.Clear();
                            // Two-second pause between full batches; the final batch below has
                            // none.
                            Thread.Sleep(2000);
                        }
                    }
                }

                // The final partial batch and its updates run only when at least one package is
                // pending.
                if (envio.Count > 0)
                {
                    TransmitirEmbalagens(envio, config, filial);
                    consulta = String.Join("; ", updates);
                    EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(consulta);
                    envio.Clear();
                    updates.Clear();
                }

            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
            finally
            {
                // Dropped in finally so the snapshot goes away after success and after failure.
                EvneNex.DB.DBHelper.ExecutaInstrucaoSQL("drop table if exists " + scannProdutos);
            }
        }

        public static void TransmitirEmbalagens(List<ScanntechStockEmbalagens> envio, ScanntechConfig config, int filial)
        {
            try
            {
                var url = ApiURL.ScanntechStockUrlEmbalagens(config, filial);

                // Payload shape is {"packages": [...]}, with each element keyed by its DataMember
                // names.
                var dados = "{\"packages\": " + JsonConvert.SerializeObject(envio) + "}";

                HttpWebRequest request = (HttpWebRequest)WebRequest.Create(url);
                request.Method = "POST";
                request.ContentType = "application/json";

                foreach (var param in HttpRequest.ScanntechHeaders(config))
                    request.Headers.Add(param.Key, param.Value);

                var bytes = Encoding.UTF8.GetBytes(dados);

                // ContentLength is the UTF-8 byte count, not the string length; for example, "ç"
                // counts as 2.
                request.ContentLength = bytes.Length;

                using (Stream stream = request.GetRequestStream())
                    stream.Write(bytes, 0, bytes.Length);

                // The response body is read to the end and discarded. A non-success status makes
                // GetResponse throw a WebException, which is logged and rethrown, so Transmissao
                // stops before running that batch's updates.
                using (WebResponse response = request.GetResponse())
                using (Stream stream = response.GetResponseStream())
                using (StreamReader reader = new StreamReader(stream))
                    reader.ReadToEnd();
            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }
    }
}
