/*
 * Talks to the SEFAZ web services for NFC-e: service status, key consultation, number-range
 * inutilization (sent, or rebuilt locally), cancellation events and document authorization. Each
 * operation follows the same path. It reads the company's PDV_NFCE_TIMEOUT_WS parameter and loads
 * the certificate through ValidaCertificado. It then resolves the endpoint row through
 * ConfigurarServico, whose autorizador comes from SefazAutorizador, builds a VelleTo.NFeLib
 * process object, calls EnviarSefaz and maps the result into ref/out arguments, mostly returning a
 * bool instead of throwing. Environment and model are fixed per instance, while the timeout is
 * pushed into static fields of ConfiguracaoUrlWs and ConfigWsUrls that every later call sees.
 * Authorization loops, resending after RejeicaoService rewrites the XML, and calls wsConsultaChave
 * to learn the real outcome when the send is ambiguous.
 */
using LinearEstruturaXML.NFE.BaseNF.Servicos.Autorizacao;
using LinearEstruturaXML.NFE.BaseNF.Servicos.ConsSitNFe;
using LinearEstruturaXML.NFE.BaseNF.Servicos.Inutilizacao;
using LinearEstruturaXML.NFE.BaseNF.Servicos.RecepcaoEvento;
using LinearEstruturaXML.NFE.BaseNF.Servicos.Status;
using LinearEstruturaXML.NFE.Utils;
using VelleTo;
using VelleTo.NFeLib.Funcoes;
using VelleTo.NFeLib.WebService;
using System;
using System.Data;
using System.Linq;
using System.Security.Cryptography.X509Certificates;
using System.Xml;
using EvneNex.DB;
using EvneNex.Model;
using EvneNex.Model.DTOs;
using EvneNex.Model.Sefaz;
using EvneNex.Sefaz;

namespace EvneNex.Services
{

    /// <summary>
    /// An instance is bound to one environment and one document model. The _timeoutTransmissao
    /// field is overwritten at the start of every public operation, so concurrent calls on one
    /// instance share it.
    /// </summary>
    public class SefazService
    {
        private static bool _sincronizado;
        /// <summary>
        /// Used as the ambiente filter in the webservices_nfce and urls_nfce queries, and written
        /// as text into ConfigWsUrls.TipoAmbienteNFCe before inutilization and authorization.
        /// </summary>
        private readonly short _ambiente;
        /// <summary>
        /// UFs whose NFC-e services are looked up under the autorizador "SVRS"; any other UF is
        /// looked up under its own code. Contains is an exact, case-sensitive match, so "ba" would
        /// not be found.
        /// </summary>
        private readonly String[] _lstNfceUFsSefVirtRs = { "AC", "AL", "AP", "BA", "DF", "ES", "MA", "PA", "PB", "PE", "PI", "RJ", "RN", "RO", "RR", "SE", "TO" };
        /// <summary>
        /// Compared with CodigoModelo.NFCe in SefazAutorizador, used as the modelo filter in
        /// ConfigurarServico and written as mod in the locally rebuilt inutilization return.
        /// </summary>
        private readonly int _modelo;
        /// <summary>
        /// Raw text of PDV_NFCE_TIMEOUT_WS, reread for the company on every operation.
        /// Convert.ToInt32 turns a null string into 0 and throws FormatException on non-numeric
        /// text.
        /// </summary>
        private string _timeoutTransmissao;

        public SefazService(short ambiente, int modelo)
        {
            _modelo = modelo;
            _ambiente = ambiente;
        }

        /// <summary>
        /// Doubles each backslash and each single quote so the value can sit inside a single-quoted
        /// SQL literal: "O'X" becomes "O''X" and "a\b" becomes "a\\b". A null value stays null and
        /// concatenates as an empty literal.
        /// </summary>
        private static string EscaparSql(string valor)
        {
            return valor?.Replace("\\", "\\\\").Replace("'", "''");
        }

        /// <summary>
        /// Finds the one webservices_nfce row for the resolved autorizador, this instance's
        /// ambiente and modelo, the service id and the layout version, and maps it to a
        /// ConfiguracaoUrlWs. Returns null when no row matches; any mapping error is logged and
        /// rethrown. tipoEmissao is only passed on to SefazAutorizador.
        /// </summary>
        public ConfiguracaoUrlWs ConfigurarServico(string tipoEmissao, string uf, Servico servico, double versao = 4)
        {
            //busca lista de configurações do NFCe
            string sefAut = SefazAutorizador(uf, tipoEmissao);
            // The using blocks dispose the reader before the connection, so nothing read from the
            // database outlives this method.
            using (IDbConnection strConnection = DBHelper.ConexaoBD(BancoConexao.velrivel))
            {
                // The service enum is written as its integer id and the version as a bare number,
                // so the default 4 produces "versao = 4".
                using (var reader = DBHelper.RecuperaReader("select autorizador, versao, modelo, ambiente, servico_id,url,data_alteracao from webservices_nfce where autorizador = '"
                                                            + EscaparSql(sefAut) + "' and ambiente = '" + _ambiente + "' and modelo = '" + _modelo + "' and servico_id = " + (int)servico + " and versao = " + versao, strConnection))
                {
                    try
                    {
                        // Only the first row is read; if several rows match, the rest are ignored.
                        if (reader.Read())
                        {
                            var configuracao = new ConfiguracaoUrlWs
                            {
                                SefazAut = reader["autorizador"] is DBNull ? null : reader["autorizador"].ToString(),
                                Versao = reader["versao"] is DBNull ? "0.00" : Convert.ToDecimal(reader["versao"]).ToString("0.00").Replace(",", "."),
                                ModeloDoc = reader["modelo"] is DBNull ? 0 : Convert.ToInt32(reader["modelo"]),
                                TpAmb = reader["ambiente"] is DBNull ? Convert.ToInt16(0) : Convert.ToInt16(reader["ambiente"]),
                                Servico = reader["servico_id"] is DBNull ? (Servico)Convert.ToInt32(0) : (Servico)Convert.ToInt32(reader["servico_id"]),
                                Url = reader["url"] is DBNull ? null : reader["url"].ToString(),
                                DataAlteracao = reader["data_alteracao"] is DBNull ? new DateTime() : (DateTime)reader["data_alteracao"],
                                TimeoutWS = 14000,
                                UF = uf,
                                CodUF = ((int)Enum.Parse(typeof(Estado), uf.ToString())).ToString()
                            };
                            // Event services always report version "1.00", whatever the row held,
                            // so the cancellation in wsCancelamentoNFCe is built on that version.
                            if (servico == Servico.RecepcaoEvento)
                            {
                                configuracao.Versao = "1.00";
                            }
                            return configuracao;
                        }
                        return null;
                    }
                    catch (Exception ex)
                    {

                        // throw; rethrows the original exception with its stack, so callers still
                        // see the database or parse failure after it is logged.
                        Util.CriarLog("Erro: " + ex.Message + " / " + ex.StackTrace, nameof(SefazService), nameof(ConfigurarServico));
                        throw;
                    }

                }
            }

        }

