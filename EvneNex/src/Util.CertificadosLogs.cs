/*
 * Helper routines on the static Util class. They check an XML signature and list each company's
 * certificate validity in a DataTable, writing certificate bytes to .pfx files under the base
 * directory. They add MySQL primary keys and indexes only when information_schema shows none, read
 * and set server timeouts, insert audit rows, and find NFC-e XML log files. The log search first
 * takes a folder from the INI file of a running supervisor process, then a default folder, then a
 * second folder layout under the base log path. Several methods log failures through CriarLog and
 * return a neutral value; others rethrow.
 */
using VelleTo;
using Microsoft.SqlServer.Server;
using SimpleInjector;
using System;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Json;
using System.Windows.Forms;
using System.Xml;
using System.Xml.Linq;
using System.Xml.Schema;
using System.Xml.Serialization;
using EvneNex.DB;
using EvneNex.Model;

namespace EvneNex
{
    #region util
    public static partial class Util
    {
        /// <summary>
        /// Retorna se o xml esta assinado por completo
        /// </summary>
        public static bool VerificarAssinaturaXML(XmlDocument XmlDoc, CodigoModelo _modelo = CodigoModelo.NFCe)
        {
            try
            {
                // Any exception from the validator is logged and reported as false, so false
                // covers both an incomplete signature and a failed check.
                return ValidacaoXML.VerificarAssinaturaXML(XmlDoc, "", _modelo);
            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro ao verificar se o arquivo possui assinatura: " + ex.Message + " / " + ex.StackTrace, "Util", "VerificarAssinaturaXML", false, true);
                return false;
            }
        }

		/// <summary>
		/// Runs the full pass for every company (Filial 0, somenteValidar false) only for its side
		/// effect of writing the .pfx files; the filled table is not returned.
		/// </summary>
		public static void WS_Download_Certificados()
		{
			try
			{
				DataTable dt = new DataTable();
				DataGridView dgv = new DataGridView();
				WS_Download_Certificados(ref dt);
			}
			catch (Exception)
			{
				throw;
			}
		}

        public static void WS_Download_Certificados(ref DataTable dt, bool somenteValidar = false, int Filial = 0)
        {
            clsNFCe clsNFCe = new clsNFCe();
            string ValidaCert = "";
            // Rows.Add below passes values by position, so this column order must match the
            // argument order in both Rows.Add calls.
            dt.Columns.Add("Filial", typeof(int));
            dt.Columns.Add("Razão", typeof(string));
            dt.Columns.Add("cnpj", typeof(string));
            dt.Columns.Add("CSC", typeof(string));
            dt.Columns.Add("IdToken", typeof(int));
            dt.Columns.Add("validade", typeof(string));
            dt.Columns.Add("nomefantasia", typeof(string));
            dt.Columns.Add("uf", typeof(string));

            try
            {
                List<Empresa> empresas = new List<Empresa>();
                if (Filial <= 0)
                {
                    empresas = Empresa.Todos();
                }
                else
                {
                    var _empresa = Empresa.LocalizarPorCodigo(Filial, false);
                    if (_empresa != null)
                    {
                        empresas.Add(_empresa);
                    }
                }
                CriarLog("Diretório base do certificado digital: " + clsGeralBM.RetornaDiretorioBase(), "", "");
                foreach (Empresa Empresa in empresas)
                {
                    if (Empresa.CER_A1 != null)
                    {
                        // The path is the base directory plus "file", the first eight CNPJ
                        // characters and ".pfx", e.g. CNPJ "12345678000190" gives
                        // "file12345678.pfx". For each company the check runs before that
                        // company's bytes are written below. A CNPJ shorter than eight characters
                        // makes Substring throw, and the outer catch then ends the loop for the
                        // remaining companies.
                        ValidaCert = clsNFCe.ValidaCert(Empresa, clsGeralBM.RetornaDiretorioBase() + "\\" + "file" + Empresa.CNPJ.Substring(0, 8) + ".pfx");
                        dt.Rows.Add(Empresa.Emp_Codigo, Empresa.emp_razao, Empresa.CNPJ, Empresa.CSC, Empresa.IDToken, ValidaCert, Empresa.emp_fantasia, Empresa.UF);
                        // The company code is zero-padded to three digits, e.g. 7 becomes "007".
                        CriarLog("Loja " + Convert.ToInt32(Empresa.Emp_Codigo).ToString("000") + " - Certificado localizado. Data de Validade: " + ValidaCert, "", "");

                        // With somenteValidar the table and log are still filled, but no file is
                        // written.
                        if (!somenteValidar)
                        {
                            //Efetua o BKP dos arquivos usados
                            FileFromBytes(Empresa.CER_A1, "file" + Empresa.CNPJ.Substring(0, 8) + ".pfx");
                        }
                    }
                    else
                    {
                        // Companies without certificate bytes still get a row, with an empty
                        // validity column.
                        CriarLog("Loja " + Convert.ToInt32(Empresa.Emp_Codigo).ToString("000") + " - Certificado NÃO localizado.", "", "");
                        dt.Rows.Add(Empresa.Emp_Codigo, Empresa.emp_razao, Empresa.CNPJ, Empresa.CSC, Empresa.IDToken, "", Empresa.emp_fantasia, Empresa.UF);
                    }
                }
            }
            catch (Exception E)
            {
                Util.CriarLog("Erro: " + E.Message, "MonitorNFCe", "WS_Download_Certificados", false, true);
            }



        }

