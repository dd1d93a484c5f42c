using System;
using System.Data;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using EvneNex;
using EvneNex.ConcentradorNet.Controller;
using EvneNex.DB;
using EvneNex.Entities.Vendas;
using EvneNex.Model;
using EvneNex.Services;
using Linear.Tests.LinearMonitorUITests;
using Xunit;
using static Linear.Tests.DorveToNFCe.WsNFCeTests;

namespace Linear.Tests.EvneNexCore
{
    [Collection("EvneNex banco")]
    public class CoreJobsTests
    {
        private static wsLinear_arqs Registro(string tabela, int loja, long numero, string chave) => new wsLinear_arqs
        {
            NomeTabela = tabela,
            data = "2025-07-10",
            datamov = "2025-07-10",
            hora = "10:00:00",
            NomeArq = "NFCe" + chave,
            loja = loja,
            caixa = 1,
            serie = 1,
            num_nfce = numero,
            rv = numero,
            tipo_arq = 1,
            WsCstat = 100,
            ChaveNFe = chave,
        };

        private static string Chave(string aamm, int loja, long numero) => $"35{aamm}00000000000191650{loja:00}{numero:000000000}1000000000".Substring(0, 44);

        [Fact]
        public void SenhaValida_ComparaSenhaCodificadaDoUsuario()
        {
            // us_senha keeps each character shifted by 71 in the Windows ANSI code page:
            // "ab12" is stored as "¨©xy".
            Executa("replace into usuario (us_cod, us_nome, us_sigla, us_senha, operador, ativo) values (@c, 'TESTE 012', 'T12', @s, 0, 1)",
                    ("@c", 91201), ("@s", "¨©xy"));

            Assert.True(Usuario.SenhaValida(91201, "ab12"));
            Assert.False(Usuario.SenhaValida(91201, "ab13"));
            Assert.False(Usuario.SenhaValida(91299, "ab12"));
        }

        [Fact]
        public void RegistroDeArquivos_CriaTabelaDoMesGravaLocalizaERemove()
        {
            var tabela = new wsLinear_arqs().CriarTabelaWsLinear(new DateTime(2025, 6, 15));
            Assert.Equal("wslinear0625_arqs", tabela);

            var chave = Chave("2506", 91, 123);
            Executa($"delete from {tabela} where loja = 91");
            var arq = Registro(tabela, 91, 123, chave);
            arq.data = "2025-06-15";
            Assert.True(arq.Gravar());

            // The month table is chosen from the key (characters 2-5, yyMM).
            var achado = new wsLinear_arqs().LocalizarChaveNFCe(chave);
            Assert.NotNull(achado);
            Assert.Equal(123, achado.num_nfce);
            Assert.Equal(91, achado.loja);

            Assert.True(new wsLinear_arqs { NomeTabela = tabela }.RemoverDadosChaveNormal(chave));
            Assert.Null(new wsLinear_arqs().LocalizarChaveNFCe(chave, false));
        }

        [Fact]
        public void RegistroDeArquivos_DataNaoInformadaCriaATabelaDoMesAtual()
        {
            var tabela = new wsLinear_arqs().CriarTabelaWsLinear(default(DateTime));

            Assert.Equal("wslinear" + DateTime.Now.ToString("MMyy") + "_arqs", tabela);
        }

        [Fact]
        public void PesquisarSaltosNumeracao_AchaLacunaNaoInutilizada()
        {
            var tabela = new wsLinear_arqs().CriarTabelaWsLinear(new DateTime(2025, 7, 15));
            Executa($"delete from {tabela} where loja = 92");
            Executa("delete from cydero_fxinut where Filial = 92");
            foreach (var numero in new long[] { 1, 2, 3, 6, 7, 12 })
                Registro(tabela, 92, numero, Chave("2507", 92, numero)).Gravar();

            // 8..11 was already voided, so only 4..5 is left to void.
            Executa("insert into cydero_fxinut (Data, Caixa, Serie, Filial, NumINI, NumFIM, nProt) values ('2025-07-11', 1, 1, 92, 8, 11, '135200000000001')");

            var lacunas = new InutilizacaoService().PesquisarSaltosNumeracao(92, new DateTime(2025, 7, 1));

            var lacuna = Assert.Single(lacunas);
            Assert.Equal(92, lacuna.nLojaNFCe);
            Assert.Equal(1, lacuna.nCaixa);
            Assert.Equal(1, lacuna.iSerieNFCe);
            Assert.Equal(4, lacuna.lNumNFCeIni);
            Assert.Equal(5, lacuna.lNumNFCeFin);
        }

