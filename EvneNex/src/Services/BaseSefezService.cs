using VelleTo;
using VelleTo.NFeLib.Funcoes;
using System.Windows.Forms;
using EvneNex.DB;
using EvneNex.Model;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Xml;
using System.Xml.Serialization;

namespace EvneNex.Services
{
    public class BaseSefezService<T>
    {
        private string m_VersaoLayoutNFCe;
        public static string _appPath = String.Empty;
        public string AppPathCSC { get; set; }
        public string AppPathIdToken { get; set; }
        public static string NFCe_UF { get; set; }
        public static string AppPath
        {
            get
            {
                if (String.IsNullOrEmpty(_appPath))
                    _appPath = AppDomain.CurrentDomain.BaseDirectory;

                return _appPath;
            }
            set { _appPath = value; }
        }

        public const string sVersaoDLL = "7.0.0.0";

        public string VersaoLayoutNFCe
        {
            get { return m_VersaoLayoutNFCe; }
            set { m_VersaoLayoutNFCe = value; }
        }

        private string m_GetErros;
        private VelleTo.NFeLib.Classes.ConfigServWeb m_ConfigServico;
        public object m_ConfigServicoWs;
        private X509Certificate2 m_CertDigital;
        private XmlElement m_XmlAssinaturaDigital;
        private T m_RetornoSefaz;
        private XmlDocument m_XmlRetornoSefaz;

        public string GetErros { get => m_GetErros; set => m_GetErros = value; }
        public VelleTo.NFeLib.Classes.ConfigServWeb ConfigServico { get => m_ConfigServico; set => m_ConfigServico = value; }
        public object ConfigServicoWs { get => m_ConfigServicoWs; set => m_ConfigServicoWs = value; }
        public System.Security.Cryptography.X509Certificates.X509Certificate2 CertDigital { get => m_CertDigital; set => m_CertDigital = value; }
        public XmlElement XmlAssinaturaDigital { get => m_XmlAssinaturaDigital; set => m_XmlAssinaturaDigital = value; }
        public T RetornoSefaz { get => m_RetornoSefaz; set => m_RetornoSefaz = value; }
        public XmlDocument XmlRetornoSefaz { get => m_XmlRetornoSefaz; set => m_XmlRetornoSefaz = value; }

        public virtual void EnviarSefaz()
        {

        }

        public bool ValidaDados(ref string erros)
        {
            bool erro = false;

            if (CertDigital == null)
            {
                erro = true;
                erros = "Certificado Digital inválido!!! ";
            }
            else if (DateTime.Parse(CertDigital.GetExpirationDateString()) <= DateTime.Now)
            {
                erros = "Certificado Digital expirado!!! Data Certificado " + DateTime.Parse(CertDigital.GetEffectiveDateString()).ToString("dd/MM/yyyy") + " validade " + DateTime.Parse(CertDigital.GetExpirationDateString()).ToString("dd/MM/yyyy");
                erro = true;
            }
            else if (ConfigServico == null && m_ConfigServicoWs == null)
            {
                erro = true;
                erros = "Configuração Serviço NFe inválida!!! ";
            }
            else
            {
                erros = string.Empty;
            }

            return erro;
        }

        public void PrintErros(string erros)
        {
            List<string> listErr = FuncoesNFe.QuebrarString(erros, 80).Split(Environment.NewLine.ToCharArray()).ToList();

            foreach (string item in listErr)
            {
                if (item.Length > 5)
                    GetErros = GetErros + item;
            }
        }

