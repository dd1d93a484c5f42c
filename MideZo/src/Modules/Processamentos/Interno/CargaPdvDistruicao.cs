/*
 * Distributes pending PDV load files every 10 seconds. Executar holds a pid file around Processar,
 * which works only on a server or concentrator machine whose role matches DistribuidorCargas. For
 * each store in LojasCarga, every pending CargaPDV goes through Distribuir, which checks the file
 * hash, copies the file to the destinations chosen by TipoCarga, records the result on the load
 * and deletes the source. The store's last processing time is then written to
 * carga_pdv_concentradores. A failed load is recorded on that load and the next one still runs.
 */
using MideZo.Core;
using MideZo.Core.Model;
using MideZo.Core.Modules.Processamentos;
using MideZo.Model;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using System;
using System.IO;
using System.Text;

namespace MideZo.Modules.Processamentos.Interno
{
    public sealed class CargaPdvDistruicao : BaseProcessamento
    {
        public override int Id() => 17;
        

        public override string Descricao()
        {
            return "CPDV - Interno Norvale Tecnologia";
        }

        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.CargaCentralizada;
        }

        public override void OnConfigure()
        {
            base.OnConfigure();
            this.Habilitado = true;
            this.Continuo = true;
            this.Periodicidade = Periodicidade.Segundos;
            this.Configuravel = false;
            this.Intervalo = 10; // 10 segundos
            this.IntervaloErro = 0;
            this.PrevisaoExecucao = DateTime.Now.AddMinutes(1);
        }

        public override void Executar(MideZo.Core.Model.Processamento processamento)
        {
            try
            {
                using (FileStream fileStream = File.Create(MideZo.Core.Pid.Path(this.GetType().Name.ToLower(), true), 1, FileOptions.DeleteOnClose))
                {
                    if (Processar())
                        processamento.Atualiza();
                }
            }
            catch (Exception ex)
            {
                // Errors with either of these HResult codes are not written to the text log, but
                // every error still reaches RegistraFalha.
                if (ex.HResult != Util.NumeroErroParametroDesconfigurado && ex.HResult != Util.PidExistente)
                {
                    TrataErro.EscreverLog("Deu erro no processo de Distruibuicao de CARGA PDV \r\n" + ex.Message + "\r\n" + ex.StackTrace + "");
                }
                processamento?.RegistraFalha(ex);
            }
        }

