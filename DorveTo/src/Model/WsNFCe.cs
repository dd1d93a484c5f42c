/*
 * Unpacks a six-item string list into a number, model, store, till, XML text and a numeric type
 * code, maps that code to a ProcessamentosNFCe.TipoXML value, logs the request and passes
 * everything to Processar_NFCe. Any exception, including a failed conversion, is caught and
 * written to the log.
 */
using System;
using System.Runtime.Serialization;
using TaltaBex;
using EvneNex;
using System.Collections.Generic;

namespace DorveTo.Model
{
    [DataContractAttribute]
    public partial class WsNFCe
    {
		#region Variaveis
		private int TempoMaximoContingencia;
        private int MaximoEstouroTimeOut;
        private Validacao.ValidaRestricoesNFCe validaRestricoes;
        private string _tipoAmbienteNFCe;

        #endregion
        #region Alta Performance
        private void ProcessarXMLLogs(dynamic Parametros)
        {            
            try
            {
                // The dynamic argument is converted to List<string> at run time, so another type
                // throws and is logged by the catch below. Items must come in this fixed order.
                List<string> parametros = Parametros;
                long num = Convert.ToInt64(parametros[0]);
                string model = parametros[1];
                int loja = Convert.ToInt32(parametros[2]);
                int caixa = Convert.ToInt32(parametros[3]);
                string _xml = parametros[4];
                int NFCe_SAT = Convert.ToInt32(parametros[5]);

                ProcessamentosNFCe NFCe = new ProcessamentosNFCe();
                ProcessamentosNFCe.TipoXML tipo = ProcessamentosNFCe.TipoXML.Pre_Venda;
                switch (NFCe_SAT)
                {
                    case 1:
                        tipo = ProcessamentosNFCe.TipoXML.Pre_Venda;
                        break;
                    case 2:
                        tipo = ProcessamentosNFCe.TipoXML.Venda_SEFAZ;
                        break;
                    case 3:
                        tipo = ProcessamentosNFCe.TipoXML.Customizar;
                        break;
                    case 4:
                        tipo = ProcessamentosNFCe.TipoXML.SAT;
                        break;
                    // Codes outside 1 to 4 keep the Pre_Venda default set above, so a code of 0 or
                    // 7 is processed as a pre-sale.
                    default:
                        break;
                }

                // The till and store are padded to three digits, so store 5 is logged as 005.
                EvneNex.Util.CriarLog("Gerar Processamento LogCFe NRV: " + num.ToString() + " // Caixa: " + caixa.ToString("000") + " // Loja: " + loja.ToString("000"), "", "");
                NFCe.Processar_NFCe(model, tipo, num, loja, NFCe_SAT, _xml, "00", true);
            }
            catch (Exception ex)
            {
                EvneNex.Util.CriarLog("Erro: " + ex.Message + "\n\r" + ex.StackTrace, "WsNFCe", "ProcessarXMLLOGS");
            }
        }
		#endregion
	}
}
