/*
 * Moves pending rows from the Kaizen integration tables into the main stock and purchasing tables.
 * Goods-receipt notes flag matching cmd rows as pending receipt. Loss transfers and shipping
 * differences become transfer documents through TransferenciaPerdaService, or order differences
 * through ExpedicaoDiferencaService. Inventory counts become es7 rows. Each entry point reads
 * unprocessed rows, writes the derived records, then sets the source rows to status 1 with a
 * processing time. Every lookup shares one filter controller that is cleared and rebuilt per
 * query, so one query's filter must be fully used before the next is started.
 */
using MideZo.Interfaces.IntegracaoKaizen;
using MideZo.Model;
using MideZo.Model.IntegracaoKaizen;
using MideZo.Models.Geral;
using MideZo.Services.Comercial.Requisicao;
using MideZo.Services.Wms;
using LinearMonitorCommons.DB;
using LinearMonitorCommons.Model;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using EvneNex;
using EvneNex.DB;
using EvneNex.Interface;

namespace MideZo.Services.IntegracaoKaizen
{
    public class KaizenService
    {
        private readonly IDalController _dalController;
        /// <summary>
        /// Shared by every lookup in the class; each query calls Clear, Tabela and Where before
        /// handing it to _dalController, so its contents only stay valid until the next lookup
        /// starts.
        /// </summary>
        private readonly IFiltrosController _filtroController;
        private readonly RequisicaoService _requisicaoService;
        private readonly ExpedicaoDiferencaService _expedicaoDiferencaService;
        private readonly TransferenciaPerdaService _transferenciaPerdaService;
        /// <summary>
        /// The DAL and filter controller come from ServiceInjector, while the three domain services
        /// are plain new instances owned by this object.
        /// </summary>
        public KaizenService()
        {
            _dalController = ServiceInjector.RecuperaServico<IDalController>();
            _filtroController = ServiceInjector.RecuperaServico<IFiltrosController>();
            _requisicaoService = new RequisicaoService();
            _expedicaoDiferencaService = new ExpedicaoDiferencaService();
            _transferenciaPerdaService = new TransferenciaPerdaService();
        }
        /// <summary>
        /// Handles each pending receipt in two steps: first flag the matching cmd row, then mark
        /// the Kaizen row processed. If the cmd update throws, that note stays at status 0 and the
        /// exception leaves the loop, so later notes are not touched in this run.
        /// </summary>
        public Boolean ProcessarNotasPendentes()
        {
            try
            {
                var notasPendentes = ObterNotasPendentes();
                foreach (var nota in notasPendentes)
                {
                    AtualizarStatusCMD(nota);
                    MarcarComoProcessadoRecebimento(nota);
                }
                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Loads every status-0 receipt into memory before any update runs. Series and model are
        /// upper-cased here, and these upper-cased values are the ones compared in both later
        /// UPDATEs.
        /// </summary>
        private List<KaizenRecebimentoMercadoria> ObterNotasPendentes()
        {
            var notasPendentes = new List<KaizenRecebimentoMercadoria>();
            var sql = @"
                    SELECT krm.cod_recebimento, 
                           krm.cod_empresa,
                           krm.nota_numero, 
                           krm.nota_serie, 
                           krm.nota_modelo,
                           krm.nota_empresa,
                           krm.fornecedor, 
                           krm.data_emissao, 
                           krm.us_cod, 
                           krm.status, 
                           krm.data_processamento
                    FROM kaizen_recebimento_mercadoria krm 
                    WHERE krm.status = 0";

            using (IDbConnection conexao = LinearMonitorCommons.DB.DBHelper.ConexaoBD())
            {
                using (IDataReader reader = EvneNex.DB.DBHelper.RecuperaReader(sql, conexao))
                {
                    while (reader.Read())
                    {
                        notasPendentes.Add(new KaizenRecebimentoMercadoria
                        {
                            CodKaizen = Convert.ToInt32(EvneNex.DB.DBHelper.RecuperaCampoReader(reader, "cod_recebimento")),
                            CodEmpresa = Convert.ToInt32(EvneNex.DB.DBHelper.RecuperaCampoReader(reader, "cod_empresa")),
                            NotaSerie = EvneNex.DB.DBHelper.RecuperaCampoReader(reader, "nota_serie")?.ToUpper(),
                            NotaModelo = EvneNex.DB.DBHelper.RecuperaCampoReader(reader, "nota_modelo")?.ToUpper(),
                            NotaEmpresa = Convert.ToInt32(EvneNex.DB.DBHelper.RecuperaCampoReader(reader, "nota_empresa")),
                            NotaNumero = Convert.ToInt32(EvneNex.DB.DBHelper.RecuperaCampoReader(reader, "nota_numero")),
                            Fornecedor = Convert.ToInt32(EvneNex.DB.DBHelper.RecuperaCampoReader(reader, "fornecedor")),
                            DataEmissao = Convert.ToDateTime(EvneNex.DB.DBHelper.RecuperaCampoReader(reader, "data_emissao")),
                        });
                    }
                }
            }

            return notasPendentes;
        }

        

        /// <summary>
        /// Finds the cmd row by the full note key: number, series, model, company, emission time to
        /// the second, and supplier (cg2_cod). Text parts have single quotes doubled. A null series
        /// or model is interpolated as an empty quoted string, so it only matches rows holding an
        /// empty string.
        /// </summary>
        private void AtualizarStatusCMD(KaizenRecebimentoMercadoria nota)
        {
            string sql = $@"UPDATE cmd 
                          SET cmd_pendentereceb = 1 
                          WHERE cmd_num = {nota.NotaNumero} 
                            AND cmd_serie = '{nota.NotaSerie?.Replace("'", "''")}' 
                            AND cmd_modelo = '{nota.NotaModelo?.Replace("'", "''")}' 
                            AND cmd_empresa = '{nota.NotaEmpresa}' 
                            AND cmd_emissao = '{nota.DataEmissao:yyyy-MM-dd HH:mm:ss}' 
                            AND cg2_cod = {nota.Fornecedor}";

            try
            {
                BaseModel.ExecutaQuery(sql);
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Generic form of the processed marker: sets status 1 and the application's current time
        /// on the row of entidade.NomeTabela whose codigo equals entidade.Codigo.
        /// </summary>
        private void MarcarComoProcessado(IKaizenEntidade entidade)
        {
            string agora = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss");
            string sql = $@"UPDATE {entidade.NomeTabela} 
                          SET status = 1, 
                              data_processamento = '{agora}' 
                          WHERE codigo = {entidade.Codigo}";

            try
            {
                BaseModel.ExecutaQuery(sql);
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Marks by the note key instead of by codigo and does not filter on status. Every Kaizen
        /// row with that key is therefore stamped, including duplicates and rows already processed.
        /// When two pending rows share a key, the second loop pass repeats both updates and only
        /// refreshes data_processamento.
        /// </summary>
        private void MarcarComoProcessadoRecebimento(KaizenRecebimentoMercadoria nota)
        {
            string agora = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss");
            string sql = $@"UPDATE {nota.NomeTabela} 
                          SET status = 1, 
                              data_processamento = '{agora}' 
                             WHERE nota_numero   = {nota.NotaNumero} 
                               AND nota_serie    = '{nota.NotaSerie?.Replace("'", "''")}' 
                               AND nota_modelo   = '{nota.NotaModelo?.Replace("'", "''")}' 
                               AND nota_empresa  = '{nota.NotaEmpresa}' 
                               AND data_emissao  = '{nota.DataEmissao:yyyy-MM-dd HH:mm:ss}' 
                               AND fornecedor    = {nota.Fornecedor}";

            try
            {
                BaseModel.ExecutaQuery(sql);
            }
            catch
            {
                throw;
            }
        }



        /// <summary>
        /// Counts status-0 receipts; returns false both when the count is zero and when the reader
        /// yields no row.
        /// </summary>
        public Boolean ExistemNotasPendentes()
        {
            var sql = "SELECT COUNT(1) FROM kaizen_recebimento_mercadoria WHERE status = 0";

            using (IDbConnection conexaoDB = LinearMonitorCommons.DB.DBHelper.ConexaoBD())
            {
                using (IDataReader reader = LinearMonitorCommons.DB.DBHelper.RecuperaReader(sql, conexaoDB))
                {
                    if (reader.Read())
                    {
                        var total = reader.GetInt32(0);
                        return total > 0;
                    }
                }
            }

            return false;
        }

        #region Transf perda
        /// <summary>
        /// Reads pending loss transfers synchronously by blocking on the async query, then builds
        /// one transfer header per Cod_Transferencia. Any exception is swallowed and reported as
        /// false. Groups handled before the failure keep their writes.
        /// </summary>
        public Boolean ProcessarKaizenTransfPerda()
        {
            try
            {
                List<KaizenTransfPerda> lstOrdemAnalise = ObterLancamentosPendentes().GetAwaiter().GetResult();


                if (lstOrdemAnalise == null || !lstOrdemAnalise.Any())
                {
                    return true;
                }


                // Example: items with Cod_Transferencia 7, 7 and 9 give two groups, so
                // GravarTransfProd runs twice.
                var grupoTransferencias = lstOrdemAnalise.GroupBy(l => l.Cod_Transferencia);

                foreach (var grupo in grupoTransferencias)
                {
                    int transfProdGerado = _transferenciaPerdaService.GravarTransfProd(grupo);
                    decimal totalTransferencia = 0;
                    foreach (KaizenTransfPerda item in grupo)
                    {
                        // Each item is stamped status 1 and linked to the new header before its
                        // product is looked up. An item whose barcode matches no product is still
                        // marked processed, but adds no item line and nothing to the total.
                        item.AlimentaValoresCorrentes();
                        item.Status = 1;
                        item.Data_Processamento = DateTime.Now;
                        // Must be set before BuscarInformacoesTabelasDeProdutos, which passes
                        // item.Cod_TransfProd into MontaTransfPerdaProduto as the header code.
                        item.Cod_TransfProd = transfProdGerado;
                        item.Atualizar($"codigo = {item.Codigo}");

                        TransfPerdaProduto novoProdutoTransferencia = BuscarInformacoesTabelasDeProdutos(item);

                        if (novoProdutoTransferencia != null)
                        {
                            novoProdutoTransferencia.Data_Transferencia = item.Data_Transferencia;
                            _transferenciaPerdaService.GravarItemTransf(novoProdutoTransferencia, "Integração Kaizen");
                            // Header total is retail price times quantity summed over the lines
                            // found. Example: price 10.50 × qty 3 plus price 4 × qty 2 gives 31.5
                            // + 8 = 39.5.
                            totalTransferencia += novoProdutoTransferencia.Es1_PrVarejo * item.Qtde;
                        }
                    }

                    // A group with no matched products, or only zero-priced ones, leaves the
                    // header total untouched.
                    if (totalTransferencia > 0)
                    {
                        _transferenciaPerdaService.AtualizarTotalTransfProd(transfProdGerado, totalTransferencia);
                    }
                }


                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Pending loss transfers are the rows of kaizen_transferencia_perda with status 0.
        /// </summary>
        private async Task<List<KaizenTransfPerda>> ObterLancamentosPendentes()
        {
            _filtroController.Clear();
            _filtroController.Tabela("kaizen_transferencia_perda");
            _filtroController.Where("status = 0");

            return await _dalController.RecuperaListaAsync<KaizenTransfPerda>(_filtroController);
        }

        /// <summary>
        /// Resolves a barcode to a product in two tries: es1p first, then es1a only when es1p has
        /// no match. The es1 code found is then read for the item's company. Returns null when
        /// neither table knows the barcode or es1 has no row for that code and company.
        /// </summary>
        private TransfPerdaProduto BuscarInformacoesTabelasDeProdutos(KaizenTransfPerda kaizenTransfPerda)
        {
            _filtroController.Clear();
            _filtroController.Tabela("es1p");
            _filtroController.Where("es1_codbarra = '" + kaizenTransfPerda.Codigo_Barra?.Replace("'", "''") + "'");
            MProdutoES1P es1p = _dalController.RecuperaObjeto<MProdutoES1P>(_filtroController);

            MProdutoES1 produtoBase = null;
            if (es1p != null)
            {
                produtoBase = BuscaProdutoEs1(es1p.Es1_Cod, kaizenTransfPerda.Cod_Empresa);
            }
            else
            {
                _filtroController.Clear();
                _filtroController.Tabela("es1a");
                _filtroController.Where("es1_codbarra = '" + kaizenTransfPerda.Codigo_Barra?.Replace("'", "''") + "'");
                MProdutoES1A es1a = _dalController.RecuperaObjeto<MProdutoES1A>(_filtroController);
                if (es1a != null)
                {
                    produtoBase = BuscaProdutoEs1(es1a.Es1_Cod, kaizenTransfPerda.Cod_Empresa);
                }
            }

            if (produtoBase == null)
            {
                return null;
            }

            return _transferenciaPerdaService.MontaTransfPerdaProduto(kaizenTransfPerda.Cod_TransfProd, kaizenTransfPerda.Cod_Empresa, kaizenTransfPerda.Qtde, kaizenTransfPerda.Us_Cod, kaizenTransfPerda.Cod_Motivo, produtoBase);
        }

        /// <summary>
        /// Reads the es1 row for one product code in one company; both values are numeric and
        /// interpolated unquoted.
        /// </summary>
        private MProdutoES1 BuscaProdutoEs1(Int64 es1_cod, Int32 es1_empresa)
        {
            _filtroController.Clear();
            _filtroController.Tabela("es1");
            _filtroController.Where($"es1_cod = {es1_cod} and es1_empresa = {es1_empresa}");
            return _dalController.RecuperaObjeto<MProdutoES1>(_filtroController);
        }

        #endregion

        #region Expedição Diferenças
        /// <summary>
        /// Has no catch, so any failure in the shipping-difference run reaches the caller.
        /// </summary>
        public async Task ProcessarKaizenDifExpedicao()
        {
            await ProcessarListaExpedicao();
        }

        /// <summary>
        /// Selects rows by data_processamento IS NULL rather than by status. It handles motives 1–4
        /// as loss transfers and motives 5–7 as order differences. Afterwards it stamps every
        /// loaded row, whatever its motive, plus the matching kaizen_expedicao headers.
        /// </summary>
        private async Task ProcessarListaExpedicao()
        {
            _filtroController.Clear();
            _filtroController.Tabela("kaizen_diferenca_expedicao");
            _filtroController.Where("data_processamento IS NULL");
            var listaExpedicoes = await _dalController.RecuperaListaAsync<KaizenDiferencaExpedicao>(_filtroController);

            // The motive is part of the group key, so one shipment holding motives 1 and 3 yields
            // two transfer headers. The sort runs before GroupBy, which keeps first-seen order, so
            // groups are processed by ascending shipment number, then company.
            var expedicoesDataPerda = listaExpedicoes
                                    .Where(e => e.Cod_Motivo == 1 || e.Cod_Motivo == 2 || e.Cod_Motivo == 3 || e.Cod_Motivo == 4)
                                    .OrderBy(e => e.Expedicao_Numero)
                                    .ThenBy(e => e.Expedicao_Empresa)
                                    .GroupBy(e => new { e.Expedicao_Numero, e.Expedicao_Empresa, e.Cod_Motivo })
                                    .ToList();

            if (expedicoesDataPerda != null && expedicoesDataPerda.Any())
            {
                foreach (var expedicaoPerda in expedicoesDataPerda)
                {
                    int transfProdGerado = _transferenciaPerdaService.GravarTransfProd(expedicaoPerda);

                    decimal totalTransferencia = 0;

                    // Rows of one group that share a barcode become one line. Example: quantities
                    // 2 and 5 for the same barcode give qty 7, with user and motive taken from the
                    // first row.
                    foreach (var grupoCodigoBarra in expedicaoPerda.GroupBy(p => p.Codigo_Barra))
                    {
                        var primeiroItem = grupoCodigoBarra.First();
                        decimal qtde = grupoCodigoBarra.Sum(x => x.Qtde);

                        _filtroController.Clear();
                        _filtroController.Tabela("es1p");
                        // Same es1p-then-es1a fallback as BuscarInformacoesTabelasDeProdutos, but
                        // using the shipment's company and the shared header code directly.
                        _filtroController.Where("es1_codbarra = '" + primeiroItem.Codigo_Barra?.Replace("'", "''") + "'");
                        MProdutoES1P es1p = _dalController.RecuperaObjeto<MProdutoES1P>(_filtroController);

                        MProdutoES1 produtoBase = null;
                        if (es1p != null)
                        {
                            produtoBase = BuscaProdutoEs1(es1p.Es1_Cod, primeiroItem.Expedicao_Empresa);
                        }
                        else
                        {
                            _filtroController.Clear();
                            _filtroController.Tabela("es1a");
                            _filtroController.Where("es1_codbarra = '" + primeiroItem.Codigo_Barra?.Replace("'", "''") + "'");
                            MProdutoES1A es1a = _dalController.RecuperaObjeto<MProdutoES1A>(_filtroController);
                            if (es1a != null)
                            {
                                produtoBase = BuscaProdutoEs1(es1a.Es1_Cod, primeiroItem.Expedicao_Empresa);
                            }
                        }

                        // Rows whose barcode resolves to no product are not updated here and get
                        // no Cod_TransfProd. They are still closed by the bulk update further
                        // down.
                        if (produtoBase != null)
                        {
                            var novoProdutoTransferencia = _transferenciaPerdaService.MontaTransfPerdaProduto(transfProdGerado, primeiroItem.Expedicao_Empresa, qtde, primeiroItem.Us_Cod, primeiroItem.Cod_Motivo, produtoBase);
                            _transferenciaPerdaService.GravarItemTransf(novoProdutoTransferencia, "Integração Kaizen");
                            // Price comes from produtoBase itself, so the total is retail price
                            // times the summed quantity for each barcode.
                            totalTransferencia += produtoBase.Es1_PrVarejo * qtde;

                            // Per-row update sets status 1 now, so the later bulk update, which
                            // requires status 0, leaves these rows' timestamps as set here.
                            foreach (KaizenDiferencaExpedicao item in grupoCodigoBarra)
                            {
                                item.AlimentaValoresCorrentes();
                                item.Status = 1;
                                item.Data_Processamento = DateTime.Now;
                                item.Cod_TransfProd = transfProdGerado;
                                item.Atualizar($"codigo = {item.Codigo}");
                            }
                        }
                    }

                    if (totalTransferencia > 0)
                    {
                        _transferenciaPerdaService.AtualizarTotalTransfProd(transfProdGerado, totalTransferencia);
                    }
                }
            }

            // For these motives the key is only shipment and company, so rows of motives 5, 6 and
            // 7 for the same shipment are merged.
            var expedicoesProdutoProblema = listaExpedicoes
                                            .Where(e => e.Cod_Motivo == 5 || e.Cod_Motivo == 6 || e.Cod_Motivo == 7)
                                            .OrderBy(e => e.Expedicao_Numero)
                                            .ThenBy(e => e.Expedicao_Empresa)
                                            .GroupBy(e => new { e.Expedicao_Numero, e.Expedicao_Empresa })
                                            .ToList();

            if (expedicoesProdutoProblema != null && expedicoesProdutoProblema.Any())
            {
                foreach (var grouped in expedicoesProdutoProblema)
                {
                    int expedicaoNumero = grouped.Key.Expedicao_Numero;
                    int expedicaoEmpresa = grouped.Key.Expedicao_Empresa;

                    // Quantities are summed per barcode across the merged motives; this projection
                    // is lazy and only runs at the ToList below.
                    var produtosAgrupadosExpedicao = grouped
                       .GroupBy(p => p.Codigo_Barra)
                       .Select(p => new
                       {
                           CodigoBarra = p.Key,
                           Qtde = p.Sum(x => x.Qtde)
                       });

                    // Collects the order numbers still active (excluido = 0) on this shipment's
                    // header rows.
                    _filtroController.Clear();
                    _filtroController.Tabela("kaizen_expedicao");
                    _filtroController.Where($"cod_expedicao = {expedicaoNumero} AND cod_empresa = {expedicaoEmpresa} and excluido = 0");
                    List<int> pedidosCabecalho = (await _dalController.RecuperaListaAsync<KaizenExpedicao>(_filtroController)).Select(p => p.Pedido_Numero).ToList();

                    // With no active orders the differences are not applied, yet the rows are
                    // still stamped processed by the bulk update below.
                    if (pedidosCabecalho.Any())
                    {
                        var produtosConsolidados = produtosAgrupadosExpedicao
                            .Select(p => new ExpedicaoDiferencaService.ProdutoAgrupado
                            {
                                CodigoBarra = p.CodigoBarra,
                                Qtde = p.Qtde
                            }).ToList();

                        // The table and column names are passed as text for the service to use.
                        // The order numbers it returns are the ones marked excluded next.
                        var pedidosComDiferenca = await _expedicaoDiferencaService.GravarDiferencaNosPedidos(produtosConsolidados, pedidosCabecalho, expedicaoEmpresa, expedicaoNumero, "kaizen_diferenca_expedicao", "expedicao_numero", "expedicao_empresa", "cod_pedido_residual");

                        if (pedidosComDiferenca != null && pedidosComDiferenca.Any())
                        {
                            // Each returned order gets its own UPDATE on kaizen_expedicao,
                            // flagging that order excluded for this shipment and company.
                            foreach (int itemNumero in pedidosComDiferenca)
                            {
                                BaseModel.ExecutaQuery($"update kaizen_expedicao set excluido = 1 where cod_expedicao = {expedicaoNumero} and cod_empresa = {expedicaoEmpresa} and pedido_numero = {itemNumero}");
                            }
                        }
                    }
                }
            }

            // Closes all loaded rows in one statement. Example: codes 5, 8 and 9 produce "codigo
            // in (5,8,9)". The status = 0 guard skips rows already set by the per-item updates
            // above.
            if (listaExpedicoes.Any())
            {
                string codigosStr = string.Join(",", listaExpedicoes.Select(e => e.Codigo));
                BaseModel.ExecutaQuery($"update kaizen_diferenca_expedicao set data_processamento = '{DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")}' , status = 1 where codigo in ({codigosStr}) and status = 0");
            }

            // Distinct shipment and company pairs among all loaded rows, whatever their motive.
            var expedicoesUnicas = listaExpedicoes
                  .Select(e => new
                  {
                      e.Expedicao_Numero,
                      e.Expedicao_Empresa
                  })
                  .Distinct()
                  .ToList();

            if (expedicoesUnicas != null && expedicoesUnicas.Any())
            {
                // Example: pairs (10,1) and (12,1) give "(cod_expedicao = 10 AND cod_empresa = 1)
                // OR (cod_expedicao = 12 AND cod_empresa = 1)".
                var whereConditions = expedicoesUnicas.Select(p => $"(cod_expedicao = {p.Expedicao_Numero} AND cod_empresa = {p.Expedicao_Empresa})");
                string whereClause = string.Join(" OR ", whereConditions);

                // Only headers still unprocessed and at status 0 are stamped; this includes orders
                // just flagged excluded above.
                string query = $@"UPDATE kaizen_expedicao 
                    SET data_processamento = '{DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")}' , status = 1
                    WHERE ({whereClause}) 
                    AND data_processamento IS NULL  and status = 0";

                BaseModel.ExecutaQuery(query);
            }
        }

        #endregion

        #region Inventários

        /// <summary>
        /// Turns pending inventory counts into es7 rows, one per count row. Two parameters choose
        /// which es1 price columns feed the unit price and the income-tax value.
        /// </summary>
        public Boolean ProcessarInventariosKaizen()
        {
            var codigoKaizen = 0;

            // Only the three fixed column names below are spliced into the SELECT. Any parameter
            // value other than 1, 2 or 3 falls back to es1_prcompra.
            int tipo_preco = Convert.ToInt32(EvneNex.DB.DBHelper.LerParametro("KAIZEN_INVENTARIO_TIPO_PRECO", true, 9999));
            string tipoPreco = null;
            if (tipo_preco == 1)
            {
                tipoPreco = "es1.es1_prcompra";
            }
            else if (tipo_preco == 2)
            {
                tipoPreco = "es1.es1_prcusto";
            }
            else if (tipo_preco == 3)
            {
                tipoPreco = "es1.es1_prcustomedio";
            }
            else
            {
                tipo_preco = 1;
                tipoPreco = "es1.es1_prcompra";
            }

            // The numbering differs from the one above: here 1 means es1_prcusto and 2 means
            // es1_prcompra, and unknown values fall back to es1_prcusto.
            int INVENTARIO_PRECO_IMPOSTO_RENDA = Convert.ToInt32(EvneNex.DB.DBHelper.LerParametro("INVENTARIO_PRECO_IMPOSTO_RENDA", true, 9999));
            string PRECO_IMPOSTO_RENDA = null;
            if (INVENTARIO_PRECO_IMPOSTO_RENDA == 1)
            {
                PRECO_IMPOSTO_RENDA = "es1.es1_prcusto";
            }
            else if (INVENTARIO_PRECO_IMPOSTO_RENDA == 2)
            {
                PRECO_IMPOSTO_RENDA = "es1.es1_prcompra";
            }
            else if (INVENTARIO_PRECO_IMPOSTO_RENDA == 3)
            {
                PRECO_IMPOSTO_RENDA = "es1.es1_prvarejo";
            }
            else
            {
                INVENTARIO_PRECO_IMPOSTO_RENDA = 1;
                PRECO_IMPOSTO_RENDA = "es1.es1_prcusto";
            }

            List<MideZo.Model.IntegracaoKaizen.es7> lstEs7Inseridos = new List<MideZo.Model.IntegracaoKaizen.es7>();
            try
            {
                using (IDbConnection conexao = LinearMonitorCommons.DB.DBHelper.ConexaoBD())
                {
                    // Two-digit year, month and day of the run, placed in es7_ciac between the
                    // user's sigla and the suffix INC.
                    var dataFormatada = DateTime.Now.ToString("yyMMdd");

                    // Inner joins drop any count whose barcode is not in es1a, whose product has
                    // no es1 row for that company, or whose user is unknown. Those rows stay at
                    // status 0. Unlike the transfer lookups, es1p is not consulted here. es7_tot
                    // is the counted quantity times the chosen unit price.
                    string sql = @"SELECT 
                        ki.cod_inventario,
                        ki.cod_empresa,
                        ki.data_inventario,
                        ki.codigo_barra,
                        ki.qtde,
                        ki.tipo_inventario,   
                        ki.cod_tipo,
                        ki.us_cod,
                        ki.status,
                        ki.data_processamento,
                        ki.cod_inventario_sg,
                        es1.es1_cod, 
                        '0' AS es1_alx, 
                        data_inventario AS es7_data,
                        ki.cod_empresa AS es7_empresa, 
                        es1.es1_um, 
                        '' AS es7_doc, 
                       " + tipoPreco + @" AS es1_prunit, 
                       " + PRECO_IMPOSTO_RENDA + @" AS es7_valorir, 
                        es1.es2_qatu AS es7_qfisico, 
                        es1.es2_qatu AS es7_qatual,
                        concat(u.us_sigla,'" + dataFormatada + @"INC') AS es7_ciac, 
                        1 AS es7_status, 
                        es1.es1_prcusto, 
                        es1.es1_prcompra, 
                        es1.es2_qatu, 
                        1 AS es7_tipo, 
                        cod_tipo AS es7_codaux, 
                        0 AS es7_tipopreco,
                        0 AS es7_pagina, 
                        es1.es1_tributacao, 
                        NULL AS NomeArquivo, 
                        NULL AS horaimporta, 
                        0 AS es7_atualizou_estoque, 
                        es1.es1_st AS es1_csticms, 
                        es1.es1_prcusto AS IR,
                        ki.qtde * " + tipoPreco + @" AS es7_tot
                    from kaizen_inventario ki
                    INNER JOIN es1a ON es1a.es1_codbarra = ki.codigo_barra
                    INNER JOIN es1  ON es1.es1_cod = es1a.es1_cod AND es1.es1_empresa = ki.cod_empresa
                    INNER JOIN usuario u ON u.us_cod = ki.us_cod
                    where ki.status = 0
                    ORDER BY ki.cod_inventario";

                    using (IDataReader reader = LinearMonitorCommons.DB.DBHelper.RecuperaReader(sql, conexao))
                    {
                        // Holds the inventory code of the current row; it is always set before
                        // FinalizarInventario reads its Value.
                        int? prevPrincipal = null;

                        while (reader.Read())
                        {
                            codigoKaizen = Convert.ToInt32(reader["cod_inventario"]);
                            if (prevPrincipal != codigoKaizen)
                            {
                                prevPrincipal = codigoKaizen;
                            }
                            //Inserir dados na es7
                            var codInv = (Int32)Util.ProximoCodigo("es7", "es7_num");

                            // es7Qfisico takes the counted ki.qtde, while es7Qatual and es2Qatu
                            // take the product's current stock es2_qatu. es7Tipo comes from
                            // tipo_inventario rather than the constant column.
                            var ES7Entity = new MideZo.Model.IntegracaoKaizen.es7
                            {
                                es7Num = codInv,
                                CodBarras = reader["codigo_barra"].ToString(),
                                es1Cod = Convert.ToInt32(reader["es1_cod"]),
                                es1Alx = Convert.ToInt32(reader["es1_alx"]),
                                es7Data = Convert.ToDateTime(reader["es7_data"]),
                                es7Empresa = Convert.ToInt32(reader["es7_empresa"]),
                                es1Um = reader["es1_um"]?.ToString(),
                                es7Doc = reader["es7_doc"]?.ToString(),
                                es1PrUnit = Convert.ToDecimal(reader["es1_prunit"]),
                                es7Qfisico = Convert.ToDecimal(reader["qtde"]),
                                es7Qatual = Convert.ToDecimal(reader["es7_qatual"]),
                                es7Ciac = reader["es7_ciac"].ToString(),
                                es7Status = Convert.ToInt32(reader["es7_status"]),
                                es1PrCusto = Convert.ToDecimal(reader["es1_prcusto"]),
                                es1PrCompra = Convert.ToDecimal(reader["es1_prcompra"]),
                                es2Qatu = Convert.ToDecimal(reader["es7_qatual"]),
                                es7Tipo = Convert.ToInt32(reader["tipo_inventario"]),
                                es7Codaux = Convert.ToInt32(reader["es7_codaux"]),
                                es7TipoPreco = Convert.ToInt32(reader["es7_tipopreco"]),
                                es7Pagina = Convert.ToInt32(reader["es7_pagina"]),
                                es1Tributacao = Convert.ToInt32(reader["es1_tributacao"]),
                                NomeArquivo = reader["NomeArquivo"]?.ToString(),
                                HoraImporta = reader["horaimporta"]?.ToString(),
                                es7AtualizouEstoque = Convert.ToInt32(reader["es7_atualizou_estoque"]),
                                es1Csticms = reader["es1_csticms"].ToString(),
                                es7Valorir = Convert.ToDecimal(reader["es7_valorir"]),
                                es7Total = Convert.ToDecimal(reader["es7_tot"])
                            };

                            lstEs7Inseridos.Add(ES7Entity);

                            // Every value is rendered through LimpaValor. The storage-area column
                            // is fixed at 999 and not taken from the count.
                            string querySQL = @"INSERT INTO es7 (
                                es7_num, 
                                es1_cod, 
                                es1_alx, 
                                es7_data, 
                                es7_empresa,
                                es1_um, 
                                es7_doc, 
                                es1_prunit, 
                                es7_qfisico, 
                                es7_qatual,
                                es7_ciac, 
                                es7_status, 
                                es1_prcusto, 
                                es1_prcompra, 
                                es2_qatu,
                                es7_tipo, 
                                es7_codaux, 
                                es7_tipopreco, 
                                es7_pagina, 
                                es1_tributacao,
                                es7_atualizou_estoque, 
                                es1_csticms,
                                es7_total,
                                wms_area_armazemamento
                            ) VALUES (
                                " + LimpaValor(codInv) + @",
                                " + LimpaValor(ES7Entity.es1Cod) + @",
                                " + LimpaValor(ES7Entity.es1Alx) + @",
                                " + LimpaValor(ES7Entity.es7Data) + @",
                                " + LimpaValor(ES7Entity.es7Empresa) + @",
                                " + LimpaValor(ES7Entity.es1Um) + @",
                                " + LimpaValor(ES7Entity.es7Doc) + @",
                                " + LimpaValor(ES7Entity.es1PrUnit) + @",
                                " + LimpaValor(ES7Entity.es7Qfisico) + @",
                                " + LimpaValor(ES7Entity.es7Qatual) + @",
                                " + LimpaValor(ES7Entity.es7Ciac) + @",
                                " + LimpaValor(ES7Entity.es7Status) + @",
                                " + LimpaValor(ES7Entity.es1PrCusto) + @",
                                " + LimpaValor(ES7Entity.es1PrCompra) + @",
                                " + LimpaValor(ES7Entity.es2Qatu) + @",
                                " + LimpaValor(ES7Entity.es7Tipo) + @",
                                " + LimpaValor(ES7Entity.es7Codaux) + @",
                                " + LimpaValor(ES7Entity.es7TipoPreco) + @",
                                " + LimpaValor(ES7Entity.es7Pagina) + @",
                                " + LimpaValor(ES7Entity.es1Tributacao) + @",
                                " + LimpaValor(ES7Entity.es7AtualizouEstoque) + @",
                                " + LimpaValor(ES7Entity.es1Csticms) + @",
                                " + LimpaValor(ES7Entity.es7Total) + @",
                                999
                            )";

                            // The insert and the finalize run row by row. If a later row throws,
                            // earlier rows stay inserted and finalized, and the exception is
                            // rethrown to the caller.
                            BaseModel.ExecutaQuery(querySQL);

                            FinalizarInventario(prevPrincipal.Value, codInv, ES7Entity.CodBarras);

                        }
                    }

                }
                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Matches by inventory code and barcode among status-0 rows and stores the es7 number in
        /// cod_inventario_sg. Two pending rows with the same code and barcode are both closed by
        /// the first call with the first es7 number. The timestamp here is the database's NOW(),
        /// not the application clock used elsewhere.
        /// </summary>
        private void FinalizarInventario(int codInventario, int codInvSG, string codBarras)
        {
            BaseModel.ExecutaQuery("UPDATE kaizen_inventario ki SET ki.status = 1, ki.data_processamento = NOW(), ki.cod_inventario_sg = " + LimpaValor(codInvSG) + " WHERE ki.status = 0 and ki.cod_inventario = " + codInventario.ToString() + " and ki.codigo_barra = " + LimpaValor(codBarras));
        }

        /// <summary>
        /// Renders a value as an SQL literal. null becomes NULL, strings are quoted with inner
        /// quotes doubled, and dates and times are quoted in fixed formats. Decimals, doubles and
        /// floats use ToString with commas turned into periods, so 1234,5 under a comma-decimal
        /// culture becomes 1234.5. Booleans become 1 or 0, and anything else uses its plain
        /// ToString.
        /// </summary>
        private static string LimpaValor(object valor)
        {
            if (valor == null)
                return "NULL";

            if (valor is string strValue)
                return $"'{strValue.Replace("'", "''")}'";

            if (valor is DateTime date)
                return $"'{date:yyyy-MM-dd HH:mm:ss}'";

            if (valor is TimeSpan time)
                return $"'{time:hh\\:mm\\:ss}'"; // para campos do tipo TIME

            if (valor is decimal dec)
                return dec.ToString().Replace(",", ".");

            if (valor is double dbl)
                return dbl.ToString().Replace(",", ".");

            if (valor is float flt)
                return flt.ToString().Replace(",", ".");

            if (valor is bool bol)
                return bol ? "1" : "0";

            return valor.ToString();
        }

        #endregion
    }
}
