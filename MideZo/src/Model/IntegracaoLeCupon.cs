/*
 * Builds LeCupon coupon payloads from current premium promotions and posts them to each branch's
 * configured endpoint. RecuperaPromocoesTorteFenVigentes reads promotions joined to an enabled
 * LECUPON integration row. It takes the token and base URL from that row and the product list from
 * ProdutoLeCupom. Integrar then serializes one object to JSON and sends it. Only the DataMember
 * properties reach the JSON, while Token and RequestUri stay on the object for the HTTP call.
 */
using LinearMonitorCommons;
using LinearMonitorCommons.DB;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Reflection;
using System.Runtime.Serialization;
using System.Text;

namespace MideZo.Model
{
    [DataContract]
    public class IntegracaoLeCupon
    {
        string requestUri;

        /// <summary>
        /// Evaluated once, when the type is first used, so a later change to the integration setup
        /// does not change this value within the running process.
        /// </summary>
        public static bool ExisteTokenConfigurado = Integracao.ExisteIntegracaoLecupon();

        [DataMember(Name = "promotionCode")]
        public string PromotionCode { get; set; }
        [DataMember(Name = "description")]
        public string Description { get; set; }
        [DataMember(Name = "branch")]
        public int Branch { get; set; }
        [DataMember(Name = "dateStart")]
        public string DateStart { get; set; }
        [DataMember(Name = "dateFinish")]
        public string DateFinish { get; set; }
        [DataMember(Name = "products")]
        public List<ProdutoLeCupom> Products { get; set; }
        [IgnoreDataMember]
        public string Token { get; set; }
        [IgnoreDataMember]
        public string RequestUri
        {
            get => requestUri;
            set
            {
                // A base URL ends up with exactly one slash before "united/v1/cupons" whether or
                // not it had a trailing slash. A null value throws at EndsWith, and the getter
                // returns null until the setter has run.
                if (!value.EndsWith(@"/"))
                {
                    value += @"/";
                }

                requestUri = value + "united/v1/cupons";
            }
        }

        public static List<IntegracaoLeCupon> RecuperaPromocoesTorteFenVigentes()
        {
            // Errors are logged and swallowed, so callers get whatever promotions were read before
            // the failure, possibly none.
            var response = new List<IntegracaoLeCupon>();

            try
            {
                var query = "select a.codigo, a.empresa, a.descricao, a.data_inicio, a.data_final, b.token, b.base_url";
                query += " from promocao a";
                query += " inner join integracao b on a.empresa = b.filial";
                // Selects only promotions whose final date is today or later, flagged premium,
                // with tipo 4 or 5; the join yields one row per enabled LECUPON integration of the
                // promotion's company.
                query += " where curdate() <= a.data_final and a.premium = 1 and a.tipo in (4,5) and b.nome_integracao = 'LECUPON' and b.habilitado = 1";

                using (IDbConnection conn = DBHelper.ConexaoBD(DBHelper.BancoConexao.velrivel))
                {
                    using (IDataReader dr = EvneNex.DB.DBHelper.RecuperaReader(query, conn))
                    {
                        while (dr.Read())
                        {
                            // The dates are read as strings and parsed in the current culture. The
                            // suffixes ".000Z" and "T23:59:59.000Z" are appended as they stand.
                            var integracao = new IntegracaoLeCupon
                            {
                                PromotionCode = dr.GetInt32(dr.GetOrdinal("codigo")).ToString(),
                                Description = dr.GetString(dr.GetOrdinal("descricao")),
                                Branch = dr.GetInt32(dr.GetOrdinal("empresa")),
                                DateStart = Helper.FormataData(DateTime.Parse(dr.GetString(dr.GetOrdinal("data_inicio"))), 2).Replace(" ", "T") + ".000Z",
                                DateFinish = Helper.FormataData(DateTime.Parse(dr.GetString(dr.GetOrdinal("data_final")))) + "T23:59:59.000Z",
                                Token = dr.GetString(dr.GetOrdinal("token")),
                                RequestUri = dr.GetString(dr.GetOrdinal("base_url")),
                                Products = ProdutoLeCupom.RecuperaProdutos(dr.GetInt32(dr.GetOrdinal("codigo")), dr.GetInt32(dr.GetOrdinal("empresa"))),
                            };

                            response.Add(integracao);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodInfo.GetCurrentMethod());
            }

            return response;
        }

        public void Integrar()
        {
            // A new HttpClient is created and disposed on every call; the token is sent as the
            // Basic credential exactly as stored.
            using var client = new HttpClient();
            client.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue("application/json"));
            client.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Basic", Token);

            // .Result blocks until the response arrives; a transport failure surfaces as an
            // exception wrapped in AggregateException.
            var response = client.PostAsync(RequestUri, new StringContent(JsonConvert.SerializeObject(this), Encoding.UTF8, "application/json")).Result;
            // A non-success status is only logged with its code and reason. The method still
            // returns normally, so callers cannot tell a rejected post from an accepted one.
            if (!response.IsSuccessStatusCode)
            {
                EvneNex.DB.DBHelper.TrataErroLog(new HttpRequestException($"LeCupon respondeu {(int)response.StatusCode} {response.ReasonPhrase}"), MethodInfo.GetCurrentMethod());
            }
        }
    }
}
