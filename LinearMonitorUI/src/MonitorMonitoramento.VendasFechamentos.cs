/*
 * Handles the Scanntech tabs of a Windows Forms monitoring screen. It queues products, barcodes
 * and prices for integration through MySQL stored procedures, lists sales with and without errors,
 * lists daily closings with pending sales, requeues or retransmits them, and shows whether the
 * integration server is running. Changing tabs decides what is loaded, and selecting a closing row
 * builds a date, register and store filter, keeps it in _filtro and reloads the two closing sales
 * grids. Grid rows keep their model object in Tag, which the resend handler reads back. Each
 * action validates its inputs before asking for confirmation, and the long-running ones disable
 * the tabs and show the progress bar, restoring them in finally blocks.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Windows.Forms;
using MideZo.Model;
using System.Data;
using MideZo;
using LinearMonitorCommons.DB;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using EvneNex;
using MideZo.Model.Scanntech;
using System.Drawing;
using MonitorException = LinearMonitorCommons.MonitorException;
using Util = MideZo.Util;

namespace LinearMonitorUI
{
    public partial class MonitorMonitoramento : Form
    {
        //Método responsável por enviar para a fila de integração os produtos da Grid
        private void AdicionarProdutosNaFilaIntegracao(object sender, EventArgs e)
        {
            // Validates, asks for confirmation, then queues either the grid's products row by row
            // or every product of the checked branches. ConsisteIntegracao throws MonitorException
            // for bad input, and the first catch turns it into a message box. Because the
            // validation sits inside the try, the finally block also runs in that case and
            // restores the bar, cursor and tabs.
            try
            {
                ConsisteIntegracao();

                if (MessageBox.Show("Confirma a inserção dos registros na fila de integração Scanntech?", "DorvaTro", MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.No)
                    return;

                // The tabs are disabled and the form repainted before the work starts, because the
                // loop below runs on the UI thread.
                this.tabScanntech.Enabled = false;
                this.progressBar.Visible = true;
                Cursor.Current = Cursors.WaitCursor;
                this.Refresh();

                if (rdbProdutosSelecionados.Checked == true)
                {
                    // One progress step per grid row; the finally block resets the bar to zero, so
                    // each run starts from an empty bar.
                    progressBar.Maximum = gridProdutosIntegracao.Rows.Count;

                    // A single MySQL connection is shared by every stored procedure call for every
                    // row and is disposed when the loop ends.
                    using (IDbConnection connection = DBHelper.ConexaoBD(DBHelper.BancoConexao.Mysql))
                    {
                        foreach (DataGridViewRow row in gridProdutosIntegracao.Rows)
                        {
                            // Cells are read at the ColGridProdutoIntegracao positions. A null
                            // Descricao or Empresa cell makes ToString throw, which ends the loop
                            // through the rethrowing catch.
                            var codigoProduto = Convert.ToInt64(row.Cells[(int)ColGridProdutoIntegracao.Codigo].Value);
                            var descricaoProduto = row.Cells[(int)ColGridProdutoIntegracao.Descricao].Value.ToString();
                            // The Empresa cell holds branch codes separated by commas: "1,4,7"
                            // becomes {"1","4","7"}, and each is converted to an integer when
                            // prices are queued.
                            var empresas = row.Cells[(int)ColGridProdutoIntegracao.Empresa].Value.ToString().Split(Convert.ToChar(","));
                            // true makes ExecutarProcedures queue the product and barcode records
                            // as well. The price is passed as null because in this mode the price
                            // for each branch is looked up inside.
                            ExecutarProcedures(connection, true, codigoProduto, descricaoProduto, empresas, null);
                            progressBar.Value = progressBar.Value + 1;
                            this.Refresh();
                        }
                    }
                }
                else
                    IntegrarTodosProdutos();


                // Reached only when no exception was raised, whichever mode ran.
                MessageBox.Show("Registros para integração criados com sucesso!", "DorvaTro", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);

                //Força o reload do grid otimizando o tempo de resposta
                if (rdbProdutosSelecionados.Checked == true)
                {
                    // Only the selected-products mode resets its fields and grid here; the
                    // all-products mode leaves the form as it was.
                    LimparCamposProdutos();
                    ConfigurarGridProdutoIntegracao();
                }
            }
            catch (MonitorException ex)
            {
                MessageBox.Show(ex.Message, "DorvaTro", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
            }
            catch (Exception)
            {
                // Any other exception is rethrown unchanged, and the finally block still restores
                // the form as it leaves.
                throw;
            }
            finally
            {
                // Runs on success, after a validation message and on a rethrown error alike, so
                // the tabs are re-enabled in each of these cases.
                this.progressBar.Value = 0;
                this.progressBar.Visible = false;
                Cursor.Current = Cursors.Default;

                this.tabScanntech.Enabled = true;
            }
        }

        //Método responsável em validar os dados informados para a integração
        private void ConsisteIntegracao()
        {
            // The checks run in a fixed order and stop at the first failure, focusing the related
            // control before throwing the MonitorException that the caller shows. The branch list
            // is required only in all-products mode, because selected rows carry their own branch
            // codes in the grid.
            if (chkEmpresas.CheckedItems.Count == 0 && rdbProdutosTodos.Checked)
            {
                chkEmpresas.Focus();
                throw new MonitorException("É necessário selecionar para quais filiais o produto será integrado.");
            }

            if (rdbProdutosSelecionados.Checked && gridProdutosIntegracao.Rows.Count == 0)
            {
                rdbProdutosSelecionados.Focus();
                throw new MonitorException("Não há produtos selecionados para integração.");
            }

            // At least one of the three data kinds must be ticked, in either mode.
            if (!chkCodigoBarras.Checked && !chkPrecos.Checked && !chkProdutos.Checked)
            {
                chkCodigoBarras.Focus();
                throw new MonitorException("É necessário informar quais dados serão integrados (Produto, Código de Baras, Preços)");
            }
        }

        //Método responsável por integrar todos os produtos nas filiais selecionadas
        private void IntegrarTodosProdutos()
        {
            try
            {
                // contador counts the branches processed so far. It drives both the progress bar
                // and the choice between the full call and the price-only call.
                int contador = 0;
                progressBar.Maximum = chkEmpresas.CheckedItems.Count;

                // CheckedIndices yields the positions of the ticked items in list order. Each
                // item's text must be a numeric branch code for Convert.ToInt32 to succeed.
                foreach (int indexEmpresa in chkEmpresas.CheckedIndices)
                {
                    int idEmpresa = Convert.ToInt32(chkEmpresas.Items[indexEmpresa]);
                    // The three check boxes become the 1 or 0 numeric arguments of the procedure.
                    int produtos = chkProdutos.Checked ? 1 : 0;
                    int codigoBarras = chkCodigoBarras.Checked ? 1 : 0;
                    int precos = chkPrecos.Checked ? 1 : 0;

                    // Only the first checked branch gets the call with all three flags. Every
                    // later branch is called only when prices are ticked, and then with the
                    // product and barcode flags forced to 0. With branches 1, 3 and 5 ticked and
                    // products plus prices chosen, the calls are (1,1,0,1), (3,0,0,1) and
                    // (5,0,0,1); with prices unticked, only branch 1 is called.
                    if (contador == 0)
                        BaseModel.ExecutaQuery(string.Format("call scanntech_sp_manutencao({0},{1},{2},{3}) ", idEmpresa, produtos, codigoBarras, precos));
                    else if (chkPrecos.Checked)
                        BaseModel.ExecutaQuery(string.Format("call scanntech_sp_manutencao({0},0,0,1) ", idEmpresa));

                    // The bar's maximum equals the number of ticked branches, so the bar reaches
                    // it on the last branch even when that branch makes no call.
                    progressBar.Value = contador + 1;
                    this.Refresh();
                    contador++;
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        //Método que efetiva a chamada das Stoted Procedures
        private void ExecutarProcedures(IDbConnection connection, bool registraProdutoEBarra, long codigoProduto, string descricaoProduto, string[] empresas, decimal? precoVenda)
        {
            try
            {
                // Product and barcode records take no branch argument, so they are queued once per
                // product, before the prices for each branch.
                if (registraProdutoEBarra)
                {
                    if (chkProdutos.Checked == true)
                        BaseModel.ExecutaQuery(string.Format("call scanntech_sp_produto({0}, {1}, '{2}');", "'insert'", codigoProduto, (descricaoProduto ?? string.Empty).Replace("\\", "\\\\").Replace("'", "''")), connection);

                    if (chkCodigoBarras.Checked == true)
                        BaseModel.ExecutaQuery(string.Format("call scanntech_sp_produto_codigobarra({0}, {1}, null);", "'insert'", codigoProduto), connection);
                }

                if (chkPrecos.Checked == true)
                {
                    // In selected-products mode, each branch from the grid gets its own price from
                    // Produto.RecuperarPrecoVenda, passed through Util.FormataValorDecimal with 3.
                    // This overwrites the precoVenda argument.
                    if (rdbProdutosSelecionados.Checked)
                    {
                        foreach (var item in empresas)
                        {
                            int idEmpresa = Convert.ToInt32(item);
                            precoVenda = Util.FormataValorDecimal(Produto.RecuperarPrecoVenda(codigoProduto, idEmpresa), 3);
                            // The SQL text takes the price with a dot decimal whatever the machine's
                            // culture: 1234,567 on a pt-BR machine is written 1234.567.
                            BaseModel.ExecutaQuery(string.Format("call scanntech_sp_produto_preco({0}, {1}, {2}, null);", codigoProduto, idEmpresa, Convert.ToString(precoVenda, CultureInfo.InvariantCulture)), connection);
                        }
                    }
                    else
                        BaseModel.ExecutaQuery(string.Format("call scanntech_sp_produto_preco({0}, {1}, {2}, null);", codigoProduto, empresas[0], Convert.ToString(precoVenda, CultureInfo.InvariantCulture)), connection);
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        //Método responsável em carregar as vendas com erro enviadas no grid
        private void CarregaVendas(DataGridView grid, string filtros, ScanntechVenda.Situacoes situacao)
        {
            try
            {
                // The columns are rebuilt and the rows cleared on every load, which also drops any
                // checkbox marks from the previous load.
                ConfigurarGridVendaErros(grid, situacao);
                // filtros is passed through as text: an empty string for the sales tab, and a
                // condition on date, register and store for the daily-closing grids.
                var listaVendaErros = ScanntechVenda.PorSituacao(situacao, filtros);
                foreach (var venda in listaVendaErros)
                {
                    grid.Rows.Add();
                    // The row just added is the last one, because AllowUserToAddRows is false and
                    // no new-row placeholder follows it.
                    DataGridViewRow row = grid.Rows[grid.Rows.Count - 1];

                    row.Cells[(int)ColGridVendaErro.Cupom].Value = venda.NumeroCupom;
                    row.Cells[(int)ColGridVendaErro.DataVenda].Value = venda.DataVenda;
                    row.Cells[(int)ColGridVendaErro.Caixa].Value = venda.Caixa;
                    row.Cells[(int)ColGridVendaErro.Empresa].Value = venda.Loja;
                    // Cancelamento is shown as SIM or NÃO text rather than as a checkbox.
                    row.Cells[(int)ColGridVendaErro.Cancelamento].Value = venda.Cancelamento ? "SIM" : "NÃO";
                    row.Cells[(int)ColGridVendaErro.MessageErro].Value = venda.MessageErro;
                    // The ScanntechVenda object is kept in the row's Tag, and
                    // btnVendaErroReenviar_Click reads it back to clear the error of each marked
                    // sale.
                    row.Tag = venda;
                }

                // Only gridVendaErros updates its own label; any other grid writes
                // lblQtdeVendasFechamento. When a closing is selected, the pending-sales load runs
                // second, so its count is the one left on that label.
                if (grid == gridVendaErros)
                    lblQtdeVendasErros.Text = string.Format("Quantidade de Vendas: {0}", listaVendaErros.Count);
                else
                    lblQtdeVendasFechamento.Text = string.Format("Quantidade de Vendas: {0}", listaVendaErros.Count);
            }
            catch (Exception)
            {
                throw;
            }
        }

        //Configura o grid exibido na Scanntech - Vendas com Erros
        private void ConfigurarGridVendaErros(DataGridView grid, ScanntechVenda.Situacoes situacao)
        {
            try
            {

                // Clearing columns and rows first lets the same method serve every reload and both
                // sales grids.
                grid.Columns.Clear();
                grid.Rows.Clear();

                grid.BackgroundColor = Color.White;
                grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect;
                grid.EnableHeadersVisualStyles = true;
                grid.RowHeadersWidth = 20;
                // The grid itself is editable only so the Sel checkbox column can be ticked; every
                // text column below is set read-only. RowHeadersVisible is assigned twice, and the
                // later value, false, is the one that holds.
                grid.ReadOnly = false;
                grid.AllowUserToOrderColumns = false;
                grid.AllowUserToResizeRows = false;
                grid.RowHeadersVisible = true;
                grid.BorderStyle = BorderStyle.None;

                grid.CellBorderStyle = DataGridViewCellBorderStyle.Single;
                grid.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.Single;

                grid.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None;
                grid.RowTemplate.MinimumHeight = 25;
                grid.AllowUserToAddRows = false;
                grid.MultiSelect = false;
                grid.RowHeadersVisible = false;

                // The column order here must match the ColGridVendaErro positions used to fill and
                // read cells, with Sel first.
                DataGridViewCheckBoxColumn Col0 = new DataGridViewCheckBoxColumn();
                Col0.HeaderText = "Sel";
                Col0.Width = 30;

                DataGridViewTextBoxColumn Col1 = new DataGridViewTextBoxColumn();
                Col1.HeaderText = "Cupom";
                Col1.Width = 60;
                Col1.ReadOnly = true;

                DataGridViewTextBoxColumn Col2 = new DataGridViewTextBoxColumn();
                Col2.HeaderText = "Data Venda";
                Col2.Width = 80;
                Col2.ReadOnly = true;

                DataGridViewTextBoxColumn Col3 = new DataGridViewTextBoxColumn();
                Col3.HeaderText = "Caixa";
                Col3.Width = 40;
                Col3.ReadOnly = true;

                DataGridViewTextBoxColumn Col4 = new DataGridViewTextBoxColumn();
                Col4.HeaderText = "Loja";
                Col4.ReadOnly = true;
                Col4.Width = 40;

                DataGridViewTextBoxColumn Col5 = new DataGridViewTextBoxColumn();
                Col5.HeaderText = "Cancelamento";
                Col5.ReadOnly = true;

                DataGridViewTextBoxColumn Col6 = new DataGridViewTextBoxColumn();
                Col6.HeaderText = "Mensagem";
                Col6.ReadOnly = true;
                Col6.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill;
                // The message column is shown only for the error situation. For SemErros its cells
                // are still filled but stay hidden.
                Col6.Visible = situacao == ScanntechVenda.Situacoes.ComErros;

                grid.Columns.AddRange(new DataGridViewColumn[] { Col0, Col1, Col2, Col3, Col4, Col5, Col6 });
            }
            catch (Exception)
            {
                throw;
            }
        }

        //Método responsável por ativar os modos de seleção dos grids
        private void btnVendaErroSelecao_Click(object sender, EventArgs e)
        {
            Button control = (Button)sender;
            // The point (0, button height) in the button's own coordinates is its bottom-left
            // corner. Converted to screen coordinates, it opens the menu just below the button.
            Point menuLocation = new Point(0, control.Height);
            menuLocation = control.PointToScreen(menuLocation);
            this.menuStripVenda.Show(menuLocation);
        }

        //Método responsavel em marcar ou desmarcar todos os registros da grid
        private void mnuVendaErroSelecao_Click(object sender, EventArgs e)
        {
            // The target grid is chosen from the selected tab's Tag, so one menu serves both the
            // sales tab and the daily-closing tab. Any tab other than tabFechamentoDiario falls
            // back to gridVendaErros.
            ToolStripMenuItem itemClick = (ToolStripMenuItem)sender;
            DataGridView grid = null;
            string _tag = (string)this.tabScanntech.SelectedTab.Tag;

            if (_tag == "tabFechamentoDiario")
                grid = gridVendasErroFechamentoDiario;
            else
                grid = gridVendaErros;

            // Marks every row when the clicked item is mnuVendaErroMarcarTodos, and unmarks every
            // row for any other item of the menu.
            this.Selecao(grid, (int)ColGridVendaErro.Selecionar, itemClick.Name == nameof(mnuVendaErroMarcarTodos));
        }

        //Método ativado quando se troca de linha selecionado
        private void gridVendaErros_SelectionChanged(object sender, EventArgs e)
        {
            // Shared by both error grids; sender decides which pair of text boxes receives the
            // parsed message.
            DataGridView grid = (DataGridView)sender;

            if (grid.CurrentRow != null && grid.CurrentRow.Cells[(int)ColGridVendaErro.MessageErro].Value != null)
            {
                string stringErro = grid.CurrentRow.Cells[(int)ColGridVendaErro.MessageErro].Value.ToString();
                // The message is split at the first occurrence of JSON. The part before goes to
                // the server description, and the part after the four letters plus one more
                // character goes to the JSON box. "Erro 400 JSON:{...}" gives "Erro 400 " and
                // "{...}". Messages without JSON leave both boxes with their previous text.
                if (stringErro.IndexOf("JSON") > -1)
                {
                    if (grid == gridVendasErroFechamentoDiario)
                    {
                        txtVendaErroDescricaoServidorFechamento.Text = stringErro.Substring(0, stringErro.IndexOf("JSON"));
                        txtVendaErroJsonEnvioFechamento.Text = stringErro.Substring(stringErro.IndexOf("JSON") + 5);
                    }
                    else
                    {
                        txtVendaErroDescricaoServidor.Text = stringErro.Substring(0, stringErro.IndexOf("JSON"));
                        txtVendaErroJsonEnvio.Text = stringErro.Substring(stringErro.IndexOf("JSON") + 5);
                    }
                }
            }

            // The toolbar record count is refreshed only once a grid has been recorded in
            // _gridSelecionado.
            if (_gridSelecionado == null)
                return;
            else
                this._gridSelecionado.ContarRegistroGrid(toolContagem);
        }

        //Método responsável em reenviar as vendas com erro para reintegração
        private void btnVendaErroReenviar_Click(object sender, EventArgs e)
        {
            DataGridView grid = null;
            try
            {
                // One handler serves two buttons; any sender other than btnVendaErroReenviar means
                // the daily-closing error grid.
                if ((Button)sender == btnVendaErroReenviar)
                    grid = gridVendaErros;
                else
                    grid = gridVendasErroFechamentoDiario;

                // An empty grid, or one with no marks, shows the warning and changes nothing.
                if (!PossuiMarcado(grid, (int)ColGridVendaErro.Selecionar))
                {
                    MessageBox.Show("É necessario selecionar o Registro no Grid.", "DorvaTro", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                    return;
                }

                if (MessageBox.Show("Confirma reenvio das vendas selecionadas?", "DorvaTro", MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.No)
                    return;

                Cursor.Current = Cursors.WaitCursor;

                foreach (DataGridViewRow row in grid.Rows)
                {
                    // Only ticked rows are touched. LimparErro with TipoErros.EnvioVendas is
                    // applied to the sale kept in the row's Tag, and the reload below then
                    // rebuilds the grid by querying the sales again.
                    if (Convert.ToBoolean(row.Cells[(int)ColGridVendaErro.Selecionar].Value) == true)
                    {
                        ScanntechVenda venda = ((ScanntechVenda)row.Tag);
                        venda.LimparErro(ScanntechVenda.TipoErros.EnvioVendas);
                    }
                }

                // Reloads the same grid with the error situation: the sales grid with no filter, the
                // daily-closing grid with the selected closing's filter, as selecting it does.
                if (grid == gridVendaErros)
                    CarregaVendas(grid, string.Empty, ScanntechVenda.Situacoes.ComErros);
                else
                    gridFechamentoDiarioErro_SelectionChanged(gridFechamentoDiarioErro, EventArgs.Empty);
                // Shown only after the reload has finished without an exception.
                MessageBox.Show("As vendas foram adicionadas na Fila de Integração.", "DorvaTro", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                // The cursor is restored on every exit path, including the early returns above.
                Cursor.Current = Cursors.Default;
            }
        }

        //Método responsável em carregar os fechamentos diários com erros
        private void CarregaFechamentoDiarioComErro()
        {
            try
            {
                // The grid is rebuilt before loading, and the branch list on the retransmission
                // tab is filled in the same pass, so opening the daily-closing tab prepares both.
                ConfigurarGridFechamentoDiarioErros();
                this.ConfigurarAbaRetransmitirVendas();
                // FechamentosComPendencias is called with 0. Each returned closing becomes one
                // row, with its object kept in Tag.
                var listaFechamentoErros = ScanntechVendaLog.FechamentosComPendencias(0);
                foreach (var fechamento in listaFechamentoErros)
                {
                    gridFechamentoDiarioErro.Rows.Add();
                    DataGridViewRow row = gridFechamentoDiarioErro.Rows[gridFechamentoDiarioErro.Rows.Count - 1];
                    // The date is written as dd/MM/yyyy text.
                    // gridFechamentoDiarioErro_SelectionChanged parses it back with the same
                    // pattern and culture, so the day is read first on any machine.
                    row.Cells[(int)ColGridFechamentoDiarioErro.DataVenda].Value = fechamento.Data.ToString("dd/MM/yyyy");
                    row.Cells[(int)ColGridFechamentoDiarioErro.Caixa].Value = fechamento.Caixa;
                    // The store code is padded to three digits, so 7 becomes "007".
                    // gridFechamentoDiarioErro_SelectionChanged reads this text back, both as the
                    // store filter and inside the log table name.
                    row.Cells[(int)ColGridFechamentoDiarioErro.Empresa].Value = fechamento.EmpresaCodigo.ToString("000");
                    row.Cells[(int)ColGridFechamentoDiarioErro.QtdeVendasTransmitidas].Value = fechamento.QtdeVendasTransmitidas;
                    row.Cells[(int)ColGridFechamentoDiarioErro.QtdeVendasPendentes].Value = fechamento.QtdeVendasPendentes;
                    row.Cells[(int)ColGridFechamentoDiarioErro.QtdeVendasErros].Value = fechamento.QtdeVendasErros;
                    row.Tag = fechamento;
                }

                // The closing count goes to lblQtdeVendasErros, the same label the sales tab uses
                // for its sale count.
                lblQtdeVendasErros.Text = string.Format("Quantidade de Fechamentos Diários: {0}", listaFechamentoErros.Count);
            }
            catch (Exception)
            {
                throw;
            }
        }

        //Método responsável em carregar dados na aba Restrasmitir de Vendas 
        private void ConfigurarAbaRetransmitirVendas()
        {
            try
            {
                CarregaEmpresas(chkFiliais);
            }
            catch (Exception)
            {
                throw;
            }
        }

        //Configura o grid exibido na Scanntech - Fechamento Diario com Erro
        private void ConfigurarGridFechamentoDiarioErros()
        {
            try
            {
                // Same settings as ConfigurarGridVendaErros, but with count columns in place of
                // the message column.
                gridFechamentoDiarioErro.Columns.Clear();
                gridFechamentoDiarioErro.Rows.Clear();

                gridFechamentoDiarioErro.BackgroundColor = Color.White;
                gridFechamentoDiarioErro.SelectionMode = DataGridViewSelectionMode.FullRowSelect;
                gridFechamentoDiarioErro.EnableHeadersVisualStyles = true;
                gridFechamentoDiarioErro.RowHeadersWidth = 20;
                gridFechamentoDiarioErro.ReadOnly = false;
                gridFechamentoDiarioErro.AllowUserToOrderColumns = false;
                gridFechamentoDiarioErro.AllowUserToResizeRows = false;
                gridFechamentoDiarioErro.RowHeadersVisible = true;
                gridFechamentoDiarioErro.BorderStyle = BorderStyle.None;

                gridFechamentoDiarioErro.CellBorderStyle = DataGridViewCellBorderStyle.Single;
                gridFechamentoDiarioErro.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.Single;

                gridFechamentoDiarioErro.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None;
                gridFechamentoDiarioErro.RowTemplate.MinimumHeight = 25;
                gridFechamentoDiarioErro.AllowUserToAddRows = false;
                gridFechamentoDiarioErro.MultiSelect = false;
                gridFechamentoDiarioErro.RowHeadersVisible = false;

                DataGridViewCheckBoxColumn Col0 = new DataGridViewCheckBoxColumn();
                Col0.HeaderText = "Sel";
                Col0.Width = 30;
                // The Sel checkbox column is created but hidden, so it still occupies position 0,
                // with Data Venda next.
                Col0.Visible = false;

                DataGridViewTextBoxColumn Col1 = new DataGridViewTextBoxColumn();
                Col1.HeaderText = "Data Venda";
                Col1.Width = 80;
                Col1.ReadOnly = true;

                DataGridViewTextBoxColumn Col2 = new DataGridViewTextBoxColumn();
                Col2.HeaderText = "Caixa";
                Col2.Width = 45;
                Col2.ReadOnly = true;

                DataGridViewTextBoxColumn Col3 = new DataGridViewTextBoxColumn();
                Col3.HeaderText = "Loja";
                Col3.ReadOnly = true;
                Col3.Width = 40;

                DataGridViewTextBoxColumn Col4 = new DataGridViewTextBoxColumn();
                Col4.HeaderText = "Vendas Transmitidas";
                Col4.ReadOnly = true;
                Col4.Width = 80;

                DataGridViewTextBoxColumn Col5 = new DataGridViewTextBoxColumn();
                Col5.HeaderText = "Vendas Pendentes";
                Col5.ReadOnly = true;
                Col5.Width = 80;

                DataGridViewTextBoxColumn Col6 = new DataGridViewTextBoxColumn();
                Col6.HeaderText = "Vendas Com Erros";
                Col6.ReadOnly = true;
                Col6.Width = 80;

                gridFechamentoDiarioErro.Columns.AddRange(new DataGridViewColumn[] { Col0, Col1, Col2, Col3, Col4, Col5, Col6 });
            }
            catch (Exception)
            {
                throw;
            }
        }

        //Método responsável por marcar ou desmarcar todos os registros do grid
        private void Selecao(DataGridView grid, int col, bool marcar)
        {
            // Writes the flag into cell col of every row; with marcar false, every mark is
            // removed.
            foreach (DataGridViewRow row in grid.Rows)
            {
                row.Cells[col].Value = marcar;
            }
        }

        //Método responsável em verificar se o grid possui algum registro marcado
        private Boolean PossuiMarcado(DataGridView grid, int col)
        {
            // Looks at the first cell of each row and returns true at the first one that converts
            // to true. A null cell converts to false, so an untouched checkbox counts as unmarked.
            Boolean marcado = false;
            foreach (DataGridViewRow row in grid.Rows)
            {
                if (Convert.ToBoolean(row.Cells[0].Value) == true)
                    return true;

            }

            return marcado;
        }

        //Método responsável em fechar a janela
        private void btnFechar_Click(object sender, EventArgs e)
        {
            // Disposes the form, which removes its window and releases its controls.
            Dispose();
        }

        //Método executado quando se troca de aba seleciona na tela
        private void tabScanntech_SelectedIndexChanged(object sender, EventArgs e)
        {
            try
            {
                // The timer is switched off on every tab change and switched on again only for
                // tabMonitoramento, so the periodic refresh stops as soon as another tab is
                // chosen.
                this.tmMonitoramento.Enabled = false;
                // The case is picked from the Tag string of the newly selected tab; tags with no
                // case load nothing.
                switch ((string)((TabControl)sender).SelectedTab.Tag)
                {
                    case "tabProduto":
                        this.CarregaProdutosErros();
                        break;
                    case "tabVendas":
                        this.CarregaVendas(this.gridVendaErros, string.Empty, ScanntechVenda.Situacoes.ComErros);
                        break;
                    case "tabFechamentoDiario":
                        this.CarregaFechamentoDiarioComErro();
                        break;
                    case "tabGeral":
                        this.AtualizaTelaGeral();
                        break;
                    case "tabMonitoramento":
                        this.tmMonitoramento.Enabled = true;
                        this.AtualizaMonitoramento();
                        break;
                    default:
                        break;
                }
            }
            catch (Exception)
            {
                throw;
            }
        }
        
        private void AtualizaMonitoramento()
        {
            // Server status is checked before the monitoring grid is reloaded. This pair runs from
            // the tab change, the refresh button and each timer tick.
            VerificarStatusServidorScanntech();
            CarregaGridMonitoramento();
        }

        private void panel5_Paint(object sender, PaintEventArgs e)
        {

        }

        private void txtCodigoProduto_TextChanged(object sender, EventArgs e)
        {

        }

        private void button1_Click(object sender, EventArgs e)
        {
            BaseModel.ExecutaQuery("call scanntech_sp_produto(\"insert\", 32829, 'Produto teste'); ");
        }

        //Método ativado quando se troca de linha selecionado
        private void gridFechamentoDiarioErro_SelectionChanged(object sender, EventArgs e)
        {
            try
            {
                // The filter is cleared first, so with no current row or an empty date cell,
                // _filtro stays null and no grid is reloaded.
                this._filtro = null;

                if (gridFechamentoDiarioErro.CurrentRow != null && gridFechamentoDiarioErro.CurrentRow.Cells[(int)ColGridFechamentoDiarioErro.DataVenda].Value != null)
                {
                    DateTime data = DateTime.ParseExact((string)gridFechamentoDiarioErro.CurrentRow.Cells[(int)ColGridFechamentoDiarioErro.DataVenda].Value, "dd/MM/yyyy", CultureInfo.CurrentCulture);
                    // The casts require both cells to hold strings; the Empresa cell holds the
                    // "000"-formatted text written on load.
                    string caixa = (string)gridFechamentoDiarioErro.CurrentRow.Cells[(int)ColGridFechamentoDiarioErro.Caixa].Value;
                    string loja = (string)gridFechamentoDiarioErro.CurrentRow.Cells[(int)ColGridFechamentoDiarioErro.Empresa].Value;

                    // Tabela joins "log", the store text, "venda" and the date as MMyy (two-digit
                    // month, then two-digit year). With store "007" it starts with "log007venda",
                    // followed by those four digits.
                    this._filtro = new MideZo.Model.Filtros() { Data = data, Caixa = caixa, Loja = loja, Tabela = "log" + loja + "venda" + data.ToString("MMyy") };
                    // The same date, register and store go into a condition, with the date in
                    // MySQL format and each value in single quotes. Both sales grids below are
                    // loaded with it: errors first, pending sales second.
                    string comandoSql = string.Format("data = '{0}' and caixa = '{1}' and loja = '{2}'", Helper.FormataData(data, LinearMonitorCommons.DataFormato.MysqlData), caixa, loja);
                    CarregaVendas(gridVendasErroFechamentoDiario, comandoSql, ScanntechVenda.Situacoes.ComErros);
                    CarregaVendas(gridVendasPendentesFechamentoDiario, comandoSql, ScanntechVenda.Situacoes.SemErros);
                    // CarregaTodasVendas runs after _filtro has been assigned for this row.
                    CarregaTodasVendas();

                    if (this._gridSelecionado != null)
                        this._gridSelecionado.ContarRegistroGrid(toolContagem);
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        //Método responsável em validar o Caixa permitindo somente números na sua digitação
        private void txtCaixa_KeyPress(object sender, KeyPressEventArgs e)
        {
            int result;
            // A typed character is accepted only if it parses as an integer, meaning a single
            // digit, or if it is Backspace. Anything else is marked handled, so the text box
            // discards it.
            if (!Int32.TryParse(e.KeyChar.ToString(), out result))
            {
                if (e.KeyChar != (char)Keys.Back)
                {
                    e.Handled = true;
                }
            }
        }

        //Método responsável por Retransmitir os Fechamentos de venda Selecionados na grid
        private void txtRetransmitirVendas_Click(object sender, EventArgs e)
        {
            try
            {
                // Nothing is sent unless validation passes and the user confirms.
                if (ConsisteRetransmissaoVendas())
                {
                    if (MessageBox.Show("Confirma retransmissão dos fechamentos conforme os filtros selecionados?", "DorvaTro", MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.No)
                        return;

                    // The checked branches are passed as their item text, in list order.
                    var listaFiliais = new List<string>();
                    foreach (var indexFilial in chkFiliais.CheckedIndices)
                    {
                        listaFiliais.Add(chkFiliais.Items[Convert.ToInt32(indexFilial)].ToString());
                    }

                    // The register text is passed as shown in the field, which txtCaixa_Leave pads
                    // to three digits, or empty when the field is left blank.
                    ScanntechVendaLog.RetransmitirFechamentos(this.txtDataInicial.Value, this.txtDataFinal.Value, listaFiliais, this.txtCaixa.Text, true);
                    MessageBox.Show("Os fechamentos foram adicionadas na Fila de Integração.", "DorvaTro", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        //Método responsável em consistis os dados nescssários para a Reitrnasmissão de Vendas
        private bool ConsisteRetransmissaoVendas()
        {
            try
            {
                // Both dates go through ToShortDateString and back through DateTime.Parse in the
                // current culture, which drops the time of day. Only calendar days are compared,
                // so a start and end on the same day pass whatever their times.
                if (DateTime.Parse(this.txtDataInicial.Value.ToShortDateString()) > DateTime.Parse(this.txtDataFinal.Value.ToShortDateString()))
                {
                    MessageBox.Show("A data inicial não pode ser maior que a data final.", "DorvaTro", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    this.txtDataInicial.Focus();
                    return false;
                }

                // At least one branch must be ticked; unlike the date check, this one does not
                // move the focus.
                if (chkFiliais.CheckedItems.Count == 0)
                {
                    MessageBox.Show("Selecione pelo menos uma filial.", "DorvaTro", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    return false;
                }

                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        //Método ativado quando se digita algo no campo Caixa
        private void txtCaixa_TextChanged(object sender, EventArgs e)
        {

        }

        //Método responsável em formatar o campo Caixa com três dígitos
        private void txtCaixa_Leave(object sender, EventArgs e)
        {
            // A blank field is left blank. Otherwise the number is padded with leading zeros to at
            // least three digits: "5" becomes "005", "0012" becomes "012" and "1234" stays "1234".
            if (txtCaixa.Text != "")
            {
                int caixa = int.Parse(txtCaixa.Text);
                txtCaixa.Text = string.Format("{0:000}", caixa);
            }
        }

        //Método responsável em reenviar as vendas de acordo com as datas informadas
        private void btnEnviarVendas_Click(object sender, EventArgs e)
        {
            try
            {
                // A failed validation returns early, but the finally block still runs and resets
                // the form through HabilitaCamposEnviarVendas(true).
                if (!ConsisteCamposEnvioVendas())
                    return;

                // The explanatory label turns red before the confirmation dialog that asks the
                // user to read it. The finally block sets it back to black.
                lblInformativoVendas.ForeColor = Color.Red;
                if (MessageBox.Show("Confirma a execução do reenvio de vendas?" + "\n\n" + "ATENÇÃO!!!" + "\n" + "É importante fazer a leitura do texto em vermelho que explica esta funcionalidade.", "Linear Monitor", MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
                {
                    this.HabilitaCamposEnviarVendas(false);

                    // ReenviarVendas runs on the UI thread while the form is locked. The full bar
                    // and success message appear only when it returns true; a false result ends
                    // with no message.
                    if (ScanntechVenda.ReenviarVendas(this.txtDataEnvioVendasDe.Value, this.txtDataEnvioVendasAte.Value))
                    {
                        this.progressBar.Value = 100;
                        MessageBox.Show("Processamento concluído com sucesso!", "Linear Monitor", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    }
                }
            }
            catch (ScanntechVendasException ex)
            {
                // Only ScanntechVendasException is turned into a message box; other exceptions
                // propagate after the finally block has re-enabled the form.
                MessageBox.Show(ex.Message, "Linear Monitor - Validação", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
            }
            finally
            {
                this.HabilitaCamposEnviarVendas(true);
            }
        }

        //Método responsável em habilitar ou desabilitar campos da tela
        private void HabilitaCamposEnviarVendas(bool status)
        {
            // false means busy: the bar is shown at 50, the tabs and Close button are disabled and
            // the label turns red. true reverses all of this and zeros the bar. Refresh repaints
            // at once, because the work that follows blocks the UI thread.
            this.progressBar.Visible = !status;
            this.progressBar.Value = !status ? 50 : 0;
            this.tabScanntech.Enabled = status;
            this.btnFechar.Enabled = status;
            this.lblInformativoVendas.ForeColor = !status ? Color.Red : Color.Black;
            this.Refresh();
        }

        //Método responsável por validar os campos da tela resposável em enviar vendas para a Scanntech
        private bool ConsisteCamposEnvioVendas()
        {
            // The limit in days is read from a new ScanntechConfig on every validation.
            int limiteEnvioVendas = new ScanntechConfig().LimiteDiasEnvio;
            if (this.txtDataEnvioVendasDe.Value.Date > this.txtDataEnvioVendasAte.Value.Date)
            {
                MessageBox.Show("A data inicial do envio não pode ser maior que a data final.", "Linear Monitor", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                this.txtDataEnvioVendasDe.Focus();
                return false;
            }

            // The start date may go back at most limiteEnvioVendas days from the date returned by
            // Helper.DataSistema. With a limit of 30, the earliest accepted start is exactly 30
            // days before that date.
            if (this.txtDataEnvioVendasDe.Value.Date < Helper.DataSistema().Date.AddDays(limiteEnvioVendas * -1))
            {
                MessageBox.Show(string.Format("Atenção! Não pode ser enviado vendas com um intervalo superior a {0} dias. A Scanntech não aceita integração de vendas realizadas a mais de {1} dias.", limiteEnvioVendas, limiteEnvioVendas), "Linear Monitor", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                this.txtDataEnvioVendasDe.Focus();
                return false;
            }

            // The end date may not be later than that same system date. All three checks compare
            // .Date values, so times of day are ignored.
            if (this.txtDataEnvioVendasAte.Value.Date > Helper.DataSistema().Date)
            {
                MessageBox.Show("A data final de envio de vendas não pode ser superior a data atual.", "Linear Monitor", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                this.txtDataEnvioVendasAte.Focus();
                return false;
            }

            return true;
        }

        private void btnAtualizarStatusServidorScanntech_Click(object sender, EventArgs e)
        {
            AtualizaMonitoramento();
        }

        // Método com que verifica servidor esta em execução ou parado
        private void VerificarStatusServidorScanntech()
        {
            // The result of ScanntechMonitoramento.ServidorHabilitado drives the running and
            // stopped indicators.
            AtualizaStatusWSLinear(ScanntechMonitoramento.ServidorHabilitado());
        }

        // Altera visual do W.S. Linear 
        private void AtualizaStatusWSLinear(bool emExecucao)
        {
            try
            {
                // Exactly one of the two pictures is visible at a time, and the label text follows
                // the same flag.
                this.picWsLinearEmExecucao.Visible = emExecucao;
                this.picWsLinearParado.Visible = !emExecucao;
                this.lblWsLinearEmExecucao.Text = emExecucao ? "Em Execução" : "Parado";
            }
            catch (Exception)
            {
                throw;
            }
        }

        private void tmMonitoramento_Tick(object sender, EventArgs e)
        {
            // Each tick repeats the refresh; in this file the timer is enabled only when the
            // monitoring tab is selected.
            AtualizaMonitoramento();
        }
    }
}
