/*
 * Pushes the price and stock of one product to VipCommerce, one record per configured company that
 * stocks it. The static Integrar gets a list from RecuperaDados, with one instance per company
 * row. For each item it asks the API by GET whether that distribution center already has a record.
 * It POSTs the full JSON when there is none and otherwise PUTs JSON serialized with the param
 * settings. GravarRegistroEnviado then stores the pairing of product, company and remote code.
 * Each list item carries its own routing keys, so RecuperaRota and GravarRegistroEnviado work per
 * item.
 */
using MideZo.Model.VipCommerce.Api.RequisicaoHttp;
using LinearMonitorCommons.Model;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Net.Http;
using System.Runtime.Serialization;
using EvneNex.DB;

namespace MideZo.Model.VipCommerce.Api.PrecoEstoque
{
    /// <summary>
    /// DataContract makes Json.NET serialize only the DataMember properties.
    /// </summary>
    [DataContract]
    public class PrecoEstoqueVipCommerce : BaseModel
    {
        /// <summary>
        /// Selects the route template in RecuperaRota, including the GET lookup.
        /// </summary>
        private enum TipoRequisicao
        {
            Get,
            Put,
            Post
        }

        /// <summary>
        /// The resolver is built with the JSON name maximo_cliente. These settings are applied only
        /// to PUT bodies, and POST bodies use the default settings.
        /// </summary>
        private static readonly JsonSerializerSettings param = new JsonSerializerSettings() { ContractResolver = new IgnorePropertiesResolver(new[] { "maximo_cliente" }) };

        /// <summary>
        /// This is the key of the sent-records row. It is null when the LEFT JOIN found none.
        /// </summary>
        [IgnoreDataMember]
        public int? Id { get; set; }

        [IgnoreDataMember]
        public string NomeTabelaEnviados { get; set; }

        /// <summary>
        /// This is loaded from the sent table but replaced in Integrar by the GET lookup. The
        /// remote answer, not the local record, decides between POST and PUT.
        /// </summary>
        [IgnoreDataMember]
        public int CodigoVipCommerce { get; set; }

        [IgnoreDataMember]
        public int CodigoProduto { get; set; }

        [IgnoreDataMember]
        public int CodigoProdutoVipCommerce { get; set; }

        /// <summary>
        /// The local company code. Together with the product code, it identifies the row written by
        /// GravarRegistroEnviado.
        /// </summary>
        [IgnoreDataMember]
        public int CodigoEmpresa { get; set; }

        /// <summary>
        /// This comes from FilialVipCommerce.RecuperaLoja using the company's emp_cgc value. It
        /// also feeds the GET lookup route.
        /// </summary>
        [DataMember(Name = "centro_distribuicao_id")]
        public long CentroDistribuicaoId { get; set; }

        [DataMember(Name = "preco_base")]
        public decimal PrecoBase { get; set; }

        [DataMember(Name = "estoque")]
        public decimal Estoque { get; set; }

        [DataMember(Name = "estoque_seguranca")]
        public decimal EstoqueSeguranca { get; set; }

        [DataMember(Name = "desativado")]
        public bool Desativado { get; set; }

        /// <summary>
        /// RecuperaDados always sets this to 0.
        /// </summary>
        [DataMember(Name = "maximo_cliente")]
        public int MaximoCliente { get; set; }

        /// <summary>
        /// Only the table names are set here. RecuperaDados fills the rest through an object
        /// initializer.
        /// </summary>
        public PrecoEstoqueVipCommerce()
        {
            NomeTabela = "es1";
            NomeTabelaEnviados = "precos_estoques_enviados_api_vipcommerce";
        }

