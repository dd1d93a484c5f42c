using System;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using LinearMonitorCommons.Model;
using Linear.Tests.ZenriVanIntegracoes;
using Xunit;
using static Linear.Tests.MideZo.MonitorTestes;

namespace Linear.Tests.MideZoJobs
{
    /// <summary>
    /// Scudra, PDV load returns, the central API's imports and updates, and the RFB consultation,
    /// through the dispatcher path on seeded rows of their own stores (92x), with the outside API
    /// on a 127.0.0.1 listener.
    /// </summary>
    [Collection("MideZo monitor")]
    public class MonitorJobsDiversosTests
    {
        public MonitorJobsDiversosTests()
        {
            Iniciar();
        }

        /// <summary>The job's own tables are made by the monitor's migration, run at its start.</summary>
        private static void Migrar(string tabela)
        {
            if (!BaseModel.TabelaExiste(tabela)) global::MideZo.Migration.Executar();
        }

        /// <summary>Points the central API at the listener and gives back a step that puts it back.</summary>
        private static Action ApiCentral(ServidorLocal servidor)
        {
            string antigo = Environment.GetEnvironmentVariable("MIDEZO_API_HOST");
            Environment.SetEnvironmentVariable("MIDEZO_API_HOST", new Uri(servidor.BaseUrl).Authority);
            return () => Environment.SetEnvironmentVariable("MIDEZO_API_HOST", antigo);
        }

        private static ServidorLocal Scudra(int filial)
        {
            var scudra = new ServidorLocal(caminho => caminho.EndsWith("v1/auth") ? "{\"token\":\"tk-scudra\",\"expires_in\":7200}" : "{}");
            Sql("delete from integracao where id_integracao = 8");
            Sql($"insert into integracao (dtimplantacao, nome_integracao, filial, id_integracao, base_url, habilitado, username, pwd) values (curdate(), 'SCUDRA', {filial}, 8, '{scudra.BaseUrl}', 1, 'loja{filial}', 'senha{filial}')");
            typeof(global::MideZo.Model.Integracao).GetField("integracaoScudra", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Static)
                .SetValue(null, new global::MideZo.Model.Integracao(global::MideZo.Model.Integracao.IdIntegracao.SCUDRA));
            return scudra;
        }

        [Fact]
        public void Scudra_ExportaVendaDiaria_EnviaAVendaDeOntemComOTelefoneDoCliente()
        {
            // Job 60 resumes the day after the last recorded day and sends each store's receipts
            // with the customer's phone.
            Migrar("vendas_enviadas_scudra");
            var ontem = DateTime.Today.AddDays(-1);
            string log = $"log921venda{ontem:MMyy}";
            Sql("replace into empresa (emp_codigo, emp_razao, emp_fantasia) values ('921', 'LOJA 921', 'LOJA 921')");
            Sql("replace into cg1 (cg1_cod, cg1_nome, cg1_cpf, cg1_tipopessoa, cg1_fone) values (921, 'CLIENTE 921', '92100000000', 'F', '1192100000')");
            Sql($"create table if not exists {log} (caixa varchar(3), cupom varchar(6), tipo int, data date, hora time, promo int, quant decimal(10,3), codprod int, prunit decimal(10,2), codcli bigint)");
            Sql($"insert into {log} values ('001', '000921', 1, '{ontem:yyyy-MM-dd}', '10:00:00', 0, 2, 921001, 5.5, 921)");
            Sql("delete from vendas_enviadas_scudra");
            Sql("insert into vendas_enviadas_scudra (data_das_vendas, enviado_com_sucesso) values (curdate() - interval 2 day, 1)");
            using (var scudra = Scudra(921))
                try
                {
                    var linha = Executar<global::MideZo.Modules.Processamentos.Scudra.ExportaVendaDiaria>();
                    Assert.False(linha.PossuiErro, linha.MensagemErro);
                    Assert.Equal(1, Convert.ToInt32(Valor("select enviado_com_sucesso from vendas_enviadas_scudra where data_das_vendas = curdate() - interval 1 day")));
                    Assert.Contains(scudra.Recebidas, r => r.Corpo.Contains("1192100000") && r.Corpo.Contains("921001"));
                }
                finally
                {
                    Sql("delete from integracao where id_integracao = 8");
                    Sql("delete from vendas_enviadas_scudra");
                    Sql($"drop table if exists {log}");
                    Sql("delete from cg1 where cg1_cod = 921");
                    Sql("delete from empresa where emp_codigo = '921'");
                }
        }

