/*
 * Voids NFC-e number ranges through the SEFAZ service and records the result locally.
 * InutilizarNFCe loads the store's company and parameters through RetornaObjetosProcessamento,
 * then sends model 65, series, two-digit year, range and reason through wsInutNFCe. If the call
 * succeeds, it normalises the returned status, fills in the infInut fields and saves the XML to a
 * shared folder. It then stores the file's content in the database tables and forwards it for
 * further processing and to the GED sender. The other two private helpers are not called from this
 * file.
 */
using System;
using System.Data;
using System.Globalization;
using System.Linq;
using System.Net.Http.Headers;
using System.Web.Http;
using TaltaBex;
using TaltaBex.Model;
using TaltaBex.Models;
using TaltaBex.Model.NFCe.WSLinear;
using Newtonsoft.Json;
using EvneNex;
using EvneNex.DB;
using EvneNex.Model;
using EvneNex.Model.DTOs;
using EvneNex.Attributes;
using static EvneNex.Model.Enums;
using EvneNex.Model.NFCe_XML;
using EvneNex.Services;
using LinearEstruturaXML.NFE.BaseNF.Servicos.Inutilizacao;
using CydeRo.Entities;
using DorveTo.RenneTra;

namespace DorveTo.Model
{
    public partial class WsNFCe
    {
        /// <summary>
        /// Runs only when the store's PDV_NFCE_NF_E_RESP_TECNICO parameter is above zero. It then
        /// looks up the record for the company's UF and lets it analyse the outgoing XML.
        /// StrXmlEnvio is replaced only when the result is non-empty, but sAux always receives the
        /// result, so the caller can see an empty outcome.
        /// </summary>
        private static void IncluirResponsavelTecnico(ref string sAux, ref string StrXmlEnvio, Empresa empresa)
        {
            if (Convert.ToInt32(DBHelper.LerParametro("PDV_NFCE_NF_E_RESP_TECNICO", true, Convert.ToInt32(empresa.Emp_Codigo))) > 0)
            {
                clsInfRespTecnico objRespTecnico = clsInfRespTecnico.LocalizarRegistro(empresa.UF.ToString());
                sAux = objRespTecnico.AnalisarXML(StrXmlEnvio, Convert.ToInt32(empresa.Emp_Codigo));
                if (sAux != "")
                {
                    StrXmlEnvio = sAux;
                }
            }
        }

        /// <summary>
        /// Tries the nested protNFe.infProt status first. If reading that path through the dynamic
        /// object throws, it falls back to the top-level cStat and xMotivo. An exception in the
        /// fallback is not caught and reaches the caller.
        /// </summary>
        private static void RetornarDadosEnvio(dynamic strRetorno, out int Numero_cStat, out string xMotivo)
        {
            try
            {
                Numero_cStat = Convert.ToInt32(strRetorno.protNFe.infProt.cStat);
                xMotivo = Convert.ToString(strRetorno.protNFe.infProt.xMotivo);
            }
            catch (Exception ex)
            {
                Numero_cStat = Convert.ToInt32(strRetorno.cStat);
                xMotivo = Convert.ToString(strRetorno.xMotivo);
            }
        }

        /// <summary>
        /// Loads everything one store needs for processing. The environment parameter goes through
        /// short.Parse, so an empty or non-numeric value throws. 65 is the same model code later
        /// written to infInut.mod.
        /// </summary>
        public static void RetornaObjetosProcessamento(int loja, out SefazService sefazService, out Empresa empresa, out int aplicacaoProcessamento, out string layoutNFCe)
        {
            empresa = Empresa.LocalizarPorCodigo((Int64)loja);
            aplicacaoProcessamento = Convert.ToInt32(DBHelper.LerParametro("NFCE_APLICACAO_PROCESSA_XML", true, loja));
            layoutNFCe = DBHelper.LerParametro("PDV_NFCE_VERSAO_LAYOUT", false, loja);
            var strAmbiente = DBHelper.LerParametro("PDV_NFCE_TIPO_AMBIENTE", true, loja);
            sefazService = new SefazService(short.Parse(strAmbiente), 65);
        }