        private static List<PrecoEstoqueVipCommerce> RecuperaDados(int codigoProduto, int codigoProdutoVipCommerce)
        {
            try
            {
                List<PrecoEstoqueVipCommerce> lstPrecosEstoques = new List<PrecoEstoqueVipCommerce>();

                // GROUP BY gives one row per product and company. Only companies from
                // FilialVipCommerce.RecuperaEmpresasConfiguradas are included. The inner join with
                // produtos_enviados_api_vipcommerce yields nothing for a product never recorded
                // there. estoque_seguranca is qtd_dias times es1_giro, so 10 days at 2.5 gives 25.
                string query = "SELECT a.es1_empresa, d.emp_cgc, a.es1_prvarejo, a.es2_qatu, e.qtd_dias * a.es1_giro AS estoque_seguranca, e.situacao, c.id, if(c.codigo_vipcommerce IS NULL, 0, c.codigo_vipcommerce) AS codigo_vipcommerce" +
                               $" FROM es1 a" +
                               $" INNER JOIN es1_web e ON a.es1_cod = e.es1_cod and a.es1_empresa = e.es1_empresa " +
                               $" INNER JOIN produtos_enviados_api_vipcommerce b ON a.es1_cod = b.codigo_produto" +
                               $" INNER JOIN empresa d ON d.emp_codigo = a.es1_empresa" +
                               $" LEFT JOIN precos_estoques_enviados_api_vipcommerce c ON c.codigo_produto = a.es1_cod AND c.codigo_empresa = a.es1_empresa" +
                               $" WHERE a.es1_cod = {codigoProduto} and a.es1_empresa in ({FilialVipCommerce.RecuperaEmpresasConfiguradas()})" +
                               $" GROUP BY a.es1_cod, a.es1_empresa";
                // The reader and connection are disposed on leaving the block.
                using (IDbConnection conn = DBHelper.ConexaoBD(BancoConexao.velrivel))
                using (IDataReader dr = DBHelper.RecuperaReader(query, conn))
                {
                    while (dr.Read())
                    {
                        // Negative stock values are clamped to 0, so an es2_qatu of -3 is sent as
                        // 0. Desativado is true only when situacao is exactly "I". es1_empresa is
                        // read as Int16 and widened.
                        PrecoEstoqueVipCommerce item = new PrecoEstoqueVipCommerce
                        {
                            Id = dr.IsDBNull(dr.GetOrdinal("id")) ? (int?)null : dr.GetInt32(dr.GetOrdinal("id")),
                            CodigoVipCommerce = dr.GetInt32(dr.GetOrdinal("codigo_vipcommerce")),
                            CentroDistribuicaoId = FilialVipCommerce.RecuperaLoja(dr.GetString(dr.GetOrdinal("emp_cgc"))),
                            PrecoBase = dr.GetDecimal(dr.GetOrdinal("es1_prvarejo")),
                            Estoque = dr.GetDecimal(dr.GetOrdinal("es2_qatu")) < 0 ? 0 : dr.GetDecimal(dr.GetOrdinal("es2_qatu")),
                            EstoqueSeguranca = dr.GetDecimal(dr.GetOrdinal("estoque_seguranca")) < 0 ? 0 : dr.GetDecimal(dr.GetOrdinal("estoque_seguranca")),
                            Desativado = dr.GetString(dr.GetOrdinal("situacao")) == "I" ? true : false,
                            CodigoEmpresa = Convert.ToInt32(dr.GetInt16(dr.GetOrdinal("es1_empresa"))),
                            CodigoProdutoVipCommerce = codigoProdutoVipCommerce,
                            CodigoProduto = codigoProduto,
                            MaximoCliente = 0,
                        };
                        lstPrecosEstoques.Add(item);
                    }
                }
                // The list is empty when no rows match. Integrar then sends nothing and returns
                // true.
                return lstPrecosEstoques;
            }
            catch
            {
                throw;
            }
        }