        [Fact]
        public void Scudra_ExportaEstoqueDiario_TerminaComProdutoAtivoSemCodigoDeBarras()
        {
            // Job 61 pages each store's active products with a barcode; the last active product
            // has none, so the page after the first comes back empty.
            Migrar("estoques_enviados_scudra");
            Sql("replace into empresa (emp_codigo, emp_razao, emp_fantasia) values ('922', 'LOJA 922', 'LOJA 922')");
            Sql("delete from es1 where es1_cod in (922001, 922002)");
            Sql("insert into es1 (es1_cod, es1_empresa, es1_ativo, es2_qatu) values (922001, 922, 1, 7), (922002, 922, 1, 3)");
            Sql("replace into es1p (es1_cod, es1_desc) values (922001, 'PRODUTO 922'), (922002, 'PRODUTO 923')");
            Sql("replace into es1a (es1_codbarra, es1_cod) values ('7890000922001', 922001)");
            Sql("delete from estoques_enviados_scudra");
            using (var scudra = Scudra(922))
                try
                {
                    var execucao = Task.Run(() => Executar<global::MideZo.Modules.Processamentos.Scudra.ExportaEstoqueDiario>());
                    Assert.True(execucao.Wait(TimeSpan.FromSeconds(60)), "o job não terminou");
                    Assert.False(execucao.Result.PossuiErro, execucao.Result.MensagemErro);
                    Assert.Equal("922001 1", Valor("select concat(ultimo_codigo_enviado, ' ', enviado_com_sucesso) from estoques_enviados_scudra where codigo_empresa = 922 and data_envio = curdate()"));
                    Assert.Contains(scudra.Recebidas, r => r.Metodo == "PUT" && r.Corpo.Contains("922001"));
                }
                finally
                {
                    Sql("delete from integracao where id_integracao = 8");
                    Sql("delete from estoques_enviados_scudra");
                    Sql("delete from es1a where es1_cod = 922001");
                    Sql("delete from es1p where es1_cod in (922001, 922002)");
                    Sql("delete from es1 where es1_cod in (922001, 922002)");
                    Sql("delete from empresa where emp_codigo = '922'");
                }
        }

        [Fact]
        public void CargaPdvRetorno_GravaORetornoDoCaixaEFinalizaACarga()
        {
            // Job 18 reads the store's return folder on the concentrator: PRPRD0923.001 is till
            // 001's return of load 923, which had only that till, so the load is finished (5).
            Migrar("configuracoes_carga_centralizada");
            string rx = Path.Combine(Path.GetTempPath(), "carga923rx");
            Directory.CreateDirectory(rx);
            File.WriteAllLines(Path.Combine(rx, "PRPRD0923.001"), new[] { "0000000923", "md5cupom923", "md5exe923" });
            var expTipo = Parametro("EXP_TIPO", "2");
            Sql("insert into configuracoes_carga_centralizada (leitor_retorno_cargas, distribuidor_cargas, maquina_concentrador) values ('concentrador', 'concentrador', 1)");
            var configuracao = Valor("select max(id) from configuracoes_carga_centralizada");
            Sql($"insert into diretorios_carga_centraliza (id_monitor_parametro, codigo, caminho_rx, caminho_tx) values ({configuracao}, 923, '{rx}', '{rx}')");
            Sql("replace into carga_pdv (controle, emp_codigo, status, tipo_carga, caixas_envio, data_hora_cadastro) values (923, 923, 2, 1, '1', now())");
            try
            {
                var linha = Executar<global::MideZo.Modules.Processamentos.Interno.CargaPdvRetorno>();
                Assert.False(linha.PossuiErro, linha.MensagemErro);
                Assert.Equal("1 md5exe923", Valor("select concat(status, ' ', md5_exe) from carga_pdv_status where controle = 923 and caixa = '001'"));
                Assert.Equal(5, Convert.ToInt32(Valor("select status from carga_pdv where controle = 923")));
                Assert.Empty(Directory.GetFiles(rx));
            }
            finally
            {
                expTipo();
                Sql($"delete from diretorios_carga_centraliza where id_monitor_parametro = {configuracao}");
                Sql($"delete from configuracoes_carga_centralizada where id = {configuracao}");
                Sql("delete from carga_pdv_status where controle = 923");
                Sql("delete from carga_pdv where controle = 923");
                Directory.Delete(rx, true);
            }
        }

