/*
 * Receives a file posted as JSON with its name, store, box, content and type, and first checks
 * that it belongs to the store it claims. Then it writes the file to a folder chosen by its type.
 * XML_CONT and XML_PEND files are saved under a per-store folder and handed to Transportador on a
 * thread-pool thread. For pending cancellation files, a record is first stored through
 * wsLinear_CancPend. ARQ_TRANS files are only written to the folder named in the ini file. The
 * answer is the string "OK" or "ERRO", and errors are logged, not rethrown.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net.Http;
using System.Threading;
using System.Web.Http;
using System.Xml;
using DorveTo.Model;
using EvneNex;
using EvneNex.DB;
using EvneNex.Model;
using EvneNex.Model.NFCe_XML;

namespace DorveTo.Controllers
{
    public class TranspFileAsJSonController : ApiController
    {
        private XmlDocument xmlDoc;
        private object retEnvioXML;

        /// <summary>
        /// Joins a directory and a file name with a backslash. It first rejects a name that is
        /// null, empty, "." or "..", or that holds any character from Path.GetInvalidFileNameChars,
        /// which includes path separators. The result therefore names a file directly inside
        /// diretorio; for example ("D:\\X\\LJ007", "a.xml.003") gives "D:\\X\\LJ007\\a.xml.003".
        /// The ArgumentException reaches the caller's catch, which answers ERRO.
        /// </summary>
        private static string MontarCaminhoArquivo(string diretorio, string nomeArquivo)
        {
            if (string.IsNullOrEmpty(nomeArquivo) || nomeArquivo == "." || nomeArquivo == ".." ||
                nomeArquivo.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0)
            {
                throw new ArgumentException("Nome de arquivo inválido: " + nomeArquivo);
            }

            return string.Format(@"{0}\{1}", diretorio, nomeArquivo);
        }

        /// <summary>
        /// The request is answered as soon as the file is saved and queued, so a successful answer
        /// does not mean the file has been processed.
        /// </summary>
        [HttpPost, AcceptVerbs("POST")]
        public string Upload([FromBody]DadosArquivo Arquivo)
        {
            try
            {
                // "velrivel.ini" is appended straight onto RetornaDiretorioBaseINI with no
                // separator, so that value has to end with its own separator.
                string path = string.Format(@"{0}velrivel.ini", clsGeralBM.RetornaDiretorioBaseINI());
                string diretorio = "";
                ArquivoIni arquivoIni = new ArquivoIni(path);

                Empresa emp = new Empresa();

                try
                {

                    // The store is looked up by the numeric Loja code and, failing that, by the 14
                    // characters starting at index 9 of NomeArq. A non-numeric Loja, or a name
                    // shorter than 23 characters, throws here, and the inner catch answers ERRO
                    // without logging.
                    emp = Empresa.LocalizarPorCodigo((long)Convert.ToInt32(Arquivo.Loja),true);

                    if (emp == null)
                    {
                        emp = Empresa.LocalizarPorCNPJ(Arquivo.NomeArq.Substring(9, 14), true);
                    }
                }
                catch (Exception)
                {
                    return "ERRO";
                }

                // Stores with UF "CE" are acknowledged with OK, and nothing is written or queued
                // for them.
                if(emp != null && emp.UF == "CE")
                {
                    return "OK";
                }

                // A file is treated as foreign when no store was found, or when the CNPJ in its
                // name or its Loja code differs from the store found. Codes are compared as
                // integers, so Loja "5" matches Emp_Codigo "005". The mismatch is reported through
                // ValidaEmpresaXML and still answered OK, and the file is not saved.
                if (emp == null || (Arquivo.NomeArq.Substring(9, 14) != emp.CNPJ) || (Convert.ToInt32(Arquivo.Loja) != Convert.ToInt32(emp.Emp_Codigo)))
                {
                    //Logar que o Xml não pertence a empresa atual...

                    if (emp != null)
                    {
                        Util.ValidaEmpresaXML(Arquivo.TipoArquivo, Arquivo.Loja, Arquivo.NomeArq, Arquivo.Caixa, Arquivo.Conteudo, emp.CNPJ);
                    }
                    else
                    {
                        Util.ValidaEmpresaXML(Arquivo.TipoArquivo, Arquivo.Loja, Arquivo.NomeArq, Arquivo.Caixa, Arquivo.Conteudo, "Empresa não cadastrada/encontrada");
                    }
                    return "OK";
                }


                //Validacao para remoção de caracteres desnecessários
                Arquivo.Conteudo = Util.RemoverElemento(Arquivo.Conteudo, "gDevTrib");

                // The contingency folder gets "\LJ" plus Loja appended; for example, Loja "007"
                // yields ...\LJ007.
                if (Arquivo.TipoArquivo == "XML_CONT")
                {
                    diretorio = Util.GetPathPastaCONT();
                    diretorio = string.Format(@"{0}\LJ{1}", diretorio, string.Format("{0:000}", Arquivo.Loja));

                    // The store is read again, this time without the second argument. Its UF
                    // selects the clsInfRespTecnico record, which is looked up even when the
                    // parameter below leaves the content untouched.
                    emp = Empresa.LocalizarPorCodigo((long)Convert.ToInt32(Arquivo.Loja));

                    clsInfRespTecnico Resp = clsInfRespTecnico.LocalizarRegistro(emp.UF);
                    // Only when the store's PDV_NFCE_NF_E_RESP_TECNICO parameter is greater than
                    // zero is the content rewritten by AnalisarXML before it is saved.
                    if(Convert.ToInt32(EvneNex.DB.DBHelper.LerParametro("PDV_NFCE_NF_E_RESP_TECNICO", true, Convert.ToInt32(Arquivo.Loja))) > 0)
                    {
                        Arquivo.Conteudo = Resp.AnalisarXML(Arquivo.Conteudo, Convert.ToInt32(Arquivo.Loja));
                    }

                    if (!System.IO.Directory.Exists(diretorio))
                        System.IO.Directory.CreateDirectory(diretorio);

                    // The box number is padded to three digits and appended to the name, so
                    // NomeArq "N.xml" with Caixa "3" is saved as "N.xml.003".
                    string arq = MontarCaminhoArquivo(diretorio, Arquivo.NomeArq + "." + Convert.ToInt32(Arquivo.Caixa).ToString("000"));
                    try
                    {
                        Util.CriarLog("Recebendo arquivo XML_CONT: " + arq, "TransportadorController", "Upload", false);

                        // StreamWriter(path) creates or overwrites the file, so a resent file with
                        // the same name replaces the earlier copy. WriteLine leaves a trailing
                        // line break.
                        using (StreamWriter file = new StreamWriter(arq))
                        {
                            file.WriteLine(Arquivo.Conteudo);
                        }


                        System.Collections.Generic.Dictionary<string, object> Lask_XML_cont = new System.Collections.Generic.Dictionary<string, object>();

                        Model.Transportador Server = new Model.Transportador();
                        int workingThreads, completionPortThreads;

                        //Actions para processar...

                        ThreadPool.GetAvailableThreads(out workingThreads, out completionPortThreads);
                        // The queue is used only when GetAvailableThreads reports free worker
                        // threads. Otherwise only a log line is written, the file stays on disk,
                        // and the request still answers OK. Processar_Contingencia receives the
                        // whole DadosArquivo as its state.
                        if (workingThreads > 0)

                        {
                            ThreadPool.QueueUserWorkItem(Server.Processar_Contingencia, Arquivo);
                            Util.CriarLog("Arquivo Contingencia recebido: " + Arquivo.NomeArq + " e enviado para processamento. Threads de processamento disponíveis: " + workingThreads, "TransportadorController", "Upload", false);
                        }
                        else
                        {
                            Util.CriarLog("Arquivo Contingencia recebido: " + Arquivo.NomeArq + ", mas não será processado de imediato. Sem Threads de processamento disponíveis.", "TransportadorController", "Upload", false);
                        }
                    }
                    catch (Exception ex)
                    {
                        // Failures while writing or queueing are logged here, and the request
                        // answers ERRO.
                        Util.CriarLog("Erro ao processar XML_CONT= " + ex.Message + " Linha " + ex.StackTrace + Environment.NewLine + " XML_CONT " + arq, "TransportadorController", "Upload", false, true);
                        return "ERRO";
                    }
                }
                /** CONTINGÊNCIA OFFLINE*/
                if (Arquivo.TipoArquivo == "XML_PEND")
                {
                    // When no pending folder is configured, the base directory plus
                    // \NFCE\PENDENTES is used. The per-store LJ suffix is added the same way as
                    // for XML_CONT.
                    diretorio = Util.GetPathPastaPEND();

                    if (string.IsNullOrEmpty(diretorio))
                        diretorio = clsGeralBM.RetornaDiretorioBase() + "\\NFCE\\PENDENTES";

                    diretorio = string.Format(@"{0}\LJ{1}", diretorio, string.Format("{0:000}", Arquivo.Loja));

                    if (!System.IO.Directory.Exists(diretorio))
                        System.IO.Directory.CreateDirectory(diretorio);

                    string arq = MontarCaminhoArquivo(diretorio, Arquivo.NomeArq + "." + Convert.ToInt32(Arquivo.Caixa).ToString("000"));
                    try
                    {
                        Util.CriarLog("Recebendo arquivo XML_PEND: " + arq, "TransportadorController", "Upload", false);

                        using (StreamWriter file = new StreamWriter(arq))
                        {
                            file.WriteLine(Arquivo.Conteudo);
                        }

                        

                        System.Collections.Generic.Dictionary<string, object> Lask_XML_cont = new System.Collections.Generic.Dictionary<string, object>();

                        Model.Transportador Server = new Model.Transportador();
                        int workingThreads, completionPortThreads;

                        //Actions para processar...

                        ThreadPool.GetAvailableThreads(out workingThreads, out completionPortThreads);



                        // A name whose last 17 characters are "CANC-Pendente.xml" is also recorded
                        // as a pending cancellation, before the file is queued like any other
                        // pending file.
                        if (Util.Right(Arquivo.NomeArq, 17) == "CANC-Pendente.xml")
                        {
                            try
                            {
                                EvneNex.Entities.Vendas.wsLinear_CancPend CancPend = new EvneNex.Entities.Vendas.wsLinear_CancPend();
                                string RecibosXML = string.Empty;

                                // Serie and number are cut from fixed positions of the name: 8
                                // characters at index 38 and 9 at index 28. A name shorter than 46
                                // characters throws into the recovery catch below.
                                string xnserie = Arquivo.NomeArq.Substring(38, 8);
                                string xnnfce = Arquivo.NomeArq.Substring(28, 9);
                                // CHAVENFCE is pulled from the content into RecibosXML. The table
                                // is ensured for the current date, and the row is inserted with
                                // box, store, DataXml, xMotivo and cStat. The same RecibosXML is
                                // then passed to wsLinear_VerificaXMLAutorizado.
                                CancPend.ExtrairXml(Arquivo.Conteudo, "CHAVENFCE", ref RecibosXML);

                                CancPend.CriarTabelaWsLinearCancPend(DateTime.Now);

                                CancPend.Inserir(
                                    Convert.ToInt32(Arquivo.Caixa),
                                    Convert.ToInt32(Arquivo.Loja),
                                    Convert.ToString(Arquivo.DataXml),
                                    xnserie, xnnfce, RecibosXML,
                                    Arquivo.xMotivo, Convert.ToInt32(Arquivo.cStat));

                                EvneNex.Entities.Vendas.wsLinear_arqs arq2 = new EvneNex.Entities.Vendas.wsLinear_arqs();

                                arq2.wsLinear_VerificaXMLAutorizado(Convert.ToInt32(Arquivo.Caixa), Convert.ToInt32(Arquivo.Loja), Convert.ToString(Arquivo.DataXml), RecibosXML);

                            }
                            catch (Exception ex)
                            {
                                // If DataXml does not parse, this throws out of the catch. The
                                // outer catch then logs it, skips queueing and answers ERRO.
                                string strdate = Convert.ToDateTime(Arquivo.DataXml).ToString("yyyyMM");
                                // The recovery copy goes under base\ERROS\RecuperaXMLs\CANC, with
                                // the same yyyyMM value from DataXml used as two nested folders.
                                string xarquivo = clsGeralBM.RetornaDiretorioBase() + "\\ERROS\\RecuperaXMLs\\CANC\\";

                                string xdir = xarquivo + strdate + "\\" + Convert.ToDateTime(Arquivo.DataXml).ToString("yyyyMM");

                                if (System.IO.Directory.Exists(xdir) == false)
                                    System.IO.Directory.CreateDirectory(xdir);


                                // arq now names the recovery copy, so the log lines below, and the
                                // outer catch, point to it instead of the pending folder.
                                arq = MontarCaminhoArquivo(xdir, Arquivo.NomeArq + "." + Convert.ToInt32(Arquivo.Caixa).ToString("000"));
                                using (StreamWriter file = new StreamWriter(arq))
                                {
                                    file.WriteLine(Arquivo.Conteudo);
                                }


                                Util.CriarLog("Erro ao recuperar o Xml de Cancelamento para o caixa Nº " + Convert.ToInt32(Arquivo.Caixa) + "| Data:" + Arquivo.DataXml + " " + ex.Message + " Linha " + ex.StackTrace + Environment.NewLine);
                                Util.CriarLog("O arquivo da NFC-e em questão esta salvo em " + arq);
                                Util.CriarLog("Mandar esse arquivo para o técnico identificar a falha");
                                Util.CriarLog("Após a confirmação do chamado pelo técnico, reinicie o serviço do Transportador!");
                                Util.CriarLog("Para bloquear o serviço do Transportado alterar a váriavel Pendente= false no Arquivo /conf/velrivel.ini");

                            }
                        }

                        // The recovery catch does not return, so a file whose cancellation record
                        // failed is still queued for Processar_Pendente under the same free-thread
                        // check.
                        if (workingThreads > 0)

                        {
                            ThreadPool.QueueUserWorkItem(Server.Processar_Pendente, Arquivo);
                            Util.CriarLog("Arquivo Pendente recebido: " + Arquivo.NomeArq + " e enviado para processamento. Threads de processamento disponíveis: " + workingThreads, "TransportadorController", "Upload", false);
                        }
                        else
                        {
                            Util.CriarLog("Arquivo Pendente recebido: " + Arquivo.NomeArq + ", mas não será processado de imediato. Sem Threads de processamento disponíveis.", "TransportadorController", "Upload", false);
                        }


                    }
                    catch (Exception ex)
                    {
                        Util.CriarLog("Erro ao processar XML_PEND= " + ex.Message + " Linha " + ex.StackTrace + Environment.NewLine + " XML_PEND " + arq, "TransportadorController", "Upload", false, true);
                        return "ERRO";
                    }
                }
                // The folder comes from the PATH/RX entry of the ini file, and the name is used as
                // sent, with no box suffix. If the entry is empty, CreateDirectory throws and the
                // outer catch answers ERRO.
                if (Arquivo.TipoArquivo == "ARQ_TRANS")
                {
                    diretorio = arquivoIni.Read("PATH", "RX", "");

                    if (!System.IO.Directory.Exists(diretorio))
                        System.IO.Directory.CreateDirectory(diretorio);

                    using (StreamWriter file = new StreamWriter(MontarCaminhoArquivo(diretorio, Arquivo.NomeArq)))
                    {
                        file.WriteLine(Arquivo.Conteudo);
                    }
                }

                // A TipoArquivo matching none of the three values skips every branch and is
                // answered OK with nothing written.
                return "OK";
            }
            catch (Exception ex)
            {
                // The outer catch logs the type with the message and stack trace. This also covers
                // a missing folder setting and a name rejected by MontarCaminhoArquivo.
                Util.CriarLog("Arquivo " + Arquivo.TipoArquivo + " / Erro: " + ex.Message + " / Linha: " + ex.StackTrace, "TransportadorController", "Upload", false, true);

                return "ERRO";
            }
        }


        /// <summary>
        /// Loja and Caixa must hold integer text for the Convert.ToInt32 calls. DataXml must parse
        /// as a date for the cancellation recovery path.
        /// </summary>
        public class DadosArquivo
        {
            public string NomeArq { get; set; }
            public string Caixa { get; set; }
            public string Loja { get; set; }
            public string Conteudo { get; set; }
            public string TipoArquivo { get; set; }

            public string DataXml { get; set; }

            public string cStat { get; set; }
            public string xMotivo { get; set; }
            public string DataMov { get; set; }
            public string DadosLinear { get; set; }
        }
    }
}
