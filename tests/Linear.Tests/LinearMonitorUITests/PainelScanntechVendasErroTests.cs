using System;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using LinearMonitorUI;
using Xunit;
using static Linear.Tests.LinearMonitorUITests.Apoio;

namespace Linear.Tests.LinearMonitorUITests
{
    public class PainelScanntechVendasErroTests
    {
        [Fact]
        public void AbreListandoVendasComErroEItensDaVendaEscolhida()
        {
            Inicia();
            var data = new DateTime(2026, 11, 23);
            Executa("delete from scanntech_venda_logs where loja = '914'");
            Executa("insert into scanntech_venda_logs (cupom, data, caixa, loja, venda_transmitida, msg_erro_venda) values ('140001', @d, '001', '914', 2, 'Erro 400 JSON:{}'), ('140002', @d, '001', '914', 1, null)", ("@d", data));
            Executa("create table if not exists log914venda1126 (cupom varchar(6), caixa varchar(3), data date, item varchar(3), quant decimal(12,3), codprod varchar(14), codbusca varchar(14), desconto decimal(12,3), total decimal(12,3), prunit decimal(12,3), tipo char(1))");
            Executa("delete from log914venda1126");
            Executa("insert into log914venda1126 values ('140001', '001', @d, '001', 2, '91401', '7890000000017', 1, 10, 5, '1'), ('140001', '001', @d, '002', 1, '91402', '7890000000024', 0, 4, 4, '2')", ("@d", data));

            try
            {
                using (var tela = new PainelScanntech_VendasErro())
                {
                    var vendas = Controle<DataGridView>(tela, "grdVendasErro");
                    var linha = vendas.Rows.Cast<DataGridViewRow>().Single(r => (string)r.Cells[3].Value == "914");
                    Assert.Equal("140001", linha.Cells[0].Value);
                    Assert.Equal("23/11/2026", linha.Cells[1].Value);
                    Assert.Equal("log914venda1126", linha.Cells[6].Value);

                    // Choosing the sale lists its items: gross 14, discount 1, cancelled item 4.
                    typeof(DataGridView).GetMethod("OnCellClick", BindingFlags.Instance | BindingFlags.NonPublic)
                        .Invoke(vendas, new object[] { new DataGridViewCellEventArgs(0, linha.Index) });
                    var itens = Controle<DataGridView>(tela, "grdVenda");
                    Assert.Equal(2, itens.Rows.Count);
                    Assert.Equal("SIM", itens.Rows[1].Cells[0].Value);
                    Assert.Equal("Erro 400 JSON:{}", Controle<TextBox>(tela, "txtDescricaoErro").Text);
                    Assert.Equal("9,00", Controle<TextBox>(tela, "txtLiquido").Text);
                }
            }
            finally
            {
                // The monitor's NAPP job reads every store's sales log: this one has only the
                // columns the screen reads.
                Executa("drop table if exists log914venda1126");
                Executa("delete from scanntech_venda_logs where loja = '914'");
            }
        }
    }
}
