using System.Collections.Generic;
using System.Net.Http;
using System.Web.Http;

using EvneNex;
using EvneNex.Model;

namespace DorveTo.Controllers
{
    [RoutePrefix("api/Empresa")]
    public class EmpresaController : ApiController
    {

        public List<Empresa> Get()
        {
            return Empresa.Todos(10);
        }

        public Empresa Get(long id)
        {
            // Passes false as the second argument. The file upload path looks companies up with
            // true.
            return Empresa.LocalizarPorCodigo(id, false);
        }

    }
}
