/*
 * Backs part of the processing configuration form. It switches the permission combo between view
 * and edit states and copies the web service base URL to the clipboard. It turns server logging on
 * or off, with a retention period picked in a combo, and a timer appends new log entries to two
 * text boxes. The two log reads on each timer tick share the field ultimoIdLogServidor, passed by
 * ref, as their position.
 */
using Newtonsoft.Json;
using System;
using System.ComponentModel;
using System.Management;
using System.Security.Cryptography;
using System.Windows.Forms;
using DorveTo.Model.Seguranca;

namespace LinearMonitorUI
{
    public partial class ConfiguradorProcessamentos : Form
    {
        /// <summary>
        /// The combo is editable only in Alteracao, and the button caption then offers "Aplicar".
        /// In Inicio it offers "Alterar".
        /// </summary>
        private void AplicarMaquinaDeEstados(MaquinaEstadosPermissao estadoAtual)
        {
            this.cboPermissaoServico.Enabled = (estadoAtual == MaquinaEstadosPermissao.Alteracao);
            this.btnAplicarPermissao.Text = (estadoAtual == MaquinaEstadosPermissao.Alteracao ? "&Aplicar" : "&Alterar");
        }

        private void BtnCopiarUrl_Click(Object sender, EventArgs e)
        {
            try
            {
                if (!String.IsNullOrEmpty(this.txtBaseUrlWsLinear.Text))
                {
                    // Runs only when the URL box has text, so an empty box leaves the clipboard as
                    // it was.
                    Clipboard.Clear();
                    Clipboard.SetText(this.txtBaseUrlWsLinear.Text);
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        private void timerLogServidor_Tick(object sender, EventArgs e)
        {
            var logServidor = new LogServidor();
            // Each tick both calls take the same field by ref, so any value the Request call
            // writes is what the Response call receives, and the Response call's value carries
            // into the next tick.
            this.txtAntesExecucao.Text += logServidor.Todos("Request", ref this.ultimoIdLogServidor);
            this.txtAposExecucao.Text += logServidor.Todos("Response", ref this.ultimoIdLogServidor);
        }

        private void btnAtivarWsLinearLog_Click(Object sender, EventArgs e)
        {
            try
            {
                var logServidor = new LogServidor();
                // If IniciarLogServidor throws, the exception propagates and the status update
                // below is skipped.
                logServidor.IniciarLogServidor(DiasManterLogServidor());
                AtualizaStatusLogServidorWS(true);
            }
            catch
            {
                throw;
            }
        }

        private void btnDesativarWsLinearLog_Click(Object sender, EventArgs e)
        {
            try
            {
                var logServidor = new LogServidor();
                logServidor.FinalizarLogServidor();
                // As with activation, the status is set to off only after FinalizarLogServidor
                // returns without throwing.
                AtualizaStatusLogServidorWS(false);
            }
            catch
            {
                throw;
            }
        }

        private int DiasManterLogServidor()
        {
            try
            {
                // Maps the selected entry to days: the three-day entry gives 3, the seven-day
                // entry gives 7, and any other index, including -1 when nothing is selected, gives
                // 0.
                switch (cboSelecao.SelectedIndex)
                {
                    case (int)enuCboSelecao.Tres_Dias: return 3;
                    case (int)enuCboSelecao.Sete_Dias: return 7;
                    default: return 0;
                }
            }
            catch
            {
                throw;
            }
        }

        private void picAdicionarUsuario_Click_1(object sender, EventArgs e)
        {
        }

        private void picExcluirUsuario_Click_1(object sender, EventArgs e)
        {
        }

        private void picEditarUsuario_Click(object sender, EventArgs e)
        {
        }

        private void cboPeriodicidade_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Daily periodicity locks the interval box and forces it to "0"; other choices unlock
            // it but keep the current text.
            if (this.cboPeriodicidade.SelectedIndex == (int)MideZo.Core.Model.Periodicidade.Diaria)
            {
                this.txtIntervalo.Enabled = false;
                this.txtIntervalo.ReadOnly = true;
                this.txtIntervalo.Text = @"0";
            }
            else
            {
                this.txtIntervalo.Enabled = true;
                this.txtIntervalo.ReadOnly = false;
            }
        }

        protected override void Dispose(bool disposing)
        {
            // Owned components are released only on an explicit dispose.
            if (disposing && (this.components != null))
            {
                this.components.Dispose();
            }
            base.Dispose(disposing);
        }
    }
}
