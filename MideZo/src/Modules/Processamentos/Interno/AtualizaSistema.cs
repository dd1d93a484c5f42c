/*
 * Updates the installed system by running the external LinearMonitorUpdate.exe with the list of
 * projects the update service offers. Executar first makes sure the updater executable exists,
 * downloading it if needed. It then either accepts an update the updater already reported as
 * finished (update_success.txt), or calls Processar. Processar stops early if update_fail.txt
 * reports too many attempts, resolves every dependency (installing a newer .NET when required),
 * and then stops the web service and runs the updater. When no exception occurs, the stored app
 * version is refreshed. Whatever happens, Executar finally calls the service start routine.
 */
using MideZo.Core.Model;
using MideZo.Model.AtualizacaoAutomatica;
using LinearMonitorCommons.Model;
using System;
using MideZo.Core.Modules.Processamentos;
using System.IO;
using System.Net;
using System.Diagnostics;
using System.Threading;
using EvneNex.DB;
using LinearMonitorCommons;

namespace MideZo.Modules.Processamentos.Interno
{
    public sealed class AtualizaSistema : BaseProcessamento
    {
        /// <summary>
        /// Counts failed updater launches in AtualizarSistemas. It lives on the instance, so it
        /// accumulates across calls on the same object, and nothing shown resets it.
        /// </summary>
        int _quantidadeTentativasExecucaoLinearMonitorUpdate; 
        #region "Base"

        public override int Id()
        {
            return 43;
        }

        public override string Descricao()
        {
            return "Atualização do Sistema";
        }

        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.Interno;
        }

        public override void OnConfigure()
        {
            base.OnConfigure();

            Habilitado = true;
            Continuo = false;
            Periodicidade = Core.Model.Periodicidade.Segundos;
            Configuravel = false;
            Intervalo = 14400;
            IntervaloErro = 900;
        }

        public override void Executar(Processamento processamento)
        {
            try
            {
                // The file at the Pid.Path location for this class's lowercase name is opened with
                // DeleteOnClose, so it exists only while this block runs. If it cannot be created,
                // the exception goes to RegistraFalha.
                using (File.Create(MideZo.Core.Pid.Path(GetType().Name.ToLower(), true), 1, FileOptions.DeleteOnClose))
                {
                    // Obtem o arquivo de atualizacao.
                    if (!ArquivoAtualizacaoExiste())
                        throw new Exception("Arquivo de atualização não encontrado na pasta do sistema.");

                    bool atualizouSistema = false;

                    // A success marker left by the updater means the previous run already
                    // finished, so the job only records this run and does not start a new update.
                    if (AtualizacaoConcluida())
                    {
                        processamento.Atualiza();

                        atualizouSistema = true;
                    }
                    else
                    {

                        // Atualiza
                        if (Processar())
                        {

                            // Executa pós processamento e armazena próxima execução
                            processamento.Atualiza();
                            atualizouSistema = true;
                        }
                    }

                    // Processar returns true or throws, so this flag is set on every run that
                    // reaches here without an exception, including runs where nothing was
                    // available to install.
                    if (atualizouSistema)
                    {
                        MonitorConfig conf = new MonitorConfig(-1);
                        conf.AtualizarVersaoApp();
                    }
                }

            }
            catch (Exception e)
            {
                processamento.RegistraFalha(e);
            }
            finally
            {
                // Runs in finally because AtualizarSistemas stops the service. It is called after
                // failures too, and even when no update happened.
                Util.IniciarServicoWSLinear(null, true, true); 
            }
        }

        #endregion

        #region "Processamento"

        public override bool Processar()
        {
            try
            {
                // This check reads the counter kept in update_fail.txt, not the in-memory counter
                // used by AtualizarSistemas.
                if (QuantidadeMaximaTentativasAtualizacao())
                    throw new Exception("O número máximo de tentativas de atualização foi atingido. Verifique o acesso a internet e as permissões de usuário do serviço Linear Monitor.");

                // Solicita a consulta de atualizações.
                ListaProjetostualizacao listaProjetosAtualizacao= AtualizacaoRequest.RecuperaVersaoDisponivel();

                // A null or empty list means there is nothing to install, and both cases count as
                // success.
                if (listaProjetosAtualizacao == null)
                    return true;

                if (listaProjetosAtualizacao.Solutions.Count == 0)
                    return true;

                // Resolver todas dependências 
                if (ResolverTodasDependencias(listaProjetosAtualizacao))
                {
                    // Atualizar Sistemas
                    AtualizarSistemas(listaProjetosAtualizacao);
                }
                else
                    throw new Exception("Não foi possível resolver todas as depêndencias vinculadas à versão a ser atualizada. Entre em contato com o suporte técnico.");
            }
            catch (Exception)
            {
                throw;
            }
            return true;
        }

