/*
 * Moves quantity differences out of existing Pv1/Pv2 rows and into newly created remnant rows.
 * Each ProdutoAgrupado difference is taken from Pv2 rows with the same barcode, lowest Pv1_Cod
 * first, by removing or shrinking lines. Stock requisitions go through RequisicaoService,
 * depending on parameters and the reserve flag. The captured amounts are split into groups 0, 1
 * and 2; each non-empty group gets a new Pv1 holding per-product sums, and the integration table
 * can be pointed at it. The original orders are then reloaded, and any whose items are all
 * cancelled are deleted and returned. The filter controller and _csql are shared and overwritten
 * for each query.
 */
using MideZo.Model;
using MideZo.Services.Comercial.Requisicao;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using EvneNex;
using EvneNex.DB;
using EvneNex.Interface;

namespace MideZo.Services.Wms
{
    /// <summary>
    /// The filter controller is cleared and refilled before every query, so calls on one instance
    /// must not overlap.
    /// </summary>
    public class ExpedicaoDiferencaService
    {
        private readonly IDalController _dalController;
        private readonly IFiltrosController _filtroController;
        private readonly RequisicaoService _requisicaoService;
        private readonly IDBHelperController _dBHelperController;

        /// <summary>
        /// Resolves the DAL, filter and DB helper controllers from EvneNex.ServiceInjector, and
        /// creates its own RequisicaoService for the stock requisitions.
        /// </summary>
        public ExpedicaoDiferencaService()
        {
            _dalController = EvneNex.ServiceInjector.RecuperaServico<IDalController>();
            _filtroController = EvneNex.ServiceInjector.RecuperaServico<IFiltrosController>();
            _dBHelperController = EvneNex.ServiceInjector.RecuperaServico<IDBHelperController>();
            _requisicaoService = new RequisicaoService();
        }

        /// <summary>
        /// Holds the SQL statement being built. Both GravarDiferencaNosPedidos and CalcTotalPedido
        /// overwrite it just before each ExecutaQuery.
        /// </summary>
        private string _csql = "";

        /// <summary>
        /// Uses the invariant culture so the decimal separator is always a dot, whatever the thread
        /// culture, and wraps the value in quotes: 12.5m becomes '12.5'.
        /// </summary>
        private static string FormatarDecimalParaSql(decimal valor)
            => "'" + valor.ToString(System.Globalization.CultureInfo.InvariantCulture) + "'";

