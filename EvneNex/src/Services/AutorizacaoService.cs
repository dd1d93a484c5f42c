using LinearEstruturaXML.NFE.BaseNF.Servicos.Autorizacao;
using VelleTo;
using VelleTo.NFeLib.Funcoes;
using VelleTo.NFeLib.WebService;
using RenveLio;
using System;
using System.Windows.Forms;
using System.Xml;
using EvneNex;
using EvneNex.Model;
using EvneNex.Services;

namespace EvneNex.Services
{
    public class AutorizacaoService : BaseSefezService<retEnviNFe>
    {


        ProcEnvNFe indSinc = ProcEnvNFe.Sefaz;
        long numLoteEnv = 1;
        XmlDocument xmlDoc = new XmlDocument();
        private XmlDocument xmlSemAssinar;
        private XmlElement xmlAssDig;

        public bool EnviarSefaz2(bool bGerarQrCodeXML, object configServico, ref string strXMLRet, out bool bateuSefaz, bool bSoGerarXML = false, string urlQrcode = "", string urlChave = "", XmlDocument xmlDoc = null, string strLayoutNFCe = "4.00", System.Security.Cryptography.X509Certificates.X509Certificate2 certDig = null,Empresa clsEmp=null)
        {
            bateuSefaz = false;
            bool bRetorno = false;
            bool bErro = false;

            this.CertDigital = certDig;
            ConfigServicoWs = configServico;
            this.VersaoLayoutNFCe = strLayoutNFCe;
            Util.CriarLog("Enviar Sefaz", "EnviarSefaz2", "wsAutorizacao", false, false, false, false, TipoLog.WSlinear);
            xmlSemAssinar = xmlDoc;


            try
            {

                string erros = string.Empty;

                if (ValidaDados(ref erros))
                {
                    this.GetErros = erros;
                    bErro = true;

                    return !bErro;
                }

                string digestValue = (string)VelleTo.mdlGeral.GerarDigestValueXML(xmlSemAssinar.GetElementsByTagName("NFe").Item(0).InnerXml);

                XmlDocument nXmlDoc = new VelleTo.NFeLib.Funcoes.CertificadoDigital().Assinar(this.xmlSemAssinar, "infNFe", this.CertDigital, ref this.xmlAssDig);



                string urlConfigXsd;
                if (configServico.GetType().GetProperty("Versao").GetValue(configServico).ToString() == "4.00")
                {
                    urlConfigXsd = AppPath + @"SchemaNFe\400\nfe_v4.00.xsd";
                }
                else
                {
                    urlConfigXsd = AppPath + @"SchemaNFe\310\nfe_v3.10.xsd";
                }

                string retVal = VelleTo.NFeLib.Funcoes.ValidaXML.Validar(nXmlDoc, urlConfigXsd, false);
                if (!string.IsNullOrEmpty(retVal))
                {
                    Util.CriarLog("Erro de validação => ERRO NA VALIDAÇÃO DO SCHEMA XML: " + retVal, "EnviarSefaz2", "AutorizacaoService", false, false, false, false, TipoLog.WSlinear);
                    this.GetErros = "ERRO NA VALIDAÇÃO DO SCHEMA XML: " + retVal;                    
                    bErro = true;

                    return !bErro;
                }
                else
                {
                    bErro = false;
                }

                Util.CriarLog("Validou XML", "EnviarSefaz2", "AutorizacaoService", false, false, false, false, TipoLog.WSlinear);
                if (bErro == false)
                {
                    if (bGerarQrCodeXML)
                    {
                        string code = GerarEndQRCode(nXmlDoc.InnerXml, digestValue, configServico.GetType().GetProperty("Versao").GetValue(configServico).ToString(),"","",urlQrcode,clsEmp);
                        XmlDocument xmlQRcode = new XmlDocument();
                        string Signature = null;
                        switch (configServico.GetType().GetProperty("Versao").GetValue(configServico).ToString())
                        {
                            case "3.10":
                                Signature = $"<infNFeSupl><qrCode><![CDATA[{code}]]></qrCode></infNFeSupl>";
                                break;
                            case "4.00":
                                if (string.IsNullOrEmpty(urlChave))
                                {
                                    urlChave = RetUrl_NFCe(0, configServico.GetType().GetProperty("UF").GetValue(configServico).ToString().ToUpper(), configServico.GetType().GetProperty("TpAmb").GetValue(configServico).ToString(), configServico.GetType().GetProperty("Versao").GetValue(configServico).ToString());
                                }
                                Signature = $"<infNFeSupl><qrCode><![CDATA[{code}]]></qrCode><urlChave>{urlChave}</urlChave></infNFeSupl>";
                                break;
                            default:
                                throw new Exception("Versão desconhecida.");
                        }

                        xmlQRcode.LoadXml(Signature);
                        XmlNode nosNFe = nXmlDoc.ImportNode(xmlQRcode.DocumentElement, true);
                        nXmlDoc.DocumentElement.AppendChild(nosNFe);

                        XmlNode noInfNFe = nXmlDoc.GetElementsByTagName("infNFe").Item(0);
                        nXmlDoc.DocumentElement.InsertAfter(nosNFe, noInfNFe);
                        xmlDoc.LoadXml(nXmlDoc.InnerXml);


                    }
                    if (bSoGerarXML == false)
                    {
                        strXMLRet = nXmlDoc.InnerXml;
                        bRetorno = ProcEnvioSefaz2(nXmlDoc, out bateuSefaz);
                        Util.CriarLog("Executado ProcEnvioSefaz2(bRetorno) = " + bRetorno.ToString(), "EnviarSefaz2", "AutorizacaoService", false, false, false, false, TipoLog.WSlinear);


                        return bRetorno;
                    }
                    else
                        strXMLRet = nXmlDoc.InnerXml;


                }
                return !bErro;


            }
            catch (Exception ex)
            {
#if DEBUG
                MessageBox.Show(ex.Message + System.Environment.NewLine + ex.StackTrace);
#endif
                Util.CriarLog("Erro: " + ex.Message + " /" + ex.StackTrace, "EnviarSefaz2", "AutorizacaoService", false, false, false, false, TipoLog.WSlinear);
                GetErros = ex.Message;

                return false;
            }
        }

