/*
 * Lists NFCe URLs at GET api/nfce/urls and web service URLs at GET api/nfce/urls/webservices, both
 * read from a UrlService.
 */
using System.Collections.Generic;
using System.Web.Http;
using DorveTo.Controllers.Seguranca;
using DorveTo.Model.NFCe;
using DorveTo.Services.NFCE;

namespace DorveTo.Controllers.NFCe
{

    [RoutePrefix("api/nfce/urls")]
    public class UrlsNFCEController : LogServidorController
    {
        private readonly UrlService _urlservice;

        /// <summary>
        /// Each controller instance builds its own UrlService rather than receiving one from
        /// outside.
        /// </summary>
        public UrlsNFCEController()
        {
            _urlservice = new UrlService();
        }

        [HttpGet, Route("")]
        public List<UrlNFCe> Get()
        {
            return _urlservice.BuscarUrls();
        }

        [HttpGet, Route("webservices")]
        public List<WebService> WebServices()
        {
            return _urlservice.BuscarWebServicesUrls();
        }
    }
}
