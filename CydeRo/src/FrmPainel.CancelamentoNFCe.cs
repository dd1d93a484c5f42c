/*
 * Cancels the selected, authorized NFCe rows of a grid, one row at a time. For each row it
 * advances the shared wait form's progress bar on the UI thread, reads the store, register, RV and
 * key from the cells, and checks that the RV was processed. It then loads the matching company and
 * calls WsCancelarNFCe, which fills the consultation and cancellation replies by reference. Each
 * row's outcome is added to one text shown at the end. Any exception stops the loop, shows a
 * generic warning and returns false; otherwise the result is true, even when rows were skipped or
 * refused.
 */
using System;
using System.Windows.Forms;
using System.Xml;
using CydeRo.Model;
using EvneNex.DB;
using static CydeRo.Model.clsGeralPainel;

namespace CydeRo
{
    public partial class FrmPainel : Form
    {
        /// <summary>
        /// dtgRows is dynamic and enumerated as DataGridViewRow, so any element that is not a grid
        /// row throws and ends up in the outer catch.
        /// </summary>
        private bool ThCancelarNFCe(dynamic dtgRows, int usuarioCancelamento, int motivoCancelamento, bool MensagemRetorno = false)
        {
            int nTipoArqNFCe = 0;
            dynamic RetConsultarNFCe = null;
            dynamic RetCancelarNFCe = null;
            string sRet = "";
            double nNumeroNFCe = 0;
            int nCaixaNFCe = 0;
            int nSerie = 0;
            string sCaminho = "";
            string ChaveNFCe = "";

            // The file name is appended directly to the base directory, so that directory string
            // must already end with a path separator.
            sCaminho = String.Format(@"{0}velrivel.ini", EvneNex.Model.clsGeralBM.RetornaDiretorioBaseINI());
            ArquivoIni ObjArqIni = new ArquivoIni(sCaminho);
            // A single XmlDocument serves every row; each LoadXml call replaces the previous
            // content.
            XmlDocument doc = new XmlDocument();

            try
            {
                foreach (DataGridViewRow row in dtgRows)
                {
                    // Invoke blocks until the delegate runs on the UI thread. If the increment
                    // passes Maximum, the Value setter throws ArgumentOutOfRangeException, and the
                    // catch pins the bar at Maximum.
                    this.Invoke(new MethodInvoker(delegate ()
                    {
                        try
                        {
                            FrmWait.PgrWait.Value = FrmWait.PgrWait.Value + 1;
                            FrmWait.AtualizarContador();
                        }
                        catch (Exception)
                        {
                            FrmWait.PgrWait.Value = FrmWait.PgrWait.Maximum;
                        }
                    }));

                    // Reset for each row so one row's file flag and service replies never carry
                    // into the next.
                    nTipoArqNFCe = 0;
                    RetConsultarNFCe = null;
                    RetCancelarNFCe = null;
                    // nLojaNFCe and lNRV are class-level fields, so they keep the last row's
                    // values after the method returns. A null cell here throws and aborts all
                    // remaining rows.
                    nLojaNFCe = Convert.ToInt32(row.Cells["Filial"].Value.ToString());
                    nCaixaNFCe = Convert.ToInt32(row.Cells["Caixa"].Value.ToString());
                    lNRV = Convert.ToInt32(row.Cells["RV"].Value.ToString());
                    ChaveNFCe = row.Cells["chavefe"].Value.ToString();
                    nNumeroNFCe = Convert.ToInt64(row.Cells["NumNFCe"].Value);
                    nCaixaNFCe = Convert.ToInt32(row.Cells["Caixa"].Value);
                    nSerie = Convert.ToInt32(row.Cells["Serie"].Value);

                    // This check runs before the Selecionados test, so it can also block and
                    // report rows that were not selected.
                    if (!VerificaRVCancelamento(nLojaNFCe, nCaixaNFCe, lNRV, Convert.ToDateTime(row.Cells["Data"].Value.ToString())))
                    {
                        MessageBox.Show(("Não foi possível cancelar a NFCe devido a falta do processamento do Cupom: " + lNRV + ", realize o cancelamento pelo PDV."), "Cancelar NFCe(s)", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                        continue;
                    }

                    // The company is fetched again only when the row's store code differs, so
                    // consecutive rows from the same store reuse the loaded company.
                    if (empresa != null)
                    {
                        if (Convert.ToInt32(empresa.Emp_Codigo) != nLojaNFCe)
                        {
                            empresa = EvneNex.Model.Empresa.LocalizarPorCodigo(nLojaNFCe);
                        }
                    }
                    else
                    {
                        empresa = EvneNex.Model.Empresa.LocalizarPorCodigo(nLojaNFCe);
                    }

                    if (Convert.ToBoolean(row.Cells["Selecionados"].Value))
                    {
                        if (row.Cells["Statusreg"].Value.ToString() == "Autorizada")
                        {
                            // nTipoArqNFCe becomes 1 only when tipo_arq is 3 and status_arq is 1;
                            // otherwise it keeps the 0 set at the top of the loop.
                            if (Convert.ToInt32(row.Cells["tipo_arq"].Value) == 3)
                                if (Convert.ToInt32(row.Cells["status_arq"].Value) == 1)
                                    nTipoArqNFCe = 1;

                            WsCancelarNFCe(Convert.ToInt32(row.Cells["Caixa"].Value.ToString()), Convert.ToInt32(row.Cells["Filial"].Value.ToString()), row.Cells["chavefe"].Value.ToString(), row.Cells["protocolo"].Value.ToString(), ref RetConsultarNFCe, ref RetCancelarNFCe, Convert.ToInt64(row.Cells["RV"].Value.ToString()), usuarioCancelamento, motivoCancelamento, nTipoArqNFCe);

                            if (RetCancelarNFCe != null)
                            {
                                if (RetCancelarNFCe.RetXML != "")
                                    doc.LoadXml(RetCancelarNFCe.RetXML);
                                // The message is chosen from the consultation reply's cStat. Code
                                // 128 defers to the first event's cStat, where 135 reports success
                                // and any other value reports refusal. Any cStat other than 101 or
                                // 128 adds no text.
                                switch (Convert.ToInt32(RetConsultarNFCe.cStat))
                                {
                                    case 101: //Cancelamento de NF-e homologado
                                        sRet += ("A NFCe (" + row.Cells["chavefe"].Value.ToString() + ") foi cancelada. xMotivo: " + RetConsultarNFCe.xMotivo + "\n\r");
                                        break;
                                    case 128:
                                        if (RetConsultarNFCe.retEvento[0].infEvento.cStat == 135)
                                        {
                                            sRet = sRet + "A NFCe (" + row.Cells["chavefe"].Value.ToString() + ") foi cancelada. xMotivo: " + RetConsultarNFCe.retEvento[0].infEvento.xMotivo + "\n\r";
                                        }
                                        else
                                        {
                                            sRet = sRet + "A NFCe (" + row.Cells["chavefe"].Value.ToString() + ") não pode ser cancelada. xMotivo: " + RetConsultarNFCe.retEvento[0].infEvento.xMotivo + "\n\r";
                                        }
                                        break;
                                }
                            }
                            else
                            {
                                // Reached when the service call left no cancellation reply.
                                sRet += ("A NFCe (" + row.Cells["chavefe"].Value.ToString() + ") não foi possível cancelar.");
                            }
                        }
                    }
                }

                // The summary dialog appears only if at least one row produced text.
                if (sRet != "")
                    MessageBox.Show(sRet, "Cancelar NFCe(s)", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);

                return true;
            }
            catch (Exception)
            {
                // Text already gathered in sRet for earlier rows is discarded when an exception
                // reaches this point.
                MessageBox.Show("Atenção, não foi possível realizar o cancelamento da(s) NFCe(s)", "Cancelar NFCe(s)", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                return false;
            }
        }
    }
}
