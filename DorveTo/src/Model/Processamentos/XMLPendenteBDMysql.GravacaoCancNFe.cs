/*
 * Fills a CydeRoArqs record from an NFC-e cancellation event response so it can be written to the
 * WS tables. The caller supplies the raw XML, its parsed document, a dynamic object view of it,
 * the source file and the record. The store number comes from the file name, and the date and time
 * come from the event registration timestamp. Number, series and the Rv field are cut from the
 * access key. Rejection reasons go back through _erros with a false return.
 */
namespace DorveTo.Model.Processamentos {
    using VelleTo;
    using System;
    using System.IO;
    using System.Xml;
    using CydeRo.Entities;
    using static DorveTo.Model.Transportador;
    using EvneNex;
    using EvneNex.Model;

    public static partial class XMLPendenteBDMysql {
        private static bool GravarWSArqs_CancNFe(string _strXML, System.Xml.XmlDocument _xmlDoc, dynamic _objXML, System.IO.FileInfo _arquivo, ref CydeRoArqs _wsArqs, string _cod_sit, ref string _erros) {
            try {
                int caixa;
                // A failed TryParse leaves caixa at 0, which makes the whole condition true, so a
                // name not ending in three digits is rejected.
                if (!int.TryParse(Util.Right(_arquivo.Name, 3), out caixa) && ((caixa == 0))) {
                    _erros = "Arquivo " + _arquivo.Name + " não possui no final extensão com número do caixa formatado com 3 digitos";
                    Util.CriarLog("Arquivo " + _arquivo.Name + " não possui no final extensão com número do caixa formatado com 3 digitos (exemplo 001), não será processado nas tabelas do WS", "", "", false, false, false);
                    return false;
                }
                string c = _objXML.retEnvEvento.retEvento[0].infEvento.chNFe;

                _wsArqs.Caixa = caixa;
                // The first ten characters of dhRegEvento are the date part. Only those are
                // converted, so the time and offset do not affect Data.
                _wsArqs.Data = Convert.ToDateTime(_objXML.retEnvEvento.retEvento[0].infEvento.dhRegEvento.Substring(0, 10));
                _wsArqs.Datamov = _wsArqs.Data;

                // Closed fiscal periods are checked before anything else is written to the record.
                if (Util.PossuiFechamentoFiscal(_wsArqs.Loja, _wsArqs.Data.Value)) {
                    _erros = "Arquivo " + _arquivo.Name + " com período de fechamento Fiscal. Para processar o arquivo reabra o período Fiscal no DorvaTro.";
                    Util.CriarLog(_erros, "", "", false, false, false);
                    return false;
                }

                try {
                    // If dhRegEvento has fewer than 19 characters, Substring throws. The catch
                    // then falls back to the current clock time.
                    _wsArqs.Hora = _objXML.retEnvEvento.retEvento[0].infEvento.dhRegEvento.Substring(11, 8);
                    if (string.IsNullOrEmpty(_wsArqs.Hora)) {
                        _wsArqs.Hora = DateTime.Now.ToString("HH:mm:ss");
                    }
                } catch {
                    _wsArqs.Hora = DateTime.Now.ToString("HH:mm:ss");
                }

                _wsArqs.ChaveNFe = c;
                // These are fixed offsets in the 44-digit access key: series at 22–24, number at
                // 25–33, and Rv from 35–42.
                _wsArqs.Rv = Convert.ToInt32(c.Substring(35, 8));
                _wsArqs.Num_Nfce = Convert.ToInt32(c.Substring(25, 9));
                _wsArqs.Serie = Convert.ToInt32(c.Substring(22, 3));
                _wsArqs.NFeDevol = Util.RetNFeDevol(_wsArqs.Loja, _cod_sit, _wsArqs.ChaveNFe, _wsArqs.Data.Value.ToString("yyyy-MM-dd"), _wsArqs.Rv.ToString(), _wsArqs.Caixa.ToString());
                
                _wsArqs.Check_Rx = 1;

                // The XML bytes are stored only if both the signature and the cancellation
                // protocol pass. Otherwise the method still returns true, with the XML field left
                // unset.
                if (Util.VerificarAssinaturaXML(_xmlDoc, CodigoModelo.NFCE) && Util.VerificarProtocoloXML(WSStatus.Cancelamento, _xmlDoc, CodigoModelo.NFCE)) {
                    _wsArqs.XMLNFCE_CANC = clsGeral.ReadStringByteArray(_strXML);
                }

                return true;
            } catch (Exception) {
                throw;
            }
        }
    }
}
