using System;
using System.Xml;
using LinearEstruturaXML.NFE.Utils;
using LinearEstruturaXML.NFE.BaseNF;

namespace EvneNex.Model
{
    public static class ValidacaoXML
    {
        public static bool VerificarProtocoloXML(WSStatus _status, XmlDocument _xmlDoc, String _strXML = "", CodigoModelo _modelo = CodigoModelo.NFCe)
        {
            try
            {
                if (_modelo == CodigoModelo.CFe)
                    return true;

                //Se a String _strXML foi enviada, carreguei no xml
                if (!String.IsNullOrEmpty(_strXML))
                    _xmlDoc.LoadXml(_strXML);

                //Verifica os status definidos
                switch (_status)
                {
                    case WSStatus.Autorizacao: //Autorizado
                        return VerificarProtocoloXML_Autorizado(_xmlDoc);

                    case WSStatus.Cancelamento: //Cancelado
                        return VerificarProtocoloXML_Cancelamento(_xmlDoc);

                    case WSStatus.Inutilizacao: //Inutilizado
                        return VerificarProtocoloXML_Inutilizacao(_xmlDoc);

                    default:
                        return false;
                }
            }
            catch (Exception err)
            {
                EvneNex.Util.CriarLog("Erro: " + err.Message + " / " + err.StackTrace, "Util", "VerificarProtocoloXML", false, true, false, false, TipoLog.WSlinear);
                return false;
            }
        }

        private static bool VerificarProtocoloXML_Inutilizacao(XmlDocument _xml)
        {
            try
            {

                //String para auxiliar na deserialização
                String _strXML = "";

                //Retorno do método
                Boolean retorno = false;

                //Vericar se a variavel esta preenchida
                if (_xml == null || String.IsNullOrEmpty(_xml.InnerXml))
                    return retorno;
                else
                    _strXML = _xml.InnerXml;


                //Nodelist de autorização
                dynamic _nodes = null;

                //Carregando o documento
                XmlDocument XMLDoc = new XmlDocument();

                //Instanciando objeto para validar a deserialização
                LinearEstruturaXML.NFE.BaseNF.Servicos.Inutilizacao.procInutNFe _procInut = new LinearEstruturaXML.NFE.BaseNF.Servicos.Inutilizacao.procInutNFe();

                try
                {
                    //Verificando se o autorizado existe
                    _nodes = _xml.SelectSingleNode("//retInutNFe");

                    //Verificar se não é nulo
                    if (_nodes != null && _nodes.Count > 0)
                        retorno = true;
                }
                catch (Exception)
                {
                    _nodes = null;
                }

                //Primeiro modo nao funcionou, processar o segundo modo para verificar
                if (_nodes == null)
                {
                    try
                    {
                        //Verificando se o autorizado existe
                        _nodes = _xml.GetElementsByTagName("retInutNFe");

                        //Verificar se não é nulo
                        if (_nodes != null && _nodes.Count > 0)
                            retorno = true;
                    }
                    catch (Exception)
                    {
                        _nodes = null;
                    }
                }

                //Retorno encontrado, tentar deserializar
                if (retorno)
                {
                    _procInut = Util.SerializarXML(TipoArquivo.Inutilizacao, ref _strXML, ref _xml);

                    //Conseguiu deserializar
                    if (_procInut != null && _procInut.retInutNFe.infInut != null && !String.IsNullOrEmpty(_procInut.retInutNFe.infInut.nProt))
                        retorno = true;
                    else
                        retorno = false;
                }

                return retorno;
            }
            catch (Exception err)
            {
                EvneNex.Util.CriarLog("Erro ao verificar se o arquivo possui protocolo: " + err.Message + " / " + err.StackTrace, "Validacao", "VerificarProtocoloXML_Inutilizacao", false, true, false, false, TipoLog.WSlinear);
                return false;
            }
        }

