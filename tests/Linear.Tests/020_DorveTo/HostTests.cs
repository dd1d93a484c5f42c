using System;
using System.Net;
using System.Net.Http;
using System.Net.Sockets;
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
    }
}
