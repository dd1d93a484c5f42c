/*
 * Every 10 seconds, reads PDV load return files and records their status. Executar keeps a pid
 * file open while Processar runs and removes it when the stream is disposed. It logs failures
 * except the unconfigured-parameter and existing-pid codes, and it registers every failure on the
 * processamento. Processar rejects EXP_TIPO 1 and 4. It then walks each store's return folder only
 * when this machine is the configured return reader. Each recognised file is recorded as a status,
 * its load is marked finished, and the file is deleted. A failing file is moved to a logerro
 * subfolder, and the error stops the whole run.
 */
using MideZo.Core;
using MideZo.Core.Model;
using MideZo.Model;
using LinearMonitorCommons;
using System;
using System.IO;
using System.Linq;

namespace MideZo.Modules.Processamentos.Interno
{
    public sealed class CargaPdvRetorno : MideZo.Core.Modules.Processamentos.BaseProcessamento
    {
        #region publico
        public override int Id()
        {
            return 18;
        }

        /// <returns>Descrição do Processamento</returns>
        public override string Descricao()
        {
            return "CPDVR - Interno PritaTec";
        }

        /// <returns>Grupo do Processamento</returns>
        public override LinearMonitorCommons.Model.GrupoProcessamento Grupo()
        {
            return LinearMonitorCommons.Model.GrupoProcessamento.CargaCentralizada;
        }

        /// <summary>
        /// Configurações de um no Processamento
        /// </summary>
        public override void OnConfigure()
        {
            base.OnConfigure();

            Habilitado = true;
            Continuo = true;
            Periodicidade = Core.Model.Periodicidade.Segundos;
            Configuravel = false;
            // The first run is set one minute after configuration, and then the job repeats every
            // 10 seconds.
            Intervalo = 10;
            IntervaloErro = 0 * 10 * Intervalo;
            PrevisaoExecucao = DateTime.Now.AddMinutes(1);

        }

        /// <param name="processamento"></param>
        public override void Executar(MideZo.Core.Model.Processamento processamento)
        {
            try
            {
                // The pid path is built from the lowercased class name. DeleteOnClose removes the
                // file once the using block disposes the stream.
                using (File.Create(Pid.Path(this.GetType().Name.ToLower(), true), 1, FileOptions.DeleteOnClose))
                {
                    // Atualiza runs only when Processar returns true. Processar here either
                    // returns true or throws.
                    if (Processar()) processamento.Atualiza();
                }
            }
            catch (Exception e)
            {
                // The two filtered codes are not written to the log, but RegistraFalha below still
                // records them.
                if (e.HResult != Util.NumeroErroParametroDesconfigurado  && e.HResult != Util.PidExistente)
                {
                    // Ignora erro de Processamento nao esta configurado para rodar em caso EXP_TIPO = 2 ou 3
                    TrataErro.EscreverLog("Erro no processo de Leitura do retorno de CARGA PDV " + e.Message + "\r\n" + e.StackTrace);
                }
                if (processamento != null) processamento.RegistraFalha(e);
            }
        }

        public override bool Processar()
        {
            try
            {
                // Any EXP_TIPO value other than 1 or 4, such as 2 or 3, goes on to the processing
                // branch.
                if (LinearMonitorCommons.Helper.RecuperarParametro<int>("EXP_TIPO") == 1 || 
                    LinearMonitorCommons.Helper.RecuperarParametro<int>("EXP_TIPO") == 4)
                {
                    throw new LinearMonitorCommons.MonitorException("Parâmetro EXP_TIPO diferente de 2 ou 3", LinearMonitorCommons.MonitorExceptionEnum.Types.Erro, Util.NumeroErroParametroDesconfigurado);
                }
                else
                {
                    var param = MonitorParametros.Carregar();
                    var lojaCargas = param.LojasCarga;
                    if (LinearMonitorCommons.Helper.MaquinaServidor() || param.MaquinaConcentrador)
                    {
                        // The machine role must match the configured reader. For example, a server
                        // whose LeitorRetornoCargas is CONCENTRADOR, and which is not itself the
                        // concentrator, processes nothing.
                        if ((LinearMonitorCommons.Helper.MaquinaServidor() && param.LeitorRetornoCargas == ProcessadorCargas.SERVIDOR) ||
                            (param.MaquinaConcentrador && param.LeitorRetornoCargas == ProcessadorCargas.CONCENTRADOR))
                        {
                            foreach (var loja in param.LojasCarga)
                            {
                                ProcessaRetornoPorLoja(loja);
                            }
                        }
                    }
                }

                return true;
            }
            catch
            {
                throw;
            }
        }
        #endregion