        private static bool VerificarProtocoloXML_Cancelamento(XmlDocument _xml)
        {
            try
            {
                //Retorno do metodo
                Boolean retorno = false;

                if (_xml == null)
                    return retorno;

                //String para auxiliar na deserialização
                String _strXML = _xml.InnerXml;

                dynamic _nodes = null;

                try
                {
                    _nodes = _xml.SelectSingleNode("//retEvento");
                    if (_nodes != null)
                        retorno = true;
                }
                catch (Exception)
                {
                    _nodes = null;
                }

                //Primeiro modo nao funcionou, processar o segundo modo para verificar a noda retEvento
                if (!retorno)
                {
                    try
                    {
                        _nodes = _xml.GetElementsByTagName("retEvento");
                        if (_nodes != null && _nodes.Count > 0)
                            retorno = true;
                    }
                    catch (Exception)
                    {
                        _nodes = null;
                    }
                }

                //Verificar se a retEvento existe
                if (retorno)
                {
                    _nodes = Util.SerializarXML(TipoArquivo.Cancelamento, ref _strXML, ref _xml);

                    if (_nodes.retEnvEvento != null && _nodes.retEnvEvento.retEvento[0] != null && _nodes.retEnvEvento.retEvento[0].infEvento != null && !String.IsNullOrEmpty(_nodes.retEnvEvento.retEvento[0].infEvento.nProt))
                        retorno = true;
                    else
                        retorno = false;

                }

                return retorno;
            }
            catch (Exception err)
            {
                EvneNex.Util.CriarLog("Erro ao verificar se o arquivo possui protocolo: " + err.Message + " / " + err.StackTrace, "Validacao", "VerificarProtocoloXML_Cancelamento", false, true, false, false, TipoLog.WSlinear);
                return false;
            }
        }

        private static bool VerificarProtocoloXML_Autorizado(XmlDocument _xml)
        {
            bool retorno = false;
            try
            {

                if (_xml == null)
                    return retorno;

                //String para auxiliar na deserialização
                String _strXML = _xml.InnerXml;

                dynamic _nodes = null;

                try
                {
                    _nodes = _xml.SelectSingleNode("//protNFe");
                    if (_nodes != null)
                        retorno = true;
                }
                catch (Exception)
                {
                    _nodes = null;
                }

                //Primeiro modo nao funcionou, processar o segundo modo para verificar a noda protNFe
                if (!retorno)
                {
                    try
                    {
                        _nodes = _xml.GetElementsByTagName("protNFe");
                        if (_nodes != null)
                            retorno = true;
                    }
                    catch (Exception)
                    {
                        _nodes = null;
                    }
                }

                //A nodelist esta preenchida
                if (retorno)
                {
                    _nodes = Util.SerializarXML(TipoArquivo.Autorizacao, ref _strXML, ref _xml);

                    if (_nodes.protNFe.infProt != null && _nodes.protNFe.infProt.nProt != null && !String.IsNullOrEmpty(_nodes.protNFe.infProt.nProt))
                        retorno = true;
                    else
                        retorno = false;
                }

                return retorno;
            }
            catch (Exception err)
            {
                EvneNex.Util.CriarLog("Erro ao verificar se o arquivo possui protocolo: " + err.Message + " / " + err.StackTrace, "Validacao", "VerificarProtocoloXML", false, true, false, false, TipoLog.WSlinear);
                return false;
            }
        }

        public static bool ValidarNameSpace(WSStatus _status, ref String _strXML, CodigoModelo _modelo = CodigoModelo.NFCe)
        {
            try
            {
                if (_modelo == CodigoModelo.CFe)
                    return true;

                //Verifica os status definidos
                switch (_status)
                {
                    case WSStatus.Autorizacao: //Autorizado
                        return ValidarNameSpace_Autorizacao(ref _strXML);

                    case WSStatus.Cancelamento: //Cancelado
                        return ValidarNameSpace_Cancelamento(ref _strXML);

                    case WSStatus.Inutilizacao: //Inutilizado
                        return ValidarNameSpace_Inutilizacao(ref _strXML);

                    default:
                        return true; //No caso de ver o status da sefaz, preferi passar true, pois o LF consegue lidar com xmls sem namespace
                }
            }
            catch (Exception err)
            {
                EvneNex.Util.CriarLog("Erro: " + err.Message + " / " + err.StackTrace, "ValidacaoXML", "ValidarNameSpace", false, false, false, false, TipoLog.WSlinear);
                return false;
            }
        }

