using System.Net.Http;
using Xunit;
using static Linear.Tests.MideZo.MonitorTestes;

namespace Linear.Tests.MideZoGrupos
{
    /// <summary>The VipCommerce API's GET (store and price/stock look-ups of the product export, job 77).</summary>
    [Collection("MideZo monitor")]
    public class VipCommerceHttpTests
    {
        public VipCommerceHttpTests()
        {
            Iniciar();
        }

        [Fact]
        public void Get_ServidorForaDoAr_LevantaAFalhaDeTransporte()
        {
            // Nothing listens on this port: the connection is refused.
            Assert.Throws<HttpRequestException>(() =>
                global::MideZo.Model.VipCommerce.Api.RequisicaoHttp.Http.Get("http://127.0.0.1:19409/lojas"));
        }
    }
}
