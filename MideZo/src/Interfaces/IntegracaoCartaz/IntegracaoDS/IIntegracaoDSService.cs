/*
 * Builds a request payload from user, company, poster type, products and title, then sends it
 * asynchronously to a given endpoint, returning a string.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using MideZo.Model.IntegracaoCartaz.IntegracaoDS;
using EvneNex.Data;

namespace MideZo.Interfaces.IntegracaoCartaz.IntegracaoDS
{
    public interface IIntegracaoDSService
    {
        /// <summary>
        /// email, nomeEmpresa and cnpj default to empty strings when a caller omits them.
        /// </summary>
        MRequestDS MontarObjetoPayload(long codigoUsuario,long codigoEmpresa,int codTipoCartaz,
        List<MideZo.Model.IntegracaoCartaz.MIntegracaoCartazItens> produtos,
        string tituloCartaz, string email = "",
        string nomeEmpresa = "",
        string cnpj = "");

        Task<string> ProcessarEnvioAsync(MRequestDS payload, string endPoint);
    }
}
