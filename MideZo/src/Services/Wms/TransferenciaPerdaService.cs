/*
 * Records stock transfers and losses in four steps. GravarTransfProd saves one header per group,
 * taking data from the group's first entry and a zero total. MontaTransfPerdaProduto builds each
 * item's data from a product record. GravarItemTransf saves the item and, depending on the
 * TRANSF_ATUALIZA_ESTOQUE parameter, posts a stock requisition or reservation and flags the row.
 * AtualizarTotalTransfProd later writes the header total. Items carry the header code returned by
 * GravarTransfProd in Cod_TransfProd, and the header total stays zero until
 * AtualizarTotalTransfProd runs.
 */
using MideZo.Interfaces.Wms;
using MideZo.Model;
using MideZo.Models.Geral;
using MideZo.Services.Comercial.Requisicao;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using System;
using System.Linq;
using EvneNex;
using EvneNex.DB;
using EvneNex.Interface;

namespace MideZo.Services.Wms
{
    public class TransferenciaPerdaService
    {
        private readonly IDalController _dalController;
        /// <summary>
        /// Both controllers are resolved once and reused by every call on the instance, so the
        /// filter controller keeps its state between calls.
        /// </summary>
        private readonly IFiltrosController _filtroController;
        private readonly RequisicaoService _requisicaoService;

        /// <summary>
        /// The DAL and filter controllers are resolved from ServiceInjector, so the injector must
        /// be set up before construction; the requisition service is created directly.
        /// </summary>
        public TransferenciaPerdaService()
        {
            _dalController = ServiceInjector.RecuperaServico<IDalController>();
            _filtroController = ServiceInjector.RecuperaServico<IFiltrosController>();
            _requisicaoService = new RequisicaoService();
        }

        public int GravarTransfProd<TKey, T>(IGrouping<TKey, T> grupo) where T : ITransferenciaPerda
        {
            // Only the first element supplies header data, and differing header fields in the
            // other elements are ignored. First throws on an empty group.
            var infCabecalhoTransferenciaPerda = grupo.First();
            // Total starts at zero and Data_Digit takes the local current time; the real total is
            // written later by AtualizarTotalTransfProd.
            var transfProd = new TransfProd()
            {
                CodEmpresa = infCabecalhoTransferenciaPerda.Cod_Empresa,
                CodUsu = infCabecalhoTransferenciaPerda.Us_Cod,
                Ccusto = infCabecalhoTransferenciaPerda.Cc_Cod,
                CodMotivo = infCabecalhoTransferenciaPerda.Cod_Motivo,
                Data = infCabecalhoTransferenciaPerda.Data_Transferencia,
                Total = decimal.Zero,
                Data_Digit = DateTime.Now

            };


            transfProd.Gravar();

            // Codigo is read only after Gravar, since the initializer does not set it. Callers
            // pass this value as Cod_TransfProd on each item.
            return Convert.ToInt32(transfProd.Codigo);
        }
        /// <summary>
        /// Saves one item with AtuEstoque 0, then lets TRANSF_ATUALIZA_ESTOQUE decide what happens
        /// to stock. With 1 it posts a requisition and sets atuestoque; with 2 it posts a
        /// reservation and sets reserva_estoque; 0 or any other value does nothing more. Returns
        /// the saved item's Codigo.
        /// </summary>
        public long GravarItemTransf(TransfPerdaProduto infTransfPerdaProduto, string descricao)
        {


            var itemTransf = new ItemTransf
            {
                CodTransf = infTransfPerdaProduto.Cod_TransfProd,
                CodEmpresa = infTransfPerdaProduto.Cod_Empresa,
                CodProd = infTransfPerdaProduto.CodigoInternoProduto,
                Qtde = infTransfPerdaProduto.Qtde,
                PrUnit = infTransfPerdaProduto.Es1_PrVarejo,
                AtuEstoque = 0,
                PrCompra = infTransfPerdaProduto.Es1_PrCompra,
                PrCusto = infTransfPerdaProduto.Es1_PrCusto,
                QAtu = infTransfPerdaProduto.Es2_Qatu,
                Us_Cod = infTransfPerdaProduto.Us_Cod,
                CodMotivo = infTransfPerdaProduto.Cod_Motivo,
                Cg9_Cod = infTransfPerdaProduto.Cg9_Cod
            };

            itemTransf.Gravar();

            var tipoTratamentoEstoque = Helper.RecuperarParametro<int>("TRANSF_ATUALIZA_ESTOQUE");
            if (tipoTratamentoEstoque != 0)
            {
                if (tipoTratamentoEstoque == 1)
                {
                    // Reads the motive back from the row just saved, keyed by transfer, company
                    // and product. It then checks whether that motive counts toward turnover: any
                    // comporgiro value other than "0" gives true.
                    var codigoMotivo = DBHelper.LerNome("itemtransf", string.Format("codTransf = {0} and codempresa = {1} and codprod = {2}", infTransfPerdaProduto.Cod_TransfProd, infTransfPerdaProduto.Cod_Empresa, infTransfPerdaProduto.CodigoInternoProduto), "codmotivo");
                    var compoeGiro = DBHelper.LerNome("st_motivotransf", "tab_cod = " + codigoMotivo, "comporgiro") != "0";

                    // The date is Data_Processamento when set, otherwise Data_Transferencia; items
                    // built by MontaTransfPerdaProduto always have Data_Processamento. A null
                    // descricao is sent as an empty string.
                    _requisicaoService.RequisicaoAsync(
                        infTransfPerdaProduto.Data_Processamento ?? infTransfPerdaProduto.Data_Transferencia,
                        "Inclusão Transferência/Perda Mercadoria (S)",
                        infTransfPerdaProduto.CodigoInternoProduto,
                        infTransfPerdaProduto.Cod_Empresa,
                        infTransfPerdaProduto.Es1_Um,
                        infTransfPerdaProduto.Qtde,
                        "S",
                        "S",
                        0,
                        "TRANS",
                        compoeGiro,
                        false,
                        true,
                        false,
                        false,
                        sDescricaoDetalhada: descricao ?? ""
                        ).GetAwaiter().GetResult();

                    // Runs only after the requisition task completes. If the requisition throws,
                    // the item stays saved with atuestoque 0.
                    BaseModel.ExecutaQuery(string.Format("update itemtransf set atuestoque = 1 where codprod = {0} and codTransf = {1} and codempresa = {2}",
                        infTransfPerdaProduto.CodigoInternoProduto, infTransfPerdaProduto.Cod_TransfProd, infTransfPerdaProduto.Cod_Empresa));
                }
                else if (tipoTratamentoEstoque == 2)
                {
                    // The reservation uses the same date as the deduction and passes false where the
                    // deduction passes compoeGiro. The transfer code goes into the description so
                    // the reservation can be traced back.
                    _requisicaoService.RequisicaoAsync(
                       infTransfPerdaProduto.Data_Processamento ?? infTransfPerdaProduto.Data_Transferencia,
                       string.Format("Reserva Estoque Transferência/Perda Mercadoria (S) - Transf.: {0}", infTransfPerdaProduto.Cod_TransfProd),
                       infTransfPerdaProduto.CodigoInternoProduto,
                       infTransfPerdaProduto.Cod_Empresa,
                       infTransfPerdaProduto.Es1_Um,
                       infTransfPerdaProduto.Qtde,
                       "S",
                       "S",
                       0,
                       "TRANS",
                       false,
                       false,
                       true,
                       false,
                       false,
                       null,
                       false,
                       0,
                       1,
                       false,
                       null,
                       sDescricaoDetalhada: descricao ?? ""
                       ).GetAwaiter().GetResult();

                    // In this branch only reserva_estoque is set; atuestoque keeps the 0 the item
                    // was saved with.
                    BaseModel.ExecutaQuery(string.Format("update itemtransf set reserva_estoque = 1 where codprod = {0} and codTransf = {1} and codempresa = {2}",
                        infTransfPerdaProduto.CodigoInternoProduto, infTransfPerdaProduto.Cod_TransfProd, infTransfPerdaProduto.Cod_Empresa));
                }
            }

            return itemTransf.Codigo;
        }

