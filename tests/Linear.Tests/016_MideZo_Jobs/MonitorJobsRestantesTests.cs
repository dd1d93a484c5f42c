using System;
using System.Linq;
using EvneNex.DB;
using LinearMonitorCommons.Model;
using MideZo.Core;
using MideZo.Core.Model;
using Linear.Tests.MideZoIntegracoes;
using Xunit;

namespace Linear.Tests.MideZoJobs
{
    /// <summary>
    /// The monitor's loyalty exports, ERP jobs and closings through the dispatcher path
    /// (FabricaProcessamento.TentarInstanciar, then BaseProcessamento.Executar on the job's row), on
    /// seeded rows of their own, with the outside API on a 127.0.0.1 listener.
    /// </summary>
    [Collection("MideZo monitor")]
    public class MonitorJobsRestantesTests
    {
        public MonitorJobsRestantesTests()
        {
            Assert.True(DBHelper.CarregaConfiguracoes());
            Assert.NotNull(typeof(global::MideZo.Modules.Processamentos.LimparPedidosParciais).Assembly);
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

        private static object Valor(string sql)
        {
            using (var conexao = DBHelper.ConexaoBD())
            using (var reader = DBHelper.RecuperaReader(sql, conexao))
                return reader.Read() ? reader.GetValue(0) : null;
        }

        private static void Integracao(string nome, int id, int filial, string url, string versao) =>
            Sql($"replace into integracao (dtimplantacao, nome_integracao, filial, id_integracao, base_url, habilitado, client_id, token, versao) values (curdate(), '{nome}', {filial}, {id}, '{url}', 1, 'loja{filial}@teste', 'tk-{filial}', '{versao}')");

        [Fact]
        public void CresceVendas_ExportaVendasTotal_EnviaOTotalDeOntemEGravaOControle()
        {
            var ontem = DateTime.Today.AddDays(-1);
            string tabela = $"log931venda{ontem:MMyy}";
            using (var api = new ServidorIntegracao(c => "{}"))
            {
                Integracao("CRESCEVENDAS", 17, 931, api.BaseUrl, "2");
                Sql($"drop table if exists {tabela}");
                Sql($"create table {tabela} (cupom int, total decimal(10,2), desconto decimal(10,2), acrescimo decimal(10,2), data date, tipo int)");
                Sql($"insert into {tabela} values (1, 100, 10, 2, '{ontem:yyyy-MM-dd}', 1), (2, 50, 0, 0, '{ontem:yyyy-MM-dd}', 1), (3, 70, 0, 0, '{ontem:yyyy-MM-dd}', 2)");
                Sql("create table if not exists crescevendas_controle_totalvendas (filial int not null primary key, data_ultima_exportacao datetime, possui_erro smallint not null default 0, json_envio mediumtext, json_resposta mediumtext)");
                Sql("delete from crescevendas_controle_totalvendas where filial = 931");
                try
                {
                    var linha = Executar<global::MideZo.Modules.Processamentos.CresceVendas.ExportaVendasTotal>();
                    Assert.False(linha.PossuiErro, linha.MensagemErro);

                    var envio = api.Recebidas.Single(r => r.Caminho.EndsWith("admin/api/v2/shops/overall"));
                    Assert.Equal("POST", envio.Metodo);
                    Assert.Contains("\"quantity\":2", envio.Corpo);
                    Assert.Contains("\"total\":142", envio.Corpo);
                    Assert.Equal(ontem, Convert.ToDateTime(Valor("select data_ultima_exportacao from crescevendas_controle_totalvendas where filial = 931")));
                    Assert.Equal(0, Convert.ToInt32(Valor("select possui_erro from crescevendas_controle_totalvendas where filial = 931")));
                }
                finally
                {
                    Sql($"drop table if exists {tabela}");
                    Sql("delete from integracao where filial = 931");
                }
            }
        }

        [Fact]
        public void MercaFacil_ExportaOperadores_EnviaOsOperadoresDaLojaComTokenEGravaOControle()
        {
            using (var api = new ServidorIntegracao(c => "{\"success\":true}"))
            {
                Integracao("MERCAFACIL", 10, 932, api.BaseUrl, "2.2");
                Sql("delete from operador where numero in (93201, 93202)");
                Sql("insert into operador (numero, nome, cpf, empresa) values (93201, 'ANA CAIXA', '11122233344', 932), (93202, 'BIA OUTRA LOJA', '55566677788', 933)");
                Sql("create table if not exists mercafacil_controle_operadores (filial int not null primary key, data_ultima_exportacao datetime, possui_erro smallint not null default 0, json_envio mediumtext, json_resposta mediumtext)");
                Sql("delete from mercafacil_controle_operadores where filial = 932");
                try
                {
                    var linha = Executar<global::MideZo.Modules.Processamentos.MercaFacil.ExportaOperadores>();
                    Assert.False(linha.PossuiErro, linha.MensagemErro);

                    var envio = api.Recebidas.Single(r => r.Caminho.EndsWith("api/v2/operators"));
                    Assert.Equal("Bearer tk-932", envio.Autorizacao);
                    Assert.Contains("ANA CAIXA", envio.Corpo);
                    Assert.DoesNotContain("BIA OUTRA LOJA", envio.Corpo);
                    Assert.Equal(0, Convert.ToInt32(Valor("select possui_erro from mercafacil_controle_operadores where filial = 932")));
                }
                finally
                {
                    Sql("delete from operador where numero in (93201, 93202)");
                    Sql("delete from integracao where filial = 932");
                }
            }
        }
    }
}
