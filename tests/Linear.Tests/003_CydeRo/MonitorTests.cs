using System;
using System.Diagnostics;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using CydeRo;
using CydeRo.Model;
using EvneNex.DB;
using EvneNex.Model;
using EvneNex.Entities.Vendas;
using Xunit;

namespace Linear.Tests.CydeRoPainel
{
    [Collection("EvneNex banco")]
    public class MonitorTests
    {
        private static T Controle<T>(Form painel, string nome) where T : Control
            => painel.Controls.Find(nome, true).OfType<T>().Single();

        private static void Chama(object alvo, string metodo, params object[] args)
            => alvo.GetType().GetMethod(metodo, BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public).Invoke(alvo, args);

        private static bool Espera(Func<bool> condicao, int segundos = 30)
        {
            var relogio = Stopwatch.StartNew();
            while (!condicao() && relogio.Elapsed.TotalSeconds < segundos)
            {
                Application.DoEvents();
                System.Threading.Thread.Sleep(20);
            }
            return condicao();
        }

        [Fact]
        public void Pesquisa_MostraAsNFCeDoDiaNoGrid()
        {
            Assert.True(DBHelper.CarregaConfiguracoes());
            var dia = new DateTime(2025, 8, 13);
            var tabela = new wsLinear_arqs().CriarTabelaWsLinear(dia);
            BaseModel.ExecutaQueryDT($"delete from {tabela} where loja = 941");
            foreach (long numero in new long[] { 11, 12 })
                new wsLinear_arqs
                {
                    NomeTabela = tabela, data = "2025-08-13", datamov = "2025-08-13", hora = "10:0" + numero % 10 + ":00",
                    NomeArq = "NFCe941" + numero, loja = 941, caixa = 7, serie = 1, num_nfce = numero, rv = numero,
                    tipo_arq = 1, status_arq = 1, WsCstat = 100, ChaveNFe = "3525080000000000019165941" + numero.ToString("0000000000000000000")
                }.Gravar();

            using (var painel = new FrmPainel())
            {
                painel.Show();
                Application.DoEvents();
                try
                {
                    Controle<CheckBox>(painel, "chkPeriodo").Checked = true;
                    Controle<DateTimePicker>(painel, "cboData").Value = dia;
                    Controle<DateTimePicker>(painel, "cboDataFim").Value = dia;
                    Controle<CheckBox>(painel, "chkFilial").Checked = true;
                    Controle<ComboBox>(painel, "cboCaixa").Text = "7";
                    Controle<TextBox>(painel, "txtRegistros").Text = "25";
                    Chama(painel, "btnPesquisar_Click", painel, EventArgs.Empty);

                    var grid = Controle<DataGridView>(painel, "DtgMonitor");
                    Assert.True(Espera(() => grid.Rows.Cast<DataGridViewRow>().Count(r => Convert.ToString(r.Cells["Filial"].Value) == "941") == 2));
                    Assert.Equal(new[] { "000000011", "000000012" },
                        grid.Rows.Cast<DataGridViewRow>().Where(r => Convert.ToString(r.Cells["Filial"].Value) == "941").Select(r => r.Cells["NumNFCe"].Value));
                }
                finally
                {
                    clsGeralPainel.timerVerificaAPI?.Stop();
                    painel.Close();
                }
            }
        }
    }
}
