/*
 * Checks electronic invoice XML (NFe/NFCe) and access tokens before they go onward. ValidarToken
 * picks a still-valid token for a store from a cache. ValidarDadosToken matches that token's JWT
 * claims against the XML. ValidarDados loads the XML into the caller's XmlDocument and routes it
 * by event type to a private checker. The authorization, cancellation and disabling checkers run
 * the namespace, signature and protocol checks in that order before any rule of their own, while
 * the contingency checker only requires an NFe tag. The three non-private methods report failure
 * as false, with a message in a ref string where one is set, and log unexpected exceptions instead
 * of throwing.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Linq;
using System.Xml;
using EvneNex;
using EvneNex.Model;
using DorveTo.Model.JWT;

namespace DorveTo.RenneTra
{
    public static class ValidacaoGED
    {
        /// <summary>
        /// Valida o Token de acesso se está correto e não esta vencido
        /// </summary>
        /// <param name="objToken"></param>
        /// <param name="nLojaNFCe"></param>
        /// <param name="token"></param>
        public static bool ValidarToken(Dictionary<int, clsToken> objToken, int nLojaNFCe, ref object token)
        {
            // Scans the cache for the entry whose nLojaNFCe equals the requested store. It returns
            // true, with that entry's clsRetToken in token, only if validoAte has not passed. Any
            // exception, such as a missing content member on the dynamic object, is logged and
            // becomes false, leaving token untouched.
            try
            {
                if (objToken == null) return false;

                foreach (dynamic item in objToken)
                {
                    // Entries with no value or no store number are skipped rather than failing the
                    // whole scan.
                    if (!(item.Value == null || item.Value.nLojaNFCe == null))
                    {
                        if (item.Value.nLojaNFCe == nLojaNFCe)
                        {
                            // The first entry for the store decides the result: with no token
                            // response stored, the method returns false instead of looking at
                            // later entries.
                            if (item.Value == null || item.Value.clsRetToken == null)
                                return false;

                            // validoAte is converted and shifted to local time so it can be
                            // compared with DateTime.Now. A value parsed without zone information
                            // has Unspecified kind, which ToLocalTime treats as UTC.
                            DateTime validoAte = Convert.ToDateTime(item.Value.clsRetToken.content.validoAte).ToLocalTime();
                            // Compare gives zero or more when validoAte is equal to or later than
                            // now. So a token expiring at 10:00:00 is still accepted at exactly
                            // 10:00:00 and rejected one tick later.
                            if (DateTime.Compare(validoAte, DateTime.Now) >= 0 && item.Value != null && item.Value.clsRetToken != null)
                            {
                                token = item.Value.clsRetToken;
                                return true;
                            }

                            // An expired token for the matching store also returns false at once,
                            // without checking any other entry.
                            return false;
                        }
                    }
                }

                // Reached when the cache has no usable entry for the store.
                return false;
            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro GED: " + ex.Message + " / " + ex.StackTrace, "ValidacaoGED", "ValidarToken");
                return false;
            }
        }

        /// <summary>
        /// Valida se os dados estão completos
        /// </summary>
        /// <param name="_tipoEvento"></param>
        /// <param name="_nomeArquivo"></param>
        /// <param name="_strXML"></param>
        /// <param name="_xmlDoc"></param>
        /// <param name="_strErro"></param>
        /// <returns></returns>
        public static bool ValidarDados(ref TipoEventoGED _tipoEvento, ref String _nomeArquivo, ref String _strXML, XmlDocument _xmlDoc, ref string _strErro)
        {
            try
            {
                // The string is loaded into the caller's XmlDocument first, because the signature,
                // protocol and cancellation-status checks read this document. Malformed XML throws
                // here and ends in the catch below with false and no _strErro message.
                _xmlDoc.LoadXml(_strXML);

                // Every branch passes CodigoModelo.NFCe, so the model-dependent checks always run
                // for NFCe.
                if (_tipoEvento == TipoEventoGED.Autorizacao)
                {
                    if (!ValidarXMLAutorizacao(ref _nomeArquivo, ref _strXML, _xmlDoc, ref _strErro, CodigoModelo.NFCe))
                        return false;
                }
                else if (_tipoEvento == TipoEventoGED.Cancelamento)
                {
                    if (!ValidarXMLCancelamento(ref _nomeArquivo, ref _strXML, _xmlDoc, ref _strErro, CodigoModelo.NFCe))
                        return false;
                }
                else if (_tipoEvento == TipoEventoGED.Inutilizacao)
                {
                    if (!ValidarXMLInutilizacao(ref _nomeArquivo, ref _strXML, _xmlDoc, ref _strErro, CodigoModelo.NFCe))
                        return false;
                }
                else if (_tipoEvento == TipoEventoGED.Contingencia)
                {
                    // The contingency check sets no message, so a false result here leaves
                    // _strErro as the caller supplied it.
                    if (!ValidarXMLContingencia(ref _nomeArquivo, ref _strXML, _xmlDoc, ref _strErro))
                        return false;
                }
                else
                {
                    // Any other event type is rejected with a message rather than accepted
                    // unchecked.
                    _strErro = "Tipo de evento incorreto ou não implementado.";

                    return false;
                }

                return true;
            }
            catch (Exception e)
            {
                // Exceptions from the checkers also reach this catch, including those rethrown by
                // ValidarXMLContingencia.
                Util.CriarLog("Erro: " + e.Message + " / " + e.StackTrace, "ValidacaoGED", "Validar");

                return false;
            }
        }

        /// <summary>
        /// Valida os dados do token com relação aos dados que serão enviados pelo XML
        /// </summary>
        /// <param name="_tipoEvento"></param>
        /// <param name="_token"></param>
        /// <param name="_password"></param>
        /// <param name="_strXML"></param>
        /// <param name="_strErros"></param>
        /// <returns></returns>
        internal static bool ValidarDadosToken(TipoEventoGED _tipoEvento, dynamic _token, string _password, string _strXML, ref string _strErros)
        {
            // _token is read dynamically: its content.token string and _password are given to
            // JWTCommons. An exception while building the JWT, for example from a token without
            // content.token, is logged below and returns false with _strErros unchanged.
            try
            {
                //Não informou o token de acesso.
                if (_token == null)
                {
                    _strErros = "Token de acesso não encontrado";
                    return false;
                }

                // The CNPJ check runs before the scope check, so when both would fail the caller
                // sees only the CNPJ message.
                JWTCommons jwt = new JWTCommons(_password, _token.content.token);

                //Valida o CNPJ do Token com o CNPJ do XML
                if (!ValidarTokenCNPJ(jwt, _strXML, ref _strErros)) return false;

                //Valida se o Token é Válido para o escopo de Envio de Documentos Eletronicos
                if (!ValidarTokenEscopo(jwt, ref _strErros)) return false;
            }
            catch (System.Exception e)
            {
                Util.CriarLog("Erro: " + e.Message + " / " + e.StackTrace, "ValidacaoGED", "ValidarTokenEmpresa");

                return false;
            }

            return true;
        }

        /// <summary>
        /// Valida se o Token informado esta com o claim no escopo de Envio de Documentos Eletronicos
        /// </summary>
        /// <param name="_jwt"></param>
        /// <param name="_strErros"></param>
        /// <returns></returns>
        private static bool ValidarTokenEscopo(JWTCommons _jwt, ref string _strErros)
        {
            try
            {
                // Scope names are compared after ToUpper, so documentos_eletronicos also matches.
                // The loop does not stop at the first match, but the result is the same.
                bool validScopo = false;
                var listScopos = _jwt.RetornarListaEscopos();
                // A null scope list passes and the method returns true. An empty list, or one that
                // lacks the scope, is rejected.
                if (listScopos != null)
                {
                    foreach (var itemScopo in listScopos)
                    {
                        if (itemScopo.Value.ToUpper() == "DOCUMENTOS_ELETRONICOS")
                        {
                            validScopo = true;
                        }
                    }

                    if (!validScopo)
                    {
                        _strErros = "Token não está habilitado o escopo de DOCUMENTOS_ELETRONICOS. Será necessário gerar novo Token com a opção habilitada";

                        return false;
                    }
                }

                return true;
            }
            catch (System.Exception e)
            {
                Util.CriarLog("Erro: " + e.Message + " / " + e.StackTrace, "ValidacaoGED", "ValidarTokenEscopo");

                return false;
            }
        }

        /// <summary>
        /// Verifica se o CNPJ da Tag CNPJ do XML é o mesmo CNPJ do Token Gerado
        /// </summary>
        /// <param name="_jwt"></param>
        /// <param name="_strXML"></param>
        /// <param name="_strErros"></param>
        /// <returns></returns>
        private static bool ValidarTokenCNPJ(JWTCommons _jwt, string _strXML, ref string _strErros)
        {
            try
            {
                // The XML's CNPJ tag value and the token user's cnpj are trimmed and compared as
                // exact text, so differing punctuation counts as a mismatch. If either lookup
                // yields null, Trim throws and the catch returns false.
                string cnpjXML = EvneNex.Util.RetornarValorTagXML(_strXML, "CNPJ").Trim();
                string cnpjToken = _jwt.RetornarDadosUsuario().cnpj.Trim();

                //Foi informado o campo de CNPJ no XML
                if (!string.IsNullOrEmpty(cnpjXML) && cnpjXML != cnpjToken)
                {
                    _strErros = $"CNPJ do XML não é o mesmo do token configurado. CNPJ XML: {cnpjXML} CNPJ Token: {cnpjToken}. Realizar correção na tabela de integracao.";

                    return false;
                }

                return true;
            }
            catch (System.Exception e)
            {
                Util.CriarLog("Erro: " + e.Message + " / " + e.StackTrace, "ValidacaoGED", "ValidarTokenCNPJ");

                return false;
            }
        }

        /// <summary>
        /// Valida se o XML é válido como arquivo de Contingencia
        /// </summary>
        /// <param name="_nomeArquivo"></param>
        /// <param name="_strXML"></param>
        /// <param name="_xmlDoc"></param>
        /// <param name="_strErros"></param>
        /// <returns></returns>
        private static bool ValidarXMLContingencia(ref String _nomeArquivo, ref String _strXML, XmlDocument _xmlDoc, ref string _strErros)
        {
            try
            {
                // Only an NFe tag has to exist. The rethrow sends any exception on to
                // ValidarDados, which logs it.
                return ValidacaoXML.ValidarTagExiste(_strXML, "NFe");
            }
            catch (System.Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Valida o XML como sendo de cancelamento
        /// </summary>
        /// <param name="_nomeArquivo"></param>
        /// <param name="_strXML"></param>
        /// <param name="_xmlDoc"></param>
        /// <returns></returns>
        private static bool ValidarXMLCancelamento(ref String _nomeArquivo, ref String _strXML, XmlDocument _xmlDoc, ref string _strErro, CodigoModelo _modelo = CodigoModelo.NFCe)
        {
            try
            {
                // _strXML is passed by ref, so whatever ValidarNameSpace does to the string is
                // seen by the following checks and by the caller. The checks run in a fixed order,
                // and the first failure sets the message and stops.
                if (!ValidacaoXML.ValidarNameSpace(WSStatus.NFeCancelamento, ref _strXML, CodigoModelo.NFCe))
                {
                    _strErro = "XML sem NameSpace";

                    return false;
                }

                if (!ValidacaoXML.VerificarAssinaturaXML(_xmlDoc, _strXML, _modelo))
                {
                    _strErro = "XML sem Assinatura";

                    return false;
                }

                if (!ValidacaoXML.VerificarProtocoloXML(WSStatus.NFeCancelamento, _xmlDoc, _strXML, _modelo))
                {
                    _strErro = "XML sem Protocolo";

                    return false;
                }

                try
                {
                    // local-name() lets the XPath find infEvento/cStat whatever namespace the XML
                    // declares, so no namespace manager is needed.
                    XmlNode cStat = _xmlDoc.SelectSingleNode("//*[local-name()='infEvento']/*[local-name()='cStat']");

                    // Only a cStat of exactly 501 rejects the file. If cStat is missing, or is not
                    // an integer so that Convert.ToInt32 throws into the empty catch, validation
                    // passes.
                    if (cStat != null && Convert.ToInt32(cStat.InnerText) == 501)
                    {
                        _strErro = "XML não é de cancelamento válido";

                        return false;
                    }
                }
                catch (System.Exception)
                {
                }

                // Reached when all three checks pass and cStat is not 501.
                return true;
            }
            catch (System.Exception e)
            {
                Util.CriarLog("Erro: " + e.Message + " / " + e.StackTrace, "ValidacaoGED", "ValidarXMLCancelamento");

                return false;
            }
        }

        /// <summary>
        /// Valida se o XML é válido como sendo de autorização, ou seja, deve conter NameSpace, Assinatura e Protocolo
        /// </summary>
        /// <param name="_nomeArquivo"></param>
        /// <param name="_strXML"></param>
        /// <param name="_xmlDoc"></param>
        /// <returns></returns>
        private static bool ValidarXMLAutorizacao(ref String _nomeArquivo, ref String _strXML, XmlDocument _xmlDoc, ref string _strErro, CodigoModelo _modelo = CodigoModelo.NFCe)
        {
            try
            {
                // These are the same three checks in the same order as for cancellation and
                // disabling, here using the authorization status and the model given by the
                // caller.
                if (!ValidacaoXML.ValidarNameSpace(WSStatus.NFeAutorizacao, ref _strXML, _modelo))
                {
                    _strErro = "XML sem NameSpace";

                    return false;
                }

                if (!ValidacaoXML.VerificarAssinaturaXML(_xmlDoc, _strXML, _modelo))
                {
                    _strErro = "XML sem Assinatura";

                    return false;
                }

                if (!ValidacaoXML.VerificarProtocoloXML(WSStatus.NFeAutorizacao, _xmlDoc, _strXML, _modelo))
                {
                    _strErro = "XML sem Protocolo";

                    return false;
                }

                return true;
            }
            catch (System.Exception e)
            {
                Util.CriarLog("Erro: " + e.Message + " / " + e.StackTrace, "ValidacaoGED", "ValidarXMLAutorizacao");

                return false;
            }
        }

        /// <summary>
        /// Valida o XML como sendo de inutilização
        /// </summary>
        /// <param name="_nomeArquivo"></param>
        /// <param name="_strXML"></param>
        /// <param name="_xmlDoc"></param>
        /// <param name="_strErro"></param>
        /// <param name="_modelo"></param>
        /// <returns></returns>
        private static bool ValidarXMLInutilizacao(ref String _nomeArquivo, ref String _strXML, XmlDocument _xmlDoc, ref string _strErro, CodigoModelo _modelo = CodigoModelo.NFCe)
        {
            try
            {
                if (!ValidacaoXML.ValidarNameSpace(WSStatus.NFeInutilizacao, ref _strXML, _modelo))
                {
                    _strErro = "XML sem NameSpace";

                    return false;
                }

                if (!ValidacaoXML.VerificarAssinaturaXML(_xmlDoc, _strXML, _modelo))
                {
                    _strErro = "XML sem Assinatura";

                    return false;
                }

                if (!ValidacaoXML.VerificarProtocoloXML(WSStatus.NFeInutilizacao, _xmlDoc, _strXML, _modelo))
                {
                    _strErro = "XML sem Protocolo";

                    return false;
                }

                // Example: 35-CancNFe.xml becomes 35-InutNFe.xml. Because _nomeArquivo is passed
                // by ref through ValidarDados, the new name reaches its caller.
                if (_nomeArquivo.ToUpper().Contains("CANCNFE"))
                {
                    _nomeArquivo = _nomeArquivo.Replace("CancNFe", "InutNFe");
                }

                return true;
            }
            catch (System.Exception e)
            {
                Util.CriarLog("Erro: " + e.Message + " / " + e.StackTrace, "ValidacaoGED", "ValidarXMLInutilizacao");

                return false;
            }
        }
    }
}
