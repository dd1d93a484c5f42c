using System;
using System.Globalization;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using EvneNex.DB;

namespace Linear.Tests.LinearMonitorUITests
{
    /// <summary>
    /// What the screens' tests share: the store's settings and culture, SQL on the test database,
    /// controls found by name and message boxes answered as the user would.
    /// </summary>
    internal static class Apoio
    {
        public static void Inicia()
        {
            // The screens show and read dates as dd/MM/yyyy, as on the stores' pt-BR machines.
            Thread.CurrentThread.CurrentCulture = new CultureInfo("pt-BR");
            if (!DBHelper.CarregaConfiguracoes())
                throw new InvalidOperationException("VelriVel.ini");
        }

        /// <summary>
        /// The monitor service's discovery at its start: one monitor_processamentos row per job of
        /// the monitor (MideZo), which the screens then schedule.
        /// </summary>
        public static void Processamentos()
        {
            _ = typeof(global::MideZo.Migration); // the monitor's jobs are found among the loaded assemblies
            new global::MideZo.Core.FabricaGrupos().Construir();
            new global::MideZo.Core.FabricaProcessamento().Construir();
        }

        public static void Executa(string sql, params (string nome, object valor)[] parametros) => DorveToNFCe.WsNFCeTests.Executa(sql, parametros);

        public static object Valor(string sql)
        {
            using (var conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
            using (var comando = conexao.CreateCommand())
            {
                comando.CommandText = sql;
                return comando.ExecuteScalar();
            }
        }

        public static T Controle<T>(Control tela, string nome) where T : Control => (T)tela.Controls.Find(nome, true).Single();

        /// <summary>
        /// Answers every message box the screen opens with the given button until disposed.
        /// </summary>
        public static IDisposable RespondeMensagens(DialogResult resposta)
        {
            var timer = new System.Windows.Forms.Timer { Interval = 100 };
            timer.Tick += (s, e) =>
            {
                foreach (var f in Application.OpenForms.Cast<Form>().Where(f => f.GetType().Name == "MessageBoxForm").ToList())
                    f.DialogResult = resposta;
            };
            timer.Start();
            return timer;
        }
    }
}
