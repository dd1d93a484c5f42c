using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Threading;
using System.Reflection;
using System.Timers;
using MideZo.Core.Health;
using MideZo.Core.Model;
using MideZo.Core.Modules.Health;
using MideZo.Core.Modules.Processamentos;
using MideZo.Core.Modules.Tarefas;
using LinearMonitorCommons;
using static LinearMonitorCommons.Helper;
using static LinearMonitorCommons.TrataErro;
using Timer = System.Timers.Timer;
using EvneNex.DB;
using EvneNex.Model;
using MideZo.Core.Model.WSLinear;

namespace MideZo.Core {
    /// <summary>
    /// Starts and stops the agent's timed jobs. The timer fields and the manager are static, so
    /// every instance shares one set of them.
    /// </summary>
    public class GerenciaProcessos {
        public delegate void ConfiguracoesCarregadas();

        private static Timer timerAtualizadorTarefas;
        private static Timer timerExecutorTarefas;
        private static Timer timerPostadorRespostas;
        private static Timer timerExecutorProcessamentos;
        private static Timer timerChecarAutorizacaoServidor;
        private static Timer timerAtualizaDorveTo;
        private static GerenciadorProcessamentos gerenciadorProcessamentos;
        private MonitorConfig monitorConfig;

        private static byte quantidadeTentativasComunicacaoComApiWSLinear;
        private const byte MAX_TENTATIVAS_COMUNICACAO_API_WSLINEAR = 3;

        /// <summary>
        /// Configuration is loaded before the callback and the factories run, because they depend
        /// on it. A MonitorException is only logged as info, and any other exception propagates to
        /// the caller.
        /// </summary>
        public void IniciarProcessos(ConfiguracoesCarregadas configuracoesCarregadas) {
            try {
                if (!IsNet45OrNewer()) {
                    throw new Exception("Linear Monitor necessita do Framework 4.5 ou superior.");
                }
                DBHelper.CarregaConfiguracoes();
                configuracoesCarregadas?.Invoke();
                new FabricaGrupos().Construir();
                new FabricaProcessamento().Construir();
                // Finishes any process running from the API file before the timer and the start
                // call below, so the service starts from a stopped state.
                FinalizarProcesso(GerenciadorDalroNor.DiretorioArquivoApi);
                // The keep-alive timer is set up before the Enabled/Active checks, so the API is
                // kept alive even when the monitor is disabled or not yet authorized.
                timerAtualizaDorveTo = new Timer();
                timerAtualizaDorveTo.Elapsed += IniciarDorveToEvent;
                timerAtualizaDorveTo.Interval = TimeSpan.FromSeconds(10).TotalMilliseconds;
                timerAtualizaDorveTo.Enabled = true;

                GerenciadorDalroNor.IniciarServico();

                monitorConfig = new MonitorConfig();
                // Enabled and active starts the jobs. Enabled but inactive polls for
                // authorization. Disabled only refreshes activation info, and only on the server
                // machine.
                if (monitorConfig.Enabled)
                {
                    if (monitorConfig.Active)
                        Startar();
                    else
                        AutorizarServidor();
                }
                else if (MaquinaServidor())
                    monitorConfig.AtualizarInfoAtivacao();

                // Reached only when nothing above threw, so a MonitorException leaves the start
                // time unset.
                DataHoraStart = DateTime.Now;
            }
            catch (MonitorException me) {
                LinearMonitorCommons.TrataErro.Info(me.Message);
            }
            catch (Exception) {
                throw;
            }
        }

        /// <summary>
        /// Stops only the task and processing timers. The API keep-alive and authorization timers
        /// keep running. Errors are logged, not rethrown.
        /// </summary>
        public void PararProcessos() {
            try {
                // Desabilita os processos que estavam executando
                if (timerExecutorTarefas != null) {
                    timerExecutorTarefas.Enabled = false;
                    timerExecutorTarefas.Dispose();
                }

                if (timerAtualizadorTarefas != null) {
                    timerAtualizadorTarefas.Enabled = false;
                    timerAtualizadorTarefas.Dispose();
                }

                if (timerPostadorRespostas != null) {
                    timerPostadorRespostas.Enabled = false;
                    timerPostadorRespostas.Dispose();
                }

                if (timerExecutorProcessamentos != null) {
                    timerExecutorProcessamentos.Enabled = false;
                    timerExecutorProcessamentos.Dispose();
                }

                if (gerenciadorProcessamentos != null)
                    gerenciadorProcessamentos = null;

                // Clears the running flag on every processing row, so none stays marked as running
                // after the stop.
                LinearMonitorCommons.Model.BaseModel.ExecutaQuery("update monitor_processamentos set running = 0");
                FinalizarProcesso(GerenciadorDalroNor.DiretorioArquivoApi);
            }
            catch (Exception erro) {
                Excecao(erro);
            }
        }

