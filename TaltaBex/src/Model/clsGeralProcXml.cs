/*
 * Collects static helpers for number and text formatting, a version check, an INI lookup, a daily
 * text log and the DDL for a set of per-document tables. The helpers are mostly independent:
 * ValidarVersaoXML relies on Right, ExtraiNome on Asc, and CriarLog on Repete for its indentation.
 * The table methods run in a fixed order: the main table, then its trib companion, then an
 * optional pis companion, and finally CriarTabelaRTC for a name derived from the main one. Several
 * methods catch every exception and return 0 or an empty string, while the small conversion
 * helpers let exceptions reach the caller.
 */
using System;
using System.Reflection;
using System.IO;
using System.Runtime.InteropServices;
using Microsoft.CSharp.RuntimeBinder;
using System.Threading.Tasks;
using EvneNex.DB;

using EvneNex.Model;

namespace TaltaBex.Model
{
    /// <summary>
    /// The class is static and has no fields, so it keeps no state between calls. Left, Right and
    /// Repete are extension methods, so they can be called as "text".Right(1) or ' '.Repete(24)
    /// wherever this namespace is imported.
    /// </summary>
    public static class clsGeralProcXml
    {

        //******************************************************************
        // buscar a vergem SEFR dos arquivos XML
        //******************************************************************
        public static int ValidarVersaoXML(string VersaoXML)
        {
            // Returns 1 only when the major version is 11 or at least 19, the text has a '_' and
            // its last character is '1', and the first two dot-separated parts (the second one up
            // to any '_') parse as integers.
            // Every other case, including null or malformed input, returns 0.
            int subVersion = 0;
            int Versao = 0;
            int functionReturnValue = 0;
            string[] arrVersao;
            try
            {
                if (VersaoXML.Contains("_"))
                {
                    // Right(1) takes the last character. If that character is not a digit, ToInt32
                    // throws and the catch returns 0. Without an underscore, subVersion stays 0,
                    // so such versions can never pass.
                    subVersion = Convert.ToInt32(VersaoXML.Right(1));

                }
                arrVersao = VersaoXML.Split('.');
                // Split on '.' puts the major part first. For "19.00_1", arrVersao is ["19",
                // "00_1"], so Versao becomes 19.
                Versao = Convert.ToInt32(arrVersao[0]);
                // The result is discarded, but the call still requires the second part, up to any
                // '_', to be numeric. A version with no '.' fails here and returns 0.
                Convert.ToInt32(arrVersao[1].Split('_')[0]);

                // Continuing the example, 19 passes this test and subVersion 1 gives 1. "18.00_1"
                // fails this test and returns 0, and "11.00_2" passes it but returns 0 at the
                // inner test.
                if ((Versao == 11 || Versao >= 19))
                {
                    if (subVersion == 1)
                    {
                        functionReturnValue = 1;
                    }
                    else
                    {
                        functionReturnValue = 0;
                    }
                }
                else
                {
                    functionReturnValue = 0;
                }

                return functionReturnValue;

            }
            catch (Exception)
            {
                return 0;
            }


        }

        //******************************************************************
        // converte umn valor para double
        //******************************************************************
        public static double Moeda(double Valor, int Casas = 2)
        {

            try
            {
                return Convert.ToDouble(string.Format("{0:N" + Casas.ToString() + "}", Valor));
            }
            catch (Exception)
            {
                // Any formatting or parsing failure yields 0, which cannot be told apart from a
                // genuine zero result.
                return 0;
            }

        }

        //******************************************************************
        // converte um valor para decimal
        //******************************************************************
        public static decimal Moeda(decimal Valor, int Casas = 2)
        {

            try
            {
                // Uses the same text round trip as the double overload. For example, 1234.567m
                // with Casas 2 becomes 1234.57m, whichever separators the current culture uses.
                return Convert.ToDecimal(string.Format("{0:N" + Casas.ToString() + "}", Valor));
            }
            catch (Exception)
            {
                return 0;
            }

        }

        //******************************************************************
        // converte um codigo para Caracter
        //******************************************************************
        public static char Chr(int codigo)
        {
            // Casts the number straight to a UTF-16 code unit with no range check; 65 gives 'A'.
            return (char)codigo;
        }

