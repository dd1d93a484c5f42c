/*
 * Sends one department to the remote catalogue API and records the result through the base class.
 * Departments sit at the top of the route tree, so, unlike sections and categories, no parent
 * lookup is needed. The remote code recorded for a department is what SecaoVipCommerce and
 * CategoriaVipCommerce read when building their own routes.
 */
using System;
using System.Net.Http;
using MideZo.Model.VipCommerce.Api.RequisicaoHttp;
using LinearMonitorCommons.Model;
using Newtonsoft.Json;
using EvneNex.DB;

namespace MideZo.Model.VipCommerce.Api.Mercadologico
{
    public class DepartamentoVipCommerce: ClassificacaoMercadologicaVipCommerce
    {
        public DepartamentoVipCommerce()
        {
            NomeTabela = "st_departamento_web";
            NomeTabelaEnviados = "departamentos_enviados_api_vipcommerce";
        }

        private string RecuperaRota(TipoRequisicao tipoRequisicao)
        {
            string rota;
            if (tipoRequisicao == TipoRequisicao.Post)
            {
                rota = EndPoint.POST_DEPARTAMENTO;
            }
            else
            {
                // With CodigoVipCommerce 4 this gives importacao/departamentos/4.
                rota = String.Format(EndPoint.PUT_DEPARTAMENTO, CodigoVipCommerce);
            }
            return rota;
        }

        public bool Integrar()
        {
            try
            {
                var integracao = new Integracao(Integracao.IdIntegracao.VipCommerceApi);
                string json = JsonConvert.SerializeObject(this);

                // Uses POST when no remote code is known and PUT to the existing remote id
                // otherwise.
                var response = CodigoVipCommerce == 0 ? Http.Post(integracao.BaseUrl + RecuperaRota(TipoRequisicao.Post), json) : 
                    Http.Put(integracao.BaseUrl + RecuperaRota(TipoRequisicao.Put), json);

                return GravarRegistroEnviado(response);
            }
            catch (Exception)
            {
                throw;
            }
        }

        protected override ClassificacaoMercadologicaVipCommerce CriarObj()
        {
            return new DepartamentoVipCommerce();
        }
    }
}
