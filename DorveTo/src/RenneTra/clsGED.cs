/*
 * Sends fiscal document XML files to a remote document-storage API over HTTP and records the
 * results in the database. GED_ProcessarEnvio packs its arguments into a dictionary for
 * TrGED_ProcessarEnvio. That method maps the file to an event type, validates it and calls
 * GED_ProcessarEnvioDados, then runs a database update that depends on the file type and deletes
 * the source file. GED_ProcessarEnvioDados finds the store's RENNETRA integration, then reuses or
 * fetches an access token kept per store in the static clsGeral.token dictionary. It sends the XML
 * through GED_EnviarXML and EnviaRequisicao. Files that cannot be sent are copied by
 * Gravar_Proc_GED_Pendente into a pending folder for the store. GED_ProcessarProtocolos later
 * polls the delivery status of rows marked StatusGED 1 and sets them to 2 or 9.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
using System.Xml;
using DorveTo.Model;
using EvneNex;
using EvneNex.Entities;
using EvneNex.Entities.Vendas;
using EvneNex.Model;
using DorveTo.Model.Integracoes;


namespace DorveTo.RenneTra 
{
    /// <summary>
    /// Keeps only the request timeout as its own state. Tokens live in the static clsGeral.token
    /// dictionary, so every instance reads and updates the same tokens for a store.
    /// </summary>
    public class clsGED
    {
        /// <summary>
        /// Request timeout in seconds. EnviaRequisicao multiplies it by 1000 before giving it to
        /// HttpWebRequest.
        /// </summary>
        private int TimeOut;

        public clsGED()
        {
            // Convert.ToInt32 throws if the parameter value is not numeric, and the constructor
            // does not catch that.
            TimeOut = Convert.ToInt32(EvneNex.DB.DBHelper.LerParametro("GUARDADOR_XML_TIMEOUT", true, 9999));

            // A value of 0 becomes 5 seconds, and anything above 30 is capped. For example, a
            // parameter of 45 gives 30, so one request waits at most 30 seconds.
            if (TimeOut == 0) TimeOut = 5;
            if (TimeOut > 30) TimeOut = 30;
        }

        /**
        * processa o envio dos dados
        *
        * @param TipoEventoGED _tipoEvento
        * @param string NomeArquivo, string StrXML, int Filial
        */
        public bool GED_ProcessarEnvioDados(TipoEventoGED _tipoEvento, string NomeArquivo, string StrXML, int Filial, ref object objRetEnvio, bool bSubstituto = false, string ChaveAcessoCont = "")
        {
            // Returns true only when GED_EnviarXML reports success. A missing, unconfigured or
            // disabled integration returns false without saving the file. A missing token or
            // failed token validation returns false and saves the file as pending.
            bool bRetorno = false;
            // Gets the token reply from ValidarToken or GED_GetToken; its content.token is what
            // goes into the Authorization header.
            dynamic objRetorno = null;
            long NumStatusCode = 0;
            string descricaoErro = "";

            try
            {
                // The integration record named RENNETRA for this store; null means the store has
                // none.
                Integracao X = Integracao.LocalizarPorNome("RENNETRA", Filial);
                // objXML carries only the file name and content, and only Gravar_Proc_GED_Pendente
                // uses it, to save a pending copy.
                RenneTra objXML = new RenneTra();
                bool bFoiGravarPendente = false;

                objXML.evento = 0;
                objXML.nomeArquivo = NomeArquivo;
                objXML.conteudoXML = StrXML;

                if (X == null)
                {
                    return false;
                }

                // This check runs before the enabled flag, so an integration with an empty url or
                // user is logged even when disabled. A null url or user throws here and ends in
                // the catch, which logs and returns false.
                if (X.base_url.Trim() == "" || X.USERNAME.Trim() == "")
                {
                    Util.CriarLog("GED Linear - Integração Habilitada, porém sem configuração de url e/ou usuário. Arquivo não será enviado", "clsGED", "GED_ProcessarEnvio");
                    return false;
                }

                // Adds a trailing slash so relative paths such as
                // "seguranca/autenticacao/token-api" can be appended directly: ".../api" becomes
                // ".../api/".
                if (X.base_url.Trim() != "" && Util.Right(X.base_url, 1) != "/")
                {
                    X.base_url = X.base_url + "/";
                }

                if (X.HABILITADO == 0)
                {
                    return false;
                }

                // When no valid token is cached for the store, a new one is requested.
                // GED_GetToken's return value is not used, so success is judged only by objRetorno
                // being non-null below.
                if (!ValidacaoGED.ValidarToken(clsGeral.token, Filial, ref objRetorno))
                {
                    GED_GetToken(X.base_url, X.USERNAME, X.PWD, ref objRetorno, Filial);
                }

                if ((clsGeral.token != null) && objRetorno != null)
                {
                    // ValidarDadosToken can fill descricaoErro. That text is written to the log
                    // when the file is saved as pending.
                    if (ValidacaoGED.ValidarDadosToken(_tipoEvento, objRetorno, X.PWD, objXML.conteudoXML, ref descricaoErro))
                    {
                        bRetorno = GED_EnviarXML(objRetorno.content.token, X.base_url, (int)_tipoEvento, NomeArquivo, StrXML, ref objRetEnvio, Filial, bSubstituto, ChaveAcessoCont);
                    }
                    else
                    {
                        // A 400 status makes Gravar_Proc_GED_Pendente put the file in the dated
                        // ERRO folder instead of the plain pending folder.
                        NumStatusCode = (int)HttpStatusCode.BadRequest;
                        bFoiGravarPendente = true;
                    }
                }
                else
                {
                    // With no token, NumStatusCode stays 0, so the file goes to the plain pending
                    // folder for the store.
                    bFoiGravarPendente = true;
                }

                // GED_EnviarXML saves its own pending copy when it fails. This flag covers only
                // the paths that never reach it.
                if(bFoiGravarPendente)
                {
                    Gravar_Proc_GED_Pendente(Filial, objXML, NumStatusCode, descricaoErro);
                }

                return bRetorno;

            }
            catch (Exception ex)
            {
                // An exception here returns false and writes no pending copy.
                Util.CriarLog("GED Linear Erro:" + ex.Message + " \\ " + ex.StackTrace, "clsGED", "GED_ProcessarEnvio");
                return false;
            }

        }

        /**
        * Obtem token de acesso
        *
        * @param string urlBase, string login, string senha, ref object objRetorno)
        */
        private bool GED_GetToken(string urlBase, string login, string senha, ref object objRetorno, int nLojaNFCe)
        {
            // The token request is a POST with an empty Authorization value. Because the token is
            // empty, EnviaRequisicao also adds the access-code header taken from tokenLinearApi.
            Dictionary<string, string> data = new Dictionary<string, string>();

            string strRetorno = "";
            string urlCompleta = "";
            bool flagRetorno = false;
            bool flagAtualizado = false;
            long NumStatusCode = 0;
            clsToken tokenLinearApi = new clsToken();
            Integracao_logs logs = new Integracao_logs();
            Newtonsoft.Json.JsonSerializerSettings settings = new Newtonsoft.Json.JsonSerializerSettings();

            try
            {
                // Creates the shared token dictionary, keyed by store number, on first use.
                if (clsGeral.token == null) clsGeral.token = new Dictionary<int, clsToken>();

                data.Add("Method", "POST");
                data.Add("token", "");
                data.Add("jsondata", "");
                
                // tokenLinearApi is the request body, so these fields are serialized as the JSON
                // sent to the token endpoint.
                tokenLinearApi.codigoAcesso = login;
                tokenLinearApi.senhaAcesso = senha;
                tokenLinearApi.nLojaNFCe = nLojaNFCe;

                urlCompleta = urlBase + "seguranca/autenticacao/token-api";
                
                flagRetorno = EnviaRequisicao(data, ref strRetorno, urlCompleta, ref NumStatusCode, tokenLinearApi);
                // Deserialization runs even when the request failed. With the empty body
                // EnviaRequisicao leaves on most errors, JsonConvert returns null, and callers
                // then treat the store as having no token.
                objRetorno = Newtonsoft.Json.JsonConvert.DeserializeObject<clsRetToken>(strRetorno);

                // The same object is kept as the cache entry, now with the reply attached under
                // clsRetToken.
                tokenLinearApi.codigoAcesso = login;
                tokenLinearApi.senhaAcesso = senha;
                tokenLinearApi.nLojaNFCe = nLojaNFCe;
                tokenLinearApi.clsRetToken = (clsRetToken)objRetorno;

                // Updates every cached entry whose nLojaNFCe matches this store, whatever its key.
                // A new entry is added only when none matched.
                foreach (KeyValuePair<int, clsToken> pair in clsGeral.token)
                {
                    if (pair.Value.nLojaNFCe == nLojaNFCe)
                    {
                        pair.Value.codigoAcesso = login;
                        pair.Value.senhaAcesso = senha;
                        pair.Value.clsRetToken = (clsRetToken)objRetorno;
                        flagAtualizado = true;
                    }
                }

                if (!flagAtualizado) clsGeral.token.Add(nLojaNFCe, tokenLinearApi);

                // Reports only whether the HTTP call returned 200, not whether a usable token was
                // parsed.
                return flagRetorno;

            }
            catch (Exception ex)
            {
                // Logs with the store number and returns false; objRetorno keeps whatever value
                // was assigned before the exception.
                Util.CriarLog("Loja " + nLojaNFCe.ToString() + " Erro ao tentar gerar Token: " + ex.Message + " \\ " + ex.StackTrace, "clsGED", "GED_GetToken");
                return false;
            }
        }

        /**
        * enviar dados do xml
        * 
        * @param string Token, string urlBase, int Evento, string NomeArquivo, string ConteudoXML, ref object objRetorno, int iFilial
        */
        private bool GED_EnviarXML(string Token, string urlBase, int Evento, string NomeArquivo, string ConteudoXML, ref object objRetorno, int iFilial, bool bSubstituto = false, string ChaveAcessoCont = "")
        {
            Dictionary<string, string> data = new Dictionary<string, string>();
            string strRetorno = "";
            dynamic objPost;
            string urlCompleta = "";
            Integracao_logs logs = new Integracao_logs();
            Newtonsoft.Json.JsonSerializerSettings settings = new Newtonsoft.Json.JsonSerializerSettings();

            // A substitute file is sent as RenneTraSubst with the contingency key, by PUT to
            // substituir-contingencia. Other files are sent by POST.
            if (bSubstituto)
            {
                objPost = new RenneTraSubst();
                objPost.chaveAcessoContingencia = ChaveAcessoCont;
            }
            else
            {
                objPost = new RenneTra();
            }

            // These fields are set on both payload classes; async is always sent as true.
            objPost.evento = Evento;
            objPost.nomeArquivo = NomeArquivo;
            objPost.async = true;
            objPost.conteudoXML = ConteudoXML;

            bool bRet = false;
            long NumStatusCode = 0;

            try
            {
                // objPost was assigned just above in both branches, so this block always runs.
                if (objPost != null)
                {
                    if (bSubstituto)
                    {
                        data.Add("Method", "PUT");
                    }
                    else
                    {
                        data.Add("Method", "POST");
                    }

                    // The token is sent unchanged as the Authorization header value.
                    data.Add("token", Token);
                    data.Add("jsondata", "");

                    urlCompleta = urlBase + "documentos-eletronicos/notas-fiscais";

                    if(bSubstituto)
                    {
                        urlCompleta = urlBase + "documentos-eletronicos/notas-fiscais/substituir-contingencia";
                    }

                    // EnviaRequisicao returns true only for HTTP 200, so the extra status check
                    // below only parses the reply on that code.
                    bRet = (bool)EnviaRequisicao(data, ref strRetorno, urlCompleta, ref NumStatusCode, objPost);

                    // The protocol reply is parsed only on 200. Otherwise objRetorno keeps the
                    // value the caller passed in.
                    if(bRet && NumStatusCode == (int)HttpStatusCode.OK)
                    {
                        objRetorno = Newtonsoft.Json.JsonConvert.DeserializeObject<RenneTraRetProt>(strRetorno);
                    }

                }

                // Every failed send is saved as pending with its status code. A 400 goes to the
                // ERRO folder; 0 or another code goes to the plain pending folder.
                if(!bRet)
                    Gravar_Proc_GED_Pendente(iFilial, objPost, NumStatusCode);

                return bRet;
            }
            catch (Exception ex)
            {
                // A pending copy is saved only when no reply was parsed, so an exception after a
                // successful parse leaves no pending copy.
                if (objRetorno == null)
                    Gravar_Proc_GED_Pendente(iFilial, objPost, NumStatusCode);

                Util.CriarLog("Loja " + iFilial.ToString() + " erro ao tentar gravar o XML no GED: " + ex.Message + " / " + ex.StackTrace + " / Retorno: " + strRetorno + " / bRet: " + bRet.ToString(), "clsGED", "GED_EnviarXML");
                return false;
            }

        }
        
        /**
        * Grava na pasta de erro no caminho NFCe\\PendenteEnvioGED
        * No caso de erro 400 será movido para a pasta ERRO dentro do diretorio PendenteEnvioGED
        *
        * @param int iFilial
        * @param RenneTra objXML
        */
        private static void Gravar_Proc_GED_Pendente(int iFilial, RenneTra objXML, long NumStatusCode = 0, string descricaoErro = "")
        {
            // Saves the XML under the store's pending folder, named after the store number padded
            // to three digits: store 7 uses "NFCe\PendenteEnvioGED\LJ007" under the base
            // directory. A 400 status sends it to a dated error folder below that instead.
            try
            {
                string strPathBase = clsGeralBM.RetornaDiretorioBase() + "NFCe\\PendenteEnvioGED\\LJ" + iFilial.ToString("000");

                // Equals resolves to the long overload, so a code of 400 matches here.
                if (NumStatusCode.Equals(400))
                {
                    Util.CriarLog("Arquivo " + objXML.nomeArquivo + " com erro " + NumStatusCode.ToString("000") + (!String.IsNullOrEmpty(descricaoErro) ? " - " + descricaoErro : "") + ", será movido para a pasta " + strPathBase, "clsGED", "Gravar_Proc_GED_Pendente");

                    // Deletes any earlier copy in the store's pending folder, so a rejected file
                    // remains only in the error folder.
                    if (Directory.Exists(strPathBase) && File.Exists(strPathBase + "\\" + objXML.nomeArquivo))
                    {
                        File.Delete(strPathBase + "\\" + objXML.nomeArquivo);
                    }

                    // Path built as ERRO, then a month folder in MM-yyyy form, then "Dia-" with a
                    // two-digit day, then the status padded to three digits, which is "400" here.
                    strPathBase = strPathBase + "\\ERRO\\" + DateTime.Now.Date.ToString("MM-yyyy") + "\\Dia-" + DateTime.Now.Day.ToString("00") + "\\" + NumStatusCode.ToString("000");
                }

                // CreateDirectory builds every missing level of the path, including the dated ERRO
                // folders.
                if (!Directory.Exists(strPathBase)) Directory.CreateDirectory(strPathBase);
                Util.SalvarXML(objXML.conteudoXML, strPathBase + "\\" + objXML.nomeArquivo);
            }
            catch (Exception)
            {
                // Rethrows unchanged, so the caller's catch logs the failure.
                throw;
            }
        }

        /**
        * Envia requisição para API com os parametros passados
        * 
        * @param Dictionary<string,string> data, ref string Retorno, string urlCompleta, long NumStatusCode = 0, object objPost = null
        */
        private bool EnviaRequisicao(Dictionary<string, string> data, ref string Retorno, string urlCompleta, ref long NumStatusCode, dynamic objPost = null)
        {
            // Returns true only for HTTP 200. Retorno receives the response body, the error body,
            // or an empty string. NumStatusCode receives the response status, or 400 when a bad
            // request is detected; otherwise it keeps its incoming value. data must contain the
            // keys "Method" and "token", or the lookup throws and the method returns false.
            try
            {
                // A new cookie container is created on every call, so no cookies carry over
                // between requests.
                CookieContainer _cookieJar = new CookieContainer();
                HttpWebRequest request = (HttpWebRequest)WebRequest.Create(urlCompleta);
                request.Method = data["Method"].ToString();
                request.ContentType = "application/json";
                request.Headers.Add("Authorization", data["token"]);

                String strVersao;
                // If the version lookup fails, the request keeps the default user agent and still
                // goes out.
                try
                {
                    strVersao = clsGeral.RecuperaVersaoAPI();
                    request.UserAgent = "CydeRo/" + strVersao;
                }
                catch (Exception)
                { }

                // Only a request with an empty token, the token request, sends this header, and it
                // is read from objPost.codigoAcesso. With a token set, objPost can be null, as it
                // is for the GET in GED_ConsultarProtocolo.
                if (data["token"].ToString() == "") request.Headers.Add("Linear-CodigoAcesso", objPost.codigoAcesso);
                request.CookieContainer = _cookieJar;

                // The clamp is repeated here because TimeOut is a mutable field.
                if (TimeOut == 0) TimeOut = 5;
                if (TimeOut > 30) TimeOut = 30;

                // Converts seconds to milliseconds: 30 becomes 30000.
                request.Timeout = (TimeOut * 1000);

                // Only POST and PUT send a body; GET sends the request with no content.
                switch (data["Method"])
                {
                    case "POST":
                    case "PUT":
                        // ContentLength counts UTF-8 bytes, not characters: "é" counts as 2.
                        string postData = Newtonsoft.Json.JsonConvert.SerializeObject(objPost);
                        var payloadBytes = System.Text.Encoding.UTF8.GetBytes(postData);
                        request.ContentLength = payloadBytes.Length;                        
                        Stream requestStream = request.GetRequestStream();
                        requestStream.Write(payloadBytes, 0, payloadBytes.Length);
                        requestStream.Close();
                        break;

                    default:
                        break;
                }

                // HttpWebRequest throws a WebException for 4xx and 5xx codes, so only other codes
                // reach this block. A 201 reply, for example, lands here and still returns false.
                using (HttpWebResponse response = (HttpWebResponse)request.GetResponse() as HttpWebResponse)
                {
                    Stream responseStream = response.GetResponseStream();
                    
                    Retorno = new StreamReader(responseStream).ReadToEnd();
                    responseStream.Close();
                    try
                    {
                        // Stores the numeric HTTP code, e.g. 200. If this fails, the failure is
                        // only logged and the return value is unchanged.
                        NumStatusCode = (int)response.StatusCode;
                    }catch (Exception){
                        Util.CriarLog("Não foi possível gravar o status de retorno.", "clsGED", "EnviaRequisicao", false, true);
                    }
                 
                    if (response.StatusCode == HttpStatusCode.OK) {
                        return true;
                    }else  {
                        return false;
                    }
                }
            }
            catch (WebException webEx)
            {
                // A 400 is detected from the exception message text. Other protocol errors leave
                // NumStatusCode as it was, usually 0.
                if( webEx.Status == WebExceptionStatus.ProtocolError && webEx.Message.Contains("400")){
                    NumStatusCode = 400;
                }
            
                // An error body with unknown length (-1) is still read; only a length of exactly 0
                // skips reading it.
                if (webEx.Response != null && webEx.Response.ContentLength != 0)
                {
                    using (var stream = webEx.Response.GetResponseStream())
                    using (var reader = new StreamReader(stream))
                    {
                        Retorno = reader.ReadToEnd();

                        // Any "400" in the body text also sets the code to 400, even when the
                        // message text did not contain it.
                        if (webEx.Status == WebExceptionStatus.ProtocolError && Retorno.Contains("400"))
                        {
                            NumStatusCode = 400;
                        }

                        Util.CriarLog(webEx.Message + " - " + Retorno + " / Status: " + webEx.Status.ToString(), "clsGED", "EnviaRequisicao");
                        return false;
                    }
                }
                else
                {
                    // With no readable body, Retorno is cleared so callers never parse a stale
                    // value.
                    Util.CriarLog("Erro:" + webEx.Message + " - NumStatusCode: " + NumStatusCode.ToString() + " / Status: " + webEx.Status.ToString(), "clsGED", "EnviaRequisicao");
                    Retorno = "";
                    return false;
                }
            }
            catch (Exception ex)
            {
                // Any other exception, such as a missing dictionary key or a failed serialization,
                // also clears Retorno and returns false.
                Util.CriarLog("Erro: " + ex.Message + "\n\r" + ex.StackTrace, "clsGED", "EnviaRequisicao");
                Retorno = "";
                return false;
            }
        }

        /// <summary>
        /// Writes the GED id into the row with this key in the table picked from the key. Returns
        /// false after logging on any error.
        /// </summary>
        public bool AtualizarIDGED(string chaveNFe, double idGED)
        {
            try
            {
                // The table suffix is the digits at positions 4–5 followed by those at 2–3. For a
                // key starting "35240312", that gives "0324" and the table cydero0324_arqs.
                string strSufixoTabela = chaveNFe.Substring(4, 2) + chaveNFe.Substring(2, 2);
                // Checks the suffix, since it becomes part of the table name. A key shorter than
                // six characters makes Substring throw, and the catch below handles it.
                if (!strSufixoTabela.All(c => c >= '0' && c <= '9'))
                {
                    throw new ArgumentException("Chave de acesso inválida.");
                }

                string strQuery = "update cydero" + strSufixoTabela + "_arqs ";
                // A whole-number id prints without decimals, e.g. 12345 gives "set idGED = 12345".
                // Quotes in the key are doubled.
                strQuery = strQuery + "set idGED = " + idGED.ToString() + " where chaveNFe = '" + chaveNFe.Replace("'", "''") + "'";
                BaseModel.ExecutaQuery(strQuery);

                return true;
            }
            catch (Exception e)
            {
                Util.CriarLog("Chave " + chaveNFe + " falha ao atualizar ID " + idGED.ToString() + " erro: " + e.Message + " / " + e.StackTrace, "clsGED", "AtualizaID");
                return false;
            }
        }

        /// <summary>
        /// Runs the send synchronously on the calling thread. It returns true unless packing the
        /// arguments throws; TrGED_ProcessarEnvio catches its own errors, so true does not mean the
        /// file was sent.
        /// </summary>
        public bool GED_ProcessarEnvio(string NomeArquivo, string StrXML, int Filial, ref object objRetEnvio, bool bSubstituto = false, string ChaveAcessoCont = "", string StrPathFile = "", TipoInutilizacao tipoInutilizacao = TipoInutilizacao.Manual)
        {
            try
            {
                Dictionary<string, dynamic> dados = new Dictionary<string, dynamic>();

                dados.Add("NomeArquivo", NomeArquivo);
                dados.Add("StrXML", StrXML);
                dados.Add("Filial", Filial);
                // The current value of objRetEnvio is stored in the dictionary. Replies assigned
                // later land in TrGED_ProcessarEnvio's local variable, not in the caller's ref
                // parameter.
                dados.Add("objRetEnvio", objRetEnvio);
                dados.Add("bSubstituto", bSubstituto);
                dados.Add("ChaveAcessoCont", ChaveAcessoCont);
                dados.Add("StrPathFile", StrPathFile);

                TrGED_ProcessarEnvio(dados, tipoInutilizacao);
                return true;
            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro: " + ex.Message + " / " + ex.StackTrace, "clsGED", "GED_ProcessarEnvioParalelo");
                return false;
            }
        }

        /// <summary>
        /// Validates one file, sends it, and on success updates the database for its type and
        /// deletes the source file. Errors are only logged.
        /// </summary>
        private void TrGED_ProcessarEnvio(Dictionary<string, dynamic> dados, TipoInutilizacao tipoInutilizacao = TipoInutilizacao.Manual)
        {
            try
            {
                // The dynamic values are cast back to their types. The keys must match those added
                // by GED_ProcessarEnvio, or a KeyNotFoundException is logged.
                string NomeArquivo = dados["NomeArquivo"];
                string StrXML = dados["StrXML"];
                int Filial = dados["Filial"];
                object objRetEnvio = dados["objRetEnvio"];
                bool bSubstituto = dados["bSubstituto"];
                string ChaveAcessoCont = dados["ChaveAcessoCont"];
                string StrPathFile = dados["StrPathFile"];
                

                double idGed = 0;
                string descricaoErro = "";
                XmlDocument XMLDoc = new XmlDocument();
                // objXML keeps the name and content as received, before the rename below and any
                // changes made by ValidarDados, and supplies the pending copy.
                RenneTra objXML = new RenneTra();

                objXML.evento = 0;
                objXML.nomeArquivo = NomeArquivo;
                objXML.conteudoXML = StrXML;

                // When the XML contains "INUTNFE" in any case, "CancNFe" in the name becomes
                // "InutNFe", e.g. "123-CancNFe.xml" becomes "123-InutNFe.xml", so the type lookup
                // sees the renamed file.
                if (StrXML.ToUpper().Contains("INUTNFE"))
                {
                     NomeArquivo = NomeArquivo.Replace("CancNFe", "InutNFe");
                }

                TipoArquivo _tipoArquivo = Util.RetornarTipoArquivo(NomeArquivo);
                // RetornarTipoEvento throws for any type it does not map. The throw is caught
                // below and logged, and the file is neither sent nor deleted.
                TipoEventoGED _tipoEvento = RetornarTipoEvento(_tipoArquivo);

                // ValidarDados can change the event, name and XML through its ref parameters.
                // XMLDoc is passed both to it and later to Processar_Cancelamento.
                if (!ValidacaoGED.ValidarDados(ref _tipoEvento, ref NomeArquivo, ref StrXML, XMLDoc, ref descricaoErro))
                {
                    // Invalid data is saved in the ERRO folder with status 400, and the source
                    // file is deleted.
                    Gravar_Proc_GED_Pendente(Filial, objXML, Convert.ToInt32(HttpStatusCode.BadRequest), descricaoErro);

                    if (!string.IsNullOrEmpty(StrPathFile) && File.Exists(StrPathFile)) File.Delete(StrPathFile);
                    
                    return;
                }

                // When the send fails, the source file stays in place; a pending copy was already
                // saved by the send path.
                if (GED_ProcessarEnvioDados(_tipoEvento, NomeArquivo, StrXML, Filial, ref objRetEnvio, bSubstituto, ChaveAcessoCont))
                {
                    // Both XML declaration forms are stripped before the database processing
                    // below.
                    StrXML = StrXML.Replace("<?xml version=\"1.0\" encoding=\"utf-8\"?>", "");//9.5.7
                    StrXML = StrXML.Replace("<?xml version=\"1.0\"?>", "");//9.6.7

                    // Takes the GED id from the reply placed in objRetEnvio by GED_EnviarXML.
                    idGed = clsGeral.RetornarIDGED(objRetEnvio);
                    // An authorization file needs no database update here; the other types each
                    // run their own update.
                    switch (_tipoArquivo)
                    {
                        case TipoArquivo.TipoArquivoNFe:
                            break;
                        case TipoArquivo.TipoArquivoCancelamento:
                            if (TaltaBex.Model.GED.Processar_GED.Processar_Cancelamento(StrXML, idGed, XMLDoc) == null)
                                Util.CriarLog("Erro ao atualizar evento de Cancelamento no banco de dados.", "clsGED", "TrGED_ProcessarEnvio");
                            break;
                        case TipoArquivo.TipoArquivoInutilizacao:
                            // Manual runs the manual update; any other value, including Pendentes,
                            // runs the pending update.
                            switch (tipoInutilizacao)
                            {
                                case TipoInutilizacao.Manual:
                                    if (TaltaBex.Model.GED.Processar_GED.Processar_InutilizacaoManual(ref StrXML, Filial, idGed) == null)
                                        Util.CriarLog("Erro ao atualizar evento de Inutilização no banco de dados.", "clsGED", "TrGED_ProcessarEnvio");
                                    break;
                                case TipoInutilizacao.Pendentes:
                                default:
                                    if (TaltaBex.Model.GED.Processar_GED.Processar_InutilizacaoPendentes(ref StrXML, Filial, idGed) == null)
                                        Util.CriarLog("Erro ao atualizar evento de Inutilização no banco de dados.", "clsGED", "TrGED_ProcessarEnvio");
                                    break;
                            }
                            break;
                        case TipoArquivo.TipoArquivoContingencia:
                        // Contingency and substitute files share one update, which also takes the
                        // file name.
                        case TipoArquivo.TipoArquivoSubstituta:
                            if (TaltaBex.Model.GED.Processar_GED.Processar_AutorizacaoContingencia(NomeArquivo, StrXML, idGed) == null)
                                Util.CriarLog("Erro ao atualizar evento de Autorização de Contingência no banco de dados.", "clsGED", "TrGED_ProcessarEnvio");
                            break;
                        default:
                            break;
                    }

                    // The source is deleted after any successful send, even when the database
                    // update above only logged an error.
                    if (!string.IsNullOrEmpty(StrPathFile) && File.Exists(StrPathFile)) File.Delete(StrPathFile);

                }

            }
            catch (Exception ex)
            {
                Util.CriarLog("Falha ao processar arquivo GED: " + ex.Message + " / " + ex.StackTrace, "clsGED", "TrGED_ProcessarEnvio");
            }

        }

        /// <summary>
        /// Polls the delivery status of each row awaiting confirmation for every enabled store.
        /// Returns false as soon as one store fails, skipping the stores after it.
        /// </summary>
        public bool GED_ProcessarProtocolos()
        {
            int iFilial = 0;
            double idGed = 0;
            dynamic objRet = null;
            dynamic objRetToken = null;
            string sqlproc = "";
            DateTime dtPegarMesAnt = DateTime.Now;
            dtPegarMesAnt.AddMonths(-1);
            string query = "";
            EvneNex.Entities.Vendas.wsLinear_arqs wsPedido = new EvneNex.Entities.Vendas.wsLinear_arqs();
            string strNomeTabela = "";
            // Loop counter for the month offsets: 1 means the previous month's table, 0 the
            // current one.
            int iTentativa = 0; // acrescentado para liberar alguns registros que ficam inválidos por não estarem validos na data atual

            try
            {
                // Only enabled RENNETRA integrations are read, in store order.
                query = "select filial from integracao where habilitado = 1 and nome_integracao = 'RENNETRA' order by filial";
                DataTable dtIntegracoes = BaseModel.ExecutaQueryDT(query);

                foreach (DataRow X in dtIntegracoes.Rows)
                {
                    try
                    {
                        iFilial = Convert.ToInt32(X["filial"]);

                        Integracao Y = Integracao.LocalizarPorNome("RENNETRA", iFilial);

                        if (Y == null)
                        {
                            continue;
                        }

                        if (Y.base_url.Trim() == "" || Y.USERNAME.Trim() == "")
                        {
                            Util.CriarLog("GED Linear - Integração Habilitada, porem sem configuração de url e/ou usuário. Arquivo não será enviado", "clsGED", "GED_ProcessarProtocolos");
                            continue;
                        }

                        objRetToken = null;

                        if (Y.base_url.Trim() != "" && Util.Right(Y.base_url, 1) != "/")
                        {
                            Y.base_url = Y.base_url + "/";
                        }

                        if (Y.HABILITADO == 0)
                        {
                            continue;
                        }

                        // Runs twice: first the table for one month back (iTentativa 1), then the
                        // table for the current month (0). CriarTabelaWsLinear returns the table
                        // name for the given date.
                        for (iTentativa = 1; iTentativa >= 0; iTentativa--)
                        {
                            strNomeTabela = wsPedido.CriarTabelaWsLinear(DateTime.Now.AddMonths(iTentativa * -1));
                            // Rows with StatusGED 1 await confirmation. They are read in ascending
                            // idged order.
                            query = "select id, idged, chavenfe from " + strNomeTabela + " where loja = " + iFilial.ToString() + " and StatusGED = 1 order by idged";

                            DataTable dt = BaseModel.ExecutaQueryDT(query);
                            foreach (DataRow arq in dt.Rows)
                            {
                                // The token is checked before each row, so a token that expires
                                // partway through the loop is replaced.
                                if (!ValidacaoGED.ValidarToken(clsGeral.token, iFilial, ref objRetToken))
                                {
                                    GED_GetToken(Y.base_url, Y.USERNAME, Y.PWD, ref objRetToken, iFilial);
                                }

                                if ((clsGeral.token != null) && objRetToken != null)
                                {
                                    // Read as a long and stored in a double; it is formatted back
                                    // into the URL in GED_ConsultarProtocolo.
                                    idGed = Convert.ToInt64(arq["idged"]);

                                    if (GED_ConsultarProtocolo(objRetToken.content.token, Y.base_url, ref objRet, iFilial, idGed))
                                    {
                                        sqlproc = "";

                                        // Status 5 marks the row as 2 and replaces idGed with the
                                        // documentoId from the reply.
                                        if (Convert.ToInt32(objRet.content.status) == 5)
                                        {
                                            sqlproc = "update " + strNomeTabela + " set StatusGed = 2, idGed = " + Convert.ToInt64(objRet.content.documentoId) + " where chavenfe = '" + arq["chavenfe"].ToString().Replace("'", "''") + "'";
                                        }
                                        else if (Convert.ToInt32(objRet.content.status) == 10)
                                        {
                                            if (Convert.ToInt32(objRet.content.tipoFalha) == 1) // caso seja cStat 697 de duplicidade de chave atualiza o idged na tabela cydero
                                            {
                                                try
                                                {
                                                    // Uses the first id in idDuplicado. If it is missing
                                                    // or not numeric, the catch sets the row to 9
                                                    // instead.
                                                    sqlproc = "update " + strNomeTabela + " set StatusGed = 2, idGed = " + Convert.ToInt64(objRet.content.motivoFalha.idDuplicado[0]) + " where chavenfe = '" + arq["chavenfe"].ToString().Replace("'", "''") + "'";
                                                }
                                                catch (Exception)
                                                {
                                                    sqlproc = "update " + strNomeTabela + " set StatusGed = 9 where chavenfe = '" + arq["chavenfe"].ToString().Replace("'", "''") + "'";
                                                }
                                            }
                                            else
                                            {
                                                // Other failure types set the row to 9 and add a row
                                                // to wslinear_erros_ged with the status, description,
                                                // failure type and reason from the reply.
                                                sqlproc = "update " + strNomeTabela + " set StatusGED = 9 where chavenfe = '" + arq["chavenfe"].ToString().Replace("'", "''") + "'";
                                                BaseModel.ExecutaQuery("insert into wslinear_erros_ged values(" + Convert.ToInt64(arq["id"]).ToString() + ",'" + strNomeTabela + "'," + Convert.ToInt32(objRet.content.status).ToString() + ",'" + Convert.ToString((object)objRet.content.descricao).Replace("'", "''") + "'," + Convert.ToInt32(objRet.content.tipoFalha).ToString() + ",'" + Convert.ToString((object)objRet.content.motivoFalha).Replace("'", "''") + "')");
                                            }
                                        }

                                        // Any status other than 5 or 10 leaves sqlproc empty, so
                                        // the row keeps StatusGED 1 and is polled again.
                                        if (sqlproc != "") BaseModel.ExecutaQuery(sqlproc);
                                    }
                                    else
                                    {
                                        Util.CriarLog("Erro ao consultar protocolo (" + idGed.ToString() + ")", "", "");
                                    }
                                }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // An error for one store logs and returns false, ending the loop for all
                        // stores after it.
                        Util.CriarLog("Falha ao validar protocolo:" + ex.Message + " \\ " + ex.StackTrace, "clsGED", "GED_ProcessarProtocolos");
                        return false;
                    }
                }

                return true;
            }
            catch (Exception ex)
            {
                Util.CriarLog("GED Linear Erro:" + ex.Message + " \\ " + ex.StackTrace, "clsGED", "GED_ProcessarProtocolos");
                return false;
            }
        }

        /// <summary>
        /// Fetches the delivery protocol for one GED id with a GET to protocolos-entregas/{id}; for
        /// example, 987654 becomes ".../protocolos-entregas/987654".
        /// </summary>
        private bool GED_ConsultarProtocolo(string Token, string urlBase, ref object objRetorno, int iFilial, double idGed)
        {
            Dictionary<string, string> data = new Dictionary<string, string>();

            string strRetorno = "";
            string urlCompleta = "";
            Integracao_logs logs = new Integracao_logs();
            Newtonsoft.Json.JsonSerializerSettings settings = new Newtonsoft.Json.JsonSerializerSettings();
            bool bRet = false;
            long NumStatusCode = 0;

            try
            {
                data.Add("Method", "GET");
                data.Add("token", Token);
                data.Add("jsondata", "");

                urlCompleta = urlBase + "documentos-eletronicos/notas-fiscais/protocolos-entregas/" + idGed.ToString();

                bRet = EnviaRequisicao(data, ref strRetorno, urlCompleta, ref NumStatusCode);

                if (bRet && NumStatusCode == (int)HttpStatusCode.OK)
                {
                    // Untyped deserialization gives a JSON object, so the caller reads
                    // content.status and the other fields dynamically.
                    objRetorno = Newtonsoft.Json.JsonConvert.DeserializeObject(strRetorno);
                }

                return bRet;

            }
            catch (Exception ex)
            {
                Util.CriarLog("Loja " + iFilial.ToString() + " erro ao consultar protocolo GED: " + ex.Message + " / " + ex.StackTrace + " / Retorno: " + strRetorno + " / bRet: " + bRet.ToString(), "clsGED", "GED_ConsultarProtocolo");
                return false;
            }

        }
        /// <summary>
        /// Only these file types map to an event; a substitute maps to Contingencia. Any other type throws to the caller.
        /// </summary>
        private static TipoEventoGED RetornarTipoEvento(TipoArquivo _tipoArquivo)
        {
            // The catch only rethrows, so the "Tipo de evento inválido" exception reaches
            // TrGED_ProcessarEnvio unchanged.
            try
            {
                switch (_tipoArquivo)
                {
                    case TipoArquivo.TipoArquivoNFe:
                        return TipoEventoGED.Autorizacao;
                    case TipoArquivo.TipoArquivoCancelamento:
                        return TipoEventoGED.Cancelamento;
                    case TipoArquivo.TipoArquivoInutilizacao:
                        return TipoEventoGED.Inutilizacao;
                    case TipoArquivo.TipoArquivoContingencia:
                    case TipoArquivo.TipoArquivoSubstituta:
                        return TipoEventoGED.Contingencia;
                    default:
                        throw new Exception("Tipo de evento inválido");
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

    }
}
