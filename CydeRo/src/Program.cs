/*
 * Entry point for the panel executable: it starts a correlation id for logging, places the
 * security DLL in its folder and loads configuration. It then reads the command-line arguments as
 * one lowercased, pipe-separated command and runs the matching NFC-e or external operation. Field
 * 0 selects the operation, and later fields are parsed into that operation's arguments by
 * position. With no arguments at all, it opens the main panel, allowing only one running instance.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;
using CydeRo.Model;
using CydeRo.Forms;
using EvneNex.Model;
using GalnoNor.Services;
using GalnoNor.Models;
using ConsomeWS;

namespace CydeRo
{
    static class Program
    {
        /// <summary>
        /// Win32 value that tells AttachConsole to use the console of the process that started this
        /// one.
        /// </summary>
        private const Int32 ATTACH_PARENT_PROCESS = -1;

        [DllImport("kernel32.dll")]
        static extern bool AttachConsole(int dwProcessId);

        /// <summary>
        /// Ponto de entrada principal do aplicativo.
        /// </summary>
        [STAThread]
        static void Main(string[] args)
        {
            string strParam = "";

            // Correlação de telemetria: todo log deste processo (Painel/Gerenciador NFC-e) compartilha o mesmo CorrelationId
            StructuredLogger.SetCorrelationId(Guid.NewGuid().ToString());

            // Arguments are joined with spaces here for the log, while the command parsed below
            // concatenates them with no separator.
            StructuredLogger.LogEstruturado(
                LogLevel.Information,
                StructuredLogger.Modulo.Sistema,
                "Iniciando Painel WSLinear",
                operacao: "Main",
                classe: "Program",
                parametros: new { Args = string.Join(" ", args) }
            );

            // Runs before configuration is loaded and before any command is dispatched; its own
            // failures are caught inside, so startup continues.
            MoverLinearSeguraca();

            // Without configuration nothing below can run, so the process ends with exit code 0.
            if (!EvneNex.DB.DBHelper.CarregaConfiguracoes())
                Environment.Exit(0);

            // Arguments are joined without a separator and lowercased, so every command name and
            // text field compared below is lowercase.
            strParam = string.Concat(args).ToLower();

            string[] strExec = { };
            // Example: "--painelnfce-processarpendentes|x|3" splits into {
            // "--painelnfce-processarpendentes", "x", "3" }, giving the command, a text field and
            // a number.
            strExec = strParam.Split('|');

            // These two commands match only when they are the whole argument string. Because the
            // string is non-empty, control still reaches the switch afterwards, where neither of
            // them matches any case.
            if (strParam == "--externo")
            {
                FrmPainel frmPainel = new FrmPainel();
                frmPainel.ShowDialog();
            }
            else if (strParam == "--avisomanutencaonfce")
            {
                clsAvisoManutencoesNFCe.ExibirAvisoManutencaoNFCe();
            }

            if (strParam != string.Empty)
            {
                mdlMetodosExternos parametrosExterno = new mdlMetodosExternos();
                clsGeralNFCe metodosNFCe = new clsGeralNFCe();

                // Each case reads fixed positions, so a command given with too few fields throws
                // an index error that is not caught here.
                switch (strExec[0])
                {
                    case "--painelnfce-inutilizarsaltos":
                        break;
                    case "--painelnfce-processarpendentesged":
                        metodosNFCe.ProcessarPendentesGed(strExec[1], Convert.ToInt32(strExec[2]), ref strExec[3]);
                        break;
                    case "--painelnfce-exportarxmls":
                        // More than eight fields means indexes 6 to 8 exist; otherwise the export
                        // runs with an empty string and -1 for those three values.
                        if (strExec.Length > 8)
                            metodosNFCe.ExportarXMLs(strExec[1], strExec[2], Convert.ToInt32(strExec[3]), strExec[4], Convert.ToBoolean(strExec[5]), strExec[6], Convert.ToInt64(strExec[7]), Convert.ToInt64(strExec[8]));
                        else
                            metodosNFCe.ExportarXMLs(strExec[1], strExec[2], Convert.ToInt32(strExec[3]), strExec[4], Convert.ToBoolean(strExec[5]), "", -1, -1);
                        break;
                    case "--painelnfce-abrirtelacontroleged":
                        metodosNFCe.AbrirTelaControleGed();
                        if (Application.OpenForms.Count > 0) Application.Run(Application.OpenForms[0]); // the screen is shown modeless: keep it up until closed
                        break;
                    case "--painelnfce-registrosinutilizacao":
                        // Attaching to the parent's console lets the Console.WriteLine below
                        // appear in the terminal that started this Windows application.
                        if (Environment.OSVersion.Platform == PlatformID.Win32NT) AttachConsole(ATTACH_PARENT_PROCESS);
                        Console.WriteLine("Executando --painelnfce-registrosinutilizacao com data " + strExec[1]);
                        metodosNFCe.GravarValorRegistrosInutilizacao(strExec[1], Convert.ToInt32(strExec[2]));
                        break;
                    case "--painelnfce-registrosdivergencia":
                        if (Environment.OSVersion.Platform == PlatformID.Win32NT) AttachConsole(ATTACH_PARENT_PROCESS);
                        Console.WriteLine("Executando --painelnfce-registrosdivergencia com data " + strExec[1]);
                        // The seventh argument is always 0, so fields 7 and 8 of the command fill
                        // the eighth and ninth parameters.
                        metodosNFCe.GravarValorRegistrosDivergencia(
                            strExec[1],
                            Convert.ToInt32(strExec[2]),
                            Convert.ToInt32(strExec[3]),
                            Convert.ToInt32(strExec[4]),
                            Convert.ToInt32(strExec[5]),
                            Convert.ToInt32(strExec[6]),
                            0,
                            Convert.ToInt32(strExec[7]),
                            Convert.ToInt32(strExec[8])
                        );
                        break;
                    case "--painelnfce-abrirtelainutilizacao":
                        // Only the presence of field 1 is checked, and field 2 is then read as
                        // well; with no fields the screen opens with null and 0.
                        if (strExec.Length > 1)
                            metodosNFCe.AbrirTelaInutilizacao(strExec[1], Convert.ToInt32(strExec[2]));
                        else
                            metodosNFCe.AbrirTelaInutilizacao(null, 0);
                        break;
                    case "--painelnfce-processartodasinutilizacoes":
                        metodosNFCe.ProcessarTodasInutilizacoes(strExec[1], Convert.ToInt32(strExec[2]));
                        break;
                    case "--painelnfce-processarcontingencias":
                        metodosNFCe.ProcessarContingencias(strExec[1], Convert.ToInt32(strExec[2]));
                        break;
                    case "--painelnfce-processarrejeicoes":
                        metodosNFCe.ProcessarRejeicoes(strExec[1], Convert.ToInt32(strExec[2]));
                        break;
                    case "--painelnfce-processarpendentes":
                        metodosNFCe.ProcessarPendentes(strExec[1], Convert.ToInt32(strExec[2]));
                        break;
                    case "--painelnfce-tabelainutilizacao":
                        metodosNFCe.TabelaInutilizacao(strExec[1], Convert.ToInt32(strExec[2]), true);
                        break;
                    case "--painelnfce-abrirtelaanalise":
                        // Records are loaded only when a field follows the command, and the
                        // analysis screen opens in both cases.
                        if (strExec.Length > 1)
                            metodosNFCe.RegistrosAnaliseDeVendas(strExec[1], Convert.ToInt32(strExec[2]));

                        metodosNFCe.AbrirTelaAnaliseDeVendas();

                        Application.Exit();
                        break;
                    case "--externoparametros":
                        parametrosExterno.DataInicio = Convert.ToDateTime(strExec[1]);
                        parametrosExterno.DataFim = Convert.ToDateTime(strExec[2]);
                        parametrosExterno.TipoPesquisa = Convert.ToInt32(strExec[3]);
                        parametrosExterno.Filial = Convert.ToInt32(strExec[4]);
                        // Any value other than "n" turns reprocessing on. Since input is
                        // lowercased, "N" also turns it off.
                        parametrosExterno.Reprocessar = strExec[5] != "n";
                        parametrosExterno.ParametroExterno = strParam;

                        // When field 6 is absent the record count is 19.
                        if (strExec.Length > 6)
                            parametrosExterno.numRegistros = Convert.ToInt64(strExec[6]);
                        else
                            parametrosExterno.numRegistros = 19;

                        FrmPainel frmPainel = new FrmPainel(parametrosExterno);
                        frmPainel.ShowDialog();
                        break;
                    case "--externoinutilizacao":
                        parametrosExterno.TabelaExterna = strExec[1];
                        parametrosExterno.PathExportacao = "";
                        parametrosExterno.ExportaNumeroCaixa = false;
                        parametrosExterno.ParametroExterno = strParam;

                        clsMetodosExternos metodosExternosInutilizacao = new clsMetodosExternos(parametrosExterno);
                        metodosExternosInutilizacao.ExecutaInutilizacao();
                        Application.Exit();
                        break;
                    case "--externoexportaxml":
                        parametrosExterno.TabelaExterna = strExec[1];
                        parametrosExterno.PathExportacao = strExec[2];
                        // Matches "s" after lowercasing, so "S" also enables exporting the
                        // register number.
                        parametrosExterno.ExportaNumeroCaixa = strExec[3] == "s";
                        parametrosExterno.ParametroExterno = strParam;

                        clsMetodosExternos metodosExternosExportaXml = new clsMetodosExternos(parametrosExterno);
                        metodosExternosExportaXml.ExportationXML();

                        // After the export, the table named in field 1 is dropped, so it cannot be
                        // reused by a later call.
                        BaseModel.ExecutaQuery("drop table if exists " + parametrosExterno.TabelaExterna, true, true);

                        MessageBox.Show("Exportação realizada com sucesso!", "Empresa Exemplo", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                        Application.Exit();
                        break;
                    case "--externostatussefaz":
                        parametrosExterno.Filial = Convert.ToInt32(strExec[1]);
                        parametrosExterno.ParametroExterno = strParam;

                        clsMetodosExternos metodosExternosStatus = new clsMetodosExternos(parametrosExterno);
                        metodosExternosStatus.ConsultaStatusSEFAZ();
                        Application.Exit();
                        break;
                    case "--externostatuswslinear":
                        // Uses a new, empty parameter model, since this check reads no command
                        // fields.
                        clsMetodosExternos metodosExternosStatusWS = new clsMetodosExternos(new mdlMetodosExternos());
                        metodosExternosStatusWS.ConsultaStatusWSLinear();
                        Application.Exit();
                        break;
                    case "--externopainelcrm":
                        // When the CRM panel fails to start, the error is printed and the process
                        // waits 10 seconds before it exits.
                        try
                        {
                            PainelIntegracoes frmPainelIntegracoes = new PainelIntegracoes();
                            frmPainelIntegracoes.ShowDialog();
                        }
                        catch (Exception pe)
                        {
                            Console.WriteLine("Ocorreu um erro ao iniciar o Painel de Integrações CRM");
                            Console.WriteLine(pe.Message);
                            Console.WriteLine(pe.StackTrace);
                            Thread.Sleep(10000);
                        }
                        Application.Exit();
                        break;
                    case "--externorelintegracao":
                        Relatorios frmRelIntegracao = new Relatorios();
                        frmRelIntegracao.ShowDialog();
                        Application.Exit();
                        break;
                }
            }
            else
            {
                // The count includes this process, so more than one process with the same name
                // means another instance is already running.
                Process p = Process.GetCurrentProcess();
                string nomeProcesso = p.ProcessName;
                if (Process.GetProcessesByName(nomeProcesso).Length > 1)
                {
                    MessageBox.Show("O programa já está em execução!", "Atenção", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                }
                else
                {
                    // Visual styles are set up only on this no-argument path, before the first
                    // form is created.
                    Application.EnableVisualStyles();
                    Application.SetCompatibleTextRenderingDefault(false);
                    Application.Run(new FrmPainel());
                }
            }
        }

        /// <summary>
        /// Verifica se existe a dll "Linear.Seguranca.Net.dll" na mesma pasta do executável e tenta mover para sua pasta correta,
        /// substituindo a dll de destino somente se a de origem for mais nova.
        /// </summary>
        private static void MoverLinearSeguraca()
        {
            try
            {
                string strPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
                string strDllOrigem = Path.Combine(strPath, "Linear.Seguranca.Net.dll");

                if (!File.Exists(strDllOrigem))
                    return;

                // The target is a "dll" folder beside the executable's folder: for an executable
                // in X\bin, the DLL goes to X\dll.
                string strPathDestino = System.IO.Directory.GetParent(strPath).FullName;
                string strDllDestino = Path.Combine(strPathDestino, "dll", "Linear.Seguranca.Net.dll");

                string pasta = Path.GetDirectoryName(strDllDestino);
                if (!Directory.Exists(pasta))
                    Directory.CreateDirectory(pasta);

                if (File.Exists(strDllDestino))
                {
                    FileVersionInfo infoDestino = FileVersionInfo.GetVersionInfo(strDllDestino);
                    // Building a Version throws when FileVersion is missing or not numeric; the
                    // catch below handles that and nothing is moved.
                    Version versaoDestino = new Version(infoDestino.FileVersion);

                    FileVersionInfo infoOrigem = FileVersionInfo.GetVersionInfo(strDllOrigem);
                    Version versaoOrigem = new Version(infoOrigem.FileVersion);

                    // An equal or older source leaves both files where they are, so the copy
                    // beside the executable stays.
                    if (versaoOrigem <= versaoDestino)
                        return;

                    // File.Move here does not overwrite an existing file, so the older target is
                    // deleted first.
                    File.Delete(strDllDestino);
                }

                File.Move(strDllOrigem, strDllDestino);
            }
            catch (Exception e)
            {
                // Any failure is only printed, with a 2-second pause, and then startup continues.
                Console.WriteLine("Não foi possível mover a Linear.Seguranca.Net.dll :" + e.Message);
                Thread.Sleep(2000);
            }
        }
    }
}
