/*
 * Entry point that joins the command-line arguments into the service URL and starts everything
 * through Publicador. It then blocks the main thread on a manual-reset event until that event is
 * signaled, and runs Shutdown afterwards. Shutdown stops the memory monitor and Publicador, then
 * forces full garbage collections.
 */
using System;
using System.Linq;
using System.Threading;
using DorveTo.Services;
using EvneNex;

namespace DorveTo
{
    static class Program
    {
        private static ManualResetEvent _shutdownEvent = new ManualResetEvent(false);

        static void Main(string[] args)
        {
            try
            {
                // string.Concat joins the arguments with no separator, so the URL is expected as a
                // single argument; with no arguments the process exits with code 0.
                string url = string.Concat(args);

                if (string.IsNullOrEmpty(url))
                {
                    Environment.Exit(0);
                }
                else
                {
                    Publicador.Startar(url);
                }

                GC.Collect();
                GC.WaitForPendingFinalizers();
                GC.Collect();

                // These handlers are attached only after Publicador.Startar returns, so an exit or
                // unhandled exception during startup does not reach them.
                AppDomain.CurrentDomain.ProcessExit += (sender, e) =>
                {
                    try
                    {
                        EvneNex.Util.CriarLog("ProcessExit detectado, encerrando serviço...", "Program", "Main");
                        // Shutdown can run both here and after WaitOne returns; PararServico
                        // clears its web app and child process references, so a repeated pass
                        // skips them.
                        Shutdown();
                    }
                    catch (Exception ex)
                    {
                        try { EvneNex.Util.CriarLog("Erro durante shutdown: " + ex.Message, "Program", "Main", err: true); } catch { }
                    }
                };

                AppDomain.CurrentDomain.UnhandledException += (sender, e) =>
                {
                    try
                    {
                        EvneNex.Util.CriarLog($"Exceção não tratada: {e.ExceptionObject}", "Program", "Main", err: true);
                    }
                    catch { }
                };

                EvneNex.Util.CriarLog("Aguardando sinal de shutdown...", "Program", "Main");
                _shutdownEvent.WaitOne();

                Shutdown();
            }
            catch (OutOfMemoryException oomEx)
            {
                // Logging sits in its own try so a failure while logging cannot replace the
                // original exception, which is rethrown.
                try { EvneNex.Util.CriarLog("OUT OF MEMORY FATAL: " + oomEx.Message + "\n" + oomEx.StackTrace, "Program", "Main", err: true); } catch { }
                throw;
            }
            catch (Exception ex)
            {
                try { EvneNex.Util.CriarLog("Erro fatal: " + ex.Message + "\n" + ex.StackTrace, "Program", "Main", err: true); } catch { }
                throw;
            }
        }

        private static void Shutdown()
        {
            try
            {
                EvneNex.Util.CriarLog("Iniciando shutdown do serviço...", "Program", "Shutdown");

                Services.MemoryMonitor.StopMonitoring();
                Publicador.PararServico();

                GC.Collect(2, GCCollectionMode.Forced, true);
                GC.WaitForPendingFinalizers();
                GC.Collect(2, GCCollectionMode.Forced, true);

                EvneNex.Util.CriarLog("Shutdown concluído", "Program", "Shutdown");
            }
            catch (Exception ex)
            {
                try { EvneNex.Util.CriarLog("Erro durante shutdown: " + ex.Message, "Program", "Shutdown", err: true); } catch { }
            }
        }
    }
}
