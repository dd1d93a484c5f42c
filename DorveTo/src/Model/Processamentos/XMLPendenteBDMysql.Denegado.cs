/*
 * Records a denied-use invoice: it fills the caller's _wsArqs with file and protocol data read
 * from the dynamic XML object, saves it through GravarWSArqs, and only after a successful save
 * passes the XML to the NFCe processor. The same "04" type code goes to both the save and the
 * processor call.
 */
using System.IO;
using System;
using System.Xml.Serialization;

namespace DorveTo.Model.Processamentos
{
    public static partial class XMLPendenteBDMysql
    {
        #region Denegado
        private static bool Processar_Denegado(string _strXML, System.Xml.XmlDocument _xmlDoc, dynamic _objXML, System.IO.FileInfo _arquivo, ref CydeRo.Entities.CydeRoArqs _wsArqs, ref string _erros)
        {
            try
            {
                TaltaBex.ProcessamentosNFCe processamentos = new TaltaBex.ProcessamentosNFCe();

                string tipoNF = "04";
                _wsArqs.NomeArq = _arquivo.Name;
                _wsArqs.Tipo_Arq = 2; // Denegados = 2                  
                _wsArqs.Info_Arq = "Uso denegado";
                _wsArqs.Status_Arq = 10;
                try
                {
                    // Protocol values are copied only when both protNFe and infProt exist; any
                    // exception while reading them falls to the inner catch.
                    if (_objXML.protNFe != null && _objXML.protNFe.infProt != null)
                    {
                        _wsArqs.WsCstat = _objXML.protNFe.infProt.cStat;
                        _wsArqs.WsxMotivo = _objXML.protNFe.infProt.xMotivo;
                        _wsArqs.WsdhRecbto = _objXML.protNFe.infProt.dhRecbto.ToString();
                        _wsArqs.WsNProt_Trans = _objXML.protNFe.infProt.nProt;
                    }
                    else
                    {
                        _wsArqs.WsCstat = 110;
                        _wsArqs.WsxMotivo = "Uso denegado";
                        // In this branch protNFe or infProt is null, so the null-conditional
                        // chains give an empty string.
                        _wsArqs.WsdhRecbto = _objXML.protNFe?.infProt?.dhRecbto?.ToString() ?? string.Empty;
                        _wsArqs.WsNProt_Trans = _objXML.protNFe?.infProt?.nProt?.ToString() ?? string.Empty;
                    }
                }
                catch (Exception)
                {
                    // Fields already assigned before the exception keep their values; only the
                    // status code and reason are reset.
                    _wsArqs.WsCstat = 110;
                    _wsArqs.WsxMotivo = "Uso denegado";
                }
                // If the save fails, the method returns false and skips the NFCe step.
                if (!GravarWSArqs(EvneNex.Model.TipoXML.Denegado, _xmlDoc, _strXML, _objXML, _arquivo, ref _wsArqs, tipoNF, ref _erros))
                {
                    return false;
                }
                // The Rv, Loja and Caixa arguments are read from _wsArqs after the save.
                processamentos.Processar_NFCe(_strXML, TaltaBex.ProcessamentosNFCe.TipoXML.Denegado, _wsArqs.Rv, _wsArqs.Loja, _wsArqs.Caixa, Convert.ToString(_objXML.NFe.infNFe.ide.dhEmi), tipoNF, false);
                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }
        #endregion
    }
}
