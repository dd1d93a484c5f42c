/*
 * Handles one request from the NFC-e front end: it picks an action from dadosTX.TipoArquivo and
 * reports the outcome through the ref dictionary data and the retornoWS and retorno objects. It
 * first loads the store's company record, environment, timeouts, certificate and CSC setup, and
 * layout version. It stops early with a synthetic status (9006 or 9007) when the company or its
 * certificate is missing. Most branches hand off to MonitorNFCe batch routines or to SefazService
 * calls. The normal and contingency branch transmits the XML, saves the reply as pending and
 * passes the rest to ThProcXML_Normal on the thread pool, while failed transmissions are turned
 * into a contingency decision through restriction rules and static clsGeral timeout counters
 * shared across calls.
 */
using LinearEstruturaXML.NFE.BaseNF.Servicos.Autorizacao;
using DorveTo.Controllers;
using EvneNex;
using EvneNex.DB;
using EvneNex.Entities.Vendas;
using EvneNex.Model;
using static EvneNex.Model.Enums;
using EvneNex.Services;
using DorveTo.Model.CupomVerde;
using DorveTo.Model.NFCe;
using DorveTo.Model.Processamentos;
using DorveTo.Model.Validacao;
using Entities = EvneNex.Entities;
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using System.Xml;
using ZenriVan.Models;
using System.Net.Http;
using CyviVia.Model;
using VelleTo;
using Microsoft.IdentityModel.Tokens;
using System.Windows.Forms;