        public string GerarEndQRCode(string strXML, string DigestValueHash = "", string sVersaoLayout = "4.00", string sCSC = "", string sIdtoken = "", string urlQrcode = "", Empresa clsEmp = null)
        {
            try
            {
                XmlDocument xnfe = new XmlDocument();

                clsPlugin clsPlugin = new clsPlugin();
                string sURLQRCode;
                string sDataEmi = "";
                string sTPEmis = "";
                string sTPAmb = "";
                string sID = "";
                string vNF = "";
                string vICMS = "";
                string cDest = "";
                string DigestValue = "";
                string cUF = "";

                xnfe.LoadXml(strXML);

                if (!string.IsNullOrEmpty(DigestValueHash))
                {
                    DigestValue = DigestValueHash;
                }
                else
                {
                    //DIGESTVALUE
                    foreach (XmlNode n in xnfe.GetElementsByTagName("Reference"))
                    {
                        foreach (XmlNode t in n.ChildNodes)
                        {
                            if (t.Name == "DigestValue")
                            {
                                DigestValue = t.InnerText;
                                break;
                            }
                        }
                    }
                    if (string.IsNullOrEmpty(DigestValue))
                    {
                        DigestValue = xnfe["NFe"]["Signature"]["SignedInfo"]["Reference"]["DigestValue"].InnerText;
                    }
                }

                if (string.IsNullOrEmpty(sCSC))
                {
                    sCSC = clsEmp?.CSC;
                }

                if (string.IsNullOrEmpty(sIdtoken))
                {
                    sIdtoken = clsEmp?.IDToken.ToString();
                }

                if (string.IsNullOrEmpty(sCSC))
                    sCSC = AppPathCSC;

                if (string.IsNullOrEmpty(sIdtoken))
                    sIdtoken = AppPathIdToken;

                if (String.IsNullOrEmpty(NFCe_UF))
                {
                    //cUF
                    foreach (XmlNode n in xnfe.GetElementsByTagName("enderEmit"))
                    {
                        foreach (XmlNode t in n.ChildNodes)
                        {
                            if (t.Name == "UF")
                            {
                                cUF = t.InnerText;
                            }
                        }
                    }
                }
                else
                {
                    cUF = clsEmp.UF;
                }

                foreach (XmlNode n in xnfe.GetElementsByTagName("NFe"))
                {
                    foreach (XmlNode t in n.ChildNodes)
                    {
                        if (t.Name == "infNFe")
                        {
                            sID = t.Attributes["Id"].Value;
                            sVersaoLayout = t.Attributes["versao"].Value;
                            break;
                        }
                    }
                }

                foreach (XmlNode n in xnfe.GetElementsByTagName("ide"))
                {
                    foreach (XmlNode t in n.ChildNodes)
                    {
                        switch (t.Name)
                        {
                            case "dhEmi":
                                sDataEmi = t.InnerText;
                                break;
                            case "tpAmb":
                                sTPAmb = t.InnerText;
                                break;
                            case "tpEmis":
                                sTPEmis = t.InnerText;
                                break;
                        }
                    }
                }

                foreach (XmlNode n in xnfe.GetElementsByTagName("ICMSTot"))
                {
                    foreach (XmlNode t in n.ChildNodes)
                    {
                        switch (t.Name)
                        {
                            case "vNF":
                                vNF = t.InnerText;
                                break;
                            case "vICMS":
                                vICMS = t.InnerText;
                                break;
                        }
                    }
                }

                if (sVersaoLayout == "3.10" && xnfe.GetElementsByTagName("dest").Count > 0)
                {
                    foreach (XmlNode n in xnfe.GetElementsByTagName("dest"))
                    {
                        foreach (XmlNode t in n.ChildNodes)
                        {
                            switch (t.Name)
                            {
                                case "CPF":
                                    cDest = t.InnerText;
                                    break;
                                case "CNPJ":
                                    cDest = t.InnerText;
                                    break;
                            }
                        }
                    }
                }

                if (sVersaoLayout == "4.00")
                {
                    sDataEmi = sDataEmi.Substring(sDataEmi.IndexOf("T") - 2, 2);
                    string sConcatenacao = sID.Substring(3) + "|2|" + sTPAmb + "|";

                    if (sTPEmis == "1")
                    {
                        if (string.IsNullOrEmpty(sIdtoken))
                            sIdtoken = "1";

                        sConcatenacao += Convert.ToInt16(sIdtoken).ToString();
                    }
                    else
                    {
                        DigestValue = StringToHex(DigestValue);
                        sConcatenacao = sConcatenacao + sDataEmi + "|" + vNF + "|" + DigestValue + "|" + sIdtoken;
                    }

                    string textoHash = sConcatenacao + sCSC;
                    textoHash = getSHA1Hash(textoHash);

                    if (string.IsNullOrEmpty(urlQrcode))
                        sURLQRCode = RetUrl_NFCe(1, cUF.ToUpper(), sTPAmb, sVersaoLayout);
                    else
                        sURLQRCode = urlQrcode;

                    sURLQRCode = sURLQRCode + "p=" + sConcatenacao + "|" + textoHash.ToUpper();
                }
                else
                {
                    sDataEmi = StringToHex(sDataEmi);

                    string strURL = "chNFe=" + sID.Substring(3) + "&nVersao=100&tpAmb=" + sTPAmb;

                    if (!string.IsNullOrEmpty(cDest))
                        strURL = strURL + "&cDest=" + cDest;

                    strURL = strURL + "&dhEmi=" + sDataEmi;
                    DigestValue = StringToHex(DigestValue);
                    strURL = strURL + "&vNF=" + vNF;
                    strURL = strURL + "&vICMS=" + vICMS;
                    strURL = strURL + "&digVal=" + DigestValue;
                    strURL = strURL + "&cIdToken=" + Convert.ToInt32(sIdtoken).ToString("000000");

                    string textoURL = strURL + sCSC;
                    textoURL = getSHA1Hash(textoURL);

                    if (string.IsNullOrEmpty(urlQrcode))
                        sURLQRCode = RetUrl_NFCe(1, cUF.ToUpper(), sTPAmb, sVersaoLayout);
                    else
                        sURLQRCode = urlQrcode;

                    sURLQRCode = sURLQRCode + strURL + "&cHashQRCode=" + textoURL;
                }
                return sURLQRCode;

            }
            catch (Exception ex)
            {
#if DEBUG
                MessageBox.Show(ex.Message + System.Environment.NewLine + ex.StackTrace);
#endif
                Util.CriarLog("Erro(GerarEndQRCode) Layout: " + sVersaoLayout + " / Mensagem: " + ex.Message + " - " + ex.StackTrace, "", "", false, false, false, false, TipoLog.WSlinear);
                return "";
            }

        }

