using System;
using System.Linq;
using Xunit;
using static Linear.Tests.MideZo.MonitorTestes;

namespace Linear.Tests.MideZoJobs
{
    /// <summary>
    /// The closings and WSLinear jobs the other job tests leave out, through the dispatcher path
    /// on seeded rows of their own stores (93x).
    /// </summary>
    [Collection("MideZo monitor")]
    public class MonitorJobsFinaisTests
    {
        public MonitorJobsFinaisTests()
        {
            Iniciar();
        }

        [Fact]
        public void ClassificacaoAbc_ClassificaOsProdutosVendidosNaLojaPelaParticipacao()
        {
            // Closing 42: the store's active products are copied, its sales invoices of the period
            // are totalled per product, and each product gets its class (letter and subclass) in es1
            // and its rank in es1abc: 300 of 400 (75 %) is A, the other 25 % is B.
            string mov = $"mov935estoque{DateTime.Now:MMyy}";
            Action[] restaurar =
            {
                Parametro("MONITOR_FECHAMENTO_DIARIO", "1"), Parametro("PROD_CLASS_ABC_PRAZO", "30"),
                Parametro("PROD_CLASS_ABC_TIPO", "1"), Parametro("PROD_CLASS_ABC_FAMILIA_NIVEL", "3"),
                Parametro("PROD_CLASS_ABC", "80/15/5"), Parametro("PROD_CLASS_ABC_FAMILIA", "80/15/5"),
                Parametro("PROD_CLASS_ABC_DIAS_RECLASS", "0")
            };
            Sql("replace into empresa (emp_codigo, emp_razao, emp_fantasia) values ('935', 'LOJA 935', 'LOJA 935')");
            Sql($"create table if not exists {mov} (id int)");
            EsquecerEmpresasComMovimento();
            Sql("replace into st_secao (tab_cod, tab_desc) values (935, 'SECAO 935')");
            Sql("replace into es1p (es1_cod, es1_desc, es1_secao) values (935001, 'PRODUTO 935', 935), (935002, 'PRODUTO 936', 935)");
            Sql("delete from es1 where es1_cod in (935001, 935002)");
            Sql("insert into es1 (es1_cod, es1_empresa, es1_ativo) values (935001, 935, 1), (935002, 935, 1)");
            Sql("replace into cgh (cgh_cod, cgh_desc, cgh_venda) values (9355, 'VENDA 935', 1)");
            Sql("replace into fa7 (fa7_num, fa7_serie, fa7_empresa, fa7_emis, fa7_status, fa7_cfop) values (935, '1', 935, curdate() - interval 1 day, 'N', 9355)");
            Sql("replace into fa8 (fa7_num, fa7_serie, fa7_empresa, fa8_item, fa8_data, es1_cod, fa8_quant, fa8_vtotaldesc) values "
                + "(935, '1', 935, 1, curdate() - interval 1 day, 935001, 3, 300), (935, '1', 935, 2, curdate() - interval 1 day, 935002, 1, 100)");
            try
            {
                var linha = Executar<global::MideZo.Modules.Processamentos.Fechamento.ClassificacaoAbc>();
                Assert.False(linha.PossuiErro, linha.MensagemErro);
                Assert.Equal("A1", Valor("select es1_classeabc from es1 where es1_cod = 935001 and es1_empresa = 935"));
                Assert.Equal("B1", Valor("select es1_classeabc from es1 where es1_cod = 935002 and es1_empresa = 935"));
                Assert.Equal(3m, Convert.ToDecimal(Valor("select es1_classeabcqtde from es1 where es1_cod = 935001 and es1_empresa = 935")));
                Assert.Equal("1 A1 A", Valor("select concat(es1_ranking, ' ', es1_classe, ' ', es1_classgrupo) from es1abc where es1_cod = 935001 and es1_empresa = 935"));
                Assert.Equal("2 B1 B", Valor("select concat(es1_ranking, ' ', es1_classe, ' ', es1_classgrupo) from es1abc where es1_cod = 935002 and es1_empresa = 935"));
            }
            finally
            {
                foreach (var passo in restaurar) passo();
                Sql("delete from fa8 where fa7_num = 935 and fa7_empresa = 935");
                Sql("delete from fa7 where fa7_num = 935 and fa7_empresa = 935");
                Sql("delete from cgh where cgh_cod = 9355");
                Sql("delete from es1abc where es1_empresa = 935");
                Sql("delete from es1 where es1_cod in (935001, 935002)");
                Sql("delete from es1p where es1_cod in (935001, 935002)");
                Sql("delete from st_secao where tab_cod = 935");
                Sql($"drop table if exists {mov}");
                Sql("delete from empresa where emp_codigo = '935'");
                EsquecerEmpresasComMovimento();
            }
        }

