/*
 * Records a pending NFC-e file, received as a dynamic object carrying Conteudo, NomeArq, Loja,
 * Caixa, cStat, xMotivo and DataMov, in a date-based monitor table over a MySQL connection. For
 * names without "CANC", it parses the XML, fills a CydeRoArqs record from the XML, the file name
 * and cStat, removes earlier data for the access key, then inserts or updates the record. An
 * authorization that still has no id afterwards is queued through SalvarNFCePendenteProcessamento.
 * Names containing "CANC" only mark the existing row as cancelled. Any exception is logged and the
 * raw XML is written to a per-store folder, and the connection is disposed on every path.
 */
using System;
using System.Data;
using System.Data.OleDb;
using System.Data.SqlClient;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Linq.Expressions;
using System.Net.Http;
using System.Net.Mail;
using System.Net.NetworkInformation;
using System.Runtime;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Threading;
using System.Web.Http;
using System.Windows.Forms;
using System.Xml;
using System.Xml.Serialization;
using System.Diagnostics.Eventing.Reader;
using TaltaBex;
using TaltaBex.Model;
using System.IO.Ports;
using VelleTo;
using CydeRo.Entities;
using EvneNex.Entities;
using EvneNex.DB;
using EvneNex.Model;
using DorveTo.Controllers;
using DorveTo.Model.Processamentos;
using EvneNex.Entities.Vendas;

