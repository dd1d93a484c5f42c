/*
 * Shared static helpers for a service that handles electronic fiscal receipts. They read and
 * number database rows, convert text and files to and from Base64, compute late fines and
 * interest, and build SQL date literals and padded fixed-width fields. They also write type 6 RV
 * text files into dated folders, check cupom number ranges against monthly log tables, and find
 * authorization times in per-period tables. The last group repairs receipt XML files:
 * ValidarProtocoloAssinaturaXML picks a private routine by status, and that routine returns early
 * when the signature and protocol check out. Otherwise it gets a protocol from a SEFAZ query or a
 * rebuild and rewrites the file. Static fields hold settings and a log queue that RetornarLog
 * drains.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Reflection;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Windows.Forms;
using System.Xml;
using VelleTo;
using VelleTo.NFeLib.Funcoes;
using DorveTo.RenneTra;
using EvneNex;
using EvneNex.DB;
using EvneNex.Model;
using EvneNex.Services;

namespace DorveTo.Model
{
    /// <summary>
    /// Static class, so every field below is shared by all callers in the process and lives until
    /// the process ends.
    /// </summary>
    public static class clsGeral
    {
        /// <summary>
        /// Comma-separated select list where every column is qualified with the alias ws, so any
        /// query that uses it must alias its table as ws.
        /// </summary>
        public const string WSCampos = "ws.id,ws.data,ws.NomeArq,ws.caixa,ws.rv,ws.num_nfce,ws.serie,ws.loja,ws.tipo_arq,ws.status_arq,ws.chaveNFe,ws.WsNProt_trans,ws.wscstat, ws.qtdrej, ws.vlrNFCe, ws.cod_mod";
        public const string PrefixoArq = "Temp_";
        public static DateTime TempororizadorContingencia;

        /// <summary>
        /// Only RetornarLog reads this queue, joining its entries and then emptying it.
        /// </summary>
        static Queue<string> FilaLog = new Queue<string>();

        /// <summary>
        /// Loaded in the static initializer, so if DorveTo.exe is missing from the base
        /// directory the type initializer fails and every member of clsGeral throws
        /// TypeInitializationException, not just RecuperaVersaoAPI.
        /// </summary>
        private static AssemblyName assemblyname = Assembly.LoadFile(System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DorveTo.exe")).GetName();
        public static Dictionary<int, clsToken> token = null;

        public static int QtdMaxRejeicoes = 10;
        public static int ContaEstouroTimeOut = 0;
        public static string TemporizadorContigenciaPDV = "";
        public static bool ForcarCont_Temporario = false;
        public static int NetTimeOut = 300;
        public static int SlaveTimeOut = 300;

        /// <summary>
        /// Returns MAX(campo) + 1 from tabela, or 1 when the table is empty or the column holds
        /// only NULLs. A table whose highest value is 41 yields 42.
        /// </summary>
        public static long ProximoCodigo(string tabela, string campo)
        {
            long codigo = 1;

            try
            {
                // tabela and campo are pasted into the SQL text as identifiers, not bound as
                // parameters, so they must be plain table and column names.
                string sqlstr = string.Format("select max({0}) as codigo from {1}", campo, tabela);
                using (IDbConnection con = DBHelper.ConexaoBD(BancoConexao.cdmBancoSqlServer))
                {
                    using (IDataReader dr = DBHelper.RecuperaReader(sqlstr, con))
                    {
                        // An aggregate query always returns one row; on an empty table that row
                        // holds NULL, which IsDBNull catches, leaving codigo at 1.
                        if (dr.Read())
                            if (!dr.IsDBNull(dr.GetOrdinal("codigo")))
                                codigo = codigo + Convert.ToInt64(dr.GetValue(dr.GetOrdinal("codigo")));
                    }
                }
            }
            catch (Exception e)
            {
                // The error is logged with the current method before the bare throw re-raises it
                // with its original stack, so callers still see the failure.
                DBHelper.TrataErroLog(e, MethodBase.GetCurrentMethod(), null);
                throw;
            }
            return codigo;
        }

        /// <summary>
        /// Returns the Major.Minor.Build.Revision string of the assembly name read once when the
        /// class was initialized; no file access happens here.
        /// </summary>
        public static string RecuperaVersaoAPI()
        {
            try
            {
                return assemblyname.Version.ToString();
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Função para Converter a string para Base64
        /// </summary>
        /// <param name="strOriginal">String</param>
        /// <returns></returns>
        public static string ReadStringByteArray(string strOriginal)
        {
            try
            {
                // UTF-8 bytes are encoded, so "abc" becomes "YWJj". A null input makes GetBytes
                // throw, and the catch turns that into an empty string.
                return Convert.ToBase64String(Encoding.UTF8.GetBytes(strOriginal));
            }
            catch (Exception)
            {
                return "";
            }
        }

        /// <summary>
        /// Reverses ReadStringByteArray. Null or malformed Base64 returns an empty string, while
        /// bytes that are not valid UTF-8 decode to replacement characters instead of failing.
        /// </summary>
        public static string RetornaStringFromBase64(string strBase64)
        {
            try
            {
                byte[] valueBytes = Convert.FromBase64String(strBase64);
                string decodedString = Encoding.UTF8.GetString(valueBytes);

                return decodedString;
            }
            catch (Exception)
            {
                return "";
            }
        }

        /// <summary>
        /// Reads the whole file into one buffer sized from the stream length and returns it as
        /// Base64. A missing file, a denied access or any other error gives an empty string.
        /// </summary>
        public static String ReadFileByteArray(string fileName)
        {
            try
            {
                FileStream fStream = new FileStream(fileName, FileMode.Open, FileAccess.Read);
                byte[] imageBytes = new byte[fStream.Length];
                fStream.Read(imageBytes, 0, Convert.ToInt32(fStream.Length));
                fStream.Close();
                return Convert.ToBase64String(imageBytes);
            }
            catch (Exception)
            {
                return "";
            }
        }

        /// <summary>
        /// Writes a banner to the log with the assembly versions, the creation times of the exe and
        /// the DLL, and a few parameters, then runs the configuration check. It returns true unless
        /// VerificarConfiguracoes throws, because errors inside the banner are caught.
        /// </summary>
        public static bool GerarInfoLogWS()
        {
            string strLog = "";
            try
            {
                strLog = "\n\r+===================================INFORMAÇÕES WSLINEAR==================================+";
                strLog += "\n\rVersão WSLinear             : " + RecuperaVersaoAPI() + "   " +
                          File.GetCreationTime(clsGeralBM.RetornaDiretorioBase() + "\\DorveTo.exe").ToString("dd/MM/yyyy HH:mm:ss");
                strLog += "\nVersão VelleTo           : " + MonitorNFCe_Teste.VersaoDLL() + "  " +
                          File.GetCreationTime(clsGeralBM.RetornaDiretorioBase() + "\\VelleTo.dll").ToString("dd/MM/yyyy HH:mm:ss");

                // LerParametro is called with the same fixed third argument as elsewhere in this
                // class; the value is written as returned, with no conversion.
                strLog += "\nTimeout Transmissão         : " + DBHelper.LerParametro("PDV_NFCE_TIMEOUT_WS", false, 9999);
                strLog += "\nLayout NFCe                 : " + DBHelper.LerParametro("PDV_NFCE_VERSAO_LAYOUT", false, 9999);
                strLog += "\nParametro SELFAPP           : " + Util.ParametroINI("WSLINEAR", "SELFAPP", "1");
                strLog += "\nParametro PROCESSARXMLLOGS  : " + Util.ParametroINI("WSLINEAR", "PROCESSARXMLLOGS", "1");
                strLog += "\n\r+===================================INFORMAÇÕES WSLINEAR==================================+";
            }
            catch (Exception ex)
            {
                // Any failure while gathering the details throws away the partial text, so the log
                // gets only a header, the error message and a footer.
                strLog = "\n\r+===================================INFORMAÇÕES WSLINEAR==================================+";
                strLog += "Erro ao tentar resgatar informações da versão: " + ex.Message;
                strLog += "\n\r+===================================INFORMAÇÕES WSLINEAR==================================+";
            }

            // The log is written before the configuration check, and the check runs even when the
            // version details could not be read.
            Util.CriarLog(strLog, "", "");

            MonitorNFCe.VerificarConfiguracoes();
            return true;
        }

        /// <summary>
        /// Thin pass-through to Util.ProxCod; unlike ProximoCodigo it adds no logging of its own
        /// and just re-raises.
        /// </summary>
        public static long ProxCod(string tabela, string campoRetorno)
        {
            try
            {
                return Util.ProxCod(tabela, campoRetorno);
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Computes the fine for an overdue amount. When both fn1_num and fn1_parcela are -1, no
        /// title lookup is done. Otherwise the fine applies only if fn1 holds that title still open
        /// (fn1_dtbaixa null) with cg6_cod other than -1. fin_multa acts as an on/off switch.
        /// </summary>
        public static double Calcular_ValorMulta(double Valor, DateTime vencimento, bool carencia, Int64 fn1_num = -1, Int64 fn1_parcela = -1, Int64 fin_multa = 0, double fin_valor_multa = 0, int fin_tipo_multa = 0, int fin_carencia = 0)
        {
            try
            {
                double nRetorno = 0;
                double nPerc = 0;
                bool tituloNaoInformado = false;

                // Both identifiers must be -1 to skip the lookup; if only one is -1 the query
                // still runs with that value and normally finds no row.
                if (fn1_num == -1 && fn1_parcela == -1)
                {
                    tituloNaoInformado = true;
                }

                if (tituloNaoInformado || (Convert.ToInt64(DBHelper.LerNome("fn1",
                    "fn1_num= " + fn1_num.ToString() + " and fn1_parc= " + fn1_parcela.ToString() + " and fn1_dtbaixa is null and cg6_cod <> -1 ",
                    "fn1_num", "N", "", "", null)) > 0))
                {
                    nPerc = fin_valor_multa;
                    if (carencia)
                    {
                        // The grace period moves the due date forward before the overdue test, so
                        // a fin_carencia of 5 days delays the fine by five days.
                        vencimento = vencimento.AddDays(fin_carencia);
                    }
                    if (fin_multa != 0)
                    {
                        // DateTime.Now includes the time of day, so a vencimento at midnight is
                        // already earlier than Now for that whole day, and the fine applies on the
                        // due date itself.
                        if (vencimento < DateTime.Now)
                        {
                            // Type 1 is a percentage of Valor: Valor 200 with fin_valor_multa 2
                            // gives 4. Any other type returns fin_valor_multa as a fixed amount,
                            // here 2.
                            if (fin_tipo_multa == 1)
                            {
                                nRetorno = (nPerc * Valor) / 100;
                            }
                            else
                            {
                                nRetorno = nPerc;
                            }
                        }
                    }
                }

                return nRetorno;
            }
            catch (Exception e)
            {
                // Every failure yields 0, so callers cannot tell an error from a case with no
                // fine.
                Util.CriarLog(e.Message, "clsGeral", "Calcular_Juros", false, true);
                return 0;
            }
        }

        /// <summary>
        /// Returns only the interest, not the principal, on Valor for the delay from Vencimento to
        /// dDataBaixa, with Juros as a percentage. The method comes from FIN_TIPO_JUROS and the
        /// grace days from FIN_CARENCIA. No interest is charged unless the delay exceeds the grace
        /// days.
        /// </summary>
        public static double Calcular_Juros(double Valor ,DateTime Vencimento,double Juros, DateTime dDataBaixa)
        {
            try
            {
                int iCarencia = 0, iTipoJuros = 0;
                int intDias;
                double intPO = 0, intValorJuros = 0, intTempo = 0;

                // Zero interest returns before the two parameter reads, so no database access
                // happens in that case.
                if (Juros == 0)
                {
                    return 0;
                }

                iTipoJuros = Convert.ToInt32(DBHelper.LerParametro("FIN_TIPO_JUROS", true, 9999));
                iCarencia = Convert.ToInt32(DBHelper.LerParametro("FIN_CARENCIA", true, 9999));

                // Types 0 and above 3 fall back to type 1. A negative type matches no branch
                // below, so the result is 0.
                if(iTipoJuros == 0 || iTipoJuros>3)
                {
                    iTipoJuros = 1;
                }

                // TimeSpan.Days counts whole days only, so a payment at 10:00 on the day after a
                // 12:00 due time counts as 0 days. A payment before the due date gives a negative
                // count, which never exceeds a non-negative grace.
                TimeSpan DiasAtraso = dDataBaixa - Vencimento;
                intDias = DiasAtraso.Days;

                if (iTipoJuros == 1)
                {
                    if (intDias > iCarencia)
                    {
                        // Type 1 is simple monthly interest prorated by a 30-day month. The daily
                        // amount is rounded to 4 places before multiplying. Valor 100, Juros 3 and
                        // 10 days give 0.1 per day, so 1.00.
                        intValorJuros = Util.Moeda(Util.Moeda((Valor * Juros /100/30),4)*intDias, 2);
                    }
                }
                else if (iTipoJuros == 2)
                {
                    if (intDias > iCarencia)
                    {
                        // Type 2 grosses Valor up so that Juros percent of the result is the
                        // charge, and it ignores how many days late once past the grace. Valor 100
                        // with Juros 3 gives 103.09, so 3.09.
                        intValorJuros = Util.Moeda((Valor * 100) / (100 - Juros), 2);
                        intValorJuros = Util.Moeda((intValorJuros - Valor), 2);
                    }
                }
                else if (iTipoJuros == 3)
                {
                    if(intDias > iCarencia)
                    {
                        // intPO is the delay in months, with a fraction. For 65 days, intPO is
                        // 2.1667; intTempo keeps the fraction of a month (0.1667) and intPO is
                        // then truncated to the whole months (2).
                        intPO = intDias / 30.0;
                        intTempo = intPO % 1;
                        if(intTempo > 0)
                        {
                            intPO = Convert.ToInt32(Math.Floor(intPO));
                        }
                        // Compound growth over whole months, then a simple surcharge of Juros *
                        // intTempo percent on that total. Valor 100, Juros 3, 65 days: 100 *
                        // 1.03^2 = 106.09, plus 106.09 * 0.5 / 100 = 0.53, gives 106.62, so 6.62 is
                        // returned. Under 30 days only the simple surcharge applies.
                        intValorJuros = Util.Moeda(Valor * Convert.ToDouble(Math.Pow(Convert.ToDouble(1 + (Juros / 100)), Convert.ToDouble(intPO))),2);
                        if(intTempo>0)
                        {
                            intValorJuros = Util.Moeda(intValorJuros + ((intValorJuros * (Juros * intTempo))/100), 2);
                        }
                        // Removing the principal leaves only the interest, matching what types 1
                        // and 2 return.
                        intValorJuros -= Valor;
                    }
                }
                return intValorJuros;
            }
            catch(Exception e)
            {
                // Errors are logged and 0 is returned, the same value as an on-time payment.
                Util.CriarLog(e.Message, "clsGeral", "Calcular_Juros", false, true);
                return 0;
            }
        }

        /// <summary>
        /// Parses the text and drops the &lt;?xml ...?&gt; declaration node, returning the rest as
        /// serialized by InnerXml. Insignificant whitespace is not kept, and any input that fails
        /// to parse returns an empty string.
        /// </summary>
        public static string RemoveXMLDeclaration(string strXML)
        {
            try
            {
                XmlDocument doc = new XmlDocument();
                doc.LoadXml(strXML);

                foreach (XmlNode node in doc.ChildNodes)
                    if (node.NodeType == XmlNodeType.XmlDeclaration)
                        doc.RemoveChild(node);

                return doc.InnerXml;
            }
            catch (Exception)
            {
                return "";
            }
        }

        /// <summary>
        /// Turns a date string into SQL literal text. Every type except DS wraps the value in
        /// single quotes. Data is parsed with Convert.ToDateTime under the current culture, and
        /// unparseable input throws, since there is no try block. An unknown Tipo returns an empty
        /// string.
        /// </summary>
        public static string Formata_Data(string Data, string Tipo = "D")
        {
            string nRetorno = "";

            switch (Tipo)
            {
                //DataSemAspas
                case "DS":
                    {
                        nRetorno = Convert.ToDateTime(Data).ToString("yyyy-MM-dd");
                        break;
                    }
                case "D":
                    {
                        nRetorno = "'" + Convert.ToDateTime(Data).ToString("yyyy-MM-dd") + "'";
                        break;
                    }
                case "T":
                    {
                        // Only the time is kept, attached to the fixed day 1899-12-30.
                        // ToShortTimeString follows the current culture, so its exact text,
                        // including any seconds or AM/PM, depends on the machine settings.
                        nRetorno = "'1899-12-30 " + Convert.ToDateTime(Data).ToShortTimeString() + "'";
                        break;
                    }
                case "DT":
                    {
                        nRetorno = "'" + Convert.ToDateTime(Data).ToString("yyyy-MM-dd HH:mm:ss") + "'";
                        break;
                    }
                case "C":
                    {
                        // The date parts are separated by commas instead of dashes.
                        nRetorno = "'" + Convert.ToDateTime(Data).ToString("yyyy,MM,dd") + "'";
                        break;
                    }
                case "DF":
                    {
                        // Keeps the date but forces the last second of the day, for use as an
                        // inclusive upper bound in date range filters.
                        nRetorno = "'" + Convert.ToDateTime(Data).ToString("yyyy-MM-dd 23:59:59") + "'";
                        break;
                    }
                case "TI":
                    {
                        nRetorno = "'" + Convert.ToDateTime(Data).ToString("HH:mm:ss") + "'";
                        break;
                    }
            }

            return nRetorno;
        }

        /// <summary>
        /// Replaces only a real null: the boxed int 0 for "N" in any letter case, otherwise an
        /// empty string. DBNull.Value is not null and comes back unchanged, as does any other
        /// value.
        /// </summary>
        public static object VerficaNulo(object Valor, string TipoRetorno = "N")
        {
            if (Valor == null)
            {
                if (TipoRetorno.ToUpper() == "N")
                {
                    return 0;
                }
                else
                {
                    return "";
                }
            }

            return Valor;
        }

        /// <summary>
        /// Pads Texto to Tamanho with Caracter. Posicao "D" pads on the right and "E" pads on the
        /// left, so ("42", '0', "E", 5) gives "00042". Padding never shortens text already longer
        /// than Tamanho. Any other Posicao, and any exception such as a null argument, returns an
        /// empty string.
        /// </summary>
        public static string fFormata(string Texto, char Caracter, string Posicao, int Tamanho, bool Maiusculo = false, bool RemoverCaracter = false)
        {
            try
            {
                if (RemoverCaracter)
                {
                    // Strips thousand and decimal separators, so "1.234,56" becomes "123456"
                    // before padding.
                    Texto = Texto.Replace(",", string.Empty);
                    Texto = Texto.Replace(".", string.Empty);
                }

                if (Maiusculo)
                {
                    Texto = Texto.ToUpper();
                }

                if (Posicao.ToUpper() == "D")
                {
                    return Texto.PadRight(Tamanho, Caracter);
                }
                else if (Posicao.ToUpper() == "E")
                {
                    return Texto.PadLeft(Tamanho, Caracter);
                }

                return "";
            }
            catch (Exception e)
            {
                return "";
            }
        }

        /// <summary>
        /// Returns what follows the last backslash found while scanning back from the
        /// second-to-last character. For "C:\a\b.txt" the scan stops at index 4 and returns
        /// "b.txt". The final character is never tested, so "C:\dir\" gives "dir\". With no
        /// backslash, or an empty string, the result is empty, and a null input throws.
        /// </summary>
        public static string ExtraiNome(string SpecIn)
        {
            string nRetorno = "";
            int nCount = 0;

            nCount = SpecIn.Length - 1;
            for (; nCount > 0; nCount--)
            {
                if (Util.Asc(SpecIn.Substring(nCount - 1, 1)) == Util.Asc(@"\"))
                {
                    nRetorno = SpecIn.Substring(nCount);
                    break;
                }
            }

            return nRetorno;
        }

        /// <summary>
        /// Extension on char: 'x'.Repete(3) gives "xxx". A negative count makes the string
        /// constructor throw ArgumentOutOfRangeException.
        /// </summary>
        public static string Repete(this char c, int count)
        {
            return new string(c, count);
        }

        /// <summary>
        /// Joins every queued entry followed by CRLF, then clears the queue, so a second call
        /// returns an empty string until new entries are queued.
        /// </summary>
        public static string RetornarLog()
        {
            string strRetorno = "";
            foreach (var item in FilaLog)
            {
                strRetorno += item + "\r\n";
            }
            FilaLog.Clear();
            return strRetorno;
        }

        /// <summary>
        /// Kills processes by name without the .exe suffix. With EncerrarSH the helper process is
        /// ended before the main one. Only the first process returned for each name is killed, so
        /// other instances with the same name keep running.
        /// </summary>
        public static void EncerrarWSLinear(bool EncerrarSH = false)
        {
            System.Diagnostics.Process[] proc;


            if (EncerrarSH)
            {
                 proc = System.Diagnostics.Process.GetProcessesByName("WSlinearSH");

                if (proc.Length > 0)
                {
                    proc[0].Kill();
                }
            }

            proc = System.Diagnostics.Process.GetProcessesByName("WSlinear");

            if (proc.Length>0)
            {
                proc[0].Kill();
            }
        }

        /// <summary>
        /// Only iLinha 6 produces a file; any other value just logs and returns true. For type 6, a
        /// fixed-width line is written to a .tmp file in caminhoTX. That file is copied as
        /// WC&lt;rv&gt;.&lt;caixa&gt; into caminhoTX and into a dated archive folder, and then
        /// deleted.
        /// </summary>
        public static bool CriarRV(int iLinha, int iCaixa, int iFilial, long nRV = 0, string caminhoTX = "", string dataCupom = "", int operadorCancel = 0, int motivoCancel = 0)
        {
            string strLinha = "";
            string strNomeArq = "";
            string caminhoRV = "";
            // Placeholder digits used when no cancelling operator is given; they keep the
            // fixed-width layout intact.
            string Operador = "99999999999999";
            string Resp_Atend = "999999";

            try
            {
                if (operadorCancel > 0)
                {
                    // The operator's codigo is looked up by its numero and padded to 14 digits,
                    // while Resp_Atend takes the numero itself padded to 6.
                    Operador = Convert.ToInt32(DBHelper.LerNome("operador", $@"numero = {operadorCancel} ", "codigo", "N")).ToString("00000000000000");
                    Resp_Atend = operadorCancel.ToString("000000");
                }

                Util.CriarLog("Criando RV Tipo " + iLinha.ToString(), "clsGeral", "CriarRV");

                

                // With no path given, the RX folder for the filial is used.
                if (string.IsNullOrEmpty(caminhoTX))
                    caminhoTX = Util.GetPathPastaRX(iFilial);

                // dataCupom ends as eight digits in day, month, year order, falling back to today
                // when it is missing or not a date.
                if (string.IsNullOrEmpty(dataCupom)|| !Util.IsDate(dataCupom))
                {
                    dataCupom = DateTime.Now.Date.ToString("dd/MM/yyyy").Replace("/", "");
                }
                else
                {
                    dataCupom = Convert.ToDateTime(dataCupom).ToString("dd/MM/yyyy").Replace("/", "");
                }
                if (iLinha == 6)
                {
                    strNomeArq = "WC" + nRV.ToString("000000") + ".tmp";

                    ManipulaArquivo arquivo = new ManipulaArquivo(caminhoTX + @"\" + strNomeArq);

                  
                        // Field widths are 1 + 6 + 3 + (4 + 8) + 14 + 8 + 6 + 6 + 14 + 6 + 6 + 6 =
                        // 88 characters. A value wider than its mask, such as nRV above 999999,
                        // makes the line longer and shifts every field after it.
                        strLinha += "6";
                        strLinha += nRV.ToString("000000");
                        strLinha += iCaixa.ToString("000");
                        strLinha += iFilial.ToString("0000") + "00000000";
                        strLinha += "99999999999999";
                        strLinha += dataCupom;
                        strLinha += DateTime.Now.Hour.ToString("00") + DateTime.Now.Minute.ToString("00") + DateTime.Now.Second.ToString("00");
                        strLinha += nRV.ToString("000000");
                        strLinha += Operador;
                        strLinha += "999999";
                        strLinha += Resp_Atend;
                        strLinha += motivoCancel.ToString("000000");

                        arquivo.Escrever<string>(strLinha);


                    //Caminho a RV 
                    caminhoRV = clsGeralBM.RetornaDiretorioBase() + "NFCe\\" + dataCupom.Substring(2, 2) + "-" +
                                dataCupom.Substring(4, 4) + "\\Dia-" + dataCupom.Substring(0, 2) + "\\" +
                                "Filial-" + iFilial.ToString("00");

                    //Caso não exista, cria os respectivos diretórios
                    if (!Directory.Exists(caminhoRV))
                    {
                        Directory.CreateDirectory(caminhoRV);
                    }
                    if (!Directory.Exists(caminhoTX))
                    {
                        Directory.CreateDirectory(caminhoTX);
                    }

                    // A copy is made only when the target does not exist yet. An RV with the same
                    // number and caixa that is already in place is kept, even though the overwrite
                    // flag is passed.
                    if (!File.Exists(caminhoTX + @"\WC" + nRV.ToString("000000") + "." + iCaixa.ToString("000")))
                    {
                        File.Copy(caminhoTX + @"\" + strNomeArq, caminhoTX + @"\WC" + nRV.ToString("000000") + "." + iCaixa.ToString("000"), true);
                    }
                    if (!File.Exists(caminhoRV + @"\WC" + nRV.ToString("000000") + "." + iCaixa.ToString("000")))
                    {
                        File.Copy(caminhoTX + @"\" + strNomeArq, caminhoRV + @"\WC" + nRV.ToString("000000") + "." + iCaixa.ToString("000"), true);
                    }

                    // The temporary .tmp is removed only after both copies, so a failure in
                    // between leaves it in caminhoTX.
                    if (File.Exists(caminhoTX + @"\" + strNomeArq))
                    {
                        File.Delete(caminhoTX + @"\" + strNomeArq);
                    }
                }

                return true;
            }
            catch (Exception e)
            {
                // Any error is logged with its stack and turned into false.
                Util.CriarLog("Erro ao CriarRV: " + e.Message + " / " + e.StackTrace, "clsGeral", "CriarRV", false, true);
                return false;
            }
        }

        /// <summary>
        /// dados is a pipe-separated list of store numbers; null or empty means every store is
        /// allowed. "1|3|7" with Loja 3 returns true.
        /// </summary>
        public static bool ValidaLoja(string dados, int Loja)
        {
            try
            {
                string[] vetturnos;
                if (dados == null || string.IsNullOrEmpty(dados))
                {
                    return true;
                }

                vetturnos = dados.Split('|');
                foreach (string vet in vetturnos)
                    if (Convert.ToInt32(vet) == Loja)
                    {
                        return true;

                    }

                return false;

            }
            catch (Exception e)
            {
                Util.CriarLog("Erro: " + e.Message + " / " + e.StackTrace, "clsGeral", "ValidaLoja");
                return false;
            }
        }

        /// <summary>
        /// Null and DateTime are never numeric. The common numeric types and Boolean are accepted
        /// at once. Anything else is parsed as a double from its text under the current culture, so
        /// the accepted separators depend on the machine settings.
        /// </summary>
        public static bool IsNumeric(object Expression)
        {
            if (Expression == null || Expression is DateTime)
                return false;

            if (Expression is Int16 || Expression is Int32 || Expression is Int64 || Expression is Decimal || Expression is Single || Expression is Double || Expression is Boolean)
                return true;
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
        /// Valida Faixa de Numeração para impedir duplicidade de Numero de CFe's no Caixa em Questão
        /// </summary>
        /// <param name="iFilial">Filial do Caixa reportado no Cupom</param>
        /// <param name="iSerie">Serie do Caixa reportado no cupom</param>
        /// <param name="iCaixa">Número do Caixa reportado no Cupom</param>
        /// <param name="lFaixaIni">Numero do Cupom</param>
        /// <param name="lFaixaFinal">Número do Cupom + 1</param>
        /// <returns>Retorna True para válido e false para inválido</returns>
        public static bool ValidaFaixaNumeracao(int iFilial, int iSerie, int iCaixa, long lFaixaIni, ref long lFaixaFinal)
        {
            // Concrete trace: with a stored maximum of 500, lFaixaFinal 501 returns false and
            // lFaixaFinal 400 returns true.
            try
            {
                long iMaiorNumeroCFe = 0;
                bool bSaida = false;
                int Offset = 1;
                DateTime Mes = Convert.ToDateTime(DateTime.Now);

                //Rastrearia o Log respectivo a filial reportada no layout do CFe
                if (DBHelper.LerNome("cadecf_faixa", $@"(({lFaixaIni.ToString()} between inicial and final) or ({lFaixaFinal.ToString()} between inicial and final)) and filial = {iFilial.ToString()} and serie = '{iSerie.ToString()}' and caixa = {iCaixa.ToString()}", "status", "C") == "0")
                {
                    return false;
                }

                while (!bSaida)
                {
                    // Offset starts at 1 and grows by one per month with no records, so at most
                    // three monthly tables are tried: the current one and the two before it. When
                    // all three are empty the result is false.
                    if (Offset == 4)
                    {
                        return false;
                    }

                    // The table name is the filial padded to three digits between "log" and "cfe",
                    // followed by the yyMM of Mes. When the value does not parse, as with a NULL
                    // maximum, TryParse sets iMaiorNumeroCFe to 0, which moves the search to the
                    // previous month.
                    Int64.TryParse(DBHelper.LerNome("log" + String.Format("{0:D3}", iFilial) + "cfe" + Mes.ToString("yyMM"), $@"serie = '{iSerie.ToString()}' and caixa = {String.Format("{0:D3}", iCaixa)}", "max(num_cfe) as numero", "N", "numero"), out iMaiorNumeroCFe);

                    // A final number above the highest one already logged ends the check with
                    // false.
                    if (iMaiorNumeroCFe > 0 && (lFaixaFinal > iMaiorNumeroCFe))
                    {
                        bSaida = true;
                        return false;
                    }

                    //Haverá casos em que o cliente está com a database populada para uma transmissão de alto volume (+-1000 umm Mil CFe's), logo ignorará a solicitação de validacao de 
                    //numeração
                    if (lFaixaFinal - lFaixaIni > 1000)
                    {
                        bSaida = false;
                        return false;

                    }

                    // Reaching here with a positive maximum means lFaixaFinal is not above it, so
                    // the loop ends and true is returned.
                    if (iMaiorNumeroCFe > 0)
                    {
                        bSaida = true;
                    }
                    else
                    {
                        //Chega aqui se for chamada por TODOS os 99 primeiros cupons 
                        Offset += 1;
                        Mes = Mes.AddMonths(-1);
                    }
                }

                return true;
            }
            catch (Exception)
            {
                // Database errors are re-raised unchanged; this method logs nothing.
                throw;
            }
        }

        /// <summary>
        /// Returns the authorization time for a digits-only access key as an ISO 8601 text with the
        /// local UTC offset, or an empty string. Caixa is set from the rows when a positive value
        /// is found. Only rows dated today count, and each qualifying row overwrites the result of
        /// the one before it.
        /// </summary>
        public static string BuscarDataHoraNF(string sChaveAcesso, ref string Caixa)
        {
            DataTable dt = null;
            string sHoraAutorizacao = "";
            string sNomeTab = "";
            try
            {
                if (sChaveAcesso == "")
                {
                    return "";
                }
                if (!Regex.IsMatch(sChaveAcesso, "^[0-9]+$"))
                {
                    return "";
                }
                // Characters 2–3 and 4–5 of the key are placed in reverse order, so in the NF-e
                // access key layout, where they hold year then month of issue, the table name
                // carries month then year.
                sNomeTab = "wslinear" + sChaveAcesso.Substring(4,2) + sChaveAcesso.Substring(2,2) + "_arqs";
                dt = BaseModel.ExecutaQueryDT("select tipo_arq, data, hora, WsdhRecbto, caixa from " + sNomeTab + " where chaveNFe = '" + sChaveAcesso + "'");

                if (dt != null && dt.Rows.Count != 0)
                {
                    foreach (DataRow dr in dt.Rows)
                    {
                        // The last row with a positive caixa wins; a row with a non-numeric caixa
                        // throws into the outer catch.
                        if (Convert.ToInt32(dr["caixa"]) > 0)
                        {
                            Caixa = dr["caixa"].ToString();
                        }

                        if (dr["tipo_arq"].ToString() != "3") //Quando for Tipo 03 é RV, a data e hora estavam ficando erradas.
                        {
                            if ((Convert.ToDateTime(dr["data"])).ToString("yyyy-MM-dd") == (Convert.ToDateTime(DateTime.Now)).ToString("yyyy-MM-dd"))
                            {
                                try
                                {
                                    // The receipt time is used only when it is not earlier than
                                    // the row's own data plus hora. A hora of 10:15:00 with an
                                    // earlier receipt time gives a time part of 10:15:30.
                                    if (dr["WsdhRecbto"].ToString() != "" && Convert.ToDateTime((Convert.ToDateTime(dr["WsdhRecbto"])).ToString("yyyy-MM-dd HH:mm:ss")) >= Convert.ToDateTime(Convert.ToDateTime(dr["data"]).ToString("yyyy-MM-dd") + " " + Convert.ToDateTime(dr["hora"]).ToString("HH:mm:ss")))
                                    {
                                        // Only the time part is kept, with 30 seconds added, and
                                        // converting it back takes today's date, which matches the
                                        // row because only rows dated today reach here.
                                        sHoraAutorizacao = (Convert.ToDateTime(dr["WsdhRecbto"])).AddSeconds(30).ToString("HH:mm:ss");
                                        sHoraAutorizacao = Convert.ToDateTime(sHoraAutorizacao).ToString("yyyy'-'MM'-'dd'T'HH':'mm':'sszzz");
                                    }
                                    else
                                    {
                                        sHoraAutorizacao = Convert.ToDateTime(dr["data"]).ToString("yyyy-MM-dd") + " " + Convert.ToDateTime(dr["hora"]).AddSeconds(30).ToString("HH:mm:ss");
                                        sHoraAutorizacao = Convert.ToDateTime(sHoraAutorizacao).ToString("yyyy'-'MM'-'dd'T'HH':'mm':'sszzz");
                                    }
                                }
                                catch (Exception)
                                {
                                    // If WsdhRecbto cannot be parsed, the row's own date and time
                                    // plus 30 seconds are used instead.
                                    sHoraAutorizacao = Convert.ToDateTime(dr["data"]).ToString("yyyy-MM-dd") + " " + Convert.ToDateTime(dr["hora"]).AddSeconds(30).ToString("HH:mm:ss");
                                    sHoraAutorizacao = Convert.ToDateTime(sHoraAutorizacao).ToString("yyyy'-'MM'-'dd'T'HH':'mm':'sszzz");
                                    continue;
                                }
                            }
                        }
                    }
                }

                if (dt != null)
                    dt.Dispose();

                return sHoraAutorizacao;
            }
            catch(Exception e)
            {
                // Any error, such as a key shorter than six digits or a missing table, is logged
                // and returns an empty string.
                Util.CriarLog("Erro ao recuperar DataHora da Chave " + sChaveAcesso + "\n\r Erro:" + e.Message, "clsGeral", "BuscarDataHoraNF");
                if (dt != null)
                    dt.Dispose();

                return "";
            }
        }

        ///<summary>
        ///Retorna ID do  Envio do Arquivo, caso tenha sido Enviado
        ///</summary>
        ///<returns> </returns>
        public static double RetornarIDGED(object retEnvioXML)
        {
            double dIdGED;
            try
            {
                dIdGED = Convert.ToDouble(((dynamic)retEnvioXML).content.protocolo);
            }
            catch (Exception)
            {
                try
                {
                    dIdGED = ((dynamic)retEnvioXML).id;
                }
                catch (Exception)
                {
                    dIdGED = -999;
                }
            }
            return dIdGED;
        }

        public static bool IsDate(string date)
        {
            return Util.IsDate(date);
        }

        /// <summary>
        /// Inicia Thread Pool com 10 threads de execução.
        /// </summary>
        /// <returns></returns>
        public static bool InicializarThreadPool()
        {
            try
            {
                int cores = System.Environment.ProcessorCount;
                ThreadPool.SetMaxThreads(cores > 10 ? cores : 10, cores);

                return true;
            }
            catch (Exception e)
            {
                Util.CriarLog("Erro ao Inicializar Thread Pool: " + e.Message + " / " + e.StackTrace, "clsGeral", "InicializarThreadPool", false, true);
                return false;
            }
        }

        /// <summary>
        /// Finaliza processo em execução, utilizado para processos em execução como Jobs do WSLINEAR de envio dos 
        /// arquivos para a SEFAZ e processamento do retorno.
        /// </summary>
        /// <param name="taskname"></param>
        public static void MataProcesso(string taskname)
        {
            try
            {
                System.Diagnostics.Process[] processRunning = System.Diagnostics.Process.GetProcessesByName(taskname.Replace(".exe", ""));
                foreach (System.Diagnostics.Process process in processRunning)
                {
                    process.Kill();
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Validar e inclui o protocolo caso não exista, bem como recoloca o protocolo não encontrado no caso do 
        /// status da consulta do arquivo seja Autorizado.
        /// </summary>
        /// <param name="_status">Status do WS</param>
        /// <param name="_strPathFile">Pass do arquivo XML transmitido.</param>
        /// <param name="_wsrow">Linha contendo as informações da transmissão</param>
        /// <param name="empresa">Empresa contendo certificado digital</param>
        /// <param name="_modelo">modelo do pdv</param>
        /// <returns></returns>
        public static bool ValidarProtocoloAssinaturaXML(WSStatus _status, ref string _strPathFile, WSRow _wsrow, Empresa _empresa, CodigoModelo _modelo = CodigoModelo.NFCe)
        {
            try
            {
                // Without a row there is nothing to rebuild from, so the answer is false.
                if (_wsrow == null)
                    return false;

                if(_empresa==null || Convert.ToInt32(_empresa.Emp_Codigo) == 0)
                {
                    // A missing company, or one with code 0, is loaded from the row's store number
                    // so the routines below get a usable one.
                    _empresa = Empresa.LocalizarPorCodigo(Convert.ToInt32(_wsrow.nLojaNFCe));
                }

                switch (_status)
                {
                    case WSStatus.WSAutorizado: return ValidarProtocoloAssinaturaXML_Autorizacao(ref _strPathFile, _wsrow, _empresa, _modelo);
                    case WSStatus.WSCancelado: return ValidarProtocoloAssinaturaXML_Cancelamento(ref _strPathFile, _wsrow, _empresa, _modelo);
                    case WSStatus.WsInutilizado: return ValidarProtocoloAssinaturaXML_Inutilizacao(ref _strPathFile, _wsrow, _empresa, _modelo);
                    // Statuses other than authorized, cancelled and voided are never repaired and
                    // return false.
                    default: return false;
                }
            }
            catch (Exception e)
            {
                Util.CriarLog("Erro: " + e.Message + " / " + e.StackTrace, "clsGeral", "ValidarProtocoloAssinaturaXML", false, true);
                return false;
            }
        }

        /// <summary>
        /// Returns true when the file already passes both the signature and the protocol checks, or
        /// when the model is NFC_e. Otherwise the tag is rebuilt, and if that works the whole file
        /// is overwritten with the rebuilt XML alone.
        /// </summary>
        private static bool ValidarProtocoloAssinaturaXML_Inutilizacao(ref string _strPathFile, WSRow _wsrow, Empresa empresa, CodigoModelo _modelo = CodigoModelo.NFCe)
        {
            try
            {
                string strObj = "";
                PainelNFCe retorno = new PainelNFCe();
                XmlDocument doc = new XmlDocument();
                doc.PreserveWhitespace = false;
                clsNFCe nfcCancelar = new clsNFCe(new SefazService(Convert.ToInt16(DBHelper.LerNome("parametro", "pr_chave = 'PDV_NFCE_TIPO_AMBIENTE'", "pr_valor", "N")), 65));

                doc.Load(_strPathFile);

                if (Util.VerificarAssinaturaXML(doc, _modelo) && Util.VerificarProtocoloXML(WSStatus.WsInutilizado, doc, _modelo))
                {
                    return true;
                }

                if (_modelo == CodigoModelo.NFC_e)
                {
                    return true;
                }


                //Ainda não existe. Vai recriar
                if (string.IsNullOrEmpty(strObj))
                {
                    clsRecriar.RecriarTagProtocoloXML(WSStatus.WsInutilizado, _wsrow, ref strObj, empresa);
                }

                if (!string.IsNullOrEmpty(strObj))
                {
                    doc.LoadXml(strObj);

                    Util.SalvarXML(doc.InnerXml, _strPathFile);

                    if (retorno != null)
                        retorno = null;

                    if (nfcCancelar != null)
                        nfcCancelar = null;

                    return true;
                }
                else
                {
                    if (retorno != null)
                        retorno = null;

                    if (nfcCancelar != null)
                        nfcCancelar = null;

                    return false;
                }
            }
            catch (Exception e)
            {
                Util.CriarLog("Erro: " + e.Message + " / " + e.StackTrace, "Util", "ValidarProtocoloAssinaturaXML_Inutilizacao", false, true);
                return false;
            }

        }

        /// <summary>
        /// Same early returns as the voided routine. Before rebuilding locally, it asks SEFAZ about
        /// the key and uses the returned cancellation event when the status code is 101. Whatever
        /// XML is found replaces the whole file.
        /// </summary>
        private static bool ValidarProtocoloAssinaturaXML_Cancelamento(ref string _strPathFile, WSRow _wsrow, Empresa empresa, CodigoModelo _modelo = CodigoModelo.NFCe)
        {
            try
            {
                string strObj = "";//Protocolo Localizado do PDV
                object iStatus = null;//Status do protocolo local
                object retTemp = null;//Protocolo Recuperado da Sefaz
                PainelNFCe retorno = new PainelNFCe();
                XmlDocument doc = new XmlDocument();
                doc.PreserveWhitespace = false;
                clsNFCe nfcCancelar = new clsNFCe(new SefazService(Convert.ToInt16(DBHelper.LerNome("parametro", "pr_chave = 'PDV_NFCE_TIPO_AMBIENTE'", "pr_valor", "N")), 65));

                doc.Load(_strPathFile);

                if (Util.VerificarAssinaturaXML(doc, _modelo) && Util.VerificarProtocoloXML(WSStatus.WSCancelado, doc, _modelo))
                {
                    return true;
                }

                if (_modelo == CodigoModelo.NFC_e)
                {
                    return true;
                }

                //Consulta a chave no SefazService 
                retorno.WsConsultarChaveNFCe(_wsrow.nCaixa, _wsrow.nLojaNFCe, _wsrow.StrChaveNFe, ref iStatus, ref retTemp, _wsrow.lNumNFCe, _wsrow.iSerieNFCe, 0, "", 0, 0);
                dynamic consulta = retTemp;

                //Consulta Status da Consulta para ver se foi cancelada
                if (consulta != null && consulta.strRetorno != null && Convert.ToInt16(consulta.strRetorno.cStat) == 101)
                {
                    // The event object is serialized back to XML and its declaration removed so it
                    // can be stored as the file content.
                    strObj = Util.RemoveXMLDeclaration(((System.Xml.XmlDocument)FuncoesNFe.Serializar(consulta.strRetorno.retCancEvento)).InnerXml);
                }

                //Ainda não existe. Vai recriar
                if (string.IsNullOrEmpty(strObj))
                {
                    clsRecriar.RecriarTagProtocoloXML(WSStatus.WSCancelado, _wsrow, ref strObj, empresa);
                }



                if (!string.IsNullOrEmpty(strObj))
                {
                    doc.LoadXml(strObj);

                    Util.SalvarXML(doc.InnerXml, _strPathFile);

                    if (retorno != null)
                        retorno = null;

                    if (nfcCancelar != null)
                        nfcCancelar = null;

                    return true;
                }
                else
                {
                    if (retorno != null)
                        retorno = null;

                    if (nfcCancelar != null)
                        nfcCancelar = null;

                    return false;
                }
            }
            catch (Exception e)
            {
                Util.CriarLog("Erro: " + e.Message + " / " + e.StackTrace, "Util", "ValidarProtocoloAssinaturaXML_Cancelamento", false, true);
                return false;
            }
        }

        /// <summary>
        /// Same early returns as the other routines. A missing protocol comes from the SEFAZ query,
        /// for status codes 100, 150 or 101, or from a local rebuild. The stored document is then
        /// signed again and wrapped with that protocol in an nfeProc root, and the file is
        /// overwritten.
        /// </summary>
        private static bool ValidarProtocoloAssinaturaXML_Autorizacao(ref string _strPathFile, WSRow _wsrow, Empresa empresa, CodigoModelo _modelo = CodigoModelo.NFCe)
        {
            try
            {
                string strRetorno = "";//Protocolo de Autorização
                string strObj = "";//Protocolo Localizado do PDV
                object iStatus = null;//Status do protocolo local
                object retTemp = null;//Protocolo Recuperado da Sefaz
                PainelNFCe retorno = new PainelNFCe();
                XmlDocument doc = new XmlDocument();
                doc.PreserveWhitespace = false;
                clsNFCe nfcTransmissao = new clsNFCe(new SefazService(Convert.ToInt16(DBHelper.LerNome("parametro", "pr_chave = 'PDV_NFCE_TIPO_AMBIENTE'", "pr_valor", "N")), 65));

                if (empresa == null || Convert.ToInt32(empresa.Emp_Codigo) == 0)
                {
                    empresa = Empresa.LocalizarPorCodigo(Convert.ToInt32(_wsrow.nLojaNFCe));
                }

                if (string.IsNullOrEmpty(_wsrow.LayoutNFCe))
                {
                    // Sets a default layout version on the caller's row object itself; the value
                    // becomes the version attribute of the nfeProc root.
                    _wsrow.LayoutNFCe = "4.00";
                }

                doc.Load(_strPathFile);

                if (Util.VerificarAssinaturaXML(doc, _modelo) && Util.VerificarProtocoloXML(WSStatus.WSAutorizado, doc, _modelo))
                {
                    return true;
                }

                if (_modelo == CodigoModelo.NFC_e)
                {
                    return true;
                }


                //Consulta a chave no SefazService 
                retorno.WsConsultarChaveNFCe(_wsrow.nCaixa, _wsrow.nLojaNFCe, _wsrow.StrChaveNFe, ref iStatus, ref retTemp, _wsrow.lNumNFCe, _wsrow.iSerieNFCe, 0, "", 0, 0);
                dynamic consulta = retTemp;

                //Consulta Status da Consulta para ver se foi autorizada
                if (consulta != null && consulta.strRetorno != null && (Convert.ToInt16(consulta.strRetorno.cStat) == 100 || Convert.ToInt16(consulta.strRetorno.cStat) == 150))
                {
                    // For codes 100 and 150 the raw returned XML is taken as is. For 101 the
                    // protocol object is serialized instead; the two checks cannot both match.
                    strObj = consulta.RetXML;
                }

                if (consulta != null && consulta.strRetorno != null && Convert.ToInt16(consulta.strRetorno.cStat) == 101)
                {
                    strObj = Util.RemoveXMLDeclaration(((System.Xml.XmlDocument)FuncoesNFe.Serializar(consulta.strRetorno.protNFe)).InnerXml);
                }

                // Valida a TAG de protocolo
                if (string.IsNullOrEmpty(strObj))
                {
                    clsRecriar.RecriarTagProtocoloXML(WSStatus.WSAutorizado, _wsrow, ref strObj, empresa);
                }

                if (!string.IsNullOrEmpty(strObj))
                {
                    string digval = "";

                    doc.Load(_strPathFile);

                    // Signing writes the signed document into digval, which becomes the body of
                    // the envelope built next.
                    nfcTransmissao.AssinarValidar(doc.InnerXml, ref strRetorno, ref digval, empresa, true, false);

                    doc.LoadXml(digval);
                    // The signed document comes first and the protocol, with its declaration
                    // removed, second inside nfeProc. Invalid protocol text makes LoadXml throw,
                    // which ends in the catch with false.
                    doc.LoadXml("<nfeProc versao=\"" + _wsrow.LayoutNFCe + "\">" + doc.InnerXml + Util.RemoveXMLDefinition(strObj) + "</nfeProc>");
                    strRetorno = doc.InnerXml;

                    // The responsible-technician step runs only when this store's parameter is
                    // positive, and it uses the company's UF to pick the record.
                    if (Convert.ToInt32(DBHelper.LerParametro("PDV_NFCE_NF_E_RESP_TECNICO", true, Convert.ToInt32(_wsrow.nLojaNFCe))) > 0)
                    {
                        EvneNex.Model.NFCe_XML.clsInfRespTecnico.LocalizarRegistro(empresa.UF.ToString()).AnalisarXML(strRetorno, Convert.ToInt32(_wsrow.nLojaNFCe));
                    }

                    doc.LoadXml(strRetorno);
                    Util.SalvarXML(doc.InnerXml, _strPathFile);

                    if (retorno != null)
                        retorno = null;

                    if (nfcTransmissao != null)
                        nfcTransmissao = null;

                    return true;
                }
                else
                {
                    if (retorno != null)
                        retorno = null;

                    if (nfcTransmissao != null)
                        nfcTransmissao = null;

                    return false;
                }
            }
            catch (Exception e)
            {
                // Any failure, including a failed signature or a malformed protocol, is logged and
                // reported as false, leaving the file as it was unless the save had already
                // happened.
                Util.CriarLog("Falha ao validar arquivo Autorizado: " + e.Message + " / " + e.StackTrace, "Util", "ValidarProtocoloAssinaturaXMLAutorizado", false, true);
                return false;
            }
        }
        
        
 
        /// <summary>
        /// Saves the content under nomeArquivo in the store's RX folder and returns true; any
        /// error, including one from building the INI object first, is re-raised.
        /// </summary>
        public static bool EnviarArquivoRX(string conteudoArquivo, string nomeArquivo, int loja)
        {
            try
            {
                
                ArquivoIni objTempIni = new ArquivoIni(string.Format("{0}velrivel.ini", clsGeralBM.RetornaDiretorioBaseINI()));

                Util.SalvarArquivo($@"{Util.GetPathPastaRX(loja)}\{nomeArquivo}", conteudoArquivo);

                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }
    }
}
