/*
 * This service backs a selection form that gathers collector-import candidates and then hands the
 * chosen ones to the panel's grid. ValidarCamposIncluir checks the form's filters.
 * ExecutarProcessamentos then builds SQL filters with CarregarFiltros and runs each processing
 * type listed in listaColetorProcessamentos. InserirItens appends the results to the form grid and
 * skips rows that are already there. ValidarCamposExcluir and ExcluirRegistros remove checked
 * rows. ValidarCamposConfirmar and ConfirmarRegistros copy every row into the panel grid and close
 * the form. Each public step catches its own exceptions, logs and shows them, and returns false.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using CydeRo.Model.Processamentos.ProcessamentoRegistros.ImportacaoColetor;
using EvneNex.DTO.Processamentos.ProcessamentoRegistros;
using EvneNex.Model;

namespace CydeRo.Model.Processamentos.ProcessamentoRegistros.ImportacaoColetor
{
    public class ImportacaoColetorSelecionadoService
    {
        /// <summary>
        /// The selection form whose filter controls and grid every method reads or changes.
        /// </summary>
        private ImportacaoColetorSelecionado _formImpColetorSelecionado;
        /// <summary>
        /// Rebuilt on each ExecutarProcessamentos call and filled by the processing routines. It is
        /// public, so it still holds the last run's results afterwards.
        /// </summary>
        public List<DadosImportacaoColetorSelecionadoDto> _listaItensSelecionadoDto;
        /// <summary>
        /// The panel form that receives confirmed rows and whose grid is checked for duplicates.
        /// </summary>
        FrmPainel _formPainel;
        /// <summary>
        /// Processing types to run. Nothing in this class adds to the list, so it must be filled
        /// from outside before ValidarCamposIncluir and ExecutarProcessamentos are called.
        /// </summary>
        public List<TipoProcImpColetorEnum> listaColetorProcessamentos = new List<TipoProcImpColetorEnum>();

        /// <summary>
        /// Keeps both form references for the service's lifetime. No other setup is done, so the
        /// forms must already have their controls created.
        /// </summary>
        public ImportacaoColetorSelecionadoService(ImportacaoColetorSelecionado formImpColetorSelecionado, FrmPainel formPainel)
        {
            _formImpColetorSelecionado = formImpColetorSelecionado;
            _formPainel = formPainel;
        }

        /// <summary>
        /// Runs the checks in order and stops at the first failure, showing one message and
        /// returning false. Returns true only when the filial, both dates, the processing list and
        /// the date range all pass.
        /// </summary>
        public bool ValidarCamposIncluir()
        {
            try
            {
                if (String.IsNullOrEmpty(_formImpColetorSelecionado.cboImportacaoFilial.Text))
                {
                    MessageBox.Show(_formImpColetorSelecionado, "É necessário informar a Filial.",
                        "Importação Coletor",
                        MessageBoxButtons.OK, MessageBoxIcon.Information);
                    return false;
                }

                // The date text is checked here before any Convert.ToDateTime call below, so those
                // conversions run only on text this check accepted.
                if (!EvneNex.Util.IsDate(_formImpColetorSelecionado.dtImportacaoInicio.Text))
                {
                    MessageBox.Show(_formImpColetorSelecionado, "Campo de Data Início não está com um valor de data correto, verifique!",
                        "Importação Coletor",
                        MessageBoxButtons.OK, MessageBoxIcon.Information);
                    return false;
                }

                if (!EvneNex.Util.IsDate(_formImpColetorSelecionado.dtImportacaoFim.Text))
                {
                    MessageBox.Show(_formImpColetorSelecionado, "Campo de Data Fim não está com um valor de data correto, verifique!",
                        "Importação Coletor",
                        MessageBoxButtons.OK, MessageBoxIcon.Information);
                    return false;
                }

                // Covers both a null list and an empty one, so ExecutarProcessamentos is not
                // reached with nothing to run.
                if (listaColetorProcessamentos == null || !(listaColetorProcessamentos.Count > 0))
                {
                    MessageBox.Show(_formImpColetorSelecionado, "Não há nenhum tipo de processamento selecionado, verifique!",
                        "Importação Coletor",
                        MessageBoxButtons.OK, MessageBoxIcon.Information);
                    return false;
                }

                // Only the date parts are compared, so equal start and end dates pass.
                if (Convert.ToDateTime(_formImpColetorSelecionado.dtImportacaoFim.Text).Date < Convert.ToDateTime(_formImpColetorSelecionado.dtImportacaoInicio.Text).Date)
                {
                    MessageBox.Show(_formImpColetorSelecionado, "Data FIM não pode ser menor que a data INÍCIO.", "Importacao Coletor",
                        MessageBoxButtons.OK, MessageBoxIcon.Information);
                    return false;
                }

                // Together with the year check below, this limits the range to one calendar month.
                // A January start and a January end a year later pass this test but fail the next
                // one. CarregarFiltros relies on this when it picks a single monthly table from
                // the start date.
                if (Convert.ToDateTime(_formImpColetorSelecionado.dtImportacaoFim.Text).Date.Month != Convert.ToDateTime(_formImpColetorSelecionado.dtImportacaoInicio.Text).Date.Month)
                {
                    MessageBox.Show(_formImpColetorSelecionado, "Os filtros devem ser executados dentro de um mesmo mês e mesmo ano.", "Importação Coletor",
                        MessageBoxButtons.OK, MessageBoxIcon.Information);
                    return false;
                }

                if (Convert.ToDateTime(_formImpColetorSelecionado.dtImportacaoFim.Text).Date.Year != Convert.ToDateTime(_formImpColetorSelecionado.dtImportacaoInicio.Text).Date.Year)
                {
                    MessageBox.Show(_formImpColetorSelecionado, "Os filtros devem ser executados dentro de um mesmo mês e mesmo ano.", "Importação Coletor",
                        MessageBoxButtons.OK, MessageBoxIcon.Information);
                    return false;
                }

                return true;
            }
            catch (Exception ex)
            {
                // Exception text and stack trace go both to the log and to the user, and
                // validation is treated as failed.
                string erro = "Erro ao validar os campos: " + ex.Message + " / " + ex.StackTrace;
                EvneNex.Util.CriarLog(erro, "ImportacaoColetorSelecionadoService", "ValidarCamposIncluir", false, true, false, false);
                MessageBox.Show(_formImpColetorSelecionado, erro,
                     "Importação Coletor",
                     MessageBoxButtons.OK, MessageBoxIcon.Information);
                return false;
            }
        }

        /// <summary>
        /// Removes the rows whose selection column is checked. Returns false when the grid is empty
        /// or nothing is checked, and shows no message in either case.
        /// </summary>
        internal bool ExcluirRegistros()
        {
            try
            {
                // The checked rows are gathered first and removed afterwards, because removing
                // rows while enumerating the same Rows collection would change it during the loop.
                List<DataGridViewRow> rows = new List<DataGridViewRow>();

                if (_formImpColetorSelecionado.dgImportacaoColetorSelecionado.Rows.Count > 0)
                {
                    foreach (DataGridViewRow dgrRow in _formImpColetorSelecionado.dgImportacaoColetorSelecionado.Rows)
                    {
                        // A null cell converts to false. The value 1 written by InserirItens
                        // converts to true.
                        if (Convert.ToBoolean(dgrRow.Cells[_formImpColetorSelecionado.dgImportacaoColetorSelecionado.Columns["importacaoSelecionado"].Index].Value))
                            rows.Add(dgrRow);
                    }

                    if (rows.Count == 0)
                        return false;

                    // Each removal looks the row up again by its current Index. Earlier removals
                    // shift the indexes, but each row object reports its own updated index.
                    foreach (DataGridViewRow row in rows)
                        _formImpColetorSelecionado.dgImportacaoColetorSelecionado.Rows.Remove(_formImpColetorSelecionado.dgImportacaoColetorSelecionado.Rows[row.Index]);

                    _formImpColetorSelecionado.dgImportacaoColetorSelecionado.Refresh();
                    return true;
                }
                return false;
            }
            catch (Exception ex)
            {
                string erro = "Erro ao excluir registros: " + ex.Message + " / " + ex.StackTrace;
                EvneNex.Util.CriarLog(erro, "ImportacaoColetorSelecionadoService", "ExcluirRegistros", false, true, false, false);
                MessageBox.Show(_formImpColetorSelecionado, erro,
                     "Importação Coletor",
                     MessageBoxButtons.OK, MessageBoxIcon.Information);
                return false;
            }
        }

        /// <summary>
        /// Copies every row of the selection grid, checked or not, into the panel grid. It then
        /// clears and closes the selection form. This method does no checks of its own;
        /// ValidarCamposConfirmar does them.
        /// </summary>
        public bool ConfirmarRegistros()
        {
            try
            {
                foreach (DataGridViewRow dgrRowSelecionado in _formImpColetorSelecionado.dgImportacaoColetorSelecionado.Rows)
                {
                    DataGridViewRow newRow = new DataGridViewRow();
                    // The cells are created from the panel grid so the new row has that grid's
                    // columns, and its cells can be addressed by the panel's column names.
                    newRow.CreateCells(_formPainel.dgImportacaoColetor);
                    newRow.Cells[_formPainel.dgImportacaoColetor.Columns["devolucaoSelecionado"].Index].Value = true;
                    newRow.Cells[_formPainel.dgImportacaoColetor.Columns["devolucaoFilial"].Index].Value = dgrRowSelecionado.Cells[_formImpColetorSelecionado.dgImportacaoColetorSelecionado.Columns["importacaoFilial"].Index].Value;
                    newRow.Cells[_formPainel.dgImportacaoColetor.Columns["devolucaoCaixa"].Index].Value = dgrRowSelecionado.Cells[_formImpColetorSelecionado.dgImportacaoColetorSelecionado.Columns["importacaoCaixa"].Index].Value;
                    // The stored date text is parsed again and written back as dd/MM/yyyy, the
                    // same format ValidarCamposConfirmar compares on the panel side.
                    newRow.Cells[_formPainel.dgImportacaoColetor.Columns["devolucaoData"].Index].Value = Convert.ToDateTime(dgrRowSelecionado.Cells[_formImpColetorSelecionado.dgImportacaoColetorSelecionado.Columns["importacaoData"].Index].Value).ToString("dd/MM/yyyy");
                    newRow.Cells[_formPainel.dgImportacaoColetor.Columns["devolucaoRV"].Index].Value = dgrRowSelecionado.Cells[_formImpColetorSelecionado.dgImportacaoColetorSelecionado.Columns["importacaoRV"].Index].Value;
                    newRow.Cells[_formPainel.dgImportacaoColetor.Columns["devolucaoValorTotal"].Index].Value = dgrRowSelecionado.Cells[_formImpColetorSelecionado.dgImportacaoColetorSelecionado.Columns["importacaoValorTotal"].Index].Value;
                    newRow.Cells[_formPainel.dgImportacaoColetor.Columns["devolucaoCodigoColeta"].Index].Value = dgrRowSelecionado.Cells[_formImpColetorSelecionado.dgImportacaoColetorSelecionado.Columns["importacaoCodigoColeta"].Index].Value;
                    // Every copied row starts checked and with this status text.
                    newRow.Cells[_formPainel.dgImportacaoColetor.Columns["devolucaoSituacao"].Index].Value = "Aguardando processamento...";

                    _formPainel.dgImportacaoColetor.Rows.Add(newRow);
                }

                if (_formImpColetorSelecionado.dgImportacaoColetorSelecionado.Rows.Count > 0)
                {
                    // The grid is cleared before Close so no rows are left on the form.
                    _formImpColetorSelecionado.dgImportacaoColetorSelecionado.Rows.Clear();
                }
                _formImpColetorSelecionado.Close();

                // The panel's execute button is enabled only when its grid has rows after the
                // copy, including rows that were there before.
                if (_formPainel.dgImportacaoColetor.Rows.Count > 0)
                {
                    _formPainel.btnDevolucaoExecutar.Enabled = true;
                }

                return true;
            }
            catch (Exception ex)
            {
                string erro = "Erro ao finalizar a importação dos itens: " + ex.Message + " / " + ex.StackTrace;
                EvneNex.Util.CriarLog(erro, "ImportacaoColetorSelecionadoService", "ConfirmarRegistros", false, true, false, false);
                MessageBox.Show(_formImpColetorSelecionado, erro,
                    "Importação Coletor",
                    MessageBoxButtons.OK, MessageBoxIcon.Information);
                return false;
            }
        }

        /// <summary>
        /// Returns false and shows a message when the selected processings find nothing. Otherwise
        /// it returns the result of inserting the found items into the grid.
        /// </summary>
        public bool ExecutarProcessamentos()
        {
            try
            {
                //carregar os dados basicos de filtros
                WSFiltros filtros = CarregarFiltros();

                // A fresh list per run, so results from an earlier run are not inserted twice.
                // Rows already in the grid are still handled by the duplicate check in
                // InserirItens.
                _listaItensSelecionadoDto = new List<DadosImportacaoColetorSelecionadoDto>();

                foreach (TipoProcImpColetorEnum item in listaColetorProcessamentos)
                {
                    switch (item)
                    {
                        // RVSemRelacionamento is the only type with a handler. Any other value in
                        // the list is passed over silently.
                        case TipoProcImpColetorEnum.RVSemRelacionamento:
                            // The routine appends to the shared list through the ref parameter.
                            // Its bool result is ignored, so a failed query just adds nothing.
                            RVSemRelacionamento.Executar(filtros, ref _listaItensSelecionadoDto);
                            break;
                        default:
                            break;
                    }
                }

                if (!(_listaItensSelecionadoDto.Count > 0))
                {
                    MessageBox.Show(_formImpColetorSelecionado, "Não foram encontrados registros com os filtros informados, verifique.",
                        "Importação Coletor",
                        MessageBoxButtons.OK, MessageBoxIcon.Information);
                    return false;
                }

                // InserirItens has no try block of its own, so a failure while building rows is
                // caught and logged by the handler below.
                return InserirItens(_listaItensSelecionadoDto);
            }
            catch (Exception ex)
            {
                EvneNex.Util.CriarLog("Erro ao executar processamentos: " + ex.Message + " / " + ex.StackTrace, "ImportacaoColetorSelecionadoService", "ExecutarProcessamentos", false, true, false, false);
                MessageBox.Show(_formImpColetorSelecionado, "Erro ao executar processamentos: " + ex.Message + " / " + ex.StackTrace,
                    "Importação Coletor",
                    MessageBoxButtons.OK, MessageBoxIcon.Information);
                return false;
            }
        }

        /// <summary>
        /// Adds one grid row per item that is not already present. It always returns true when no
        /// exception occurs.
        /// </summary>
        private bool InserirItens(List<DadosImportacaoColetorSelecionadoDto> listaItensSelecionadoDto)
        {
            foreach (DadosImportacaoColetorSelecionadoDto item in listaItensSelecionadoDto)
            {
                // Duplicates are matched on filial, date, caixa, RV and processing id, so one RV
                // found by two different processing types gives two rows.
                if (ValidaItemExisteGRID(item)) continue;

                DataGridViewRow newRow = new DataGridViewRow();
                newRow.CreateCells(_formImpColetorSelecionado.dgImportacaoColetorSelecionado);
                newRow.Cells[_formImpColetorSelecionado.dgImportacaoColetorSelecionado.Columns["importacaoFilial"].Index].Value = item.dadosImportacaoColetor.Loja;
                newRow.Cells[_formImpColetorSelecionado.dgImportacaoColetorSelecionado.Columns["importacaoData"].Index].Value = item.dadosImportacaoColetor.Data.ToString("dd/MM/yyyy");
                // Pads the caixa to three digits, so 7 becomes "007".
                newRow.Cells[_formImpColetorSelecionado.dgImportacaoColetorSelecionado.Columns["importacaoCaixa"].Index].Value = String.Format("{0:D3}", item.dadosImportacaoColetor.Caixa);
                // Pads the RV to six digits, so 1234 becomes "001234". ValidaItemExisteGRID parses
                // these padded texts back to numbers to compare them.
                newRow.Cells[_formImpColetorSelecionado.dgImportacaoColetorSelecionado.Columns["importacaoRV"].Index].Value = String.Format("{0:D6}", item.dadosImportacaoColetor.RV);

                newRow.Cells[_formImpColetorSelecionado.dgImportacaoColetorSelecionado.Columns["importacaoValorTotal"].Index].Value = Convert.ToString(EvneNex.Util.Moeda(Convert.ToDecimal(item.dadosImportacaoColetor.ValorTotal), 2));
                newRow.Cells[_formImpColetorSelecionado.dgImportacaoColetorSelecionado.Columns["importacaoCodigoColeta"].Index].Value = item.dadosImportacaoColetor.codColetor;

                // The enum's integer value is stored so the duplicate check can compare processing
                // types numerically.
                newRow.Cells[_formImpColetorSelecionado.dgImportacaoColetorSelecionado.Columns["importacaoIDProcessamento"].Index].Value = Convert.ToInt32(item.tipoProcImpColetor);
                newRow.Cells[_formImpColetorSelecionado.dgImportacaoColetorSelecionado.Columns["importacaoTipoProcessamento"].Index].Value = RetornarNomeProcessamento(item);

                // The row starts checked. Convert.ToBoolean turns 1 into true in ExcluirRegistros
                // and ValidarCamposExcluir.
                newRow.Cells[_formImpColetorSelecionado.dgImportacaoColetorSelecionado.Columns["importacaoSelecionado"].Index].Value = 1;
                _formImpColetorSelecionado.dgImportacaoColetorSelecionado.Rows.Add(newRow);
            }

            return true;
        }

        /// <summary>
        /// Gives the display name for a processing type. Types without a case fall back to the enum
        /// member's name.
        /// </summary>
        private static string RetornarNomeProcessamento(DadosImportacaoColetorSelecionadoDto dto)
        {
            switch (dto.tipoProcImpColetor)
            {
                case TipoProcImpColetorEnum.RVSemRelacionamento:
                    return "RV Sem Relacionamento e pulo sequencial de CFe";
                default:
                    return dto.tipoProcImpColetor.ToString();
            }
        }

        /// <summary>
        /// Scans every row of the selection grid for one matching the item, so each call costs one
        /// pass over the grid. Numeric cells are converted back from their padded text, so "007"
        /// matches a caixa of 7. Dates are compared as yyyy-MM-dd strings, so only the day matters.
        /// </summary>
        private bool ValidaItemExisteGRID(DadosImportacaoColetorSelecionadoDto _dto)
        {
            foreach (DataGridViewRow dgrRow in _formImpColetorSelecionado.dgImportacaoColetorSelecionado.Rows)
            {
                if (Convert.ToInt32(dgrRow.Cells[_formImpColetorSelecionado.dgImportacaoColetorSelecionado.Columns["importacaoFilial"].Index].Value) == Convert.ToInt32(_dto.dadosImportacaoColetor.Loja) &&
                    Convert.ToDateTime(dgrRow.Cells[_formImpColetorSelecionado.dgImportacaoColetorSelecionado.Columns["importacaoData"].Index].Value).ToString("yyyy-MM-dd") == Convert.ToDateTime(_dto.dadosImportacaoColetor.Data).ToString("yyyy-MM-dd") &&
                    Convert.ToInt32(dgrRow.Cells[_formImpColetorSelecionado.dgImportacaoColetorSelecionado.Columns["importacaoCaixa"].Index].Value) == Convert.ToInt32(_dto.dadosImportacaoColetor.Caixa) &&
                    Convert.ToInt64(dgrRow.Cells[_formImpColetorSelecionado.dgImportacaoColetorSelecionado.Columns["importacaoRV"].Index].Value) == Convert.ToInt64(_dto.dadosImportacaoColetor.RV) &&
                    Convert.ToInt32(dgrRow.Cells[_formImpColetorSelecionado.dgImportacaoColetorSelecionado.Columns["importacaoIDProcessamento"].Index].Value) == Convert.ToInt32(_dto.tipoProcImpColetor))
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Turns the form's filial and dates into the values the processing routines use in their
        /// SQL. The lf and lc aliases in the date filters must match the aliases in those routines'
        /// queries.
        /// </summary>
        private WSFiltros CarregarFiltros()
        {
            // --------------------------------------------------------------
            // carregar os filtros
            // --------------------------------------------------------------

            WSFiltros filtros = new WSFiltros();

            // Parsing to int and back drops leading zeros, so "005" becomes "5". This form is used
            // in comparisons like wp.loja = 5.
            filtros.loja = Convert.ToInt32(_formImpColetorSelecionado.cboImportacaoFilial.Text).ToString();

            filtros.dataInicio = Convert.ToDateTime(_formImpColetorSelecionado.dtImportacaoInicio.Text).ToString("yyyy-MM-dd");
            filtros.dataFinal = Convert.ToDateTime(_formImpColetorSelecionado.dtImportacaoFim.Text).ToString("yyyy-MM-dd");

            // The table name uses the filial padded to three digits and the start date's yyMM. A
            // filial of 12 gives "log012fin" followed by two year digits and two month digits.
            // Only the start date picks the month, which is why validation keeps both dates in one
            // month.
            filtros.nomeTabelaLogFin = "log" + Convert.ToInt32(_formImpColetorSelecionado.cboImportacaoFilial.Text).ToString("000") + "fin" + Convert.ToDateTime(_formImpColetorSelecionado.dtImportacaoInicio.Text).ToString("yyMM");
            filtros.nomeTabelaLogCFe = "log" + Convert.ToInt32(_formImpColetorSelecionado.cboImportacaoFilial.Text).ToString("000") + "cfe" + Convert.ToDateTime(_formImpColetorSelecionado.dtImportacaoInicio.Text).ToString("yyMM");

            // These strings were just produced by ToString, so this test always passes here.
            if (!String.IsNullOrEmpty(filtros.dataInicio) && !String.IsNullOrEmpty(filtros.dataFinal))
            {
                DateTime dtInicio = Convert.ToDateTime(filtros.dataInicio);
                DateTime dtFim = Convert.ToDateTime(filtros.dataFinal);

                // Equal dates give an equality filter. Different dates give an inclusive range
                // with both ends included.
                if (dtInicio == dtFim)
                {
                    // The clause is appended to whatever value the field already holds, and it
                    // begins with AND so it can follow an existing WHERE condition.
                    filtros.csqlFiltroWS += " AND ws.data = '" + dtInicio.ToString("yyyy-MM-dd") + "'";
                    filtros.csqlFiltroLogCFe += " AND lc.dt_doc = '" + dtInicio.ToString("yyyy-MM-dd") + "'";
                    filtros.csqlFiltroLogFin += " AND lf.data = '" + dtInicio.ToString("yyyy-MM-dd") + "'";
                }
                else
                {
                    filtros.csqlFiltroWS = filtros.csqlFiltroWS + " AND ws.data >= '" + dtInicio.ToString("yyyy-MM-dd") + "' and ws.data <= '" + dtFim.ToString("yyyy-MM-dd") + "'";
                    filtros.csqlFiltroLogCFe = filtros.csqlFiltroLogCFe + " AND lc.dt_doc >= '" + dtInicio.ToString("yyyy-MM-dd") + "' and lc.dt_doc <= '" + dtFim.ToString("yyyy-MM-dd") + "'";
                    filtros.csqlFiltroLogFin = filtros.csqlFiltroLogFin + " AND lf.data >= '" + dtInicio.ToString("yyyy-MM-dd") + "' and lf.data <= '" + dtFim.ToString("yyyy-MM-dd") + "'";
                }
            }

            return filtros;
        }

        /// <summary>
        /// Blocks confirmation when the grid is empty, or when any row already has a collection
        /// code or duplicates a panel row. Only the last problem found is kept in the message,
        /// because each match overwrites the previous one.
        /// </summary>
        public bool ValidarCamposConfirmar()
        {
            try
            {
                string mensagem = "";
                string mensagemAux = "";

                if (!(_formImpColetorSelecionado.dgImportacaoColetorSelecionado.Rows.Count > 0))
                {
                    MessageBox.Show(_formImpColetorSelecionado, "Não há registros no GRID, verifique.", "Importação Coletor Selecionado",
                           MessageBoxButtons.OK, MessageBoxIcon.Information);
                    return false;
                }

                //percorre o GRID para verificar se já foi efetuado algum processamento para esta RV, 
                //caso tenha processamento não pode importar o registro.
                foreach (DataGridViewRow dgr in _formImpColetorSelecionado.dgImportacaoColetorSelecionado.Rows)
                {
                    // An empty cell converts to 0 and passes. Any positive code marks an RV that
                    // has already been collected.
                    if (Convert.ToInt64(dgr.Cells[_formImpColetorSelecionado.dgImportacaoColetorSelecionado.Columns["importacaoCodigoColeta"].Index].Value) > 0)
                    {
                        mensagem = "RV" + String.Format("{0:D3}", dgr.Cells[_formImpColetorSelecionado.dgImportacaoColetorSelecionado.Columns["importacaoRV"].Index].Value) + " já foi efetuado coleta de número " +
                        Convert.ToInt64(dgr.Cells[_formImpColetorSelecionado.dgImportacaoColetorSelecionado.Columns["importacaoCodigoColeta"].Index].Value).ToString();
                    }

                    //percorro o grid do painel para ver se a RV que estou importando é duplicada
                    //caso existir enviar mensagem de erro
                    foreach (DataGridViewRow dgrPainel in _formPainel.dgImportacaoColetor.Rows)
                    {
                        // Panel rows are matched on date, caixa and RV only; the filial is not
                        // compared. A panel row with the same RV from another filial on the same
                        // day and caixa is still reported as a duplicate.
                        if (Convert.ToDateTime(dgrPainel.Cells[_formPainel.dgImportacaoColetor.Columns["devolucaoData"].Index].Value).ToString("dd/MM/yyyy") == Convert.ToDateTime(dgr.Cells[_formImpColetorSelecionado.dgImportacaoColetorSelecionado.Columns["importacaoData"].Index].Value).ToString("dd/MM/yyyy") &&
                            Convert.ToInt32(dgrPainel.Cells[_formPainel.dgImportacaoColetor.Columns["devolucaoCaixa"].Index].Value) == Convert.ToInt32(dgr.Cells[_formImpColetorSelecionado.dgImportacaoColetorSelecionado.Columns["importacaoCaixa"].Index].Value) &&
                            Convert.ToInt64(dgrPainel.Cells[_formPainel.dgImportacaoColetor.Columns["devolucaoRV"].Index].Value) == Convert.ToInt32(dgr.Cells[_formImpColetorSelecionado.dgImportacaoColetorSelecionado.Columns["importacaoRV"].Index].Value))
                        {
                            mensagem = "RV" + String.Format("{0:D3}", dgr.Cells[_formImpColetorSelecionado.dgImportacaoColetorSelecionado.Columns["importacaoRV"].Index].Value) + " em duplicidade, verifique.";
                        }
                    }
                }

                if (!String.IsNullOrEmpty(mensagem))
                {
                    MessageBox.Show(_formImpColetorSelecionado, "Não é possível continuar, existem registros com inconsistência: \n" + mensagem, "Importação Coletor Selecionado",
                        MessageBoxButtons.OK, MessageBoxIcon.Information);
                    return false;
                }

                return true;
            }
            catch (Exception ex)
            {
                string erro = "Erro ao validar os campos: " + ex.Message + " / " + ex.StackTrace;
                EvneNex.Util.CriarLog(erro, "ImportacaoColetorSelecionadoService", "ValidarCamposConfirmar", false, true, false, false);
                MessageBox.Show(_formImpColetorSelecionado, erro,
                     "Importação Coletor",
                     MessageBoxButtons.OK, MessageBoxIcon.Information);
                return false;
            }
        }

        /// <summary>
        /// Counts the checked rows in the grid's first column and asks for confirmation, with
        /// singular or plural wording. A disabled or empty grid counts as zero selected and is
        /// rejected.
        /// </summary>
        public bool ValidarCamposExcluir()
        {
            try
            {
                long _itensSelecionados = 0;
                if (_formImpColetorSelecionado.dgImportacaoColetorSelecionado.Enabled && _formImpColetorSelecionado.dgImportacaoColetorSelecionado.Rows.Count > 0)
                {
                    foreach (DataGridViewRow itemRow in _formImpColetorSelecionado.dgImportacaoColetorSelecionado.Rows)
                    {
                        // The first column is read by position, while ExcluirRegistros finds the
                        // selection column by name. Both must refer to the same column for the
                        // count and the deletion to agree.
                        if (Convert.ToBoolean(itemRow.Cells[0].Value))
                            _itensSelecionados++;
                    }
                }

                if (_itensSelecionados == 0)
                {
                    MessageBox.Show(_formImpColetorSelecionado, "É necessário selecionar pelo menos um registro no GRID para realizar a exclusão.",
                        "CydeRo Painel",
                        MessageBoxButtons.OK, MessageBoxIcon.Information);
                    return false;
                }
                else if (_itensSelecionados > 1)
                {
                    // The count is shown with at least two digits, so 3 appears as "03". The
                    // dialog gets no owner window, unlike the other messages here.
                    if (MessageBox.Show("Serão excluídos " + _itensSelecionados.ToString("00") + " registros. Deseja realmente continuar a execução?",
                        "Importação Coletor",
                        MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) == DialogResult.No)
                        return false;
                }
                else
                {
                    if (MessageBox.Show("Será excluído " + _itensSelecionados.ToString("00") + " registro. Deseja realmente continuar a execução?",
                        "Importação Coletor",
                        MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) == DialogResult.No)
                        return false;
                }

                return true;
            }
            catch (Exception ex)
            {
                string erro = "Erro ao validar os campos: " + ex.Message + " / " + ex.StackTrace;
                EvneNex.Util.CriarLog(erro, "ImportacaoColetorSelecionadoService", "ValidarCamposExcluir", false, true, false, false);
                MessageBox.Show(_formImpColetorSelecionado, erro,
                     "Importação Coletor",
                     MessageBoxButtons.OK, MessageBoxIcon.Information);
                return false;
            }
        }
    }
}
