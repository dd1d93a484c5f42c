/*
 * Groups shared helpers for logging, directory lookup, temporary file cleanup and checks on
 * rejection codes. CriarLog formats a message and appends it to a per-day file under
 * Logs\year\month\day inside the directory from RetornaDiretorioBase. When that lookup fails, it
 * logs through CriarLog with a per-thread guard so the two methods cannot recurse. The rejection
 * checks read their code list from the erros_humanizados_tipo_nfce table through
 * BaseModel.ExecutaQueryDT on every call, or test against a fixed set of values.
 */
using MySql.Data.MySqlClient;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using EvneNex;
using EvneNex.Model;

namespace EvneNex.Model
{
    /// <summary>
    /// REGRAS UTILIZADAS NA CYDERO.NET, WSNFE E WSGED
    /// </summary>
    public static class clsGeralBM
    {
        #region CONSTANTS

        private const string DIRETORIO_CYDERO = @"CYDERO\";
        private const string DIRETORIO_PAINELWS = @"PAINEL CYDERO\";
        /// <summary>
        /// Column list for a select over a table aliased ws, meant to be spliced after "select".
        /// Its first item is a constant comparison exposed as statuslogcfe.
        /// </summary>
        public const string WSCamposPainel = "'1'='1' as statuslogcfe, ws.id, ws.data, ws.datamov, ws.hora, ws.caixa, ws.rv, ws.num_nfce, ws.serie, ws.loja, ws.cpfcnpj, ws.vlrNFCe, ws.tipo_arq, ws.status_arq, ws.chaveNFe, ws.WsCStat, ws.WsxMotivo, ws.idGED, ws.check_rx, ws.QtdRej, ws.wsnprot_trans, ws.wsnprot_canc, ws.nfedevol, ws.statusged, ws.cod_mod ";

        #endregion

        #region PROPERTIES

        /// <summary>
        /// Variavel de Configuração referente ao uso do dll (CydeRo.Net, WSRelatorio, WSNFe, WSGed)
        /// </summary>
        public static ConfiguracaoWSLinear configWS = new ConfiguracaoWSLinear();

        #endregion PROPERTIES

        #region METHODS

        /// <summary>
        /// Builds a run of count copies of c, used to indent log lines.
        /// </summary>
        private static string Repete(this char c, int count)
        {
            return new string(c, count);
        }
        /// <summary>
        /// Cria o arquivo de log com as informações passadas no parametro TEXTO
        /// </summary>
        public static void CriarLog(string texto, string Classe = "", string Metodo = "", bool Principal = false, bool TrataErro = false, bool Rejeicao = false, bool LogSG = false)
        {
            try
            {
                #region Replica Massiva
                string textoOriginal = "";
                // An empty message writes nothing at all; no directory or file is touched.
                if (texto != "")
                {
                    // Principal entries begin with a blank line, are indented by 24 spaces and a
                    // tab, and are upper-cased. They carry no timestamp.
                    if (Principal)
                    {
                        if (Classe != "" && Metodo != "")
                        {
                            texto = "\n\n" + Repete(' ', 24) + "\t>>>> " + Classe + " " + Metodo + " - " + texto.ToUpper();
                        }
                        else if (Classe != "" && Metodo == "")
                        {
                            texto = "\n\n" + Repete(' ', 24) + "\t>>>> " + Classe + " - " + texto.ToUpper();
                        }
                        else if (Classe == "" && Metodo != "")
                        {
                            texto = "\n\n" + Repete(' ', 24) + "\t>>>> " + Metodo + " - " + texto.ToUpper();
                        }
                        else
                        {
                            texto = "\n\n" + Repete(' ', 24) + "\t>>>> " + texto.ToUpper();
                        }
                    }
                    else
                    {
                        // Regular entries begin with the current time and wrap the class, method
                        // and text in angle brackets. An empty Classe or Metodo is simply left out
                        // of the prefix.
                        if (Classe != "" && Metodo != "")
                        {
                            texto = DateTime.Now.ToString() + Repete(' ', 3) + "\t< " + Classe + " " + Metodo + " - " + texto + " >";
                        }
                        else if (Classe != "" && Metodo == "")
                        {
                            texto = DateTime.Now.ToString() + Repete(' ', 3) + "\t< " + Classe + " - " + texto + " >";
                        }
                        else if (Classe == "" && Metodo != "")
                        {
                            texto = DateTime.Now.ToString() + Repete(' ', 3) + "\t< " + Metodo + " - " + texto + " >";
                        }
                        else
                        {
                            texto = DateTime.Now.ToString() + Repete(' ', 3) + "\t< " + texto + " >";
                        }
                    }
                    // The formatted entry is written twice: once as is, then again between
                    // REJEICAO banners with a second timestamp.
                    if (Rejeicao)
                    {
                        textoOriginal = texto;
                        texto = texto + "\n" + Repete(' ', 24) + "\t---------------------- - ***REJEICAO * **---------------------------\n";
                        texto = texto + DateTime.Now.ToString() + Repete(' ', 3) + "\t" + Repete(' ', 3) + textoOriginal + "\n";
                        texto = texto + Repete(' ', 24) + "\t---------------------------------------------------------------\n";
                    }
                    // Applied after Rejeicao, so when both flags are set the whole rejection block
                    // is wrapped again in the ERRO banner.
                    if (TrataErro)
                    {
                        textoOriginal = texto;
                        texto = "\n" + Repete(' ', 24) + "\t-----------------------***  ERRO ***---------------------------\n";
                        texto = texto + DateTime.Now.ToString() + Repete(' ', 3) + "\t" + Repete(' ', 3) + textoOriginal + "\n";
                        texto = texto + Repete(' ', 24) + "\t---------------------------------------------------------------\n";
                    }
                    // Produces a path such as base + Logs\2024\05\09, with the year, month and day
                    // zero-padded. RetornaDiretorioBase must return a path that ends with a
                    // separator, because "Logs" is appended directly.
                    string diretorioRoot = RetornaDiretorioBase()
                                        + @"Logs"
                                        + @"\"
                                        + DateTime.Now.Year.ToString("0000")
                                        + @"\"
                                        + DateTime.Now.Month.ToString("00")
                                        + @"\"
                                        + DateTime.Now.Day.ToString("00");
                    if (!Directory.Exists(diretorioRoot))
                    {
                        Directory.CreateDirectory(diretorioRoot);
                    }
                    // The file name uses the current culture's short date with slashes turned into
                    // dashes, so the name depends on the machine's regional settings.
                    string arquivoLog = @"\CydeRo" + DateTime.Now.ToShortDateString().Replace('/', '-') + ".log";
                    if (!File.Exists(diretorioRoot + arquivoLog))
                    {
                        File.CreateText(diretorioRoot + arquivoLog).Close();
                    }
                    // Opened in append mode, so each call adds one entry to the end of the day's
                    // file.
                    StreamWriter SW = new StreamWriter(diretorioRoot + arquivoLog, true);
                    SW.WriteLine(texto);
                    SW.Close();
                }
                #endregion
            }
            catch (Exception)
            {
            }

        }