        /// <summary>
        /// The timer is disabled on entry and re-enabled in finally. A slow run cannot overlap the
        /// next tick, and an exception does not stop the timer. Nothing is done while a backup
        /// runs.
        /// </summary>
        private static void AtualizarTarefasEvent(object source, ElapsedEventArgs e) {
            timerAtualizadorTarefas.Enabled = false;
            try {
                if (!BackupEmExecucao()) {
                    // Each fetched task is inserted locally. An empty list inserts nothing.
                    List<Tarefa> novasTarefas = HttpRequest.GetTarefasServidor(ApiURL.GetTasksUri());
                    foreach (Tarefa tarefa in novasTarefas) {
                        tarefa.Inserir();
                    }
                }
            }
            catch (Exception erro) {
                Excecao(erro);
            } finally {
                timerAtualizadorTarefas.Enabled = true;
            }
        }

        /// <summary>
        /// Same self-disabling pattern as the task update timer. Tasks run one after another on
        /// this timer's thread.
        /// </summary>
        private static void ExecutarTarefasEvent(object source, ElapsedEventArgs e) {
            timerExecutorTarefas.Enabled = false;
            try {
                if (!BackupEmExecucao()) {
                    List<Tarefa> tarefasPendentes = Tarefa.PendentesDeExecucao();
                    foreach (Tarefa tarefaPendente in tarefasPendentes) {
                        tarefaPendente.ExecutarComando();
                    }
                }
            }
            catch (Exception erro) {
                Excecao(erro);
            } finally {
                timerExecutorTarefas.Enabled = true;
            }
        }

        /// <summary>
        /// Same self-disabling pattern. Each pending result is sent on its own.
        /// </summary>
        private static void PostarRespostasEvent(object source, ElapsedEventArgs e) {
            timerPostadorRespostas.Enabled = false;
            try {
                if (!BackupEmExecucao()) {
                    List<Tarefa> tarefasPendentes = Tarefa.PendentesDeRetorno();
                    foreach (Tarefa tarefaPendente in tarefasPendentes) {
                        Tarefa.TransmitirResposta(tarefaPendente.IdTarefa, tarefaPendente.API, tarefaPendente.MsgRetorno);
                    }
                }
            }
            catch (Exception erro) {
                Excecao(erro);
            } finally {
                timerPostadorRespostas.Enabled = true;
            }
        }

        private static void EnfileirarProcessamentosEvent(object source, ElapsedEventArgs e) {
            timerExecutorProcessamentos.Enabled = false;
            try {
                gerenciadorProcessamentos.Enfileirar();
            }
            catch (Exception erro) {
                Excecao(erro);
            } finally {
                timerExecutorProcessamentos.Enabled = true;
            }
        }

        /// <summary>
        /// This timer is never disabled during a tick. The configuration is re-read each time, so
        /// enabling or disabling the API takes effect without a restart.
        /// </summary>
        private static void IniciarDorveToEvent(object source, ElapsedEventArgs e) {
            try {
                ConfiguracaoWSLinear configuracaoWSLinear = new ConfiguracaoWSLinear();
                if (configuracaoWSLinear.Habilitado) {
                    ManterServicoAtivo(configuracaoWSLinear);
                }
                else
                    GerenciadorDalroNor.PararServico();
            }
            catch (Exception erro) {
                Excecao(erro);
            }
        }