        [Fact]
        public void MensagensHumanizadas_GravaAMensagemComSeuTipoEOsIndicadores()
        {
            // Job 63 imports the central API's messages: the type, the message with its active and
            // database flags, and for an NFCe type the contingency flag of the rejection.
            using (var api = new ServidorLocal("{\"error_messages\":[{\"id\":9241,\"error_number\":924,\"description\":\"Rejeicao 924\",\"error_type\":{\"id\":9924,\"description\":\"NFCe\"},"
                + "\"contigency\":true,\"updated_at\":\"2026-12-01T10:00:00\",\"is_active\":true,\"database_error\":true,\"was_destroyed\":false}]}"))
            {
                var restaurar = ApiCentral(api);
                try
                {
                    var linha = Executar<global::MideZo.Modules.Processamentos.Interno.MensagensHumanizadas>();
                    Assert.False(linha.PossuiErro, linha.MensagemErro);
                    Assert.Equal("NFCe", Valor("select descricao from erros_humanizados_tipo where err_tipo = 9924"));
                    Assert.Equal("1 1 Rejeicao 924", Valor("select concat(err_ativo, ' ', err_mysql, ' ', err_descricao_view) from erros_humanizados where id_integracao = 9241 and err_codigo = 924 and err_tipo = 9924"));
                    Assert.Equal(1, Convert.ToInt32(Valor("select contingencia from erros_humanizados_tipo_nfce where rejeicao = 924 and err_tipo = 9924")));
                }
                finally
                {
                    restaurar();
                    Sql("delete from erros_humanizados where err_tipo = 9924");
                    Sql("delete from erros_humanizados_tipo_nfce where err_tipo = 9924");
                    Sql("delete from erros_humanizados_tipo where err_tipo = 9924");
                }
            }
        }

        [Fact]
        public void ImportaPlanoFundo_GravaOPlanoEOArquivoBaixado()
        {
            // Job 76 imports the central API's backgrounds and keeps each downloaded image in
            // plano_de_fundo_arquivo.
            Migrar("plano_de_fundo_arquivo");
            ServidorLocal api = null;
            api = new ServidorLocal(caminho => caminho.EndsWith(".png") ? "imagem 925"
                : "{\"backgrounds\":[{\"id\":925,\"background_file\":\"" + api.BaseUrl + "fundo925.png\",\"is_active\":true,\"updated_at\":\"2026-12-01T10:00:00\",\"solution_id\":1,\"was_destroyed\":false}]}");
            var restaurar = ApiCentral(api);
            try
            {
                var linha = Executar<global::MideZo.Modules.Processamentos.Interno.ImportaPlanoFundo>();
                Assert.False(linha.PossuiErro, linha.MensagemErro);
                Assert.Equal("1 imagem 925", Valor("select concat(p.ativo, ' ', cast(a.arquivo as char)) from planos_de_fundo p join plano_de_fundo_arquivo a on a.plano_fundo_id = p.id where p.id_integracao = 925"));
            }
            finally
            {
                restaurar();
                api.Dispose();
                Sql("delete p, a from planos_de_fundo p left join plano_de_fundo_arquivo a on a.plano_fundo_id = p.id where p.id_integracao = 925");
            }
        }

