/*
 * Finishes an NFC-e cancellation from a dynamic bag of values. It records an RV when the event
 * return reports an accepted status, and saves the return XML to the NFC-e return log folder. It
 * then reads that XML back as a string, picks out the cancellation protocol, and passes a
 * Cancelamento model to ProcessarDadosCancelamento before sending the XML to GED. Failures while
 * saving the XML or sending to GED are logged, and the later steps still run.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq.Expressions;
using System.Net.NetworkInformation;
using System.Threading;
using System.Web.Http;
using System.Windows.Forms;
using System.Xml;
using DorveTo.RenneTra;
using System.Net.Http;
using System.Net.Http.Headers;
using DorveTo.Controllers;
using Newtonsoft.Json;

using RenveLio;

using EvneNex;
using EvneNex.DB;
using EvneNex.Model;

namespace DorveTo.Model
{
    public partial class WsNFCe
    {
        private void ThProcXML_Canc(dynamic data)
        {
            string retorno = data["RetXML"];
            var strRetorno = data["StrRetorno"];
            var dados = data["DadosTX"];

            string strXML = data["StrXmlEnvio"];
            var retEv = data["StrRetEv"];

            // TipoProc is a required key: its value must convert to int, or the method throws
            // before any try block.
            int tipoProc = data["TipoProc"];
            int emp = Convert.ToInt32(data["Loja"]);
            int Caixa = Convert.ToInt32(dados.Caixa);
            long Rv = Convert.ToInt64(data["RV"]);
            int tipoArq = Convert.ToInt16(data["iTipoArq"]);
            int usuario = Convert.ToInt32(data["UsuarioCancelamento"]);

            var caminho = "";

            XmlDocument xmlRetorno = new XmlDocument();
            string XML = "";
            object nProtNfe = null;
            string id = "";
            XmlDocument docRetorno = new XmlDocument();
            string csql = "";

            string caminhoIni = String.Format("{0}velrivel.ini", clsGeralBM.RetornaDiretorioBaseINI());
            // The operator code comes from the usuario row whose us_cod matches the cancelling
            // user, and it is passed to CriarRV below.
            int op = Convert.ToInt32(DBHelper.LerNome("usuario", string.Format("us_cod = {0} ", usuario) , "operador","N"));
            int motivo = Convert.ToInt32(data["MotivoCancelamento"]);

            ArquivoIni arqIni = new ArquivoIni(caminhoIni);

            var caminhoLog = "";
            try
            {
                try
                {
                    // Only when tipoArq is 1 and an event return exists can an RV be recorded and
                    // the file name come from retEv.
                    if (tipoArq == 1 && retEv != null)
                    {
                        if (retorno != "")
                            docRetorno.LoadXml(retorno);

                        caminho = Util.GetPathPastaRX(emp);

                        // cStat 101 or 135 records the RV directly; 128 records it only if the
                        // first retEvento entry's infEvento.cStat is the string "135"; any other
                        // value records nothing.
                        int cstat = Convert.ToInt32(retEv.cStat);
                        if (cstat == 101 || cstat == 135)
                        {
                            // With Caixa 7, the name is "NFe" + chNFe + "-CancNFe.xml.007",
                            // because the format "000" pads to three digits.
                            id = "NFe" + retEv.chNFe + "-CancNFe.xml." + Convert.ToInt32(Caixa).ToString("000");

                            clsGeral.CriarRV(6, Caixa, emp, Rv, caminho, "", op, motivo);
                        }
                        else if (cstat == 128)
                        {
                            if (retEv.retEvento[0].infEvento.cStat == "135")
                            {
                                id = "NFe" + retEv.retEvento[0].infEvento.chNFe + "-CancNFe.xml." + Convert.ToInt32(dados.Caixa).ToString("000");

                                clsGeral.CriarRV(6, Caixa, emp, Rv, caminho, "", op, motivo);
                            }
                        }

                        // The log entry is written for every status, even when no RV was recorded
                        // and id is still empty.
                        Util.CriarLog(string.Format("Thread Cancelamento - Gravando RV {0} ret ({1}) RX: {2} ", Rv, cstat, id));
                    }
                }
                catch (Exception e)
                {
                    Util.CriarLog("XML_CANCELAMENTO - Erro ao verificar XML: " + e.Message, "WsNFCe", "ProcessarWSLinear", false, true);
                }
                // A rejected status, a missing retEv or an exception above leaves id empty, so the
                // name is built from dados.ChaveNFCe in the same pattern.
                if (id == "")
                {
                    id = "NFe" + dados.ChaveNFCe + "-CancNFe.xml." + Convert.ToInt32(dados.Caixa).ToString("000");
                }

                caminhoLog = Util.ResolverPathLogXML(emp, EvneNex.Model.Enums.TipoPath.Retorno, EvneNex.Model.Enums.TipoDocumento.NFCe, "");
                if (!Directory.Exists(caminhoLog))
                Directory.CreateDirectory(caminhoLog);
                
                // The return XML is written to the log folder even when the RV step failed.
                Util.SalvarXML(retorno, caminhoLog + "\\" + id);

                XML = clsGeral.ReadStringByteArray(retorno);
            }
            catch (Exception e)
            {
                // If saving or reading fails, XML stays empty, and the cancellation is still
                // processed below with an empty XmlBlob.
                Util.CriarLog("XML_CANCELAMENTO: " + e.Message, "WsNFCe", "ProcessarWSLinear", false, true);
            }

            string protCancelamento = "";

            // nProt is read first. If that member access throws, the protocol comes from
            // retCancNFe.infCanc when that is present.
            try
            {
                protCancelamento = retEv.nProt;
            }
            catch (Exception)
            {
                if (retEv != null && retEv.retCancNFe != null && retEv.retCancNFe.infCanc != null)
                {
                    protCancelamento = retEv.retCancNFe.infCanc.nProt;
                }
            }

            TaltaBex.Processamentos.NFCe.Core.ProcessamentoDadosNFCe dct = new TaltaBex.Processamentos.NFCe.Core.ProcessamentoDadosNFCe();

            TaltaBex.Models.Processamento.Cancelamento cancelamento = new TaltaBex.Models.Processamento.Cancelamento();
            cancelamento.Loja = Convert.ToInt32(dados.Loja);
            cancelamento.ChaveNFCe = dados.ChaveNFCe;
            // Without an event return, Cstat is 0 and Xmotivo is null, but the cancellation is
            // still passed on.
            cancelamento.Cstat = retEv != null ? retEv.cStat : 0;

            cancelamento.ProtCancelamento = protCancelamento;
            cancelamento.Xmotivo = retEv != null ? retEv.xMotivo : null;
            cancelamento.XmlBlob = XML;
            dct.ProcessarDadosCancelamento(cancelamento);

            #region "GED"
            try
            {
                RenneTra.clsGED ged = new RenneTra.clsGED();
                
                // The GED file name always comes from dados.ChaveNFCe and the caixa, whatever id
                // was chosen above; nProtNfe is passed by reference.
                ged.GED_ProcessarEnvio("NFe" + dados.ChaveNFCe + "-CancNFe.xml." + Convert.ToInt32(dados.Caixa).ToString("000"), retorno, emp, ref nProtNfe);
            }
            catch (Exception e)
            {
                Util.CriarLog("XML_CANCELAMENTO - Falha na atualização GED Erro: " + e.Message + " / " + e.StackTrace + " / csql: " + csql , "WsNFCe", "ProcessarWSLinear", false, true);
            }

            #endregion            

            if (usuario > 0)
            {
                // The join pairs each user with their operator row so that one string can show
                // both codes, each padded to six digits, together with their names.
                string tabela = "usuario u inner join operador o on o.numero = u.operador";
                string campo = "concat('operador: ', lpad(o.numero,6,'0') , ' - ', o.nome , ' usuário: ', lpad(u.us_cod,6,0) , ' - ', u.us_nome) as hist";
                DBHelper.LerNome(tabela, string.Format("u.us_cod = {0}", usuario), campo, "C", "hist");
            }
        }
    }
}