        /// <summary>
        /// Returns the order numbers deleted at the end, which can be an empty list. It returns
        /// null when no difference was captured. The integration update runs only when all four
        /// integration names are non-empty.
        /// </summary>
        public async Task<List<int>> GravarDiferencaNosPedidos(List<ProdutoAgrupado> produtosAgrupadosExpedicao, List<int> numerosPedidosDeVenda, int expedicaoEmpresa, int expedicaoNumero, string tabelaIntegracao = "", string campoCodExpedicaoTabelaIntegracao = "", string campoCodEmpresaTabelaIntegracao = "", string campoCodPedidoRemanescenteTabelaIntegracao = "")
        {
            // Collects every amount taken from an existing line; these amounts feed the remnant
            // orders built further down.
            var listaPedidoVendaComDiferenca = new List<PedidoVendaComDiferenca>();
            // Loads the Pv2 rows of every listed order for the company once; the loop below
            // filters this list in memory by barcode.
            _filtroController.Clear();
            _filtroController.Tabela("pv2");
            var pedidosIn = string.Join(",", numerosPedidosDeVenda);
            _filtroController.Where($"pv1_cod IN ({pedidosIn}) AND pv1_empresa = {expedicaoEmpresa}");
            var itensDosPedidos = await _dalController.RecuperaListaAsync<Pv2>(_filtroController);

            // Loads the headers so each line can read its Pv1_Reservado flag and the Pv1 values
            // the capture object needs.
            _filtroController.Clear();
            _filtroController.Tabela("pv1");
            _filtroController.Where($"pv1_cod IN ({pedidosIn}) AND pv1_empresa = {expedicaoEmpresa}");
            var pedidosDeVenda = await _dalController.RecuperaListaAsync<Pv1>(_filtroController);

            /*-se tem X_CUSTOMIZAR5, faz as devoluçoes abaixo, */
            /*-deleta o item no pedido, */
            /*-na proxima rotina ele ira inserir as quantidades na tabela do pedido */
            var xCustomizar5 = Helper.RecuperarParametro<string>("X_CUSTOMIZAR5", expedicaoEmpresa);
            var alteraPedido = Helper.RecuperarParametro<int>("WMS_EXP_ALTERA_PEDIDO", expedicaoEmpresa);

            // These two are read without the company argument, unlike the other parameters.
            int pdFaturaEstoqueReserva = Helper.RecuperarParametro<int>("PD_FATURA_ESTOQUE_RESERVA");
            int pdFaturaEstoqueReservaAuto = Helper.RecuperarParametro<int>("PD_FATURA_ESTOQUE_RESERVA_AUTO");
            var pdVendaEfetiva = Helper.RecuperarParametro<string>("PD_VENDA_EFETIVA", expedicaoEmpresa);
            // Only the exact, case-sensitive string "SIM" turns this on. It is passed to the
            // X_CUSTOMIZAR5 requisitions.
            bool bVendaEfetiva = false;
            if (pdVendaEfetiva == "SIM")
                bVendaEfetiva = true;

            /*Atualizar os pedidos com as diferenças (exempedido) */
            foreach (var produto in produtosAgrupadosExpedicao)
            {
                // Remaining difference for this product, reduced as lines absorb it. For example,
                // a difference of 10 against lines of 4 and 8 takes the whole first line (6 left),
                // then shrinks the second line from 8 to 2.
                decimal cQuantDif = produto.Qtde;

                // Ordering by Pv1_Cod drains lower-numbered orders first. Within one order, lines
                // keep their loaded order because OrderBy is stable.
                var pedidosComDif =
                    itensDosPedidos
                        .Where(pv => pv.Es1_Codbarra == produto.CodigoBarra)
                        .OrderBy(pv => pv.Pv1_Cod)
                        .ToList();

                foreach (var registro in pedidosComDif)
                {
                    // Once the difference is used up, the remaining lines of this product are left
                    // untouched.
                    if (cQuantDif <= 0)
                        break;

                    var nQtdPedido = registro.Pv2_Quant;
                    // Header of the line's order, matched on both code and company.
                    var pedidoDeVenda = pedidosDeVenda.Where(p => p.Pv1_Cod == registro.Pv1_Cod && p.Pv1_Empresa == registro.Pv1_Empresa).FirstOrDefault();
                    //"Quantidade no Pedido"
                    if (nQtdPedido <= cQuantDif)
                    {
                        // Passing 0 makes the constructor take the whole line quantity, because
                        // the entire line is removed below.
                        var dePara = new PedidoVendaComDiferenca(registro, pedidoDeVenda, 0);
                        // Equal quantities land in this whole-line branch. Only the X_CUSTOMIZAR5
                        // path removes the line here; the reserved path only issues a requisition
                        // of the full line quantity.
                        if (xCustomizar5 == "SIM")
                        {
                            /*-faz as devolucoes (entrada), devolve as quantidades ao pedido e deleta o item no pedido	*/
                            /*-faz as saidas novamente					*/
                            await _requisicaoService.RequisicaoAsync(DateTime.Now, $"Expedição Ped. Venda (E) {registro.Pv1_Cod} DT Expedição Ped. Venda: {DateTime.Now:yyyy-MM-dd}", registro.Es1_Cod, registro.Pv1_Empresa, registro.Pv2_Um, Math.Abs(nQtdPedido), "E", "S", registro.Cg1_Cod, "PV", bVendaEfetiva, false, true, false, true, DateTime.Now, true, Convert.ToInt32(registro.Pv2_Ngl), 0, false, default, "");

                            // This removes only this line of the order, like the pv2_aux delete
                            // below.
                            _csql = $"delete from pv2 where pv1_cod = {registro.Pv1_Cod} and pv1_empresa = {registro.Pv1_Empresa} and es1_cod = {registro.Es1_Cod} and pv2_nitem = {registro.Pv2_Nitem}";
                            // Targets a single line by order, company, product and item number.
                            BaseModel.ExecutaQuery(_csql);
                            // Runs after the capture object above was built, because its
                            // constructor reads pv2_status from this same pv2_aux row.
                            _csql = $"delete from pv2_aux where pv1_cod = {registro.Pv1_Cod} and pv1_empresa = {registro.Pv1_Empresa} and pv2_nitem = {registro.Pv2_Nitem}";
                            BaseModel.ExecutaQuery(_csql);
                        }
                        else if (pedidoDeVenda.Pv1_Reservado == 1)
                        {
                            /*requisicao de entrada (devolucao) p/ compensar a saida do PV no dar_baixa.asp */
                            await _requisicaoService.RequisicaoAsync(DateTime.Now, $"Canc. Reserva - Expedição Ped. Venda (E) {registro.Pv1_Cod} DT Expedição Ped. Venda: {DateTime.Now:dd/MM/yyyy}", registro.Es1_Cod, registro.Pv1_Empresa, registro.Pv2_Um, Math.Abs(nQtdPedido), "E", "E", registro.Cg1_Cod, "PVRESERV", false, false, true, false, false, default, false, 0, 2, false, default, "");
                        }

                        // Subtracts the whole line, so the next line only needs to absorb what is
                        // left.
                        cQuantDif -= nQtdPedido;

                        // Recomputes the order total and writes an audit entry after each consumed
                        // line.
                        CalcTotalPedido(registro.Pv1_Cod, registro.Pv1_Empresa, expedicaoNumero);
                        listaPedidoVendaComDiferenca.Add(dePara);
                    }
                    else if (nQtdPedido >= cQuantDif)
                    {
                        /*-atualiza quantidade no pedido				*/
                        var nQuantPed = nQtdPedido - cQuantDif;

                        // Reached only when the line is larger than the remaining difference. With
                        // X_CUSTOMIZAR5, the requisition covers just cQuantDif, and the line is
                        // kept and shrunk below.
                        if (xCustomizar5 == "SIM")
                        {
                            await _requisicaoService.RequisicaoAsync(DateTime.Now, $"Expedição Ped. Venda (E) {registro.Pv1_Cod} DT Expedição Ped. Venda: {DateTime.Now:dd-MM-yyyy}", registro.Es1_Cod, registro.Pv1_Empresa, registro.Pv2_Um, Math.Abs(cQuantDif), "E", "S", registro.Cg1_Cod,
                                                        "PV", bVendaEfetiva, false, true, false, true, DateTime.Now, true, Convert.ToInt32(registro.Pv2_Ngl), 0, false, default, "");

                        }
                        else if (pedidoDeVenda.Pv1_Reservado == 1)
                        {
                            /*aqui, se o produto tiver voltado pra estoque por faltar na expediçao, eu carbo a quantidade que faltou da reserva e subo o resto. caso o pedido tenha sido dado como nao reservado tb nao faz nada. */
                            /*requisicao de entrada p/ compensar a saida do PV no dar_baixa.asp que foi feito no momento do fechamento da expedicao */
                            await _requisicaoService.RequisicaoAsync(DateTime.Now, $"Canc. Reserva - Expedição Ped. Venda (E) {registro.Pv1_Cod} DT Expedição Ped. Venda: {DateTime.Now:dd/MM/yyyy}", registro.Es1_Cod, registro.Pv1_Empresa, registro.Pv2_Um, Math.Abs(nQtdPedido), "E", "E", registro.Cg1_Cod, "PVRESERV", false, false, true, false, false, default, false, 0, 2, false, default, "");

                            // Follows the full-quantity entry above with an exit of the amount
                            // that stays. For a line of 8 and a difference of 6, that is an entry
                            // of 8 and then an exit of 2; the line is then flagged reserved.
                            await _requisicaoService.RequisicaoAsync(DateTime.Now, $"Reserva - Expedição Ped. Venda (S) {registro.Pv1_Cod} DT Expedição Ped. Venda: {DateTime.Now:dd/MM/yyyy}", registro.Es1_Cod, registro.Pv1_Empresa, registro.Pv2_Um, Math.Abs(nQtdPedido - cQuantDif), "S", "S", registro.Cg1_Cod, "PVRESERV", false, false, true, false, false, default, false, 0, 1, false, default, "");

                            _csql = $"update pv2 set pv2_reservado = 1 where pv1_cod = {registro.Pv1_Cod} and pv1_empresa = {registro.Pv1_Empresa} and es1_cod = {registro.Es1_Cod} and pv2_nitem = {registro.Pv2_Nitem}";
                            BaseModel.ExecutaQuery(_csql);
                        }

                        // Runs on every path of this branch. It sets the new quantity and
                        // re-derives the line total from the existing unit price, rounded to 2
                        // places: 2 × 3.50 gives 7.00.
                        _csql = $"update pv2 set pv2_quant = {FormatarDecimalParaSql(nQuantPed)}, pv2_totitem = round({FormatarDecimalParaSql(nQuantPed)} * pv2_vunit,2)  where pv1_cod = {registro.Pv1_Cod} and pv1_empresa = {registro.Pv1_Empresa} and es1_cod = {registro.Es1_Cod} and pv2_nitem = {registro.Pv2_Nitem}";
                        BaseModel.ExecutaQuery(_csql);

                        /*atualiza total do pedido */
                        CalcTotalPedido(registro.Pv1_Cod, registro.Pv1_Empresa, expedicaoNumero);

                        // cQuantDif is above zero here, so the capture records only the amount
                        // removed, not the whole line.
                        var dePara = new PedidoVendaComDiferenca(registro, pedidoDeVenda, cQuantDif);
                        listaPedidoVendaComDiferenca.Add(dePara);

                        // Zeroing ends this product's loop at the next check.
                        cQuantDif = 0;
                    }
                }
            }


            // When nothing was captured, the method skips all creation and deletion and returns
            // null.
            if (listaPedidoVendaComDiferenca != null && listaPedidoVendaComDiferenca.Any())
            {
                // Processa grupos distintos: 0 = pedido normal, 1 = cotação, 2 = preventa
                for (int nGrupo = 0; nGrupo <= 2; nGrupo++)
                {
                    // Per-group state. nPedNovo stays 0 until the group's first product creates a
                    // header, so empty groups write nothing.
                    long nPedNovo = 0;
                    long nNumPedido = 0;
                    int nContItem = 0;
                    decimal nTotal = 0m;
                    // Passed by ref to CalcMargemAplicada and then stored in Es1_Pmz. It is not
                    // reset between products of a group.
                    decimal cQuantDif = 0;
                    decimal nMargem = 0m;

                    // Agrupar os registros desse grupo (Pv1_Dav > 0 ou Pv1_Prevenda > 0)
                    var agrupados = listaPedidoVendaComDiferenca
                        .Where(p => p.Grupo == nGrupo)
                        .GroupBy(p => p.Es1_Cod)
                        .Select(g => new
                        {
                            Es1_Cod = g.Key,
                            Quant = g.Sum(x => x.Quant),
                            Preco = g.FirstOrDefault().Preco,
                            UM = g.FirstOrDefault().Um,
                            QEmb = g.FirstOrDefault().Qemb,
                            PrCusto = g.FirstOrDefault().Prcusto,
                            PrCompra = g.FirstOrDefault().Prcompra,
                            PrVarejo = g.FirstOrDefault().Prvarejo,
                            Cliente = g.FirstOrDefault().Cliente,
                            CondPagto = g.FirstOrDefault().Condpagto,
                            Vendedor = g.FirstOrDefault().Vendedor,
                            Pv2_Status = g.FirstOrDefault().Pv2_Status,
                            Pv1_Dav = g.Max(x => x.Pv1_Dav),
                            Desconto = g.Average(x => x.Desconto),
                            Acrescimo = g.Average(x => x.Acrescimo),
                            Pv1_PreVenda = g.Max(x => x.Pv1_Prevenda)
                        })
                        .ToList();

                    // Each entry is one product of this group with the captured quantities summed,
                    // such as 6 + 3 = 9. Price, unit and parties come from the first capture, DAV
                    // and pre-sale take the maximum, and discount and surcharge are averaged.
                    foreach (var pedidoAgrupado in agrupados)
                    {
                        // The first product of the group creates the header and its
                        // payment-condition row; later products only add lines to it.
                        if (nPedNovo == 0)
                        {
                            var pv1 = new Pv1
                            {
                                Pv1_Data = DateTime.Today.Date,
                                Cg1_Cod = pedidoAgrupado.Cliente,
                                Fn4_Cod = pedidoAgrupado.CondPagto,
                                Pv1_Status = "Aberto",
                                Cgv_Cod = pedidoAgrupado.Vendedor,
                                Pv1_DtEntrega = DateTime.Now.Date,
                                Pv1_Obs = $"Prod(s) Remanescentes da Exped. Merc {expedicaoNumero}",
                                Pv1_TipoPr = 1,
                                Pv1_Empresa = expedicaoEmpresa,
                                Pv1_Liberacao = 1,
                                Pv1_HoraEntrega = DateTime.Now.Date,
                                Pv1_TipoRequisicaoPedido = 1,
                                Pv1_Dav = 0,
                                Pv1_Prevenda = 0
                            };

                            // Pre-sale is checked before DAV here, the reverse of how Grupo is
                            // chosen. Each number is the next value of its column within the
                            // company.
                            if (pedidoAgrupado.Pv1_PreVenda > 0)
                            {
                                nNumPedido = _dBHelperController.ProximoCodigo("pv1", "pv1_prevenda", $"pv1_empresa = {expedicaoEmpresa}");
                                pv1.Pv1_Prevenda = (int)nNumPedido;
                            }
                            else if (pedidoAgrupado.Pv1_Dav > 0)
                            {
                                nNumPedido = _dBHelperController.ProximoCodigo("pv1", "pv1_dav", $"pv1_empresa = {expedicaoEmpresa}");
                                pv1.Pv1_Dav = (int)nNumPedido;
                            }

                            // nPedNovo is taken from Pv1_Cod after Gravar, and all later rows of
                            // this group hang off that code.
                            pv1.Gravar();

                            nPedNovo = pv1.Pv1_Cod;
                            // Overwrites the DAV or pre-sale number, so requisition descriptions
                            // below show the new Pv1_Cod.
                            nNumPedido = nPedNovo;

                            // Written with zero values; CalcTotalPedido fills pv1_valor and
                            // valentrada once all lines exist.
                            var pv1Cond = new Pv1Cond
                            {
                                Pv1_Cod = (int)nPedNovo,
                                Pv1_Data = DateTime.Now.Date,
                                Fn4_Cod = pedidoAgrupado.CondPagto,
                                Cgv_Cod = pedidoAgrupado.Vendedor,
                                Pv1_Tipo = 1,
                                Pv1_Valor = 0,
                                Pv1_Empresa = expedicaoEmpresa,
                                ValEntrada = 0
                            };
                            pv1Cond.Gravar();
                        }

                        // Item numbers restart at 1 for each new order.
                        nContItem++;

                        // Price × quantity, less the discount percent, plus the surcharge percent,
                        // rounded to 2 places. For example, 3.50 × 9 = 31.50, and a 10% discount
                        // gives 28.35.
                        nTotal = pedidoAgrupado.Preco * pedidoAgrupado.Quant;
                        nTotal = EvneNex.Util.Moeda(nTotal - (nTotal * pedidoAgrupado.Desconto / 100) + (nTotal * pedidoAgrupado.Acrescimo / 100), 2);
                        nMargem = Util.CalcMargemAplicada(pedidoAgrupado.Es1_Cod, pedidoAgrupado.PrCusto, expedicaoEmpresa.ToString(), ref cQuantDif, pedidoAgrupado.PrCompra);

                        // Pv2_QTotal multiplies by the packing quantity, so 9 × 12 gives 108.
                        var pv2 = new Pv2
                        {
                            Pv1_Cod = (int)nPedNovo,
                            Pv1_Empresa = expedicaoEmpresa,
                            Pv2_Nitem = nContItem,
                            Es1_Cod = pedidoAgrupado.Es1_Cod,
                            Pv2_VUnit = pedidoAgrupado.Preco,
                            Pv2_Quant = pedidoAgrupado.Quant,
                            Pv2_Desconto = pedidoAgrupado.Desconto,
                            Pv2_Acrescimo = pedidoAgrupado.Acrescimo,
                            Pv2_TotItem = nTotal,
                            Pv2_Um = pedidoAgrupado.UM,
                            Es1_Qembv = pedidoAgrupado.QEmb,
                            Pv2_Margem = nMargem,
                            Pv2_QTotal = pedidoAgrupado.Quant * pedidoAgrupado.QEmb,
                            Pv2_Hora = DateTime.Now.TimeOfDay,
                            Es1_PrCusto = pedidoAgrupado.PrCusto,
                            Es1_PrCompra = pedidoAgrupado.PrCompra,
                            Es1_Pmz = cQuantDif,
                            Pv1_Data = DateTime.Today.Date,
                            Es1_PrVarejo = pedidoAgrupado.PrVarejo,
                            Cg1_Cod = pedidoAgrupado.Cliente,
                            Cgv_Cod = pedidoAgrupado.Vendedor,
                            Pv2_DescontoVal = 0
                        };
                        pv2.Gravar();

                        // Carries the pv2_status read from the first original line of this
                        // product.
                        var pv2aux = new Pv2Aux
                        {
                            Pv1_Cod = (int)nPedNovo,
                            Pv1_Empresa = expedicaoEmpresa,
                            Pv2_Nitem = nContItem,
                            Pv2_Status = pedidoAgrupado.Pv2_Status
                        };
                        pv2aux.Gravar();

                        // The Ngl value comes from the first original line with the same product;
                        // when none is found, Convert.ToInt32 of null yields 0.
                        if (xCustomizar5 == "SIM")
                        {
                            await _requisicaoService.RequisicaoAsync(DateTime.Now, $"Expedição Ped. Venda (E) {nNumPedido} DT Expedição Ped. Venda: {DateTime.Now:dd-MM-yyyy}", pedidoAgrupado.Es1_Cod, expedicaoEmpresa, pedidoAgrupado.UM, Math.Abs(pedidoAgrupado.Quant), "S", "S", pedidoAgrupado.Cliente, "PV", bVendaEfetiva, false, true, false, true, DateTime.Now, true, Convert.ToInt32(itensDosPedidos.Where(i => i.Es1_Cod == pedidoAgrupado.Es1_Cod).FirstOrDefault()?.Pv2_Ngl), 0, false, default, "");
                        }
                        else if (pdFaturaEstoqueReserva == 1 && pdFaturaEstoqueReservaAuto == 1)
                        {
                            await _requisicaoService.RequisicaoAsync(DateTime.Now, $"Reserva - Expedição Ped. Venda (S) {nNumPedido} DT Expedição Ped. Venda: {DateTime.Now:dd/MM/yyyy}", pedidoAgrupado.Es1_Cod, expedicaoEmpresa, pedidoAgrupado.UM, Math.Abs(pedidoAgrupado.Quant), "S", "S", pedidoAgrupado.Cliente, "PVRESERV", false, false, true, false, false, default, false, 0, 1, false, default, "");

                            _csql = $"update pv2 set pv2_reservado = 1 where pv1_cod = {nPedNovo} and pv1_empresa = {expedicaoEmpresa} and es1_cod = {pedidoAgrupado.Es1_Cod} and pv2_nitem = {nContItem}";
                            BaseModel.ExecutaQuery(_csql);
                        }
                    }

                    // True only when this group produced at least one product.
                    if (nPedNovo > 0)
                    {
                        // Flags the whole new header as reserved, to match the reserved lines.
                        if (pdFaturaEstoqueReserva == 1 && pdFaturaEstoqueReservaAuto == 1)
                        {
                            _csql = $"update pv1 set pv1_reservado = 1 where pv1_cod = {nPedNovo} and pv1_empresa = {expedicaoEmpresa}";
                            BaseModel.ExecutaQuery(_csql);
                        }

                        // All three groups write to the same integration row, so the code of the
                        // last group that creates an order is what remains.
                        CalcTotalPedido(nPedNovo, expedicaoEmpresa, expedicaoNumero); // atualiza o total
                                                                                      // atualiza o integrador, para apontar para o novo pedido de cancelado
                        if (tabelaIntegracao != "" && campoCodPedidoRemanescenteTabelaIntegracao != "" && campoCodEmpresaTabelaIntegracao != "" && campoCodExpedicaoTabelaIntegracao != "")
                        {
                            _csql = $"update {tabelaIntegracao} set {campoCodPedidoRemanescenteTabelaIntegracao} = {nPedNovo} where {campoCodExpedicaoTabelaIntegracao} = {expedicaoNumero} and {campoCodEmpresaTabelaIntegracao} = {expedicaoEmpresa}";
                            BaseModel.ExecutaQuery(_csql);
                        }                        
                    }
                }

                #region delete teste

                // Reloads both lists because deletes and quantity updates above make the in-memory
                // rows stale.
                itensDosPedidos.Clear();
                pedidosDeVenda.Clear();

                _filtroController.Clear();
                _filtroController.Tabela("pv2");
                _filtroController.Where($"pv1_cod IN ({pedidosIn}) AND pv1_empresa = {expedicaoEmpresa}");
                itensDosPedidos = await _dalController.RecuperaListaAsync<Pv2>(_filtroController);

                _filtroController.Clear();
                _filtroController.Tabela("pv1");
                _filtroController.Where($"pv1_cod IN ({pedidosIn}) AND pv1_empresa = {expedicaoEmpresa}");
                pedidosDeVenda = await _dalController.RecuperaListaAsync<Pv1>(_filtroController);

                // An order qualifies when every reloaded line has Pv2_Cancelado = 1. An order with
                // no lines left, for example after all its lines were deleted on the X_CUSTOMIZAR5
                // path, also qualifies, because All is true on an empty list.
                var pedidosSemItensVenda = numerosPedidosDeVenda.Where(pedidoNumero => itensDosPedidos.Where(item => item.Pv1_Cod == pedidoNumero && item.Pv1_Empresa == expedicaoEmpresa).ToList().All(item => item.Pv2_Cancelado == 1)).ToList();
                foreach (var excluirPedido in pedidosSemItensVenda)
                {
                    // One filter, by order code and company, is shared by all seventeen deletes
                    // below.
                    string where = $"pv1_cod = {excluirPedido} and pv1_empresa = {expedicaoEmpresa}";

                    // Remover os pedidos de venda que não possuem mais itens válidos
                    BaseModel.ExecutaQuery($"delete from pv1 where " + where);
                    BaseModel.ExecutaQuery($"delete from pv1_cond where " + where);
                    BaseModel.ExecutaQuery($"delete from pv1_promocao_tortefen where " + where);
                    BaseModel.ExecutaQuery($"delete from pv1_carregamento where " + where);
                    BaseModel.ExecutaQuery($"delete from pv1_os where " + where);
                    BaseModel.ExecutaQuery($"delete from pv1_suprimidos where " + where);
                    BaseModel.ExecutaQuery($"delete from pv1_cupom where " + where);
                    BaseModel.ExecutaQuery($"delete from pv1_impresso where " + where);
                    BaseModel.ExecutaQuery($"delete from pv1_obscancelamento where " + where);
                    BaseModel.ExecutaQuery($"delete from pv1_suprimidos_quant where " + where);
                    // From here on the deletes clear the line-level tables and pv3.
                    BaseModel.ExecutaQuery($"delete from pv2 where " + where);
                    BaseModel.ExecutaQuery($"delete from pv2_promocao_tortefen where " + where);
                    BaseModel.ExecutaQuery($"delete from pv2_aux where " + where);
                    BaseModel.ExecutaQuery($"delete from pv2_faltantes where " + where);
                    BaseModel.ExecutaQuery($"delete from pv2_ajustes where " + where);
                    BaseModel.ExecutaQuery($"delete from pv2_alter where " + where);
                    BaseModel.ExecutaQuery($"delete from pv3 where " + where);
                }

                #endregion delete teste

                // Clearing the list does not affect the returned list, which is a separate one.
                listaPedidoVendaComDiferenca.Clear();

                // Lists the orders deleted above so the caller can act on them.
                return pedidosSemItensVenda;
            }
            else
                return null;
        }

