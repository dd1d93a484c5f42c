/*
 * Starts and stops the Linear Transportador server tied to this installation. When the
 * configuration is enabled, Startar launches the server process with the configured identifier and
 * port, then starts the server tasks through the container-registered IServerProvider. Encerrar
 * looks among running processes for the starter executable located next to this assembly and kills
 * it.
 */
using RenveLio.Entities;
using LinearTransportador;
using LinearTransportador.Interfaces;
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using EvneNex;
using EvneNex.Model;
using static EvneNex.ContainerGerenciador;

namespace DorveTo.Services.Transportador
{
    internal class LinearTransportadorService
    {
        /// <summary>
        /// Full path of the starter executable in the same directory as this assembly; Encerrar
        /// matches running processes against it.
        /// </summary>
        private static string starterFile { get; } = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location) + @"\LinearTransportadorStarter.exe";

        public static bool Startar(ConfiguracaoTransportador configuracao)
        {
            Util.CriarLog("Preparando para iniciar Linear Transportador", nameof(LinearTransportadorService), nameof(Startar));
            try
            {
                if (configuracao.Habilitado)
                {
                    Util.CriarLog($"Linear Transportador Habilitado", nameof(LinearTransportadorService), nameof(Startar));

                    Util.CriarLog($"Iniciador do LinearTransportador Preparado", nameof(LinearTransportadorService), nameof(Startar));

                    // The server path is the base INI directory with "SUP" appended directly, with
                    // no separator added.
                    string path = clsGeralBM.RetornaDiretorioBaseINI() + "SUP";

                    Iniciador iniciador = new Iniciador();

                    iniciador.IniciarServerProcess(configuracao.Identificador, configuracao.Porta, path, false);

                    // Server tasks are started only after the server process has been launched.
                    ServiceContainer.GetInstance<IServerProvider>().IniciarTarefasServer();

                    return true;
                }
                else
                {
                    Util.CriarLog($"Linear transportador desabilitado. Não será iniciado", nameof(LinearTransportadorService), nameof(Startar));

                    // A disabled configuration returns false without starting anything.
                    return false;
                }
            }
            catch (Exception e)
            {
                Util.CriarLog($"Erro ao iniciar LinearTransportador: {e.Message} StackTrace: {e.StackTrace}", nameof(LinearTransportadorService), nameof(Startar));

                // Errors are logged and rethrown, so callers see the failure rather than a false
                // result.
                throw;
            }
        }

        public static bool Encerrar()
        {
            try
            {
                FileInfo fileInfoStarter = new FileInfo(starterFile);

                foreach (Process process in Process.GetProcessesByName("LinearTransportadorStarter").ToList())
                {
                    // Paths are compared case-insensitively after trimming trailing backslashes,
                    // so processes with the same name from other folders are left running; only
                    // the first match is killed.
                    if (new FileInfo(process.MainModule.FileName).FullName.TrimEnd('\\').Equals(fileInfoStarter.FullName.TrimEnd('\\'), StringComparison.InvariantCultureIgnoreCase))
                    {
                        process.Kill();

                        return true;
                    }
                }

                return false;
            }
            catch (Exception e)
            {
                // Any error, such as a process whose module path cannot be read, is logged and
                // reported as false.
                Util.CriarLog($"Erro ao encerrar processo do Linear Transportador{e.Message} StackTrace: {e.StackTrace}", nameof(LinearTransportadorService), nameof(Encerrar));

                return false;
            }
        }
    }
}
