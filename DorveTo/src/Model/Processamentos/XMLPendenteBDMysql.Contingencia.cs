/*
 * Records an NFC-e XML received in contingency. It marks the shared record with the file name,
 * NFC-e type and contingency status. It then copies the protocol reply from the parsed XML, or
 * writes code 9001 when no protocol is present. The record is saved through GravarWSArqs, and only
 * after that save succeeds is the XML passed on to ProcessamentosNFCe.
 */
using ZenriVan;
using TaltaBex;
using Newtonsoft.Json;
using System;
using System.IO;
using System.Xml;
using CydeRo.Entities;
using EvneNex.Model;

namespace DorveTo.Model.Processamentos
{
    public static partial class XMLPendenteBDMysql
    {


        private static bool Processar_Contingencia(string _strXML, XmlDocument _xmlDoc, dynamic _objXML, FileInfo _arquivo, ref CydeRoArqs _wsArqs, ref string _erros)
        {
            try
            {
                ProcessamentosNFCe _pNFCe = new ProcessamentosNFCe();
                string _notaContingencia = "09";
                //serve para verificar se a  NFC-e enviada em contingência foi aprovada ou rejeitada pela Sefaz
                _wsArqs.NomeArq = _arquivo.Name;
                _wsArqs.Tipo_Arq = (int)TipoArq.ArqNFCe;
                _wsArqs.Info_Arq = "Arquivo recebido em contingência";
                _wsArqs.Status_Arq = (int)staLinearWS.EnviadoSucessoContingencia; //9 NFC-e enviada em contingência com sucesso

                // Both levels are checked because reading a member of a null dynamic value would
                // throw.
                if (_objXML.protNFe != null && _objXML.protNFe.infProt != null)
                {
                    _wsArqs.WsCstat = _objXML.protNFe.infProt.cStat;
                    _wsArqs.WsxMotivo = _objXML.protNFe.infProt.xMotivo;
                    _wsArqs.WsdhRecbto = _objXML.protNFe.infProt.dhRecbto.ToString();
                    _wsArqs.WsNProt_Trans = _objXML.protNFe.infProt.nProt;
                }
                else
                {
                    //Não encontrou conexão com o Servidor, realizar a gravacao em contingência e informar Auxiliar como será tratado
                    _wsArqs.WsCstat = 9001;
                    _wsArqs.WsxMotivo = "Não conseguiu conexão com o Servidor";
                    // Here protNFe or infProt is null, so both fields always end up as empty
                    // strings.
                    _wsArqs.WsdhRecbto = _objXML.protNFe?.infProt?.dhRecbto?.ToString() ?? string.Empty;
                    _wsArqs.WsNProt_Trans = _objXML.protNFe?.infProt?.nProt?.ToString() ?? string.Empty;
                }

                // A failed save returns false before the NFC-e processing runs.
                if (!GravarWSArqs(TipoXML.Contingencia, _xmlDoc, _strXML, _objXML, _arquivo, ref _wsArqs, _notaContingencia, ref _erros))
                    return false;

                // Rv, Loja, Caixa and Data are read after GravarWSArqs, which gets the record by
                // reference; Data.Value throws if Data is empty.
                _pNFCe.Processar_NFCe(_strXML, ProcessamentosNFCe.TipoXML.NFCe, _wsArqs.Rv, _wsArqs.Loja, _wsArqs.Caixa, _wsArqs.Data.Value.ToString("yyyy-MM-dd"), "00", false);
                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }
    }
}
