using System;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;
using Xunit;
using ZenbeZo.Core.Cupom;

namespace Linear.Tests.ZenbeZoCore
{
    /// <summary>
    /// The receipt-recovery job as the COM client runs it: CupomService without a client takes
    /// UrlApi from {drive root}/projetos/quadatro/quadatro.ini and posts to a local listener.
    /// </summary>
    [Collection("quadatro.ini")]
    public class CupomServiceTests
    {
        private static readonly string Ini = Path.Combine(Path.GetPathRoot(typeof(CupomService).Assembly.Location), "projetos", "quadatro", "quadatro.ini");

        private static (HttpListener, string) Ouvinte()
        {
            var tcp = new TcpListener(IPAddress.Loopback, 0);
            tcp.Start();
            var porta = ((IPEndPoint)tcp.LocalEndpoint).Port;
            tcp.Stop();
            var url = $"http://127.0.0.1:{porta}/";
            var ouvinte = new HttpListener();
            ouvinte.Prefixes.Add(url);
            ouvinte.Start();
            return (ouvinte, url);
        }

        private static void ComIni(string url, Action acao)
        {
            bool existia = File.Exists(Ini);
            string anterior = existia ? File.ReadAllText(Ini) : null;
            Directory.CreateDirectory(Path.GetDirectoryName(Ini));
            File.WriteAllText(Ini, "[API]\r\nUrlApi=" + url + "\r\n");
            try { acao(); }
            finally
            {
                if (existia) File.WriteAllText(Ini, anterior);
                else File.Delete(Ini);
            }
        }

        [Fact]
        public void RecuperarCupom_PostaNumeroECaixaNaRotaDaEmpresa_ELeItens()
        {
            var (ouvinte, url) = Ouvinte();
            try
            {
                string rota = null, corpo = null;
                Task.Run(() =>
                {
                    var ctx = ouvinte.GetContext();
                    rota = ctx.Request.HttpMethod + " " + ctx.Request.Url.AbsolutePath;
                    using (var leitor = new StreamReader(ctx.Request.InputStream)) corpo = leitor.ReadToEnd();
                    var resposta = Encoding.UTF8.GetBytes("{\"Status\":\"OK\",\"Itens\":[{\"NumeroCupom\":\"123\",\"Item\":\"1\",\"CodBarra\":\"789\",\"Quantidade\":2,\"PrecoUnitario\":1.5,\"Desconto\":0.25}],\"ItensCancelados\":[{\"NumeroCupom\":\"123\",\"Item\":\"2\"}]}");
                    ctx.Response.ContentType = "application/json";
                    ctx.Response.OutputStream.Write(resposta, 0, resposta.Length);
                    ctx.Response.Close();
                });

                RecuperaCupomDto cupom = null;
                ComIni(url, () => cupom = new CupomService().RecuperarCupom(7, 123, 2));

                Assert.Equal("POST /7/cupom/recuperar", rota);
                Assert.Contains("\"NumeroCupom\":123", corpo);
                Assert.Contains("\"CaixaCancelamento\":2", corpo);
                Assert.Equal("OK", cupom.Status);
                Assert.Equal(0.25m, Assert.Single(cupom.Itens).Desconto);
                Assert.Equal("2", Assert.Single(cupom.ItensCancelados).Item);
            }
            finally { ouvinte.Close(); }
        }

        [Fact]
        public void RecuperarCupom_StatusDeErroDaApi_Lanca()
        {
            var (ouvinte, url) = Ouvinte();
            try
            {
                Task.Run(() =>
                {
                    var ctx = ouvinte.GetContext();
                    ctx.Response.StatusCode = 404;
                    ctx.Response.Close();
                });

                ComIni(url, () => Assert.Throws<HttpRequestException>(() => new CupomService().RecuperarCupom(7, 999, 2)));
            }
            finally { ouvinte.Close(); }
        }
    }
}