        /// <summary>
        /// Runs the health check or the version update first. The network timers start only when
        /// online. The processing timers start only when the server is registered or the machine is
        /// a concentrator. Errors are logged and rethrown.
        /// </summary>
        private void Startar() {
            try {
                if (monitorConfig.HealthCheckEnabled) {
                    HealthCheck healthCheck = new HealthCheck(monitorConfig);
                    healthCheck.Run();
                }
                else {
                    monitorConfig.AtualizarVersaoApp();
                }

                if (ConectadoInternet()) {
                    if (monitorConfig.PermiteAtualizaTarefa()) {
                        timerAtualizadorTarefas = new Timer();
                        timerAtualizadorTarefas.Elapsed += AtualizarTarefasEvent;
                        timerAtualizadorTarefas.Interval = Intervalo.AtualizarTarefas();
                        timerAtualizadorTarefas.Enabled = true;
                    }

                    if (monitorConfig.PermitePostaResposta()) {
                        AtualizarVersaoSolucoes.Enviar();

                        timerPostadorRespostas = new Timer();
                        timerPostadorRespostas.Elapsed += PostarRespostasEvent;
                        timerPostadorRespostas.Interval = Intervalo.PostarRespostas();
                        timerPostadorRespostas.Enabled = true;
                    }
                }

                if (monitorConfig.PermiteProcessar()) {
                    // If neither condition holds, no processing timers start, and a server machine
                    // deactivates itself.
                    if (CoreHelper.ServidorRegistrado(monitorConfig.ServerKey) || DBHelper.maquinaConcentrado) {
                        // Task execution is limited to the server machine, while processing runs
                        // on any machine that passed the check above.
                        if (MaquinaServidor()) {
                            // Monitoramento de tarefas
                            timerExecutorTarefas = new Timer();
                            timerExecutorTarefas.Elapsed += ExecutarTarefasEvent;
                            timerExecutorTarefas.Interval = Intervalo.ExecutarTarefas();
                            timerExecutorTarefas.Enabled = true;
                        }

                        // Monitoramento de processamentos
                        gerenciadorProcessamentos = new GerenciadorProcessamentos();
                        timerExecutorProcessamentos = new Timer();
                        timerExecutorProcessamentos.Elapsed += EnfileirarProcessamentosEvent;
                        timerExecutorProcessamentos.Interval = Intervalo.ExecutarProcessamentos();
                        timerExecutorProcessamentos.Enabled = true;
                    }
                    else {
                        if (MaquinaServidor()) monitorConfig.DesativarServidor();
                    }
                }

                this.AtualizarArquivoWSLinear();
            }
            catch (Exception ex) {
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// The counter is static, so failures add up across ticks. It resets on any success. At 3
        /// consecutive failures the service is stopped, started again and the counter reset. With
        /// the 10 s timer, the restart happens about 30 s after the first failure. Because of the
        /// reset, the byte never goes past 3.
        /// </summary>
        private static void ManterServicoAtivo(ConfiguracaoWSLinear configuracaoWSLinear) {
            try {
                DateTime? dataUltimaComunicacaoSucesso = null;

                if (!ProcessoEmExecucao(GerenciadorDalroNor.DiretorioArquivoApi))
                    GerenciadorDalroNor.IniciarServico();

                MonitoramentoWSLinear monitoramentoWSLinear = MonitoramentoWSLinear.RecuperaDados(configuracaoWSLinear.BaseUrl);

                if (monitoramentoWSLinear == null) {
                    quantidadeTentativasComunicacaoComApiWSLinear++;
                    TrataErro.EscreverLog(string.Format("Não foi possível comunicar com o servidor wslinear {0}. Está é a tentativa de número {1}.",
                        configuracaoWSLinear.BaseUrl, quantidadeTentativasComunicacaoComApiWSLinear));
                    if (quantidadeTentativasComunicacaoComApiWSLinear >= MAX_TENTATIVAS_COMUNICACAO_API_WSLINEAR) {
                        TrataErro.EscreverLog(string.Format("Foram feitas {0} tentativas de comunicação com o WSLinear. O serviço será reiniciado por inatividade.", quantidadeTentativasComunicacaoComApiWSLinear));
                        GerenciadorDalroNor.PararServico();
                        TrataErro.EscreverLog("Serviço WSLinear parado.");
                        GerenciadorDalroNor.IniciarServico();
                        TrataErro.EscreverLog("Serviço WSLinear iniciado.");
                        quantidadeTentativasComunicacaoComApiWSLinear = 0;
                    }
                }
                else {
                    quantidadeTentativasComunicacaoComApiWSLinear = 0;
                    dataUltimaComunicacaoSucesso = DateTime.Now;
                }

                // The error flag is cleared on every tick that reaches here, even after a failed
                // poll. The success time stays null in that case. Only an exception records a
                // failure.
                configuracaoWSLinear.PossuiErro = false;
                configuracaoWSLinear.MensagemErro = String.Empty;
                configuracaoWSLinear.Gravar(dataUltimaComunicacaoSucesso);
            }
            catch (Exception ex) {
                TrataErro.RegistrarFalhaWSLinear(ex, configuracaoWSLinear);
            }
        }

        /// <summary>
        /// The panel file is imported only when its hash differs from the stored one. An unchanged
        /// file is just deleted. Afterwards, any pastas.zip in the base directory is extracted and
        /// removed.
        /// </summary>
        private void AtualizarArquivoWSLinear() {
            try {

                string diretorioPainelWsLinear = ArquivoPainelWSLinear.RecuperaDiretorioArquivoPainelWSLinear();

                if (System.IO.File.Exists(diretorioPainelWsLinear) && LinearMonitorCommons.Model.BaseModel.TabelaExiste(new ArquivoPainelWSLinear().NomeTabela)) {
                    if (String.Compare(LinearMonitorCommons.Helper.RecuperaHashSHA256Arquivo(diretorioPainelWsLinear), ArquivoPainelWSLinear.RecuperaHash()) != 0) {
                        // The import runs on its own thread so Startar does not wait for it. The
                        // file is deleted after the attempt even if the write failed, because that
                        // method swallows all errors.
                        new Thread(() => {
                            GravarPainelWSLinearNoBancoDados(diretorioPainelWsLinear);

                            System.IO.File.Delete(diretorioPainelWsLinear);
                        }).Start();
                    }
                    else
                        System.IO.File.Delete(diretorioPainelWsLinear);
                }

                string caminhoZip = AppDomain.CurrentDomain.BaseDirectory + "pastas.zip";

                if (File.Exists(caminhoZip)) {
                    LinearMonitorCommons.Helper.ExtrairArquivo(caminhoZip);
                    LinearMonitorCommons.Helper.DeleteFile(caminhoZip);
                }
            }
            catch (Exception ex) {
                TrataErro.Excecao(ex);
            }
        }

        /// <summary>
        /// Every error is swallowed here, so a failed import leaves no trace.
        /// </summary>
        private void GravarPainelWSLinearNoBancoDados(string diretorioPainelWsLinear) {
            try {
                if (System.IO.File.Exists(diretorioPainelWsLinear)) {
                    ArquivoPainelWSLinear arquivoPainelWSLinear = new ArquivoPainelWSLinear();
                    arquivoPainelWSLinear.Gravar(diretorioPainelWsLinear);
                }
            }
            catch {
            }
        }

        private void AutorizarServidor() {
            try {
                if (MaquinaServidor()) {
                    // && binds tighter than ||, so this means: blank key, or an unregistered key
                    // while active. In that case a new key is taken from the disk serial.
                    if (string.IsNullOrEmpty(monitorConfig.ServerKey.Trim()) ||
                        !CoreHelper.ServidorRegistrado(monitorConfig.ServerKey) && monitorConfig.Active) {
                        monitorConfig.ServerKey = CoreHelper.SerialHD(true);
                        monitorConfig.AtualizarServerKey();
                    }
                }

                // Polls once a minute until the server reports this machine as active.
                timerChecarAutorizacaoServidor = new Timer();
                timerChecarAutorizacaoServidor.Elapsed += ChecarAutorizacaoServidorEvent;
                timerChecarAutorizacaoServidor.Interval = TimeSpan.FromMinutes(1).TotalMilliseconds;
                timerChecarAutorizacaoServidor.Enabled = true;

                return;
            }
            catch (Exception) {
                throw;
            }
        }

        /// <summary>
        /// monitorConfig is nulled first, so a failed request leaves it null and the finally keeps
        /// polling. Once active, the timer stays off even if Startar throws.
        /// </summary>
        private void ChecarAutorizacaoServidorEvent(object source, ElapsedEventArgs e) {
            monitorConfig = null;
            timerChecarAutorizacaoServidor.Enabled = false;
            try {
                monitorConfig = HttpRequest.ChecarRegistroServidor();
                if (monitorConfig.Active) {
                    monitorConfig.AtivarServidor();
                    this.Startar();
                }
            }
            catch (Exception erro) {
                Excecao(erro);
            } finally {
                timerChecarAutorizacaoServidor.Enabled = monitorConfig != null ? !monitorConfig.Active : true;
            }
        }

        /// <summary>
        /// Blocks until the manager exits. A nonzero exit code becomes an exception, which is
        /// logged and not rethrown.
        /// </summary>
        private static void SetRecoveryOptions() {
            try {
                int exitCode;

                using (var process = new Process()) {
                    var startInfo = process.StartInfo;

                    startInfo.FileName = @"D:\Projetos\LinearMonitorSolution\LinearServiceInstaller\bin\Debug\LinearServiceManager.exe";
                    startInfo.WindowStyle = ProcessWindowStyle.Hidden;

                    startInfo.Arguments = $" --recoveryOptions";

                    process.Start();
                    process.WaitForExit();

                    exitCode = process.ExitCode;
                }

                if (exitCode != 0)
                    throw new InvalidOperationException();
            }
            catch (Exception erro) {
                Excecao(erro);
            }
        }
    }
}
