using System;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Text;
using Linear.Tests.DorveToApi;
using Linear.Tests.ZenriVanIntegracoes;
using Microsoft.Owin.Hosting;
using Newtonsoft.Json.Linq;
using Xunit;

namespace Linear.Tests.DorveToRotas
{
    /// <summary>
    /// Back-office routes of the WSLinear API called through the running host (WebApp.Start&lt;Startup&gt;
    /// on a free 127.0.0.1 port), on rows of companies 971..979 seeded in the local MariaDB.
    /// </summary>
    public class RotasHostTests
    {
        /// <summary>The API host on a free local port; each call answers the response status and body.</summary>
        internal sealed class Api : IDisposable
        {
            private readonly IDisposable _host;
            private readonly HttpClient _http = new HttpClient();
            private readonly string _base;

            public Api()
            {
                int porta = HostTests.PortaLivre();
                _base = $"http://127.0.0.1:{porta}/";
                _host = WebApp.Start<DorveTo.Startup>(new StartOptions { Urls = { _base } });
            }

            public (HttpStatusCode status, string corpo) Chamar(HttpMethod metodo, string rota, string json = null)
            {
                var pedido = new HttpRequestMessage(metodo, _base + rota);
                if (json != null) pedido.Content = new StringContent(json, Encoding.UTF8, "application/json");
                var resposta = _http.SendAsync(pedido).Result;
                return (resposta.StatusCode, resposta.Content.ReadAsStringAsync().Result);
            }

            public JToken Get(string rota)
            {
                var (status, corpo) = Chamar(HttpMethod.Get, rota);
                Assert.True(status == HttpStatusCode.OK, rota + ": " + corpo);
                return JToken.Parse(corpo);
            }

            public void Dispose()
            {
                _http.Dispose();
                _host.Dispose();
            }
        }

        private static object Valor(string sql, params (string, object)[] parametros) => Banco.Ler(sql, parametros).Single().Values.First();

        [Fact]
        public void Faixas_ReservaBlocoSeguinteDaSerie_PromoveOReservadoEEncerraPeloStatus()
        {
            Banco.Executar("delete from cadecf_faixa where filial = 971");
            Banco.Executar("replace into empresa (emp_codigo, emp_cgc, nfce_reserva) values ('971', '97100000000171', 100)");
            using (var api = new Api())
            {
                var primeira = api.Get("api/Consulta/1?caixa=4&filial=971");              // straight into use
                var reservada = api.Get("api/Consulta/1?caixa=4&filial=971&reserva=1");  // next block of the series, kept open
                Assert.Equal(0, Convert.ToInt32(Valor("select status from cadecf_faixa where filial = 971 and inicial = 102")));
                var promovida = api.Get("api/Consulta/1?caixa=4&filial=971");             // the open block goes into use
                var encerrada = api.Get("api/Consulta?caixa=4&filial=971&serie=1&inicial=102&final=201&tipo=N");
                var invalida = api.Get("api/Consulta?caixa=4&filial=971&serie=1&inicial=102&final=201&tipo=X");

                Assert.Equal(new[] { 1L, 2L, 101L }, new[] { (long)primeira["serie"], (long)primeira["inicio"], (long)primeira["final"] });
                Assert.Equal(new[] { 1L, 102L, 201L }, new[] { (long)reservada["serie"], (long)reservada["inicio"], (long)reservada["final"] });
                Assert.Equal(102L, (long)promovida["inicio"]);
                Assert.True((bool)encerrada);
                Assert.False((bool)invalida);
            }
            var faixas = Banco.Ler("select inicial, status from cadecf_faixa where filial = 971 order by inicial");
            Assert.Equal(new[] { "2:2", "102:2" }, faixas.Select(f => f["inicial"] + ":" + f["status"]).ToArray());
            Assert.Equal("1", Valor("select nfce_serie from empresa where emp_codigo = '971'"));
        }
    }
}
