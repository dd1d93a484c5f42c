using System;
using System.Collections.Generic;
using System.Data.SQLite;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using CalmeNo.Exceptions;
using CalmeNo.Exceptions.Shipay;
using CalmeNo.Model.Shipay;
using CyviVia.Services.Shipay;
using Xunit;

namespace Linear.Tests.CyviVia
{
    /// <summary>
    /// The runner may load System.Data.SQLite from a shadow copy, away from the native engine the
    /// build put beside the test assembly: put the engine beside it too.
    /// </summary>
    public static class SQLiteNativo
    {
        public static void Garantir()
        {
            var destino = Path.Combine(Path.GetDirectoryName(typeof(SQLiteConnection).Assembly.Location), "SQLite.Interop.dll");
            var origem = Path.Combine(Path.GetDirectoryName(new Uri(typeof(SQLiteNativo).Assembly.CodeBase).LocalPath), "SQLite.Interop.dll");
            if (!File.Exists(destino) && File.Exists(origem))
                File.Copy(origem, destino);
        }
    }

    /// <summary>
    /// A local stand-in of the payment provider: answers each request from a table of
    /// "METHOD /path" routes and records what it received.
    /// </summary>
    public sealed class ProvedorLocal : IDisposable
    {
        private readonly HttpListener _ouvinte = new HttpListener();
        public readonly string Url;
        public readonly List<(string Rota, string Autorizacao, string Corpo, System.Collections.Specialized.NameValueCollection Cabecalhos)> Recebidos = new List<(string, string, string, System.Collections.Specialized.NameValueCollection)>();
        public readonly Dictionary<string, (int Status, string Json)> Rotas = new Dictionary<string, (int, string)>();

        public ProvedorLocal()
        {
            var tcp = new TcpListener(IPAddress.Loopback, 0);
            tcp.Start();
            var porta = ((IPEndPoint)tcp.LocalEndpoint).Port;
            tcp.Stop();
            Url = $"http://127.0.0.1:{porta}/api/";
            _ouvinte.Prefixes.Add(Url);
            _ouvinte.Start();
            new Thread(Atender) { IsBackground = true }.Start();
        }

        private void Atender()
        {
            while (_ouvinte.IsListening)
            {
                HttpListenerContext ctx;
                try { ctx = _ouvinte.GetContext(); } catch { return; }
                string corpo;
                using (var leitor = new StreamReader(ctx.Request.InputStream)) corpo = leitor.ReadToEnd();
                var rota = ctx.Request.HttpMethod + " " + ctx.Request.Url.AbsolutePath.Substring("/api".Length);
                lock (Recebidos) Recebidos.Add((rota, ctx.Request.Headers["Authorization"], corpo, ctx.Request.Headers));
                var resposta = Rotas.TryGetValue(rota, out var r) ? r : (Status: 404, Json: "{}");
                var bytes = Encoding.UTF8.GetBytes(resposta.Json);
                ctx.Response.StatusCode = resposta.Status;
                ctx.Response.ContentType = "application/json";
                ctx.Response.OutputStream.Write(bytes, 0, bytes.Length);
                ctx.Response.Close();
            }
        }

        public void Dispose() => _ouvinte.Close();
    }

    /// <summary>
    /// The server's Shipay client (ShipayTransacoesServices(loja) as the API's
    /// TransacoesController builds it): integration and register rows in the register database
    /// files, tokens kept encrypted in cfe.db3, calls to a local provider.
    /// </summary>
    public class ShipayTransacoesTests
    {
        static ShipayTransacoesTests()
        {
            Environment.SetEnvironmentVariable("CALMENO_CRIPTOGRAFIA_SENHA", "senha-dos-testes");
            Environment.SetEnvironmentVariable("CALMENO_CRIPTOGRAFIA_SALT", "sal-dos-testes");
            SQLiteNativo.Garantir();
        }

        private static void Executar(string arquivo, string sql, params (string, object)[] parametros)
        {
            using (var conexao = new SQLiteConnection("Data Source=" + Path.Combine(AppDomain.CurrentDomain.BaseDirectory, arquivo) + ";Version=3;"))
            {
                conexao.Open();
                using (var cmd = new SQLiteCommand(sql, conexao))
                {
                    foreach (var (nome, valor) in parametros) cmd.Parameters.AddWithValue(nome, valor);
                    cmd.ExecuteNonQuery();
                }
            }
        }

