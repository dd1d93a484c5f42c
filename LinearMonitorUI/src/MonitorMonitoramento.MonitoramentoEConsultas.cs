/*
 * Part of the monitoring form that loads the Scanntech processing schedule into a status grid and
 * sums it up as one icon and message, and drives the sales tabs: filling the grids, moving between
 * records, resending sales and listing sales against promotions. The schedule path runs
 * CarregaGridMonitoramento, then AnaliseMonitoramento, which gets its counts from
 * SomatorioQuantidadeMonitoramento. The sales handlers share _gridSelecionado, which wraps
 * whichever grid the active tab shows and is replaced on each tab change, and _filtro, which
 * CarregaTodasVendas needs before it fills anything. The toolbar, check-all and resend handlers
 * act on _gridSelecionado without a null check, so a tab change has to set it before they run.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using EvneNex;
using MideZo.Model.Scanntech;
using MideZo;
using MideZo.Model;
using LinearMonitorUI.Properties;
using Util = MideZo.Util;

namespace LinearMonitorUI
{
    public partial class MonitorMonitoramento : Form
    {
        private void CarregaGridMonitoramento()
        {
            try
            {
                // The refresh timer is off while the grid is rebuilt and is switched back on only
                // after the rebuild and the analysis finish without an exception.
                tmMonitoramento.Enabled = false;

                gridMonitoramento.Rows.Clear();
                
                var listaMonitoramento = ScanntechMonitoramento.ListaProcessamentosScanntech();
                
                foreach (var monitoramento in listaMonitoramento)
                {
                    gridMonitoramento.Rows.Add();

                    // Rows.Add() appends one row at the end, so the last index is the row just
                    // added.
                    var row = gridMonitoramento.Rows[gridMonitoramento.Rows.Count - 1];

                    // The id is padded to three digits, e.g. 7 becomes "007".
                    row.Cells[(int)ColGridMonitoramento.Codigo].Value = monitoramento.Id.ToString("000");
                    row.Cells[(int)ColGridMonitoramento.Descricao].Value = monitoramento.Descricao;
                    row.Cells[(int)ColGridMonitoramento.Data].Value = monitoramento.DataHoraProximaExecucao.ToString("dd/MM/yyyy");
                    row.Cells[(int)ColGridMonitoramento.Hora].Value = monitoramento.DataHoraProximaExecucao.ToString("HH:mm:ss");
                    row.Cells[(int)ColGridMonitoramento.Habilitado].Value = RetornaImagemGridMonitoramento(monitoramento.Habilitado);
                    row.Cells[(int)ColGridMonitoramento.EmExecucao].Value = RetornaImagemGridMonitoramento(monitoramento.EmExecucao);
                    row.Cells[(int)ColGridMonitoramento.PossuiErro].Value = RetornaImagemGridMonitoramento(monitoramento.PossuiErro);
                    // The error text is shown only when the flag is set, so a stale description
                    // never shows on a row without an error.
                    row.Cells[(int)ColGridMonitoramento.DescricaoErro].Value = monitoramento.PossuiErro ? monitoramento.DescricaoErro : "";
                }

                // The row count is the list length, because the grid was cleared before this loop.
                AnaliseMonitoramento(listaMonitoramento, gridMonitoramento.Rows.Count);

                tmMonitoramento.Enabled = true;
            }
            catch (Exception)
            {

                throw;
            }
        }

        /// <summary>
        /// Picks one of four states from the error count and the overdue count. With 4 rows: 0
        /// errors and 0 overdue shows the success icon; 4 errors or 4 overdue shows the error icon;
        /// 1 error shows the warning icon; with 0 rows the icon and label are hidden. Two errors
        /// and two overdue on different rows out of 4 still give the warning, since neither count
        /// equals the total.
        /// </summary>
        private void AnaliseMonitoramento(List<ScanntechMonitoramento> listaMonitoramento, int count)
        {
            var quantErros = 0;
            var quantSuperior = 0;
            SomatorioQuantidadeMonitoramento(listaMonitoramento, ref quantErros, ref quantSuperior);

            pctMonitoramento.Visible = true;
            lblMonitoramento.Visible = true;

            if (count > 0 && quantErros == 0 && quantSuperior == 0)
            {
                pctMonitoramento.Image = Resources.certo;
                lblMonitoramento.Text = "Não existe processamentos com erro e não existe processamentos pendentes (processamentos inferiores a 1h da execução programada).";
            }
            else
            {
                if (count > 0 && (quantErros == count || quantSuperior == count))
                {
                    pctMonitoramento.Image = Resources.erro;
                    lblMonitoramento.Text = "Todos os processamentos estão com erro ou todos os processamentos estão pendentes (processamentos superiores a 1h da execução programada).";
                }
                else
                {
                    if (count > 0 && (quantErros > 0 || quantSuperior > 0))                        
                    {
                        pctMonitoramento.Image = Resources.warning2;                        
                        lblMonitoramento.Text = "Existe no mínimo 1 processamento com com erro ou no mínimo um processamento pendente (processamento superior a 1h da execução programada).";
                    }
                    else
                    {
                        pctMonitoramento.Visible = false;
                        lblMonitoramento.Visible = false;
                    }
                }
            }
        }

        /// <summary>
        /// Maps a flag to the green image when true and the red one when false, for the enabled,
        /// running and error columns.
        /// </summary>
        private Bitmap RetornaImagemGridMonitoramento(Boolean isTrue)
        {            
            if (isTrue)
            {
                return Resources.Green_Button_WSLineararqs;                
            }
            else
            {                
                return Resources.Red_Button_WSLineararqs;                
            }
        }

        /// <summary>
        /// Only the copy column reacts. It reads the error text from the current row, not from
        /// e.RowIndex.
        /// </summary>
        private void gridMonitoramento_CellContentClick(object sender, DataGridViewCellEventArgs e)
        {
            if (e.ColumnIndex == (int)ColGridMonitoramento.Copiar)
            {
                var texto = gridMonitoramento.CurrentRow.Cells[(int)ColGridMonitoramento.DescricaoErro].Value.ToString();

                if (string.IsNullOrEmpty(texto))
                {
                    // Clipboard.SetText throws on a null or empty string, so a single space is
                    // copied in its place.
                    texto = " ";
                }
                
                Clipboard.SetText(texto);
            }
        }

        /// <summary>
        /// Both counters are reset here, so the values the caller passes in are ignored.
        /// </summary>
        private void SomatorioQuantidadeMonitoramento(List<ScanntechMonitoramento> listaMonitoramento, ref int quantErros, ref int quantSuperior)
        {
            quantErros = 0;
            quantSuperior = 0;

            foreach (var monitoramento in listaMonitoramento)
            {
                if (monitoramento.PossuiErro)
                {
                    quantErros = quantErros + 1;
                }

                // A process counts as overdue only when the current time is strictly past its next
                // run plus one hour: a run due at 10:00 counts at 11:00:01 but not at 11:00:00.
                if (DateTime.Now > monitoramento.DataHoraProximaExecucao.AddHours(1))
                {
                    quantSuperior = quantSuperior + 1;
                }
            }
        }

        private void MonitorMonitoramento_Load(object sender, EventArgs e)
        {            
            toolStrip1.Left = tabControl3.Left;
            panel4.Left = tabControl2.Left;            

            // Months 1 to 12 are added and the current month is selected, at index month minus 1.
            cboMesVendaPromocao.Items.Clear();
            for (int mes = 1; mes < 13; mes++)
            {
                cboMesVendaPromocao.Items.Add(mes);

                if (mes == DateTime.Now.Month)
                {
                    cboMesVendaPromocao.SelectedIndex = mes - 1;
                }
            }

            cboAnoVendaPromocao.Items.Clear();
            int anoIni = DateTime.Now.Year;
            // Ten years are listed in descending order from the current year, so the current year
            // is always item 0 and is the one selected.
            for (int ano = 0; ano < 10; ano++)
            {
                cboAnoVendaPromocao.Items.Add(anoIni);
                if (anoIni == DateTime.Now.Year)
                {
                    cboAnoVendaPromocao.SelectedIndex = ano;
                }
                anoIni--;
            }

            //Preenche as filiais e seleciona a primeira filial
            //Prenche o combo das filiais
            cboFilialVendaPromocao.Items.Clear();
            foreach (Empresa empresa in Empresa.Todas())
            {
                cboFilialVendaPromocao.Items.Add(empresa.Codigo);
            }
            // Selecting index 0 needs at least one company to have been added to the combo.
            cboFilialVendaPromocao.SelectedIndex = 0;
            toolTip.SetToolTip( this.btnFiltrarVendasPromocoes , "Registros Scanntech que estão na LogVenda e não na promoção.");
        }

        /// <summary>
        /// Each tab index maps to the grid it shows. Any other index keeps the previous wrapper,
        /// which is then recounted.
        /// </summary>
        private void tabControl3_SelectedIndexChanged(object sender, EventArgs e)
        {
            _tabSelect = tabControl3.SelectedIndex;
            switch (_tabSelect)
            {
                case 0:
                    _gridSelecionado = new Grid(gridVendasErroFechamentoDiario);
                    break;
                case 1:
                    _gridSelecionado = new Grid(gridVendasPendentesFechamentoDiario);
                    break;
                case 2:
                    _gridSelecionado = new Grid(gridTodasVendas);
                    break;
                case 3:
                    _gridSelecionado = new Grid(gridVendasxPromocoes);
                    break;
                default:                    
                    break;
            }
            if (_gridSelecionado != null) _gridSelecionado.ContarRegistroGrid(toolContagem);
        }

        /// <summary>
        /// Each navigation button moves the selection in the active grid and then refreshes the
        /// record counter.
        /// </summary>
        private void toolStripButton1_Click(object sender, EventArgs e)
        {
            _gridSelecionado.NavegarGrid(Grid.TipoNavegacao.Primeiro);
            _gridSelecionado.ContarRegistroGrid(toolContagem);
        }

        private void toolStripButton2_Click(object sender, EventArgs e)
        {
            _gridSelecionado.NavegarGrid(Grid.TipoNavegacao.Anterior);
            _gridSelecionado.ContarRegistroGrid(toolContagem);
        }

        private void toolStripButton3_Click(object sender, EventArgs e)
        {
            _gridSelecionado.NavegarGrid(Grid.TipoNavegacao.Proximo);
            _gridSelecionado.ContarRegistroGrid(toolContagem);
        }

        private void toolStripButton4_Click(object sender, EventArgs e)
        {
            _gridSelecionado.NavegarGrid(Grid.TipoNavegacao.Ultimo);
            _gridSelecionado.ContarRegistroGrid(toolContagem);
        }        

        private void btnTodasVendasReenvio_Click(object sender, EventArgs e)
        {
            try
            {                                
                // The check looks at column 0 of the active grid, but the loop below always walks
                // gridTodasVendas.
                if (!_gridSelecionado.PossuiColunaChecada(0))
                {
                    MessageBox.Show("É necessario selecionar o(s) Registro(s) no Grid.", "DorvaTro", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);                    
                    return;
                }

                if (MessageBox.Show("Confirma reenvio das vendas selecionadas?", "DorvaTro", MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.No)
                {
                    return;
                }

                Cursor.Current = Cursors.WaitCursor;

                //1-Percorre as vendas para pegar as que possuem check
                foreach (DataGridViewRow dgvRow in gridTodasVendas.Rows)
                {
                    var marcado = Convert.ToBoolean(dgvRow.Cells[0].Value);
                    var possuiErro = Convert.ToBoolean(dgvRow.Cells[6].Value);

                    // Only rows that are both checked and flagged in column 6, the column set from
                    // a nonzero log id, are resent. Checked rows without that flag are skipped
                    // silently, yet the final message still shows.
                    if (marcado && possuiErro)
                    {
                        // The Tag holds the sale object that CarregaTodasVendas attached with
                        // AddTag.
                        var venda = (ScanntechVenda)dgvRow.Tag;

                        //2-Remove do controle de log e coloca na fila de reenvio
                        venda.LimparErro(ScanntechVenda.TipoErros.EnvioVendas);
                    }
                }
                MessageBox.Show("As vendas foram adicionadas na Fila de Integração.", "DorvaTro", MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                // The wait cursor is reset in finally, so it goes back even when the user cancels
                // or an exception is rethrown.
                Cursor.Current = Cursors.Default;
            }
        }

        /// <summary>
        /// Any content click in the grid is passed to the wrapper for the check column at index 0.
        /// </summary>
        private void gridTodasVendas_CellContentClick(object sender, DataGridViewCellEventArgs e)
        {
            _gridSelecionado.ChecarColunaGrid(0);
        }

        private void CarregaTodasVendas()
        {
            gridTodasVendas.Rows.Clear();

            // The totals are reset before the filter check, so with no filter the grid stays empty
            // and the labels show 0,00.
            lblTotalVendas.Text = "0,00";
            lblTotalDescontos.Text = "0,00";
            lblTotalcomDescontos.Text = "0,00";

            if (_filtro == null)
            {
                return;
            }

            Grid grid = new Grid(this.gridTodasVendas);
            // Headers are created only on the first load, when the grid has no columns yet; later
            // loads reuse them.
            if (gridTodasVendas.Columns.Count == 0)
            {
                grid.AddHeader(Grid.TipoInfo.Marcacao, "Sel", 10, Grid.Alinhamento.Center, false);
                grid.AddHeader(Grid.TipoInfo.Texto, "Cupom", 20, Grid.Alinhamento.Center);
                grid.AddHeader(Grid.TipoInfo.Texto, "Hora", 10, Grid.Alinhamento.Left);
                grid.AddHeader(Grid.TipoInfo.Texto, "Valor", 60, Grid.Alinhamento.Right);
                grid.AddHeader(Grid.TipoInfo.Texto, "Desconto", 60, Grid.Alinhamento.Right);
                grid.AddHeader(Grid.TipoInfo.Texto, "Vl.com Desc.", 60, Grid.Alinhamento.Right);
                grid.AddHeader(Grid.TipoInfo.Marcacao, "Transm.", 60, Grid.Alinhamento.Center);
            }


            var listaVendas = ScanntechVenda.RecuperaTodasVendas(_filtro);


            decimal valor = 0;
            decimal desconto = 0;
            decimal vlcomdesconto = 0;

            foreach (var venda in listaVendas)
            {
                // The sale is attached before its cells are filled, which is what lets the resend
                // handler cast the row Tag back to a sale.
                grid.AddTag(venda);              
                // Cell 0 is the selection check, which starts as 0, that is, unchecked.
                grid.AddRow(0, 0);
                grid.AddRow(1, venda.NumeroCupom);
                grid.AddRow(2, venda.Hora);
                grid.AddRow(3, Util.FormataValorDecimal(venda.Total));
                grid.AddRow(4, Util.FormataValorDecimal(venda.DescontoTotal));
                grid.AddRow(5, Util.FormataValorDecimal(venda.TotalcomDesconto));
                grid.AddRow(6, venda.ScanntechLogVendaId != 0); //Caso tenha registro é porque apresentou erro

                //Totalzador
                valor += venda.Total;
                desconto += venda.DescontoTotal;
                vlcomdesconto += venda.TotalcomDesconto;
            }

            lblTotalVendas.Text = Util.FormataValorDecimal(valor).ToString();
            lblTotalDescontos.Text = Util.FormataValorDecimal(desconto).ToString();
            lblTotalcomDescontos.Text = Util.FormataValorDecimal(vlcomdesconto).ToString(); 
        }

        private void chMarcar_CheckedChanged(object sender, EventArgs e)
        {
            _gridSelecionado.ChecarTodosRegistrosColuna(0, chMarcar.Checked);
        }

        private void btnFiltrarVendasPromocoes_Click(object sender, EventArgs e)
        {
            try
            {
                gridVendasxPromocoes.Rows.Clear();

                Grid grid = new Grid(this.gridVendasxPromocoes);
                if (gridVendasxPromocoes.Columns.Count == 0)
                {
                    grid.AddHeader(Grid.TipoInfo.Texto, "Cupom", 20, Grid.Alinhamento.Center);
                    grid.AddHeader(Grid.TipoInfo.Texto, "Caixa", 20, Grid.Alinhamento.Center);
                    grid.AddHeader(Grid.TipoInfo.Texto, "Data", 10, Grid.Alinhamento.Left);
                    grid.AddHeader(Grid.TipoInfo.Texto, "Hora", 10, Grid.Alinhamento.Left);
                    grid.AddHeader(Grid.TipoInfo.Texto, "Total", 60, Grid.Alinhamento.Right);
                }

                Filtros filtro = new Filtros();
                // The table name is "log", the branch code padded to three digits, "venda", the
                // month padded to two digits, and the year text without its first two characters.
                // For example, branch 5 and month 3 give "log005venda03" followed by the last two
                // digits of the year.
                filtro.Tabela = "log" + (this.cboFilialVendaPromocao.Text.PadLeft(3, '0')) + "venda" + (this.cboMesVendaPromocao.Text.PadLeft(2, '0')) + (this.cboAnoVendaPromocao.Text.Substring(2));
                filtro.Loja = this.cboFilialVendaPromocao.Text;

                // The request sends only the table and store built from the combos; _filtro is not
                // used here.
                var listaVendas = ScanntechVenda.RecuperaVendasxPromocoes(filtro);
                foreach (var venda in listaVendas)
                {                    
                    grid.AddRow(0, venda.NumeroCupom);
                    grid.AddRow(1, venda.Caixa);
                    // DataVenda is converted to a date and shown as day, month and two-digit year.
                    grid.AddRow(2, Convert.ToDateTime(venda.DataVenda).ToString("dd/MM/yy"));
                    grid.AddRow(3, venda.Hora);
                    grid.AddRow(4, Util.FormataValorDecimal(venda.Total));
                }

                // The counter shown is for the active grid, which may not be this one if another
                // tab is open.
                if (_gridSelecionado != null) _gridSelecionado.ContarRegistroGrid(toolContagem);                
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// The selection handlers refresh the counter for the active grid, whichever grid raised
        /// the event, and do nothing before a tab has set one.
        /// </summary>
        private void gridVendasxPromocoes_SelectionChanged(object sender, EventArgs e)
        {
            if (_gridSelecionado == null) { return; }
            _gridSelecionado.ContarRegistroGrid(toolContagem);
        }

        private void gridVendasPendentesFechamentoDiario_SelectionChanged(object sender, EventArgs e)
        {
            if (_gridSelecionado == null) { return; }            
            _gridSelecionado.ContarRegistroGrid(toolContagem);
        }

        private void gridTodasVendas_SelectionChanged(object sender, EventArgs e)
        {
            if (_gridSelecionado == null) { return; }
            _gridSelecionado.ContarRegistroGrid(toolContagem);
        }

        /// <summary>
        /// Standard disposal: designer components are released only on an explicit dispose, then
        /// the base Form cleans up.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
    }
}
