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
                if (_oEnvelopEvento.retEnvEvento == null || _oEnvelopEvento.retEnvEvento.retEvento == null || _oEnvelopEvento.retEnvEvento.retEvento[0].infEvento == null)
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
                    lNumNFCe = Convert.ToInt64(_oEnvelopEvento.retEnvEvento.retEvento[0].infEvento.chNFe.ToString().Substring(26, 8)),
                    lNRV = Convert.ToInt64(_oEnvelopEvento.retEnvEvento.retEvento[0].infEvento.chNFe.ToString().Substring(35, 8)),
                    iSerieNFCe = Convert.ToInt32(_oEnvelopEvento.retEnvEvento.retEvento[0].infEvento.chNFe.ToString().Substring(24, 3)),
                    strDataRec = Convert.ToDateTime(_oEnvelopEvento.retEnvEvento.retEvento[0].infEvento.dhRegEvento.ToString().Substring(0, 10)).ToString("yyyy-MM-dd")
                };

                if (_oEnvelopEvento.retEnvEvento.retEvento[0].infEvento.nProt != null)
                {
                    wsrow.StrProtocoloNFCe = _oEnvelopEvento.retEnvEvento.retEvento[0].infEvento.nProt;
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
