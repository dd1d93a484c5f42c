/*
 * Sends extra barcodes ("volumes") of already-integrated products to VipCommerce and tracks what
 * was sent. RecuperaPendentes finds, for each product in the product tracking table, a barcode
 * that differs from the main one and was either never sent or was sent with a different sale
 * quantity. Integrar then POSTs or PUTs it under the product's VipCommerce id.
 * GravarRegistroEnviado records the barcode, quantity and VipCommerce id, which stops the same
 * pair from being selected again. Product integration must have run first, or no rows are found.
 */
using MideZo.Model.VipCommerce.Api.RequisicaoHttp;
using LinearMonitorCommons.Model;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Data;
using System.Runtime.Serialization;
using System.Text;
using EvneNex.DB;

namespace MideZo.Model.VipCommerce.Api.Volume
{
    /// <summary>
    /// Only codigo and quantidade are DataMembers, so the request body holds only the barcode and
    /// its quantity.
    /// </summary>
    [DataContract]
    public class VolumeVipCommerce : BaseModel
    {
        [IgnoreDataMember]
        public int? Id { get; set; }
        [IgnoreDataMember]
        public string NomeTabelaEnviados { get; set; }
        [IgnoreDataMember]
        public int CodigoVipCommerce { get; set; }
        [IgnoreDataMember]
        public int CodigoProduto { get; set; }
        [DataMember(Name = "codigo")]
        public string CodigoBarras  { get; set; }
        [DataMember(Name = "quantidade")]
        public int Quantidade { get; set; }
        /// <summary>
        /// VipCommerce id of the parent product, taken from the product tracking table. Both routes
        /// need it.
        /// </summary>
        [IgnoreDataMember]
        public int CodigoProdutoVipCommerce { get; set; }

        /// <summary>
        /// The tracking table name is fixed here and used by GravarRegistroEnviado.
        /// </summary>
        public VolumeVipCommerce()
        {
            base.NomeTabela = "es1a";
            this.NomeTabelaEnviados = "volumes_enviados_api_vipcommerce";
        }

        /// <summary>
        /// The result is empty when every extra barcode is already recorded with its current
        /// quantity.
        /// </summary>
        public static List<VolumeVipCommerce> RecuperaPendentes()
        {
            try
            {
                List<VolumeVipCommerce> volumes = new List<VolumeVipCommerce>();

                // The inner join to produtos_enviados_api_vipcommerce restricts results to
                // products already sent. The WHERE clause drops the main barcode and keeps a
                // barcode with no tracking row, or with a recorded quantity different from
                // es1_qtvenda. GROUP BY es1_cod returns at most one barcode per product in each
                // call.
                string sql = $@"SELECT b.es1_codbarra, b.es1_qtvenda, b.es1_cod, d.codigo_vipcommerce as codigo_produto_vip, e.id, if(e.codigo_vipcommerce is null, 0, e.codigo_vipcommerce) as codigo_vipcommerce
                            FROM es1_web a                            
                            INNER JOIN es1a b ON a.es1_cod = b.es1_cod
                            INNER JOIN es1p c ON b.es1_cod = c.es1_cod
                            INNER JOIN produtos_enviados_api_vipcommerce d ON d.codigo_produto = a.es1_cod
                            LEFT JOIN volumes_enviados_api_vipcommerce e ON a.es1_cod = e.codigo_produto AND e.codigo_barras = b.es1_codbarra
                            WHERE b.es1_codbarra<> c.es1_codbarra AND(e.quantidade IS NULL OR (e.quantidade<> b.es1_qtvenda))
                            GROUP BY a.es1_cod";

                using (var conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    using (var r = DBHelper.RecuperaReader(sql, conexao))
                    {
                        while (r.Read())
                        {
                            VolumeVipCommerce volume = new VolumeVipCommerce();

                            // id and codigo_vipcommerce come from the left join, so a barcode
                            // never sent gets a null Id and a VipCommerce id of 0.
                            volume.Id = r.IsDBNull(r.GetOrdinal("id")) == false ? r.GetInt32(r.GetOrdinal("id")) : (int?)null;
                            volume.CodigoProduto = r.GetInt32(r.GetOrdinal("es1_cod"));
                            volume.CodigoBarras = r.GetString(r.GetOrdinal("es1_codbarra"));
                            // The decimal sale quantity is rounded to an integer half to even, so
                            // 2.5 becomes 2. The tracking row stores this integer, and the query
                            // compares it with the decimal.
                            volume.Quantidade = Convert.ToInt32(r.GetDecimal(r.GetOrdinal("es1_qtvenda")));
                            volume.CodigoProdutoVipCommerce = r.GetInt32(r.GetOrdinal("codigo_produto_vip"));
                            volume.CodigoVipCommerce = r.GetInt32(r.GetOrdinal("codigo_vipcommerce"));

                            volumes.Add(volume);
                        }
                    }
                }

                return volumes;

            }
            catch
            {

                throw;
            }
        }

