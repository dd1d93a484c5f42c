/*
 * Handles two actions in the log filter area: opening the current month's API log folder, and
 * keeping the first entry of chkLogCFe exclusive with entries 1 to 4. The selection-change handler
 * and the double-click handler run the same rule.
 */
using System;
using System.Linq;
using System.Windows.Forms;
using System.Diagnostics;
using CydeRo.Model;
using GalnoNor;
using EvneNex;
using EvneNex.Model;
using EvneNex.DB;

namespace CydeRo
{
    public partial class FrmPainel : Form
    {

        /// <summary>
        /// The folder opens only when bPainelAPI is set; otherwise a warning tells the user to open
        /// it from the API server's panel.
        /// </summary>
        private void btnAbrirPastaLogsAPI_Click(object sender, EventArgs e)
        {
            if (bPainelAPI)
            {
                string CaminhoLogs = clsGeralBM.RetornaDiretorioBaseINI();
                // A base path containing DEBUG is used as it is; any other base gets the WSLINEAR
                // subfolder. Example: base D:\Sistema\ in March 2024 gives
                // D:\Sistema\WSLINEAR\Logs\2024\03\.
                if (!CaminhoLogs.ToUpper().Contains("DEBUG")) CaminhoLogs += "WSLINEAR\\";
                CaminhoLogs += "Logs\\" + DateTime.Now.Year.ToString("0000") + "\\" + DateTime.Now.Month.ToString("00") + "\\";
                Process.Start("Explorer", CaminhoLogs);
            }
            else MessageBox.Show("Para acessar a pasta LOGs do diretório da API, será necessário logar no Painel do DorvaTro do Servidor da API.", "Abrir Pasta LOGs API", MessageBoxButtons.OK, MessageBoxIcon.Warning);
        }

        /// <summary>
        /// Checking item 0 clears items 1 to 4, and checking any of items 1 to 4 clears item 0.
        /// Unchecking changes nothing else. SelectedIndex -1 or indexes above 4 match no case.
        /// </summary>
        private void chkLogCFe_SelectedIndexChanged(object sender, EventArgs e)
        {
            int itemsel = chkLogCFe.SelectedIndex;
            switch (itemsel)
            {
                case 0:
                    if (chkLogCFe.GetItemChecked(itemsel))
                    {
                        chkLogCFe.SetItemChecked(1, false);
                        chkLogCFe.SetItemChecked(2, false);
                        chkLogCFe.SetItemChecked(3, false);
                        chkLogCFe.SetItemChecked(4, false);
                    }
                    break;
                case 1:
                case 2:
                case 3:
                case 4:
                    itemsel = chkLogCFe.SelectedIndex;
                    if (chkLogCFe.GetItemChecked(itemsel))
                    {
                        if (chkLogCFe.GetItemChecked(0))
                        {
                            chkLogCFe.SetItemChecked(0, false);
                        }
                    }
                    break;
            }
        }

        /// <summary>
        /// Repeats the exclusivity rule of chkLogCFe_SelectedIndexChanged so the rule is also
        /// applied on a double-click.
        /// </summary>
        private void chkLogCFe_MouseDoubleClick(object sender, MouseEventArgs e)
        {
            int itemsel = chkLogCFe.SelectedIndex;
            switch (itemsel)
            {
                case 0:
                    if (chkLogCFe.GetItemChecked(itemsel))
                    {
                        chkLogCFe.SetItemChecked(1, false);
                        chkLogCFe.SetItemChecked(2, false);
                        chkLogCFe.SetItemChecked(3, false);
                        chkLogCFe.SetItemChecked(4, false);
                    }
                    break;
                case 1:
                case 2:
                case 3:
                case 4:
                    itemsel = chkLogCFe.SelectedIndex;
                    if (chkLogCFe.GetItemChecked(itemsel))
                    {
                        if (chkLogCFe.GetItemChecked(0))
                        {
                            chkLogCFe.SetItemChecked(0, false);
                        }
                    }
                    break;
            }
        }
    }
}
