using System;
using System.IO;
using System.Linq;
using System.Data.SQLite;
using CalmeNo.Model.ITI;
using CalmeNo.Model.ITI.Classes;
using Linear.Tests.CyviVia;
using Newtonsoft.Json.Linq;
using Xunit;

namespace Linear.Tests.CalmeNoModel
{
    /// <summary>
    /// The register's ITI PIX client: the ITI integration row points at a local provider, the
    /// client-credentials token is asked first and the call carries it with the ITI headers.
    /// </summary>
    public class ITITests
    {
        /// <summary>The ITI integration row of the register's plu.db3 points at the provider.</summary>
        private static void Cadastrar(ProvedorLocal provedor)
        {
            SQLiteNativo.Garantir();
            using (var conexao = new SQLiteConnection("Data Source=" + Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "plu.db3") + ";Version=3;"))
            {
                conexao.Open();
                foreach (var sql in new[] {
                    "create table if not exists integracao (nome_integracao text, filial int, client_id text, client_secret text, base_url text)",
                    "delete from integracao where nome_integracao = 'ITI'",
                    "insert into integracao values ('ITI', 1, 'cliente-iti', 'segredo-iti', '" + provedor.Url + "')" })
                    new SQLiteCommand(sql, conexao).ExecuteNonQuery();
            }
            provedor.Rotas["POST /oauth/token"] = (200, "{\"access_token\":\"itk-1\"}");
        }

        [Fact]
        public void IncluirLoja_AutenticaEEnviaAsCabecalhosITIPeloRestSharp()
        {
            using (var provedor = new ProvedorLocal())
            {
                Cadastrar(provedor);
                provedor.Rotas["POST /pagamentos_iti/v1/clientes/c1/contratos/k1/lojas"] = (201, "{}");

                object retorno = null;
                Assert.True(new clsITI().ITI_Incluir_Lojas(new Dados_Base { ApiKey = "chave", id_client = "c1", id_contrato = "k1" }, new Loja { id_loja = "L1" }, ref retorno));

                Assert.IsType<Dados_Loja>(retorno);
                var token = provedor.Recebidos.Single(r => r.Rota == "POST /oauth/token");
                Assert.Contains("grant_type=client_credentials", token.Corpo);
                Assert.Contains("client_id=cliente-iti", token.Corpo);
                var loja = provedor.Recebidos.Single(r => r.Rota.EndsWith("/lojas"));
                Assert.Equal("Bearer itk-1", loja.Autorizacao);
                Assert.Equal("chave", loja.Cabecalhos["x-itau-apikey"]);
                Assert.False(string.IsNullOrEmpty(loja.Cabecalhos["x-itau-correlationID"]));
                Assert.Equal("{\"id_loja\":\"L1\"}", loja.Corpo);
            }
        }

        [Fact]
        public void ConsultarLoja_DevolveALojaComOsCamposDoProvedor()
        {
            using (var provedor = new ProvedorLocal())
            {
                Cadastrar(provedor);
                provedor.Rotas["GET /pagamentos_iti/v1/clientes/c1/contratos/k1/lojas/5"] = (200, "{\"id_loja\":\"L5\"}");

                object retorno = null;
                Assert.True(new clsITI().ITI_Consultar_Loja(new Dados_Base { ApiKey = "chave", id_client = "c1", id_contrato = "k1" }, ref retorno, 5));

                Assert.Equal("L5", (string)JObject.FromObject(retorno)["id_loja"]);
            }
        }
    }
}
