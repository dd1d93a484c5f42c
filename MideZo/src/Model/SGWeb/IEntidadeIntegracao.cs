/*
 * Lets an integration entity record a log entry from an HttpResponseMessage.
 */
using System.Net.Http;

namespace MideZo.Model.SGWeb
{
    public interface IEntidadeIntegracao
    {
        void RegistrarLogEnvio(HttpResponseMessage response);
    }
}