        /// <summary>
        /// Total = sum of pv2_totitem for non-cancelled lines, plus freight, insurance and expenses
        /// from the header. For example, 28.35 + 7.00 + 5.00 gives 40.35, which is written to both
        /// pv1_total and the pv1_cond value and entry.
        /// </summary>
        private void CalcTotalPedido(long numPedido, int empresa, int expedicaoNumero)
        {
            string sql = $"pv2_cancelado = 0 and pv1_cod = {numPedido} and pv1_empresa = {empresa}";
            decimal nTotalItens = decimal.Parse(DBHelper.LerNome("pv2", sql, "sum(pv2_totitem)"));
            nTotalItens += decimal.Parse(DBHelper.LerNome("pv1", $"pv1_cod = {numPedido} and pv1_empresa = {empresa}", "(pv1_frete + pv1_seguro + pv1_despesas)"));

            _csql = $"update pv1 set pv1_total = {FormatarDecimalParaSql(nTotalItens)} where pv1_cod = {numPedido} and pv1_empresa = {empresa}";
            BaseModel.ExecutaQuery(_csql);

            _csql = $"update pv1_cond set pv1_valor = {FormatarDecimalParaSql(nTotalItens)}, valentrada = {FormatarDecimalParaSql(nTotalItens)} where pv1_cod = {numPedido} and pv1_empresa = {empresa}";
            BaseModel.ExecutaQuery(_csql);

            // The order number is padded to six digits in the audit text, so 42 appears as 000042.
            var audit = new Auditoria("Pedido de Venda", "Alteração", $"Expedição Mercadoria - Alteração por fechamento Expedição número: {expedicaoNumero} - Pedido: {numPedido:000000}");
            audit.Gravar();
        }

