/*
 * Sends HTTP requests and hands batches of document keys and number-range records to
 * `processarConsutlasSG`. `SendRequest` and `WRequest` write the byte body only for POST and
 * DELETE, then read the response as text. `WRequestTransportadorWS` builds its URL from the loaded
 * configuration, serializes the payload to UTF-8 JSON and calls `WRequest`. The `Enviar*` and
 * `WsConsultarChaveNFCe` methods fill an argument dictionary whose `TipoArquivo` entry marks the
 * request kind. They pass it on with the target name "ConsultasSG" or "WsNFCe", and results come
 * back through ref or out parameters. `Processar_GED_inutSemAssinatura` reads pending rows from a
 * database table, turns each into a one-number range and sends them as one batch.
 */
using LinearEstruturaXML.NFE.BaseNF.Servicos.ConsSitNFe;
using VelleTo;
using LinearTransportador;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Xml;
using EvneNex;
using EvneNex.Model;

namespace CydeRo.Model
{ 
    public partial class clsGeralPainel
    {

        /// <summary>
        /// Returns the response body as text. On any exception it logs the message and returns an
        /// empty string, so callers see a failure and an empty body the same way.
        /// </summary>
        public static string SendRequest(Uri uri, byte[] jsonDataBytes, string contentType, string method, string Str_Authorization = "")
        {


            string result;
            // Milliseconds, so each request may wait at most 7 seconds.
            int timeOut = 7000;
            try
            {

                WebRequest req = WebRequest.Create(uri);
                req.ContentType = contentType;
                req.Method = method;

                // A null `Str_Authorization` throws on `Trim`, which ends in the catch block and
                // an empty result.
                if (Str_Authorization.Trim() != "")
                {
                    req.PreAuthenticate = true;
                    req.Headers.Add("Authorization", Str_Authorization);
                }


                 req.Timeout = timeOut;

                // The verb is upper-cased only for this comparison. A body is written only for
                // POST and DELETE, and for those `jsonDataBytes` must be non-null or the catch
                // block returns "". GET and any other verb send no body.
                switch (method.ToUpper())
                {
                    case "POST":
                    case "DELETE":
                      
                        req.ContentLength = jsonDataBytes.Length;
                        using (Stream stream = req.GetRequestStream())
                        {
                            stream.Write(jsonDataBytes, 0, jsonDataBytes.Length);
                        }
                        break;
                    case "GET":
                        break;
                }

                // `GetResponse` throws `WebException` for error status codes, so those also end in
                // the catch block rather than returning an error body.
                using (Stream stream = req.GetResponse().GetResponseStream())
                using (StreamReader reader = new StreamReader(stream))
                {
                    result = reader.ReadToEnd();
                    reader.Close();
                    stream.Close();
                }
                
                return result;

            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro: " + ex.Message, "clsGeralPainel", "SendRequest");
                return "";
            }

        }
        /// <summary>
        /// Uses a new cookie container per call, follows redirects and waits up to 25 seconds. It
        /// returns the body only for status 200. For other statuses that `GetResponse` does not
        /// throw on, such as 204, it returns "". `retornoWS` receives the status name and
        /// description, e.g. "OK - " followed by the server's text. On an exception the return
        /// value is "Erro: " plus the message, and `retornoWS` is left unchanged.
        /// </summary>
        [Obsolete("Método descontinuado, utilizar método IWebRequestService.WRequest() ao invés deste.")]
        public static string WRequest(Uri uri, byte[] jsonDataBytes,  string contentType, string method, ref string retornoWS, string Str_Authorization = "")
        {
            string result = "";
            try
            {

                CookieContainer cookies = new CookieContainer();
                int timeOut = 25000;
                HttpWebRequest req = (HttpWebRequest)WebRequest.Create(uri);

                req.CookieContainer = cookies;
                req.Accept = "*/*";
                req.AllowAutoRedirect = true;
                req.UserAgent = "http_requester/0.1";

                if (Str_Authorization.Trim() != "")
                {
                    req.PreAuthenticate = true;
                    req.Headers.Add("Authorization", Str_Authorization);
                }

                req.Timeout = timeOut;

                req.ContentType = contentType;
                req.Method = method;

                // This comparison is case-sensitive, unlike in `SendRequest`, so a lower-case
                // "post" sends no body.
                if (req.Method == "POST" | req.Method == "DELETE")
                {
                    ASCIIEncoding encoding = new ASCIIEncoding();
                    req.ContentLength = jsonDataBytes.Length;
                    Stream requestStream = req.GetRequestStream();
                    requestStream.Write(jsonDataBytes, 0, jsonDataBytes.Length);
                    requestStream.Close();
                }

                HttpWebResponse resp = (HttpWebResponse)req.GetResponse();

                if (resp != null)
                {
                    if (resp.StatusCode == HttpStatusCode.OK)
                    {
                        StreamReader sr = new StreamReader(resp.GetResponseStream());
                        result = sr.ReadToEnd();
                    }
                    else
                        result = "";

                    retornoWS = resp.StatusCode.ToString() + " - " + resp.StatusDescription;

                    resp.Close();
                }

                return result;

            }
            catch (Exception ex1)
            {
                result = "Erro: " + ex1.Message;
                return result;
            }

        }

