/*
 * Starts and stops the hosted parts of the service. It runs an OWIN Web API on the port of the
 * given URL, prepares the database structure and starts LinearTransportador on the same port. When
 * the INI does not mark the installation as cloud, it also launches a separate SGApi.exe on that
 * port plus two, and finally starts the memory monitor. Static fields keep the web app and the
 * child process so PararServico can release them. Only StartarApi rethrows, so only a failure
 * there aborts startup; the other steps log and let startup continue.
 */
using CyviVia;
using RenveLio.Entities;
using Microsoft.Owin.Hosting;
using System;
using System.Diagnostics;
using System.IO;
using System.Web.Http;
using DorveTo.Model;
using DorveTo.Services.Transportador;
using EvneNex;
using EvneNex.Model;

namespace DorveTo
{
    public class Publicador
    {
        /// <summary>
        /// Also acts as the guard against a second start: StartarApi skips WebApp.Start while this
        /// is non-null.
        /// </summary>
        public static IDisposable webApp;
        private static Process processoConsultas;

        public static void Startar(string url = "")
        {
            StartarApi(url, out string porta);
            PrepararEstrutura();
            StartarTransportador(porta);

            if (!Repositorio.Ini.LinearCloud)
            {
                // Example: API port 9000 launches the consultas process on 9002; int.Parse
                // succeeds because porta came from Uri.Port.
                StartarConsultas(int.Parse(porta) + 2);
            }

            Services.MemoryMonitor.StartMonitoring();
        }

        private static void StartarApi(string url, out string porta)
        {
            var uri = (Uri)null;

            try
            {
                EvneNex.Util.CriarLog("Inicializando API - url: " + url, "Publicador", "Startar");

                if (string.IsNullOrEmpty(url))
                {
                    throw new ArgumentException("Url do ws vazia");
                }

                uri = new Uri(url);
                porta = uri.Port.ToString();

                if (webApp == null)
                {
                    // The + wildcard binds the port for every host name, so only the port of the
                    // given URL is used, not its host.
                    var ops = new StartOptions
                    {
                        Urls = {
                           $"http://+:{porta}/"
                       }
                    };

                    webApp = WebApp.Start<Startup>(ops);

                    EvneNex.Util.CriarLog("WebApp ativo, API será iniciada", "Publicador", "Startar");
                }
                else
                {
                    EvneNex.Util.CriarLog("Não carregou webApp", "Publicador", "Startar");
                }
            }
            catch (Exception ex)
            {
                EvneNex.Util.CriarLog("Falha ao Inicializar Serviço: " + ex.Message + " / " + ex.StackTrace, "Publicador", "Startar");
                throw;
            }
        }

        private static void PrepararEstrutura()
        {
            var sLinhaInfo = "";

            try
            {
                MonitorNFCe_Teste.ProcessarWsEstrutura(ref sLinhaInfo);
                BaseModel.ExecutaQuery("update versao set versao_wslinearservice = '" + clsGeral.RecuperaVersaoAPI() + "'");

                EvneNex.Util.CriarLog("Versão API atualizada", "Publicador", "Startar");

                // The activation time is recorded only if the structure step and the version
                // update both succeed; otherwise Monitoramento keeps its previous value.
                Monitoramento.DataHoraAtivacao = DateTime.Now;
            }
            catch (Exception ex)
            {
                EvneNex.Util.CriarLog("Erro ao gravar versão do wsLinear no banco mysql. " + ex.Message, "Publicador", "Startar");
            }
        }

        private static void StartarTransportador(string porta)
        {
            try
            {
                EvneNex.Util.CriarLog("Carregando configurações do LinearTransportador", "Publicador", "Startar");

                ConfiguracaoTransportador config = ConfiguradorTransportador.CarregarConfiguracoes();

                if (config != null && config.Habilitado)
                {
                    // The transporter is given the API port, overwriting any port its loaded
                    // configuration had.
                    config.Porta = porta;

                    LinearTransportadorService.Startar(config);
                }
                else
                {
                    EvneNex.Util.CriarLog("Não foram encontradas configurações ou o Linear Transportador não está habilitado", "Publicador", "Startar");
                }
            }
            catch (Exception ex)
            {
                EvneNex.Util.CriarLog("Erro ao Iniciar LinearTransportador " + ex.Message, "Publicador", "Startar");
            }
        }

        private static void StartarConsultas(int porta)
        {
            try
            {
                var caminhoExecutavel = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sgapi", "SGApi.exe");

                var processo = new Process();
                processo.StartInfo = new ProcessStartInfo
                {
                    FileName = caminhoExecutavel, // caminho do executável
                    WorkingDirectory = Path.GetDirectoryName(caminhoExecutavel),
                    Arguments = $"--dbnome:{Repositorio.Ini.NomeBanco} --dbserver:{Repositorio.Ini.Servidor} --dbporta:{Repositorio.Ini.PortaBanco} --urls \"http://0.0.0.0:{porta}\"",
                    UseShellExecute = false, // false = roda sem mostrar shell, evita janelinhas extras
                    CreateNoWindow = true // true = sem janela de console
                };

                // A reference to the child process is kept so PararServico can stop it.
                processo.Start();
                processoConsultas = processo;
            }
            catch (Exception ex)
            {
                EvneNex.Util.CriarLog("Erro ao iniciar WSLinear.Consultas: " + ex.Message, "Publicador", "StartarConsultas");
            }
        }

        public static void PararServico()
        {
            try
            {
                // Unlike the startup helpers, this method logs any failure and then rethrows it.
                Services.MemoryMonitor.StopMonitoring();

                if (webApp != null)
                {
                    webApp.Dispose();
                    webApp = null;
                }

                if (processoConsultas != null)
                {
                    // The process is killed only if it is still running, then disposed and
                    // cleared, so a repeated call leaves it alone.
                    if (!processoConsultas.HasExited)
                    {
                        processoConsultas.Kill();
                    }
                    processoConsultas.Dispose();
                    processoConsultas = null;
                }
            }
            catch (Exception ex)
            {
                EvneNex.Util.CriarLog("Erro: " + ex.Message + " / " + ex.StackTrace, "Publicador", "PararServico");
                throw;
            }
        }
    }
}