        /// <summary>
        /// ThreadStatic gives each thread its own guard, so a failure being logged on one thread
        /// does not suppress logging on another.
        /// </summary>
        [ThreadStatic]
        private static bool logandoDiretorioBase;

        /// <summary>
        /// Retorna o diretorio base a qual foi instalada a cyderonet.
        /// </summary>
        /// <returns></returns>
        public static string RetornaDiretorioBase()
        {
            string diretorioBase = "";
            try
            {
                // The configured AppPath takes priority. Only when it is empty is the process base
                // directory used instead.
                diretorioBase = Repositorio.Ini.AppPath;
                if (string.IsNullOrEmpty(diretorioBase))
                {
                    diretorioBase = AppDomain.CurrentDomain.BaseDirectory;
                    // The upper-cased path is tested, so the match ignores case. Paths that
                    // already contain the DIRETORIO_CYDERO name or "DEBUG" are used as they are;
                    // any other path gets that subfolder appended, and the constant's trailing
                    // backslash keeps later concatenation valid.
                    if (!diretorioBase.ToUpper().Contains("CYDERO") && !diretorioBase.ToUpper().Contains("DEBUG"))
                    {
                        diretorioBase += DIRETORIO_CYDERO;
                    }
                }
            }
            catch (Exception ex)
            {
                diretorioBase = AppDomain.CurrentDomain.BaseDirectory;
                // CriarLog asks for this directory again; that inner call takes the fallback
                // without logging, so a lasting failure cannot recurse.
                if (!logandoDiretorioBase)
                {
                    logandoDiretorioBase = true;
                    CriarLog("Não foi possível retornar diretório base - Erro: " +
                        ex.Message + " / " + ex.StackTrace, "clsGeralBM", "RetornaDiretorioBase");
                    logandoDiretorioBase = false;
                }
            }
            return diretorioBase;
        }

        /// <summary>
        /// Retorna a versao do diretorio base a qual foi instalada a cyderonet.
        /// </summary>
        public static string RetornaDiretorioBaseVersao()
        {
            string diretorioBaseVersao = "";
            try
            {
                // Loads the executable found in the base directory and returns its assembly
                // version. Any failure is logged and yields "".
                diretorioBaseVersao = System.Reflection.Assembly.LoadFile(
                        RetornaDiretorioBase() + "CydeRo.exe")
                .GetName().Version.ToString();
            }
            catch (Exception ex)
            {
                diretorioBaseVersao = "";
                CriarLog("Não foi possível retornar versão do diretório base - Erro: " +
                    ex.Message + " / " + ex.StackTrace, "clsGeralBM", "RetornaDiretorioBaseVersao");
            }
            return diretorioBaseVersao;
        }