        [Fact]
        public void ApagarTabelasTemporarias_GuardaAsDeMenosDeDoisDiasEParaComOParametroManter()
        {
            // Closing 81 drops the store database's tables named with a 15-digit suffix once they
            // are two days old (a table's creation time can't be set back here, so only the kept
            // side is seen); MANTER_TABELAS_TEMPORARIAS = 1 stops it before any drop.
            const string tabela = "tab936000000000000001";
            Sql($"create table if not exists {tabela} (id int)");
            var diario = Parametro("MONITOR_FECHAMENTO_DIARIO", "1");
            var manter = Parametro("MANTER_TABELAS_TEMPORARIAS", "1");
            try
            {
                var parado = Executar<global::MideZo.Modules.Processamentos.Fechamento.ApagarTabelasTemporarias>();
                Assert.True(parado.PossuiErro);
                Assert.Contains("MANTER_TABELAS_TEMPORARIAS", parado.MensagemErro);

                manter();
                manter = Parametro("MANTER_TABELAS_TEMPORARIAS", "0");
                var linha = Executar<global::MideZo.Modules.Processamentos.Fechamento.ApagarTabelasTemporarias>();
                Assert.False(linha.PossuiErro, linha.MensagemErro);
                Assert.Equal(tabela, Valor($"select table_name from information_schema.tables where table_schema = database() and table_name = '{tabela}'"));
            }
            finally
            {
                manter();
                diario();
                Sql($"drop table if exists {tabela}");
            }
        }

        [Fact]
        public void WSLinear_TransmiteArquivoGed_MarcaAsNotasSemXmlNaPasta()
        {
            // Job 71 walks the first two monthly tables (by name) with NFC-e not yet in the GED
            // (idGed 0, authorized, cancelled or voided) and sends each one's XML from the NFC-e
            // folder; a row whose file is missing gets idGed -999 so it isn't tried again. Two
            // tables of 2021 and 2022 of store 936 come first, so only they are walked.
            var wsLinear = WSLinearHabilitado();
            var tabelas = new[] { new DateTime(2021, 1, 10), new DateTime(2022, 1, 10) }
                .Select(dia => new EvneNex.Entities.Vendas.wsLinear_arqs().CriarTabelaWsLinear(dia)).ToArray();
            foreach (var tabela in tabelas)
                Sql($"insert into {tabela} (data, datamov, caixa, rv, num_nfce, serie, loja, tipo_arq, status_arq, chavenfe, idged) values (curdate(), curdate(), 1, 1, 936, 1, 936, 1, 1, '9360', 0)");
            try
            {
                var linha = Executar<global::MideZo.Modules.Processamentos.WSLinear.TransmiteArquivoGed>();
                Assert.False(linha.PossuiErro, linha.MensagemErro);
                foreach (var tabela in tabelas)
                    Assert.Equal(-999, Convert.ToInt32(Valor($"select idged from {tabela} where loja = 936")));
            }
            finally
            {
                wsLinear();
                foreach (var tabela in tabelas) Sql($"drop table if exists {tabela}");
            }
        }

        [Fact]
        public void WSLinear_EnviaGedPendente_ApagaOsPendentesEPoeNaPastaDeErroOQueNaoLe()
        {
            // Job 66 walks the NFC-e folder of XMLs waiting for the GED, one folder per store
            // (LJnnn): a file named PENDENTE is deleted unsent, and a file that isn't XML goes to
            // the store's ERRO folder of the month and day.
            var wsLinear = WSLinearHabilitado();
            Sql("replace into empresa (emp_codigo, emp_razao, emp_fantasia) values ('936', 'LOJA 936', 'LOJA 936')");
            string pasta = System.IO.Path.Combine(EvneNex.Model.clsGeralBM.RetornaDiretorioBase().Replace('\\', '/'), "NFCe/PendenteEnvioGED/LJ936");
            System.IO.Directory.CreateDirectory(pasta);
            System.IO.File.WriteAllText(System.IO.Path.Combine(pasta, "NFe936-PENDENTE.xml.001"), "<NFe/>");
            System.IO.File.WriteAllText(System.IO.Path.Combine(pasta, "NFe936-procNFe.xml.001"), "nao e xml");
            try
            {
                var linha = Executar<global::MideZo.Modules.Processamentos.WSLinear.EnviaGedPendente>();
                Assert.False(linha.PossuiErro, linha.MensagemErro);
                Assert.Empty(System.IO.Directory.GetFiles(pasta));
                Assert.True(System.IO.File.Exists(System.IO.Path.Combine(pasta, $"ERRO/{DateTime.Now:MM-yyyy}/Dia-{DateTime.Now:dd}/NFe936-procNFe.xml.001")));
            }
            finally
            {
                wsLinear();
                System.IO.Directory.Delete(pasta, true);
                Sql("delete from empresa where emp_codigo = '936'");
            }
        }
    }
}
