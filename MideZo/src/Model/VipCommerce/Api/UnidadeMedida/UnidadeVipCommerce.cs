/*
 * Syncs measurement units from the local unit table to the remote API, matching them by
 * abbreviation. RecuperaPendentes lists units that have no sent record or whose description
 * changed. Integrar sends one unit, by POST when CodigoVipCommerce is 0 and by PUT otherwise, and
 * GravarRegistroEnviado stores the remote code in the sent table. RecuperaCodigoVipCommerce then
 * maps an abbreviation to that stored code.
 */
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Runtime.Serialization;
using MideZo.Model.VipCommerce.Api.RequisicaoHttp;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using Newtonsoft.Json;
using EvneNex.DB;

namespace MideZo.Model.VipCommerce.Api.UnidadeMedida
{
    [DataContractAttribute]
    public class UnidadeVipCommerce: BaseModel
    {
        private enum TipoRequisicao
        {
            Post,
            Put
        }

        [IgnoreDataMember]
        public int? Id { get; set; }
        
        /// <summary>
        /// Sigla and Descricao are the only members with data-member names, and the others are
        /// marked to be ignored, so the JSON body carries just sigla and descricao.
        /// </summary>
        [DataMember(Name = "sigla")]
        public string Sigla { get; set; }

        [DataMember(Name = "descricao")] 
        public string Descricao { get; set; }

        /// <summary>
        /// 0 means the unit has not been created remotely yet.
        /// </summary>
        [IgnoreDataMember] 
        public int CodigoVipCommerce { get; set; }

        [IgnoreDataMember]
        public string NomeTabelaEnviados { get; set; }

        public UnidadeVipCommerce()
        { 
            NomeTabela = "st_um";
            NomeTabelaEnviados = "unidades_enviados_api_vipcommerce";
        }
        public static List<UnidadeVipCommerce> RecuperaPendentes()
        {
            try
            {
                List<UnidadeVipCommerce> unidadeVipCommerces = new List<UnidadeVipCommerce>();
                // Units are matched to sent records by abbreviation, not by a numeric code. Unlike
                // the catalogue classes, only the description is compared, so a unit is sent again
                // only when it has no sent record or its text changed.
                string strSql = "SELECT b.id, a.tab_cod, a.tab_desc, if(b.codigo_vipcommerce is null, 0, b.codigo_vipcommerce) as codigo_vipcommerce FROM st_um a " +
                                "LEFT JOIN unidades_enviados_api_vipcommerce b ON a.tab_cod = b.sigla " +
                                "WHERE b.id IS NULL OR(a.tab_desc<> b.descricao)";
                using (var conn = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    using (var rs = DBHelper.RecuperaReader(strSql, conn))
                    {
                        while (rs.Read())
                        {
                            var unidade = new UnidadeVipCommerce()
                            {
                                Id = rs.IsDBNull(rs.GetOrdinal("id"))
                                    ? (int?)null
                                    : rs.GetInt32(rs.GetOrdinal("id")),
                                Sigla = rs.GetString(rs.GetOrdinal("tab_cod")),
                                Descricao = rs.GetString(rs.GetOrdinal("tab_desc")),
                                CodigoVipCommerce = rs.GetInt32(rs.GetOrdinal("codigo_vipcommerce"))
                            };
                            unidadeVipCommerces.Add(unidade);
                        }
                    }
                }
                return unidadeVipCommerces;
            }
            catch
            {
                throw;
            }
        }

        private string RecuperaRota(TipoRequisicao tipoRequisicao)
        {
            string rota;
            if (tipoRequisicao == TipoRequisicao.Post)
            {
                rota = EndPoint.POST_UNIDADE;
            }
            else
            {
                // With CodigoVipCommerce 6 this gives importacao/unidades/6.
                rota = String.Format(EndPoint.PUT_UNIDADE, CodigoVipCommerce);
            }
            return rota;
        }

        public bool Integrar()
        {
            try
            {
                var integracao = new Integracao(Integracao.IdIntegracao.VipCommerceApi);
                string json = JsonConvert.SerializeObject(this);

                var response = CodigoVipCommerce == 0 ? Http.Post(integracao.BaseUrl + RecuperaRota(TipoRequisicao.Post), json) : 
                    Http.Put(integracao.BaseUrl + RecuperaRota(TipoRequisicao.Put), json);

                return GravarRegistroEnviado(response);
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Writes only after a successful status, so a failed send leaves the unit pending. The
        /// method returns true either way.
        /// </summary>
        public bool GravarRegistroEnviado(HttpResponseMessage response)
        {
            try
            {
                if (response.IsSuccessStatusCode)
                {
                    if (response.RequestMessage.Method.Method == "POST")
                    {
                        // A POST reply carries the new remote id in data.id. It is kept only when
                        // no code was known, and a PUT keeps the existing code.
                        var responseBody = JsonConvert.DeserializeObject<ResponseHttp>(response.Content.ReadAsStringAsync().Result);
                        if (CodigoVipCommerce == 0)
                        {
                            CodigoVipCommerce = responseBody.Data.Id;
                        }
                    }
                    
                    // Example: Id null, sigla KG, description Kilo and remote code 6 give values
                    // (null,'KG','Kilo',6). Backslashes and single quotes in the texts are
                    // doubled.
                    ExecutaQuery($"replace into {NomeTabelaEnviados} (id, sigla, descricao, codigo_vipcommerce) values " +
                                             $"({(!Id.HasValue ? "null" : Id.ToString())}," +
                                             $"'{Sigla?.Replace("\\", "\\\\").Replace("'", "''")}'," +
                                             $"'{Descricao?.Replace("\\", "\\\\").Replace("'", "''")}'," +
                                             $"{CodigoVipCommerce})");

                }
                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Returns the remote code recorded for an abbreviation, or 0 when the unit has not been
        /// sent. The abbreviation is escaped the same way as in GravarRegistroEnviado, and a null
        /// argument becomes an empty abbreviation in the query.
        /// </summary>
        public static int RecuperaCodigoVipCommerce(string um)
        {
            try
            {
                var strSql =
                    "select codigo_vipcommerce from unidades_enviados_api_vipcommerce where sigla = '" + um?.Replace("\\", "\\\\").Replace("'", "''") + "'";
                using (var conn = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    using (var rs = DBHelper.RecuperaReader(strSql, conn))
                    {
                        if (rs.Read())
                        {
                            return rs.GetInt32(rs.GetOrdinal("codigo_vipcommerce"));
                        }
                        return 0;
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
    }
}
