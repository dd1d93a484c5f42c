/*
 * Re-runs NF-Ce work in bulk for one store from a web-service table. ProcessarNFCe selects the
 * non-return rows with the requested status. For the pending status it re-queues each row with
 * WsVerificarPendenteChave; for any other status it recreates the XML. It collects one error line
 * per failed row. ExportarXmls copies each DataTable row into a WSRow and hands it to
 * ExportaXMLCaminho. In both methods the progress bar is updated only when a bar and a label are
 * both supplied, and DoEvents runs after each row.
 */
using System;
using System.Data;
using System.Windows.Forms;
using CydeRo.Model;
using EvneNex;
using EvneNex.DB;
using EvneNex.Model;

namespace ConsomeWS.Services.NFCe
{
    internal class NFCeServices
    {
        internal static string ProcessarNFCe(int Filial, string tabelaWs, TipoStatusNFCe statusNfce, ProgressBar progressBar = null, Label lblProgress = null)
        {
            // A missing table returns an empty string, the same result as a run with no errors.
            if (!DBHelper.TabelaExistente(tabelaWs)) return "";
            string strMsgErro = "";
            var queryXmlNFCePendentes = string.Concat(
                                                  "SELECT * from ", string.Format("{0} where loja = {1} and nfedevol = 0  and status_arq = {2};"
                                                              , tabelaWs, Filial, (int)statusNfce));

            Util.CriarLog(string.Format("Buscando arquivos {0} - Painel NFCe", statusNfce));
            using (var datatable = BaseModel.ExecutaQueryDT(queryXmlNFCePendentes))
            {
                Util.CriarLog(string.Format("Arquivos {0} encontrados - Painel NFCe", statusNfce));
                if (progressBar != null && lblProgress != null)
                {
                    progressBar.Value = 0;
                    // The bar starts at 1 of rows + 1 and rises by one per row. With 4 rows the
                    // label goes from 2/5 to 5/5.
                    progressBar.Maximum = datatable.Rows.Count + 1;
                    progressBar.Value = 1;
                }
                string mensagem;
                foreach (DataRow drn in datatable.Rows)
                {
                    if (progressBar != null && lblProgress != null)
                    {
                        progressBar.Value++;
                        lblProgress.Text = progressBar.Value.ToString() + "/" + progressBar.Maximum.ToString();
                    }
                    mensagem = "";
                    // Every status other than Pendentes takes the recreation path.
                    if (statusNfce != TipoStatusNFCe.Pendentes)
                    {
                        Util.CriarLog(string.Format("Recriando arquivo {0} [{1}] encontrados - Painel NFCe", statusNfce, drn["chaveNFe"]));
                        // When recreation succeeds, any message it returns is appended as it is,
                        // without the row number or a line break.
                        if (!clsGeralPainel.RecriarXML_Manual(Convert.ToInt32(drn["caixa"]), Filial, Convert.ToInt32(drn["serie"])
                                                                        , Convert.ToInt64(drn["num_nfce"]), drn["chaveNFe"].ToString(), Convert.ToInt32(drn["tipo_arq"]), Convert.ToInt64(drn["rv"])
                                                                        , drn["data"].ToString(), (int)statusNfce, Convert.ToInt32(drn["wsCstat"]),
                                                                          Convert.ToInt64(drn["id"]), ref mensagem))
                        {
                            // A failure whose message contains "Encerrar SEFAZ sem comunicação"
                            // stops the whole run. It returns only the SEFAZ notice and drops
                            // errors gathered from earlier rows. Any other non-empty message adds
                            // a "number - message" line, and a failure with an empty message adds
                            // nothing.
                            if (mensagem != "")
                            {
                                if (mensagem.Contains("Encerrar SEFAZ sem comunicação"))
                                {
                                    strMsgErro = "Processamento encerrado devido à falta de comunicação com a SEFAZ." + Environment.NewLine +
                                    "Aguarde a normalização." + Environment.NewLine + "Clique no botão status sefaz para consultar.";
                                    return strMsgErro;
                                }
                                strMsgErro = strMsgErro + Environment.NewLine + drn["num_nfce"].ToString() + " - " + mensagem;

                            }
                        }
                        else
                            strMsgErro += mensagem;
                    }
                    else
                    {
                        Util.CriarLog(string.Format("Verificando arquivo {0} [{1}] encontrados - Painel NFCe", statusNfce, drn["chaveNFe"]));
                        if (!clsGeralPainel.WsVerificarPendenteChave(Convert.ToInt32(drn["caixa"]), Filial, Convert.ToInt32(drn["serie"])
                                                                        , Convert.ToInt64(drn["num_nfce"]), drn["chaveNFe"].ToString(), Convert.ToInt64(drn["rv"])
                                                                        , drn["data"].ToString(), Convert.ToInt64(drn["id"]), Convert.ToInt32(drn["tipo_arq"])))
                        {
                            // A failed pending check adds a fixed line with the NF-Ce number.
                            strMsgErro += Environment.NewLine + drn["num_nfce"].ToString() + " - Não foi possível enviar a NFC-e pendente para a fila de processamento.";

                        }
                    }
                    Util.CriarLog(string.Format("Aplicando Eventos - Painel NFCe"));
                    Application.DoEvents();
                }
            }
            Util.CriarLog(string.Format("Processamento Finalizado - Painel NFCe"));
            return strMsgErro;
        }

