using System;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Web.Http;
using DorveTo.Controllers.Integracoes;
using DorveTo.Controllers.NFCe;
using DorveTo.Model.Integracoes;
using DorveTo.Model.Seguranca;
using DorveTo.Seguranca.Controllers;
using EvneNex.DB;
using Newtonsoft.Json.Linq;
using Xunit;

namespace Linear.Tests.DorveToApi
{
    /// <summary>
    /// Route groups of the WSLinear API through their controllers, against the local MariaDB.
    /// </summary>
    public class ApiRotasTests
    {
        private static void Executa(string sql, params (string nome, object valor)[] parametros)
        {
            using (var conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
            using (var comando = conexao.CreateCommand())
            {
                comando.CommandText = sql;
                foreach (var p in parametros)
                {
                    var par = comando.CreateParameter();
                    par.ParameterName = p.nome;
                    par.Value = p.valor;
                    comando.Parameters.Add(par);
                }
                comando.ExecuteNonQuery();
            }
        }

        private static long Conta(string sql, params (string nome, object valor)[] parametros)
        {
            using (var conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
            using (var comando = conexao.CreateCommand())
            {
                comando.CommandText = sql;
                foreach (var p in parametros)
                {
                    var par = comando.CreateParameter();
                    par.ParameterName = p.nome;
                    par.Value = p.valor;
                    comando.Parameters.Add(par);
                }
                return Convert.ToInt64(comando.ExecuteScalar());
            }
        }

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
    }
}
