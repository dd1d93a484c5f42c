/*
 * Applies one stock movement for a product in a company and spreads it across several tables.
 * RequisicaoAsync is the entry point. It can adjust the reserved quantity, then take one of three
 * paths: explode a composite product's components, split a dismembered product by percentage and
 * return early, or update the product's own balance directly. It then logs the movement in a
 * monthly table, can record turnover in the esd buckets, and can rebalance picking addresses.
 * Every lookup goes through the one shared _filtroController, which each helper clears and refills
 * before its query, so lookups run one after another, each awaited. Each step catches and logs its
 * own exceptions, so a failed step does not stop the steps after it.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using System.Reflection;
using System.Threading.Tasks;
using MideZo.Models.Geral;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using EvneNex;
using EvneNex.DB;
using EvneNex.Interface;

namespace MideZo.Services.Comercial.Requisicao
{
    /// <summary>
    /// Movimentacao de estoque
    /// (RequisicaoAsync, Mov_Composicao, Saldo_Estoque, MovimentacaoEstoque, MovimentaEstoquePicking).
    ///
    /// Usa IDalController (RecuperaObjeto/RecuperaLista) para as buscas
    /// e BaseModel.ExecutaQuery para os updates.
    /// </summary>
    internal class RequisicaoService
    {
        /// <summary>
        /// Runs the typed reads. Table and WHERE clause come from _filtroController, whose state is
        /// overwritten by every lookup helper.
        /// </summary>
        private readonly IDalController _dalController;
        private readonly IFiltrosController _filtroController;

        /// <summary>
        /// Both dependencies are resolved from ServiceInjector at construction; nothing is passed
        /// in.
        /// </summary>
        public RequisicaoService()
        {
            _dalController = ServiceInjector.RecuperaServico<IDalController>();
            _filtroController = ServiceInjector.RecuperaServico<IFiltrosController>();
        }

        #region Requisicao (metodo principal de movimentacao de estoque)

        /// <summary>
        /// operacao and origem are compared with "E" and "S" further down. c_ESL_ORIGEM is stored
        /// as the modulo column of the movement row. Errors are logged and not rethrown, so the
        /// returned task completes even when a step failed.
        /// </summary>
        public async Task RequisicaoAsync(
            DateTime d_ESL_EMIS,
            string n_ESL_DOC,
            long produtoId,
            int empresaId,
            string unidadeMedida,
            decimal n_ESL_QTD,
            string operacao,
            string origem,
            long clienteId,
            string c_ESL_ORIGEM,
            bool bGiroProduto = false,
            bool bTipoDtMov = false,
            bool bMovComposicao = true,
            bool bSimples = false,
            bool bPedidoVenda = false,
            DateTime? dDataGiro = null,
            bool bTipoDtGiro = false,
            long pv_QNGL = 0,
            int iTipoReserva = 0,
            bool bQuebraAplicada = false,
            DateTime? DataMovimentacao_ = null,
            string sDescricaoDetalhada = "")
        {
            try
            {
                // The picking step at the end runs only when WMS_HABILITADO is 1 and X_CUSTOMIZAR
                // contains "25". A null X_CUSTOMIZAR counts as not containing it.
                var wmsHabilitado = Helper.RecuperarParametro<int>("WMS_HABILITADO") == 1;
                var xCustomizar_ = Helper.RecuperarParametro<string>("X_CUSTOMIZAR");
                var xCustomizar25 = xCustomizar_ != null && xCustomizar_.Contains("25");

                // The extended text ends up in the hist column of the movement rows, including the
                // component history built in Mov_ComposicaoAsync.
                if (!string.IsNullOrEmpty(sDescricaoDetalhada))
                    n_ESL_DOC = n_ESL_DOC + " " + sDescricaoDetalhada;

                if (dDataGiro == null)
                    dDataGiro = d_ESL_EMIS;

                // --- Reserva estoque do produto se for o caso ---
                if (iTipoReserva > 0)
                    AtualizaEstoqueReservado(iTipoReserva, produtoId, empresaId, n_ESL_QTD, d_ESL_EMIS, c_ESL_ORIGEM);

                // Busca produto
                var produto = await BuscarProdutoCompleto(produtoId, empresaId);

                // --- Movimenta composição ---
                if (bMovComposicao)
                {
                    // In this branch the parent's own balance is not updated; only its components
                    // are, through the queue in Mov_ComposicaoAsync. The parent still gets a
                    // movement row below.
                    if (produto.Es1_BaixaComposto == 1 && produto.Es1_Composto == 1 && produto.Composicao.Count > 0)
                    {
                        await Mov_ComposicaoAsync(produtoId, d_ESL_EMIS, empresaId, operacao, n_ESL_QTD, origem,
                            c_ESL_ORIGEM, n_ESL_DOC, bTipoDtMov, bGiroProduto);
                    }
                    else if (produto.Es1_Desmembramento == 1 && produto.Composicao.Count > 0)
                    {
                        foreach (var es1c in produto.Composicao)
                        {
                            // Worked example: n_ESL_QTD 10 and Es1_Quebra 5 with bQuebraAplicada
                            // false gives 10 - 0.5 = 9.5. A component with Es1_Quant 40 then gets
                            // 9.5 * 40 / 100 = 3.8, so Es1_Quant is read as a percentage here.
                            decimal nTotalLiqDesassembledo = n_ESL_QTD;
                            if (produto.Es1_Quebra > 0 && !bQuebraAplicada)
                                nTotalLiqDesassembledo -= (nTotalLiqDesassembledo * produto.Es1_Quebra / 100);
                            nTotalLiqDesassembledo = nTotalLiqDesassembledo * es1c.Es1_Quant / 100;

                            // When the dismembered product is also flagged composto, each
                            // component's balance and movement row are written directly.
                            // bQuebraJaCalculada is true so the loss is not applied a second time.
                            // Otherwise the quantity is handed to Mov_ComposicaoAsync using
                            // es1c.Es1_Cod.
                            if (produto.Es1_Composto == 1)
                            {
                                await Saldo_EstoqueAsync(es1c.Es1_Item, empresaId, operacao, d_ESL_EMIS, nTotalLiqDesassembledo,
                                    origem, bSimples, bPedidoVenda, pv_QNGL);
                                await MovimentarEstoqueAsync(es1c.Es1_Item, empresaId, bTipoDtMov, d_ESL_EMIS, nTotalLiqDesassembledo,
                                    n_ESL_DOC, origem, operacao, c_ESL_ORIGEM, bGiroProduto, produtoId, true, DataMovimentacao_);
                            }
                            else
                            {
                                await Mov_ComposicaoAsync(es1c.Es1_Cod, d_ESL_EMIS, empresaId, operacao, nTotalLiqDesassembledo,
                                    origem, c_ESL_ORIGEM, n_ESL_DOC, bTipoDtMov, bGiroProduto);
                            }
                        }
                        // Returning here skips turnover, the parent's movement row and the picking
                        // step for a dismembered product.
                        return;
                    }
                    else
                    {
                        // Plain product: the requested quantity goes straight to its own balance.
                        await Saldo_EstoqueAsync(produtoId, empresaId, operacao, d_ESL_EMIS, n_ESL_QTD, origem,
                            bSimples, bPedidoVenda, pv_QNGL);
                    }
                }
                else
                {
                    // With bMovComposicao false the composition is ignored and the product itself
                    // is always moved.
                    await Saldo_EstoqueAsync(produtoId, empresaId, operacao, d_ESL_EMIS, n_ESL_QTD, origem,
                        bSimples, bPedidoVenda, pv_QNGL);
                }

                if (bGiroProduto)
                    Gravar_Giro(produtoId, empresaId, operacao, d_ESL_EMIS, n_ESL_QTD, origem, bTipoDtGiro);

                // bQuebraJaCalculada is false, so the row logs the quantity reduced by the
                // product's Es1_Quebra. The balance above received the full quantity.
                await MovimentarEstoqueAsync(produtoId, empresaId, bTipoDtMov, d_ESL_EMIS, n_ESL_QTD, n_ESL_DOC,
                    origem, operacao, c_ESL_ORIGEM, bGiroProduto, 0L, false, DataMovimentacao_);

                // Runs after the balance update because it reads es1.es2_qatu to compute the
                // picking quantity.
                if (wmsHabilitado && xCustomizar25)
                    MovimentarEstoquePicking(produtoId, empresaId);
            }
            catch (Exception ex)
            {
                // The exception stops at this catch and is only logged; the caller cannot tell the
                // requisition failed.
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod(),
                    $"Erro na requisição do produto {produtoId} na empresa {empresaId}");
            }
        }
        #endregion

        #region AtualizaEstoqueReservado
        /// <summary>
        /// Reads the current es1_qatu_reserva and writes back the new absolute value. Example:
        /// reserve 5, quantity 2, type 2 gives 3. Nothing stops the result from going negative.
        /// </summary>
        private void AtualizaEstoqueReservado(int iTipoReserva, long produtoId, int empresaId, decimal n_ESL_QTD, DateTime dataEmissao, string origem)
        {
            if (iTipoReserva != 1 && iTipoReserva != 2)
                return;

            try
            {
                _filtroController.Clear();
                _filtroController.Tabela("es1");
                _filtroController.Where($"es1_cod = {produtoId} AND es1_empresa = {empresaId}");
                var produto = _dalController.RecuperaObjeto<MProdutoES1>(_filtroController);
                // No es1 row for the product and company means nothing is written.
                if (produto == null) return;

                decimal nQuantityReserved = produto.Es1_Qatu_Reserva;
                if (iTipoReserva == 1)
                    nQuantityReserved += n_ESL_QTD;
                else if (iTipoReserva == 2)
                    nQuantityReserved -= n_ESL_QTD;

                // The value is computed in C# and written as a literal, so reading and writing are
                // two separate steps rather than one increment in SQL.
                BaseModel.ExecutaQuery($"UPDATE es1 SET es1_qatu_reserva = {FormatarDecimalParaSql(nQuantityReserved)} WHERE es1_cod = {produtoId} AND es1_empresa = {empresaId}");
            }
            catch (Exception ex)
            {
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod(),
                    $"Erro ao atualizar estoque reservado do produto {produtoId} na empresa {empresaId}");
            }
        }
        #endregion

        #region Helpers de busca (async via IDalController)
        /// <summary>
        /// Returns the first es1 row for the code and company, or null when none matches.
        /// </summary>
        private async Task<MProdutoES1> BuscarProduto(long cod, int empresa)
        {
            _filtroController.Clear();
            _filtroController.Tabela("es1");
            _filtroController.Where($"es1_cod = {cod} AND es1_empresa = {empresa}");
            return (await _dalController.RecuperaListaAsync<MProdutoES1>(_filtroController)).FirstOrDefault();
        }

        /// <summary>
        /// Returns every es1c row whose es1_cod is the parent. An empty list means no composition.
        /// </summary>
        private async Task<List<MProdutoES1C>> BuscarComposicao(long cod, int empresa)
        {
            _filtroController.Clear();
            _filtroController.Tabela("es1c");
            _filtroController.Where($"es1_cod = {cod} AND es1_empresa = {empresa}");
            return await _dalController.RecuperaListaAsync<MProdutoES1C>(_filtroController);
        }

        /// <summary>
        /// Returns the es2 balance row, or null. Saldo_EstoqueAsync treats null as a product with
        /// no prior balance.
        /// </summary>
        private async Task<MProdutoES2> BuscarProdutoEstoque(long cod, int empresa)
        {
            _filtroController.Clear();
            _filtroController.Tabela("es2");
            _filtroController.Where($"es1_cod = {cod} AND es1_empresa = {empresa}");
            return (await _dalController.RecuperaListaAsync<MProdutoES2>(_filtroController)).FirstOrDefault();
        }

        /// <summary>
        /// Returns the estoques row whose QUANTIDADE_ATUAL mirrors the es2 balance.
        /// </summary>
        private async Task<MEstoques> BuscarEstoques(long cod, int empresa)
        {
            _filtroController.Clear();
            _filtroController.Tabela("estoques");
            _filtroController.Where($"es1_cod = {cod} AND es1_empresa = {empresa}");
            return (await _dalController.RecuperaListaAsync<MEstoques>(_filtroController)).FirstOrDefault();
        }

        /// <summary>
        /// Two sequential queries. Composicao stays unset when the product is not found, and null
        /// is returned.
        /// </summary>
        private async Task<MProdutoES1> BuscarProdutoCompleto(long cod, int empresa)
        {
            var produto = await BuscarProduto(cod, empresa);
            if (produto != null)
                produto.Composicao = await BuscarComposicao(cod, empresa);
            return produto;
        }
        #endregion

        #region Mov_Composicao (explosão de composição)
        /// <summary>
        /// Walks the composition tree breadth-first with a FIFO list. Each dequeued entry is looked
        /// up, its es1c rows are read, and each component marked for write-off is either queued
        /// with its computed quantity (when it is itself a composite to write off) or gets a
        /// balance update, movement row and optional turnover. Both calls in this class leave
        /// BaixaEstoque true and bProcessaMovim false.
        /// </summary>
        private async Task Mov_ComposicaoAsync(long produtoId, DateTime d_ESL_EMIS, int empresaId, string c_Oper,
            decimal n_ESL_QTD, string c_Ori, string c_ESL_ORIGEM, string n_ESL_DOC, bool bTipoDtMov,
            bool bGiroProduto, bool BaixaEstoque = true, bool bProcessaMovim = false)
        {
            try
            {
                // When 1, the final component quantity is divided by the component's net weight
                // (Es1_Pesol) before stock is moved.
                int PROD_COMPOSTO_PESOLIQ = Helper.RecuperarParametro<int>("PROD_COMPOSTO_PESOLIQ");
                var filaComposicao = new List<MMovimentaComposicao>
                {
                    new MMovimentaComposicao { Es1_Cod = produtoId, Quant = n_ESL_QTD }
                };

                while (filaComposicao.Count > 0)
                {
                    var movimentar = filaComposicao[0];
                    filaComposicao.RemoveAt(0);

                    var produto = await BuscarProduto(movimentar.Es1_Cod, empresaId);
                    if (produto == null)
                        continue;

                    // Only the yield comes from the dequeued product. The two values here are
                    // overwritten for each component before use.
                    decimal _Es1_QEmbv = produto.Es1_QEmbv;
                    decimal _Es1_PrAtacado = produto.Es1_PrAtacado;
                    decimal _Es1_Rendimento = produto.Es1_TipoRendimento == 1 ? produto.Es1_RendimentoUn : produto.Es1_Rendimento;
                    // Type 1 treats component quantities as percentages, divided by 100 below.
                    bool bDesmembramentoPercentual = produto.Es1_Desmembramento_Tipo == 1;

                    var composicao = await BuscarComposicao(produto.Es1_Cod, empresaId);

                    foreach (var item in composicao)
                    {
                        // Components without Es1_Baixa = 1 are skipped completely, including
                        // turnover.
                        if (item.Es1_Baixa != 1)
                            continue;

                        var itemProduto = await BuscarProduto(item.Es1_Item, empresaId);
                        if (itemProduto == null)
                            continue;

                        _Es1_QEmbv = itemProduto.Es1_QEmbv;
                        // Net weight becomes the divisor used at the PROD_COMPOSTO_PESOLIQ step.
                        // Zero is replaced by 1 so that division never uses zero.
                        _Es1_PrAtacado = (decimal)itemProduto.Es1_Pesol;
                        if (_Es1_PrAtacado == 0) _Es1_PrAtacado = 1;

                        // Packaging components ignore the parent's yield by dividing by 1.
                        decimal _Es1_RendimentoItem = item.Es1_Embalagem == 1 ? 1 : _Es1_Rendimento;

                        // Worked example: Es1_Quant 2, Es1_Quebra 0.5, yield 4, not percentual,
                        // dequeued quantity 10, QEmbv 1. That gives (2 + 0.5) / 4 = 0.625, then
                        // 0.625 * 10 * 1 = 6.25.
                        decimal n_ESL_QTD_composto = item.Es1_Quant / _Es1_RendimentoItem;

                        // Here the loss is an absolute amount added to the component quantity, not
                        // a percentage.
                        if (item.Es1_Quebra > 0)
                            n_ESL_QTD_composto = (item.Es1_Quant + item.Es1_Quebra) / _Es1_RendimentoItem;
                        if (bDesmembramentoPercentual)
                            n_ESL_QTD_composto = n_ESL_QTD_composto / 100;
                        // Scales by the dequeued quantity and by the component's own QEmbv.
                        n_ESL_QTD_composto = n_ESL_QTD_composto * movimentar.Quant * _Es1_QEmbv;

                        // Packaging is rounded up to whole units, for example 6.25 becomes 7.
                        if (item.Es1_Embalagem == 1)
                            n_ESL_QTD_composto = CalcularEmbalagem(n_ESL_QTD_composto);

                        // Fixed quantity overrides yield, loss, percentage and rounding: component
                        // quantity times the dequeued quantity. The net-weight division below can
                        // still apply.
                        if (item.Quantidade_Fixa == 1)
                            n_ESL_QTD_composto = item.Es1_Quant * movimentar.Quant;

                        // Se for composição, adiciona na fila
                        if (itemProduto.Es1_Composto == 1 && itemProduto.Es1_BaixaComposto == 1)
                        {
                            filaComposicao.Add(new MMovimentaComposicao
                            {
                                Es1_Cod = item.Es1_Item,
                                Quant = n_ESL_QTD_composto
                            });
                            continue;
                        }

                        if (BaixaEstoque)
                        {
                            // Example: 6.25 with Es1_Pesol 0.5 becomes 12.5.
                            if (PROD_COMPOSTO_PESOLIQ == 1 && _Es1_PrAtacado > 0 && n_ESL_QTD_composto > 0)
                                n_ESL_QTD_composto = n_ESL_QTD_composto / _Es1_PrAtacado;

                            // A zero or negative quantity skips the balance update, but the
                            // movement row below is still written.
                            if (n_ESL_QTD_composto > 0)
                            {
                                await Saldo_EstoqueAsync(item.Es1_Item, empresaId, c_Oper, d_ESL_EMIS,
                                    n_ESL_QTD_composto, c_Ori, false, false, 0L);
                            }

                            if (bProcessaMovim == false)
                            {
                                // The history text names the document and the top-level product.
                                // The component's own Es1_Quebra is applied to the logged
                                // quantity.
                                await MovimentarEstoqueAsync(item.Es1_Item, empresaId, bTipoDtMov, d_ESL_EMIS,
                                    n_ESL_QTD_composto, $"Mov.Composição {n_ESL_DOC} Prod Referente: {produtoId}",
                                    c_Ori, c_Oper, c_ESL_ORIGEM, bGiroProduto, 0L, false, null);
                            }
                        }

                        // Turnover uses the same quantity as the balance, after any net-weight
                        // division.
                        if (bGiroProduto)
                            Gravar_Giro(item.Es1_Item, empresaId, c_Oper, d_ESL_EMIS, n_ESL_QTD_composto, c_Ori, false);
                    }
                }
            }
            catch (Exception ex)
            {
                // An exception ends the whole loop. Components already processed keep their
                // writes, and queued ones are dropped.
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod(),
                    $"Erro ao movimentar composição do produto {produtoId} na empresa {empresaId}");
            }
        }

        /// <summary>
        /// Rounds up to the next integer: 3.0 gives 3, 3.2 gives 4, -2.5 gives -2. Values outside
        /// int range throw OverflowException on the cast, which the caller's catch logs.
        /// </summary>
        private int CalcularEmbalagem(decimal qtde)
        {
            if (qtde - Math.Floor(qtde) == 0)
                return (int)qtde;
            return (int)Math.Floor(qtde) + 1;
        }
        #endregion

        #region Saldo_Estoque (atualiza es2 + es1 + estoques)
        /// <summary>
        /// Reads es2, es1 and estoques for the product, computes the new es2 figures and writes all
        /// three tables. c_Oper "E" raises Es2_Qatu and "S" lowers it. c_Ori decides whether
        /// Es2_Qent or Es2_Qsai moves. bPedidoVenda also shifts quantity between Es2_QatuGL and
        /// Es2_QatuNGL.
        /// </summary>
        private async Task Saldo_EstoqueAsync(long produtoId, int empresaId, string c_Oper, DateTime d_ESL_EMIS,
            decimal n_ESL_QTD, string c_Ori, bool bSimples, bool bPedidoVenda, long pv_QNGL)
        {
            try
            {
                // Zero in Qent or Qsai later means "not touched by this operation", so the stored
                // counter is kept.
                decimal n_ES2_QATU = 0, n_ES2_QENT = 0, n_ES2_QSAI = 0, n_ES2_QATUGL = 0, n_ES2_QATUNGL = 0;

                var estoqueProduto = await BuscarProdutoEstoque(produtoId, empresaId);
                var produto = await BuscarProduto(produtoId, empresaId);
                var estoques = await BuscarEstoques(produtoId, empresaId);

                if (estoqueProduto != null)
                {
                    // GL and NGL start from the stored values and change only in the
                    // pedido-de-venda branches.
                    n_ES2_QATUGL = estoqueProduto.Es2_QatuGL;
                    n_ES2_QATUNGL = estoqueProduto.Es2_QatuNGL;

                    // Any operation code other than "E" or "S" leaves n_ES2_QATU at 0, which is
                    // then written as the balance.
                    if (c_Oper == "E")
                    {
                        n_ES2_QATU = estoqueProduto.Es2_Qatu + n_ESL_QTD;
                        if (c_Ori == "E") n_ES2_QENT = estoqueProduto.Es2_Qent + n_ESL_QTD;
                        if (c_Ori == "S")
                        {
                            // An entry whose origin is "S" reduces the outgoing counter instead of
                            // raising the incoming one.
                            n_ES2_QSAI = estoqueProduto.Es2_Qsai - n_ESL_QTD;

                            if (bPedidoVenda)
                            {
                                if (bSimples)
                                    n_ES2_QATUNGL = estoqueProduto.Es2_QatuNGL + n_ESL_QTD;
                                else if (estoqueProduto.Es2_QatuGL > 0)
                                {
                                    // Example: quantity 10, pv_QNGL 3. With GL 5, 7 > 5, so GL
                                    // becomes 0 and all of it moves to NGL. With GL 8, GL becomes
                                    // 5 and NGL rises by 3.
                                    if (n_ESL_QTD - pv_QNGL > estoqueProduto.Es2_QatuGL)
                                    {
                                        n_ES2_QATUGL = 0;
                                        n_ES2_QATUNGL = estoqueProduto.Es2_QatuNGL + estoqueProduto.Es2_QatuGL;
                                    }
                                    else
                                    {
                                        n_ES2_QATUGL = estoqueProduto.Es2_QatuGL - pv_QNGL;
                                        n_ES2_QATUNGL = estoqueProduto.Es2_QatuNGL + pv_QNGL;
                                    }
                                }
                            }
                        }
                    }
                    else if (c_Oper == "S")
                    {
                        n_ES2_QATU = estoqueProduto.Es2_Qatu - n_ESL_QTD;
                        if (c_Ori == "E") n_ES2_QENT = estoqueProduto.Es2_Qent - n_ESL_QTD;
                        if (c_Ori == "S") n_ES2_QSAI = estoqueProduto.Es2_Qsai + n_ESL_QTD;

                        if (bPedidoVenda)
                        {
                            if (bSimples)
                                n_ES2_QATUNGL = estoqueProduto.Es2_QatuNGL - n_ESL_QTD;
                            else if (n_ESL_QTD > (estoqueProduto.Es2_QatuGL - estoqueProduto.Es2_QatuNGL))
                            {
                                n_ESL_QTD -= (estoqueProduto.Es2_Qatu - estoqueProduto.Es2_QatuGL);
                                pv_QNGL = (long)n_ESL_QTD;

                                n_ES2_QATUGL = estoqueProduto.Es2_QatuGL + n_ESL_QTD;
                                n_ES2_QATUNGL = estoqueProduto.Es2_QatuNGL - n_ESL_QTD;
                            }
                        }
                    }

                    estoqueProduto.Es2_Data = d_ESL_EMIS;
                    estoqueProduto.Es2_Qatu = n_ES2_QATU;
                    // A computed total of exactly zero also keeps the stored value, because it
                    // cannot be told apart from an untouched counter.
                    estoqueProduto.Es2_Qent = n_ES2_QENT == 0 ? estoqueProduto.Es2_Qent : n_ES2_QENT;
                    estoqueProduto.Es2_Qsai = n_ES2_QSAI == 0 ? estoqueProduto.Es2_Qsai : n_ES2_QSAI;
                    estoqueProduto.Es2_QatuNGL = n_ES2_QATUNGL;
                    estoqueProduto.Es2_QatuGL = n_ES2_QATUGL;
                }
                else
                {
                    estoqueProduto = new MProdutoES2();
                    // Signs follow the operation. Example: c_Oper "S", c_Ori "E", quantity 4 gives
                    // Qatu -4, Qent -4, Qsai 0.
                    n_ES2_QATU = c_Oper == "E" ? n_ESL_QTD : -n_ESL_QTD;
                    n_ES2_QENT = c_Ori == "E" ? n_ESL_QTD * (c_Oper == "E" ? 1 : -1) : 0;
                    n_ES2_QSAI = c_Ori == "S" ? n_ESL_QTD * (c_Oper == "E" ? -1 : 1) : 0;

                    estoqueProduto.Es2_Data = d_ESL_EMIS;
                    estoqueProduto.Es2_Qatu = n_ES2_QATU;
                    estoqueProduto.Es2_Qent = n_ES2_QENT;
                    estoqueProduto.Es2_Qsai = n_ES2_QSAI;
                    estoqueProduto.Es2_QatuNGL = 0;
                    estoqueProduto.Es2_QatuGL = 0;
                }

                // es1.ES2_QATU and estoques.QUANTIDADE_ATUAL both mirror the new es2 balance.
                produto.Es2_Qatu = estoqueProduto.Es2_Qatu;
                estoques.Quantidade_Atual = estoqueProduto.Es2_Qatu;

                // --- UPDATEs ---
                BaseModel.ExecutaQuery(
                    $"UPDATE ES2 SET ES2_DATA = '{d_ESL_EMIS:yyyy-MM-dd HH:mm:ss}', ES2_QATU = {FormatarDecimalParaSql(estoqueProduto.Es2_Qatu)}," +
                    $"ES2_QENT = {FormatarDecimalParaSql(estoqueProduto.Es2_Qent)}, ES2_QSAI = {FormatarDecimalParaSql(estoqueProduto.Es2_Qsai)}, " +
                    $"ES2_QATUNGL = {FormatarDecimalParaSql(estoqueProduto.Es2_QatuNGL)}," +
                    $"ES2_QATUGL = {FormatarDecimalParaSql(estoqueProduto.Es2_QatuGL)} WHERE es1_cod = {produtoId} AND es1_empresa = {empresaId}");

                // Each statement writes absolute values computed from the rows read above,
                // replacing whatever is stored when it runs.
                BaseModel.ExecutaQuery(
                    $"UPDATE ES1 SET ES2_QATU = {FormatarDecimalParaSql(produto.Es2_Qatu)} WHERE ES1_COD = {produtoId} AND ES1_EMPRESA = {empresaId}");

                BaseModel.ExecutaQuery(
                    $"UPDATE ESTOQUES SET QUANTIDADE_ATUAL = {FormatarDecimalParaSql(estoques.Quantidade_Atual)} WHERE ES1_COD = {produtoId} AND ES1_EMPRESA = {empresaId}");
            }
            catch (Exception ex)
            {
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod(),
                    $"Erro ao atualizar saldo de estoque do produto {produtoId} na empresa {empresaId}");
            }
        }
        #endregion

        #region MovimentacaoEstoque (insert em movNNNestoqueMMAA)
        /// <summary>
        /// Resolves the company/month table, creates it when absent, reloads the product, applies
        /// its loss percentage unless already applied, and inserts one row. The row holds prices
        /// and the es1.es2_qatu balance as it stands at this point. status is 1 normally, 3 for a
        /// turnover entry and 2 for a turnover exit. anterior is always 0.
        /// </summary>
        private async Task MovimentarEstoqueAsync(long produtoId, int empresaId, bool bTipoDtMov, DateTime d_ESL_EMIS,
            decimal n_ESL_QTD, string n_ESL_DOC, string c_Ori, string c_Oper, string c_ESL_ORIGEM, bool bGiroProduto,
            long plngProdComposto = 0, bool bQuebraJaCalculada = false, DateTime? DataMovimentacao_ = null)
        {
            try
            {
                var tabela = ObterNomeTabelaMovEstoque(empresaId, d_ESL_EMIS);
                GarantirTabelaMovEstoqueExiste(tabela);

                var produto = await BuscarProduto(produtoId, empresaId);
                // When the product is missing no row is inserted, though the monthly table may
                // already have been created.
                if (produto == null) return;

                decimal n_Es1_Quebra = 0;
                int iTipoGiro = 1;

                if (bGiroProduto && c_Ori == "E") iTipoGiro = 3;
                else if (bGiroProduto && c_Ori == "S") iTipoGiro = 2;

                if (!bQuebraJaCalculada)
                    n_Es1_Quebra = produto.Es1_Quebra;

                // Example: quantity 10 with Es1_Quebra 5 is logged as 9.5.
                if (n_Es1_Quebra > 0)
                    n_ESL_QTD -= (n_ESL_QTD * n_Es1_Quebra / 100);

                // Free text passes through EscaparTextoSql and numbers through
                // FormatarDecimalParaSql. The emission moment is split into the date and hora
                // columns.
                BaseModel.ExecutaQuery(
                    $"INSERT INTO {tabela} (es1_cod, data, hora, quant, hist, prcusto, prcompra, prvarejo, Tipo, modulo, es2_qatu, status, es1_empresa, anterior)" +
                    $" VALUES ({produtoId},'{d_ESL_EMIS:yyyy-MM-dd}','{d_ESL_EMIS:HH:mm:ss}', {FormatarDecimalParaSql(n_ESL_QTD)}," +
                    $" '{EscaparTextoSql(n_ESL_DOC)}', {FormatarDecimalParaSql(produto.Es1_PrCusto)}, {FormatarDecimalParaSql(produto.Es1_PrCompra)}, {FormatarDecimalParaSql(produto.Es1_PrVarejo)}," +
                    $" '{EscaparTextoSql(c_Oper)}', '{EscaparTextoSql(c_ESL_ORIGEM)}', {FormatarDecimalParaSql(produto.Es2_Qatu)}," +
                    $" {iTipoGiro}, {empresaId}, 0)");
            }
            catch (Exception ex)
            {
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod(),
                    $"Erro ao movimentar estoque do produto {produtoId} na empresa {empresaId}");
            }
        }

        /// <summary>
        /// Company padded to three digits, then month and two-digit year. Example: company 7, month
        /// 11, year ending 05 gives mov007estoque1105.
        /// </summary>
        private string ObterNomeTabelaMovEstoque(int empresa, DateTime data)
        {
            return $"mov{empresa:000}estoque{data:MM}{data.Year % 100:00}";
        }

        /// <summary>
        /// Checking first keeps the ALTER TABLE index statements from running against a table that
        /// already has those index names.
        /// </summary>
        private void GarantirTabelaMovEstoqueExiste(string tabela)
        {
            if (BaseModel.TabelaExiste(tabela))
            {
                return;
            }
            CriarTabelaMovEstoque(tabela);
        }

        /// <summary>
        /// Columns match the INSERT in MovimentarEstoqueAsync. The storage engine comes from
        /// Repositorio.Ini.Engine. The three extra indexes are added in separate statements after
        /// creation.
        /// </summary>
        private void CriarTabelaMovEstoque(string tabela)
        {
            BaseModel.ExecutaQuery(
                "create table if not exists " + tabela +
                " (cod int(10) not null auto_increment, es1_cod mediumint(6) not null default '0', data date default null, hora time default null," +
                " quant decimal(16,3) not null default '0', hist varchar(255) default null, prcusto decimal(16,3) not null default '0.000'," +
                " prcompra decimal(16,3) not null default '0.000', prvarejo decimal(16,3) not null default '0.000', tipo char(1) default null," +
                " modulo varchar(50) default null, es2_qatu decimal(16,3) not null default '0.000', status tinyint(1) not null default 1," +
                " es1_empresa smallint(3) not null default 1 , anterior decimal(16,3) not null default 0, primary key (cod), key newindex (es1_cod,data,tipo))" +
                " engine= " + Repositorio.Ini.Engine);

            BaseModel.ExecutaQuery("alter table " + tabela + " add index index2 (es1_cod, data, tipo, es1_empresa)");
            BaseModel.ExecutaQuery("alter table " + tabela + " add index index3 (es1_cod, data, tipo, status)");
            BaseModel.ExecutaQuery("alter table " + tabela + " add index index4 (es1_cod, data, tipo, status, es1_empresa)");
        }
        #endregion

        #region Gravar_Giro (atualiza esd)
        /// <summary>
        /// Updates one esd row per product, company and year. Each month is split into four
        /// buckets: days 1–7 are "01", 8–15 "02", 16–23 "03", 24 onward "04". Example: day 20 of
        /// month 06 touches esd_q0603, esd_v0603 and esd_p0603.
        /// </summary>
        private void Gravar_Giro(long produtoId, int empresaId, string c_Oper, DateTime d_ESL_EMIS,
            decimal n_ESL_QTD, string c_Ori, bool bTipoDtGiro)
        {
            try
            {
                int dia = d_ESL_EMIS.Day;
                string mes = d_ESL_EMIS.ToString("MM");
                string grupo;
                if (dia <= 7) grupo = "01";
                else if (dia <= 15) grupo = "02";
                else if (dia <= 23) grupo = "03";
                else grupo = "04";

                string ano = d_ESL_EMIS.ToString("yyyy");

                string nomeCampoQtd = $"esd_q{mes}{grupo}";
                string nomeCampoVlr = $"esd_v{mes}{grupo}";
                string nomeCampoFinancas = $"esd_p{mes}{grupo}";

                // INSERT condicional (se nao existe)
                BaseModel.ExecutaQuery(
                    $"INSERT INTO esd (es1_cod, es1_empresa, es1_ano) " +
                    $"SELECT {produtoId}, {empresaId}, '{ano}' FROM DUAL WHERE NOT EXISTS (SELECT 1 FROM esd WHERE es1_cod = {produtoId} AND es1_empresa = {empresaId} AND es1_ano = '{ano}')");

                string campoQtdExpr = nomeCampoQtd;
                string campoVlrExpr = nomeCampoVlr;

                // E/E adds to the q column and E/S subtracts from the v column. S/E subtracts from
                // q and S/S adds to v. Subtractions are floored at 0. Any column not chosen is set
                // to itself.
                if (c_Oper == "E")
                {
                    if (c_Ori == "E")
                        campoQtdExpr = $"IFNULL({nomeCampoQtd},0) + {FormatarDecimalParaSql(n_ESL_QTD)}";
                    else if (c_Ori == "S")
                        campoVlrExpr = $"CASE WHEN IFNULL({nomeCampoVlr},0) - {FormatarDecimalParaSql(n_ESL_QTD)} < 0 THEN 0 ELSE IFNULL({nomeCampoVlr},0) - {FormatarDecimalParaSql(n_ESL_QTD)} END";
                }
                else
                {
                    if (c_Ori == "E")
                        campoQtdExpr = $"CASE WHEN IFNULL({nomeCampoQtd},0) - {FormatarDecimalParaSql(n_ESL_QTD)} < 0 THEN 0 ELSE IFNULL({nomeCampoQtd},0) - {FormatarDecimalParaSql(n_ESL_QTD)} END";
                    else if (c_Ori == "S")
                        campoVlrExpr = $"IFNULL({nomeCampoVlr},0) + {FormatarDecimalParaSql(n_ESL_QTD)}";
                }

                // The p column only has a NULL turned into 0; its amount is never changed here.
                BaseModel.ExecutaQuery(
                    $"UPDATE esd SET {nomeCampoQtd} = {campoQtdExpr}, {nomeCampoVlr} = {campoVlrExpr}, " +
                    $"{nomeCampoFinancas} = IFNULL({nomeCampoFinancas}, 0) WHERE es1_cod = {produtoId} AND es1_empresa = {empresaId} AND es1_ano = '{ano}'");
            }
            catch (Exception ex)
            {
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod(),
                    $"Erro ao atualizar giro do produto {produtoId} na empresa {empresaId}");
            }
        }
        #endregion

        #region MovimentaEstoquePicking (atualiza endereco_itens_saldo)
        /// <summary>
        /// Runs only when the product has an es1w picking address other than the fixed blank
        /// pattern. It sums quantities at addresses with end_caracteristica = 1 and subtracts that
        /// from the es1 balance, flooring at 0. The result is written as quant and saldo of the
        /// end_caracteristica = 0 addresses. Example: balance 50 and sum 30 give 20; a sum of 60
        /// gives 0. All statements share one connection.
        /// </summary>
        private void MovimentarEstoquePicking(long produtoId, int empresaId)
        {
            try
            {
                using (var conn = DBHelper.ConexaoBD())
                {
                    // existe picking?
                    bool picking_existe = false;
                    using (var reader = DBHelper.RecuperaReader(
                        $"SELECT 1 FROM es1w WHERE es1_cod = {produtoId} AND es1_empresa = {empresaId} AND es1_enderecopicking != '__.___.___.__.___'",
                        conn))
                    {
                        if (reader.Read()) picking_existe = true;
                    }
                    if (!picking_existe) return;

                    decimal estoque_picking = 0;
                    // IFNULL makes the sum 0 when no rows match. The ?? 0 covers a null field
                    // value from the reader.
                    using (IDataReader reader = DBHelper.RecuperaReader(
                        "SELECT IFNULL(SUM(a.quant), 0) AS Total FROM endereco_itens_saldo a " +
                        "INNER JOIN endereco_itens e ON a.end_area = e.end_area AND a.end_rua = e.end_rua AND a.end_predio = e.end_predio AND a.end_nivel = e.end_nivel AND a.end_apto = e.end_apto AND a.es1_empresa = e.end_empresa" +
                        $" INNER JOIN endereco b ON e.end_codigo = b.end_codigo AND e.end_empresa = b.end_empresa WHERE a.es1_cod = {produtoId} AND a.es1_empresa = {empresaId}" +
                        " AND b.end_caracteristica = 1", conn))
                    {
                        if (reader.Read())
                            estoque_picking = Convert.ToDecimal(DBHelper.RecuperaCampoReader(reader, "Total") ?? 0);
                    }

                    decimal estoque_produto = 0;
                    using (IDataReader reader = DBHelper.RecuperaReader(
                        $"SELECT IFNULL(es2_qatu, 0) AS Estoque FROM es1 WHERE es1_cod = {produtoId} AND es1_empresa = {empresaId}", conn))
                    {
                        if (reader.Read())
                            estoque_produto = Convert.ToDecimal(DBHelper.RecuperaCampoReader(reader, "Estoque") ?? 0);
                    }

                    var novo_estoque_picking = estoque_produto - estoque_picking;
                    if (novo_estoque_picking < 0) novo_estoque_picking = 0;

                    // Every matching end_caracteristica = 0 row receives the full computed value,
                    // not a share of it.
                    DBHelper.ExecutaInstrucaoSQL(
                        "UPDATE endereco_itens_saldo a JOIN endereco_itens e ON e.end_area = a.end_area AND e.end_rua = a.end_rua AND e.end_predio = a.end_predio AND e.end_nivel = a.end_nivel AND e.end_apto = a.end_apto " +
                        "JOIN endereco b ON b.end_codigo = e.end_codigo AND b.end_empresa = e.end_empresa " +
                        "SET a.quant = " + FormatarDecimalParaSql(novo_estoque_picking) + "," +
                        $" a.saldo = {FormatarDecimalParaSql(novo_estoque_picking)} WHERE a.es1_cod = {produtoId} AND a.es1_empresa = {empresaId} AND b.end_caracteristica = 0",
                        conn);
                }
            }
            catch (Exception ex)
            {
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod(),
                    $"Erro ao atualizar picking do produto {produtoId} na empresa {empresaId}");
            }
        }
        #endregion

        #region Helpers

        /// <summary>
        /// Invariant culture forces "." as the decimal separator whatever the thread culture. The
        /// result is quoted, so 1234.5 is sent as '1234.5'.
        /// </summary>
        public static string FormatarDecimalParaSql(decimal valor)
        {
            // -> invariant: ponto decimal
            return "'" + valor.ToString(CultureInfo.InvariantCulture) + "'";
        }

        /// <summary>
        /// Doubles backslashes, then single quotes, for use inside single-quoted literals. Null
        /// becomes empty. Example: d'agua becomes d''agua.
        /// </summary>
        private static string EscaparTextoSql(string texto)
        {
            return texto == null ? string.Empty : texto.Replace("\\", "\\\\").Replace("'", "''");
        }
        #endregion
    }
}