        public override bool Processar()
        {
            // Two Processar calls on the same instance run one after the other, not interleaved.
            lock (this)
            {
                try
                {
                    // EXP_TIPO 1 or 4 stops the run with Util.NumeroErroParametroDesconfigurado,
                    // one of the codes Executar compares HResult with before logging; any other
                    // value, including 2 and 3, continues.
                    if (Helper.RecuperarParametro<int>("EXP_TIPO") == 1 || Helper.RecuperarParametro<int>("EXP_TIPO") == 4)
                        throw new MonitorException("Parâmetro EXP_TIPO diferente de 2 ou 3", MonitorExceptionEnum.Types.Alerta, Util.NumeroErroParametroDesconfigurado);

                    MonitorParametros monitorParametros = MonitorParametros.Carregar();
                    bool MaquinaServidor = Helper.MaquinaServidor();

                    // A machine that is neither server nor concentrator does nothing and still
                    // returns true.
                    if (MaquinaServidor || monitorParametros.MaquinaConcentrador)
                    {
                        // The role must also match the configured distributor, e.g. a server
                        // machine with DistribuidorCargas set to CONCENTRADOR skips distribution.
                        if ((MaquinaServidor && monitorParametros.DistribuidorCargas == ProcessadorCargas.SERVIDOR) || (monitorParametros.MaquinaConcentrador && monitorParametros.DistribuidorCargas == ProcessadorCargas.CONCENTRADOR))
                        {
                            foreach (LojaCarga loja in monitorParametros.LojasCarga)
                            {
                                foreach (CargaPDV carga in CargaPDV.Pendentes(loja))
                                    Distribuir(carga, loja);

                                // Runs after the store's loads, even when some of them failed or
                                // there were none.
                                AtualizaProcessamento(loja.Codigo);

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
        }

        /// <summary>
        /// Exceptions from checking and copying a load are caught here, logged and stored on the
        /// load with this job's Id, so the caller moves on to the next load.
        /// </summary>
        private void Distribuir(CargaPDV carga, LojaCarga loja)
        {
            try
            {
                // A hash mismatch throws into the catch below, so the load is marked failed and
                // its file is still deleted by finally.
                if(!carga.HashValido)           
                    throw new Exception("Hash do arquivo copiado não é equivalente ao hash gerado no ato do envio da carga.");  //arquivo nao confere com o gerado. Provavelmente algum processo alterou este arquivo.

                // Queue passed to RegistrarExecucao: 5 for the types handled by the specific
                // methods, 2 for the default per-checkout copy.
                int queue = 5;
                switch (carga.TipoCarga)
                {
                    case 7:
                        CargaBalanca(carga);
                        break;
                    case 8:
                        CargaTerminal(carga);
                        break;
                    case 13:
                    case 14:
                    case 15:
                        CargaEtiquetaOpticon(carga);
                        break;
                    default:
                        CargaPorCaixa(carga, loja);
                        queue = 2;
                        break;
                }

                carga.RegistrarExecucao(queue);
            }
            catch (Exception ex)
            {
                TrataErro.EscreverLog(ex.Message + "\n" + ex.StackTrace);
                carga.RegistrarFalha(ex, Id());
            }
            finally
            {
                // Covers the hash failure and a CargaPorCaixa error, where the source is not
                // removed; the other copy methods already delete it in their own finally.
                if (File.Exists(carga.CaminhoArquivo))
                    File.Delete(carga.CaminhoArquivo);
            }
        }

        private void AtualizaProcessamento(int empresaCodigo)
        {
            // REPLACE INTO inserts the row or replaces any existing row with the same primary or
            // unique key value; the time is formatted by Helper.FormataData with mode 2.
            StringBuilder sql = new StringBuilder("replace into carga_pdv_concentradores (emp_codigo, data_hora_ultimo_processamento) ");
            sql.Append(string.Format(" values ({0},'{1}')", empresaCodigo, Helper.FormataData(DateTime.Now, 2)));

            EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(sql.ToString());
        }

        private void CargaBalanca(CargaPDV carga)
        {
            string caminhoBalanca;
            string caminhoToledo = "";
            string caminhoFilizola = "";
            try
            {

                // BALANCA_TIPO picks the targets: 1 only the Toledo path, 2 only Filizola, 3 both;
                // any other value leaves both paths empty, so nothing is copied but the source is
                // still deleted in finally.
                var tipoBalanca = Helper.RecuperarParametro<int>("BALANCA_TIPO", carga.EmpresaCodigo);

                switch (tipoBalanca)
                {
                    case 1: //Toledo
                        caminhoToledo = Helper.RecuperarParametro<string>("BALANCA_CAMINHO_TOLEDO", carga.EmpresaCodigo);
                        break;
                    case 2: //Filizola
                        caminhoFilizola = Helper.RecuperarParametro<string>("BALANCA_CAMINHO_FILIZOLA", carga.EmpresaCodigo);
                        break;
                    case 3: //Ambas
                        caminhoToledo = Helper.RecuperarParametro<string>("BALANCA_CAMINHO_TOLEDO", carga.EmpresaCodigo);
                        caminhoFilizola = Helper.RecuperarParametro<string>("BALANCA_CAMINHO_FILIZOLA", carga.EmpresaCodigo);
                        break;
                }

                // Forward slashes become backslashes to match the backslash used to join the file
                // name below.
                caminhoToledo = caminhoToledo.Replace("/", @"\");
                caminhoFilizola = caminhoFilizola.Replace("/", @"\");

                if (!string.IsNullOrEmpty(caminhoToledo))
                {
                    caminhoBalanca = string.Format(@"{0}\{1}", caminhoToledo, carga.NomeArquivo(false));
                    // The old file is removed first because this File.Copy call does not
                    // overwrite.
                    if (File.Exists(caminhoBalanca))
                        File.Delete(caminhoBalanca);
                    File.Copy(carga.CaminhoArquivo, caminhoBalanca);
                }

                if (!string.IsNullOrEmpty(caminhoFilizola))
                {
                    caminhoBalanca = string.Format(@"{0}\{1}", caminhoFilizola, carga.NomeArquivo(false));
                    if (File.Exists(caminhoBalanca))
                        File.Delete(caminhoBalanca);
                    File.Copy(carga.CaminhoArquivo, caminhoBalanca, true);
                }
            }
            catch (Exception ex)
            {
                TrataErro.EscreverLog("Erro Carga Balanca " + ex.Message + "\r\n" + ex.StackTrace);
                // Rethrown after logging, so Distribuir logs it again and marks the load failed.
                throw;
            }
            finally
            {
                // Removes the source even on failure, so a failed load leaves no source file
                // behind.
                if (File.Exists(carga.CaminhoArquivo))
                    File.Delete(carga.CaminhoArquivo);
            }
        }

        private void CargaTerminal(CargaPDV carga)
        {
            string caminho = "";
            string caminhoTerminal = "";
            try
            {
                caminhoTerminal = Helper.RecuperarParametro<string>("EXP_CAMINHO_TERMINAL_CONSULTA", carga.EmpresaCodigo);
                // An empty EXP_CAMINHO_TERMINAL_CONSULTA copies nothing, and the load is still
                // recorded as executed with queue 5.
                if (!string.IsNullOrEmpty(caminhoTerminal))
                {
                    //Validar se pasta esta acessivel antes de copiar.
                    if (!Directory.Exists(caminhoTerminal))
                        throw new Exception(string.Format("Caminho Terminal não acessível: {0}. Verifique o parâmetro EXP_CAMINHO_TERMINAL_CONSULTA", caminhoTerminal));

                    caminho = string.Format(@"{0}\{1}", caminhoTerminal, carga.NomeArquivo(false));
                    File.Copy(carga.CaminhoArquivo, caminho, true);
                }
            }
            catch
            {
                throw;
            }
            finally
            {
                if (File.Exists(carga.CaminhoArquivo))
                    File.Delete(carga.CaminhoArquivo);
            }
        }
        private void CargaEtiquetaOpticon(CargaPDV carga)
        {
            string caminho = "";
            string caminhoEtiqueta = "";
            int tipoEtiqueta = 0;
            string extensaoArquivo = "";

            try
            {
                tipoEtiqueta = Helper.RecuperarParametro<int>("ETIQUETA_ELETRONICA_TIPO", carga.EmpresaCodigo);
                // Only values 1 to 4 are accepted; anything else throws and fails the load.
                if (tipoEtiqueta < 1 || tipoEtiqueta > 4)
                    throw new Exception(string.Format("Etiqueta eletrônica não configurada para OPTICON, Seal ou SolumM. Valor atual: {0}. Verifique o parâmetro ETIQUETA_ELETRONICA_TIPO", tipoEtiqueta));
                
                extensaoArquivo = carga.NomeArquivo(false);
                // Takes the first .I1, .M1, .R7, .DAT or .CSV occurrence anywhere in the name,
                // case-sensitive; with no match Value is empty. E.g. 'PRECO.M1' gives '.M1' and
                // the CAMINHOM1 folder.
                extensaoArquivo = System.Text.RegularExpressions.Regex.Match(extensaoArquivo, @"\.(I1|M1|R7|DAT|CSV)").Value;

                if (extensaoArquivo == ".I1")
                {
                    caminhoEtiqueta = Helper.RecuperarParametro<string>("ETIQUETA_ELETRONICA_CAMINHOI1", carga.EmpresaCodigo);
                }
                else if (extensaoArquivo == ".M1")
                {
                    caminhoEtiqueta = Helper.RecuperarParametro<string>("ETIQUETA_ELETRONICA_CAMINHOM1", carga.EmpresaCodigo);
                }
                else if (extensaoArquivo == ".R7")
                {
                    caminhoEtiqueta = Helper.RecuperarParametro<string>("ETIQUETA_ELETRONICA_CAMINHOR7", carga.EmpresaCodigo);
                }
                else
                {
                    // .DAT, .CSV and names with no recognised extension all use the I1 folder.
                    caminhoEtiqueta = Helper.RecuperarParametro<string>("ETIQUETA_ELETRONICA_CAMINHOI1", carga.EmpresaCodigo);
                }

                if (!string.IsNullOrEmpty(caminhoEtiqueta))
                {
                    //Validar se pasta esta acessivel antes de copiar.
                    if (!Directory.Exists(caminhoEtiqueta))
                        throw new Exception(string.Format("Caminho Etiqueta não acessível: {0}. Verifique o parâmetro ETIQUETA_ELETRONICA_CAMINHOI1", caminhoEtiqueta));

                    caminho = string.Format(@"{0}\{1}", caminhoEtiqueta, carga.NomeArquivo(false));
                    File.Copy(carga.CaminhoArquivo, caminho, true);
                }
            }
            catch
            {
                throw;
            }
            finally
            {
                if (File.Exists(carga.CaminhoArquivo))
                    File.Delete(carga.CaminhoArquivo);
            }
        }

        /// <summary>
        /// Copies the file once per checkout listed in CaixasEnvio into the store's CaminhoTX
        /// folder, created when missing, using the checkout number as the file extension.
        /// </summary>
        private void CargaPorCaixa(CargaPDV carga, LojaCarga loja)
        {
            try
            {
                if (!Directory.Exists(loja.CaminhoTX))
                    Directory.CreateDirectory(loja.CaminhoTX);

                String[] caixas = carga.CaixasEnvio.Split(',');

                for (int i = 0; i < caixas.Length; i++)
                {
                    String destino = "";
                    String nomeArquivo = carga.NomeArquivo();
                    // These three names also carry carga.Controle before the extension, e.g.
                    // CaminhoTX 'C:\tx', PRPRD, Controle 12 and CaixasEnvio '1, 2' give
                    // C:\tx\PRPRD12.1 and C:\tx\PRPRD12.2; another name such as CARGA gives
                    // C:\tx\CARGA.1.
                    if (nomeArquivo == "PRPRD" || nomeArquivo == "PRALT" || nomeArquivo == "UPTPDV")
                        destino = string.Format(@"{0}\{1}{2}.{3}", loja.CaminhoTX, nomeArquivo, carga.Controle, caixas[i].Trim());
                    else
                        destino = string.Format(@"{0}\{1}.{2}", loja.CaminhoTX, nomeArquivo, caixas[i].Trim());

                    // Deleted first since this File.Copy does not overwrite; a checkout repeated
                    // in the list just rewrites the same file.
                    if (File.Exists(destino))
                        File.Delete(destino);

                    File.Copy(carga.CaminhoArquivo, destino);
                }

                // The source is removed only after every copy succeeded; on error it is left for
                // Distribuir's finally.
                if (File.Exists(carga.CaminhoArquivo))
                    File.Delete(carga.CaminhoArquivo);
            }
            catch
            {
                throw;
            }
        }
    }
}
