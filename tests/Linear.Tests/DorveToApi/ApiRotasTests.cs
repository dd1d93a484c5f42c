using System;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Web.Http;
using DorveTo.Controllers.Integracoes;
using DorveTo.Controllers.NFCe;
using DorveTo.Controllers.Scudra;
using DorveTo.Model.Scudra;
using System.Collections.Generic;
using DorveTo.Model.Integracoes;
using DorveTo.Model.Seguranca;
using DorveTo.Seguranca.Controllers;
using EvneNex.DB;
using Newtonsoft.Json.Linq;
using Xunit;
using static Linear.Tests.DorveToNFCe.WsNFCeTests;

namespace Linear.Tests.DorveToApi
{
    /// <summary>
    /// Route groups of the WSLinear API through their controllers, against the local MariaDB.
    /// </summary>
    public class ApiRotasTests
    {
        private static T Controlador<T>(T controlador) where T : ApiController
        {
            controlador.Request = new HttpRequestMessage();
            controlador.Configuration = new HttpConfiguration();
            return controlador;
        }

        [Fact]
        public void Autenticar_EmiteTokenSoParaUsuarioESenhaCadastrados()
        {
            Executa("delete from wslinear_usuarios where login = @l", ("@l", "teste_020"));
            Executa("insert into wslinear_usuarios (login, senha) values (@l, @s)", ("@l", "teste_020"), ("@s", "senha020"));

            var ok = Controlador(new AutenticarController()).Post(new UsuarioWebService { Login = "teste_020", Senha = "senha020" })
                .ExecuteAsync(default).Result;
            var recusado = Controlador(new AutenticarController()).Post(new UsuarioWebService { Login = "teste_020", Senha = "errada" })
                .ExecuteAsync(default).Result;

            Assert.Equal(HttpStatusCode.OK, ok.StatusCode);
            var token = JObject.Parse(ok.Content.ReadAsStringAsync().Result);
            string valor = (string)token.Properties().First(p => p.Name.Equals("valor", StringComparison.OrdinalIgnoreCase)).Value;
            Assert.False(string.IsNullOrEmpty(valor));
            Assert.Equal(1, Conta("select count(*) from cydero_tokens where valor = @v", ("@v", valor)));
            Assert.Equal(HttpStatusCode.BadRequest, recusado.StatusCode);
        }

        [Fact]
        public void UsuarioWebService_NovoUsuarioGravaAsPermissoesNoSeuId()
        {
            Executa("delete from wslinear_usuarios where login = 'novo_020'");
            var usuario = new UsuarioWebService { Login = "novo_020", Senha = "senha020" };
            usuario.PermissoesUsuario.Add(DorveTo.Seguranca.Permissoes.Scudra);
            usuario.Gravar();
            long gravadas = Conta("select count(*) from wslinear_usuario_permissoes p join wslinear_usuarios u on u.id = p.id_usuario where u.login = 'novo_020' and p.codigo_permissao = 3");
            usuario.Excluir();
            Assert.Equal(1, gravadas);
        }

        [Fact]
        public void LogServidor_LinhaSemCorpo_NaoEscondeAsSeguintes()
        {
            Executa("delete from wslinear_log where tipo = 'Teste020'");
            Executa("insert into wslinear_log (agent, url, body, data_hora, tipo, metodo) values ('pdv', '/api/Ping', null, now(), 'Teste020', 'GET'), ('pdv', '/api/Vendas', '{}', now(), 'Teste020', 'POST')");
            int ultimoId = 0;
            string log = new LogServidor().Todos("Teste020", ref ultimoId);
            Executa("delete from wslinear_log where tipo = 'Teste020'");
            Assert.Contains("/api/Vendas", log);
        }

        [Fact]
        public void UrlsNFCe_ListaAsUrlsDeConsultaCadastradas()
        {
            Executa("replace into urls_nfce (estado, ambiente, url_qrcode, url_consulta) values ('ZZ', 9, @q, @c)",
                    ("@q", "http://127.0.0.1/qrcode-020"), ("@c", "http://127.0.0.1/consulta-020"));

            var urls = Controlador(new UrlsNFCEController()).Get();

            var zz = urls.Single(u => u.Estado == "ZZ" && u.Ambiente == 9);
            Assert.Equal("http://127.0.0.1/qrcode-020", zz.UrlQrcode);
            Assert.Equal("http://127.0.0.1/consulta-020", zz.UrlConsulta);
        }

