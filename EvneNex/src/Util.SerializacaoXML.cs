/*
 * Shared helpers for the fiscal-document service. They archive the previous day's log files into a
 * zip, read the next numeric key from a table, pick an unused temporary table name, resolve the
 * contingency and pending folders from the configuration table with an INI fallback, and find the
 * log files of a sale. The XML path starts at RetornarWSRow, which packs query keys into a WSRow.
 * RetornarCriterioWSArqs turns a WSRow into a WHERE clause, and RecuperarXML_BD reads base64 XML
 * from a monthly table and returns it as file parameters. SerializarXML picks a deserializer by
 * document type, and each deserializer retries by wrapping fragments in the expected root element.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using System.Xml;
using LinearEstruturaXML.NFE.BaseNF;
using LinearEstruturaXML.NFE.BaseNF.Servicos.Inutilizacao;
using LinearEstruturaXML.NFE.BaseNF.Servicos.RecepcaoEvento;
using LinearEstruturaXML.NFE.Utils;
using VelleTo;
using EvneNex.Model;
using static EvneNex.Model.Enums;
using EvneNex.DB;

namespace EvneNex
{
    public static partial class Util
    {

        /// <summary>
        /// Moves yesterday's file for each TipoLog name from the log folder into a dated subfolder,
        /// zips that subfolder beside itself, then deletes the subfolder. Exceptions are rethrown
        /// unchanged.
        /// </summary>
        public static void CompactLogDiaAnterior()
        {
            try
            {
                string Arq = "";
                string pasta = "";
                DateTime diaAnterior = DateTime.Now;
                diaAnterior = diaAnterior.AddDays(-1);
                // A non-blank result from ResolverPathLogXML replaces the default folder, which is
                // the INI base directory plus WSLINEAR\Logs\ and yesterday's year, month and day
                // as yyyy\MM\dd.
                string pathCustomizado = ResolverPathLogXML(0, TipoPath.Logs_Dia_Anterior, TipoDocumento.NFCe);
                // The subfolder, and later the zip, are named LogCompactado plus yesterday as
                // dd-MM-yyyy, so each day gets its own archive.
                string pathPasta = "\\LogCompactado" + diaAnterior.ToString("dd-MM-yyyy");
                if (!string.IsNullOrWhiteSpace(pathCustomizado))
                {
                    pasta = pathCustomizado;
                }   
                else
                {
                  pasta = clsGeralBM.RetornaDiretorioBaseINI() + "WSLINEAR\\Logs\\" + diaAnterior.Year.ToString("0000") + "\\" + diaAnterior.Month.ToString("00") + "\\" + diaAnterior.Day.ToString("00");
                }
                // CreateDirectory also creates any missing parents, including pasta itself, so the
                // Exists check below is true once this succeeds and the zip is made even when no
                // log file was moved.
                if (!Directory.Exists(pasta + pathPasta))
                {
                    Directory.CreateDirectory((pasta + pathPasta));
                }

                if (Directory.Exists(pasta))
                {
                    string[] TiposLogs = System.Enum.GetNames(typeof(TipoLog));
                    for (int i = 0; i < TiposLogs.Length; i++)
                    {
                      // ZenriVan names its file with yyyyMMdd, every other type with
                      // dd-MM-yyyy. Both carry .log and sit directly in pasta.
                      if (TipoLog.ZenriVan.ToString() == TiposLogs[i])
                      {
                        Arq = @"\" + TiposLogs[i] + diaAnterior.ToString("yyyyMMdd") + ".log";
                      }
                      else
                      {
                        Arq = @"\" + TiposLogs[i] + diaAnterior.ToString("dd-MM-yyyy") + ".log";
                      }
                      // Log types with no file for that day are skipped, so the archive holds only
                      // the logs that exist.
                      if (File.Exists(pasta + Arq))
                      {
                        // Copy followed by delete moves the file. File.Copy without the overwrite
                        // flag throws when the target already exists, and the catch below rethrows
                        // that.
                        File.Copy(pasta + Arq, pasta + pathPasta + Arq);
                        File.Delete(pasta + Arq);
                      }
                    }
                    // ZipFile.CreateFromDirectory throws when the zip file already exists, so a
                    // second run for the same day stops here before the subfolder is removed.
                    ZipFile.CreateFromDirectory(pasta + pathPasta, pasta + pathPasta + ".zip");
                    Directory.Delete(pasta + pathPasta, true);
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Returns the largest value of campoRetorno in tabela plus one, found by ordering that
        /// column descending with limit 1 on the velrivel connection. An empty table leaves the
        /// default of 1, and a maximum of 41 gives 42. The column must be readable with GetInt64.
        /// Both names are placed into the SQL text as written.
        /// </summary>
        public static long ProxCod(string tabela, string campoRetorno)
        {
            long proxNFe = 1;
            try
            {
                String sql = String.Format("select {0} from {1} order by {0} desc limit 1", campoRetorno, tabela);
                using (IDbConnection Conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    using (IDataReader dr = DBHelper.RecuperaReader(sql, Conexao))
                    {
                        // Only when HasRow reports a row is Read called, and Read must succeed
                        // before the value is taken, so an empty result keeps proxNFe at 1.
                        if (DBHelper.HasRow(dr))
                        {
                            if (dr.Read()) proxNFe = dr.GetInt64(dr.GetOrdinal(campoRetorno)) + 1;
                        }
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }
            return proxNFe;
        }

        public static string RemoveXMLDefinition(string xml)
        {
            // Forwards to RemoveXMLDeclaration and adds nothing of its own.
            return RemoveXMLDeclaration(xml);
        }

        /// <summary>
        /// Expects text with a comma decimal and dots as thousands separators. Every dot is dropped
        /// first, then commas become dots, so "1.234,56" becomes "1234.56". Text that already uses
        /// a dot decimal, such as "12.5", comes out as "125". A null valor throws, and the
        /// exception is rethrown.
        /// </summary>
        public static string FormataDecimalMysql(object valor)
        {
            try
            {

                return valor.ToString().Replace(".", "").Replace(",", ".");
            }
            catch (Exception)
            {
                throw;
            }
        }

        public static string RetornarApenasNumeros(string sAux)
        {
            try
            {
                // Keeps only characters that char.IsDigit accepts, so "12.345-6/7" gives
                // "1234567". IsDigit also accepts decimal digits of other scripts. A null sAux
                // throws, and the exception is rethrown.
                return new string(sAux.Where(c => char.IsDigit(c)).ToArray());
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Builds a table name that BaseModel.TabelaExiste reports as free. The prefix is sTab, or
        /// tabtemp when sTab is blank.
        /// </summary>
        public static string TabelaTemporaria(string sTab = "")
        {
            try
            {
                string Retorno = "";
                Random ra = new Random();
                if (sTab.Trim() == "") { sTab = "tabtemp"; }
                do
                {

                    // Next(1, 500000000) excludes its upper bound, so the suffix ranges from 1 to
                    // 499999999 and is padded to nine digits; prefix tmp with a draw of 42 gives
                    // tmp000000042. A new name is drawn until the check reports it free.
                    Retorno = sTab + ra.Next(1, 500000000).ToString("000000000");
                } while (BaseModel.TabelaExiste(Retorno));

                return Retorno;
            }
            catch (Exception)
            {
                // Any failure, including a null sTab on Trim or a failing existence check, returns
                // the plain prefix tabtemp without a random suffix.
                return "tabtemp";
            }
        }

        /// <summary>
        /// Remove o índex de uma tabela
        /// </summary>
        /// <param name="cTabela_">Tabela onde o índex será eliminado</param>
        public static void RemoverIndex(string cTabela_, string keyname)
        {
            // Runs ALTER TABLE ... DROP INDEX through ExecutaQueryDT. Any failure is logged with
            // the exception message and stack trace and then swallowed, so the caller carries on
            // whether or not the drop worked.
            try
            {
                DataTable dTemp = null;
                dTemp = BaseModel.ExecutaQueryDT("alter table " + cTabela_ + " DROP INDEX " + keyname + ";");
                // Disposes the DataTable when ExecutaQueryDT returns one, since this statement is
                // not expected to return rows.
                if (dTemp != null) dTemp.Dispose();
            }
            catch (Exception exInd)
            {
                CriarLog("Erro: " + exInd.Message + " / " + exInd.StackTrace, System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, System.Reflection.MethodBase.GetCurrentMethod().Name, false, true);
            }
        }

        /// <summary>
        /// Reads PASTACONT from wslinear_configuracoes. When that is empty it reads the WSLINEAR
        /// section of velrivel.ini in the INI base directory, with the base directory plus
        /// CONTINGENCIA as the default. The folder is created if missing, then its separators are
        /// normalized. Any failure becomes a new Exception that names the path and the
        /// configuration screen; the original exception is not attached.
        /// </summary>
        public static string GetPathPastaCONT()
        {
            string PathReceived = "";
            try
            {
                // Controla inserção caso ocorra erro de conexão no BD
                PathReceived = DBHelper.LerNome("wslinear_configuracoes", "1=1", "PASTACONT","C","","",null);
                if (string.IsNullOrEmpty(PathReceived))
                {
                    String arq = "velrivel.ini";
                    ArquivoIni iniArq = new ArquivoIni(String.Format("{0}" + arq, clsGeralBM.RetornaDiretorioBaseINI()));
                    PathReceived = iniArq.Read("PASTACONT","WSLINEAR",clsGeralBM.RetornaDiretorioBase()+"CONTINGENCIA");
                    // Only in the INI fallback is the value written back to the table, with
                    // backslashes turned into forward slashes and single quotes doubled, so later
                    // calls read it from the table.
                    if(!string.IsNullOrEmpty(PathReceived)) BaseModel.ExecutaQuery("update wslinear_configuracoes set pastacont = '" + PathReceived.Replace("\\","/").Replace("'", "''") + "'");
                }

                if (!Directory.Exists(PathReceived))
                {
                    System.IO.Directory.CreateDirectory(PathReceived);
                }
                // Substituição de barras por compatibilidade de sistema Windows e linux
                PathReceived = PathReceived.Replace("/","\\");
                PathReceived = PathReceived.Replace('/', Path.DirectorySeparatorChar);
                // On Mono a rooted path comes as \dir\... (AjustaPath): only Windows takes a lone leading \ for a share.
                if(Left(PathReceived, 3) != @"\\" && Left(PathReceived, 1) == @"\" && Path.DirectorySeparatorChar == '\\')
                {
                    // On Windows a path with a single leading backslash, such as \srv\cont, gets a
                    // second one and becomes the UNC path \\srv\cont. A path that already starts
                    // with two backslashes is left unchanged.
                    PathReceived = @"\" + PathReceived;
                }
                return PathReceived;
            }
            catch (Exception)
            {
                throw new Exception("Caminho da pasta de Contingencia inválido: " + PathReceived + ". Será necessário realizar correção no Painel WSLinear na aba Configurações");
            }
        }

        /// <summary>
        /// Fills a 256-character buffer through GetFileVersion and returns true only when that call
        /// returns 0; any other return value gives false.
        /// </summary>
        public static bool IsNetAssembly(string path)
        {
            StringBuilder assemblyVersion = new StringBuilder(256); Int32 pcchBuffer;
            return GetFileVersion(path, assemblyVersion, assemblyVersion.Capacity, out pcchBuffer) == 0;
        }

        /// <summary>
        /// Resolves the folder the same way GetPathPastaCONT does, using PASTAPEND and the default
        /// PENDENTES. Any failure is rethrown as a new Exception that names the path.
        /// </summary>
        public static string GetPathPastaPEND()
        {
            string PathReceived = "";
            try
            {
                // Controla inserção caso ocorra erro de conexão no BD
                PathReceived = DBHelper.LerNome("wslinear_configuracoes", "1=1", "PASTAPEND", "C", "", "", null);
                if (string.IsNullOrEmpty(PathReceived))
                {
                    String arq = "velrivel.ini";
                    ArquivoIni iniArq = new ArquivoIni(String.Format("{0}" + arq, clsGeralBM.RetornaDiretorioBaseINI()));
                    PathReceived = iniArq.Read("PASTAPEND", "WSLINEAR", clsGeralBM.RetornaDiretorioBase() + "PENDENTES");
                }
                if (!string.IsNullOrEmpty(PathReceived))
                {
                    // Unlike the contingency folder, any non-empty value is written back on every
                    // call, whether it came from the table or from the INI file.
                    BaseModel.ExecutaQuery("update wslinear_configuracoes set PASTAPEND = '" + PathReceived.Replace("\\", "/").Replace("'", "''") + "'");
                }

                if (!Directory.Exists(PathReceived))
                {
                    System.IO.Directory.CreateDirectory(PathReceived);
                }
                // Substituição de barras por compatibilidade de sistema Windows e linux
                PathReceived = PathReceived.Replace("/", "\\");
                PathReceived = PathReceived.Replace('/', Path.DirectorySeparatorChar);
                // Applies the same rule as for the contingency folder: only where the separator is
                // a backslash is a single leading backslash doubled into a UNC prefix.
                if (Left(PathReceived, 3) != @"\\" && Left(PathReceived, 1) == @"\" && Path.DirectorySeparatorChar == '\\')
                {
                    PathReceived = @"\" + PathReceived;
                }
                return PathReceived;
            }
            catch (Exception)
            {
                throw new Exception("Caminho da pasta de Pendente inválido: " + PathReceived + ". Será necessário realizar correção no Painel WSLinear na aba Configurações");
            }
        }

        /// <summary>
        /// Returns true when the certificate cannot be used, and false when it is usable. It is
        /// unusable when ValidaCert returns empty text, text that IsDate rejects, or a date earlier
        /// than now; that case is logged as expired. dataCertificado always receives what
        /// ValidaCert returned. An exception from ValidaCert is only logged, so that case also
        /// returns false.
        /// </summary>
        public static bool ValidarCertificado(Empresa empresa, clsNFCe clsNFCe, ref string dataCertificado)
        {
            try
            {
                // Monta o stream com o certificado digital
                dataCertificado = clsNFCe.ValidaCert(empresa);
                // The conditions short-circuit, so Convert.ToDateTime runs only on text that
                // IsDate has already accepted.
                if (String.IsNullOrEmpty(dataCertificado) || !IsDate(dataCertificado) || Convert.ToDateTime(dataCertificado) < DateTime.Now)
                {
                    CriarLog("Certificado Digital expirado: " + dataCertificado, System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, System.Reflection.MethodBase.GetCurrentMethod().Name, false, true);
                    return true;
                }
            }
            catch (Exception exVC)
            {
                CriarLog("Erro: " + exVC.Message + " / " + exVC.StackTrace, System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, System.Reflection.MethodBase.GetCurrentMethod().Name);
            }

            return false;
        }

        /// <summary>
        /// Lists the log files of one sale. The folder is the INI base directory plus SUP\LJ, the
        /// branch as two digits, \LOGS\ and the date as ddMMyy. Filial 3, RV 1234 and Caixa 7
        /// search SUP\LJ03\LOGS\&lt;ddMMyy&gt; for RV001234*.007. A missing folder or no matching
        /// file is logged and returns an empty list. Exceptions are logged and rethrown.
        /// </summary>
        public static List<FileInfo> LocalizarRVLOGs(int Filial, DateTime data, int Caixa, long RV)
        {
            List<FileInfo> fiArrLogs = new List<FileInfo>();
            bool Result = false;
            FileInfo[] fiArr;
            string diretorio = "";
            try
            {
                diretorio = clsGeralBM.RetornaDiretorioBaseINI();
                diretorio = diretorio + "SUP\\LJ" + Filial.ToString("00");
                diretorio = diretorio + "\\LOGS\\" + data.ToString("ddMMyy");

                CriarLog("Diretorio arquivo: " + diretorio, System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, System.Reflection.MethodBase.GetCurrentMethod().Name);
                
                if (!Directory.Exists(diretorio))
                {
                    CriarLog("Diretorio " + diretorio + " não localizado, RV " + RV.ToString() + " do dia " + data.ToString("dd/MM/yyyy")+ " não será processado.", System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, System.Reflection.MethodBase.GetCurrentMethod().Name);

                    Result = false;
                }
                else
                {
                    Result = true;
                    DirectoryInfo dirInfo = new DirectoryInfo(diretorio);
                    // D6 pads RV to at least six digits and D3 pads the register number to three
                    // digits, which form the extension. An RV longer than six digits is written in
                    // full.
                    fiArr = dirInfo.GetFiles("RV" + string.Format("{0:D6}", RV) + "*." + string.Format("{0:D3}",Caixa));

                    if (fiArr.Length > 0)
                    {
                        Result = true;
                        foreach (var arq in fiArr)
                            fiArrLogs.Add(arq);
                    }
                    else
                    {
                        Result = false;
                    }
                }

                if (!Result)
                {
                    // Both "not found" cases arrive here and add a second log line with the
                    // searched path.
                    CriarLog("Não achou o RV " + RV.ToString() + " na pasta Logs no caminho: " + diretorio, "Util", "LocalizarXMLLogs");
                }

                return fiArrLogs;
            }
            catch (Exception ex)
            {
                CriarLog("Erro: " + ex.Message + " / " + ex.StackTrace, "Util", "LocalizarXMLLogs");
                throw;
            }
        }

        /// <summary>
        /// Builds a WHERE clause for an _arqs table with one of three priorities: a positive
        /// idregistro alone, else a 44-character key alone, else every positive numeric field plus
        /// the date. No id or key, with caixa 2 and rv 15, gives " where 1=1 and caixa = 2 and rv =
        /// 15". A null row, no matching field, or any error (which is logged) returns an empty
        /// string.
        /// </summary>
        public static string RetornarCriterioWSArqs(WSRow _wsrow)
        {
            string sqlCriterio = "";

            try
            {
                if (_wsrow == null)
                    return "";

                if (_wsrow.idregistro > 0)
                {
                    sqlCriterio = sqlCriterio + " and id = " + _wsrow.idregistro;
                }
                // Chave da NFE
                else if (!string.IsNullOrEmpty(_wsrow.StrChaveNFe) && _wsrow.StrChaveNFe.ToString().Length == 44)
                {
                    // Backslashes and single quotes are doubled before the key is placed inside
                    // the quoted SQL literal.
                    sqlCriterio = sqlCriterio + " and chaveNFe = '" + _wsrow.StrChaveNFe.Replace("\\", "\\\\").Replace("'", "''") + "'";
                }
                else
                {
                    if (_wsrow.nCaixa > 0)
                        sqlCriterio = sqlCriterio + " and caixa = " + _wsrow.nCaixa;
                
                    if (_wsrow.iSerieNFCe > 0)
                        sqlCriterio = sqlCriterio + " and serie = " + _wsrow.iSerieNFCe;

                    if (_wsrow.lNumNFCe > 0)
                        sqlCriterio = sqlCriterio + " and num_nfce = " + _wsrow.lNumNFCe;

                    if (_wsrow.lNRV > 0)
                        sqlCriterio = sqlCriterio + " and rv = " + _wsrow.lNRV;

                    if (_wsrow.nLojaNFCe > 0)
                        sqlCriterio = sqlCriterio + " and loja = " + _wsrow.nLojaNFCe;

                    // strDataRec is parsed with the current culture and written as yyyy-MM-dd, so
                    // text that cannot be parsed sends control to the catch and the whole clause
                    // becomes empty.
                    if (!string.IsNullOrEmpty(_wsrow.strDataRec))
                        sqlCriterio = sqlCriterio + " and data = '" + Convert.ToDateTime(_wsrow.strDataRec).ToString("yyyy-MM-dd") + "'";
                }

                // The clause opens with 1=1 so that each criterion can begin with "and"; with no
                // criteria, no WHERE is added.
                if (!string.IsNullOrEmpty(sqlCriterio))
                    sqlCriterio = " where 1=1" + sqlCriterio;

                return sqlCriterio;
            }
            catch (Exception exRCWA)
            {
                CriarLog("Erro: " + exRCWA.Message + " / " + exRCWA.StackTrace, System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, System.Reflection.MethodBase.GetCurrentMethod().Name);
                return "";
            }
        }
        /// <summary>
        /// Copies the arguments field by field into a new WSRow without checking them. Serie goes
        /// to iSerieNFCe and NumNFCe to lNumNFCe; nStatus and StrProtocoloNFCe are not set here.
        /// </summary>
        public static WSRow RetornarWSRow(int nCaixa, int nLojaNFCe, int Serie, long NumNFCe, string StrChaveNFe, string LayoutNFCe, int iTipoArq, long lNRV, string strDataRec, double idregistro)
        {
            try
            {
                WSRow row = new WSRow();

                row.nCaixa = nCaixa;
                row.nLojaNFCe = nLojaNFCe;
                row.iSerieNFCe = Serie;
                row.lNumNFCe = NumNFCe;
                row.StrChaveNFe = StrChaveNFe;
                row.LayoutNFCe = LayoutNFCe;
                row.iTipoArq = iTipoArq;
                row.lNRV = lNRV;
                row.strDataRec = strDataRec;
                row.idregistro = idregistro;

                return row;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Picks the target type by _tipoArquivo: a cancellation becomes procEventoNFe, an
        /// inutilizacao becomes procInutNFe, and an authorization or any other type becomes
        /// nfeProc. Returns the object as dynamic, or null after logging when the chosen
        /// deserializer throws. The ref arguments may come back changed: _strXMLEnvio without its
        /// XML declaration, and _xmlDoc reloaded or edited.
        /// </summary>
        public static dynamic SerializarXML(TipoArquivo _tipoArquivo, ref string _strXMLEnvio, ref XmlDocument _xmlDoc)
        {
            try
            {
                if (_tipoArquivo == TipoArquivo.Cancelamento)
                    return SerializarXML_CancNFe(ref _strXMLEnvio, _xmlDoc);
                else if (_tipoArquivo == TipoArquivo.Inutilizacao)
                    return SerializarXML_InutNFe(ref _strXMLEnvio, _xmlDoc);
                else if (_tipoArquivo == TipoArquivo.Autorizacao)
                    return SerializarXML_procNFe(ref _strXMLEnvio, _xmlDoc);
                else return SerializarXML_procNFe(ref _strXMLEnvio, _xmlDoc);
            }
            catch (Exception exSX)
            {
                CriarLog("Erro:" + exSX.Message + " / " + exSX.StackTrace, System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, System.Reflection.MethodBase.GetCurrentMethod().Name);

                return null;
            }
        }
        /// <summary>
        /// Tries the text first as a complete procInutNFe. If that throws, the XML declaration is
        /// removed and the text is wrapped after an empty InutNFe element inside a procInutNFe
        /// root. Before the second attempt the root gets versao 4.00 and the NFe namespace. An
        /// exception from the second attempt goes to the caller. _xmlDoc is not used here.
        /// </summary>
        private static object SerializarXML_InutNFe(ref string _xml, XmlDocument _xmlDoc)
        {

            procInutNFe oProcInut = new procInutNFe();
            try
            {
                oProcInut = FunctionNFe.DeserializarNFe<procInutNFe>(_xml);
            }
            catch (Exception)
            {
                // The declaration must go before the text is placed inside the wrapper, because a
                // declaration in the middle of a document makes LoadXml fail. Only the two
                // declaration spellings shown are removed.
                _xml = _xml.Replace("<?xml version=\"1.0\" encoding=\"utf-8\"?>", "");
                _xml = _xml.Replace("<?xml version=\"1.0\"?>", "");

                XmlDocument docOutro = new XmlDocument();
                docOutro.LoadXml("<procInutNFe><InutNFe/>" + _xml + "</procInutNFe>");
                docOutro.DocumentElement.SetAttribute("versao", "4.00");
                docOutro.DocumentElement.SetAttribute("xmlns", "http://www.portalfiscal.inf.br/nfe");
                
                oProcInut = FunctionNFe.DeserializarNFe<procInutNFe>(docOutro.InnerXml);
            }

            return oProcInut;
        }
        /// <summary>
        /// Tries the text as procEventoNFe. If that throws or gives no retEnvEvento, a new one is
        /// built: the first evento element (or an empty evento when there is none) followed by the
        /// inner content of the first retEvento, wrapped in retEnvEvento/retEvento under a
        /// procEventoNFe root that has versao and the namespace set.
        /// </summary>
        private static object SerializarXML_CancNFe(ref string _strXMLEnvio, XmlDocument _xmlDoc)
        {
            try
            {
                procEventoNFe oEvent = new procEventoNFe();
                try
                {
                    oEvent = FunctionNFe.DeserializarNFe<procEventoNFe>(_strXMLEnvio);
                }
                catch (Exception)
                {
                    oEvent = null;
                }

                if (oEvent == null || oEvent.retEnvEvento == null)
                {

                    _strXMLEnvio = _strXMLEnvio.Replace("<?xml version=\"1.0\" encoding=\"utf-8\"?>", "");
                    _strXMLEnvio = _strXMLEnvio.Replace("<?xml version=\"1.0\"?>", "");

                    XmlNode node = null;
                    XmlDocument docOutro = new XmlDocument();
                    // Loads into the caller's _xmlDoc, so after a rebuild the caller's document
                    // holds the original text.
                    _xmlDoc.LoadXml(_strXMLEnvio);

                    // With no retEvento element, Item(0) returns null, so reading InnerXml throws;
                    // the catch below rethrows that to SerializarXML, which logs it and returns
                    // null.
                    node = _xmlDoc.GetElementsByTagName("evento").Item(0);
                    if (node != null)//tentando funcionar com as saidas de SP, onde ha um processamento de .XML
                    {
                        docOutro.LoadXml("<procEventoNFe>" + node.OuterXml +
                            "<retEnvEvento><retEvento>" + _xmlDoc.GetElementsByTagName("retEvento").Item(0).InnerXml + "</retEvento></retEnvEvento></procEventoNFe>");
                    }
                    else
                    {
                        docOutro.LoadXml("<procEventoNFe><evento/>" +
                            "<retEnvEvento><retEvento>" + _xmlDoc.GetElementsByTagName("retEvento").Item(0).InnerXml + "</retEvento></retEnvEvento></procEventoNFe>");
                    }

                    docOutro.DocumentElement.SetAttribute("versao", "4.00");
                    docOutro.DocumentElement.SetAttribute("xmlns", "http://www.portalfiscal.inf.br/nfe");

                    oEvent = FunctionNFe.DeserializarNFe<procEventoNFe>(docOutro.InnerXml);
                }

                return oEvent;
            }
            catch (Exception)
            {
                throw;
            }
        }
        /// <summary>
        /// Makes three attempts, each reached only when the one before throws. First the
        /// declaration-free text as nfeProc, then the caller's _xmlDoc with versao and namespace
        /// set on its root, then _xmlDoc's content wrapped in a new nfeProc root. An exception from
        /// the last attempt goes to SerializarXML.
        /// </summary>
        private static object SerializarXML_procNFe(ref string _strXMLEnvio, XmlDocument _xmlDoc)
        {
            bool ehCont = _strXMLEnvio.Contains("<cStat>CONT</cStat>");

            try
            {
                // Because the parameter is passed by ref, the caller's string loses its
                // declaration even when every attempt fails.
                _strXMLEnvio = _strXMLEnvio.Replace("<?xml version=\"1.0\" encoding=\"utf-8\"?>", "");
                _strXMLEnvio = _strXMLEnvio.Replace("<?xml version=\"1.0\"?>", "");

                return FunctionNFe.DeserializarNFe<nfeProc>(_strXMLEnvio);
            }
            catch
            {
                try
                {
                    // Relies on the caller having loaded _xmlDoc. When the document is empty,
                    // DocumentElement is null, this attempt throws, and control moves to the
                    // wrapper.
                    _xmlDoc.DocumentElement.SetAttribute("versao", "4.00");
                    _xmlDoc.DocumentElement.SetAttribute("xmlns", "http://www.portalfiscal.inf.br/nfe");
                    return FunctionNFe.DeserializarNFe<nfeProc>(_xmlDoc.InnerXml);
                }
                catch
                {
                    XmlDocument tempDoc = new XmlDocument();
                    // Each InnerXml assignment parses the document again. The declaration is
                    // removed so that the text can be placed inside the nfeProc wrapper.
                    _xmlDoc.InnerXml = _xmlDoc.InnerXml.Replace("<?xml version=\"1.0\" encoding=\"utf-8\"?>", "");
                    _xmlDoc.InnerXml = _xmlDoc.InnerXml.Replace("<?xml version=\"1.0\"?>", "");
                    tempDoc.LoadXml("<nfeProc>" + _xmlDoc.InnerXml + "</nfeProc>");
                    tempDoc.DocumentElement.SetAttribute("versao", "4.00");
                    tempDoc.DocumentElement.SetAttribute("xmlns", "http://www.portalfiscal.inf.br/nfe");
                    return FunctionNFe.DeserializarNFe<nfeProc>(tempDoc.InnerXml);
                }
            }
        }

        /// <summary>
        /// Recupera XML Gravado no Banco de Dados, através das informações passada pelo WSCons lista
        /// </summary>
        public static bool RecuperarXML_BD(ref dynamic objRetorno, dynamic WSCons, bool apenasXMLCancelado = false)
        {
            // For each WSRow in WSCons, queries one monthly table by id when id is positive, else
            // by key. For each returned row, nStatus picks the column and file name. Non-empty
            // base64 content is decoded, checked for signature and protocol, and added to
            // objRetorno as a FileParameter; the list is created when objRetorno is null. Returns
            // true after the loops finish. Errors are logged and return false.
            try
            {
                string sXML = "";
                string sql = "";
                string sTabela = "";
                string campoXMLBanco = "";
                string FileName = "";

                bool TemXmlCanc = false;

                XmlDocument doc = new XmlDocument();

                foreach (dynamic itemConsulta in WSCons)
                {
                    WSRow WSRow = (WSRow)itemConsulta;

                    // The month and the last two digits of the year in strDataRec choose the
                    // table, so month 07 with a year ending in 23 selects wslinear0723_arqs. A
                    // strDataRec that cannot be parsed goes to the catch.
                    sTabela = "wslinear" + Convert.ToDateTime(WSRow.strDataRec).ToString("MMyy") + "_arqs";
                    sql = "select xmlnfce, xmlnfce_canc, xmlnfce_inut from " + sTabela + " where ";

                    // Chave da NFE
                    if (WSRow.idregistro > 0)
                        sql = sql + "id = " + WSRow.idregistro;
                    else
                        sql = sql + "chavenfe = '" + (WSRow.StrChaveNFe ?? "").Replace("\\", "\\\\").Replace("'", "''") + "'";

                    // Executando a Query                    
                    DataTable dtArqs = BaseModel.ExecutaQueryDT(sql);
                    foreach (DataRow drArq in dtArqs.Rows)
                    {
                        FileParameter fP = new FileParameter();

                        // An unknown status returns false right away, and objRetorno keeps any
                        // files already added for earlier rows.
                        switch (WSRow.nStatus)
                        {
                            case (int)WSStatus.Autorizacao:
                                campoXMLBanco = "XMLNFCE";
                                // File names are NFe, the key, a type suffix and the register
                                // number as three digits, so an authorization on register 5 ends
                                // in -procNFe.xml.005.
                                FileName = "NFe" + WSRow.StrChaveNFe + "-procNFe.xml." + WSRow.nCaixa.ToString("000");
                                break;
                            case (int)WSStatus.Cancelamento:
                                campoXMLBanco = "XMLNFCE_CANC";
                                FileName = "NFe" + WSRow.StrChaveNFe + "-CancNFe.xml." + WSRow.nCaixa.ToString("000");
                                break;
                            case (int)WSStatus.Inutilizacao:
                                campoXMLBanco = "XMLNFCE_INUT";
                                FileName = "NFe" + WSRow.StrProtocoloNFCe + "-InutNFe.xml." + WSRow.nCaixa.ToString("000");
                                break;
                            default:
                                return false;
                        }

                        // A row whose chosen column is empty adds nothing and does not change the
                        // result.
                        if (!(string.IsNullOrEmpty(drArq[campoXMLBanco].ToString())))
                        {
                            // Retornando o conteúdo do XML
                            sXML = RetornaStringFromBase64(drArq[campoXMLBanco].ToString());
                            if (!string.IsNullOrEmpty(sXML))
                            {
                                // Verificando se no .XML recuperado, tem o protocolo e assinatura
                                if (WSRow.nStatus == (int)WSStatus.Autorizacao)
                                {
                                    // The same XmlDocument is reloaded for every check. An
                                    // authorized XML must pass both the signature check and the
                                    // protocol check; if either fails, objRetorno is cleared and
                                    // false is returned.
                                    doc.LoadXml(sXML);
                                    if (!(VerificarAssinaturaXML(doc, CodigoModelo.NFCe) && VerificarProtocoloXML(WSStatus.Autorizacao, doc, CodigoModelo.NFCe)))
                                    {
                                        objRetorno = null;
                                        return false;
                                    }
                                }
                                else if (WSRow.nStatus == (int)WSStatus.Inutilizacao)
                                {
                                    doc.LoadXml(sXML);
                                    if (!VerificarProtocoloXML(WSStatus.Inutilizacao, doc, CodigoModelo.NFCe))
                                    {
                                        objRetorno = null;
                                        return false;
                                    }
                                }


                                // An inutilizacao record without a protocol number is named after
                                // the key instead of the protocol.
                                if (WSRow.nStatus == (int)WSStatus.Inutilizacao && string.IsNullOrEmpty(WSRow.StrProtocoloNFCe))
                                {
                                    FileName = "NFe" + WSRow.StrChaveNFe + "-InutNFe.xml." + WSRow.nCaixa.ToString("000");
                                }


                                if (objRetorno == null)
                                    objRetorno = new List<FileParameter>();

                                fP.ContentType = "application/text";
                                fP.File = sXML;
                                fP.FileName = FileName;
                                objRetorno.Add(fP);

                                // Verificando se tem o XML de cancelamento
                                if (WSRow.nStatus == (int)WSStatus.Cancelamento && !apenasXMLCancelado)
                                {
                                    sXML = RetornaStringFromBase64(drArq["XMLNFCE"].ToString());
                                    // Verificando se no .XML recuperado, tem o protocolo e assinatura                                    
                                    if (!string.IsNullOrEmpty(sXML))
                                    {
                                        doc.LoadXml(sXML);
                                        if (VerificarAssinaturaXML(doc, CodigoModelo.NFCe) && VerificarProtocoloXML(WSStatus.Autorizacao, doc, CodigoModelo.NFCe))
                                        {
                                            FileName = "NFe" + WSRow.StrChaveNFe + "-procNFe.xml." + WSRow.nCaixa.ToString("000");
                                            fP = new FileParameter();
                                            fP.ContentType = "application/text";
                                            fP.File = sXML;
                                            fP.FileName = FileName;
                                            objRetorno.Add(fP);
                                            TemXmlCanc = true;
                                        }
                                    }
                                    if (!TemXmlCanc)
                                    {
                                        objRetorno = null;
                                        return false;
                                    }
                                }
                            }
                        }
                    }
                }

                return true;
            }
            catch (Exception exRXMLBD)
            {
                CriarLog("Erro ao Recuperar o XML do Banco: " + exRXMLBD.Message + " / " + exRXMLBD.StackTrace, System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, System.Reflection.MethodBase.GetCurrentMethod().Name);
                return false;
            }
        }

    }
}
