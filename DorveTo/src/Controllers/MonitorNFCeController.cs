/*
 * Declares an internal controller class under api/MonitorNFCe with no actions.
 */
using System.Net.Http;


using System.Web.Http;

namespace DorveTo.Controllers
{
    [RoutePrefix("api/MonitorNFCe")]
    internal class MonitorNFCeController : ApiController
    {
    }
}