        /// <summary>
        /// The setup call sits outside the try block, so a failure there propagates instead of
        /// returning null. Failures inside the try are logged and give null.
        /// </summary>
        public static TopWsResponseDto<retInutNFe> InutilizarNFCe(InutilizacaoDto dadosTX)
        {
            RetornaObjetosProcessamento(dadosTX.Loja, out SefazService sefazService, out Empresa empresa, out int aplicacaoProcessamento, out string layoutNFCe);

            try
            {
                var retorno = "";

                // The year is sent as two digits taken from dadosTX.Data, and the range bounds are
                // sent as their decimal strings.
                var result = (sefazService.wsInutNFCe(empresa, out TopWsResponseDto<retInutNFe> response, "65",
                    dadosTX.SerieNFCe, dadosTX.Data.ToString("yy"), dadosTX.NumINI.ToString(),
                    dadosTX.NumFIM.ToString(), dadosTX.MotivoInut, layoutNFCe));
                // When the service call returns false, nothing is saved and the response filled by
                // wsInutNFCe is returned as it is.
                if (result)
                {
                    CydeRoFxInut fxInut = null;
                    // This connection is shared by the CydeRoFxInut lookup and the CydeRoArqs
                    // record, and it is disposed when this block ends.
                    using (IDbConnection con = DBHelper.ConexaoBD(BancoConexao.WSLinear))
                    {
                        try
                        {
                            // Per the existing comment, 241 means the number is already used, and
                            // this branch returns before any file or table is written. For a
                            // single number it tries to queue the missing XML and appends the
                            // outcome to xMotivo. For a range it replaces the message.
                            if (response.Response.infInut.cStat == 241) //Número usado
                            {
                                if (dadosTX.NumINI == dadosTX.NumFIM)
                                {
                                    if (ProcessarSaltoUtilizado(dadosTX.Loja, dadosTX.Caixa.ToString("000"), dadosTX.NumINI))
                                        response.Response.infInut.xMotivo += "\nXML faltante enviado para a fila de processamento";
                                    else
                                        response.Response.infInut.xMotivo += "\nArquivo XML faltante não encontrado nos últimos 3 meses";
                                }
                                else
                                    response.Response.infInut.xMotivo = "Número da faixa já foi utilizado";
                                return response;
                            }

                            // The type depends only on whether ChaveNFCe is null or empty, and it
                            // decides both how infInut is filled and which table record is
                            // written.
                            TipoInutilizacao tipoInut = string.IsNullOrEmpty(dadosTX.ChaveNFCe)
                                ? TipoInutilizacao.FaixaNormal
                                : TipoInutilizacao.NumeroAposNegocio;

                            // Statuses 102, 206, 256 and 563 are all handled as a homologated
                            // voiding. Any other status skips all saving and returns the response
                            // unchanged.
                            if (response.Response.infInut.cStat == 102 || response.Response.infInut.cStat == 206 ||
                                response.Response.infInut.cStat == 256 || response.Response.infInut.cStat == 563)
                            {
                                // Non-102 statuses are rewritten to 102 with the protocol supplied
                                // in dadosTX. The XML is then rebuilt so that the saved file
                                // carries the rewritten values.
                                if (response.Response.infInut.cStat != 102)
                                {
                                    response.Response.infInut.cStat = 102;
                                    response.Response.infInut.xMotivo = "Inutilização de Número homologado";
                                    response.Response.infInut.nProt = dadosTX.ProtocoloInut;
                                    response.Xml = response.Response.ConstruirXml();
                                }

                                if (tipoInut == TipoInutilizacao.NumeroAposNegocio)
                                {
                                    response.Response.infInut.cUF = empresa.UF_IBGE.ToString();
                                    // In an access key, characters 2–3 hold the two-digit year, so
                                    // a key whose third and fourth digits are "25" gives ano 25.
                                    response.Response.infInut.ano = Convert.ToInt32(dadosTX.ChaveNFCe.Substring(2, 2));
                                    response.Response.infInut.CNPJ = empresa.CNPJ;
                                    response.Response.infInut.mod = "65";
                                    response.Response.infInut.serie = Convert.ToInt32(dadosTX.SerieNFCe);
                                    response.Response.infInut.nNFIni = Convert.ToInt32(dadosTX.NumINI);
                                    response.Response.infInut.nNFFin = Convert.ToInt32(dadosTX.NumFIM);
                                    // Without a protocol, it is read from the monthly table of the
                                    // key's month and year. Quotes in the key are doubled before
                                    // they go into the filter.
                                    if (response.Response.infInut.nProt == null)
                                    {
                                        string tabelaWSLinearArq = "";
                                        // NumberStyles.None accepts digits only, so signs or
                                        // spaces throw, and ToString("00") restores the leading
                                        // zero.
                                        string mesChave = int.Parse(dadosTX.ChaveNFCe.Substring(4, 2), NumberStyles.None, CultureInfo.InvariantCulture).ToString("00");
                                        string anoChave = int.Parse(dadosTX.ChaveNFCe.Substring(2, 2), NumberStyles.None, CultureInfo.InvariantCulture).ToString("00");
                                        // Month 3 and year 25 give the table name
                                        // "wslinear0325_arqs".
                                        tabelaWSLinearArq = "wslinear" + mesChave +
                                                            anoChave + "_arqs";
                                        response.Response.infInut.nProt = DBHelper.LerNome(tabelaWSLinearArq,
                                            "loja = " + Convert.ToInt32(dadosTX.Loja) + " and caixa = " +
                                            Convert.ToInt32(dadosTX.Caixa) + " and chaveNFe = '" + dadosTX.ChaveNFCe.Replace("'", "''") +
                                            "'", "WsNProt_trans", "C");
                                    }
                                }
                                else if (tipoInut == TipoInutilizacao.FaixaNormal)
                                {
                                    // Looks up the stored range by store, register, start, end and
                                    // series, and takes the first match or null.
                                    fxInut = new CydeRoFxInut(con)
                                    {
                                        Filial = Convert.ToInt32(dadosTX.Loja),
                                        Caixa = Convert.ToInt32(dadosTX.Caixa),
                                        NumINI = Convert.ToInt32(dadosTX.NumINI),
                                        NumFIM = Convert.ToInt32(dadosTX.NumFIM),
                                        Serie = Convert.ToInt32(dadosTX.SerieNFCe)
                                    }.Buscar().FirstOrDefault();

                                    string strXmlInutilizacao = fxInut?.XMLNFCE_INUT;

                                    response.Response.infInut.xMotivo = "Inutilização de Número homologado";
                                    response.Response.infInut.cUF = empresa.UF_IBGE.ToString();
                                    // The year is overwritten only when a stored range exists.
                                    // Otherwise ano keeps whatever the service returned.
                                    if (fxInut != null)
                                    {
                                        var data = fxInut.Data;
                                        response.Response.infInut.ano =
                                            Convert.ToInt32(Convert.ToDateTime(fxInut?.Data).ToString("yy"));
                                    }

                                    response.Response.infInut.CNPJ = empresa.CNPJ;
                                    response.Response.infInut.mod = "65";
                                    response.Response.infInut.serie = Convert.ToInt32(dadosTX.SerieNFCe);
                                    response.Response.infInut.nNFIni = Convert.ToInt32(dadosTX.NumINI);
                                    response.Response.infInut.nNFFin = Convert.ToInt32(dadosTX.NumFIM);

                                    // A stored XML is decoded from Base64 and replaces the
                                    // response XML, so that stored document is what gets saved.
                                    if (!string.IsNullOrEmpty(strXmlInutilizacao))
                                    {
                                        response.Xml = Util.RetornaStringFromBase64(strXmlInutilizacao);
                                    }
                                }

                                // The folder is created on first use so that SalvarXML has a
                                // target.
                                string pathSalvarXMLs = Util.ResolverPathLogXML(Convert.ToInt32(dadosTX.Loja), TipoPath.Compartilhado, TipoDocumento.NFCe);

                                if (!System.IO.Directory.Exists(pathSalvarXMLs))
                                    System.IO.Directory.CreateDirectory(pathSalvarXMLs);

                                // With protocol P and register 7, the name is
                                // "NFeP-InutNFe.xml.007". A null protocol leaves an empty gap
                                // after "NFe".
                                string NomeArqXML = "NFe" + (response.Response.infInut.nProt) + "-InutNFe.xml." +
                                                    Convert.ToInt32(dadosTX.Caixa).ToString("000");
                                Util.SalvarXML(response.Xml, pathSalvarXMLs + "\\" + NomeArqXML);

                                // The saved file is read back, and that content is what goes into
                                // the table records below.
                                retorno = clsGeral.ReadFileByteArray(pathSalvarXMLs + "\\" + NomeArqXML);

                                // Errors from here on are logged separately, and the response is
                                // still returned to the caller.
                                try
                                {
                                    var inutilizacaoProcessar = new InutilizacaoNFCeWSArqs();

                                    if (tipoInut == TipoInutilizacao.NumeroAposNegocio)
                                    {
                                        int mes = Convert.ToInt32(dadosTX.ChaveNFCe.Substring(4, 2));
                                        // The century is fixed to 2000. A month outside 1–12 makes
                                        // the DateTime constructor throw, and the catch below logs
                                        // it.
                                        int ano = Convert.ToInt32("20" + dadosTX.ChaveNFCe.Substring(2, 2));

                                        // The record is created for the first day of the key's
                                        // month, with status 102 and the protocol and message from
                                        // the response.
                                        var arq = new CydeRoArqs(new DateTime(ano, mes, 1), con)
                                        {
                                            XMLNFCE_INUT = retorno,
                                            Check_Rx = 1,
                                            WsNProt_Trans = response.Response.infInut.nProt,
                                            WsxMotivo = response.Response.infInut.xMotivo,
                                            WsCstat = 102,
                                            Status_Arq = 4,
                                            ChaveNFe = dadosTX.ChaveNFCe
                                        };
                                        inutilizacaoProcessar.Processar(arq);
                                    }
                                    else if (tipoInut == TipoInutilizacao.FaixaNormal)
                                    {
                                        // A new manual record is written only when no stored range
                                        // was found or the found one has Id 0. An existing range
                                        // record is left untouched.
                                        if (fxInut == null || fxInut.Id == 0)
                                        {
                                            //Corrigindo problema que estava aparecendo em um cliente
                                            //No lote de inutilizacao veio uma inutilizacao de numeros que nao foram emitidos automática(faixa normal)
                                            //e a requisição gerou uma falha de referência nula ao salvar o protocolo de inutilização
                                            if (string.IsNullOrEmpty(response.Response.infInut.nProt))
                                            {
                                                // A null protocol becomes empty, so Protocolo is
                                                // never null and the GED send below is skipped.
                                                response.Response.infInut.nProt = "";
                                            }

                                            if (response.Response.infInut.cStat == 241) //Número usado
                                            {
                                                response.Response.infInut.xMotivo = "Número da faixa já foi utilizado";
                                                return response;
                                            }

                                            // Data uses the found range's date when one exists,
                                            // and the current time otherwise.
                                            var inutilizacao = new InutilizacaoManual()
                                            {
                                                Data = fxInut?.Data ?? DateTime.Now,
                                                Caixa = Convert.ToInt32(dadosTX.Caixa),
                                                Serie = Convert.ToInt32(dadosTX.SerieNFCe),
                                                Filial = Convert.ToInt32(dadosTX.Loja),
                                                NumIni = Convert.ToInt32(dadosTX.NumINI),
                                                NumFin = Convert.ToInt32(dadosTX.NumFIM),
                                                Protocolo = response.Response.infInut.nProt,
                                                Xml = retorno,
                                                MesSalto = dadosTX.MesSalto
                                            };

                                            inutilizacaoProcessar.Processar(inutilizacao);
                                        }
                                    }

                                    // Runs for both types with the final, possibly rewritten,
                                    // response. The last argument is passed as 0.
                                    TaltaBex.ProcessamentosNFCe processamentosNFCe =
                                        new TaltaBex.ProcessamentosNFCe();
                                    processamentosNFCe.ProcessarInutilizacao(response.Response,
                                        Convert.ToInt32(dadosTX.Loja), Convert.ToInt32(dadosTX.Caixa), 0);

                                    DorveTo.RenneTra.clsGED renneTra = new DorveTo.RenneTra.clsGED();
                                    object strRetorno = null;
                                    // The GED upload uses the same file name as the saved XML. It
                                    // is skipped only when nProt is exactly an empty string.
                                    if (response.Response.infInut.nProt != "")
                                    {
                                        renneTra.GED_ProcessarEnvio("NFe" + response.Response.infInut.nProt + "-InutNFe.xml." +
                                                                     Convert.ToInt32(dadosTX.Caixa).ToString("000"),
                                            response.Xml, Convert.ToInt32(dadosTX.Loja), ref strRetorno, false, "", "", tipoInut);
                                    }
                                }
                                catch (Exception ex)
                                {
                                    Util.CriarLog("XML_INUTILIZARNFCE - Falha na atualização da tabela Erro: " + ex.Message + " / " + ex.StackTrace, "WsNFCe", "ProcessarWSLinear", false, true);
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            // Errors from the status handling and lookups are logged here, and the
                            // response is still returned below.
                            Util.CriarLog("XML_INUTILIZARNFCE: " + ex.Message + " / " + ex.StackTrace, "WsNFCe", "ProcessarWSLinear", false, true);
                        }
                    }
                }
                // Callers receive the possibly modified response whether or not any saving step
                // succeeded.
                return response;
            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro ao tentar inutilizar faixa " + dadosTX.NumINI.ToString() + " - " + dadosTX.NumFIM.ToString() + " série " + dadosTX.SerieNFCe + " loja " + dadosTX.Loja.ToString());
                // The log records only the range, series and store, not the exception, and the
                // caller receives null.
                return null;
            }
        }

    }
}
