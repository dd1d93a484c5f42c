/*
 * Sends a query to a web service and turns its reply into typed results for the caller. The method
 * serializes the caller's dictionary to JSON and posts it to a URL built from the configured host.
 * When a usable reply and status come back, it picks a parsing path by the dictionary's
 * TipoArquivo value. Two ref parameters carry the output: retWS holds the JSON reply as
 * deserialized, and objRetorno holds either that same object or a typed fiscal document parsed
 * from its XmlRetorno text. The result is false when the reply is empty, or when parsing throws an
 * exception that reaches the outer handler, which also writes a log entry.
 */
using LinearEstruturaXML.NFE.Utils;
using Newtonsoft.Json;
using RemoteViewing.Vnc;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Net.NetworkInformation;
using System.Text;
using System.Threading;
using EvneNex;
using EvneNex.Model;
using ZenriVan;
using static EvneNex.Model.Enums;
using TaltaBex.Model;
using GalnoNor.Models;

namespace CydeRo.Model
{
    public partial class clsGeralPainel
    {
        /// <summary>
        /// dicDados must hold a TipoArquivo key, because a missing key throws inside the try, so
        /// the error is logged and false is returned. StrController names the controller only when
        /// _routeController is empty, since a non-empty _routeController replaces the whole path
        /// after the host.
        /// </summary>
        public static bool processarConsutlasSG(Dictionary<string, string> dicDados,
                                            ref object objRetorno,
                                            ref object retWS,
                                                string StrController = "ConsultasSG",
                                                string _routeController = "")
        {

            string host = "";

            var config = CarregarConfigWS();

            // If no configuration is loaded, host stays empty and the URL below is relative, which
            // the Uri constructor rejects; that exception is raised outside the try and goes back
            // to the caller.
            if (config != null)
                host = config.HostAddress;

            string baseUrl = host;

            string serialized = JsonConvert.SerializeObject(dicDados);
            // The whole dictionary, TipoArquivo included, is sent as the UTF-8 JSON request body.
            byte[] parametros = Encoding.UTF8.GetBytes(serialized);

            var urlWebAPI = "";
            // The route is appended right after the host with no separator added. Without a route
            // the path is /api/StrController/upload, so host H with the defaults gives
            // H/api/ConsultasSG/upload.
            if (!String.IsNullOrEmpty(_routeController))
                urlWebAPI = string.Format("{0}" + _routeController, baseUrl);
            else
                urlWebAPI = string.Format("{0}/api/" + StrController + "/upload", baseUrl);

            Uri www = new Uri(urlWebAPI);

            var statusCode = "";
            // Every call blocks the calling thread for 100 ms before the request is sent.
            Thread.Sleep(100);
            // statusCode is filled by WRequest through ref and is read only in the check below.
            var resultadoWS = WRequest(www, parametros, "application/json", "POST", ref statusCode);

            // The body and the status code are each rejected when empty or when they hold the
            // literal text null. The status code's value is not otherwise checked, so any other
            // code passes.
            if (resultadoWS != "" && resultadoWS != "null" && statusCode != "" &&
                                                                 statusCode != "null")
            {

                try
                {
                    // A TipoArquivo that matches no case falls through the switch and returns true
                    // with both ref parameters unchanged.
                    switch (dicDados["TipoArquivo"])
                    {
                        // For the export, log and operational-status types, retWS and objRetorno
                        // end up referencing the same deserialized object.
                        case "WSCONS_EXPORTNFCE":
                            retWS = JsonConvert.DeserializeObject<List<FileParameter>>(resultadoWS.ToString()); ;
                            objRetorno = retWS;
                            return true;

                        case "WS_LOGS":

                            retWS = JsonConvert.DeserializeObject<retWSConsultaStatusOperarcional.retWSLinearLog>(resultadoWS.ToString()); ;
                            objRetorno = retWS;
                            return true;

                        case "WS_STATUSOPERACIONAL":
 
                            retWS = JsonConvert.DeserializeObject<retWSConsultaStatusOperarcional>(resultadoWS.ToString()); ;
                            objRetorno = retWS;
                            return true;

                        // Here retWS is the wrapper and objRetorno is its XmlRetorno text parsed
                        // as an inutilization response. XmlRetorno is read through dynamic, so a
                        // failure in either step goes straight to the outer handler.
                        case "XML_INUTILIZARNFCE":

                            retWS = JsonConvert.DeserializeObject<retWSConsultaStatusOperarcional.retWsLinear>(resultadoWS.ToString());
                            objRetorno = FunctionNFe.DeserializarNFe<LinearEstruturaXML.NFE.BaseNF.Servicos.Inutilizacao.retInutNFe>(((dynamic)retWS).XmlRetorno);

                            return true;


                        case "XML_CONSULTACHAVE":

                            retWS = JsonConvert.DeserializeObject<retWSConsultaStatusOperarcional.retWsLinear>(resultadoWS.ToString());
                            objRetorno = FunctionNFe.DeserializarNFe<LinearEstruturaXML.NFE.BaseNF.Servicos.ConsSitNFe.retConsSitNFe>(((dynamic)retWS).XmlRetorno);

                            return true;

                        // Cancellation first parses XmlRetorno as an event response. If that
                        // throws and XmlRetorno is non-empty, the same text is tried as a
                        // key-status response; if it is empty, the exception is rethrown to the
                        // outer handler.
                        case "XML_CANCELARNFCE":
                            try
                            {
                                retWS = JsonConvert.DeserializeObject<retWSConsultaStatusOperarcional.retWsLinear>(resultadoWS.ToString());
                                objRetorno = FunctionNFe.DeserializarNFe<LinearEstruturaXML.NFE.BaseNF.Servicos.RecepcaoEvento.retEnvEvento>(((dynamic)retWS).XmlRetorno);
                            }
                            catch
                            {
                                if (((dynamic)retWS).XmlRetorno != "")
                                {
                                    // Caso Ocorra algum erro a respeito da exeção retornada pela SEFAZ
                                    objRetorno = FunctionNFe.DeserializarNFe<LinearEstruturaXML.NFE.BaseNF.Servicos.ConsSitNFe.retConsSitNFe>(((dynamic)retWS).XmlRetorno);
                                }
                                else
                                    throw;
                            }
                            break;

                        // Unlike cancellation, this catch retries the same type. A second failure
                        // escapes to the outer handler, while an empty XmlRetorno swallows the
                        // error and the method still returns true with objRetorno unchanged.
                        case "XML_PROCESSAR_CONT_PEND":
                            try
                            {
                                retWS = JsonConvert.DeserializeObject<retWSConsultaStatusOperarcional.retWsLinear>(resultadoWS.ToString());
                                objRetorno = FunctionNFe.DeserializarNFe<LinearEstruturaXML.NFE.BaseNF.Servicos.Autorizacao.retEnviNFe>(((dynamic)retWS).XmlRetorno);
                            }
                            catch
                            {
                                if (((dynamic)retWS).XmlRetorno != "")
                                {
                                    // Caso Ocorra algum erro a respeito da exeção retornada pela SEFAZ
                                    objRetorno = FunctionNFe.DeserializarNFe<LinearEstruturaXML.NFE.BaseNF.Servicos.Autorizacao.retEnviNFe>(((dynamic)retWS).XmlRetorno);
                                }
                            }
                            break;

                        // Uses the same retry pattern as the pending-contingency case, with
                        // retEnviNFe on both attempts.
                        case "XML_PROCESSAR_PEND_GED":
                            try
                            {
                                retWS = JsonConvert.DeserializeObject<retWSConsultaStatusOperarcional.retWsLinear>(resultadoWS.ToString());
                                objRetorno = FunctionNFe.DeserializarNFe<LinearEstruturaXML.NFE.BaseNF.Servicos.Autorizacao.retEnviNFe >(((dynamic)retWS).XmlRetorno);
                            }
                            catch
                            {
                                if (((dynamic)retWS).XmlRetorno != "")
                                {
                                    // Caso Ocorra algum erro a respeito da exeção retornada pela SEFAZ
                                    objRetorno = FunctionNFe.DeserializarNFe<LinearEstruturaXML.NFE.BaseNF.Servicos.Autorizacao.retEnviNFe>(((dynamic)retWS).XmlRetorno);
                                }
                            }
                            break;


                        // Uses the same retry pattern, so an empty XmlRetorno after a failed parse
                        // still ends in true.
                        case "XML_PEND_CHAVE":
                            try
                            {
                                retWS = JsonConvert.DeserializeObject<retWSConsultaStatusOperarcional.retWsLinear>(resultadoWS.ToString());
                                objRetorno = FunctionNFe.DeserializarNFe<LinearEstruturaXML.NFE.BaseNF.Servicos.Autorizacao.retEnviNFe>(((dynamic)retWS).XmlRetorno);
                            }
                            catch
                            {
                                if (((dynamic)retWS).XmlRetorno != "")
                                {
                                    // Caso Ocorra algum erro a respeito da exeção retornada pela SEFAZ
                                    objRetorno = FunctionNFe.DeserializarNFe<LinearEstruturaXML.NFE.BaseNF.Servicos.Autorizacao.retEnviNFe>(((dynamic)retWS).XmlRetorno);
                                }
                            }
                            break;


                        // Uses the same retry pattern and the same retEnviNFe type as the other
                        // pending cases.
                        case "XML_RECRIAR":
                            try
                            {
                                retWS = JsonConvert.DeserializeObject<retWSConsultaStatusOperarcional.retWsLinear>(resultadoWS.ToString());
                                objRetorno = FunctionNFe.DeserializarNFe<LinearEstruturaXML.NFE.BaseNF.Servicos.Autorizacao.retEnviNFe>(((dynamic)retWS).XmlRetorno);
                            }
                            catch
                            {
                                if (((dynamic)retWS).XmlRetorno != "")
                                {
                                    // Caso Ocorra algum erro a respeito da exeção retornada pela SEFAZ
                                    objRetorno = FunctionNFe.DeserializarNFe<LinearEstruturaXML.NFE.BaseNF.Servicos.Autorizacao.retEnviNFe>(((dynamic)retWS).XmlRetorno);
                                }
                            }

                            break;
                        // Status replies are first read as retConsStatServ. The fallback reads a
                        // non-empty XmlRetorno as retEnviNFe instead, and an empty one leaves
                        // objRetorno unchanged while the method still returns true.
                        case "XML_STATUSWS":

                            try
                            {
                                retWS = JsonConvert.DeserializeObject<retWSConsultaStatusOperarcional.retWsLinear>(resultadoWS.ToString());
                                objRetorno = FunctionNFe.DeserializarNFe<LinearEstruturaXML.NFE.BaseNF.Servicos.Status.retConsStatServ>(((dynamic)retWS).XmlRetorno);
                            }
                            catch
                            {
                                if (((dynamic)retWS).XmlRetorno != "")
                                {
                                    // Caso Ocorra algum erro a respeito da exeção retornada pela SEFAZ
                                    objRetorno = FunctionNFe.DeserializarNFe<LinearEstruturaXML.NFE.BaseNF.Servicos.Autorizacao.retEnviNFe>(((dynamic)retWS).XmlRetorno);
                                }
                            }
                            break;
                        // objRetorno here is the wrapper itself, cast back from retWS, with no XML
                        // parsing.
                        case "RV_REPROCESSAR_SUPERVISOR":
                            retWS = JsonConvert.DeserializeObject<retWSConsultaStatusOperarcional.retWsLinear>(resultadoWS.ToString());
                            objRetorno = (retWSConsultaStatusOperarcional.retWsLinear)retWS;
                            return true;
                    }

                    // Reached by the cases that end in break and by unmatched types.
                    return true;
                }
                catch (Exception ex)
                {
                    // Records the message, stack trace and base directory. The exception is not
                    // rethrown, so callers see only false.
                    Util.CriarLog("Erro: " +
                        ex.Message +
                        " / Linha: " +
                        ex.StackTrace +
                        " / PATH: " + clsGeralBM.RetornaDiretorioBase(), "clsGeralPainel",
                        "ProcessarConsultaSG",
                        false,
                        true, false, false);

                    return false;
                }
            }
            // Reached when the reply or status code was empty or the text null; both ref
            // parameters keep the values passed in.
            return false;
        }

    }

}
