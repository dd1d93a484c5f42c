/*
 * Maps a dynamic authorization object onto a new WSRow: store and register from the arguments,
 * then note number, code, series, issue date and protocol; it yields null when the note data is
 * absent or any step throws.
 */
using System;
using System.Xml;
using EvneNex.Model;

namespace EvneNex
{
    public static partial class Util
    {
        private static WSRow RetornarWSRowObj_Autorizacao(Int32 _loja, Int32 _caixa, dynamic _obj, String _strRetXML, XmlDocument _xmlDoc)
        {
            try
            {

                if (_obj.NFe == null || _obj.NFe.infNFe == null) return null;

                WSRow wr = new WSRow();

                wr.nLojaNFCe = _loja;
                wr.nCaixa = _caixa;

                wr.lNumNFCe = (Int64)_obj.NFe.infNFe.nNF;
                wr.lNRV = (Int64)_obj.NFe.infNFe.cNF;
                wr.iSerieNFCe = (int)_obj.NFe.infNFe.serie;
                // Keeps only the first ten characters of dhEmi, parses them as a date and rewrites
                // them in yyyy-MM-dd form.
                wr.strDataRec = Convert.ToDateTime(_obj.NFe.infNFe.dhEmi.ToString().Substring(0, 10)).ToString("yyyy-MM-dd");

                if (_obj.procNFe.infProt.nProt != null)
                    wr.StrProtocoloNFCeAut = _obj.procNFe.infProt.nProt;

                return wr;
            }
            catch (Exception)
            {
                // Failed casts, parsing errors and member access on a null procNFe or infProt all
                // end here.
                return null;
            }
        }
    }
}