        [Fact]
        public void Integracao_GravaRegistroNaoEnviadoComRetorno_ERecusaOsDemais()
        {
            var aceito = Controlador(new IntegracaoController()).Put(new Integracao_logs
            {
                nome_integracao = "TESTE020", data = "2025-07-10", hora = "10:00", filial = 1, origem = "PDV",
                id_origem = "7", url = "http://127.0.0.1/", retorno = "timeout", payload = "{}", status = "0"
            }).ExecuteAsync(default).Result;
            var recusado = Controlador(new IntegracaoController()).Put(new Integracao_logs
            {
                nome_integracao = "TESTE020", data = "2025-07-10", filial = 1, status = "1"
            }).ExecuteAsync(default).Result;

            Assert.Equal(HttpStatusCode.Created, aceito.StatusCode);
            long id = (long)JObject.Parse(aceito.Content.ReadAsStringAsync().Result)["id_transaction"];
            Assert.Equal(1, Conta("select count(*) from integracao_logs where id = @i and nome_integracao = 'TESTE020' and retorno = 'timeout'", ("@i", id)));
            Assert.Equal(HttpStatusCode.NotAcceptable, recusado.StatusCode);
        }

        [Fact]
        public void Scudra_GravaPedidoDeCompraComItensPrecificados_EExcluiPeloNumero()
        {
            long numero = new Random().Next(800000, 899999);
            var pedido = new PedidoCompraScudra
            {
                BillingDate = "2025-07-10", BillingDays = 5, BuyerId = 3, CreatedOn = "2025-07-10T09:00:00", FormOfPaymentId = 2,
                SupplierId = 44, DeliveryType = "unified", Transfers = new List<Transfer>(),
                ItemUnitPriceMap = new List<ItemUnitPriceMap> { new ItemUnitPriceMap { Sku = 1001, UnitPrice = 2.5m } },
                Deliveries = new List<Delivery> { new Delivery { OrderId = numero, RecipientId = 1, Items = new List<Item> { new Item { Sku = 1001, Quant = 4 } } } }
            };

            // The ERP writes decimals as the store's machine does (pt-BR regional settings).
            var cultura = System.Threading.Thread.CurrentThread.CurrentCulture;
            System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("pt-BR");
            HttpResponseMessage gravado;
            try { gravado = Controlador(new OperacaoController()).Put(pedido).ExecuteAsync(default).Result; }
            finally { System.Threading.Thread.CurrentThread.CurrentCulture = cultura; }

            Assert.Equal(HttpStatusCode.Created, gravado.StatusCode);
            Assert.Equal(1, Conta("select count(*) from cm11 where cm11_num = @n and cm11_empresa = 1 and cg2_cod = 44 and cm11_total = 10 and cm11_dtfat = '2025-07-15'", ("@n", numero)));
            Assert.Equal(1, Conta("select count(*) from cm11a where cm11_num = @n and es1_cod = 1001 and cm11_quant = 4 and cm11_prcompra = 2.5", ("@n", numero)));

            var excluido = Controlador(new PedidoController()).Delete((int)numero);

            Assert.Equal(HttpStatusCode.OK, excluido.StatusCode);
            Assert.Equal(0, Conta("select count(*) from cm11 where cm11_num = @n", ("@n", numero)) + Conta("select count(*) from cm11a where cm11_num = @n", ("@n", numero)));
        }

        [Fact]
        public void Scudra_PedidoSemTransferencias_EGravado_ESemTipoDeEntrega_ERecusado()
        {
            PedidoCompraScudra Pedido(string tipo, List<Transfer> transferencias) => new PedidoCompraScudra
            {
                BillingDate = "2025-07-10", BuyerId = 3, CreatedOn = "2025-07-10T09:00:00", FormOfPaymentId = 2, SupplierId = 44,
                DeliveryType = tipo, Transfers = transferencias, ItemUnitPriceMap = new List<ItemUnitPriceMap> { new ItemUnitPriceMap { Sku = 1001, UnitPrice = 2.5m } },
                Deliveries = new List<Delivery> { new Delivery { OrderId = 931002, RecipientId = 1, Items = new List<Item> { new Item { Sku = 1001, Quant = 4 } } } }
            };
            var cultura = System.Threading.Thread.CurrentThread.CurrentCulture;
            System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("pt-BR");
            HttpResponseMessage gravado, semTipo;
            try
            {
                gravado = Controlador(new OperacaoController()).Put(Pedido("unified", null)).ExecuteAsync(default).Result;
                semTipo = Controlador(new OperacaoController()).Put(Pedido(null, new List<Transfer>())).ExecuteAsync(default).Result;
            }
            finally
            {
                System.Threading.Thread.CurrentThread.CurrentCulture = cultura;
                Executa("delete from cm11a where cm11_num = 931002");
                Executa("delete from cm11 where cm11_num = 931002");
            }

            Assert.Equal(HttpStatusCode.Created, gravado.StatusCode);
            Assert.Equal(HttpStatusCode.BadRequest, semTipo.StatusCode);
            Assert.Contains("tipo de pedido", semTipo.Content.ReadAsStringAsync().Result);
        }
    }
}
