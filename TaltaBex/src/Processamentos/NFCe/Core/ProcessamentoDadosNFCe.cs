/*
 * Applies a cancellation in two independent steps. First it fills a CydeRoArqs record from the
 * Cancelamento, setting Check_Rx to 1 and Status_Arq to 2, and passes it to CancelamentoNFCeWSArqs
 * to update the stored row. Then it calls ProcessamentosNFCe.ProcessarCancelamento for the store
 * and key. Each step has its own try/catch that only logs, so a failure in the first never stops
 * the second, and the method always returns true.
 */
using TaltaBex.Processamentos.NFCe.WSLinear;
using TaltaBex.Models.Processamento;
using System;
using System.Data;
using EvneNex;
using EvneNex.DB;
using EvneNex.Model;
using TaltaBex.Model;
using CydeRo.Entities;

namespace TaltaBex.Processamentos.NFCe.Core
{
    public class ProcessamentoDadosNFCe
    {
        public bool ProcessarDadosCancelamento(Cancelamento cancelamento)
        {
            try
            {
                // The table date is the first of the month taken from the key: characters 2–3 give
                // the year and 4–5 the month, so a key starting "352403" gives "01/03/2024",
                // parsed with the current culture. A null or short key throws here and is only
                // logged.
                DateTime data = DateTime.Parse("01/" + cancelamento.ChaveNFCe.Substring(4, 2) + "/20" + cancelamento.ChaveNFCe.Substring(2, 2));
                CancelamentoNFCeWSArqs WSLinear = new CancelamentoNFCeWSArqs();

                using (IDbConnection db = DBHelper.ConexaoBD(BancoConexao.eLOJA))
                {
                    CydeRoArqs w = new CydeRoArqs(data, db);

                    // Empty XML and protocol values are not assigned, so only non-empty ones reach
                    // the update.
                    if (!string.IsNullOrEmpty(cancelamento.XmlBlob))
                    {
                        w.XMLNFCE_CANC = cancelamento.XmlBlob;
                    }
                    w.Check_Rx = 1;
                    w.WsxMotivo = cancelamento.Xmotivo;
                    w.WsCstat = cancelamento.Cstat;
                    if (!string.IsNullOrEmpty(cancelamento.ProtCancelamento))
                    {
                        w.WsNprot_Canc = cancelamento.ProtCancelamento;
                    }
                    w.Status_Arq = 2;
                    w.ChaveNFe = cancelamento.ChaveNFCe;
                    if (!string.IsNullOrEmpty(cancelamento.ProtTransacao))
                    {
                        w.WsNProt_Trans = cancelamento.ProtTransacao;
                    }

                    WSLinear.Processar(w);
                }
            }
            catch (Exception ex)
            {
                Util.CriarLog("XML_CANCELAMENTO - Falha na atualização da tabela Erro: " + ex.Message + " / " + ex.StackTrace, "WsNFCe", "ProcessarWSLinear");
            }

            try
            {
                ProcessamentosNFCe processar = new ProcessamentosNFCe();
                processar.ProcessarCancelamento(cancelamento.Loja, cancelamento.ChaveNFCe, null);
            }
            catch (Exception ex)
            {
                Util.CriarLog("XML_CANCELAMENTO - Falha na atualização LOGCFe Erro: " + ex.Message + " / " + ex.StackTrace, "WsNFCe", "ProcessarWSLinear");
            }


            return true;
        }
    }
}