        #region Dependências

        private bool ResolverTodasDependencias(ListaProjetostualizacao listaProjetosAtualizacao)
        {
            try
            {
                bool resolveuTodasDependencia = true;

                // ResolverDependencia is evaluated before the &&, so every dependency of every
                // solution is attempted even after one has failed. The result is true only if all
                // of them succeeded.
                foreach (AtualizacaoRequest atualizacaoRequest in listaProjetosAtualizacao.Solutions)
                    foreach (Dependencia dependencia in atualizacaoRequest.Dependencies)
                        resolveuTodasDependencia = ResolverDependencia(dependencia) && resolveuTodasDependencia;

                return resolveuTodasDependencia;
            }
            catch (Exception)
            {
                throw;
            }
        }

        private bool ResolverDependencia(Dependencia dependencia)
        {
            try
            {
                bool resolveuDependencia = false;

                // A dependency type not handled by this switch leaves the result false, which
                // makes Processar throw.
                switch (dependencia.DependecyTypeId)
                {
                    case (int)enTipoDependencia.LibSistema:
                        resolveuDependencia = true;
                        break;

                    case (int)enTipoDependencia.DotNet:
                        if (dependencia.Version > Util.VersaoAtualDotNet())
                        {
                            // Example: a dependency with version 4.8 downloads to
                            // "DotNet_4.8_Linear.exe" in the application folder.
                            string filePath = AppDomain.CurrentDomain.BaseDirectory + $@"DotNet_{dependencia.Version.ToString()}_Linear.exe";
                            bool dependenciaBaixada=BaixarDependencia(dependencia, filePath);
                            // Após instalar, testa a versão novamente.
                            if (dependenciaBaixada)
                                resolveuDependencia = ExecutarInstalacaoDotNetSilenciosa(filePath) && !(Util.VersaoAtualDotNet() < dependencia.Version);
                        }
                        else
                            resolveuDependencia = true;

                        break;
                }

                return resolveuDependencia;
            }
            catch (Exception)
            {
                throw;
            }
        }

        public bool ExecutarInstalacaoDotNetSilenciosa(string arquivo)
        {
            try
            {
                if (!File.Exists(arquivo))
                    return false;

                // "/q /norestart" asks the .NET installer to run quietly without rebooting. The
                // one-second sleep gives the process time to appear before polling begins.
                Process.Start(arquivo, " /q /norestart");

                Thread.Sleep(1000);

                Process[] processRunning;

                do
                {
                    // Polls with no delay until no process named after the installer file (without
                    // its extension) remains. The loop blocks until the installer exits.
                    processRunning = Process.GetProcessesByName(Path.GetFileNameWithoutExtension(arquivo));
                }
                while (processRunning.Length > 0);

                processRunning = Process.GetProcessesByName(arquivo);

                if (File.Exists(arquivo))
                    File.Delete(arquivo);

                return processRunning.Length == 0;
            }
            catch (Exception)
            {
                throw;
            }

        }

