/*
 * Sends the nutrition facts of one product to the VipCommerce API and records the remote code it
 * ends up with. Integrar calls RecuperaDados to fill this instance's properties from the local
 * nutrition table and from any earlier sent record. It then serializes the instance and POSTs when
 * no VipCommerce code is known, or PUTs with that code in the route. GravarRegistroEnviado then
 * stores the pairing after a successful response, so the next run takes the PUT path. RecuperaRota
 * and GravarRegistroEnviado read state that RecuperaDados sets, so it must run first.
 */
using MideZo.Model.VipCommerce.Api.RequisicaoHttp;
using LinearMonitorCommons.Model;
using Newtonsoft.Json;
using System;
using System.Data;
using System.Net.Http;
using System.Runtime.Serialization;
using EvneNex.DB;

namespace MideZo.Model.VipCommerce.Api.InfoNutricional
{
    /// <summary>
    /// With DataContract, Json.NET writes only DataMember properties, so the IgnoreDataMember
    /// bookkeeping fields stay out of the request body.
    /// </summary>
    [DataContract]
    public class InfoNutricionalVipCommerce : BaseModel
    {
        /// <summary>
        /// Chooses which endpoint template RecuperaRota formats.
        /// </summary>
        private enum TipoRequisicao
        {
            Post,
            Put
        }

        /// <summary>
        /// This is the key of the row in the sent-records table. It is null when the product was
        /// never recorded, and it is then written as null in the replace.
        /// </summary>
        [IgnoreDataMember]
        public int? Id { get; set; }

        [IgnoreDataMember]
        public string NomeTabelaEnviados { get; set; }

        /// <summary>
        /// This is the record code at VipCommerce. A value of 0 means none is known, which makes
        /// Integrar POST instead of PUT.
        /// </summary>
        [IgnoreDataMember]
        public int CodigoVipCommerce { get; set; }

        [IgnoreDataMember]
        public int CodigoProduto { get; set; }

        /// <summary>
        /// This stays 0 when RecuperaDados finds no nutrition row, and Integrar then sends nothing.
        /// </summary>
        [IgnoreDataMember]
        public int CodigoInformacaoNutricional { get; set; }

        [DataMember(Name = "porcao")]
        public int Porcao { get; set; }

        [DataMember(Name = "unidade")]
        public string Unidade { get; set; }

        [DataMember(Name = "valor_calorico")]
        public decimal ValorCalorico { get; set; }

        [DataMember(Name = "valor_calorico_porcentagem")]
        public decimal ValorCaloricoPorcentagem { get; set; }

        [DataMember(Name = "carboidratos")]
        public decimal Carboidratos { get; set; }

        [DataMember(Name = "carboidratos_porcentagem")]
        public decimal CarboidratosPorcentagem { get; set; }

        [DataMember(Name = "proteinas")]
        public decimal Proteinas { get; set; }

        [DataMember(Name = "proteinas_porcentagem")]
        public decimal ProteinasPorcentagem { get; set; }

        [DataMember(Name = "gorduras_totais")]
        public decimal GordurasTotais { get; set; }

        [DataMember(Name = "gorduras_totais_porcentagem")]
        public decimal GordurasTotaisPorcentagem { get; set; }

        [DataMember(Name = "gorduras_saturadas")]
        public decimal GordurasSaturadas { get; set; }

        [DataMember(Name = "gorduras_saturadas_porcentagem")]
        public decimal GordurasSaturadasPorcentagem { get; set; }

        [DataMember(Name = "gorduras_trans")]
        public decimal GordurasTrans { get; set; }

        [DataMember(Name = "gorduras_trans_porcentagem")]
        public decimal GordurasTransPorcentagem { get; set; }

        [DataMember(Name = "colesterol")]
        public decimal Colesterol { get; set; }

        [DataMember(Name = "colesterol_porcentagem")]
        public decimal ColesterolPorcentagem { get; set; }

        [DataMember(Name = "fibra_alimentar")]
        public decimal FibraAlimentar { get; set; }

        [DataMember(Name = "fibra_alimentar_porcentagem")]
        public decimal FibraAlimentarPorcentagem { get; set; }

        [DataMember(Name = "calcio")]
        public decimal Calcio { get; set; }

        [DataMember(Name = "calcio_porcentagem")]
        public decimal CalcioPorcentagem { get; set; }

        [DataMember(Name = "ferro")]
        public decimal Ferro { get; set; }

