/*
 * Reads one company's sales for one day from the monthly sale log table and sends them to the
 * remote API in a single PUT. TodasPorEmpresa queries the item rows ordered by cupom and folds
 * consecutive rows with the same cupom into one VendaScudra with its ItemVendaScudra lines. The
 * sales are collected in a ListaVenda. Integrar serialises that list, sends it to the route of
 * entity 9, logs the exchange, and throws when the API rejects it.
 */
namespace MideZo.Model.Scudra.Venda
{
    using System;
    using System.Collections.Generic;
    using System.Data;
    using MideZo.Model.Scudra;
    using LinearMonitorCommons;
    using LinearMonitorCommons.Model;
    using Newtonsoft.Json;
    using Newtonsoft.Json.Linq;
    using System.Linq;
    using System.Net.Http;
    using System.Runtime.Serialization;
    using System.Web.Http;
    using EvneNex.DB;
    using EvneNex.DTO;
    using static EvneNex.Repositorio;

    [DataContract(Name = "items")]
    public class VendaScudra
    {
        /// <summary>
        /// Entity id whose scudra_entidades route receives the sales PUT; the same id is stored in
        /// the HTTP log.
        /// </summary>
        private static readonly int ENTIDADE = 9;
        [DataMember(Name = "cash_register_id")]
        public int CashRegisterId { get; set; }

        [DataMember(Name = "cpf_or_cnpj")]
        public string CpfOrCnpj { get; set; }

        [DataMember(Name = "created_on")]
        public string CreatedOn { get; set; }

        [DataMember(Name = "items")]
        public IList<ItemVendaScudra> Items { get; set; }

        [DataMember(Name = "phone_number")]
        public string PhoneNumber { get; set; }

        [DataMember(Name = "store_id")]
        public long StoreId { get; set; }

        [DataMember(Name = "ticket_id")]
        public int TicketId { get; set; }

        [DataMember(Name = "ticket_type")]
        public string TicketType { get; set; }


        public VendaScudra()
        {
            this.Items = new List<ItemVendaScudra>();
        }

        public static ListaVenda TodasPorEmpresa(Empresa empresa, DateTime data)
        {
            ListaVenda listaVendas = new ListaVenda();

            VendaScudra venda = null;
            ItemVendaScudra itemVenda = null;

            try
            {
                // Monthly table name: company code in three digits, two-digit month, then the last
                // two digits of the year. Company 7 in month 3 gives log007venda03 followed by the
                // year's two digits.
                string nomeTabela = $"log{empresa.Codigo.ToString("D3")}venda{data.Month.ToString("D2")}{data.Year.ToString().Substring(2)}";
                // A month with no table yields an empty list instead of a query error.
                if (!BaseModel.TabelaExiste(nomeTabela))
                {
                    return listaVendas;
                }

                // created_on joins date and time as date, T, time and a .000Z suffix. cpf_cnpj
                // takes cg1_cpf when cg1_tipopessoa is F and cg1_cgc otherwise.
                string query = $"select a.caixa, if(b.cg1_tipopessoa = 'F', b.cg1_cpf, b.cg1_cgc) as cpf_cnpj, concat(a.data, 'T', a.hora, '.000Z') as data_criacao, a.promo, a.quant, a.codprod, a.prunit, b.cg1_fone, a.cupom";
                // Holds the cupom of the previous row; it also selects which where clause is built
                // below.
                string cupomReferencia = "";

                query += $" from {nomeTabela} a";
                // The left join keeps sales without a registered customer, whose customer fields
                // come back NULL and become empty strings.
                query += $" left join cg1 b on a.codcli = b.cg1_cod";

                if (String.IsNullOrEmpty(cupomReferencia))
                {
                    // Only tipo 1 rows of the requested day are taken.
                    query += $" where tipo = 1 and data = '{Helper.FormataData(data, Helper.TipoData.DATA_AMERICANA)}'";
                }
                else
                {
                    query += $" where tipo = 1 and data = '{Helper.FormataData(data, Helper.TipoData.DATA_AMERICANA)}' and cupom > {cupomReferencia}";
                }

                // Ordering by cupom puts all items of one receipt next to each other, which the
                // grouping loop depends on.
                query += $" order by cupom";

                using (IDbConnection conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
                using (IDataReader dataReader = DBHelper.RecuperaReader(query, conexao))
                {
                    while (dataReader.Read())
                    {
                        // A new cupom closes the sale being built and opens another. Rows with
                        // cupom 10, 10, 11 give one sale with two items and one with a single
                        // item, the second added after the loop.
                        if (cupomReferencia != dataReader.GetString(dataReader.GetOrdinal("cupom")))
                        {
                            if (venda != null)
                            {
                                listaVendas.Items.Add(venda);
                            }

                            venda = new VendaScudra
                            {
                                CashRegisterId = Int32.Parse(dataReader.GetString(dataReader.GetOrdinal("caixa"))),
                                CpfOrCnpj = dataReader.IsDBNull(dataReader.GetOrdinal("cpf_cnpj")) ? "" : dataReader.GetString(dataReader.GetOrdinal("cpf_cnpj")),
                                CreatedOn = dataReader.IsDBNull(dataReader.GetOrdinal("data_criacao")) ? "" : dataReader.GetString(dataReader.GetOrdinal("data_criacao")),
                                StoreId = empresa.Codigo,
                                TicketType = "electronic_invoice",
                                TicketId = Int32.Parse(dataReader.GetString(dataReader.GetOrdinal("cupom"))),
                                PhoneNumber = dataReader.IsDBNull(dataReader.GetOrdinal("cg1_fone")) ? "" : dataReader.GetString(dataReader.GetOrdinal("cg1_fone")),
                            };
                        }

                        // promo is read as a 64-bit integer and counts as a promotion when it is
                        // above zero.
                        itemVenda = new ItemVendaScudra
                        {
                            Promo = dataReader.GetInt64(dataReader.GetOrdinal("promo")) > 0,
                            Quant = dataReader.GetDecimal(dataReader.GetOrdinal("quant")),
                            Sku = dataReader.GetInt32(dataReader.GetOrdinal("codprod")),
                            UnitPrice = dataReader.GetDecimal(dataReader.GetOrdinal("prunit")),
                        };

                        venda.Items.Add(itemVenda);

                        cupomReferencia = dataReader.GetString(dataReader.GetOrdinal("cupom"));
                    }
                }

                // The last sale is never closed inside the loop, so it is added here.
                if (venda != null)
                {
                    listaVendas.Items.Add(venda);
                }
            }
            catch (Exception)
            {
                throw;
            }

            return listaVendas;
        }

        /// <summary>
        /// Sends all sales in the list in one PUT to the route of entity 9.
        /// </summary>
        public static void Integrar(ListaVenda vendas)
        {
            // An empty list returns before the try, so no request is made and ApagarLogs does not
            // run.
            if (vendas.Items.Count() == 0)
            {
                return;
            }

            try
            {
                string json = BaseModel.ToJson(vendas);
                string url = $"{Http.BaseUrl}{EndPoint.RecuperaRota(ENTIDADE)}";
                HttpResponseMessage response = Http.Put(url, json);

                // The exchange is logged before the status check, so rejected sends are recorded
                // too.
                LogHttp.RegistrarLogEnvio(response, json, ENTIDADE);

                if (!response.IsSuccessStatusCode)
                {
                    // A rejected send surfaces as an exception carrying the response body.
                    throw new Exception(response.Content.ReadAsStringAsync().Result);
                }
            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                // Old HTTP logs are pruned after every attempt that gets this far, successful or
                // not.
                LogHttp.ApagarLogs();
            }
        }
    }
}