namespace DorveTo.Model
{
    public partial class Transportador
    {
        /// <summary>
        /// Takes object so it can be started with one argument, and reads every field through
        /// dynamic binding, so a missing member throws at run time and goes to the catch block.
        /// </summary>
        public void Processar_Pendente(object Arquivo)
        {
            XmlDocument xNfce;
            string tipoNFCe = "";
            decimal valorNFCe;
            valorNFCe = 0.00M;
            CydeRoArqs xmlMonitor = null;
            ProcessamentosNFCe proc = new ProcessamentosNFCe();
            String Diretorio = "";
            String arquivo = String.Format("{0}{1}", clsGeralBM.RetornaDiretorioBaseINI(), "velrivel.ini");
            IDbConnection conn = DBHelper.ConexaoBD((BancoConexao)TipoBanco.MySQL);
            try
            {
                dynamic arq = Arquivo;
                // Converting the dynamic value to DadosArquivo throws if the runtime type does not
                // fit, which also ends in the catch block.
                TranspFileAsJSonController.DadosArquivo dados = arq;

                xNfce = new XmlDocument();
                xNfce.LoadXml(arq.Conteudo.ToString());
                if (!arq.NomeArq.Contains("CANC"))
                {
                    // Reads the note total into valorNFCe, which later becomes VlrNFCe.
                    RetornarLayoutNFCe(xNfce, ref valorNFCe, out tipoNFCe);
                    DateTime agora = RetornarDataHora(xNfce, dados);
                    xmlMonitor = new CydeRoArqs(agora, conn);
                    
                    // A non-empty DataMov is parsed with Convert.ToDateTime under the current
                    // culture; otherwise the date and time taken from the XML is used.
                    if (!string.IsNullOrEmpty(dados.DataMov))
                        xmlMonitor.Datamov = Convert.ToDateTime(dados.DataMov);
                    else
                        xmlMonitor.Datamov = agora;

                    xmlMonitor.Datahora_Rec_Ws = DateTime.Now.ToString();
                    xmlMonitor.Data = agora;
                    xmlMonitor.Hora = agora.ToString("HH:mm:ss");
                    xmlMonitor.Cpfcnpj = RetornarCpfCnpj(xNfce);
                    xmlMonitor.NomeArq = (string)arq.NomeArq;
                    xmlMonitor.Caixa = Convert.ToInt32(arq.Caixa);
                    xmlMonitor.Loja = Convert.ToInt32(arq.Loja);
                    // An empty cStat leaves WsCstat unset here.
                    if (arq.cStat != "")
                        xmlMonitor.WsCstat = Convert.ToInt32(arq.cStat);

                    // The 44-character access key starts at index 3 of the name, so the name needs
                    // at least 47 characters; a shorter name longer than 44 makes Substring throw.
                    // Within the key, Serie comes from characters 22 to 24, Num_Nfce from 25 to 33
                    // and Rv from 35 to 42.
                    if (arq.NomeArq.Length > 44)
                    {
                        xmlMonitor.ChaveNFe = (string)arq.NomeArq.Substring(3, 44);
                        xmlMonitor.Rv = Convert.ToInt32(xmlMonitor.ChaveNFe.Substring(35, 8));
                        xmlMonitor.Num_Nfce = Convert.ToInt32(xmlMonitor.ChaveNFe.Substring(25, 9));
                        xmlMonitor.Serie = Convert.ToInt32(xmlMonitor.ChaveNFe.Substring(22, 3));
                    }

                    if (xmlMonitor.NomeArq.IndexOf("-CANC-") != -1)
                    {
                        xmlMonitor.Tipo_Arq = (int)TipoArquivo.CANCEL;
                        xmlMonitor.Status_Arq = (int)StatusArquivoMonitor.CANCELADO;
                        xmlMonitor.Info_Arq = "Arquivo recebido em pendência";
                    }
                    else if (xmlMonitor.NomeArq.IndexOf("-INUT-") != -1)
                    {
                        xmlMonitor.Tipo_Arq = (int)TipoArquivo.INUTIL;
                        xmlMonitor.Status_Arq = (int)StatusArquivoMonitor.INUTILIZADO;
                        xmlMonitor.Info_Arq = "Arquivo recebido em pendência";
                    }
                    else
                    {
                        xmlMonitor.Tipo_Arq = (int)TipoArquivo.AUTORIZACAO;

                        // 200 e 9005 são tratados como Autorizada no Xml Pendente
                        if (xmlMonitor.WsCstat <= 200 || xmlMonitor.WsCstat == 9005)
                        {
                            xmlMonitor.Status_Arq = (int)StatusArquivoMonitor.AUTORIZADO;

                            if (xmlMonitor.WsCstat == 0)
                                xmlMonitor.WsCstat = 9005;
                        }
                        else if (xmlMonitor.WsCstat.In(9001, 9007, 9008, 9009, 9010, 9011, 9012, 9013, 9014, 9015, 9016, 9017, 9018, 9019, 9020, 9021, 9022))
                            xmlMonitor.Status_Arq = (int)StatusArquivoMonitor.DENEGADO;
                        else
                            xmlMonitor.Status_Arq = (int)StatusArquivoMonitor.OUTRO;

                        xmlMonitor.Info_Arq = "Arquivo recebido em pendência";
                    }

                    xmlMonitor.Info2_Arq = "";
                    xmlMonitor.WsNprot_Canc = "";
                    xmlMonitor.WsxMotivo = (string)arq.xMotivo;
                    xmlMonitor.VlrNFCe = valorNFCe;
                    wsLinear_arqs xarq = new wsLinear_arqs();
                    // The returned table name is the one used for the id lookups below.
                    string tabela = xarq.CriarTabelaWsLinear(xmlMonitor.Data.Value);
                    
                    xarq.RemoverDadosChaveNormal(xmlMonitor.ChaveNFe);
                    // Waits 300 ms between removing the key's data and looking up its id again.
                    Thread.Sleep(300);

                    // The id found for the key, which can be 0, is set on the record before
                    // InserirOuAtualizarDiferencas.
                    xmlMonitor.Id = xarq.RetoronaIDporChave(xmlMonitor.ChaveNFe, tabela);
                    xmlMonitor.InserirOuAtualizarDiferencas();

                    // A second lookup runs after the save; if it still gives 0, the raw XML of an
                    // authorization is queued for later processing.
                    if (xarq.RetoronaIDporChave(xmlMonitor.ChaveNFe, tabela) == 0 && xmlMonitor.Tipo_Arq == (int)TipoArquivo.AUTORIZACAO)
                    {
                        XMLPendenteBDMysql.SalvarNFCePendenteProcessamento(TipoArquivo.AUTORIZACAO, arq.Conteudo.ToString(), xmlMonitor.Loja, xmlMonitor.Caixa, xmlMonitor.ChaveNFe);
                    }
                }
                else
                {
                    xmlMonitor = new CydeRoArqs(RetornarDataHora(xNfce, dados), conn);
                    // Single quotes in the name and key are doubled before they go into SQL
                    // literals, and loja and caixa are inserted only as integers. A name shorter
                    // than 47 characters makes Substring throw here.
                    if (xmlMonitor != null)
                        BaseModel.ExecutaQuery("update " + xmlMonitor.NomeTabela + " set tipo_arq = " + (int)TipoArquivo.CANCEL + ", status_arq = " + (int)StatusArquivoMonitor.CANCELADO + ", nomearq = '" + ((string)arq.NomeArq ?? "").Replace("'", "''") + "' where chavenfe = '" + ((string)arq.NomeArq.Substring(3, 44)).Replace("'", "''") + "' and loja = " + Convert.ToInt32(arq.Loja) + " and caixa = " + Convert.ToInt32(arq.Caixa));
                }
            }
            catch (Exception e)
            {
                EvneNex.Util.CriarLog("Erro ao gravar Pendente (" + ((dynamic)Arquivo).NomeArq + "):" + e.Message + " / " + e.StackTrace, "Transportador", "ThProcPend", false, true);

                // Example: for loja 7 the folder is the base directory plus
                // "NFCe\PendenteProcessamento\LJ007".
                String r = String.Format("{0}NFCe\\PendenteProcessamento", EvneNex.Model.clsGeralBM.RetornaDiretorioBase());

                r = string.Format("{0}\\LJ{1}", r, Convert.ToInt32(((dynamic)Arquivo).Loja).ToString("000"));

                if (!Directory.Exists(r))
                    Directory.CreateDirectory(r);

                string nomeArqPendente = Path.GetFileName((string)((dynamic)Arquivo).NomeArq);

                // The caixa number is appended as a three-digit extension, so caixa 3 gives the
                // file name followed by ".003".
                EvneNex.Util.SalvarXML(((dynamic)Arquivo).Conteudo.ToString(), r + "\\" + nomeArqPendente + "." + Convert.ToInt32(((dynamic)Arquivo).Caixa).ToString("000"));

                EvneNex.Util.CriarLog("XML Pendente com erro enviado para " + r, "Transportador", "ThProcPend", false, false);

                // xmlMonitor is null when the failure came before a record was built, and then
                // there is no table name to pass.
                if (xmlMonitor != null)
                    EvneNex.Util.VerificaErroCorrompimento(e.Message, e.HResult, xmlMonitor.NomeTabela, "");

            }
            finally
            {
                // Runs on success and on failure.
                if (conn != null)
                    conn.Dispose();
            }
        }
    }
}
