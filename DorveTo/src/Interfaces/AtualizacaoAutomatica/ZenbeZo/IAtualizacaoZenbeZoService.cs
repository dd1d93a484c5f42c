using System.Net.Http;
using System.Threading.Tasks;
using System.Web.Http;
using DorveTo.DTO.AtualizacaoAutomatica.ZenbeZo;
using DorveTo.Entities.AtualizacaoAutomatica.ZenbeZo;

namespace DorveTo.Interfaces.AtualizacaoAutomatica.ZenbeZo
{
    public interface IAtualizacaoZenbeZoService
    {
        ZenbeZoVersaoDto RetornarVersao();
        ZenbeZoVersaoDowngrade RetornarVersaoDowngrade(int idFilial_, string versao_);
        IHttpActionResult RetornarVersaoStream(HttpRequestMessage _request);
        IHttpActionResult BaixarVersaoDowngrade(HttpRequestMessage _request, int filial_, string versao_);
        ZenbeZoVersaoDowngrade GravarVersaoDowngrade(ZenbeZoVersaoDowngradeDto pdvDto);
        Task<ZenbeZoVersaoDowngrade> GravarVersao(HttpRequestMessage _request);
    }
}