        private bool BaixarDependencia(Dependencia dependencia, string path)
        {
           
            try
            {
                WebClient webClient = new WebClient();
                // Any earlier file at the target path is removed first. The method returns true on
                // success, and a failed download surfaces as an exception rather than false.
                if (File.Exists(path))
                    File.Delete(path);

                webClient.DownloadFile(new Uri(dependencia.DownloadPath), path);
                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        #endregion
        private bool AtualizarSistemas(ListaProjetostualizacao listaProdutosAtualizacao)
        {
            try
            {

                // After ten counted failures (counter 0 to 9 already used), this throws
                // MonitorException, which the first catch rethrows untouched.
                if (_quantidadeTentativasExecucaoLinearMonitorUpdate > 9)
                    throw new MonitorException("Foram feitas 10 tentativas de execução da aplicação LinearMonitorUpdate.exe. Entre em contato com o suporte técnico para atualizar o sistema.");

                // The flag stays set while the service is stopped and the updater runs; finally
                // clears it on every exit path.
                Util.AtualizandoSistema = true;
                // Para o serviço
                Util.PararServicoWSLinear(DBHelper.LerNome("wslinear_configuracoes", null, "base_url", "C", "", ""));
                
                // Chama o atualizador
                using (Process pUpdate = new Process())
                {
                    pUpdate.StartInfo.FileName = AppDomain.CurrentDomain.BaseDirectory + "LinearMonitorUpdate.exe";
                    pUpdate.StartInfo.UseShellExecute = false;
                    pUpdate.StartInfo.RedirectStandardOutput = true;
                    pUpdate.StartInfo.RedirectStandardError = true;
                    pUpdate.StartInfo.WindowStyle = ProcessWindowStyle.Hidden;
                    // RecuperaDadosParaAtualizacao turns the solution list into the updater's
                    // command-line arguments.
                    pUpdate.StartInfo.Arguments = listaProdutosAtualizacao.RecuperaDadosParaAtualizacao();
                    pUpdate.Start();
                    // Reading of both redirected streams starts asynchronously, so full pipe
                    // buffers cannot stall the child while WaitForExit waits.
                    pUpdate.BeginOutputReadLine();
                    pUpdate.BeginErrorReadLine();
                    pUpdate.WaitForExit();

                    int exitCode = pUpdate.ExitCode;

                    // Any nonzero exit code is turned into an exception, so it goes through the
                    // retry path in the general catch.
                    if (exitCode != 0) // Erro
                        throw new InvalidOperationException();
                }
            }
            catch (MonitorException)
            {
                throw;
            }
            catch (Exception)
            {
                _quantidadeTentativasExecucaoLinearMonitorUpdate++;

                //Se deu algo errado na atualização da aplicação, exclua o arquivo para sofrer nova atualização
                if (File.Exists(AppDomain.CurrentDomain.BaseDirectory + "LinearMonitorUpdate.exe"))
                    File.Delete(AppDomain.CurrentDomain.BaseDirectory + "LinearMonitorUpdate.exe");

                // ArquivoAtualizacaoExiste downloads a fresh updater after the delete, so this
                // recursive retry runs with a new copy. Recursion stops when the download gives no
                // file (the original exception is rethrown) or the counter hits the limit. Each
                // nested call's finally also clears AtualizandoSistema.
                if (ArquivoAtualizacaoExiste())
                    AtualizarSistemas(listaProdutosAtualizacao);
                else
                    throw;
                    
            }
            finally
            {
                Util.AtualizandoSistema = false;
            }

            return true;
        }


        #endregion

        #region "Funções Auxiliares"

        private bool QuantidadeMaximaTentativasAtualizacao()
        {
            try
            {
                string troubleShootingFile = $@"{AppDomain.CurrentDomain.BaseDirectory}update_fail.txt";
                if (!File.Exists(troubleShootingFile))
                    return false;

                if (!int.TryParse(File.ReadAllText(troubleShootingFile), out _))
                    return false;

                // Example: a file containing "11" returns true and is deleted; a file containing
                // "10" or non-numeric text returns false and is left in place.
                if (int.Parse(File.ReadAllText(troubleShootingFile)) <= 10)
                    return false;

                File.Delete(troubleShootingFile);
                return true;
            }
            catch (Exception)
            {
                throw;
            }


        }

        private bool AtualizacaoConcluida()
        {
            try
            {
                var successfulUpdateFile = $@"{AppDomain.CurrentDomain.BaseDirectory}update_success.txt";
                if (!File.Exists(successfulUpdateFile))
                    return false;

                // Surrounding whitespace is ignored, but any other content leaves the marker in
                // place and returns false.
                if (File.ReadAllText(successfulUpdateFile).Trim() != "success")
                    return false;

                // The marker is deleted so the next scheduled run performs a normal update check.
                File.Delete(successfulUpdateFile);
                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        private bool ArquivoAtualizacaoExiste()
        { 
            try
            {
                // An existing local updater is reused without contacting the update service.
                if (File.Exists(AppDomain.CurrentDomain.BaseDirectory + "LinearMonitorUpdate.exe"))
                    return true;
                
                string urlAtualizador = AtualizacaoRequest.RecuperaUrlLinearMonitorUpdate();

                // An empty URL skips the download, and the final existence check then returns
                // false.
                if (!string.IsNullOrEmpty(urlAtualizador))
                {
                    using (WebClient Client = new WebClient())
                        Client.DownloadFile(urlAtualizador, $@"{AppDomain.CurrentDomain.BaseDirectory}LinearMonitorUpdate.exe");
                }

                return File.Exists(AppDomain.CurrentDomain.BaseDirectory + "LinearMonitorUpdate.exe");
            }
            catch
            {
                throw;
            }
        }

        #endregion

    }
}