        //******************************************************************
        // convert um caracter para código ASCII
        //******************************************************************
        public static int Asc(string letra)
        {
            // Convert.ToChar accepts only a string of exactly one character and throws otherwise,
            // including for null, so Asc("AB") raises an exception. The returned char widens
            // implicitly to its code, so "A" gives 65.
            return Convert.ToChar(letra);
        }

        //******************************************************************
        //  Extrai somente o nome do arquivo de um caminho
        //******************************************************************
        public static string ExtraiNome(string SpecIn)
        {
            int ind;
            string R;

            // R stays empty when no backslash is found, so a bare file name or an empty string
            // returns "" rather than the input. A null path throws on Length.
            R = "";
            // Scans from the end towards the start, testing the character just before position
            // ind. The first backslash found stops the scan, and everything after it is returned.
            // For @"C:\dir\file.xml" the backslash at index 6 gives ind 7, and the result is
            // "file.xml".
            for (ind = (SpecIn.Length - 1); ind >= 1; ind += -1)
            {
                if (Asc(SpecIn.Substring(ind - 1, 1)) == Asc(@"\"))
                {
                    R = SpecIn.Substring(ind);
                    break;

                }

            }
            return R;


        }

        //******************************************************************
        //  repete um caracter N vezes
        //******************************************************************
        public static string Repete(this char c, int count)
        {
            // A negative count makes the string constructor throw, and zero returns an empty
            // string.
            return new string(c, count);
        }

        //*****************************************************************
        //  Buscar o valor desejado do aquivo INI
        //*****************************************************************
        public static string ParametroINI(string Sessao, string Chave, string ValorDefault = "")
        {
            try
            {
                EvneNex.Model.clsGeralBM.RetornaDiretorioBase();
                ArquivoIni INI;
                // The file name velrivel.ini is appended directly to the directory from
                // RetornaDiretorioBaseINI, with no separator inserted between them.
                INI = new ArquivoIni(string.Format(@"{0}velrivel.ini", EvneNex.Model.clsGeralBM.RetornaDiretorioBaseINI()));
                // When KeyExists reports the key missing, the default is written before the read.
                // The first lookup of a key therefore also stores it in the file with that
                // default.
                if ((INI.KeyExists(Chave, Sessao) == false))
                {
                    INI.Write(Chave, ValorDefault, Sessao);

                }
                return INI.Read(Chave, Sessao, ValorDefault);
            }
            catch (Exception)
            {
                // Any exception from the INI access returns an empty string, not ValorDefault.
                return "";
            }


        }

        //*****************************************************************
        // Converte um texto para um padrão numerico
        //*****************************************************************
        public static string gVgPt(string Entrada, bool Invert = false)
        {
            // Only empty text and the exact literal "0.00" map to "", so "0,00" or "0" is still
            // converted. A null argument passes both tests and then throws on Replace.
            if ((Entrada == "" || Entrada == "0.00"))
            {
                return "";
            }
            if ((Invert == true))
            {
                // Invert handles comma-grouped, dot-decimal text. For "1,234.56" the commas are
                // removed first and the dot then becomes a comma, giving "1234,56".
                return Entrada.Replace(",", "").Replace(".", ",");
            }
            else
            {
                // The default direction is the reverse: "1.234,56" drops its dots to "1234,56",
                // and the comma then becomes a dot, giving "1234.56". The order matters, because
                // turning the comma into a dot first would let the dot removal delete the decimal
                // point too.
                return Entrada.Replace(".", "").Replace(",", ".");
            }

        }

        //*****************************************************************
        // Converte um valor para decimal
        //*****************************************************************
        public static decimal gVgPt(decimal Entrada, bool Invert = false)
        {
            string valor;
            // The value goes through its current-culture text, gets the same separator swap as the
            // string overload, and is parsed back with the current culture. The outcome therefore
            // depends on that culture in both conversions, and parse failures reach the caller
            // uncaught.
            valor = Convert.ToString(Entrada);
            if ((Invert == true))
            {
                valor.Replace(",", "");
                Entrada = Convert.ToDecimal(valor.Replace(".", ","));
                return Entrada;
            }
            else
            {
                Entrada = Convert.ToDecimal(valor.Replace(".", "").Replace(",", "."));
                return Entrada;
            }

        }

        //*****************************************************************
        //Converte um valor para double
        //*****************************************************************
        public static double gVgPt(double Entrada, bool Invert = true)
        {

            string valor;
            // Unlike the other two overloads, Invert defaults to true here, so a call without the
            // flag takes the comma-as-decimal branch. Text conversion in both directions uses the
            // current culture, as in the decimal overload.
            valor = Convert.ToString(Entrada);
            if ((Invert == true))
            {
                valor.Replace(",", "");
                Entrada = Convert.ToDouble(valor.Replace(".", ","));
                return Entrada;
            }
            else
            {
                Entrada = Convert.ToDouble(valor.Replace(".", "").Replace(",", "."));
                return Entrada;
            }

        }
        //*****************************************************************
        //retorna o valor Zero caso esteja nulo, ou não, um valor caso explicitado 
        // necessário para saber se o dado retornado é numério ou String
        //*****************************************************************
        public static dynamic VerficaNulo(dynamic Valor, string TipoRetorno = "N")
        {
            // Both a C# null and DBNull.Value, the form in which database rows report an empty
            // column, count as missing.
            if ((Valor == null || Valor is DBNull))
            {
                // The numeric default is an int 0, whatever numeric type the value would otherwise
                // have had. Any TipoRetorno other than "N" or "n" gives an empty string. A null
                // TipoRetorno throws on ToUpper, but only when Valor is missing.
                if ((TipoRetorno.ToUpper() == "N"))
                {
                    return 0;
                }

                return "";

            }
            else
            {
                // Present values are returned unchanged, and dynamic carries their runtime type
                // through to the caller.
                return Valor;
            }

        }

        //*****************************************************************
        // Formata o texto, conforme as regras passadas
        // Texto -> texto para ser formatado
        // Caracter -> caracter que prenchera o texto
        // Posicao -> posição do caracter, || direita ou esquerda
        // Tamanho -> tamanho que o texto ficara depois de formatado
        // opcionais Maiúsculo, removeCaracter
        //*****************************************************************
        public static string fFormata(string Texto, char Caracter, string Posicao, int Tamanho, bool Maiusculo = false, bool RemoverCaracter = false)
        {
            try
            {
                // Removing ',' and '.' before padding leaves only the digits of a formatted
                // number, so "12,50" becomes "1250".
                if ((RemoverCaracter))
                {
                    Texto = Texto.Replace(",", string.Empty);
                    Texto = Texto.Replace(".", string.Empty);

                }

                if ((Maiusculo))
                {
                    Texto = Texto.ToUpper();

                }
                // "D" pads on the right, leaving the text left-aligned, and "E" pads on the left;
                // both checks ignore case. For example, "1250" with '0', "E" and 8 gives
                // "00001250".
                if ((Posicao.ToUpper() == "D"))
                {
                    // PadRight and PadLeft never shorten text, so text longer than Tamanho is
                    // returned whole.
                    return Texto.PadRight(Tamanho, Caracter);

                }
                else if ((Posicao.ToUpper() == "E"))
                {
                    return Texto.PadLeft(Tamanho, Caracter);
                }
                // Any other Posicao returns an empty string rather than the unpadded text.
                return "";

            }
            catch (Exception)
            {
                // A null Texto or Posicao, or a negative Tamanho, throws inside the block and ends
                // here with an empty string.
                return "";
            }

        }

        //*****************************************************************
        // Retorna os primeiros caracteres do texto
        //*****************************************************************
        public static string Left(this string sValue, int iMaxLength)
        {
            // Null, empty and whitespace-only text all give "". So "   ".Left(2) is "", while
            // Right would keep the spaces.
            if (string.IsNullOrEmpty(sValue))
            {
                sValue = string.Empty;
            }
            else if (string.IsNullOrWhiteSpace(sValue))
            {
                sValue = string.Empty;
            }
            else if (sValue.Length >= iMaxLength)
            {
                // Text at least iMaxLength long is cut to its first iMaxLength characters, so
                // "ABCDEF".Left(3) is "ABC". Shorter text comes back unchanged, and a negative
                // iMaxLength makes Substring throw.
                sValue = sValue.Substring(0, iMaxLength);
            }
            return sValue;
        }

        //*****************************************************************
        // Retorna os últimos caracteres do texto
        //*****************************************************************
        public static string Right(this string sValue, int iMaxLength)
        {
            if (string.IsNullOrEmpty(sValue))
            {
                sValue = string.Empty;
            }
            else if (sValue.Length > iMaxLength)
            {
                // Keeps the last iMaxLength characters, so "ABCDEF".Right(2) is "EF". Text no
                // longer than iMaxLength is returned as is, whitespace included. A zero length
                // gives "", and a negative one makes Substring throw.
                sValue = sValue.Substring(sValue.Length - iMaxLength, iMaxLength);
            }
            return sValue;
        }

        //*****************************************************************
        // Gera Logs, se caso não passar o path do caminho, irá usar com base as configuracoes
        //*****************************************************************
        public static void CriarLog(string texto, string Classe = "", string Metodo = "", bool Principal = false, bool TrataErro = false, bool Rejeicao = false)
        {
            try
            {       
                // Efetua a gravação
                string Linha;
                // Empty text writes nothing. Null is not equal to "", so it continues: it throws
                // on ToUpper for principal entries and is written as-is otherwise. Principal
                // entries become a header with no timestamp, placed after a blank line and
                // indented by 24 spaces and a tab. The header is marked ">>>> " and upper-cased.
                // Other entries start with the current date and time and are wrapped in "< " and "
                // >". In both forms, Classe and Metodo appear only when they are not empty.
                if ((texto != ""))
                {
                    // Log ira identificar o método
                    if ((Principal == true))
                    {
                        // Valida se esta passando metodo e classe juntos
                        if ((Classe != "" && Metodo != ""))
                        {
                            // Gerar log do metodo principal
                            texto = "\n\n" + ' '.Repete(24) + "\t>>>> " + Classe + " " + Metodo + " - " + texto.ToUpper();
                        }
                        else if ((Classe != "" && Metodo == ""))
                        {
                            // gerar log da Classe principal
                            texto = "\n\n" + ' '.Repete(24) + "\t>>>> " + Classe + " - " + texto.ToUpper();
                        }
                        else if ((Classe == "" && Metodo != ""))
                        {
                            // Gerar log do metodo Principal
                            texto = "\n\n" + ' '.Repete(24) + "\t>>>> " + Metodo + " - " + texto.ToUpper();
                        }
                        else
                        {
                            // Gerar log do metodo Principal
                            texto = "\n\n" + ' '.Repete(24) + "\t>>>> " + texto.ToUpper();
                        }

                    }
                    else
                    {
                        // Valida se esta passando metodo e classe juntos
                        if ((Classe != "" && Metodo != ""))
                        {
                            // Gerar log do metodo 
                            texto = DateTime.Now.ToString() + ' '.Repete(3) + "\t< " + Classe + " " + Metodo + " - " + texto + " >";
                        }
                        else if ((Classe != "" && Metodo == ""))
                        {
                            // Gerar log do classe 
                            texto = DateTime.Now.ToString() + ' '.Repete(3) + "\t< " + Classe + " - " + texto + " >";
                        }
                        else if ((Classe == "" && Metodo != ""))
                        {
                            // Gerar log do metodo 
                            texto = DateTime.Now.ToString() + ' '.Repete(3) + "\t< " + Metodo + " - " + texto + " >";
                        }
                        else
                        {
                            // Gerar log do metodo 
                            texto = DateTime.Now.ToString() + ' '.Repete(3) + "\t< " + texto + " >";
                        }

                    }

                    // A rejection entry keeps the formatted line and then adds a banner, a second
                    // timestamped copy of that line and a closing rule, so the text appears twice.
                    if ((Rejeicao))
                    {
                        Linha = texto;
                        texto = texto + "\n" + ' '.Repete(24) + "\t---------------------- - ***REJEICAO * **---------------------------\n";
                        texto = texto + DateTime.Now.ToString() + ' '.Repete(3) + "\t" + ' '.Repete(3) + Linha + "\n";
                        texto = texto + ' '.Repete(24) + "\t---------------------------------------------------------------\n";

                    }
                    // The error block replaces the text and places the earlier result inside it.
                    // Because this step runs after the rejection step, an entry with both flags
                    // shows the whole rejection block inside the error banners.
                    if ((TrataErro))
                    {
                        Linha = texto;
                        texto = "\n" + ' '.Repete(24) + "\t-----------------------***  ERRO ***---------------------------\n";
                        texto = texto + DateTime.Now.ToString() + ' '.Repete(3) + "\t" + ' '.Repete(3) + Linha + "\n";
                        texto = texto + ' '.Repete(24) + "\t---------------------------------------------------------------\n";

                    }

                    string Arquivo;

                    // Efetua a gravacao
                    Arquivo = EvneNex.Util.BuscarCaminhoLogsBase() + @"Logs\" + DateTime.Now.Year.ToString("0000") + @"\" + DateTime.Now.Month.ToString("00") + @"\" + DateTime.Now.Day.ToString("00");
                    if ((Directory.Exists(Arquivo) == false))
                    {
                        Directory.CreateDirectory(Arquivo);

                    }

                    // The file name repeats the date from ToShortDateString, whose pattern follows
                    // the current culture. Only '/' is replaced, since it would otherwise split
                    // the name into folders.
                    string NomeArquivo = @"\LinearProcessamento" + DateTime.Now.ToShortDateString().Replace('/', '-') + ".log";
                    if ((File.Exists(Arquivo + NomeArquivo) == false))
                    {
                        // Creating and closing the empty file first means the append writer below
                        // opens a file that already exists.
                        File.CreateText(Arquivo + NomeArquivo).Close();

                    }


                    StreamWriter arquivoEscrita;
                    // The writer opens in append mode and is closed after the single line, so
                    // every call reopens the file.
                    arquivoEscrita = new StreamWriter(Arquivo + NomeArquivo, true);
                    arquivoEscrita.WriteLine(texto);
                    arquivoEscrita.Close();
                }
            }
            catch (Exception ex)
            {

                // A failure while logging is recorded on a background task, so the caller returns
                // at once and never sees the exception. The task writes ErroGeracaoLog.log, a
                // relative path resolved against the current directory. It reads the whole file
                // and rewrites it with the new entry added. By then texto holds the message as
                // formatted up to the point of failure.
                Task.Run(() =>
                {
                    string path = "ErroGeracaoLog.log";
                    string texto_err = "";

                    try
                    {
                        try
                        {
                            // If the read fails, texto_err stays empty, and the rewrite then keeps
                            // only the new entry.
                            if (File.Exists(path))
                                texto_err = File.ReadAllText(path);
                        }
                        catch(Exception)
                        { }

                        // If writing the file fails, the outer catch swallows the error, so
                        // nothing escapes from the task.
                        File.WriteAllText(path, texto_err + "\nErro ao gerar log LinearProcessamento: " + ex.Message + " Stack: " + ex.StackTrace + "\n-- Mensagem Origem: " + texto);

                    }
                    catch (Exception)
                    {
                        
                    }
                });
            }

        }


        //*********************************************************************************************
        //*********************************************************************************************
        public static void CriarTabelasLog(int iTabPis, int filial, string sTabCFe)
        {

            // Each step checks TabelaExiste first, so on a database that already has every table,
            // only the column checks can make changes. Any exception stops the remaining steps and
            // is handled once in the catch below.
            try
            {
                // TABELA DE CFE
                if (BaseModel.TabelaExiste(sTabCFe) == false)
                {

                    // The key (num_cfe, caixa, serie) allows one row per document number, caixa
                    // and series. The storage engine comes from EvneNex.Repositorio.Ini.Engine.
                    BaseModel.ExecutaQuery(
                        "create table if not exists " + sTabCFe +
                        " (caixa varchar(3) not null default '', " +
                        "  num_cfe int(9) not null default 0, " +
                        "  dt_doc date," +
                        "  serie varchar(3) not null default '', " +
                        "  cod_mod varchar(2) not null default '', " +
                        "  cod_sit varchar(2) not null default '', " +
                        "  vl_cfe decimal(16,3) not null default 0, " +
                        "  vl_pis decimal(16,3) not null default 0, " +
                        "  vl_cofins decimal(16,3) not null default 0, " +
                        "  cnpj_cpf varchar(15) not null default '', " +
                        "  nr_sat varchar(9) not null default '', " +
                        "  chv_cfe varchar(44) not null default '', " +
                        "  vl_desc decimal(16,3) not null default 0, " +
                        "  vl_merc decimal(16,3) not null default 0, " +
                        "  vl_out_da decimal(16,3) not null default 0, " +
                        "  vl_icms decimal(16,3) not null default 0, " +
                        "  vl_pis_st decimal(16,3) not null default 0, " +
                        "  vl_cofins_st decimal(16,3) not null default 0, " +
                        "  indpag smallint(1) not null default 0, " +
                        "  bc_icms decimal(16,3) not null default 0, " +
                        "  rv varchar(6) not null default '', " +
                        "  dt_mov date,vl_fcp decimal(16, 3) not null default 0, nfe_devol int(1) not null default 0,vl_frete decimal(16,3) not null default 0, " +
                        "  bc_ibscbs decimal(16,3) not null default 0, " +  
                        "  vl_ibsuf decimal(16,3) not null default 0, " +
                        "  vl_ibsmun decimal(16,3) not null default 0, " +
                        "  vl_ibs decimal(16,3) not null default 0, " +
                        "  vl_cbs decimal(16,3) not null default 0, " +
                        "  vl_tot_cfe decimal(16,3) not null default 0, " +
                        "  primary key (num_cfe, caixa, serie)) engine=" + EvneNex.Repositorio.Ini.Engine
                        );

                    // ALTERAÇÃO EM 14/04/2025 ADERÊNCIA PARA MULTIPLOS MODELOS
                    EvneNex.Util.CriarChavePrimaria(sTabCFe , "num_cfe, caixa, serie", "num_cfe");
                    // These index and key calls sit in the creation branch, so they are never made
                    // for a table that already existed.
                    EvneNex.Util.CriarIndex(sTabCFe, "caixa,num_cfe,dt_doc,serie", "idx_lc01");
                    EvneNex.Util.CriarIndex(sTabCFe, "caixa,num_cfe,dt_doc,serie,cod_sit", "idx_lc02");
                    EvneNex.Util.CriarIndex(sTabCFe, "caixa", "idx_lc03");
                    EvneNex.Util.CriarIndex(sTabCFe, "caixa,dt_doc,rv", "idx_lc04");
                    EvneNex.Util.CriarIndex(sTabCFe, "caixa,num_cfe,serie", "idx_lc05");
                    EvneNex.Util.CriarIndex(sTabCFe, "dt_doc", "idx_opx_dt_doc");
                    EvneNex.Util.CriarIndex(sTabCFe, "serie", "idx_opx_serie");
                    EvneNex.Util.CriarIndex(sTabCFe, "num_cfe", "idx_opx_num_cfe");
                }
                else
                {
                    //CAMPOS DE AJUSTE PARA REFORMA TRIBUTARIA - 2026
                    if (BaseModel.CampoExistente(sTabCFe,"bc_ibscbs") == false)                                                   
                       BaseModel.ExecutaQuery("alter table " + sTabCFe + " add column bc_ibscbs decimal(16,3) not null default 0");                    
                    // Like bc_ibscbs above, each of these columns is added with default 0 only
                    // when CampoExistente reports it missing. This brings older tables to the
                    // layout of the CREATE above, and repeated calls add nothing.
                    if (BaseModel.CampoExistente(sTabCFe, "vl_ibsuf") == false)                                                   
                        BaseModel.ExecutaQuery("alter table " + sTabCFe + " add column vl_ibsuf decimal(16,3) not null default 0");                    
                    if (BaseModel.CampoExistente(sTabCFe, "vl_ibsmun") == false)                                                   
                        BaseModel.ExecutaQuery("alter table " + sTabCFe + " add column vl_ibsmun decimal(16,3) not null default 0");                    
                    if (BaseModel.CampoExistente(sTabCFe, "vl_ibs") == false)                                                   
                        BaseModel.ExecutaQuery("alter table " + sTabCFe + " add column vl_ibs decimal(16,3) not null default 0");                    
                    if (BaseModel.CampoExistente(sTabCFe, "vl_cbs") == false)                                                   
                        BaseModel.ExecutaQuery("alter table " + sTabCFe + " add column vl_cbs decimal(16,3) not null default 0");                    
                    if (BaseModel.CampoExistente(sTabCFe, "vl_tot_cfe") == false)
                        BaseModel.ExecutaQuery("alter table " + sTabCFe + " add column vl_tot_cfe decimal(16,3) not null default 0");
                }


                // The trib table is checked independently of the main table, so a database that
                // has only the main table still gets it. Its key (chv_cfe, item) allows one row
                // per item of each chv_cfe, and index1 repeats the main table's document columns.
                if (BaseModel.TabelaExiste(sTabCFe + "trib") == false)
                {

                    BaseModel.ExecutaQuery(
                        "create table if not exists " + sTabCFe + "trib" +
                        " (caixa varchar(3) not null default '', " +
                        "  num_cfe int(9) not null default 0, " +
                        "  dt_doc date," +
                        "  serie varchar(3) not null default '', " +
                        "  cst_icms varchar(3) not null default '', " +
                        "  cfop varchar(4) not null default '', " +
                        "  aliq_icms decimal (16,3) not null default 0, " +
                        "  vl_opr decimal (16,3) not null default 0, " +
                        "  vl_bc_icms decimal (16,3) not null default 0, " +
                        "  vl_icms decimal (16,3) not null default 0," +
                        "  vl_fcp decimal(16, 3) not null default 0, aliq_fcp decimal(16,3) not null default 0" +
                        ", codprod int(10) not null default 0, um varchar(3) not null default '', item int(3) not null default 0, quant decimal(16,3) not null default 0" +
                        ", rv varchar(6) not null default '', chv_cfe varchar(44) not null default '', vl_frete decimal(16,3) not null default 0" +
                        ", PRIMARY KEY(chv_cfe, item)" +
                        ", index index1 (caixa, num_cfe, dt_doc, serie)) engine=" + EvneNex.Repositorio.Ini.Engine
                        );

                    // ALTERAÇÃO EM 14/04/2025 ADERÊNCIA PARA MULTIPLOS MODELOS
                    EvneNex.Util.CriarIndex(sTabCFe + "trib", "rv", "idx_rv");
                    EvneNex.Util.CriarIndex(sTabCFe + "trib", "chv_cfe", "idx_chv_cfe");
                    EvneNex.Util.CriarChavePrimaria(sTabCFe + "trib", "chv_cfe", "chv_cfe, item");
                }




                //*******************************************************
                //TABELA DE PIS E COFINS
                //*******************************************************
                if ((iTabPis == 1 && BaseModel.TabelaExiste(sTabCFe + "pis") == false))
                {

                    // The pis table is created only when iTabPis is exactly 1; any other value
                    // skips it, and an existing table is left unchanged. The aliq_pis and
                    // aliq_cofins columns keep five decimals, while the amount columns keep three.
                    BaseModel.ExecutaQuery(
                        "create table if not exists " + sTabCFe + "pis" +
                        " (caixa varchar(3) not null default '', " +
                        "  num_cfe int(9) not null default 0, " +
                        "  dt_doc date, " +
                        "  serie varchar(3) not null default '', " +
                        "  item int(3) not null default 0, " +
                        "  es1_cod int(10) not null default 0, " +
                        "  es1_piscofins smallint(3) not null default 0, " +
                        "  cst_pis varchar(3) not null default '', " +
                        "  cfop varchar(4) not null default '', " +
                        "  vl_opr decimal (16,3) not null default 0, " +
                        "  vl_desc decimal (16,3) not null default 0, " +
                        "  vl_bc decimal (16,3) not null default 0, " +
                        "  aliq_pis decimal (16,5) not null default 0, " +
                        "  vl_pis decimal (16,3) not null default 0, " +
                        "  aliq_cofins decimal (16,5) not null default 0, " +
                        "  vl_cofins decimal (16,3) not null default 0, " +
                        "  natrec varchar(3) not null default '', " +
                        "  es1_tributacao varchar(3) not null default '', " +
                        "  vl_icms decimal(16,3) not null default 0, " +
                        "  rv varchar(6) not null default '', " +
                        "  chv_cfe varchar(44) not null default '', vl_frete decimal(16,3) not null default 0" +
                        ", PRIMARY KEY(chv_cfe, item)" +
                        ", index index1(caixa, num_cfe, dt_doc, serie)" +
                        ", index index2(es1_cod)" +
                        ") engine=" + EvneNex.Repositorio.Ini.Engine);

                    // ALTERAÇÃO EM 14/04/2025 ADERÊNCIA PARA MULTIPLOS MODELOS
                    EvneNex.Util.CriarIndex(sTabCFe + "pis", "rv", "idx_rv");
                    EvneNex.Util.CriarIndex(sTabCFe + "pis", "chv_cfe", "idx_chv_cfe");
                    EvneNex.Util.CriarChavePrimaria(sTabCFe + "pis", "chv_cfe", "chv_cfe, item");


                }

                //CRIA AS TABELAS DO RATEIO DE CENTRO DE CUSTO PARA A ESTOQUE SAÍDA                                                
                string sTabRtc = sTabCFe.Substring(0, 13) + "rtc";
                // The rtc name is the first 13 characters of sTabCFe plus "rtc", so main tables
                // sharing those characters share one rtc table. A name shorter than 13 characters
                // makes Substring throw, and the catch logs it. This call runs whatever iTabPis
                // is.
                CriarTabelaRTC(filial, sTabRtc);
            }
            catch (Exception ex)
            {
                // Errors go through EvneNex.Util.CriarLog, not the CriarLog in this class. They
                // are then passed to VerificaErroCorrompimento with Marshal.GetExceptionCode() and
                // the table name.
                EvneNex.Util.CriarLog("Erro ao CriarTabela: " + ex.Message + " / " + ex.StackTrace, "ProcessamentosNFCe", nameof(CriarTabelasLog));
                EvneNex.Util.VerificaErroCorrompimento(ex.Message, Marshal.GetExceptionCode(), "", sTabCFe);
            }
        }

        public static void CriarTabelaRTC(int filial, string sTabRtc)
        {
            try
            {
                // The table is created only when missing. Unlike the main table in
                // CriarTabelasLog, an existing rtc table gets no column checks.
                if (BaseModel.TabelaExiste(sTabRtc) == false)
                {

                    // Rows are keyed per item of each document by (caixa, num_nfce, serie, item).
                    // The gtin, cest and ncm indexes are created with the table, and the helper
                    // calls below add the rest.
                    BaseModel.ExecutaQuery("create table if not exists " + sTabRtc + " (caixa varchar(3) not null default '', num_nfce int(9) not null default 0" +
                        ", rv varchar(6) not null default '', " +
                        "dt_doc date, serie varchar(3) not null default '', es1_cod int(10) not null default 0, um varchar(3) not null default '', " +
                        "item int(3) not null default 0, quant decimal(16,3) not null default 0, gtin varchar(14) not null default '', cest varchar(7) not null default '', " +
                        "ncm varchar(8) not null default '', v_item decimal(16,3) not null default 0, cfop varchar(4) not null default '', cst_IBSCBS varchar(10) not null default '', " +
                        "cClassiTrib varchar(20) not null default '', aliq_red_ibs decimal(16,5) not null default 0, aliq_efetiva_ibs decimal(16,5) not null default 0, aliq_red_cbs decimal(16,5) not null default 0, aliq_efetiva_cbs decimal(16,5) not null default 0, " +
                        "vl_prod decimal(16,3) not null default 0, bc_IBSCBS decimal(16,3) not null default 0, " +
                        "aliq_IBSUF decimal(16,5) not null default 0, vl_IBSUF decimal(16,3) not null default 0, aliq_IBSMun decimal(16,5) not null default 0, vl_IBSMun decimal(16,3) not null default 0, vl_IBS decimal(16,3) not null default 0, Aliq_CBS decimal(16,5) not null default 0, vl_CBS decimal(16,3) not null default 0, vl_frete decimal(16,3) not null default 0, vl_outras decimal(16,3) not null default 0" +
                        ", PRIMARY KEY (caixa, num_nfce, serie, item), " +
                        "index index1 (caixa, num_nfce, dt_doc, serie), " + "index idx_rtc_gtin (gtin), index idx_rtc_cest (cest), index idx_rtc_ncm (ncm)) engine=" + EvneNex.Repositorio.Ini.Engine);

                    EvneNex.Util.CriarIndex(sTabRtc, "rv", "idx_rtc_rv");
                    EvneNex.Util.CriarIndex(sTabRtc, "cfop", "idx_rtc_cfop");
                    EvneNex.Util.CriarIndex(sTabRtc, "es1_cod", "idx_rtc_es1");
                    EvneNex.Util.CriarIndex(sTabRtc, "dt_doc", "idx_rtc_dt_doc");
                    EvneNex.Util.CriarIndex(sTabRtc, "num_nfce,serie", "idx_rtc_doc");
                    EvneNex.Util.CriarChavePrimaria(sTabRtc, "caixa,num_nfce,serie,item", "caixa,num_nfce,serie,item");
                }
            }
            catch (Exception ex)
            {
                // Failures are first passed to DBHelper.TrataErroLog with the current method, then
                // logged and checked like those in CriarTabelasLog. Because the exception is
                // caught here, it never reaches CriarTabelasLog's own catch.
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                EvneNex.Util.CriarLog("Erro ao criar tabela RTC: " + ex.Message + " / " + ex.StackTrace, "ProcessamentosNFCe", nameof(CriarTabelaRTC));
                EvneNex.Util.VerificaErroCorrompimento(ex.Message, Marshal.GetExceptionCode(), "", sTabRtc);
            }
        }

    }
}