        [Fact]
        public void AtualizacaoZenbeZo_GuardaOPacoteBaixado()
        {
            // Job 93 asks for the POS's update with its stored version and keeps the package.
            ServidorLocal api = null;
            api = new ServidorLocal(caminho => caminho.EndsWith(".zip") ? "pacote zenbezo 927"
                : "{\"solutions\":[{\"id\":4,\"assembly_version\":{\"major\":2,\"minor\":0,\"build_number\":0,\"revision\":0},\"download_path\":\"" + api.BaseUrl + "zenbezo927.zip\",\"dependencies\":[]}]}");
            var restaurar = ApiCentral(api);
            try
            {
                var linha = Executar<global::MideZo.Modules.Processamentos.ZenbeZo.AtualizacaoZenbeZo>();
                Assert.False(linha.PossuiErro, linha.MensagemErro);
                Assert.Equal("18 pacote zenbezo 927", Valor("select concat(arquivo_tamanho, ' ', cast(arquivo as char)) from versao_zenbezo"));
            }
            finally
            {
                restaurar();
                api.Dispose();
                Sql("delete from versao_zenbezo");
            }
        }

        [Fact]
        public void AtualizaSistema_PerguntaPelasAtualizacoesComAVersaoDoBanco()
        {
            // Job 43 asks the central API for updates with the version the database gives
            // (versao_completa '0' is 0.0.0.0); none is available, so nothing else runs.
            string atualizador = AppDomain.CurrentDomain.BaseDirectory + "LinearMonitorUpdate.exe";
            bool semAtualizador = !File.Exists(atualizador);
            if (semAtualizador) File.WriteAllText(atualizador, "");
            var versao = Valor("select versao_completa from versao limit 1");
            Sql("update versao set versao_completa = '0'");
            using (var api = new ServidorLocal("{\"solutions\":[]}"))
            {
                var restaurar = ApiCentral(api);
                try
                {
                    var linha = Executar<global::MideZo.Modules.Processamentos.Interno.AtualizaSistema>();
                    Assert.False(linha.PossuiErro, linha.MensagemErro);
                    Assert.Contains(api.Recebidas, r => r.Caminho.EndsWith("available_versions") && r.Corpo.Contains("{\"build_number\":0,\"major\":0,\"minor\":0,\"revision\":0}"));
                }
                finally
                {
                    restaurar();
                    Sql($"update versao set versao_completa = '{versao}'");
                    if (semAtualizador) File.Delete(atualizador);
                }
            }
        }

        [Fact]
        public void ConsultaRFB_ConsultaNFeECTeDaEmpresaComOCertificadoSelecionado()
        {
            // Job 105 runs the SEFAZ client of LinearNet for each store with the automatic
            // consultation parameter on.
            Sql("replace into parametro (empresa, pr_chave, pr_valor) values (928, 'NF_E_CONSULTA_RFB_AUTOMATICA', '1')");
            try
            {
                var linha = Executar<global::MideZo.Modules.Processamentos.Interno.ConsultaRFB>();
                Assert.False(linha.PossuiErro, linha.MensagemErro);
                var cliente = AppDomain.CurrentDomain.GetAssemblies().Single(a => a.GetName().Name == "NFeLinear");
                var consultas = (System.Collections.Generic.List<Tuple<int, string, string, DateTime>>)cliente.GetType("NFeLinear.Funcao").GetField("Consultas").GetValue(null);
                Assert.Contains(consultas, c => c.Item1 == 928 && c.Item2 == "NFe");
                Assert.Contains(consultas, c => c.Item1 == 928 && c.Item2 == "CTe");
            }
            finally
            {
                Sql("delete from parametro where empresa = 928 and pr_chave = 'NF_E_CONSULTA_RFB_AUTOMATICA'");
            }
        }
    }
}
