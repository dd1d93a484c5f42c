/*
 * Sends one product category to the remote catalogue API and records the result through the base
 * class. Integrar serialises the instance and uses POST when CodigoVipCommerce is 0 and PUT
 * otherwise. It then hands the response to GravarRegistroEnviado. The route nests the category
 * under its section and department, so RecuperaRota reads both parents' remote codes from their
 * sent-record tables. A department and its section must therefore be recorded before their
 * categories get a usable route. RecuperaPendentes in the base class builds these instances
 * through CriarObj.
 */
using System;
using System.Net.Http;
using MideZo.Model.VipCommerce.Api.RequisicaoHttp;
using LinearMonitorCommons.Model;
using Newtonsoft.Json;
using EvneNex.DB;

namespace MideZo.Model.VipCommerce.Api.Mercadologico
{
    public class CategoriaVipCommerce : ClassificacaoMercadologicaVipCommerce
    {
        public CategoriaVipCommerce()
        {
            NomeTabela = "st_categoria_web";
            NomeTabelaEnviados = "categorias_enviados_api_vipcommerce";
        }

        /// <summary>
        /// Each call runs three queries: two to find the department code and one to find the
        /// section code. With department 3, section 7 and CodigoVipCommerce 12, a PUT route is
        /// importacao/departamentos/3/secoes/7/categorias/12. A parent missing from its sent table
        /// puts 0 in its place.
        /// </summary>
        public string RecuperaRota(TipoRequisicao tipoRequisicao)
        {
            string rota;
            var codigoDepto = RecuperaCodigoDepto(CodigoInterno);
            var codigoSecao = RecuperaCodigoSecaoVipCommerce(CodigoInterno);
            if (tipoRequisicao == TipoRequisicao.Post)
            {
                rota = String.Format(EndPoint.POST_CATEGORIA, codigoDepto, codigoSecao);
            }
            else
            {
                rota = String.Format(EndPoint.PUT_CATEGORIA, codigoDepto, codigoSecao, CodigoVipCommerce);
            }
            return rota;
        }

        public bool Integrar()
        {
            try
            {
                var integracao = new Integracao(Integracao.IdIntegracao.VipCommerceApi);
                string json = JsonConvert.SerializeObject(this);

                // A zero code is what RecuperaPendentes reports for a row that has no sent record,
                // so such a row is created by POST rather than updated.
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
        /// Takes two hops. RecuperaCodigoSecao gives the category's local section, and that section
        /// row is then joined to the department sent table to get the department's remote code. The
        /// result is 0 when either lookup finds no row, because RecuperaCodigoSecao also returns 0
        /// in that case.
        /// </summary>
        private int RecuperaCodigoDepto(int codigoCategoria)
        {
            var strSql = $"select b.codigo_vipcommerce from st_secao_web a " +
                         $"inner join departamentos_enviados_api_vipcommerce b on a.codigo_dep = b.codigo " +
                         $"where a.codigo = {RecuperaCodigoSecao(codigoCategoria)}";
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
        private int RecuperaCodigoSecao(int codigoCategoria)
        {
            var strSql = $"select codigo_sec from {NomeTabela} where codigo = {codigoCategoria}";
            using (var conn = DBHelper.ConexaoBD(BancoConexao.velrivel))
            {
                using (var rs = DBHelper.RecuperaReader(strSql, conn))
                {
                    if (rs.Read())
                    {
                        return rs.GetInt32(rs.GetOrdinal("codigo_sec"));
                    }
                    return 0;
                }
            }
        }
        /// <summary>
        /// Joins the category to its section's sent record in a single query. It returns the
        /// section's remote code, or 0 when the section has not been recorded.
        /// </summary>
        private int RecuperaCodigoSecaoVipCommerce(int codigoCategoria)
        {
            var strSql = $"select codigo_vipcommerce from {NomeTabela} a " +
                         $"inner join secoes_enviados_api_vipcommerce b on a.codigo_sec = b.codigo " +
                         $"where a.codigo = {codigoCategoria}";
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
        protected override ClassificacaoMercadologicaVipCommerce CriarObj()
        {
            return new CategoriaVipCommerce();
        }
    }
}
