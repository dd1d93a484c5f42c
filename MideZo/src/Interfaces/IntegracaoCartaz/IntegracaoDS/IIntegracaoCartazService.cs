/*
 * Declares an asynchronous entry point that runs one kind of poster integration over a list of
 * integration records.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using MideZo.Services.IntegracaoCartaz;

namespace MideZo.Interfaces.IntegracaoCartaz.IntegracaoDS
{
    public interface IIntegracaoCartazService
    {
        Task ProcessarIntegracaoCartazAsync(EnumIntegracao tipoIntegracao, List<

        MideZo.Model.Integracao>cadastrosIntegracao);

    }
}