        internal static bool ExportarXmls(DataTable dadosXML, string PathExportacao, bool ExportanumeroCaixa,
                                          ref System.Collections.Generic.List<WSRow> wsRowsInvalidas, ref string StrPathFile, ProgressBar progressBar = null, Label lblProgress = null)
        {
            // Here the maximum equals the row count with no extra step, so 4 rows end at 4/4.
            if (progressBar != null && lblProgress != null)
            {
                progressBar.Value = 0;
                progressBar.Maximum = dadosXML.Rows.Count;
                progressBar.Value = 0;
            }
            foreach (DataRow dr in dadosXML.Rows)
            {
                if (progressBar != null && lblProgress != null)
                {
                    progressBar.Value++;
                    lblProgress.Text = progressBar.Value.ToString() + "/" + progressBar.Maximum.ToString();
                }
                WSRow row = new WSRow();
                // The date string is parsed with the current culture, then reformatted as
                // yyyy-MM-dd.
                row.strDataRec = Convert.ToDateTime(dr["data"].ToString()).ToString("yyyy-MM-dd");
                row.StrChaveNFe = dr["chaveNFe"].ToString();
                // The direct (int) casts unbox, so those columns must hold Int32 values, or an
                // InvalidCastException is thrown. num_nfce and rv go through Convert.ToInt64 and
                // accept other numeric types.
                row.nCaixa = (int)dr["caixa"];
                row.Status_arq = (int)dr["status_arq"];
                row.nStatus = row.Status_arq;
                // Both protocol fields are filled from WsNProt_trans.
                row.StrProtocoloNFCe = dr["WsNProt_trans"].ToString();
                row.StrProtocoloNFCeAut = dr["WsNProt_trans"].ToString();
                row.nLojaNFCe = (int)dr["loja"];
                row.iSerieNFCe = (int)dr["serie"];
                row.lNumNFCe = Convert.ToInt64(dr["num_nfce"]);
                row.lNRV = Convert.ToInt64(dr["rv"]);
                row.n_cStat = ((int)dr["WsCstat"]).ToString();
                row.iTipoArq = (int)dr["tipo_arq"];
                row.idregistro = (int)dr["id"];
                row.modelo = (int)dr["cod_mod"];

                clsGeralPainel.ExportaXMLCaminho(row, PathExportacao, ExportanumeroCaixa, ref wsRowsInvalidas, ref StrPathFile);
                Application.DoEvents();
            }
            // Returns true whenever the loop finishes. An exception from any row propagates to the
            // caller, and rows after it are not exported.
            return true;
        }
    }
}
