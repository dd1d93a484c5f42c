/*
 * Static wrappers that each run one MonitorNFCe or utility operation in a single call.
 * ProcessarWsEstrutura is the startup sequence: it executes the structure, creates the WSLinear
 * table for the current date, loads parameters into the caller's string and deletes obsolete
 * files, logging after each step.
 */
using System;
using System.Data;
using DorveTo.Model;
using EvneNex;
using EvneNex.Entities.Vendas;

namespace DorveTo
{
    public class MonitorNFCe_Teste
    {
        public static void ProcessarWsEstrutura(ref string sLinhaInfo)
        {
            // Nothing here catches exceptions, so if an earlier step throws, the later steps do
            // not run and the exception reaches the caller.
            MonitorNFCe _monitorNFCe = new MonitorNFCe();
            wsLinear_arqs _wsLinear_arqs = new wsLinear_arqs();

            EvneNex.Util.CriarLog("Processando Estrutura", "Publicador", "Startar");
            MonitorNFCe.wsExecutaEstrutura();

            EvneNex.Util.CriarLog("Criando Tabela WSLinear", "Publicador", "Startar");
            _wsLinear_arqs.CriarTabelaWsLinear(DateTime.Now);

            EvneNex.Util.CriarLog("Carregando Parâmetros", "Publicador", "Startar");
            // The string is passed by reference so the parameter text reaches the caller;
            // Publicador.PrepararEstrutura passes in an empty string.
            _monitorNFCe.ParametrosWS(ref sLinhaInfo);

            EvneNex.Util.CriarLog("Parâmetros Carregados", "Publicador", "Startar");

            Util.DeletarArquivosObsoletos();
            EvneNex.Util.CriarLog("Arquivos Obsoletos verificados", "Publicador", "Startar");
        }

        public static void ProcessarNFCe_Cont()
        {
            MonitorNFCe.WsEnviarContingencia("");
        }

        public static void EncerrarThread()
        {
            // Each wrapper creates a fresh MonitorNFCe instance for its single call.
            var MonNFCe = new MonitorNFCe();
            MonNFCe.WsAbortThread();
        }

        public static string StatusWS()
        {
            var MonNFCe = new MonitorNFCe();
            return MonNFCe.wsStatus();
        }

        public static string VersaoDLL()
        {
            var MonNFCe = new MonitorNFCe();
            return MonNFCe.VersaoDLL_Linear();
        }

        public static void WSCertificados()
        {
            // The table starts empty, and whatever the download fills into it is discarded after
            // the call.
            DataTable dtCertDownload = new DataTable();
            Util.WS_Download_Certificados(ref dtCertDownload, false);
        }

        public static string VersaoDotNet()
        {
            var MonNFCe = new MonitorNFCe();
            return MonNFCe.VersaoDotNet();
        }
    }
}
