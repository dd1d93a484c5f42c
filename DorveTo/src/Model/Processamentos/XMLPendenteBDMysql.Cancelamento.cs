/*
 * Records a cancellation event response: fills the record's status, reason, receipt time and
 * cancellation protocol from the first event result (or defaults), saves it with GravarWSArqs
 * under model "02", then passes the XML to NFC-e processing.
 */
using LinearEstruturaXML.Model;
using ZenriVan;
using TaltaBex;
using LinearTransportador;
using System;
using System.IO;
using System.Xml;
using CydeRo.Entities;
using EvneNex.Extensions;
using Microsoft.IdentityModel.Tokens;
using EvneNex.Model;

namespace DorveTo.Model.Processamentos
{
    public static partial class XMLPendenteBDMysql
    {
        private static bool Processar_Cancelamento(string _strXML, XmlDocument _xmlDoc, dynamic _objXML, FileInfo _arquivo, ref CydeRoArqs _wsArqs, ref string _erros)
        {
            try
            {
                ProcessamentosNFCe WSNFe = new ProcessamentosNFCe();

                string _modeloDFe;


                _wsArqs.Status_Arq = 0x2;


                // Fields are copied only from the first retEvento entry.
                if ((_objXML.retEnvEvento == null) ? false : ((_objXML.retEnvEvento.retEvento[0].infEvento != null) ? true : false))
                {
                    _wsArqs.WsCstat = _objXML.retEnvEvento.retEvento[0].infEvento.cStat;
                    _wsArqs.WsxMotivo = _objXML.retEnvEvento.retEvento[0].infEvento.xMotivo;
                    _wsArqs.WsdhRecbto = _objXML.retEnvEvento.retEvento[0].infEvento.dhRegEvento.ToString();
                    _wsArqs.WsNprot_Canc = _objXML.retEnvEvento.retEvento[0].infEvento.nProt;
                }
                else
                {
                    // With no event info, fixed values for code 135 are used, and time and
                    // protocol become empty strings through the null-conditional chain.
                    _wsArqs.WsCstat = 135; //Evento registrado e vinculado a NF-e
                    _wsArqs.WsxMotivo = "Evento registrado e vinculado a NF-e";
                    _wsArqs.WsdhRecbto = _objXML.retEnvEvento?.retEvento[0]?.infEvento?.dhRegEvento?.ToString() ?? String.Empty;
                    _wsArqs.WsNprot_Canc = _objXML.retEnvEvento?.retEvento[0]?.infEvento?.nProt?.ToString() ?? String.Empty;

                }

                _modeloDFe = "02";
                // If saving fails, the method returns false and Processar_NFCe is never called.
                if (!GravarWSArqs(TipoXML.NFCe, _xmlDoc, _strXML, _objXML, _arquivo, ref _wsArqs, _modeloDFe, ref _erros))
                {
                    return false;
                }

                // The record's Data must have a value here, since it is read through Value and
                // formatted as year-month-day.
                WSNFe.Processar_NFCe(_strXML, ProcessamentosNFCe.TipoXML.NFCe, _wsArqs.Rv, _wsArqs.Loja, _wsArqs.Caixa, _wsArqs.Data.Value.ToString("yyyy-MM-dd"), _modeloDFe, false);
                return true;
            }
            catch (Exception )
            {
                // A bare throw rethrows the exception with its original stack trace.
                throw;
            }
        }
    }
}