        [DataMember(Name = "ferro_porcentagem")]
        public decimal FerroPorcentagem { get; set; }

        [DataMember(Name = "sodio")]
        public decimal Sodio { get; set; }

        [DataMember(Name = "sodio_porcentagem")]
        public decimal SodioPorcentagem { get; set; }

        /// <summary>
        /// The product's code at VipCommerce fills the first placeholder of both route templates.
        /// </summary>
        [IgnoreDataMember]
        public int CodigoProdutoVipCommerce { get; set; }  

        /// <summary>
        /// The constructor only stores the keys. Nothing is read from the database until Integrar
        /// runs.
        /// </summary>
        public InfoNutricionalVipCommerce(int codigoProduto, int codigoProdutoVipCommerce)
        {
            NomeTabela = "infnutricionais";
            NomeTabelaEnviados = "informacoes_nutricionais_enviados_api_vipcommerce";
            CodigoProdutoVipCommerce = codigoProdutoVipCommerce;
            CodigoProduto = codigoProduto;
        }

        private void RecuperaDados()
        {
            try
            {
                // One row per product, because of the GROUP BY. The sent record is matched by the
                // nutrition record code and the product, and codigo_vipcommerce is 0 when
                // nothing was recorded.
                string query = "SELECT b.*, d.id, if(d.codigo_vipcommerce is null, 0, d.codigo_vipcommerce) as codigo_vipcommerce" +
                               $" FROM es1_web a INNER JOIN infnutricionais b ON a.codigo_nutri = b.codigo "+
                               $" LEFT JOIN informacoes_nutricionais_enviados_api_vipcommerce d ON d.codigo_informacao_nutricional = b.codigo AND d.codigo_produto = a.es1_cod" +
                               $" WHERE a.es1_cod = {CodigoProduto}" +
                               $" GROUP BY a.es1_cod";
                // The reader and connection are disposed when the block exits, including when an
                // exception is thrown.
                using (IDbConnection conn = DBHelper.ConexaoBD(BancoConexao.velrivel))
                using (IDataReader dr = DBHelper.RecuperaReader(query, conn))
                {
                    // Only the first row is read. With no row, every property keeps its default,
                    // and CodigoInformacaoNutricional stays 0.
                    if (dr.Read())
                    {
                        // The codigo column comes from b.*, so it is the local nutrition record
                        // code.
                        CodigoInformacaoNutricional = dr.GetInt32(dr.GetOrdinal("codigo"));

                        // Id is null when the LEFT JOIN found no sent record.
                        Id = dr.IsDBNull(dr.GetOrdinal("id")) ? (int?)null : dr.GetInt32(dr.GetOrdinal("id"));
                        CodigoVipCommerce = dr.GetInt32(dr.GetOrdinal("codigo_vipcommerce"));                        

                        Porcao = dr.GetInt32(dr.GetOrdinal("porcao"));
                        // The unit is fixed to "UN" whatever the stored data holds.
                        Unidade = "UN";
                        // calorico is read with GetInt32, as colesterol is below, and both are
                        // stored in decimal properties.
                        ValorCalorico = dr.GetInt32(dr.GetOrdinal("calorico"));
                        // Every percentage field is sent as 0. Only the absolute amounts come from
                        // the table.
                        ValorCaloricoPorcentagem = 0;
                        Carboidratos = dr.GetDecimal(dr.GetOrdinal("carboidratos"));
                        CarboidratosPorcentagem = 0;
                        Proteinas = dr.GetDecimal(dr.GetOrdinal("proteinas"));
                        ProteinasPorcentagem = 0;
                        GordurasTotais = dr.GetDecimal(dr.GetOrdinal("gordtotais"));
                        GordurasTotaisPorcentagem = 0;
                        GordurasSaturadas = dr.GetDecimal(dr.GetOrdinal("gordsat"));
                        GordurasSaturadasPorcentagem = 0;
                        GordurasTrans = dr.GetDecimal(dr.GetOrdinal("trans"));
                        GordurasTransPorcentagem = 0;
                        Colesterol = dr.GetInt32(dr.GetOrdinal("colesterol"));
                        ColesterolPorcentagem = 0;
                        FibraAlimentar = dr.GetDecimal(dr.GetOrdinal("fibra"));
                        FibraAlimentarPorcentagem = 0;
                        Calcio = dr.GetDecimal(dr.GetOrdinal("calcio"));
                        CalcioPorcentagem = 0;
                        Ferro = dr.GetDecimal(dr.GetOrdinal("ferro"));
                        FerroPorcentagem = 0;
                        Sodio = dr.GetDecimal(dr.GetOrdinal("sodio"));
                        SodioPorcentagem = 0;
                    }
                }
            }
            catch
            {
                // This rethrows without wrapping, so callers see the database exception itself.
                throw;
            }
        }

