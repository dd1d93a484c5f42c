/*
 * Shows the sales whose venda_transmitida is 2, with each one's error message, items and totals.
 * The constructor builds both grids' columns and then loads the sale list, which selects the first
 * sale and fills the item grid. Clicking a sale row reloads the message box and the item grid for
 * that row. The item query takes cupom, caixa, date and log table name from cells of the selected
 * sale row, so the two grids are tied through the ColGridVendasErro column positions. A label
 * copies the shown message to the clipboard, and Escape closes the form.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using LinearMonitorCommons.DB;
using LinearMonitorCommons;

namespace LinearMonitorUI
{
  public partial class PainelScanntech_VendasErro : Form
  {
    public PainelScanntech_VendasErro()
    {
      // Controls must exist before the grids are configured, and both grids need their columns
      // before CarregaGridVendasErro runs, because it selects the first sale and calls
      // CarregaGridVendas, which writes cells by column index into grdVenda.
      InitializeComponent();
      ConfigurarGridVendasErro();
      ConfigurarGridVendas();
      CarregaGridVendasErro();
    }

    /// <summary>
    /// Positions of the columns in grdVendasErro; they match the order passed to Columns.AddRange
    /// in ConfigurarGridVendasErro, so reordering one without the other writes values into the
    /// wrong cells.
    /// </summary>
    private enum ColGridVendasErro
    {
      Cupom = 0,
      Data,
      Caixa,
      Loja,
      Cancel,
      DescricaoErro,
      /// <summary>
      /// Holds the per-store, per-month log table name that CarregaGridVendas uses to query the
      /// sale's items.
      /// </summary>
      TabLog
    };

    private void PainelScanntech_VendasErro_KeyDown(object sender, KeyEventArgs e)
    {
      if (e.KeyCode == Keys.Escape)
      {
        Close();
      }
    }

    private void lblCopiar_Click(object sender, EventArgs e)
    {
      try
      {
        Cursor.Current = Cursors.WaitCursor;
        // Clipboard.SetText throws on an empty string, so nothing is copied when no message is
        // shown; any other failure is swallowed by the empty catch.
        if (txtDescricaoErro.Text != "")
        {
          Clipboard.SetText(txtDescricaoErro.Text);
        }
        Cursor.Current = Cursors.Default;
      }
      catch (Exception)
      {
      }
    }

    private void grdVendasErro_CellClick(object sender, DataGridViewCellEventArgs e)
    {
      try
      {
        // Cleared first so the box stays empty if the row has no value and the lookup below throws
        // into the ignored catch.
        txtDescricaoErro.Text = "";
        if (grdVendasErro.RowCount == 0)
        {
          return;
        }
        // Uses the row of the grid's current cell, not e.RowIndex, so a header click reloads the
        // current sale rather than reading row -1.
        Int32 row = grdVendasErro.CurrentCell.RowIndex;
        txtDescricaoErro.Text = grdVendasErro.Rows[row].Cells[(Int32)ColGridVendasErro.DescricaoErro].Value.ToString();

        // Reloads the item grid and the four total boxes for the same sale whose message was just
        // shown.
        CarregaGridVendas(row);
      }
      catch (Exception)
      {
      }
    }

    private void ConfigurarGridVendasErro()
    {
      try
      {
        //prepra grid
        grdVendasErro.Columns.Clear();
        // Clearing columns and rows lets this method run again without duplicating columns.
        grdVendasErro.Rows.Clear();

        //grid info
        grdVendasErro.BackgroundColor = Color.White;
        grdVendasErro.DefaultCellStyle.BackColor = Color.LightBlue;
        grdVendasErro.SelectionMode = DataGridViewSelectionMode.FullRowSelect;
        grdVendasErro.EnableHeadersVisualStyles = true;
        grdVendasErro.RowHeadersWidth = 20;
        grdVendasErro.ReadOnly = false;
        grdVendasErro.AllowUserToOrderColumns = false;
        grdVendasErro.AllowUserToResizeRows = false;
        grdVendasErro.RowHeadersVisible = true;
        grdVendasErro.BorderStyle = BorderStyle.None;
        grdVendasErro.CellBorderStyle = DataGridViewCellBorderStyle.Single;
        grdVendasErro.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.Single;
        grdVendasErro.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None;
        grdVendasErro.RowTemplate.MinimumHeight = 25;
        grdVendasErro.AllowUserToAddRows = false;
        grdVendasErro.MultiSelect = false;
        // This later setting overrides the earlier RowHeadersVisible = true, so row headers end up
        // hidden.
        grdVendasErro.RowHeadersVisible = false;

        // Colunas da grid
        DataGridViewTextBoxColumn Cupom = new DataGridViewTextBoxColumn();
        Cupom.HeaderText = "Cupom";
        Cupom.Width = 70;
        Cupom.ReadOnly = true;
        Cupom.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter;

        DataGridViewTextBoxColumn Data = new DataGridViewTextBoxColumn();
        Data.HeaderText = "Data";
        Data.Width = 70;
        Data.ReadOnly = true;
        Data.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter;

        DataGridViewTextBoxColumn Caixa = new DataGridViewTextBoxColumn();
        Caixa.HeaderText = "Caixa";
        Caixa.Width = 50;
        Caixa.ReadOnly = true;
        Caixa.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter;

        DataGridViewTextBoxColumn Loja = new DataGridViewTextBoxColumn();
        Loja.HeaderText = "Loja";
        Loja.ReadOnly = true;
        Loja.Width = 50;
        Loja.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter;

        DataGridViewTextBoxColumn Cancel = new DataGridViewTextBoxColumn();
        Cancel.HeaderText = "Cancel.";
        Cancel.ReadOnly = true;
        Cancel.Width = 50;
        Cancel.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter;

        DataGridViewTextBoxColumn DescricaoErro = new DataGridViewTextBoxColumn();
        DescricaoErro.HeaderText = "Erro";
        DescricaoErro.ReadOnly = true;
        DescricaoErro.Width = 50;
        // Kept hidden; the message is shown in txtDescricaoErro instead of inside the grid.
        DescricaoErro.Visible = false;
        DescricaoErro.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter;

        DataGridViewTextBoxColumn TabLog = new DataGridViewTextBoxColumn();
        TabLog.HeaderText = "TabLog";
        TabLog.ReadOnly = true;
        TabLog.Width = 50;
        // Hidden column that carries the log table name computed by the SQL for each sale.
        TabLog.Visible = false;
        TabLog.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter;

        grdVendasErro.Columns.AddRange(new DataGridViewColumn[] {  Cupom, Data, Caixa, Loja, Cancel, DescricaoErro, TabLog});

      }
      catch (Exception)
      {
        // Rethrows unchanged, so a failure here escapes the constructor to the caller opening the
        // form.
        throw;
      }
    }

    private void CarregaGridVendasErro()
    {
      try
      {
        //consultar scanntech_venda_logs onde venda_transmitida = 2
        String sqlcmd = @"select cupom, data, caixa, loja, total_liquido, cancelamento, venda_transmitida, 
                coalesce(msg_erro_venda, '') as msg_erro_venda, 
                concat('log', loja, 'venda', date_format(data,'%m%y')) as tablog
                from scanntech_venda_logs where venda_transmitida = 2";
        // Only rows are cleared here; the columns from ConfigurarGridVendasErro are kept and must
        // already exist.
        grdVendasErro.Rows.Clear();
        grdVendasErro.BackgroundColor = Color.White;
        grdVendasErro.DefaultCellStyle.BackColor = Color.LightBlue;
        grdVendasErro.AllowUserToOrderColumns = false;
        grdVendasErro.AllowUserToResizeRows = false;
        txtDescricaoErro.Text = "";

        // The connection and reader are disposed when the loop ends, even if reading a column
        // throws.
        using (IDbConnection connS = DBHelper.ConexaoBD(DBHelper.BancoConexao.ViaSoft))
        {
          using (IDataReader reader = DBHelper.RecuperaReader(sqlcmd, connS))
          {
            while (reader.Read())
            {
              grdVendasErro.Rows.Add();
              // The row just added is always the last one, since AllowUserToAddRows is false and
              // no placeholder row follows it.
              var grdRow = grdVendasErro.Rows[grdVendasErro.Rows.Count - 1];

              grdRow.Cells[(Int32)ColGridVendasErro.Cupom].Value = reader.GetString(reader.GetOrdinal("cupom"));
              grdRow.Cells[(Int32)ColGridVendasErro.Caixa].Value = reader.GetString(reader.GetOrdinal("caixa"));
              // Stored as dd/MM/yyyy text; CarregaGridVendas parses this text back with
              // DateTime.Parse, so this format and that parse must agree.
              grdRow.Cells[(Int32)ColGridVendasErro.Data].Value = reader.GetDateTime(reader.GetOrdinal("data")).ToString("dd/MM/yyyy");
              grdRow.Cells[(Int32)ColGridVendasErro.Loja].Value = reader.GetString(reader.GetOrdinal("loja"));
              grdRow.Cells[(Int32)ColGridVendasErro.Cancel].Value = "NAO";
              // cancelamento is read as a 16-bit integer; only the value 1 shows SIM, every other
              // value leaves NAO.
              if (reader.GetInt16(reader.GetOrdinal("cancelamento")) == 1)
              {
                grdRow.Cells[(Int32)ColGridVendasErro.Cancel].Value = "SIM";
              }
              grdRow.Cells[(Int32)ColGridVendasErro.DescricaoErro].Value = reader.GetString(reader.GetOrdinal("msg_erro_venda"));

              grdRow.Cells[(Int32)ColGridVendasErro.TabLog].Value = reader.GetString(reader.GetOrdinal("tablog"));
            }
          }
        }

        if (grdVendasErro.Rows.Count > 0)
        {
          grdVendasErro.Rows[0].Selected = true;
          // Column 1 is used because the current cell must be a visible one; DescricaoErro and
          // TabLog are hidden.
          grdVendasErro.CurrentCell = grdVendasErro[1, 0];
          txtDescricaoErro.Text = grdVendasErro.Rows[0].Cells[(Int32)ColGridVendasErro.DescricaoErro].Value.ToString();
          // Loads items for the first sale so the form opens with a sale, its message and its
          // items already shown.
          CarregaGridVendas(0);
        }

      }
      catch (Exception)
      {
        throw;
      }
    }

    /// <summary>
    /// Positions of the item grid columns, matching the AddRange order in ConfigurarGridVendas.
    /// </summary>
    private enum ColGridVenda
    {
      Cancel = 0,
      Item,
      Quant,
      Codigo,
      EAN,
      Descricao,
      Desconto,
      Total,
      Unitario
    };

    private void ConfigurarGridVendas()
    {
      try
      {
        //prepra grid
        grdVenda.Columns.Clear();
        grdVenda.Rows.Clear();

        //grid info
        grdVenda.BackgroundColor = Color.White;
        grdVenda.DefaultCellStyle.BackColor = Color.LightBlue;
        grdVenda.SelectionMode = DataGridViewSelectionMode.FullRowSelect;
        grdVenda.EnableHeadersVisualStyles = true;
        grdVenda.RowHeadersWidth = 20;
        grdVenda.ReadOnly = false;
        grdVenda.AllowUserToOrderColumns = false;
        grdVenda.AllowUserToResizeRows = false;
        grdVenda.RowHeadersVisible = true;
        grdVenda.BorderStyle = BorderStyle.None;
        grdVenda.CellBorderStyle = DataGridViewCellBorderStyle.Single;
        grdVenda.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.Single;
        grdVenda.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None;
        grdVenda.RowTemplate.MinimumHeight = 25;
        grdVenda.AllowUserToAddRows = false;
        grdVenda.MultiSelect = false;
        grdVenda.RowHeadersVisible = false;

        // Colunas da grid
        DataGridViewTextBoxColumn Cancel = new DataGridViewTextBoxColumn();
        Cancel.HeaderText = "Cancel.";
        Cancel.Width = 50;
        Cancel.ReadOnly = true;
        Cancel.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter;

        DataGridViewTextBoxColumn Item = new DataGridViewTextBoxColumn();
        Item.HeaderText = "Item";
        Item.Width = 50;
        Item.ReadOnly = true;
        Item.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter;

        DataGridViewTextBoxColumn Quant = new DataGridViewTextBoxColumn();
        Quant.HeaderText = "Quant.";
        Quant.Width = 80;
        Quant.ReadOnly = true;
        Quant.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight;

        DataGridViewTextBoxColumn Codigo = new DataGridViewTextBoxColumn();
        Codigo.HeaderText = "Código";
        Codigo.ReadOnly = true;
        Codigo.Width = 80;
        Codigo.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter;

        DataGridViewTextBoxColumn EAN = new DataGridViewTextBoxColumn();
        EAN.HeaderText = "EAN";
        EAN.Width = 120;
        EAN.ReadOnly = true;
        EAN.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter;

        DataGridViewTextBoxColumn Descricao = new DataGridViewTextBoxColumn();
        Descricao.HeaderText = "Descricao";
        Descricao.ReadOnly = true;
        Descricao.Width = 300;
        Descricao.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft;

        DataGridViewTextBoxColumn Desconto = new DataGridViewTextBoxColumn();
        Desconto.HeaderText = "Vlr. Desconto";
        Desconto.ReadOnly = true;
        Desconto.Width = 100;
        Desconto.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight;

        DataGridViewTextBoxColumn Total = new DataGridViewTextBoxColumn();
        Total.HeaderText = "Vlr. Total";
        Total.ReadOnly = true;
        Total.Width = 100;
        Total.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight;

        DataGridViewTextBoxColumn Unitario = new DataGridViewTextBoxColumn();
        Unitario.HeaderText = "Vlr. Unit.";
        Unitario.ReadOnly = true;
        Unitario.Width = 100;
        Unitario.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight;

        grdVenda.Columns.AddRange(new DataGridViewColumn[] {
          Cancel, Item, Quant, Codigo, EAN, Descricao, Desconto, Total, Unitario});

      }
      catch (Exception)
      {
        throw;
      }
    }
    private void CarregaGridVendas(Int32 rowindex)
    {
      try
      {
        grdVenda.Rows.Clear();
        grdVenda.BackgroundColor = Color.White;
        grdVenda.DefaultCellStyle.BackColor = Color.LightBlue;
        grdVenda.AllowUserToOrderColumns = false;
        grdVenda.AllowUserToResizeRows = false;
        // The boxes start at 0,00 and are only overwritten when the sale has at least one item, so
        // an empty result shows zeros.
        txtBruto.Text = "0,00";
        txtDesc.Text = "0,00";
        txtCancel.Text = "0,00";
        txtLiquido.Text = "0,00";
        decimal Bruto = 0;
        decimal Desconto = 0;
        decimal Cancel = 0;

        //Find DateTime data, string cupom, string caixa, string tabela_log
        DateTime data = DateTime.Parse(grdVendasErro.Rows[rowindex].Cells[(Int32)ColGridVendasErro.Data].Value.ToString());
        string cupom = grdVendasErro.Rows[rowindex].Cells[(Int32)ColGridVendasErro.Cupom].Value.ToString();
        string caixa = grdVendasErro.Rows[rowindex].Cells[(Int32)ColGridVendasErro.Caixa].Value.ToString();
        string tablog = grdVendasErro.Rows[rowindex].Cells[(Int32)ColGridVendasErro.TabLog].Value.ToString();
        // The log table name is wrapped in backticks with inner backticks doubled, cupom and caixa
        // go through EscapaSql, and the date is written by Helper.FormataData in its MysqlData
        // format; items are sorted by l.item and described from es1p, with an empty description
        // when no product matches.
        string sqlcmd = "select if(l.tipo = '1', 'NAO', 'SIM') as cancel, l.item, l.quant, l.codprod, l.codbusca, " + 
                @"coalesce(es1p.es1_desc, '') as es1_desc, l.desconto, l.total, l.prunit 
                from `" + tablog.Replace("`", "``") + @"` l left join es1p on es1p.es1_cod = l.codprod 
                where l.cupom = '" + EscapaSql(cupom) + "' and l.caixa = '" + EscapaSql(caixa) + "' " + 
                @"and l.data = '" + Helper.FormataData(data, DataFormato.MysqlData) + "' order by l.item";

        using (IDbConnection connS = DBHelper.ConexaoBD(DBHelper.BancoConexao.ViaSoft))
        {
          using (IDataReader reader = DBHelper.RecuperaReader(sqlcmd, connS))
          {
            while (reader.Read())
            {
              grdVenda.Rows.Add();
              var grdRow = grdVenda.Rows[grdVenda.Rows.Count - 1];

              // The cancel text comes from SQL: l.tipo equal to '1' gives NAO, any other tipo
              // gives SIM.
              grdRow.Cells[(Int32)ColGridVenda.Cancel].Value = reader.GetString(reader.GetOrdinal("cancel"));
              grdRow.Cells[(Int32)ColGridVenda.Item].Value = reader.GetString(reader.GetOrdinal("item"));
              // Numeric cells are shown with three decimals in the current culture, while the
              // totals below use two.
              grdRow.Cells[(Int32)ColGridVenda.Quant].Value = reader.GetDecimal(reader.GetOrdinal("quant")).ToString("N3");
              grdRow.Cells[(Int32)ColGridVenda.Codigo].Value = reader.GetString(reader.GetOrdinal("codprod"));
              grdRow.Cells[(Int32)ColGridVenda.EAN].Value = reader.GetString(reader.GetOrdinal("codbusca"));
              grdRow.Cells[(Int32)ColGridVenda.Descricao].Value = reader.GetString(reader.GetOrdinal("es1_desc"));
              grdRow.Cells[(Int32)ColGridVenda.Desconto].Value = reader.GetDecimal(reader.GetOrdinal("desconto")).ToString("N3");
              grdRow.Cells[(Int32)ColGridVenda.Total].Value = reader.GetDecimal(reader.GetOrdinal("total")).ToString("N3");
              grdRow.Cells[(Int32)ColGridVenda.Unitario].Value = reader.GetDecimal(reader.GetOrdinal("prunit")).ToString("N3");

              // Bruto adds every item's total, cancelled ones included; the cancelled amount is
              // subtracted separately when the net value is computed.
              Bruto += reader.GetDecimal(reader.GetOrdinal("total"));
              Desconto += reader.GetDecimal(reader.GetOrdinal("desconto"));
              if (reader.GetString(reader.GetOrdinal("cancel")) == "SIM")
              {
                grdRow.Cells[(Int32)ColGridVenda.Cancel].Style.BackColor = Color.FromArgb(255, 192, 192);
                // Example: items totalling 10.00 and 5.00 with a 1.00 discount, the second
                // cancelled, give Bruto 15.00, Desconto 1.00, Cancel 5.00 and Líquido 9.00.
                Cancel += reader.GetDecimal(reader.GetOrdinal("total"));
              }
            }
          }
        }

        if (grdVenda.Rows.Count > 0)
        {
          txtBruto.Text = Bruto.ToString("N2");
          txtDesc.Text = Desconto.ToString("N2");
          txtCancel.Text = Cancel.ToString("N2");
          // Net value is gross minus discounts minus cancelled totals, each formatted to two
          // decimals.
          txtLiquido.Text = (Bruto - Desconto - Cancel).ToString("N2");
        }

      }
      catch (Exception)
      {
        throw;
      }
    }

    private static string EscapaSql(string valor)
    {
      // Doubles backslashes first and then single quotes, so a value such as O'B\ becomes O''B\\
      // for use between single quotes; doing quotes first would not change this result, but the
      // backslash step must not run twice.
      return valor.Replace("\\", "\\\\").Replace("'", "''");
    }
  }
}