        /// <summary>Integration row of the store pointing at the provider, and the register's client id.</summary>
        internal static void Cadastrar(int loja, string caixa, string baseUrl)
        {
            Executar("plu.db3", "create table if not exists integracao (nome_integracao text, filial int, client_id text, client_secret text, base_url text)");
            Executar("plu.db3", "create table if not exists cadecf (caixa text, filial int, client_id_shipay text)");
            Executar("plu.db3", "delete from integracao where nome_integracao = 'SHIPAY' and filial = @f", ("@f", loja));
            Executar("plu.db3", "insert into integracao values ('SHIPAY', @f, 'acesso-loja', 'segredo-loja', @u)", ("@f", loja), ("@u", baseUrl));
            Executar("plu.db3", "delete from cadecf where caixa = @c and filial = @f", ("@c", caixa), ("@f", loja));
            Executar("plu.db3", "insert into cadecf values (@c, @f, 'cliente-caixa')", ("@c", caixa), ("@f", loja));
            Executar("cfe.db3", "CREATE TABLE IF NOT EXISTS `shipay_auth_tokens` (`loja` INT(11) NOT NULL, `caixa` VARCHAR(5) NOT NULL, `acess_token` MEDIUMTEXT NULL, `refresh_token` MEDIUMTEXT NULL, `expiration_date` DATETIME NULL DEFAULT NULL, PRIMARY KEY (`caixa`, `loja`))");
            Executar("cfe.db3", "delete from shipay_auth_tokens where loja = @f and caixa = @c", ("@c", caixa), ("@f", loja));
        }

        private static Order Pedido() => new Order
        {
            OrderRef = "RV123", Total = 10.5, Wallet = "pix",
            Items = new List<Item> { new Item { ItemTitle = "ARROZ", Quantity = 1, UnitPrice = 10.5, Sku = "1" } }
        };

        [Fact]
        public void RealizarPagamento_AutenticaOCaixa_EnviaOPedido_EGuardaOTokenCifrado()
        {
            using (var provedor = new ProvedorLocal())
            {
                Cadastrar(9101, "T01", provedor.Url);
                provedor.Rotas["POST /pdvauth"] = (200, "{\"access_token\":\"tok-1\",\"refresh_token\":\"ref-1\"}");
                provedor.Rotas["POST /order"] = (201, "{\"order_id\":\"ord-9\",\"status\":\"pending\",\"qr_code_text\":\"000201pix\",\"wallet\":\"pix\"}");

                var resposta = new ShipayTransacoesServices(9101).RealizarPagamento("T01", 9101, Pedido());

                Assert.Equal("ord-9", resposta.OrderId);
                Assert.Equal("000201pix", resposta.QrCodeText);
                var login = provedor.Recebidos.Single(r => r.Rota == "POST /pdvauth");
                Assert.Contains("\"access_key\":\"acesso-loja\"", login.Corpo);
                Assert.Contains("\"client_id\":\"cliente-caixa\"", login.Corpo);
                Assert.Contains("\"secret_key\":\"segredo-loja\"", login.Corpo);
                var pedido = provedor.Recebidos.Single(r => r.Rota == "POST /order");
                Assert.Equal("Bearer tok-1", pedido.Autorizacao);
                Assert.Contains("\"order_ref\":\"RV123\"", pedido.Corpo);

                var gravado = GalvaLia.Data.Model.BaseModel.ExecutaQueryDTCfe("select acess_token from shipay_auth_tokens where loja = 9101 and caixa = 'T01'");
                var cifrado = gravado.Rows[0]["acess_token"].ToString();
                Assert.NotEqual("tok-1", cifrado);
                Assert.Equal("tok-1", CalmeNo.Criptografia.CriptografiaHelper.Descriptografar(cifrado));
            }
        }