        /// <summary>
        /// Writes the whole byte array to the base directory under NomeArq. FileMode.Create
        /// replaces an existing file of that name. Errors are rethrown, so a return always yields
        /// true.
        /// </summary>
        public static bool FileFromBytes(byte[] bytes, string NomeArq = "file.pfx")
        {
            MemoryStream ms = null;
            try
            {
                ms = new MemoryStream(bytes);
                {

                    ms.Seek(0, SeekOrigin.Begin);
                    FileStream file = new FileStream(clsGeralBM.RetornaDiretorioBase() + "\\" + NomeArq, FileMode.Create, FileAccess.Write);
                    ms.WriteTo(file);
                    file.Close();
                    file.Dispose();
                }
            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                ms.Close();
                ms.Dispose();
            }
            return true;
        }

        /// <summary>
        /// Flattens the table row by row, e.g. 2 rows of 3 columns give 6 strings ordered r0c0,
        /// r0c1, r0c2, r1c0, r1c1, r1c2. DBNull cells become empty strings.
        /// </summary>
        public static List<string> AddToList(DataTable dtData)
        {
            List<string> arrLiteral = new List<string>();
            foreach (DataRow dtr in dtData.Rows)
            {
                foreach (DataColumn dtc in dtData.Columns)
                {
                    arrLiteral.Add(dtr[dtc].ToString());
                }
            }
            return arrLiteral;

        }

        /// <summary>
        /// XElement.Parse throws on malformed input, so the caller receives an XmlException rather
        /// than an empty result.
        /// </summary>
        public static string RemoveAllNamespaces(string xmlDocument)
        {
            return RemoveAllNamespaces(XElement.Parse(xmlDocument)).ToString();
        }

        /// <summary>
        /// Rebuilds the tree recursively using only local names. A leaf keeps its text and
        /// attributes. An element with child elements keeps only those children, so its own
        /// attributes and any text between the children are not carried over.
        /// </summary>
        private static XElement RemoveAllNamespaces(XElement xmlDocument)
        {
            if (!xmlDocument.HasElements)
            {
                XElement xElement = new XElement(xmlDocument.Name.LocalName);
                xElement.Value = xmlDocument.Value;
                foreach (XAttribute attribute in xmlDocument.Attributes())
                    xElement.Add(attribute);
                return xElement;
            }
            return new XElement(xmlDocument.Name.LocalName, xmlDocument.Elements().Select(el => RemoveAllNamespaces(el)));
        }

