using System;
using System.Xml;
using EvneNex.Model;

namespace EvneNex
{
    public static partial class Util
    {
        /// <summary>
        /// Responsável por gerar o obejto de evento de cancelamento para ser enviado para o IC.
        /// </summary>
        /// <param name="_loja">Loja que ta enviando o cancelamento</param>
        /// <param name="_caixa">Caixa que tá enviando o cancelamento</param>
        /// <param name="_oEnvelopEvento">Objeto de eventoNFCe, serializado.</param>
        /// <param name="_strRetXML">XML de retorno para retornar para o IC</param>
        /// <param name="_xmlDoc">XML Document do envio do evento</param>
        /// <returns>O WSRow do objeto.</returns>
        private static WSRow RetornarWSRowObj_Cancelamento(Int32 _loja, Int32 _caixa, dynamic _oEnvelopEvento, string _strRetXML, XmlDocument _xmlDoc)
        {
            try
            {
                // Without the event reply there is nothing to record, so the caller gets null, the
                // same result as an unreadable reply.
                if (_oEnvelopEvento.retEnvEvento == null || _oEnvelopEvento.retEnvEvento.infEvento == null)
                {
                    return null;
                }

                // Invoice number, sale number and series are cut from fixed offsets of the access
                // key chNFe. The registration date is parsed from the start of dhRegEvento under
                // the current culture and stored as yyyy-MM-dd.
                WSRow wsrow = new WSRow
                {
                    nLojaNFCe = _loja,
                    nCaixa = _caixa,
                    lNumNFCe = _oEnvelopEvento.retEnvEvento.retEvento.infEvento.chNFe.ToString().SubString(26, 8),
                    lNRV = _oEnvelopEvento.retEnvEvento.retEvento.infEvento.chNFe.ToString().SubString(35, 8),
                    iSerieNFCe = _oEnvelopEvento.retEnvEvento.retEvento.infEvento.chNFe.ToString().SubString(24, 3),
                    strDataRec = Convert.ToDateTime(_oEnvelopEvento.retEnvEvento.retEvento.infEvento.dhRegEvento.ToString().SubString(0, 9)).ToString("yyyy-MM-dd")
                };

                if (_oEnvelopEvento.retInutNFe.infInut.nProt != null)
                {
                    wsrow.StrProtocoloNFCe = _oEnvelopEvento.retEnvEvento.retEvento.infEvento.nProt;
                }

                return wsrow;
            }
            catch (Exception e)
            {
                // Any failure, including a member missing from the dynamic reply, ends here as
                // null, so callers cannot tell it apart from an absent event.
                return null;
            }
        }
    }
}