        [Fact]
        public void TokenVencido_RenovaPeloRefreshToken_AntesDoPedido()
        {
            using (var provedor = new ProvedorLocal())
            {
                Cadastrar(9102, "T02", provedor.Url);
                GalvaLia.Data.Model.BaseModel.ExecutaQueryCfe("CREATE TABLE IF NOT EXISTS `shipay_configuracoes` (`id` INT(11) NOT NULL, `timeot_refresh_minutos` INT(11) NOT NULL, PRIMARY KEY (`id`))");
                GalvaLia.Data.Model.BaseModel.ExecutaQueryCfe("INSERT OR IGNORE INTO shipay_configuracoes VALUES (1, 200)");
                // Expired earlier today: still loaded, then renewed.
                Executar("cfe.db3", "replace into shipay_auth_tokens values (9102, 'T02', @a, @r, @d)",
                    ("@a", CalmeNo.Criptografia.CriptografiaHelper.Criptografar("tok-velho")),
                    ("@r", CalmeNo.Criptografia.CriptografiaHelper.Criptografar("ref-velho")),
                    ("@d", DateTime.Today.AddSeconds(1).ToString("yyyy-MM-dd HH:mm:ss")));
                provedor.Rotas["POST /v2/refresh-token"] = (200, "{\"access_token\":\"tok-novo\",\"refresh_token\":\"ref-novo\"}");
                provedor.Rotas["GET /order/ord-5"] = (200, "{\"order_id\":\"ord-5\",\"status\":\"approved\",\"paid_amount\":10.5}");

                var info = new ShipayTransacoesServices(9102).BuscarPagamento("T02", 9102, "ord-5");

                Assert.Equal("approved", info.Status);
                Assert.Equal("Bearer ref-velho", provedor.Recebidos.Single(r => r.Rota == "POST /v2/refresh-token").Autorizacao);
                Assert.DoesNotContain(provedor.Recebidos, r => r.Rota == "POST /pdvauth");
                Assert.Equal("Bearer tok-novo", provedor.Recebidos.Single(r => r.Rota == "GET /order/ord-5").Autorizacao);
            }
        }

        [Fact]
        public void StatusDoProvedor_ViramAsExcecoesQueOControllerTrata()
        {
            using (var provedor = new ProvedorLocal())
            {
                Cadastrar(9103, "T03", provedor.Url);
                provedor.Rotas["POST /pdvauth"] = (200, "{\"access_token\":\"tok-3\",\"refresh_token\":\"ref-3\"}");
                provedor.Rotas["GET /order/nao-existe"] = (404, "{}");
                provedor.Rotas["DELETE /order/ord-1"] = (403, "{}");
                provedor.Rotas["DELETE /order/ord-2/refund"] = (500, "{\"Message\":\"Falha no PSP\",\"MessageDetail\":\"timeout\"}");
                provedor.Rotas["POST /order"] = (400, "{\"Message\":\"Pedido recusado\"}");
                var servico = new ShipayTransacoesServices(9103);

                Assert.IsAssignableFrom<BusinessException>(Assert.Throws<OrderNaoEncontradaException>(() => servico.BuscarPagamento("T03", 9103, "nao-existe")));
                Assert.Throws<UsuarioNaoAutorizadoException>(() => servico.CancelarPagamento("T03", 9103, "ord-1"));
                Assert.Throws<ShipayInternalException>(() => servico.ReembolsarValorPagamento("T03", 9103, "ord-2", 12.5m));
                Assert.Throws<ShipayInternalException>(() => servico.RealizarPagamento("T03", 9103, Pedido()));
                // The partial refund goes as a DELETE carrying the amount.
                Assert.Equal("{\"amount\":12.5}", provedor.Recebidos.Single(r => r.Rota == "DELETE /order/ord-2/refund").Corpo);
            }
        }

        [Fact]
        public void CaixaSemClientIdCadastrado_RecusaComMensagemAoOperador()
        {
            using (var provedor = new ProvedorLocal())
            {
                Cadastrar(9104, "T04", provedor.Url);
                var ex = Assert.Throws<BusinessException>(() => new ShipayTransacoesServices(9104).ListarCarteiras("T99", 9104));
                Assert.Contains("caixa T99 loja 9104", ex.Message);
                Assert.Empty(provedor.Recebidos);
            }
        }
    }
}