        /// <summary>
        /// DateTime.Parse uses the current culture, so the same string can pass on one machine and
        /// fail on another; null or unparsable input returns false.
        /// </summary>
        public static bool IsDate(string date)
        {
            try
            {
                DateTime dt = DateTime.Parse(date);
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Does nothing when the table does not exist. If information_schema.statistics lists any
        /// row for index PRIMARY in the configured database, the table is left alone. Otherwise the
        /// combined drop-and-add statement runs first, and if ExecutaQuery reports failure a plain
        /// ADD PRIMARY KEY follows. cCamposChave is placed verbatim inside the parentheses, e.g.
        /// "empresa, codigo".
        /// </summary>
        public static void CriarChavePrimaria(string cTabela_, string campo_, string cCamposChave)
        {
            if (!DBHelper.TabelaExistente(cTabela_))
            {
                return;
            }

            try
            {
                bool bExeQuery = false;
                DataTable dtIndex = null;
                // Only whether a row exists matters, hence limit 1.
                dtIndex = BaseModel.ExecutaQueryDT("select seq_in_index from information_schema.statistics where table_schema = '"+Repositorio.Ini.NomeBanco+"' and table_name = '" + cTabela_ + "' and index_name = 'PRIMARY' limit 1");

                if (dtIndex != null && dtIndex.Rows.Count > 0)
                {
                    bExeQuery = true;
                }

                if (!bExeQuery)
                {
                    if (!BaseModel.ExecutaQuery("alter table " + cTabela_ + " drop primary key, ADD PRIMARY KEY (" + cCamposChave + ");"))
                    {
                        BaseModel.ExecutaQuery("alter table " + cTabela_ + " ADD PRIMARY KEY (" + cCamposChave + ");");
                    }
                }

                if (dtIndex != null)
                    dtIndex.Dispose();
            }
            catch (Exception Ex)
            {
                CriarLog("Erro: " + Ex.Message + " / " + Ex.StackTrace, "Util", "CriarChavePrimaria", false, true);
            }

        }
        /// <summary>
        /// Same existence check as CriarChavePrimaria, but against the given index name; CREATE
        /// INDEX runs only when no statistics row for keyname exists in that table.
        /// </summary>
        public static void CriarIndex(string cTabela_, string cCamposChave, string keyname)
        {
            if (!DBHelper.TabelaExistente(cTabela_))
            {
                return;
            }

            try
            {
                bool bExeQuery = false;
                DataTable dtIndex = BaseModel.ExecutaQueryDT("select seq_in_index from information_schema.statistics where table_schema = '" + Repositorio.Ini.NomeBanco + "' and table_name = '" + cTabela_ + "' and index_name = '" + keyname + "' limit 1");

                if (dtIndex != null && dtIndex.Rows.Count > 0)
                {
                    bExeQuery = true;
                }

                if (!bExeQuery)
                {
                    BaseModel.ExecutaQuery("CREATE INDEX "+keyname+" on " + cTabela_ + "(" + cCamposChave + ")");                    
                }

                if (dtIndex != null)
                    dtIndex.Dispose();
            }
            catch (Exception Ex)
            {
                // Failures are recorded through both DBHelper.TrataErroLog and CriarLog and then
                // swallowed.
                DBHelper.TrataErroLog(Ex, MethodBase.GetCurrentMethod());
                CriarLog("Erro: " + Ex.Message + " / " + Ex.StackTrace, "Util", "CriarIndex", false, true);
            }

        }

        /// <summary>
        /// True only for the nine listed codes, e.g. 60 gives true and 40 gives false; any
        /// exception also yields false.
        /// </summary>
        public static bool Validar_CodCST(int Codigo)
        {
            try
            {
                if (Codigo.In(10, 30, 60, 70, 90, 201, 202, 203, 500))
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

        /// <summary>
        /// Both values come from the current server session. With several rows the last row wins,
        /// and with none the ref arguments keep what the caller passed in. Errors are logged and
        /// rethrown.
        /// </summary>
        public static void RecuperaTimeOut(ref int NetTimeOut, ref int SlaveTimeOut)
        {
            DataTable dt = null;
            try
            {
                dt = BaseModel.ExecutaQueryDT("select @@net_read_timeout, @@slave_net_timeout");
                if (dt != null && dt.Rows.Count > 0)
                {
                    foreach (DataRow dr in dt.Rows)
                    {
                        NetTimeOut = Convert.ToInt32(dr["@@net_read_timeout"]);
                        SlaveTimeOut = Convert.ToInt32(dr["@@slave_net_timeout"]);
                    }
                }
            }
            catch (Exception Ex)
            {
                DBHelper.TrataErroLog(Ex, MethodBase.GetCurrentMethod());
                throw;
            }

        }

        /// <summary>
        /// Inserts one audit row dated with the local date and time. The user and computer-name
        /// columns always get the same fixed literal.
        /// </summary>
        public static void AuditoriaSG(string descricao = "", string metodo = "", string rotina = "", string csql = "", int iEmpresa = 0)
        {
            string cSql = "";
            try
            {
                // descricao loses commas, periods and single quotes and gets doubled backslashes,
                // e.g. "d'agua 1.234,50" becomes "dagua 123450". csql keeps its punctuation but
                // has quotes turned into '|'.
                descricao = Util.RemoverAcentos(descricao);
                descricao = descricao.Replace(",", "");
                descricao = descricao.Replace(".", "");
                descricao = descricao.Replace("'", "");
                descricao = descricao.Replace("\\", "\\\\");
                csql = Util.RemoverAcentos(csql);
                csql = csql.Replace("'", "|");
                csql = csql.Replace("\\", "\\\\");
                metodo = (metodo ?? "").Replace("'", "");
                rotina = (rotina ?? "").Replace("'", "");
                cSql = "insert into auditoria(data,hora,usuario,modulo,operacao,historico,csql,empresa,";
                // Date and time come from two separate DateTime.Now reads, formatted yyyy-MM-dd
                // and 24-hour HH:mm:ss.
                cSql += "nome_computador) values('" + string.Format("{0:yyyy-MM-dd}", DateTime.Now);
                cSql += "','" + string.Format("{0:HH:mm:ss}", DateTime.Now) + "','CYDERO'";
                cSql += ",'" + metodo + "','" + rotina + "','" + descricao + "','" + csql + "'";
                cSql += "," + iEmpresa.ToString() + ",'CYDERO');";
                BaseModel.ExecutaQuery(cSql);
            }
            catch (Exception Ex)
            {
                DBHelper.TrataErroLog(Ex, MethodBase.GetCurrentMethod());
                // A failed insert is logged with the built statement and not rethrown.
                CriarLog("Erro ao gravar AuditoriaSG: " + Ex.Message + " csql = " + cSql
                        , "clsGeralProcXML", "AuditoriaSG");
            }
        }

        /// <summary>
        /// Returns true for a key that is neither a single digit nor backspace (char 8), e.g. 'a'
        /// gives true while '5' and backspace give false.
        /// </summary>
        public static bool ObrigaNumero(KeyPressEventArgs e)
        {
            int k;
            if (!(Int32.TryParse(e.KeyChar.ToString(), out k)) && e.KeyChar != 8)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Does nothing when LinearCloud is set. A value of zero or less leaves that setting
        /// untouched. net_read_timeout is set for both the current session and the global default,
        /// while slave_net_timeout is set only globally. Errors are logged and rethrown.
        /// </summary>
        public static void AtualizaTimeOut(int NetTimeOut, int SlaveTimeOut)
        {
            if (Repositorio.Ini.LinearCloud)
            {
                return;
            }
            try
            {
                if (NetTimeOut > 0)
                {
                    BaseModel.ExecutaQuery("SET @@net_read_timeout = " + NetTimeOut.ToString() + ";");
                    BaseModel.ExecutaQuery("SET GLOBAL net_read_timeout = " + NetTimeOut.ToString() + ";");
                    BaseModel.ExecutaQuery("SET SESSION net_read_timeout = " + NetTimeOut.ToString() + ";");
                }
                if (SlaveTimeOut > 0)
                {
                    BaseModel.ExecutaQuery("SET GLOBAL slave_net_timeout = " + SlaveTimeOut.ToString() + ";");
                }
            }
            catch (Exception Ex)
            {
                DBHelper.TrataErroLog(Ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        public static void VerificaIntegridadeTabelas(string TabelaCydeRoArqs = "", string NomeTabelaLogCfe = "")
        {
        }

        public static void VerificaErroCorrompimento(string mensagem, long numeroErro, string TabelaCydeRoArqs = "", string NomeTabelaLogCfe = "")
        {
        }

        /// <summary>
        /// Selects all text of any control exposing SelectionStart, SelectionLength and TextLength;
        /// these members are bound at run time, so a control lacking them throws.
        /// </summary>
        public static void SelecionaCampo(dynamic controle)
        {

            if (!controle.Equals(null))
            {
                controle.SelectionStart = 0;
                controle.SelectionLength = controle.TextLength;
            }
        }

        /// <summary>
        /// Returns "" when no process named sgsupervisor is running. For each process whose
        /// executable path can be read, it opens the INI file. When PROCESSAR_RVLZMF is "SIM", it
        /// scans sections SUPERVISOR1 to SUPERVISORn for one whose CODIGOEMPRESA equals filial and
        /// takes that section's value for the key named by tipo. A later match overwrites an
        /// earlier one, so the last matching section of the last process wins.
        /// </summary>
        public static string EncontraCaminhoIniSUP(int filial, string tipo = "PASTALOGS")
        {
            Process[] CurrentProcess = Process.GetProcessesByName("sgsupervisor");
            if (CurrentProcess.Length == 0)
            {
                return "";
            }
            ArquivoIni ini;
            string procLogs = "";

            // The active companies are only consulted in LinearCloud mode below.
            var empresas = Empresa.LocalizarPorQuery("select * from empresa where emp_ativa = 1");

            foreach (var proc in CurrentProcess)
            {

                if (!String.IsNullOrEmpty(NomeModuloPrincipal(proc)))
                {
                    try
                    {
                        // velrivel.ini is expected beside the executable. The path is lower-cased
                        // before the replace so the executable name matches whatever its case.
                        ini = new ArquivoIni(proc.MainModule.FileName.ToLower().Replace("sgsupervisor.exe", "velrivel.ini"));

                        if (ini.Read("PROCESSAR_RVLZMF", "SUPERVISOR") == "SIM")
                        {
                            // A missing or non-numeric count makes int.Parse throw; the catch logs
                            // it and moves on to the next process.
                            int QtdeEmpresas = int.Parse(ini.Read("QUANT_EMPRESAS", "SUPERVISOR"));
                            for (int i = 1; i <= QtdeEmpresas; i++)
                            {

                                if (int.Parse(ini.Read("CODIGOEMPRESA", "SUPERVISOR" + i.ToString())) == filial)
                                {
                                    var _procLogs = ini.Read(tipo, "SUPERVISOR" + i.ToString());
                                    // In LinearCloud mode the folder is accepted only if its text
                                    // contains the CNPJ of some active company; otherwise procLogs
                                    // keeps its earlier value.
                                    if(Repositorio.Ini.LinearCloud)
                                    {
                                        foreach (var _empresa in empresas)
                                        {
                                            if (_procLogs.Contains(_empresa.CNPJ))
                                            {
                                                procLogs = _procLogs; 
                                            }
                                        }
                                    }
                                    else
                                    {
                                        procLogs = _procLogs;
                                    }
                                }
                            }
                        }
                    }
                    catch (Exception Ex)
                    {
                        Util.CriarLog("Erro ao buscar caminho de LOGS do supervisor: " + Ex.Message, "Util", "EncontraCaminhoLogSUP");
                    }
                }
            }

            return procLogs;
        }

        /// <summary>
        /// Returns "" instead of throwing when the main module path cannot be read, so the caller
        /// skips that process.
        /// </summary>
        private static string NomeModuloPrincipal(Process proc)
        {
            try
            {
                return proc.MainModule.FileName;
            }
            catch (Exception Ex)
            {
                Util.CriarLog("Erro ao buscar caminho de LOGS do supervisor: " + Ex.Message, "Util", "EncontraCaminhoLogSUP");
                return "";
            }
        }

        /// <summary>
        /// Localiza o XML na pasta de logs do Supervisor e caso não encontre pesquisa na pasta de Logs do CydeRo.
        /// NFCe filtro por Data também
        /// </summary>
        public static List<FileInfo> LocalizarXMLLOGs(int Filial, DateTime data, int Caixa, long RV, long nNFCe = 0)
        {
            List<FileInfo> listaAuto = new List<FileInfo>();
            bool diretorioAutorizado = false;
            FileInfo[] objXMLsArquivos;
            string diretorioTemp = "";
            var porNF = false;

            try
            {
                // A positive NFC-e number switches the search from RV to NFC-e number and zeroes
                // RV.
                if (nNFCe > 0)
                {
                    RV = 0;
                    porNF = true;
                }
            }
            catch (Exception E)
            {
            }
            try
            {
                int mes_indice = data.Month;
                // pt-BR month names are lower-case, so the first letter is raised to match the
                // folder name.
                string nomeMesPortugues = new CultureInfo("pt-BR").DateTimeFormat.GetMonthName(mes_indice);
                nomeMesPortugues = char.ToUpper(nomeMesPortugues[0]) + nomeMesPortugues.Substring(1);

                diretorioTemp = EncontraCaminhoIniSUP(Filial, "PASTALOGS");
                if (diretorioTemp == "")
                {
                    diretorioTemp = clsGeralBM.RetornaDiretorioBaseINI();
                    // Default folder: the base INI directory, then "SUP\LJ", the two-digit filial
                    // and "\LOGS", e.g. filial 7 gives "SUP\LJ07\LOGS". It is appended without a
                    // separator, so the base path must end with one.
                    diretorioTemp += @"SUP" + @"\LJ" + Filial.ToString("00");
                    diretorioTemp += @"\LOGS";
                    Util.CriarLog("Não foi possível encontrar o diretorio de logs do Supervisor. Será buscado pelo caminho padrão: " + diretorioTemp, "Util", "LocalizarXMLLogs");

                }
                // The date part follows the pattern NFCe\yyyy\MM-Month\ddMMyyyy.
                diretorioTemp += @"\NFCe\";
                diretorioTemp += data.ToString("yyyy");
                diretorioTemp += @"\" + data.ToString("MM") + "-";
                diretorioTemp += nomeMesPortugues + @"\" + data.ToString("ddMMyyyy");
                Util.CriarLog("Diretorio arquivo: " + diretorioTemp, "Util", "LocalizarXMLLogs");

                if (System.IO.Directory.Exists(diretorioTemp) == false)
                {
                    Util.CriarLog("Diretorio " + diretorioTemp + " não localizado, " + ( porNF == false ? "RV " + RV.ToString() : "NFCE " + nNFCe.ToString() ) + " do dia " + data.ToString("dd/MM/yyyy") + " não será processado."
                                    , "Util", "LocalizarXMLLOGs");
                    diretorioAutorizado = false;
                }
                else
                {
                    diretorioAutorizado = true;
                    DirectoryInfo objDiretorioAutorizado = new DirectoryInfo(diretorioTemp);
                    // File mask: RV padded to six digits or the NFC-e number padded to nine, e.g.
                    // RV 1234 gives "*001234*.xml" and NFC-e 1234 gives "*000001234*.xml".
                    objXMLsArquivos = objDiretorioAutorizado.GetFiles("*" + (porNF==false ? string.Format("{0:D6}", RV) : string.Format("{0:D9}", nNFCe) ) + "*.xml");

                    if (objXMLsArquivos.Length != 0)
                    {
                        diretorioAutorizado = true;
                        foreach (FileInfo objXmlAutorizado in objXMLsArquivos)
                        {
                            // The till number must appear as the three-digit suffix, e.g. till 5
                            // requires ".005.xml".
                            if (objXmlAutorizado.Name.Contains("." + Caixa.ToString("000") + ".xml"))
                            {
                                // In NFC-e mode, characters 28 to 36 of the name must equal the
                                // nine-digit number, which narrows the wildcard match; a shorter
                                // name throws and is rethrown below.
                                if (porNF && objXmlAutorizado.Name.Substring(28,9) == nNFCe.ToString("000000000"))
                                {
                                    listaAuto.Add(objXmlAutorizado);
                                }
                                else if (!porNF)
                                {
                                    listaAuto.Add(objXmlAutorizado);
                                }
                            }
                        }
                        // No file passing the till and number checks counts as not found and
                        // triggers the second folder.
                        if (listaAuto.Count == 0)
                        {
                            diretorioAutorizado = false;
                        }

                    }
                    else
                    {
                        diretorioAutorizado = false;
                    }
                }

                // Whenever this branch runs, listaAuto is still empty, so only results from the
                // second folder are returned.
                if (diretorioAutorizado == false)
                {
                    diretorioTemp = BuscarCaminhoLogsBase();

                    // Second layout: the base log path, then NFCe\MM-yyyy\Dia-dd\Filial-ff.
                    diretorioTemp = diretorioTemp + "NFCe" + @"\" + data.ToString("MM-yyyy") + @"\" + "Dia-" + data.Day.ToString("00") + @"\" + "Filial-" + Filial.ToString("00");
                    Util.CriarLog("Diretorio arquivo CydeRo: " + diretorioTemp, "Util", "LocalizarXMLLogs");
                    if (System.IO.Directory.Exists(diretorioTemp) == true)
                    {
                        DirectoryInfo objDiretorioAutorizado = new DirectoryInfo(diretorioTemp);
                        // Here the till is the file extension, e.g. "*001234*.005", so no separate
                        // till check follows.
                        objXMLsArquivos = objDiretorioAutorizado.GetFiles("*" + (porNF == false ? string.Format("{0:D6}", RV) : string.Format("{0:D9}", nNFCe)) + "*." + string.Format("{0:D3}", Caixa));

                        if (objXMLsArquivos.Length != 0)
                        {
                            foreach (FileInfo objXmlAutorizado in objXMLsArquivos)
                            {
                                if (porNF && objXmlAutorizado.Name.Substring(28, 9) == nNFCe.ToString("000000000"))
                                {
                                    listaAuto.Add(objXmlAutorizado);
                                }
                                else if (!porNF)
                                {
                                    listaAuto.Add(objXmlAutorizado);
                                }
                            }
                        }
                    }
                }


                // Never null; empty when neither folder yields a match.
                return listaAuto;
            }
            catch (Exception E)
            {
                Util.CriarLog("Erro: " + E.Message + " / " + E.StackTrace
                                , "Util", "LocalizarXMLLogs");
                throw;
            }
        }

        /// <summary>
        /// In the first branch, the status "09" or a '9' at index 34 of the key requires a
        /// logcancel row of tipo 6 for the same receipt, date, till and company, or 0 is returned.
        /// The main query then looks for a linked issued document with the filters below. The
        /// result is 1 when the first row's fa7_num is positive, 0 when nothing is found or an
        /// error occurs, and otherwise the raw value.
        /// </summary>
        public static int RetNFeDevol(int Filial, string cod_sit, string chv_cfe, string dt_doc, string rv, string caixa)
        {
            int _retorno = 0;
            try
            {

                string cSql;
                if (cod_sit == "09" || chv_cfe.Substring(34, 1) == "9")
                {
                    // The receipt is padded to six digits and the till to three, e.g. "123"
                    // becomes "000123" and "5" becomes "005". The main query instead converts both
                    // to numbers, dropping leading zeros.
                    cSql = "cupom = '" + rv.PadLeft(6, '0').Replace("'", "''") + "' and data = '" + Convert.ToDateTime(dt_doc).ToString("yyyy-MM-dd") + "' ";
                    cSql = cSql + "and caixa = '" + caixa.PadLeft(3, '0').Replace("'", "''") + "' and empresa = " + Filial.ToString() + " and tipo = 6";
                    if (string.IsNullOrEmpty(DBHelper.LerNome("logcancel", cSql, "cupom", "C", "", "", null)))
                    {
                        return _retorno;
                    }
                }

                var subTabNFeDevol = " and st.nfe_devolucao = 1";

                // When st_tipodoc has the column nfe_estornonfce, that flag replaces nfe_devolucao
                // in the filter.
                if (BaseModel.CampoExistente("st_tipodoc", "nfe_estornonfce"))
                {
                    subTabNFeDevol = " and st.nfe_estornonfce = 1";
                }



                cSql = @"select fc.fa7_num, f.fa7_cfop ";
                cSql += " from fa7_cupom fc inner join fa7 f on fc.fa7_num = f.fa7_num and fc.fa7_serie = f.fa7_serie and fc.fa7_emis = f.fa7_emis and fc.fa7_empresa = f.fa7_empresa ";
                cSql += " inner join st_tipodoc st on st.tab_cod = f.fa7_tipodoc  inner join cgh c on f.cgh_cod = c.cgh_cod";
                cSql = cSql + " where fc.fa7_empresa = " + Filial.ToString() + " and fc.cupom = " + Convert.ToInt64(rv).ToString() + " and fc.caixa = " + Convert.ToInt64(caixa).ToString() + " ";
                cSql = cSql + " and fc.data = '" + Convert.ToDateTime(dt_doc).ToString("yyyy-MM-dd") + "' and fc.fa7_status = 'e' and st.tipo in (0, 2)";
                cSql = cSql + " and left(c.cgh_cf,1) in (1,2,3) and c.cgh_tipo = 'E'" + subTabNFeDevol;


                DataTable dt = BaseModel.ExecutaQueryDT(cSql);
                if (dt != null)
                {
                    if (dt.Rows.Count > 0)
                    {
                        // Only the first row is read; a DBNull or non-numeric fa7_num throws and
                        // the catch returns 0.
                        _retorno = Convert.ToInt32(dt.Rows[0]["fa7_num"]);
                        if (_retorno > 0)
                        {
                            _retorno = 1;
                        }
                    }
                    dt.Dispose();
                }

            }
            catch (Exception Ex)
            {
                Util.CriarLog("Falha ao retornar o NFeDevol: " + Ex.Message + " / " + Ex.StackTrace, "Util", "RetNFeDevol");
                _retorno = 0;
            }

            return _retorno;

        }

        /// <summary>
        /// Deletes the listed files from the base INI directory when present. Attributes are reset
        /// to Normal first because File.Delete refuses read-only files. Any failure is logged and
        /// ends the loop, leaving later files in place.
        /// </summary>
        public static void DeletarArquivosObsoletos()
        {
            try
            {
                string diretorioTemp = clsGeralBM.RetornaDiretorioBaseINI();

                List<string> listaArquivosObsoletos = new List<string>();
                listaArquivosObsoletos.Add("DorveTo.dll");
                listaArquivosObsoletos.Add("DorveTo.dll.config");

                Util.CriarLog("Verificando arquivos Obsoletos do diretório " + diretorioTemp, "Util", "DeletarArquivosObsoletos");

                foreach (string nomeArquivoLista in listaArquivosObsoletos)
                {
                    string pathToFile = System.IO.Path.Combine(diretorioTemp, nomeArquivoLista);
                    if (System.IO.File.Exists(pathToFile))
                    {
                        Util.CriarLog("Arquivo Obsoleto " + pathToFile + " localizado, será removido", "Util", "DeletarArquivosObsoletos");
                        System.IO.File.SetAttributes(pathToFile, System.IO.FileAttributes.Normal);
                        System.IO.File.Delete(pathToFile);
                        Util.CriarLog("Arquivo Obsoleto " + pathToFile + " removido", "Util", "DeletarArquivosObsoletos");
                    }
                }

            }
            catch (Exception Erro)
            {
                Util.CriarLog("Erro ao remover arquivo obsoleto: " + Erro.Message + " / " + Erro.StackTrace, "Util", "DeletarArquivosObsoletos");
            }
        }

    }
    #endregion util
}
