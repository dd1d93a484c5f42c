/*
 * Handles an authorized NFC-e return in two stages. First it writes the returned XML to a
 * per-store folder. Then, unless the sales record for the access key has status_arq 3, it builds a
 * CydeRoArqs row from the sent XML, the authorization protocol and the transmission data, writes
 * it, and reads it back by key to decide whether to queue the XML as pending or clear pending
 * entries. Follow-up processing runs only for TipoProc 1 or 3, while RenneTra always receives the
 * XML. Any exception in the second stage queues the XML for reprocessing.
 */
using TaltaBex;
using Newtonsoft.Json;
using System;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading;
using System.Xml;
using CydeRo.Entities;
using DorveTo.RenneTra;
using DorveTo.Model.Processamentos;
using EvneNex;
using EvneNex.DB;
using EvneNex.Entities.Vendas;
using EvneNex.Model;
using static EvneNex.Model.Enums;

namespace DorveTo.Model
{
    public partial class WsNFCe
    {
        /// <summary>
        /// Saves the approved XML to disk, records it in the sales database, queues it for
        /// reprocessing if recording fails, then runs follow-up processing and sends it to
        /// RenneTra.
        /// </summary>
        private void ThProcXML_Normal(NFCe.DadosProcessamentoXmlNormal dados)
        {

            Util.CriarLog("Log Temporario - Processando XML Normal ", "WsNFCe", "ThProcXML_Normal");
            // Created here but loaded only inside the recording branch, from the sent XML rather
            // than the returned one.
            var docXml = new XmlDocument();

            var arquivo = new ArquivoIni(string.Format("{0}velrivel.ini", clsGeralBM.RetornaDiretorioBaseINI()));

            // Declared outside both try blocks so the outer catch can tell whether the record was
            // built and has a table name.
            CydeRoArqs arquivoWebserviceArqs = null;

            Util.CriarLog("Salvando XML Normal na Pasta ", "WsNFCe", "ThProcXML_Normal");
            // A failed disk save is only logged. Recording, follow-up processing and RenneTra
            // still run.
            try
            {
                // Resolves the store's folder for XML received from the web service, and the file
                // name is appended further down.
                var path = Util.ResolverPathLogXML(dados.Loja, TipoPath.NFCe, TipoDocumento.XmlRecebidoWS, "");

                Util.ValidaPath(Path.GetDirectoryName(path));

                // The resolved path itself is used as a folder, while ValidaPath above only
                // handles its parent.
                if (!Directory.Exists(path))
                {
                    Directory.CreateDirectory(path);
                }

                // The name is "NFe" + access key + "-procNFe.xml." + register number padded to
                // three digits, so register 7 gives ".007". The same name is built again for
                // RenneTra, so keep the two in step.
                var xmlNormalFile = path + @"\NFe" + dados.StrRetorno.protNFe.infProt.chNFe + "-procNFe.xml." + Convert.ToInt32(dados.DadosTX.Caixa).ToString("000");

                // Writes RetXML, the authorized return, and not StrXmlEnvio, which is parsed later
                // for totals and dates.
                Util.SalvarXML(dados.RetXML, xmlNormalFile);
                Util.CriarLog("#[" + dados.StrRetorno.protNFe.infProt.chNFe + "]# Salvou XML Normal : " + xmlNormalFile + " ", "WsNFCe", "ThProcXML_Normal");
            }
            catch (Exception ex)
            {
                Util.CriarLog("#[" + dados.StrRetorno.protNFe.infProt.chNFe + "]# XML_NORMAL falha ao salvar XML: " + ex.Message, "WsNFCe", "ProcessarWSLinear");
            }

            try
            {
                var wsArqs = new wsLinear_arqs();

                //Recuperando status do banco de dados, para saber se a nota já foi cancelada, caso sim, não salva novamente o xml normal.
                var registroLocalizado = wsArqs.LocalizarChaveNFCe(dados.StrRetorno.protNFe.infProt.chNFe, false);

                // When no record exists for the key, registroLocalizado is null, null != 3 is
                // true, and the record is written as new. Only an existing row with status_arq 3
                // skips recording, but follow-up and RenneTra below still run.
                if (registroLocalizado?.status_arq != 3)
                {
                    ThreadPool.GetAvailableThreads(out int jaExecutando,
                        out int disponiveis);
                    docXml.LoadXml(dados.StrXmlEnvio);
                    Util.CriarLog("#[" + dados.StrRetorno.protNFe.infProt.chNFe + "]# XML carregado", "WsNFCe", "ThProcXML_Normal");
                    // A missing ICMSTot/vNF gives "0" and so a value of 0. The text passes through
                    // Util.gVgPt before Convert.ToDecimal, which parses with the current culture.
                    var valor = Convert.ToDecimal(Util.gVgPt(docXml.SelectSingleNode("//*[local-name()='ICMSTot']/*[local-name()='vNF']")?.InnerText ?? "0", true));

                    var hrDhEmi = docXml.SelectSingleNode("//*[local-name()='ide']/*[local-name()='dhEmi']");
                    var dhEmi = "";
                    var horaDhEmi = "";

                    if (!string.IsNullOrWhiteSpace(hrDhEmi?.InnerText))
                    {
                        var dhEmi2 = hrDhEmi.InnerText;
                        // An ISO date-time of at least 19 characters is split at fixed positions:
                        // index 0–9 is the date, index 10 (the 'T') is skipped, and 11–18 is the
                        // time. Anything shorter leaves both empty, so the date falls back below
                        // and Hora uses the local clock.
                        if (dhEmi2.Length >= 19)
                        {
                            dhEmi = dhEmi2.Substring(0, 10); // YYYY-MM-DD
                            horaDhEmi = dhEmi2.Substring(11, 8);         // HH:mm:SS
                        }
                    }

                    string cpfCnpj;

                    try
                    {
                        // Takes the recipient's CNPJ or CPF, whichever is present. An anonymous
                        // sale has no dest and stores an empty string.
                        cpfCnpj = docXml.SelectSingleNode("//*[local-name()='dest']/*[local-name()='CNPJ' or local-name()='CPF']")?.InnerText ?? "";
                    }
                    catch
                    {
                        cpfCnpj = "";
                    }

                    var chaveNFCe = dados.StrRetorno.protNFe.infProt.chNFe;

                    DateTime dataConversaoTipoNfce;
                    // The date is taken from dhEmi first, then from the first ten characters of
                    // dataxml, and last from the local clock. A null dataxml, or one shorter than
                    // ten characters, throws inside this try and ends at DateTime.Now.
                    try
                    {
                        // se o XML (DH_EMI) é uma data válida
                        if (dhEmi.Trim() != "" && clsGeral.IsDate(dhEmi.Trim()))
                        {
                            dataConversaoTipoNfce = Convert.ToDateTime(dhEmi.Trim());
                        }
                        // se o XML (DH_EMI) não é uma data válida e existe em dataxml uma data válida 
                        else if (dados.DadosTX.dataxml.Trim() != null
                                 && dados.DadosTX.dataxml.Trim() != "" && clsGeral.IsDate(dados.DadosTX.dataxml.Trim().Substring(0, 10)))
                        {
                            dataConversaoTipoNfce = Convert.ToDateTime(dados.DadosTX.dataxml.Trim().Substring(0, 10));
                        }
                        // se não é data válida no XML e em DataXml ->> Pega data de processamento local 
                        else
                        {
                            dataConversaoTipoNfce = DateTime.Now;
                        }
                    }
                    catch
                    {
                        dataConversaoTipoNfce = DateTime.Now;
                    }


                    //Grava o XML na base de produção
                    using var pgSql = DBHelper.ConexaoBD();
                    // Built with the resolved document date. The read-back further down uses this
                    // object's DataTabela, so the date decides where the row is looked up.
                    arquivoWebserviceArqs =
                        new CydeRoArqs(dataConversaoTipoNfce, pgSql);

                    arquivoWebserviceArqs.Data = dataConversaoTipoNfce;
                    arquivoWebserviceArqs.Datahora_Rec_Ws = DateTime.Now.ToString();
                    // This table name comes from the current clock, not the document date, and is
                    // used only to look up an existing Id for contingency files.
                    var nomeTabela1 = wsArqs.CriarTabelaWsLinear(DateTime.Now);

                    try
                    {
                        // An empty DataMov copies Data. A null DataMov throws on Trim and reaches
                        // the same fallback through the catch.
                        if (dados.DadosTX.DataMov.Trim() != null && dados.DadosTX.DataMov.Trim() != "")
                        {
                            arquivoWebserviceArqs.Datamov = Convert.ToDateTime(dados.DadosTX.DataMov);
                        }
                        else
                        {
                            arquivoWebserviceArqs.Datamov = arquivoWebserviceArqs.Data;
                        }
                    }
                    catch (Exception exception)
                    {
                        arquivoWebserviceArqs.Datamov = arquivoWebserviceArqs.Data;
                    }

                    // Ajustando a hora local, pois a informação da lib e sefaz nào contém segundos para gravação.
                    if (horaDhEmi == "")
                    {
                        arquivoWebserviceArqs.Hora = DateTime.Now.ToString("HH:mm:ss");
                    }
                    else
                    {
                        arquivoWebserviceArqs.Hora = horaDhEmi;
                    }

                    arquivoWebserviceArqs.NomeArq = dados.DadosTX.TipoArquivo;
                    arquivoWebserviceArqs.Caixa = Convert.ToInt32(dados.DadosTX.Caixa);
                    arquivoWebserviceArqs.Loja = Convert.ToInt32(dados.DadosTX.Loja);
                    arquivoWebserviceArqs.Cpfcnpj = cpfCnpj;

                    // Only a TipoArquivo equal to the name XML_NORMAL is type 1. Every other value
                    // is treated as contingency, type 2, and first takes the Id of the row already
                    // stored under this key.
                    if (dados.DadosTX.TipoArquivo == nameof(TipoArquivo.XML_NORMAL))
                    {
                        arquivoWebserviceArqs.Tipo_Arq = 1;
                        arquivoWebserviceArqs.Info_Arq = "XML Transmissão normal";
                    }
                    else
                    {
                        arquivoWebserviceArqs.Id = wsArqs.RetoronaIDporChave(chaveNFCe, nomeTabela1);

                        arquivoWebserviceArqs.Tipo_Arq = 2;
                        arquivoWebserviceArqs.Info_Arq = "XML Emitido em contingência";
                    }

                    arquivoWebserviceArqs.Info2_Arq = "";
                    // Every write starts at Status_Arq 1 with Check_Rx 1, whatever status an
                    // existing row had.
                    arquivoWebserviceArqs.Status_Arq = 1;
                    arquivoWebserviceArqs.ChaveNFe = dados.StrRetorno.protNFe.infProt.chNFe;
                    // These slices follow the 44-digit access key layout. Index 22–24 gives the
                    // series and 25–33 the number. Rv takes index 35–42. Index 34 and the check
                    // digit at 43 are not stored. A key shorter than 43 characters throws here and
                    // goes to the outer catch.
                    arquivoWebserviceArqs.Rv = Convert.ToInt32((chaveNFCe.Substring(35, 8)));
                    arquivoWebserviceArqs.Num_Nfce = Convert.ToInt32((chaveNFCe.Substring(25, 9)));
                    arquivoWebserviceArqs.Serie = Convert.ToInt32((chaveNFCe.Substring(22, 3)));
                    arquivoWebserviceArqs.WsCstat = dados.StrRetorno.protNFe.infProt.cStat;
                    arquivoWebserviceArqs.WsxMotivo = dados.StrRetorno.protNFe.infProt.xMotivo;
                    arquivoWebserviceArqs.WsdhRecbto = dados.StrRetorno.protNFe.infProt.dhRecbto.ToString();
                    arquivoWebserviceArqs.WsNProt_Trans = dados.StrRetorno.protNFe.infProt.nProt;
                    arquivoWebserviceArqs.Check_Rx = 1;
                    arquivoWebserviceArqs.VlrNFCe = valor;
                    // 65 is the NFC-e model code in the access key standard.
                    arquivoWebserviceArqs.Cod_Mod = 65;
                    arquivoWebserviceArqs.XMLNFCE = clsGeral.ReadStringByteArray(dados.RetXML);

                    Util.CriarLog("#[" + dados.StrRetorno.protNFe.infProt.chNFe + "]# [ID " + arquivoWebserviceArqs.Id.ToString() + "] Gravando informações WSArqs {WsArqs.ChaveNFe}", "WsNFCe", "ThProcXML_Normal");

                    // Nothing checks the result of this call. The read-back by ChaveNFe just below
                    // is what decides whether the write took effect.
                    arquivoWebserviceArqs.InserirOuAtualizarDiferencas();

                    //Verificar se ja existe registro na base
                    var existeWsArq = new CydeRoArqs(arquivoWebserviceArqs.DataTabela, pgSql)
                    {
                        ChaveNFe = arquivoWebserviceArqs.ChaveNFe
                    }.Buscar();

                    // Verificar se WsArqs existe na base
                    if (!existeWsArq.Any())
                    {
                        // When the row is missing, the XML is saved as pending, and then the
                        // pending entry is renamed to its insert form. If the rename returns
                        // false, the XML is saved again.
                        XMLPendenteBDMysql.SalvarNFCePendenteProcessamento(
                            TipoArquivo.XML_NORMAL,
                            dados.RetXML,
                            arquivoWebserviceArqs.Loja,
                            arquivoWebserviceArqs.Caixa,
                            arquivoWebserviceArqs.ChaveNFe);

                        Util.CriarLog(string.Format("#[" + dados.StrRetorno.protNFe.infProt.chNFe + "]# Não foi possível gravar informações WSArqs {0}" +
                            " - Salvando Pendente Processamento", arquivoWebserviceArqs.ChaveNFe), "WsNFCe", "ThProcXML_Normal");

                        if (!XMLPendenteBDMysql.RenomearNFCePendenteProcessamentoInsert(
                            TipoArquivo.XML_NORMAL,
                            arquivoWebserviceArqs.Loja,
                            arquivoWebserviceArqs.Caixa,
                            arquivoWebserviceArqs.ChaveNFe))
                        {
                            XMLPendenteBDMysql.SalvarNFCePendenteProcessamento(
                                TipoArquivo.XML_NORMAL,
                                dados.RetXML,
                                arquivoWebserviceArqs.Loja,
                                arquivoWebserviceArqs.Caixa,
                                arquivoWebserviceArqs.ChaveNFe);
                        }
                    }
                    else
                    {
                        // Remove arquivo temporários de cstat 539 caso insira registro no wsarq
                        XMLPendenteBDMysql.RemoverNFCePendenteProcessamentoInsert(
                            TipoArquivo.XML_NORMAL, dados.Loja,
                            Convert.ToInt32(dados.DadosTX.Caixa),
                            arquivoWebserviceArqs.ChaveNFe);
                    }

                }

                // Other TipoProc values skip only this follow-up. RenneTra below runs regardless.
                if (dados.TipoProc == 1 || dados.TipoProc == 3)
                {
                    ProcessamentosNFCe processamentos = new ProcessamentosNFCe();

                    // Uses the same eight key digits as Rv, here as a long. DataMov is passed as
                    // the raw string and not as the parsed date.
                    var loglong = Convert.ToInt64(dados.StrRetorno.protNFe.infProt.chNFe.Substring(35, 8));
                    Util.CriarLog(string.Format("#[" + dados.StrRetorno.protNFe.infProt.chNFe + "]# Processando LogCfe rv: {0}", loglong), "WsNFCe", "ThProcXML_Normal");

                    processamentos.Processar_NFCe(
                        dados.RetXML,
                        ProcessamentosNFCe.TipoXML.NFCeNormal,
                        loglong,
                        Convert.ToInt32(dados.DadosTX.Loja),
                        Convert.ToInt32(dados.DadosTX.Caixa),
                        dados.DadosTX.DataMov,
                        "00",
                        true//Sempre enviar atualizar Logoff 
                    );
                }

                //Processar o RenneTra
                Util.CriarLog("#[" + dados.StrRetorno.protNFe.infProt.chNFe + "]# - Processando RenneTra", "WsNFCe", "ThProcXML_Normal");
                // RenneTra runs for every TipoProc and also after a skipped recording. The file
                // name must match the one saved to disk.
                RenneTra.clsGED ged = new RenneTra.clsGED();
                // Receives RenneTra's result by reference, and this method does not read it
                // afterwards.
                object objRetorno = null;
                ged.GED_ProcessarEnvio("NFe" + dados.StrRetorno.protNFe.infProt.chNFe + "-procNFe.xml." + Convert.ToInt32(dados.DadosTX.Caixa).ToString("000"), dados.RetXML, dados.Loja, ref objRetorno);
            }
            catch (Exception ex2)
            {
                // Any failure in recording, follow-up or RenneTra queues the XML for
                // reprocessing. It uses the same rename-then-save sequence as the missing-record
                // path.
                Util.CriarLog("#[" + dados.StrRetorno.protNFe.infProt.chNFe + "]# Erro (" +
                    dados.DadosTX.TipoArquivo + "):" + ex2.Message, "WsNFCe", "ProcessarWSLinear", false, true);

                // Uses Loja and Caixa converted from DadosTX, because the record may not have been
                // built when the failure happened. An exception thrown inside this catch leaves
                // the method.
                if (!XMLPendenteBDMysql.RenomearNFCePendenteProcessamentoInsert(
                    TipoArquivo.XML_NORMAL,
                    Convert.ToInt32(dados.DadosTX.Loja),
                    Convert.ToInt32(dados.DadosTX.Caixa),
                    dados.StrRetorno.protNFe.infProt.chNFe))
                {
                    XMLPendenteBDMysql.SalvarNFCePendenteProcessamento(
                        TipoArquivo.XML_NORMAL,
                        dados.RetXML,
                        Convert.ToInt32(dados.DadosTX.Loja),
                        Convert.ToInt32(dados.DadosTX.Caixa),
                        dados.StrRetorno.protNFe.infProt.chNFe);
                }

                // The record exists only if the failure came after it was created, so an exception
                // during XML parsing or date handling skips the corruption check.
                if (arquivoWebserviceArqs is not null
                    && !string.IsNullOrEmpty(arquivoWebserviceArqs.NomeTabela))
                {
                    Util.VerificaErroCorrompimento(
                        ex2.Message,
                        ex2.HResult,
                        arquivoWebserviceArqs.NomeTabela);
                }
            }
        }
    }
}