        /// <summary>
        /// Looks up the header by code and overwrites its Total. When no row matches, nothing is
        /// written and no error is raised.
        /// </summary>
        public void AtualizarTotalTransfProd(Int64 codigoTransfProd, decimal total)
        {
            // The filter controller is shared by every call on this instance, so it is cleared
            // before the table and condition are set.
            _filtroController.Clear();
            _filtroController.Tabela("transfprod");
            _filtroController.Where(string.Format("codigo = '{0}'", codigoTransfProd));
            var transfProd = _dalController.RecuperaObjeto<TransfProd>(_filtroController);

            if (transfProd != null)
            {
                // AlimentaValoresCorrentes runs on the loaded object before Total changes.
                // Atualizar then writes it back with a condition on its Codigo.
                transfProd.AlimentaValoresCorrentes();
                transfProd.Total = total;
                transfProd.Atualizar(string.Format("codigo = {0}", transfProd.Codigo));
            }
        }

        /// <summary>
        /// Only builds the item data and saves nothing. Prices, stock, unit and Cg9_Cod come from
        /// the product record. Data_Processamento gets the local current time, while
        /// Data_Transferencia is left unset.
        /// </summary>
        public TransfPerdaProduto MontaTransfPerdaProduto(int codTransfProd, int empresa, decimal qtdeTotal, int usuario, int codMotivo, MProdutoES1 produtoEs1)
        {
            TransfPerdaProduto transfPerdaProduto = new TransfPerdaProduto
            {
                Cod_TransfProd = codTransfProd,
                CodigoInternoProduto = produtoEs1.Es1_Cod,
                Cod_Empresa = empresa,
                Qtde = qtdeTotal,
                Es1_PrVarejo = produtoEs1.Es1_PrVarejo,
                Es1_PrCusto = produtoEs1.Es1_PrCusto,
                Es1_PrCompra = produtoEs1.Es1_PrCompra,
                Es2_Qatu = produtoEs1.Es2_Qatu,
                Cg9_Cod = produtoEs1.Cg9_Cod,
                Es1_Um = produtoEs1.Es1_Um,
                Us_Cod = usuario,
                Cod_Motivo = codMotivo,
                Data_Processamento = DateTime.Now
            };
            return transfPerdaProduto;
        }
    }
}
