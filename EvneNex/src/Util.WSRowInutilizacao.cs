/*
 * Builds a WSRow from the retInutNFe.infInut node of a dynamic object, filling store, register,
 * number, series, date and an optional protocol, and returns null when that node is missing or
 * reading it fails.
 */
using GalnoNor;
using MideZo.Models;
using RenveLio;
using Microsoft.CSharp.RuntimeBinder;
using MySql.Data.MySqlClient;
using System;
using System.Security.Cryptography;
using System.Windows.Forms;
using System.Xml;
using System.Xml.Serialization;
using EvneNex.Model;

namespace EvneNex
{
    public static partial class Util
    {
        private static WSRow RetornarWSRowObj_Inutilizacao(int _loja, int _caixa, dynamic _obj, string _strRetXML, XmlDocument _xmlDoc)
        {
            try 
            {
                if(_obj.retInutNFe != null
                 && _obj.retInutNFe.infInut != null)
                {
                    // Only the first ten characters of dhRecbto are parsed and then rewritten as
                    // yyyy-MM-dd; a shorter value throws.
                    WSRow row = new WSRow()
                    {
                        nLojaNFCe = _loja,
                        nCaixa = _caixa,
                        lNumNFCe = (long)_obj.retInutNFe.infInut.nNFIni,
                        iSerieNFCe = (int)_obj.retInutNFe.infInut.serie,
                        strDataRec = (string)Convert.ToDateTime(_obj.retInutNFe.infInut.dhRecbto.ToString().Substring(0, 10)).ToString("yyyy-MM-dd")
                    };

                    // The protocol is optional, and StrProtocoloNFCe stays unset without it.
                    if (_obj.retInutNFe.infInut.nProt != null)
                    {
                        row.StrProtocoloNFCe = (string)_obj.retInutNFe.infInut.nProt;
                    }

                    return row;
                }

                return null;
            }
            catch (Exception) 
            {
                // A binding, cast or parse failure returns the same null as a missing node.
                return null;
            }
        }
    }
}
