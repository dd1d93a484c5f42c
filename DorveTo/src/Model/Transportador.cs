/*
 * Takes a received NFC-e contingency file, parses its content as XML and builds a CydeRoArqs
 * record from the document, the file name and the caller's fields. That record is saved or updated
 * in a table created for the file's date. If no row with the file's key is found afterwards, the
 * XML is also queued as pending. The XML is then passed to ProcessamentosNFCe and sent to the GED
 * component. On any failure the error is logged and the raw XML is written to a per-store pending
 * folder so it is not lost.
 */
using TaltaBex;
using System;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Xml;
using CydeRo.Entities;
using DorveTo.Controllers;
using DorveTo.Model.Processamentos;
using EvneNex;
using EvneNex.DB;
using EvneNex.Entities.Vendas;
using EvneNex.Model;

namespace DorveTo.Model
{
    public partial class Transportador
    {
        /// <summary>
        /// Arquivo is dynamic, so members such as NomeArq, Conteudo, Caixa, Loja, cStat and xMotivo
        /// are resolved only at runtime; a missing member throws and ends in the catch block.
        /// </summary>
        public void Processar_Contingencia(dynamic Arquivo)
        {
            //Pegar a String do arquivo para transformar em XmlDocument
            XmlDocument Documento;
            //Pegar modelo do xml em uso
            String Modelo = "";
            decimal vlrNfce = 0;
            object idTransacao = null;
            var proc = new ProcessamentosNFCe();
            Int64 ChaveProcessamento = 0;

            var IniD = string.Format("{0}velrivel.ini", clsGeralBM.RetornaDiretorioBaseINI());
            string conteudo = "";

            using (var connection = DBHelper.ConexaoBD(BancoConexao.MYSQL))
            {
                CydeRo.Entities.CydeRoArqs NovoCon = null;
                try
                {
                    // The runtime conversion to DadosArquivo throws if Arquivo is not compatible,
                    // which also leads to the catch path.
                    TranspFileAsJSonController.DadosArquivo tmpDados = Arquivo;
                    // Converter a string para XMLDocument
                    Documento = new XmlDocument();
                    // Malformed XML throws here, before any record is built, so NovoCon stays null
                    // in the catch block.
                    Documento.LoadXml(Arquivo.Conteudo.ToString());
                    Util.CriarLog("Recebendo arquivo no WSLinear: " + Arquivo.NomeArq, "Transportador", "Processar_Contingencia");

                    RetornarLayoutNFCe(Documento, ref vlrNfce, out Modelo);

                    DateTime wsData = RetornarDataHora(Documento, tmpDados);
                    NovoCon = new CydeRoArqs(wsData, connection);

                    //se for vazio usar a data de recebimento como fixo
                    if (!String.IsNullOrEmpty(tmpDados.DataMov))
                    {
                        // DataMov is parsed with the current culture; an unparseable value throws
                        // and sends the file to the pending folder.
                        NovoCon.Datamov = Convert.ToDateTime(tmpDados.DataMov);
                    }
                    else
                    {
                        NovoCon.Datamov = wsData;
                    }

                    NovoCon.Datahora_Rec_Ws = DateTime.Now.ToString();
                    NovoCon.Data = wsData;
                    NovoCon.Hora = wsData.ToString("HH:mm:ss");
                    NovoCon.Cpfcnpj = RetornarCpfCnpj(Documento);
                    NovoCon.NomeArq = Arquivo.NomeArq;

                    //Pegar a chave do arquivo da pasta originaldo webservice
                    if (Arquivo.NomeArq.Length > 44)
                    {
                        // Only names longer than 44 characters are read: the 44 characters from
                        // index 3 (after a three-letter prefix such as "NFe") are taken as the
                        // access key. In that key, indexes 22–24 hold the series, 25–33 the note
                        // number and 35–42 the eight-digit numeric code stored in Rv.
                        NovoCon.ChaveNFe = Arquivo.NomeArq.Substring(3, 44);
                        NovoCon.Rv = Convert.ToInt32(NovoCon.ChaveNFe.Substring(35, 8));
                        NovoCon.Num_Nfce = Convert.ToInt32(NovoCon.ChaveNFe.Substring(25, 9));
                        NovoCon.Serie = Convert.ToInt32(NovoCon.ChaveNFe.Substring(22, 3));
                    }

                    var _ws_linearArqs = new wsLinear_arqs();
                    // The date's table is created first so the Id lookup and the save below have a
                    // table to use.
                    _ws_linearArqs.CriarTabelaWsLinear(Convert.ToDateTime(NovoCon.Data));

                    NovoCon.Caixa = Convert.ToInt32(Arquivo.Caixa);
                    NovoCon.Loja = Convert.ToInt32(Arquivo.Loja);
                    NovoCon.VlrNFCe = vlrNfce;

                    // A record that already holds status 100 keeps it; the caller's cStat and
                    // xMotivo are applied only otherwise.
                    if (NovoCon.WsCstat != 100)
                    {
                        NovoCon.WsCstat = Convert.ToInt32(Arquivo.cStat);
                        NovoCon.WsxMotivo = Arquivo.xMotivo;
                    }

                    NovoCon.Tipo_Arq = 2;
                    NovoCon.Status_Arq = RetornarStatusArquivo(NovoCon.WsCstat);
                    // The Id is looked up by key so the save below can update an existing row
                    // instead of inserting a second one.
                    NovoCon.Id = _ws_linearArqs.RetoronaIDporChave(NovoCon.ChaveNFe, NovoCon.NomeTabela);
                    NovoCon.Info_Arq = "Arquivo recebido em contingência";
                    NovoCon.Info2_Arq = "";

                    // Only files whose name contains "procNFe" have their raw content kept in
                    // XMLNFCE.
                    if (Arquivo.NomeArq.Contains("procNFe"))
                    {
                        conteudo = clsGeral.ReadStringByteArray(Arquivo.Conteudo);
                        NovoCon.XMLNFCE = conteudo;
                    }

                    // Only the first dhRecbto and nProt elements are read; when a tag is absent,
                    // that field is left as it was.
                    XmlNodeList tags = Documento.GetElementsByTagName("dhRecbto");

                    if (tags != null && tags.Count > 0)
                    {
                        NovoCon.WsdhRecbto = tags[0].InnerText;
                    }

                    tags = Documento.GetElementsByTagName("nProt");
                    if (tags != null && tags.Count > 0)
                    {
                        NovoCon.WsNProt_Trans = tags[0].InnerText;
                    }

                    // After the save the key is looked up again, and the XML is queued as pending
                    // only if that lookup still returns 0.
                    NovoCon.InserirOuAtualizarDiferencas();

                    //Inserir db nfce se não existir
                    if (_ws_linearArqs.RetoronaIDporChave(NovoCon.ChaveNFe, NovoCon.NomeTabela) == 0)
                        XMLPendenteBDMysql.SalvarNFCePendenteProcessamento(TipoArquivo.NFCe,
                            Arquivo.Conteudo.ToString(),
                            NovoCon.Loja,
                            NovoCon.Caixa,
                            NovoCon.ChaveNFe);

                    // The eight-digit code taken from the key becomes the processing key.
                    ChaveProcessamento = NovoCon.Rv;

                    // Datamov was assigned in both branches above, so it has a value here; it is
                    // passed as yyyy-MM-dd.
                    proc.Processar_NFCe(Documento.InnerXml, ProcessamentosNFCe.TipoXML.NFCeDeAlguemContingencia,
                        ChaveProcessamento, NovoCon.Loja, NovoCon.Caixa, NovoCon.Datamov.Value.ToString("yyyy-MM-dd"),
                        "09", true);

                    DorveTo.RenneTra.clsGED clsGED = new DorveTo.RenneTra.clsGED();
                    // The GED name ends with the register number padded to three digits, e.g.
                    // register 7 gives "-ContOff.xml.007".
                    clsGED.GED_ProcessarEnvio("NFe" + NovoCon.ChaveNFe + "-ContOff.xml." + NovoCon.Caixa.ToString("000"),
                        Arquivo.Conteudo,
                        NovoCon.Loja,
                        ref idTransacao);
                }
                catch (Exception erro)
                {
                    Util.CriarLog("Erro ao gravar Contingencia (" + Arquivo.NomeArq + "):" + erro.Message + " / " + erro.StackTrace, "Transportador", "Processar_Contingencia", false, true);

                    try
                    {
                        // This nested try keeps a failure while logging the object from stopping
                        // the XML from being saved.
                        Util.CriarLog(string.Format("{0}", ObjetoTexto(Arquivo)), "Transportador", "Processar_Contingencia", false, true);
                    }
                    catch (Exception)
                    {
                    }

                    var corrNFCe = clsGeralBM.RetornaDiretorioBase() + "NFCe\\PendenteProcessamento";
                    // The store number is padded to three digits, e.g. store 5 gives
                    // "...\NFCe\PendenteProcessamento\LJ005".
                    corrNFCe = string.Format(corrNFCe + "\\LJ{0}", string.Format("{0:000}", Convert.ToInt32(Arquivo.Loja)));
                    if (!Directory.Exists(corrNFCe))
                    {
                        Directory.CreateDirectory(corrNFCe);
                    }

                    string nomeArqPendente = Path.GetFileName((string)Arquivo.NomeArq);
                    // The path is stripped from the name and the register is appended, e.g.
                    // register 12 gives "<name>.012".
                    Util.SalvarXML(Arquivo.Conteudo.ToString(), corrNFCe + "\\" + nomeArqPendente + "." + Convert.ToInt32(Arquivo.Caixa).ToString("000"));
                    Util.CriarLog("XML Contingencia Erro enviado para " + corrNFCe, "Transportador", "ThProcCont");

                    // NovoCon is null if the failure happened before the record was built, so the
                    // corruption check runs only when a table name is known.
                    if (NovoCon != null)
                        Util.VerificaErroCorrompimento(erro.Message, erro.HResult, NovoCon.NomeTabela);

                }
            }

        }
    }
}