        private string StringToHex(string input)
        {
            byte[] arrByte = Encoding.Default.GetBytes(input);
            return BitConverter.ToString(arrByte).Replace("-", "");
        }

        private string getSHA1Hash(string input)
        {
            using (var sha1 = new SHA1Managed())
            {
                var sb = new StringBuilder();
                foreach (byte b in sha1.ComputeHash(Encoding.UTF8.GetBytes(input)))
                {
                    sb.Append(b.ToString("x2"));
                }
                return sb.ToString();
            }
        }

        public string RetUrl_NFCe(int iTipo, string sUF, string TPAmbiente, string versao_layoutNFCE)
        {
            try
            {
                string filtro = "estado = '" + (sUF ?? "").Replace("'", "''") + "' and ambiente = " + Convert.ToInt32(TPAmbiente);

                if (iTipo == 0)
                    return DBHelper.LerNome("urls_nfce", filtro, "url_consulta");
                else
                    return DBHelper.LerNome("urls_nfce", filtro, "url_qrcode");
            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro: " + ex.Message + " /" + ex.StackTrace, "RetUrl_NFCe", "AutorizacaoService", false, false, false, false, TipoLog.WSlinear);
                return null;
            }
        }

        public string RetDataNowNFCe()
        {
            return DateTime.Now.ToString("yyyy-MM-ddTHH:mm:sszzz");
        }
    }
}