        ///<summary>
        ///Método que monta a rota para recuperar, salvar ou alterar o preço e estoque no VipCommerce de acordo com o tipo da requisição passado
        ///</summary>
        ///<param name="tipoRequisicao">Você deve informar o tipo desejado para requisição.</param>
        ///<param name="idCentralDistribuicao">ID da central de distribuição, usado na requisição GET.</param>
        ///<returns>Retorna a rota da requisição</returns>
        private string RecuperaRota(TipoRequisicao tipoRequisicao, long idCentralDistribuicao = 0)
        {
            // The empty default survives only for a value outside the three enum members.
            string requestUri = "";

            switch (tipoRequisicao)
            {
                case TipoRequisicao.Get:
                    // GET filters by product and distribution center, which is why the center id
                    // is passed in.
                    requestUri = string.Format(EndPoint.GET_PRECO_ESTOQUE, CodigoProdutoVipCommerce, idCentralDistribuicao);
                    break;
                case TipoRequisicao.Put:
                    // PUT addresses the existing remote record by both product and record code.
                    requestUri = string.Format(EndPoint.PUT_PRECO_ESTOQUE, CodigoProdutoVipCommerce, CodigoVipCommerce);
                    break;
                case TipoRequisicao.Post:
                    // POST needs only the product code, because the record does not exist yet.
                    requestUri = string.Format(EndPoint.POST_PRECO_ESTOQUE, CodigoProdutoVipCommerce);
                    break;
            }

            return requestUri;
        }
        ///<summary>
        ///Realiza a integração de Preco e Estoque dos produtos nas lojas, para os produtos integrados ao VipCommerce
        ///</summary>
        ///<param name="codigoProduto">código do produto</param>
        ///<param name="codigoProdutoVipCommerce">código do produto no VipCommerce</param>
        ///<returns>Retorna True ao concluir a integração</returns>
        public static bool Integrar(int codigoProduto, int codigoProdutoVipCommerce)
        {
            try
            {
                // A single integration object supplies BaseUrl for every request in the loop.
                var integracao = new Integracao(Integracao.IdIntegracao.VipCommerceApi);

                List<PrecoEstoqueVipCommerce> lstPrecosEstoques = RecuperaDados(codigoProduto, codigoProdutoVipCommerce);

                foreach (var precoEstoque in lstPrecosEstoques)
                {
                    string json = "";

                    // The GET runs before every write. If the remote record was deleted, the code
                    // becomes 0 and the item is re-created by POST even when the local table still
                    // holds an old code.
                    precoEstoque.CodigoVipCommerce = precoEstoque.RecuperaCodigoVipCommerce(integracao, precoEstoque.CentroDistribuicaoId);

                    HttpResponseMessage response;
                    // Zero means the lookup found no record for this distribution center.
                    if (precoEstoque.CodigoVipCommerce == 0)
                    {
                        // The POST body uses the default settings, so maximo_cliente is included.
                        json = JsonConvert.SerializeObject(precoEstoque);
                        response = Http.Post(integracao.BaseUrl + precoEstoque.RecuperaRota(TipoRequisicao.Post), json);
                    }
                    else
                    {
                        // The PUT body uses the param settings built with maximo_cliente.
                        json = JsonConvert.SerializeObject(precoEstoque, param);
                        response = Http.Put(integracao.BaseUrl + precoEstoque.RecuperaRota(TipoRequisicao.Put), json);
                    }

                    // The return value is ignored. Items whose response failed are skipped by
                    // GravarRegistroEnviado, and the loop continues.
                    precoEstoque.GravarRegistroEnviado(response);
                }
                // This returns true once every item has been processed. Any exception ends the
                // loop and propagates.
                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        ///<summary>
        ///Grava o registro na tabela de registro dos Preços e Estoques enviados
        ///</summary>
        ///<param name="response">resposta da requisição enviada ao VipCommerce</param>
        ///<returns>Retorna True</returns>
        public bool GravarRegistroEnviado(HttpResponseMessage response)
        {
            try
            {
                // Unsuccessful responses write nothing and still return true.
                if (response.IsSuccessStatusCode)
                {
                    // Only a POST response body is parsed for the new id. After a PUT, the code
                    // found by the GET lookup is kept.
                    if (response.RequestMessage.Method.Method == "POST")
                    {
                        var responseHttp = JsonConvert.DeserializeObject<ResponseHttp>(response.Content.ReadAsStringAsync().Result);
                        // Integrar POSTs only when the code is 0, so after a POST this guard lets
                        // the parsed id in.
                        if (CodigoVipCommerce == 0)
                        {
                            CodigoVipCommerce = responseHttp.Data.Id;
                        }
                    }

                    // Replace overwrites the row with the same Id. For example, Id null, product
                    // 345, company 2 and code 77 give values (null,345,2,77).
                    string query = $"replace into {NomeTabelaEnviados} (id, codigo_produto, codigo_empresa, codigo_vipcommerce) values (" +
                               $"{(Id.HasValue ? Id.ToString() : "null")}," +
                               $"{CodigoProduto},"+ 
                               $"{CodigoEmpresa}," +
                               $"{CodigoVipCommerce})";

                    // ExecutaQuery is inherited from BaseModel.
                    ExecutaQuery(query);
                }
                return true;
            }
            catch (Exception)
            {
                throw;
            }

        }

        ///<summary>
        ///Método que consulta o endpoint de preço e estoque para recuperar o código do VipCommerce.
        ///</summary>
        ///<param name="idCentralDistribuicao">Você deve informar o ID da central de distribuição.</param>
        ///<returns>Retorna o código do VipCommerce, ou 0 quando não houver registro</returns>
        private int RecuperaCodigoVipCommerce(Integracao integracao, long idCentralDistribuicao)
        {
            try
            {
                // The route carries the product and distribution center ids. The body is read
                // synchronously and parsed as ResponseHttpPrecoEstoque.
                HttpResponseMessage response = Http.Get(integracao.BaseUrl + RecuperaRota(TipoRequisicao.Get, idCentralDistribuicao));
                var responsePrecoEstoque = JsonConvert.DeserializeObject<ResponseHttpPrecoEstoque>(response.Content.ReadAsStringAsync().Result);

                // When several records come back, only the first entry's Id is used.
                if (responsePrecoEstoque.Data.Count > 0)
                {
                    return responsePrecoEstoque.Data.First().Id;
                }

                // An empty Data list means there is no remote record, which leads Integrar to
                // POST.
                return 0;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
    }
}