        /// <summary>
        /// Input for one product: its barcode and the quantity to take out of the orders.
        /// </summary>
        public class ProdutoAgrupado
        {
            public string CodigoBarra;
            public decimal Qtde;
        }

        /// <summary>
        /// Snapshot of one consumed line, plus the values needed to rebuild it in a remnant order.
        /// </summary>
        private class PedidoVendaComDiferenca
        {
            /// <summary>
            /// A cQuantDif of zero means the whole line was taken.
            /// </summary>
            public PedidoVendaComDiferenca(Pv2 itemPv2, Pv1 itemPv1, decimal cQuantDif = 0)
            {
                Es1_Cod = itemPv2.Es1_Cod;

                if (cQuantDif != 0)
                    Quant = cQuantDif;
                else
                    Quant = itemPv2.Pv2_Quant;

                Preco = itemPv2.Pv2_VUnit;
                Um = itemPv2.Pv2_Um;
                Qemb = itemPv2.Es1_Qembv;
                Prcusto = itemPv2.Es1_PrCusto;
                Prcompra = itemPv2.Es1_PrCompra;
                Prvarejo = itemPv2.Es1_PrVarejo;
                Cliente = itemPv2.Cg1_Cod;
                // The payment condition comes from the header, while client and seller come from
                // the line.
                Condpagto = itemPv1.Fn4_Cod;
                Vendedor = itemPv2.Cgv_Cod;
                // The status is looked up by order, company and item number.
                Pv2_Status = int.Parse(DBHelper.LerNome("pv2_aux", $"pv1_cod = {itemPv2.Pv1_Cod} and pv1_empresa = {itemPv2.Pv1_Empresa} and pv2_nitem = {itemPv2.Pv2_Nitem}", "pv2_status"));
                Pv1_Dav = itemPv1.Pv1_Dav;
                Pv1_Prevenda = itemPv1.Pv1_Prevenda;
                // DAV is checked before pre-sale. Any value above zero selects group 1 or 2, and
                // anything else falls into group 0.
                Grupo = itemPv1.Pv1_Dav > 0 ? 1 : itemPv1.Pv1_Prevenda > 0 ? 2 : 0;
                Desconto = itemPv2.Pv2_Desconto;
                Acrescimo = itemPv2.Pv2_Acrescimo;

                Pv1_Cod = itemPv1.Pv1_Cod;
                Pv2_Reservado = itemPv2.Pv2_Reservado;
                Pv2_Nitem = itemPv2.Pv2_Nitem;
                Pv1_Data = itemPv1.Pv1_Data;
                Fn4_Cod = itemPv1.Fn4_Cod;
                Cgv_Cod = itemPv1.Cgv_Cod;
                Pv1_DtEntrega = itemPv1.Pv1_DtEntrega;
            }