        /// <summary>
        /// Valida o xml de inutilização, se tiver o namespace, eu tiro, e reconverto em xml com o valor em atributo
        /// como queria a sefaz antigamente, porém pode ser que algum demente retire o valor do atributo no
        /// futuro
        /// </summary>
        /// <param name="_strXML"></param>
        /// <returns></returns>
        private static bool ValidarNameSpace_Inutilizacao(ref String _strXML)
        {
            try
            {
                //Serializa o xml
                LinearEstruturaXML.NFE.BaseNF.Servicos.Inutilizacao.procInutNFe _nfeProc = new LinearEstruturaXML.NFE.BaseNF.Servicos.Inutilizacao.procInutNFe();
                String _strAux = "";

                //removendo em qualquer caso as tags windows da string
                XmlDocument _xml = new XmlDocument();
                _strAux = _strXML;
                _strAux = _strAux.Replace("<?xml version=\"1.0\" encoding=\"utf-8\"?>", "");
                _strAux = _strAux.Replace("<?xml version=\"1.0\"?>", "");

                //Primeiro modo sem o namespace, qm sabe dá erro
                _strAux = _strAux.Replace("xmlns=\"http://www.portalfiscal.inf.br/nfe\"", "");

                //Carregar o xml
                _xml.LoadXml(_strAux);

                //Definir a versao no atributo
                _xml.DocumentElement.SetAttribute("versao", "4.00");

                //Setar o namespace
                _xml.DocumentElement.SetAttribute("xmlns", "http://www.portalfiscal.inf.br/nfe");

                //Validar, se é m string válida
                _nfeProc = LinearEstruturaXML.NFE.Utils.FunctionNFe.DeserializarNFe<LinearEstruturaXML.NFE.BaseNF.Servicos.Inutilizacao.procInutNFe>(_xml.InnerXml);

                //Nao conseguiu validar, o cara é demente e passou o namespace
                if (_nfeProc == null || _nfeProc.retInutNFe == null)
                {
                    //Removendo a tag do objeto, estilo demente
                    _xml.LoadXml(_strAux);

                    //Definir a versao no atributo
                    _xml.DocumentElement.SetAttribute("versao", "4.00");

                    //Setar o namespace
                    _xml.DocumentElement.SetAttribute("xmlns", "http://www.portalfiscal.inf.br/nfe");

                    //Validar
                    _nfeProc = LinearEstruturaXML.NFE.Utils.FunctionNFe.DeserializarNFe<LinearEstruturaXML.NFE.BaseNF.Servicos.Inutilizacao.procInutNFe>(_xml.InnerXml);


                }

                if (_nfeProc != null && _nfeProc.retInutNFe != null)
                {
                    _strXML = _xml.InnerXml;
                    return true;
                }
            }
            catch (Exception err)
            {
                EvneNex.Util.CriarLog("Erro: " + err.Message + " / " + err.StackTrace, "ValidacaoXML", "ValidarNameSpace_Inutilizacao", false, false, false, false, TipoLog.WSlinear);
            }
            return false;
        }