        private bool ProcEnvioSefaz2(XmlDocument xmlAssinado, out bool bateuSefaz)
        {
            bateuSefaz = false;

            try
            {
                XmlDocument NFeEnv = FuncoesNFe.Serializar(new enviNFe
                {
                    versao = ConfigServicoWs.GetType().GetProperty("Versao").GetValue(ConfigServicoWs).ToString(),
                    idLote = numLoteEnv.ToString("000000000000000"),//Preencher com o número do Lote
                    indSinc = ((int)this.indSinc).ToString()
                }, null);

                XmlNode nosNFe = NFeEnv.ImportNode(xmlAssinado.DocumentElement, true);
                NFeEnv.DocumentElement.AppendChild(nosNFe);

                WebRequestWSNew nfeConfiguracoes = new WebRequestWSNew(ConfigServicoWs, this.CertDigital, "NFeAutorizacao4");

                nfeConfiguracoes.Timeout = (Convert.ToInt32(ConfigServicoWs.GetType().GetProperty("TimeoutWS").GetValue(ConfigServicoWs)) == 0 ? 20000 : Convert.ToInt32(ConfigServicoWs.GetType().GetProperty("TimeoutWS").GetValue(ConfigServicoWs)));

                Util.CriarLog("URL Sefaz: " + ConfigServicoWs.GetType().GetProperty("Url").GetValue(ConfigServicoWs).ToString(), "ProcEnvioSefaz2", "AutorizacaoService", false, false, false, false, TipoLog.WSlinear);
                Util.CriarLog("XMLSoap: " + NFeEnv.InnerXml, "ProcEnvioSefaz2", "AutorizacaoService", false, false, false, false, TipoLog.WSlinear);

                bateuSefaz = true;
                RetornoSefaz = nfeConfiguracoes.NFeAutorizacao(NFeEnv, null);

                

                if (RetornoSefaz != null)
                {
                    try
                    {
                        XmlRetornoSefaz = nfeConfiguracoes.XmlRetornoSefaz;
                        Util.CriarLog("ProcEnvioSefaz2: " + XmlRetornoSefaz.InnerXml, "ProcEnvioSefaz2", "AutorizacaoService", false, false, false, false, TipoLog.WSlinear);
                    }
                    catch (Exception)
                    {
                    }

                    return true;
                }
                else
                {
                    Util.CriarLog("Retorno do WS FALSE. Não foi possivel transmitir...", "", "", false, false, false, false, TipoLog.WSlinear);

                    return false;
                }
            }
            catch (Exception ex)
            {
#if DEBUG
                MessageBox.Show(ex.Message + System.Environment.NewLine + ex.StackTrace);
#endif
                Util.CriarLog("Erro: " + ex.Message + " / " + ex.StackTrace, "ProcEnvioSefaz2", "AutorizacaoService", false, false, false, false, TipoLog.WSlinear);
                GetErros = ex.Message;

                return false;
            }
        }
    }
}
