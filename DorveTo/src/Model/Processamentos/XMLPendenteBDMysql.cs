/*
 * Sweeps the pending folder under the base directory, where each subfolder holds files for one
 * store, and hands every file whose CNPJ matches that store to Processar. A file is deleted when
 * Processar reports success. A file that was attempted and failed, or that threw, is copied into a
 * dated ERRO folder inside its store folder and then deleted. Errors are logged and contained per
 * file and per store folder, so one bad file or folder does not stop the sweep. The xml variable
 * is shared across all iterations and carries the error text from Processar into the failure log.
 */
using System;
using System.IO;
using System.Xml.Serialization;
using DorveTo.Model;
using EvneNex;
using EvneNex.Model;
using VelleTo;
using System.ComponentModel.DataAnnotations;
using DorveTo.Model.Processamentos;
using System.Security.Cryptography.Xml;

namespace DorveTo.Model.Processamentos
{
    public static partial class XMLPendenteBDMysql
    {
        /// <summary>
        /// The optional dados is read only through its "Filiais" key; when that key is null or
        /// empty, every store folder is eligible.
        /// </summary>
        public static void TrProcessarXMLPendenteBDMysql(dynamic dados = null)
        {
            try
            {
                bool bConecta = false;
                int iLoja = 0;
                string filiais = "";
                // The null check on dados runs first, so the dynamic indexer is never called on a
                // null argument.
                if (dados != null && !string.IsNullOrEmpty(dados["Filiais"]))
                {
                    filiais = dados["Filiais"];
                }
                string xml = "";
                string pLoja = "";
                string basePath = clsGeralBM.RetornaDiretorioBase();
                // The folder is created when absent, so a first run finds no subfolders instead of
                // failing in GetDirectories.
                string pasta = basePath + "NFCe\\PendenteProcessamento";
                if (!System.IO.Directory.Exists(pasta))
                {
                    System.IO.Directory.CreateDirectory(pasta);
                }
                DirectoryInfo root1 = new DirectoryInfo(pasta);
                DirectoryInfo[] Directories = root1.GetDirectories();
                EvneNex.Model.Empresa Empresa = null;
                string cnpj = "";
                bool bProc = false;
                foreach (DirectoryInfo di in Directories)
                {

                    try
                    {
                        Empresa = new EvneNex.Model.Empresa();

                        // The store code is everything after the first two characters of the
                        // folder name, so at least one digit must remain. For example "AB7" has
                        // length 3 and is skipped, while "AB12" yields store 12.
                        if (di.Name.Length <= 3)
                        {
                            Util.CriarLog("ProcessarXMLPendenteBD - Loja do Diretório inválido: " + di.Name);
                            continue;
                        }
                        // A suffix that is not an integer, such as "ABx1", is logged and the
                        // folder is skipped without touching its files.
                        if (!int.TryParse(di.Name.Substring(2), out iLoja))
                        {
                            Util.CriarLog("ProcessarXMLPendenteBD - Loja do Diretório inválido: " + di.Name);
                            continue;
                        }
                        // The filter applies only when a list of stores was supplied; otherwise
                        // every parsed store passes.
                        if (!string.IsNullOrEmpty(filiais) && !clsGeral.ValidaLoja(filiais, iLoja))
                        {
                            Util.CriarLog("Loja não permitida para processamento " + iLoja.ToString(), "MonitorNFCe", "TrProcessarXMLPendenteBDMysql", false, false, false, false, TipoLog.Erro);
                            continue;
                        }

                        Util.CriarLog("ProcessarXMLPendenteBD - Loja a ser processada: " + iLoja.ToString(), "MonitorNFCe", "TrProcessarXMLPendenteBDMysql", false, false, false, false, TipoLog.Erro);

                        // This lookup replaces the empty Empresa created above, and its CNPJ is
                        // what each file name is checked against.
                        Empresa = EvneNex.Model.Empresa.LocalizarPorCodigo(iLoja);
                        if (Empresa == null)
                        {
                            Util.CriarLog("ProcessarXMLPendenteBD - Não foi possível processar Loja: " + iLoja.ToString(), "MonitorNFCe", "TrProcessarXMLPendenteBDMysql", false, false, false, false, TipoLog.Erro);
                            // A store that cannot be found clears the shared MonitorNFCe.bTrExec
                            // flag, then the loop moves on to the next folder.
                            MonitorNFCe.bTrExec = false;
                            continue;
                        }

                        DirectoryInfo root2 = new DirectoryInfo(di.FullName);

                        FileInfo[] chaveFiles = root2.GetFiles();

                        foreach (FileInfo file in chaveFiles)
                        {
                            try
                            {
                                // The CNPJ is taken as 14 characters from a fixed position in the
                                // file name: index 14 for names with the "Temp_" prefix and index
                                // 9 otherwise. A name too short for this throws, and the file
                                // catch below moves that file to ERRO.
                                if (Util.Left(file.Name, 5) == "Temp_")
                                {
                                    cnpj = file.Name.Substring(14, 14);
                                }
                                else
                                {
                                    cnpj = file.Name.Substring(9, 14);
                                }



                                // A file whose CNPJ differs from the store's is passed to
                                // Util.ValidaEmpresaXML and skipped by this loop.
                                if (Empresa == null || cnpj != Empresa.CNPJ)
                                {
                                    Util.ValidaEmpresaXML("ARQ_PEND", file);
                                    continue;
                                }

                                // Both flags are reset for every file, so a result from the
                                // previous file cannot decide whether this one is deleted or
                                // moved.
                                bProc = false;
                                bConecta = false;

                                // *** Necessário para não deixar em loop temporários (Inexistente/DB Conectado)
                                if (Util.Left(file.Name, 5) == "Temp_")
                                {
                                    // A temporary file is only retried once it is more than 59
                                    // minutes old. A younger file leaves bProc false, so it stays
                                    // where it is and is looked at again on a later sweep.
                                    if (file.CreationTime < DateTime.Now.AddMinutes(-59))
                                    {
                                        Util.CriarLog("Arquivo temporário em processamento: " + file.Name);
                                        bConecta = Processar(file, iLoja, ref xml, pLoja, null);
                                        bProc = true;
                                    }
                                }
                                else
                                {
                                    bConecta = Processar(file, iLoja, ref xml, pLoja, null);
                                    bProc = true;
                                }

                                // A true result from Processar is the only path that deletes the
                                // file without keeping a copy.
                                if (bConecta)
                                {
                                    Util.CriarLog("Arquivo " + file + " processado com sucesso.", "MonitorNFCe", "TrProcessarXMLPendenteBDMysql", false, false, false, false, TipoLog.Erro);

                                    //Deleta o arquivo depois do processamento com sucesso!
                                    if (System.IO.File.Exists(file.FullName))
                                    {
                                        System.IO.File.Delete(file.FullName);
                                    }

                                }
                                else
                                {
                                    if (System.IO.File.Exists(file.FullName))
                                    {
                                        // The failure branch moves a file only if it was actually
                                        // attempted. A recent temporary file, skipped above, stays
                                        // in place.
                                        if (bProc)
                                        {
                                            DateTime dtData;

                                            dtData = DateTime.Now.Date;

                                            // The target folder is grouped by month and day. For
                                            // example, a failure on day 5 of month 3 goes under
                                            // ERRO\03-<four-digit year>\Dia-05.
                                            string sDiretorio = di.FullName + "\\ERRO\\" + dtData.ToString("MM-yyyy") + "\\Dia-" + DateTime.Now.Day.ToString("00");

                                            Util.CriarLog("Arquivo " + file + " não foi processado, erro: " + xml + ". Será movido para pasta " + sDiretorio, "MonitorNFCe", "TrProcessarXMLPendenteBDMysql", false, false, false, false, TipoLog.Erro);

                                            if (!System.IO.Directory.Exists(sDiretorio))
                                            {

                                                System.IO.Directory.CreateDirectory(sDiretorio);
                                            }

                                            // The copy overwrites any file of the same name
                                            // already in that day's folder, and the original is
                                            // deleted only after the copy succeeds.
                                            System.IO.File.Copy(file.FullName, sDiretorio + @"\" + file.Name, true);

                                            if (System.IO.File.Exists(file.FullName))
                                            {
                                                System.IO.File.Delete(file.FullName);
                                            }

                                        }
                                    }
                                }
                            }
                            catch (Exception ex)
                            {
                                // Any exception for a single file, including one from Processar or
                                // from parsing the name, lands here. The remaining files of the
                                // store are still processed.
                                Util.CriarLog("Erro ao ProcessarXMLPendente: " + ex.Message + " / " + ex.StackTrace, "MonitorNFCe", "TrProcessarXMLPendenteBDMysql", false, true, false, false, TipoLog.Erro);
                                if (System.IO.File.Exists(file.FullName))
                                {
                                    DateTime dtData;

                                    dtData = DateTime.Now.Date;

                                    // The same dated ERRO layout as the failure branch is used, so
                                    // both kinds of failure end up in one place per day.
                                    string sDiretorio = di.FullName + "\\ERRO\\" + dtData.ToString("MM-yyyy") + "\\Dia-" + DateTime.Now.Day.ToString("00");

                                    Util.CriarLog("ProcessarXMLPendente - Arquivo com falha: " + file.FullName + ". Será movido para pasta " + sDiretorio, "MonitorNFCe", "TrProcessarXMLPendenteBDMysql", false, false, false, false, TipoLog.Erro);

                                    if (!System.IO.Directory.Exists(sDiretorio))
                                    {

                                        System.IO.Directory.CreateDirectory(sDiretorio);
                                    }

                                    System.IO.File.Copy(file.FullName, sDiretorio + @"\" + file.Name, true);

                                    if (System.IO.File.Exists(file.FullName))
                                    {
                                        System.IO.File.Delete(file.FullName);
                                    }
                                }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // A failure while listing or validating a store folder is logged here, and
                        // the sweep continues with the next folder.
                        Util.CriarLog("Erro (ProcessarXMLPendente):" + ex.Message + " / " + ex.StackTrace, "MonitorNFCe", "TrProcessarXMLPendenteBDMysql", false, true, false, false, TipoLog.Erro);
                    }
                }
            }

            catch (Exception)
            {
                // Only errors outside the per-folder loop reach this point, such as failing to
                // create or list the pending folder. They are rethrown unchanged to the caller.
                throw;
            }
        }
    }
}
