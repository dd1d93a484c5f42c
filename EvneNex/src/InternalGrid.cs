/*
 * Builds and drives WinForms DataGridView grids for the Grid wrapper through static helpers.
 * AddHeader creates columns in call order, so a column's index is its position among those calls.
 * AddRow buffers one value per call in static state; once the grid's column count of calls has
 * arrived, AddRowEnd turns the buffer into a row carrying the object last given to AddTag.
 * Navigation, counting, scrolling and reading or toggling cells all start from the first selected
 * row. The static fields are shared by every grid, so rows must be filled one grid at a time.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;

namespace EvneNex
{
    /// <summary>
    /// Representa o preenchimento do grid para efetivação de informações das telas de cadastro
    /// </summary>
    internal class InternalGrid
    {
        /// <summary>
        /// Position of the current AddRow call within the row being built. It is reset to 0 when a
        /// new buffer starts and compared with the last column index to detect the end of a row.
        /// </summary>
        static int _idx;
        /// <summary>
        /// Cells buffered for the current row. It is null between rows, which is how AddRow knows
        /// to start a new one.
        /// </summary>
        static List<PadraoGrid> _listaInformacao;
        /// <summary>
        /// Object put in the Tag of the next row completed by AddRowEnd and then cleared, so AddTag
        /// must be called again for each row that needs one.
        /// </summary>
        static object _objetoFull;
        /// <summary>
        /// Expected final row count, set by AddTotalCount and compared with the grid's row count by
        /// GridEmPreenchimento.
        /// </summary>
        static int _totalCount;

        /// <summary>
        /// Recebe objeto tag para sempre apresentar junto a informação do grid
        /// </summary>
        /// <param name="obj_"></param>
        public static void AddTag(object obj_)
        {
            _objetoFull = obj_;
        }

        /// <summary>
        /// Retorna se o grid está em tratamento de linhas
        /// </summary>
        /// <returns>verdadeiro/ falso</returns>
        public static bool GridEmPreenchimento(DataGridView grid_)
        {
            // Any difference counts as still filling. With a total of 5, three rows give true and
            // five rows give false. Before AddTotalCount is called the total is 0, so an empty
            // grid reports false.
            return grid_.Rows.Count == _totalCount? false : true;
        }

        /// <summary>
        /// Controle do total de informações existentes
        /// </summary>
        /// <param name="totalRegistros_"></param>
        /// <returns></returns>
        public static int AddTotalCount(int totalRegistros_)
        {
            _totalCount = totalRegistros_;
            return _totalCount;
        }

        /// <summary>
        /// Função para inserir informações de um registo no grid
        /// 
        /// Conforme for percorrendo as informações o sistema enviará o total de colunas disponíveis, assim o mapeamento será preenchido para referencia do usuário
        /// </summary>
        /// <param name="coluna_">numero da coluna a ser inserida informação</param>
        /// <param name="valor_">informação a ser apresentada</param>
        public static void AddRow(DataGridView grid_, int coluna_, object valor_)
        {
            // Em alguns momentos o rows.Add não reconhece todas as informações e acaba distorcendo a apresentação no grid
            try
            {
                // A null buffer marks the first cell of a new row, so both the buffer and the call
                // counter start over here.
                if (_listaInformacao == null)
                {
                    _listaInformacao = new List<PadraoGrid>();
                    _idx = 0;
                }

                // The cell that receives the value is chosen by coluna_, so values may arrive in
                // any column order as long as one call is made per column.
                PadraoGrid novoColumn = new PadraoGrid
                {
                    Coluna = coluna_,
                    Valor = valor_
                };
                _listaInformacao.Add(novoColumn);

                // Terminou todas as colunas devidas, assim adiciona ao grid e tudo se repete  
                if (_idx == grid_.Columns.Count - 1)
                {
                    // The row is complete after Columns.Count calls, counted by calls rather than
                    // by the column numbers passed. With 3 columns, the third call (_idx 2) builds
                    // the row. Clearing the buffer makes the next call start a new row, and that
                    // call's reset to 0 replaces the increment below.
                    AddRowEnd(grid_);
                    _listaInformacao = null;
                }

                _idx++;
            }
            catch
            {
                throw;
            }
        }

        private static void AddRowEnd(DataGridView grid_)
        {
            DataGridViewRow row = new DataGridViewRow();
            try
            {
                // CreateCells gives the row one cell per grid column, typed by each column's
                // template, before the buffered values are placed by column number. If a column
                // number repeats, the later value wins.
                row.CreateCells(grid_);
                foreach (PadraoGrid p in _listaInformacao)
                {
                    row.Cells[p.Coluna].Value = p.Valor;
                }

                // The tagged object travels with the row so a screen can get the full record back
                // from the selected row. Clearing it after the add keeps it off the next row.
                row.Tag = _objetoFull;
                grid_.Rows.Add(row);
                _objetoFull = null;
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Selects the first row whose cell in column colunaId_, converted to Int64, equals id_,
        /// and marks that row's cell in the first visible column. A null id cell converts to 0, and
        /// nothing is selected if no row matches.
        /// </summary>
        public static void PosicionaGridPorId(DataGridView grid_, long id_, int colunaId_ = 0)
        {
            try
            {
                // Looks for the index of the first visible column, since the id column can be one
                // that AddHeader hid with width 0.
                int colunaHeader = 0;
                foreach (DataGridViewColumn c in grid_.Columns)
                {
                    if (grid_.Columns[colunaHeader].Visible == true)
                    {
                        break;
                    }

                    colunaHeader++;
                }

                int linhaProcura = 0;
                foreach (DataGridViewRow row in grid_.Rows)
                {
                    if (Convert.ToInt64(grid_.Rows[linhaProcura].Cells[colunaId_].Value) == id_)
                    {
                        grid_.Rows[linhaProcura].Cells[colunaHeader].Selected = true;
                        break;
                    }

                    linhaProcura++;
                }
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Função para compor as informações da visibilidade, coluna, tamanho e descrição do grid
        /// </summary>
        /// <param name="Tipo">tipo da coluna</param>
        /// <param name="Descricao">descrição da coluna a ser apresentada</param>
        /// <param name="Tamanho">tamanho da coluna a ser apresentada</param>
        /// <param name="alinhamento">alinhamento do informativo em questão no grid</param>
        /// <param name="somenteLeitura">por padrão o cadastro é diferente</param>
        public static void AddHeader(DataGridView grid_, Grid.TipoInfo Tipo, string Descricao, int Tamanho, Grid.Alinhamento alinhamento = Grid.Alinhamento.Left, bool somenteLeitura_ = true)
        {
            // A width of 0 hides the column while FillWeight falls back to 1, because WinForms
            // rejects a FillWeight of zero. Any exception here is swallowed, so a column that
            // fails is not added and the columns added after it take its index.
            try
            {
                switch (Tipo)
                {
                    case Grid.TipoInfo.Texto:
                        DataGridViewTextBoxColumn textBox = new DataGridViewTextBoxColumn
                        {
                            HeaderText = Descricao,
                            FillWeight = Tamanho == 0 ? 1 : Tamanho,
                            Visible = Tamanho == 0 ? false : true,
                            ReadOnly = somenteLeitura_
                        };

                        // Alignment is set on both the header cell and the default cell style.
                        switch (alinhamento)
                        {
                            case Grid.Alinhamento.Left:
                                textBox.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft;
                                textBox.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft;
                                break;
                            case Grid.Alinhamento.Center:
                                textBox.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter;
                                textBox.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter;
                                break;
                            case Grid.Alinhamento.Right:
                                textBox.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight;
                                textBox.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight;
                                break;
                        }
                        grid_.Columns.Add(textBox);
                        break;
                    case Grid.TipoInfo.Marcacao:

                        // Check-box column whose boolean cells are read and written by
                        // ChecarColunaGrid, PossuiColunaChecada and ChecarTodosRegistrosColuna.
                        DataGridViewCheckBoxColumn checkBoxColumn = new DataGridViewCheckBoxColumn
                        {
                            HeaderText = Descricao,
                            FillWeight = Tamanho == 0 ? 1 : Tamanho,
                            Visible = Tamanho == 0 ? false : true,
                            ReadOnly = somenteLeitura_
                        };

                        switch (alinhamento)
                        {
                            case Grid.Alinhamento.Left:
                                checkBoxColumn.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft;
                                checkBoxColumn.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft;
                                break;
                            case Grid.Alinhamento.Center:
                                checkBoxColumn.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter;
                                checkBoxColumn.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter;
                                break;
                            case Grid.Alinhamento.Right:
                                checkBoxColumn.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight;
                                checkBoxColumn.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight;
                                break;
                        }
                        grid_.Columns.Add(checkBoxColumn);
                        break;
                    case Grid.TipoInfo.Imagem:
                        DataGridViewImageColumn imagex = new DataGridViewImageColumn
                        {
                            HeaderText = Descricao,
                            FillWeight = Tamanho == 0 ? 1 : Tamanho,
                            Visible = Tamanho == 0 ? false : true,
                            ReadOnly = somenteLeitura_
                        };

                        switch (alinhamento)
                        {
                            case Grid.Alinhamento.Left:
                                imagex.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft;
                                imagex.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft;
                                break;
                            case Grid.Alinhamento.Center:
                                imagex.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter;
                                imagex.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter;
                                break;
                            case Grid.Alinhamento.Right:
                                imagex.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight;
                                imagex.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight;
                                break;
                        }
                        grid_.Columns.Add(imagex);
                        break;
                }

            }
            catch { }
        }

        /// <summary>
        /// Navegar pelas informações do grid
        /// 
        /// Informar o label na qual quer adicionar os dados dos itens navegados
        /// </summary>
        /// <param name="operacao">Primeiro, Anterior, Próximo, Última</param>
        /// <param name="nToolbar">Label recuperado no Form</param>
        public static void NavegarGrid(DataGridView grid_, Grid.TipoNavegacao operacao, ToolStripLabel nToolbar = null)
        {
            try
            {
                // With no selected row there is no starting point, so nothing moves and the label
                // is not updated.
                if (grid_.SelectedRows.Count == 0)
                {
                    return;
                }

                int nIndex = grid_.SelectedRows[0].Index;
                if (nIndex == -1)
                {
                    nIndex = 0;
                }

                // Anterior and Proximo wrap around: with 5 rows, Anterior on row 0 selects row 4,
                // and Proximo on row 4 selects row 0. Primeiro and Ultimo ignore the current
                // index.
                switch (operacao)
                {
                    case Grid.TipoNavegacao.Primeiro:
                        grid_.Rows[0].Selected = true;
                        break;
                    case Grid.TipoNavegacao.Anterior:
                        if (nIndex == 0)
                        {
                            grid_.Rows[grid_.RowCount - 1].Selected = true;
                        }
                        else
                        {
                            grid_.Rows[nIndex - 1].Selected = true;
                        }
                        break;
                    case Grid.TipoNavegacao.Proximo:
                        if (nIndex == grid_.RowCount - 1)
                        {
                            grid_.Rows[0].Selected = true;
                        }
                        else
                        {
                            grid_.Rows[nIndex + 1].Selected = true;
                        }
                        break;
                    case Grid.TipoNavegacao.Ultimo:
                        grid_.Rows[grid_.RowCount - 1].Selected = true;
                        break;
                }
                // Refreshes the counter text and scrolls the newly selected row into view.
                InternalGrid.ContarRegistroGrid(grid_, nToolbar);
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Contabilisar informativo da navegação
        /// </summary>
        /// <param name="nToolbar">Label recuperado no Form. Caso for colocado no form</param>
        /// <returns>Valor formatado para apresentação do usuário</returns>
        public static string ContarRegistroGrid(DataGridView grid_, ToolStripLabel nToolbar = null)
        {
            string rString = "";
            int rIntReg = 0;

            try
            {
                rIntReg = 0;
                // The position is 1-based, taken from the first selected row, or 1 when nothing is
                // selected, and then capped at RowCount. An empty grid therefore shows "Registro:
                // 0 de 0", and scrolling is skipped for the resulting -1.
                if (grid_.SelectedRows.Count != 0)
                {
                    rIntReg = grid_.SelectedRows[0].Index;
                }
                rIntReg += 1;

                if (rIntReg > grid_.RowCount)
                {
                    rIntReg = grid_.RowCount;
                }
                ScrollBarDataGrid(grid_, rIntReg - 1);
            }
            catch { }

            // Built outside the try, so the text is still produced and returned even if scrolling
            // throws.
            rString = "Registro: " + rIntReg.ToString() + " de " + grid_.RowCount.ToString();

            if (nToolbar != null)
            {
                nToolbar.Text = rString;
            }
            return rString;
        }

        /// <summary>
        /// Scrolls only as far as needed to bring rowToShow into view; DisplayedRowCount(false)
        /// counts only fully visible rows. With rows 10 to 14 shown (5 rows), row 17 sets the first
        /// displayed row to 17 - 5 + 1 = 13, while row 7 sets it to 7.
        /// </summary>
        static void ScrollBarDataGrid(DataGridView grid_, int rowToShow)
        {
            // -1 arrives from ContarRegistroGrid on an empty grid.
            if (rowToShow == -1)
            {
                return;
            }

            if ((rowToShow >= 0) && (rowToShow < grid_.RowCount))
            {
                int displayedCount = grid_.DisplayedRowCount(false);
                int firstDisplayed = grid_.FirstDisplayedScrollingRowIndex;
                //Scroll up or down?
                if (rowToShow < firstDisplayed)
                {
                    grid_.FirstDisplayedScrollingRowIndex = rowToShow;
                }
                else if (rowToShow >= firstDisplayed + displayedCount)
                {
                    grid_.FirstDisplayedScrollingRowIndex = rowToShow - displayedCount + 1;
                }
            }
        }

        /// <summary>
        /// Recurpear informações do grid em variaveis de acordo hoje, somente GRIDS simples
        /// 
        /// Não usar em grides mestre e detalhe
        /// </summary>
        /// <param name="grid_">informar grid_ mestre</param>
        /// <param name="numeroColuna">coluna a ser checada</param>
        public static T RecuperaInformacaoGrid<T>(DataGridView grid_, int numeroColuna = 0)
        {
            // Starts from the value given by DBHelper.RetornoDefaultVariavel, which is returned
            // unchanged when no row is selected or the cell is null.
            object rValue = EvneNex.DB.DBHelper.RetornoDefaultVariavel<T>();
            int index = RecuperaIndexSelecionado(grid_);

            if (index != -1 && grid_.Rows[index].Cells[numeroColuna].Value != null)
            {
                // Non-null cells are converted to T by ConvertVariavel, so a cell holding "42"
                // read as int gives 42. A value that cannot be converted throws.
                rValue = ConvertVariavel<T>(grid_.Rows[index].Cells[numeroColuna].Value);
            }

            return (T)rValue;
        }

        /// <summary>
        /// Recupera o index do grid selecionado
        /// </summary>
        /// <returns>index linha selecionado do grid</returns>
        public static int RecuperaIndexSelecionado(DataGridView grid_)
        {
            int rInt = -1;
            // All three conditions must hold, otherwise -1 is returned. The index comes from the
            // first selected row, not from CurrentRow.
            if (grid_.CurrentRow != null && grid_.CurrentRow.Index > -1 && grid_.SelectedRows.Count > 0)
            {
                rInt = grid_.SelectedRows[0].Index;
            }

            return rInt;
        }

        /// <summary>
        /// Função focada na coluna checkbox do grid que recupera as linhas que foram marcadas
        /// </summary>
        /// <param name="coluna_">20 coluna onde contem o checkbox a ser alterado</param>
        public static void ChecarColunaGrid(DataGridView grid_, int coluna_)
        {
            try
            {
                // Toggles only the selected row; with no selection nothing changes.
                int indexItem = RecuperaIndexSelecionado(grid_);

                if (indexItem == -1)
                {
                    return;
                }

                int coluna_checkbox = grid_.Columns[coluna_].Index;
                // Convert.ToBoolean maps a null cell to false, so an empty check box becomes true.
                // Text that is not a boolean string throws FormatException.
                bool tagStatus = !Convert.ToBoolean(grid_.Rows[indexItem].Cells[coluna_checkbox].Value);

                grid_.Rows[indexItem].Cells[coluna_].Value = tagStatus;
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Testar se há alguma coluna checada
        /// </summary>
        /// <param name="grid_">informar grid_ mestre</param>
        /// <param name="coluna_">coluna a ser checada</param>
        /// <returns></returns>
        public static bool PossuiColunaChecada(DataGridView grid_, int coluna_)
        {
            try
            {
                foreach (DataGridViewRow row in grid_.Rows)
                {
                    // Stops at the first row whose cell converts to true. Null cells count as
                    // false, and a grid with no rows returns false.
                    if (Convert.ToBoolean(row.Cells[coluna_].Value) == true)
                    {
                        return true;
                    }
                }
            }
            catch
            {
                throw;
            }
            return false;
        }

        public static void ChecarTodosRegistrosColuna(DataGridView grid_, int coluna_, bool valor_)
        {
            // Empty grids return before any cell is touched.
            if (grid_.Columns.Count == 0)
            {
                return;
            }

            if (grid_.Rows.Count == 0)
            {
                return;
            }

            try
            {
                foreach (DataGridViewRow row in grid_.Rows)
                {
                    // Writes the same value into this column for each row, so true checks all
                    // boxes.
                    row.Cells[coluna_].Value = valor_;
                }
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Converts valor_ to T's primitive type by switching on Type.GetTypeCode. Types without a
        /// case, such as char, object or nullable types like int?, leave the result null.
        /// Conversion errors such as FormatException or OverflowException reach the caller.
        /// </summary>
        public static object ConvertVariavel<T>(object valor_)
        {
            object rValue = null;
            try
            {
                TypeCode code = Type.GetTypeCode(typeof(T));
                switch (code)
                {
                    case TypeCode.SByte:
                        rValue = Convert.ToSByte(valor_);
                        break;
                    case TypeCode.Byte:
                        rValue = Convert.ToByte(valor_);
                        break;
                    case TypeCode.Decimal:
                        rValue = Convert.ToDecimal(valor_);
                        break;
                    case TypeCode.Single:
                        rValue = Convert.ToSingle(valor_);
                        break;
                    case TypeCode.Double:
                        rValue = Convert.ToDouble(valor_);
                        break;
                    case TypeCode.Int16:
                        rValue = Convert.ToInt16(valor_);
                        break;
                    // Integer targets round rather than truncate, to the even number on a tie: 3.7
                    // gives 4 and 2.5 gives 2.
                    case TypeCode.Int32:
                        rValue = Convert.ToInt32(valor_);
                        break;
                    case TypeCode.Int64:
                        rValue = Convert.ToInt64(valor_);
                        break;
                    case TypeCode.UInt16:
                        rValue = Convert.ToUInt16(valor_);
                        break;
                    case TypeCode.UInt32:
                        rValue = Convert.ToUInt32(valor_);
                        break;
                    case TypeCode.UInt64:
                        rValue = Convert.ToUInt64(valor_);
                        break;
                    case TypeCode.Boolean:
                        rValue = Convert.ToBoolean(valor_);
                        break;
                    case TypeCode.DateTime:
                        rValue = Convert.ToDateTime(valor_);
                        break;
                    case TypeCode.String:
                        rValue = Convert.ToString(valor_);
                        break;
                }
            }
            catch
            {
                throw;
            }
            return rValue;
        }
    }
}