namespace DorveTo.Model
{
    public partial class WsNFCe
    {
        /// <summary>
        /// Returns true whenever the body finishes without an exception, whatever the SEFAZ
        /// outcome; the real result is in data["TipoRetorno"] ("1" or "0"). It returns false only
        /// from the outer catch or from the INUTILIZADO simulation. Keys are written with
        /// Dictionary.Add, so if the caller passes a dictionary that already holds TipoRetorno,
        /// GerarContingencia or a similar key, Add throws and the method returns false.
        /// </summary>
        public bool ProcessarWSLinear(WsNFCeController.DadosTX dadosTX, ref Dictionary<string, string> data, ref object retornoWS, ref object retorno)
        {
            // Declared at method scope and assigned only on the successful transmission path, just
            // before it is captured by the thread-pool lambda.
            DadosProcessamentoXmlNormal dataproc;
            // Kept dynamic because different branches store different reply types here, and later
            // code reads cStat and xMotivo from it without a cast.
            dynamic retAutorizacao = null;
            var cupomVerdeService = new DorveTo.Model.CupomVerde.CupomVerdeService();

            // A null or blank register number becomes "000". Later int.Parse(dadosTX.Caixa) then
            // yields 0 instead of throwing.
            dadosTX.Caixa = dadosTX.Caixa == null ? "000" : dadosTX.Caixa;
            dadosTX.Caixa = dadosTX.Caixa.Trim() == "" ? "000" : dadosTX.Caixa;

            var w_log = new wsLinear_arqs();

            try
            {
                retornoWS = null;
                retorno = null;
                var retXML = "";
                var erros = "";
                var strRetorno = "";
                var strXML = dadosTX.XMLEnvio;
                var Loja = Convert.ToInt32(dadosTX.Loja);

                // For the pending-GED job a store code of 0 is treated as store 1, but only for
                // this local Loja used in the parameter lookups. The XML_PROCESSAR_PEND_GED branch
                // below parses dadosTX.Loja again and so still receives 0.
                if (dadosTX.TipoArquivo == "XML_PROCESSAR_PEND_GED" && Loja == 0)
                {
                    Loja = 1;
                }

                bool bRet = false;
                var strRetEv = "";
                var pVersao = "";
                var cOrgaoUF = "";
                var nomeArquivo = "";
                var tipoExecProcessamento = TipoExecProcessamento.Manual;
                var filtros = new WSFiltros();

                // Fills filtros and tipoExecProcessamento by reference from dadosTX. Only filtros
                // is used later, by the key-query branch.
                MonitorNFCe.RetornarFiltrosProcessamento(new Dictionary<string, object>{{ "dadosTX", dadosTX }}, ref filtros, ref tipoExecProcessamento);

                var appWSLinear = new ArquivoIni(string.Format("{0}velrivel.ini", clsGeralBM.RetornaDiretorioBaseINI()));
                bool cancelExecution = false;
                EvneNex.Entities.Vendas.wsLinear_arqs arqs = new EvneNex.Entities.Vendas.wsLinear_arqs();
                Empresa empresaLojistaOrigem = new Empresa();
                retEnviNFe retEnvio = new retEnviNFe();
                Model.Validacao.ValidaRestricoesNFCe restricoes = new ValidaRestricoesNFCe();
                EvneNex.Entities.Validacoes.Restricoes.Restricoes restricoesEntities = new EvneNex.Entities.Validacoes.Restricoes.Restricoes();

                // nfceSefaz is the wrapper used here to turn reply objects into XML strings, set
                // paths and logs, and sign or validate. nfeSefaz below is the service that
                // performs the SEFAZ calls. Both are built for model 65.
                var nfceSefaz = new VelleTo.clsNFCe(new SefazService(Convert.ToInt16(_tipoAmbienteNFCe), 65));

                //Iniciando variaveis com as configurações feitas no cadastro
                _tipoAmbienteNFCe = DBHelper.LerParametro("PDV_NFCE_TIPO_AMBIENTE", true, Loja);

                // Built after the per-store environment parameter is read, so its environment
                // matches PDV_NFCE_TIPO_AMBIENTE for this Loja.
                var nfeSefaz = new SefazService(short.Parse(_tipoAmbienteNFCe), 65); //web service NFe sefaz

                //Obtem as configurações para o envio das notas.

                empresaLojistaOrigem = Empresa.LocalizarPorCodigo(Loja, false);

                // Without a company record nothing else can run, so the method fills data with
                // status 9006, asks for contingency ("1") and returns true.
                if (empresaLojistaOrigem == null) {
                    Util.CriarLog("Não foi possível se conectar com o banco de dados do retaguarda", nameof(WsNFCe), nameof(ProcessarWSLinear), false, true);
                    retEnvio = new retEnviNFe();
                    retEnvio.cStat = "9006";
                    retEnvio.xMotivo = "Não foi possível se conectar com o banco de dados do retaguarda";
                    erros = "";
                    retAutorizacao = retEnvio;
                    strRetorno = "";
                    if (retAutorizacao != null) {
                        strRetorno = nfceSefaz.objXmlToStrXml(retAutorizacao);
                    }

                   data.Add("TipoRetorno", "0");
                   data.Add("RetXML", retXML);
                   data.Add("XmlRetorno", strRetorno);
                   data.Add("Erros", erros);
                   data.Add("strXmlRetEv", strRetEv);
                   data.Add("GerarContingencia", "1");
                   data.Add("MensagemHumanizada", "Não foi possível se conectar com o banco de dados do retaguarda");

                   cancelExecution = true;
                }

                // Early exit after the missing-company branch. The keys it added must not be added
                // again by the common tail.
                if (cancelExecution)
                {
                    return cancelExecution;
                }

                // NFCE_APLICACAO_PROCESSA_XML is passed to the background processing as TipoProc.
                // A stored 0 is replaced by 3.
                var timeOut = Convert.ToInt32(DBHelper.LerParametro("NFCE_APLICACAO_PROCESSA_XML", true, Loja));
                var appWSNFCeTimeOut = DBHelper.LerParametro("PDV_NFCE_TIMEOUT_WS", true, Loja);

                nfceSefaz.TipoAmbiente = _tipoAmbienteNFCe;
                nfceSefaz.TimeOutTransmissao = appWSNFCeTimeOut;

                if (timeOut == 0)
                {
                    timeOut = 3;
                }

                var appPath = clsGeralBM.RetornaDiretorioBase();

                try
                {
                    // When ValidaEmp is 0 the company must have an A1 certificate, and its CSC and
                    // token are passed to DefinirAppPath. Any other value sets the paths with
                    // empty CSC and token and skips the certificate check.
                    if (dadosTX.ValidaEmp == 0)
                    {
                        if (empresaLojistaOrigem.CER_A1 == null)
                        {
                            Util.CriarLog("Não há nenhum certificado vinculado", nameof(WsNFCe), nameof(ProcessarWSLinear), false, true);
                            retEnvio = new retEnviNFe();
                            retEnvio.cStat = "9007";
                            retEnvio.xMotivo = "Certificado Digital - Inválido ou não inserido";
                            retAutorizacao = retEnvio;
                            erros = retEnvio.xMotivo;
                            strRetorno = "";
                            if (retAutorizacao != null)
                            {
                                strRetorno = nfceSefaz.objXmlToStrXml(retAutorizacao);
                            }

                            data.Add("TipoRetorno", "0");
                            data.Add("RetXML", retXML);
                            data.Add("XmlRetorno", strRetorno);
                            data.Add("Erros", erros);
                            data.Add("strXmlRetEv", strRetEv);

                            // The synthetic 9007 status goes through the store's restriction
                            // rules, which can turn the answer into a block or a forced
                            // contingency.
                            var validRestricoesRetorno = restricoes.ValidarRetorno(Convert.ToInt32(empresaLojistaOrigem.Emp_Codigo), Convert.ToInt32(retEnvio.cStat));

                            restricoesEntities = validRestricoesRetorno;

                            // With no restriction record this path adds no GerarContingencia or
                            // MensagemHumanizada key at all. It still returns true through
                            // cancelExecution.
                            if (restricoesEntities != null)
                            {
                                // Mapping used in both restriction blocks: block gives "0",
                                // contingency gives "2", any other value gives "1".
                                if (restricoesEntities.Block == Model.Validacoes.Restricoes.TipoBloqueioEnum.block)
                                {
                                    data.Add("GerarContingencia", "0");
                                }
                                else if (restricoesEntities.Block == Model.Validacoes.Restricoes.TipoBloqueioEnum.contingency)
                                {
                                    data.Add("GerarContingencia", "2");
                                }
                                else
                                {
                                    data.Add("GerarContingencia", "1");
                                }
                                // The block date is sent as yyyy-MM-dd. For example, a DataHora of
                                // 5 March gives "…-03-05".
                                data.Add("DataBloqueio", Convert.ToDateTime(restricoesEntities.DataHora).ToString("yyyy-MM-dd"));
                                data.Add("DiasAviso", restricoesEntities.DaysWarning.ToString());
                                data.Add("MensagemHumanizada", restricoesEntities.DescriptionBlock.ToString());
                            }

                            // Makes the method return right after this try block, with the keys
                            // above already in data.
                            cancelExecution = true;
                        }
                        else
                        {
                            var idToken = empresaLojistaOrigem.IDToken.ToString();

                            nfceSefaz.DefinirAppPath(appPath, "", dadosTX.Caixa, empresaLojistaOrigem.CSC, idToken, clsGeralBM.RetornaDiretorioBaseINI());
                        }
                    }
                    else
                    {
                        nfceSefaz.DefinirAppPath(appPath, "", dadosTX.Caixa, "", "", clsGeralBM.RetornaDiretorioBaseINI());
                    }
                }
                catch (Exception)
                {
                }

                if (cancelExecution)
                {
                    return cancelExecution;
                }

                try
                {
                    // Reads the layout version straight from the parametro table for this company.
                    // If the query throws or returns blank, "4.00" is used.
                    pVersao = DBHelper.LerNome("parametro", $"empresa = {Convert.ToString(empresaLojistaOrigem.Emp_Codigo)} and pr_chave = 'PDV_NFCE_VERSAO_LAYOUT'", "pr_valor", "C", "", "");
                }
                catch (Exception)
                {
                    pVersao = "4.00";
                }

                if (string.IsNullOrEmpty(pVersao.Trim()))
                {
                    pVersao = "4.00";
                }

                // The NFC-e access key is the standard 44-digit key: UF (2), year and month (4),
                // CNPJ (14), model (2), series (3), number (9), and so on. Offset 22, length 3 is
                // the series. A key shorter than 25 characters throws here and ends in the outer
                // catch.
                if (string.IsNullOrEmpty(dadosTX.SerieNFCe) || dadosTX.SerieNFCe == "")
                {
                    if (!string.IsNullOrEmpty(dadosTX.ChaveNFCe))
                    {
                        dadosTX.SerieNFCe = (dadosTX.ChaveNFCe).Substring(22, 3);
                    }
                }

                if (string.IsNullOrEmpty(dadosTX.NumINI) || dadosTX.NumINI == "")
                {
                    if ((!string.IsNullOrEmpty(dadosTX.ChaveNFCe)))
                    {
                        // Offset 25, length 9 is the invoice number within the access key. It
                        // needs a key of at least 34 characters.
                        dadosTX.NumINI = (dadosTX.ChaveNFCe).Substring(25, 9);
                    }
                }

                strXML = dadosTX.XMLEnvio;

                // The log folder comes from the company code and document type. It is set on
                // nfceSefaz before any branch transmits, so that branch's XML logs land there.
                var sPath = Util.ResolverPathLogXML(Convert.ToInt32(empresaLojistaOrigem.Emp_Codigo),  TipoPath.xml ,TipoDocumento.NFCe, "");
                Util.CriarLog($"Caminho dos logs: {sPath}", nameof(WsNFCe), nameof(ProcessarWSLinear), true);
                nfceSefaz.SetPastaLogs(sPath);

                // Any TipoArquivo not listed leaves bRet false and retAutorizacao null, so the
                // tail reports TipoRetorno "0" with empty XmlRetorno.
                switch (dadosTX.TipoArquivo)
                {
                    case "XML_ASSINARVALIDAR":
                        bRet = nfceSefaz.AssinarValidar(strXML, ref erros, ref retXML, empresaLojistaOrigem);
                        break;

                    case "XML_INUTILIZARNFCE":
                        break;

                    case "XML_PROC_REGISTROS":
                        // The static MonitorNFCe flag is set to false right before the
                        // synchronization call. Every other branch that calls a MonitorNFCe batch
                        // routine does the same with its own flag.
                        MonitorNFCe.bTrExecSinc = false;

                        MonitorNFCe.WsEnviarSincronizarWS_LogCFe(1, dadosTX);

                        break;

                    case "XML_CONSULTAGTIN":
                        Util.CriarLog("CONSULTA GTIN", "", "", true);
                        break;

                    case "XML_CANCELARNFCE":
                        // bRet is set to true unconditionally. The outcome of the cancellation is
                        // only in retAutorizacao, strRetEv and erros.
                        retAutorizacao = CancelarNFCe(nfeSefaz, dadosTX, empresaLojistaOrigem, pVersao, ref retXML, ref strXML, ref erros, ref strRetEv);
                        bRet = true;
                        break;
                    case "XML_PROCESSAR_CONT_PEND":

                        // Contingency and pending processing only runs when the service
                        // configuration ProcessarCONTPEND is 1. Otherwise it only logs that the
                        // feature is off.
                        if (clsGeralBM.configWS.ProcessarCONTPEND == 1)
                        {
                            MonitorNFCe.bTrExec = false;
                            MonitorNFCe.WsEnviarContingencia(dadosTX.Filiais);
                        }
                        else
                        {
                            Util.CriarLog("Processamento de contingências e pendências desabilitado!", "", "");
                        }

                        break;
                    case "XML_PROCESSAR_PEND_PROC":
                        MonitorNFCe.WSProcessarPendente_Processamento("");
                        break;
                    case "XML_PROCESSAR_PEND_GED":
                        MonitorNFCe.bTrExecGED = false;
                        MonitorNFCe.WSProcessarPendGED(true, dadosTX.strData, int.Parse(dadosTX.Loja.ToString()));
                        break;
                    case "XML_PROCESSAR_PROT_GED":
                        MonitorNFCe.bTrExecProtGED = false;
                        MonitorNFCe.WSProcessarProtocolosGED();
                        break;
                    case "XML_STATUSWS":
                        {
                            // Status query for model 65 in the company's UF. bRet and retXML come
                            // straight from the service.
                            bRet = nfeSefaz.wsStatusServico(empresaLojistaOrigem, ref retAutorizacao, empresaLojistaOrigem.UF, ref retXML, "65", pVersao);
                            break;
                        }

                    case "XML_CONSULTACHAVE":
                        retAutorizacao = ConsultaChaveNFCe(nfeSefaz, empresaLojistaOrigem, dadosTX.ChaveNFCe, pVersao, filtros, dadosTX, ref strRetEv, ref erros, ref retXML);
                        // A key query counts as successful when any response XML came back,
                        // whatever status it carries.
                        bRet = !string.IsNullOrEmpty(retXML);
                        break;
                    case "XML_TRANSMITIR_CONTINGENCIA":

                        // If the Windows regional settings fail the check, the status is 9022 and
                        // no contingency is sent. The tail serializes this reply again with bRet
                        // false.
                        if (!EvneNex.Util.RegionalWindowsOptions(""))
                        {
                            retEnvio = new retEnviNFe();
                            retEnvio.cStat = "9022";
                            retEnvio.xMotivo = "Configuração de opção regional incorreta";
                            erros = retEnvio.xMotivo;
                            retAutorizacao = retEnvio;
                            strRetorno = "";

                            if (retAutorizacao != null)
                            {
                                strRetorno = nfceSefaz.objXmlToStrXml(retAutorizacao);
                            }
                            break;

                        }

                        new MonitorNFCe();
                        MonitorNFCe.bTrExec = false;
                        MonitorNFCe.WsEnviarContingencia(dadosTX.Filiais);

                        break;

                    case "XML_CONT":
                    case "XML_NORMAL":

                        // Only in development or validation environments, SIMULARPENDENTE in
                        // velrivel.ini alters the flow. INUTILIZADO waits 30 s and returns false
                        // with data untouched. AUTORIZADO waits 60 s and then transmits normally.
                        // Any other value has no effect.
                        if (EvneNex.Repositorio.Ini.AmbienteDesenvolvimento || EvneNex.Repositorio.Ini.AmbienteValidacao)
                        {
                            string simulacaoPendente = new ArquivoIni(Path.Combine(EvneNex.Repositorio.Ini.AppPath, "velrivel.ini")).Read("SIMULARPENDENTE", "WSLINEAR");

                            switch (simulacaoPendente)
                            {
                                case "INUTILIZADO":
                                    Thread.Sleep(30000);
                                    return false;
                                case "AUTORIZADO":
                                    Thread.Sleep(60000);
                                    break;
                            }
                        }

                        var xmlDoc = new XmlDocument();

                        // The gDevTrib element is stripped from the outgoing XML before it is
                        // sent.
                        strXML = EvneNex.Util.RemoverElemento(strXML, "gDevTrib"); //EL-63836

                        // PDV_NFCE_FORCAR_CONTINGENCIA: 2 skips transmission and forces
                        // contingency; 0 turns on the automatic timeout counter below. Any other
                        // value transmits without counting timeouts.
                        var transmitirContingencia = Convert.ToInt32(DBHelper.LerParametro("PDV_NFCE_FORCAR_CONTINGENCIA", true, Convert.ToInt32(empresaLojistaOrigem.Emp_Codigo)));

                        // The same regional-settings guard as the contingency branch. It breaks
                        // out before any transmission, leaving the timeout counters untouched.
                        if (!EvneNex.Util.RegionalWindowsOptions(""))
                        {
                            retEnvio = new retEnviNFe();
                            retEnvio.cStat = "9022";
                            retEnvio.xMotivo = "Configuração de opção regional incorreta";
                            erros = retEnvio.xMotivo;
                            retAutorizacao = retEnvio;
                            strRetorno = "";

                            if (retAutorizacao != null)
                            {
                                strRetorno = nfceSefaz.objXmlToStrXml(retAutorizacao);
                            }
                            break;
                        }

                        // clsGeral.ForcarCont_Temporario is static and is set after repeated
                        // timeouts. While it is true, requests go to the forced-contingency branch
                        // until the deadline passes.
                        if (transmitirContingencia != 2 && !clsGeral.ForcarCont_Temporario)
                        {
                            // May rewrite strXML and cOrgaoUF by reference. It must run before
                            // transmission so the changed XML is what is sent.
                            IncluirResponsavelTecnico(ref cOrgaoUF, ref strXML, empresaLojistaOrigem);

                            var restricoessDados = new EvneNex.Entities.Validacoes.Restricoes.Restricoes();

                            dadosTX.XMLTagLinear = "";

                            bool jaFezConsultaEmContingencia = false;
                            // jaFezConsultaEmContingencia reports whether the service already made
                            // a contingency query during this attempt. It decides below whether
                            // the status is rewritten to 9001.
                            bRet = nfeSefaz.wsAutorizacaoCsharp(ref strXML, ref retAutorizacao, empresaLojistaOrigem.UF, out jaFezConsultaEmContingencia, ref retXML, ref erros, "65", empresaLojistaOrigem, dadosTX.XMLTagLinear, true,false, pVersao);

                            // The access key is null when the reply is not a retEnviNFe or has no
                            // protNFe or infProt. It is used only in logs and in the pending
                            // record.
                            var chaveNFCe = (retAutorizacao as retEnviNFe)?.protNFe?.infProt?.chNFe;

                            Util.CriarLog($"#[{chaveNFCe}]# retorno wsAutorizacao = {bRet}");

                            if (bRet)
                            {
                                // The raw reply is stored as a pending record with the "Temp_"
                                // prefix before the background thread starts, so the reply is kept
                                // even if that thread fails. A non-numeric Caixa throws here and
                                // ends in the outer catch.
                                XMLPendenteBDMysql.SalvarNFCePendenteProcessamento(EvneNex.Model.TipoArquivo.XML,
                                  retXML, Loja, int.Parse(dadosTX.Caixa), chaveNFCe, "Temp_");

                                dataproc = new DadosProcessamentoXmlNormal
                                {
                                    StrRetorno = ((retEnviNFe)retAutorizacao),
                                    RetXML = retXML,
                                    Loja = Loja,
                                    DadosTX = dadosTX,
                                    StrXmlEnvio = strXML,
                                    TipoProc = timeOut
                                };

                                Util.CriarLog($"#[{chaveNFCe}]# Iniciando Thread ThProcXML_Normal", nameof(WsNFCe), nameof(ProcessarWSLinear));
                                // ThProcXML_Normal runs on a pool thread and may still be working
                                // after this method has returned. This request's answer does not
                                // wait for it.
                                ThreadPool.QueueUserWorkItem(a => { ThProcXML_Normal(dataproc); });

                                // A successful transmission resets the timeout counter and the
                                // temporary contingency, and deletes the company's stored
                                // restrictions.
                                clsGeral.ContaEstouroTimeOut = 0;
                                clsGeral.ForcarCont_Temporario = false;

                                restricoessDados.Deletar(Convert.ToInt32(empresaLojistaOrigem.Emp_Codigo));

                                Util.CriarLog($"#[{chaveNFCe}]# Thread Iniciada", nameof(WsNFCe), nameof(ProcessarWSLinear));
                                // On success no GerarContingencia or MensagemHumanizada key is
                                // added; the tail reports TipoRetorno "1".
                                break;
                            }

                            try
                            {
                                Util.CriarLog($"Retorno qualificado WSLinear: {retAutorizacao?.cStat}", "WSNFCe", nameof(ProcessarWSLinear));

                                // 9016 and 9003 are kept for the timeout handling. 9009, 9006 and
                                // 9013 clear the reply, which leads to GerarContingencia "1", an
                                // empty message and an empty XmlRetorno.
                                switch (retAutorizacao?.cStat)
                                {
                                    case "9016":
                                    case "9003":
                                        break;
                                    case "9009":
                                    case "9006":
                                    case "9013":
                                        retAutorizacao = null;
                                        break;
                                }

                                if (retAutorizacao != null)
                                {
                                    int codErroHumanizado = 0;
                                    string descErroHumanizado = "";

                                    // If no contingency query was made during the attempt, the
                                    // status is replaced by 9001 with a no-connection message,
                                    // except for timeouts 9016 and 9003. The humanized lookup
                                    // below then works on that code.
                                    if (!jaFezConsultaEmContingencia && retAutorizacao.cStat != "9016" && retAutorizacao.cStat != "9003")
                                    {
                                        retAutorizacao.cStat = "9001";
                                        retAutorizacao.xMotivo = "Contingência - Sem conexão com o servidor - Contingência";
                                    }

                                    // Timeout counting, for example with a maximum of 3 and 10
                                    // minutes: the first two timeouts raise the counter to 1 and
                                    // 2. The third sets the temporary contingency until now plus
                                    // 10 minutes, resets the counter, and replaces the reply with
                                    // 9009. A maximum of 0 triggers on the first timeout.
                                    if (transmitirContingencia == 0 && (retAutorizacao.cStat == "9016" || retAutorizacao.cStat == "9003"))
                                    {
                                        MaximoEstouroTimeOut = Convert.ToInt32(DBHelper.LerParametro("PDV_NFCE_CONTIGENCIAMENTO_AUTOMATICO_QUANTIDADE_TIMEOUT", true, Convert.ToInt32(empresaLojistaOrigem.Emp_Codigo)));
                                        TempoMaximoContingencia = Convert.ToInt32(DBHelper.LerParametro("PDV_NFCE_CONTIGENCIAMENTO_AUTOMATICO_TEMPO_MAXIMO", true, Convert.ToInt32(empresaLojistaOrigem.Emp_Codigo)));

                                        if (!clsGeral.ForcarCont_Temporario)
                                        {
                                            clsGeral.ContaEstouroTimeOut++;

                                            if (clsGeral.ContaEstouroTimeOut >= MaximoEstouroTimeOut)
                                            {
                                                clsGeral.ForcarCont_Temporario = true;
                                                clsGeral.TempororizadorContingencia = DateTime.Now.AddMinutes(TempoMaximoContingencia);
                                                clsGeral.ContaEstouroTimeOut = 0;
                                            }
                                        }
                                        else if (DateTime.Now >= clsGeral.TempororizadorContingencia)
                                        {
                                            clsGeral.ForcarCont_Temporario = false;
                                            clsGeral.ContaEstouroTimeOut = 0;
                                        }

                                        if (clsGeral.ForcarCont_Temporario)
                                        {
                                            // Reuses the retEnvio created at the start. The erros
                                            // text carries the deadline formatted as dd-MM-yyyy
                                            // HH:mm:ss.
                                            retEnvio.cStat = "9009";
                                            retEnvio.xMotivo = "Contingencia - WSLinear em modo de contingência automática";
                                            erros = " " + retEnvio.xMotivo + " até " + clsGeral.TempororizadorContingencia.ToString("dd-MM-yyyy HH:mm:ss") + " ";
                                            retAutorizacao = retEnvio;
                                        }

                                        strRetorno = "";
                                        if (retAutorizacao != null)
                                        {
                                            strRetorno = nfceSefaz.objXmlToStrXml(retAutorizacao);
                                        }
                                    }

                                    // Gets the numeric code used both for the restriction check
                                    // and for the humanized error lookup, from the reply as
                                    // changed above (9001, 9009 or the original status).
                                    RetornarDadosEnvio(retAutorizacao, out codErroHumanizado, out descErroHumanizado);

                                    var restricao = restricoes.ValidarRetorno(Convert.ToInt32(empresaLojistaOrigem.Emp_Codigo), codErroHumanizado);

                                    restricoesEntities = restricao;
                                    // When there is no restriction and no humanized entry for the
                                    // code, reading contingencia throws. The catch below then
                                    // answers with GerarContingencia "1".
                                    Erro_Humanizado_NFCe erro_Humanizado_PorCodigo = Erro_Humanizado_NFCe.LocalizarPorCodigo(Convert.ToInt32(codErroHumanizado));
                                    if (restricoesEntities != null)
                                    {
                                        if (restricoesEntities.Block == Model.Validacoes.Restricoes.TipoBloqueioEnum.block)
                                        {
                                            data.Add("GerarContingencia", "0");
                                        }
                                        else if (restricoesEntities.Block == Model.Validacoes.Restricoes.TipoBloqueioEnum.contingency)
                                        {
                                            data.Add("GerarContingencia", "2");
                                        }
                                        else
                                        {
                                            data.Add("GerarContingencia", "1");
                                        }
                                        data.Add("DataBloqueio", Convert.ToDateTime(restricoesEntities.DataHora).ToString("yyyy-MM-dd"));
                                        data.Add("DiasAviso", restricoesEntities.DaysWarning.ToString());
                                        data.Add("MensagemHumanizada", restricoesEntities.DescriptionBlock.ToString());
                                    }
                                    else
                                    {
                                        // contingencia from the humanized error table becomes
                                        // GerarContingencia as text, and a null screen description
                                        // becomes an empty message.
                                        data.Add("GerarContingencia", erro_Humanizado_PorCodigo.contingencia.ToString());
                                        data.Add("MensagemHumanizada", erro_Humanizado_PorCodigo.err_descricao_view ?? "");
                                    }
                                }
                                else
                                {
                                    data.Add("GerarContingencia", "1");
                                    data.Add("MensagemHumanizada", "");
                                }
                            }
                            catch (Exception ex)
                            {
                                EvneNex.Util.CriarLog(ex.Message + "\n\r" + ex.StackTrace, "WSNFCe", "ProcessarWSLinear", false, true);
                                // If GerarContingencia was already added before the exception,
                                // this Add throws again and the outer catch returns false.
                                data.Add("GerarContingencia", "1");
                                data.Add("MensagemHumanizada", "");
                            }
                        }
                        else
                        {
                            // Forced contingency, either from the parameter value 2 or from the
                            // temporary flag. Nothing is sent to SEFAZ, the status is 9010, bRet
                            // stays false and contingency is requested ("1").
                            retEnvio.cStat = "9010";
                            retEnvio.xMotivo = "Contingencia - WSLinear em Contingência forçada por parâmetro";
                            erros = retEnvio.xMotivo;
                            retAutorizacao = retEnvio;
                            strRetorno = "";
                            if (retAutorizacao != null)
                            {
                                strRetorno = nfceSefaz.objXmlToStrXml(retAutorizacao);
                            }

                            data.Add("GerarContingencia", "1");
                            data.Add("MensagemHumanizada", "");

                            // Once the temporary deadline has passed, the flag and counter are
                            // cleared here, so the next request transmits again. This request
                            // still returns 9010.
                            if (DateTime.Now >= clsGeral.TempororizadorContingencia)
                            {
                                clsGeral.ForcarCont_Temporario = false;
                                clsGeral.ContaEstouroTimeOut = 0;
                            }
                        }

                        break;

                    case "XML_RECRIAR":
                        // Every dadosTX field is converted with Convert. A non-numeric Caixa,
                        // Loja, series, number, RV or idregistro throws and ends in the outer
                        // catch.
                        MonitorNFCe.RecriarXML(Convert.ToInt32(dadosTX.Caixa), Convert.ToInt32(dadosTX.Loja), Convert.ToInt32(dadosTX.SerieNFCe), Convert.ToInt64(dadosTX.NumINI), dadosTX.ChaveNFCe, pVersao, Convert.ToInt32(dadosTX.iTipoArq), ref erros, Convert.ToInt32(dadosTX.RV), dadosTX.strData, dadosTX.Str_xmlProt, Convert.ToInt64(dadosTX.idregistro), ref nomeArquivo);


                        break;

                    case "XML_PEND_CHAVE":
                        // An unset file type (0) defaults to 3 before the XML is rebuilt from the
                        // key.
                        if (dadosTX.iTipoArq == 0)
                        {
                            dadosTX.iTipoArq = 3;
                        }

                        MonitorNFCe.RecriarXML(Convert.ToInt32(dadosTX.Caixa), Convert.ToInt32(dadosTX.Loja), Convert.ToInt32(dadosTX.SerieNFCe), Convert.ToInt64(dadosTX.NumINI), dadosTX.ChaveNFCe, pVersao, Convert.ToInt32(dadosTX.iTipoArq), ref erros, Convert.ToInt32(dadosTX.RV), dadosTX.strData, dadosTX.Str_xmlProt, Convert.ToInt64(dadosTX.idregistro), ref nomeArquivo);


                        break;

                    case "XML_PROCESSAR_REJ_526":
                        MonitorNFCe.bTrExecRej526 = false;
                        MonitorNFCe.WSProcessarRejeicao526();
                        break;

                    case "XML_REPROCESSAR":
                        MonitorNFCe.ReprocessarXML(Convert.ToInt32(dadosTX.Caixa), Convert.ToInt32(dadosTX.Loja), Convert.ToInt32(dadosTX.SerieNFCe), Convert.ToInt64(dadosTX.NumINI), dadosTX.ChaveNFCe, pVersao, Convert.ToInt32(dadosTX.iTipoArq), ref erros, Convert.ToInt32(dadosTX.RV), dadosTX.strData, Convert.ToInt64(dadosTX.idregistro));
                        break;

                    case "RV_REPROCESSAR_SUPERVISOR":

                        MonitorNFCe.ReprocessarRVSupervisor(Convert.ToInt32(dadosTX.Caixa), Convert.ToInt32(dadosTX.Loja), Convert.ToInt32(dadosTX.SerieNFCe), Convert.ToInt64(dadosTX.NumINI), dadosTX.ChaveNFCe, pVersao, Convert.ToInt32(dadosTX.iTipoArq), ref erros, Convert.ToInt32(dadosTX.RV), dadosTX.strData, Convert.ToInt64(dadosTX.idregistro));

                        break;
                }

                // Shared tail for every branch that breaks out of the switch. TipoRetorno reflects
                // bRet only.
                if (bRet)
                {
                    data.Add("TipoRetorno", "1");
                }
                else
                {
                    data.Add("TipoRetorno", "0");
                }

                strRetorno = "";
                // retornoWS keeps the null set at the start unless there is a reply object to
                // serialize.
                if (retAutorizacao != null)
                {
                    strRetorno = nfceSefaz.objXmlToStrXml(retAutorizacao);
                    retornoWS = strRetorno;
                }

                data.Add("RetXML", retXML);
                data.Add("XmlRetorno", strRetorno);
                data.Add("Erros", erros);
                data.Add("strXmlRetEv", strRetEv);
                // cStat and xMotivo are always sent empty from this tail; the status travels
                // inside XmlRetorno.
                data.Add("cStat", "");
                data.Add("xMotivo", "");

                // retorno carries the same values as data, plus the reply object itself in
                // strRetorno. They are set through dynamic on EvneNex.retWsLinear.
                retorno = new EvneNex.retWsLinear();

                ((dynamic)retorno).RetXML = retXML;
                ((dynamic)retorno).XmlRetorno = strRetorno;
                ((dynamic)retorno).Erros = erros;
                ((dynamic)retorno).strXmlRetEv = strRetEv;
                ((dynamic)retorno).strRetorno = retAutorizacao;

                if (bRet)
                {
                    ((dynamic)retorno).TipoRetorno = "1";
                }
                else
                {
                    ((dynamic)retorno).TipoRetorno = "0";
                }


                // Returns true even when bRet is false, for example on rejection, forced
                // contingency or an unknown TipoArquivo.
                return true;
            }
            catch (Exception ex)
            {
                // Any exception, including a duplicate key from data.Add, is logged with its stack
                // trace. data may already hold some keys when false is returned.
                Util.CriarLog(ex.Message + "\n\r" + ex.StackTrace, "WSNFCe", "ProcessarWSLinear", false, true);
                return false;
            }
        }
    }
}