        /// <summary>
        /// Retorna o diretorio base do arquivo de configurações cydero.ini.
        /// </summary>
        public static string RetornaDiretorioBaseINI()
        {
            string diretorioBase = "";
            try
            {
                diretorioBase = AppDomain.CurrentDomain.BaseDirectory;
                // Removes the DIRETORIO_PAINELWS segment, so a process running from that subfolder
                // reads its settings from the parent directory. The whole returned path is
                // upper-cased in that case. Debug builds keep their own directory.
                if (diretorioBase.ToUpper().Contains(DIRETORIO_PAINELWS) &&
                    !diretorioBase.ToUpper().Contains("DEBUG"))
                {
                    diretorioBase = diretorioBase.ToUpper().Replace(DIRETORIO_PAINELWS, "");
                }
            }
            catch (Exception ex)
            {
                diretorioBase = AppDomain.CurrentDomain.BaseDirectory;
                CriarLog("Não foi possível retornar diretório base - Erro: " +
                    ex.Message + " / " + ex.StackTrace, "clsGeralBM", "RetornaDiretorioBaseINI");
            }
            return diretorioBase;
        }

        /// <summary>
        /// Remove os arquivos temporarios
        /// </summary>
        public static bool RemoverArquivosTemporarios(string diretorio, string nomearq)
        {
            try
            {
                DirectoryInfo directory = new DirectoryInfo(diretorio);
                if (directory.Exists)
                {
                    // Only files in the top directory whose names start with nomearq and end in
                    // .tmp are matched.
                    foreach (var file in directory.GetFiles(nomearq + "*.tmp"))
                    {
                        if (File.Exists(file.FullName))
                        {
                            // Forces a collection and waits for finalizers before each delete, so
                            // unreachable objects that still hold the file are finalized before
                            // File.Delete is attempted.
                            GC.Collect();
                            GC.WaitForPendingFinalizers();

                            File.Delete(file.FullName);
                        }
                    }
                    // True means the directory existed, even if nothing was deleted. Any failure
                    // returns false, and files already deleted stay deleted.
                    return true;
                }
                return false;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// A partir das regras de consumo indevido na tabela retorna lista de códigos de rejeição.
        /// </summary>
        /// <returns></returns>
        public static List<int> BuscaRejeicao_ConsumoIndevido()
        {
            try
            {
                List<int> lsCodRejeicaoConsumo = new List<int>();

                // ExecutaQueryDT returns an empty table when the query fails, so a database error
                // leads to an empty list, not to null.
                var selTmp = BaseModel.ExecutaQueryDT("SELECT rejeicao FROM erros_humanizados_tipo_nfce WHERE consumo_indevido = 1");

                if (selTmp != null && selTmp.Rows.Count > 0)
                {
                    foreach (var item in selTmp.Rows)
                    {
                        int codigoRejeicao;
                        // Rows whose rejeicao value does not parse as an int are skipped instead
                        // of failing the whole list.
                        if (int.TryParse(((System.Data.DataRow)item)["rejeicao"].ToString(), out codigoRejeicao))
                        {
                            lsCodRejeicaoConsumo.Add(codigoRejeicao);
                        }
                    }
                }

                return lsCodRejeicaoConsumo;
            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro: " + ex.Message + " / " + ex.StackTrace,
                    "MonitorNFCe", "BuscaRejeicao_ConsumoIndevido", false, true, false, false, TipoLog.WSlinear);
                // Null is returned only when an exception is thrown inside this method.
                return null;
            }
        }

        /// <summary>
        /// Retorna se o código de rejeição passado é um consumo indevido
        /// conforme a configuração na tabela Erros_Humanizados_Tipo_Nfce.
        /// </summary>
        /// <param name="Codigo">Codigo de rejeição utilizado como parametro de busca em Erros_Humanizados_Tipo_Nfce</param>
        /// <returns></returns>
        public static bool Validar_CodRejeicaoConsumoIndevido(int Codigo)
        {
            try
            {
                var lsCodRejeicaoConsumo = clsGeralBM.BuscaRejeicao_ConsumoIndevido();
                // A null or empty list makes every code count as not matching, so the result is
                // false.
                if (lsCodRejeicaoConsumo != null && lsCodRejeicaoConsumo.Count > 0)
                {
                    if (lsCodRejeicaoConsumo.Contains(Codigo))
                    {
                        return true;
                    }
                    else
                    {
                        return false;
                    }
                }
                else
                {
                    return false;
                }
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Retorna se o código de rejeição passado é uma rejeição que não deve prosseguir o envio para a SEFAZ
        /// </summary>
        /// <param name="Codigo"></param>
        /// <returns></returns>
        public static bool Validar_CodRejeicaoNaoPermiteProcessar(int Codigo)
        {
            try
            {
                // True only for the listed values, as tested by the In extension; every other
                // code, and any error, gives false.
                if (Codigo.In(110, 205, 301, 302, 303, 305, 358))
                {
                    return true;
                }
                else
                {
                    return false;
                }
            }
            catch (Exception)
            {
                return false;
            }
        }
        #endregion METHODS
    }
}
