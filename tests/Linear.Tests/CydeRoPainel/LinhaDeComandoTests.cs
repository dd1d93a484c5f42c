using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using CydeRo;
using EvneNex.DB;
using Xunit;

namespace Linear.Tests.CydeRoPainel
{
    /// <summary>
    /// CydeRo.exe's command-line switches (--switch|field|…), each run as its own process on this
    /// display: the screens a switch opens are seen among the display's windows, the jobs by what
    /// they print.
    /// </summary>
    public partial class PainelTests
    {
        internal static Process ExecutaChave(string argumento, bool saida = false)
        {
            string exe = typeof(FrmPainel).Assembly.Location;
            var inicio = new ProcessStartInfo("mono", $"\"{exe}\" \"{argumento}\"")
            {
                UseShellExecute = false,
                RedirectStandardOutput = saida,
                WorkingDirectory = Path.GetDirectoryName(exe)
            };
            inicio.EnvironmentVariables["MONO_IOMAP"] = "all";
            return Process.Start(inicio);
        }

        /// <summary>The titles of the windows on this display (xwininfo).</summary>
        private static string Janelas()
        {
            using (var xwininfo = Process.Start(new ProcessStartInfo("xwininfo", "-root -tree") { UseShellExecute = false, RedirectStandardOutput = true }))
            {
                string saida = xwininfo.StandardOutput.ReadToEnd();
                xwininfo.WaitForExit();
                return saida;
            }
        }

        [Theory]
        [InlineData("--externo", "Painel de Monitoramento CydeRo")]
        [InlineData("--externoparametros|2025-08-13|2025-08-13|1|941|n", "Painel de Monitoramento CydeRo")]
        [InlineData("--avisomanutencaonfce", "Aviso de Manutenções NFC-e")]
        [InlineData("--painelnfce-abrirtelacontroleged", "Controle GED")]
        [InlineData("--painelnfce-abrirtelainutilizacao|2025-08-01|946", "Inutilização XML")]
        [InlineData("--painelnfce-abrirtelaanalise", "Análise Fiscal NFCe")]
        [InlineData("--externopainelcrm", "Painel de Integrações CRM")]
        [InlineData("--externorelintegracao", "Relatório Integração")]
        [InlineData("--externostatuswslinear", "Orvalho Informática")]
        [InlineData("--externostatussefaz|941", "Orvalho Informática")]
        public void Chave_AbreASuaTela(string argumento, string titulo)
        {
            using (Process processo = ExecutaChave(argumento))
            {
                try
                {
                    var relogio = Stopwatch.StartNew();
                    while (!Janelas().Contains("\"" + titulo) && !processo.HasExited && relogio.Elapsed.TotalSeconds < 60)
                        System.Threading.Thread.Sleep(250);
                    Assert.False(processo.HasExited, "saiu sem abrir a tela");
                    Assert.Contains("\"" + titulo, Janelas());
                }
                finally
                {
                    if (!processo.HasExited)
                        processo.Kill();
                    processo.WaitForExit();
                }
            }
        }

        [Theory]
        [InlineData("--painelnfce-registrosinutilizacao|2025-08-20|959", "1")]
        [InlineData("--painelnfce-registrosdivergencia|2025-08-20|959|1|1|1|1|1|1|1", "0")]
        [InlineData("--painelnfce-inutilizarsaltos", "")]
        public void Chave_ExecutaOTrabalhoEImprimeAContagem(string argumento, string contagem)
        {
            SemeiaSaltoDeAgosto(959);
            using (Process processo = ExecutaChave(argumento, saida: true))
            {
                string saida = processo.StandardOutput.ReadToEnd();
                Assert.True(processo.WaitForExit(60000));
                Assert.Equal(0, processo.ExitCode);
                string[] linhas = saida.Split(new[] { '\n' }, StringSplitOptions.RemoveEmptyEntries).Select(l => l.Trim()).ToArray();
                Assert.Equal(contagem, linhas.LastOrDefault(l => !l.StartsWith("Executando")) ?? "");
            }
        }
    }
}
