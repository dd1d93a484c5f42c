/*
 * Queries SEFAZ for the status of one NFC-e access key and mirrors the answer into the local
 * database. ConsultaChaveNFCe calls sefazService.wsConsultaChave with model "65". If that call
 * returns true, it branches on the returned cStat. Depending on the code, it rewrites rows in a
 * per-period wslinear…_arqs table or a per-company, per-period log…cfe table, hands cancellations
 * to ProcessamentoDadosNFCe, or rebuilds the XML through MonitorNFCe. The status checks are
 * separate if statements, so one code can run several blocks; 217, 613 and 562 each run the shared
 * cod_sit update and then their own block. Results reach the caller through the return value and
 * the ref parameters RetornoEv, StrErros and RetXML.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization;
using System.Web;
using System.Web.Http;
using System.Net.Http;
using System.Net.NetworkInformation;
using System.Net.Mail;
using System.Security.Cryptography;
using System.Xml;
using VelleTo;
using System.Security.Cryptography.X509Certificates;

namespace DorveTo.Model
{
    public partial class WsNFCe
    {
        #region CONSULTAS

        /// <summary>
        /// Realiza a consulta da chave de uma NFC-E
        /// </summary>
        static LinearEstruturaXML.NFE.BaseNF.Servicos.ConsSitNFe.retConsSitNFe ConsultaChaveNFCe(EvneNex.Services.SefazService sefazService, 
                                                                                                EvneNex.Model.Empresa empresa, 
                                                                                                string chaveNfce, string layoutNFCe, 
                                                                                                EvneNex.Model.WSFiltros filtros,
                                                                                                DorveTo.Controllers.WsNFCeController.DadosTX dadosTX, 
                                                                                                ref string RetornoEv, ref string StrErros, ref string RetXML)
        {
                 EvneNex.Util.CriarLog("CONSULTA CHAVE NFCE", "", "", true, false);
                
                // retorno is declared dynamic, so cStat, xMotivo and protNFe.infProt are bound at
                // runtime. If the object wsConsultaChave hands back through ref lacks one of these
                // members, the failure is a runtime binder exception, not a compile error.
                dynamic retorno = new LinearEstruturaXML.NFE.BaseNF.Servicos.ConsSitNFe.retConsSitNFe();
                string csqlAtualizar = "";
                // RetXML receives the raw response text by reference. retorno can be filled and is
                // still returned even when this call returns false.
                bool retWebservice = sefazService.wsConsultaChave(empresa, ref retorno, empresa.UF, chaveNfce, ref RetXML, "65", layoutNFCe);

                if (retorno != null)
                {
                    // For 101 and 135 the raw response is copied into RetornoEv for the caller,
                    // whether or not retWebservice is true. LoadXml throws XmlException on text
                    // that is not well-formed, so in that case RetornoEv is left unchanged and the
                    // exception propagates.
                    if (retorno.cStat == 101 || retorno.cStat == 135)
                    {
                        //recuperar o XML 
                        XmlDocument xmlCanc = new XmlDocument();
                        xmlCanc.LoadXml(RetXML);
                        RetornoEv = RetXML;
                    }
                }
                    
                // Every database write and every status handler below runs only when
                // wsConsultaChave returned true.
                if (retWebservice)
                {
                        // Characters at indexes 2 to 5 of the key become part of each table name
                        // built below, so a key with non-digits there is rejected before any SQL
                        // is composed. A null key, or one shorter than six characters, skips this
                        // check.
                        if (chaveNfce != null && chaveNfce.Length >= 6 && !chaveNfce.Substring(2, 4).All(char.IsDigit))
                        {
                            throw new ArgumentException("Chave de acesso inválida.", "chaveNfce");
                        }

                        //AUTORIZADO USO - 100, 150
                        if (retorno.cStat == 100 || retorno.cStat == 150)
                        {
                            // Table names come from the key: when the key starts "352406",
                            // Substring(4,2) is "06" and Substring(2,2) is "24", giving
                            // wslinear0624_arqs. The log tables use the two pairs in the opposite
                            // order, giving log…cfe2406.
                            EvneNex.Util.CriarLog("CONSULTANDO CHAVE NFCE AUTORIZACAO", "", "", false, false);
                            //tenho que atualizar o banco de dados sobre a consulta da chave, pois ele já pode não ter achado na sefaz
                            csqlAtualizar = "update wslinear" + chaveNfce.Substring(4, 2) + chaveNfce.Substring(2, 2) + "_arqs ws ";
                            // For authorization, the message, cStat and protocol number are taken
                            // from protNFe.infProt, not from the top-level fields, and status_arq
                            // is set to 1. The "where 1=1" lets the following clause always begin
                            // with AND.
                            csqlAtualizar += "set wsxmotivo ='" + EscaparSql(retorno.protNFe.infProt.xMotivo) + "',  wscstat = " + retorno.protNFe.infProt.cStat +
                                            ", wsNProt_trans ='" + EscaparSql(retorno.protNFe.infProt.nProt) + "', status_arq = 1 where 1=1 ";

                            // The caller's filtros.csqlFiltroWS is appended only when chaveNfce is
                            // null or empty and the filter is non-empty. Otherwise the row is
                            // matched by its escaped key. Each update and select below repeats
                            // this choice, using csqlFiltroLogCFe for the log tables.
                            if (String.IsNullOrEmpty(chaveNfce) && !String.IsNullOrEmpty(filtros.csqlFiltroWS))
                            {
                                csqlAtualizar += filtros.csqlFiltroWS;
                            }
                            else
                            {
                                csqlAtualizar = csqlAtualizar + " AND chavenfe = '" + EscaparSql(chaveNfce) + "'";
                            }

                            EvneNex.Util.CriarLog("Consulta Chave - atualizando tabela WSLinearArqs - csql: " + csqlAtualizar, "WsNFCe", "ProcessarWSLinear");
                            EvneNex.Model.BaseModel.ExecutaQuery(csqlAtualizar);

                            //agora a tabela do logX.cfe
                            csqlAtualizar = "update log" + Convert.ToInt32(empresa.Id).ToString("000") + "cfe" + chaveNfce.Substring(2, 2) + chaveNfce.Substring(4, 2) + " lc ";
                            // The log table name pads the company Id to three digits, so Id 7 with
                            // the key above gives log007cfe2406. The row's cod_sit becomes '00'.
                            csqlAtualizar += "set cod_sit = '00' where 1=1 ";
                            if (String.IsNullOrEmpty(chaveNfce) && !String.IsNullOrEmpty(filtros.csqlFiltroLogCFe))
                            {
                                csqlAtualizar += filtros.csqlFiltroLogCFe;
                            }
                            else
                            {
                                csqlAtualizar = csqlAtualizar + " AND chv_cfe = '" + EscaparSql(chaveNfce) + "'";
                            }

                            EvneNex.Util.CriarLog("Consulta Chave - atualizando tabela LogCFe - csql: " + csqlAtualizar, "WsNFCe", "ProcessarWSLinear");
                            EvneNex.Model.BaseModel.ExecutaQuery(csqlAtualizar);
                        }

                        //CANCELADA
                        if (retorno.cStat == 101 || retorno.cStat == 135)
                        {
                            EvneNex.Util.CriarLog(String.Format("CONSULTANDO CHAVE NFCE CANCELAMENTO cStat: {0}", retorno.cStat), "", "", false, false);

                            // Cancellation bookkeeping is delegated. The Cancelamento object
                            // carries the company Id as Loja, the protocol number from
                            // protNFe.infProt and the top-level xMotivo.
                            TaltaBex.Processamentos.NFCe.Core.ProcessamentoDadosNFCe processamentoDadosNFCe = new TaltaBex.Processamentos.NFCe.Core.ProcessamentoDadosNFCe();
                            TaltaBex.Models.Processamento.Cancelamento cancelamento = new TaltaBex.Models.Processamento.Cancelamento()
                            {
                                Loja = Convert.ToInt32(empresa.Id),
                                ChaveNFCe = chaveNfce,
                                Cstat = retorno.cStat,
                                ProtTransacao = retorno.protNFe.infProt.nProt,
                                Xmotivo = retorno.xMotivo
                            };
                            processamentoDadosNFCe.ProcessarDadosCancelamento(cancelamento);
                        }
                        
                        //DENEGADA
                        if (retorno.cStat == 303 || retorno.cStat == 205 || retorno.cStat == 302 || retorno.cStat == 301 || retorno.cStat == 110)
                        {
                            EvneNex.Util.CriarLog("CONSULTANDO CHAVE NFCE DENEGADO", "", "", false, false);
                            // This follows the same wslinear update shape as authorization, but
                            // the message and cStat come from the top-level response fields and
                            // status_arq becomes 10.
                            csqlAtualizar = "update wslinear" + chaveNfce.Substring(4, 2) + chaveNfce.Substring(2, 2) + "_arqs ws set wsxmotivo ='" + EscaparSql(retorno.xMotivo) + "',  wscstat = " +
                                            retorno.cStat +
                                            ",wsNProt_trans ='" + EscaparSql(retorno.protNFe.infProt.nProt);
                            csqlAtualizar = csqlAtualizar + "', status_arq = 10";
                            csqlAtualizar = csqlAtualizar + " where 1=1 ";

                            if (String.IsNullOrEmpty(chaveNfce) && !String.IsNullOrEmpty(filtros.csqlFiltroWS))
                            {
                                csqlAtualizar += filtros.csqlFiltroWS;
                            }
                            else
                            {
                                csqlAtualizar = csqlAtualizar + " AND chavenfe = '" + EscaparSql(chaveNfce) + "'";
                            }

                            EvneNex.Util.CriarLog("Consulta Chave - atualizando tabela WSLinearArqs - csql: " + csqlAtualizar, "WsNFCe", "ProcessarWSLinear");
                            EvneNex.Model.BaseModel.ExecutaQuery(csqlAtualizar);

                            csqlAtualizar = "update log" + empresa.Id.ToString("000") + "cfe" + chaveNfce.Substring(2, 2) + chaveNfce.Substring(4, 2) + " lc ";
                            // The log row is kept but marked cod_sit '04', with its monetary
                            // totals and tax bases zeroed and cnpj_cpf emptied.
                            csqlAtualizar += "set cod_sit = '04', vl_cfe = 0, vl_pis = 0, vl_cofins = 0, cnpj_cpf = '', vl_desc = 0, vl_merc = 0, vl_out_da = 0, vl_icms = 0, vl_pis_st = 0, vl_cofins_st = 0, bc_icms = 0, vl_fcp = 0, vl_frete = 0 where 1=1 ";
                            if (String.IsNullOrEmpty(chaveNfce) && !String.IsNullOrEmpty(filtros.csqlFiltroLogCFe))
                            {
                                csqlAtualizar += filtros.csqlFiltroLogCFe;
                            }
                            else
                            {
                                csqlAtualizar = csqlAtualizar + " AND chv_cfe = '" + EscaparSql(chaveNfce) + "'";
                            }

                            EvneNex.Util.CriarLog("Consulta Chave - atualizando tabela LogCFe - csql: " + csqlAtualizar, "WsNFCe", "ProcessarWSLinear");
                            EvneNex.Model.BaseModel.ExecutaQuery(csqlAtualizar);


                            //apagando os itens trib e pis da log
                            csqlAtualizar = "select * from log" + empresa.Id.ToString("000") + "cfe" + chaveNfce.Substring(2, 2) + chaveNfce.Substring(4, 2) + " lc where 1=1 ";

                            if (String.IsNullOrEmpty(chaveNfce) && !String.IsNullOrEmpty(filtros.csqlFiltroLogCFe))
                            {
                                csqlAtualizar += filtros.csqlFiltroLogCFe;
                            }
                            else
                            {
                                csqlAtualizar = csqlAtualizar + " AND chv_cfe ='" + EscaparSql(chaveNfce) + "'";
                            }

                            // The log row is read back only to obtain caixa, num_cfe, dt_doc and
                            // serie, because the companion trib and pis tables are matched on
                            // those four columns rather than on the key. Only the first returned
                            // row is used, with dt_doc rewritten as yyyy-MM-dd. A null or empty
                            // result skips both deletes.
                            List<TaltaBex.Model.LogCFe> logCFe = TaltaBex.Model.LogCFe.LocalizarPorQuery(csqlAtualizar);
                            if (logCFe != null)
                            {
                                if (logCFe.Count > 0)
                                {
                                    EvneNex.Model.BaseModel.ExecutaQuery("delete from log" + empresa.Id.ToString("000") + "cfe" + chaveNfce.Substring(2, 2) + chaveNfce.Substring(4, 2) + "trib where caixa = '" + EscaparSql(String.Format((logCFe[0].caixa), "0:000")) + "' and num_cfe = " + logCFe[0].num_cfe + " and dt_doc = '" + String.Format("{0:yyyy-MM-dd}", (Convert.ToDateTime(logCFe[0].dt_doc))) + "' and serie = " + logCFe[0].serie);
                                    EvneNex.Model.BaseModel.ExecutaQuery("delete from log" + empresa.Id.ToString("000") + "cfe" + chaveNfce.Substring(2, 2) + chaveNfce.Substring(4, 2) + "pis where caixa = '" + EscaparSql(String.Format((logCFe[0].caixa), "0:000")) + "' and num_cfe = " + logCFe[0].num_cfe + " and dt_doc = '" + String.Format("{0:yyyy-MM-dd}", (Convert.ToDateTime(logCFe[0].dt_doc))) + "' and serie = " + logCFe[0].serie);
                                }
                            }
                        }

                        // For 217, 613 and 562 the log row is first set to cod_sit '09', and rows
                        // already at '05' are left untouched. A failure here is logged and
                        // swallowed, so the code-specific blocks below still run.
                        if (retorno.cStat == 217 || retorno.cStat == 613 || retorno.cStat == 562)
                        {
                            try
                            {
                                csqlAtualizar = "update log" + empresa.Id.ToString("000") + "cfe" + chaveNfce.Substring(2, 2) + chaveNfce.Substring(4, 2) + " lc ";
                                csqlAtualizar += "set cod_sit = '09' where cod_sit <> '05' ";
                                if (String.IsNullOrEmpty(chaveNfce) && !String.IsNullOrEmpty(filtros.csqlFiltroLogCFe))
                                {
                                    csqlAtualizar += filtros.csqlFiltroLogCFe;
                                }
                                else
                                {
                                    csqlAtualizar = csqlAtualizar + " AND chv_cfe = '" + EscaparSql(chaveNfce) + "'";
                                }

                                EvneNex.Util.CriarLog("Consulta Chave - atualizando tabela LogCFe - csql: " + csqlAtualizar, "WsNFCe", "ProcessarWSLinear");
                                EvneNex.Model.BaseModel.ExecutaQuery(csqlAtualizar);
                            }
                            catch
                            {
                                EvneNex.Util.CriarLog("Consulta Chave - Erro ao atualizar tabela LogCFe - csql: " + csqlAtualizar, "WsNFCe", "ProcessarWSLinear");
                            }
                        }

                        if (retorno.cStat == 217)
                        {
                            string id = "";
                            // When the transmission data has a positive idregistro and iTipoArq,
                            // the XML is rebuilt by MonitorNFCe.RecriarXML from the cashier,
                            // series, number and RV in dadosTX. Errors come back in StrErros, and
                            // id is filled by reference. The Convert calls throw if those values
                            // are not numeric.
                            if ((Convert.ToDouble(dadosTX.idregistro) > 0) && (Convert.ToInt32(dadosTX.iTipoArq) > 0))
                            {
                                MonitorNFCe.RecriarXML(Convert.ToInt32(dadosTX.Caixa), Convert.ToInt32(empresa.Id), Convert.ToInt32(dadosTX.SerieNFCe), Convert.ToInt64(dadosTX.NumINI),
                                                    chaveNfce, layoutNFCe, Convert.ToInt32(dadosTX.iTipoArq), ref StrErros, Convert.ToInt64(dadosTX.RV), dadosTX.strData, dadosTX.Str_xmlProt, Convert.ToDouble(dadosTX.idregistro), ref id);
                            }
                            else
                            {
                                //se o wscstat for 778, não precisará atualizar o banco de dados
                                if (Convert.ToInt16(EvneNex.DB.DBHelper.LerNome("wslinear" + chaveNfce.Substring(4, 2) + chaveNfce.Substring(2, 2) + "_arqs", "chaveNFe = '" + EscaparSql(chaveNfce) + "'", "wscstat", "N")) != 778)
                                {
                                    csqlAtualizar = "update wslinear" + chaveNfce.Substring(4, 2) + chaveNfce.Substring(2, 2) + "_arqs ws set wsxmotivo ='" + EscaparSql(retorno.xMotivo) + "',  wscstat = " +
                                                    retorno.cStat + ",";
                                    // The CASE keeps a status_arq of 4 and sets any other value to
                                    // 5.
                                    csqlAtualizar = csqlAtualizar + "status_arq = CASE WHEN status_arq = 4 THEN 4 ELSE 5 END where 1=1 ";

                                    if (String.IsNullOrEmpty(chaveNfce) && !String.IsNullOrEmpty(filtros.csqlFiltroWS))
                                    {
                                        csqlAtualizar += filtros.csqlFiltroWS;
                                    }
                                    else
                                    {
                                        csqlAtualizar = csqlAtualizar + " AND chavenfe = '" + EscaparSql(chaveNfce) + "'";
                                    }
                                    EvneNex.Util.CriarLog("Consulta Chave - atualizando tabela WSLinearArqs - csql: " + csqlAtualizar, "WsNFCe", "ProcessarWSLinear");
                                    EvneNex.Model.BaseModel.ExecutaQuery(csqlAtualizar);

                                }
                            }
                        }
                        
                        if (retorno.cStat == 613)
                        {
                            //atualizar na wsLinear, colocar na chaveNfce o valor que retornou na tag xMotivo
                            string chave;
                            string newChave = "";
                            chave = retorno.xMotivo;
                            // For 613 the replacement key is first looked for in the message text:
                            // if xMotivo has at least 134 characters and the 44 starting at index
                            // 90 are numeric, those are used. Otherwise the original key is
                            // rebuilt with index 34 forced to 9. Substring(0,34), then "9", then
                            // Substring(35,8) gives 43 characters, dropping the old check digit at
                            // index 43.
                            if(chave.Length >= 134 && EvneNex.Util.IsNumeric(chave.Substring(90,44)))
                            {
                                newChave = chave.Substring(90, 44);
                            }
                            else
                            {
                                newChave = chaveNfce.Substring(0, 34) + 9 + chaveNfce.Substring(35, 8);
                            }
                            
                            string chave43;
                            chave43 = newChave.Substring(0, 43);

                            // In both cases only the first 43 characters are kept, and the value
                            // from Calcula_DV is appended after them, so the stored key always
                            // ends with a freshly computed check value.
                            int DV =  EvneNex.Util.Calcula_DV(newChave.Substring(0, 43));

                            newChave = chave43 + DV;
                            // The wslinear row and the log row both get the new key, but the table
                            // names and the WHERE match still use the old chaveNfce. The old key
                            // is what finds the rows to rewrite.
                            csqlAtualizar = "update wslinear" + chaveNfce.Substring(4, 2) + chaveNfce.Substring(2, 2) + "_arqs ws set chavenfe = '" + EscaparSql(newChave) + "' where 1=1 ";

                            if (String.IsNullOrEmpty(chaveNfce) && !String.IsNullOrEmpty(filtros.csqlFiltroWS))
                            {
                                csqlAtualizar += filtros.csqlFiltroWS;
                            }
                            else
                            {
                                csqlAtualizar = csqlAtualizar + " AND chavenfe = '" + EscaparSql(chaveNfce) + "'";
                            }
                            EvneNex.Util.CriarLog("Consulta Chave - atualizando tabela WSLinearArqs - csql: " + csqlAtualizar, "WsNFCe", "ProcessarWSLinear");
                            EvneNex.Model.BaseModel.ExecutaQuery(csqlAtualizar);
                            csqlAtualizar = "update log" + empresa.Id.ToString("000") + "cfe" + chaveNfce.Substring(2, 2) + chaveNfce.Substring(4, 2) + " lc set chv_cfe = '" + EscaparSql(newChave) + "' where 1=1 ";

                            if (String.IsNullOrEmpty(chaveNfce) && !String.IsNullOrEmpty(filtros.csqlFiltroLogCFe))
                            {
                                csqlAtualizar += filtros.csqlFiltroLogCFe;
                            }
                            else
                            {
                                csqlAtualizar = csqlAtualizar + " AND chv_cfe = '" + EscaparSql(chaveNfce) + "'";
                            }
                            EvneNex.Util.CriarLog("Consulta Chave - atualizando tabela LogCFe - csql: " + csqlAtualizar, "WsNFCe", "ProcessarWSLinear");
                            EvneNex.Model.BaseModel.ExecutaQuery(csqlAtualizar);
                        }

                        if (retorno.cStat == 562)
                        {
                            csqlAtualizar = "update wslinear" + chaveNfce.Substring(4, 2) + chaveNfce.Substring(2, 2) + "_arqs ws set wsxmotivo ='" + EscaparSql(retorno.xMotivo) + "',  wscstat = " +
                                            retorno.cStat + ",";
                            // For 562, status_arq is set to 5 unconditionally, unlike the 217
                            // branch, which keeps an existing 4.
                            csqlAtualizar += "status_arq = 5 where 1=1 ";

                            if (String.IsNullOrEmpty(chaveNfce) && !String.IsNullOrEmpty(filtros.csqlFiltroWS))
                            {
                                csqlAtualizar += filtros.csqlFiltroWS;
                            }
                            else
                            {
                                csqlAtualizar = csqlAtualizar + " AND chavenfe = '" + EscaparSql(chaveNfce) + "'";
                            }
                            EvneNex.Util.CriarLog("Consulta Chave - atualizando tabela WSLinearArqs - csql: " + csqlAtualizar, "WsNFCe", "ProcessarWSLinear");
                            EvneNex.Model.BaseModel.ExecutaQuery(csqlAtualizar);
                        }
                }
                // retorno is returned whatever retWebservice was, so a caller can receive a filled
                // response even when no database update ran.
                return retorno;
        }

        /// <summary>
        /// Doubles each single quote so the value can sit inside a quoted SQL literal; for example,
        /// a'b becomes a''b. A null input is returned as null, and string concatenation then treats
        /// it as empty text.
        /// </summary>
        private static string EscaparSql(string valor)
        {
            return valor == null ? valor : valor.Replace("'", "''");
        }
        #endregion
    }
}
