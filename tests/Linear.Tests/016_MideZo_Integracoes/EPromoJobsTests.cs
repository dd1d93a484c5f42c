using System;
using System.Linq;
using LinearMonitorCommons.Model;
using Xunit;
using static Linear.Tests.MideZo.MonitorTestes;

namespace Linear.Tests.MideZoIntegracoes
{
    /// <summary>
    /// The SGWeb app-promotion jobs (E-Promo) through the dispatcher, with login_sgweb pointing at
    /// a 127.0.0.1 listener and queue rows of store 960.
    /// </summary>
    [Collection("MideZo monitor")]
    public class EPromoJobsTests
    {
        private const string Codigo = "0123456789abcdef0123456789abcdef0960";

        public EPromoJobsTests()
        {
            Iniciar();
            if (!BaseModel.TabelaExiste("promocao_app_sgweb")) global::MideZo.Migration.Executar();
        }

        [Fact]
        public void ExportarPromocao_EnviaAInclusaoEAExclusaoComTokenETiraAsLinhasDaFila()
        {
            const string json = "{\"cnpjEmpresa\":\"96000000000191\",\"numero\":960001,\"precoPromocao\":4.99}";
            using (var epromo = new ServidorIntegracao(caminho =>
                caminho.EndsWith("token-api") ? "{\"content\":{\"token\":\"tk-epromo\",\"validoDe\":\"2026-01-01T00:00:00\",\"validoAte\":\"2026-01-02T00:00:00\",\"expiraEm\":60}}" : "{}"))
            {
                Sql("delete from login_sgweb");
                Sql($"insert into login_sgweb (url_base, usuario, senha, usa_epromo) values ('{epromo.BaseUrl}', '{Codigo}', 'senha960', 1)");
                // The token is kept for the whole process: this run asks the listener for its own.
                global::MideZo.Model.SGWeb.Autenticacao.Token.Chave = null;
                Sql("delete from promocao_app_sgweb where promocao_empresa = 960");
                Sql("delete from promocao_app_sgweb_logs where promocao_empresa = 960");
                Sql("delete from promocoes_epromo where es1b_id in (960001, 960002)");
                Sql("insert into promocoes_epromo (es1b_id) values (960002)");
                Sql($"insert into promocao_app_sgweb (operacao, promocao_codigo, promocao_empresa, json, data_hora_integracao, entidade, liberado_para_integracao) values (1, 960001, 960, '{json}', now(), 'PROMOCAO_APP', 1), (2, 960002, 960, null, now(), 'PROMOCAO_APP', 1)");
                var inicio = DateTime.Now.AddSeconds(-1);
                try
                {
                    var linha = Executar<global::MideZo.Modules.Processamentos.SGWeb.AppPromocao.ExportarPromocao>();

                    Assert.False(linha.PossuiErro, linha.MensagemErro);
                    Assert.False(linha.EmExecucao);
                    Assert.True(linha.DataUltimaExecucao >= inicio);
                    Assert.Contains(Codigo, epromo.Recebidas.Single(r => r.Caminho == "/seguranca/autenticacao/token-api").Corpo);
                    var inclusao = epromo.Recebidas.Single(r => r.Caminho == "/app/promocao-etl");
                    Assert.Equal("POST", inclusao.Metodo);
                    Assert.Equal("Bearer tk-epromo", inclusao.Autorizacao);
                    Assert.Equal(json, inclusao.Corpo);
                    var exclusao = epromo.Recebidas.Single(r => r.Caminho == "/app/promocao-etl/960002");
                    Assert.Equal("DELETE", exclusao.Metodo);
                    Assert.Equal("Bearer tk-epromo", exclusao.Autorizacao);
                    Assert.Equal(0L, Convert.ToInt64(Valor("select count(*) from promocao_app_sgweb where promocao_empresa = 960")));
                    Assert.Equal("960001", Convert.ToString(Valor("select group_concat(es1b_id) from promocoes_epromo where es1b_id in (960001, 960002)")));
                    Assert.Equal(2L, Convert.ToInt64(Valor("select count(*) from promocao_app_sgweb_logs where promocao_empresa = 960 and codigo_retorno = 200 and data_requisicao = curdate()")));
                }
                finally
                {
                    Sql("delete from promocao_app_sgweb where promocao_empresa = 960");
                    Sql("delete from promocao_app_sgweb_logs where promocao_empresa = 960");
                    Sql("delete from promocoes_epromo where es1b_id in (960001, 960002)");
                    Sql("delete from login_sgweb");
                }
            }
        }
    }
}