        /// <summary>
        /// Reads either url_qrcode (for TipoUrl.QRCode) or url_consulta (for any other value) from
        /// urls_nfce for the given UF and environment, returning "" when no row exists. The column
        /// name only ever comes from the two literals, so only uf needs escaping.
        /// </summary>
        public static string GetUrl(TipoUrl tipoUrl, string uf, int ambiente)
        {
            try
            {
                var campo = tipoUrl == TipoUrl.QRCode ? "url_qrcode" : "url_consulta";
                var sql = $"select {campo} from urls_nfce where estado = '{EscaparSql(uf)}' and ambiente = {ambiente}";
                using (IDbConnection strConnection = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    using (var reader = DBHelper.RecuperaReader(sql, strConnection))
                    {
                        if (reader.Read())
                            return reader.GetString(0);

                        return "";
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Same lookup as the static overload, but the environment comes from this instance;
        /// wsAutorizacaoInternal uses it to obtain the url_consulta address for TipoUrl.Chave.
        /// </summary>
        public string GetUrl(TipoUrl tipoUrl, string uf)
        {
            try
            {
                var campo = tipoUrl == TipoUrl.QRCode ? "url_qrcode" : "url_consulta";
                var sql = $"select {campo} from urls_nfce where estado = '{EscaparSql(uf)}' and ambiente = {_ambiente}";
                using (IDbConnection strConnection = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    using (var reader = DBHelper.RecuperaReader(sql, strConnection))
                    {
                        if (reader.Read())
                            return reader.GetString(0);

                        return "";
                    }
                }

            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Returns true once SEFAZ answered and the answer was serialized into strRetXml; any
        /// exception, including a missing configuration row or a non-numeric company code, makes it
        /// return false. strRetorno ends up holding either the retConsStatServ from SEFAZ or the
        /// one created by ValidaCertificado.
        /// </summary>
        public bool wsStatusServico(Empresa clsEmp, ref object strRetorno, string strUF, ref string strRetXml, string strModelo = "65", string strLayoutNFCe = "4.00")
        {
            try
            {
                // int.Parse(clsEmp.Emp_Codigo) throws on a non-numeric code; that happens inside
                // the try, so the method returns false.
                _timeoutTransmissao = DBHelper.LerParametro("PDV_NFCE_TIMEOUT_WS", true, int.Parse(clsEmp.Emp_Codigo));
                X509Certificate2 certDig = null;

                //Verifica Certificado instalado e dentro da validade
                ValidaCertificado(clsEmp, ref strRetorno, ref certDig);
                // A static field: the value applies to every later service call in the process,
                // not only this one.
                ConfiguracaoUrlWs.TIMEOUT_TRANSMISSAO = Convert.ToInt32(_timeoutTransmissao);

                retConsStatServ retStatus;

                // The UF is upper-cased so it matches both the SVRS list and the Estado member
                // names used for CodUF.
                ConfiguracaoUrlWs configServicoWs = ConfigurarServico("1", strUF.ToUpper(), Servico.NfeStatusServico);

                Util.CriarLog(configServicoWs.Url);
                VelleTo.NFeLib.Processos.NFeStatusServico statusServico = new VelleTo.NFeLib.Processos.NFeStatusServico
                {
                    CertDigital = certDig,
                    ConfigServicoWs = configServicoWs,
                    VersaoLayoutNFCe = strLayoutNFCe
                };

                statusServico.EnviarSefaz();

                retStatus = statusServico.RetornoSefaz;


                // When SEFAZ gave no parsed answer, strRetorno still holds the retConsStatServ
                // that ValidaCertificado created, so the dynamic xMotivo assignment lands on that
                // object.
                if (retStatus != null)
                {
                    strRetorno = retStatus;
                }
                else if (statusServico.GetErros != "")
                {
                    ((dynamic)strRetorno).xMotivo = statusServico.GetErros;
                }

                //retornará para o chamador da rotina como um XML dentro de uma string
                strRetXml = retStatus.Serializar().InnerXml;

                return true;
            }
            catch (Exception)
            {
                return false;
            }

        }

        /// <summary>
        /// Consults the situation of one access key. Returns false when no parsed answer came back
        /// or on any exception. Otherwise strRetorno holds the retConsSitNFe and strRetXml holds a
        /// piece chosen by cStat.
        /// </summary>
        public bool wsConsultaChave(Empresa clsEmp, ref object strRetorno,
            string strUF, string strChaveNFCe, ref string strRetXml, string strModelo = "65", string strLayoutNFCe = "4.00")
        {
            try
            {
                _timeoutTransmissao = DBHelper.LerParametro("PDV_NFCE_TIMEOUT_WS", true, int.Parse(clsEmp.Emp_Codigo));
                X509Certificate2 certDig = null;
                // The certificate check writes into this local placeholder rather than into
                // strRetorno. The caller's object is therefore not replaced by a retConsStatServ,
                // which matters because callers cast it afterwards, as wsAutorizacaoInternal does
                // with retConsSitNFe.
                object strRetEvento = null;
                //Verifica Certificado instalado e dentro da validade
                ValidaCertificado(clsEmp, ref strRetEvento, ref certDig);
                // Sets the ConfigWsUrls timeout, not ConfiguracaoUrlWs.TIMEOUT_TRANSMISSAO as
                // wsStatusServico does.
                ConfigWsUrls.TimeOutTransmissao = Convert.ToInt32(_timeoutTransmissao);

                retConsSitNFe retConsSit;
                ConfiguracaoUrlWs configServicoWs = ConfigurarServico("1", strUF.ToUpper(), Servico.NfeConsultaProtocolo);
                VelleTo.NFeLib.Processos.NFeConsultaProtocolo statusServico = new VelleTo.NFeLib.Processos.NFeConsultaProtocolo(
                    strChaveNFCe)
                {
                    CertDigital = certDig,
                    ConfigServicoWs = configServicoWs,
                    VersaoLayoutNFCe = strLayoutNFCe
                };
                statusServico.EnviarSefaz();

                retConsSit = statusServico.RetornoSefaz;
                if (retConsSit == null)
                {
                    return false;
                }
                strRetorno = retConsSit;

                switch (retConsSit.cStat)
                {
                    // For status codes 100, 110 and 150 only the protNFe element is serialized
                    // into strRetXml, not the whole consultation return.
                    case 100:
                    case 110:
                    case 150:
                        strRetXml = retConsSit.protNFe.Serializar().InnerXml;
                        break;

                    //'Evento Cancelado
                    case 101:
                        // The raw return is reparsed and the tenth child node of retConsSitNFe is
                        // wrapped in a bare procEventoNFe element without namespace or version. If
                        // the element or that child is missing, the resulting exception falls back
                        // to serializing the whole return.
                        System.Xml.XmlDocument docRetorno = new System.Xml.XmlDocument();
                        try
                        {

                            docRetorno.LoadXml(statusServico.XmlRetornoSefaz.InnerXml);
                            strRetXml = "<procEventoNFe>" + docRetorno.GetElementsByTagName("retConsSitNFe").Item(0).ChildNodes[9].InnerXml + "</procEventoNFe>";
                        }
                        catch (Exception)
                        {
                            strRetXml = statusServico.RetornoSefaz.Serializar().InnerXml;
                        }
                        break;

                    // Any other status returns the whole consultation response as XML.
                    default:
                        strRetXml = retConsSit.Serializar().InnerXml;
                        break;


                }

                Util.CriarLog("Retorno consulta Status WS => " + strRetXml);
                return true;

            }
            catch (Exception)
            {
                return false;
            }


        }

        /// <summary>
        /// Thin ref-parameter wrapper over the out overload: it copies Response and Xml into the
        /// two ref arguments. Neither overload catches exceptions, so failures from the
        /// certificate, configuration or send propagate to the caller.
        /// </summary>
        [Obsolete("Método não deve ser utilizado! Criado apenas para uso do VB.NET que não recebe os parametros do tipo out.\n" +
            "Utilize wsInutNFCe(Empresa clsEmp, out TopWsResponseDto<retInutNFe> retInut, string strModelo, string strSerie, string strAno, string intNumINI, string intNumFIM, string sMotivoInut = \"\", string strLayoutNFCe = \"4.00\") ao invés deste.")]
        public bool wsInutNFCe(Empresa clsEmp, ref LinearEstruturaXML.NFE.BaseNF.Servicos.Inutilizacao.retInutNFe retInut,
            string strModelo, string strSerie, string strAno, string intNumINI, string intNumFIM,
            ref string strXML, string sMotivoInut = "",
            string strLayoutNFCe = "4.00")
        {
            var response = wsInutNFCe(clsEmp, out var retorno, strModelo, strSerie, strAno, intNumINI, intNumFIM, sMotivoInut, strLayoutNFCe);
            retInut = retorno.Response;
            strXML = retorno.Xml;
            return response;
        }

        /// <summary>
        /// Sends an inutilization request for the number range. Success is decided solely by an
        /// empty GetErros. In both cases Response receives RetornoSefaz. Xml holds the built proc
        /// XML on success and the error text on failure. clsEmp must be non-null with a numeric
        /// Emp_Codigo, because nothing here catches the resulting exception.
        /// </summary>
        public bool wsInutNFCe(Empresa clsEmp, out TopWsResponseDto<retInutNFe> retInut, string strModelo, string strSerie, string strAno, string intNumINI, string intNumFIM, string sMotivoInut = "", string strLayoutNFCe = "4.00")
        {

            // An empty or null reason is replaced by the fixed default text before the request is
            // built.
            if (string.IsNullOrEmpty(sMotivoInut))
            {
                sMotivoInut = "Falha na Sequencia de Numeracao";

            }
            _timeoutTransmissao = DBHelper.LerParametro("PDV_NFCE_TIMEOUT_WS", true, int.Parse(clsEmp.Emp_Codigo));
            X509Certificate2 certDig = null;
            // Placeholder for ValidaCertificado, which replaces it with a retConsStatServ; nothing
            // reads it afterwards.
            object objRetorno = new object();

            //Verifica Certificado instalado e dentro da validade
            ValidaCertificado(clsEmp, ref objRetorno, ref certDig);

            retInut = new TopWsResponseDto<retInutNFe>();
            ConfigWsUrls.TimeOutTransmissao = Convert.ToInt32(_timeoutTransmissao);
            // Static: later authorization and inutilization calls in the process also see this
            // environment.
            ConfigWsUrls.TipoAmbienteNFCe = _ambiente.ToString();
            retInutNFe strRetorno;
            object configServicoWs = ConfigurarServico("1", clsEmp.UF, Servico.NfeInutilizacao);

            VelleTo.NFeLib.Processos.NFeInutilizacao inutilizacaoNFe = new VelleTo.NFeLib.Processos.NFeInutilizacao(
                                            clsEmp.CNPJ, strModelo, strAno, strSerie,
                                            intNumINI, intNumFIM, sMotivoInut)
            {
                CertDigital = certDig,
                ConfigServicoWs = configServicoWs,
                VersaoLayoutNFCe = strLayoutNFCe
            };
            inutilizacaoNFe.EnviarSefaz();

            if (inutilizacaoNFe.GetErros == "")
            {
                strRetorno = inutilizacaoNFe.RetornoSefaz;
                retInut.Response = strRetorno;
                // The signed request is attached to Response before ConstruirXml builds the Xml
                // text from it.
                retInut.Response.XmlAssinado = inutilizacaoNFe.xmlAssinado;
                retInut.Xml = retInut.Response.ConstruirXml();
                return true;
            }
            strRetorno = inutilizacaoNFe.RetornoSefaz;
            retInut.Response = strRetorno;
            retInut.Xml = inutilizacaoNFe.GetErros;
            return false;

        }

        /// <summary>
        /// Rebuilds a procInutNFe for a range whose protocol number and receipt time are already
        /// known, without contacting SEFAZ. The request is only signed (Assinar), never sent, and
        /// the return part is filled from the arguments. Returns true with the proc XML in
        /// strRetXml, or false with the signing errors or after an exception is logged.
        /// </summary>
        public bool wsInutNFCe_Recriar(Empresa clsEmp, string strSerie, string strAno, string intNumINI, string intNumFIM, string nProt, string dtInut, ref string strRetXml, ref object strRetorno)
        {
            try
            {
                string strLayoutNFCe = "4.00";
                string sMotivoInut = "Falha na Sequencia de Numeracao";
                _timeoutTransmissao = DBHelper.LerParametro("PDV_NFCE_TIMEOUT_WS", true, int.Parse(clsEmp.Emp_Codigo));
                X509Certificate2 certDig = null;

                //Verifica Certificado instalado e dentro da validade
                ValidaCertificado(clsEmp, ref strRetorno, ref certDig);

                retInutNFe xmlRetorno = new retInutNFe();
                ConfigWsUrls.TimeOutTransmissao = Convert.ToInt32(_timeoutTransmissao);
                ConfiguracaoUrlWs configServicoWs;
                if (strLayoutNFCe == "4.00")
                {
                    configServicoWs = ConfigurarServico("1", clsEmp.UF, Servico.NfeInutilizacao);
                }
                else
                {
                    configServicoWs = ConfigurarServico("1", clsEmp.UF, Servico.NfeInutilizacao);
                }
                VelleTo.NFeLib.Processos.NFeInutilizacao inutilizacaoNFe = new VelleTo.NFeLib.Processos.NFeInutilizacao(
                    clsEmp.CNPJ, _modelo.ToString(), strAno, strSerie, intNumINI, intNumFIM, sMotivoInut)
                {
                    CertDigital = certDig,
                    ConfigServicoWs = configServicoWs,
                    VersaoLayoutNFCe = strLayoutNFCe
                };
                // Only signs; EnviarSefaz is never called here, so no network request is made.
                inutilizacaoNFe.Assinar();
                if (inutilizacaoNFe.GetErros == "")
                {
                    // The Id is copied from the signed request, so the rebuilt return refers to
                    // the same identifier as the request it is paired with.
                    xmlRetorno.infInut.Id = inutilizacaoNFe.envInutNFe.infInut.Id;
                    xmlRetorno.infInut.tpAmb = configServicoWs.TpAmb.ToString();
                    // Status 102, the motive text and verAplic are fixed values; cUF comes from
                    // the configuration's CodUF, which is derived from the company UF.
                    xmlRetorno.infInut.verAplic = "W-1.4.38";
                    xmlRetorno.infInut.cStat = 102;
                    xmlRetorno.infInut.xMotivo = "Inutilização de número homologado";
                    xmlRetorno.infInut.cUF = configServicoWs.CodUF;
                    // int.Parse on year, series and range limits throws FormatException for
                    // non-numeric text; the outer catch logs it and returns false.
                    xmlRetorno.infInut.ano = int.Parse(strAno);
                    xmlRetorno.infInut.CNPJ = clsEmp.CNPJ;
                    xmlRetorno.infInut.mod = _modelo.ToString();
                    xmlRetorno.infInut.serie = int.Parse(strSerie);
                    xmlRetorno.infInut.nNFIni = int.Parse(intNumINI);
                    xmlRetorno.infInut.nNFFin = int.Parse(intNumFIM);
                    // dtInut and nProt are stored exactly as given, without parsing or formatting.
                    xmlRetorno.infInut.dhRecbto = dtInut;
                    xmlRetorno.infInut.nProt = nProt;

                    strRetorno = xmlRetorno;
                    strRetXml = strRetorno.Serializar().InnerXml;
                    // Result so far: the signed request's inner XML followed by the return XML
                    // with its XML declaration removed.
                    strRetXml = inutilizacaoNFe.xmlAssinado.InnerXml + VelleTo.mdlGeral.RemoveXMLDeclaration((strRetXml))?.ToString();


                    // Wraps both parts as <procInutNFe versao="4.00" xmlns="...">request then
                    // return</procInutNFe>. The Replace afterwards removes any remaining
                    // declaration written exactly in that form.
                    string stringSalva = "<procInutNFe versao=\"" + strLayoutNFCe + "\" xmlns=\"http://www.portalfiscal.inf.br/nfe\">";
                    stringSalva = stringSalva + strRetXml + "</procInutNFe>";
                    stringSalva = stringSalva.Replace("<?xml version=\"1.0\" encoding=\"utf-8\"?>", "");
                    strRetXml = stringSalva;
                    return true;
                }
                // On signing errors, strRetorno receives whatever RetornoSefaz holds without a
                // send, and strRetXml carries the error text.
                xmlRetorno = inutilizacaoNFe.RetornoSefaz;
                strRetorno = xmlRetorno;
                strRetXml = inutilizacaoNFe.GetErros;
                return false;
            }
            catch (System.Exception ex)
            {
                Util.CriarLog("Erro: " + ex.Message + " / " + ex.StackTrace);
                return false;
            }
        }

        /// <summary>
        /// Sends a cancellation event for one key. Returns true on status 135, or on status 573
        /// when a follow-up key consultation succeeds. Returns false on status 501, any other
        /// status, a missing return or an exception. If the 573 consultation fails, the switch is
        /// left and the final return true is reached.
        /// </summary>
        public bool wsCancelamentoNFCe(string chaveNFCe, string numProtocolo, ref object strRetorno,
            string strUF, string strModelo, Empresa clsEmp,
            ref string strRetXml, ref string strErros, ref infEventoRet strRetEv, string strLayoutNFCe = "4.00", string chNFeRef = "", string sDataHoraNF = "")
        {
            try
            {
                Util.CriarLog("Cancelamento XML");
                // The cancellation reason is fixed; the caller cannot supply one.
                string txtMotivo = "NOTA FISCAL EMITIDA INDEVIDAMENTE";
                //'Verifica Certificado instalado e dentro da validade
                X509Certificate2 certDig = new X509Certificate2();
                object objRetorno = null;

                ValidaCertificado(clsEmp, ref objRetorno, ref certDig);
                //
                Util.CriarLog("Cancelamento - Inicializando configServico");

                // Servico.RecepcaoEvento makes ConfigurarServico report version "1.00" for this
                // configuration.
                ConfiguracaoUrlWs configServicoWs = ConfigurarServico("1", strUF.ToUpper(), Servico.RecepcaoEvento);



                Util.CriarLog("Cancelamento - configServico inicializado");

                VelleTo.NFeLib.Processos.NFeRecepcaoEvento nfceRecepcaoEvento = new VelleTo.NFeLib.Processos.NFeRecepcaoEvento
                {
                    CertDigital = certDig,
                    ConfigServicoWs = configServicoWs,
                    VersaoLayoutNFCe = strLayoutNFCe
                };
                Util.CriarLog("Cancelamento - Iniciando nfceRecepcaoEvento.CancelamentoNFe");

                if (sDataHoraNF != "")
                {
                    Util.CriarLog("Cancelamento - DataHoraNF: " + sDataHoraNF);
                }
                Util.CriarLog("Cancelamento - Chave de referencia: " + chNFeRef);
                // Characters 7 to 20 of the access key are passed as the issuer's CNPJ, as in the
                // NF-e key layout. A key shorter than 20 characters throws
                // ArgumentOutOfRangeException, which the catch turns into false.
                nfceRecepcaoEvento.CancelamentoNFe("1", chaveNFCe, chaveNFCe.Substring(6, 14), numProtocolo, txtMotivo
                    , chNFeRef, sDataHoraNF);

                Util.CriarLog("Cancelamento - Iniciando envio do evento de cancelamento..");

                nfceRecepcaoEvento.EnviarSefaz();

                retEnvEvento retEnvio = nfceRecepcaoEvento.RetornoSefaz;

                string stringSalva = "";

                Util.CriarLog("XML cancelamento enviado: " + nfceRecepcaoEvento.xmlAssinado.OuterXml);
                Util.CriarLog("Cancelamento (SefazService) - EnviarSefaz executado");

                if (retEnvio != null)
                {
                    strRetorno = retEnvio;
                    // Only the first entry of retEvento is read; its cStat drives the switch
                    // below.
                    strRetEv = retEnvio.retEvento[0].infEvento;
                    Util.CriarLog("Cancelamento - strRetEv.cStat = " + strRetEv.cStat);
                    switch (Convert.ToInt32(strRetEv.cStat))
                    {
                        //'Evento NÃO registrado no Sistema
                        case 501:
                            // Status 501 returns false and hands back the raw response XML.
                            strRetXml = retEnvio.Serializar().InnerXml;
                            Util.CriarLog("XML de retorno de Cancelamento: " + strRetXml);
                            return false;
                        //'Sucesso no envio do Evento
                        case 135:
                            strRetXml = retEnvio.Serializar().InnerXml;
                            // Builds <procEventoNFe versao="2.00" xmlns="...">signed event +
                            // response</procEventoNFe> and strips any standalone XML declaration
                            // that serialization left inside.
                            stringSalva = "<procEventoNFe versao=\"2.00\" xmlns=\"http://www.portalfiscal.inf.br/nfe\">";
                            stringSalva = stringSalva + nfceRecepcaoEvento.xmlAssinado.Serializar().InnerXml + strRetXml + "</procEventoNFe>";
                            stringSalva = stringSalva.Replace("<?xml version=\"1.0\" encoding=\"utf-8\"?>", "");
                            strRetXml = stringSalva;
                            Util.CriarLog("Cancelamento - XML de retorno de Cancelamento: " + strRetXml);
                            return true;
                        case 573:
                            string strMsgE = nfceRecepcaoEvento.xmlAssinado.Serializar().InnerXml;

                            // The consultation uses the company's UF rather than strUF, and
                            // receives a retConsSitNFe so that the dynamic access below finds
                            // procEventoNFe.
                            object xmlRetorno = new retConsSitNFe();

                            if (wsConsultaChave(clsEmp, ref xmlRetorno, clsEmp.UF, chaveNFCe, ref strRetXml, "65", strLayoutNFCe))
                            {
                                strRetXml = FunctionNFe.Serializar(((dynamic)xmlRetorno).procEventoNFe[0].evento).InnerXml;
                                // The wrapped output is the whole serialized consultation return,
                                // not the signed event sent above.
                                strMsgE = FunctionNFe.Serializar(xmlRetorno).InnerXml;
                                stringSalva = "<procEventoNFe versao=\"2.00\" xmlns=\"http://www.portalfiscal.inf.br/nfe\">";
                                stringSalva = stringSalva + strMsgE + "</procEventoNFe>";
                                stringSalva = stringSalva.Replace("<?xml version=\"1.0\" encoding=\"utf-8\"?>", "");
                                strRetXml = stringSalva;
                                Util.CriarLog("Cancelamento - XML de retorno de Cancelamento: " + strRetXml);
                                return true;
                            }
                            // Reached only when the consultation fails; control then leaves the
                            // switch and ends at the final return true.
                            break;
                        default:
                            // strRetXml is not assigned on this path, so the log shows the value
                            // the caller passed in.
                            Util.CriarLog("wsCancelamentoNFCe - cStat: " + strRetEv.cStat + " - Não Tratado, XML: " + strRetXml);
                            return false;

                    }
                }
                else
                {
                    // No parsed response: the library's error text goes into strErros and the
                    // method returns false.
                    strErros = nfceRecepcaoEvento.GetErros;
                    Util.CriarLog("Cancelamento - Erro de Retorno: " + strErros);
                    return false;
                }
            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro wsCancementoNFCe: " + ex.Message + " / " + ex.StackTrace);
                return false;

            }
            // Reached only through status 573 when wsConsultaChave returned false.
            return true;
        }

        /// <summary>
        /// Valida se o certificado configurado está dentro do prazo de validade
        /// </summary>
        /// <param name="clsEmp">Parâmetros da empresa</param>
        /// <param name="strRetorno">Usado para alterar a situação do lote da nota para -9008</param>
        /// <param name="certDig">Certificado digital</param>
        private bool ValidaCertificado(Empresa clsEmp, ref object strRetorno
            , ref X509Certificate2 certDig)
        {
            // Base directory used both to load a stored certificate and to build the .pfx path for
            // the validity check.
            string baseFolder = clsGeralBM.RetornaDiretorioBase();
            certDig = new X509Certificate2();


            // strRetorno is always replaced by a fresh retConsStatServ, even when the certificate
            // is valid. This is why wsConsultaChave and wsCancelamentoNFCe pass throwaway objects.
            strRetorno = new retConsStatServ();

            if (clsEmp.CERT_Tipo == 1)
            {
                // serial is a local copy, so clsEmp.CERT_Serial keeps its value whatever
                // BuscaCertificado does with its ref argument.
                string serial = clsEmp.CERT_Serial;
                certDig = CertificadoDigital.BuscaCertificado(ref serial);
            }
            else
            {
                // Any CERT_Tipo other than 1 loads the certificate through CertificadoBanco,
                // relative to the base directory.
                certDig = CertificadoDigital.CertificadoBanco(clsEmp, baseFolder);

            }

            // A missing certificate returns false but leaves strRetorno as the empty
            // retConsStatServ, without cStat 9008.
            if (certDig == null)
            {
                Util.CriarLog("Existe um problema com o certificado digital. Ele é inválido ou não foi possível se conectar ao arquivo.");
                return false;
            }

            // The file name is "file" plus the first 8 CNPJ characters: CNPJ "11222333000181"
            // gives "file11222333.pfx" in the base folder. This path is used whatever the
            // CERT_Tipo is.
            string validdate = CertificadoDigital.ValidadeCert(clsEmp, baseFolder + "file" + clsEmp.CNPJ.Substring(0, 8) + ".pfx");

            // Only a non-empty, parseable date strictly before now counts as expired. An empty or
            // unparseable validity string passes as valid.
            if (!string.IsNullOrEmpty(validdate) && Util.IsDate(validdate) == true && DateTime.Parse(validdate) < DateTime.Now)
            {
                ((dynamic)strRetorno).cStat = 9008;
                ((dynamic)strRetorno).xMotivo = "Certificado Digital - Expirado, data: " + validdate;
                Util.CriarLog("Certificado Digital expirado, data: " + validdate, nameof(SefazService), nameof(wsStatusServico));
                return false;
            }

            return true;
        }

        /// <summary>
        /// Resolves which autorizador's rows to read: for NFC-e, UFs in the list map to "SVRS" and
        /// other UFs map to themselves. For any other model it returns "", so ConfigurarServico
        /// searches for rows with an empty autorizador.
        /// </summary>
        private string SefazAutorizador(string uf, string tipoEmissao)
        {

            string sSefazAutorizador = "";

            if (_modelo == (int)CodigoModelo.NFCe)
            {
                if (_lstNfceUFsSefVirtRs.Contains(uf))
                {
                    sSefazAutorizador = "SVRS";
                }
                else
                {
                    sSefazAutorizador = uf;
                }
            }

            return sSefazAutorizador;


        }

        /// <summary>
        /// Same as wsAutorizacaoCsharp, but the bateuSefaz flag is discarded for callers that
        /// cannot take out parameters.
        /// </summary>
        public bool wsAutorizacao(ref string strXml, ref object strRetorno,
            string strUF, ref string strRetXml, ref string strErros, string strModelo = "65",
            Empresa clsEmp = null, string xmlTagLinear = "", bool bGerarQrCodeXML = false, bool bSoAssinarXML = false,
            string strLayoutNFCe = "4.00", Func<object> configuraServico = null, string urlQrcode = "")
        {
            return wsAutorizacaoInternal(ref strXml, ref strRetorno, strUF, out _, ref strRetXml
                , ref strErros, strModelo, clsEmp, xmlTagLinear, bGerarQrCodeXML
                , bSoAssinarXML, strLayoutNFCe, configuraServico, urlQrcode);
        }

        /// <summary>
        /// Exposes bateuSefaz, which stays false unless EnviarSefaz2 sets it during the send.
        /// </summary>
        public bool wsAutorizacaoCsharp(ref string strXml, ref object strRetorno,
            string strUF, out bool bateuSefaz, ref string strRetXml, ref string strErros, string strModelo = "65",
            Empresa clsEmp = null, string xmlTagLinear = "", bool bGerarQrCodeXML = false, bool bSoAssinarXML = false,
            string strLayoutNFCe = "4.00", Func<object> configuraServico = null, string urlQrcode = "")
        {
            return wsAutorizacaoInternal(ref strXml, ref strRetorno, strUF, out bateuSefaz, ref strRetXml
                , ref strErros, strModelo, clsEmp, xmlTagLinear, bGerarQrCodeXML
                , bSoAssinarXML, strLayoutNFCe, configuraServico, urlQrcode);
        }

        /// <summary>
        /// Authorizes one NFC-e XML. Each pass of the while loop validates the certificate and
        /// normalizes the XML (signature and infNFeSupl removed, dhEmi/dhCont offsets refreshed).
        /// It then applies clsRecriarRTC, sends through AutorizacaoService.EnviarSefaz2 and
        /// classifies the return with ValidaRetornoWS. When RejeicaoService rewrites the XML,
        /// continue starts a new pass. On success strRetXml becomes an nfeProc document and true is
        /// returned; every other outcome returns false.
        /// </summary>
        private bool wsAutorizacaoInternal(ref string strXml, ref object strRetorno,
            string strUF, out bool bateuSefaz, ref string strRetXml, ref string strErros, string strModelo = "65",
            Empresa clsEmp = null, string xmlTagLinear = "", bool bGerarQrCodeXML = false, bool bSoAssinarXML = false

            , string strLayoutNFCe = "4.00", Func<object> configuraServico = null, string urlQrcode = "")
        {
            // Stays false on the early return paths; only EnviarSefaz2 can set it to true.
            bateuSefaz = false;
            clsNFCe vNFCe = new clsNFCe(this);
            RejeicaoService vRejeicao = new RejeicaoService();
            AutorizacaoService redeNFCeService = new AutorizacaoService();

            string diretorioBase = AppDomain.CurrentDomain.BaseDirectory;
            XmlDocument doc = new XmlDocument();
            XmlDocument docXML = new XmlDocument();
            XmlDocument docProt = new XmlDocument();
            // This runs outside the try, so a null clsEmp or a non-numeric Emp_Codigo throws to
            // the caller instead of returning false.
            _timeoutTransmissao = DBHelper.LerParametro("PDV_NFCE_TIMEOUT_WS", true, int.Parse(clsEmp.Emp_Codigo));
            ConfiguracaoUrlWs configServicoWs = null;
            dynamic retRede;
            dynamic retConsulta;
            X509Certificate2 certDig;
            string chaveNF;
            string IDToken = "";
            string CSC = "";
            string chave = "";
            XmlNode webNode;
            // Declared outside the loop so that the ref iRet passed to ValidaRejeicao keeps its
            // value across restarted passes.
            int recriarNFCe = 0;
            int iRet = 1;
            while (true)
            {
                // Every pass starts with a fresh return object and empty error and result strings,
                // so a restart does not carry over output from the previous attempt.
                certDig = new X509Certificate2();
                strRetorno = new retEnviNFe();
                strErros = "";
                strRetXml = "";
                Util.CriarLog("Autorizacao XML", nameof(wsAutorizacao), nameof(SefazService));
                try
                {
                    if (strRetorno != null)
                    {
                        if (bSoAssinarXML == true && ((retEnviNFe)strRetorno).cStat != null)
                        {
                            ValidaRetornoWS(strLayoutNFCe, clsEmp, strRetorno, ref IDToken, ref CSC);
                        }
                    }
                    // With a blank cStat, IDToken becomes "0" and CSC takes xMotivo, mirroring
                    // what ValidaRetornoWS does for a blank status.
                    if (string.IsNullOrWhiteSpace(((retEnviNFe)strRetorno).cStat))
                    {
                        IDToken = "0";
                        if (string.IsNullOrWhiteSpace(((retEnviNFe)strRetorno).xMotivo))
                        {
                            CSC = "";
                        }
                        else
                        {
                            CSC = ((retEnviNFe)strRetorno).xMotivo;
                        }
                    }
                    //Recupera dados para Rotina
                    if (strRetorno == null)
                    {
                        strRetorno = new retEnviNFe();
                    }

                    if (clsEmp.CERT_Tipo == 1)
                    {
                        // The serial is saved and restored around the check, so clsEmp.CERT_Serial
                        // has the same value after it.
                        string tipoBkp = clsEmp.CERT_Serial;
                        ValidaCertificado(clsEmp, ref strRetorno, ref certDig);
                        clsEmp.CERT_Serial = tipoBkp;

                    }
                    else
                    {
                        ValidaCertificado(clsEmp, ref strRetorno, ref certDig);
                    }

                    retRede = new retEnviNFe();



                    // This result decides whether to continue. On false, the caller gets false
                    // with strRetorno holding the retConsStatServ from ValidaCertificado, with
                    // cStat 9008 when the certificate expired.
                    if (!ValidaCertificado(clsEmp, ref strRetorno, ref certDig))
                    {
                        return false;
                    }

                    // Removing the default namespace declarations lets the unprefixed XPath
                    // "//Signature" and the plain tag-name lookups below match the elements.
                    strXml = strXml.Replace("xmlns=\"http://www.portalfiscal.inf.br/nfe\"", "").Replace("xmlns=\"http://www.w3.org/2000/09/xmldsig#\"", "");
                    doc.LoadXml(strXml);
                    // Assumes the first child of NFe (infNFe) carries Id as its first attribute
                    // and the layout version as its second.
                    strLayoutNFCe = doc.GetElementsByTagName("NFe")[0].ChildNodes[0].Attributes[1].InnerText;

                    // The configuraServico delegate is never invoked. Its presence only decides
                    // whether the static timeout and environment are set, and whether a
                    // ConfigurarServico failure is thrown (null) or logged and ignored.
                    if (configuraServico == null)
                    {
                        ConfigWsUrls.TimeOutTransmissao = Convert.ToInt32(_timeoutTransmissao);
                        ConfigWsUrls.TipoAmbienteNFCe = _ambiente.ToString();

                        configServicoWs = ConfigurarServico("1", clsEmp.UF, Servico.NFeAutorizacao);
                    }
                    else
                    {
                        try
                        {
                            configServicoWs = ConfigurarServico("1", clsEmp.UF, Servico.NFeAutorizacao);
                        }
                        catch (Exception ex)
                        {
                            // When the lookup fails, configServicoWs keeps its previous value:
                            // null on the first pass, or the configuration from an earlier pass.
                            Util.CriarLog("Não foi possível carregar as informações de serviço (ConfiguraServico): " + ex, nameof(wsAutorizacao), nameof(SefazService));
                        }
                    }

                    try
                    {
                        // Removes any existing signature and infNFeSupl, so EnviarSefaz2 starts
                        // from the unsigned document. The namespace is then set back on NFe;
                        // errors in this block are ignored.
                        webNode = doc.SelectSingleNode("//Signature");

                        if (webNode != null)
                            doc.GetElementsByTagName("NFe")[0].RemoveChild(webNode);

                        webNode = doc.SelectSingleNode("//infNFeSupl");
                        if (webNode != null)
                            doc.GetElementsByTagName("NFe")[0].RemoveChild(webNode);

                        doc["NFe"].SetAttribute("xmlns", "http://www.portalfiscal.inf.br/nfe");
                    }
                    catch (Exception)
                    {
                    }

                    try
                    {
                        // Keeps the first 19 characters (date and time to the second) and appends
                        // this machine's current UTC offset, for example "-03:00".
                        string dhEmi = doc.GetElementsByTagName("dhEmi")[0].InnerText.Substring(0, 19) + DateTime.Now.ToString("zzz");
                        doc.GetElementsByTagName("dhEmi")[0].InnerText = dhEmi;
                        // Documents without dhCont throw here, after dhEmi is already updated; the
                        // empty catch keeps that dhEmi change.
                        dhEmi = doc.GetElementsByTagName("dhCont")[0].InnerText.Substring(0, 19) + DateTime.Now.ToString("zzz");
                        doc.GetElementsByTagName("dhCont")[0].InnerText = dhEmi;
                    }
                    catch
                    {
                    }

                    // Reparsing the serialized text makes the xmlns attribute set above take
                    // effect as the elements' namespace, which an attribute set through the DOM
                    // alone does not do.
                    strXml = doc.InnerXml;
                    doc = new XmlDocument();
                    doc.LoadXml(strXml);

                    try
                    {

                        // AplicarRTC_Autorizacao can rewrite strXml through ref. Its failures are
                        // ignored, and doc is reloaded from strXml afterwards in either case.
                        var aplicarRtc = clsRecriarRTC.AplicarRTC_Autorizacao(ref strXml, null, clsEmp);

                        Util.CriarLog(string.Format("Validação RTC - Retorno {0}", aplicarRtc), "EnviarSefaz2", nameof(AutorizacaoService));
                    }
                    catch
                    {
                    }
                    doc = new XmlDocument();
                    doc.LoadXml(strXml);
                    redeNFCeService = new AutorizacaoService();
                    // The argument strLayoutNFCe = "4.00" is an assignment, so from here the
                    // variable holds "4.00" whatever was read from the XML. chave comes back
                    // holding the document XML, which is later loaded with LoadXml.
                    if (redeNFCeService.EnviarSefaz2(bGerarQrCodeXML, configServicoWs, ref chave, out bateuSefaz, bSoAssinarXML, urlQrcode
                        , this.GetUrl(TipoUrl.Chave, clsEmp.UF), doc, strLayoutNFCe = "4.00", certDig, clsEmp))
                    {
                        strRetXml = chave;

                        Util.CriarLog("Iniciando validação de Retorno do WS", nameof(wsAutorizacao), nameof(SefazService));
                        try
                        {
                            // If reading or classifying the return fails, IDToken and CSC keep the
                            // values from before the send.
                            retRede = redeNFCeService.RetornoSefaz;
                            ValidaRetornoWS(strLayoutNFCe, clsEmp, retRede, ref IDToken, ref CSC);
                        }
                        catch (Exception)
                        {
                        }

                        Util.CriarLog("ValidaRetornoWS - icStat = " + IDToken + " / " + CSC, nameof(wsAutorizacao), nameof(SefazService));

                        // Strips the 3-character prefix of the infNFe Id: "NFe" followed by 44
                        // digits yields the 44-digit key.
                        chaveNF = doc.GetElementsByTagName("NFe")[0].ChildNodes[0].Attributes[0].InnerText.Substring(3);

                        recriarNFCe = 0;

                        recriarNFCe = vRejeicao.ValidaRejeicao(Convert.ToInt32(IDToken), ref iRet, ref chaveNF, ref retRede, ref doc, ref strXml);//0 - Nao houve alteracoes;1 - O XML foi alterado e o processamento deve ser reiniciado; 2 - Rejeição não prevista para correção, deve ser tratado o erro.

                        // For 703 and 704 the key is consulted. If the consultation answers 217,
                        // the seventh child of ide (dhEmi) is reset to the current time with
                        // offset, and strXml is updated from the document.
                        if (IDToken == "704" || IDToken == "703")
                        {
                            string erroDupNF = "";
                            object retornoDup = new retConsSitNFe();
                            wsConsultaChave(clsEmp, ref retornoDup, clsEmp.UF, chaveNF, ref erroDupNF, "65");
                            if (((retConsSitNFe)retornoDup).cStat == 217)
                            {
                                doc.GetElementsByTagName("NFe")[0].ChildNodes[0].ChildNodes[0].ChildNodes[6].InnerText = DateTime.Now.ToString("yyyy-MM-ddTHH:mm:sszzz");
                                strXml = doc.InnerXml;
                            }
                        }
                        // Both 1 and 2 from ValidaRejeicao discard the service and start a new
                        // pass with the possibly rewritten strXml.
                        if (recriarNFCe == 1 || recriarNFCe == 2)
                        {
                            redeNFCeService = null;
                            continue;
                        }
                        // When only signing, or for the listed statuses, the returned document XML
                        // is parsed. For the statuses alone, the key is polled until a final
                        // answer.
                        if (bSoAssinarXML || IDToken == "225" || IDToken == "215" || IDToken == "703" || IDToken == "704" || IDToken == "204")
                        {
                            XmlDocument objXmlAutorizacao = new XmlDocument();
                            objXmlAutorizacao.LoadXml(strRetXml);

                            Util.CriarLog("Retorno dados Sefaz: " + IDToken, nameof(wsAutorizacao), nameof(SefazService));

                            if (IDToken == "225" || IDToken == "215" || IDToken == "703" || IDToken == "704" || IDToken == "204")
                            {
                                // The key is re-extracted from the returned document, since the
                                // send may have produced a different Id.
                                chaveNF = objXmlAutorizacao.GetElementsByTagName("NFe").Item(0).ChildNodes[0].Attributes[0].InnerText.Substring(3);

                                do
                                {
                                    string erroConsulta = "";
                                    // 800 ms pause before each consultation, so repeated polls are
                                    // spaced out.
                                    System.Threading.Thread.Sleep(800);
                                    Util.CriarLog("Iniciando consulta de Chave " + chaveNF, nameof(wsAutorizacao), nameof(SefazService));

                                    retConsulta = new retEnviNFe();
                                    // On success, wsConsultaChave replaces retConsulta with a
                                    // retConsSitNFe; IDToken then follows its cStat.
                                    wsConsultaChave(clsEmp, ref retConsulta, clsEmp.UF, chaveNF, ref erroConsulta, "65");

                                    IDToken = retConsulta.cStat.ToString();

                                    Util.CriarLog("Consulta de Chave efetuada, retEnvio2.cstat = " + retConsulta.cStat + " / icStat = " + IDToken, nameof(wsAutorizacao), nameof(SefazService));


                                    if (Convert.ToString(retConsulta.cStat) == "100" || Convert.ToString(retConsulta.cStat) == "150")
                                    {
                                        // For statuses 100 and 150, the bare key (without prefix)
                                        // is written into the Id attribute. The character at index
                                        // 34 of the key goes into the thirteenth child of ide, and
                                        // the consultation return becomes retRede.
                                        doc.LoadXml(strRetXml);

                                        doc.GetElementsByTagName("NFe").Item(0).ChildNodes[0].Attributes[0].InnerText = chaveNF;
                                        retConsulta.protNFe.infProt.chNFe = chaveNF;
                                        doc.GetElementsByTagName("NFe").Item(0).ChildNodes[0].ChildNodes[0].ChildNodes[12].InnerText = chaveNF.Substring(34, 1);

                                        retRede = retConsulta;
                                        retRede.cStat = retConsulta.cStat;
                                        break;
                                    }

                                    // Status 101 stops polling only when the consultation returned
                                    // XML text, which then replaces the document and strRetXml.
                                    if (Convert.ToString(retConsulta.cStat) == "101" && !string.IsNullOrEmpty(erroConsulta))
                                    {
                                        doc.LoadXml(erroConsulta);
                                        strRetXml = erroConsulta;

                                        doc.GetElementsByTagName("NFe").Item(0).ChildNodes[0].Attributes[0].InnerText = chaveNF;
                                        doc.GetElementsByTagName("NFe").Item(0).ChildNodes[0].ChildNodes[0].ChildNodes[12].InnerText = chaveNF.Substring(34, 1);
                                        retConsulta.protNFe.infProt.chNFe = chaveNF;

                                        retRede = retConsulta;
                                        retRede.cStat = retConsulta.cStat;
                                        break;
                                    }

                                    // Status 526 stops polling without changing retRede.
                                    if (!(IDToken != "526"))
                                    {
                                        break;
                                    }

                                    // Polling repeats only while ValidaRejeicao returns 1; a
                                    // return of 2 leaves the loop and restarts the outer pass.
                                    recriarNFCe = 0;
                                    recriarNFCe = vRejeicao.ValidaRejeicao(Convert.ToInt32(IDToken), ref iRet, ref chaveNF, ref retRede, ref doc, ref strXml);//0 - Nao houve alteracoes;1 - O XML foi alterado e o processamento deve ser reiniciado; 2 - Rejeição não prevista para correção, deve ser tratado o erro.

                                } while (recriarNFCe == 1);
                                if (recriarNFCe == 2)
                                {
                                    continue;
                                }
                            }
                        }
                        Util.CriarLog("Enviou dados para o Sefaz: " + retRede?.cStat + " / " + retRede?.xMotivo, nameof(wsAutorizacao), nameof(SefazService));

                        if (retRede != null)
                        {
                            strRetorno = retRede;
                        }

                        // Reclassifies the final return, which may now be a consultation result
                        // instead of the send result.
                        ValidaRetornoWS(strLayoutNFCe, clsEmp, strRetorno, ref IDToken, ref CSC);

                        Util.CriarLog("Validou Retorno Sefaz // icStat( " + IDToken + ") / sxMotivo (" + CSC + ")", nameof(wsAutorizacao), nameof(SefazService));

                        // On an authorized status, builds <nfeProc versao="..." xmlns="...">
                        // containing the signed NFe from strRetXml, then protNFe, then the
                        // optional xmlTagLinear element.
                        if (vNFCe.ValidacStatAut(IDToken))
                        {
                            XmlElement objElemento = docXML.CreateElement("nfeProc", "http://www.portalfiscal.inf.br/nfe");
                            docXML.AppendChild(objElemento);
                            objElemento.SetAttribute("versao", configServicoWs.Versao);

                            doc.LoadXml(strRetXml);

                            XmlNode clone = docXML.ImportNode(doc.DocumentElement, true);

                            docXML.DocumentElement.AppendChild(clone);
                            docProt = FuncoesNFe.Serializar(retRede.protNFe);

                            XmlNodeList lst = docProt.GetElementsByTagName("protNFe");
                            if (lst.Count > 0)
                            {
                                XmlNode node = lst[0];
                                // When present, the protNFe Id is rewritten to "NFe" followed by
                                // the protocol number.
                                if (node.Attributes["Id"] != null)
                                {
                                    node.Attributes["Id"].InnerText = "NFe" + retRede.protNFe.infProt.nProt;
                                }

                            }

                            clone = docXML.ImportNode(docProt.DocumentElement, true);

                            docXML.DocumentElement.AppendChild(clone);

                            // 'lê XML e insere <NfeProc>
                            if (!string.IsNullOrWhiteSpace(xmlTagLinear))
                            {
                                docProt.LoadXml(xmlTagLinear);
                                clone = docXML.ImportNode(docProt.DocumentElement, true);
                                docXML.DocumentElement.AppendChild(clone);
                            }

                            strRetXml = docXML.InnerXml;
                            // Importing the non-namespaced protNFe adds xmlns=""; with version
                            // "4.00", `protNFe versao="4.00" xmlns=""` becomes `protNFe
                            // versao="4.00"`.
                            strRetXml = strRetXml.Replace("protNFe versao=\"" + configServicoWs.Versao + "\" xmlns=\"\"", "protNFe versao=\"" + configServicoWs.Versao + "\"");

                            //Monta Retorno e retorna sucesso
                            Util.CriarLog("Confirmando retorno sefaz = True", nameof(wsAutorizacao), nameof(SefazService));
                            return true;

                        }
                        else
                        {
                            //Monta XML de Retorno
                            Util.CriarLog("icStat INVÁLIDO!!!", nameof(wsAutorizacao), nameof(SefazService));

                            // On a status that is not authorized, only the serialized protNFe from
                            // the send return reaches strRetXml.
                            if (redeNFCeService.RetornoSefaz != null)
                            {
                                retRede = redeNFCeService.RetornoSefaz;
                                docProt = FuncoesNFe.Serializar(retRede.protNFe);
                                strRetXml = docProt.InnerXml;
                            }

                            Util.CriarLog("Não conseguiu enviar os dados para a sefaz: " + strRetXml, nameof(wsAutorizacao), nameof(SefazService));

                            return false;
                        }

                    }
                    else
                    {
                        // With no parsed return, strRetorno is nulled, the service errors go into
                        // strErros and strRetXml carries the document XML.
                        if (redeNFCeService.RetornoSefaz == null)
                        {
                            strRetorno = null;
                            strErros = redeNFCeService.GetErros;

                            strRetXml = chave;

                            Util.CriarLog("Validar transmissão da chave em erro (Retorno ws false)...");

                            // The key is consulted only when a connection is detected and the send
                            // reported no error text.
                            if (VelleTo.mdlGeral.IsConnected("") && string.IsNullOrWhiteSpace(strErros))
                            {

                                retRede = new retConsSitNFe();

                                chaveNF = doc.GetElementsByTagName("NFe").Item(0).ChildNodes[0].Attributes[0].InnerText.Substring(3);

                                wsConsultaChave(clsEmp, ref retRede, clsEmp.UF, chaveNF, ref strRetXml, "65", strLayoutNFCe);

                                if (retRede != null)
                                {
                                    Util.CriarLog("Validando Retorno Consulta Chave retEnvio.cstat = " + retRede.cStat);
                                    // Only a consultation status of 100 is classified further; a
                                    // rewrite result of 1 restarts the pass.
                                    if (retRede.cStat == 100)
                                    {
                                        ValidaRetornoWS(strLayoutNFCe, clsEmp, retRede, ref IDToken, ref CSC);

                                        Util.CriarLog("Validando RetornoWS icStat = " + IDToken + " / strErros: " + strErros);

                                        recriarNFCe = 0;

                                        recriarNFCe = vRejeicao.ValidaRejeicao(Convert.ToInt16(IDToken), ref iRet, ref chaveNF, ref retRede, ref doc, ref strXml);//0 - Nao houve alteracoes;1 - O XML foi alterado e o processamento deve ser reiniciado; 2 - Rejeição não prevista para correção, deve ser tratado o erro.

                                        if (recriarNFCe == 1)
                                        {
                                            redeNFCeService = null;
                                            continue;
                                        }

                                        if ((IDToken == "100" || IDToken == "150") && string.IsNullOrWhiteSpace(strErros))
                                        {
                                            // The key was transmitted despite the failed send:
                                            // strRetXml keeps the document XML, but the method
                                            // still returns false.
                                            strRetXml = chave;
                                            Util.CriarLog("Sefaz gerou erro na transmissão, porem a chave foi transmitida...");
                                        }
                                    }
                                }
                                else
                                {
                                    Util.CriarLog("Não foi possível ter retorno da chave.");
                                }
                            }
                            else
                            {
                                if (string.IsNullOrWhiteSpace(strErros))
                                    Util.CriarLog("Não foi possível validar a chave");
                                else
                                    Util.CriarLog("Não foi possível validar a chave, sem acesso a INTERNET.");
                            }
                            // strXml is handed back without the two namespace declarations, in the
                            // same form the start of each pass produces.
                            strXml = strXml.Replace("xmlns=\"http://www.portalfiscal.inf.br/nfe\"", "").Replace("xmlns=\"http://www.w3.org/2000/09/xmldsig#\"", "");
                            if (!string.IsNullOrWhiteSpace(strErros))
                            {
                                Util.CriarLog("EnviarSefaz2 Erro: " + strErros, nameof(wsAutorizacao), nameof(SefazService));
                            }
                        }

                        return false;
                    }
                }
                catch (Exception ex)
                {
                    Util.CriarLog("EnviarSefaz2 Erro: " + strErros, nameof(wsAutorizacao), nameof(SefazService));

                    Util.CriarLog("Erro: " + ex.Message + " / " + ex.StackTrace);

                    return false;
                }
                break;
            }
            return false;
        }

        /// <summary>
        /// Reads cStat and xMotivo by reflection, so any return type exposing those properties
        /// works. A blank cStat gives "0" with its xMotivo. cStat "104" takes both values from
        /// protNFe.infProt. Any other status takes them from the top level.
        /// </summary>
        public void ValidaRetornoWS(string strNFCeLayout, object clsEmp, object strRetorno, ref string icStat, ref string sxMotivo)
        {
            try
            {
                // A missing cStat property short-circuits to null and counts as blank. A present
                // property with a null value throws on ToString, is logged, and leaves icStat and
                // sxMotivo unchanged.
                if (string.IsNullOrWhiteSpace(strRetorno.GetType().GetProperty("cStat")?.GetValue(strRetorno).ToString()))
                {
                    icStat = "0";
                    if (string.IsNullOrWhiteSpace(strRetorno.GetType().GetProperty("xMotivo")?.GetValue(strRetorno).ToString()))
                    {
                        sxMotivo = "";
                    }
                    else
                    {
                        sxMotivo = strRetorno.GetType().GetProperty("xMotivo").GetValue(strRetorno).ToString();
                    }
                }
                else if (strRetorno.GetType().GetProperty("cStat").GetValue(strRetorno).ToString() == "104")
                {
                    object protNFe = strRetorno.GetType().GetProperty("protNFe").GetValue(strRetorno);
                    object infProt = protNFe.GetType().GetProperty("infProt").GetValue(protNFe);

                    icStat = Convert.ToString(infProt.GetType().GetProperty("cStat").GetValue(infProt));
                    sxMotivo = infProt.GetType().GetProperty("xMotivo").GetValue(infProt).ToString();
                }
                else
                {
                    icStat = Convert.ToString(strRetorno.GetType().GetProperty("cStat").GetValue(strRetorno));
                    sxMotivo = strRetorno.GetType().GetProperty("xMotivo").GetValue(strRetorno).ToString();
                }

                // Guarantees callers a non-null reason after a successful read.
                if (sxMotivo == null)
                {
                    sxMotivo = "";
                }
            }
            catch (Exception ex)
            {
                // Exceptions are logged and swallowed, so callers keep whatever icStat and
                // sxMotivo held before the call.
                Util.CriarLog(ex.Message + "// StackTrace: " + ex.StackTrace, "clsNFCe", "ValidaRetornoWS");
            }
        }

    }
}
