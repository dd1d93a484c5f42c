/*
 * Static helpers for a fiscal document service. They format dates as database text, remove
 * elements from XML, serialize objects into an XmlDocument and convert text to and from Base64.
 * They also rewrite the user's Windows regional settings, scan the registry for COM registrations,
 * query companies by state, read and write velrivel.ini parameters, resolve store reception
 * folders and clean text. Many methods catch their own exceptions and return a fallback such as
 * "", false or 0, often after logging through CriarLog, which hands every entry to the structured
 * logger. The INI helpers feed CriarBatsSVR and GetPathPastaRXINI, and GetPathPastaRX combines a
 * supervisor INI lookup, a database row and that INI fallback.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Text;
using System.Xml.Serialization;
using System.Diagnostics;
using System.Xml;
using EvneNex.DB;
using EvneNex.Model;
using System.Windows.Forms;
using System.Linq;
using GalnoNor.Models;

namespace EvneNex
{
    public static partial class Util
    {
        #region Propriedades

        //Indica se irá verificar as tabelas quando a rotina MainLoop() passar nas tabelas wslinear
        public static Boolean ExecVerificacaoTabelas = false;

        //Varíavel utilizada na rotina VerificarCFe para identificar se existem lojas com cupom fiscal eletrônico.
        public static int _validaEmpCFe = 0;


        #endregion

        #region Métodos Estáticos

        /// <summary>
        /// Native entry point in mscoree.dll: the caller supplies a StringBuilder and its capacity
        /// in buflen, and written receives the number of characters placed in it.
        /// </summary>
        [System.Runtime.InteropServices.DllImport("mscoree.dll", EntryPoint = "GetFileVersion", CharSet = System.Runtime.InteropServices.CharSet.Unicode)]
        private static extern int GetFileVersion(string path, System.Text.StringBuilder buffer, int buflen, out int written);

        /// <summary>
        /// Formata o formato indicado de data passado como paramentro
        /// <param name="date">Utilizar a class System.DateTime</param> 
        /// <param name="formato">
        /// Valores Válidos para usar este método:
        /// 0 -> "yyyy-MM-dd"  (Exibindo: 2009-12-01 </param>
        /// 1 -> "HH:mm:ss"  (Exibindo: 11:30:31)
        /// 2 -> "yyyy-MM-dd HH:mm:ss" (Exibindo:  2009-12-01 11:30:31)
        /// <returns></returns>
        /// <summary>Formats of <see cref="FormataData(DateTime, int)"/> by name.</summary>
        public enum TipoData { Data = 0, Hora = 1, DataHora = 2 }

        /// <summary>
        /// Maps the enum onto the integer switch in the overload below: Data gives 0, Hora gives 1
        /// and DataHora gives 2.
        /// </summary>
        public static string FormataData(DateTime date, TipoData tipo)
        {
            return FormataData(date, (int)tipo);
        }

        public static string FormataData(DateTime date, int formato = 0)
        {
            string datafut = "";
            try
            {
                // A formato outside 0, 1 and 2 matches no case, so the method returns the empty
                // string it started with instead of throwing.
                switch (formato)
                {
                    case 0:// DB Format - "yyyy-MM-dd  (Exibindo: 2009-12-01)
                        datafut = string.Format("{0:yyyy-MM-dd}", date);
                        break;
                    case 2:// DB Format - "yyyy-MM-dd HH:mm:ss"  (Exibindo:  2009-12-01 11:30:31)
                        datafut = string.Format("{0:yyyy-MM-dd HH:mm:ss}", date);
                        break;
                    case 1:// DB Format - "HH:mm:ss" (Exibindo: 11:30:31)
                        datafut = string.Format("{0:HH:mm:ss}", date);
                        break;

                }
            }
            catch (Exception)
            {
                throw;
            }

            return datafut;
        }

        /// <summary>
        /// Works on a deep clone, so the caller's document is left untouched. The local-name() test
        /// matches the element whatever its prefix or namespace, so elements in a default namespace
        /// are found too. Every match at any depth is removed, not just the first one.
        /// </summary>
        public static XmlDocument RemoverElemento(XmlDocument xmlOriginal, string nomeElementoRemover)
        {
            if (xmlOriginal == null)
            {
                throw new ArgumentNullException(nameof(xmlOriginal));
            }

            if (string.IsNullOrWhiteSpace(nomeElementoRemover))
            {
                throw new ArgumentException("Nome do elemento não pode ser vazio.", nameof(nomeElementoRemover));
            }

            XmlDocument result = (XmlDocument)xmlOriginal.CloneNode(deep: true);
            XmlNodeList xmlNodeList = result.SelectNodes("//*[local-name()='" + nomeElementoRemover + "']");
            // Copying the matches into a List fixes the set before anything is removed, so the
            // loop never walks a collection that changes while it runs. A null result leaves the
            // clone unchanged.
            List<XmlNode> list = xmlNodeList?.Cast<XmlNode>().ToList();
            if (list != null)
            {
                foreach (XmlNode item in list)
                {
                    // The null-conditional skips a node that has no parent. A matching document
                    // element has the document as its parent, so it is removed too.
                    item.ParentNode?.RemoveChild(item);
                }
            }

            return result;
        }

        /// <summary>
        /// Blank input is rejected before parsing. Malformed XML throws from LoadXml to the caller.
        /// The result is the InnerXml of the cleaned clone, which keeps any XML declaration the
        /// input had.
        /// </summary>
        public static string RemoverElemento(string xmlString, string nomeElementoRemover)
        {
            if (string.IsNullOrWhiteSpace(xmlString))
            {
                throw new ArgumentException("XML não pode ser vazio.", nameof(xmlString));
            }

            XmlDocument xmlOriginal = new XmlDocument();
            xmlOriginal.LoadXml(xmlString);

            return RemoverElemento(xmlOriginal, nomeElementoRemover).InnerXml;
        }


        /// <summary>
        /// Gera uma xml a partir de um objeto
        /// </summary>
        /// <param name="objectToSerialize"></param>
        /// <returns></returns>
        public static XmlDocument Serializar(object objectToSerialize, string strUrl = null)
        {
            try
            {

                // Mapping the empty prefix to a single URI makes the serializer write that URI as
                // the default namespace, without the extra namespace declarations it adds
                // otherwise. With no strUrl, the fiscal namespace written in the code is used.
                XmlSerializerNamespaces xmlns = new XmlSerializerNamespaces();

                if (string.IsNullOrEmpty(strUrl))
                {
                    //Remover os namespaces padrão
                    strUrl = "http://www.portalfiscal.inf.br/nfe";
                }
                
                xmlns.Add("", strUrl);

                System.IO.Stream objStream = new MemoryStream();//cria um objeto de memoria
                XmlDocument xmlDocument = new XmlDocument();//Cria um objeto XmlDocument que representará o documento XML
                //Cria o objeto de escrita do XML na Stream - define as configurações do XML de saida (CodePage, Identação e etc.)
                XmlWriter xmlWriter = XmlWriter.Create(objStream);
                //Cria um serializador de XML a partir da class do tipo informada no metodo
                XmlSerializer xmlSerializer = new XmlSerializer(objectToSerialize.GetType());
                //Serializar o objeto informado em parametro no stream configurado atraves de xmlWriter
                xmlSerializer.Serialize(xmlWriter, objectToSerialize, xmlns);
                // The writer is flushed so its buffered output reaches the memory stream. The
                // stream is then rewound to position 0, because Load reads from the current
                // position and would find nothing at the end.
                xmlWriter.Flush();
                objStream.Flush();
                objStream.Position = 0;
                xmlDocument.Load(objStream);//Carrega do conteudo do objStream para dentro do XmlDocument

                //Retorna documento
                return xmlDocument;
            }
            catch (Exception)
            {
                //Lança a exceção pra quem chamou o médodo
                throw;
            }
        }

        /// <summary>
        /// Retorna a string a partir de uma string em Base64
        /// </summary>
        /// <param name="base64"></param>
        /// <returns></returns>
        public static string Base64ToString(string base64)
        {
            try
            {
                // Decodes the bytes as ASCII, so any byte above 127 comes out as '?'.
                // RetornaStringFromBase64 decodes the same kind of input as UTF-8. Invalid or null
                // Base64 input is caught, logged and turned into "".
                System.Text.ASCIIEncoding encoder = new System.Text.ASCIIEncoding();
                byte[] decoded = Convert.FromBase64String(base64);
                base64 = encoder.GetString(decoded);
            }
            catch (Exception ex)
            {
                CriarLog("Erro: " + ex.Message + " / " + ex.StackTrace, "EvneNex.Util", "VerificarRegistroDLL", false, true);
                return "";
            }

            return base64;
        }

        /// <summary>
        /// Método que realiza a verificação se todos os items de regional forma do computador estão ok. Caso não esteja altera. Caso não consiga alterar retorna false
        /// </summary>
        /// <param name="name"></param>
        /// <returns></returns>
        public static bool RegionalWindowsOptions(string name = "")
        {
            // An empty name means pt-BR. An unknown culture name throws from the CultureInfo
            // constructor, which sits outside the try, so that exception reaches the caller.
            if (string.IsNullOrEmpty(name))
            {
                name = "pt-BR";
            }

            System.Globalization.CultureInfo ci = System.Globalization.CultureInfo.CurrentCulture;

            System.Globalization.CultureInfo ciNew = new System.Globalization.CultureInfo(name);

            // ClearCachedData makes both cultures reread the current system settings before their
            // names are compared. If the names already match, nothing is written and the method
            // returns true.
            ci.ClearCachedData();
            ciNew.ClearCachedData();

            if (!ci.Name.Equals(ciNew.Name))
            {
                try
                {
                    // Every value below goes to the current user's International key and comes
                    // from the target culture. A failure partway through leaves the values written
                    // before it in place.
                    string strLocal = @"HKEY_CURRENT_USER\Control Panel\International";

                    System.Globalization.NumberFormatInfo numFormat = ciNew.NumberFormat;
                    System.Globalization.DateTimeFormatInfo datetimeFormat = ciNew.DateTimeFormat;
                    System.Globalization.RegionInfo reginfo = new System.Globalization.RegionInfo(ciNew.Name);

                    string sNativeDigits = "";

                    // Joins the culture's native digit strings into one value, for example
                    // "0","1",…,"9" becomes "0123456789".
                    foreach (string s in numFormat.NativeDigits)
                    {
                        sNativeDigits += s;
                    }

                    Microsoft.Win32.Registry.SetValue(strLocal, "iCurrDigits", numFormat.CurrencyDecimalDigits.ToString());
                    Microsoft.Win32.Registry.SetValue(strLocal, "iCurrency", numFormat.CurrencyPositivePattern.ToString());
                    Microsoft.Win32.Registry.SetValue(strLocal, "iDigits", numFormat.NumberDecimalDigits.ToString());
                    // .NET numbers the days from Sunday = 0 to Saturday = 6, while this setting
                    // counts from Monday = 0. The formula (d+6)%7 shifts between them: Sunday (0)
                    // becomes 6 and Monday (1) becomes 0.
                    Microsoft.Win32.Registry.SetValue(strLocal, "iFirstDayOfWeek", string.Format("{0}", ((int)datetimeFormat.FirstDayOfWeek + 6) % 7));
                    // Writes the integer value of the CalendarWeekRule enum: 0 for FirstDay, 1 for
                    // FirstFullWeek and 2 for FirstFourDayWeek.
                    Microsoft.Win32.Registry.SetValue(strLocal, "iFirstWeekOfYear", ((System.Int32)datetimeFormat.CalendarWeekRule).ToString());
                    Microsoft.Win32.Registry.SetValue(strLocal, "iNegCurr", numFormat.CurrencyNegativePattern.ToString());
                    Microsoft.Win32.Registry.SetValue(strLocal, "iNegNumber", numFormat.NumberNegativePattern.ToString());
                    // A metric region writes "9" and any other region writes "1".
                    Microsoft.Win32.Registry.SetValue(strLocal, "iPaperSize", reginfo.IsMetric ? "9" : "1");
                    // A long time pattern that contains H, the 24-hour hour specifier, writes "1".
                    // Any other pattern writes "0".
                    Microsoft.Win32.Registry.SetValue(strLocal, "iTime", datetimeFormat.LongTimePattern.Contains("H") ? "1" : "0");

                    Microsoft.Win32.Registry.SetValue(strLocal, "LocaleName", ciNew.Name);
                    Microsoft.Win32.Registry.SetValue(strLocal, "s1159", datetimeFormat.AMDesignator.ToString());
                    Microsoft.Win32.Registry.SetValue(strLocal, "s2359", datetimeFormat.PMDesignator.ToString());
                    Microsoft.Win32.Registry.SetValue(strLocal, "sCountry", reginfo.DisplayName.ToString());
                    Microsoft.Win32.Registry.SetValue(strLocal, "sCurrency", reginfo.CurrencySymbol.ToString());
                    Microsoft.Win32.Registry.SetValue(strLocal, "sDate", datetimeFormat.DateSeparator.ToString());
                    Microsoft.Win32.Registry.SetValue(strLocal, "sDecimal", numFormat.NumberDecimalSeparator.ToString());
                    Microsoft.Win32.Registry.SetValue(strLocal, "sLanguage", ciNew.ThreeLetterWindowsLanguageName.ToString());
                    Microsoft.Win32.Registry.SetValue(strLocal, "sLongDate", datetimeFormat.LongDatePattern.ToString());
                    Microsoft.Win32.Registry.SetValue(strLocal, "sMonDecimalSep", numFormat.NumberDecimalSeparator.ToString());
                    Microsoft.Win32.Registry.SetValue(strLocal, "sMonThousandSep", numFormat.NumberGroupSeparator.ToString());
                    Microsoft.Win32.Registry.SetValue(strLocal, "sNativeDigits", sNativeDigits);
                    Microsoft.Win32.Registry.SetValue(strLocal, "sNegativeSign", numFormat.NegativeSign.ToString());
                    Microsoft.Win32.Registry.SetValue(strLocal, "sShortDate", datetimeFormat.ShortDatePattern.ToString());
                    Microsoft.Win32.Registry.SetValue(strLocal, "sShortTime", datetimeFormat.ShortTimePattern.ToString());
                    Microsoft.Win32.Registry.SetValue(strLocal, "sThousand", numFormat.NumberGroupSeparator.ToString());
                    Microsoft.Win32.Registry.SetValue(strLocal, "sTime", datetimeFormat.TimeSeparator.ToString());
                    Microsoft.Win32.Registry.SetValue(strLocal, "sTimeFormat", datetimeFormat.LongTimePattern.ToString());
                    Microsoft.Win32.Registry.SetValue(strLocal, "sYearMonth", datetimeFormat.YearMonthPattern.ToString());

                    CriarLog("A configuração regional foi alterada de: " + ci.DisplayName + " / " + ci.Name + " para: " + ciNew.DisplayName
                        + " " + ciNew.Name, "Util", "RegionalWindowsOptions");

                    ci.ClearCachedData();
                    ci = System.Globalization.CultureInfo.CurrentCulture;
                }
                catch (Exception)
                {
                    // Any registry or culture failure inside the try ends here. The wanted name
                    // and the current culture name are logged, and false is returned.
                    CriarLog("A configuração regional esta diferente da permitida (" + name + "). Configuração atual " + ci.Name, "Util", "RegionalWindowsOptions");
                    return false;
                }
            }

            return true;
        }


        /// <summary>
        /// Scans every CLSID subkey whose name starts with "{" and reads the default value of its
        /// InprocServer32 key, which holds the server DLL path. The match is a case-insensitive
        /// substring test, so "abc.dll" matches "C:\X\ABC.DLL". The scan stops at the first match.
        /// Any exception is logged and the method returns false.
        /// </summary>
        public static bool VerificarRegistroDLL(string nomeDLL)
        {
            bool blnRegistrado = false;

            try
            {
                string[] strVetor = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey("CLSID").GetSubKeyNames();
                string temp = "";

                for (int i = 0; i < strVetor.Length; i++)
                {
                    temp = strVetor[i];

                    if (temp.Substring(0, 1) == "{")
                    {
                        Microsoft.Win32.RegistryKey subKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey("CLSID\\" + temp + "\\InprocServer32");
                        if ((subKey != null) && (subKey.GetValue("", "").ToString().ToUpper().IndexOf(nomeDLL.ToUpper()) >= 0))
                        {
                            blnRegistrado = true;
                            break;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                CriarLog("Erro: " + ex.Message + " / " + ex.StackTrace, "EvneNex.Util", "VerificarRegistroDLL", false, true);
            }

            return blnRegistrado;
        }

        /// <summary>
        /// Uses the same scan as VerificarRegistroDLL, but tests the default value of the CLSID key
        /// itself instead of its InprocServer32 subkey. The match is again a case-insensitive
        /// substring that stops at the first hit, and errors are logged and return false.
        /// </summary>
        public static bool VerificarClasseExisteDLL(string nomeClasse)
        {
            bool blnRegistrado = false;

            try
            {
                string[] strVetor = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey("CLSID").GetSubKeyNames();
                string temp = "";

                for (int i = 0; i < strVetor.Length; i++)
                {
                    temp = strVetor[i];

                    if (temp.Substring(0, 1) == "{")
                    {
                        Microsoft.Win32.RegistryKey subKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey("CLSID\\" + temp);
                        if ((subKey != null) && (subKey.GetValue("", "").ToString().ToUpper().IndexOf(nomeClasse.ToUpper()) >= 0))
                        {
                            blnRegistrado = true;
                            break;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                CriarLog("Erro: " + ex.Message + " / " + ex.StackTrace, "EvneNex.Util", "VerificarClasseExisteDLL", false, true);
            }

            return blnRegistrado;
        }

        ///<summary>
        ///Função que coleta as empresas que "só" emitem CFe(Ceará)
        ///</summary>

        public static bool VerificaEmpCFe(string filtroEmp = "", int TipoConsulta = 0)
        {
            try
            {
                DateTime dtHoje = Convert.ToDateTime(DateTime.Now);

                string wsquery = String.Empty;
                string ValorNFCe = string.Empty;
                // The monthly table name adds the two-digit month and the two-digit year, so month
                // 03 of a year ending in 24 gives "wsLinear0324_arqs".
                string tabela = "wsLinear" + dtHoje.ToString("MMyy") + "_arqs";

                //Para CFe
                string whereCFe = @"e.emp_uf in ('CE')";
                // The filter applies unless it is "" or "0". Each comma-separated item is trimmed,
                // parsed as a long and joined again, so " 3, 12" becomes "3,12". A non-numeric
                // item or a null filter throws, and the catch turns that into false without
                // touching _validaEmpCFe.
                if (filtroEmp != "" & filtroEmp != "0")
                {
                    filtroEmp = string.Join(",", filtroEmp.Split(',').Select(s => long.Parse(s.Trim())));
                    whereCFe = whereCFe + " and emp_codigo in(" + filtroEmp + ")";
                }

                // TipoConsulta 0 counts the companies in state CE. Any other value counts the rows
                // of this month's table that belong to those companies.
                if (TipoConsulta == 0)
                {
                    wsquery = string.Format(@"Select count(emp_codigo) AS total from empresa e where " + whereCFe);
                }
                else
                {
                    wsquery = string.Format(@"Select count(id) AS total from " + tabela + " ws INNER JOIN empresa e ON ws.loja = e.emp_codigo where " + whereCFe);
                }

                using (IDbConnection conn = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    using (IDataReader wslinear = DBHelper.RecuperaReader(wsquery, conn, -1, CommandBehavior.Default))
                    {
                        // Only the first row's total is read. With no row, ValorNFCe stays "" and
                        // the flag is set to 0 below.
                        if (wslinear.Read())
                        {
                            ValorNFCe = System.Convert.ToString(wslinear["total"]);
                        }
                    }
                }

                // Any total other than "0" sets the flag to 59, so one matching company or row is
                // enough.
                if (ValorNFCe != "0" & ValorNFCe != "")
                {
                    _validaEmpCFe = 59;
                }
                else
                {
                    _validaEmpCFe = 0;
                }

                return true;
            }
            catch
            {
                return false;
            }
        }

        ///<summary>
        ///Função que coleta as empresas que NÃO emitem CFe(Ceará)
        ///</summary>
        public static bool RetornaaEmpNFCeCFe(ref string codEmp, bool bNFCe = false)
        {
            // bNFCe false selects companies in CE, and true selects every other state. codEmp is
            // cleared at the start, so it is "" whenever the method returns false.
            try
            {
                String sConsultaEmp = String.Empty;
                codEmp = "";
                if (!bNFCe)
                {
                    sConsultaEmp = @"e.emp_uf in ('CE')";
                }
                else
                {
                    sConsultaEmp = @"e.emp_uf not in ('CE')";
                }

                // GROUP_CONCAT returns one row holding a comma-joined list such as "1,4,7". When
                // no company matches, the value is NULL, and Convert.ToString of DBNull gives "".
                string wsEmp = string.Format(@"Select GROUP_CONCAT(emp_codigo SEPARATOR ',') AS emp_codigo from empresa e where " + sConsultaEmp);

                using (IDbConnection conn = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    using (IDataReader wslinear = DBHelper.RecuperaReader(wsEmp, conn, -1, CommandBehavior.Default))
                    {
                        if (wslinear.Read())
                        {
                            codEmp = System.Convert.ToString(wslinear["emp_codigo"]);
                        }
                    }
                }

                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Lê a string encontrada na base de registro
        /// </summary>
        /// <param name="strOriginal"></param>
        /// <returns></returns>
        /// <internal>Criada na Versão 8.00.20151204</internal>
        public static string ReadStringByteArray(string strOriginal)
        {
            try
            {
                // Encodes the text's UTF-8 bytes as Base64, the reverse of
                // RetornaStringFromBase64. For example, "é" becomes the bytes C3 A9 and then
                // "w6k=". A null input is caught and returns "".
                return System.Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(strOriginal));
            }
            catch (Exception)
            {
                return "";
            }
        }
        /// <summary>
        /// Pega o arquivo informado e transforma em bytes
        /// </summary>
        /// <param name="arquivo_"></param>
        /// <returns></returns>
        /// <internal>Criada na Versão 8.00.20151204</internal>
        public static Byte[] ArquivoToBytes(string arquivo_)
        {
            Byte[] FileBytes;
            // Reads the whole file into memory. No exception is caught, so a missing or locked
            // file throws to the caller. The length is cast to int, so only files under 2 GB fit.
            using (FileStream fs = new FileStream(arquivo_, FileMode.Open, FileAccess.Read))
            {
                using (BinaryReader br = new BinaryReader(fs))
                {
                    FileBytes = br.ReadBytes((int)fs.Length);
                }
            }

            return FileBytes;

        }

        /// <summary>
        /// Converte a string de base64 para a string original
        /// </summary>
        /// <param name="strBase64"></param>
        /// <returns></returns>
        /// <internal>Criada na Versão 8.00.20151204</internal>
        public static string RetornaStringFromBase64(string strBase64)
        {
            try
            {
                // Decodes the Base64 text and reads the bytes as UTF-8, so "w6k=" gives "é".
                // Invalid or null input returns "".
                byte[] b = System.Convert.FromBase64String(strBase64);
                return System.Text.Encoding.UTF8.GetString(b);
            }
            catch (Exception)
            {
                return "";
            }

        }

        public static bool IsNumeric(object Expression)
        {

            // Null and DateTime values are never numeric. Int16, Int32, Int64, Decimal, Single,
            // Double and Boolean values count as numeric without any parsing, so true returns
            // true.
            if (Expression == null || Expression is DateTime)
                return false;

            if (Expression is Int16 || Expression is Int32 || Expression is Int64 || Expression is Decimal || Expression is Single || Expression is Double || Expression is Boolean)
                return true;
            // Every other value is parsed with Double.Parse under the current culture. Under
            // pt-BR, "1,5" succeeds and "abc" fails, and the failure is swallowed so the method
            // returns false.
            try
            {
                if (Expression is string)
                    Double.Parse(Expression as string);
                else
                    Double.Parse(Expression.ToString());
                return true;
            }
            catch { } // just dismiss errors but return false
            return false;
        }


        /// <summary>
        /// Identifica em qual pasta o arquivo deve ser colocado
        /// </summary>
        /// <param name="arquivo"></param>
        /// <returns></returns>
        public static TipoArquivo RetornarTipoArquivo(string arquivo)
        {
            // Tests run in order and the first match wins, so a name containing both PROCNFE and
            // CANC gives Autorizacao. The CANC test is case-sensitive and runs before DENEGNFE,
            // CANCNFE and INUTNFE, so "1-CANCNFE.xml" gives CancelamentoPendente. A name with no
            // marker throws, and so does a null name.
            try
            {
                //Autorizados
                if (arquivo.ToUpper().Contains("PROTNFE") || arquivo.ToUpper().Contains("PROCNFE"))
                {
                    return TipoArquivo.Autorizacao;
                }
                else
                {

                    //Contingencia
                    if (arquivo.ToUpper().Contains("CONTOFF"))
                    {
                        return TipoArquivo.Contingencia;
                    }
                    else
                    {
                        //Aguardando Processamento Autorizado, retorna status diferente de 100 - 101
                        if (arquivo.ToUpper().Contains("PENDENTE"))
                        {
                            return TipoArquivo.Pendente;
                        }
                        else
                        {
                            //Cancelamento Quando o Arquivo em Pendentes ainda não Foi Cancelado
                            if (arquivo.Contains("CANC"))
                            {
                                return TipoArquivo.CancelamentoPendente;
                            }
                            else
                            {
                                //Denegados
                                if (arquivo.ToUpper().Contains("DENEGNFE"))
                                {
                                    return TipoArquivo.Denegado;
                                }
                                else
                                {
                                    //Cancelamentos
                                    if (arquivo.ToUpper().Contains("CANCNFE"))
                                    {
                                        return TipoArquivo.Cancelamento;
                                    }
                                    else
                                    {
                                        //Inutilizados
                                        if (arquivo.ToUpper().Contains("INUTNFE"))
                                        {
                                            return TipoArquivo.Inutilizacao;
                                        }
                                        else
                                        {
                                            //Outros erros
                                            throw new Exception("Tipo de Arquivo inválido");
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Determina se há fechamento para o período informado
        /// </summary>
        /// <param name="empresa">Empresa</param>
        /// <param name="data">Data para realizar a validação</param>
        /// <returns></returns>
        public static bool PossuiFechamentoFiscal(int empresa, DateTime data, bool msg = true)
        {
            try
            {
                // Builds the month name from the current culture and title-cases it, so under
                // pt-BR month 3 gives "Março". The year text goes through Right with 2, and
                // together they form the filter on the closing table.
                string mes = System.Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(System.Globalization.DateTimeFormatInfo.CurrentInfo.GetMonthName(data.Month));
                string sql = DBHelper.LerNome("livro_fechamento", string.Format("empresa = {0} and mes = '{1}' and ano = '{2}'", empresa, mes, Right(data.Year.ToString(), 2)), "mes");

                // LerNome returns a non-empty value only when a closing row exists. With msg set,
                // a blocking message box is shown before the method returns true.
                if (msg && !sql.Equals(""))
                {
                    MessageBox.Show("Período com Fechamento Fiscal.\n Para que a rotina possa ser executada é necessário que reabra o período Fiscal no DorvaTro", "WSLinear", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                }


                return (!sql.Equals(""));
            }
            catch (Exception ex)
            {
                // On any error, the exception is logged and false is returned, which is the same
                // answer as "no fiscal closing".
                CriarLog("Erro: " + ex.Message + " / " + ex.StackTrace, "EvneNex.Util", "PossuiFechamentoFiscal", false, true);
                return false;
            }
        }
        #endregion

        #region Métodos

        /// <summary>
        /// Each read of this property creates a new Logger, so two reads never return the same
        /// instance.
        /// </summary>
        public static EvneNex.Model.Logger LoggerPadrao => new EvneNex.Model.Logger(EvneNex.Model.TipoLog.WSlinear);

        /// <summary>
        /// Criada para centralizar o controle de logs
        /// </summary>
        /// <param name="texto"></param>
        /// <param name="Classe"></param>
        /// <param name="Metodo"></param>
        /// <param name="Principal"></param>
        /// <param name="TrataErro"></param>
        /// <param name="Rejeicao"></param>
        /// <param name="LogSG"></param>
        /// <param name="TipoLog">Por sistema de origem</param>
        public static void CriarLog(string texto, string nomeClasse = "", string Metodo = "", bool Principal = false, bool TrataErro = false, bool Rejeicao = false, bool LogSG = false, EvneNex.Model.TipoLog TipoLog = EvneNex.Model.TipoLog.WSlinear,
            bool err = false, bool warning = false, bool isLogEmArquivo = false)
        {
            try
            {
                // Converts between the two TipoLog enums by their underlying integer value, so the
                // members of both enums must keep matching numbers.
                GalnoNor.Models.TipoLog tipoLog = (GalnoNor.Models.TipoLog)TipoLog;

                // err marks the entry as an error, like TrataErro; warning and isLogEmArquivo
                // entries are written like any other (every entry goes to the log file).
                GalnoNor.Services.StructuredLogger.CriarLog(
                    texto,
                    Classe: nomeClasse,
                    Metodo: Metodo,
                    Principal: Principal,
                    TrataErro: TrataErro || err,
                    Rejeicao: Rejeicao,
                    LogSG: LogSG,
                    TipoLog: tipoLog);

            }
            catch (Exception)
            {

                // Every exception from the logger is swallowed, so a call to CriarLog never throws
                // to its caller.
                ;
            }
        }

        /// <summary>
        /// Determina estrutura de pastas para Logs. 
        /// Origem
        /// C:\Linear\wsLinear\wslinear.exe) \\Logs\\{{ano}}\\{{mes}}\\{{data}}\\{{arq.txt}}
        /// Diretorio base +
        /// \\{{ano}}\\{{mes}}\\{{data}}\\{{arq.txt}} +
        /// C:\Linear\\velrivel\\wsLinear\\Logs\\2021\\02\\20\\wslinear_regras_data_e_arquivamento_de_arquivos.txt
        /// </summary>
        public static string EstruturaPastaLogs()
        {
            // Returns a relative path with a zero-padded year, month and day. It ends with a
            // backslash, so a file name can be appended directly.
            return @"Logs\" + DateTime.Now.Year.ToString("0000") + @"\" + DateTime.Now.Month.ToString("00") + @"\" + DateTime.Now.Day.ToString("00") + @"\";
        }

        /// <summary>
        /// Retorna uma string com valor passado de repetição
        /// </summary>
        /// <param name="c"></param>
        /// <param name="count"></param>
        /// <returns></returns>
        public static string Repete(this Char c, int count)
        {
            // Extension on char: '-'.Repete(3) gives "---", a count of 0 gives "", and a negative
            // count throws ArgumentOutOfRangeException.
            return new string(c, count);
        }
        /// <summary>
        /// Retorna o parametro passado de configuração no arquivo VelrivelIni
        /// </summary>
        /// <param name="Sessao"></param>
        /// <param name="Chave"></param>
        /// <param name="ValorDefault"></param>
        /// <returns></returns>
        public static string ParametroINI(string Sessao, string Chave, string ValorDefault = "")
        {
            try
            {
                clsGeralBM.RetornaDiretorioBase();
                // The INI file is velrivel.ini in the directory returned by
                // clsGeralBM.RetornaDiretorioBaseINI.
                ArquivoIni file = new ArquivoIni(string.Format(@"{0}velrivel.ini", clsGeralBM.RetornaDiretorioBaseINI()));

                // A missing key is first written with a non-empty default, which fills in the file
                // on first use. An empty default is never written, and Read then returns the
                // default. Any exception returns "".
                if (!file.KeyExists(Chave, Sessao) && ValorDefault != "")
                    file.Write(Chave, ValorDefault, Sessao);

                return file.Read(Chave, Sessao, ValorDefault);
            }
            catch (Exception)
            {
                return "";
            }
        }

        /// <summary>
        /// Cria o parametro passado de configuração no arquivo VelrivelIni
        /// </summary>
        /// <param name="Sessao"></param>
        /// <param name="Chave"></param>
        /// <param name="ValorDefault"></param>
        /// <returns></returns>
        public static string CriarParametroINI(string Sessao, string Chave, string ValorDefault = "")
        {
            try
            {
                clsGeralBM.RetornaDiretorioBase();
                ArquivoIni file = new ArquivoIni(string.Format(@"{0}velrivel.ini", clsGeralBM.RetornaDiretorioBaseINI()));
                // Always writes the value, replacing an existing one. The method returns "" on
                // both success and failure, so its result cannot show whether the write worked.
                file.Write(Chave, ValorDefault, Sessao);
                return "";
            }
            catch (Exception)
            {
                return "";
            }
        }

        public static void CriarBatsSVR()
        {
            //Pedidos, NFCe, Permissoes, print
            //Socket, mini-web
            try
            {
                string url = ParametroINI("WSLINEAR", "HOSTADDRESS", "");
                // A HOSTADDRESS that contains a cmd metacharacter or a line break is logged and
                // skipped before any command is built. Otherwise a value V becomes "url=V/" in the
                // netsh urlacl command. An empty value passes this check.
                if (url != null && url.IndexOfAny(new char[] { '&', '|', '<', '>', '^', '"', '%', '\r', '\n' }) >= 0)
                {
                    CriarLog("Erro: HOSTADDRESS inválido", "clsGeral", "CriarBatsSVR", false, true);
                    return;
                }
                ExecuteCMD("netsh http add urlacl url=" + url + "/ user=todos");
            }
            catch (Exception ex)
            {
                CriarLog("Erro: " + ex.Message, "clsGeral", "CriarBatsSVR", false, true);
            }
        }

        /// <summary>
        /// Executa o prompt de comando passado.
        /// </summary>
        /// <param name="Str_Parametro"></param>
        public static void ExecuteCMD(string Str_Parametro)
        {
            try
            {
                // Starts a hidden cmd.exe and writes the command to its standard input, then
                // closes it. With no more input, cmd runs that line and exits. The method neither
                // waits for the process nor reads its output, and start failures are logged.
                Process processo = new Process();
                processo.StartInfo.FileName = "cmd.exe";
                processo.StartInfo.RedirectStandardInput = true;
                processo.StartInfo.RedirectStandardOutput = true;
                processo.StartInfo.CreateNoWindow = true;
                processo.StartInfo.UseShellExecute = false;
                processo.Start();
                processo.StandardInput.WriteLine(Str_Parametro);
                processo.StandardInput.Flush();
                processo.StandardInput.Close();
            }
            catch (Exception ex)
            {
                CriarLog("Erro: " + ex.Message + " / Linha: " + ex.StackTrace, "clsGeral", "ExecuteCMD", false, true);
            }
        }

        /// <summary>
        /// Formata o decimal com a quantidade de casas decimais seja necessária.
        /// </summary>
        /// <param name="Valor"></param>
        /// <param name="Casas"></param>
        /// <returns></returns>
        public static Decimal Moeda(Decimal Valor, int Casas = 2)
        {
            try
            {
                // Rounds by formatting with N{Casas} in the current culture and parsing the text
                // back with the same culture. For example, 1234.567m with 2 places becomes
                // "1.234,57" under pt-BR and then 1234.57. An invalid place count such as -1 makes
                // the format fail and returns 0.
                return Convert.ToDecimal(string.Format("{0:N" + Casas.ToString() + "}", Valor));
            }
            catch (Exception)
            {
                return 0.0m;
            }
        }

        /// <summary>
        /// Formata o double com a quantidade de casas decimais seja necessária.
        /// </summary>
        /// <param name="Valor"></param>
        /// <param name="Casas"></param>
        /// <returns></returns>
        public static Double Moeda(Double Valor, int Casas = 2)
        {
            try
            {
                return Convert.ToDouble(string.Format("{0:N" + Casas.ToString() + "}", Valor));
            }
            catch (Exception)
            {
                return 0.0;
            }
        }

        public static bool ValidaPath(string FullPath)
        {
            try
            {
                // Creates the folder and any missing parents, and returns true when it exists
                // afterwards. An invalid, null or inaccessible path returns false instead of
                // throwing.
                if (!Directory.Exists(FullPath))
                {
                    Directory.CreateDirectory(FullPath);
                }
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// GetPathPastaRX: Retorna o diretório da pasta de recepção da loja - configurado no Painel WSLinear (utilizado principalmente pelo supervisor e WSLinear) - é utilizado para montar outros caminhos
        /// </summary>
        [Obsolete("Esse método não deve mais ser utilizado, devido ao alto acoplamento e dependência gerado com o Supervisor")]
        public static string GetPathPastaRX(int iLoja)
        {
            string path = "";

            //nova constante
            try
            {
                // The supervisor INI value is read first. Its errors are ignored, which leaves
                // path as "".
                path = Util.EncontraCaminhoIniSUP(iLoja, "CAMINHORECEPCAO");
            }
            catch (Exception)
            {

            }

            string caminhoRX = "";
            try
            {
                // Store 0 returns "" without touching the database, but only after the supervisor
                // lookup above has run.
                if (iLoja == 0) { return ""; }

                caminhoRX = EvneNex.DB.DBHelper.LerNome("wslinear_configuracoes_lojas", "loja = " + iLoja.ToString(), "RX");

                // With no RX stored in the database, the value comes from the INI fallback, which
                // can also create a default folder.
                if (string.IsNullOrEmpty(caminhoRX))
                {
                    caminhoRX = GetPathPastaRXINI(iLoja);
                }

                //Altera a pasta no banco
                if (!string.IsNullOrEmpty(path) && path != caminhoRX)
                {
                    caminhoRX = path;
                    BaseModel.ExecutaQuery("update wslinear_configuracoes_lojas set RX = '" + path.Replace("'", "''") + @"' " + string.Format(" where loja = {0}", iLoja));
                }


                if (!Directory.Exists(caminhoRX))
                {
                    Directory.CreateDirectory(caminhoRX);
                }

                return caminhoRX;
            }
            catch (Exception)
            {
                // A failure in the database, the INI fallback or folder creation is replaced by a
                // message that names the store and the path reached so far.
                throw new Exception("Caminho da pasta de RX da loja " + iLoja.ToString() + " inválido: " + caminhoRX + ". Será necessário realizar correção no Painel WSLinear na aba Configurações");
            }
        }

        public static string GetPathPastaRXINI(int iLoja)
        {
            try
            {
                // Tries the key without padding first and then the zero-padded one, for example
                // store 5 gives RXLJ5 and then RXLJ05. A key's value is used only if that folder
                // exists.
                string RX = ParametroINI("WSLINEAR", "RXLJ" + iLoja.ToString(), "");
                if (System.IO.Directory.Exists(RX))
                { return RX; }

                RX = ParametroINI("WSLINEAR", "RXLJ" + iLoja.ToString("00"), "");
                if (System.IO.Directory.Exists(RX))
                { return RX; }

                // The default is built from the first two characters of the INI directory, such as
                // "C:", and becomes "C:\VELRIVEL\SUP\LJ05\RX" for store 5. The folder is created
                // if it is missing.
                RX = clsGeralBM.RetornaDiretorioBaseINI().Substring(0, 2) + @"\VELRIVEL\SUP\LJ" + iLoja.ToString("00") + @"\RX";
                if (!System.IO.Directory.Exists(RX))
                {
                    System.IO.Directory.CreateDirectory(RX);
                }
                // ParametroINI saves the default under RXLJ5 only if that key is missing. If RXLJ5
                // already holds a path that does not exist, that stored path is what is returned.
                RX = ParametroINI("WSLINEAR", "RXLJ" + iLoja.ToString(), RX);

                return RX;
            }
            catch (Exception)
            {
                throw;
            }
        }

        public static bool SalvarXML(string strXML, string StrPath)
        {
            XmlDocument doc = new XmlDocument();
            try
            {
                // The ValidaPath result is not checked. If the folder cannot be created, the
                // failure shows up at Save and is logged there.
                ValidaPath(Path.GetDirectoryName(StrPath));

                doc.LoadXml(strXML);
                doc.PreserveWhitespace = true;
                doc.Save(StrPath);
                return true;
            }
            catch (Exception e)
            {
                // The log entry includes the target path and the full XML text, and the method
                // returns false.
                CriarLog("Erro ao salvar arquivo [" + StrPath + "]\n\r Xml: " + strXML + " | Erro:" + e.Message, "clsGeral", "SalvarXML");
                return false;
            }
        }

        public static string RemoveTelefone(string texto)
        {
            // Strips the listed punctuation and spaces, so "(12) 3456-7890" becomes "1234567890".
            // A null text throws to the caller.
            texto = texto.Replace(",", "");
            texto = texto.Replace(".", "");
            texto = texto.Replace("-", "");
            texto = texto.Replace(" ", "");
            texto = texto.Replace(")", "");
            texto = texto.Replace("(", "");
            texto = texto.Replace("'", "");
            texto = texto.Replace(":", "");
            texto = texto.Replace("_", "");
            return texto;
        }

        /// <summary>
        /// Remover Acentos e caracteres especiais de uma String
        /// </summary>
        /// <param name="Texto"></param>
        /// <param name="RemoverExtra">Caracteres extras para remover</param>
        /// <returns></returns>
        public static string RemoverAcentos(string Texto, bool bPulaPipe = false, bool MascaraTel = true, string[] RemoverExtra = null)
        {
            try
            {
                string newChar = "";
                string novo = Texto;

                // The pipe is removed unless bPulaPipe is set.
                if (!bPulaPipe)
                { novo = novo.Replace("|", newChar); }

                string[] acentos = new string[] { "<", ">", "§", "£", "¹", "²", "³", "¢", "¬", "°", "€", "¦", "µ", "´", "ª", " ? ", "'", "\x16", ((char)170).ToString() };
                // Each group of strings is passed with its replacement to the three-argument
                // overload, in a fixed order. An entry that appears in two groups, such as "'", is
                // handled by the first group that lists it.
                novo = RemoverAcentos(novo, acentos, newChar);

                newChar = "a";
                acentos = new string[] { "á", "à", "â", "ã", "ä" };
                novo = RemoverAcentos(novo, acentos, newChar);

                newChar = "e";
                acentos = new string[] { "é", "è", "ê", "ë" };
                novo = RemoverAcentos(novo, acentos, newChar);

                newChar = "i";
                acentos = new string[] { "í", "ì", "î", "ï" };
                novo = RemoverAcentos(novo, acentos, newChar);

                newChar = "o";
                acentos = new string[] { "ó", "ò", "ô", "õ", "ö" };
                novo = RemoverAcentos(novo, acentos, newChar);

                newChar = "u";
                acentos = new string[] { "ú", "ù", "û", "ü" };
                novo = RemoverAcentos(novo, acentos, newChar);
                /* --------------------------------------------- */

                newChar = "A";
                acentos = new string[] { "Á", "À", "Â", "Ã", "Ä" };
                novo = RemoverAcentos(novo, acentos, newChar);

                newChar = "E";
                acentos = new string[] { "É", "È", "Ê", "Ë", "&" };
                novo = RemoverAcentos(novo, acentos, newChar); ;

                newChar = "I";
                acentos = new string[] { "Í", "Ì", "Î", "Ï" };
                novo = RemoverAcentos(novo, acentos, newChar);

                newChar = "O";
                acentos = new string[] { "Ó", "Ò", "Ô", "Õ", "Ö" };
                novo = RemoverAcentos(novo, acentos, newChar);

                newChar = "U";
                acentos = new string[] { "Ú", "Ù", "Û", "Ü" };
                novo = RemoverAcentos(novo, acentos, newChar);

                /* --------------------------------------------- */
                //C,c
                newChar = "c";
                // Lowercase ç is replaced directly with String.Replace, while the uppercase group
                // below goes through the overload.
                novo = novo.Replace("ç", newChar);

                newChar = "C";
                acentos = new string[] { "Ç", "‡", '"'.ToString(), "'", ((char)186).ToString() };
                novo = RemoverAcentos(novo, acentos, newChar);
                /* --------------------------------------------- */

                //Descarrega os diversos caracteres de quebra de linha e espaco duplo
                newChar = " ";
                // Line feed, carriage return and tab each become a space, so a CRLF pair becomes
                // two spaces.
                acentos = new string[] { "\n", '\r'.ToString(), "\t" };
                novo = RemoverAcentos(novo, acentos, newChar);

                //Símbolos para Telefone
                if (MascaraTel)
                {
                    newChar = "";
                    acentos = new string[] { "(", ")", "-", "_", ".", ",", "/", ":" };
                    novo = RemoverAcentos(novo, acentos, newChar);
                }

                //Remover Extra
                if (RemoverExtra != null)
                {
                    newChar = "";
                    acentos = RemoverExtra;
                    novo = RemoverAcentos(novo, acentos, newChar);
                }

                // Trim removes the spaces left at either end, for example by a line break at the
                // end of the text.
                return novo.Trim();
            }

            catch (Exception ex)
            {
                // On any error the exception is logged through clsGeralBM, and the original Texto
                // is returned unchanged.
                clsGeralBM.CriarLog("Erro: " + ex.Message + " / " + ex.StackTrace, "Util", "RemoverAcentos");
                return Texto;
            }
        }
        #endregion

    }
}
