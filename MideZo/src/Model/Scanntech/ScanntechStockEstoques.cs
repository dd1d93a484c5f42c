/*
 * Sends one branch's stock levels for a given day to a remote stock API and records that the day
 * was sent. Transmissao copies the branch's rows for that day from the monthly daily table into a
 * temp table. It joins them with the caller's product temp table and turns each row into a stock
 * entry on sales channel 1. Entries go out through TransmitirEstoques in batches of 800, pausing
 * after each full batch. Only after every batch succeeds is the branch and day written to
 * scanntech_estoques.
 */
using System;
using System.Data;
using System.Linq;
using System.Collections.Generic;
using System.Text;
using System.Reflection;
using System.Runtime.Serialization;
using MideZo.Modules.Tarefas;
using LinearMonitorCommons.DB;
using static LinearMonitorCommons.Helper;
using Newtonsoft.Json;
using System.Net;
using System.IO;
using System.Threading;

namespace MideZo.Model.Scanntech
{
    [DataContract]
    public class ScanntechStockEstoques
    {
        [DataMember(Name = "product_id")]
        public string? product_id { get; set; }
        [DataMember(Name = "product_barcode")]
        public string? product_barcode { get; set; }
        [DataMember(Name = "product_description")]
        public string? product_description { get; set; }
        [DataMember(Name = "sales_channel_id")]
        public int sales_channel_id { get; set; }
        [DataMember(Name = "sales_channel_description")]
        public string? sales_channel_description { get; set; }
        [DataMember(Name = "date")]
        public DateTime data_stock { get; set; }
        [DataMember(Name = "quantity")]
        public double quantity { get; set; }
        [DataMember(Name = "last_purchase_date")]
        public DateTime last_purchase_date { get; set; }

        public static void Transmissao(string tempProdutos, int filial, ScanntechConfig config, DateTime dia)
        {
            var consulta = "";
            // The monthly table name is built from the month and a two-digit year; for example, 15
            // March 2024 gives diario0324.
            var nomeTabelaDiario = "diario" + $"{dia.Month:00}" + dia.Year.ToString().Substring(2, 2);
            var tabelaDiario = DBHelper.RetornaNomeTabelaTemporaria("scannDiario");

            // Creating with like keeps the monthly table's column layout, so select * fills the
            // copy directly.
            EvneNex.DB.DBHelper.ExecutaInstrucaoSQL($"create table {tabelaDiario} like {nomeTabelaDiario}");

            EvneNex.DB.DBHelper.ExecutaInstrucaoSQL($@"insert into {tabelaDiario} 
            select * from {nomeTabelaDiario} where es1_empresa = {filial} and data = '{FormataData(dia, 0)}'");
            
            var estoques = new List<ScanntechStockEstoques>();

            try
            {
                // The inner join drops products with no daily row for that day, and a null
                // last-sale date becomes the current time.
                consulta = $@"select l.es1_cod, l.es1_desc, l.es1_codbarra, 
                coalesce(l.es1_ultvenda, current_timestamp()) as l_es1_ultvenda, d.data, d.es2_qatu 
                from {tempProdutos} l 
                inner join {tabelaDiario} d on d.es1_cod = l.es1_cod and d.es1_empresa = l.es1_empresa 
                where l.es1_empresa = {filial} and d.data = '{FormataData(dia, 0)}' 
                order by l.es1_cod";

                using (var conexao = DBHelper.ConexaoBD(DBHelper.BancoConexao.velrivel))
                using (var tbConsulta = new EvneNex.DB.DBHelper().RecuperaDataTable(consulta, conexao!))
                {
                    foreach (DataRow reader in tbConsulta.Rows)
                    {
                        ScanntechStockEstoques estoque = new ScanntechStockEstoques();
                        estoque.product_id = reader["es1_cod"].ToString();
                        estoque.product_barcode = reader["es1_codbarra"].ToString()!;
                        estoque.product_description = reader["es1_desc"].ToString();
                        estoque.sales_channel_id = 1;
                        estoque.sales_channel_description = "Venda na loja";
                        // Values make a round trip through ToString and Parse, both using the
                        // current culture.
                        estoque.data_stock = DateTime.Parse(reader["data"].ToString()!);
                        estoque.quantity = double.Parse(reader["es2_qatu"].ToString()!);
                        estoque.last_purchase_date = DateTime.Parse(reader["l_es1_ultvenda"].ToString()!);
                        // Caps the date at the stock day. For example, a row for 10 March whose
                        // last sale is null gets the current time from coalesce, say 12 March, and
                        // is cut back to 10 March.
                        if (estoque.last_purchase_date > dia)
                            estoque.last_purchase_date = dia;

                        estoques.Add(estoque);

                        // Here the pause comes before the list is cleared; in either order the
                        // next batch starts empty.
                        if (estoques.Count == 800)
                        {
                            TransmitirEstoques(estoques, config, filial);
                            Thread.Sleep(2000);
                            estoques.Clear();
                        }
                    }
                }

                if (estoques.Count > 0)
                {
                    TransmitirEstoques(estoques, config, filial);
                    estoques.Clear();
                }

                // Reached only if every batch was posted. replace into lets a day that is sent
                // again overwrite its row instead of failing on a duplicate key.
                consulta = $@"replace into scanntech_estoques values 
                    ({filial}, '{FormataData(dia, 0)}')";
                EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(consulta);
            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
            finally
            {
                // Runs after success and after failure, so the daily copy never outlives the call.
                EvneNex.DB.DBHelper.ExecutaInstrucaoSQL("drop table if exists " + tabelaDiario);
            }
        }

        public static void TransmitirEstoques(List<ScanntechStockEstoques> envio, ScanntechConfig config, int filial)
        {
            try
            {
                var url = ApiURL.ScanntechStockUrlEstoques(config, filial);

                // Payload shape is {"stock": [...]}. DateTime members use Newtonsoft's default ISO
                // 8601 format.
                var dados = "{\"stock\": " + JsonConvert.SerializeObject(envio) + "}";

                HttpWebRequest request = (HttpWebRequest)WebRequest.Create(url);
                request.Method = "POST";
                request.ContentType = "application/json";

                foreach (var param in HttpRequest.ScanntechHeaders(config))
                    request.Headers.Add(param.Key, param.Value);

                var bytes = Encoding.UTF8.GetBytes(dados);

                request.ContentLength = bytes.Length;

                using (Stream stream = request.GetRequestStream())
                    stream.Write(bytes, 0, bytes.Length);

                // A non-success status throws from GetResponse, so Transmissao stops before
                // scanntech_estoques is written.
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