        /// <summary>
        /// Valida o xml de cancelamento, se tiver o namespace, eu tiro, e reconverto em xml com o valor em atributo
        /// como queria a sefaz antigamente, porém pode ser que algum demente retire o valor do atributo no
        /// futuro
        /// </summary>
        /// <param name="_strXML"></param>
        /// <returns></returns>
        private static bool ValidarNameSpace_Cancelamento(ref String _strXML)
        {
            try
            {
                //Serializa o xml
                LinearEstruturaXML.NFE.BaseNF.Servicos.RecepcaoEvento.procEventoNFe _nfeProc = new LinearEstruturaXML.NFE.BaseNF.Servicos.RecepcaoEvento.procEventoNFe();
                String _strAux = "";

                //removendo em qualquer caso as tags windows da string
                XmlDocument _xml = new XmlDocument();
                _strAux = _strXML;
                _strAux = _strAux.Replace("<?xml version=\"1.0\" encoding=\"utf-8\"?>", "");
                _strAux = _strAux.Replace("<?xml version=\"1.0\"?>", "");

                //Primeiro modo sem o namespace, qm sabe dá erro
                _strAux = _strAux.Replace("xmlns=\"http://www.portalfiscal.inf.br/nfe\"", "");

                //Carregar o xml
                _xml.LoadXml(_strAux);

                //Definir a versao no atributo
                _xml.DocumentElement.SetAttribute("versao", "4.00");

                //Setar o namespace
                _xml.DocumentElement.SetAttribute("xmlns", "http://www.portalfiscal.inf.br/nfe");

                //Validar, se é m string válida
                _nfeProc = LinearEstruturaXML.NFE.Utils.FunctionNFe.DeserializarNFe<LinearEstruturaXML.NFE.BaseNF.Servicos.RecepcaoEvento.procEventoNFe>(_xml.InnerXml);

                //Nao conseguiu validar, o cara é demente e passou o namespace
                if (_nfeProc == null || _nfeProc.retEnvEvento == null)
                {
                    //Removendo a tag do objeto, estilo demente
                    _xml.LoadXml(_strAux);

                    //Definir a versao no atributo
                    _xml.DocumentElement.SetAttribute("versao", "4.00");

                    //Setar o namespace
                    _xml.DocumentElement.SetAttribute("xmlns", "http://www.portalfiscal.inf.br/nfe");

                    //Validar
                    _nfeProc = LinearEstruturaXML.NFE.Utils.FunctionNFe.DeserializarNFe<LinearEstruturaXML.NFE.BaseNF.Servicos.RecepcaoEvento.procEventoNFe>(_xml.InnerXml);


                }

                if (_nfeProc != null && _nfeProc.retEnvEvento != null)
                {
                    _strXML = _xml.InnerXml;
                    return true;
                }
            }
            catch (Exception err)
            {
                EvneNex.Util.CriarLog("Erro: " + err.Message + " / " + err.StackTrace, "ValidacaoXML", "ValidarNameSpace_Cancelamento", false, false, false, false, TipoLog.WSlinear);
            }
            return false;
        }

        /// <summary>
        /// Valida o xml de retorno, se tem algum namespace, retiro e anexo na tag nfeproc
        /// </summary>
        /// <param name="_strXML"></param>
        /// <returns></returns>
        private static bool ValidarNameSpace_Autorizacao(ref String _strXML)
        {
            try
            {
                //Serializa o xml
                LinearEstruturaXML.NFE.BaseNF.nfeProc _nfeProc = new LinearEstruturaXML.NFE.BaseNF.nfeProc();
                String _strAux = "";

                //removendo em qualquer caso as tags windows da string
                XmlDocument _xml = new XmlDocument();
                _strAux = _strXML;
                _strAux = _strAux.Replace("<?xml version=\"1.0\" encoding=\"utf-8\"?>", "");
                _strAux = _strAux.Replace("<?xml version=\"1.0\"?>", "");

                //Primeiro modo sem o namespace, qm sabe dá erro
                _strAux = _strAux.Replace("xmlns=\"http://www.portalfiscal.inf.br/nfe\"", "");

                //Carregar o xml
                _xml.LoadXml(_strAux);

                //Definir a versao no atributo
                _xml.DocumentElement.SetAttribute("versao", "4.00");

                //Setar o namespace
                _xml.DocumentElement.SetAttribute("xmlns", "http://www.portalfiscal.inf.br/nfe");

                //Validar, se é m string válida
                _nfeProc = LinearEstruturaXML.NFE.Utils.FunctionNFe.DeserializarNFe<LinearEstruturaXML.NFE.BaseNF.nfeProc>(_xml.InnerXml);

                //Nao conseguiu validar, o cara é demente e passou o namespace
                if (_nfeProc == null || _nfeProc.NFe == null)
                {
                    //Removendo a tag do objeto, estilo demente
                    _xml.LoadXml(_strAux);

                    //Definir a versao no atributo
                    _xml.DocumentElement.SetAttribute("versao", "4.00");

                    //Setar o namespace
                    _xml.DocumentElement.SetAttribute("xmlns", "http://www.portalfiscal.inf.br/nfe");

                    //Validar
                    _nfeProc = LinearEstruturaXML.NFE.Utils.FunctionNFe.DeserializarNFe<LinearEstruturaXML.NFE.BaseNF.nfeProc>(_xml.InnerXml);
                }

                if (_nfeProc != null && _nfeProc.NFe != null)
                {
                    _strXML = _xml.InnerXml;
                    return true;
                }
            }
            catch (Exception err)
            {
                EvneNex.Util.CriarLog("Erro: " + err.Message + " / " + err.StackTrace, "ValidacaoXML", "ValidarNameSpace_Autorizacao", false, false, false, false, TipoLog.WSlinear);
            }
            return false;
        }

