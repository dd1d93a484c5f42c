using System;
using System.Web.Http;
using DorveTo.Controllers.Seguranca;

namespace DorveTo.Controllers
{
    /// <summary>
    /// Controller responsavel por fornecer os metodos referente a Liberação Remota
    /// </summary>
    [RoutePrefix("api/TitulosCliente")]
    public class LiberacaoRemotaController : LogServidorController
    {
        /// <summary>
        /// Rota de uso do método
        /// 
        /// api/LiberacaoRemota/Get?empresa={empresa}&amp;operador={operador}&amp;caixa={caixa}&amp;observacao={observacao}&amp;datahora={datahora}&amp;cupom={cupom}&amp;codtipoliberacao={codtipoliberacao}
        /// </summary>
        /// <returns>Retorna TRUE ou FALSE para quando a solicitação for concluida</returns>
        public bool Get(int empresa, int operador, int caixa, string observacao, string datahora, int cupom, int codtipoliberacao)
        {
            try
            {
                DorveTo.Model.ConsultasDorvaTro.LiberacaoRemota lrObj = new DorveTo.Model.ConsultasDorvaTro.LiberacaoRemota();
                return lrObj.EnviarSolicitacao(empresa, operador, caixa, observacao, datahora, cupom, codtipoliberacao);
            }
            catch (Exception)
            {
                return false;
            }

        }

        /// <summary>
        /// Rota de uso do método
        /// 
        /// api/LiberacaoRemota/Get?empresa={empresa}&amp;caixa=4&amp;datahora=2016-02-10%2012:25:01&amp;cupom=969
        /// </summary>
        /// <returns>Retorna o tipo do resultado da solicitação ex: 1=Liberado 2=Nao Liberado 3=Senha Invalida 4=Fim tentativa 5=Aguardando resultado da liberacao</returns>
        public string Get(int empresa, int caixa, string datahora, int cupom)
        {
            try
            {
                DorveTo.Model.ConsultasDorvaTro.LiberacaoRemota lrObj = new DorveTo.Model.ConsultasDorvaTro.LiberacaoRemota();
                return Convert.ToString((Int16)Convert.ToInt16(lrObj.ReceberRetorno(empresa, caixa, datahora, cupom)));
            }
            catch (Exception)
            {
                return "";
            }
        }
    }
}