        /// <summary>
        /// POST nests the volume under the product id, and PUT adds the volume's own VipCommerce
        /// id.
        /// </summary>
        private string RecuperaRota(TipoRequisicao tipoRequisicao)
        {
            string rota;

            if (tipoRequisicao == TipoRequisicao.Post)
            {
                rota = string.Format(EndPoint.POST_VOLUME, this.CodigoProdutoVipCommerce);
            }
            else
            {
                rota = string.Format(EndPoint.PUT_VOLUME, this.CodigoProdutoVipCommerce, this.CodigoVipCommerce);
            }

            return rota;
        }

        /// <summary>
        /// Chooses POST when no VipCommerce id is known and PUT otherwise, then records the result.
        /// </summary>
        public bool Integrar()
        {
            try
            {
                Integracao integracao = new Integracao(Integracao.IdIntegracao.VipCommerceApi);

                string json;
                System.Net.Http.HttpResponseMessage response;

                // The same body serves both methods, because only the two DataMember fields are
                // serialized.
                json = JsonConvert.SerializeObject(this);

                //Verifica se deve atualizar ou criar o volume
                if (this.CodigoVipCommerce == 0)
                {
                    response = Http.Post(integracao.BaseUrl + RecuperaRota(TipoRequisicao.Post), json);
                }
                else
                {
                    response = Http.Put(integracao.BaseUrl + RecuperaRota(TipoRequisicao.Put), json);
                }

                return GravarRegistroEnviado(response);
            }
            catch (Exception)
            {

                throw;
            }
        }

        /// <summary>
        /// On success, takes the new id from a POST response if none is known, then writes the
        /// tracking row. It returns true for every response that reaches the end, and a failed
        /// status only skips the write.
        /// </summary>
        public bool GravarRegistroEnviado(System.Net.Http.HttpResponseMessage response)
        {
            try
            {
                if (response.IsSuccessStatusCode)
                {
                    //Verifica se a requisição foi de post para verificar se deve guardar o código (id) do registro no vipcommerce.
                    if (response.RequestMessage.Method.Method == "POST")
                    {
                        // The body is read synchronously and parsed as ResponseHttp, and Data.Id
                        // becomes this volume's id.
                        ResponseHttp r = Newtonsoft.Json.JsonConvert.DeserializeObject<ResponseHttp>(response.Content.ReadAsStringAsync().Result);

                        //Verifica se o registro do volume já foi guardado em algum momento
                        if (this.CodigoVipCommerce == 0)
                            this.CodigoVipCommerce = r.Data.Id;
                    }

                    // Backslashes are doubled and single quotes are doubled so the barcode fits
                    // inside the quoted SQL literal. For example, a'b\c is written as a''b\\c.
                    string codigoBarras = this.CodigoBarras?.Replace(@"\", @"\\").Replace("'", "''");

                    // REPLACE updates the existing tracking row when Id is known and inserts one
                    // when it is null. Storing the new quantity is what removes this barcode from
                    // the next RecuperaPendentes result.
                    ExecutaQuery($@"replace into {NomeTabelaEnviados} (id, codigo_produto, codigo_barras, quantidade, codigo_vipcommerce) values ({(!this.Id.HasValue ? "null" : this.Id.ToString())}," +
                                                                                                                  $@"{this.CodigoProduto}," +
                                                                                                                  $@"'{codigoBarras}'," +
                                                                                                                  $@"{this.Quantidade}," +
                                                                                                                  $@"{this.CodigoVipCommerce})");
                }

                return true;
            }
            catch (Exception)
            {

                throw;
            }
        }

        /// <summary>
        /// Local choice of HTTP method for RecuperaRota. It is independent of the product class's
        /// TipoRequisicao.
        /// </summary>
        private enum TipoRequisicao
        {
            Post,
            Put
        }
    }
}