        /// <summary>
        /// Verifica se o xml possui assinatura digital
        /// </summary>
        /// <param name="_xmlDoc"></param>
        /// <returns></returns>
        public static bool VerificarAssinaturaXML(XmlDocument _xmlDoc, String _strXML = "", CodigoModelo _modelo = CodigoModelo.NFCe)
        {
            try
            {
                if (_xmlDoc == null)
                    return false;

                if (_modelo == CodigoModelo.CFe)
                    return true;

                //Se a String _strXML foi enviada, carreguei no xml
                if (!String.IsNullOrEmpty(_strXML))
                    _xmlDoc.LoadXml(_strXML);

                Object _nodes = null;

                //Recuperar a lista de nodes do objeto
                try
                {
                    //Retorno do método
                    if (_xmlDoc.SelectSingleNode("//Signature") != null) // inicio forma antiga
                        return true;
                }
                catch (Exception) { }

                //Tentar Recuperar a signature, caso retorne null, vai dar exceção mas não tem problema, isso é bem padrão da sefaz
                try
                {
                    _nodes = _xmlDoc.GetElementsByTagName("Signature");
                    if (_nodes != null && ((XmlNodeList)_nodes).Count > 0)
                        return true; // fim forma antiga

                    _nodes = _xmlDoc.GetElementsByTagName("ns0:Signature");
                    if (_nodes != null && ((XmlNodeList)_nodes).Count > 0)
                        return true; // fim forma antiga
                }
                catch (Exception) { _nodes = null; }

                return false;
            }
            catch (Exception err)
            {
                EvneNex.Util.CriarLog("Erro ao verificar se o arquivo possui assinatura: " + err.Message + " / " + err.StackTrace, "ValidacaoXML", "VerificarAssinaturaXML", false, true, false, false, TipoLog.WSlinear);
                return false;
            }
        }

        /// <summary>
        /// Verifica se existe uma tag específica no xml
        /// </summary>
        /// <param name="_xml"></param>
        /// <returns></returns>
        public static bool ValidarTagExiste(String _xml, String _tag)
        {
            try
            {
                XmlDocument _doc = new XmlDocument();
                XmlNodeList _nodes = null;

                if(String.IsNullOrEmpty(_xml))                
                    return false;

                _doc.LoadXml(_xml);
                _nodes = _doc.GetElementsByTagName(_tag);

                return (_nodes != null && _nodes.Count > 0);
            }
            catch(Exception err)
            {
                EvneNex.Util.CriarLog("Erro ao verificar se a tag " + _tag + " existe: " + err.Message + " / " + err.StackTrace, "ValidacaoXML", "ValidarTagExiste", false, true, false, false, TipoLog.WSlinear);
                return false;
            }
        }
    }
}
