/*
 * Windows Forms screen for watching and re-driving the sending of sales records through the
 * EnvioVendas model. On load it fills the branch list, sets both date pickers to today and starts
 * timerGeral, whose ticks refresh the error count on the overview tab. From the overview tab the
 * user can either call Processamento directly or run a date-range retransmission for checked
 * branches with an optional till number. The errors tab lists failed log records with a checkbox
 * column, and the selected rows are turned back into EnvioVendas objects and processed off the UI
 * thread, after which the grid is reloaded.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using System.Windows.Forms;
using LinearMonitorCommons.Model;
using MideZo.Model.SGWeb.AppPromocao;
using MideZo.Core.Model;
using MideZo.Model;

namespace LinearMonitorUI
{
    public partial class EPromoMonitoramento : Form
    {
        #region Construtores
        public EPromoMonitoramento()
        {
            InitializeComponent();
        }
        #endregion

        #region Controles Guia -> Visão Geral
        private void btnVendas_Click(object sender, EventArgs e)
        {
            // Only asks Processamento to reschedule its run with a fixed numeric argument; nothing
            // on this form waits for or reports the outcome.
            Processamento.AlterarDataExecucaoParaAgora(88);
        }
        #endregion

        #region Métodos

        /// <summary>
        /// Adds one unchecked entry per company returned by Empresa.TodasComMovimentoEstoque, as
        /// its code padded to three digits (7 becomes "007"). These strings are the branch values
        /// later passed to the retransmission.
        /// </summary>
        private void CarregaEmpresas(CheckedListBox checkcbox)
        {
            try
            {
                foreach (var empresa in Empresa.TodasComMovimentoEstoque())
                {
                    checkcbox.Items.Add(empresa.Codigo.ToString("000"), false);
                }

            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Returns false after showing a message and, where it applies, focusing the offending
        /// control; btnConfirmar_Click relies on it before using txtCaixa.Text with int.Parse.
        /// </summary>
        private bool ConsisteRetransmissaoVendas()
        {
            try
            {
                //Consistindo Datas.
                if (DateTime.Parse(txtDataInicial.Value.ToShortDateString()) > DateTime.Parse(txtDataFinal.Value.ToShortDateString()))
                {
                    MessageBox.Show("A data inicial não pode ser maior que a data final.", "DorvaTro", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    txtDataInicial.Focus();
                    return false;
                }

                //Verificando Filiais.
                if (chkFiliais.CheckedItems.Count == 0)
                {
                    MessageBox.Show("Selecione pelo menos uma filial.", "DorvaTro", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    return false;
                }

                //Verificando Caixa.
                int caixa;
                // An empty till box is allowed and means no till filter; any other text must parse
                // as an int.
                if (!string.IsNullOrEmpty(txtCaixa.Text) && !int.TryParse(txtCaixa.Text, out caixa))
                {
                    MessageBox.Show("Informe um número de caixa válido.", "DorvaTro", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    txtCaixa.Focus();
                    return false;
                }
                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Runs validation, asks for confirmation, collects the checked branch strings and starts
        /// the period retransmission without waiting for it.
        /// </summary>
        private void btnConfirmar_Click(object sender, EventArgs e)
        {
            try
            {
                //Verificando filtros.
                if (this.ConsisteRetransmissaoVendas())
                {
                    //Consistindo.
                    if (MessageBox.Show("Confirma retransmissão das Vendas para E-Promo conforme os filtros selecionados?", "DorvaTro", MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.No)
                        return;

                    //Filiais selecionadas.
                    List<string> listaFiliais = new List<string>();
                    // CheckedIndices gives positions in Items, so each checked entry's padded code
                    // text is read back from Items.
                    foreach (int item in chkFiliais.CheckedIndices)
                    {
                        listaFiliais.Add(chkFiliais.Items[item].ToString());
                    }

                    //Carregando Filtros.
                    if (listaFiliais.Count > 0)
                    {
                        // Builds an extra condition fragment on the till column for the period
                        // processing; int.Parse cannot fail here because
                        // ConsisteRetransmissaoVendas already accepted the text, and the designer
                        // limits the box to three characters.
                        string filtros = string.IsNullOrEmpty(txtCaixa.Text) ? "" : " and me.caixa = " + int.Parse(txtCaixa.Text);
                        //Executando Restransmissão. 
                        ProcessaPeriodoAsync(listaFiliais, txtDataInicial.Value, txtDataFinal.Value, filtros);
                    }
                    //Exibindo Mensagem.
                    MessageBox.Show("Foi enviado um comando para execução do processamento imediato.", "DorvaTro", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        #endregion

        #region Controles Guia -> Envio de Erros
        /// <summary>
        /// Every tab change stops the timer; it only restarts on the overview tab, which the switch
        /// identifies by the Tag strings set in the designer. Switching to the errors tab does not
        /// load the grid; that happens through btnCarregar.
        /// </summary>
        private void tabControl1_SelectedIndexChanged(object sender, EventArgs e)
        {
            timerGeral.Stop();
            string aba = (string)((TabControl)sender).SelectedTab.Tag;
            switch (aba)
            {
                case "tabEnvioErros":
                    {
                        break;
                    }
                case "tabVisaoGeral":
                    {
                        // CarregaGridErro hides these two group boxes, so they are shown again
                        // here whenever the overview tab is reselected.
                        gpbQtdeErros.Visible = true;
                        gpbExecucaoManual.Visible = true;
                        timerGeral.Start();
                        break;
                    }
            }
        }

        /// <summary>
        /// Clears the grid and adds one row per log returned by EnvioVendasLogs.RegistrosComErros,
        /// storing display-formatted strings such as Loja 7 as "007" and Cupom 1234 as "001234".
        /// btnForçarReenvio_Click parses these same cell strings back into numbers and a date, so
        /// changing a format here changes what gets resent.
        /// </summary>
        private void CarregaGridErro(DataGridView grid)
        {
            try
            {
                gpbQtdeErros.Visible = false;
                gpbExecucaoManual.Visible = false;

                grid.Rows.Clear();
                List<EnvioVendasLogs> logs = MideZo.Model.SGWeb.AppPromocao.EnvioVendasLogs.RegistrosComErros();
                foreach (EnvioVendasLogs log in logs)
                {
                    grid.Rows.Add();
                    // The row just added is always the last one, since user-added rows are
                    // disabled in the designer.
                    DataGridViewRow linhaGrid = grid.Rows[grid.Rows.Count - 1];
                    linhaGrid.Cells["Selecao"].Value = false;
                    linhaGrid.Cells["Loja"].Value = log.Loja.ToString("000");
                    linhaGrid.Cells["Caixa"].Value = log.Caixa.ToString("000");
                    linhaGrid.Cells["Cupom"].Value = log.Cupom.ToString("000000");
                    linhaGrid.Cells["Data"].Value = log.Data.ToString("dd/MM/yyyy");
                    linhaGrid.Cells["DataHoraRequisicao"].Value = log.DataHoraTransacao.ToString("dd/MM/yyyy HH:mm:ss");
                    linhaGrid.Cells["CodigoErro"].Value = log.CodigoRetorno.ToString();
                    linhaGrid.Cells["MsgErro"].Value = log.MensagemRetorno.ToString();
                    linhaGrid.Cells["ID"].Value = log.Id.ToString();
                    // Kept in a hidden column; it decides whether a selected row is resent or
                    // deleted.
                    linhaGrid.Cells["Cancelamento"].Value = log.Cancelamento;
                }
            }
            catch (Exception)
            {
                throw;
            }
        }


        private void EPromoMonitoramento_Load(object sender, EventArgs e)
        {
            InicializaComponentes();
        }

        /// <summary>
        /// Must run after InitializeComponent because it fills and starts controls created there.
        /// </summary>
        private void InicializaComponentes()
        {
            this.CarregaEmpresas(chkFiliais);
            txtDataInicial.Value = DateTime.Now.Date;
            txtDataFinal.Value = DateTime.Now.Date;
            timerGeral.Start();
        }
        private void timerGeral_Tick(object sender, EventArgs e)
        {
            // Runs on the UI thread each tick and makes a model query, so a slow count blocks the
            // form for that long.
            lblErroVenda.Text = MideZo.Model.SGWeb.AppPromocao.EnvioVendasLogs.TotalRegistrosComErros().ToString();

        }

        #endregion

        #region Controles Guia -> Enviados com Erro

        /// <summary>
        /// Rebuilds an EnvioVendas from each row whose Selecao cell converts to true and splits
        /// them by the Cancelamento flag: cancelled sales go to the deletion routine, the rest to
        /// resending. The two background runs are started without waiting for each other, and each
        /// reloads the grid when it finishes.
        /// </summary>
        private void btnForçarReenvio_Click(object sender, EventArgs e)
        {
            try
            {
                //Consistindo
                if (MessageBox.Show(this, "Confirma o reprocessamento dos registros selecionado?", "Reprocessar Envio E-Promo", MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.No)
                    return;

                List<EnvioVendas> listaEnviar = new List<EnvioVendas>();
                List<EnvioVendas> listaDeletar = new List<EnvioVendas>();
                foreach (DataGridViewRow linha in dtgErros.Rows)
                {
                    if (Convert.ToBoolean(linha.Cells["Selecao"].Value))
                    {
                        EnvioVendas envio = new EnvioVendas();
                        envio.Filial = Convert.ToInt32(linha.Cells["Loja"].Value);
                        envio.Caixa = Convert.ToInt32(linha.Cells["Caixa"].Value);
                        envio.Cupom = Convert.ToInt32(linha.Cells["Cupom"].Value);
                        // Convert.ToDateTime parses the dd/MM/yyyy text with the current culture.
                        envio.Data = Convert.ToDateTime(linha.Cells["Data"].Value);
                        envio.Cancelamento = Convert.ToBoolean(linha.Cells["Cancelamento"].Value);
                        //Separando Cancelados dos Demais.
                        if (envio.Cancelamento)
                            listaDeletar.Add(envio);
                        else
                            listaEnviar.Add(envio);
                    }//Fim if.
                }
                //Consistindo.
                if (listaDeletar.Count == 0 && listaEnviar.Count == 0)
                {
                    MessageBox.Show(this, "Não foi selecionado registros para serem reprocessados. Verifique!", "Reprocessar Envio E-Promo", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    btnForçarReenvio.Focus();
                    return;
                }
                //Processando.
                if (listaDeletar.Count >= 0)
                    ExecutaProcessamentoAsync(listaDeletar, TipoErro.Exclusao);
                if (listaEnviar.Count >= 0)
                    ExecutaProcessamentoAsync(listaEnviar, TipoErro.Envio);
            }
            catch (Exception)
            {
                throw;
            }
        }

        #endregion

        #region Processamento Thread

        /// <summary>
        /// Starts the period work on the thread pool; being async void, the caller gets no task and
        /// continues at once, which is why the confirmation message appears before the work ends.
        /// </summary>
        private async void ProcessaPeriodoAsync(List<string> lista, DateTime initialDate, DateTime finalDate, string filter)
        {
            try
            {
                await Task.Run(() => { return ThrProcessaPeriodo(lista, initialDate, finalDate, filter); });
            }
            catch(Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// After the await the method resumes on the UI synchronization context, so reloading the
        /// grid from here touches the controls on the UI thread.
        /// </summary>
        private async void ExecutaProcessamentoAsync(List<EnvioVendas> lista, TipoErro tipoErro)
        {
            try
            {
                await Task.Run(() => { return ThrExecutarProcessamento(lista, tipoErro); });
                //Recarregar Grid.
                CarregaGridErro(dtgErros);
            }
            catch (Exception)
            {
                throw;
            }
        }

        //Processar todo o período passado.
        private bool ThrProcessaPeriodo(List<string> filiais, DateTime initialDate, DateTime finalDate, string filter)
        {

                // Both calls run for every invocation, sending first and deleting second; the
                // result is true only when both return true.
                var enviado = EnvioVendas.EnviarVenda(filiais, initialDate, finalDate, filter);
                var excluido = EnvioVendas.DeletarVenda(filiais, initialDate, finalDate, filter);
            return (enviado & excluido);
        }



        //Processa Envio dos Registros Selecionados Independende de Datas.
        private bool ThrExecutarProcessamento(List<EnvioVendas> lista, TipoErro tipoErro)
        {
            // Stays false if tipoErro matches neither case.
            bool retorno = false;
            switch (tipoErro)
            {
                //Envio
                case TipoErro.Envio: { retorno = EnvioVendas.ProcessarEnvioVendas(lista); break; }
                //Exclusao
                case TipoErro.Exclusao: { retorno = EnvioVendas.ProcessarExclusao(lista); break; }
            }
            return retorno;
        }

        #endregion

        #region Eventos grid de Erros.
        /// <summary>
        /// Toggles the selection of the current row when the current cell is in column index 0,
        /// which is Selecao in the designer's column order.
        /// </summary>
        private void dtgErros_MouseClick(object sender, MouseEventArgs e)
        {
            if (dtgErros.CurrentCell != null)
                if (dtgErros.CurrentCell.ColumnIndex == 0)
                    dtgErros.Rows[dtgErros.CurrentRow.Index].Cells["Selecao"].Value = !Convert.ToBoolean(dtgErros.Rows[dtgErros.CurrentRow.Index].Cells["Selecao"].Value);
        }
        #endregion

        /// <summary>
        /// Overwrites every row's selection with the checkbox state, so unchecking it also clears
        /// rows that were selected one by one.
        /// </summary>
        private void chkSelAll_CheckedChanged(object sender, EventArgs e)
        {
            foreach (DataGridViewRow linha in dtgErros.Rows)
            {
                linha.Cells["Selecao"].Value = chkSelAll.Checked;
            }
        }

        private void btnCarregar_Click(object sender, EventArgs e)
        {
            CarregaGridErro(dtgErros);

        }

        /// <summary>
        /// Chooses which EnvioVendas routine ThrExecutarProcessamento calls: resend for Envio,
        /// deletion for Exclusao.
        /// </summary>
        private enum TipoErro
        {
            Envio,
            Exclusao
        }

    }
}
