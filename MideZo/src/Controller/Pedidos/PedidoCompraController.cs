/*
 * Salvar settles the order number first, so the header row and every item row share it. It then
 * writes the header and each item through one map controller, calling Clear before each record so
 * no fields carry over. After all rows are written, CalcularPmz passes the order number and
 * company to an object created at run time. Any exception after the empty-order check triggers a
 * single delete of the header and its items before the exception continues to the caller.
 */
using System;
using System.Linq;
using System.Text;
using MideZo.Interfaces.Pedidos;
using MideZo.Models.Geral;
using MideZo.Models.Comercial;
using EvneNex;
using EvneNex.Data;
using static EvneNex.Data.Map;
using EvneNex.Interface;

namespace MideZo.Controller.Pedidos
{
    /// <summary>
    /// Saves a purchase order header (cm11) and its items (cm11a), then recalculates the order's
    /// pricing. An order with no items is refused as it is; on any later failure the order is
    /// removed and the exception rethrown.
    /// </summary>
    public class PedidoCompraController : IPedidoCompraController
    {
        readonly IMapController _mapController;
        readonly IDBHelperController _dbHelperController;
        readonly IDalController _dalController;
        /// <summary>
        /// Each dependency is resolved once here from ServiceInjector and kept for every later
        /// call, so all records this object writes go through the same map controller instance.
        /// </summary>
        public PedidoCompraController()
        {
            _mapController = ServiceInjector.RecuperaServico<IMapController>();
            _dbHelperController = ServiceInjector.RecuperaServico<IDBHelperController>();
            _dalController = ServiceInjector.RecuperaServico<IDalController>();
        }
        public void Salvar(MPedidoCompra pedido)
        {
            // ativo is true only when the parameter reads exactly "SIM"; any other value,
            // including lower case, leaves bonus orders with their computed total.
            var ativo = _dbHelperController.LerParametro("PC_ZERARBONIFICACAO", false, 9999) == "SIM" ? true : false;
            // An order with no items is rejected before any number is assigned or any row is
            // written, and outside the try block, so a stored order is not deleted.
            if (pedido.MItensPedidoCompra == null || !pedido.MItensPedidoCompra.Any())
            {
                throw new Exception("Não existe nenhum produto no pedido, o mesmo nao sera gerado.");
            }
            try
            {
                // A zero number marks a new order and takes the next cm11_num from ProximoCodigo,
                // filtered by company. A non-zero number keeps the order and first deletes its
                // stored item rows, so the loop below writes the current item list in full instead
                // of adding to old rows.
                if (pedido.Cm11_Num == 0)
                {
                    pedido.Cm11_Num = _dbHelperController.ProximoCodigo("cm11", "cm11_num",
                        string.Format("cm11_empresa = {0}", pedido.Cm11_Empresa));
                }
                else
                {
                    _dbHelperController.ExecutaInstrucaoSQL(string.Format("delete from cm11a where cm11_num = {0} and cm11_empresa = {1}", pedido.Cm11_Num, pedido.Cm11_Empresa));
                }


                // With the parameter on and the order flagged as bonus, the stored total becomes
                // zero instead of the sum computed below.
                if (ativo && pedido.Cm11_Bonificacao)
                {
                    pedido.Cm11_Total = 0.00M;
                }

                
                // Each line is rounded to two places before it is added, using Math.Round's
                // default rule that rounds midpoints to even. Example: 3 × 1.333 = 3.999 gives
                // 4.00, and 2 × 2.505 = 5.010 gives 5.01, for a total of 9.01; a line of 1 × 0.125
                // would give 0.12.
                decimal total = 0;
                foreach (var item in pedido.MItensPedidoCompra)
                {
                    total += Math.Round(decimal.Multiply(item.Cm11_Quant, item.Cm11_PrCompra), 2);;
                }

                // Clear drops any fields left in the shared map by an earlier record before the
                // header fields are added.
                _mapController.Clear();
                _mapController.Add("cm11_num", pedido.Cm11_Num, TipoDadoX.int_, TipoKeyX.isKey);
                _mapController.Add("cm11_Empresa", pedido.Cm11_Empresa, TipoDadoX.int_, TipoKeyX.isKey);
                _mapController.Add("fn4_cod", pedido.Fn4_Cod, TipoDadoX.string_, TipoKeyX.isNormal);
                _mapController.Add("cg2_cod", pedido.Cg2_Cod, TipoDadoX.string_, TipoKeyX.isNormal);
                _mapController.Add("cg9_cod", pedido.Cg9_Cod, TipoDadoX.string_, TipoKeyX.isNormal);
                _mapController.Add("cm11_dtentrega", pedido.Cm11_DtEntrega, TipoDadoX.string_, TipoKeyX.isNormal);
                _mapController.Add("cm11_dtfat", pedido.Cm11_DtFat, TipoDadoX.string_, TipoKeyX.isNormal);
                _mapController.Add("cm11_desconto", pedido.Cm11_Desconto, TipoDadoX.string_, TipoKeyX.isNormal);
                _mapController.Add("cm11_data", pedido.Cm11_Data, TipoDadoX.string_, TipoKeyX.isNormal);
                // Stores the zeroed total only under the same parameter and bonus condition as
                // above; otherwise it stores the rounded sum of the items.
                _mapController.Add("cm11_total", ativo && pedido.Cm11_Bonificacao ? pedido.Cm11_Total : total, TipoDadoX.string_, TipoKeyX.isNormal);
                _mapController.Add("cm11_controle", pedido.Cm11_Controle, TipoDadoX.string_, TipoKeyX.isNormal);
                _mapController.Add("cm11_obs", pedido.Cm11_Obs, TipoDadoX.string_, TipoKeyX.isNormal);
                _mapController.Add("cm11_usuarioinclusao", 9999, TipoDadoX.string_, TipoKeyX.isNormal);
                // Salvar reports failure through hExecucao.Exception rather than by throwing, so
                // the error is rethrown here to reach the cleanup in the catch block; only the
                // message is kept.
                hExecucao di = _mapController.Salvar("cm11", null);
                if (di.Exception != null)
                {
                    throw new Exception(di.Exception.Message);
                }


                foreach (var item in pedido.MItensPedidoCompra)
                {
                    // Each item triggers one product lookup, by product code and the order's
                    // company; when no product is found the item is skipped and no row is written
                    // for it.
                    var produto = _dalController.RecuperaObjeto<MProdutoES1>("es1", string.Format("es1_cod = {0} and es1_empresa = {1}", item.Es1_Cod, pedido.Cm11_Empresa));
                    if (produto != null)
                    {
                        _mapController.Clear();
                        // Cm11_Um is "UN" in both branches; only the purchase unit differs. With
                        // Es1_QEmbc 12 and Es1_QEmbv 1, the item's own cm11_umcompra is stored;
                        // when the two are equal, the product's Es1_Um is stored.
                        if (produto.Es1_QEmbc > produto.Es1_QEmbv)
                        {
                            _mapController.Add("Cm11_Um", "UN", TipoDadoX.string_, TipoKeyX.isNormal);
                            _mapController.Add("cm11_umcompra", item.Cm11_UmCompra, TipoDadoX.string_, TipoKeyX.isNormal);
                        }else{
                            _mapController.Add("Cm11_Um", "UN", TipoDadoX.string_, TipoKeyX.isNormal);
                            _mapController.Add("cm11_umcompra", produto.Es1_Um, TipoDadoX.string_, TipoKeyX.isNormal);
                        }
                        _mapController.Add("Cm11_Emb", item.Cm11_Emb, TipoDadoX.string_, TipoKeyX.isNormal);
                        _mapController.Add("Cm11_Num", pedido.Cm11_Num, TipoDadoX.int_, TipoKeyX.isKey);
                        _mapController.Add("Cm11_Empresa", pedido.Cm11_Empresa, TipoDadoX.int_, TipoKeyX.isKey);
                        _mapController.Add("Cm11_Item", item.Cm11_Item, TipoDadoX.int_, TipoKeyX.isKey);
                        _mapController.Add("Es1_Cod", item.Es1_Cod, TipoDadoX.int_, TipoKeyX.isKey);
                        _mapController.Add("Cm11_PrCompra", item.Cm11_PrCompra, TipoDadoX.string_, TipoKeyX.isNormal);
                        _mapController.Add("Cm11_Quant", item.Cm11_Quant, TipoDadoX.string_, TipoKeyX.isNormal);
                        _mapController.Add("Cm11_VlDesc1", item.Cm11_VlDesc1, TipoDadoX.string_, TipoKeyX.isNormal);
                        _mapController.Add("Cm11_Desconto", item.Cm11_Desconto, TipoDadoX.string_, TipoKeyX.isNormal);
                        _mapController.Add("Cm11_Margem", item.Cm11_Margem, TipoDadoX.string_, TipoKeyX.isNormal);
                        _mapController.Add("Cm11_PrVarejo", item.Cm11_PrVarejo, TipoDadoX.string_, TipoKeyX.isNormal);
                        _mapController.Add("Cm11_Ipi", item.Cm11_Ipi, TipoDadoX.string_, TipoKeyX.isNormal);
                        _mapController.Add("Cg2_Cod", item.Cg2_Cod, TipoDadoX.string_, TipoKeyX.isNormal);
                        _mapController.Add("Cm11_Bonificado", item.Cm11_Bonificado, TipoDadoX.string_, TipoKeyX.isNormal);
                        _mapController.Add("Cm11_VrSubsidio", item.Cm11_VrSubsidio, TipoDadoX.string_, TipoKeyX.isNormal);
                        _mapController.Add("Cm11_PrCompraSubsidio", item.Cm11_PrCompraSubsidio, TipoDadoX.string_, TipoKeyX.isNormal);
                        // Same handling as the header: a failed item save is rethrown, so the
                        // whole order is removed.
                        hExecucao di2 = _mapController.Salvar("cm11a", null);
                        if (di2.Exception != null)
                        {
                            throw new Exception(di2.Exception.Message);
                        }
                    }
                }

                // The empty-list check at the start makes this condition true here, so pricing
                // runs whenever the item loop finishes without an exception.
                if (pedido.MItensPedidoCompra.Any())
                {
                    CalcularPmz(pedido.Cm11_Num, pedido.Cm11_Empresa);
                }
            }
            catch
            {
                // A single multi-table delete with a left join removes the header row even when no
                // item rows exist for it.
                var sb = new StringBuilder("delete a,b from cm11 a ");
                sb.Append("left join cm11a b on a.cm11_num = b.cm11_num and a.cm11_empresa = b.cm11_empresa ");
                sb.Append(string.Format("where a.cm11_num = {0} and a.cm11_empresa = {1} ", pedido.Cm11_Num, pedido.Cm11_Empresa));
                _dbHelperController.ExecutaInstrucaoSQL(sb.ToString());
                // A bare throw keeps the original exception and its stack trace for the caller.
                throw;
            }
        }
        /// <summary>
        /// CalcularPmzPedido is called late-bound on the object from InstanciaLinearUtil, so a
        /// missing or mismatched method fails only at run time. Any exception, including one raised
        /// inside that method, is replaced by a fixed message and its original details are not
        /// kept.
        /// </summary>
        public void CalcularPmz(long codigoPedido, int codigoEmpresa)
        {
            try
            {
                dynamic instLinearUtil = _dbHelperController.InstanciaLinearUtil();
                instLinearUtil.CalcularPmzPedido(codigoPedido, codigoEmpresa);
                instLinearUtil = null;
            }
            catch
            {
                throw new Exception("Arquivos do VelriVel (LinearUtil.dll ou LinearInfra.dll) estão incompatíveis com a solução.");
            }
        }
    }
}
