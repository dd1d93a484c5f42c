using System;
using System.Globalization;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using LinearMonitorCommons.DB;
using LinearMonitorUI;
using Xunit;
using static Linear.Tests.LinearMonitorUITests.Apoio;

namespace Linear.Tests.LinearMonitorUITests
{
    public class FilaIntegracaoProdutosTests
    {
        [Fact]
        public void PrecoDoProdutoSelecionado_VaiParaAFilaComSeuValor_EmMaquinaComPontoDecimal()
        {
            Inicia();
            Executa("delete from es1 where es1_cod = 991429");
            Executa("insert into es1 (es1_cod, es1_empresa, es1_prvarejo) values (991429, 1, 12.345)");
            // The queue's procedure keeps the price it receives in a session variable.
            Executa("create or replace procedure scanntech_sp_produto_preco(p bigint, e int, v decimal(16,3), b bigint) set @preco = v");
            Thread.CurrentThread.CurrentCulture = new CultureInfo("en-US");
            try
            {
                using (var tela = new MonitorMonitoramento())
                using (var conexao = DBHelper.ConexaoBD(DBHelper.BancoConexao.Mysql))
                {
                    ((RadioButton)typeof(MonitorMonitoramento).GetField("rdbProdutosSelecionados", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(tela)).Checked = true;
                    typeof(MonitorMonitoramento).GetMethod("ExecutarProcedures", BindingFlags.NonPublic | BindingFlags.Instance)
                        .Invoke(tela, new object[] { conexao, false, 991429L, null, new[] { "1" }, null });
                    using (var comando = conexao.CreateCommand())
                    {
                        comando.CommandText = "select @preco";
                        Assert.Equal(12.345m, Convert.ToDecimal(comando.ExecuteScalar()));
                    }
                }
            }
            finally
            {
                Thread.CurrentThread.CurrentCulture = new CultureInfo("pt-BR");
                Executa("drop procedure if exists scanntech_sp_produto_preco");
                Executa("delete from es1 where es1_cod = 991429");
            }
        }
    }
}
