/*
 * Cancels an NFC-e with the tax authority service, then either queues the result for background
 * processing or records the cancellation as pending. The method looks up the issue date/time and
 * register for the access key and slices fixed positions of the key into numeric parts. For
 * cancellation by replacement, it also refreshes the authorization protocol and builds the key of
 * the next number. The cancellation call fills objNFe, RetXML, StrErros and objRetorno, and
 * RetornoEv receives objRetorno serialized. On success the data goes to ThProcXML_Canc on the
 * thread pool; on failure a pending row is inserted.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Data.Common;


namespace DorveTo.Model
{
    public partial class WsNFCe
    {       private LinearEstruturaXML.NFE.BaseNF.Servicos.RecepcaoEvento.retEnvEvento CancelarNFCe
           (EvneNex.Services.SefazService sefazService, 
            Controllers.WsNFCeController.DadosTX dadosTX, 
            EvneNex.Model.Empresa empresa, 
            string layoutNFCe, 
            ref string RetXML, 
            ref string StrXmlEnvio,
            ref string StrErros, 
            ref string RetornoEv)
        {

            EvneNex.Util.CriarLog("- CANCELAMENTO NFCE -", "", "", true, false, false, false, EvneNex.Model.TipoLog.normal);

            string Caixa = dadosTX.Caixa.ToString();

            #region OBTEM DATA/HORA EMISSÃO

            // BuscarDataHoraNF can rewrite Caixa through ref, so it is copied back into dadosTX
            // before anything else uses the register number.
            string dataEmissao = clsGeral.BuscarDataHoraNF(dadosTX.ChaveNFCe, ref Caixa); // OBTEM A DATA/HORA DE EMISSÃO

            dadosTX.Caixa = Caixa;

            #endregion

            string ChaveNFCeSub = "";

            #region DADOS DA CHAVE DE ACESSO

            string ChaveNFCe2 = dadosTX.ChaveNFCe;
            // Reads characters 22–24 as Mod, 25–33 as the 9-digit Num and 35–42 as Cod. A key
            // shorter than 43 characters makes Substring throw, and non-digit text makes Convert
            // throw.
            int Mod = Convert.ToInt32(ChaveNFCe2.Substring(22, 3));
            long Num = Convert.ToInt64(ChaveNFCe2.Substring(25, 9));
            string Cod = ChaveNFCe2.Substring(35, 8);

            #endregion


            EvneNex.Entities.Vendas.wsLinear_arqs Ts;

            dynamic objNFe = null;


            LinearEstruturaXML.NFE.BaseNF.Servicos.RecepcaoEvento.infEventoRet objRetorno = null;


            VelleTo.clsNFCe clsGN = new VelleTo.clsNFCe();

            EvneNex.Util.CriarLog("Protocolo Recebido =  " + dadosTX.ProtocoloNFCe, "", "", false, false, false, false, EvneNex.Model.TipoLog.normal);

            #region CANCELAMENTO POR SUBSTITUIÇÃO

            if (dadosTX.CancelSubst == 1) // Cancelamento por substituicao
            {
                dynamic consNFe;

                consNFe = new LinearEstruturaXML.NFE.BaseNF.Servicos.ConsSitNFe.retConsSitNFe();

                // The query uses model "65" and version "4.00". If it returns false, the protocol
                // already in dadosTX is kept for the cancellation.
                bool ret = sefazService.wsConsultaChave(empresa, ref consNFe, empresa.UF, ChaveNFCe2, ref RetXML, "65", "4.00");

                EvneNex.Util.CriarLog("Protocolo Recebido Substitução =  " + dadosTX.ProtocoloNFCe, "", "", false, false, false, false, EvneNex.Model.TipoLog.normal);

                if (ret == true)
                {
                    dadosTX.ProtocoloNFCe = consNFe.protNFe.infProt.nProt; //OBTEM O PROTOCOLO DE AUTORIZAÇÃO DA CHAVE

                    EvneNex.Util.CriarLog("Protocolo Consultado =  " + dadosTX.ProtocoloNFCe, "", "", false, false, false, false, EvneNex.Model.TipoLog.normal);
                }
                long toNF = 0;

                // The replacement key uses Num + 1 and a date made of today's day plus the month
                // and year from key characters 4–5 and 2–3. For example, key characters "2405" at
                // positions 2–5 on day 7 give "07/05/24".
                ChaveNFCeSub = clsGN.GerarChaveNFe(Convert.ToInt32(ChaveNFCe2.Substring(0, 2)), empresa.CNPJ, 65,Mod, Num + 1, 9, ref Cod, ref toNF,
                DateTime.Now.Day.ToString("00") + "/" + ChaveNFCe2.Substring(4, 2) + "/" + ChaveNFCe2.Substring(2, 2));

                EvneNex.Util.CriarLog("Chave para cancelamento por substituição: " + ChaveNFCeSub, "", "", false, false, false, false, EvneNex.Model.TipoLog.normal);

                #region VERIFICA CSTAT CHAVE SUBSTITUTA

                Ts = new EvneNex.Entities.Vendas.wsLinear_arqs().LocalizarChaveNFCe(ChaveNFCeSub, false);

                // The replacement key is sent only when the stored record for it has cStat 100,
                // 150 or 135. Otherwise it is blanked, and the cancellation goes out without a
                // replacement key.
                if (Ts.WsCstat != 100 && Ts.WsCstat != 150 && Ts.WsCstat != 135)
                    ChaveNFCeSub = "";

                #endregion
            }

            #endregion

            bool cancelado = sefazService.wsCancelamentoNFCe(dadosTX.ChaveNFCe, dadosTX.ProtocoloNFCe,
                ref objNFe, empresa.UF, "65", empresa, ref RetXML, ref StrErros, ref objRetorno,
                layoutNFCe, ChaveNFCeSub, dataEmissao);

            // This runs whether or not the cancellation succeeded, so the caller always receives
            // the serialized event return.
            RetornoEv = clsGN.objXmlToStrXml(objRetorno);

            if (cancelado)
            {
                var Opcoes = new Dictionary<string, object>();

                Opcoes.Add("Loja", empresa.Id);
                Opcoes.Add("StrRetorno", objNFe);
                Opcoes.Add("RetXML", RetXML);
                Opcoes.Add("DadosTX", dadosTX);
                Opcoes.Add("StrXmlEnvio", StrXmlEnvio);
                Opcoes.Add("StrRetEv", objRetorno);
               
                Opcoes.Add("RV", dadosTX.RV);
                Opcoes.Add("iTipoArq", dadosTX.iTipoArq);
                Opcoes.Add("strData", dadosTX.strData);
                Opcoes.Add("TipoProc", 3); // Cancelamento
                Opcoes.Add("UsuarioCancelamento", dadosTX.usuarioCancelamento.ToString());
                Opcoes.Add("MotivoCancelamento", dadosTX.motivoCancelamento.ToString());
                
                // The XML processing runs on a pool thread, and this method returns without
                // waiting for it.
                ThreadPool.QueueUserWorkItem(new WaitCallback(ThProcXML_Canc), Opcoes);
            }
            else
            {
                #region GRAVAR CANCELAMENTO PENDÊNCIA EM CASO DE ERRO

                EvneNex.Entities.Vendas.wsLinear_CancPend cP = new EvneNex.Entities.Vendas.wsLinear_CancPend();

                // The pending table is created for the current date before inserting into it.
                cP.CriarTabelaWsLinearCancPend(DateTime.Now);

                // The event registration time comes from objRetorno, while the rejection reason
                // and status code come from objNFe as filled by the cancellation call.
                cP.Inserir(
                    Convert.ToInt32(Caixa),
                    Convert.ToInt32(empresa.Emp_Codigo),
                    Convert.ToString(objRetorno.dhRegEvento),
                    Cod,
                    Convert.ToString(Num),
                    ChaveNFCe2,
                    objNFe.xMotivo.ToString(),
                        Convert.ToInt32(objNFe.cStat));

                // Once the failure is recorded, the stored records are checked for an authorized
                // XML for the same key and register.
                new EvneNex.Entities.Vendas.wsLinear_arqs().wsLinear_VerificaXMLAutorizado(
                            Convert.ToInt32(Caixa),
                                Convert.ToInt32(empresa.Emp_Codigo),
                                    Convert.ToString(objRetorno.dhRegEvento),
                                        ChaveNFCe2);

                #endregion
            }

            // objNFe is dynamic, so its conversion to retEnvEvento happens at run time on return.
            return objNFe;
        }
    }
}
