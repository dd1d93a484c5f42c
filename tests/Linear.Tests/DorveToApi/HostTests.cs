using System;
using System.Net;
using System.Net.Http;
using System.Net.Sockets;
using System.Text;
using EvneNex.DB;
using Microsoft.Owin.Hosting;
using Newtonsoft.Json.Linq;
using Xunit;

namespace Linear.Tests.DorveToApi
{
    /// <summary>
    /// The WSLinear API as Publicador starts it: WebApp.Start&lt;Startup&gt; on a free local port,
    /// against the local MariaDB of VelriVel.ini.
    /// </summary>
    public class HostTests
    {
        internal static int PortaLivre()
        {
            var l = new TcpListener(IPAddress.Loopback, 0);
            l.Start();
            int porta = ((IPEndPoint)l.LocalEndpoint).Port;
            l.Stop();
            return porta;
        }

        [Fact]
        public void Ping_RespondeVersaoTempoEBanco()
        {
            int porta = PortaLivre();
            using (WebApp.Start<DorveTo.Startup>(new StartOptions { Urls = { $"http://127.0.0.1:{porta}/" } }))
            using (var http = new HttpClient())
            {
                var resposta = http.GetAsync($"http://127.0.0.1:{porta}/api/Ping").Result;
                Assert.True(resposta.StatusCode == HttpStatusCode.OK, resposta.Content.ReadAsStringAsync().Result);
                var json = JObject.Parse(resposta.Content.ReadAsStringAsync().Result);
                Assert.Equal(DorveTo.Model.clsGeral.RecuperaVersaoAPI(), (string)json["versaoApp"]);
                Assert.Equal(EvneNex.Repositorio.Ini.NomeBanco, (string)json["nomeBanco"]);
                Assert.True((double)json["horasEmExecucao"] >= 0);
            }
        }

        [Fact]
        public void VendasDesconto_GravaPeloServicoDoContainerNaTabelaDoMesDaLoja()
        {
            int porta = PortaLivre();
            int rv = new Random().Next(100000, 999999);
            string corpo = "{\"loja\":97,\"rv\":" + rv + ",\"nitem\":1,\"data\":\"2019-01-15T10:00:00\",\"caixa\":\"001\",\"cod_prod\":1001," +
                           "\"valor\":1.5,\"serie\":\"1\",\"codbarra\":\"789\",\"codigo_desconto_integracao\":\"\"}";
            using (WebApp.Start<DorveTo.Startup>(new StartOptions { Urls = { $"http://127.0.0.1:{porta}/" } }))
            using (var http = new HttpClient())
            {
                var resposta = http.PostAsync($"http://127.0.0.1:{porta}/api/Vendas/desconto", new StringContent(corpo, Encoding.UTF8, "application/json")).Result;
                Assert.True(resposta.StatusCode == HttpStatusCode.OK, resposta.Content.ReadAsStringAsync().Result);
            }
            Assert.Equal("1", DBHelper.LerNome("log097descontos0119", "rv = " + rv, "count(*)", "C"));
        }
    }
}
