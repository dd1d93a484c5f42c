using System;
using System.Linq;
using EvneNex.DB;
using LinearMonitorCommons.Model;
using MideZo.Core;
using MideZo.Core.Model;
using Xunit;

namespace Linear.Tests.MideZoIntegracoes
{
    /// <summary>
    /// The monitor's integration jobs through the dispatcher path (FabricaProcessamento.TentarInstanciar,
    /// then BaseProcessamento.Executar on the monitor_processamentos row), on seeded rows of their
    /// own, with the outside API on a 127.0.0.1 listener.
    /// </summary>
    [Collection("MideZo monitor")]
    public class IntegracoesJobsTests
    {
        public IntegracoesJobsTests()
        {
            Assert.True(DBHelper.CarregaConfiguracoes());
            new FabricaGrupos().Construir();
            new FabricaProcessamento().Construir();
        }

        private static void Sql(string sql) => BaseModel.ExecutaQuery(sql);

        private static Processamento Executar<T>() where T : global::MideZo.Core.Modules.Processamentos.BaseProcessamento, new()
        {
            int id = new T().Id();
            var processamento = Processamento.RecuperarProcessamentos(id).Single();
            var job = FabricaProcessamento.TentarInstanciar(processamento.ReferenciaClasse);
            Assert.IsType<T>(job);
            processamento.SetarEmExecucao();
            job.Executar(processamento);
            return Processamento.RecuperarProcessamentos(id).Single();
        }

        private static long Contar(string sql)
        {
            using (var conexao = DBHelper.ConexaoBD())
            using (var reader = DBHelper.RecuperaReader(sql, conexao))
            {
                Assert.True(reader.Read());
                return Convert.ToInt64(reader.GetValue(0));
            }
        }

        [Fact]
        public void SiteMercado_ExportarProdutos_EnviaOProdutoDaFilaComTokenETiraDaFila()
        {
            using (var api = new ServidorIntegracao(caminho =>
                caminho.EndsWith("oauth/token") ? "{\"access_token\":\"tk-sm\",\"expires_in\":7200}" :
                caminho.EndsWith("loja") ? "[{\"id\":4321,\"cnpj\":\"91700000000191\"}]" : "{}"))
            {
                Sql("delete from integracao where id_integracao = 5");
                Sql($"insert into integracao (dtimplantacao, nome_integracao, filial, id_integracao, base_url, habilitado, client_id, client_secret) values (curdate(), 'SITEMERCADO', 917, 5, '{api.BaseUrl}', 1, 'cli-917', 'seg-917')");
                Sql("replace into empresa (emp_codigo, emp_razao, emp_fantasia, emp_cgc) values (917, 'LOJA 917', 'LOJA 917', '91700000000191')");
                Sql("replace into st_familia values (917, 'MERCEARIA')");
                Sql("replace into st_departamento values (917, 'MATINAIS')");
                Sql("replace into st_secao values (917, 'CAFES')");
                Sql("replace into es1p (es1_cod, es1_desc, es1_codbarra, es1_familia, es1_departamento, es1_secao) values (917001, 'CAFE TORRADO 500G', '7891000917001', 917, 917, 917)");
                Sql("delete from es1 where es1_cod = 917001");
                Sql("insert into es1 (es1_cod, es1_empresa, es1_um, es1_prvarejo, es2_qatu, es1_ativo, es1_lojavirtual) values (917001, 917, 'UN', 19.90, 12, 1, 1)");
                Sql("delete from integracao_sitemercado_produtointegracao where es1_empresa = 917");
                Sql("insert into integracao_sitemercado_produtointegracao (es1_cod, es1_empresa) values (917001, 917)");
                try
                {
                    var linha = Executar<global::MideZo.Modules.Processamentos.SiteMercado.ExportarProdutos>();

                    Assert.False(linha.PossuiErro, linha.MensagemErro);
                    var envio = api.Recebidas.Single(r => r.Caminho.EndsWith("produtointegracao"));
                    Assert.Equal("POST", envio.Metodo);
                    Assert.Equal("Bearer tk-sm", envio.Autorizacao);
                    Assert.Contains("CAFE TORRADO 500G", envio.Corpo);
                    Assert.Contains("4321", envio.Corpo);
                    Assert.Equal(0, Contar("select count(*) from integracao_sitemercado_produtointegracao where es1_empresa = 917"));
                }
                finally
                {
                    Sql("delete from integracao where id_integracao = 5");
                }
            }
        }
    }
}
