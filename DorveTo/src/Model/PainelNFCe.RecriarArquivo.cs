/*
 * Rebuilds one NFC-e XML file for a data row and copies or writes it into strPath, returning true
 * unless an exception escapes. The path tried depends on the row status. First it tries files kept
 * in the database. Then it looks in the dated local archive, first without and then with a
 * Filial-NN subfolder. Next it asks the web service (WsConsultarChaveNFCe, or
 * WsNFCe.InutilizarNFCe for status 4). Last, it has clsRecriar rebuild the XML from database data.
 * The ref parameter pathDestino reports the last file produced, and the query result
 * retornoConsulta is shared between the authorized and cancellation steps.
 */
#region

using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Xml;
using EvneNex;
using EvneNex.DB;
using EvneNex.Model;
using EvneNex.Model.DTOs;
using Exception = System.Exception;

#endregion
namespace DorveTo.Model
{
    public partial class PainelNFCe
    {
        /// <summary>
        /// Returns true both when a file is produced and when nothing is found or the status is not
        /// handled. It returns false only when an exception is caught, such as a failed conversion
        /// of a row column, a failed lookup or a file I/O error. pathDestino is left unchanged when
        /// no step produces a file. iTipo_Arq is forwarded to the web-service query and also
        /// selects the -Pendente name for statuses 5 and 9.
        /// </summary>
        public bool RecriarArquivo(DataRow row, bool InserirExtensaoCaixa, int nStatus, string strPath, int iFilial,
    ref string pathDestino, int iTipo_Arq = 0, bool recriarApenasAutorizado = false, bool recriarApenasCancelado = false)
        {
            // Set on every exit path that reaches the end of the method. The early return for
            // database-stored files bypasses it.
            bool flag;
            Empresa empresa;
            // Reused throughout as the source path for archive lookups and as the target path for
            // rebuilt files. Each branch assigns it before use.
            string strPathFile = "";
            string sufixArq = "";
            string strAux = "";
            // obj and strAux are only passed by ref to RecriarXMLMYSQL. Their values are never
            // read here.
            object obj = null;
            // Both query outputs start null, so the cancellation step can tell whether the
            // authorized step already queried the service.
            object xmlRetornoConsulta = null;
            clsRecriar _clsRecriar = new clsRecriar();
            string strRetorno = "";
            try
            {
                // A status of zero means the caller did not choose one, so the stored status_arq
                // of the row is used.
                if (nStatus == 0)
                {
                    nStatus = Convert.ToInt32(row["status_arq"]);
                }
                // Statuses outside this set skip all work and still return true.
                if ((nStatus == 1 || nStatus == 2 || nStatus == 3 || nStatus == 4 || nStatus == 9 || nStatus == 5 || nStatus == 10))
                {
                    // Every numeric column goes through Convert. A DBNull or non-numeric value
                    // throws here and ends in the catch block with false.
                    WSRow wSRow = new WSRow()
                    {
                        strDataRec = row["data"].ToString(),
                        StrChaveNFe = row["chavenfe"].ToString(),
                        nCaixa = Convert.ToInt32(row["caixa"]),
                        StrProtocoloNFCe = row["wsnprot_trans"].ToString(),
                        nLojaNFCe = Convert.ToInt32(row["loja"]),
                        iSerieNFCe = Convert.ToInt32(row["serie"]),
                        lNumNFCe = Convert.ToInt32(row["Num_NFCe"]),
                        lNRV = Convert.ToInt32(row["RV"]),
                        iTipoArq = Convert.ToInt32(row["tipo_arq"]),
                        idregistro = Convert.ToDouble(row["id"])
                    };
                    wSRow.nStatus = nStatus;
                    string strChaveNFe = wSRow.StrChaveNFe;
                    // With no stored protocol, the access key takes its place. This matters for
                    // status 4, whose archive file name is built from StrProtocoloNFCe.
                    if (string.IsNullOrEmpty(wSRow.StrProtocoloNFCe))
                    {
                        wSRow.StrProtocoloNFCe = strChaveNFe;
                    }
                    // The suffix is a dot plus the register number padded to three digits. For
                    // example, register 5 gives ".005", which is then re-appended to destination
                    // names.
                    if (InserirExtensaoCaixa)
                    {
                        sufixArq = String.Concat(".", wSRow.nCaixa.ToString("000"));
                    }
                    else
                    {
                        sufixArq = "";
                    }
                    // The company is resolved from the store number of the row. It is needed for
                    // its code in the layout lookup and for signature validation.
                    empresa = Empresa.LocalizarPorCodigo((long)wSRow.nLojaNFCe, false);
                    // The layout version is read per company. An empty result falls back to "4.00"
                    // a few lines below.
                    wSRow.LayoutNFCe = DBHelper.LerNome("parametro", string.Concat("empresa = ", Convert.ToString(empresa.Emp_Codigo), " and pr_chave = 'PDV_NFCE_VERSAO_LAYOUT'"), "pr_valor", "C", "", "", null);
                    // The environment parameter is read without a company filter. A zero result,
                    // which covers an empty or missing value if LerNome returns it as zero, is
                    // replaced by 1 before being passed to RecriarXMLMYSQL.
                    int num = Convert.ToInt32(DBHelper.LerNome("parametro", "pr_chave = 'PDV_NFCE_TIPO_AMBIENTE'", "pr_valor", "N", "", "", null));
                    if (num == 0)
                    {
                        num = 1;
                    }

                    if (string.IsNullOrEmpty(wSRow.LayoutNFCe))
                    {
                        wSRow.LayoutNFCe = "4.00";
                    }

                    dynamic listArq = null;
                    dynamic retornoConsulta = null;
                    var list = new List<WSRow> { wSRow };
                    // Asks the database for stored copies of this row's XML.
                    // recriarApenasCancelado is forwarded so the lookup can be limited to
                    // cancellation files.
                    Util.RecuperarXML_BD(ref listArq, list, recriarApenasCancelado);
                    // When stored files exist, they are written out and the method returns at
                    // once, so no archive lookup, service query or status-specific branch runs.
                    if (listArq != null && listArq.Count > 0)
                    {
                        foreach (var arq in (IEnumerable)listArq)
                        {
                            FileParameter file = (FileParameter)arq;
                            if (InserirExtensaoCaixa)
                            {
                                // With the register extension wanted, the stored file name is used
                                // unchanged under strPath.
                                strPathFile = string.Format(string.Concat(strPath, "\\{0}"), file.FileName);
                            }
                            else
                            {
                                // Otherwise the last three characters of the stored name are
                                // parsed as a number. A positive value means a register extension,
                                // and the last four characters are dropped. For example,
                                // "NFe<key>-procNFe.xml.005" becomes "NFe<key>-procNFe.xml". A
                                // non-numeric ending makes int.Parse throw, and the method returns
                                // false.
                                if ((int.Parse(file.FileName.Substring(file.FileName.Length - 3)) <= 0 ? false : true))
                                {
                                    strPathFile = string.Format(string.Concat(strPath, "\\{0}"), file.FileName.Substring(0, Convert.ToInt32(file.FileName.Length - 4)));
                                }
                            }
                            // ValidaPath is called on each directory before writing. It appears to
                            // prepare the folder for the write that follows.
                            Util.ValidaPath(Path.GetDirectoryName(strPathFile));

                            using (StreamWriter streamWriter = new StreamWriter(strPathFile))
                            {
                                streamWriter.WriteLine(file.File);
                            }
                            // With several stored files, pathDestino ends up naming the last one
                            // written.
                            pathDestino = strPathFile;
                        }
                        return true;
                    }
                    // Statuses 1 and 2 both can produce the authorized file, and status 2 can also
                    // produce the cancellation file below.
                    if ((nStatus == 2) || (nStatus == 1))
                    {
                        // Status 1 always rebuilds the authorized file. Status 2 does so only when
                        // recriarApenasAutorizado is set; otherwise it goes straight to the
                        // cancellation step.
                        if ((recriarApenasAutorizado || nStatus == 1))
                        {
                            // Archive path: base directory, then NFCe, a month-year folder
                            // (MM-yyyy), a day folder such as "Dia-07", then NFe<key>-procNFe.xml
                            // with the three-digit register as extension.
                            strPathFile = String.Concat(clsGeralBM.RetornaDiretorioBase(), "NFCe\\", Convert.ToDateTime(wSRow.strDataRec).ToString("MM-yyyy"), "\\Dia-", Convert.ToDateTime(wSRow.strDataRec).Day.ToString("00"), "\\NFe", strChaveNFe, "-procNFe.xml." + wSRow.nCaixa.ToString("000"));

                            Util.CriarLog("RecriarArquivo StrPathFile = " + strPathFile, "", "", false, false, false, false, TipoLog.Informacao);

                            Util.ValidaPath(Path.GetDirectoryName(strPathFile));

                            // The file must exist and pass the Autorizada protocol and signature
                            // check. strPathFile is passed by ref, so the copy uses whatever path
                            // the check leaves there.
                            if (File.Exists(strPathFile) && clsGeral.ValidarProtocoloAssinaturaXML(WSStatus.Autorizada, ref strPathFile, wSRow, empresa, CodigoModelo.ModeloNFCe))
                            {
                                Util.CriarLog("RecriarArquivo achou " + strPath + "\\" + Path.GetFileNameWithoutExtension(strPathFile) + sufixArq, "", "", false, false, false, false, TipoLog.Informacao);

                                // GetFileNameWithoutExtension strips only the ".005" register
                                // extension, leaving "NFe<key>-procNFe.xml". sufixArq then puts
                                // ".005" back or adds nothing, depending on InserirExtensaoCaixa.
                                pathDestino = strPath + "\\" + Path.GetFileNameWithoutExtension(strPathFile) + sufixArq;

                                Util.ValidaPath(Path.GetDirectoryName(pathDestino));

                                // An existing destination is deleted first, although File.Copy
                                // below also overwrites.
                                if (File.Exists(pathDestino))
                                {
                                    File.Delete(pathDestino);
                                }
                                File.Copy(strPathFile, pathDestino, true);
                            }
                            else
                            {
                                // The second archive layout adds a two-digit Filial-NN folder for
                                // the store between the day folder and the file name.
                                strPathFile = String.Concat(clsGeralBM.RetornaDiretorioBase(), "NFCe\\", Convert.ToDateTime(wSRow.strDataRec).ToString("MM-yyyy"), "\\Dia-", Convert.ToDateTime(wSRow.strDataRec).Day.ToString("00"), "\\Filial-", wSRow.nLojaNFCe.ToString("00"), "\\NFe", strChaveNFe, "-procNFe.xml." + wSRow.nCaixa.ToString("000"));

                                Util.CriarLog("RecriarArquivo2 StrPathFile = " + strPathFile, "", "", false, false, false, false, TipoLog.Informacao);

                                Util.ValidaPath(Path.GetDirectoryName(strPathFile));

                                if (File.Exists(strPathFile) && clsGeral.ValidarProtocoloAssinaturaXML(WSStatus.Autorizada, ref strPathFile, wSRow, empresa, CodigoModelo.ModeloNFCe))
                                {
                                    Util.CriarLog("RecriarArquivo2 achou " + strPath + "\\" + Path.GetFileNameWithoutExtension(strPathFile) + sufixArq, "", "", false, false, false, false, TipoLog.Informacao);

                                    pathDestino = strPath + "\\" + Path.GetFileNameWithoutExtension(strPathFile) + sufixArq;

                                    Util.ValidaPath(Path.GetDirectoryName(pathDestino));

                                    if (File.Exists(pathDestino))
                                    {
                                        File.Delete(pathDestino);
                                    }
                                    File.Copy(strPathFile, pathDestino, true);
                                }
                                else
                                {
                                    Util.CriarLog("RecriarArquivo3 recriando arquivo", "", "", false, false, false, false, TipoLog.Informacao);

                                    // Both query outputs are cleared so that only this call's
                                    // result decides the file type and content below.
                                    retornoConsulta = null;
                                    xmlRetornoConsulta = null;
                                    WsConsultarChaveNFCe(wSRow.nCaixa, wSRow.nLojaNFCe, strChaveNFe, ref xmlRetornoConsulta, ref retornoConsulta, wSRow.lNumNFCe, wSRow.iSerieNFCe, wSRow.lNRV, wSRow.strDataRec, wSRow.idregistro, iTipo_Arq);
                                    // With no answer or no parsed return, the ContOff branch below
                                    // is used with empty content.
                                    if (retornoConsulta != null && retornoConsulta.strRetorno != null)
                                    {
                                        // The cStat value of the service answer picks the file
                                        // name and the content handed to RecriarXMLMYSQL. This
                                        // first group keeps the -procNFe name with the full
                                        // returned XML.
                                        if (Convert.ToInt16(retornoConsulta.strRetorno.cStat) == 100 || Convert.ToInt16(retornoConsulta.strRetorno.cStat) == 150)
                                        {
                                            strPathFile = strPath + "\\NFe" + strChaveNFe + "-procNFe.xml" + sufixArq;

                                            strRetorno = retornoConsulta.RetXML;
                                        }
                                        else if (Convert.ToInt16(retornoConsulta.strRetorno.cStat) == 101 || Convert.ToInt16(retornoConsulta.strRetorno.cStat) == 128)
                                        {
                                            strPathFile = strPath + "\\NFe" + strChaveNFe + "-procNFe.xml" + sufixArq;

                                            // For this group, only the protNFe part of the answer
                                            // is serialized and used. A serialization failure
                                            // leaves the content empty instead of failing the
                                            // whole method.
                                            try
                                            {
                                                strRetorno = Util.Serializar(retornoConsulta.strRetorno.protNFe).InnerXml;
                                                // Both forms of the XML declaration are removed, so
                                                // the fragment can be embedded in the rebuilt
                                                // document.
                                                strRetorno = strRetorno.Replace("<?xml version=\"1.0\" encoding=\"utf-8\"?>", "");
                                                strRetorno = strRetorno.Replace("<?xml version=\"1.0\"?>", "");
                                            }
                                            catch (Exception)
                                            {
                                                strRetorno = "";
                                            }
                                        }
                                        else if (Convert.ToInt16(retornoConsulta.strRetorno.cStat) == 110 || Convert.ToInt16(retornoConsulta.strRetorno.cStat) == 205 || Convert.ToInt16(retornoConsulta.strRetorno.cStat) == 301 || Convert.ToInt16(retornoConsulta.strRetorno.cStat) == 302 || Convert.ToInt16(retornoConsulta.strRetorno.cStat) == 303)
                                        {
                                            // This cStat group produces a -DenegNFe file with the
                                            // full returned XML.
                                            strPathFile = strPath + "\\NFe" + strChaveNFe + "-DenegNFe.xml" + sufixArq;

                                            strRetorno = retornoConsulta.RetXML;
                                        }
                                        else
                                        {
                                            // Any other cStat produces a -ContOff file with no
                                            // protocol content.
                                            strPathFile = strPath + "\\NFe" + strChaveNFe + "-ContOff.xml" + sufixArq;

                                            strRetorno = "";
                                        }
                                    }
                                    else
                                    {
                                        strPathFile = strPath + "\\NFe" + strChaveNFe + "-ContOff.xml" + sufixArq;

                                        strRetorno = "";
                                    }
                                    // RecriarXMLMYSQL rebuilds the document from database data and
                                    // writes it to strPathFile together with strRetorno. Dates,
                                    // layout and environment come from the values gathered above.
                                    _clsRecriar.RecriarXMLMYSQL(ref strChaveNFe, ref obj, ref strAux, wSRow.nLojaNFCe.ToString(), wSRow.nCaixa.ToString(), wSRow.iSerieNFCe.ToString(), wSRow.lNumNFCe.ToString(), wSRow.lNRV.ToString(), false, wSRow.strDataRec, wSRow.strDataRec, wSRow.LayoutNFCe, num, strPathFile, strRetorno, 0.0, false, false);
                                    // The rebuilt file is reported as the result. A later
                                    // cancellation step may still replace it.
                                    pathDestino = strPathFile;
                                }
                            }
                        }
                        // The cancellation file is produced only for status 2 when not limited to
                        // the authorized file.
                        if ((!recriarApenasAutorizado && nStatus == 2))
                        {
                            // Cancellations are archived under a Cancelamentos subfolder of the
                            // day folder as NFe<key>-CancNFe.xml plus the register extension.
                            strPathFile = string.Concat(clsGeralBM.RetornaDiretorioBase(), "NFCe\\", Convert.ToDateTime(wSRow.strDataRec).ToString("MM-yyyy"), "\\Dia-", Convert.ToDateTime(wSRow.strDataRec).Day.ToString("00"), "\\Cancelamentos\\NFe", strChaveNFe, "-CancNFe.xml." + wSRow.nCaixa.ToString("000"));
                            Util.ValidaPath(Path.GetDirectoryName(strPathFile));

                            // Here the copy overwrites without a prior delete, and the destination
                            // name again swaps the register extension for sufixArq.
                            if (File.Exists(strPathFile))
                            {
                                pathDestino = string.Concat(strPath, "\\", Path.GetFileNameWithoutExtension(strPathFile), sufixArq);
                                Util.ValidaPath(Path.GetDirectoryName(string.Concat(strPath, "\\", Path.GetFileNameWithoutExtension(strPathFile), sufixArq)));
                                File.Copy(strPathFile, string.Concat(strPath, "\\", Path.GetFileNameWithoutExtension(strPathFile), sufixArq), true);
                            }
                            else
                            {
                                // The second attempt looks in the Filial-NN variant of the
                                // Cancelamentos folder.
                                strPathFile = String.Concat(clsGeralBM.RetornaDiretorioBase(), "NFCe\\", Convert.ToDateTime(wSRow.strDataRec).ToString("MM-yyyy"), "\\Dia-", Convert.ToDateTime(wSRow.strDataRec).Day.ToString("00"), "\\Filial-", wSRow.nLojaNFCe.ToString("00"), "\\Cancelamentos\\NFe", strChaveNFe, "-CancNFe.xml." + wSRow.nCaixa.ToString("000"));
                                Util.ValidaPath(Path.GetDirectoryName(strPathFile));

                                if (File.Exists(strPathFile))
                                {
                                    pathDestino = string.Concat(strPath, "\\", Path.GetFileNameWithoutExtension(strPathFile), sufixArq);
                                    Util.ValidaPath(Path.GetDirectoryName(pathDestino));

                                    File.Copy(strPathFile, pathDestino, true);
                                }
                                else
                                {
                                    // The service is queried again only when no earlier answer
                                    // carries the event XML. With the flags used here, the
                                    // authorized step never ran in this path, so retornoConsulta
                                    // is still null and a query is always made.
                                    if (retornoConsulta == null || string.IsNullOrEmpty(retornoConsulta.strXmlRetEv))
                                    {
                                        WsConsultarChaveNFCe(wSRow.nCaixa, wSRow.nLojaNFCe, strChaveNFe, ref xmlRetornoConsulta, ref retornoConsulta, wSRow.lNumNFCe, wSRow.iSerieNFCe, wSRow.lNRV, wSRow.strDataRec, wSRow.idregistro, iTipo_Arq);
                                    }

                                    // Without event XML, no cancellation file is written.
                                    // pathDestino keeps its earlier value and the method still
                                    // returns true.
                                    if (retornoConsulta != null && !string.IsNullOrEmpty(retornoConsulta.strXmlRetEv))
                                    {
                                        // The event XML is parsed and re-serialized through
                                        // InnerXml before saving. Whitespace is not preserved, so
                                        // insignificant formatting is dropped. Malformed XML
                                        // throws and yields false.
                                        XmlDocument xmlDocument = new XmlDocument
                                        {
                                            PreserveWhitespace = false
                                        };
                                        xmlDocument.LoadXml(retornoConsulta.strXmlRetEv);
                                        pathDestino = string.Concat(strPath, "\\", Path.GetFileNameWithoutExtension(strPathFile), sufixArq);
                                        Util.ValidaPath(Path.GetDirectoryName(string.Concat(strPath, "\\", Path.GetFileNameWithoutExtension(strPathFile), sufixArq)));
                                        Util.SalvarXML(xmlDocument.InnerXml, string.Concat(strPath, "\\", Path.GetFileNameWithoutExtension(strPathFile), sufixArq));
                                    }
                                }
                            }
                        }
                    }
                    // Statuses 3, 5 and 9 are rebuilt from the database only, with no archive
                    // lookup and no protocol content. These names always carry the register
                    // extension, whatever InserirExtensaoCaixa says.
                    if ((nStatus == 9 || nStatus == 5 || nStatus == 3))
                    {
                        // The -Pendente name is chosen for status 3 or whenever iTipo_Arq is 3.
                        // Statuses 5 and 9 otherwise get the -ContOff name.
                        if ((nStatus == 3 || iTipo_Arq == 3))
                        {
                            strPathFile = String.Concat(strPath, "\\NFe", strChaveNFe, "-Pendente.xml." + wSRow.nCaixa.ToString("000"));
                        }
                        else
                        {
                            strPathFile = String.Concat(strPath, "\\NFe", strChaveNFe, "-ContOff.xml." + wSRow.nCaixa.ToString("000"));
                        }
                        // No protocol content is passed, so the file holds only what the database
                        // rebuild produces.
                        _clsRecriar.RecriarXMLMYSQL(ref strChaveNFe, ref obj, ref strAux, wSRow.nLojaNFCe.ToString(), wSRow.nCaixa.ToString(), wSRow.iSerieNFCe.ToString(), wSRow.lNumNFCe.ToString(), wSRow.lNRV.ToString(), false, wSRow.strDataRec, wSRow.strDataRec, wSRow.LayoutNFCe, num, strPathFile, "", 0.0, false, false);
                        // The key is passed by ref to the rebuild, so any value it returns is
                        // stored back on the row object.
                        wSRow.StrChaveNFe = strChaveNFe;
                        pathDestino = strPathFile;

                        // The directory is prepared after the rebuild has already written to this
                        // path.
                        Util.ValidaPath(Path.GetDirectoryName(pathDestino));
                    }
                    // Status 4 looks for a numbering-gap file, falling back to requesting a new
                    // one from the service.
                    if ((nStatus == 4))
                    {
                        // The company is looked up again for the same store, although it is not
                        // used again in this branch.
                        empresa = Empresa.LocalizarPorCodigo((long)wSRow.nLojaNFCe, false);
                        // This file is named by StrProtocoloNFCe, which holds the access key when
                        // the row has no protocol. It lives in an Inutilizados subfolder.
                        strPathFile = String.Concat(clsGeralBM.RetornaDiretorioBase(), "NFCe\\", Convert.ToDateTime(wSRow.strDataRec).ToString("MM-yyyy"), "\\Dia-", Convert.ToDateTime(wSRow.strDataRec).Day.ToString("00"), "\\Inutilizados\\NFe", wSRow.StrProtocoloNFCe, "-InutNFe.xml." + wSRow.nCaixa.ToString("000"));
                        Util.ValidaPath(Path.GetDirectoryName(strPathFile));
                        if (File.Exists(strPathFile))
                        {
                            pathDestino = string.Concat(strPath, "\\", Path.GetFileNameWithoutExtension(strPathFile), sufixArq);
                            Util.ValidaPath(Path.GetDirectoryName(pathDestino));
                            File.Copy(strPathFile, pathDestino, true);
                        }
                        else
                        {
                            strPathFile = String.Concat(clsGeralBM.RetornaDiretorioBase(), "NFCe\\", Convert.ToDateTime(wSRow.strDataRec).ToString("MM-yyyy"), "\\Dia-", Convert.ToDateTime(wSRow.strDataRec).Day.ToString("00"), "\\Filial-", wSRow.nLojaNFCe.ToString("00"), "\\Inutilizados\\NFe", wSRow.StrProtocoloNFCe, "-InutNFe.xml." + wSRow.nCaixa.ToString("000"));
                            Util.ValidaPath(Path.GetDirectoryName(strPathFile));
                            if (File.Exists(strPathFile))
                            {
                                pathDestino = string.Concat(strPath, "\\", Path.GetFileNameWithoutExtension(strPathFile), sufixArq);
                                Util.ValidaPath(Path.GetDirectoryName(pathDestino));
                                if (File.Exists(pathDestino))
                                {
                                    File.Delete(pathDestino);
                                }
                                File.Copy(strPathFile, pathDestino, true);
                            }
                            else
                            {
                                // Cleared, although this branch does not read it afterwards.
                                retornoConsulta = null;

                                // The request covers a single number, because the start and end
                                // are both the row's NFC-e number. It is dated now and carries a
                                // fixed reason text.
                                var inutilizacaoDto = new InutilizacaoDto()
                                {
                                    Caixa = wSRow.nCaixa,
                                    SerieNFCe = wSRow.iSerieNFCe.ToString(),
                                    Data = DateTime.Now,
                                    Loja = wSRow.nLojaNFCe,
                                    MotivoInut = "Falha no processamento da sequencia",
                                    NumINI = wSRow.lNumNFCe,
                                    NumFIM = wSRow.lNumNFCe,
                                    ChaveNFCe = strChaveNFe
                                };

                                // Asks the service to record the numbering gap. The answer decides
                                // whether a protocol XML can be saved.
                                var retornoInutilizacao = WsNFCe.InutilizarNFCe(inutilizacaoDto);

                                var   xmlProtocoloInutilizacaoNota = "";

                                bool validaRecriarProtocolo = false;

                                // A missing answer or missing infInut falls through to rebuilding
                                // the protocol tag locally.
                                if (retornoInutilizacao != null && retornoInutilizacao.Response.infInut != null)
                                {
                                    // Only these cStat values produce a file. Any other value
                                    // leaves validaRecriarProtocolo false, so nothing is written
                                    // and pathDestino is unchanged.
                                    if (retornoInutilizacao.Response.infInut.cStat == 102 || retornoInutilizacao.Response.infInut.cStat == 206 || retornoInutilizacao.Response.infInut.cStat == 563)
                                    {
                                        // With a protocol number, the whole service response is
                                        // serialized. Without one, the protocol tag is rebuilt
                                        // from the row data.
                                        if (!String.IsNullOrEmpty(retornoInutilizacao.Response.infInut.nProt))
                                        {
                                            xmlProtocoloInutilizacaoNota = Util.Serializar(retornoInutilizacao.Response, null).InnerXml;
                                            validaRecriarProtocolo = true;
                                        }
                                        else if (clsRecriar.RecriarTagProtocoloXML(WSStatus.Inutilizada, wSRow, ref xmlProtocoloInutilizacaoNota, null) && !String.IsNullOrEmpty(xmlProtocoloInutilizacaoNota))
                                        {
                                            validaRecriarProtocolo = true;
                                        }
                                    }
                                }
                                else if (clsRecriar.RecriarTagProtocoloXML(WSStatus.Inutilizada, wSRow, ref xmlProtocoloInutilizacaoNota, null) && !String.IsNullOrEmpty(xmlProtocoloInutilizacaoNota))
                                {
                                    validaRecriarProtocolo = true;
                                }

                                // The protocol XML is parsed and saved under the Inutilizados file
                                // name, with the register extension replaced by sufixArq. Parsing
                                // failures end in the catch block.
                                if (validaRecriarProtocolo)
                                {
                                    XmlDocument xmlDocument = new XmlDocument
                                    {
                                        PreserveWhitespace = false
                                    };
                                    xmlDocument.LoadXml(xmlProtocoloInutilizacaoNota);
                                    pathDestino = string.Concat(strPath, "\\", Path.GetFileNameWithoutExtension(strPathFile), sufixArq);
                                    Util.ValidaPath(Path.GetDirectoryName(pathDestino));
                                    Util.SalvarXML(xmlDocument.InnerXml, pathDestino);
                                }
                            }
                        }
                    }
                    // Status 10 follows the same pattern as cancellation, using the Denegados
                    // archive folder.
                    if ((nStatus == 10))
                    {
                        // The first attempt looks in a Denegados subfolder of the day folder, for
                        // NFe<key>-DenegNFe.xml plus the register extension.
                        strPathFile = string.Concat(clsGeralBM.RetornaDiretorioBase(), "NFCe\\", Convert.ToDateTime(wSRow.strDataRec).ToString("MM-yyyy"), "\\Dia-", Convert.ToDateTime(wSRow.strDataRec).Day.ToString("00"), "\\Denegados\\NFe", strChaveNFe, "-DenegNFe.xml." + wSRow.nCaixa.ToString("000"));
                        Util.ValidaPath(Path.GetDirectoryName(strPathFile));
                        if (File.Exists(strPathFile))
                        {
                            pathDestino = string.Concat(strPath, "\\", Path.GetFileNameWithoutExtension(strPathFile), sufixArq);
                            Util.ValidaPath(Path.GetDirectoryName(pathDestino));
                            File.Copy(strPathFile, pathDestino, true);
                        }
                        else
                        {
                            // The Filial-NN variant is only tested with File.Exists, without
                            // preparing its directory first.
                            strPathFile = String.Concat(clsGeralBM.RetornaDiretorioBase(), "NFCe\\", Convert.ToDateTime(wSRow.strDataRec).ToString("MM-yyyy"), "\\Dia-", Convert.ToDateTime(wSRow.strDataRec).Day.ToString("00"), "\\Filial-", wSRow.nLojaNFCe.ToString("00"), "\\Denegados\\NFe", strChaveNFe, "-DenegNFe.xml." + wSRow.nCaixa.ToString("000"));
                            if (File.Exists(strPathFile))
                            {
                                pathDestino = string.Concat(strPath, "\\", Path.GetFileNameWithoutExtension(strPathFile), sufixArq);
                                Util.ValidaPath(Path.GetDirectoryName(pathDestino));
                                File.Copy(strPathFile, pathDestino, true);
                            }
                            else
                            {
                                // When neither archive copy exists, the service is queried and the
                                // -DenegNFe file is always rebuilt from the database.
                                WsConsultarChaveNFCe(wSRow.nCaixa, wSRow.nLojaNFCe, strChaveNFe, ref xmlRetornoConsulta, ref retornoConsulta, wSRow.lNumNFCe, wSRow.iSerieNFCe, wSRow.lNRV, wSRow.strDataRec, wSRow.idregistro, iTipo_Arq);
                                strPathFile = strPath + "\\NFe" + strChaveNFe + "-DenegNFe.xml" + sufixArq;
                                // The returned XML is attached only for the same cStat group that
                                // the authorized step maps to -DenegNFe. Any other answer gives a
                                // file without protocol content.
                                if (retornoConsulta != null && retornoConsulta.strRetorno != null && (Convert.ToInt16(retornoConsulta.strRetorno.cStat) == 110 || Convert.ToInt16(retornoConsulta.strRetorno.cStat) == 205 || Convert.ToInt16(retornoConsulta.strRetorno.cStat) == 301 || Convert.ToInt16(retornoConsulta.strRetorno.cStat) == 302 || Convert.ToInt16(retornoConsulta.strRetorno.cStat) == 303))
                                {
                                    strRetorno = retornoConsulta.RetXML;
                                }
                                else
                                {
                                    strRetorno = "";
                                }
                                // Rebuilds the -DenegNFe file under strPath with the sufixArq
                                // ending, and reports that path as the result.
                                _clsRecriar.RecriarXMLMYSQL(ref strChaveNFe, ref obj, ref strAux, wSRow.nLojaNFCe.ToString(), wSRow.nCaixa.ToString(), wSRow.iSerieNFCe.ToString(), wSRow.lNumNFCe.ToString(), wSRow.lNRV.ToString(), false, wSRow.strDataRec, wSRow.strDataRec, wSRow.LayoutNFCe, num, strPathFile, strRetorno, 0.0, false, false);
                                pathDestino = strPathFile;
                            }
                        }

                    }
                    // Reached whether or not any branch found or produced a file.
                    flag = true;
                }
                else
                {
                    // Unhandled statuses are reported as success so callers continue.
                    flag = true;
                }

            }
            catch (Exception exception1)
            {
                Exception exception = exception1;

                // Every failure is logged with message and stack trace at Informacao level, and is
                // not rethrown.
                Util.CriarLog("Falha ao RecriarArquivo " + exception.Message + " / " + exception.StackTrace, "PainelNFCe", "RecriarArquivo", false, false, false, false, TipoLog.Informacao);

                // false is the only signal to the caller that the rebuild failed. pathDestino may
                // already hold a path set before the failure.
                flag = false;
            }
            return flag;
        }
    }
}
