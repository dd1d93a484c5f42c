/*
 * Sends reprocessing requests for a single WSRow to the "WsNFCe" service through
 * processarConsutlasSG. Each method builds the same string field set from the row, differing only
 * in TipoArquivo, and reports service errors through the ref string rather than the return value.
 */
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Runtime.Serialization.Json;
using System.Windows.Forms;
using CydeRo.Model;
using CydeRo.Services;
using EvneNex.Model;
using EvneNex.Model.DTOs;

namespace CydeRo.Model
{
    public partial class clsGeralPainel
    {

        /// <summary>
        /// Instance counter starting at zero; the static methods below cannot read or change it.
        /// </summary>
        public int iQtdTentativas = 0;
        public clsGeralPainel()
        {
        }

        /// <summary>
        /// Returns true whenever no exception occurs, even if the service reported errors, so
        /// callers must check strRetorno to tell success from a service-side failure; strRetorno is
        /// left as passed in when there is no error text.
        /// </summary>
        internal static bool WsReprocessarRV(WSRow wsrow, ref string strRetorno)
        {
            try
            {
                // Every key is added once, since Dictionary.Add throws on a duplicate key; fields
                // this request does not use are sent as empty strings.
                Dictionary<string, string> campos = new Dictionary<string, string>();

                object retSG = null;
                // Dynamic, so Erros is bound at run time; a result without it throws, which the
                // catch below turns into false.
                dynamic retObj = null;
                campos.Add("XMLEnvio", "");
                campos.Add("Caixa", wsrow.nCaixa.ToString());
                campos.Add("Loja", wsrow.nLojaNFCe.ToString());
                campos.Add("XMLTagLinear", "");
                // The only field that differs from WsReprocessarXML.
                campos.Add("TipoArquivo", "RV_REPROCESSAR_SUPERVISOR");
                campos.Add("ChaveNFCe", wsrow.StrChaveNFe);
                campos.Add("ProtocoloNFCe", "");
                campos.Add("SerieNFCe", wsrow.iSerieNFCe.ToString());
                campos.Add("Ano", "");
                campos.Add("NumINI", wsrow.lNumNFCe.ToString());
                campos.Add("NumFIM", "");
                campos.Add("MotivoInut", "");
                campos.Add("iTipoArq", wsrow.iTipoArq.ToString());
                campos.Add("RV", wsrow.lNRV.ToString());
                campos.Add("strData", wsrow.strDataRec);
                campos.Add("idregistro", wsrow.idregistro.ToString());

                processarConsutlasSG(campos, ref retSG, ref retObj, "WsNFCe", "");

                // Checking null first keeps the Erros lookup from running on a missing result.
                if (retObj != null && retObj.Erros != "")
                {
                    // The ref local aliases the caller's variable, so this assignment writes
                    // straight back to it.
                    ref string retorno = ref strRetorno;
                    retorno = retObj.Erros;
                }

                return true;
            }
            catch (Exception)
            {

                return false;
            }
        }

        /// <summary>
        /// Same request and result rules as WsReprocessarRV, with TipoArquivo set to
        /// XML_REPROCESSAR.
        /// </summary>
        internal static bool WsReprocessarXML(WSRow wsrow, ref string strRetorno)
        {
            try
            {
                Dictionary<string, string> campos = new Dictionary<string, string>();

                object retSG = null;
                dynamic retObj = null;

                campos.Add("XMLEnvio", "");
                campos.Add("Caixa", wsrow.nCaixa.ToString());
                campos.Add("Loja", wsrow.nLojaNFCe.ToString());
                campos.Add("XMLTagLinear", "");
                campos.Add("TipoArquivo", "XML_REPROCESSAR");
                campos.Add("ChaveNFCe", wsrow.StrChaveNFe);
                campos.Add("ProtocoloNFCe", "");
                campos.Add("SerieNFCe", wsrow.iSerieNFCe.ToString());
                campos.Add("Ano", "");
                campos.Add("NumINI", wsrow.lNumNFCe.ToString());
                campos.Add("NumFIM", "");
                campos.Add("MotivoInut", "");
                campos.Add("iTipoArq", wsrow.iTipoArq.ToString());
                campos.Add("RV", wsrow.lNRV.ToString());
                campos.Add("strData", wsrow.strDataRec);
                campos.Add("idregistro", wsrow.idregistro.ToString());

                processarConsutlasSG(campos, ref retSG, ref retObj, "WsNFCe", "");

                if (retObj != null && retObj.Erros != "")
                {
                    ref string retorno = ref strRetorno;
                    retorno = retObj.Erros;
                }

                return true;
            }
            catch (Exception)
            {

                return false;
            }
        }

    }


}
