using CydeRo.Entities;
using DorveTo;
using RenveLio;
using System;
using System.IO;
using System.Xml;
using TaltaBex;
using EvneNex.Model;

namespace DorveTo.Model.Processamentos
{
    public static partial class XMLPendenteBDMysql
    {
        /// <summary>
        /// Processa as informações retornadas pelo serviço de autorização da SEFAZ.
        /// </summary>
        /// <param name="_strXML">Conteúdo XML</param>
        /// <param name="_xmlDoc">Objeto XmlDocument</param>
        /// <param name="_objXML">Objeto XML</param>
        /// <param name="_arquivo">Nome do arquivo</param>
        /// <param name="_wsArqs">Variável do tipo WsLinearArqs preenchida com as informações</param>
        /// <param name="_erros">Variável de retorno de erros</param>
        /// <returns>Retorna falso caso não tenha sido possível gravar as informações do arquivo</returns>
        private static bool Processar_Autorizacao(string _strXML, XmlDocument _xmlDoc, dynamic _objXML, FileInfo _arquivo, ref CydeRoArqs _wsArqs, ref string _erros)
        {
            try
            {
                ProcessamentosNFCe objProc = new ProcessamentosNFCe();
                // This "00" is never changed here and goes both to the saved record and to the
                // point-of-sale processing.
                string sDFeRec = "00";

                //Atribui um nome genérico ao arquivo
                _wsArqs.NomeArq = "XML_NORMAL";
                _wsArqs.Tipo_Arq = 1; //1 - XML normal
                _wsArqs.Info_Arq = "XML Transmissão normal";
                _wsArqs.Status_Arq = 1; //1 - Status ativo

                //Verifica se o retorno trouxe as informações do protocolo no objeto protNFe
                if (_objXML.protNFe != null && _objXML.protNFe.infProt != null)
                {
                    // _objXML is dynamic, so these members are bound at run time and a missing
                    // member throws.
                    _wsArqs.WsCstat = _objXML.protNFe.infProt.cStat;
                    _wsArqs.WsxMotivo = _objXML.protNFe.infProt.xMotivo;
                    _wsArqs.WsdhRecbto = _objXML.protNFe.infProt.dhRecbto.ToString();

                    //A consulta de recibo estava usando este NProt para montar o arquivo de retorno e estava retornando o número do Protocolo,
                    //ao trocar para o nProt que está contido dentro do protNFe corrigiu.
                    //Esta propriedade deve existir no objeto para gerar o protocolo, pois é uma consulta do recibo e não do protocolo.
                    _wsArqs.WsNProt_Trans = _objXML.protNFe.infProt.nProt;
                }
                else
                {
                    //Se chegou no else foi porque não retornou no objeto protNFe nenhuma informação
                    //Isto pode ocorrer quando a transmissão é indevida, pois verifiquei que foi erro 489 que significa que já foi transmitido - 693

                    _wsArqs.WsCstat = 100;
                    // Status 100 and this reason are set whenever protNFe or infProt is missing,
                    // so the record always reads as authorized in that case.
                    _wsArqs.WsxMotivo = "Autorizado o uso da NF-e";

                    //Como o retorno de autorização não trouxe as informações do protNFe houve necessidade de recuperar o que está dentro da NFe
                    //pois o protNFe é obrigatório em qualquer autorização de NF-e e NFC-e sendo uma NOTA CANCELADA ou NÃO.
                    _wsArqs.WsdhRecbto = _objXML.protNFe?.infProt?.dhRecbto?.ToString() ?? string.Empty;

                    // In this branch protNFe or infProt is null, so the receipt time and protocol
                    // number always end up as empty strings.
                    _wsArqs.WsNProt_Trans = _objXML.protNFe?.infProt?.nProt?.ToString() ?? string.Empty;
                }

                // Grava as informações do arquivo
                if (!GravarWSArqs(TipoXML.retAutoriza, _xmlDoc, _strXML, _objXML, _arquivo, ref _wsArqs, sDFeRec, ref _erros))
                {
                    // If the record cannot be saved, the reply never reaches point-of-sale
                    // processing, and the reason is left in _erros.
                    return false;
                }

                // Envia o XML de retorno para a NFC-e
                objProc.Processar_NFCe(_strXML, ProcessamentosNFCe.TipoXML.retAutoriza, _wsArqs.Rv, _wsArqs.Loja, _wsArqs.Caixa,
                    _wsArqs.Data.Value.ToString("yyyy-MM-dd"), sDFeRec, false);

                return true;
            }
            catch (Exception)
            {
                // Rethrowing keeps the original stack trace and leaves error handling to the
                // caller.
                throw;
            }
        }
    }
}