            public int Es1_Cod { get; set; }

            /// <summary>
            /// Quantity taken from the line; the grouping step sums it per product.
            /// </summary>
            public decimal Quant { get; set; }

            public decimal Preco { get; set; }

            public string Um { get; set; }

            public decimal Qemb { get; set; }

            public decimal Prcusto { get; set; }

            public decimal Prcompra { get; set; }

            public decimal Prvarejo { get; set; }

            public int Cliente { get; set; }

            public int Condpagto { get; set; }

            public int Vendedor { get; set; }

            /// <summary>
            /// Copied to the pv2_aux row of the new line.
            /// </summary>
            public int Pv2_Status { get; set; }

            public int Pv1_Dav { get; set; }

            public int Pv1_Prevenda { get; set; }

            /// <summary>
            /// Selects which remnant order this entry joins: 0, 1 or 2.
            /// </summary>
            public int Grupo { get; set; }

            public decimal Desconto { get; set; }

            public decimal Acrescimo { get; set; }

            public int Pv1_Cod { get; set; }

            public int Pv2_Reservado { get; set; }

            public int Pv2_Nitem { get; set; }

            public DateTime Pv1_Data { get; set; }

            public int Fn4_Cod { get; set; }

            public int Cgv_Cod { get; set; }

            public DateTime Pv1_DtEntrega { get; set; }
        }
    }
}