        #region método privado
        private void ProcessaRetornoPorLoja(LojaCarga loja)
        {
            try
            {
                // The folder is created when missing, so EnumerateFiles finds it and yields no
                // files instead of throwing.
                if (!Directory.Exists(loja.CaminhoRX)) Directory.CreateDirectory(loja.CaminhoRX);

                foreach (var filePath in Directory.EnumerateFiles(loja.CaminhoRX, "*.*"))
                {
                    try
                    {
                        var nomeArquivo = filePath.Substring(filePath.LastIndexOfAny(new[] { '\\', '/' }) + 1);
                        // The name is cut at its first dot, for example "RET01.x.txt" becomes
                        // "RET01". A name with no dot makes IndexOf return -1, Substring throws,
                        // and the file goes through GerarLogErro.
                        nomeArquivo = nomeArquivo.Substring(0, nomeArquivo.IndexOf("."));
                        nomeArquivo = RetornaNome(nomeArquivo);

                        // Files whose digit-free name is not an expected return type are left in
                        // the folder untouched.
                        if (CargaPDVTipos.ARQUIVOS_RETORNOS_ESPERADOS.Contains(nomeArquivo))
                        {
                            CargaPDVStatus status = new CargaPDVStatus(filePath, nomeArquivo);
                            status.Gravar();
                            CargaPDV.RegistrarFinalizacao(status.Controle);
                        
                            // The file is deleted only after its status is saved and the
                            // finalisation is registered.
                            if(File.Exists(filePath)) File.Delete(filePath);
                        }
                    }
                    catch
                    {
                        // The file is moved aside first, then the rethrow stops the remaining
                        // files of this store and every later store.
                        GerarLogErro(filePath, loja);
                        throw;
                    }
                }
            }
            catch
            {
                throw;
            }
        }

        private void GerarLogErro(string arquivo, LojaCarga loja)
        {
            try
            {
                // The error folder sits inside the store's own CaminhoRX folder.
                string dirErro = Path.Combine(loja.CaminhoRX, "logerro");
                if (!Directory.Exists(dirErro)) Directory.CreateDirectory(dirErro);

                // File.Move throws if the target already exists, so a taken name gets a tick
                // suffix. Its errors are swallowed so the original exception is the one rethrown.
                string destino = Path.Combine(dirErro, Path.GetFileName(arquivo));
                if (File.Exists(destino)) destino = Path.Combine(dirErro, Path.GetFileNameWithoutExtension(arquivo) + "_" + DateTime.Now.Ticks + Path.GetExtension(arquivo));
                File.Move(arquivo, destino);
            }
            catch
            {
            }
        }

        /// <summary>
        /// Builds a new string from every character of nome that is not a single decimal digit. For
        /// example, "RET0042A" becomes "RETA", and a name made only of digits becomes "".
        /// </summary>
        private string RetornaNome(string nome)
        {
            string retorno = "";

            foreach (char letra in nome)
            {
                if (!int.TryParse(letra.ToString(), out int parseintValue))
                {
                    retorno += letra.ToString();
                }
            }

            return retorno;
        }
        #endregion
    }
}