        [Fact]
        public void PesquisarSaltosNumeracaoOld_TodasAsLojasSemProtocoloAchaLacuna()
        {
            var tabela = new wsLinear_arqs().CriarTabelaWsLinear(new DateTime(2025, 4, 15));
            Executa($"delete from {tabela} where loja in (93, 95)");
            // Stores 93 and 95 share till 93 and series 1; only store 93 skips 4 and 5.
            foreach (var (loja, numeros) in new[] { (93, new long[] { 1, 2, 3, 6, 7 }), (95, new long[] { 1, 2, 3, 4, 5, 6, 7 }) })
                foreach (var numero in numeros)
                {
                    var arq = Registro(tabela, loja, numero, Chave("2504", loja, numero));
                    arq.data = "2025-04-15";
                    arq.caixa = 93;
                    arq.Gravar();
                }

            // Store 0 searches every store of the month.
            var lacunas = Util.PesquisarSaltosNumeracao_old(tabela, 0, false, new DateTime(2025, 4, 1));

            var lacuna = Assert.Single(lacunas, l => l.nCaixa == 93);
            Assert.Equal(93, lacuna.nLojaNFCe);
            Assert.Equal(4, lacuna.lNumNFCeIni);
            Assert.Equal(5, lacuna.lNumNFCeFin);
            Executa($"delete from {tabela} where loja in (93, 95)");
        }

        [Fact]
        public void ValidaFaixaNumeracao_FimAlemDoMaiorVendidoOfereceOMaiorVendido()
        {
            // Till 1 of store 96 sold up to CF-e 100 this month; the range asked for ends at 120.
            var logCfe = "log096cfe" + DateTime.Now.ToString("yyMM");
            Executa($"create table if not exists {logCfe} (caixa varchar(3), serie varchar(3), num_cfe int)");
            Executa($"delete from {logCfe}");
            Executa($"insert into {logCfe} values ('001', '1', 100)");
            long fim = 120;
            try
            {
                using (Apoio.RespondeMensagens(DialogResult.Yes))
                    Assert.True(Util.ValidaFaixaNumeracao(96, 1, 1, 95, ref fim));
                Assert.Equal(100, fim);
            }
            finally
            {
                Executa($"drop table {logCfe}");
            }
        }

        [Fact]
        public void CancelamentoPendente_CriaATabelaDoMesEGravaOCancelamento()
        {
            var cancPend = new wsLinear_CancPend();
            Executa("drop table if exists wsLinear0525_CancPend");

            Assert.Equal("wsLinear0525_CancPend", cancPend.CriarTabelaWsLinearCancPend(new DateTime(2025, 5, 15)));
            Assert.True(cancPend.Inserir(1, 94, "2025-05-15", "10", "10", Chave("2505", 94, 10)));
            Executa("drop table wsLinear0525_CancPend");
        }

        [Fact]
        public void CancelamentoPendente_DataNaoInformadaCriaATabelaDoMesAtual()
        {
            var tabela = new wsLinear_CancPend().CriarTabelaWsLinearCancPend(default(DateTime));

            Assert.Equal("wsLinear" + DateTime.Now.ToString("MMyy") + "_CancPend", tabela);
        }

        [Fact]
        public void ExecucaoPermitida_DropTableIfExistsOlhaATabelaNomeada()
        {
            Executa("create table if not exists core_drop_se_existe (id int)");
            Assert.True(DBHelper.ExecucaoPermitida("drop table if exists core_drop_se_existe"));
            Executa("drop table core_drop_se_existe");
            Assert.False(DBHelper.ExecucaoPermitida("drop table if exists core_drop_se_existe"));
        }

        [Fact]
        public void AdicionarArquivosTransmissao_JuntaOsArquivosDeTodasAsPastas()
        {
            var raiz = Path.Combine(Path.GetTempPath(), "integ012_" + Guid.NewGuid().ToString("N"));
            Executa("delete from integracao_arquivos_itens where filial = 912");
            Executa("delete from integracao_arquivos_diretorios where id_integracao_arquivos = 91201");
            Executa("replace into integracao_arquivos (id, descricao, extensao, ativo) values (91201, 'BALANCA 912', 'txt', 1)");
            foreach (var pasta in new[] { "a", "b" })
            {
                Directory.CreateDirectory(Path.Combine(raiz, pasta));
                File.WriteAllText(Path.Combine(raiz, pasta, "balanca_" + pasta + ".txt"), "itens " + pasta);
                Executa("insert into integracao_arquivos_diretorios (id_integracao_arquivos, filial, diretorio, tipodiretorio, extensao) values (91201, 912, @d, 1, 'txt')",
                        ("@d", Path.Combine(raiz, pasta)));
            }
            try
            {
                var itens = new IntegracaoArquivoController().AdicionarArquivosTransmissaoparaApi(912, 91201);

                Assert.Equal(new[] { "balanca_a.txt", "balanca_b.txt" }, itens.Select(i => Path.GetFileName(i.NomeArquivo)).OrderBy(n => n));
            }
            finally
            {
                Executa("delete from integracao_arquivos_itens where filial = 912");
                Executa("delete from integracao_arquivos_diretorios where id_integracao_arquivos = 91201");
                Executa("delete from integracao_arquivos where id = 91201");
                Directory.Delete(raiz, true);
            }
        }
    }
}
