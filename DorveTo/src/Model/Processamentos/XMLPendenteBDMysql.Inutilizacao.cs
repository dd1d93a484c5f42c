/*
 * Records the reply to a request that voids a range of invoice numbers in the shared file record,
 * then saves it and passes the XML on to NFC-e processing. The record is passed by ref, so the
 * fields set here are what GravarWSArqs stores. The NFC-e step runs only after that save succeeds.
 */
using System;
using System.IO;
using System.Xml;
using TaltaBex;
using CydeRo.Entities;
using EvneNex.Model;


namespace DorveTo.Model.Processamentos
{
    public static partial class XMLPendenteBDMysql
    {
        #region INUTILIZAR

        private static bool Processar_Inutilizacao(string _strXML, XmlDocument _xmlDoc, dynamic _objXML, FileInfo _arquivo, ref CydeRoArqs _wsArqs, ref string _erros)
        {
            try
            {
                ProcessamentosNFCe _processarNFCe = new ProcessamentosNFCe();
                string _codigo_modelo = "04";

                // Status 4 is set whether or not the reply has infInut.
                _wsArqs.Status_Arq = 4;

                if (_objXML.retInutNFe != null && _objXML.retInutNFe.infInut != null)
                {
                    _wsArqs.WsCstat = _objXML.retInutNFe.infInut.cStat;
                    _wsArqs.WsxMotivo = _objXML.retInutNFe.infInut.xMotivo;
                    _wsArqs.WsdhRecbto = _objXML.retInutNFe.infInut.dhRecbto.ToString();
                    _wsArqs.WsNProt_Trans = _objXML.retInutNFe.infInut.nProt;
                }

                else
                {
                    // Without infInut, the record still gets cStat 102 and a fixed reason.
                    _wsArqs.WsCstat = 102;
                    _wsArqs.WsxMotivo = "Inutilização de número homologado";
                    // In this branch retInutNFe or infInut is null, so both chains always yield an
                    // empty string.
                    _wsArqs.WsdhRecbto = _objXML.retInutNFe?.infInut?.dhRecbto?.ToString() ?? string.Empty;
                    _wsArqs.WsNProt_Trans = _objXML.retInutNFe?.infInut?.nProt?.ToString() ?? string.Empty;
                }


                // Model code "04" is passed to both the save and the NFC-e call.
                if (GravarWSArqs(TipoXML.retInutNFe, _xmlDoc, _strXML, _objXML, _arquivo, ref _wsArqs, _codigo_modelo, ref _erros))
                {
                    // Data must hold a value at this point because .Value is read; it is passed as
                    // yyyy-MM-dd.
                    _processarNFCe.Processar_NFCe(_strXML, ProcessamentosNFCe.TipoXML.retInutNFe, _wsArqs.Rv, _wsArqs.Loja, _wsArqs.Caixa, _wsArqs.Data.Value.ToString("yyyy-MM-dd"), _codigo_modelo);

                    return true;
                }
                else
                {
                    // A failed save skips NFC-e processing.
                    return false;
                }
            }
            catch (Exception)
            {
                // Exceptions reach the caller unchanged.
                throw;
            }
        }

        #endregion
    }
}