        #region Métodos Principais

        public static string WRequestTransportadorWS(FuncaoTransportador funcao, object objeto = null)
        {
            string url = "";

            ConfigWSLinear configTransp = clsGeralPainel.CarregarConfigWS();

            if (configTransp != null)
                url = configTransp.HostAddress;

            byte[] jsonDataBytes = null;

            if (objeto != null)
            {

                string _JsonObj = JsonConvert.SerializeObject(objeto);

                jsonDataBytes = Encoding.UTF8.GetBytes(_JsonObj);
            }

            string url_reqWS = string.Format("{0}api/LinearTransportador/" + funcao.ToString(), url);

              Uri _Uri_Service = new Uri(url_reqWS);

              string retornoWS = "";

               // Blocks the calling thread for 100 ms before every call.
               System.Threading.Thread.Sleep(100);
            
               // The HTTP verb comes from the factory for this function. The status text placed in
               // `retornoWS` is discarded, so callers get only the body, "" or "Erro: ..." text.
               return  clsGeralPainel.WRequest( _Uri_Service, jsonDataBytes, "application/json", new TransportadorMethodFactory().CriarMethod(funcao), ref retornoWS);

        }

        /// <summary>
        /// Caixa and Loja are fixed at "999" and "001". The result returns `true` whenever
        /// `processarConsutlasSG` does not throw. The outcome itself comes back only through the
        /// two ref parameters.
        /// </summary>
        public static bool EnviarLote_Cahves_Pendente_Faltantes(Object ListaChaves, ref object retProcessamento, ref object retWS)
        {

            try
            {
                Dictionary<string, Object> argumentos = new Dictionary<string, Object>();

                argumentos.Add("Caixa", "999");
                argumentos.Add("Loja", "001");
                argumentos.Add("TipoArquivo", "WS_RECRIAR_XML_PEND_FALTANTE");
                argumentos.Add("IpCaixa", "");
                argumentos.Add("ParametroConsulta", ListaChaves);

                processarConsutlasSG(argumentos, ref retProcessamento, ref retWS, "ConsultasSG");

                return true;
            }
            catch (Exception)
            {
                return false;
            }
        } //EnviarLote_Cahves_Pendente_Faltantes

        /// <summary>
        /// Unlike the key batch, the store comes from `Filial`, and `SerieCaixa` plus an optional
        /// date range are added. Empty strings are passed as-is when no dates are given.
        /// </summary>
        public static bool EnviarLote_Inutilizacoes_Faltantes(Object ListaInut, int Filial, bool bSerieCaixa, ref object retProcessamento, ref object retWS, string dtInicio = "", string dtFinal = "")
        {

            try
            {
                Dictionary<string, Object> argumentos = new Dictionary<string, Object>();

                argumentos.Add("Caixa", "999");
                argumentos.Add("Loja", Filial.ToString());
                argumentos.Add("TipoArquivo", "WS_RECRIAR_XML_INUT_FALTANTE");
                argumentos.Add("IpCaixa", "");
                argumentos.Add("ParametroConsulta", ListaInut);
                argumentos.Add("SerieCaixa", bSerieCaixa);

                argumentos.Add("dataInicio", dtInicio);
                argumentos.Add("dataFim", dtFinal);


                processarConsutlasSG(argumentos, ref retProcessamento, ref retWS, "ConsultasSG");

                return true;
            }
            catch (Exception)
            {
                return false;
            }


        } //EnviarLote_Inutilizacoes_Faltantes

