/*
 * Sends one section to the remote catalogue API under its department and records the result
 * through the base class. Integrar picks POST or PUT from CodigoVipCommerce, and RecuperaRota
 * fills the route with the department's remote code. GravarRegistroEnviado then stores the
 * section's own code, which categories later need for their routes.
 */
using System;
using System.Net.Http;
using MideZo.Model.VipCommerce.Api.RequisicaoHttp;
using LinearMonitorCommons.Model;
using Newtonsoft.Json;
using EvneNex.DB;

namespace MideZo.Model.VipCommerce.Api.Mercadologico
{
    public class SecaoVipCommerce: ClassificacaoMercadologicaVipCommerce
    {
        public SecaoVipCommerce()
        {
            NomeTabela = "st_secao_web";
            NomeTabelaEnviados = "secoes_enviados_api_vipcommerce";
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
        /// Each call runs one query. With department code 3 and CodigoVipCommerce 9, a PUT goes to
        /// importacao/departamentos/3/secoes/9 and a POST goes to
        /// importacao/departamentos/3/secoes.
        /// </summary>
        public string RecuperaRota(TipoRequisicao tipoRequisicao)
        {
            string rota;
            var codigoDepto = RecuperaCodigoDepto(CodigoInterno);
            if (tipoRequisicao == TipoRequisicao.Post)
            {
                rota = String.Format(EndPoint.POST_SECAO, codigoDepto);
            }
            else
            {
                rota = String.Format(EndPoint.PUT_SECAO, codigoDepto, CodigoVipCommerce);
            }
            return rota;
        }

        /// <summary>
        /// Joins the section row to the department sent table through codigo_dep. It returns 0 when
        /// the department has no sent record, and that 0 then appears in the route as the
        /// department.
        /// </summary>
        private int RecuperaCodigoDepto(int codigoSecao)
        {
            var strSql = $"select b.codigo_vipcommerce from {NomeTabela} a " +
                         $"inner join departamentos_enviados_api_vipcommerce b on a.codigo_dep = b.codigo " +
                         $"where a.codigo = {codigoSecao}";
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
            return new SecaoVipCommerce();
        }
    }
}