        ///<summary>
        ///Método que monta a rota para salvar ou alterar a informação nutricional no VipCommerce de acordo com o tipo da requisição passado
        ///</summary>
        ///<param name="tipoRequisicao">Você deve informar o tipo desejado para requisição.</param>
        ///<returns>Retorna a rota da requisição</returns>
        private string RecuperaRota(TipoRequisicao tipoRequisicao)
        {
            string requestUri;

            // The Post template takes only the product code. The Put template also takes the
            // nutrition record's VipCommerce code.
            if (tipoRequisicao == TipoRequisicao.Post)
            {
                requestUri = string.Format(EndPoint.POST_INFO_NUTRICIONAL, CodigoProdutoVipCommerce);
            }
            else
            {
                // Integrar calls this branch only when CodigoVipCommerce is non-zero.
                requestUri = string.Format(EndPoint.PUT_INFO_NUTRICIONAL, CodigoProdutoVipCommerce, CodigoVipCommerce);
            }

            return requestUri;
        }

        ///<summary>
        ///Realiza a integração das informações nutricionais dos produtos
        ///</summary>
        ///<returns>Retorna True ao concluir a integração</returns>
        public bool Integrar()
        {
            try
            {
                // The integration object supplies BaseUrl, which is prefixed to every route.
                var integracao = new Integracao(Integracao.IdIntegracao.VipCommerceApi);

                // Fills every property that the following branch, the serialization and the record
                // step depend on.
                RecuperaDados();

                // A value of 0 means the product has no nutrition row. In that case nothing is
                // sent and the method returns true.
                if (CodigoInformacaoNutricional > 0)
                {
                    // The whole instance is serialized, so the fixed unit and the zero percentages
                    // go out with the nutrient amounts.
                    var json = JsonConvert.SerializeObject(this);
                    HttpResponseMessage response;
                    // The query's if() turns a missing sent record into 0, which chooses the POST
                    // branch.
                    if (CodigoVipCommerce == 0)
                    {
                        response = Http.Post(integracao.BaseUrl + RecuperaRota(TipoRequisicao.Post), json);
                    }
                    else
                    {
                        response = Http.Put(integracao.BaseUrl + RecuperaRota(TipoRequisicao.Put), json);
                    }

                    // The method returns whatever GravarRegistroEnviado returns, which the shown
                    // code always sets to true.
                    return GravarRegistroEnviado(response);
                }
                // This also returns true when there was nothing to send.
                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        ///<summary>
        ///Grava o registro na tabela de registro de informacoes nutricionais enviadas
        ///</summary>
        ///<param name="response">resposta da requisição enviada ao VipCommerce</param>
        ///<returns>Retorna True</returns>
        public bool GravarRegistroEnviado(HttpResponseMessage response)
        {
            try
            {
                // A failed response writes nothing and still returns true, so the next run repeats
                // the same POST or PUT.
                if (response.IsSuccessStatusCode)
                {
                    // Only a POST response carries the newly created record. Its body is parsed as
                    // ResponseHttp and Data.Id is taken.
                    if (response.RequestMessage.Method.Method == "POST")
                    {
                        var responseHttp = JsonConvert.DeserializeObject<ResponseHttp>(response.Content.ReadAsStringAsync().Result);
                        // The guard keeps a known code from being overwritten by the parsed id.
                        if (CodigoVipCommerce == 0)
                        {
                            CodigoVipCommerce = responseHttp.Data.Id;
                        }
                    }

                    // Replace overwrites the existing row when Id is known. For example, Id 7,
                    // nutrition 12, product 345 and code 980 give values (7,12,345,980). A null Id
                    // writes a row with no given key.
                    string query = $"replace into {NomeTabelaEnviados} (id, codigo_informacao_nutricional, codigo_produto, codigo_vipcommerce) values (" +
                               $"{(Id.HasValue ? Id.ToString() : "null")}," +
                               $"{CodigoInformacaoNutricional}," +
                               $"{CodigoProduto}," +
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
    }
}