        /// <summary>
        /// Selects rows of type 3, status 4 and GED state 0 that are dated before yesterday and
        /// have a protocol, for the given store. It sends them as an inutilization batch tagged
        /// "GED" and always returns `true` if nothing throws.
        /// </summary>
        private static bool Processar_GED_inutSemAssinatura(string tabelaWS, int Filial)
        {

            Object retProcessamento = null;
            Object retWS = null;

            // `tabelaWS` is inserted as the table name, and `Filial` is formatted as a bare
            // number.
            string _SQL = "SELECT YEAR(DATA) AS ano, serie, num_nfce, num_nfce, wsnprot_trans,DATA, hora from " + tabelaWS +
                   " WHERE tipo_arq=3 AND status_arq=4 AND statusged=0 AND idged=0 AND DATA < date_add(CURDATE(), INTERVAL -1 day) " + 
                   string.Format(" AND wsnprot_trans <> '' and loja = {0}", Filial);

            ListadeInut ListaInut = new ListadeInut();

            DataTable  dtXMLs_for_Ged = BaseModel.ExecutaQueryDT(_SQL);


            foreach (DataRow row in dtXMLs_for_Ged.Rows)
            {
                InfoInutNFCe item = new InfoInutNFCe();
                item.Ano = row["ano"].ToString();
                item.Serie = row["serie"].ToString();
                // Each row becomes a range of a single number, with start equal to end.
                // `long.Parse` throws on an empty or non-numeric value, and that exception leaves
                // this method uncaught.
                item.Num_NFCe_Ini = long.Parse(row["num_nfce"].ToString());
                item.Num_NFCe_Fim = long.Parse(row["num_nfce"].ToString());
                item.nProtocolo = row["wsnprot_trans"].ToString();
                item.Data_Inut = row["data"].ToString();
                item.TipoPath = "GED";
                ListaInut.Lista.Add(item);
            }



            // The processing-status row with id 2 is set to executed = 2 with zero records and no
            // error before the batch is sent, and only when at least one row was found. The result
            // of the send is not checked.
            if (ListaInut.Lista.Count > 0)
            {
                BaseModel.ExecutaQuery("update wslinear_processamento_dados set processamento_executado = 2, processamento_qtdregistros = 0, processamento_erro = '' where processamento_id = 2");
                EnviarLote_Inutilizacoes_Faltantes(ListaInut, Filial, true, ref retProcessamento, ref retWS);
            }


            return true;
        }

        /// <summary>
        /// Same shape as the key batch, with fixed Caixa "999" and Loja "001" but the tax-rebuild
        /// request kind.
        /// </summary>
        public static bool Enviar_Lote_XMLs_Recriar_Tributacao(Object ListaXMLs, ref object retProcessamento, ref object retWS)
        {
            try
            {
                Dictionary<string, Object> argumentos = new Dictionary<string, Object>();

                argumentos.Add("Caixa", "999");
                argumentos.Add("Loja", "001");
                argumentos.Add("TipoArquivo", "WS_RECRIAR_XML_TRIBUTACAO");
                argumentos.Add("IpCaixa", "");
                argumentos.Add("ParametroConsulta", ListaXMLs);

                processarConsutlasSG(argumentos, ref retProcessamento, ref retWS, "ConsultasSG");

                return true;
            }
            catch (Exception)
            {
                return false;
            }
        } //public static bool  Enviar_Lote_XMLs_Recriar_Tributacao(Object ListaXMLs)

        /// <summary>
        /// Queries one document key by sending a "XML_CONSULTACHAVE" request to "WsNFCe". The
        /// number range starts and ends at `nNFCe`. Returns `false` on any exception, and in that
        /// case `retConsultaChave` stays null.
        /// </summary>
        public static bool WsConsultarChaveNFCe(int nCaixa, int nLojaNFCe, string StrChaveNFe, out retConsSitNFe retConsultaChave, ref object retWS, long nNFCe, int serieNFCe, long RV, string dtData, double idregistro, int tipoArq = 0)
        {

            retConsultaChave = null;
            try
            {
                retWS = null;

                XmlDocument xmlRetorno = new XmlDocument();

                Dictionary<string, String> Argumentos = new Dictionary<string, string>();

                Argumentos.Add("XMLEnvio", "");
                Argumentos.Add("Caixa", nCaixa.ToString());
                Argumentos.Add("Loja", nLojaNFCe.ToString());
                Argumentos.Add("XMLTagLinear", "");

                Argumentos.Add("TipoArquivo", "XML_CONSULTACHAVE");

                Argumentos.Add("ChaveNFCe", StrChaveNFe);
                Argumentos.Add("ProtocoloNFCe", "");
                Argumentos.Add("SerieNFCe", serieNFCe.ToString());

                Argumentos.Add("Ano", "");
                Argumentos.Add("NumINI", nNFCe.ToString());
                Argumentos.Add("NumFIM", nNFCe.ToString());

                Argumentos.Add("MotivoInut", "");

                Argumentos.Add("iTipoArq", tipoArq.ToString());
                Argumentos.Add("RV", RV.ToString());

                // The date is parsed with the current culture and sent as yyyy-MM-dd. If it does
                // not parse, the `strData` key is omitted entirely.
                if (Util.IsDate(dtData))
                    Argumentos.Add("strData", Convert.ToDateTime(dtData).ToString("yyyy-MM-dd"));

                Argumentos.Add("idregistro", idregistro.ToString());


                object retProcessamento = null;
                  processarConsutlasSG(Argumentos, ref retProcessamento, ref retWS, "WsNFCe");


                // The dynamic conversion throws at run time if the result is not a
                // `retConsSitNFe`, which makes the method return `false`.
                retConsultaChave = (dynamic)retProcessamento;

                return true;

            }
            catch (Exception)
            {
                return false;
            }


        }

        #endregion
    }
}
