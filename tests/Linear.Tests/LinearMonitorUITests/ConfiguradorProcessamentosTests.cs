using System;
using System.Linq;
using System.Windows.Forms;
using LinearMonitorUI;
using Xunit;
using static Linear.Tests.LinearMonitorUITests.Apoio;

namespace Linear.Tests.LinearMonitorUITests
{
    public class ConfiguradorProcessamentosTests
    {
        private static void Semeia()
        {
            // The screen runs the monitor's migration when shown; its first run empties the job-group
            // links, so it runs before the rows of the test are seeded, as on a monitor already started.
            global::MideZo.Migration.Executar();
            // The screen opens only on the server: the update host setting names this machine.
            Executa("replace into parametro (empresa, pr_chave, pr_valor) values (1, 'ATU_CAMINHO_SERVIDOR', @v)", ("@v", "http://" + Environment.MachineName.ToLower() + "/atualizacao"));
            Executa("delete from monitor_processamentos where id_processamento = 91401");
            Executa("insert into monitor_processamentos (id_processamento, descricao, referencia_classe, periodicidade, intervalo, hora_prevista_execucao, data_proxima_execucao, habilitado, configuravel, msg) values (91401, 'TESTE 014 CONFIGURADOR', '', 0, 60, '10:00:00', '2026-01-10', 1, 1, '')");
            Executa("delete from relacao_grupo_processamento_monitor_processamento where id_processamento = 91401");
            Executa("insert into relacao_grupo_processamento_monitor_processamento (id_processamento, id_grupo_processamento) values (91401, 1)");
        }

        private static DataGridView AbreAgenda(ConfiguradorProcessamentos tela)
        {
            tela.Show();
            Application.DoEvents();
            Controle<TabControl>(tela, "TabsGeral").SelectedIndex = 1;
            Application.DoEvents();
            var grid = Controle<DataGridView>(tela, "gridProcessamentos");
            grid.CurrentCell = grid.Rows.Cast<DataGridViewRow>().Single(r => (string)r.Cells[0].Value == "091401").Cells[0];
            return grid;
        }

        [Fact]
        public void EditarAgendaGravarEExecutar_AtualizamMonitorProcessamentos()
        {
            Inicia();
            Semeia();

            using (RespondeMensagens(DialogResult.OK))
            using (var tela = new ConfiguradorProcessamentos())
            {
                var grid = AbreAgenda(tela);
                Assert.Equal("TESTE 014 CONFIGURADOR", grid.CurrentRow.Cells[1].Value);

                Controle<Button>(tela, "btnEditar").PerformClick();
                Controle<TextBox>(tela, "txtIntervalo").Text = "120";
                Controle<Button>(tela, "btnGravar").PerformClick();
                Assert.Equal(120, Convert.ToInt32(Valor("select intervalo from monitor_processamentos where id_processamento = 91401")));

                grid.CurrentCell = grid.Rows.Cast<DataGridViewRow>().Single(r => (string)r.Cells[0].Value == "091401").Cells[0];
                Controle<Button>(tela, "btnExecutarProcessamento").PerformClick();
                Assert.Equal(1, Convert.ToInt32(Valor("select execucao_imediata from monitor_processamentos where id_processamento = 91401")));
            }
        }

        [Fact]
        public void IntervaloConstanteForaDe10a999999_NaoGrava()
        {
            Inicia();
            Semeia();

            using (RespondeMensagens(DialogResult.OK))
            using (var tela = new ConfiguradorProcessamentos())
            {
                AbreAgenda(tela);
                Controle<Button>(tela, "btnEditar").PerformClick();
                Controle<TextBox>(tela, "txtIntervalo").Text = "9";
                Controle<Button>(tela, "btnGravar").PerformClick();
            }
            Assert.Equal(60, Convert.ToInt32(Valor("select intervalo from monitor_processamentos where id_processamento = 91401")));
        }
    }
}
