/*
 * Static helpers that hand a pending XML file to outside services (an RX upload, GED processing, a
 * SEFAZ key query) and route a parsed XML to the save routine for its type. Each of the first
 * three wrappers returns true when its call completes and rethrows any exception, so callers see
 * failures as exceptions, not as false. Only GravarWSArqs can return false, when the XML type has
 * no handler.
 */
using TaltaBex;
using System;
using System.Runtime.Serialization.Json;
using System.Xml;
using System.Xml.Serialization;
using CydeRo.Entities;
using DorveTo.RenneTra;
using EvneNex;
using EvneNex.Entities.Vendas;
namespace DorveTo.Model.Processamentos
{
    public static partial class XMLPendenteBDMysql 
    {
        static bool GravarRX(System.IO.FileInfo arquivo, wsLinear_arqs WsArqs)
        {
            try
            {

                // The store number from the record picks the target for the uploaded file.
                EvneNex.Util.EnviarArquivoRX(WsArqs.loja, arquivo);                

                return true;
            }
            catch (Exception ex)
            {
                // A bare throw rethrows with the original stack trace, so the caller receives the
                // same exception.
                throw;
            }
            
        }

        static bool EnviarGED(System.IO.FileInfo arquivo, int Loja, string StrXmlEnvio)
        {
            try
            {
                object StrXmlEnvio2 = null;

                clsGED GED_Linear = new clsGED();
                
                // The file name and the full path are both passed, and the document is flagged as
                // NFCe.
                GED_Linear.GED_ProcessarEnvio(
                    arquivo.Name,
                    StrXmlEnvio,
                    Loja,
                    ref StrXmlEnvio2,
                    false,
                    ""
                    , arquivo.FullName,
                    EvneNex.Model.TipoInutilizacao.NFCe
                );

                return true;
            }
            catch (Exception e)
            {
                throw;
            }
            
        }

        static bool ConsultarSEFAZ(CydeRoArqs WsArqs, PainelNFCe painelnfce)
        {
            try
            {
                object StrXML = null;
                object StrRetWEB = null;
                
                // Every record field goes through Convert, so a value that cannot be parsed throws
                // and reaches the caller. The date is sent as yyyy-MM-dd text.
                painelnfce.WsConsultarChaveNFCe(Convert.ToInt32(WsArqs.Caixa), WsArqs.Loja, WsArqs.ChaveNFe.ToString(), ref StrXML, ref StrRetWEB, Convert.ToInt64(WsArqs.Num_Nfce), Convert.ToInt32(WsArqs.Serie), Convert.ToInt64(WsArqs.Rv), Convert.ToDateTime(WsArqs.Data).ToString("yyyy-MM-dd"), Convert.ToDouble(WsArqs.Id), Convert.ToInt32(WsArqs.Tipo_Arq));

                return true;

            }
            catch (Exception ex)
            {
                throw;
            }
            
        }

        #region GravarWSArqs

        public static bool GravarWSArqs(EvneNex.Model.TipoXML _tipoXML, XmlDocument _xmlDoc, string _strXML, dynamic _objXML, System.IO.FileInfo _arquivo, ref CydeRoArqs _wsArqs, string _cod_sit, ref string _erros)
        {
            try
            {

                // procNFe, NFe and enviNFe share one save routine.
                switch (_tipoXML)
                {
                    case EvneNex.Model.TipoXML.procNFe:
                    case EvneNex.Model.TipoXML.NFe:
                    case EvneNex.Model.TipoXML.enviNFe: return GravarWSArqs_procNFe(_strXML, _xmlDoc, _objXML, _arquivo, ref _wsArqs, _cod_sit, ref _erros);                    
                    case EvneNex.Model.TipoXML.procEvento: return GravarWSArqs_CancNFe(_strXML, _xmlDoc, _objXML, _arquivo, ref _wsArqs, _cod_sit, ref _erros);
                    case EvneNex.Model.TipoXML.ProcInutNFe: return GravarWSArqs_InutNFe(_strXML, _xmlDoc, _objXML, _arquivo, ref _wsArqs, _cod_sit, ref _erros);                    
                }

                // Any other type is not saved.
                return false;
            }
            catch (Exception ex)
            {
                // The null-conditional lets logging proceed without a document.
                // XmlDocument.ToString gives only the type name.
                EvneNex.Util.CriarLog("Erro ao GravarWSArqs - " + ex.Message + " XmlDoc = " + _xmlDoc?.ToString() + " | ObjXML = " + _objXML + " | Arquivo = " + _arquivo, "XMLPendenteBDMysql", "GravarWSArqs");

                throw;
            }
        }
        #endregion
    }
}
