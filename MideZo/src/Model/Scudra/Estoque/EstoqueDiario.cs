using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using System.Data.Odbc;
using System.Runtime.Serialization;

namespace MideZo.Model.Scudra.Estoque
{
    using Newtonsoft.Json;
    using System;
    using System.Collections.Generic;
    using System.Data.Odbc;
    using System.Linq;
    using System.Net.Http;
    using EvneNex.DB;
    using DBHelper = EvneNex.DB.DBHelper;

    using System.Net;
    using LinearMonitorCommons;
    using LinearMonitorCommons.DB;
    using static LinearMonitorCommons.Model.BaseModel;
    using MideZo.Model;

    [DataContract]
    public class Item
    {
        [DataMember(Name = "quant")]
        public decimal Quant { get; set; }
        [DataMember(Name = "sku")]
        public int Sku { get; set; }
        [DataMember(Name = "storage_facility_id")]
        public long StorageFacilityId { get; set; }
        [DataMember(Name = "storage_facility_type")]
        public string StorageFacilityType { get; set; }
        /// <summary>
        /// RegistrarEnvio parses this text back with DateTime.Parse, so Helper's format must be
        /// parseable under the current culture.
        /// </summary>
        [DataMember(Name = "summary_date")]
        public string SummaryDate { get; set; }
    }

    [DataContract]
    public class EstoqueDiario
    {
        /// <summary>
        /// Entity code used both for the route lookup and for LogHttp.
        /// </summary>
        private const int ENTIDADE = 10;
        
        [DataMember(Name = "items")]
        public IList<Item> Items { get; set; }

        public EstoqueDiario()
        {
            // Items starts empty, so Add works at once and an empty batch serializes as an empty
            // list.
            this.Items = new List<Item>();
        }

        public static long RecuperaUltimoItemEnviadoParaScudra(DateTime data, long codigoEmpresa)
        {
            try
            {
                using (var conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    using (var reader = DBHelper.RecuperaReader(string.Format(@"select ultimo_codigo_enviado
                                                                                from estoques_enviados_scudra
                                                                                where data_envio = '{0}' and codigo_empresa = {1} and enviado_com_sucesso = {2}", Helper.FormataData(data, Helper.TipoUsoData.DATA), codigoEmpresa, 1), conexao))
                    if (reader.Read())
                        return reader.GetInt32(0);
                    else
                        return 0;
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        public static void RegistrarEnvio(Item item, HttpResponseMessage response)
        {
            try
            {
                // MySQL REPLACE deletes any row that clashes on a unique key and then inserts this
                // one, so the table keeps the newest outcome instead of adding a second row.
                ExecutaQuery(string.Format(@"replace into estoques_enviados_scudra (data_envio, ultimo_codigo_enviado, codigo_empresa, enviado_com_sucesso, retorno_servidor) values 
                                            ('{0}',
                                             {1},
                                             {2},
                                             {3},
                                             '{4}')" ,Helper.FormataData(DateTime.Parse(item.SummaryDate), Helper.TipoUsoData.DATA),
                                                       item.Sku,
                                                       item.StorageFacilityId,
                                                       (response.IsSuccessStatusCode ? 1 : 0),
                                                       response.Content.ReadAsStringAsync().Result.Replace("\\", "\\\\").Replace("'", "|")
                                                      ));
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Returns at most quantidadeProdutos items. When no codes remain, the list is empty and
        /// codigoInicial is left as it was.
        /// </summary>
        public static EstoqueDiario TodosPorEmpresa(Empresa empresa, ref long codigoInicial, int quantidadeProdutos, DateTime data)
        {
            Item item = null;
            // By default the quantity is the current value held in es1, under alias a.
            string colunaQuantidade = "select a.es1_cod, a.es2_qatu";

            EstoqueDiario estoqueDiario = new EstoqueDiario();

            try
            {
                string query = " from es1 a";
                query += " inner join es1a b on a.es1_cod = b.es1_cod";
                query += " inner join es1p c on a.es1_cod = c.es1_cod";

                // Only dates before today switch to history. Today or a later date reads current
                // stock.
                if (data < DateTime.Now.Date)
                {
                    // The table name is diario followed by a two-digit month and the year's last
                    // two digits (MMYY). The join keeps only rows for that exact day.
                    query += string.Format(" inner join diario{0} d on d.es1_cod = a.es1_cod and d.es1_empresa = a.es1_empresa and data = '{1}'", data.Month.ToString("D2") + data.Year.ToString().Substring(2), Helper.FormataData(data, Helper.TipoUsoData.DATA));
                    // For past dates the quantity is taken from the daily table d instead of a.
                    colunaQuantidade = "select d.es1_cod, d.es2_qatu";
                }

                // Keyset paging: with cursor 500 and a limit of 100, the query returns the next
                // 100 active codes above 500 in ascending order.
                query += string.Format(" where a.es1_ativo = 1 and a.es1_empresa = {0} and a.es1_cod > {1}", empresa.Codigo, codigoInicial);
                // Collapses the extra rows the joins can produce, so each code appears once.
                query += " group by a.es1_cod";
                query += " order by a.es1_cod";
                query += string.Format(" limit {0}", quantidadeProdutos);

                // The SELECT prefix is added last because the date check decides which table the
                // quantity comes from.
                query = colunaQuantidade + query;

                using (var conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    using (var reader = EvneNex.DB.DBHelper.RecuperaReader(query, conexao, 0))
                        while (reader.Read())
                        {
                            item = new Item()
                            {
                                Quant = reader.GetDecimal(reader.GetOrdinal("es2_qatu")),
                                Sku = reader.GetInt32(reader.GetOrdinal("es1_cod")),
                                StorageFacilityId = empresa.Codigo,
                                StorageFacilityType = "store",
                                SummaryDate = Helper.FormataData(data, Helper.TipoUsoData.DATA)
                            };

                            estoqueDiario.Items.Add(item);

                            // Rows arrive in ascending order, so after the loop the cursor holds
                            // the highest code read, and the next call starts just above it.
                            codigoInicial = item.Sku;
                        }
                }
            }
            catch (Exception)
            {
                throw;
            }

            return estoqueDiario;
        }

        /// <summary>
        /// Serializes the whole batch through BaseModel.ToJson and PUTs it to the base URL plus the
        /// route for ENTIDADE. The response is returned so the caller can pass it to
        /// RegistrarEnvio.
        /// </summary>
        public HttpResponseMessage Integrar()
        {
            try
            {
                string jsonRequest = LinearMonitorCommons.Model.BaseModel.ToJson(this);
                var response = Http.Put(string.Format("{0}{1}", Http.BaseUrl, Scudra.EndPoint.RecuperaRota(ENTIDADE)),  jsonRequest);

                // The request and response are logged before returning, whatever the status code.
                LogHttp.RegistrarLogEnvio(response, jsonRequest, ENTIDADE);

                return response;
            }
            catch (Exception)
            {
                throw;
            }
        }
    }
}
